' Looks up products by catalog, part prefix or description word and prices each one for a given
' customer, returning delimited text. A count query supplies the total number of matches. The main
' query then returns up to SearchRecords rows (default 10) ordered by part, optionally starting
' after srchFromPart so results can be paged. For each row, the price passes through CalcPrice,
' any matching CustPrce special price via SpecPriceArray, and an active promotion. Area stock
' replaces product stock when consignment applies, and a picture is located. The class fields
' CRefPrice, CustomerDisc, CustomerPLvl and QtyPriceLevels are reset per row around the pricing
' calls and read into the output.
Imports System
Imports System.Data.SqlClient
Imports System.IO
Imports System.Net.Mail
Imports System.IO.Compression
Imports System.Web.Script.Serialization
Imports GemBox.Spreadsheet
Imports Microsoft.Office.Interop.Access

Partial Public Class JalneRio


#Region "Prints_from_Access"
    ''' <summary>
    ''' At least one of srchCatalog, srchPart or srchWord must be non-empty for a query to be built;
    ''' when several are given, srchWord overrides srchPart, which overrides srchCatalog, because
    ''' each later block replaces the statement.
    ''' </summary>
    Friend Function GetCatProductPriceDX(ByVal srchPart As String, ByVal srchWord As String, ByVal srchCatalog As String, ByVal srchSubCatalog As String, ByVal srchFromPart As String, WHArea As String, ByVal DBLocation As String, ByVal SearchRecords As Integer, ByVal CustCode As String, ByVal RebateYN As Boolean, ByVal PricingQty As Single) As String
        Dim dsDX As New DataSet
        Dim sCsgnWH As String = ""
        Dim SCsgnYN As Boolean
        ' In every text input, each ^ becomes & and each apostrophe becomes <, so none of these
        ' values carries an apostrophe into the quoted SQL literals built below.
        srchPart = srchPart.Replace("^", "&")
        srchPart = srchPart.Replace("'", "<")
        srchWord = srchWord.Replace("^", "&")
        srchWord = srchWord.Replace("'", "<")
        srchCatalog = srchCatalog.Replace("^", "&")
        srchCatalog = srchCatalog.Replace("'", "<")
        srchSubCatalog = srchSubCatalog.Replace("^", "&")
        srchSubCatalog = srchSubCatalog.Replace("'", "<")
        srchFromPart = srchFromPart.Replace("^", "&")
        srchFromPart = srchFromPart.Replace("'", "<")
        WHArea = WHArea.Replace("^", "&")
        WHArea = WHArea.Replace("'", "<")
        CustCode = CustCode.Replace("^", "&")
        CustCode = CustCode.Replace("'", "<")
        ' Declared before the Try so the Catch can close it.
        Dim DBCn As DAO.Database = Nothing
        Try
            ' The same folder normalisation as elsewhere, except that "." is not expanded and no
            ' trailing backslash is added, because one is inserted when the path is joined to
            ' PBS.Mdb.
            If Left(DBLocation, 2) = "./" Then
                DBLocation = AppDomain.CurrentDomain.BaseDirectory & Mid(DBLocation, 3, Len(DBLocation) - 2)
                DBLocation = DBLocation.Replace("/", "\")
            End If
            If DBLocation > "" And InStr(DBLocation, "\") = 0 Then
                If InStr(DBLocation, ".") = 0 Then DBLocation = "\" & DBLocation
                DBLocation = DBLocation.Replace(".", "\")
            End If
            If DBLocation = "" Then DBLocation = "c:\pbsvb"
            DBCn = DBEngine.OpenDatabase(DBLocation & "\" & "PBS.Mdb", False, True, ";pwd=" & dbPwd)
            Dim SQLstmt As String = ""
            ' The count query uses the same filters as the row query but ignores srchFromPart, so
            ' it reports the total matches across all pages.
            If srchCatalog > "" Then
                SQLstmt = "Select Count (*) from Catalog inner Join Product on Product.Part= Catalog.Part Where [Catalog] = '" & srchCatalog & "'"
                If srchSubCatalog > "" Then
                    SQLstmt += " and SubCatalog ='" & srchSubCatalog & "'"
                End If
            End If
            If srchPart > "" Then
                SQLstmt = "Select Count (*) from Product Where Product.Part Like '" & srchPart & "*'"
            End If
            If srchWord > "" Then
                SQLstmt = "Select Count (*) from Product Where Product.Descr Like '*" & srchWord & "*'"
            End If
            Dim XRs As DAO.Recordset
            XRs = DBCn.OpenRecordset(SQLstmt)
            Dim SearchItems As Integer
            ' The total becomes the header's first field and the record-count column of every row.
            If XRs.RecordCount > 0 Then
                SearchItems = XRs.Fields(0).Value
            Else
                SearchItems = 0
            End If
            Dim Records As Integer
            Dim x As Integer
            ' A zero row limit falls back to 10 rows.
            If Val(SearchRecords) = 0 Then
                Records = 10
            Else
                Records = Val(SearchRecords)
            End If
            ' Str puts a leading space before a positive number, which keeps "top" and the count
            ' apart, e.g. "Select  top  10".
            SQLstmt = "Select  top " & Str(Records)
            ' Catalog search joins Catalog to Product; ordering by part and requiring Part >
            ' srchFromPart gives the next page after the last part already shown.
            If srchCatalog > "" Then
                SQLstmt += " Product.Part, OEM as RefPart, Descr, Price1,Price2,Price3,Price4,Price5,Price6, "
                SQLstmt += " PriceLvl, GrpCode, SubGroup,Promo1,Promo2,Promo3,Promo4,Promo5,Promo6, Prostdate,ProFinDate,Future1,Future2,"
                SQLstmt += " PQty1,PQty2,PQty3,PQty4,PQty5,PQty6, FixPrice, "
                SQLstmt += " OEM, FixPrice,InStkQty, CustOrdQty,BkOrdQty,JCOrdQty,BarCode, Product.Notes, PrefSupp, PrefSupp2, CurrCost,LastCost,AveCost,TaxCode, "
                SQLstmt += " markup,pricelvl,PackSize, Product.PictureFile, Product.Category, SuppOrdDate, Deposit,Product.Brand "
                SQLstmt = SQLstmt & " from Catalog inner Join Product on Product.Part= Catalog.Part Where [Catalog] = '" & srchCatalog & "'"
                If srchSubCatalog > "" Then
                    SQLstmt = SQLstmt & " and SubCatalog ='" & srchSubCatalog & "'"
                End If
                If srchFromPart > "" Then
                    SQLstmt = SQLstmt & " and Product.Part > '" & srchFromPart & "'"
                End If
                SQLstmt += " Order By Product.Part "
            End If
            ' Part search matches parts beginning with the text, e.g. "AB" matches "AB100".
            If srchPart > "" Then
                SQLstmt = "Select  top " & Str(Records)
                SQLstmt += " Part, OEM as RefPart, Descr, Price1,Price2,Price3,Price4,Price5,Price6, "
                SQLstmt += " PriceLvl, GrpCode, SubGroup,Promo1,Promo2,Promo3,Promo4,Promo5,Promo6, Prostdate,ProFinDate,Future1,Future2,"
                SQLstmt += " PQty1,PQty2,PQty3,PQty4,PQty5,PQty6, FixPrice, "
                SQLstmt += " OEM, FixPrice,InStkQty, CustOrdQty,BkOrdQty,JCOrdQty,BarCode, Notes, PrefSupp, PrefSupp2, CurrCost,LastCost,AveCost,TaxCode, "
                SQLstmt += " markup,pricelvl,PackSize, PictureFile, Category,SuppOrdDate, Deposit,Product.Brand "
                SQLstmt = SQLstmt & " from Product  Where Product.Part like  '" & srchPart & "*'"
                If srchFromPart > "" Then
                    SQLstmt = SQLstmt & " and Product.Part > '" & srchFromPart & "'"
                End If
                SQLstmt += " Order By Product.Part "
            End If
            ' Word search matches the text anywhere in the description.
            If srchWord > "" Then
                SQLstmt = "Select  top " & Str(Records)
                SQLstmt += " Part, OEM as RefPart, Descr, Price1,Price2,Price3,Price4,Price5,Price6, "
                SQLstmt += " PriceLvl, GrpCode, SubGroup,Promo1,Promo2,Promo3,Promo4,Promo5,Promo6, Prostdate,ProFinDate,Future1,Future2,"
                SQLstmt += " PQty1,PQty2,PQty3,PQty4,PQty5,PQty6, FixPrice, "
                SQLstmt += " OEM, FixPrice,InStkQty, CustOrdQty,BkOrdQty,JCOrdQty,BarCode, Notes, PrefSupp, PrefSupp2, CurrCost,LastCost,AveCost,TaxCode, "
                SQLstmt += " markup,pricelvl,PackSize, PictureFile, Category,SuppOrdDate, Deposit,Product.Brand "
                SQLstmt = SQLstmt & " from Product  Where Product.Descr like  '*" & srchWord & "*'"
                If srchFromPart > "" Then SQLstmt = SQLstmt & " and Product.Part > '" & srchFromPart & "'"
                SQLstmt += " Order By Product.Part "
            End If
            Dim PartsRs As DAO.Recordset
            PartsRs = DBCn.OpenRecordset(SQLstmt)
            Dim InfoRs As DAO.Recordset
            InfoRs = DBCn.OpenRecordset("Select * From Info")
            Dim PBSInfoRs As DAO.Recordset
            PBSInfoRs = DBCn.OpenRecordset("Select * From PBSInfo")
            Dim BusRs As DAO.Recordset
            BusRs = DBCn.OpenRecordset("Select * From BusInfo")
            Dim CustRs As DAO.Recordset
            CustRs = DBCn.OpenRecordset("Select * from Customer where Custcode = '" & CustCode & "'")
            Dim ProdAltRs As DAO.Recordset
            ' ProdAlt, ProdCsgn and Catalog are opened as indexed tables so they can be sought per
            ' part inside the loop.
            ProdAltRs = DBCn.OpenRecordset("ProdAlt")
            ProdAltRs.Index = "ProdSupp"
            Dim ProdCsgnRs As DAO.Recordset
            ProdCsgnRs = DBCn.OpenRecordset("ProdCsgn")
            ProdCsgnRs.Index = "Part"
            Dim CatRs As DAO.Recordset
            CatRs = DBCn.OpenRecordset("Catalog")
            CatRs.Index = "Part"
            ' The warehouse comes from Info.CsgnWH unless WHArea trims to more than one character,
            ' e.g. "B" keeps the Info value while "B2" replaces it.
            sCsgnWH = Trim(InfoRs.Fields("CsgnWH").Value & "")
            If Len(Trim(WHArea)) > 1 Then
                sCsgnWH = WHArea
            End If
            SCsgnYN = Trim(InfoRs.Fields("CsgnYN").Value)
            ' Moving to the last row and back makes RecordCount the full number of rows, which
            ' sizes the output array.
            If PartsRs.RecordCount > 0 Then
                PartsRs.MoveLast()
                PartsRs.MoveFirst()
            End If
            Dim CountRecs As Integer = PartsRs.RecordCount
            ' An unknown customer closes everything opened so far and returns an error string,
            ' since every price depends on the customer record.
            If CustRs.RecordCount = 0 Then
                PartsRs.Close()
                InfoRs.Close()
                CustRs.Close()
                PBSInfoRs.Close()
                BusRs.Close()
                ProdAltRs.Close()
                ProdCsgnRs.Close()
                CatRs.Close()
                DBCn.Close()
                Return "!Customer Not Found..."
            End If
            ' Reset before reading the option so a value from an earlier call never carries over
            ' when the userlist row is absent.
            CustSpecialPriceOverPQty = 0
            Dim rsUserList As DAO.Recordset = DBCn.OpenRecordset("Select top 1 [value] from userlist where field = 'option_CustSpecialPriceOverPQty'")
            If rsUserList.RecordCount > 0 Then CustSpecialPriceOverPQty = PBS.fnTrue(rsUserList.Fields("Value").Value & "")
            rsUserList.Close()
            Dim sXmlMsg As String = ""
            ' Slot 0 holds the header and slots 1 onward hold one row per product.
            Dim sXMLArr(CountRecs) As String
            ' Only slots 0 to 33 are ever assigned, so slot 34 stays empty and each joined row
            ' ends with an empty last field.
            Dim Data(34) As String
            ' Slot 0 is never overwritten in the loop, so every row's first field repeats the
            ' total match count from the header.
            Data(0) = Trim(Str(SearchItems))
            Data(1) = "Part" '1
            Data(2) = "Descr" '2
            Data(3) = "GrpCode" '3
            Data(4) = "OEM" '4
            Data(5) = "RefPart" '5
            Data(6) = "RefPrice" '6
            Data(7) = "BarCode" '7
            Data(8) = "PriceExGst" '8
            Data(9) = "PriceIncGst" '9
            Data(10) = "InStkQty" '10
            Data(11) = "Available" '11
            Data(12) = "Status" '12
            Data(13) = "Picture" '13
            Data(14) = "Notes" '14
            Data(15) = "RecordCount" '15
            Data(16) = "AveCost" '16
            Data(17) = "Price1" '17
            Data(18) = "Price2" '18
            Data(19) = "Price3" '19
            Data(20) = "Price4" '20
            Data(21) = "Price5" '21
            Data(22) = "Price6" '22
            Data(23) = "Disc" '23
            Data(24) = "PackSize" '24
            Data(25) = "PictureFile" '25
            Data(26) = "QtyPriceLevels" '26
            Data(27) = "CustOrdQty" '27
            Data(28) = "BkOrdQty" '28
            Data(29) = "ConsolidatedInStkQty" '29
            Data(30) = "TaxCode" '30
            Data(31) = "Category" '31
            Data(32) = "SuppOrdDate" '32
            Data(33) = "Deposit" '33
            sXMLArr(0) = String.Join("~_", Data)
            Dim ndx As Integer = 0
            If PartsRs.RecordCount > 0 Then
                Dim Qualified As Boolean = False
                Dim RetVal As Boolean
                PartsRs.MoveFirst()
                While Not PartsRs.EOF
                    RetVal = True
                    If RetVal = True Then
                        ' The array grows if more rows arrive than were counted, and reading stops
                        ' once more than Records rows have been seen.
                        ndx += 1
                        If ndx > sXMLArr.Length - 1 Then ReDim Preserve sXMLArr(ndx)
                        If ndx > Records Then Exit While
                        Data(1) = fnPad(PartsRs.Fields("Part").Value & "")
                        Data(2) = fnPad(PartsRs.Fields("Descr").Value & "")
                        Data(3) = fnPad(PartsRs.Fields("GrpCode").Value & "") 'Grouping
                        Data(4) = fnPad(PartsRs.Fields("OEM").Value & "")
                        ' With ShowSODate set and a valid supplier-order date, the OEM field shows
                        ' that date as "(S/O date)" instead.
                        If BusRs.Fields("ShowSODate").Value = True Then
                            If IsDate(PartsRs.Fields("SuppOrdDate").Value & "") Then Data(4) = "(S/O " & fnPad(PartsRs.Fields("SuppOrdDate").Value & "") & ")"
                        End If
                        Data(5) = fnPad(PartsRs.Fields("RefPart").Value & "")
                        ' The reference price starts as Price1 with two decimals, e.g. 12.5 gives
                        ' "12.50"; it may be raised after pricing.
                        Data(6) = Format(Val(PartsRs.Fields("Price1").Value & ""), "#####0.00")
                        Data(7) = fnPad(PartsRs.Fields("BarCode").Value & "") '7
                        CRefPrice = Val(PartsRs.Fields("Price1").Value & "") '6
                        Dim CPrice As Double = Val(PartsRs.Fields("Price1").Value & "")
                        ' These shared fields are cleared for each row so discount and
                        ' quantity-break text from the previous product are not reused.
                        CustomerDisc = ""
                        CustomerPLvl = ""
                        QtyPriceLevels = ""
                        ' The customer price starts from Price1 and is worked out by CalcPrice for
                        ' the customer's price level and PricingQty.
                        CPrice = CalcPrice(CustRs.Fields("PriceLvl").Value & "", CPrice, InfoRs, PartsRs, CustRs, PBSInfoRs, BusRs, PricingQty, "", False)
                        Dim PrcLvl As String
                        ' The grouping key used to match special prices is the part's own price
                        ' level, the preferred supplier, or the group code, depending on which
                        ' Info and PBSInfo flags are set.
                        If InfoRs.Fields("PriceLvl").Value = True Then
                            PrcLvl = Trim(PartsRs.Fields("PriceLvl").Value & "")
                        ElseIf PBSInfoRs.Fields("PriceBySupplier").Value = True Then
                            PrcLvl = Trim(PartsRs.Fields("PrefSupp").Value & "")
                        Else
                            PrcLvl = Trim(PartsRs.Fields("GrpCode").Value & "")
                        End If
                        '----------------------------------------------------------------------------------------
                        ' Get Special Pricing
                        ' Modify to include '*' 
                        sqlstmt = "SELECT CustCode,Group,SubGroup,Disc,GrpPrice,Part,Price,QtyPrice,RefPrice,StartDate,EndDate,PromoCode,Brand FROM CustPrce "
                        ' Special prices are matched when they belong to the customer, its PriceAs
                        ' or PriceAs2 customers, or its promo code. They must also target this
                        ' part, its price group, its brand, or the wildcard group "*" with the
                        ' part's subgroup; the subgroup case is skipped when it contains "|".
                        sqlstmt = sqlstmt & "WHERE ((CustCode = '" & Replace(Trim(CustRs.Fields("Custcode").Value & ""), "'", "''") & "'"
                        If Trim(CustRs.Fields("PriceAs").Value & "") > "" Then sqlstmt = sqlstmt & " or CustCode = '" & Replace(CustRs.Fields("PriceAs").Value & "", "'", "''") & "'"
                        If Trim(CustRs.Fields("PriceAs2").Value & "") > "" Then sqlstmt = sqlstmt & " or CustCode = '" & Replace(CustRs.Fields("PriceAs2").Value & "", "'", "''") & "'"
                        If Trim(CustRs.Fields("PromoAS").Value & "") > "" Then sqlstmt = sqlstmt & " or PromoCode = '" & Replace(CustRs.Fields("PromoAS").Value & "", "'", "''") & "'"
                        sqlstmt = sqlstmt & ")"
                        sqlstmt = sqlstmt & " and (Part = '" & Replace(Trim(PartsRs.Fields("Part").Value & ""), "'", "''") & "'"
                        If PrcLvl > "" Then sqlstmt = sqlstmt & " or Group = '" & Replace(PrcLvl, "'", "''") & "'"
                        If Trim(PartsRs.Fields("Brand").Value & "") > "" Then sqlstmt = sqlstmt & " or Brand = '" & Replace(Trim(PartsRs.Fields("Brand").Value & ""), "'", "''") & "'"
                        If Trim(PartsRs.Fields("SubGroup").Value & "") > "" And InStr(Trim(PartsRs.Fields("SubGroup").Value & ""), "|") = 0 Then
                            sqlstmt = sqlstmt & " or (Group = '*' and subgroup='" & Replace(Trim(PartsRs.Fields("SubGroup").Value & ""), "'", "''") & "')"
                        End If
                        sqlstmt = sqlstmt & "))"
                        ' Rows are ordered by part, group, subgroup and brand, then by quantity
                        ' break ascending; val(QtyPrice & '') turns a blank quantity into 0 so it
                        ' sorts as a number.
                        sqlstmt += " ORDER BY  Part, [Group] ASC, SubGroup,Brand, val(QtyPrice & '') ASC"
                        Dim SpecPriceRs As DAO.Recordset
                        SpecPriceRs = DBCn.OpenRecordset(sqlstmt)
                        If SpecPriceRs.RecordCount > 0 Then
                            SpecPriceRs.MoveLast()
                            SpecPriceRs.MoveFirst()
                            Dim SpecPriceRecs As Integer = SpecPriceRs.RecordCount
                            Dim SpecPriceArr As New Object
                            If SpecPriceRecs > 0 Then
                                ' All matching rows go to SpecPriceArray as a GetRows array; a
                                ' zero result means no special price applies and the current price
                                ' stays.
                                SpecPriceArr = SpecPriceRs.GetRows(SpecPriceRecs)
                                Dim SpecPrice As Double = SpecPriceArray(CustRs.Fields("PriceLvl").Value & "", CPrice, InfoRs, PartsRs, CustRs, PBSInfoRs, BusRs, SpecPriceArr, PricingQty, SpecPriceRecs, "", False)
                                If Not SpecPrice = 0 Then CPrice = SpecPrice
                            End If
                        End If
                        SpecPriceRs.Close()
                        ' Only the first letter of the customer's price level picks the promotion
                        ' column.
                        Dim PrmLvl As String = UCase(Mid(Trim(CustRs.Fields("PriceLvl").Value & ""), 1, 1))
                        Dim PrmPrice As Double = 0
                        '----------------------------------------------------------------------------------------
                        'start promo price
                        If CustRs.Fields("NoPromo").Value = False And IsDate(PartsRs.Fields("ProstDate").Value & "") And IsDate(PartsRs.Fields("ProFinDate").Value & "") Then
                            Dim pBegD As Date = PartsRs.Fields("ProstDate").Value
                            Dim pEndD As Date = PartsRs.Fields("ProFinDate").Value
                            Dim cmpDate As Date = InfoRs.Fields("PbsDate").Value & ""
                            If cmpDate >= pBegD And cmpDate <= pEndD Then
                                ' Levels G to K fall back to A. Letters A to F pick Promo1 to
                                ' Promo6, and any other letter keeps the Promo1 value set first.
                                If PrmLvl > "F" And PrmLvl < "L" Then PrmLvl = "A"
                                PrmPrice = Val(PartsRs.Fields("Promo1").Value & "")
                                If PrmLvl = "A" Then PrmPrice = Val(PartsRs.Fields("Promo1").Value & "")
                                If PrmLvl = "B" Then PrmPrice = Val(PartsRs.Fields("Promo2").Value & "")
                                If PrmLvl = "C" Then PrmPrice = Val(PartsRs.Fields("Promo3").Value & "")
                                If PrmLvl = "D" Then PrmPrice = Val(PartsRs.Fields("Promo4").Value & "")
                                If PrmLvl = "E" Then PrmPrice = Val(PartsRs.Fields("Promo5").Value & "")
                                If PrmLvl = "F" Then PrmPrice = Val(PartsRs.Fields("Promo6").Value & "")
                            End If
                            ' The promotion wins only when positive and below the current price,
                            ' e.g. price 20 and Promo2 15 at level B give 15, and the discount
                            ' text is cleared.
                            If PrmPrice > 0 And PrmPrice < CPrice Then
                                CPrice = PrmPrice
                                CustomerDisc = ""
                            End If
                        End If
                        'end promo
                        If CRefPrice < CPrice Then CRefPrice = CPrice
                        ' After the reference price has been raised to at least the final price,
                        ' it replaces the Price1 text only when positive; e.g. Price1 10 and a
                        ' special price of 12 show a reference of 12.00.
                        If CRefPrice > 0 Then Data(6) = Format(CRefPrice, "#####0.00")
                        Data(8) = Format(CPrice, "#####0.00") '8
                        Data(9) = Format(CPrice, "#####0.00") '9
                        ' Stock and available figures start product-wide; the consolidated stock
                        ' slot keeps the product total even when an area overrides the others
                        ' below.
                        Data(10) = Val(PartsRs.Fields("InStkQty").Value & "")
                        Data(11) = Val(PartsRs.Fields("InStkQty").Value & "") - Val(PartsRs.Fields("CustOrdQty").Value & "") - Val(PartsRs.Fields("JCOrdQty").Value & "")
                        Data(29) = Val(PartsRs.Fields("InStkQty").Value & "")
                        Data(30) = fnPad(PartsRs.Fields("TaxCode").Value & "")
                        Data(31) = fnPad(PartsRs.Fields("Category").Value & "")
                        Data(32) = fnPad(PartsRs.Fields("SuppOrdDate").Value & "")
                        Data(33) = fnPad(PartsRs.Fields("Deposit").Value & "")


                        ' With consignment on and a warehouse other than ALL, stock, available,
                        ' customer-order and back-order figures come from that warehouse, and are
                        ' zero if it has no row for the part.
                        If SCsgnYN And sCsgnWH > "" And Not UCase(sCsgnWH) = "ALL" Then
                            ProdCsgnRs.Seek("=", PartsRs.Fields("Part").Value & "", sCsgnWH)
                            If Not ProdCsgnRs.NoMatch Then
                                Data(10) = Format(Val(ProdCsgnRs.Fields("Instkqty").Value & ""), "#####0")
                                Data(11) = Format(Val(ProdCsgnRs.Fields("Instkqty").Value & "") - Val(ProdCsgnRs.Fields("CustOrdQty").Value & "") - Val(ProdCsgnRs.Fields("JCOrdQty").Value & ""), "#####0")
                                Data(27) = Format(Val(ProdCsgnRs.Fields("CustOrdQty").Value & ""), "#####0")
                                Data(28) = Format(Val(ProdCsgnRs.Fields("BkOrdQty").Value & ""), "#####0")
                            Else
                                Data(10) = 0
                                Data(11) = 0
                                Data(27) = 0
                                Data(28) = 0
                            End If
                        End If


                        ' Status is "Y" only when available is at least 1, e.g. 0.5 available
                        ' gives "N".
                        If Val(Data(11)) < 1 Then Data(12) = "N" Else Data(12) = "Y"
                        Dim PictureDirectory As String = ""
                        PictureDirectory = AppDomain.CurrentDomain.BaseDirectory & "pics\"
                        ' Picture lookup order is part.jpg, then part.png, then
                        ' Product.PictureFile, then for part or word searches Catalog.PictureFile;
                        ' each later file that exists replaces the earlier choice.
                        If System.IO.File.Exists(PictureDirectory & Trim(PartsRs.Fields("Part").Value) & ".jpg") Then
                            Data(13) = "Y"
                            Data(25) = Trim(PartsRs.Fields("Part").Value) & ".jpg"
                        ElseIf System.IO.File.Exists(PictureDirectory & Trim(PartsRs.Fields("Part").Value) & ".png") Then
                            Data(13) = "Y"
                            Data(25) = Trim(PartsRs.Fields("Part").Value) & ".png"
                        Else
                            Data(13) = "N"
                            Data(25) = ""
                        End If
                        Data(14) = PartsRs.Fields("Notes").Value & "" 'Notes/Features
                        Data(15) = Str(Trim(SearchItems)) 'no. of records
                        Data(16) = Format(Val(PartsRs.Fields("AveCost").Value & ""), "#####0.00") '16
                        Data(17) = Format(Val(PartsRs.Fields("Price1").Value & ""), "#####0.00") '17
                        Data(18) = Format(Val(PartsRs.Fields("Price2").Value & ""), "#####0.00") '18
                        Data(19) = Format(Val(PartsRs.Fields("Price3").Value & ""), "#####0.00") '19
                        Data(20) = Format(Val(PartsRs.Fields("Price4").Value & ""), "#####0.00") '20
                        Data(21) = Format(Val(PartsRs.Fields("Price5").Value & ""), "#####0.00") '21
                        Data(22) = Format(Val(PartsRs.Fields("Price6").Value & ""), "#####0.00") '22
                        ' A discount of "0" is shown blank.
                        If CustomerDisc = "0" Then CustomerDisc = ""
                        Data(23) = CustomerDisc '23
                        Data(24) = Trim(PartsRs.Fields("PackSize").Value & "") '24
                        If Trim(PartsRs.Fields("PictureFile").Value & "") > "." Then
                            If System.IO.File.Exists(PictureDirectory & Trim(PartsRs.Fields("PictureFile").Value) & "") Then
                                Data(13) = "Y"
                                Data(25) = PartsRs.Fields("PictureFile").Value & ""
                            End If
                        End If
                        Data(26) = QtyPriceLevels '26
                        ' Catalog details are looked up only for part and word searches; for
                        ' catalog searches the query already joined Catalog. A non-blank Features
                        ' value replaces the notes.
                        If srchPart > "" Or srchWord > "" Then
                            CatRs.Seek("=", Trim(PartsRs.Fields("Part").Value & ""))
                            If Not CatRs.NoMatch Then
                                If Trim(CatRs.Fields("PictureFile").Value & "") > "." Then
                                    If System.IO.File.Exists(PictureDirectory & Trim(CatRs.Fields("PictureFile").Value) & "") Then
                                        Data(13) = "Y"
                                        Data(25) = CatRs.Fields("PictureFile").Value & ""
                                    End If
                                End If
                                If Trim(CatRs.Fields("Features").Value & "") > "." Then Data(14) = CatRs.Fields("Features").Value & ""
                            End If
                        End If
                        ' The row is joined into its slot with the same "~_" separator as the
                        ' header.
                        sXMLArr(ndx) = String.Join("~_", Data)
                        x = 0
                        ProdAltRs.Seek("=", fnPad(PartsRs.Fields("Part").Value & ""), "XREF")
                    End If
                    PartsRs.MoveNext()
                End While
            End If
            ' Trims the array to the header plus the rows filled, so an empty result returns just
            ' the header.
            ReDim Preserve sXMLArr(ndx)
            sXmlMsg = String.Join("~|", sXMLArr)
            PartsRs.Close()
            InfoRs.Close()
            PBSInfoRs.Close()
            BusRs.Close()
            ProdAltRs.Close()
            CustRs.Close()
            ProdCsgnRs.Close()
            CatRs.Close()
            DBCn.Close()
            Return sXmlMsg
        Catch ex As Exception
            ' Logs the error with class and method name, closes the database, and returns the
            ' message prefixed with "!".
            PBS.LogError(Me.GetType().Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod.Name, ex.Message)
            closeDB(DBCn)
            Return "!" & ex.Message
        End Try
    End Function

#End Region

End Class
