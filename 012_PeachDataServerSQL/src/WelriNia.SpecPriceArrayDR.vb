' Picks one item's best unit price for a customer and turns the class's QtyPriceList into the
' comma-separated QtyPriceLevels string. Prices come from getCustomerPriceArrayDR, asked in turn
' for the customer's PriceAS2, its PriceAS, its own CustCode and any PromoAS code. Before each
' lookup QtyPriceStatus is set to "2", "1" or "0", the same tags the list cleanup later compares
' entries on. After each lookup the level is read back from CustomerDisc. The chosen level decides
' whether a reference price is written to CRefPrice, and is left in CustomerDisc at the end.
Imports System.Data.SqlClient
Partial Public Class WelriNia


    ''' <summary>
    ''' Returns the best price found. It is 0 when no lookup gives a positive price, or when the
    ''' item has Fixprice set and the customer's OverRideF8 is false. Every table is read at row 0
    ''' only, so dtInfo, dtCustomer and dtPBSInfo must each hold a row.
    ''' </summary>
    Private Function SpecPriceArrayDR(ByVal PriceLvl As String, ByVal Cprice As Double, ByVal dtInfo As DataTable, ByVal dr As DataRowView, ByVal dtCustomer As DataTable, ByVal dtPBSInfo As DataTable, ByVal dtBUSInfo As DataTable, ByVal dvCustPrce As DataView, ByVal CQty As Integer, ByVal cRows As Integer, Optional ByVal PricingDate As String = "", Optional ByVal FuturePricing As Boolean = False) As Double
        Const cCust = 0
        Const cPricelist = 1
        Const cStatus = 2
        Const cFilterPrice = 3
        Const cQtyPriceLevels = 4
        Const cQtyPriceList = 5
        Const cQtyPriceStatus = 6
        Const cItemPrice = 7
        Const cCustomerDisc = 8
        Const cSampleP = 9
        Const cAltPrice = 10
        Const cBestPrice = 11
        Dim StopwatchT As Stopwatch = New Stopwatch()
        StopwatchT.Start()
        Dim mCustLvlDisc As String
        Dim mTestPrice As Double = 0
        Dim mBestPrice As Double = 0
        Dim PriceDate As Date = dtInfo.Rows(0).Item("pbsdate")
        If IsDate(PricingDate) Then PriceDate = CDate(PricingDate)

        Dim mBestPriceLvl As String = ""
        Dim mBestCustDisc As String = ""

        ' Lookups run in a fixed order. Apart from the promotion, a later positive result replaces
        ' an earlier one without being compared with it, so the customer's own code outranks
        ' PriceAS, and PriceAS outranks PriceAS2.
        If dr("Fixprice") = False Or dtCustomer.Rows(0).Item("OverRideF8") = True Then
            If Trim(dtCustomer.Rows(0).Item("PriceAS2") & "") > "" Then
                Me.QtyPriceStatus = "2"
                mTestPrice = getCustomerPriceArrayDR(dtCustomer.Rows(0).Item("PriceAs2") & "", dtCustomer.Rows(0).Item("PriceLvl") & "", Cprice, dtInfo, dr, dtCustomer, dtPBSInfo, dtBUSInfo, dvCustPrce, CQty, cRows, PricingDate, FuturePricing)
                If mTestPrice > 0 Then
                    mBestPrice = mTestPrice
                    mBestPriceLvl = Me.CustomerDisc
                End If
            End If
            ' PriceAS is skipped when it names the customer itself, because the own-code lookup
            ' below already covers that code.
            If Trim(dtCustomer.Rows(0).Item("PriceAS") & "") > "" And Not (Trim(dtCustomer.Rows(0).Item("PriceAS") & "") = Trim(dtCustomer.Rows(0).Item("CustCode") & "")) Then
                Me.QtyPriceStatus = "1"
                mTestPrice = getCustomerPriceArrayDR(dtCustomer.Rows(0).Item("PriceAs") & "", dtCustomer.Rows(0).Item("PriceLvl") & "", Cprice, dtInfo, dr, dtCustomer, dtPBSInfo, dtBUSInfo, dvCustPrce, CQty, cRows, PricingDate, FuturePricing)
                If mTestPrice > 0 Then
                    mBestPrice = mTestPrice
                    mBestPriceLvl = Me.CustomerDisc
                End If
            End If
            ' The customer's own code is always looked up once the fixed-price test passes.
            Me.QtyPriceStatus = "0"
            mTestPrice = getCustomerPriceArrayDR(dtCustomer.Rows(0).Item("CustCode") & "", dtCustomer.Rows(0).Item("PriceLvl") & "", Cprice, dtInfo, dr, dtCustomer, dtPBSInfo, dtBUSInfo, dvCustPrce, CQty, cRows, PricingDate, FuturePricing)
            If mTestPrice > 0 Then
                mBestPrice = mTestPrice
                mBestPriceLvl = Me.CustomerDisc
            End If
            If Trim(dtCustomer.Rows(0).Item("PromoAS") & "") > "" Then
                Me.QtyPriceStatus = "0"
                mTestPrice = getCustomerPriceArrayDR(dtCustomer.Rows(0).Item("PromoAS") & "", dtCustomer.Rows(0).Item("PriceLvl") & "", Cprice, dtInfo, dr, dtCustomer, dtPBSInfo, dtBUSInfo, dvCustPrce, CQty, cRows, PricingDate, FuturePricing)
                ' A promotion wins only if it is cheaper than the current best or nothing positive
                ' was found yet. For example, with a best of 12.50, a promo of 11.00 gives 11.00,
                ' while a promo of 13.00 leaves 12.50.
                If mTestPrice > 0 And (mTestPrice < mBestPrice Or mBestPrice = 0) Then
                    mBestPrice = mTestPrice
                    mBestPriceLvl = Me.CustomerDisc
                End If
            End If
        End If

        ' added 9-9-2010 for sql server only

        If Me.QtyPriceList.Count > 0 Then
            ' x ends as the quantity of the last status "0" entry in list order. It is -1 when
            ' there is none, and then the pass below marks nothing.
            Dim x As Single = -1
            For Each mRpt As qpList In Me.QtyPriceList
                If mRpt.status = "0" Then
                    x = mRpt.qty
                End If
            Next
            For Each mRpt As qpList In Me.QtyPriceList
                ' Status is compared as a string, so "1" and "2" pass. Alternate-source breaks at
                ' or below the customer's own last break are dropped by marking them "X".
                If mRpt.status >= "1" Then
                    If mRpt.qty <= x Then
                        mRpt.status = "X"
                    End If
                End If
            Next

            ' now eliminate any quantities that are 100% the same
            Dim yy As Double = 0
            ' Walks the surviving entries in list order and keeps only those cheaper than the last
            ' kept price. For example, prices 10, 9, 9.5, 8 keep 10, 9 and 8 and mark 9.5 "X".
            For Each mRpt As qpList In Me.QtyPriceList
                If mRpt.status <> "X" Then
                    If yy > 0 And mRpt.price >= yy Then
                        mRpt.status = "X"
                    Else
                        yy = mRpt.price
                    End If
                End If
            Next
            ' A first entry that is an own-code break at quantity 0, with x also 0, means no real
            ' quantity breaks exist, so no levels are published.
            If Me.QtyPriceList(0).qty = 0 And Me.QtyPriceList(0).status = "0" And x = 0 Then
                QtyPriceLevels = ""
            Else
                ' When the first break starts above one unit and at most one unit is ordered, a
                ' 1-unit break at the best price is put in front.
                If Me.QtyPriceList(0).qty > 1 And CQty <= 1 And mBestPrice > 0 Then
                    Me.QtyPriceList.Insert(0, New qpList(1, mBestPrice, "0"))
                End If

                QtyPriceLevels = ""
                ' Writes each entry not marked "X" as qty:price with three decimals. For example,
                ' [(0,10,"0"),(5,9,"0"),(3,9.5,"1"),(10,8,"1")] gives x=5, marks (3,9.5) "X" and
                ' yields "0:10.000,5:9.000,10:8.000".
                For Each mRpt As qpList In Me.QtyPriceList
                    If QtyPriceLevels > "" And mRpt.status <> "X" Then
                        QtyPriceLevels &= ","
                    End If
                    If mRpt.status <> "X" Then
                        QtyPriceLevels &= Trim(Str(mRpt.qty)) & ":" & Format(mRpt.price, "f3")
                    End If
                Next
            End If
            ' A lone entry at quantity 0 is only the base price, so it is cleared as well. An
            ' empty string splits to one part with value 0 and stays empty.
            If QtyPriceLevels.Split(",").Length() = 1 Then
                If Val(QtyPriceLevels.Split(":")(0)) = 0 Then QtyPriceLevels = ""
            End If
        End If

        ' ended 9-9-2010


        mCustLvlDisc = UCase(Mid(mBestPriceLvl, 1, 1))

        ' Unless PriceDecimal is set, the returned price goes through Rounding with a 0.01 step.
        If dtPBSInfo.Rows(0).Item("PriceDecimal") = False Then
            mBestPrice = Rounding(mBestPrice, 0.01)
        End If

        ' get the alternate price
        If dtInfo.Rows(0).Item("PrntRetail") = True Or mCustLvlDisc > "F" Then
            ' A reference price is set when the info row asks to print retail or when the chosen
            ' level's upper-cased first letter sorts after "F". It defaults to Price1.
            Me.CRefPrice = Val(dr.Item("Price1") & "")
            ' Price2 is used instead when RefpriceB is set, unless the customer's PriceLvl starts
            ' with "A".
            If dtPBSInfo.Rows(0).Item("RefpriceB") = True And Not (Left(dtCustomer.Rows(0).Item("PriceLvl") & "", 1) = "A") Then
                Me.CRefPrice = Val(dr.Item("Price2") & "")
            End If
        Else
        End If
        If mBestCustDisc > "" Then
            If Val(mBestCustDisc) > 0 Then
                Me.CRefPrice = Val(mBestCustDisc)
            Else
                Dim mCustLvlDisc1 = Mid(mBestCustDisc, 1, 1)
                Dim cAmount = Val(Mid(mBestCustDisc, 2, 6))
                If mCustLvlDisc1 = "P" Then
                    Me.CRefPrice = ((mBestPrice * (100 + cAmount)) / 100)
                End If
                If mCustLvlDisc1 = "X" Then
                    If (dtPBSInfo.Rows(0).Item("POS") = True And Val(dr.Item("CurrCost") & "") >= Val(dr.Item("LastCost") & "")) Or dtPBSInfo.Rows(0).Item("CurrentCostAsBase") = True Then
                        Me.CRefPrice = ((Val(dr.Item("CurrCost") & "") * (100 + cAmount)) / 100)
                    Else
                        Me.CRefPrice = ((Val(dr.Item("LastCost") & "") * (100 + cAmount)) / 100)
                    End If
                End If

                If mCustLvlDisc1 = "A" Then
                    Me.CRefPrice = ((Val(dr.Item("Price1") & "") * (100 - cAmount)) / 100)
                End If
                If mCustLvlDisc1 = "B" Then
                    Me.CRefPrice = ((Val(dr.Item("Price2") & "") * (100 - cAmount)) / 100)
                End If
                If mCustLvlDisc1 = "C" Then
                    Me.CRefPrice = ((Val(dr.Item("Price3") & "") * (100 - cAmount)) / 100)
                End If
                If mCustLvlDisc1 = "D" Then
                    Me.CRefPrice = ((Val(dr.Item("Price4") & "") * (100 - cAmount)) / 100)
                End If
                If mCustLvlDisc1 = "E" Then
                    Me.CRefPrice = ((Val(dr.Item("Price5") & "") * (100 - cAmount)) / 100)
                End If
                If mCustLvlDisc1 = "F" Then
                    Me.CRefPrice = ((Val(dr.Item("Price6") & "") * (100 - cAmount)) / 100)
                End If
            End If
        End If

        ' Leaves CustomerDisc holding the level captured with the winning price. It is empty when
        ' no lookup gave a positive price.
        Me.CustomerDisc = mBestPriceLvl

        StopwatchT.Stop()
        Return mBestPrice
    End Function
End Class
