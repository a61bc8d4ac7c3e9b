Imports System.Linq
Imports Microsoft.Office.Interop.Access
Imports System.Data.SqlClient
Imports System.Web.Mail
Imports System.Web.HttpContext
Imports System.IO
Imports System.IO.Path
Imports System.IO.Stream
Imports System.Math

Partial Class RennezaData12

    Private Function CalcCustomerPrice_MethB(ByVal DBLocation As String, ByVal PriceLvl As String, _
ByVal Cprice As String, ByVal Infoset As dao.Recordset, ByVal productSet As dao.Recordset, _
ByVal custset As dao.Recordset, ByVal pbsinfoset As dao.Recordset) As Double
        Dim BasePrice As Double = 0
        Try

            Dim ProPrice As Double
            Dim setRS As dao.Recordset
            Dim setCriteria As Object
            Dim ss As dao.Recordset
            Dim qs As String
            Dim qtyprecall As Integer
            Dim dbEngine As dao.DBEngine
            Dim getOutOfLoop As Boolean
            Dim Rnk As String
            Dim gs As String
            Dim mydb As dao.Database
            Dim promo As String
            Dim promoPrice, SetPrice As Double
            Dim pbsDate As String
            Dim QtyBreakTotal As Single
            Dim AdjustedbyRebate As Boolean
            Dim TempCPrice As Double
            Dim Rstranset As dao.Recordset
            Dim asat As Date
            Dim PromoStartDate, PromoEndDate As Date
            Dim P6 As IO.DirectoryInfo
            Dim FuturePrice As IO.DirectoryInfo

            promo = ""
            getOutOfLoop = False
            ' Rebates are applied later only when a Rebate.txt marker file exists in the database
            ' folder.
            AdjustedbyRebate = File.Exists(DBLocation & "/Rebate.txt")
            SetPrice = 0
            TempCPrice = 0
            ProPrice = 0

            dbEngine = New dao.DBEngine
            mydb = dbEngine.OpenDatabase(DBLocation & "\PBS.Mdb", False, True, ";pwd=" & dbPwd)

            ss = mydb.OpenRecordset("BusInfo")

            ' CRefPrice is class-level state that follows the price through every step below and
            ' is finally kept no lower than the returned price.
            CRefPrice = Val((productSet.Fields("Price1").Value & ""))
            ProPrice = Val(productSet.Fields("Price1").Value & "")
            ' All three prices start from Price1.
            BasePrice = Val((productSet.Fields("Price1").Value & ""))
            CustomerDisc = ""
            gs = ""
            pbsDate = ""
            ' QtyBreakTotal, promo and getOutOfLoop start here and are handed to both pricing
            ' helpers; promo is later tested as a date, so a date left in it changes which day the
            ' promo check uses.
            QtyBreakTotal = 1

            ProPrice = CalcPrice_MethB(CStr(custset.Fields("PriceLvl").Value & ""), ProPrice, Infoset, productSet, custset, pbsinfoset, ss, QtyBreakTotal, promo, getOutOfLoop)


            '    Up/(Down) above indicates that the customer's price is currently based on the New price when price last invoiced field = Y
            '    Up/(down) agreement price.  Check that the customer price doesn't revert back to the previous price using the promode price from previous
            If custset.Fields("PriceLastInvoiced").Value = True Then
                ' Takes the newest IE transaction for this customer and part that is due within
                ' three months before PbsDate; quotes are doubled, and the date is formatted with
                ' the invariant culture so the Access # literal reads the same on any locale.
                Rstranset = mydb.OpenRecordset("Select top 1 Part,RefPrice,Price from Stktrans where Reference ='" & Replace(Trim(custset.Fields("CustCode").Value & ""), "'", "''") & "' and Part ='" & Replace(productSet.Fields("Part").Value & "", "'", "''") & "'  and Trntype = 'IE' and DueDate>#" & DateAdd("m", -3, Infoset.Fields("PbsDate").Value & "").ToString("dd/MMM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "# Order By DueDate Desc ")
                ' A match replaces both the reference price and the level price with the invoiced
                ' values.
                If Rstranset.RecordCount > 0 Then
                    CRefPrice = Val(Rstranset.Fields("RefPrice").Value & "")
                    ProPrice = Val(Rstranset.Fields("Price").Value & "")
                End If
                Rstranset.Close()
            End If

            '    Is the pricing going to be based by the product - pricelvl
            If Infoset.Fields("PriceLvl").Value = True Then
                Rnk = Trim(productSet.Fields("PriceLvl").Value & "")
            ElseIf pbsinfoset.Fields("PriceBySupplier").Value = True Then
                Rnk = Trim(productSet.Fields("PrefSupp").Value & "")
            Else
                Rnk = Trim(productSet.Fields("GrpCode").Value & "")
            End If

            qs = "SELECT CustCode,[Group],SubGroup,Disc,GrpPrice,Part,Price,QtyPrice,RefPrice,StartDate,EndDate,PromoCode,Brand FROM CustPrce "
            ' The customer clause also accepts the PriceAs and PriceAs2 customer codes and the
            ' PromoAS promo code; blank ones are left out so they never match rows with empty
            ' codes.
            qs = qs & "WHERE ((CustCode = '" & Replace(Trim(custset.Fields("Custcode").Value & ""), "'", "''") & "'"
            If Trim(custset.Fields("PriceAs").Value & "") > "" Then
                qs = qs & " or CustCode = '" & Replace(custset.Fields("PriceAs").Value & "", "'", "''") & "'"
            End If
            If Trim(custset.Fields("PriceAs2").Value & "") > "" Then
                qs = qs & " or CustCode = '" & Replace(custset.Fields("PriceAs2").Value & "", "'", "''") & "'"
            End If
            If Trim(custset.Fields("PromoAS").Value & "") > "" Then
                qs = qs & " or PromoCode = '" & Replace(custset.Fields("PromoAS").Value & "", "'", "''") & "'"
            End If
            qs = qs & ")"

            qs = qs & " and (Part = '" & Replace(Trim(productSet.Fields("Part").Value & ""), "'", "''") & "'"
            If (Rnk > "") Then
                qs = qs & " or [Group] = '" & Replace(Rnk, "'", "''") & "'"
            End If
            If (Trim(productSet.Fields("Brand").Value & "") > "") Then
                qs = qs & " or Brand = '" & Replace(Trim(productSet.Fields("Brand").Value & ""), "'", "''") & "'"
            End If
            ' A subgroup containing "|" is not added, so only a single subgroup can match a row
            ' whose group is the "*" wildcard.
            If Trim(productSet.Fields("SubGroup").Value & "") > "" And InStr(Trim(productSet.Fields("SubGroup").Value & ""), "|") = 0 Then
                qs = qs & " or ([Group] = '*' and subgroup='" & Replace(Trim(productSet.Fields("SubGroup").Value & ""), "'", "''") & "')"
            End If
            qs = qs & "))"

            ' val(QtyPrice & '') sorts quantity breaks numerically, so 5 comes before 10 rather
            ' than after it as text would.
            qs = qs & " ORDER BY  Part, [Group] ASC, SubGroup,Brand, val(QtyPrice & '') ASC"

            setRS = mydb.OpenRecordset(qs)
            qtyprecall = 0
            If setRS.RecordCount > 0 Then
                ' DAO counts only the records visited so far, so moving to the end gives the full
                ' count, and moving back to the start lets GetRows read from the first row.
                setRS.MoveLast(0)
                setRS.MoveFirst()
                qtyprecall = setRS.RecordCount
                setCriteria = New Object()
                If (qtyprecall > 0) Then
                    setCriteria = setRS.GetRows(qtyprecall)
                    SetPrice = SpecPriceArray_MethB(custset.Fields("PriceLvl").Value & "", ProPrice, Infoset, productSet, custset, pbsinfoset, ss, setCriteria, QtyBreakTotal, qtyprecall, promo, getOutOfLoop)
                    ' A zero from the helper means no special price applied, so the current price
                    ' stands.
                    If SetPrice <> 0 Then ProPrice = SetPrice
                End If
            End If
            setRS.Close()

            Dim Pl As String
            'is there a promoprice
            Pl = UCase(Mid(Trim(custset.Fields("PriceLvl").Value & ""), 1, 1))
            promoPrice = 0

            ' Promos are skipped for NoPromo customers and for products without valid start and
            ' finish dates.
            If custset.Fields("NoPromo").Value = False And IsDate(productSet.Fields("ProstDate").Value & "") And IsDate(productSet.Fields("ProFinDate").Value & "") Then

                PromoStartDate = productSet.Fields("ProstDate").Value
                PromoEndDate = productSet.Fields("ProFinDate").Value
                asat = Infoset.Fields("PbsDate").Value & ""
                If IsDate(promo) Then
                    asat = CDate(promo)
                End If
                ' Both ends of the promo range are inclusive.
                If asat >= PromoStartDate And asat <= PromoEndDate Then
                    ' Levels G to K are priced as level A; any other letter not handled below also
                    ' keeps the Promo1 value set next.
                    If (Pl > "F" And Pl < "L") Then Pl = "A"
                    promoPrice = Val(productSet.Fields("Promo1").Value & "")
                    If Pl = "A" Then promoPrice = Val(productSet.Fields("Promo1").Value & "") 'Level A uses promo1
                    If Pl = "B" Then promoPrice = Val(productSet.Fields("Promo2").Value & "") 'level B uses promo2
                    If Pl = "C" Then promoPrice = Val(productSet.Fields("Promo3").Value & "") 'Level C uses promo3
                    If Pl = "D" Then promoPrice = Val(productSet.Fields("Promo4").Value & "") 'Level D uses promo4
                    If Pl = "E" Then promoPrice = Val(productSet.Fields("Promo5").Value & "") 'Level E uses promo5
                    If Pl = "F" Then promoPrice = Val(productSet.Fields("Promo6").Value & "") 'Level F uses promo6
                End If

                ' A promo wins only when it is positive and strictly lower: with a current price
                ' of 10, a promo of 8 is used and a promo of 12 is ignored.
                If promoPrice > 0 And promoPrice < ProPrice Then
                    promoLine = True
                    ProPrice = promoPrice
                    TempCPrice = promoPrice
                    CustomerDisc = ""
                End If
            End If

            ' The Price6 path needs the customer flag, a positive Price6 and the product's
            ' PriceFRetail flag together.
            If custset.Fields("PrimarySupplierPriceF").Value = True And Val(productSet.Fields("Price6").Value & "") > 0 And productSet.Fields("PriceFRetail").Value = True Then
                ' The reference price becomes Price6 when retail is printed, even if the selling
                ' price is not changed below.
                If Infoset.Fields("PrntRetail").Value = True Then CRefPrice = Val(productSet.Fields("Price6").Value & "")
                ' Price6 replaces the price either for a level blank or A customer with no promo
                ' and no special price, or when the customer enforces Price6 and there is no promo
                ' or Price6 is the cheaper one.
                If (promoLine = False And SetPrice = 0 And (Trim(custset.Fields("PriceLvl").Value & "") = "" Or Trim(custset.Fields("PriceLvl").Value & "") = "A")) Or (custset.Fields("EnforcePriceF").Value = True And (promoLine = False Or Val(productSet.Fields("Price6").Value & "") < ProPrice)) Then
                    CRefPrice = Val(productSet.Fields("Price6").Value & "")
                    ProPrice = Val(productSet.Fields("Price6").Value & "")
                    TempCPrice = ProPrice
                    CustomerDisc = ""
                    gs = ""
                End If
            End If

            ' Products at level N get no rebate. A 5 rebate on 20.00 gives 20.00 × 95 / 100 =
            ' 19.00, and the same rate is applied to all three prices, each rounded to 0.01.
            If AdjustedbyRebate And (Val((custset.Fields("Rebate").Value & "")) <> 0 And Trim(productSet.Fields("PriceLvl").Value & "") <> "N") Then
                ProPrice = ProPrice * (100 - Val((custset.Fields("Rebate").Value & ""))) / 100
                ProPrice = Rounding(ProPrice, 0.01)
                TempCPrice = TempCPrice * (100 - Val((custset.Fields("Rebate").Value & ""))) / 100
                TempCPrice = Rounding(TempCPrice, 0.01)
                CRefPrice = CRefPrice * (100 - Val((custset.Fields("Rebate").Value & ""))) / 100
                CRefPrice = Rounding(CRefPrice, 0.01)
            End If


            ' Markup also needs a POLData folder and does not change the reference price; 10 on
            ' 19.00 gives 19.00 × 110 / 100 = 20.90.
            If Val(productSet.Fields("Markup").Value & "") <> 0 And (Trim(productSet.Fields("PriceLvl").Value & "") = "N" Or Trim(productSet.Fields("PriceLvl").Value & "") = "Y") Then ' markup only valid for N or Y at the line price level
                P6 = New IO.DirectoryInfo(DBLocation & "\POLData")
                If P6.Exists Then
                    ProPrice = ProPrice * (100 + Val((productSet.Fields("Markup").Value & ""))) / 100
                    ProPrice = Rounding(ProPrice, 0.01)
                    TempCPrice = TempCPrice * (100 + Val((productSet.Fields("Markup").Value & ""))) / 100
                    TempCPrice = Rounding(TempCPrice, 0.01)
                End If
            End If

            If Val(productSet.Fields("Future1").Value & "") > 0 Or Val(productSet.Fields("Future2").Value & "") > 0 Then
                FuturePrice = New IO.DirectoryInfo(DBLocation & "\POLData")
                If FuturePrice.Exists Then
                    ' A future price replaces the running price outright, taking Future1 for cycle
                    ' 1 and Future2 for cycle 2, and overrides any promo, rebate or markup above.
                    If Val(custset.Fields("Cycle").Value & "") = 1 And Val(productSet.Fields("Future1").Value & "") > 0 Then ProPrice = Val(productSet.Fields("Future1").Value & "")
                    If Val(custset.Fields("Cycle").Value & "") = 2 And Val(productSet.Fields("Future2").Value & "") > 0 Then ProPrice = Val(productSet.Fields("Future2").Value & "")
                End If
            End If

            ' This keeps the reference price from showing below the selling price, which can
            ' happen after a markup or a future price.
            If CRefPrice < ProPrice Then CRefPrice = ProPrice
            ss.Close()
            mydb.Close()
            ' Only ProPrice is returned; the reference price and discount reach callers through
            ' the class fields.
            CalcCustomerPrice_MethB = ProPrice
        Catch ex As Exception
            Throw
        End Try

    End Function

End Class
