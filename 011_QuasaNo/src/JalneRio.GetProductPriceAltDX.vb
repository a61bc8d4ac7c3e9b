' Searches the product table of a password-protected Access database through DAO and returns a
' customer-specific price list as one delimited string. The flow has five steps. First it reads
' settings from the Info, PBSInfo and BusInfo tables. Next it gathers matching products, either
' from one customer part-number match or from a direct search plus an alternate-part search, into
' a single sorted DataTable. Then it loads the customer and that customer's special-price rows.
' Finally, for each product it layers base pricing, special prices, promotions, rebate, markup,
' future prices and stock figures into a fixed field array. Errors come back as a string starting
' with "!" rather than as exceptions.
Imports System.Web
Imports System.Web.Services
Imports System.Data.OleDb
Imports System.IO

Imports System.IO.MemoryStream
Imports System.Data.SqlClient
Imports System.Security.Cryptography
Imports DAO = Microsoft.Office.Interop.Access.Dao

Partial Public Class JalneRio
    Inherits System.Web.Services.WebService

    ''' <summary>
    ''' strSQL and SrchAltSQL are raw WHERE conditions pasted into Product queries, and
    ''' SearchRecords caps the rows returned. On success the result is a header record followed by
    ''' one record per product. Fields within a record are joined by "~_" and records by "~|".
    ''' </summary>
    Friend Function GetProductPriceAltDX(ByVal strSQL As String, ByVal SrchAltSQL As String, ByVal WHArea As String, _
                                         ByVal DBLocation As String, ByVal SearchRecords As Integer, ByVal CustCode As String, _
                                         ByVal RebateYN As Boolean, ByVal PricingQty As Single) As String

        ' A lock status beginning with "!" is passed straight back to the caller, using the same
        ' error convention as the rest of the method.
        Dim lock As String = getLockStatus(DBLocation, "READ", "")
        Dim sw As New Stopwatch
        Dim sww As New Stopwatch
        Dim swww As New Stopwatch
        Dim ds As New DataSet
        Dim ProdSpecsAvail As Boolean = False
        Dim PartAsSearchItem As String = ""
        Dim PartAsSearchItemFound As Boolean = False
        Dim CustomerPartAlreadyFound As Boolean = False

        If Mid(lock, 1, 1) = "!" Then
            Return lock
        End If

        Dim InfoT As DataTable
        Dim PBSInfoT As DataTable
        Dim BusInfoT As DataTable

        Dim rsP As DAO.Recordset
        Dim rsSP As DAO.Recordset
        Dim rsC As DAO.Recordset
        Dim rsPA As DAO.Recordset
        Dim rs As DAO.Recordset
        Dim PBSInfoOpt As Boolean
        Dim CustCurrWH As String
        Dim CustCsgnYN As Boolean
        Dim WADatabase As DAO.Database = Nothing

        sw.Start()
        sww.Start()
        ' These settings tables are read with DBLocation as the caller supplied it, before the
        ' path rewriting below. Only row 0 of each table is used for the rest of the call.
        InfoT = GetPBSData("Select PbsDate, PriceLvl, PrntRetail, BaseCost, QtyPrice, PriceLvl2,CsgnYN, CsgnWH from Info", "Info", DBLocation, "", 0, False, "", "", False, "").Tables(0)
        PBSInfoT = GetPBSData("Select TaxRateG, Pos, RefPriceB, GSTIncPrice, CurrentCostAsBase, PriceBySupplier, PriceDecimal,CustomerPart from PBSInfo", "PBSInfo", DBLocation, "", 0, False, "", "", False, "").Tables(0)
        BusInfoT = GetPBSData("Select UseLowestPriceAS,FixedPriceUsePriceLvl,ShowSODate from BusInfo", "BUSInfo", DBLocation, "", 0, False, "", "", False, "").Tables(0)
        sww.Stop()

        Try
            ' Path normalisation: "./data/shop" becomes the application base directory plus
            ' "data\shop". A value with no backslash has its dots turned into backslashes, and
            ' gets a leading "\" first if it has no dot, so "shop" becomes "\shop" and "c.shop"
            ' becomes "c\shop". An empty value falls back to "c:\pbsvb".
            If Left(DBLocation, 2) = "./" Then
                DBLocation = AppDomain.CurrentDomain.BaseDirectory & Mid(DBLocation, 3, Len(DBLocation) - 2)
                DBLocation = DBLocation.Replace("/", "\")
            End If

            If DBLocation > "" And InStr(DBLocation, "\") = 0 Then
                If InStr(DBLocation, ".") = 0 Then DBLocation = "\" & DBLocation
                For i As Integer = 1 To Len(DBLocation)
                    If Mid(DBLocation, i, 1) = "." Then
                        Mid(DBLocation, i, 1) = "\"
                    End If
                Next
            End If
            If DBLocation = "" Then DBLocation = "c:\pbsvb"
            ' Opens PBS.Mdb under the resolved folder, read-only and non-exclusive, using the
            ' class-level password. Every recordset below comes from this handle, and it is closed
            ' on every return path.
            WADatabase = DBEngine.OpenDatabase(DBLocation & "\PBS.Mdb", False, True, ";pwd=" & dbPwd)


            ' The caller sends "&" as "^" and "<" as "`" inside the condition. Both are restored
            ' before the condition is spliced into SQL.
            strSQL = strSQL.Replace("^", "&")


            '++++++++++++++++++++++++
            strSQL = strSQL.Replace("`", "<")

            Dim SearchRecs As Integer
            ' A zero or non-numeric-looking limit falls back to 10 rows. Every "top N" query and
            ' the output cap use the same SearchRecs value.
            If Val(SearchRecords) = 0 Then
                SearchRecs = 10
            Else
                SearchRecs = Val(SearchRecords)
            End If

            Dim RecCount As Integer
            Dim strSQLAlt As String = ""
            Dim strSQLAltCount As String = ""

            RecCount = 0
            Dim RecCountAlt As Integer = 0
            Dim sCustomerPart As String = ""
            Dim OemPart As String = ""
            ' When a POLData folder exists under the database folder, PBSInfoOpt switches on
            ' several behaviours. Search results sort by Brand then Part, markup and
            ' Future1/Future2 pricing apply, and a flat 4% uplift is added to prices.
            Dim di As New IO.DirectoryInfo(DBLocation & "\POLData")
            If di.Exists Then
                PBSInfoOpt = True
            End If

            ' Customer part lookup. The text between the first pair of single quotes in strSQL,
            ' with "*" removed, is treated as the customer's own part code. For example, "Part
            ' like 'AB12*'" yields "AB12". Codes of 2 characters or fewer are ignored.
            If PBSInfoT.Rows(0).Item("CustomerPart") = True Then
                If strSQL.Split("'"c).Length > 1 Then sCustomerPart = strSQL.Split("'"c)(1).Replace("*", "")
                rsC = WADatabase.OpenRecordset("CustPrce")
                rsC.Index = "CustomerPart"
                If Len(Trim(sCustomerPart)) > 2 Then
                    ' Seeks CustPrce on its CustomerPart index by customer code plus customer
                    ' part. A match that names a real Part builds a top 1 query for that product.
                    ' That query is left in strSQLAlt and is reopened just below.
                    rsC.Seek("=", CustCode, sCustomerPart)
                    If rsC.NoMatch = False Then
                        OemPart = rsC.Fields("Part").Value & ""
                        If OemPart > "" Then
                            strSQLAlt = "Select  top 1"
                            strSQLAlt = strSQLAlt & " Part, OEM as RefPart, Descr, Price1,Price2,Price3,Price4,Price5,Price6, "
                            strSQLAlt = strSQLAlt & " PriceLvl, GrpCode, SubGroup, PrefSupp, PrefSupp2, Promo1,Promo2,Promo3,Promo4,Promo5,Promo6, Prostdate,ProFinDate,Future1,Future2,"
                            strSQLAlt = strSQLAlt & " PQty1,PQty2,PQty3,PQty4,PQty5,PQty6, FixPrice, "
                            strSQLAlt = strSQLAlt & " OEM, FixPrice,InStkQty, CustOrdQty,BkOrdQty,JCOrdQty,BarCode, Notes,  CurrCost,LastCost,AveCost,TaxCode, "
                            strSQLAlt = strSQLAlt & " markup,pricelvl,PackSize, PictureFile,Category,SuppOrdDate,Deposit,UnitSale, UnitQty,Brand,WebURL"
                            strSQLAlt = strSQLAlt & " from Product"
                            strSQLAlt = strSQLAlt & " Where Product.Part = '" & OemPart & "'"
                            rsPA = WADatabase.OpenRecordset(strSQLAlt)
                            If rsPA.RecordCount > 0 Then
                                rsPA.MoveFirst()
                                ' The total is forced to 1 and the flag suppresses both the normal
                                ' search and the alternate-part search, so only the mapped product
                                ' is returned.
                                RecCount = 1
                                CustomerPartAlreadyFound = True
                            End If
                            closeRS(rsPA)
                        End If
                    End If
                End If
                closeRS(rsC)
            End If


            '++++++++++++++++++++++++++++++

            If CustomerPartAlreadyFound = False Then
                'get count first up
                '==================
                strSQLAltCount = "Select count(*)"
                strSQLAltCount &= " from Product"
                strSQLAltCount &= " Where " & strSQL

                rsPA = WADatabase.OpenRecordset(strSQLAltCount)
                If rsPA.RecordCount > 0 Then
                    RecCount = rsPA.Fields(0).Value
                Else
                    RecCount = 0
                End If
                closeRS(rsPA)

                '=======================================

                strSQLAlt = "Select  top " & Str(SearchRecs)
                strSQLAlt &= " Part, OEM as RefPart, Descr, Price1,Price2,Price3,Price4,Price5,Price6, "
                strSQLAlt = strSQLAlt & " PriceLvl, GrpCode, SubGroup, PrefSupp, PrefSupp2, Promo1,Promo2,Promo3,Promo4,Promo5,Promo6, Prostdate,ProFinDate,Future1,Future2,"
                strSQLAlt = strSQLAlt & " PQty1,PQty2,PQty3,PQty4,PQty5,PQty6, FixPrice, "
                strSQLAlt = strSQLAlt & " OEM, FixPrice,InStkQty, CustOrdQty,BkOrdQty,JCOrdQty,BarCode, Notes,  CurrCost,LastCost,AveCost,TaxCode, "
                strSQLAlt = strSQLAlt & " markup,pricelvl,PackSize, PictureFile,Category,SuppOrdDate,Deposit,UnitSale, UnitQty,Brand,webURL"
                strSQLAlt = strSQLAlt & " from Product"
                strSQLAlt = strSQLAlt & " Where " & strSQL
                If PBSInfoOpt = False Then
                    strSQLAlt = strSQLAlt & " Order By Part "
                Else
                    strSQLAlt = strSQLAlt & " Order By Brand, Part"
                End If

            End If
            '=======================
            rsPA = WADatabase.OpenRecordset(strSQLAlt)

            Dim dsName As String = "dsPBS"
            ds = New DataSet(dsName)
            Dim dtT As DataTable
            dtT = New DataTable("Product")
            Dim dc As DataColumn

            Dim name As String
            Dim fldType As Integer
            ' Builds the DataTable schema from the DAO fields, defaulting every column to String.
            ' DAO type code 8 becomes DateTime, codes 4 to 7 become Double and code 1 becomes
            ' Boolean. The duplicated names in the SELECT, such as FixPrice and pricelvl, come
            ' back from DAO as distinct field names, so they can be added as separate columns.
            For Each fld As DAO.Field In rsPA.Fields
                fldType = fld.Type
                name = fld.Name

                dc = New DataColumn(name)
                dc.DataType = Type.GetType("System.String")

                If rsPA.Fields(name).Type = 8 Then
                    dc.DataType = Type.GetType("System.DateTime")
                ElseIf rsPA.Fields(name).Type = 4 Or rsPA.Fields(name).Type = 5 Or rsPA.Fields(name).Type = 6 Or rsPA.Fields(name).Type = 7 Then
                    dc.DataType = Type.GetType("System.Double")
                ElseIf rsPA.Fields(name).Type = 1 Then
                    dc.DataType = Type.GetType("System.Boolean")
                End If
                dc.ColumnName = name
                dtT.Columns.Add(dc)
            Next
            ds.Tables.Add(dtT)
            ' MoveLast before reading RecordCount forces DAO to populate the whole dynaset.
            ' Without it, the count could reflect only the rows visited so far, and GetRows would
            ' fetch too few.
            If rsPA.RecordCount > 0 Then
                rsPA.MoveLast(0)
                rsPA.MoveFirst()
                Dim obj As Object
                Dim ItemCount As Integer
                Dim colCount As Integer
                obj = New Object

                ItemCount = rsPA.RecordCount
                colCount = rsPA.Fields.Count
                Dim counter As Integer
                counter = 0

                If ItemCount > 0 Then
                    rsPA.MoveFirst()
                    ' GetRows returns a two-dimensional array indexed as (field, row), which is
                    ' why the copy below reads obj(k, i).
                    obj = rsPA.GetRows(ItemCount)

                    For i As Integer = 0 To ItemCount - 1
                        ' Load data
                        Dim drNew As DataRow = dtT.NewRow()
                        For k As Integer = 0 To colCount - 1
                            drNew(k) = obj(k, i)
                        Next
                        dtT.Rows.Add(drNew)
                    Next
                    '-----------------------------
                Else
                End If
            End If
            closeRS(rsPA)
            '++++++++++++++++++++++++++++++++++++++++++++++++++

            If CustomerPartAlreadyFound = False Then
                ' The alternate-part search joins Product to ProdAlt on SuppProd and uses the
                ' caller's SrchAltSQL condition. Its count is added to RecCount in the header
                ' total, and the rows are only fetched when that count is positive.
                strSQLAlt = "Select count (*)"
                strSQLAlt &= " from Product inner Join ProdAlt on Product.Part = ProdAlt.SuppProd"
                strSQLAlt &= " Where " & SrchAltSQL
                rsPA = WADatabase.OpenRecordset(strSQLAlt)
                If rsPA.RecordCount > 0 Then
                    RecCountAlt = rsPA.Fields(0).Value
                Else
                    RecCountAlt = 0
                End If
                closeRS(rsPA)

                If RecCountAlt > 0 Then
                    strSQLAlt = "Select  top " & Str(SearchRecs)
                    ' SuppPart fills the RefPart slot here instead of OEM. The remaining columns
                    ' are kept in the same order as the main query, so the positional copy into
                    ' dtT lines up.
                    strSQLAlt &= " Part, SuppPart as RefPart, Descr, Price1,Price2,Price3,Price4,Price5,Price6, "
                    strSQLAlt = strSQLAlt & " PriceLvl, GrpCode, SubGroup, PrefSupp, PrefSupp2, Promo1,Promo2,Promo3,Promo4,Promo5,Promo6, Prostdate,ProFinDate,Future1,Future2,"
                    strSQLAlt = strSQLAlt & " PQty1,PQty2,PQty3,PQty4,PQty5,PQty6, FixPrice, "
                    strSQLAlt = strSQLAlt & " OEM, FixPrice,InStkQty, CustOrdQty,BkOrdQty,JCOrdQty,BarCode, Notes, CurrCost,LastCost,AveCost,TaxCode, "
                    strSQLAlt = strSQLAlt & " markup,pricelvl,PackSize, PictureFile, Category, SuppOrdDate, Deposit,UnitSale, UnitQty, Brand,webURL"
                    strSQLAlt = strSQLAlt & " from Product inner Join ProdAlt on Product.Part = ProdAlt.SuppProd "
                    strSQLAlt = strSQLAlt & "Where " & SrchAltSQL
                    strSQLAlt = strSQLAlt & " Order By Part,SuppPart "

                    rsPA = WADatabase.OpenRecordset(strSQLAlt)
                    If rsPA.RecordCount > 0 Then
                        rsPA.MoveLast(0)
                        rsPA.MoveFirst()
                        Dim obj As Object
                        Dim ItemCount As Integer
                        Dim colCount As Integer
                        obj = New Object

                        ItemCount = rsPA.RecordCount
                        colCount = rsPA.Fields.Count
                        Dim counter As Integer
                        counter = 0

                        If ItemCount > 0 Then
                            rsPA.MoveFirst()
                            obj = rsPA.GetRows(ItemCount)

                            ' Alternate rows are appended to the same table as the direct matches.
                            ' One part can therefore appear twice, once found directly and once
                            ' through ProdAlt.
                            For i As Integer = 0 To ItemCount - 1
                                ' Load data
                                Dim drNew As DataRow = dtT.NewRow()
                                For k As Integer = 0 To colCount - 1
                                    drNew(k) = obj(k, i)
                                Next
                                dtT.Rows.Add(drNew)
                            Next
                            '-----------------------------
                        Else
                        End If
                    End If
                    closeRS(rsPA)
                End If
            End If
            Dim ds2 As DataView
            ds2 = ds.Tables(0).DefaultView
            ' Sorting the merged table by Part interleaves direct and alternate matches. The table
            ' can hold up to twice SearchRecs rows, but RecordCount is capped below, so only the
            ' first SearchRecs parts in Part order are listed. For example, with a limit of 10, 10
            ' direct rows plus 4 alternate rows still give 10 output lines.
            ds2.Sort = "Part"
            If CustomerPartAlreadyFound = True Then
                ' In the customer-part case the view holds exactly one row. Its RefPart shows the
                ' customer's own code and its OEM shows the mapped internal part.
                ds2(0).Item("RefPart") = sCustomerPart
                ds2(0).Item("OEM") = OemPart
            End If

            Dim RecordCount As Integer = ds2.Count
            If RecordCount > SearchRecs Then RecordCount = SearchRecs
            ' Product specifications replace Notes only when ProdSpec holds more than 100 records.
            ' MoveFirst/MoveLast is needed so that RecordCount is the full table size before that
            ' comparison.
            rs = WADatabase.OpenRecordset("ProdSpec")
            rs.Index = "Part"
            If rs.RecordCount > 0 Then
                rs.MoveFirst()
                rs.MoveLast(0)
                If rs.RecordCount > 100 Then
                    ProdSpecsAvail = True
                End If
            End If
            ' Table-type recordsets are opened with an Index set so that Seek can be used inside
            ' the loop. Product is keyed by Part for kit components, and ProdCsgn is keyed by Part
            ' plus warehouse for consignment stock.
            rsPA = WADatabase.OpenRecordset("ProdAlt")
            rsPA.Index = "ProdSupp"
            rsP = WADatabase.OpenRecordset("Product")
            rsP.Index = "Part"

            rsC = WADatabase.OpenRecordset("ProdCsgn")
            rsC.Index = "Part"
            ' The warehouse defaults to Info.CsgnWH. A WHArea argument longer than one character
            ' after trimming overrides it.
            CustCurrWH = Trim(InfoT.Rows(0).Item("CsgnWH") & "")
            If Len(Trim(WHArea)) > 1 Then
                CustCurrWH = WHArea
            End If
            CustCsgnYN = Trim(InfoT.Rows(0).Item("CsgnYN"))

            Dim rssc As DataTable
            ' An unknown customer code closes everything opened so far and returns a "!"-prefixed
            ' message, without producing any header line.
            rssc = GetPBSData("Select * from Customer where Custcode = '" & Replace(CustCode, "'", "''") & "'", "Customer", DBLocation, "", 0, False, "", "", False, "").Tables(0)
            If rssc.Rows.Count = 0 Then
                closeRS(rsC)
                closeRS(rs)
                closeRS(rsPA)
                closeRS(rsP)
                closeDB(WADatabase)
                Return "!Customer Not Found..."
            End If


            Dim dtC As DataTable
            ' The option flag is a class member, so it is reset on every call before reading
            ' userlist. Without the reset, a missing option row would inherit the value from an
            ' earlier request.
            CustSpecialPriceOverPQty = False
            Dim rsOpt As DAO.Recordset = WADatabase.OpenRecordset("Select top 1 [value] from userlist where field = 'option_CustSpecialPriceOverPQty'")
            If rsOpt.RecordCount > 0 Then
                CustSpecialPriceOverPQty = fnTrue(rsOpt.Fields("Value").Value & "")
            End If
            rsOpt.Close()

            ' Loads every CustPrce row that applies to this customer in one query. That covers the
            ' customer's own code, its PriceAs and PriceAs2 codes, and any promo group named in
            ' PromoAs. The rows are ordered by Part, Group, SubGroup, Brand and then numeric
            ' QtyPrice. Inside the loop this set is narrowed per product with RowFilter, so it is
            ' not queried again.
            strSQLAlt = "SELECT CustCode,Group,SubGroup,Disc,GrpPrice,Part,Price,QtyPrice,RefPrice,StartDate,EndDate,PromoCode,Brand FROM CustPrce "
            strSQLAlt = strSQLAlt & "WHERE ((CustCode = '" & Replace(Trim(rssc.Rows(0).Item("Custcode") & ""), "'", "''") & "'"
            If Trim(rssc.Rows(0).Item("PriceAs") & "") > "" Then strSQLAlt = strSQLAlt & " or CustCode = '" & Replace(rssc.Rows(0).Item("PriceAs") & "", "'", "''") & "'"
            If Trim(rssc.Rows(0).Item("PriceAs2") & "") > "" Then strSQLAlt = strSQLAlt & " or CustCode = '" & Replace(rssc.Rows(0).Item("PriceAs2") & "", "'", "''") & "'"
            If Trim(rssc.Rows(0).Item("PromoAs") & "") > "" Then
                strSQLAlt = strSQLAlt & " or PromoCode = '" & Replace(Trim(rssc.Rows(0).Item("PromoAS") & ""), "'", "''") & "'"
            End If
            strSQLAlt = strSQLAlt & "))"
            strSQLAlt = strSQLAlt & " ORDER BY  Part, [Group] ASC, SubGroup,Brand, val(QtyPrice & '') ASC"
            dtC = GetPBSData(strSQLAlt, "CustPrce", DBLocation, "", 0, False, "", "", False, "").Tables(0)
            Dim CP As Integer = dtC.Rows.Count

            Dim dvC As DataView = dtC.DefaultView
            Dim dc_part As String = ""
            Dim output(0) As String
            Dim detail(38) As String
            ' Header record: slot 0 carries the total match count from both searches, and slots 1
            ' to 37 carry the field names. The array has 39 slots and slot 38 is never set, so
            ' every joined record ends with an empty trailing field.
            detail(0) = Trim(Str(RecCount + RecCountAlt))
            detail(1) = "Part"
            detail(2) = "Descr"
            detail(3) = "GrpCode"
            detail(4) = "OEM"
            detail(5) = "RefPart"
            detail(6) = "RefPrice"
            detail(7) = "BarCode"
            detail(8) = "PriceExGst"
            detail(9) = "PriceIncGst"
            detail(10) = "InStkQty"
            detail(11) = "Available"
            detail(12) = "Status"
            detail(13) = "Picture"
            detail(14) = "Notes"
            detail(15) = "RecordCount"
            detail(16) = "AveCost"
            detail(17) = "Price1"
            detail(18) = "Price2"
            detail(19) = "Price3"
            detail(20) = "Price4"
            detail(21) = "Price5"
            detail(22) = "Price6"
            detail(23) = "Disc"
            detail(24) = "PackSize"
            detail(25) = "PictureFile"
            detail(26) = "QtyPriceLevels"
            detail(27) = "CustOrdQty"
            detail(28) = "BkOrdQty"
            detail(29) = "ConsolidatedInStkQty"

            detail(30) = "TaxCode"
            detail(31) = "Category"
            detail(32) = "SuppOrdDate"
            detail(33) = "Deposit"

            detail(34) = "UnitSale"
            detail(35) = "UnitQty"
            detail(36) = "Brand"
            detail(37) = "WebUrl"
            output(0) = Join(detail, "~_")
            sww.Stop()
            swww.Start()
            Dim kk As Integer = 0
            Dim nTotal As Integer = 0
            Dim dr As DataRowView
            Dim FirstItemFound As Boolean
            If RecordCount > 0 Then
                ' Each pass fills detail in place and joins it into output(nTotal). Slots that are
                ' not reassigned keep the previous product's value, which is why each slot is set
                ' on every path.
                For kk = 0 To RecordCount - 1
                    'filter assumes kCounter will be found in every call
                    FirstItemFound = True
                    If FirstItemFound = True Then
                        nTotal = nTotal + 1

                        ReDim Preserve output(nTotal)
                        If nTotal > SearchRecs Then Exit For
                        dr = ds2.Item(kk)

                        detail(1) = fnPad(dr.Item("Part") & "")
                        detail(2) = fnPad(dr.Item("Descr") & "")
                        detail(3) = fnPad(dr.Item("GrpCode") & "")
                        detail(4) = fnPad(dr.Item("OEM") & "")
                        If BusInfoT.Rows(0).Item("ShowSODate") = True Then
                            If IsDate(dr.Item("SuppOrdDate") & "") Then
                                detail(4) = "(S/O " & fnPad(dr.Item("SuppOrdDate") & "") & ")"
                            End If
                        End If
                        detail(5) = fnPad(dr.Item("RefPart") & "")
                        ' RefPrice starts as Price1. CRefPrice, a class member, tracks the same
                        ' value so that rebate and uplift can be applied to it in step with the
                        ' sell price.
                        detail(6) = Format(Val(dr.Item("Price1") & ""), "#####0.00")
                        detail(7) = fnPad(dr.Item("BarCode") & "")
                        CRefPrice = Val(dr.Item("Price1") & "")


                        Dim B_price As Double = Val(dr.Item("Price1") & "")


                        ' These class members are cleared before the pricing helpers run, so a
                        ' discount, price level or quantity-break text from the previous product
                        ' cannot carry over. They are read back into detail(23) and detail(26) at
                        ' the end of the pass.
                        CustomerDisc = ""
                        CustomerPLvl = ""
                        QtyPriceLevels = ""
                        B_price = CalcPriceDR(rssc.Rows(0).Item("PriceLvl") & "", B_price, InfoT, dr, rssc, PBSInfoT, BusInfoT, PricingQty, "", False)

                        Dim PLvl As String
                        ' The key used to match CustPrce.Group comes from one of three product
                        ' fields. It is the product's PriceLvl when Info.PriceLvl is on, otherwise
                        ' PrefSupp when PBSInfo.PriceBySupplier is on, and otherwise GrpCode.
                        If InfoT.Rows(0).Item("PriceLvl") = True Then
                            PLvl = Trim(dr.Item("PriceLvl") & "")
                        ElseIf PBSInfoT.Rows(0).Item("PriceBySupplier") = True Then
                            PLvl = Trim(dr.Item("PrefSupp") & "")
                        Else
                            PLvl = Trim(dr.Item("GrpCode") & "")
                        End If

                        Dim dvfindSQL As String
                        ' Example filter: for part "AB1" with group key "G2", brand "X" and
                        ' subgroup "S" it becomes "(Part = 'AB1' or Group = 'G2' or Group = '*' or
                        ' Brand = 'X' or (Group = '*' and subgroup='S'))". A subgroup that
                        ' contains "|" is left out of the filter.
                        dvfindSQL = "(Part = '" & Trim(dr.Item("Part") & "") & "'"

                        If PLvl > "" Then dvfindSQL = dvfindSQL & " or Group = '" & PLvl & "'"

                        dvfindSQL = dvfindSQL & " or Group = '*'"

                        If Trim(dr.Item("Brand") & "") > "" Then
                            dvfindSQL = dvfindSQL & " or Brand = '" & Trim(dr.Item("Brand") & "") & "'"
                        End If


                        If Trim(dr.Item("SubGroup") & "") > "" And InStr(Trim(dr.Item("SubGroup") & ""), "|") = 0 Then
                            dvfindSQL = dvfindSQL & " or (Group = '*' and subgroup='" & Trim(dr.Item("SubGroup") & "") & "')"
                        End If

                        dvfindSQL = dvfindSQL & ")"
                        dvC.RowFilter = dvfindSQL

                        If dvC.Count > 0 Then
                            Dim specialprice As Double

                            ' The special-price helper gets the narrowed view and its row count.
                            ' Its result replaces the price only when non-zero, so a zero return
                            ' means no applicable special.
                            specialprice = SpecPriceArrayDR(rssc.Rows(0).Item("PriceLvl") & "", B_price, InfoT, dr, rssc, PBSInfoT, BusInfoT, dvC, PricingQty, dvC.Count, "", False)
                            If specialprice <> 0 Then
                                B_price = specialprice
                            End If
                        End If

                        Dim PromoPrice As Double
                        PromoPrice = 0
                        ' Promotions apply only when the customer is not flagged NoPromo and both
                        ' promo dates parse. The Info system date must then fall inside the range,
                        ' with both ends inclusive.
                        If rssc.Rows(0).Item("NoPromo") = False And IsDate(dr.Item("ProstDate") & "") And IsDate(dr.Item("ProFinDate") & "") Then
                            Dim ProstDate As Date
                            Dim ProFinDate As Date
                            Dim pbsdate As Date
                            Dim PLevel As String

                            ProstDate = dr.Item("ProstDate")
                            ProFinDate = dr.Item("ProFinDate")
                            pbsdate = InfoT.Rows(0).Item("pbsdate")
                            PLevel = UCase(Mid(rssc.Rows(0).Item("PriceLvl") & "", 1, 1))

                            If pbsdate >= ProstDate And pbsdate <= ProFinDate Then
                                ' Price levels G to K share Promo1. Levels A to F map to Promo1 to
                                ' Promo6, and any other letter keeps the Promo1 default set on the
                                ' next line. For example, level "h" becomes "H", which maps to A
                                ' and so to Promo1.
                                If PLevel > "F" And PLevel < "L" Then PLevel = "A"
                                PromoPrice = Val(dr.Item("Promo1") & "")
                                If PLevel = "A" Then PromoPrice = Val(dr.Item("Promo1") & "")
                                If PLevel = "B" Then PromoPrice = Val(dr.Item("Promo2") & "")
                                If PLevel = "C" Then PromoPrice = Val(dr.Item("Promo3") & "")
                                If PLevel = "D" Then PromoPrice = Val(dr.Item("Promo4") & "")
                                If PLevel = "E" Then PromoPrice = Val(dr.Item("Promo5") & "")
                                If PLevel = "F" Then PromoPrice = Val(dr.Item("Promo6") & "")
                            End If

                            ' A promotion only wins if it is positive and strictly cheaper than
                            ' the price so far. When it wins, the customer discount text is
                            ' cleared because the discount no longer explains the price.
                            If PromoPrice > 0 And PromoPrice < B_price Then
                                B_price = PromoPrice
                                CustomerDisc = ""
                            End If
                        End If

                        ' The rebate percentage reduces both the sell price and the reference
                        ' price, each rounded to 0.01, except for products whose PriceLvl is "N".
                        ' For example, a price of 20.00 with a rebate of 5 becomes 19.00.
                        If RebateYN And Val(rssc.Rows(0).Item("Rebate") & "") <> 0 And Trim(dr.Item("PriceLvl") & "") <> "N" Then
                            B_price = B_price * (100 - Val(rssc.Rows(0).Item("Rebate") & "")) / 100
                            B_price = Rounding(B_price, 0.01)
                            CRefPrice = CRefPrice * (100 - Val(rssc.Rows(0).Item("Rebate") & "")) / 100
                            CRefPrice = Rounding(CRefPrice, 0.01)
                        End If

                        ' Markup is applied only under PBSInfoOpt, and only to products whose
                        ' PriceLvl is "N" or "Y". For example, 10.00 with a markup of 25 becomes
                        ' 12.50. The reference price is not marked up.
                        If Val(dr.Item("Markup") & "") <> 0 And (Trim(dr.Item("PriceLvl") & "") = "N" Or Trim(dr.Item("PriceLvl") & "") = "Y") Then
                            If PBSInfoOpt = True Then
                                B_price = B_price * (100 + Val(dr.Item("Markup") & "")) / 100
                                B_price = Rounding(B_price, 0.01)
                            End If
                        End If

                        ' Under PBSInfoOpt, a customer on Cycle 1 or Cycle 2 gets the positive
                        ' Future1 or Future2 value outright. This discards every special,
                        ' promotion, rebate and markup applied above.
                        If Val(dr.Item("Future1") & "") > 0 Or Val(dr.Item("Future2") & "") > 0 Then
                            If PBSInfoOpt = True Then
                                If Val(rssc.Rows(0).Item("Cycle") & "") = 1 And Val(dr.Item("Future1") & "") > 0 Then

                                    B_price = Val(dr.Item("Future1") & "")

                                End If
                                If Val(rssc.Rows(0).Item("Cycle") & "") = 2 And Val(dr.Item("Future2") & "") > 0 Then

                                    B_price = Val(dr.Item("Future2") & "")
                                End If
                            End If
                        End If

                        ' The PBSInfoOpt uplift raises both prices by 4% and rounds them to 0.01.
                        ' For example, 10.00 becomes 10.40.
                        If PBSInfoOpt = True Then
                            B_price = B_price * 104 / 100
                            B_price = Rounding(B_price, 0.01)
                            CRefPrice = CRefPrice * 104 / 100
                            CRefPrice = Rounding(CRefPrice, 0.01)
                        End If


                        ' The reference price is never shown below the sell price, so a cheaper
                        ' reference is raised to match it.
                        If CRefPrice < B_price Then CRefPrice = B_price

                        ' PBSInfo.PriceDecimal picks 2 or 4 decimal places. The ex-GST and inc-GST
                        ' slots receive the same value here. RefPrice is only overwritten when
                        ' CRefPrice is positive, otherwise it keeps the formatted Price1.
                        If PBSInfoT.Rows(0).Item("PriceDecimal") = False Then
                            If CRefPrice > 0 Then detail(6) = Format(CRefPrice, "#####0.00")
                            detail(8) = Format(B_price, "#####0.00")
                            detail(9) = Format(B_price, "#####0.00")
                        Else
                            If CRefPrice > 0 Then detail(6) = Format(CRefPrice, "#####0.0000")
                            detail(8) = Format(B_price, "#####0.0000")
                            detail(9) = Format(B_price, "#####0.0000")
                        End If
                        detail(10) = Val(dr.Item("InStkQty") & "")
                        ' Available is stock minus customer orders minus job-card orders. For
                        ' example, 10 in stock with 3 and 2 on order gives 5, and the result may
                        ' be negative.
                        detail(11) = Val(dr.Item("InStkQty") & "") - Val(dr.Item("CustOrdQty") & "") - Val(dr.Item("JCOrdQty") & "")
                        detail(27) = Val(dr.Item("CustOrdQty") & "")
                        detail(28) = Val(dr.Item("BkOrdQty") & "")
                        detail(29) = Val(dr.Item("InStkQty") & "")

                        detail(30) = fnPad(dr.Item("TaxCode") & "")
                        detail(31) = fnPad(dr.Item("Category") & "")
                        detail(32) = fnPad(dr.Item("SuppOrdDate") & "")
                        detail(33) = fnPad(dr.Item("Deposit") & "")

                        detail(34) = fnPad(dr.Item("UnitSale") & "")
                        detail(35) = fnPad(dr.Item("UnitQty") & "")
                        detail(36) = fnPad(dr.Item("Brand") & "")
                        detail(37) = fnPad(dr.Item("WebUrl") & "")

                        ' For consignment customers with a specific warehouse (not "ALL"), the
                        ' stock figures come from that warehouse's ProdCsgn row. Having no row for
                        ' the part in that warehouse shows zero stock.
                        If CustCsgnYN = True And CustCurrWH > "" And UCase(CustCurrWH) <> "ALL" Then
                            rsC.Seek("=", dr.Item("Part") & "", CustCurrWH)
                            If rsC.NoMatch = False Then
                                detail(10) = Format(Val(rsC.Fields("Instkqty").Value & ""), "#####0")
                                detail(11) = Format(Val(rsC.Fields("Instkqty").Value & "") - Val(rsC.Fields("CustOrdQty").Value & "") - Val(rsC.Fields("JCOrdQty").Value & ""), "#####0")
                                detail(27) = Format(Val(rsC.Fields("CustOrdQty").Value & ""), "#####0")
                                detail(28) = Format(Val(rsC.Fields("BkOrdQty").Value & ""), "#####0")
                            Else
                                detail(10) = 0
                                detail(11) = 0
                                detail(27) = 0
                                detail(28) = 0
                            End If

                        End If

                        ' Consolidated stock for consignment customers is the sum of InStkQty over
                        ' every ProdCsgn row for the part in areas not marked DisableArea.
                        ' Otherwise it is the product's own InStkQty.
                        If CustCsgnYN = True Then
                            Dim dc_inv_NStk As Double
                            dc_inv_NStk = 0
                            Dim dc_sql As String
                            dc_sql = "Select Part, InstkQty from ProdCsgn inner join CsgnArea on CsgnArea.Area = ProdCsgn.Area where ProdCsgn.Part ='" & Trim(dr.Item("Part") & "") & "' and DisableArea = false"
                            Dim rsC2 As DAO.Recordset = WADatabase.OpenRecordset(dc_sql)

                            If rsC2.RecordCount > 0 Then
                                rsC2.MoveFirst()
                                Do Until rsC2.EOF
                                    dc_inv_NStk = dc_inv_NStk + Val(rsC2.Fields("InStkQty").Value & "")
                                    rsC2.MoveNext()
                                Loop
                            End If

                            closeRS(rsC2)
                            detail(29) = dc_inv_NStk
                        Else
                            detail(29) = Val(dr.Item("InStkQty") & "")
                        End If

                        If Val(detail(11)) < 1 Then
                            detail(12) = "N"
                        Else
                            detail(12) = "Y"
                        End If
                        detail(12) = Val(dr.Item("InStkQty") & "")


                        'Kits enhancment START
                        Dim IsKit As Boolean
                        IsKit = False


                        ' A product counts as a kit when either supplier code equals "PACK",
                        ' ignoring case.
                        If UCase(dr.Item("PrefSupp") & "") = "PACK" Or UCase(dr.Item("PrefSupp2") & "") = "PACK" Then

                            IsKit = True

                        End If

                        ' Kit stock is the number of complete kits the components allow. For each
                        ' component with KitQty of at least 0.001, the count is Int(component
                        ' stock / KitQty), taken from the consignment warehouse or from Product.
                        ' The minimum across components is kept, with -1 marking that nothing has
                        ' been seen yet.
                        If IsKit Then
                            Dim minas_kitstk As Double
                            Dim minas_kituCosqty As Double
                            Dim kpA_stkqty As Double
                            Dim kpA_uCosqty As Double

                            minas_kitstk = -1
                            minas_kituCosqty = -1
                            Dim KitPartQty As Double
                            KitPartQty = 0
                            Dim rskit As DAO.Recordset = WADatabase.OpenRecordset("Select * from Kit where KitCode ='" & fnPad(dr.Item("Part") & "") & "' and KitQty >=.001")
                            If rskit.RecordCount > 0 Then
                                rskit.MoveFirst()
                                Do Until rskit.EOF
                                    KitPartQty = Val(rskit.Fields("KitQty").Value)
                                    kpA_stkqty = 0
                                    kpA_uCosqty = 0
                                    If CustCsgnYN = True And CustCurrWH > "" And UCase(CustCurrWH) <> "ALL" Then
                                        rsC.Seek("=", rskit.Fields("KitPart").Value & "", CustCurrWH)
                                        If rsC.NoMatch = False Then
                                            kpA_stkqty = Int(Val(rsC.Fields("Instkqty").Value & "") / KitPartQty)
                                            kpA_uCosqty = Int((Val(rsC.Fields("Instkqty").Value & "") - Val(rsC.Fields("CustOrdQty").Value & "") - Val(rsC.Fields("JCOrdQty").Value & "")) / KitPartQty)

                                        End If
                                    Else
                                        rsP.Seek("=", rskit.Fields("KitPart").Value & "")
                                        If rsP.NoMatch = False Then
                                            kpA_stkqty = Int(Val(rsP.Fields("Instkqty").Value & "") / KitPartQty)
                                            kpA_uCosqty = Int((Val(rsP.Fields("Instkqty").Value & "") - Val(rsP.Fields("CustOrdQty").Value & "") - Val(rsP.Fields("JCOrdQty").Value & "")) / KitPartQty)
                                        End If
                                    End If

                                    ' Negative buildable counts are clamped to 0. A component
                                    ' missing from the chosen stock source also contributes 0,
                                    ' which forces the kit minimum to 0.
                                    If kpA_stkqty < 0 Then kpA_stkqty = 0
                                    If kpA_uCosqty < 0 Then kpA_uCosqty = 0


                                    If kpA_stkqty <= minas_kitstk Or minas_kitstk = -1 Then
                                        minas_kitstk = kpA_stkqty
                                    End If

                                    If kpA_uCosqty <= minas_kituCosqty Or minas_kituCosqty = -1 Then
                                        minas_kituCosqty = kpA_uCosqty
                                    End If
                                    rskit.MoveNext()
                                Loop

                                ' Kit figures can only raise the displayed quantities, never lower
                                ' them. For example, components allowing 5 kits against 3 kits
                                ' held as the kit's own stock shows 5.
                                If minas_kitstk > Val(detail(10)) Then
                                    detail(10) = Format(minas_kitstk, "#####0")
                                End If
                                If minas_kituCosqty > Val(detail(11)) Then
                                    detail(11) = Format(minas_kituCosqty, "#####0")
                                End If
                                If minas_kitstk > Val(detail(12)) Then
                                    detail(12) = Format(minas_kitstk, "#####0")
                                End If
                            End If
                            closeRS(rskit)
                        End If

                        'end of kits enhancement
                        Dim ImageFolder As String
                        ' Images are looked up under a pics folder in the application base
                        ' directory. Part.jpg is tried first and then Part.png. A PictureFile
                        ' value checked further down can still override either result.
                        ImageFolder = AppDomain.CurrentDomain.BaseDirectory & "pics\"
                        If File.Exists(ImageFolder & Trim(dr.Item("Part")) & ".jpg") Then
                            detail(13) = "Y"
                            detail(25) = Trim(dr.Item("Part")) & ".jpg"
                        Else
                            If File.Exists(ImageFolder & Trim(dr.Item("Part")) & ".png") Then
                                detail(13) = "Y"
                                detail(25) = Trim(dr.Item("Part")) & ".png"
                            Else
                                detail(13) = "N"
                                detail(25) = ""
                            End If
                        End If

                        ' With enough ProdSpec rows, Notes is replaced by the Specs text for the
                        ' part, or by empty text if the part has no spec row. Otherwise the
                        ' product's Notes is used.
                        If ProdSpecsAvail Then
                            rs.Seek("=", Trim(dr.Item("Part")))
                            If rs.NoMatch = False Then detail(14) = rs.Fields("Specs").Value & "" Else detail(14) = ""
                        Else
                            detail(14) = dr.Item("Notes") & ""
                        End If
                        ' This slot carries the capped number of listed rows, not the total match
                        ' count in the header, and it repeats on every record.
                        detail(15) = Str(Trim(RecordCount))
                        detail(16) = Format(Val(dr.Item("AveCost") & ""), "#####0.00")


                        detail(17) = Format(Val(dr.Item("Price1") & ""), "#####0.00")
                        detail(18) = Format(Val(dr.Item("Price2") & ""), "#####0.00")
                        detail(19) = Format(Val(dr.Item("Price3") & ""), "#####0.00")
                        detail(20) = Format(Val(dr.Item("Price4") & ""), "#####0.00")
                        detail(21) = Format(Val(dr.Item("Price5") & ""), "#####0.00")
                        detail(22) = Format(Val(dr.Item("Price6") & ""), "#####0.00")

                        ' A discount of "0" is shown as blank, so the client can treat an empty
                        ' value as meaning no discount.
                        If CustomerDisc = "0" Then CustomerDisc = ""

                        detail(23) = CustomerDisc
                        detail(24) = Trim(dr.Item("PackSize") & "")
                        ' A PictureFile name is used only if that file actually exists in the pics
                        ' folder. When it does, it replaces the Part-based image chosen above.
                        If Trim(dr.Item("PictureFile") & "") > "." Then
                            If File.Exists(ImageFolder & Trim(dr.Item("PictureFile")) & "") = True Then
                                detail(13) = "Y"
                                detail(25) = dr.Item("PictureFile") & ""
                            End If
                        End If
                        detail(26) = QtyPriceLevels


                        output(nTotal) = Join(detail, "~_")
                    End If
                Next
            Else

            End If
            Dim pos As Integer
            pos = InStr(output(0), "~")
            ' Joining with "~|" gives "header~|row1~|row2..." when rows exist. When nothing
            ' matched, only the header record is returned.
            Dim final As String = Join(output, "~|")

            ' All recordsets and the database are closed on success. The customer-not-found path
            ' does the same before returning early.
            closeRS(rsPA)
            closeRS(rsP)
            closeRS(rsC)
            closeRS(rs)
            closeDB(WADatabase)
            sw.Stop()
            swww.Stop()
            Return final

        Catch ex As Exception
            ' Any failure is logged together with the decoded search condition, the database is
            ' closed, and the message is returned with a "!" prefix so callers can spot the error
            ' in the same way as a lock failure.
            LogError(Me.GetType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod.Name, ex.Message & " " & strSQL)
            closeDB(WADatabase)
            Return "!" & ex.Message
        End Try


    End Function

  End Class
