' Searches products by catalog, part-number prefix or description word, prices each match for one
' customer and returns the results as delimited text. A count query gives the total number of
' matches, then a TOP-limited query ordered by part fetches one page, starting after srchFromPart
' when it is given. Each product's price goes through CalcPrice, then any matching customer price
' rows via SpecPriceArray, then an active promotion if it is cheaper. Stock figures, optional
' consignment-warehouse figures, pictures and catalog text are added after pricing. Fields are
' joined with "~_" and rows with "~|", with a header row first; failures and an unknown customer
' return text starting with "!".
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.ComponentModel
Imports System.Web
Imports System.IO
Imports System.Data
Imports System.Data.SqlClient
Imports System.Windows
Imports Microsoft.Office.Interop.Access
Imports Microsoft.Office.Interop.Access.Dao


Partial Public Class WelriNia
        Inherits QuasaNo.JalneRio
#Region " Web Services"


    ''' <summary>
    ''' The search modes override each other in a fixed order: a description word wins over a part
    ''' prefix, which wins over a catalog, for both the count and the page query. SearchRecords 0
    ''' means a page of 10. CustomerDisc, CRefPrice and QtyPriceLevels are not declared here. They
    ''' are reset before pricing each product and then read back into the row.
    ''' </summary>
    Friend Function GetCatProductPriceDX(ByVal srchPart As String, _
                                          ByVal srchWord As String, _
                                          ByVal srchCatalog As String, _
                                          ByVal srchSubCatalog As String, _
                                          ByVal srchFromPart As String, _
                                          ByVal WHArea As String, ByVal DBLocation As String, ByVal SearchRecords As Integer, ByVal CustCode As String, ByVal RebateYN As Boolean, ByVal PricingQty As Single) As String

        Dim DS As New DataSet

        Dim rsCust, rsProd, rsInfo, rsPBSInfo, rsBusInfo, rsAlt, rsCat, rsCsgn As Microsoft.Office.Interop.Access.Dao.Recordset

        Dim CsgnWH As String = ""

        '' Ensure any '^' is return to '&' if passed
        srchPart = srchPart.Replace(Convert.ToChar("^"), "&")
        ' Single quotes become "<" so each value can sit inside quoted SQL literals below. A
        ' search for O'Brien therefore looks for O<Brien.
        srchPart = srchPart.Replace(Convert.ToChar("'"), "<")
        srchWord = srchWord.Replace(Convert.ToChar("^"), "&")
        srchWord = srchWord.Replace(Convert.ToChar("'"), "<")
        srchCatalog = srchCatalog.Replace(Convert.ToChar("^"), "&")
        srchCatalog = srchCatalog.Replace(Convert.ToChar("'"), "<")
        srchSubCatalog = srchSubCatalog.Replace(Convert.ToChar("^"), "&")
        srchSubCatalog = srchSubCatalog.Replace(Convert.ToChar("'"), "<")
        srchFromPart = srchFromPart.Replace(Convert.ToChar("^"), "&")
        srchFromPart = srchFromPart.Replace(Convert.ToChar("'"), "<")
        WHArea = WHArea.Replace(Convert.ToChar("^"), "&")
        WHArea = WHArea.Replace(Convert.ToChar("'"), "<")

        CustCode = CustCode.Replace(Convert.ToChar("^"), "&")
        CustCode = CustCode.Replace(Convert.ToChar("'"), "<")
        ' Declared outside the Try so the Catch can pass it to closeDB; it is still Nothing if the
        ' failure happens before opening.
        Dim dbPBS As Microsoft.Office.Interop.Access.Dao.Database = Nothing
        Try
            ' "./x/y" resolves under the application folder. A bare name with no backslash has its
            ' dots turned into backslashes, and gets a leading backslash if it has no dot. An
            ' empty location falls back to c:\pbsvb.
            If Left$(DBLocation, 2) = "./" Then
                DBLocation = System.AppDomain.CurrentDomain.BaseDirectory & Mid$(DBLocation, 3, Len(DBLocation) - 2)
                DBLocation = DBLocation.Replace("/", "\")
            End If
            If DBLocation > "" And InStr(DBLocation, "\") = 0 Then
                ' Does Not Start with a \
                If InStr(DBLocation, ".") = 0 Then
                    DBLocation = "\" & DBLocation
                End If
                DBLocation = DBLocation.Replace(".", "\")
            End If

            If DBLocation = "" Then DBLocation = "c:\pbsvb"
            ' The third argument True opens the database read-only.
            dbPBS = DBEngine.OpenDatabase(DBLocation & "\PBS.Mdb", False, True, ";pwd=" & dbPwd)

            Dim SQLSelect As String = ""
            Dim GrpPrice As Double
            Dim Csgn As Boolean
            Dim RecCount As Integer
            Dim MaxRecords As Integer

            SQLSelect = ""

            ' The count queries ignore srchFromPart, so TotRecords is the size of the whole result
            ' rather than what remains after the current page. If no search value is given, the
            ' statement stays empty and opening it fails, which the Catch turns into a "!" reply.
            If srchCatalog > "" Then
                SQLSelect = "Select Count (*) from Catalog inner Join Product on Product.Part= Catalog.Part"
                SQLSelect = SQLSelect & " Where [Catalog] = '" & srchCatalog & "'"
                If srchSubCatalog > "" Then
                    SQLSelect = SQLSelect & " and SubCatalog ='" & srchSubCatalog & "'"
                End If
            End If

            If srchPart > "" Then
                SQLSelect = "Select Count (*) from Product Where Product.Part Like '" & srchPart & "*'"
            End If

            If srchWord > "" Then
                SQLSelect = "Select Count (*) from Product Where Product.Descr Like '*" & srchWord & "*'"
            End If

            rsProd = dbPBS.OpenRecordset(SQLSelect)
            Dim TotRecords As Integer

            If rsProd.RecordCount > 0 Then
                ' Count(*) returns a single row, so its first field holds the total.
                TotRecords = rsProd.Fields(0).Value
            Else
                TotRecords = 0
            End If

            ' SearchRecords 0 gives pages of 10. Str adds a leading space for positive numbers,
            ' which is harmless after TOP.
            If Val(SearchRecords) = 0 Then
                MaxRecords = 10
            Else
                MaxRecords = Val(SearchRecords)
            End If

            SQLSelect = "Select  top " & Str(MaxRecords)



            ' Catalog mode joins Catalog, so Part needs the Product. prefix. Every mode sorts by
            ' Part, so passing the last part of a page as srchFromPart continues after it; for
            ' example, srchFromPart AB100 returns only parts above AB100.
            If srchCatalog > "" Then
                SQLSelect = SQLSelect & " Product.Part, OEM as RefPart, Descr, Price1,Price2,Price3,Price4,Price5,Price6, "
                SQLSelect = SQLSelect & " PriceLvl, GrpCode, SubGroup,Promo1,Promo2,Promo3,Promo4,Promo5,Promo6, Prostdate,ProFinDate,Future1,Future2,"
                SQLSelect = SQLSelect & " PQty1,PQty2,PQty3,PQty4,PQty5,PQty6, FixPrice, "
                SQLSelect = SQLSelect & " OEM, FixPrice,InStkQty, CustOrdQty,BkOrdQty,JCOrdQty,BarCode, Product.Notes, PrefSupp, PrefSupp2, CurrCost,LastCost,AveCost,TaxCode, "
                SQLSelect = SQLSelect & " markup,pricelvl,PackSize, Product.PictureFile, Product.Category, SuppOrdDate, Deposit "
                SQLSelect = SQLSelect & " from Catalog inner Join Product on Product.Part= Catalog.Part"
                SQLSelect = SQLSelect & " Where [Catalog] = '" & srchCatalog & "'"
                If srchSubCatalog > "" Then
                    SQLSelect = SQLSelect & " and SubCatalog ='" & srchSubCatalog & "'"
                End If

                If srchFromPart > "" Then
                    SQLSelect = SQLSelect & " and Product.Part > '" & srchFromPart & "'"
                End If
                SQLSelect = SQLSelect & " Order By Product.Part "
            End If

            ' Part mode is a prefix match with the Access * wildcard; srchPart AB matches AB100
            ' and ABX.
            If srchPart > "" Then
                SQLSelect = "Select  top " & Str(MaxRecords)
                SQLSelect = SQLSelect & " Part, OEM as RefPart, Descr, Price1,Price2,Price3,Price4,Price5,Price6, "
                SQLSelect = SQLSelect & " PriceLvl, GrpCode, SubGroup,Promo1,Promo2,Promo3,Promo4,Promo5,Promo6, Prostdate,ProFinDate,Future1,Future2,"
                SQLSelect = SQLSelect & " PQty1,PQty2,PQty3,PQty4,PQty5,PQty6, FixPrice, "
                SQLSelect = SQLSelect & " OEM, FixPrice,InStkQty, CustOrdQty,BkOrdQty,JCOrdQty,BarCode, Notes, PrefSupp, PrefSupp2, CurrCost,LastCost,AveCost,TaxCode, "
                SQLSelect = SQLSelect & " markup,pricelvl,PackSize, PictureFile, Category,SuppOrdDate, Deposit "
                SQLSelect = SQLSelect & " from Product  Where Product.Part like  '" & srchPart & "*'"
                If srchFromPart > "" Then
                    SQLSelect = SQLSelect & " and Product.Part > '" & srchFromPart & "'"
                End If
                SQLSelect = SQLSelect & " Order By Product.Part "
            End If

            ' Word mode matches the word anywhere in Descr.
            If srchWord > "" Then
                SQLSelect = "Select  top " & Str(MaxRecords)
                SQLSelect = SQLSelect & " Part, OEM as RefPart, Descr, Price1,Price2,Price3,Price4,Price5,Price6, "
                SQLSelect = SQLSelect & " PriceLvl, GrpCode, SubGroup,Promo1,Promo2,Promo3,Promo4,Promo5,Promo6, Prostdate,ProFinDate,Future1,Future2,"
                SQLSelect = SQLSelect & " PQty1,PQty2,PQty3,PQty4,PQty5,PQty6, FixPrice, "
                SQLSelect = SQLSelect & " OEM, FixPrice,InStkQty, CustOrdQty,BkOrdQty,JCOrdQty,BarCode, Notes, PrefSupp, PrefSupp2, CurrCost,LastCost,AveCost,TaxCode, "
                SQLSelect = SQLSelect & " markup,pricelvl,PackSize, PictureFile, Category,SuppOrdDate, Deposit "
                SQLSelect = SQLSelect & " from Product  Where Product.Descr like  '*" & srchWord & "*'"
                If srchFromPart > "" Then
                    SQLSelect = SQLSelect & " and Product.Part > '" & srchFromPart & "'"
                End If
                SQLSelect = SQLSelect & " Order By Product.Part "
            End If

            rsProd = dbPBS.OpenRecordset(SQLSelect)
            rsInfo = dbPBS.OpenRecordset("Select * From Info")
            rsPBSInfo = dbPBS.OpenRecordset("Select * From PBSInfo")
            rsBusInfo = dbPBS.OpenRecordset("Select * From BusInfo")

            ' The customer's price level, PriceAs codes, promo code and NoPromo flag drive all of
            ' the pricing below.
            rsCust = dbPBS.OpenRecordset("Select * from Customer where Custcode = '" & CustCode & "'")
            rsAlt = dbPBS.OpenRecordset("ProdAlt")
            rsAlt.Index = "ProdSupp"
            rsCsgn = dbPBS.OpenRecordset("ProdCsgn")
            rsCsgn.Index = "Part"

            rsCat = dbPBS.OpenRecordset("Catalog")
            rsCat.Index = "Part"


            ' The consignment warehouse comes from Info unless WHArea has more than one character
            ' after trimming, so a single-character area does not override it.
            CsgnWH = Trim$(rsInfo.Fields("CsgnWH").Value & "")

            If Len(Trim$(WHArea)) > 1 Then
                CsgnWH = WHArea
            End If


            Csgn = Trim$(rsInfo.Fields("CsgnYN").Value)
            ' DAO fills in RecordCount only after MoveLast, and RecCount sizes the reply array.
            If rsProd.RecordCount > 0 Then
                rsProd.MoveLast()
                rsProd.MoveFirst()
            End If
            RecCount = rsProd.RecordCount
            ' An unknown customer ends the call before any rows are built, and everything opened
            ' so far is closed.
            If rsCust.RecordCount = 0 Then
                rsProd.Close()
                rsInfo.Close()
                rsCust.Close()
                rsPBSInfo.Close()
                rsBusInfo.Close()
                rsAlt.Close()
                rsCsgn.Close()
                rsCat.Close()
                dbPBS.Close()
                GetCatProductPriceDX = "!Customer Not Found..."
                Exit Function
            End If
            Dim ReplyString As String = ""
            ' Slot 0 holds the header, and products fill slots 1 to RecCount.
            Dim ArrString() As String = New String(RecCount) {}
            Dim ArrRow(34) As String

            ' Field 0 is the total match count. ArrRow is reused and index 0 is not reassigned in
            ' the loop, so every product row carries the total in field 0 as well.
            ArrRow(0) = Trim$(Str$(TotRecords))
            ArrRow(1) = "Part"
            ArrRow(2) = "Descr"
            ArrRow(3) = "GrpCode"
            ArrRow(4) = "OEM"
            ArrRow(5) = "RefPart"
            ArrRow(6) = "RefPrice"
            ArrRow(7) = "BarCode"
            ArrRow(8) = "PriceExGst"
            ArrRow(9) = "PriceIncGst"
            ArrRow(10) = "InStkQty"
            ArrRow(11) = "Available"
            ArrRow(12) = "Status"
            ArrRow(13) = "Picture"
            ArrRow(14) = "Notes"
            ArrRow(15) = "RecordCount"
            ArrRow(16) = "AveCost"
            ArrRow(17) = "Price1"
            ArrRow(18) = "Price2"
            ArrRow(19) = "Price3"
            ArrRow(20) = "Price4"
            ArrRow(21) = "Price5"
            ArrRow(22) = "Price6"
            ArrRow(23) = "Disc"
            ArrRow(24) = "PackSize"
            ArrRow(25) = "PictureFile"
            ArrRow(26) = "QtyPriceLevels"
            ArrRow(27) = "CustOrdQty"
            ArrRow(28) = "BkOrdQty"
            ArrRow(29) = "ConsolidatedInStkQty"
            ArrRow(30) = "TaxCode"
            ArrRow(31) = "Category"
            ArrRow(32) = "SuppOrdDate"
            ArrRow(33) = "Deposit"
            ArrString(0) = Join(ArrRow, "~_")


            Dim Cnt As Integer = 0

            If rsProd.RecordCount > 0 Then

                Dim CalcExGst As Boolean = False
                rsProd.MoveFirst()
                While rsProd.EOF = False
                    Dim ForSale As Boolean
                    Dim PFile As String
                    ForSale = True
                    If ForSale = True Then
                        Cnt = Cnt + 1
                        If Cnt > ArrString.Length - 1 Then
                            ReDim Preserve ArrString(Cnt)
                        End If
                        ' Stops once MaxRecords products have been handled.
                        If Cnt > MaxRecords Then Exit While
                        ArrRow(1) = fnPad(rsProd.Fields("Part").Value & "")
                        ArrRow(2) = fnPad(rsProd.Fields("Descr").Value & "")
                        ArrRow(3) = fnPad(rsProd.Fields("GrpCode").Value & "")
                        ArrRow(4) = fnPad(rsProd.Fields("OEM").Value & "")

                        '  Added 20/03/2020
                        If rsBusInfo.Fields("ShowSODate").Value = True Then
                            If IsDate(rsProd.Fields("SuppOrdDate").Value & "") Then
                                ArrRow(4) = "(S/O " & fnPad(rsProd.Fields("SuppOrdDate").Value & "") & ")"
                            End If
                        End If

                        ArrRow(5) = fnPad(rsProd.Fields("RefPart").Value & "")

                        ' Do Price 1 as Ref Price 
                        ArrRow(6) = Format$(Val(rsProd.Fields("Price1").Value & ""), "#####0.00")


                        ArrRow(7) = fnPad(rsProd.Fields("BarCode").Value & "")
                        ' CRefPrice starts at Price1 and is raised to the final price if that ends
                        ' up higher; for example, Price1 10 and a final price of 12 give a
                        ' reference price of 12.
                        CRefPrice = Val(rsProd.Fields("Price1").Value & "")

                        GrpPrice = Val(rsProd.Fields("Price1").Value & "")

                        ' These are reset for each product so that values left from the previous
                        ' product are not reported unless pricing sets them again. CalcPrice then
                        ' starts from Price1 and the customer's price level.
                        CustomerDisc = ""
                        CustomerPLvl = ""
                        QtyPriceLevels = ""
                        GrpPrice = CalcPrice(rsCust.Fields("PriceLvl").Value & "", GrpPrice, rsInfo, rsProd, rsCust, rsPBSInfo, rsBusInfo, PricingQty, "", False)


                        Dim TempPriceLvl As String
                        ' The code used to match CustPrce group rows comes from the product's
                        ' PriceLvl, PrefSupp or GrpCode, depending on the Info and PBSInfo
                        ' settings.
                        If rsInfo.Fields("PriceLvl").Value = True Then
                            ' Pl prodprice at product level
                            TempPriceLvl = Trim$(rsProd.Fields("PriceLvl").Value & "")
                        Else
                            If rsPBSInfo.Fields("PriceBySupplier").Value = True Then
                                ' prefsupp on the product record as pricelevel code
                                TempPriceLvl = Trim$(rsProd.Fields("PrefSupp").Value & "")
                            Else
                                ' Grpcode from Product Record holds the pricelevel code; 
                                TempPriceLvl = Trim$(rsProd.Fields("GrpCode").Value & "")
                            End If
                        End If


                        ' Selects the CustPrce rows for the customer, its PriceAs and PriceAs2
                        ' codes or its promo code. A row applies when it names this part, the
                        ' price group above, or Group '*' with this product's subgroup; a subgroup
                        ' containing "|" is not matched that way.
                        SQLSelect = "SELECT CustCode,Group,SubGroup,Disc,GrpPrice,Part,Price,QtyPrice,RefPrice,StartDate,EndDate,PromoCode FROM CustPrce "
                        SQLSelect = SQLSelect & "WHERE ((CustCode = '" & Replace(Trim$(rsCust.Fields("Custcode").Value & ""), "'", "''") & "'"
                        If Trim$(rsCust.Fields("PriceAs").Value & "") > "" Then
                            SQLSelect = SQLSelect & " or CustCode = '" & Replace(rsCust.Fields("PriceAs").Value & "", "'", "''") & "'"
                        End If
                        If Trim$(rsCust.Fields("PriceAs2").Value & "") > "" Then
                            SQLSelect = SQLSelect & " or CustCode = '" & Replace(rsCust.Fields("PriceAs2").Value & "", "'", "''") & "'"
                        End If
                        If Trim$(rsCust.Fields("PromoAS").Value & "") > "" Then
                            SQLSelect = SQLSelect & " or PromoCode = '" & Replace(rsCust.Fields("PromoAS").Value & "", "'", "''") & "'"
                        End If
                        SQLSelect = SQLSelect & ")"

                        SQLSelect = SQLSelect & " and (Part = '" & Trim$(rsProd.Fields("Part").Value & "") & "'"

                        If TempPriceLvl > "" Then
                            SQLSelect = SQLSelect & " or Group = '" & TempPriceLvl & "'"
                        End If
                        If Trim$(rsProd.Fields("SubGroup").Value & "") > "" And InStr(Trim$(rsProd.Fields("SubGroup").Value & ""), "|") = 0 Then
                            SQLSelect = SQLSelect & " or (Group = '*' and subgroup='" & Trim$(rsProd.Fields("SubGroup").Value & "") & "')"
                        End If


                        SQLSelect = SQLSelect & "))"

                        ' Rows are sorted by part, group, subgroup and then numeric QtyPrice
                        ' ascending, which is the order SpecPriceArray receives them in.
                        SQLSelect = SQLSelect & " ORDER BY  Part, [Group] ASC, SubGroup, val(QtyPrice & '') ASC"

                        Dim PGRs As Microsoft.Office.Interop.Access.Dao.Recordset
                        PGRs = dbPBS.OpenRecordset(SQLSelect)
                        ' Calculations need to be done before the two routines below.
                        If PGRs.RecordCount > 0 Then
                            ' MoveLast makes RecordCount exact so that GetRows fetches every
                            ' matching row.
                            PGRs.MoveLast()
                            PGRs.MoveFirst()

                            Dim PGRecs As Integer = PGRs.RecordCount

                            Dim PGArr As New Object
                            If PGRecs > 0 Then
                                ' GetRows returns a field-by-row array. A non-zero result from
                                ' SpecPriceArray replaces the price, while zero keeps the
                                ' CalcPrice result.
                                PGArr = PGRs.GetRows(PGRecs)

                                Dim DX4 As Double = SpecPriceArray(rsCust.Fields("PriceLvl").Value & "", GrpPrice, rsInfo, rsProd, rsCust, rsPBSInfo, rsBusInfo, PGArr, PricingQty, PGRecs, "", False)
                                If DX4 <> 0 Then
                                    GrpPrice = DX4
                                End If
                            End If
                        End If
                        PGRs.Close()

                        ' The promotion tier is chosen from the upper-cased first letter of the
                        ' customer's price level.
                        Dim FindPCode As String = UCase(Mid(Trim$(rsCust.Fields("PriceLvl").Value & ""), 1, 1))
                        Dim promoPrice As Double = 0
                        ' A promotion applies only when the customer's NoPromo is false and both
                        ' promotion dates are valid. PbsDate from Info is used as today, and the
                        ' window includes both end dates.
                        If rsCust.Fields("NoPromo").Value = False And IsDate(rsProd.Fields("ProstDate").Value & "") And IsDate(rsProd.Fields("ProFinDate").Value & "") Then
                            Dim StartDate As Date, FinishDate As Date, TodayDate As Date
                            StartDate = rsProd.Fields("ProstDate").Value
                            FinishDate = rsProd.Fields("ProFinDate").Value
                            TodayDate = rsInfo.Fields("PbsDate").Value & ""
                            If TodayDate >= StartDate And TodayDate <= FinishDate Then
                                ' Change that was Plvl if (F-L) to Plpromolvl if not A-E
                                If FindPCode > "F" And FindPCode < "L" Then FindPCode = "A"
                                promoPrice = Val(rsProd.Fields("Promo1").Value & "")
                                If FindPCode = "A" Then promoPrice = Val(rsProd.Fields("Promo1").Value & "")
                                If FindPCode = "B" Then promoPrice = Val(rsProd.Fields("Promo2").Value & "")
                                If FindPCode = "C" Then promoPrice = Val(rsProd.Fields("Promo3").Value & "")
                                If FindPCode = "D" Then promoPrice = Val(rsProd.Fields("Promo4").Value & "")
                                If FindPCode = "E" Then promoPrice = Val(rsProd.Fields("Promo5").Value & "")
                                If FindPCode = "F" Then promoPrice = Val(rsProd.Fields("Promo6").Value & "")

                            End If

                            ' A promotion is used only if it is positive and lower than the
                            ' current price. For example, price 20 and promo 18 give 18 and clear
                            ' the discount text, while promo 22 is ignored.
                            If promoPrice > 0 And promoPrice < GrpPrice Then
                                GrpPrice = promoPrice
                                CustomerDisc = ""
                            End If
                        End If
                        If CRefPrice < GrpPrice Then CRefPrice = GrpPrice
                        If CRefPrice > 0 Then ArrRow(6) = Format$(CRefPrice, "#####0.00")

                        ArrRow(8) = Format$(GrpPrice, "#####0.00")
                        ArrRow(9) = Format$(GrpPrice, "#####0.00")

                        ArrRow(10) = Val(rsProd.Fields("InStkQty").Value & "")
                        ' This Available figure also subtracts back orders, for example 20 - 3 - 2
                        ' - 1 = 14; the consignment figure below does not.
                        ArrRow(11) = Val(rsProd.Fields("InStkQty").Value & "") - Val(rsProd.Fields("CustOrdQty").Value & "") - Val(rsProd.Fields("JCOrdQty").Value & "") - Val(rsProd.Fields("BkOrdQty").Value & "")

                        ' ConsolidatedInStkQty keeps the product-level figure even when the stock
                        ' columns are replaced by warehouse stock.
                        ArrRow(29) = Val(rsProd.Fields("InStkQty").Value & "")

                        ArrRow(30) = fnPad(rsProd.Fields("TaxCode").Value & "")

                        ArrRow(31) = fnPad(rsProd.Fields("Category").Value & "")
                        ArrRow(32) = fnPad(rsProd.Fields("SuppOrdDate").Value & "")
                        ArrRow(33) = fnPad(rsProd.Fields("Deposit").Value & "")

                        ' With consignment on and a specific warehouse, the stock columns come
                        ' from ProdCsgn for that part and warehouse, and a missing record reports
                        ' zeros.
                        If Csgn = True And CsgnWH > "" And UCase(CsgnWH) <> "ALL" Then
                            rsCsgn.Seek("=", rsProd.Fields("Part").Value & "", CsgnWH)
                            If rsCsgn.NoMatch = False Then
                                ArrRow(10) = Format$(Val(rsCsgn.Fields("Instkqty").Value & ""), "#####0")
                                ArrRow(11) = Format$(Val(rsCsgn.Fields("Instkqty").Value & "") - Val(rsCsgn.Fields("CustOrdQty").Value & "") - Val(rsCsgn.Fields("JCOrdQty").Value & ""), "#####0")
                                ArrRow(27) = Format$(Val(rsCsgn.Fields("CustOrdQty").Value & ""), "#####0")
                                ArrRow(28) = Format$(Val(rsCsgn.Fields("BkOrdQty").Value & ""), "#####0")
                            Else
                                ArrRow(10) = 0
                                ArrRow(11) = 0
                                ArrRow(27) = 0
                                ArrRow(28) = 0
                            End If

                        End If
                        ' Status is Y only when at least one unit is available; 0.5 gives N.
                        If Val(ArrRow(11)) < 1 Then
                            ArrRow(12) = "N"
                        Else
                            ArrRow(12) = "Y"
                        End If

                        ' Pictures are checked in order: part.jpg, then part.png in the pics
                        ' folder. A product PictureFile found there replaces them, and for part or
                        ' word searches a Catalog PictureFile replaces both, so the last check
                        ' that finds a file wins.
                        PFile = ""
                        PFile = System.AppDomain.CurrentDomain.BaseDirectory & "pics\"
                        If File.Exists(PFile & Trim$(rsProd.Fields("Part").Value) & ".jpg") Then
                            ArrRow(13) = "Y"
                            ArrRow(25) = Trim$(rsProd.Fields("Part").Value) & ".jpg"
                        Else
                            If File.Exists(PFile & Trim$(rsProd.Fields("Part").Value) & ".png") Then
                                ArrRow(13) = "Y"
                                ArrRow(25) = Trim$(rsProd.Fields("Part").Value) & ".png"
                            Else
                                ArrRow(13) = "N"
                                ArrRow(25) = ""
                            End If
                        End If


                        ArrRow(14) = rsProd.Fields("Notes").Value & ""
                        ArrRow(15) = Str$(Trim$(TotRecords))
                        ArrRow(16) = Format$(Val(rsProd.Fields("AveCost").Value & ""), "#####0.00")
                        ArrRow(17) = Format$(Val(rsProd.Fields("Price1").Value & ""), "#####0.00")
                        ArrRow(18) = Format$(Val(rsProd.Fields("Price2").Value & ""), "#####0.00")
                        ArrRow(19) = Format$(Val(rsProd.Fields("Price3").Value & ""), "#####0.00")
                        ArrRow(20) = Format$(Val(rsProd.Fields("Price4").Value & ""), "#####0.00")
                        ArrRow(21) = Format$(Val(rsProd.Fields("Price5").Value & ""), "#####0.00")
                        ArrRow(22) = Format$(Val(rsProd.Fields("Price6").Value & ""), "#####0.00")
                        ' A discount of "0" is shown as blank.
                        If CustomerDisc = "0" Then CustomerDisc = ""
                        ArrRow(23) = CustomerDisc
                        ArrRow(24) = Trim$(rsProd.Fields("PackSize").Value & "")

                        '' Get User Pic code in if reqd

                        If Trim$(rsProd.Fields("PictureFile").Value & "") > "." Then
                            If File.Exists(PFile & Trim$(rsProd.Fields("PictureFile").Value) & "") Then
                                ArrRow(13) = "Y"

                                ArrRow(25) = rsProd.Fields("PictureFile").Value & ""
                            End If
                        End If

                        ArrRow(26) = QtyPriceLevels

                        ' Catalog pictures and text are checked only in part and word modes;
                        ' Features replaces the product notes when present.
                        If srchPart > "" Or srchWord > "" Then
                            rsCat.Seek("=", Trim$(rsProd.Fields("Part").Value & ""))
                            If rsCat.NoMatch = False Then

                                If Trim$(rsCat.Fields("PictureFile").Value & "") > "." Then
                                    If File.Exists(PFile & Trim$(rsCat.Fields("PictureFile").Value) & "") Then
                                        ArrRow(13) = "Y"

                                        ArrRow(25) = rsCat.Fields("PictureFile").Value & ""
                                    End If
                                End If
                                If Trim$(rsCat.Fields("Features").Value & "") > "." Then
                                    ArrRow(14) = rsCat.Fields("Features").Value & ""
                                End If
                            End If
                        End If
                        ArrString(Cnt) = Join(ArrRow, "~_")
                        Dim WhCount As Integer = 0

                        rsAlt.Seek("=", fnPad(rsProd.Fields("Part").Value & ""), "XREF")

                    End If
                    rsProd.MoveNext()
                End While
            Else
            End If
            ' Trims unused slots so the reply holds the header plus the rows that were built.
            ReDim Preserve ArrString(Cnt)
            ReplyString = Join(ArrString, "~|")

            rsProd.Close()
            rsInfo.Close()
            rsPBSInfo.Close()
            rsBusInfo.Close()
            rsAlt.Close()
            rsCust.Close()
            rsCsgn.Close()
            rsCat.Close()
            dbPBS.Close()
            GetCatProductPriceDX = ReplyString

        Catch ex As Exception
            ' The error is logged under the class and method name, and the reply starts with "!"
            ' like the customer-not-found case.
            LogError(Me.GetType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod.Name, ex.Message)
            closeDB(dbPBS)
            GetCatProductPriceDX = "!" & ex.Message
        End Try
    End Function


#End Region


End Class
