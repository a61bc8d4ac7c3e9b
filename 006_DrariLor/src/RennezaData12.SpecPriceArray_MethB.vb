' Works out the special price one customer pays for one item from DAO recordsets for the item
' (ps), the customer (custset) and settings (Infoset, pbsinfoset). SpecPriceArray_MethB asks
' getCustomerPriceArray_MethB for a price under up to four codes from the customer record, keeps
' the winning result and may round it. Besides returning the price, it sets two class members.
' CustomerDisc is read after each lookup and written back at the end, and CRefPrice is a reference
' price taken from the item's price columns.
Imports Microsoft.Office.Interop.Access.Dao

Friend Partial Class RennezaData12


    ''' <summary>
    ''' Returns 0 when no lookup gives a positive price, which includes a fixed-price item for a
    ''' customer without the override. Cprice must be text that CDbl accepts, because it is
    ''' converted before each lookup. PricingDate and FuturePricing are passed unchanged to every
    ''' lookup.
    ''' </summary>
    Private Function SpecPriceArray_MethB(PriceLvl As String, Cprice As String, Infoset As Recordset, ps As Recordset, custset As Recordset,
                                        pbsinfoset As Recordset, businfoset As Recordset, custprceset As Object, CQty As Integer, cRows As Integer, Optional PricingDate As String = "", Optional FuturePricing As Boolean = False) As Double
        '*** +++++ 25.03.2010 *********************************
        Dim OGDEBUGI As Integer = 0
        '  ************************************************
        Dim Price1 As Integer = 1
        Dim Price2 As Integer = 2
        Dim Price3 As Integer = 3
        Dim Price4 As Integer = 4
        Dim Price5 As Integer = 5
        Dim Price6 As Integer = 6
        Dim Refprice As Integer = 7
        Dim PromoPrice As Integer = 8
        Dim Costpr As Integer = 9
        Dim Calcpr As Integer = 10
        Dim ExplicitP As Integer = 11
        Dim PriceOK As Integer = 12

        '*** Price Defn. Format *								
        'CustCode <-> Cno <-> CustomerText	'1
        'PriceLvl <-> CLevel <-> Pricing Level	'16
        'Promoprice <-> SpecPrice <-> Specific Price		'8
        'Special It. <-> SpecItem 							'1
        'CS% <-> SurCharge% <-> CS Percentage <-> Surcharge 	'6
        'PriceAs								'1
        'PromoAS								'1													'1

        Dim sw1 As New System.Diagnostics.Stopwatch
        sw1.Start()


        Dim TempPromoPrice As String
        Dim CustAS As String = ""
        Dim PriceList As New ArrayList
        'MultiLvlPricing code***
        Dim curLevel As String
        Dim tmpPrice As Double = 0
        Dim CurrSpecprice As Double = 0
        Dim tmpCustomerDisc As String
        '***
        Dim BasePriceDate As Date
        BasePriceDate = Infoset.Fields("pbsdate").Value
        If IsDate(PricingDate) Then BasePriceDate = PricingDate



        tmpCustomerDisc = ""
        TempPromoPrice = ""
        ' Lookups run only for items not flagged Fixprice, unless the customer's OverRideF8 flag
        ' forces them. Both fields are read either way, because Or does not short-circuit.
        If ps.Fields("Fixprice").Value = False Or custset.Fields("OverRideF8").Value = True Then
            'MultiLvlPricing code***				
            If Trim(custset.Fields("PriceAS2").Value & "") > "" Then
                CustAS = "2"
                tmpPrice = getCustomerPriceArray_MethB(custset.Fields("PriceAs2").Value & "", custset.Fields("PriceLvl").Value & "", CDbl(Cprice), Infoset, ps, custset, pbsinfoset, businfoset, custprceset, CQty, cRows, PricingDate, FuturePricing)
                ' A later positive result overwrites this one, so the order of lookups sets
                ' priority: CustCode beats PriceAS, which beats PriceAS2. For example, if PriceAS2
                ' gives 9.00 and CustCode gives 10.00, the function returns 10.00.
                If tmpPrice > 0 Then
                    CurrSpecprice = tmpPrice

                    ' The copy keeps the discount that was current when the kept price was found,
                    ' so the value written back at the end matches that price.
                    tmpCustomerDisc = CustomerDisc
                End If
            End If
            If Trim(custset.Fields("PriceAS").Value & "") > "" Then
                CustAS = "1"

                tmpPrice = getCustomerPriceArray_MethB(custset.Fields("PriceAs").Value & "", custset.Fields("PriceLvl").Value & "", CDbl(Cprice), Infoset, ps, custset, pbsinfoset, businfoset, custprceset, CQty, cRows, PricingDate, FuturePricing)
                If tmpPrice > 0 Then
                    CurrSpecprice = tmpPrice

                    tmpCustomerDisc = CustomerDisc
                End If
            End If
            CustAS = "0"
            '***
            tmpPrice = getCustomerPriceArray_MethB(custset.Fields("CustCode").Value & "", custset.Fields("PriceLvl").Value & "", CDbl(Cprice), Infoset, ps, custset, pbsinfoset, businfoset, custprceset, CQty, cRows, PricingDate, FuturePricing)
            If tmpPrice > 0 Then
                CurrSpecprice = tmpPrice

                tmpCustomerDisc = CustomerDisc

            End If

            '25.03.2010
            '*** *******************************************************************
            If Trim(custset.Fields("PromoAS").Value & "") > "" Then
                CustAS = "0"
                tmpPrice = getCustomerPriceArray_MethB(custset.Fields("PromoAS").Value & "", custset.Fields("PriceLvl").Value & "", CDbl(Cprice), Infoset, ps, custset, pbsinfoset, businfoset, custprceset, CQty, cRows, PricingDate, FuturePricing)
                ' A promotion result wins only when it is cheaper or when nothing has been kept so
                ' far. With 12.50 kept, a promo result of 11.00 replaces it and 13.00 does not.
                ' Any positive promo result is taken while the kept price is still 0.
                If tmpPrice > 0 And (tmpPrice < CurrSpecprice Or CurrSpecprice = 0) Then
                    CurrSpecprice = tmpPrice

                    tmpCustomerDisc = CustomerDisc
                End If
            End If
        End If

        'MultiLvlPricing code
        curLevel = Mid(custset.Fields("PriceLVL").Value & "", 1, 1)

        ' The result goes through Rounding with a 0.01 step whenever decimal pricing is off,
        ' including when it is 0.
        If pbsinfoset.Fields("PriceDecimal").Value = False Then
            CurrSpecprice = Rounding(CurrSpecprice, 0.01)
        End If

        ' The comparison is on text, so any level letter sorting after "F", such as "G", also sets
        ' a reference price. When this test fails, CRefPrice keeps whatever value it held before
        ' the call. Val turns empty or non-numeric columns into 0.
        If (Infoset.Fields("PrntRetail").Value = True Or curLevel > "F") And
            FuturePricing = False Then '05.04.2012
            CRefPrice = Val(ps.Fields("Price1").Value & "")
            ' Customers whose level starts with "A" keep Price1 as their reference even when the
            ' RefpriceB setting is on.
            If pbsinfoset.Fields("RefpriceB").Value = True And Not (Left(custset.Fields("PriceLvl").Value & "", 1) = "A") Then
                CRefPrice = Val(ps.Fields("Price2").Value & "")
            End If
        End If
        If TempPromoPrice > "" Then
            If Val(TempPromoPrice) > 0 Then
                CRefPrice = Val(TempPromoPrice)
            Else
                Dim mValue As Object
                Dim mPercent As Object = Mid(TempPromoPrice, 1, 1)
                mValue = Val(Mid(TempPromoPrice, 2, 6))
                If mPercent = "P" Then
                    CRefPrice = CurrSpecprice * (100 + mValue) / 100
                End If
                If mPercent = "X" Then
                    If (pbsinfoset.Fields("POS").Value = True And (Val(ps.Fields("CurrCost").Value & "") >= Val(ps.Fields("LastCost").Value & ""))) _
                        Or pbsinfoset.Fields("CurrentCostAsBase").Value = True Then
                        CRefPrice = Val(ps.Fields("CurrCost").Value & "") * (100 + mValue) / 100
                    Else
                        CRefPrice = Val(ps.Fields("LastCost").Value & "") * (100 + mValue) / 100
                    End If

                End If
                If mPercent = "A" Then
                    CRefPrice = Val(ps.Fields("Price1").Value & "") * (100 - mValue) / 100
                End If
                If mPercent = "B" Then
                    CRefPrice = Val(ps.Fields("Price2").Value & "") * (100 - mValue) / 100
                End If
                If mPercent = "C" Then
                    CRefPrice = Val(ps.Fields("Price3").Value & "") * (100 - mValue) / 100
                End If
                If mPercent = "D" Then
                    CRefPrice = Val(ps.Fields("Price4").Value & "") * (100 - mValue) / 100
                End If
                If mPercent = "E" Then
                    CRefPrice = Val(ps.Fields("Price5").Value & "") * (100 - mValue) / 100
                End If
                If mPercent = "F" Then
                    CRefPrice = Val(ps.Fields("Price6").Value & "") * (100 - mValue) / 100
                End If
            End If
        End If
        ' CustomerDisc is written back only here, replacing whatever the last lookup left in it.
        ' If no lookup returned a positive price, it is reset to empty.
        CustomerDisc = tmpCustomerDisc
        sw1.Stop()
        SpecPriceArray_MethB = CurrSpecprice

    End Function

End Class
