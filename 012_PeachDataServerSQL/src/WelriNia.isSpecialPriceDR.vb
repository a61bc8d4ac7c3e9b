' Holds two pricing routines of the WelriNia class. isSpecialPriceDR checks a product row against
' a customer price table and reports whether any entry applies within its date window, matched
' either by a group key or by part number. SpecPriceArray works out a customer's sales price by
' trying several customer price codes in a fixed order through getCustomerPriceArray. It then
' builds QtyPriceList into the QtyPriceLevels text and sets CRefPrice and CustomerDisc. Both
' routines read and write class members that they share with the rest of the class rather than
' passing them as parameters.
Imports System.Data.SqlClient
Imports Microsoft.Office.Interop.access

Partial Public Class WelriNia

    ''' <summary>
    ''' Returns True when at least one of the first cRows rows of dtCustPrce is a special price for
    ''' the product in dr, through its group key or through its part number; every row is checked
    ''' and no loop stops early.
    ''' </summary>
    Private Function isSpecialPriceDR(dtInfo As DataTable, dr As DataRowView, dtPBSInfo As DataTable, dtBUSInfo As DataTable,
                                      dtCustPrce As DataTable, cRows As Integer) As Boolean
        ' Column positions in dtCustPrce rows; SpecPriceArray below numbers its own columns
        ' differently, so the two sets must not be mixed up.
        Const custcode As Integer = 0
        Const prcelvl As Integer = 1
        Const pbsSUBGRPt As Integer = 2
        Const PBMGRPt As Integer = 3
        Const DISCAMOUNT As Integer = 4
        Const DiscItem As Integer = 5
        Const Unitsold As Integer = 6
        Const Activeprce As Integer = 7
        Const Discdamt As Integer = 8

        Const PDateTo As Integer = 9
        Const Pricedat As Integer = 10

        Dim PBMGRPc As String
        Dim pbsSUBGRP As String
        Dim Discd As Double
        Dim HasSpecialPrice As Boolean = False

        Dim CType_ As String = ""

        Dim CActiveDate As Date
        Dim BeginDate As Date
        Dim StopDate As Date
        ' Picks the key that price rows are matched against: the item's PriceLvl when the info row
        ' enables it, otherwise its preferred supplier when pricing is by supplier, otherwise its
        ' group code. Only row 0 of each info table is read, so each must hold at least one row.
        If dtInfo.Rows(0)("PriceLvl") = True Then
            PBMGRPc = Trim(dr("PriceLvl") & "")
        ElseIf dtPBSInfo.Rows(0)("PriceBySupplier") = True Then
            PBMGRPc = Trim(dr("PrefSupp") & "")
        Else
            PBMGRPc = Trim(dr("GrpCode") & "")
        End If

        pbsSUBGRP = Trim(dr("SubGroup") & "")
        Discd = 0
        Dim filterFound As Boolean = False

        ' pbsdate is the reference date that both date filters below compare against.
        CActiveDate = dtInfo.Rows(0)("pbsdate")

        Dim Cnum As String = Trim(dr("Part") & "")
        Dim Cprice As Double = Val(dr("Price1") & "")
        ' With cRows at zero neither loop runs and the result is False; cRows must not exceed the
        ' row count of dtCustPrce.
        If cRows > 0 Then
            For custrow = 0 To cRows - 1
                If Trim(dtCustPrce.Rows(custrow)(prcelvl) & "") > "" And Trim(dtCustPrce.Rows(custrow)(prcelvl) & "") = Trim(
                    PBMGRPc) Then
                    ' filterFound is reset for each matching row and, once True, means the row is
                    ' skipped.
                    filterFound = False
                    If IsDate(dtCustPrce.Rows(custrow)(Pricedat)) Then
                        BeginDate = dtCustPrce.Rows(custrow)(Pricedat)
                        ' DateDiff counts days from pbsdate to the column-10 date: a date five
                        ' days before pbsdate gives -5 and skips the row, while the same day gives
                        ' 0 and keeps it.
                        If DateDiff("d", CActiveDate, BeginDate) < 0 Then
                            filterFound = True
                        End If
                    End If
                    If IsDate(dtCustPrce.Rows(custrow)(PDateTo)) Then
                        StopDate = dtCustPrce.Rows(custrow)(PDateTo)
                        ' Likewise a column-9 date even one day after pbsdate gives a positive
                        ' count and skips the row.
                        If DateDiff("d", CActiveDate, StopDate) > 0 Then
                            filterFound = True
                        End If
                    End If
                    If filterFound = False Then
                        ' A group row counts when column 3 is filled and its subgroup in column 2
                        ' is blank or equals the item's subgroup, so a blank subgroup covers the
                        ' whole group.
                        If Trim(dtCustPrce.Rows(custrow)(prcelvl) & "") > "" And Trim(dtCustPrce.Rows(custrow)(PBMGRPt) & "") > "" And
                           Trim(dtCustPrce.Rows(custrow)(prcelvl) & "") = Trim(PBMGRPc) Then

                            If Trim(dtCustPrce.Rows(custrow)(pbsSUBGRPt) & "") = "" Or Trim(dtCustPrce.Rows(custrow)(pbsSUBGRPt) & "") = Trim(pbsSUBGRP) Then
                                HasSpecialPrice = True
                            End If
                        End If
                        ' A group row with a positive amount in column 4 counts under the same
                        ' subgroup rule, even when column 3 is blank.
                        If Trim(dtCustPrce.Rows(custrow)(prcelvl) & "") > "" And Val(dtCustPrce.Rows(custrow)(DISCAMOUNT) & "") > 0 And
                           Trim(dtCustPrce.Rows(custrow)(prcelvl) & "") = PBMGRPc Then
                            If Trim(dtCustPrce.Rows(custrow)(pbsSUBGRPt) & "") = "" Or Trim(dtCustPrce.Rows(custrow)(pbsSUBGRPt) & "") = pbsSUBGRP Then
                                HasSpecialPrice = True
                            End If
                        End If
                    End If
                End If
            Next

            ' The second pass matches rows by part number in column 5 with the same date rules, so
            ' an item entry can set the flag where no group entry did.
            For custrow = 0 To cRows - 1
                If Trim(dtCustPrce.Rows(custrow)(DiscItem) & "") > "" And Trim(dtCustPrce.Rows(custrow)(DiscItem) & "") = Cnum Then
                    filterFound = False
                    If IsDate(dtCustPrce.Rows(custrow)(Pricedat)) Then
                        BeginDate = dtCustPrce.Rows(custrow)(Pricedat)
                        If DateDiff("d", CActiveDate, BeginDate) < 0 Then
                            filterFound = True
                        End If
                    End If
                    If IsDate(dtCustPrce.Rows(custrow)(PDateTo)) Then
                        StopDate = dtCustPrce.Rows(custrow)(PDateTo)
                        If DateDiff("d", CActiveDate, StopDate) > 0 Then
                            filterFound = True
                        End If
                    End If
                    ' An item row counts when column 3 is filled or column 6 holds a positive
                    ' number.
                    If filterFound = False Then
                        If Trim(dtCustPrce.Rows(custrow)(DiscItem) & "") > "" And Trim(dtCustPrce.Rows(custrow)(DiscItem) & "") = Cnum Then
                            If Trim(dtCustPrce.Rows(custrow)(PBMGRPt) & "") > "" Then
                                HasSpecialPrice = True
                            End If
                            If Val(dtCustPrce.Rows(custrow)(Unitsold) & "") > 0 Then
                                HasSpecialPrice = True
                            End If
                        End If
                    End If
                End If

            Next
        End If
        ' The flag is only ever set to True, so one qualifying row in either pass decides the
        ' result.
        Return HasSpecialPrice
    End Function

    ''' <summary>
    ''' Works out the customer's price for the product in ps by trying the customer's price codes in
    ''' turn. It then turns QtyPriceList into QtyPriceLevels and sets CRefPrice and CustomerDisc. It
    ''' returns 0 when no lookup gives a positive price, or when the product has a fixed price the
    ''' customer cannot override.
    ''' </summary>
    Private Function SpecPriceArray(ByVal PriceLvl As String, ByVal Cprice As String, Infoset As Microsoft.Office.Interop.Access.Dao.Recordset, ps As Microsoft.Office.Interop.Access.Dao.Recordset, custset As Microsoft.Office.Interop.Access.Dao.Recordset, pbsinfoset As Microsoft.Office.Interop.Access.Dao.Recordset, businfoset As Microsoft.Office.Interop.Access.Dao.Recordset, custprceset As Object, ByVal CQty As Integer, cRows As Integer, Optional ByVal PricingDate As String = "", Optional ByVal FuturePricing As Boolean = False) As Double
        Const CUSTCODE As Integer = 0
        Const PBMGRPt As Integer = 1
        Const pbsSUBGRPt As Integer = 2
        Const DISCAMOUNT As Integer = 3
        Const DiscItem As Integer = 4
        Const Disccounts As Integer = 5
        Const Unitsold As Integer = 6
        Const Activeprce As Integer = 7
        Const Discdamt As Integer = 8
        Const Pricedat As Integer = 9
        Const PDateTo As Integer = 10
        Const DiscPercent As Integer = 11

        Dim st As New Stopwatch
        st.Start()
        Dim CustomerPriceLevel As String
        Dim SalesPrice As Double
        Dim CActiveDate As Date
        Dim AmntSalesPrice As Double

        AmntSalesPrice = 0
        SalesPrice = 0
        CActiveDate = Infoset.Fields("pbsdate").Value
        If IsDate(PricingDate) Then
            CActiveDate = PricingDate
        End If
        Dim disc2 As String = ""
        Dim disc3 As String = ""

        ' The lookups run only for a product without Fixprice, or for a customer with OverRideF8
        ' set; otherwise SalesPrice stays 0.
        If ps.Fields("Fixprice").Value = False Or custset.Fields("OverRideF8").Value = True Then
            If Trim(custset.Fields("PriceAS2").Value & "") > "" Then
                ' QtyPriceStatus is set to the tier's code before each lookup: 2 for PriceAS2, 1
                ' for PriceAS, and 0 for the customer's own code and the promotion code.
                QtyPriceStatus = "2"
                AmntSalesPrice = getCustomerPriceArray(custset.Fields("PriceAs2").Value & "", custset.Fields("PriceLvl").Value & "", Cprice, Infoset, ps, custset, pbsinfoset,
                                                    businfoset, custprceset, CQty, cRows, PricingDate, FuturePricing)
                ' Each later lookup with a positive result overwrites the earlier one, so the
                ' customer's own code beats PriceAS, which beats PriceAS2; disc2 keeps
                ' CustomerDisc as it stands after the winning call.
                If AmntSalesPrice > 0 Then
                    SalesPrice = AmntSalesPrice
                    disc2 = CustomerDisc
                End If
            End If
            If Trim(custset.Fields("PriceAS").Value & "") > "" Then
                QtyPriceStatus = "1"
                AmntSalesPrice = getCustomerPriceArray(custset.Fields("PriceAs").Value & "", custset.Fields("PriceLvl").Value & "", Cprice, Infoset, ps, custset, pbsinfoset,
                                                        businfoset, custprceset, CQty, cRows, PricingDate, FuturePricing)
                If AmntSalesPrice > 0 Then
                    SalesPrice = AmntSalesPrice
                    disc2 = CustomerDisc
                End If
            End If
            QtyPriceStatus = "0"
            AmntSalesPrice = getCustomerPriceArray(custset.Fields("CustCode").Value & "", custset.Fields("PriceLvl").Value & "", Cprice, Infoset, ps, custset, pbsinfoset,
                                                    businfoset, custprceset, CQty, cRows, PricingDate, FuturePricing)
            If AmntSalesPrice > 0 Then
                SalesPrice = AmntSalesPrice
                disc2 = CustomerDisc
            End If
            If Trim(custset.Fields("PromoAS").Value & "") > "" Then
                QtyPriceStatus = "0"
                AmntSalesPrice = getCustomerPriceArray(custset.Fields("PromoAS").Value & "", custset.Fields("PriceLvl").Value & "", Cprice, Infoset, ps, custset, pbsinfoset,
                                                        businfoset, custprceset, CQty, cRows, PricingDate, FuturePricing)
                ' The promotion code replaces the price only when it is lower or no earlier price
                ' was found: 8.50 against 9.00 wins, but 9.50 does not.
                If AmntSalesPrice > 0 And ((AmntSalesPrice < SalesPrice) Or SalesPrice = 0) Then
                    SalesPrice = AmntSalesPrice
                    disc2 = CustomerDisc
                End If
            End If
        End If

        Dim ss As Single
        If QtyPriceList.Count > 0 Then
            ss = -1
            ' ss ends as the quantity of the last entry with status 0, or -1 when there is none.
            For Each cp As qpList In QtyPriceList
                If cp.status = "0" Then
                    ss = cp.qty
                End If
            Next
            For Each cp As qpList In QtyPriceList
                If cp.status >= "1" Then
                    If cp.qty <= ss Then

                    End If
                End If
            Next
            Dim LoPrice As Double = 0
            ' Walks the list in order and marks X each entry not cheaper than the last kept one,
            ' so prices 10, 9, 9.5, 8 keep 10, 9 and 8 and drop 9.5; later steps skip X entries.
            For Each cp As qpList In QtyPriceList
                If cp.status <> "X" Then
                    If LoPrice > 0 And cp.price >= LoPrice Then
                        cp.status = "X"
                    Else
                        LoPrice = cp.price
                    End If
                End If
            Next
            ' A list that starts with a status-0 entry at quantity 0, with ss also 0, yields no
            ' quantity levels.
            If QtyPriceList.Item(0).qty = 0 And QtyPriceList.Item(0).status = "0" And ss = 0 Then
                QtyPriceLevels = ""
            Else
                ' When the first break starts above one unit and the order is for one unit or
                ' less, a one-unit entry at the found sales price goes in front; it is added after
                ' the X pass, so that pass never drops it.
                If QtyPriceList.Item(0).qty > 1 And CQty <= 1 And SalesPrice > 0 Then
                    QtyPriceList.Insert(0, New qpList(1, SalesPrice, "0"))
                End If
                QtyPriceLevels = ""
                For Each qpl As qpList In QtyPriceList
                    ' The comma is added only for an entry that is kept, so an entry marked X
                    ' leaves no empty item.
                    If QtyPriceLevels > "" And qpl.status <> "X" Then
                        QtyPriceLevels = QtyPriceLevels & ","
                    End If
                    If qpl.status <> "X" Then
                        ' Each kept entry is written as quantity, colon, and price to three
                        ' decimals, so entries (1, 10.5) and (5, 9.75) give 1:10.500,5:9.750.
                        QtyPriceLevels = QtyPriceLevels & Trim(Str(qpl.qty)) & ":" & Format(qpl.price, "f3")
                    End If
                Next
            End If
            ' A single level at quantity 0 says nothing beyond the base price and is cleared; an
            ' empty string also splits into one part whose Val is 0, so it stays empty.
            If QtyPriceLevels.Split(",").Length = 1 Then
                If Val(QtyPriceLevels.Split(":")(0)) = 0 Then
                    QtyPriceLevels = ""
                End If
            End If

        End If


        ' Only the first letter of CustomerPLvl is used, in upper case, for the compare with F
        ' below.
        CustomerPriceLevel = UCase(Mid(CustomerPLvl, 1, 1))

        If pbsinfoset.Fields("PriceDecimal").Value = False Then
            SalesPrice = Rounding(SalesPrice, 0.01)
        End If
        ' CRefPrice is set from Price1 when retail prices are printed or the level letter sorts
        ' after F, such as G, and never for future pricing; an empty level sorts before F.
        If ((Infoset.Fields("PrntRetail").Value = True) Or
            CustomerPriceLevel > "F") And
            FuturePricing = False Then

            CRefPrice = Val(ps.Fields("Price1").Value & "")
            ' With RefpriceB on, customers whose own PriceLvl does not start with A get Price2 as
            ' the reference instead.
            If pbsinfoset.Fields("RefpriceB").Value = True And Left(custset.Fields("PriceLvl").Value & "", 1) <> "A" Then
                CRefPrice = Val(ps.Fields("Price2").Value & "")
            End If
        End If
        If disc3 > "" Then
            If Val(disc3) > 0 Then
                CRefPrice = Val(disc3)
            Else
                Dim disctype = Mid(disc3, 1, 1)
                Dim discamnt As Double = Val(Mid(disc3, 2, 6))
                If disctype = "P" Then
                    CRefPrice = SalesPrice * (100 + discamnt) / 100
                End If
                If disctype = "X" Then
                    If (pbsinfoset.Fields("POS").Value = True And (Val(ps.Fields("CurrCost").Value & "") >= Val(ps.Fields("LastCost").Value & "")) Or
                         pbsinfoset.Fields("CurrentCostAsBase").Value = True) Then
                        CRefPrice = (Val(ps.Fields("CurrCost").Value & "")) * (100 + discamnt) / 100
                    Else
                        CRefPrice = (Val(ps.Fields("LastCost").Value & "")) * (100 + discamnt) / 100
                    End If
                End If
                If disctype = "A" Then
                    CRefPrice = Val(ps.Fields("Price1").Value & "") * (100 - discamnt) / 100
                End If
                If disctype = "B" Then
                    CRefPrice = Val(ps.Fields("Price2").Value & "") * (100 - discamnt) / 100
                End If
                If disctype = "C" Then
                    CRefPrice = Val(ps.Fields("Price3").Value & "") * (100 - discamnt) / 100
                End If
                If disctype = "D" Then
                    CRefPrice = Val(ps.Fields("Price4").Value & "") * (100 - discamnt) / 100
                End If
                If disctype = "E" Then
                    CRefPrice = Val(ps.Fields("Price5").Value & "") * (100 - discamnt) / 100
                End If
                If disctype = "F" Then
                    CRefPrice = Val(ps.Fields("Price6").Value & "") * (100 - discamnt) / 100
                End If
            End If
        End If
        ' CustomerDisc is overwritten with the discount from the winning lookup, or with an empty
        ' string when no lookup gave a price.
        CustomerDisc = disc2
        st.Stop()
        Return SalesPrice

    End Function
End Class
