' Builds a parts list for one vehicle group and subgroup and returns it as a DX string, or as a
' message starting with "!" on failure. The code first reads the parts from the Renneza web
' service. It then filters them by oil/fluid subcategory, by the brand table's DisplayOnline flag
' and by an optional subcategory. Next it copies the part identities into a second table, dt3,
' serializes it, and sends it for pricing to a local database, the POL server or a reference
' location. The pricing results come back in the same row order, and they are copied by index into
' the pbs* or pol* columns of the Renneza table. Reference prices can also be marked up from cost,
' or discounted, using the customer's category price level.
Imports System.Security.Cryptography
Imports GemBox.Spreadsheet

Partial Public Class JalneRio

    Friend Function getRennezaVehiclePartsDX(ByVal vehicleID As String, ByVal groupID As String, ByVal subgroupID As String, _
                                           ByVal dbLocation As String,
                                           ByVal custCode As String, ByVal rebateYN As Boolean, _
                                           ByVal POLServerIP As String, _
                                           ByVal LocalDBLocation As String, ByVal LocalCustCode As String, _
                                           Optional WHArea As String = "", _
                                           Optional RefPriceLvl As Boolean = False, _
                                           Optional ByVal subcatDescription As String = "",
                                           Optional ByVal maxPA As Integer = 0,
                                           Optional ByVal showOils As Boolean = False,
                                           Optional stockedOnly As Boolean = False) _
                                               As String

        ' The lock check comes first, so nothing is fetched when the database location reports an
        ' error; a leading "!" is the error marker used throughout.
        Dim blah As String = getLockStatus(dbLocation, "READ")

        If Mid(blah, 1, 1) = "!" Then Return blah

        Dim partsDx As String = ""
        Dim rennezaService As New DrariLor.TeltenixASPwebservice
        ' Turns off the Expect: 100-continue header for later HTTP requests in the process, so
        ' each POST below is sent in one step.
        System.Net.ServicePointManager.Expect100Continue = False

        ' Val stops at the first non-numeric character, so a vehicleID such as "123_4" gives 123
        ' here, before the split below.
        Dim iVehicleID As Integer = Val(vehicleID)
        Dim iGroupId As Integer = Val(groupID)
        Dim iSubGroupId As Integer = Val(subgroupID)
        Dim dt1 As New DataTable  'Renneza or ANSA
        Dim dt2 As New DataTable  'PBS or Reference PADX
        Dim dt3 As New DataTable  'PartsAsRequested

        ' This check receives the full vehicleID, underscore suffix included, because the split
        ' happens after it.
        If getRennezaUser(vehicleID) = False Then Return "!OWS User Details not found..."

        Dim vInfo() As String = vehicleID.Split("_")
        vehicleID = vInfo(0)
        ' After this chain, every "^" and "&" ends up as "^", and "<" becomes "`". For example,
        ' "A&B^C<" becomes "A^B^C`".
        custCode = custCode.Replace("^", "&").Replace("&", "^").Replace("<", "`")
        subcatDescription = subcatDescription.Replace("^", "&").Replace("&", "^").Replace("<", "`")

        Try
            Dim stpWatch As New Stopwatch
            stpWatch.Start()

            ' Only the first table of the service result is used; everything below works on this
            ' table.
            dt1 = rennezaService.PartsListC(rennezaUser, rennezaPwd, iVehicleID, iGroupId, iSubGroupId, 0, userIP, custCode, rennezaAccount).Tables(0)
            ' DisplayOnline is a working flag. Each filter sets it per row, applies a RowFilter on
            ' it, and replaces dt1 with the surviving rows through ToTable.
            dt1.Columns.Add("DisplayOnline", GetType(System.Boolean))
            For i = 0 To dt1.Rows.Count - 1
                dt1.Rows(i).Item("DisplayOnline") = True
            Next

            Dim brand As String = ""
            If showOils = False Then
                ' REMOVE OILS
                Dim dv As DataView = dt1.DefaultView
                ' Every row is first reset to visible, so earlier flag values don't leak into this
                ' filter.
                For kk = 0 To dt1.Rows.Count - 1
                    dt1.Rows(kk).Item("DisplayOnline") = True
                    ' A subcategory is dropped only when it has at least two words and the last
                    ' word is "oil" or "fluid". "Engine Oil" is removed, but a bare "Oil" is kept.
                    Dim subcatInfo() As String = LCase(dt1.Rows(kk).Item("subcatdescription")).Split(" ")
                    If subcatInfo.Length > 1 Then
                        If subcatInfo(subcatInfo.Length - 1) = "oil" Or subcatInfo(subcatInfo.Length - 1) = "fluid" Then
                            dt1.Rows(kk).Item("DisplayOnline") = False
                        End If
                    End If
                Next
                dv = dt1.DefaultView
                dv.RowFilter = "DisplayOnline = true"
                dt1 = dv.ToTable
            End If

            ' SELECTIVE BRAND'S
            Dim bdvNotes As String = ""
            Dim brandSQL As String
            brandSQL = "Select * from Brand order by Code"
            Dim dt As DataTable
            Dim dsx As DataSet = Me.GetPBSData(brandSQL, "Brand", dbLocation)
            ' The brand filter is skipped when GetPBSData reports an error through a "!" data set
            ' name, or returns no table or no rows.
            If (Mid(dsx.DataSetName, 1, 1) <> "!") Then
                If dsx.Tables.Count > 0 Then
                    dt = dsx.Tables(0)
                    Dim dv As DataView
                    dv = dt.DefaultView
                    ' Sorting the view by Name lets FindRows below match each part's BrandNotes
                    ' against the brand Name.
                    dv.Sort = "Name"
                    If dt.Rows.Count > 0 Then
                        For kk = 0 To dt1.Rows.Count - 1
                            ' A part whose brand is not found in the Brand table stays visible; a
                            ' matched brand copies its own DisplayOnline value to the part.
                            dt1.Rows(kk).Item("DisplayOnline") = True
                            bdvNotes = CStr(dt1.Rows(kk).Item("BrandNotes"))
                            Dim bRows() As DataRowView = dv.FindRows(bdvNotes)
                            If bRows.Length > 0 Then
                                dt1.Rows(kk).Item("DisplayOnline") = bRows(0).Item("DisplayOnline")
                            End If
                        Next
                        dv = dt1.DefaultView
                        dv.RowFilter = "DisplayOnline = true"
                        dt1 = dv.ToTable
                    End If
                End If
            End If

            stpWatch.Stop()

            ' Hydro Heavy Vehicles only
            If subcatDescription > "" Then
                ' Only rows whose subcategory equals subcatDescription, ignoring case, survive
                ' this filter.
                For kk = 0 To dt1.Rows.Count - 1
                    If LCase(dt1.Rows(kk).Item("subcatdescription")) <> LCase(subcatDescription) Then dt1.Rows(kk).Item("DisplayOnline") = False
                Next
                Dim dv As DataView = dt1.DefaultView
                dv.RowFilter = "DisplayOnline = true"
                dt1 = dv.ToTable
            End If

            ' These columns are added after all filtering, so they exist only on the rows that are
            ' returned. The pbs* columns hold local database pricing, and the pol* columns hold
            ' POL server or reference pricing.
            dt1.Columns.Add("pbsPart", GetType(String))
            dt1.Columns.Add("pbsRefPrice", GetType(Double))
            dt1.Columns.Add("pbsPrice", GetType(Double))
            dt1.Columns.Add("pbsCost", GetType(Double))
            dt1.Columns.Add("pbsInStkQty", GetType(String))
            dt1.Columns.Add("pbsAvailable", GetType(String))
            dt1.Columns.Add("pbsSupplier", GetType(String))
            dt1.Columns.Add("polPart", GetType(String))
            dt1.Columns.Add("polRefPrice", GetType(Double))
            dt1.Columns.Add("polPrice", GetType(Double))
            dt1.Columns.Add("polCost", GetType(Double))
            dt1.Columns.Add("polInStkQty", GetType(String))
            dt1.Columns.Add("polAvailable", GetType(String))
            dt1.Columns.Add("polSupplier", GetType(String))
            dt1.Columns.Add("polSKU", GetType(String))
            dt1.Columns.Add("polCategory", GetType(String))
            dt1.Columns.Add("polSubCategory", GetType(String))
            dt1.Columns.Add("polPackSize", GetType(String))
            dt1.Columns.Add("polUnitSale", GetType(String))
            dt1.Columns.Add("Lne", GetType(Double))
            dt1.Columns.Add("Status", GetType(String))
            dt1.Columns.Add("pbsDescription", GetType(String))
            dt1.Columns.Add("RefUID", GetType(Double))

            dt3.Columns.Add("Part")
            dt3.Columns.Add("BarCode")
            dt3.Columns.Add("SKU")
            dt3.Columns.Add("Brand")
            dt3.Columns.Add("Supplier")
            dt3.Columns.Add("RefPrice")
            dt3.Columns.Add("Price")
            dt3.Columns.Add("Cost")
            dt3.Columns.Add("InStkQty")
            dt3.Columns.Add("Available")
            dt3.Columns.Add("Category")
            dt3.Columns.Add("SubCategory")
            dt3.Columns.Add("PackSize")
            dt3.Columns.Add("UnitSale")
            dt3.Columns.Add("AAPI")
            dt3.Columns.Add("Descr")
            dt3.Columns.Add("RefUID")

            Dim maxRows = dt1.Rows.Count - 1
            ' maxRows is an inclusive index. With 25 rows and maxPA = 10, rows 0 to 10 (11 rows)
            ' are copied; maxPA = 0 means no limit.
            If maxPA > 0 And dt1.Rows.Count - 1 > maxPA Then maxRows = maxPA
            Dim xrow As DataRow
            Dim iRow As Integer = 0

            ' dt3 carries only the part identity fields, row for row with dt1. Later index-based
            ' copying depends on that shared order.
            For iRow = 0 To maxRows
                xrow = dt3.NewRow
                xrow.Item("Part") = dt1.Rows(iRow).Item("PartNo")
                xrow.Item("BarCode") = dt1.Rows(iRow).Item("BarCode")
                xrow.Item("SKU") = dt1.Rows(iRow).Item("SKU")
                xrow.Item("Brand") = dt1.Rows(iRow).Item("BrandNotes")
                xrow.Item("AAPI") = dt1.Rows(iRow).Item("AAPI")
                dt3.Rows.Add(xrow)
            Next

            ' The price and stock fields are blanked, so the pricing routines receive only the
            ' identity fields and fill in the rest.
            For iRow = 0 To dt3.Rows.Count - 1
                dt3.Rows(iRow).Item("RefPrice") = ""
                dt3.Rows(iRow).Item("Price") = ""
                dt3.Rows(iRow).Item("Cost") = ""
                dt3.Rows(iRow).Item("InStkQty") = ""
                dt3.Rows(iRow).Item("Available") = ""
                dt3.Rows(iRow).Item("PackSize") = ""
                dt3.Rows(iRow).Item("UnitSale") = ""
            Next

            partsDx = CreateDXFromDataTable(dt3)
            ' "&" and "<" are swapped for "^" and "`", the same substitution used on the other
            ' values that are passed on.
            partsDx = partsDx.Replace("&", "^").Replace("<", "`")

            LocalDBLocation = LocalDBLocation.Replace("&", "^").Replace("<", "`")
            ' With a local database location, local pricing fills the pbs* columns first. When no
            ' reference location is set, the POL server then fills the pol* columns. Without a
            ' local database location, the else branch prices straight from dbLocation into the
            ' pol* columns.
            If LocalDBLocation > "" Then
                partsDx = GetProductPADX(partsDx, WHArea, LocalCustCode, "", LocalDBLocation, rebateYN)      '01 May 2020
                dt3 = CreateDataTableFromDX(partsDx)
                ' The loop reads dt3 by the same index as dt1, so the pricing result must return
                ' at least maxRows + 1 rows in the order they were sent.
                For iRow = 0 To maxRows
                    dt1.Rows(iRow)("PBSRefPrice") = Val(dt3.Rows(iRow).Item("RefPrice") & "")
                    dt1.Rows(iRow)("PBSPrice") = Val(dt3.Rows(iRow).Item("Price") & "")
                    dt1.Rows(iRow)("PBSCost") = Val(dt3.Rows(iRow).Item("Cost") & "")
                    dt1.Rows(iRow)("PBSInStkQty") = Trim(dt3.Rows(iRow).Item("InStkQty") & "")
                    dt1.Rows(iRow)("PBSAvailable") = Trim(dt3.Rows(iRow).Item("Available") & "")
                    dt1.Rows(iRow)("PBSPart") = Trim(dt3.Rows(iRow).Item("Part") & "")
                    dt1.Rows(iRow)("PBSDescription") = Trim(dt3.Rows(iRow).Item("Descr") & "")
                Next

                If rennezaRefLocation = "" Then
                    ' The local prices are cleared again before the POL request, so the server
                    ' receives only the identity fields.
                    For iRow = 0 To maxRows
                        dt3.Rows(iRow)("RefPrice") = ""
                        dt3.Rows(iRow)("Price") = ""
                        dt3.Rows(iRow)("Cost") = ""
                        dt3.Rows(iRow)("InStkQty") = ""
                        dt3.Rows(iRow)("Available") = ""
                        dt3.Rows(iRow)("PackSize") = ""
                        dt3.Rows(iRow)("UnitSale") = ""
                    Next

                    partsDx = CreateDXFromDataTable(dt3)

                    Dim getURL As String = setProtocol(POLServerIP) & "/peachonline/peachonlineserver.aspx"
                    Dim responseStr As String = ""
                    ' The "&" characters inside the DX are turned into "^", so they cannot split
                    ' the form-encoded fields. The whole string then passes through fnPOLKey
                    ' before it is sent.
                    Dim parameters As String = "f=getproductpadx" & "&dxpa=" & partsDx.Replace("&", "^") & " &wh=" & "&custcode=" & custCode & "&suppcode=" & "&lcn=" & dbLocation & "&rebate=" & rebateYN & "&area=" & WHArea & "&zzprice=" & "False&maxpa=0"
                    parameters = fnPOLKey(parameters)

                    Dim webRequest As System.Net.WebClient = New System.Net.WebClient()
                    Using webRequest
                        webRequest.Proxy = Nothing
                        webRequest.Headers.Add("Content-Type", "application/x-www-form-urlencoded")
                        ' ASCII encoding replaces any non-ASCII character with "?" in both the
                        ' request and the response.
                        Dim ByteArray As Byte() = System.Text.Encoding.ASCII.GetBytes(parameters)
                        Dim webResponse As Byte() = webRequest.UploadData(New Uri(getURL), "POST", ByteArray)

                        Dim getResponse As String = System.Text.Encoding.ASCII.GetString(webResponse)
                        responseStr = getResponse
                        ' The raw response body is taken as the priced DX and parsed below.
                        partsDx = responseStr
                    End Using

                    dt3 = CreateDataTableFromDX(partsDx)

                    For iRow = 0 To maxRows
                        dt1.Rows(iRow)("POLRefPrice") = Val(dt3.Rows(iRow).Item("RefPrice") & "")
                        dt1.Rows(iRow)("POLPrice") = Val(dt3.Rows(iRow).Item("Price") & "")
                        dt1.Rows(iRow)("POLCost") = Val(dt3.Rows(iRow).Item("Cost") & "")
                        dt1.Rows(iRow)("POLInStkQty") = Trim(dt3.Rows(iRow).Item("InStkQty") & "")
                        dt1.Rows(iRow)("POLAvailable") = Trim(dt3.Rows(iRow).Item("Available") & "")
                        dt1.Rows(iRow)("POLPackSize") = Trim(dt3.Rows(iRow).Item("PackSize") & "")
                        dt1.Rows(iRow)("POLUnitSale") = Trim(dt3.Rows(iRow).Item("UnitSale") & "")
                        dt1.Rows(iRow)("PBSPart") = Trim(dt3.Rows(iRow).Item("Part") & "")
                        dt1.Rows(iRow)("PBSDescription") = Trim(dt3.Rows(iRow).Item("Descr") & "")
                    Next
                End If
            Else
                ' Here the pricing comes from dbLocation with the request customer code, and the
                ' results go straight into the pol* columns.
                partsDx = GetProductPADX(partsDx, WHArea, custCode, "", dbLocation, rebateYN, False, 0)      '01 May 2020
                dt3 = CreateDataTableFromDX(partsDx)

                For iRow = 0 To maxRows
                    dt1.Rows(iRow)("POLRefPrice") = Val(dt3.Rows(iRow).Item("RefPrice") & "")
                    dt1.Rows(iRow)("POLPrice") = Val(dt3.Rows(iRow).Item("Price") & "")
                    dt1.Rows(iRow)("POLCost") = Val(dt3.Rows(iRow).Item("Cost") & "")
                    dt1.Rows(iRow)("POLInStkQty") = Trim(dt3.Rows(iRow).Item("InStkQty") & "")
                    dt1.Rows(iRow)("POLAvailable") = Trim(dt3.Rows(iRow).Item("Available") & "")
                    dt1.Rows(iRow)("POLPackSize") = Trim(dt3.Rows(iRow).Item("PackSize") & "")
                    dt1.Rows(iRow)("POLUnitSale") = Trim(dt3.Rows(iRow).Item("UnitSale") & "")
                    dt1.Rows(iRow)("PBSPart") = Trim(dt3.Rows(iRow).Item("Part") & "")
                    dt1.Rows(iRow)("PBSDescription") = Trim(dt3.Rows(iRow).Item("Descr") & "")
                Next
            End If

            ' With a reference location configured, reference pricing is layered on top of
            ' whatever the earlier steps produced.
            If rennezaRefLocation > "" Then   ' Go live 04 May 2020...
            '2021-03-08
                For iRow = 0 To dt3.Rows.Count - 1
                    dt3.Rows(iRow)("RefPrice") = ""
                    dt3.Rows(iRow)("Price") = ""
                    dt3.Rows(iRow)("Cost") = ""
                    dt3.Rows(iRow)("InStkQty") = ""
                    dt3.Rows(iRow)("Available") = ""
                    dt3.Rows(iRow)("PackSize") = ""
                    dt3.Rows(iRow)("UnitSale") = ""
                Next

                partsDx = CreateDXFromDataTable(dt3)

                Dim CustomerCode As String = ""
                ' The customer code goes to the reference pricing only when RefPriceLvl is set;
                ' otherwise an empty code is passed.
                If RefPriceLvl = True Then
                    CustomerCode = custCode
                End If

                ' A reference IP with no dot is treated as a local reference. A value containing a
                ' dot is treated as a server, and the request is posted to it over HTTP.
                If InStr(rennezaRefIP, ".") = 0 Then
                    partsDx = GetRefProductPADX(partsDx, rennezaRefLocation, rennezaRefDB, CustomerCode)
                Else
                    Dim getURL As String = setProtocol(rennezaRefIP) & "/peachonline/peachonlineserver.aspx"
                    Dim responseStr As String = ""
                    Dim parameters As String = "f=getrefproductpadx" & "&dxpa=" & partsDx.Replace("&", "^") & "&lcn=" & rennezaRefLocation & "&db=" & rennezaRefDB & "&custcode=" & CustomerCode & "&maxpa=" & "0"
                    parameters = fnPOLKey(parameters)

                    Dim webRequest As System.Net.WebClient = New System.Net.WebClient()
                    Using webRequest
                        webRequest.Proxy = Nothing
                        webRequest.Headers.Add("Content-Type", "application/x-www-form-urlencoded")
                        Dim ByteArray As Byte() = System.Text.Encoding.ASCII.GetBytes(parameters)
                        Dim webResponse As Byte() = webRequest.UploadData(New Uri(getURL), "POST", ByteArray)

                        Dim getResponse As String = System.Text.Encoding.ASCII.GetString(webResponse)
                        responseStr = getResponse
                        partsDx = responseStr
                    End Using
                End If

                dt3 = CreateDataTableFromDX(partsDx)

                For iRow = 0 To maxRows
                    ' Reference data fills a row only when the reference price is positive and the
                    ' row has no POL reference price yet, so earlier POL results take priority.
                    If (Val(((dt3.Rows(iRow).Item("RefPrice") & "")))) > 0 Then
                        If Val((dt1.Rows(iRow).Item("POLRefPrice") & "")) = 0 Then
                            dt1.Rows(iRow)("POLInStkQty") = Trim(dt3.Rows(iRow).Item("InStkQty") & "")
                            dt1.Rows(iRow)("POLAvailable") = Trim(dt3.Rows(iRow).Item("Available") & "")
                            dt1.Rows(iRow)("POLPackSize") = Trim(dt3.Rows(iRow).Item("PackSize") & "")
                            dt1.Rows(iRow)("POLUnitSale") = Trim(dt3.Rows(iRow).Item("UnitSale") & "")
                            dt1.Rows(iRow)("POLPart") = Trim(dt3.Rows(iRow).Item("Part") & "")
                            dt1.Rows(iRow)("POLRefPrice") = Val(dt3.Rows(iRow).Item("RefPrice") & "")
                            dt1.Rows(iRow)("POLPrice") = Val(dt3.Rows(iRow).Item("Price") & "")
                            dt1.Rows(iRow)("RefUID") = Val(dt3.Rows(iRow).Item("RefUID") & "")
                        End If
                    End If
                Next
                Try
                    Dim sql As String
                    Dim cdt As DataTable
                    Dim dtCat As DataTable
                    ' Comparing with "." rejects empty values and "." itself. When both local
                    ' settings pass, the customer and category data come from the local database;
                    ' otherwise they come from dbLocation.
                    If LocalDBLocation > "." And LocalCustCode > "." Then
                        ' Single quotes are doubled so that the customer code stays inside the SQL
                        ' string literal.
                        sql = "Select CustCode,CustomerType,GSTExempt from Customer where CustCode = '" & LocalCustCode.Replace("'", "''") & "'"
                        cdt = Me.GetPBSData(sql, "Customer", LocalDBLocation).Tables(0)
                        sql = "Select * from Category Order By Category, SubCategory"
                        dtCat = Me.GetPBSData(sql, "Category", LocalDBLocation).Tables(0)
                    Else
                        sql = "Select CustCode,CustomerType,GSTExempt from Customer where CustCode = '" & custCode.Replace("'", "''") & "'"
                        cdt = Me.GetPBSData(sql, "Customer", dbLocation).Tables(0)
                        sql = "Select * from Category Order By Category, SubCategory"
                        dtCat = Me.GetPBSData(sql, "Category", dbLocation).Tables(0)
                    End If

                    ' Markup pricing runs only when both the category table and the customer row
                    ' exist.
                    If dtCat.Rows.Count > 0 And cdt.Rows.Count > 0 Then

                        Dim dv As New DataView(dtCat)
                        ' The two-key sort lets Find below look up a category and subcategory
                        ' pair.
                        dv.Sort = "Category,SubCategory"
                        Dim dtGST As DataTable

                        ' The GST settings always come from dbLocation, whichever database
                        ' supplied the customer and categories.
                        dtGST = Me.GetPBSData("Select TaxRateG,  GSTIncPrice from PBSInfo", "PBSInfo", dbLocation).Tables(0)

                        For iRow = 0 To maxRows

                            If (Val(((dt3.Rows(iRow).Item("RefPrice") & "")))) > 0 Then
                                ' Only rows still without a POL price are priced from the
                                ' reference data. POLPrice is reset to 0 so that a later rule can
                                ' set it.
                                If Val((dt1.Rows(iRow).Item("POLPrice") & "")) = 0 Then
                                    dt1.Rows(iRow)("POLPart") = Trim(dt3.Rows(iRow).Item("Part") & "")
                                    dt1.Rows(iRow)("POLRefPrice") = Val(dt3.Rows(iRow).Item("RefPrice") & "")
                                    dt1.Rows(iRow)("POLPrice") = 0
                                    If dv.Count > 0 Then
                                        Dim vk As Integer
                                        ' Find returns -1 when the category and subcategory pair
                                        ' is missing; the price then stays 0 unless the fallback
                                        ' below applies.
                                        vk = dv.Find({Trim(dt3.Rows(iRow).Item("Category") & ""), Trim(dt3.Rows(iRow).Item("SubCategory") & "")})
                                        If vk > -1 Then
                                            Dim tRef As String
                                            ' PriceLvl01 is the default level; a customer type "T"
                                            ' uses PriceLvl02 and type "D" uses PriceLvl03.
                                            tRef = Trim(dv.Item(vk).Item("PriceLvl01") & "")
                                            If cdt.Rows(0).Item("CustomerType") = "T" Then tRef = Trim(dv.Item(vk).Item("PriceLvl02") & "") ' TRADE
                                            If cdt.Rows(0).Item("CustomerType") = "D" Then tRef = Trim(dv.Item(vk).Item("PriceLvl03") & "")
                                            If Trim(tRef) > "" Then
                                                If Mid(tRef, 1, 1) = "X" Then
                                                    ' An "X" rule marks up from cost by up to six
                                                    ' characters of percentage. For example, a cost of
                                                    ' 50 with "X20" gives 50 × 120 / 100 = 60.
                                                    Dim tCost As Double = Val((dt3.Rows(iRow).Item("Cost") & "")) * (100 + Val(Mid(tRef, 2, 6))) / 100
                                                    ' When prices include GST and the customer is not
                                                    ' exempt, tax is added on top. For example, 60 at a
                                                    ' TaxRateG of 15 becomes 69.
                                                    If dtGST.Rows(0).Item("GSTIncPrice") = True Then
                                                        If cdt.Rows(0).Item("GSTExempt") = False Then
                                                            Dim tRate As Double = Val(dtGST.Rows(0).Item("TaxRateG"))
                                                            tCost *= (100 + tRate) / 100
                                                        End If
                                                    End If
                                                    dt1.Rows(iRow)("POLPrice") = tCost
                                                ElseIf Mid(tRef, 1, 1) = "A" Then
                                                    ' An "A" rule discounts the reference price, but
                                                    ' only when the result stays above cost. For
                                                    ' example, a reference price of 100 with "A10" gives
                                                    ' 90 if the cost is below 90.
                                                    If Val((dt3.Rows(iRow).Item("RefPrice") & "")) * (100 - Val(Mid(tRef, 2, 6))) / 100 > Val((dt3.Rows(iRow).Item("Cost") & "")) Then dt1.Rows(iRow)("POLPrice") = Val((dt3.Rows(iRow).Item("RefPrice") & "")) * (100 - Val(Mid(tRef, 2, 6))) / 100
                                                Else
                                                    ' With no prefix, the whole value is the discount
                                                    ' percentage. For example, "25" on a reference price
                                                    ' of 100 gives 75, again only when that exceeds
                                                    ' cost.
                                                    If Val((dt3.Rows(iRow).Item("RefPrice") & "")) * (100 - Val(Mid(tRef, 1, 6))) / 100 > Val((dt3.Rows(iRow).Item("Cost") & "")) Then dt1.Rows(iRow)("POLPrice") = Val((dt3.Rows(iRow).Item("RefPrice") & "")) * (100 - Val(Mid(tRef, 1, 6))) / 100
                                                End If
                                            End If
                                        End If
                                        ' The cost is recorded whenever the category view has
                                        ' rows, even when no category matched.
                                        dt1.Rows(iRow)("POLCost") = Val((dt3.Rows(iRow).Item("Cost") & ""))
                                    End If
                                End If
                            End If
                            ' When no rule produced a price, the reference source's own Price is
                            ' used if it is positive.
                            If Val((dt1.Rows(iRow).Item("POLPrice") & "")) = 0 And Val((dt3.Rows(iRow).Item("Price") & "")) > 0 Then
                                dt1.Rows(iRow)("POLPrice") = Val((dt3.Rows(iRow).Item("Price") & ""))
                            End If

                        Next
                    End If
                Catch ex As Exception

                End Try
            End If

            ' stockedOnly keeps only rows that ended with a positive POL price; rows with no POL
            ' price at all are dropped as well.
            If stockedOnly = True Then
                Dim dvp As DataView = dt1.DefaultView
                dvp.RowFilter = "POLPrice >0"
                dt1 = dvp.ToTable
            End If

            Dim dv1 As DataView = dt1.DefaultView
            partsDx = CreateDXFromDataTable(dv1.ToTable)
            Return partsDx

        Catch exg As Exception
            ' Any failure in the outer block is logged with the class and method name, then
            ' returned as "!" followed by the message.
            PBS.LogError(Me.GetType.Name & " : " & Reflection.MethodBase.GetCurrentMethod().Name, exg.Message)
            Return "!" & exg.Message
        End Try
    End Function


End Class
