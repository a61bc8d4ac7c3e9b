' Works out a selling price for one stock row under a customer price level, combining lettered
' price tiers, percentage discounts or markups, optional future prices, fixed-price rules,
' cost-based pricing, tax inclusion and quantity breaks. CalcPriceDR reads its settings from the
' first row of each settings table it is passed. It records its working in shared class members
' (QtyPriceList, QtyPriceLevels, QtyPriceStatus, CRefPrice, basePrice, CustomerDisc, CustomerPLvl)
' and returns the final price. TaxPC maps a tax code to a percentage read from a DAO recordset.
Imports System.Security
Imports System.Net.Mail
Imports System.Data.OleDb
Imports System.IO.Directory
Imports System.IO.File
Imports System.Math
Imports System.Web

Partial Public Class JalneRio

    ''' <summary>
    ''' PriceLvl starts with a tier letter followed by a discount percent, or is a plain number. For
    ''' "B10", BaseLvl is "B" and Disc is 10, so a non-fixed item gets Price2*90/100. For "15", Disc
    ''' is 15 and D1 keeps Price1. The incoming Cprice value is ignored because it is reset to 0
    ''' below.
    ''' </summary>
    Private Function CalcPriceDR(PriceLvl As String, Cprice As Double, ByVal dtInfo As DataTable, ByVal dr As DataRowView,
                               ByVal dtCustomer As DataTable, ByVal dtPBSInfo As DataTable, ByVal dtBusInfo As DataTable, PricingQty As Single, Optional PricingDate As String = "",
                               Optional FuturePricing As Boolean = False) As Double

        Dim D1 As Double
        ' Appending "" turns a DBNull field into an empty string, which Val reads as 0, so missing
        ' prices and costs count as zero.
        Dim Price1 = Val(dr("Price1") & "")
        Dim Price2 = Val(dr("Price2") & "")
        Dim Price3 = Val(dr("Price3") & "")
        Dim Price4 = Val(dr("Price4") & "")
        Dim Price5 = Val(dr("Price5") & "")
        Dim Price6 = Val(dr("Price6") & "")
        Dim CCost = Val(dr("CurrCost") & "")
        Dim CustD As String = ""
        'Price and discount calculation
        Dim Disc As Double
        ' QtyPriceList is rebuilt on every call. QtyPriceLevels is only appended to further down
        ' and is not reset in this method.
        QtyPriceList.Clear()
        Cprice = 0
        Dim BaseLvl = Mid(PriceLvl, 1, 1)
        ' This reads up to six characters after the tier letter. An empty remainder gives a
        ' discount of 0.
        Disc = Val(Mid(PriceLvl, 2, 6))

        ' A leading digit means the whole level is a numeric discount off Price1, and that text is
        ' also kept as the customer discount.
        If Val(Mid(PriceLvl, 1, 1)) > 0 Then
            Disc = Val(Mid(PriceLvl, 1, 6))
            CustD = Trim(Mid(PriceLvl, 1, 6))
        End If

        '==================== future price ===================================
        D1 = Val(dr("Price1") & "")
        ' Only BaseLvl is upper-cased, so the "CD" test below still depends on the case of
        ' PriceLvl.
        BaseLvl = UCase(BaseLvl)
        If BaseLvl = "A" Then D1 = Price1
        If BaseLvl = "B" Then D1 = Price2
        If BaseLvl = "C" Then D1 = Price3
        If BaseLvl = "D" Then D1 = Price4
        If BaseLvl = "E" Then D1 = Price5
        If BaseLvl = "F" Then D1 = Price6
        ' A level beginning "CD" takes Price4 when it is higher than Price3.
        If (Mid(PriceLvl, 1, 2) = "CD") And (Price4 > Price3) Then D1 = Price4

        ' PricingDate > "" is a string comparison that only checks that a date was supplied.
        If FuturePricing And PricingDate > "" Then
            If IsDBNull(dr("FutStartDT")) = False Then
                If IsDate(dr("FutStartDT")) Then
                    ' An unparseable PricingDate falls back to PbsDate from the info table.
                    Dim PDate As Date = If(IsDate(PricingDate), CDate(PricingDate), CDate(dtInfo.Rows(0)("PbsDate")))
                    ' Future prices apply only from FutStartDT to the end of that same calendar
                    ' month. A start of 10 March applies to a pricing date of 20 March but not to
                    ' 2 April.
                    If PDate >= dr("FutStartDT") And Month(PDate) = Month(CDate(dr("FutStartDT"))) And Year(PDate) = Year(CDate(dr("FutStartDT"))) Then
                        ' A future value replaces the current one only when it is positive, so
                        ' blank future columns keep today's prices.
                        If Val(dr("Future1") & "") > 0 Then Price1 = Val(dr("Future1") & "")
                        If Val(dr("Future2") & "") > 0 Then Price2 = Val(dr("Future2") & "")
                        If Val(dr("Future3") & "") > 0 Then Price3 = Val(dr("Future3") & "")
                        If Val(dr("Future4") & "") > 0 Then Price4 = Val(dr("Future4") & "")
                        If Val(dr("Future5") & "") > 0 Then Price5 = Val(dr("Future5") & "")
                        If Val(dr("Future6") & "") > 0 Then Price6 = Val(dr("Future6") & "")
                        If Val(dr("FutCost") & "") > 0 Then CCost = Val(dr("FutCost") & "")

                        ' Levels outside A–F (numeric discounts, X, V, L, M and others) take
                        ' Future1 as their base, matching the Price1 default for D1.
                        If (BaseLvl < "A" Or BaseLvl > "F") And Val(dr("Future1") & "") > 0 Then D1 = Val(dr("Future1") & "")
                        If BaseLvl = "A" And Val(dr("Future1") & "") > 0 Then D1 = Val(dr("Future1") & "")
                        If BaseLvl = "B" And Val(dr("Future2") & "") > 0 Then D1 = Val(dr("Future2") & "")
                        If BaseLvl = "C" And Val(dr("Future3") & "") > 0 Then D1 = Val(dr("Future3") & "")
                        If BaseLvl = "D" And Val(dr("Future4") & "") > 0 Then D1 = Val(dr("Future4") & "")
                        If BaseLvl = "E" And Val(dr("Future5") & "") > 0 Then D1 = Val(dr("Future5") & "")
                        If BaseLvl = "F" And Val(dr("Future6") & "") > 0 Then D1 = Val(dr("Future6") & "")

                    End If
                End If
            End If
        End If
        '============================================

        If ((dr("Fixprice") = True) And (dtCustomer.Rows(0)("OverRideF8") = False)) Then
            ' CRefPrice is the reference price shown next to the charged price.
            CRefPrice = Price1
            ' When PriceLvl2 is set, Price2 becomes the default fixed price instead of Price1.
            If (dtInfo.Rows(0)("PriceLvl2") = False) Then
                CRefPrice = Price1
                Cprice = Price1
            Else
                CRefPrice = Price2
                Cprice = Price2
            End If
            ' Tiers A and B always choose their own fixed price. C–F do so only when
            ' FixedPriceUsePriceLvl is set. Any discount in PriceLvl is ignored in this branch.
            If BaseLvl = "A" Then Cprice = Price1
            If BaseLvl = "B" Then Cprice = Price2
            If (dtBusInfo.Rows(0)("FixedPriceUsePriceLvl") = True) Then
                If BaseLvl = "C" Then Cprice = Price3
                If BaseLvl = "D" Then Cprice = Price4
                If BaseLvl = "E" Then Cprice = Price5
                If BaseLvl = "F" Then Cprice = Price6
            End If
            If (BaseLvl >= "A" And BaseLvl <= "F") Then
                CustomerPLvl = BaseLvl
                CustD = ""
                CustomerDisc = BaseLvl
            Else
                CustomerPLvl = ""
                CustD = ""
                CustomerDisc = ""
            End If

        Else   '===============================
            ' Retail printing, or a level that sorts after "F", shows Price1 (or Price2 under
            ' RefpriceB for non-A customers) as reference. Otherwise the undiscounted tier price
            ' is used.
            If ((dtInfo.Rows(0)("PrntRetail") = True) Or (BaseLvl > "F")) Then
                CRefPrice = Price1
                If (dtPBSInfo.Rows(0)("RefpriceB")) = True And Left(dtCustomer.Rows(0)("PriceLvl") & "", 1) <> "A" Then
                    CRefPrice = Price2
                End If
            Else
                CRefPrice = D1
            End If
            ' For example, D1 = 20 and Disc = 10 give 18.
            Cprice = D1 * (100 - Disc) / 100
            If BaseLvl = "X" Then 'cost plus
                ' Cost-plus treats Disc as a markup. Current cost is used when it is positive and
                ' either not below last cost or CurrentCostAsBase is set. CCost 10 with Disc 25
                ' gives 12.5.
                If (CCost >= Val(dr("LastCost") & "") Or dtPBSInfo.Rows(0)("CurrentCostAsBase") = True) And CCost > 0 Then
                    Cprice = CCost * (100 + Disc) / 100
                Else
                    Cprice = Val(dr("LastCost") & "") * (100 + Disc) / 100
                End If
                ' BaseCost always uses current cost. It drops back to Price4 when Price4 or Price5
                ' is below that result or the result is zero.
                If dtInfo.Rows(0)("BaseCost") = True Then
                    Cprice = CCost * (100 + Disc) / 100
                    If (Price4 < Cprice) Or (Price5 < Cprice) Or Cprice = 0 Then
                        Cprice = Price4
                    End If
                End If
                CustD = ""
            End If
            'average cost
            If BaseLvl = "V" Then
                Cprice = Val(dr("AveCost") & "") * (100 + Disc) / 100
                CustD = ""
            End If
            ' last cost
            If BaseLvl = "L" Or BaseLvl = "M" Then
                Cprice = Val(dr("LastCost") & "") * (100 + Disc) / 100
                CustD = ""
            End If

            ' Tax is added only to the cost-based levels; tier prices are used as stored.
            ' GSTExempt must convert to a Boolean, or CBool throws.
            If dtPBSInfo.Rows(0)("GSTIncPrice") = True Then
                If Not CBool(Trim(UCase(dtCustomer.Rows(0)("GSTExempt")))) Then
                    If BaseLvl = "X" Or BaseLvl = "V" Or BaseLvl = "L" Or BaseLvl = "M" Then
                        Dim TaxPerc = TaxPCDR(dr("TaxCode") & "", dtPBSInfo)
                        Cprice *= (100 + TaxPerc) / 100
                    End If
                End If
            End If
        End If

        ' basePrice holds the price before quantity breaks, rounded to the cent step.
        basePrice = Rounding(Cprice, 0.01)

        '==================== end fixed vs discounted pricing ===================================
        If dtInfo.Rows(0)("QtyPrice") = True Then 'quantity price levels
            ' Every break entry carries the status "0".
            QtyPriceStatus = ""
            QtyPriceStatus = "0"
            Dim qprice As Double = Cprice
            ' Breaks are added in tier order, and only those with a quantity of at least 1.
            If Val(dr("pqty1") & "") >= 1 Then QtyPriceList.Insert(QtyPriceList.Count, New qpList(Val(dr("pqty1") & ""), Price1, QtyPriceStatus))
            If Val(dr("pqty2") & "") >= 1 Then QtyPriceList.Insert(QtyPriceList.Count, New qpList(Val(dr("pqty2") & ""), Price2, QtyPriceStatus))
            If Val(dr("pqty3") & "") >= 1 Then QtyPriceList.Insert(QtyPriceList.Count, New qpList(Val(dr("pqty3") & ""), Price3, QtyPriceStatus))
            If Val(dr("pqty4") & "") >= 1 Then QtyPriceList.Insert(QtyPriceList.Count, New qpList(Val(dr("pqty4") & ""), Price4, QtyPriceStatus))
            If Val(dr("pqty5") & "") >= 1 Then QtyPriceList.Insert(QtyPriceList.Count, New qpList(Val(dr("pqty5") & ""), Price5, QtyPriceStatus))
            If Val(dr("pqty6") & "") >= 1 Then QtyPriceList.Insert(QtyPriceList.Count, New qpList(Val(dr("pqty6") & ""), Price6, QtyPriceStatus))

            ' Entries are written as "qty:price" with four decimals. Break 1 is listed from a
            ' quantity of 1, but breaks 2–6 need more than 1. Breaks 4–6 use " , " as the
            ' separator.
            If Val(dr("pqty1") & "") >= 1 Then
                QtyPriceLevels = QtyPriceLevels & (Trim(Val(dr("pqty1") & ""))) & ":" & Format(Price1, "f4") & ","
            End If
            If Val(dr("pqty2") & "") > 1 Then
                QtyPriceLevels = QtyPriceLevels & (Trim(Val(dr("pqty2") & ""))) & ":" & Format(Price2, "f4") & ","
            End If
            If Val(dr("pqty3") & "") > 1 Then
                QtyPriceLevels = QtyPriceLevels & (Trim(Val(dr("pqty3") & ""))) & ":" & Format(Price3, "f4") & ","
            End If
            If Val(dr("pqty4") & "") > 1 Then
                QtyPriceLevels = QtyPriceLevels & (Trim(Val(dr("pqty4") & ""))) & ":" & Format(Price4, "f4") & " , "
            End If
            If Val(dr("pqty5") & "") > 1 Then
                QtyPriceLevels = QtyPriceLevels & (Trim(Val(dr("pqty5") & ""))) & ":" & Format(Price5, "f4") & " , "
            End If
            If Val(dr("pqty6") & "") > 1 Then
                QtyPriceLevels = QtyPriceLevels & (Trim(Val(dr("pqty6") & ""))) & ":" & Format(Price6, "f4") & " , "
            End If

            ' Each break the quantity reaches overwrites qprice, so the last break reached wins.
            ' With pqty1 = 1 at 10 and pqty2 = 10 at 8, a quantity of 12 gives 8.
            If PricingQty >= Val(dr("pqty1") & "") And Val(dr("PQty1") & "") >= 0.01 Then qprice = Price1
            If PricingQty >= Val(dr("pqty2") & "") And Val(dr("PQty2") & "") >= 0.01 Then qprice = Price2
            If PricingQty >= Val(dr("pqty3") & "") And Val(dr("pqty3") & "") >= 0.01 Then qprice = Price3
            If PricingQty >= Val(dr("pqty4") & "") And Val(dr("pqty4") & "") >= 0.01 Then qprice = Price4
            If PricingQty >= Val(dr("pqty5") & "") And Val(dr("pqty5") & "") >= 0.01 Then qprice = Price5
            If PricingQty >= Val(dr("pqty6") & "") And Val(dr("pqty6") & "") >= 0.01 Then qprice = Price6
            ' A break can only lower the price. If Cprice is 9 and qprice is 10, the price stays
            ' at 9.
            If qprice > 0 And qprice < Cprice Then Cprice = qprice

        End If

        ' These overwrite the values set in the fixed-price branch. CustomerPLvl always ends up as
        ' the full PriceLvl text.
        CustomerDisc = CustD
        CustomerPLvl = PriceLvl

        ' Without PriceDecimal, the returned price is rounded to a 0.01 step. basePrice is rounded
        ' either way.
        If dtPBSInfo.Rows(0)("PriceDecimal") = False Then
            Cprice = Rounding(Cprice, 0.01)
        End If

        Return Cprice
    End Function


    ''' <summary>
    ''' Any code other than "F" gets the TaxRateG rate, "G" included. The match is case-sensitive,
    ''' so "f" is taxed. CalcPriceDR calls TaxPCDR rather than this function.
    ''' </summary>
    Private Function TaxPC(TaxCode As String, PBSInfoset As Microsoft.Office.Interop.Access.Dao.Recordset) As Double
        TaxPC = Val(PBSInfoset.Fields("TaxRateG").Value & "")
        If TaxCode = "F" Then 'tax free

            TaxPC = 0

        End If
        If TaxCode = "G" Then 'normal tax

            TaxPC = Val(PBSInfoset.Fields("TaxRateG").Value & "")

        End If

    End Function


End Class
