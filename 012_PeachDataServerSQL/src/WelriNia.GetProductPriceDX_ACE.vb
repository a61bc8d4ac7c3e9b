' Answers a product search with one delimited text reply: a header of field names, then for each
' selected Product row the customer price, reference price, stock, availability, picture and notes
' fields. GetProductPriceDX_ACE checks the lock status, resolves the folder and opens PBS.Mdb
' read-only through DAO. It may narrow the search to the customer's own part code, then walks the
' rows. Each row is priced in this order: CalcPrice, last invoice, SpecPriceArray, promotion,
' retail price, rebate, markup, future price and a 4% uplift. Fields are joined with "~_" and rows
' with "~|"; errors return "!" text.
Option Strict Off
Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports System.Text.RegularExpressions
Imports System.IO
Imports System.Security.Cryptography
Imports Microsoft.Office.Interop.Access.Dao
Imports System.IO.Compression

Partial Public Class WelriNia

#Region "Product"


    ''' <summary>
    ''' PricingQty is passed to CalcPrice and SpecPriceArray as the quantity, so quantity breaks
    ''' depend on it. SearchRecords caps both the SELECT TOP and the rows returned, and 0 means a
    ''' limit of 10 with no further cap.
    ''' </summary>
    Friend Function GetProductPriceDX_ACE(SrchProductSQL As String, WHArea As String, DBLocation As String, SearchRecords As Integer, CustCode As String,
                                      RebateYN As Boolean, PricingQty As Single) As String
        ' A status beginning with "!" is passed straight back before the database is opened.
        Dim LockStatusCheck As String = getLockStatus(DBLocation, "READ", "")
        If Mid(LockStatusCheck, 1, 1) = "!" Then
            Return LockStatusCheck
        End If
        Dim LocalDS As New DataSet

        Dim LocalDB As Database
        Dim LocalPBS As Recordset, LocalCust As Recordset
        Dim LocalProd As Recordset, LocalPriceTable As Recordset, LocalSuppliers As Recordset, LocalBus As Recordset
        Dim LocalPSup As Recordset
        Dim LocalCSgnPart As Recordset
        Dim LocalProdSpec As Recordset
        ' This flag is set when ProdSpec holds more than 100 records; Notes are then taken from
        ' ProdSpec.Specs instead of Product.Notes.
        Dim LocalProdSpecBigF As Boolean = False
        Dim Area = ""
        Dim CsgnF As Boolean
        Dim SpecPrice As Double
        Dim CustPLvl As String, CustFldName As String
        Dim RecNo As Integer, LoopNo As Integer, j As Integer
        Dim SelectSql As String, SpecialPriceMessage As String
        Dim lNo As Integer, SalesCodeStr As String
        Dim CSelectRecCount As Integer
        Dim brand As String
        Dim HardBuffer As String
        Dim LOrow() As String
        Dim RowBuffer As String

        Dim SearchSql As String, PriceRow As String
        Dim TimeLine As New Stopwatch
        Dim TimeLineCust As New Stopwatch
        Dim TimeLinePrice As New Stopwatch
        ' True when a POLData folder exists beside the database. It switches the ordering to Brand
        ' then Part, and it turns on the markup, future-price and 4% uplift steps.
        Dim BiggerSearchAllowed As Boolean = False
        Dim ProdDir As String = ""
        Dim SrchProductSQLAlt As String = ""
        TimeLine.Start()
        TimeLineCust.Start()
        TimeLinePrice.Start()
        Try
            ' Folder resolution works as in GetProductPriceDS. "./" is relative to the base
            ' directory, a name without backslashes has its dots turned into backslashes, and an
            ' empty value falls back to c:\pbsvb.
            If Left(DBLocation, 2) = "./" Then
                DBLocation = System.AppDomain.CurrentDomain.BaseDirectory & Mid(DBLocation, 3, Len(DBLocation) - 2)
                DBLocation = DBLocation.Replace("/", "\")
            End If
            If DBLocation > "" And InStr(DBLocation, "\") = 0 Then
                If InStr(DBLocation, ".") = 0 Then DBLocation = "\" & DBLocation
                Dim i As Integer
                For i = 1 To Len(DBLocation)
                    If Mid(DBLocation, i, 1) = "." Then
                        Mid(DBLocation, i, 1) = "\"
                    End If
                Next
            End If
            If DBLocation = "" Then
                DBLocation = "c:\pbsvb"
            End If
            LocalDB = DBEngine.OpenDatabase(DBLocation & "\PBS.Mdb", False, True, ";pwd=" & dbPwd)
            LocalPBS = LocalDB.OpenRecordset("Info")
            LocalPSup = LocalDB.OpenRecordset("PBSInfo")
            LocalBus = LocalDB.OpenRecordset("BusInfo")
            ' The search clause arrives with & and < encoded as ^ and `.
            SrchProductSQL = SrchProductSQL.Replace("^", "&")
            SrchProductSQL = SrchProductSQL.Replace("`", "<")
            Dim RefPriceF As Boolean = False
            Dim RefPart As String = ""
            Dim Part As String = ""
            Dim FoundItem As Integer = 0
            Dim di As New DirectoryInfo(DBLocation & "\POLData")
            If di.Exists = True Then
                BiggerSearchAllowed = True
            End If
            ' With PBSInfo.CustomerPart on, the second quoted literal of the search is tried as
            ' the customer's own part code. For Part like 'AB*' or OEM like 'XY12*', splitting on
            ' ' gives XY12* at index 3, and removing the stars leaves XY12.
            If LocalPSup.Fields("CustomerPart").Value = True Then
                'if OEM then we lookup refpart.  If only 1 result found then goto that part
                If SrchProductSQL.Split("'").Length > 3 Then
                    RefPart = SrchProductSQL.Split("'")(3).Replace("*", "")
                    Dim PriceTableX As Recordset = LocalDB.OpenRecordset("CustPrce")
                    PriceTableX.Index = "CustomerPart"
                    ' Codes of three or more characters are looked up in CustPrce by customer and
                    ' customer part. A hit whose Part exists in Product replaces the search with
                    ' that single part and sets the match count to 1.
                    If Len(Trim(RefPart)) > 2 Then
                        PriceTableX.Seek("=", CustCode, RefPart)
                        If PriceTableX.NoMatch = False Then
                            Part = PriceTableX.Fields("Part").Value & ""
                            If Part > "" Then
                                SelectSql = "Select  top 1"
                                SelectSql &= " Part, OEM as RefPart, Descr, Price1,Price2,Price3,Price4,Price5,Price6, "
                                SelectSql &= " PriceLvl, GrpCode, SubGroup, PrefSupp, PrefSupp2, Promo1,Promo2,Promo3,Promo4,Promo5,Promo6, Prostdate,ProFinDate,Future1,Future2,"
                                SelectSql &= " PQty1,PQty2,PQty3,PQty4,PQty5,PQty6, FixPrice, "
                                SelectSql &= " OEM, FixPrice,InStkQty, CustOrdQty,BkOrdQty,JCOrdQty,BarCode, Notes,  CurrCost,LastCost,AveCost,TaxCode, "
                                SelectSql &= " markup,pricelvl,PackSize, PictureFile, Category,SuppOrdDate, Deposit,UnitSale,UnitQty,Brand,PriceFRetail,weburl "
                                SelectSql &= " from Product"
                                SelectSql &= " Where Product.Part = '" & Part & "'"
                                Dim ProdRef As Recordset = LocalDB.OpenRecordset(SelectSql)
                                If ProdRef.RecordCount > 0 Then
                                    RefPriceF = True
                                    FoundItem = 1
                                End If
                                CloseRS(ProdRef)
                            End If
                        End If
                    End If
                    CloseRS(PriceTableX)
                End If
            End If
            ' The normal path counts all matches for the header, then fetches at most LoopNo rows;
            ' a SearchRecords of 0 gives a limit of 10.
            If RefPriceF = False Then
                SrchProductSQLAlt = "Select Count (*) from Product Where " & SrchProductSQL
                Dim CountRS As Recordset = LocalDB.OpenRecordset(SrchProductSQLAlt)
                If CountRS.RecordCount > 0 Then
                    FoundItem = CountRS.Fields(0).Value
                Else
                    FoundItem = 0
                End If
                CloseRS(CountRS)
                If Val(SearchRecords) = 0 Then
                    LoopNo = 10
                Else
                    LoopNo = CInt(Val(SearchRecords))
                End If
                ' Str puts a leading space before a positive number, which keeps it apart from top
                ' in the SQL text.
                SelectSql = "Select  top " & Str(LoopNo)
                SelectSql &= " Part, OEM as RefPart, Descr, Price1,Price2,Price3,Price4,Price5,Price6,"
                SelectSql &= " PriceLvl, GrpCode, SubGroup,Promo1,Promo2,Promo3,Promo4,Promo5,Promo6, Prostdate,ProFinDate,Future1,Future2,"
                SelectSql &= " PQty1,PQty2,PQty3,PQty4,PQty5,PQty6, FixPrice,"
                SelectSql &= " OEM, FixPrice,InStkQty, CustOrdQty,BkOrdQty,JCOrdQty,BarCode, Notes, PrefSupp, PrefSupp2, CurrCost,LastCost,AveCost,TaxCode,"
                SelectSql &= " markup,pricelvl,PackSize, PictureFile, Category,SuppOrdDate, Deposit,UnitSale,UnitQty,Brand,PriceFRetail,weburl"
                SelectSql &= " from Product"
                SelectSql &= " Where " & SrchProductSQL

                ' A single-row fetch needs no ordering. Otherwise rows come by Part, or by Brand
                ' then Part when POLData exists.
                If LoopNo > 1 Then
                    If BiggerSearchAllowed = False Then
                        SelectSql &= " Order By Part "
                    Else
                        SelectSql &= " Order By Brand, Part"
                    End If
                End If
            End If

            LocalProd = LocalDB.OpenRecordset(SelectSql)
            LocalSuppliers = LocalDB.OpenRecordset("ProdAlt")
            LocalSuppliers.Index = "ProdSupp"

            ' The customer is read with an SQL query rather than a Seek, so an unknown code shows
            ' up below as a RecordCount of 0.
            LocalCust = LocalDB.OpenRecordset("Select * from Customer where Custcode = '" & Replace(CustCode, "'", "''") & "'")

            LocalProdSpec = LocalDB.OpenRecordset("ProdSpec")
            LocalProdSpec.Index = "Part"
            ' MoveFirst and MoveLast make the count complete before it is tested against the
            ' 100-record threshold.
            If LocalProdSpec.RecordCount > 0 Then
                LocalProdSpec.MoveFirst()
                LocalProdSpec.MoveLast(0)
                If LocalProdSpec.RecordCount > 100 Then
                    LocalProdSpecBigF = True
                End If
            End If
            LocalCSgnPart = LocalDB.OpenRecordset("ProdCsgn")
            LocalCSgnPart.Index = "Part"
            ' The consignment area defaults to Info.CsgnWH, and a WHArea longer than one character
            ' overrides it. CsgnF is taken from Info.CsgnYN.
            Area = Trim(LocalPBS.Fields("CsgnWH").Value & "")
            If Len(Trim(WHArea)) > 1 Then
                Area = WHArea
            End If
            CsgnF = Trim(LocalPBS.Fields("CsgnYN").Value)
            ' MoveLast fills RecordCount, which sizes LOrow, and MoveFirst returns the cursor to
            ' the start.
            If LocalProd.RecordCount > 0 Then
                LocalProd.MoveLast(0)
                LocalProd.MoveFirst()
            End If
            RecNo = LocalProd.RecordCount
            TimeLineCust.Stop()
            ' An unknown customer closes everything and returns the "!" marker instead of a header
            ' row.
            If LocalCust.RecordCount = 0 Then
                CloseRS(LocalProd)
                CloseRS(LocalCSgnPart)
                CloseRS(LocalProdSpec)
                CloseRS(LocalPBS)
                CloseRS(LocalPSup)
                CloseRS(LocalBus)
                CloseRS(LocalSuppliers)
                CloseRS(LocalCust)
                CloseDB(LocalDB)
                Return "!Customer Not Found..."
            End If
            HardBuffer = ""

            ' LOrow(0) holds the header and slots 1 to RecNo take the output rows. The array grows
            ' when needed and is trimmed to the rows written before joining.
            ReDim LOrow(RecNo)
            ' alloc holds one row at a time. Slot 0 is set to the match count once and never
            ' changed, so every output row starts with that count. Slot 38 is never set, which
            ' leaves an empty last field on each row. Slots 1 to 37 are rewritten for each
            ' product.
            Dim alloc(38) As String
            alloc(0) = Trim(Str(FoundItem))
            alloc(1) = "Part"
            alloc(2) = "Descr"
            alloc(3) = "GrpCode"
            alloc(4) = "OEM"
            alloc(5) = "RefPart"
            alloc(6) = "RefPrice"
            alloc(7) = "BarCode"
            alloc(8) = "PriceExGst"
            alloc(9) = "PriceIncGst"
            alloc(10) = "InStkQty"
            alloc(11) = "Available"
            alloc(12) = "Status"
            alloc(13) = "Picture"
            alloc(14) = "Notes"
            alloc(15) = "RecordCount"
            alloc(16) = "AveCost"
            alloc(17) = "Price1"
            alloc(18) = "Price2"
            alloc(19) = "Price3"
            alloc(20) = "Price4"
            alloc(21) = "Price5"
            alloc(22) = "Price6"
            alloc(23) = "Disc"
            alloc(24) = "PackSize"
            alloc(25) = "PictureFile"
            alloc(26) = "QtyPriceLevels"
            alloc(27) = "CustOrdQty"
            alloc(28) = "BkOrdQty"
            alloc(29) = "ConsolidatedInStkQty"
            alloc(30) = "TaxCode"
            alloc(31) = "Category"
            alloc(32) = "SuppOrdDate"
            alloc(33) = "Deposit"
            alloc(34) = "UnitSale"
            alloc(35) = "UnitQty"
            alloc(36) = "Brand"
            alloc(37) = "WebUrl"
            ' The header row is the count followed by the field names, all joined with ~_.
            LOrow(0) = (String.Join("~_", alloc))
            lNo = 0
            If LocalProd.RecordCount > 0 Then
                Dim isalpha As Boolean = False
                ' When the clause contains "and brand", the text between its first apostrophe and
                ' its first asterisk is the searched prefix. A prefix ending in a digit turns on
                ' the filter below.
                If InStr(LCase(SrchProductSQL), "and brand") > 0 Then
                    Dim fs As Integer = InStr(SrchProductSQL, "'", vbBinaryCompare)
                    Dim fstrength As Integer = InStr(SrchProductSQL, "*", vbBinaryCompare)
                    brand = Mid(SrchProductSQL, fs + 1, fstrength - fs - 1)
                    Dim strengths = Mid(brand, Len(brand), 1)
                    If strengths >= "0" And strengths <= "9" Then
                        isalpha = True
                    End If
                End If
                LocalProd.MoveFirst()
                While Not LocalProd.EOF

                    Dim output As Boolean = True
                    ' This filter drops any product whose OEM continues with another digit right
                    ' after a digit-ending prefix. So prefix AB1 keeps AB1X but drops AB12. The
                    ' filter is skipped when the customer-part path chose the row.
                    If isalpha = True And RefPriceF = False Then
                        Dim fs As Integer = InStr(SrchProductSQL, "'", vbBinaryCompare)
                        Dim fstrength As Integer = InStr(SrchProductSQL, "*", vbBinaryCompare)
                        Dim strengtholder As String = Trim(Mid(SrchProductSQL, fs + 1, fstrength - fs - 1))
                        brand = Mid(strengtholder, Len(strengtholder), 1)
                        If brand >= "0" And brand <= "9" Then
                            isalpha = True
                        Else
                            isalpha = False
                        End If
                        If isalpha = True Then
                            If Len(Trim(LocalProd.Fields("OEM").Value & "")) > Len(strengtholder) Then
                                brand = Mid(Trim(LocalProd.Fields("OEM").Value & ""), Len(strengtholder) + 1, 1)
                                If brand >= "0" And brand <= "9" Then
                                    output = False
                                End If
                            End If

                        End If
                    End If
                    If output = True Then

                        ' lNo counts only the rows that passed the filter, and the array grows by
                        ' one slot when a row would overflow it.
                        lNo = lNo + 1
                        If lNo > UBound(LOrow) Then ReDim Preserve LOrow(lNo)
                        ' A positive SearchRecords stops the loop once more than that many rows
                        ' have been counted.
                        If SearchRecords > 0 And lNo > SearchRecords Then Exit While
                        alloc(1) = fnPad(LocalProd.Fields("Part").Value & "")  'Part
                        alloc(2) = fnPad(LocalProd.Fields("Descr").Value & "")  'Descr
                        alloc(3) = fnPad(LocalProd.Fields("GrpCode").Value & "")   'GrpCode
                        alloc(4) = fnPad(LocalProd.Fields("OEM").Value & "")
                        ' With BusInfo.ShowSODate on, a valid supplier order date replaces the OEM
                        ' column with "(S/O date)".
                        If LocalBus.Fields("ShowSODate").Value = True Then
                            If IsDate(LocalProd.Fields("SuppOrdDate").Value & "") Then
                                alloc(4) = "(S/O " & fnPad(LocalProd.Fields("SuppOrdDate").Value & "") & ")"
                            End If
                        End If

                        alloc(5) = fnPad(LocalProd.Fields("RefPart").Value & "")
                        ' On the customer-part path, the first row shows the customer's own code
                        ' in both the OEM and RefPart columns.
                        If RefPriceF = True And lNo = 1 Then
                            alloc(4) = RefPart
                            alloc(5) = RefPart
                        End If
                        alloc(6) = Format(Val(LocalProd.Fields("Price1").Value & ""), "#####0.00")
                        alloc(7) = fnPad(LocalProd.Fields("BarCode").Value & "")
                        ' CRefPrice and SpecPrice both start from Price1. CRefPrice ends up as the
                        ' reference price column and SpecPrice as the selling price.
                        CRefPrice = Val(LocalProd.Fields("Price1").Value & "")
                        With LocalProd
                            SpecPrice = Val(LocalProd.Fields("Price1").Value & "")
                            ' The class-level discount, quantity-break and price-level values are
                            ' cleared so that CalcPrice starts each product afresh. CustomerDisc
                            ' and QtyPriceLevels are later written into the Disc and
                            ' QtyPriceLevels columns.
                            CustomerDisc = ""
                            QtyPriceLevels = ""
                            CustomerPLvl = ""
                            SpecPrice = CalcPrice(LocalCust.Fields("PriceLvl").Value & "", SpecPrice, LocalPBS, LocalProd, LocalCust, LocalPSup, LocalBus, PricingQty, "", False)
                        End With
                        TimeLinePrice.Stop()
                        ' For customers priced at the last invoice, the newest IE transaction for
                        ' this customer and part supplies both the reference and selling price.
                        ' Only transactions with a DueDate in the three months before PbsDate are
                        ' considered.
                        If LocalCust.Fields("PriceLastInvoiced").Value = True Then
                            Dim tempRSPriceLast = LocalDB.OpenRecordset("Select top 1 Part,RefPrice,Price from Stktrans where Reference ='" & Trim(LocalCust.Fields("CustCode").Value & "") & "' and Part ='" & LocalProd.Fields("Part").Value & "'  and Trntype = 'IE' and DueDate>#" & Format(DateAdd("m", -3, LocalPBS.Fields("PbsDate").Value & ""), "dd/MMM/yyyy") & "# Order By DueDate Desc ")
                            If tempRSPriceLast.RecordCount > 0 Then
                                CRefPrice = Val(tempRSPriceLast.Fields("RefPrice").Value & "")
                                SpecPrice = Val(tempRSPriceLast.Fields("Price").Value & "")
                            End If
                            CloseRS(tempRSPriceLast)
                        End If

                        ' The group choice and CustPrce query follow GetProductPriceDS, except
                        ' that PricingQty goes to SpecPriceArray. NewVal is kept so the
                        ' retail-price rule can tell whether a special price applied.
                        If LocalPBS.Fields("PriceLvl").Value = True Then
                            CustFldName = Trim(LocalProd.Fields("PriceLvl").Value & "")
                        Else
                            If LocalPSup.Fields("PriceBySupplier").Value = True Then
                                CustFldName = Trim(LocalProd.Fields("PrefSupp").Value & "")
                            Else
                                CustFldName = Trim(LocalProd.Fields("GrpCode").Value & "")
                            End If
                        End If
                        SearchSql = "SELECT CustCode,Group,SubGroup,Disc,GrpPrice,Part,Price,QtyPrice,RefPrice,StartDate,EndDate,PromoCode FROM CustPrce "
                        SearchSql &= "WHERE ((CustCode = '" & Replace(Trim(LocalCust.Fields("Custcode").Value & ""), "'", "''") & "'"
                        If Trim(LocalCust.Fields("PriceAs").Value & "") > "" Then
                            SearchSql &= " or CustCode = '" & Replace(LocalCust.Fields("PriceAs").Value & "", "'", "''") & "'"
                        End If
                        If Trim(LocalCust.Fields("PriceAs2").Value & "") > "" Then
                            SearchSql &= " or CustCode = '" & Replace(LocalCust.Fields("PriceAs2").Value & "", "'", "''") & "'"
                        End If
                        If Trim(LocalCust.Fields("PromoAS").Value & "") > "" Then
                            SearchSql &= " or PromoCode = '" & Replace(LocalCust.Fields("PromoAS").Value & "", "'", "''") & "'"
                        End If
                        SearchSql &= ")"
                        SearchSql &= " and (Part = '" & Replace(Trim(LocalProd.Fields("Part").Value & ""), "'", "''") & "'"
                        If CustFldName > "" Then
                            SearchSql &= " or Group = '" & Replace(CustFldName, "'", "''") & "'"
                        End If
                        If Trim(LocalProd.Fields("SubGroup").Value & "") > "" And InStr(Trim(LocalProd.Fields("SubGroup").Value & ""), "|") = 0 Then
                            SearchSql &= " or (Group = '*' and subgroup='" & Replace(Trim(LocalProd.Fields("SubGroup").Value & ""), "'", "''") & "')"
                        End If
                        SearchSql &= "))"
                        SearchSql &= " ORDER BY  Part, [Group] ASC, SubGroup, val(QtyPrice & '') ASC"
                        LocalPriceTable = LocalDB.OpenRecordset(SearchSql)
                        Dim NewVal As Double = 0
                        If LocalPriceTable.RecordCount > 0 Then
                            LocalPriceTable.MoveLast()
                            LocalPriceTable.MoveFirst()
                            CSelectRecCount = LocalPriceTable.RecordCount
                            Dim rowbuff As Object = New Object
                            If CSelectRecCount > 0 Then
                                rowbuff = LocalPriceTable.GetRows(CSelectRecCount)
                                NewVal = SpecPriceArray(LocalCust.Fields("PriceLvl").Value & "", SpecPrice, LocalPBS, LocalProd, LocalCust, LocalPSup, LocalBus, rowbuff, PricingQty, CSelectRecCount, "", False)
                                If NewVal <> 0 Then
                                    SpecPrice = NewVal
                                End If
                            End If
                        End If
                        CloseRS(LocalPriceTable)

                        ' Promotion letters use the same map as GetProductPriceDS: A to F pick
                        ' Promo1 to Promo6, G to K map to A, and others default to Promo1.
                        ' PromoPriceF records that a promotion won.
                        Dim CustPLvl1 = UCase(Mid(Trim(LocalCust.Fields("PriceLvl").Value & ""), 1, 1))
                        Dim PromoPrice As Double = 0
                        Dim PromoPriceF As Boolean = False

                        If LocalCust.Fields("NoPromo").Value = False And IsDate(LocalProd.Fields("ProstDate").Value & "") And IsDate(LocalProd.Fields("ProFinDate").Value & "") Then
                            Dim PromoDateStart As Date = LocalProd.Fields("ProstDate").Value
                            Dim PromoDateEnd As Date = LocalProd.Fields("ProFinDate").Value
                            Dim PBSDateRS As Date = LocalPBS.Fields("PbsDate").Value & ""
                            If PBSDateRS >= PromoDateStart And PBSDateRS <= PromoDateEnd Then
                                If CustPLvl1 > "F" And CustPLvl1 < "L" Then
                                    CustPLvl1 = "A"
                                End If
                                PromoPrice = Val(LocalProd.Fields("Promo1").Value & "")
                                If CustPLvl1 = "A" Then PromoPrice = Val(LocalProd.Fields("Promo1").Value & "")
                                If CustPLvl1 = "B" Then PromoPrice = Val(LocalProd.Fields("Promo2").Value & "")
                                If CustPLvl1 = "C" Then PromoPrice = Val(LocalProd.Fields("Promo3").Value & "")
                                If CustPLvl1 = "D" Then PromoPrice = Val(LocalProd.Fields("Promo4").Value & "")
                                If CustPLvl1 = "E" Then PromoPrice = Val(LocalProd.Fields("Promo5").Value & "")
                                If CustPLvl1 = "F" Then PromoPrice = Val(LocalProd.Fields("Promo6").Value & "")
                            End If
                            ' Only a positive promotion below the current price is used, and the
                            ' discount text is cleared when it is.
                            If PromoPrice > 0 And PromoPrice < SpecPrice Then
                                PromoPriceF = True
                                SpecPrice = PromoPrice
                                CustomerDisc = ""
                            End If
                        End If
                        ' Primary-supplier retail pricing needs the customer flag, a positive
                        ' Price6 and Product.PriceFRetail. Info.PrntRetail on its own only makes
                        ' Price6 the reference price.
                        If LocalCust.Fields("PrimarySupplierPriceF").Value = True And Val(LocalProd.Fields("Price6").Value & "") > 0 And LocalProd.Fields("PriceFRetail").Value = True Then
                            If LocalPBS.Fields("PrntRetail").Value = True Then
                                CRefPrice = Val(LocalProd.Fields("Price6").Value & "")
                            End If
                            ' Price6 replaces both prices in two cases. The first is when no
                            ' promotion or special price applied and the customer's level is blank
                            ' or A. The second is when the customer has EnforcePriceF and either
                            ' no promotion won or Price6 is below the current price; for example,
                            ' enforced with a 9.00 promotion and Price6 of 8.50 gives 8.50.
                            If (Not PromoPriceF And NewVal = 0 And (Trim(LocalCust.Fields("PriceLvl").Value & "") = "" Or Trim(LocalCust.Fields("PriceLvl").Value & "") = "A")) Or (LocalCust.Fields("EnforcePriceF").Value = True And (Not PromoPriceF Or Val(LocalProd.Fields("Price6").Value & "") < SpecPrice)) Then
                                CRefPrice = Val(LocalProd.Fields("Price6").Value & "")
                                SpecPrice = Val(LocalProd.Fields("Price6").Value & "")
                                CustomerDisc = ""
                                CustomerPLvl = ""
                            End If

                        End If


                        ' The rebate needs RebateYN and a non-zero customer rebate, skips products
                        ' with PriceLvl N, and reduces both prices. For example, 10 percent on
                        ' 20.00 and 25.00 gives 18.00 and 22.50, each passed to Rounding with a
                        ' 0.01 step.
                        If RebateYN = True And Val(LocalCust.Fields("Rebate").Value & "") <> 0 And Trim(LocalProd.Fields("PriceLvl").Value & "") <> "N" Then
                            SpecPrice = SpecPrice * (100 - Val(LocalCust.Fields("Rebate").Value & "")) / 100
                            SpecPrice = Rounding(SpecPrice, 0.01)
                            CRefPrice = CRefPrice * (100 - Val(LocalCust.Fields("Rebate").Value & "")) / 100
                            CRefPrice = Rounding(CRefPrice, 0.01)

                        End If
                        ' Markup applies only under POLData and only to products with PriceLvl N
                        ' or Y. For example, a markup of 10 on 50.00 gives 55.00, and the
                        ' reference price is left alone.
                        If Val(LocalProd.Fields("Markup").Value & "") <> 0 And (Trim(LocalProd.Fields("PriceLvl").Value & "") = "N" Or Trim(LocalProd.Fields("PriceLvl").Value & "") = "Y") Then
                            If BiggerSearchAllowed = True Then
                                SpecPrice = SpecPrice * (100 + Val(LocalProd.Fields("Markup").Value & "")) / 100
                                SpecPrice = Rounding(SpecPrice, 0.01)
                            End If
                        End If
                        ' Under POLData, a customer on Cycle 1 or 2 gets the matching positive
                        ' Future1 or Future2 price. That price replaces everything computed so
                        ' far, markup included.
                        If Val(LocalProd.Fields("Future1").Value & "") > 0 Or Val(LocalProd.Fields("Future2").Value & "") > 0 Then
                            If BiggerSearchAllowed = True Then
                                If Val(LocalCust.Fields("Cycle").Value & "") = 1 And Val(LocalProd.Fields("Future1").Value & "") > 0 Then SpecPrice = Val(LocalProd.Fields("Future1").Value & "")
                                If Val(LocalCust.Fields("Cycle").Value & "") = 2 And Val(LocalProd.Fields("Future2").Value & "") > 0 Then SpecPrice = Val(LocalProd.Fields("Future2").Value & "")
                            End If
                        End If
                        ' The last POLData step raises both prices by 4 percent, so 55.00 becomes
                        ' 57.20.
                        If BiggerSearchAllowed = True Then
                            SpecPrice = SpecPrice * 104 / 100
                            SpecPrice = Rounding(SpecPrice, 0.01)
                            CRefPrice = CRefPrice * 104 / 100
                            CRefPrice = Rounding(CRefPrice, 0.01)
                        End If
                        ' The reference price is never shown below the selling price. A zero
                        ' reference leaves the Price1 text set earlier in the column.
                        If CRefPrice < SpecPrice Then CRefPrice = SpecPrice
                        If CRefPrice > 0 Then alloc(6) = Format(CRefPrice, "#####0.00")
                        ' The ex-GST and inc-GST columns both carry the same computed price.
                        alloc(8) = Format(SpecPrice, "#####0.00")
                        alloc(9) = Format(SpecPrice, "#####0.00")
                        alloc(10) = Val(LocalProd.Fields("InStkQty").Value & "")
                        ' Available is InStkQty less CustOrdQty and JCOrdQty; BkOrdQty is not
                        ' subtracted.
                        alloc(11) = Val(LocalProd.Fields("InStkQty").Value & "") - Val(LocalProd.Fields("CustOrdQty").Value & "") - Val(LocalProd.Fields("JCOrdQty").Value & "")
                        alloc(27) = Val(LocalProd.Fields("CustOrdQty").Value & "")
                        alloc(28) = Val(LocalProd.Fields("BkOrdQty").Value & "")
                        alloc(29) = Val(LocalProd.Fields("InStkQty").Value & "")
                        alloc(30) = fnPad(LocalProd.Fields("TaxCode").Value & "")
                        alloc(31) = fnPad(LocalProd.Fields("Category").Value & "")
                        alloc(32) = fnPad(LocalProd.Fields("SuppOrdDate").Value & "")
                        alloc(33) = fnPad(LocalProd.Fields("Deposit").Value & "")
                        alloc(34) = fnPad(LocalProd.Fields("UnitSale").Value & "")
                        alloc(35) = fnPad(LocalProd.Fields("UnitQty").Value & "")
                        alloc(36) = fnPad(LocalProd.Fields("Brand").Value & "")
                        alloc(37) = fnPad(LocalProd.Fields("WebURL").Value & "")

                        ' With consignment on and a specific area other than ALL, the stock
                        ' columns come from ProdCsgn for this part and area. A part not stocked in
                        ' that area shows zeros.
                        If CsgnF = True And Area > "" And UCase(Area) <> "ALL" Then
                            LocalCSgnPart.Seek("=", LocalProd.Fields("Part").Value & "", Area)
                            If LocalCSgnPart.NoMatch = False Then
                                alloc(10) = Format(Val(LocalCSgnPart.Fields("Instkqty").Value & ""), "#####0")
                                alloc(11) = Format(Val(LocalCSgnPart.Fields("Instkqty").Value & "") - Val(LocalCSgnPart.Fields("CustOrdQty").Value & "") - Val(LocalCSgnPart.Fields("JCOrdQty").Value & ""), "#####0")
                                alloc(27) = Format(Val(LocalCSgnPart.Fields("CustOrdQty").Value & ""), "#####0")
                                alloc(28) = Format(Val(LocalCSgnPart.Fields("BkOrdQty").Value & ""), "#####0")
                            Else
                                alloc(10) = 0
                                alloc(11) = 0
                                alloc(27) = 0
                                alloc(28) = 0
                            End If
                        End If
                        ' ConsolidatedInStkQty sums InStkQty over every ProdCsgn row for the part
                        ' whose CsgnArea is not disabled. Without consignment it is the Product
                        ' stock.
                        If CsgnF = True Then
                            Dim AreaStock As Double = 0
                            Dim rs = LocalDB.OpenRecordset("Select Part, InstkQty from ProdCsgn inner join CsgnArea on CsgnArea.Area = ProdCsgn.Area where ProdCsgn.Part ='" & Trim(LocalProd.Fields("Part").Value & "") & "' and DisableArea = false")
                            If rs.RecordCount > 0 Then
                                rs.MoveFirst()
                                While rs.EOF = False
                                    AreaStock = AreaStock + Val(rs.Fields("InStkQty").Value & "")
                                    rs.MoveNext()
                                End While
                            End If
                            CloseRS(rs)
                            alloc(29) = AreaStock
                        Else
                            alloc(29) = Val(LocalProd.Fields("InStkQty").Value & "")
                        End If

                        If Val(alloc(11)) < 1 Then
                            alloc(12) = "N"
                        Else
                            alloc(12) = "Y"
                        End If
                        alloc(12) = Val(LocalProd.Fields("InStkQty").Value & "")
                        Dim PackF As Boolean = False
                        ' A product whose PrefSupp or PrefSupp2 is PACK is treated as a kit, and
                        ' its stock is derived from its components.
                        If UCase(LocalProd.Fields("PrefSupp").Value & "") = "PACK" Or UCase(LocalProd.Fields("PrefSupp2").Value & "") = "PACK" Then PackF = True

                        If PackF = True Then
                            Dim CStkQty, StkQty As Double
                            CStkQty = 0
                            StkQty = 0
                            Dim NCSAQty, NSAQty As Double
                            NCSAQty = -1
                            NSAQty = -1
                            Dim PartQty As Double = 0
                            Dim rs2 As Recordset, rs3 As Recordset
                            Dim rs As Recordset = LocalDB.OpenRecordset("Product")
                            rs.Index = "Part"
                            ' Components with a KitQty below 0.001 are left out, which keeps the
                            ' divisions below from dividing by zero.
                            rs2 = LocalDB.OpenRecordset("Select * from Kit where KitCode ='" & fnPad(LocalProd.Fields("Part").Value & "") & "' and KitQty >=.001")
                            If rs2.RecordCount > 0 Then
                                rs2.MoveFirst()
                                While rs2.EOF = False
                                    PartQty = Val(rs2.Fields("KitQty").Value)
                                    CStkQty = 0
                                    StkQty = 0
                                    If CsgnF = True And Area > "" And UCase(Area) <> "ALL" Then
                                        LocalCSgnPart.Seek("=", rs2.Fields("KitPart").Value & "", Area)
                                        If LocalCSgnPart.NoMatch = False Then
                                            ' Each component gives the number of whole kits it can
                                            ' cover, using area stock under consignment or Product
                                            ' stock otherwise. Negatives become 0, and a component
                                            ' with no record counts as 0. For example, stock of 10
                                            ' at a KitQty of 3 gives 3.
                                            CStkQty = Int(Val(LocalCSgnPart.Fields("Instkqty").Value & "") / PartQty)
                                            StkQty = Int((Val(LocalCSgnPart.Fields("Instkqty").Value & "") - Val(LocalCSgnPart.Fields("CustOrdQty").Value & "") - Val(LocalCSgnPart.Fields("JCOrdQty").Value & "")) / PartQty)
                                        End If
                                    Else
                                        rs.Seek("=", rs2.Fields("KitPart").Value & "")
                                        If rs.NoMatch = False Then
                                            CStkQty = Int(Val(rs.Fields("Instkqty").Value & "") / PartQty)
                                            StkQty = Int((Val(rs.Fields("Instkqty").Value & "") - Val(rs.Fields("CustOrdQty").Value & "") - Val(rs.Fields("JCOrdQty").Value & "")) / PartQty)
                                        End If
                                    End If
                                    If CStkQty < 0 Then CStkQty = 0
                                    If StkQty < 0 Then StkQty = 0
                                    ' A value of -1 marks that no component has been seen yet.
                                    ' After the loop, each value is the minimum across components,
                                    ' so components allowing 5 and 2 kits give 2.
                                    If CStkQty <= NCSAQty Or NCSAQty = -1 Then
                                        NCSAQty = CStkQty
                                    End If
                                    If StkQty <= NSAQty Or NSAQty = -1 Then
                                        NSAQty = StkQty
                                    End If
                                    rs2.MoveNext()
                                End While
                                ' Kit figures can only raise the in-stock, available and status
                                ' columns, never lower them.
                                If NCSAQty > Val(alloc(10)) Then
                                    alloc(10) = Format(NCSAQty, "#####0")
                                End If
                                If NSAQty > Val(alloc(11)) Then
                                    alloc(11) = Format(NSAQty, "#####0")
                                End If
                                If NCSAQty > Val(alloc(12)) Then
                                    alloc(12) = Format(NCSAQty, "#####0")
                                End If
                            End If
                            CloseRS(rs2)
                            CloseRS(rs)
                        End If
                        Dim imgPath As String
                        ' Pictures are looked for in the pics folder under the base directory,
                        ' first as part.jpg and then as part.png. Picture is set to Y or N and
                        ' PictureFile to the file name.
                        imgPath = System.AppDomain.CurrentDomain.BaseDirectory & "pics\"
                        If File.Exists(imgPath & Trim(LocalProd.Fields("Part").Value) & ".jpg") Then
                            alloc(13) = "Y"
                            alloc(25) = Trim(LocalProd.Fields("Part").Value) & ".jpg"
                        Else
                            If File.Exists(imgPath & Trim(LocalProd.Fields("Part").Value) & ".png") Then
                                alloc(13) = "Y"
                                alloc(25) = Trim(LocalProd.Fields("Part").Value) & ".png"
                            Else
                                alloc(13) = "N"
                                alloc(25) = ""
                            End If
                        End If

                        ' Notes come from ProdSpec.Specs when that table is large, otherwise from
                        ' Product.Notes. A part missing from ProdSpec gets empty notes.
                        If LocalProdSpecBigF = True Then
                            LocalProdSpec.Seek("=", Trim(LocalProd.Fields("Part").Value))
                            If LocalProdSpec.NoMatch = False Then
                                alloc(14) = LocalProdSpec.Fields("Specs").Value & ""
                            Else
                                alloc(14) = ""
                            End If
                        Else
                            alloc(14) = LocalProd.Fields("Notes").Value & ""
                        End If

                        alloc(15) = Str(Trim(FoundItem))
                        alloc(16) = Format(Val(LocalProd.Fields("AveCost").Value & ""), "#####0.00")
                        alloc(17) = Format(Val(LocalProd.Fields("Price1").Value & ""), "#####0.00")
                        alloc(18) = Format(Val(LocalProd.Fields("Price2").Value & ""), "#####0.00")
                        alloc(19) = Format(Val(LocalProd.Fields("Price3").Value & ""), "#####0.00")
                        alloc(20) = Format(Val(LocalProd.Fields("Price4").Value & ""), "#####0.00")
                        alloc(21) = Format(Val(LocalProd.Fields("Price5").Value & ""), "#####0.00")
                        alloc(22) = Format(Val(LocalProd.Fields("Price6").Value & ""), "#####0.00")
                        ' A discount of "0" is sent as an empty field.
                        If CustomerDisc = "0" Then CustomerDisc = ""
                        alloc(23) = CustomerDisc
                        alloc(24) = Trim(LocalProd.Fields("PackSize").Value & "")

                        ' A PictureFile value that sorts after "." and exists in pics overrides
                        ' the part-named picture.
                        If Trim(LocalProd.Fields("PictureFile").Value & "") > "." Then
                            If File.Exists(imgPath & Trim(LocalProd.Fields("PictureFile").Value) & "") Then
                                alloc(13) = "Y"
                                alloc(25) = LocalProd.Fields("PictureFile").Value & ""
                            End If
                        End If

                        alloc(26) = QtyPriceLevels
                        ' Each row is stored at lNo, matching the count of rows output so far.
                        LOrow(lNo) = (String.Join("~_", alloc))
                    End If
                    LocalProd.MoveNext()
                End While
            End If
            ' Trimming to lNo drops the unused slots. The rows are then joined with ~|, with the
            ' header first.
            ReDim Preserve LOrow(lNo)
            Dim lnChar = InStr(LOrow(0), "~")
            HardBuffer = Join(LOrow, "~|")
            CloseRS(LocalProd)
            CloseRS(LocalSuppliers)
            CloseRS(LocalPBS)
            CloseRS(LocalPSup)
            CloseRS(LocalBus)
            CloseRS(LocalCust)
            CloseRS(LocalCSgnPart)
            CloseRS(LocalProdSpec)
            CloseDB(LocalDB)

            Return HardBuffer
        Catch ex As Exception
            ' Errors are logged together with the search clause, the database is closed, and "!"
            ' plus the message is returned.
            LogError(Me.GetType.Name + " : " + System.Reflection.MethodBase.GetCurrentMethod.Name, ex.Message & " " & SrchProductSQL)
            CloseDB(LocalDB)
            Return "!" & ex.Message
        End Try

    End Function

#End Region
End Class
