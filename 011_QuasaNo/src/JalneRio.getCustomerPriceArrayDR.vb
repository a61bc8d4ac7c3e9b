' Works out one product's special price for one customer by scanning customer price rule rows, and
' returns the price from the last row that suits the ordered quantity. Each row is first checked
' against its date window and the customer's code. It is then matched by brand, by group with
' subgroup and brand, and by part, and a later match in the same row replaces an earlier one. The
' winning match gives either a fixed price or a price level with a percentage, which becomes a
' price through the product row's level, future or cost columns, with tax added for cost-based
' levels. Along the way it writes class-level state (the quantity break list, base price, customer
' level, discount and clearing flags) that callers read after the call.
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Data
Imports System.Data.SqlClient
Imports System
Imports System.Environment
Imports System.Web.HttpContext
Imports System.Xml.XPath
Imports System.Text.RegularExpressions
Imports System.Security.Cryptography
Imports System.Diagnostics
Imports System.Web.UI.WebControls
Imports Microsoft.Reporting.WebForms
Imports QuasaNo.JalneRio.AvgConsump
Imports System.Math
Imports GemBox.Spreadsheet

Partial Public Class JalneRio
    ''' <summary>
    ''' Reads rows 0 to cRows - 1 of dvCustPrce by column position, using the indexes declared
    ''' below, so the view's column order must match them and its row order decides which rule wins.
    ''' Only row 0 of dtInfo, dtCustomer and dtPBSInfo is read. Returns 0 when no row yields a
    ''' positive price for the quantity.
    ''' </summary>
    Private Function getCustomerPriceArrayDR(ByVal CustomerCode As String, ByVal PriceLvl As String, ByVal Cprice As Double, ByVal dtInfo As DataTable, ByVal dr As DataRowView, ByVal dtCustomer As DataTable, ByVal dtPBSInfo As DataTable, ByVal dtBUSInfo As DataTable, ByVal dvCustPrce As DataView, ByVal CQty As Integer, ByVal cRows As Integer, Optional ByVal PricingDate As String = "", Optional ByVal FuturePricing As Boolean = False) As Double
        Dim sw As New Stopwatch
        sw.Start()

        Dim cvtPriceLvl, cBrand, GrpStatus, SubGroupStatus, CustDisc As String
        Dim cpart As String
        Dim CValue As Double
        Dim CFutr As Double
        Dim GenPrice, CostAtPrice, CurrentCustPrice As Double
        Dim PriceFound As Boolean
        Dim ReturnPrice As Double = 0
        CurrentCustPrice = 0

        'Customer code - 1
        Dim CustomerCodeColumn As Integer = 0
        'Customer group - 2
        Dim CustGroup As Integer = 1
        'Customer subgroup - 3
        Dim CustSubGroup As Integer = 2
        'Customer price level and discount - 4
        Dim CustomerPvLColumn As Integer = 3
        'Customer price - 5
        Dim CustomerPrice As Integer = 4
        'Customer part - 6
        Dim CustomerPart As Integer = 5
        'Customer part price - 7
        Dim CustomerValue As Integer = 6
        'Customer qty price - 8
        Dim CustQtyPrice As Integer = 7
        'Customer status - 9
        Dim CustStatus As Integer = 8
        'StartDT - 10
        Dim StartDT As Integer = 9
        'Customer end date - 11
        Dim CustomerFuture As Integer = 10
        'LongCustomerCode - 12
        Dim LongCustomerCode As Integer = 11
        'Customer brand - 13
        Dim CustBrand As Integer = 12


        'Check data to determine if a customer special price exists
        Dim CustLongCode As Boolean
        Dim PBSDate As DateTime
        Dim FutStartDate As DateTime
        Dim GroupCode As String
        Dim ChkDate As DateTime
        CustDisc = ""
        GrpStatus = ""
        cvtPriceLvl = Mid(dtCustomer.Rows(0)("PriceLVL") & "", 1, 1)

        ' Rule group codes are compared against one of three product fields: its price level when
        ' dtInfo enables that, otherwise its preferred supplier when pricing by supplier,
        ' otherwise its group code; appending "" turns DBNull into an empty string.
        If dtInfo.Rows(0)("PriceLvl") = True Then
            GroupCode = Trim(dr("PriceLvl") & "")
        ElseIf dtPBSInfo.Rows(0)("PriceBySupplier") = True Then
            GroupCode = Trim(dr("PrefSupp") & "")
        Else
            GroupCode = Trim(dr("GrpCode") & "")
        End If

        SubGroupStatus = Trim(dr("SubGroup") & "")
        cBrand = Trim(dr("Brand") & "")
        GenPrice = 0
        CustLongCode = False
        ' Every rule's start and end date is measured against this date, which PricingDate
        ' replaces when it parses as a date.
        PBSDate = dtInfo.Rows(0)("pbsdate")
        If IsDate(PricingDate) Then
            PBSDate = PricingDate
        End If
        cpart = Trim(dr("Part") & "")
        ' Price1 stands in as GenPrice whenever a rule supplies a level that is not one of the
        ' letters A to F, for example a numeric level.
        CValue = Val(dr("Price1") & "")
        ' Current cost is the base for level X; future pricing can replace it with FutCost.
        CostAtPrice = Val(dr("CurrCost") & "")
        PriceFound = False
        ReturnPrice = 0


        'loop through 
        For i = 0 To cRows - 1
            ' Per-row reset so that a row matching nothing cannot price from the previous row's
            ' GenPrice; cvtPriceLvl and CFutr are not reset, but every branch that sets PriceFound
            ' also sets them.
            CurrentCustPrice = 0
            PriceFound = False
            CustLongCode = False
            GenPrice = 0
            CustDisc = ""

            ' Check date
            If IsDate(dvCustPrce(i)(CustomerFuture)) Then
                FutStartDate = dvCustPrce(i)(CustomerFuture)
                If DateDiff("d", PBSDate, FutStartDate) < 0 Then
                    CustLongCode = True
                End If
            End If
            ' A row that starts after the pricing date is also skipped, so only rows whose window
            ' contains the pricing date go on.
            If IsDate(dvCustPrce(i)(StartDT)) Then
                ChkDate = dvCustPrce(i)(StartDT)
                If DateDiff("d", PBSDate, ChkDate) > 0 Then
                    CustLongCode = True
                End If
            End If

            ' The customer may match the short code column or the long code column.
            If CustLongCode = False And _
                (Trim(dvCustPrce(i)(CustomerCodeColumn) & "") = CustomerCode _
                Or Trim(dvCustPrce(i)(LongCustomerCode) & "") = CustomerCode) Then

                '1. Checking customer pricing by brand
                If Trim(dvCustPrce(i)(CustBrand) & "") > "" And _
                    (Trim(dvCustPrce(i)(CustomerPvLColumn) & "") > "" Or Val(dvCustPrce(i)(CustomerPrice) & "") > 0) And _
                       Trim(dvCustPrce(i)(CustBrand) & "") = Trim(cBrand) Then
                    '2. Checking customer pricing by group code/PriceLvl/Supplier code
                    If (Trim(dvCustPrce(i)(CustGroup) & "") = "" Or Trim(dvCustPrce(i)(CustGroup) & "") = "*" Or Trim(dvCustPrce(i)(CustGroup) & "") = Trim(GroupCode)) _
                        And (Trim(dvCustPrce(i)(CustSubGroup) & "") = "" Or Trim(dvCustPrce(i)(CustSubGroup) & "") = "*" Or Trim(dvCustPrce(i)(CustSubGroup) & "") = Trim(SubGroupStatus)) Then
                        'Checking a price exists with Pricing matrix exists first

                        If Trim(dvCustPrce(i)(CustomerPvLColumn) & "") > "" Then
                            ' Level text is a letter or digit followed by a percentage: "B10"
                            ' gives level "B" and 10; "15" starts with a digit, so level is "1"
                            ' and the percentage is read from the start, giving 15.
                            PriceFound = True
                            GenPrice = CValue
                            cvtPriceLvl = Mid(dvCustPrce(i)(CustomerPvLColumn) & "", 1, 1)
                            CFutr = Val(Mid(dvCustPrce(i)(CustomerPvLColumn) & "", 2, 6))
                            If Val(Mid(dvCustPrce(i)(CustomerPvLColumn) & "", 1, 1)) > 0 Then CFutr = Val(Mid(dvCustPrce(i)(CustomerPvLColumn) & "", 1, 6))
                            GrpStatus = Trim(dvCustPrce(i)(CustStatus) & "")
                            CustomerPLvl = Trim(dvCustPrce(i)(CustomerPvLColumn))
                        End If

                        ' Checked after the level, so a row carrying both a level and a fixed
                        ' price ends up with the fixed price.
                        If Val(dvCustPrce(i)(CustomerPrice) & "") > 0 Then
                            PriceFound = True
                            GenPrice = Val(dvCustPrce(i)(CustomerPrice) & "")
                            cvtPriceLvl = ""
                            CFutr = 0
                            GrpStatus = Trim(dvCustPrce(i)(CustStatus) & "")
                            'Makes it so a total price rule clears pricing from all levels
                            ClearCustomerPLvl = True
                        End If
                    End If
                End If

                ' Group level rule: group must be exact or "*", but unlike the brand rule the
                ' subgroup may only be blank or exact, and the brand blank or equal; a match
                ' replaces any brand result from this row.
                If Trim(dvCustPrce(i)(CustGroup) & "") > "" And Trim(dvCustPrce(i)(CustomerPvLColumn) & "") > "" And _
                   (Trim(dvCustPrce(i)(CustGroup) & "") = Trim(GroupCode) Or Trim(dvCustPrce(i)(CustGroup) & "") = "*") Then
                    'Checking subgroup
                    If (Trim(dvCustPrce(i)(CustSubGroup) & "") = "" Or Trim(dvCustPrce(i)(CustSubGroup) & "") = Trim(SubGroupStatus)) Then
                        'Checking Brand
                        'Checking a price exists with Pricing matrix exists first
                        If (Trim(dvCustPrce(i)(CustBrand) & "") = "" Or Trim(dvCustPrce(i)(CustBrand) & "") = Trim(cBrand)) Then
                            PriceFound = True
                            GenPrice = CValue
                            cvtPriceLvl = Mid(dvCustPrce(i)(CustomerPvLColumn) & "", 1, 1)
                            CFutr = Val(Mid(dvCustPrce(i)(CustomerPvLColumn) & "", 2, 6))
                            If Val(Mid(dvCustPrce(i)(CustomerPvLColumn) & "", 1, 1)) > 0 Then CFutr = Val(Mid(dvCustPrce(i)(CustomerPvLColumn) & "", 1, 6))
                            CustDisc = CFutr
                            GrpStatus = Trim(dvCustPrce(i)(CustStatus) & "")
                            CustomerPLvl = Trim(dvCustPrce(i)(CustomerPvLColumn))
                        End If

                    End If
                End If

                If Trim(dvCustPrce(i)(CustGroup) & "") > "" And Val(dvCustPrce(i)(CustomerPrice) & "") > 0 And _
                    (Trim(dvCustPrce(i)(CustGroup) & "") = Trim(GroupCode) Or Trim(dvCustPrce(i)(CustGroup) & "") = "*") Then
                    'Checking subgroup
                    If (Trim(dvCustPrce(i)(CustSubGroup) & "") = "" Or Trim(dvCustPrce(i)(CustSubGroup) & "") = Trim(SubGroupStatus)) Then
                        'Checking Brand
                        If (Trim(dvCustPrce(i)(CustBrand) & "") = "" Or Trim(dvCustPrce(i)(CustBrand) & "") = Trim(cBrand)) Then
                            'Checking a price exists with Pricing matrix exists first
                            If GenPrice = 0 Or Val(dvCustPrce(i)(CustomerPrice) & "") < GenPrice Then
                                PriceFound = True
                                GenPrice = Val(dvCustPrce(i)(CustomerPrice) & "")
                                cvtPriceLvl = ""
                                CFutr = 0
                                CustDisc = 0
                                GrpStatus = Trim(dvCustPrce(i)(CustStatus) & "")
                                'Makes it so a total price rule clears pricing from all levels
                                ClearCustomerPLvl = True
                            End If
                        End If
                    End If
                End If

                'Checking part specific pricing before any 
                If Trim(dvCustPrce(i)(CustomerPart) & "") > "" And Trim(dvCustPrce(i)(CustomerPart) & "") = cpart Then
                    'Checking a price exists with Pricing matrix exists first
                    If Trim(dvCustPrce(i)(CustomerPvLColumn) & "") > "" Then
                        ' Part rules come last, so a matching part replaces any brand or group
                        ' result for this row, and a positive part price in CustomerValue then
                        ' replaces the part level.
                        PriceFound = True
                        GenPrice = CValue
                        cvtPriceLvl = Mid(dvCustPrce(i)(CustomerPvLColumn) & "", 1, 1)
                        CFutr = Val(Mid(dvCustPrce(i)(CustomerPvLColumn) & "", 2, 6))
                        If Val(Mid(dvCustPrce(i)(CustomerPvLColumn) & "", 1, 1)) > 0 Then CFutr = Val(Mid(dvCustPrce(i)(CustomerPvLColumn) & "", 1, 6))
                        CustDisc = CFutr
                        CustomerPLvl = Trim(dvCustPrce(i)(CustomerPvLColumn))
                    End If
                    If Val(dvCustPrce(i)(CustomerValue) & "") > 0 Then
                        PriceFound = True
                        GenPrice = Val(dvCustPrce(i)(CustomerValue) & "")
                        cvtPriceLvl = ""
                        CFutr = 0
                        CustDisc = 0
                        'Makes it so a total price rule clears pricing from all levels
                        ClearCustomerPLvl = True
                    End If
                    ' Status comes from a matching part row even when that row sets no price.
                    GrpStatus = Trim(dvCustPrce(i)(CustStatus) & "")
                End If

                If PriceFound Then
                    ' Recomputed from the final outcome, so it ends true only when a fixed price
                    ' won, whatever the branches above assigned.
                    ClearCustomerPLvl = (cvtPriceLvl = "")
                    ' Letters A to F select Price1 to Price6; any other level keeps GenPrice as
                    ' set above.
                    If cvtPriceLvl = "A" Then GenPrice = Val(dr("Price1") & "")
                    If cvtPriceLvl = "B" Then GenPrice = Val(dr("Price2") & "")
                    If cvtPriceLvl = "C" Then GenPrice = Val(dr("Price3") & "")
                    If cvtPriceLvl = "D" Then GenPrice = Val(dr("Price4") & "")
                    If cvtPriceLvl = "E" Then GenPrice = Val(dr("Price5") & "")
                    If cvtPriceLvl = "F" Then GenPrice = Val(dr("Price6") & "")


                    ' Future prices apply only when asked for with a pricing date, and only for a
                    ' date on or after the product's future start within the same month and year.
                    If FuturePricing And PricingDate > "" Then
                        'Future Pricing
                        If IsDBNull(dr("FutStartDT")) = False Then
                            If IsDate(dr("FutStartDT")) Then
                                Dim chkFutDate As Date = PBSDate
                                If chkFutDate >= dr("FutStartDT") And Month(chkFutDate) = Month(dr("FutStartDT")) And Year(chkFutDate) = Year(dr("FutStartDT")) Then
                                    ' Future1 replaces the price for a level outside A to F; a
                                    ' level's own future column replaces it when that column is
                                    ' set.
                                    If cvtPriceLvl <> "" And (cvtPriceLvl < "A" Or cvtPriceLvl > "F") And Val(dr("Future1") & "") > 0 Then GenPrice = Val(dr("Future1") & "")
                                    If cvtPriceLvl = "A" And Val(dr("Future1") & "") > 0 Then GenPrice = Val(dr("Future1") & "")
                                    If cvtPriceLvl = "B" And Val(dr("Future2") & "") > 0 Then GenPrice = Val(dr("Future2") & "")
                                    If cvtPriceLvl = "C" And Val(dr("Future3") & "") > 0 Then GenPrice = Val(dr("Future3") & "")
                                    If cvtPriceLvl = "D" And Val(dr("Future4") & "") > 0 Then GenPrice = Val(dr("Future4") & "")
                                    If cvtPriceLvl = "E" And Val(dr("Future5") & "") > 0 Then GenPrice = Val(dr("Future5") & "")
                                    If cvtPriceLvl = "F" And Val(dr("Future6") & "") > 0 Then GenPrice = Val(dr("Future6") & "")


                                    ' For cost-plus level X a future cost replaces the current
                                    ' cost used below.
                                    If cvtPriceLvl = "X" And Val(dr("FutCost") & "") > 0 Then CostAtPrice = Val(dr("FutCost") & "")
                                End If
                            End If
                        End If
                    End If

                    ' A level's percentage is a discount: GenPrice 20 with 10 gives 20 * 90 / 100
                    ' = 18; a fixed price has 0 and passes unchanged.
                    CurrentCustPrice = GenPrice * (100 - CFutr) / 100
                    CustDisc = CFutr
                    ' Level X turns the percentage into a markup on cost: cost 10 with 25 gives 10
                    ' * 125 / 100 = 12.5. Current cost is used when it is at least LastCost or
                    ' when CurrentCostAsBase is set, otherwise LastCost is used.
                    If cvtPriceLvl = "X" Then
                        If CostAtPrice >= Val(dr("LastCost") & "") Or dtPBSInfo.Rows(0)("CurrentCostAsBase") = True Then
                            CurrentCustPrice = CostAtPrice * (100 + CFutr) / 100
                        Else
                            CurrentCustPrice = Val(dr("LastCost") & "") * (100 + CFutr) / 100
                        End If
                        ' With BaseCost set, the markup is always on current cost, and the result
                        ' is capped at Price4; Price4 is also used when the markup gives 0.
                        If dtInfo.Rows(0)("BaseCost") = True Then
                            CurrentCustPrice = CostAtPrice * (100 + CFutr) / 100
                            If Val(dr("Price4") & "") < CurrentCustPrice Or CurrentCustPrice = 0 Then CurrentCustPrice = Val(dr("Price4") & "")
                            CustDisc = ""
                        End If
                    End If
                        ' Level V marks up average cost, and levels L and M mark up last cost,
                        ' each with no discount recorded.
                        If cvtPriceLvl = "V" Then
                            CurrentCustPrice = Val(dr("AveCost") & "") * (100 + CFutr) / 100
                            CustDisc = ""
                        End If
                        If cvtPriceLvl = "L" Or cvtPriceLvl = "M" Then
                            CurrentCustPrice = Val(dr("LastCost") & "") * (100 + CFutr) / 100
                            CustDisc = ""
                        End If
                        'Adding GST for cost based pricing
                        If dtPBSInfo.Rows(0)("GSTIncPrice") = True Then
                            ' Tax is added only to cost-based levels (X, V, L, M), because their
                            ' results come from cost; for example 12.5 at a 10 percent rate
                            ' becomes 13.75.
                            If Trim(UCase(dtCustomer.Rows(0)("GSTExempt"))) = False Then
                                If cvtPriceLvl = "X" Or cvtPriceLvl = "V" Or cvtPriceLvl = "L" Or cvtPriceLvl = "M" Then
                                    Dim TaxPC As Double = TaxPCDR(dr("TaxCode") & "", dtPBSInfo)
                                    CurrentCustPrice *= (100 + TaxPC) / 100
                                End If
                            End If
                        End If


                    'quick fix so no QtyPricing though Overriden price
                    If CustSpecialPriceOverPQty = True Then
                        ' When the overriding flag is set, existing quantity breaks are discarded
                        ' before this row's entry is added, so only breaks from later rows remain.
                        If QtyPriceLevels <> "" And QtyPriceList.Count > 0 Then
                            QtyPriceLevels = ""
                            QtyPriceList.Clear()
                        End If
                    End If

                    If CurrentCustPrice > 0 Then
                        Dim QtyCounter2 As Integer = 0
                        Dim QtyItemFound As Boolean = False
                        ' An empty or non-numeric quantity column gives 0, which sorts to the
                        ' front of the break list.
                        Dim tempQty As Single = Val(dvCustPrce(i)(CustQtyPrice) & "")
                        Dim templistprice As Double = CurrentCustPrice
                        ' Keeps QtyPriceList in ascending quantity order: insert before the first
                        ' larger quantity, overwrite an equal one, or append at the end.
                        For QtyCounter2 = 0 To QtyPriceList.Count - 1
                            If tempQty < QtyPriceList(QtyCounter2).qty Then
                                QtyPriceList.Insert(QtyCounter2, New qpList(tempQty, templistprice, QtyPriceStatus))
                                QtyItemFound = True
                                Exit For
                            End If
                            If tempQty = QtyPriceList(QtyCounter2).qty Then
                                QtyPriceList(QtyCounter2).qty = tempQty
                                QtyPriceList(QtyCounter2).price = templistprice
                                QtyPriceList(QtyCounter2).status = QtyPriceStatus
                                QtyItemFound = True
                                Exit For
                            End If
                        Next
                        If QtyItemFound = False Then
                            'adds after lowest qty found
                            QtyPriceList.Insert(QtyPriceList.Count, New qpList(tempQty, templistprice, QtyPriceStatus))
                        End If
                        'find lowest available price for lowest qty
                        If 1 >= Val(dvCustPrce(i)(CustQtyPrice) & "") Or Val(dvCustPrce(i)(CustQtyPrice) & "") <= 1 Then
                            ' A row with a break of 1 or less (including an empty one) sets the
                            ' single-unit base price; a later such row replaces it.
                            basePrice = CurrentCustPrice
                        End If

                        If CQty >= Val(dvCustPrce(i)(CustQtyPrice) & "") Or Val(dvCustPrce(i)(CustQtyPrice) & "") <= 1 Then
                            ' Taken when the ordered quantity reaches this row's break or the row
                            ' has no real break. The loop keeps going, so the last qualifying row
                            ' wins, not the cheapest.
                            ReturnPrice = CurrentCustPrice
                            ' The discount is published only when it is positive and the level is
                            ' A, or numeric, or retail printing is off.
                            If (cvtPriceLvl = "A" Or Val(cvtPriceLvl) > 0 Or dtInfo.Rows(0)("PrntRetail") = False) And CFutr > 0 Then
                                CustomerDisc = CFutr
                            End If
                        End If
                    End If
                End If
            End If
        Next

        ' Stays 0 when no row passed every check with a positive price.
        Return ReturnPrice
    End Function

End Class
