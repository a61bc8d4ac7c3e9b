' Builds a vehicle parts list as DX text for a vehicle, group and subgroup. It fetches the parts
' from a web service, drops hidden rows, then fills price and stock figures from a local database,
' a POL server reached by HTTP POST and a reference source, and finally applies category price
' rules. Two tables carry the data: dtOL holds every part and gains pbs/pol result columns, while
' dtDX holds only identifiers for rows 0 to max. dtDX is serialized to DX, priced by another
' routine and parsed back, and row i of the result is matched to row i of dtOL. Failures come back
' as strings starting with "!", and the credentials and reference fields (rennezaUser,
' rennezaRefLocation, rennezaRefIP, rennezaRefDB) are class members read here.
Imports System.Web.Services

Partial Public Class WelriNia
    Inherits QuasaNo.JalneRio

    ''' <summary>
    ''' Returns the finished DX string or a "!" message. maxPA caps how many rows get priced (0
    ''' means no cap). showOils False drops oil and fluid rows, subcatDescription keeps one
    ''' subcategory, and stockedOnly keeps only rows that end with a POLPrice above zero.
    ''' </summary>
    Friend Function getRennezaVehiclePartsDX(ByVal vehicleID As String, ByVal groupID As String, ByVal subgroupID As String, ByVal dbLocation As String, ByVal custCode As String, ByVal rebateYN As Boolean, ByVal POLServerIP As String, ByVal LocalDBLocation As String, ByVal LocalCustCode As String, Optional ByVal WHArea As String = "", Optional ByVal RefPriceLvl As Boolean = False, Optional ByVal subcatDescription As String = "", Optional ByVal maxPA As Integer = 0, Optional ByVal showOils As Boolean = False, Optional ByVal stockedOnly As Boolean = False) As String
        Dim lockStat As String
        ' A lock status starting with "!" means the location cannot be read, and that message is
        ' returned unchanged, following the same "!" convention as the error return at the end.
        lockStat = getLockStatus(dbLocation, "READ", "")
        If Mid(lockStat, 1, 1) = "!" Then
            Return lockStat
        End If
        Dim DX As String = ""
        Dim q As New DrariLor.TeltenixASPwebservice
        ' Tells .NET to send request bodies at once instead of waiting for a 100-Continue reply
        ' from the server.
        System.Net.ServicePointManager.Expect100Continue = False

        ' Val reads only leading digits, so "1234_2" gives 1234 even before the suffix is cut, and
        ' text with no leading digits gives 0.
        Dim iVehID As Integer = Val(vehicleID)
        Dim iGroupID As Integer = Val(groupID)
        Dim iSubGroupID As Integer = Val(subgroupID)
        Dim dtOL As New DataTable
        Dim dtList As New DataTable
        Dim itmed As New DataTable
        Dim getData As Boolean
        ' getRennezaUser receives the full ID, suffix included. The "_" suffix is cut off only after
        ' this call.
        getData = getRennezaUser(vehicleID)
        ' The user name, password and account passed to PartsListC below are read only after this
        ' check succeeds.
        If getData = False Then
            Return "!OWS User Details not found..."
        End If
        vehicleID = vehicleID.Split("_")(0)
        ' The chain turns every "^" and "&" into "^" and every "<" into "`", so "A&B^C<D" becomes
        ' "A^B^C`D".
        custCode = custCode.Replace("^", "&").Replace("&", "^").Replace("<", "`")
        subcatDescription = subcatDescription.Replace("^", "&").Replace("&", "^").Replace("<", "`")
        Try
            Dim timer As New Stopwatch
            timer.Start()
            ' Table 0 is the master parts list. The DisplayOnline column added here is the flag
            ' each filter below sets before rebuilding the table.
            dtOL = q.PartsListC(rennezaUser, rennezaPwd, iVehID, iGroupID, iSubGroupID, 0, userIP, custCode, rennezaAccount).Tables(0)
            dtOL.Columns.Add("DisplayOnline", GetType(Boolean))
            Dim i As Integer
            For i = 0 To dtOL.Rows.Count - 1
                dtOL.Rows(i)("DisplayOnline") = True
            Next
            Dim tStr As String = ""

            ' Only descriptions of two or more words are tested: "Engine Oil" splits to
            ' {"engine","oil"} and is hidden, while a one-word "Oil" stays.
            If showOils = False Then
                Dim dv1 As DataView = dtOL.DefaultView
                For i = 0 To dtOL.Rows.Count - 1
                    dtOL.Rows(i)("DisplayOnline") = True
                    Dim wort() As String = LCase(dtOL.Rows(i)("subcatdescription")).Split(" ")
                    If wort.Length > 1 Then
                        If wort(wort.Length - 1) = "oil" Or wort(wort.Length - 1) = "fluid" Then
                            dtOL.Rows(i)("DisplayOnline") = False
                        End If
                    End If
                Next


                Dim dv2 As DataView = dtOL.DefaultView
                dv2.RowFilter = "DisplayOnline = true"

                ' ToTable copies only the rows that pass the filter into a new table. All
                ' filtering must finish before pricing, because pricing matches rows by position.
                dtOL = dv2.ToTable()
            End If


            Dim Brand As String = ""
            Dim SQL As String = "Select * from Brand order by Code"
            ' Reads the Brand table so that a brand's DisplayOnline flag can hide its parts.
            Dim FromDataset As DataSet = GetPBSData(SQL, "Brand", dbLocation, "", 0, False, "", "", False, "")
            Dim tDataTable As DataTable

            ' A DataSetName starting with "!" marks a failed query. In that case, or when no
            ' brands exist, brand filtering is skipped and all rows stay.
            If Mid(FromDataset.DataSetName, 1, 1) <> "!" Then
                If FromDataset.Tables.Count > 0 Then
                    tDataTable = FromDataset.Tables(0)
                    Dim dv As DataView = tDataTable.DefaultView
                    ' FindRows searches the view's sort key, so sorting by Name makes each part's
                    ' BrandNotes match the brand Name rather than its Code.
                    dv.Sort = "Name"
                    If tDataTable.Rows.Count > 0 Then
                        For k = 0 To dtOL.Rows.Count - 1
                            ' The flag is reset to True first, so a part whose brand is not found
                            ' stays visible, and a found brand passes its own flag on.
                            dtOL.Rows(k)("DisplayOnline") = True

                            Brand = dtOL.Rows(k)("BrandNotes")

                            Dim foundrows() As DataRowView = dv.FindRows(Brand)
                            If foundrows.Length > 0 Then
                                dtOL.Rows(k)("DisplayOnline") = foundrows(0)("DisplayOnline")
                            End If
                        Next
                        Dim dv2 As DataView = dtOL.DefaultView
                        dv2.RowFilter = "DisplayOnline = true"

                        dtOL = dv2.ToTable()
                    End If
                End If
            End If
            timer.Stop()

            ' A string compares greater than "" whenever it is non-empty. Only rows whose
            ' subcategory equals the given one, ignoring case, survive.
            If subcatDescription > "" Then
                For k = 0 To dtOL.Rows.Count - 1
                    If LCase(dtOL.Rows(k)("subcatdescription")) <> LCase(subcatDescription) Then
                        dtOL.Rows(k)("DisplayOnline") = False
                    End If
                Next
                Dim dv2 As DataView = dtOL.DefaultView
                dv2.RowFilter = "DisplayOnline = true"

                dtOL = dv2.ToTable()
            End If

            ' These columns are added after filtering because ToTable makes new tables. pbs
            ' columns take local database results, and pol columns take POL or reference results.
            dtOL.Columns.Add("pbsPart", GetType(String))
            dtOL.Columns.Add("pbsRefPrice", GetType(Double))
            dtOL.Columns.Add("pbsPrice", GetType(Double))
            dtOL.Columns.Add("pbsCost", GetType(Double))
            dtOL.Columns.Add("pbsInStkQty", GetType(String))
            dtOL.Columns.Add("pbsAvailable", GetType(String))
            dtOL.Columns.Add("pbsSupplier", GetType(String))

            dtOL.Columns.Add("polPart", GetType(String))
            dtOL.Columns.Add("polRefPrice", GetType(Double))
            dtOL.Columns.Add("polPrice", GetType(Double))
            dtOL.Columns.Add("polCost", GetType(Double))
            dtOL.Columns.Add("polInStkQty", GetType(String))
            dtOL.Columns.Add("polAvailable", GetType(String))
            dtOL.Columns.Add("polSupplier", GetType(String))
            dtOL.Columns.Add("polSKU", GetType(String))
            dtOL.Columns.Add("polCategory", GetType(String))
            dtOL.Columns.Add("polSubCategory", GetType(String))
            dtOL.Columns.Add("polPackSize", GetType(String))
            dtOL.Columns.Add("polUnitSale", GetType(String))
            dtOL.Columns.Add("Lne", GetType(Double))
            dtOL.Columns.Add("Status", GetType(String))
            dtOL.Columns.Add("pbsDescription", GetType(String))
            dtOL.Columns.Add("RefUID", GetType(Double))
            Dim dtDX As New DataTable
            dtDX.Columns.Add("Part")
            dtDX.Columns.Add("BarCode")
            dtDX.Columns.Add("SKU")
            dtDX.Columns.Add("Brand")
            dtDX.Columns.Add("Supplier")
            dtDX.Columns.Add("RefPrice")
            dtDX.Columns.Add("Price")
            dtDX.Columns.Add("Cost")
            dtDX.Columns.Add("InStkQty")
            dtDX.Columns.Add("Available")
            dtDX.Columns.Add("Category")
            dtDX.Columns.Add("SubCategory")
            dtDX.Columns.Add("PackSize")
            dtDX.Columns.Add("UnitSale")
            dtDX.Columns.Add("AAPI")
            dtDX.Columns.Add("Descr")
            dtDX.Columns.Add("RefUID")

            ' With 50 rows and maxPA 20, Count-1 is 49, which is above 20, so max becomes 20 and
            ' rows 0 to 20 (21 rows) are priced.
            Dim max As Integer = dtOL.Rows.Count - 1
            If maxPA > 0 And dtOL.Rows.Count - 1 > maxPA Then max = maxPA

            Dim dr As DataRow
            ' Only rows 0 to max are copied into dtDX, but dtOL keeps every row, so rows past max
            ' reach the output with empty price columns.
            For i = 0 To max

                dr = dtDX.NewRow
                dr("Part") = dtOL.Rows(i)("PartNo")
                dr("BarCode") = dtOL.Rows(i)("BarCode")
                dr("SKU") = dtOL.Rows(i)("SKU")
                dr("Brand") = dtOL.Rows(i)("BrandNotes")
                dr("AAPI") = dtOL.Rows(i)("AAPI")
                dtDX.Rows.Add(dr)
            Next
            ' Price and stock fields are sent blank, so the DX carries only identifiers for the
            ' lookup to fill in.
            For i = 0 To dtDX.Rows.Count - 1
                dtDX.Rows(i)("RefPrice") = ""
                dtDX.Rows(i)("Price") = ""
                dtDX.Rows(i)("Cost") = ""
                dtDX.Rows(i)("InStkQty") = ""
                dtDX.Rows(i)("Available") = ""
                dtDX.Rows(i)("PackSize") = ""
                dtDX.Rows(i)("UnitSale") = ""
            Next
            Dim stkDX = CreateDXFromDataTable(dtDX, 0)
            ' Uses the same escaping as custCode, so "&" and "<" cannot break the DX text or the
            ' form body built later.
            stkDX = stkDX.Replace("&", "^").Replace("<", "`")
            LocalDBLocation = LocalDBLocation.Replace("&", "^").Replace("<", "`")
            ' A local database location means pbs figures come from it first. Otherwise the branch
            ' at the Else prices against dbLocation straight into the pol columns.
            If LocalDBLocation > "" Then '  Get Pricing from Local DB:

                stkDX = GetProductPADX(stkDX, WHArea, LocalCustCode, "", LocalDBLocation, rebateYN, False, 0)
                ' The returned DX is expected to hold the same rows in the same order as the one
                ' sent, since row i of dtDX fills row i of dtOL.
                dtDX = CreateDataTableFromDX(stkDX)

                For i = 0 To max
                    dtOL.Rows(i)("PBSRefPrice") = Val(dtDX.Rows(i)("RefPrice") & "")
                    dtOL.Rows(i)("PBSPrice") = Val(dtDX.Rows(i)("Price") & "")
                    dtOL.Rows(i)("PBSCost") = Val(dtDX.Rows(i)("Cost") & "")
                    dtOL.Rows(i)("PBSInStkQty") = Trim(dtDX.Rows(i)("InStkQty") & "")
                    dtOL.Rows(i)("PBSAvailable") = Trim(dtDX.Rows(i)("Available") & "")
                    dtOL.Rows(i)("PBSPart") = Trim(dtDX.Rows(i)("Part") & "")
                    dtOL.Rows(i)("PBSDescription") = Trim(dtDX.Rows(i)("Descr") & "")
                Next

                ' With no reference location set, the POL server is also asked, so its figures
                ' fill the pol columns.
                If rennezaRefLocation = "" Then
                    For i = 0 To max
                        ' dtDX now holds local prices, so those fields are blanked again before
                        ' re-sending. The Part values kept are the ones the local lookup returned.
                        dtDX.Rows(i)("RefPrice") = ""
                        dtDX.Rows(i)("Price") = ""
                        dtDX.Rows(i)("Cost") = ""
                        dtDX.Rows(i)("InStkQty") = ""
                        dtDX.Rows(i)("Available") = ""
                        dtDX.Rows(i)("PackSize") = ""
                        dtDX.Rows(i)("UnitSale") = ""
                    Next
                    stkDX = CreateDXFromDataTable(dtDX, 0)

                    Dim polUrl As String = setProtocol(POLServerIP) & "/peachonline/peachonlineserver.aspx"
                    Dim poldata As String
                    Dim polresult As String = ""
                    poldata = "f=getproductpadx&dxpa=" & stkDX.Replace("&", "^") & " &wh=&custcode=" & custCode & "&suppcode=&lcn=" & dbLocation & "&rebate=" & rebateYN & "&area=" & WHArea & "&zzprice=False&maxpa=0"
                    ' The whole form body goes through fnPOLKey before posting, and the server
                    ' answers with a DX string.
                    poldata = fnPOLKey(poldata)

                    Using wc As New System.Net.WebClient
                        wc.Proxy = Nothing
                        wc.Headers.Add("Content-Type", "application/x-www-form-urlencoded")
                        ' ASCII encoding is used in both directions, so any non-ASCII character
                        ' becomes "?".
                        Dim byteArray() As Byte = System.Text.Encoding.ASCII.GetBytes(poldata)
                        Dim responseArray() As Byte = wc.UploadData(New Uri(polUrl), "POST", byteArray)
                        polresult = System.Text.Encoding.ASCII.GetString(responseArray)
                        stkDX = polresult
                    End Using

                    dtDX = CreateDataTableFromDX(stkDX)
                    For i = 0 To max

                        dtOL.Rows(i)("POLRefPrice") = Val(dtDX.Rows(i)("RefPrice") & "")
                        dtOL.Rows(i)("POLPrice") = Val(dtDX.Rows(i)("Price") & "")
                        dtOL.Rows(i)("POLCost") = Val(dtDX.Rows(i)("Cost") & "")

                        dtOL.Rows(i)("POLInStkQty") = Trim(dtDX.Rows(i)("InStkQty") & "")
                        dtOL.Rows(i)("POLAvailable") = Trim(dtDX.Rows(i)("Available") & "")
                        dtOL.Rows(i)("POLPackSize") = Trim(dtDX.Rows(i)("PackSize") & "")
                        dtOL.Rows(i)("POLUnitSale") = Trim(dtDX.Rows(i)("UnitSale") & "")

                        ' PBSPart and PBSDescription are overwritten by the POL result, replacing
                        ' the values from the local lookup.
                        dtOL.Rows(i)("PBSPart") = Trim(dtDX.Rows(i)("Part") & "")
                        dtOL.Rows(i)("PBSDescription") = Trim(dtDX.Rows(i)("Descr") & "")
                    Next

                End If
            Else '  Get Pricing from POL:
                ' Without a local database, the lookup runs against dbLocation with custCode, and
                ' its results count as the pol figures.
                stkDX = GetProductPADX(stkDX, WHArea, custCode, "", dbLocation, rebateYN, False, 0)
                dtDX = CreateDataTableFromDX(stkDX)

                For i = 0 To max
                    dtOL.Rows(i)("POLRefPrice") = Val(dtDX.Rows(i)("RefPrice") & "")
                    dtOL.Rows(i)("POLPrice") = Val(dtDX.Rows(i)("Price") & "")
                    dtOL.Rows(i)("POLCost") = Val(dtDX.Rows(i)("Cost") & "")
                    dtOL.Rows(i)("POLInStkQty") = Trim(dtDX.Rows(i)("InStkQty") & "")
                    dtOL.Rows(i)("POLAvailable") = Trim(dtDX.Rows(i)("Available") & "")
                    dtOL.Rows(i)("POLPackSize") = Trim(dtDX.Rows(i)("PackSize") & "")
                    dtOL.Rows(i)("POLUnitSale") = Trim(dtDX.Rows(i)("UnitSale") & "")

                    dtOL.Rows(i)("PBSPart") = Trim(dtDX.Rows(i)("Part") & "")
                    dtOL.Rows(i)("PBSDescription") = Trim(dtDX.Rows(i)("Descr") & "")
                Next
            End If
            ' The reference stage runs after either branch. It fills gaps in the pol columns, then
            ' derives prices from category rules.
            If rennezaRefLocation > "" Then

                For i = 0 To dtDX.Rows.Count - 1
                    dtDX.Rows(i)("RefPrice") = ""
                    dtDX.Rows(i)("Price") = ""
                    dtDX.Rows(i)("Cost") = ""
                    dtDX.Rows(i)("InStkQty") = ""
                    dtDX.Rows(i)("Available") = ""
                    dtDX.Rows(i)("PackSize") = ""
                    dtDX.Rows(i)("UnitSale") = ""
                Next
                stkDX = CreateDXFromDataTable(dtDX, 0)
                'Get Pricing from Ref P&A db

                Dim refprcLvl As String = ""
                ' The customer code is sent as the price level only when RefPriceLvl is True.
                ' Otherwise an empty level is sent.
                If RefPriceLvl = True Then refprcLvl = custCode
                ' A host with no "." is handled by the in-process GetRefProductPADX call. Any
                ' other host is reached by HTTP POST, like the POL request above.
                If InStr(rennezaRefIP, ".") = 0 Then
                    stkDX = GetRefProductPADX(stkDX, rennezaRefLocation, rennezaRefDB, refprcLvl, 0)
                Else

                    Dim polUrl As String = setProtocol(rennezaRefIP) & "/peachonline/peachonlineserver.aspx"
                    Dim poldata As String
                    Dim polresult As String = ""
                    poldata = "f=getrefproductpadx&dxpa=" & stkDX.Replace("&", "^") & "&lcn=" & rennezaRefLocation & "&db=" & rennezaRefDB & "&custcode=" & refprcLvl & "&maxpa=" & "0"
                    poldata = fnPOLKey(poldata)

                    Using wc As New System.Net.WebClient
                        wc.Proxy = Nothing
                        wc.Headers.Add("Content-Type", "application/x-www-form-urlencoded")
                        Dim byteArray() As Byte = System.Text.Encoding.ASCII.GetBytes(poldata)
                        Dim responseArray() As Byte = wc.UploadData(New Uri(polUrl), "POST", byteArray)
                        polresult = System.Text.Encoding.ASCII.GetString(responseArray)
                        stkDX = polresult
                    End Using

                End If
                dtDX = CreateDataTableFromDX(stkDX)
                For i = 0 To max
                    If Val(dtDX.Rows(i)("RefPrice") & "") > 0 Then
                        ' Reference data is copied only into rows that still have no POL reference
                        ' price, so earlier local or POL results take priority.
                        If Val(dtOL.Rows(i)("POLRefPrice") & "") = 0 Then
                            dtOL.Rows(i)("POLInStkQty") = Trim(dtDX.Rows(i)("InStkQty") & "")
                            dtOL.Rows(i)("POLAvailable") = Trim(dtDX.Rows(i)("Available") & "")
                            dtOL.Rows(i)("POLPackSize") = Trim(dtDX.Rows(i)("PackSize") & "")
                            dtOL.Rows(i)("POLUnitSale") = Trim(dtDX.Rows(i)("UnitSale") & "")
                            dtOL.Rows(i)("POLPart") = Trim(dtDX.Rows(i)("Part") & "")
                            dtOL.Rows(i)("POLRefPrice") = Val(dtDX.Rows(i)("RefPrice") & "")
                            dtOL.Rows(i)("POLPrice") = Val(dtDX.Rows(i)("Price") & "")
                            dtOL.Rows(i)("RefUID") = Val(dtDX.Rows(i)("RefUID") & "")
                        End If
                    End If
                Next

                ' Any exception in category pricing is caught and ignored. Rows already handled
                ' keep their values and the method still returns its DX.
                Try
                    Dim dtCust As DataTable
                    Dim dtCateg As DataTable
                    Dim SQL7 As String
                    Dim dsCateg As DataView
                    ' A string compares greater than "." when it is non-empty and starts with a
                    ' character above "." (letters, digits). Otherwise the customer and categories
                    ' come from dbLocation with custCode.
                    If LocalDBLocation > "." And LocalCustCode > "." Then
                        SQL7 = "Select CustCode,CustomerType,GSTExempt from Customer where CustCode = '" & LocalCustCode.Replace("'", "''") & "'"
                        dtCust = GetPBSData(SQL7, "Customer", LocalDBLocation, "", 0, False, "", "", False, "").Tables(0)
                        SQL7 = "Select * from Category Order By Category, SubCategory"
                        dtCateg = GetPBSData(SQL7, "Category", LocalDBLocation, "", 0, False, "", "", False, "").Tables(0)
                    Else
                        SQL7 = "Select CustCode,CustomerType,GSTExempt from Customer where CustCode = '" & custCode.Replace("'", "''") & "'"
                        dtCust = GetPBSData(SQL7, "Customer", dbLocation, "", 0, False, "", "", False, "").Tables(0)
                        SQL7 = "Select * from Category Order By Category, SubCategory"
                        dtCateg = GetPBSData(SQL7, "Category", dbLocation, "", 0, False, "", "", False, "").Tables(0)
                    End If

                    ' Rules apply only when the customer exists and categories are defined. Tax
                    ' settings are always read from dbLocation, even when the customer came from
                    ' the local database.
                    If dtCateg.Rows.Count > 0 And dtCust.Rows.Count > 0 Then
                        dsCateg = New DataView(dtCateg)
                        dsCateg.Sort = "Category,SubCategory"
                        Dim dtRate As DataTable = GetPBSData("Select TaxRateG,  GSTIncPrice from PBSInfo", "PBSInfo", dbLocation, "", 0, False, "", "", False, "").Tables(0)

                        For i = 0 To max
                            If Val(dtDX.Rows(i)("RefPrice") & "") > 0 Then
                                ' Only rows that have a reference price but still no POL price are
                                ' repriced. POLPrice is reset to 0 so that a rule that fails its
                                ' cost check leaves it unset.
                                If Val(dtOL.Rows(i)("POLPrice") & "") = 0 Then
                                    dtOL.Rows(i)("POLPart") = Trim(dtDX.Rows(i)("Part") & "")
                                    dtOL.Rows(i)("POLRefPrice") = Val(dtDX.Rows(i)("RefPrice") & "")
                                    dtOL.Rows(i)("POLPrice") = 0
                                    If dsCateg.Count > 0 Then
                                        Dim iPos As Integer = dsCateg.Find(New Object() {Trim(dtDX.Rows(i)("Category") & ""), Trim(dtDX.Rows(i)("SubCategory") & "")})
                                        If iPos > -1 Then
                                            ' The price level column follows CustomerType: "T"
                                            ' uses PriceLvl02, "D" uses PriceLvl03, and any other
                                            ' type uses PriceLvl01.
                                            Dim sPriceDisc As String = Trim(dsCateg.Item(iPos).Item("PriceLvl01") & "")
                                            If dtCust.Rows(0)("CustomerType") = "T" Then
                                                sPriceDisc = Trim(dsCateg.Item(iPos).Item("PriceLvl02") & "")
                                            End If
                                            If dtCust.Rows(0)("CustomerType") = "D" Then
                                                sPriceDisc = Trim(dsCateg.Item(iPos).Item("PriceLvl03") & "")
                                            End If
                                            If Trim(sPriceDisc) > "" Then
                                                If Mid(sPriceDisc, 1, 1) = "X" Then
                                                    ' An "X" rule marks cost up: cost 40 with "X25"
                                                    ' gives 40*125/100 = 50, and a 15% tax rate with
                                                    ' tax-inclusive prices for a non-exempt customer
                                                    ' gives 57.5. No check against cost is made here.
                                                    Dim tPrice As Double = Val(dtDX.Rows(i)("Cost") & "") * (100 + Val((Mid(sPriceDisc, 2, 6)))) / 100
                                                    If dtRate.Rows(0)("GSTIncPrice") = True Then
                                                        If dtCust.Rows(0)("GSTExempt") = False Then
                                                            Dim pGSTRate As Double = Val(dtRate.Rows(0)("TaxRateG"))
                                                            tPrice = tPrice * ((100 + pGSTRate) / 100)
                                                        End If
                                                    End If
                                                    dtOL.Rows(i)("POLPrice") = tPrice
                                                ElseIf Mid(sPriceDisc, 1, 1) = "A" Then
                                                    ' An "A" rule discounts the reference price:
                                                    ' RefPrice 100 with "A10" gives 90, which is used
                                                    ' only if above cost. With cost 95, POLPrice stays 0
                                                    ' for the fallback below.
                                                    If (Val(dtDX.Rows(i)("RefPrice") & "") * (100 - Val((Mid(sPriceDisc, 2, 6)))) / 100 > Val(dtDX.Rows(i)("Cost") & "")) Then
                                                        dtOL.Rows(i)("POLPrice") = Val(dtDX.Rows(i)("RefPrice") & "") * (100 - Val((Mid(sPriceDisc, 2, 6)))) / 100
                                                    End If
                                                Else
                                                    ' With no letter prefix the whole value is the
                                                    ' discount: "15" on RefPrice 100 gives 85, again
                                                    ' used only if it beats cost.
                                                    If (Val(dtDX.Rows(i)("RefPrice") & "") * (100 - Val((Mid(sPriceDisc, 1, 6)))) / 100 > Val(dtDX.Rows(i)("Cost") & "")) Then
                                                        dtOL.Rows(i)("POLPrice") = Val(dtDX.Rows(i)("RefPrice") & "") * (100 - Val((Mid(sPriceDisc, 1, 6)))) / 100
                                                    End If
                                                End If
                                            End If

                                        End If
                                        ' POLCost takes the reference cost whenever any category
                                        ' exists, even if this row's category and subcategory were
                                        ' not found.
                                        dtOL.Rows(i)("POLCost") = Val(dtDX.Rows(i)("Cost") & "")
                                    End If

                                End If
                            End If
                            ' This fallback runs for every row 0 to max. A row still priced at 0
                            ' takes the reference source's own Price when that price is positive.
                            If Val(dtOL.Rows(i)("POLPrice") & "") = 0 And Val(dtDX.Rows(i)("Price") & "") > 0 Then
                                dtOL.Rows(i)("POLPrice") = Val(dtDX.Rows(i)("Price") & "")
                            End If
                        Next
                    End If
                Catch ex As Exception

                End Try
            End If

            ' Rows whose POLPrice is 0 or empty fail "POLPrice >0", and that includes every
            ' unpriced row past max.
            If stockedOnly = True Then
                Dim dv3 As DataView = dtOL.DefaultView
                dv3.RowFilter = "POLPrice >0"

                dtOL = dv3.ToTable()
            End If
            Dim dv7 As DataView = dtOL.DefaultView
            Dim dt7 = dv7.ToTable()

            ' The DX carries every column of dtOL, both the part fields and the added
            ' pbs/pol/Status/RefUID columns, unpriced ones included.
            DX = CreateDXFromDataTable(dt7, 0)
            Return DX

        Catch ex As Exception
            ' Errors are logged with class and method name, and the message goes back with a "!"
            ' prefix so callers can tell it apart from DX data.
            LogError(Me.GetType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod.Name, ex.Message)
            Return "!" & ex.Message
        End Try

    End Function

End Class
