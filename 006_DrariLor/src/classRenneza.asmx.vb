' Works out the best price for one customer and product by running getCustomerPriceArray_MethB
' once for each of the customer's price codes, then sets the class-level reference price
' CRefPrice. The lookups run in a fixed order: PriceAS2, PriceAS, the customer's own code, then
' PromoAS. Each positive result from the first three replaces the one before, while the promo
' result is kept only if it is cheaper. CustomerDisc is read after each winning lookup and written
' back at the end, so it matches the price returned. The result is rounded to cents unless
' PriceDecimal is set.
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports PeachOnline
Imports System.Web

Partial Friend Class RennezaData

    '************************************************************************
    '*
    '*  SpecPriceArray_MethB
    '*
    '************************************************************************
    Private Function SpecPriceArray_MethB(
                                        ByVal PriceLvl As String,
                                        ByVal Cprice As String,
                                        ByVal Infoset As DAO.Recordset,
                                        ByVal ps As DAO.Recordset,
                                        ByVal custset As DAO.Recordset,
                                        ByVal pbsinfoset As DAO.Recordset,
                                        ByVal businfoset As DAO.Recordset,
                                        ByVal custprceset As Object,
                                        ByVal CQty As Integer,
                                        ByVal cRows As Integer,
                                        Optional ByVal PricingDate As String = "",
                                        Optional ByVal FuturePricing As Boolean = False) As Double

        Dim x As Integer = 0
        Dim BP As Integer = 1
        Dim PL As Integer = 2
        Dim Ct As Integer = 3
        Dim Cs As Integer = 4
        Dim iP As Integer = 5
        Dim ss As Integer = 6
        Dim dP As Integer = 7
        Dim SC1 As Integer = 8
        Dim SC2 As Integer = 9
        Dim down As Integer = 10
        Dim SCT As Integer = 11
        Dim CD As Integer = 12


        Dim xPriceArray As Double
        Dim Date1 As Date
        Dim swhatsSold As String
        Dim BestPrice As Double
        Dim PriceIndexs As ArrayList
        Dim xPricidx As String
        Dim DiscPrice As String
        Dim CustPriceDisc As String
        Dim sw As New Stopwatch

        sw.Start()


        xPricidx = ""
        PriceIndexs = New ArrayList
        xPriceArray = 0.0
        BestPrice = 0.0

        Date1 = Infoset.Fields("pbsdate").Value
        If IsDate(PricingDate) Then
            Date1 = PricingDate
        End If
        CustPriceDisc = ""
        DiscPrice = ""


        'Only look up customer prices when the product isn't fixprice or overridef8 is set
        If ps.Fields("Fixprice").Value = False Or custset.Fields("OverRideF8").Value = True Then
            'start with the alternate prices 
            If Trim(custset.Fields("PriceAS2").Value & "") > "" Then
                swhatsSold = "2"
                xPriceArray = getCustomerPriceArray_MethB(custset.Fields("PriceAs2").Value & "", custset.Fields("PriceLvl").Value & "", Cprice, Infoset, ps, custset, pbsinfoset, businfoset, custprceset, CQty, cRows, PricingDate, FuturePricing)

                ' A result of zero or less counts as no price found, so the earlier BestPrice and
                ' its discount are kept.
                If xPriceArray > 0 Then
                    BestPrice = xPriceArray
                    ' CustomerDisc is copied right after the lookup, because a later lookup may
                    ' change it before the winning price is known.
                    CustPriceDisc = CustomerDisc
                End If
            End If

            If Trim(custset.Fields("PriceAS").Value & "") > "" Then
                swhatsSold = "1"
                xPriceArray = getCustomerPriceArray_MethB(custset.Fields("PriceAs").Value & "", custset.Fields("PriceLvl").Value & "", Cprice, Infoset, ps, custset, pbsinfoset, businfoset, custprceset, CQty, cRows, PricingDate, FuturePricing)

                If xPriceArray > 0 Then
                    BestPrice = xPriceArray
                    CustPriceDisc = CustomerDisc
                End If
            End If

            swhatsSold = "0"
            ' The customer's own code is always tried inside this block, and a positive result
            ' overrides both alternates. For example, if PriceAS gives 9.80 and CustCode gives
            ' 10.25, 10.25 is kept.
            xPriceArray = getCustomerPriceArray_MethB(custset.Fields("CustCode").Value & "", custset.Fields("PriceLvl").Value & "", Cprice, Infoset, ps, custset, pbsinfoset, businfoset, custprceset, CQty, cRows, PricingDate, FuturePricing)
            If xPriceArray > 0 Then
                BestPrice = xPriceArray
                CustPriceDisc = CustomerDisc
            End If

            If Trim(custset.Fields("PromoAS").Value & "") > "" Then
                swhatsSold = "0"
                xPriceArray = getCustomerPriceArray_MethB(custset.Fields("PromoAS").Value & "", custset.Fields("PriceLvl").Value & "", Cprice, Infoset, ps, custset, pbsinfoset, businfoset, custprceset, CQty, cRows, PricingDate, FuturePricing)

                ' The promo result replaces the current price only when it is lower, or when no
                ' price was found yet. With a best price of 12.50, a promo of 11.00 wins and 13.00
                ' is ignored. With a best price of 0, 13.00 is taken.
                If xPriceArray > 0 And (xPriceArray < BestPrice Or BestPrice = 0) Then
                    BestPrice = xPriceArray
                    CustPriceDisc = CustomerDisc
                End If
            End If
        End If

        'rounding 8/25/06
        Dim out As String
        out = Mid(custset.Fields("PriceLVL").Value & "", 1, 1)
        ' Rounding happens only when PriceDecimal is false, and it also applies when BestPrice is
        ' 0.
        If pbsinfoset.Fields("PriceDecimal").Value = False Then
            BestPrice = Rounding(BestPrice, 0.01)
        End If


        ' Under future pricing CRefPrice is left unchanged, so it keeps whatever value it held
        ' before this call.
        If (Infoset.Fields("PrntRetail").Value = True Or out > "F") And FuturePricing = False Then

            ' Val returns 0 for an empty or non-numeric Price1.
            CRefPrice = Val(ps.Fields("Price1").Value & "")

            ' With RefpriceB set, every price level except those starting with "A" uses Price2 as
            ' the reference price.
            If pbsinfoset.Fields("RefpriceB").Value = True And Not (Left(custset.Fields("PriceLvl").Value & "", 1) = "A") Then
                CRefPrice = Val(ps.Fields("Price2").Value & "")
            End If

        End If

        If DiscPrice > "" Then
            If Val(DiscPrice) > 0 Then
                CRefPrice = Val(DiscPrice)
            Else
                Dim DiscPct As Object
                Dim DiscCode As Object = Mid(DiscPrice, 1, 1)
                DiscPct = Val(Mid(DiscPrice, 2, 6))

                If DiscCode = "P" Then
                    CRefPrice = BestPrice * (100 + DiscPct) / 100
                End If

                If DiscCode = "X" Then
                    If (pbsinfoset.Fields("POS").Value = True And Val(ps.Fields("CurrCost").Value & "") >= Val(ps.Fields("LastCost").Value & "")) Or pbsinfoset.Fields("CurrentCostAsBase").Value = True Then
                        CRefPrice = (Val(ps.Fields("CurrCost").Value & "") * (100 + DiscPct) / 100)
                    Else
                        CRefPrice = (Val(ps.Fields("LastCost").Value & "") * (100 + DiscPct) / 100)
                    End If

                End If

                If DiscCode = "A" Then
                    CRefPrice = (Val(ps.Fields("Price1").Value & "") * (100 - DiscPct) / 100)
                End If

                If DiscCode = "B" Then
                    CRefPrice = (Val(ps.Fields("Price2").Value & "") * (100 - DiscPct) / 100)
                End If

                If DiscCode = "C" Then
                    CRefPrice = (Val(ps.Fields("Price3").Value & "") * (100 - DiscPct) / 100)
                End If

                If DiscCode = "D" Then
                    CRefPrice = (Val(ps.Fields("Price4").Value & "") * (100 - DiscPct) / 100)
                End If

                If DiscCode = "E" Then
                    CRefPrice = (Val(ps.Fields("Price5").Value & "") * (100 - DiscPct) / 100)
                End If

                If DiscCode = "F" Then
                    CRefPrice = (Val(ps.Fields("Price6").Value & "") * (100 - DiscPct) / 100)
                End If
            End If




        End If


        ' CustomerDisc is set to the discount captured with the winning price. When no lookup gave
        ' a positive price, it is set to the empty string CustPriceDisc started with.
        CustomerDisc = CustPriceDisc

        sw.Stop()
        ' The return is 0 when no lookup found a price or the lookups were skipped, so callers
        ' must treat 0 as "no customer price".
        Return BestPrice

    End Function
End Class
