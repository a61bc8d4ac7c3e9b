' Works out one customer's price for one part by scanning a two-dimensional array of customer
' pricing rules, indexed as (column, row), against fields of the part recordset ps. Each row is
' first filtered by its date columns and customer code. It is then tested in turn as a brand rule,
' a group rule, a fixed group price and a part rule, and the last test that matches sets the
' discount code, percentage and base price. The code's first character picks a price level (A to
' F, with optional future prices) or a cost-plus basis (X, V, L, M), and the percentage is applied
' as a discount or a markup. The settings recordsets Infoset and pbsinfoset decide how the group
' key, the cost base and GST inclusion are chosen.
Imports System.Data.SqlClient
Imports System.Web.HttpContext
Imports System.Xml.Serialization
Imports System.Math
Partial Friend Class RennezaData12
#Region "Customer"

    ''' <summary>
    ''' Returns 0 when no row applies. custprceset must hold columns 0 to 12 and at least cRows
    ''' rows. Custx, CP and CC carry across rows, but every path that sets FoundPriceBreak also sets
    ''' Custx and CP, so a row's result never depends on earlier rows.
    ''' </summary>
    Private Function getCustomerPriceArray_MethB(ByVal CustomerCode As String, ByVal PriceLvl As String, _
                                          ByVal Cprice As Double, _
                                      ByVal Infoset As Microsoft.Office.Interop.Access.Dao.Recordset, _
                                      ByVal ps As Microsoft.Office.Interop.Access.Dao.Recordset, _
                                      ByVal custset As Microsoft.Office.Interop.Access.Dao.Recordset, _
                                      ByVal pbsinfoset As Microsoft.Office.Interop.Access.Dao.Recordset, _
                                      ByVal businfoset As Microsoft.Office.Interop.Access.Dao.Recordset, _
                                      ByVal custprceset As Object, _
                                      ByVal CQty As Integer, ByVal cRows As Integer, _
                                      Optional ByVal PricingDate As String = "", Optional ByVal FuturePricing As Boolean = False) As Double
        Dim Custx, PC_CTname, SplitOn, SGrp, brnd, CC, Pac As String
        Dim CustNo As Integer = 0
        Dim BCol As Integer = 1
        Dim PrCol As Integer = 2
        ' These are column indices into custprceset: BCol is matched against SplitOn, PrCol
        ' against the subgroup, DiscCol holds the discount code, MCol a fixed price, PCol a part
        ' code, FCol a part fixed price, and CCCol a value copied into CC. UntilCol and SCol are
        ' the date limits, CustNo and CustNo2 the two customer codes, and DCol a brand.
        Dim DiscCol, MCol, PCol, FCol, SCCol, CCCol, UntilCol, SCol, CustNo2, DCol As Integer
        DiscCol = 3 : MCol = 4 : PCol = 5 : FCol = 6 : SCCol = 7
        CCCol = 8 : UntilCol = 9 : SCol = 10 : CustNo2 = 11 : DCol = 12
        Dim CP3 As Double = 0
        Dim CDis As Double : CDis = 0
        Dim CQRowNO As Integer
        Dim CP2, Pric, CurrentCost, PGx As Double
        Dim CurDate, SDate, FDate As Date
        Dim BQty, FoundPriceBreak As Boolean
        Dim CP As Double = 0

        PC_CTname = "" : CC = ""
        ' Custx starts as the first character of the customer's own price level. Any row that sets
        ' FoundPriceBreak overwrites it, so this starting value never reaches the level lookup
        ' below.
        Custx = Mid(custset.Fields("PriceLVL").Value & "", 1, 1)
        ' SplitOn is the part key that BCol must equal. It is the part's price level when
        ' Infoset.PriceLvl is set, otherwise its preferred supplier when pricing by supplier,
        ' otherwise its group code.
        If Infoset.Fields("PriceLvl").Value = True Then
            SplitOn = Trim(ps.Fields("PriceLvl").Value & "")
        Else
            If pbsinfoset.Fields("PriceBySupplier").Value = True Then
                SplitOn = Trim(ps.Fields("PrefSupp").Value & "")
            Else
                SplitOn = Trim(ps.Fields("GrpCode").Value & "")
            End If
        End If
        SGrp = Trim(ps.Fields("SubGroup").Value & "")

        brnd = Trim(ps.Fields("Brand").Value & "") : CP2 = 0
        BQty = False

        ' Rows are dated against pbsdate unless PricingDate parses as a date.
        CurDate = CType(Infoset.Fields("pbsdate").Value, DateTime)
        If IsDate(PricingDate) = True Then CurDate = PricingDate

        Pac = Trim(ps.Fields("Part").Value & "")
        ' Pric is the part's Price1 and is the starting price for every discount-code rule; a code
        ' whose first character is not A to F keeps it.
        Pric = Val(ps.Fields("Price1").Value & "")
        CurrentCost = Val(ps.Fields("CurrCost").Value & "")
        FoundPriceBreak = False : CDis = 0

        ' Rows are scanned in order and a later matching row replaces an earlier price. A
        ' customer with no matching rows, or cRows of zero, gets 0.
        For CQRowNO = 0 To cRows - 1
            FoundPriceBreak = False : BQty = False
            CP2 = 0
            PC_CTname = ""
            ' BQty marks the row as out of range and is reset for each row. A row is skipped when
            ' its SCol date is earlier than CurDate, or its UntilCol date is later than CurDate,
            ' counted in whole days. A blank or non-date cell sets no limit.
            If IsDate(custprceset(SCol, CQRowNO) & "") Then   'test priceafterdate
                SDate = CType(custprceset(SCol, CQRowNO), DateTime)
                If DateDiff("d", CurDate, SDate) < 0 Then BQty = True
            End If
            If IsDate(custprceset(UntilCol, CQRowNO) & "") Then   'test priceuntildate
                FDate = CType(custprceset(UntilCol, CQRowNO), DateTime)
                If DateDiff("d", CurDate, FDate) > 0 Then BQty = True
            End If

            ' Either customer code column may match; the comparison is exact after trimming, so
            ' case and inner spaces count.
            If BQty = False And (Trim(custprceset(CustNo, CQRowNO) & "") = CustomerCode Or Trim(custprceset(CustNo2, CQRowNO) & "") = CustomerCode) Then    'test customer code

                ' Brand rule: DCol must equal the part's brand, and the row needs either a
                ' discount code or a positive fixed price. Blank or "*" in BCol and PrCol act as
                ' wildcards.
                If Trim(custprceset(DCol, CQRowNO) & "") > "" _
                    And (Trim(custprceset(DiscCol, CQRowNO) & "") > "" Or Val(custprceset(MCol, CQRowNO) & "") > 0) _
                    And Trim(custprceset(DCol, CQRowNO) & "") = Trim(brnd) Then    'test brand code

                    If (Trim(custprceset(BCol, CQRowNO) & "") = "" Or Trim(custprceset(BCol, CQRowNO) & "") = "*" Or Trim(custprceset(BCol, CQRowNO) & "") = Trim(SplitOn)) _
                        And (Trim(custprceset(PrCol, CQRowNO) & "") = "" Or Trim(custprceset(PrCol, CQRowNO) & "") = "*" Or Trim(custprceset(PrCol, CQRowNO) & "") = Trim(SGrp)) Then

                        If Trim(custprceset(DiscCol, CQRowNO) & "") > "" Then
                            FoundPriceBreak = True
                            CP2 = Pric
                            ' In the discount code, the first character is the level or basis
                            ' letter and up to six following characters are the percentage, e.g.
                            ' "B10" gives Custx "B" and CP 10. If the first character is a digit 1
                            ' to 9, the whole code is the percentage: "15" gives CP 15 with Custx
                            ' "1", which matches no letter, so the base stays Price1.
                            Custx = Mid(custprceset(DiscCol, CQRowNO) & "", 1, 1)
                            CP = Val(Mid(custprceset(DiscCol, CQRowNO) & "", 2, 6))
                            If Val(Mid(custprceset(DiscCol, CQRowNO) & "", 1, 1)) > 0 Then
                                CP = Val(Mid(custprceset(DiscCol, CQRowNO) & "", 1, 6))
                            End If
                            CC = Trim(custprceset(CCCol, CQRowNO) & "")
                        End If
                        ' A positive fixed price in MCol overrides a discount code in the same
                        ' row. Custx "" and CP 0 make CP3 equal that fixed price.
                        If Val(custprceset(MCol, CQRowNO) & "") > 0 Then
                            FoundPriceBreak = True
                            CP2 = Val(custprceset(MCol, CQRowNO) & "")
                            Custx = ""
                            CP = 0
                            CC = Trim(custprceset(CCCol, CQRowNO) & "")
                        End If
                    End If
                End If

                ' Group rule: BCol must be non-blank and equal SplitOn or "*". Unlike the brand
                ' rule, PrCol accepts only a blank or the exact subgroup, not "*". It runs even
                ' when the brand rule matched and replaces that result.
                If Trim(custprceset(BCol, CQRowNO) & "") > "" And Trim(custprceset(DiscCol, CQRowNO) & "") > "" _
                    And (Trim(custprceset(BCol, CQRowNO) & "") = Trim(SplitOn) Or Trim(custprceset(BCol, CQRowNO) & "") = "*") Then
                    If Trim(custprceset(PrCol, CQRowNO) & "") = "" Or Trim(custprceset(PrCol, CQRowNO) & "") = Trim(SGrp) Then
                        FoundPriceBreak = True
                        CP2 = Pric
                        Custx = Mid(custprceset(DiscCol, CQRowNO) & "", 1, 1)
                        CP = Val(Mid(custprceset(DiscCol, CQRowNO) & "", 2, 6))
                        If Val(Mid(custprceset(DiscCol, CQRowNO) & "", 1, 1)) > 0 Then
                            CP = Val(Mid(custprceset(DiscCol, CQRowNO) & "", 1, 6))
                        End If
                        CC = Trim(custprceset(CCCol, CQRowNO) & "")
                    End If
                End If

                'Fixed Price
                '===========
                If Trim(custprceset(BCol, CQRowNO) & "") > "" And Val(custprceset(MCol, CQRowNO) & "") > 0 _
                    And (Trim(custprceset(BCol, CQRowNO) & "") = Trim(SplitOn) Or Trim(custprceset(BCol, CQRowNO) & "") = "*") Then
                    ' Fixed group price: same match as the group rule, but MCol is taken as the
                    ' price.
                    If Trim(custprceset(PrCol, CQRowNO) & "") = "" Or Trim(custprceset(PrCol, CQRowNO) & "") = SGrp Then
                        FoundPriceBreak = True
                        CP2 = Val(custprceset(MCol, CQRowNO) & "")
                        Custx = "" : CP = 0
                        CC = Trim(custprceset(CCCol, CQRowNO) & "")
                    End If
                End If

                'Part Price
                '==========
                If Trim(custprceset(PCol, CQRowNO) & "") > "" And Trim(custprceset(PCol, CQRowNO) & "") = Pac Then
                    ' The part rule is tested last, so it wins within a row. A discount code
                    ' applies as above, and a positive FCol price overrides it. CC is copied
                    ' whenever the part matches, even if neither column gives a price.
                    If Trim(custprceset(DiscCol, CQRowNO) & "") > "" Then
                        FoundPriceBreak = True
                        CP2 = Pric
                        Custx = Mid(custprceset(DiscCol, CQRowNO) & "", 1, 1)
                        CP = Val(Mid(custprceset(DiscCol, CQRowNO) & "", 2, 6))
                        If Val(Mid(custprceset(DiscCol, CQRowNO) & "", 1, 1)) > 0 Then
                            CP = Val(Mid(custprceset(DiscCol, CQRowNO) & "", 1, 6))
                        End If
                    End If
                    If Val(custprceset(FCol, CQRowNO) & "") > 0 Then
                        FoundPriceBreak = True
                        CP2 = Val(custprceset(FCol, CQRowNO) & "")
                        Custx = ""
                        CP = 0
                    End If
                    CC = Trim(custprceset(CCCol, CQRowNO) & "")
                End If

                If FoundPriceBreak = True Then

                    ' Level letters A to F replace the base with Price1 to Price6; any other code
                    ' keeps CP2 as the rule set it.
                    If Custx = "A" Then
                        CP2 = Val(ps.Fields("Price1").Value & "")
                    End If
                    If Custx = "B" Then
                        CP2 = Val(ps.Fields("Price2").Value & "")
                    End If

                    If Custx = "C" Then
                        CP2 = Val(ps.Fields("Price3").Value & "")
                    End If

                    If Custx = "D" Then
                        CP2 = Val(ps.Fields("Price4").Value & "")
                    End If

                    If Custx = "E" Then
                        CP2 = Val(ps.Fields("Price5").Value & "")
                    End If
                    If Custx = "F" Then
                        CP2 = Val(ps.Fields("Price6").Value & "")
                    End If
                    ' Future prices apply only when FuturePricing is set, PricingDate is not
                    ' blank, and FutStartDT is a date in the same month and year as PricingDate
                    ' and not after it. In that case a positive Future1 to Future6 replaces the
                    ' level price, and for X a positive FutCost replaces the current cost.
                    If FuturePricing = True And (PricingDate > "") Then
                        If IsDBNull(ps.Fields("FutStartDT").Value) = False Then
                            If IsDate(ps.Fields("FutStartDT").Value) = True Then
                                Dim PricingDateX As Date
                                PricingDateX = PricingDate
                                If (PricingDateX >= ps.Fields("FutStartDT").Value) _
                                        And Month(PricingDateX) = Month(ps.Fields("FutStartDT").Value) _
                                        And Year(PricingDateX) = Year(ps.Fields("FutStartDT").Value) Then
                                    If Custx = "A" And Val(ps.Fields("Future1").Value & "") > 0 Then CP2 = Val(ps.Fields("Future1").Value & "")
                                    If Custx = "B" And Val(ps.Fields("Future2").Value & "") > 0 Then CP2 = Val(ps.Fields("Future2").Value & "")
                                    If Custx = "C" And Val(ps.Fields("Future3").Value & "") > 0 Then CP2 = Val(ps.Fields("Future3").Value & "")
                                    If Custx = "D" And Val(ps.Fields("Future4").Value & "") > 0 Then CP2 = Val(ps.Fields("Future4").Value & "")
                                    If Custx = "E" And Val(ps.Fields("Future5").Value & "") > 0 Then CP2 = Val(ps.Fields("Future5").Value & "")
                                    If Custx = "F" And Val(ps.Fields("Future6").Value & "") > 0 Then CP2 = Val(ps.Fields("Future6").Value & "")
                                    If Custx = "X" And Val(ps.Fields("FutCost").Value & "") > 0 Then CurrentCost = Val(ps.Fields("FutCost").Value & "")
                                End If
                            End If
                        End If
                    End If
                    ' Discount step, e.g. CP2 100 with CP 10 gives 90. The cost codes below
                    ' overwrite this with a markup instead.
                    CP3 = CP2 * (100 - CP) / 100

                    If Custx = "X" Then 'Base Cost + X
                        ' X marks up CurrentCost, or LastCost when that is higher, unless
                        ' CurrentCostAsBase forces the current cost. For example, current 10, last
                        ' 12 and CP 20 give 14.4.
                        If CurrentCost >= Val(ps.Fields("LastCost").Value & "") Or pbsinfoset.Fields("CurrentCostAsBase").Value = True Then
                            CP3 = CurrentCost * (100 + CP) / 100
                        Else
                            CP3 = Val(ps.Fields("LastCost").Value & "") * (100 + CP) / 100
                        End If
                        ' With BaseCost set, the markup is always on CurrentCost and is capped at
                        ' Price4, which is also used when the markup comes out 0. For example,
                        ' cost 10 with CP 50 gives 15, and a Price4 of 14 lowers it to 14.
                        If Infoset.Fields("BaseCost").Value = True Then
                            CP3 = CurrentCost * (100 + CP) / 100
                            If Val(ps.Fields("Price4").Value & "") < CP3 Or CP3 = 0 Then
                                CP3 = Val(ps.Fields("Price4").Value & "")
                            End If
                        End If
                        PC_CTname = ""
                    End If
                    ' V marks up AveCost and L or M mark up LastCost, each by CP percent.
                    If Custx = "V" Then  'average+x
                        CP3 = Val(ps.Fields("AveCost").Value & "") * (100 + CP) / 100
                        PC_CTname = ""
                    End If
                    If Custx = "L" Or Custx = "M" Then  'last cost+x
                        CP3 = Val(ps.Fields("LastCost").Value & "") * (100 + CP) / 100
                        PC_CTname = ""
                    End If

                    ' When prices include GST, only cost-based results are multiplied by (100 +
                    ' rate)/100 using TaxPC, e.g. 12 at 15 gives 13.8. Level and fixed prices are
                    ' left as they are, and customers whose GSTExempt converts to True get no tax
                    ' added.
                    If pbsinfoset.Fields("GSTIncPrice").Value = True Then
                        If CBool(Trim(UCase(custset.Fields("GSTExempt").Value))) Then
                        Else
                            If Custx = "X" Or Custx = "V" Or Custx = "L" Or Custx = "M" Then  '+GST incl
                                PGx = TaxPC(ps.Fields("TaxCode").Value & "", pbsinfoset)
                                CP3 *= (100 + PGx) / 100
                            End If
                        End If
                    End If
                End If
            End If
        Next
        ' CP3 holds the result of the last row that found a rule; a later customer row with no
        ' matching rule leaves it unchanged.
        Return CP3
    End Function


#End Region
End Class
