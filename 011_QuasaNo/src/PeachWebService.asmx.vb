' Fills customer-specific prices into a caller's product DataTable, one row per part. It first
' reads shop settings from the Info, PBSInfo and BusInfo tables and the customer's row. Each read
' goes through GetPBSData when ServerIP is empty, or through getServerData with a request string
' passed through fnPOLKey otherwise. Each product is then found by Seek in the Product table of
' PBS.Mdb, opened through DAO. A row's price passes through CalcPriceDR, then matching CustPrce
' special prices via SpecPriceArrayDR, then a lower promotion price, then the customer's rebate.
' Failures are reported through a TableName that starts with "!".
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Data
Imports System.Web
Imports System.Net.Mail

Imports Microsoft.Office.Interop
Imports System.Runtime.InteropServices
Imports System.Security.Cryptography
Imports Microsoft.Office.Interop.Access.Dao
Imports Microsoft.VisualBasic
Imports System.IO.Compression
Imports System.Reflection
Imports Microsoft.Reporting.WebForms

Partial Public Class JalneRio

    ''' <summary>
    ''' Adds any missing result columns to dtProduct, fills them for every row whose part is not
    ''' blank, and returns the same table instance. Rows need a "part" column. Promo and future
    ''' columns are added and filled only when PromoYN or FuturePricing is set. PricingDate is used
    ''' only when IsDate accepts it. Class-level CustomerDisc and QtyPriceLevels are reset for each
    ''' row; whatever QtyPriceLevels holds after the pricing calls is copied to PricingLevels.
    ''' </summary>
    Friend Function GetCustomerPricingDT(ByVal dtProduct As DataTable, ByVal DBLocation As String, ByVal CustCode As String, ByVal RebateYN As Boolean, ByVal PromoYN As Boolean, Optional ByVal F8Only As Boolean = False, Optional ByVal ServerIP As String = "", Optional ByVal showqtypriceYN As Boolean = False, Optional ByVal PricingDate As String = "", Optional ByVal FuturePricing As Boolean = False) As DataTable
        Dim sql As String = ""
        Dim pbsData As DataTable
        Dim customerdv As DataTable
        Dim custpricedv As DataTable
        Dim pbsdv As DataTable
        Dim busdv As DataTable
        Dim wmsg As String
        Dim targetF8 As Double
        Dim wdb As Database
        Dim wrs As Recordset
        ' pbsData row 0 supplies the PriceLvl switch read when the CustPrce group key is chosen,
        ' and PbsDate, the default promotion date. The whole table is also passed to both pricing
        ' helpers.
        sql = "Select PbsDate, PriceLvl, PrntRetail, BaseCost, QtyPrice, PriceLvl2,CsgnYN, CsgnWH "
        sql += "from Info"

        ' These three settings reads run before the Try block, so their exceptions reach the
        ' caller instead of being reported through TableName.
        If ServerIP = "" Then
            pbsData = GetPBSData(sql, "Info", DBLocation).Tables(0)
        Else
            ' The remote request sends the SQL and the caller's location string in a key/value
            ' query string, with an empty serverIP. fnPOLKey transforms the whole string before
            ' getServerData receives it.
            Dim wsql As String = "f=getpbsdatadx&sql=" & sql & "&lcn=" & DBLocation & "&db=pbs.mdb&serverIP=&typData=true"
            wsql = fnPOLKey(wsql)
            pbsData = getServerData(ServerIP, wsql).Tables(0)
        End If

        ' Only PriceBySupplier is read directly here, when the group key is chosen. The other
        ' PBSInfo columns reach CalcPriceDR and SpecPriceArrayDR through pbsdv.
        sql = "Select TaxRateG, Pos, RefPriceB, GSTIncPrice, CurrentCostAsBase, PriceBySupplier, PriceDecimal,CustomerPart from PBSInfo"
        If ServerIP = "" Then
            pbsdv = GetPBSData(sql, "PBSInfo", DBLocation).Tables(0)
        Else
            Dim wsql As String = "f=getpbsdatadx&sql=" & sql & "&lcn=" & DBLocation & "&db=pbs.mdb&serverIP=&typData=true"
            wsql = fnPOLKey(wsql)
            pbsdv = getServerData(ServerIP, wsql).Tables(0)
        End If

        ' BusInfo values are not read in this method and are only handed on to the two pricing
        ' helpers.
        sql = "Select UseLowestPriceAS,FixedPriceUsePriceLvl,ShowSODate from BusInfo"
        If ServerIP = "" Then
            busdv = GetPBSData(sql, "BusInfo", DBLocation).Tables(0)
        Else
            Dim wsql As String = "f=getpbsdatadx&sql=" & sql & "&lcn=" & DBLocation & "&db=pbs.mdb&serverIP=&typData=true"
            wsql = fnPOLKey(wsql)
            busdv = getServerData(ServerIP, wsql).Tables(0)
        End If
        ' SrvLocation keeps the location exactly as passed, for the remote requests below. The
        ' local reads and the DAO open use DBLocation after it has been turned into a folder path.
        Dim SrvLocation As String = DBLocation
        Try
            ' A location starting with "./" is taken relative to the application's base directory,
            ' and forward slashes become backslashes; for example "./data/shop" becomes
            ' BaseDirectory & "data\shop".
            If Mid(DBLocation, 1, 2) = "./" Then
                DBLocation = AppDomain.CurrentDomain.BaseDirectory & Mid(DBLocation, 3, Len(DBLocation) - 2)
                DBLocation = DBLocation.Replace("/", "\")
            End If
            ' A non-empty location with no backslash is treated as a dotted path, with every dot
            ' replaced by a backslash. "c:.pbsvb" becomes "c:\pbsvb", and a name with no dot, such
            ' as "shop", becomes "\shop".
            If DBLocation > "" And InStr(DBLocation, "\") = 0 Then
                If InStr(DBLocation, ".") = 0 Then
                    DBLocation = "\" & DBLocation
                End If
                For counter = 1 To Len(DBLocation)
                    If Mid(DBLocation, counter, 1) = "." Then
                        Mid(DBLocation, counter, 1) = "\"
                    End If
                Next
            End If
            ' An empty location falls back to the fixed folder c:\pbsvb.
            If DBLocation = "" Then
                DBLocation = "c:\pbsvb"
            End If
            ' The DAO arguments open the database non-exclusive and read-only, with the password
            ' from dbPwd in the connect string.
            wdb = DBEngine.OpenDatabase(DBLocation & "\PBS.Mdb", False, True, ";pwd=" & dbPwd)
            ' A table-type recordset with the Part index set is required for the Seek calls in the
            ' row loop. Both wrs and wdb must be closed on every exit path, which the three
            ' returns below do.
            wrs = wdb.OpenRecordset("Product")
            wrs.Index = "Part"

            ' Single quotes in CustCode are doubled so the code can sit inside the quoted SQL
            ' literal. Only the first returned row is ever used.
            sql = "Select CustCode, PriceLvl, PriceAs, PriceAs2,PromoAS, Rebate, GSTExempt, NoPromo, PriceLastInvoiced,OverRideF8,PrimarySupplierPriceF,EnforcePriceF from Customer where Custcode = '" & Replace(CustCode, "'", "''") & "'"
            If ServerIP = "" Then
                customerdv = GetPBSData(sql, "Customer", DBLocation).Tables(0)
            Else
                Dim wsql As String = "f=getpbsdatadx&sql=" & sql & "&lcn=" & SrvLocation & "&db=pbs.mdb&serverIP=&typData=true"
                wsql = fnPOLKey(wsql)
                customerdv = getServerData(ServerIP, wsql).Tables(0)
            End If
            ' The customer check comes before any columns are added. An unknown customer therefore
            ' returns the table with its columns unchanged, marked only by the "! Customer not
            ' found" TableName.
            If customerdv.Rows.Count = 0 Then
                wrs.Close()
                wdb.Close()
                dtProduct.TableName = "! Customer not found"
                Return dtProduct
            End If

            ' CustSpecialPriceOverPQty is a class-level flag and is not read again in this method.
            ' It is reset first so a value from an earlier call does not survive when userlist has
            ' no such option row.
            CustSpecialPriceOverPQty = False
            Dim wrsPQty As Recordset
            wrsPQty = wdb.OpenRecordset("Select top 1 [value] from userlist where field = 'option_CustSpecialPriceOverPQty'")
            If wrsPQty.RecordCount > 0 Then
                CustSpecialPriceOverPQty = PBS.fnTrue(wrsPQty.Fields("Value").Value & "")
            End If
            wrsPQty.Close()


            Dim rows As Integer = 0
            ' Each column is added only when missing, so the same table can be priced again
            ' without a duplicate-column error. The types fixed here decide how later assignments
            ' are stored.
            If dtProduct.Columns.Contains("CustomerPrice") = False Then
                dtProduct.Columns.Add("CustomerPrice", Type.GetType("System.Double"))
            End If

            If dtProduct.Columns.Contains("F8Price") = False Then
                dtProduct.Columns.Add("F8Price", Type.GetType("System.Double"))
            End If
            If dtProduct.Columns.Contains("F8Found") = False Then
                dtProduct.Columns.Add("F8Found", Type.GetType("System.Boolean"))
            End If

            If dtProduct.Columns.Contains("Price1") = False Then
                dtProduct.Columns.Add("Price1", Type.GetType("System.Double"))
            End If
            If dtProduct.Columns.Contains("Price2") = False Then
                dtProduct.Columns.Add("Price2", Type.GetType("System.Double"))
            End If
            If dtProduct.Columns.Contains("Price3") = False Then
                dtProduct.Columns.Add("Price3", Type.GetType("System.Double"))
            End If
            If dtProduct.Columns.Contains("Price4") = False Then
                dtProduct.Columns.Add("Price4", Type.GetType("System.Double"))
            End If
            If dtProduct.Columns.Contains("Price5") = False Then
                dtProduct.Columns.Add("Price5", Type.GetType("System.Double"))
            End If
            If dtProduct.Columns.Contains("Price6") = False Then
                dtProduct.Columns.Add("Price6", Type.GetType("System.Double"))
            End If
            If dtProduct.Columns.Contains("AveCost") = False Then
                dtProduct.Columns.Add("AveCost", Type.GetType("System.Double"))
            End If
            If dtProduct.Columns.Contains("LastCost") = False Then
                dtProduct.Columns.Add("LastCost", Type.GetType("System.Double"))
            End If
            If dtProduct.Columns.Contains("CurrCost") = False Then
                dtProduct.Columns.Add("CurrCost", Type.GetType("System.Double"))
            End If
            If dtProduct.Columns.Contains("TaxCode") = False Then
                dtProduct.Columns.Add("TaxCode", Type.GetType("System.String"))
            End If
            If dtProduct.Columns.Contains("GrpCode") = False Then
                dtProduct.Columns.Add("GrpCode", Type.GetType("System.String"))
            End If
            If dtProduct.Columns.Contains("SubGroup") = False Then
                dtProduct.Columns.Add("SubGroup", Type.GetType("System.String"))
            End If
            If dtProduct.Columns.Contains("PriceLvl") = False Then
                dtProduct.Columns.Add("PriceLvl", Type.GetType("System.String"))
            End If
            If dtProduct.Columns.Contains("FixPrice") = False Then
                dtProduct.Columns.Add("FixPrice", Type.GetType("System.Boolean"))
            End If
            If dtProduct.Columns.Contains("PQty1") = False Then
                dtProduct.Columns.Add("PQty1", Type.GetType("System.Double"))
            End If
            If dtProduct.Columns.Contains("PQty2") = False Then
                dtProduct.Columns.Add("PQty2", Type.GetType("System.Double"))
            End If
            If dtProduct.Columns.Contains("PQty3") = False Then
                dtProduct.Columns.Add("PQty3", Type.GetType("System.Double"))
            End If
            If dtProduct.Columns.Contains("PQty4") = False Then
                dtProduct.Columns.Add("PQty4", Type.GetType("System.Double"))
            End If
            If dtProduct.Columns.Contains("PQty5") = False Then
                dtProduct.Columns.Add("PQty5", Type.GetType("System.Double"))
            End If
            If dtProduct.Columns.Contains("PQty6") = False Then
                dtProduct.Columns.Add("PQty6", Type.GetType("System.Double"))
            End If

            If dtProduct.Columns.Contains("F8PriceLevels") = False Then
                dtProduct.Columns.Add("F8PriceLevels", Type.GetType("System.String"))
            End If
            If dtProduct.Columns.Contains("PricingLevels") = False Then
                dtProduct.Columns.Add("PricingLevels", Type.GetType("System.String"))
            End If
            If dtProduct.Columns.Contains("CustomerPart") = False Then
                dtProduct.Columns.Add("CustomerPart", Type.GetType("System.String"))
            End If
            If dtProduct.Columns.Contains("Brand") = False Then
                dtProduct.Columns.Add("Brand", Type.GetType("System.String"))
            End If
            If dtProduct.Columns.Contains("PrefSupp") = False Then
                dtProduct.Columns.Add("PrefSupp", Type.GetType("System.String"))
            End If
            ' The Promo and ProStDate/ProFinDate columns exist only under PromoYN. The Future
            ' columns exist only under FuturePricing. The row loop writes each group under the
            ' same flag, so the flags must match.
            If PromoYN Then
                If dtProduct.Columns.Contains("Promo1") = False Then
                    dtProduct.Columns.Add("Promo1", Type.GetType("System.Double"))
                End If
                If dtProduct.Columns.Contains("Promo2") = False Then
                    dtProduct.Columns.Add("Promo2", Type.GetType("System.Double"))
                End If
                If dtProduct.Columns.Contains("Promo3") = False Then
                    dtProduct.Columns.Add("Promo3", Type.GetType("System.Double"))
                End If
                If dtProduct.Columns.Contains("Promo4") = False Then
                    dtProduct.Columns.Add("Promo4", Type.GetType("System.Double"))
                End If
                If dtProduct.Columns.Contains("Promo5") = False Then
                    dtProduct.Columns.Add("Promo5", Type.GetType("System.Double"))
                End If
                If dtProduct.Columns.Contains("Promo6") = False Then
                    dtProduct.Columns.Add("Promo6", Type.GetType("System.Double"))
                End If
                If dtProduct.Columns.Contains("ProStDate") = False Then
                    dtProduct.Columns.Add("ProStDate", Type.GetType("System.DateTime"))
                End If
                If dtProduct.Columns.Contains("ProFinDate") = False Then
                    dtProduct.Columns.Add("ProFinDate", Type.GetType("System.DateTime"))
                End If
            End If

            If FuturePricing Then
                If dtProduct.Columns.Contains("FutStartDT") = False Then
                    dtProduct.Columns.Add("FutStartDT", Type.GetType("System.DateTime"))
                End If
                If dtProduct.Columns.Contains("Future1") = False Then
                    dtProduct.Columns.Add("Future1", Type.GetType("System.Double"))
                End If
                If dtProduct.Columns.Contains("Future2") = False Then
                    dtProduct.Columns.Add("Future2", Type.GetType("System.Double"))
                End If
                If dtProduct.Columns.Contains("Future3") = False Then
                    dtProduct.Columns.Add("Future3", Type.GetType("System.Double"))
                End If
                If dtProduct.Columns.Contains("Future4") = False Then
                    dtProduct.Columns.Add("Future4", Type.GetType("System.Double"))
                End If
                If dtProduct.Columns.Contains("Future5") = False Then
                    dtProduct.Columns.Add("Future5", Type.GetType("System.Double"))
                End If
                If dtProduct.Columns.Contains("Future6") = False Then
                    dtProduct.Columns.Add("Future6", Type.GetType("System.Double"))
                End If
                If dtProduct.Columns.Contains("FutCost") = False Then
                    dtProduct.Columns.Add("FutCost", Type.GetType("System.Double"))
                End If
            End If

            ' Special prices are gathered for the customer's own code, for the PriceAs and
            ' PriceAs2 codes, and for rows whose PromoCode equals the customer's PromoAS. Each
            ' extra code is added only when it is not blank, and every value is quote-escaped.
            Dim wsql1 As String = "SELECT CustCode,Group,SubGroup,Disc,GrpPrice,Part,Price,QtyPrice,RefPrice,StartDate,EndDate,PromoCode,Brand,Note,CustPart FROM CustPrce "
            wsql1 += "WHERE (CustCode = '" & Replace(Trim(customerdv.Rows(0)!CustCode & ""), "'", "''") & "'"
            If Trim(customerdv.Rows(0)!PriceAs & "") > "" Then
                wsql1 = wsql1 & " or CustCode = '" & Replace(Trim(customerdv.Rows(0)!PriceAs & ""), "'", "''") & "'"
            End If
            If Trim(customerdv.Rows(0)!PriceAs2 & "") > "" Then
                wsql1 = wsql1 & " or CustCode = '" & Replace(Trim(customerdv.Rows(0)!PriceAs2 & ""), "'", "''") & "'"
            End If
            If Trim(customerdv.Rows(0)!PromoAs & "") > "" Then
                wsql1 += " or PromoCode = '" & Replace(Trim(customerdv.Rows(0)!PromoAS & ""), "'", "''") & "'"
            End If
            wsql1 += ")"

            ' The sort puts each part's rows together and orders quantity breaks by numeric
            ' QtyPrice, with a blank treated as 0 by val. The later CustPart loop relies on this
            ' order: the last non-blank CustPart in it wins.
            wsql1 += " ORDER BY  Part, [Group] ASC, SubGroup,Brand, val(QtyPrice & '') ASC"
            sql = wsql1

            If ServerIP = "" Then
                custpricedv = GetPBSData(sql, "CustPrce", DBLocation).Tables(0)
            Else
                Dim wsql As String = "f=getpbsdatadx&sql=" & sql & "&lcn=" & SrvLocation & "&db=pbs.mdb&serverIP=&typData=true"
                wsql = fnPOLKey(wsql)
                custpricedv = getServerData(ServerIP, wsql).Tables(0)
            End If
            ' wsqldtVW gets a new RowFilter for each product. The four copies each carry one sort
            ' column so Find can test whether a key exists. Find returns -1 for no match. Using
            ' copies keeps those lookups unaffected by the filter on wsqldtVW.
            Dim wsqldtVW As DataView = custpricedv.DefaultView
            Dim wsqlPartDtVW As DataView = custpricedv.Copy.DefaultView
            wsqlPartDtVW.Sort = "Part"
            Dim wsqlGroupDtVW As DataView = custpricedv.Copy.DefaultView
            wsqlGroupDtVW.Sort = "Group"
            Dim wsqlSubGroupDtVW As DataView = custpricedv.Copy.DefaultView
            wsqlSubGroupDtVW.Sort = "SubGroup"
            Dim wsqlBrandDtVW As DataView = custpricedv.Copy.DefaultView
            wsqlBrandDtVW.Sort = "Brand"

            targetF8 = 0
            Dim pricllvl As String = ""
            Dim custItem As String = ""

            ' Rows with a blank part are skipped entirely and keep whatever values their result
            ' columns already held.
            For rows = 0 To dtProduct.Rows.Count - 1
                If Trim(dtProduct.Rows(rows)!part & "") > "" Then
                    Dim price1 As Double = 0
                    wrs.Seek("=", dtProduct.Rows(rows)!part)

                    If wrs.NoMatch = False Then
                        ' Reset for every product so a discount or quantity-level text set by the
                        ' helpers for an earlier product does not carry over.
                        CustomerDisc = ""
                        QtyPriceLevels = ""

                        pricllvl = ""
                        custItem = ""

                        ' PriceMultiplier is passed to both pricing helpers and is not read again
                        ' in this method.
                        Dim PriceMultiplier As Single = 1.0R
                        targetF8 = 0

                        ' drRowV is taken by position from DefaultView, while results are written
                        ' through dtProduct.Rows(rows). The two refer to the same row only when
                        ' the caller's DefaultView has no sort or filter.
                        Dim drRowV As DataRowView = dtProduct.DefaultView(rows)

                        ' Val on the field text turns a Null or blank value into 0, and text
                        ' fields are trimmed. FixPrice and the date fields are copied as stored,
                        ' so they can hold DBNull.
                        drRowV!Price1 = Val(wrs.Fields("Price1").Value & "")
                        drRowV!Price2 = Val(wrs.Fields("Price2").Value & "")
                        drRowV!Price3 = Val(wrs.Fields("Price3").Value & "")
                        drRowV!Price4 = Val(wrs.Fields("Price4").Value & "")
                        drRowV!Price5 = Val(wrs.Fields("Price5").Value & "")
                        drRowV!Price6 = Val(wrs.Fields("Price6").Value & "")
                        drRowV!AveCost = Val(wrs.Fields("AveCost").Value & "")
                        drRowV!LastCost = Val(wrs.Fields("LastCost").Value & "")
                        drRowV!CurrCost = Val(wrs.Fields("CurrCost").Value & "")
                        drRowV!GrpCode = Trim(wrs.Fields("GrpCode").Value & "")
                        drRowV!SubGroup = Trim(wrs.Fields("SubGroup").Value & "")
                        drRowV!PriceLvl = Trim(wrs.Fields("PriceLvl").Value & "")
                        drRowV!TaxCode = Trim(wrs.Fields("TaxCode").Value & "")
                        drRowV!FixPrice = wrs.Fields("FixPrice").Value

                        drRowV!Brand = Trim(wrs.Fields("Brand").Value & "")
                        drRowV!PrefSupp = Trim(wrs.Fields("PrefSupp").Value & "")
                        drRowV!PQty1 = Val(wrs.Fields("PQty1").Value & "")
                        drRowV!PQty2 = Val(wrs.Fields("PQty2").Value & "")
                        drRowV!PQty3 = Val(wrs.Fields("PQty3").Value & "")
                        drRowV!PQty4 = Val(wrs.Fields("PQty4").Value & "")
                        drRowV!PQty5 = Val(wrs.Fields("PQty5").Value & "")
                        drRowV!PQty6 = Val(wrs.Fields("PQty6").Value & "")

                        If PromoYN Then
                            drRowV!Promo1 = Val(wrs.Fields("Promo1").Value & "")
                            drRowV!Promo2 = Val(wrs.Fields("Promo2").Value & "")
                            drRowV!Promo3 = Val(wrs.Fields("Promo3").Value & "")
                            drRowV!Promo4 = Val(wrs.Fields("Promo4").Value & "")
                            drRowV!Promo5 = Val(wrs.Fields("Promo5").Value & "")
                            drRowV!Promo6 = Val(wrs.Fields("Promo6").Value & "")
                            drRowV!ProStDate = wrs.Fields("ProStDate").Value
                            drRowV!ProFinDate = wrs.Fields("ProFinDate").Value
                        End If

                        If FuturePricing Then
                            drRowV!Future1 = Val(wrs.Fields("Future1").Value & "")
                            drRowV!Future2 = Val(wrs.Fields("Future2").Value & "")
                            drRowV!Future3 = Val(wrs.Fields("Future3").Value & "")
                            drRowV!Future4 = Val(wrs.Fields("Future4").Value & "")
                            drRowV!Future5 = Val(wrs.Fields("Future5").Value & "")
                            drRowV!Future6 = Val(wrs.Fields("Future6").Value & "")
                            drRowV!FutCost = Val(wrs.Fields("FutCost").Value & "")
                            drRowV!FutStartDt = wrs.Fields("FutStartDT").Value
                        End If

                        ' The starting price is the product's Price1 just copied in. If
                        ' CalcPriceDR returns 0, that list price stays; any non-zero result
                        ' replaces it.
                        price1 = Val(dtProduct.Rows(rows)!price1 & "")
                        Dim stwatch As New Stopwatch
                        stwatch.Start()

                        Dim price As Double = 0
                        price = CalcPriceDR(customerdv.Rows(0)!PriceLvl & "", price1, pbsData, drRowV, customerdv, pbsdv, busdv, PriceMultiplier, PricingDate, FuturePricing)
                        If price <> 0 Then
                            price1 = price
                        End If

                        stwatch.Stop()


                        If wsqldtVW.Count > 0 Then
                            Dim stwatch1 As New Stopwatch
                            stwatch1.Start()

                            ' Each f_ value is the Find index in its sorted copy, or -1. Only
                            ' whether a value is 0 or more matters below, because it decides which
                            ' keys enter the row filter.
                            Dim f_group As Integer = -1
                            Dim f_subgroup As Integer = -1
                            Dim f_part As Integer = -1
                            Dim f_brand As Integer = -1

                            f_part = wsqlPartDtVW.Find(drRowV("Part") & "")

                            ' The CustPrce Group column is matched against one of three product
                            ' fields. It is the product's PriceLvl when Info.PriceLvl is on,
                            ' otherwise PrefSupp when PBSInfo.PriceBySupplier is on, otherwise
                            ' GrpCode. For example, with both switches off, a product in group
                            ' "HW" matches CustPrce rows whose Group is "HW".
                            If pbsData.Rows(0)!PriceLvl = True Then
                                pricllvl = Trim(drRowV("PriceLvl") & "")
                            ElseIf pbsdv.Rows(0)!PriceBySupplier = True Then
                                pricllvl = Trim(drRowV("PrefSupp") & "")
                            Else
                                pricllvl = Trim(drRowV("GrpCode") & "")
                            End If

                            If pricllvl <> "" Then
                                f_group = wsqlGroupDtVW.Find(pricllvl)
                            End If
                            ' SubGroup and Brand are looked up only when not blank, so a blank
                            ' value never matches CustPrce rows with a blank SubGroup or Brand.
                            If Trim(drRowV("SubGroup") & "") > "" Then
                                f_subgroup = wsqlSubGroupDtVW.Find(drRowV("SubGroup") & "")
                            End If

                            If Trim(drRowV("Brand") & "") > "" Then
                                f_brand = wsqlBrandDtVW.Find(drRowV("Brand") & "")
                            End If

                            stwatch1.Stop()


                            ' The filter joins with "or" only the keys that were found. A part
                            ' found under "X1" plus a brand found under "ACME" gives "part = 'X1'
                            ' or brand = 'ACME'". All matching special-price rows then reach
                            ' SpecPriceArrayDR together.
                            If f_part >= 0 Or f_group >= 0 Or f_subgroup >= 0 Or f_brand >= 0 Then
                                Dim stwatch2 As New Stopwatch
                                stwatch2.Start()
                                Dim wsql As String = ""

                                If f_part >= 0 Then
                                    If wsql > "" Then
                                        wsql += " or "
                                    End If
                                    wsql += "part = '" & Replace(drRowV("Part") & "", "'", "''") & "'"
                                End If
                                If f_group >= 0 Then
                                    If wsql > "" Then
                                        wsql += " or "
                                    End If
                                    wsql += "group = '" & Replace(pricllvl, "'", "''") & "'"
                                End If
                                If f_subgroup >= 0 Then
                                    If wsql > "" Then
                                        wsql += " or "
                                    End If
                                    wsql += "subgroup = '" & Replace(drRowV("SubGroup") & "", "'", "''") & "'"
                                End If
                                If f_brand >= 0 Then
                                    If wsql > "" Then
                                        wsql += " or "
                                    End If
                                    wsql += "brand = '" & Replace(drRowV("brand") & "", "'", "''") & "'"
                                End If


                                If wsql > "" Then
                                    wsqldtVW.RowFilter = wsql
                                    If wsqldtVW.Count > 0 Then
                                        ' SpecPriceArrayDR receives the filtered view, its row
                                        ' count and the price so far. A non-zero result both
                                        ' replaces price1 and is kept in targetF8, which becomes
                                        ' the row's F8Price. A result of 0 leaves both unchanged.
                                        targetF8 = SpecPriceArrayDR(customerdv.Rows(0)!PriceLvl & "", price1, pbsData, drRowV, customerdv, pbsdv, busdv, wsqldtVW, PriceMultiplier, wsqldtVW.Count, PricingDate, FuturePricing)
                                        If targetF8 <> 0 Then
                                            price1 = targetF8
                                        End If
                                    End If

                                    ' The view is filtered again to this part's rows alone to pick
                                    ' the customer's own item code. That filter stays on wsqldtVW
                                    ' until the next product sets a new one.
                                    If f_part >= 0 Then
                                        wsqldtVW.RowFilter = "part = '" & Replace(drRowV("Part") & "", "'", "''") & "'"
                                        For i As Integer = 0 To wsqldtVW.Count - 1
                                            If Trim(wsqldtVW(i)!CustPart & "") > "" Then
                                                custItem = Trim(wsqldtVW(i)!CustPart & "")
                                            End If
                                        Next

                                    End If
                                End If

                                stwatch2.Stop()
                                Dim custspeed As String = ""
                            End If
                        End If

                        If PromoYN Then

                            ' Only the first letter of the customer's price level, upper-cased,
                            ' selects a promo column.
                            Dim pricelevel As String = UCase(Mid(Trim(customerdv.Rows(0)!PriceLvl & ""), 1, 1))
                            Dim promoprice1 As Double = 0

                            ' A promotion applies only when the customer's NoPromo is False and
                            ' both promotion dates on the product parse as dates.
                            If customerdv.Rows(0)!NoPromo = False And IsDate(dtProduct.Rows(rows)!ProstDate & "") And IsDate(dtProduct.Rows(rows)!ProFinDate & "") Then
                                Dim Pricingdte As Date
                                Dim prostdate As Date
                                Dim Profindate As Date
                                prostdate = dtProduct.Rows(rows)!ProstDate
                                Profindate = dtProduct.Rows(rows)!ProFinDate
                                ' The comparison date is PbsDate from Info unless PricingDate
                                ' parses as a date. The start and finish dates both count as
                                ' inside the promotion.
                                Pricingdte = pbsData.Rows(0)!PbsDate & ""
                                If IsDate(PricingDate) Then
                                    Pricingdte = PricingDate
                                End If

                                If Pricingdte >= prostdate And Pricingdte <= Profindate Then
                                    ' Levels G to K fall back to Promo1. Because Promo1 is also
                                    ' the default set just below, any level other than B to F uses
                                    ' Promo1, so "B" uses Promo2 and "F" uses Promo6.
                                    If pricelevel > "F" And pricelevel < "L" Then
                                        pricelevel = "A"
                                    End If

                                    promoprice1 = Val(dtProduct.Rows(rows)!Promo1 & "")
                                    If pricelevel = "A" Then
                                        promoprice1 = Val(dtProduct.Rows(rows)!Promo1 & "")
                                    End If
                                    If pricelevel = "B" Then
                                        promoprice1 = Val(dtProduct.Rows(rows)!Promo2 & "")
                                    End If
                                    If pricelevel = "C" Then
                                        promoprice1 = Val(dtProduct.Rows(rows)!Promo3 & "")
                                    End If
                                    If pricelevel = "D" Then
                                        promoprice1 = Val(dtProduct.Rows(rows)!Promo4 & "")
                                    End If
                                    If pricelevel = "E" Then
                                        promoprice1 = Val(dtProduct.Rows(rows)!Promo5 & "")
                                    End If
                                    If pricelevel = "F" Then
                                        promoprice1 = Val(dtProduct.Rows(rows)!Promo6 & "")
                                    End If
                                End If
                                ' The promotion is taken only when it is positive and cheaper than
                                ' the price reached so far. It also clears CustomerDisc. Outside
                                ' the date range promoprice1 stays 0, so the price is kept.
                                If promoprice1 > 0 And promoprice1 < price1 Then
                                    price1 = promoprice1
                                    CustomerDisc = ""
                                End If
                            End If

                        End If

                        'if pricellevel ="N" then calc as normal


                        If RebateYN = True And Val(customerdv.Rows(0)!Rebate & "") <> 0 And Trim(dtProduct.Rows(rows)!PriceLvl & "") <> "N" Then
                            ' The rebate is a percentage off and is skipped for products whose
                            ' PriceLvl is "N". For example, price 40.00 with Rebate 12.5 gives 40
                            ' * 87.5 / 100 = 35.00, which Rounding then takes to a 0.01 step.
                            price1 = price1 * (100 - Val(customerdv.Rows(0)!Rebate & "")) / 100
                            price1 = Rounding(price1, 0.01)
                        End If

                    Else

                        ' A part missing from the Product table is written out with CustomerPrice
                        ' 0, F8Price 0 and empty PricingLevels and CustomerPart.
                        price1 = 0
                        custItem = ""
                        targetF8 = 0
                        QtyPriceLevels = ""
                    End If

                    ' Results are written for every non-blank part, found or not. F8Price holds
                    ' the special price from SpecPriceArrayDR, or 0 when none applied.
                    dtProduct.Rows(rows)!CustomerPrice = price1
                    dtProduct.Rows(rows)!PricingLevels = QtyPriceLevels
                    dtProduct.Rows(rows)!F8Price = targetF8
                    dtProduct.Rows(rows)!CustomerPart = custItem

                End If
            Next
            ' The returned table is the same object the caller passed in, now carrying the added
            ' and filled columns.
            wrs.Close()
            wdb.Close()
            Return dtProduct


        Catch ex As Exception
            ' On any error the method logs it, closes the recordset and database, and returns the
            ' table. A TableName of "!" plus the first 200 characters of the message tells the
            ' caller pricing failed. Rows priced before the error keep their new values.
            PBS.LogError(Me.GetType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod.Name, ex.Message)
            closeRS(wrs)
            closeDB(wdb)
            wmsg = ex.Message
            dtProduct.TableName = "!" & Mid(wmsg, 1, 200)
            Return dtProduct
        End Try
    End Function

End Class
