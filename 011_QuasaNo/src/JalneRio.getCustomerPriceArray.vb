' Works out one customer's special unit price for a stock item by scanning a two-dimensional array
' of customer price rules. It keeps the price of the last rule row that applies to the ordered
' quantity. Item figures come from the current ps record and the customer's tax exemption from
' custset, while Infoset and pbsinfoset supply the switches for group choice, cost base and tax.
' Each applying row's price is also merged into the shared QtyPriceList, and basePrice,
' CustomerDisc, CustomerPLvl and ClearCustomerPLvl are written as side effects. The recordsets are
' read at their current records, so callers must position them first.
Imports System.Web
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Data.SqlClient
Imports System.Security.Cryptography
Imports System.Net.Mail
Imports Microsoft.Reporting.WebForms
Imports System.Web.UI.WebControls
Imports System.Web.Security
Imports Microsoft.Office.Interop
Imports GemBox.Spreadsheet
Imports System.Web.Mail
Imports System.Math
Imports Microsoft.VisualBasic
Imports System.Drawing.Printing
Imports Microsoft.Win32

Partial Public Class JalneRio
    Inherits System.Web.Services.WebService

    ''' <summary>
    ''' custprceset is indexed as (column, row), and only rows 0 to cRows - 1 are read. CQty is the
    ''' ordered quantity that is compared with each row's break quantity.
    ''' </summary>
    Private Function getCustomerPriceArray(ByVal CustomerCode As String, ByVal PriceLvl As String, ByVal Cprice As Double, ByVal Infoset As Microsoft.Office.Interop.Access.Dao.Recordset, ByVal ps As Microsoft.Office.Interop.Access.Dao.Recordset, ByVal custset As Microsoft.Office.Interop.Access.Dao.Recordset, ByVal pbsinfoset As Microsoft.Office.Interop.Access.Dao.Recordset, ByVal businfoset As Microsoft.Office.Interop.Access.Dao.Recordset, ByVal custprceset As Object, ByVal CQty As Integer, ByVal cRows As Integer, Optional ByVal PricingDate As String = "", Optional ByVal FuturePricing As Boolean = False) As Double
        Dim CPCode, CPGrp, CPSubGrp, CPPLvl, CPPrice, CPPart, CPPartPrice, CPQty, CPPbQCode, DateFrom, DateUntil, CPCode2, CPBrand As Integer
        Dim CustPriceDateUntil, CustDate, FutDate As Date
        Dim OrgPrice, VIP As Double
        Dim Exist, CustExist As Boolean
        Dim PL, PGCode, Part, PSSGroup, GrpCode, Brand, PbQCode As String
        Dim DateRef As Date
        Dim OrgCost As Double
        Dim PartPrice As Double
        Dim PriceLoading As Double
        Dim CustPrice As Double

        ' Column positions within each rule row of custprceset. CPCode and CPCode2 are alternative
        ' customer-code columns, and DateFrom and DateUntil bound the period in which the row is
        ' valid.
        CPCode = 0
        CPGrp = 1
        CPSubGrp = 2
        CPPLvl = 3
        CPPrice = 4
        CPPart = 5
        CPPartPrice = 6
        CPQty = 7
        CPPbQCode = 8
        DateFrom = 9
        DateUntil = 10
        CPCode2 = 11
        CPBrand = 12
        VIP = 0
        CustPrice = 0
        PGCode = ""
        PbQCode = ""
        PL = Mid((custset.Fields("PriceLVL").Value) & "", 1, 1)
        ' Chooses the item key that rule rows' group column is compared with: the item's
        ' price-level code when Infoset's PriceLvl switch is on, else its preferred supplier when
        ' pricing by supplier, else its product group.
        If Infoset.Fields("PriceLvl").Value = True Then
            GrpCode = Trim((ps.Fields("PriceLvl").Value) & "")
        ElseIf pbsinfoset.Fields("PriceBySupplier").Value = True Then
            GrpCode = Trim((ps.Fields("PrefSupp").Value) & "")
        Else
            GrpCode = Trim((ps.Fields("GrpCode").Value) & "")
        End If
        PSSGroup = Trim((ps.Fields("SubGroup").Value) & "")
        Brand = Trim((ps.Fields("Brand").Value) & "")
        PartPrice = 0
        CustExist = False
        ' Reference date for rule validity and for future pricing. pbsdate is converted first, and
        ' a PricingDate that IsDate accepts replaces it.
        DateRef = CDate((Infoset.Fields("pbsdate").Value))
        If IsDate(PricingDate) = True Then
            DateRef = CDate(PricingDate)
        End If
        Part = Trim((ps.Fields("Part").Value) & "")
        OrgPrice = Val((ps.Fields("Price1").Value) & "")
        OrgCost = Val((ps.Fields("CurrCost").Value) & "")
        Exist = False
        Dim x2 As Integer
        CustPrice = 0
        ' Rows are processed in array order, and a later applying row overwrites CustPrice, so the
        ' array order decides which rule wins. The per-row flags are reset so that one row's match
        ' does not carry into the next.
        For x2 = 0 To cRows - 1
            VIP = 0
            Exist = False
            CustExist = False
            PartPrice = 0
            PGCode = ""

            ' CustExist here marks a row as out of date. A DateUntil before DateRef or a DateFrom
            ' after it excludes the row, counted in whole days, and a blank or non-date bound
            ' leaves that side open. For example, a DateUntil one day before DateRef gives -1 and
            ' is excluded, while a DateUntil equal to DateRef gives 0 and stays valid.
            If IsDate((custprceset)(DateUntil, x2) & "") Then
                CustPriceDateUntil = CDate((custprceset)(DateUntil, x2))
                If DateDiff("d", DateRef, CustPriceDateUntil) < 0 Then
                    CustExist = True
                End If
            End If
            If IsDate((custprceset)(DateFrom, x2) & "") Then
                CustDate = CDate((custprceset)(DateFrom, x2))
                If DateDiff("d", DateRef, CustDate) > 0 Then
                    CustExist = True
                End If
            End If
            ' Only in-date rows whose first or second customer-code column equals CustomerCode
            ' after trimming are considered. Four rule checks follow, and each later check
            ' overwrites the price, level and loading set by earlier ones. Within one row, a part
            ' rule therefore beats the group rules, which in turn beat a brand rule.
            If (CustExist = False) And (Trim(((custprceset)(CPCode, x2) & "")) = CustomerCode Or Trim(((custprceset)(CPCode2, x2) & "")) = CustomerCode) Then
                ' Brand rule: the brand must equal the item's brand, and the row needs either a
                ' level or a positive price. The group and subgroup may each be blank, "*" or an
                ' exact match.
                If (Trim(((custprceset)(CPBrand, x2)) & "") > "") And (Trim(((custprceset)(CPPLvl, x2)) & "") > "" Or Val(((custprceset)(CPPrice, x2)) & "") > 0) And (Trim(((custprceset)(CPBrand, x2)) & "") = Trim(Brand)) Then
                    If (Trim(((custprceset)(CPGrp, x2)) & "") = "" Or Trim(((custprceset)(CPGrp, x2)) & "") = "*" Or Trim(((custprceset)(CPGrp, x2)) & "") = Trim(GrpCode)) And (Trim(((custprceset)(CPSubGrp, x2)) & "") = "" Or Trim(((custprceset)(CPSubGrp, x2)) & "") = "*" Or Trim(((custprceset)(CPSubGrp, x2)) & "") = Trim(PSSGroup)) Then
                        If Trim(((custprceset)(CPPLvl, x2)) & "") > "" Then
                            Exist = True
                            PartPrice = OrgPrice
                            ' A level string is a letter followed by a percentage, so "B10" gives
                            ' PL "B" and a loading of 10. When the first character is a digit, as
                            ' in "15", PL becomes "1" and up to six characters of the whole string
                            ' become the loading, here 15.
                            PL = Mid((custprceset)(CPPLvl, x2) & "", 1, 1)
                            PriceLoading = Val(Mid((custprceset)(CPPLvl, x2) & "", 2, 6))
                            If Val(Mid((custprceset)(CPPLvl, x2) & "", 1, 1)) > 0 Then
                                PriceLoading = Val(Mid((custprceset)(CPPLvl, x2) & "", 1, 6))
                            End If
                            PbQCode = Trim((custprceset)(CPPbQCode, x2) & "")
                            CustomerPLvl = Trim((custprceset)(CPPLvl, x2))
                        End If

                        ' A positive fixed price replaces a level in the same rule. The price is
                        ' used as is, with zero loading and PL cleared, so none of the level
                        ' branches below alter it.
                        If Val(((custprceset)(CPPrice, x2)) & "") > 0 Then
                            Exist = True
                            PartPrice = Val(((custprceset)(CPPrice, x2)) & "")
                            PL = ""
                            PriceLoading = 0
                            PbQCode = Trim((custprceset)(CPPbQCode, x2) & "")
                            ClearCustomerPLvl = True
                        End If
                    End If
                End If
                ' Group level rule: the group must equal the item's group key or be "*". The
                ' subgroup must be blank or equal, with no "*" wildcard here, and the brand must
                ' be blank or equal.
                If Trim(((custprceset)(CPGrp, x2)) & "") > "" And (Trim(((custprceset)(CPPLvl, x2)) & "") > "") And (Trim(((custprceset)(CPGrp, x2)) & "") = Trim(GrpCode) Or Trim(((custprceset)(CPGrp, x2)) & "") = "*") Then
                    If Trim(((custprceset)(CPSubGrp, x2)) & "") = "" Or Trim(((custprceset)(CPSubGrp, x2)) & "") = Trim(PSSGroup) Then
                        If (Trim(((custprceset)(CPBrand, x2)) & "") = "" Or Trim(((custprceset)(CPBrand, x2)) & "") = Trim(Brand)) Then
                            Exist = True
                            PartPrice = OrgPrice
                            PL = Mid((custprceset)(CPPLvl, x2) & "", 1, 1)
                            PriceLoading = Val(Mid((custprceset)(CPPLvl, x2) & "", 2, 6))
                            If Val(Mid((custprceset)(CPPLvl, x2) & "", 1, 1)) > 0 Then
                                PriceLoading = Val(Mid((custprceset)(CPPLvl, x2) & "", 1, 6))
                            End If
                            PbQCode = Trim((custprceset)(CPPbQCode, x2) & "")
                            CustomerPLvl = Trim((custprceset)(CPPLvl, x2))
                        End If
                    End If
                End If
                ' Group fixed-price rule with the same tests. It runs after the group level rule,
                ' so a row carrying both a level and a price ends with the fixed price.
                If (Trim(((custprceset)(CPGrp, x2)) & "") > "") And (Val(((custprceset)(CPPrice, x2)) & "") > 0) And (Trim(((custprceset)(CPGrp, x2)) & "") = Trim(GrpCode) Or Trim(((custprceset)(CPGrp, x2)) & "") = "*") Then
                    If (Trim(((custprceset)(CPSubGrp, x2)) & "")) = "" Or (Trim(((custprceset)(CPSubGrp, x2)) & "")) = Trim(PSSGroup) Then
                        If (Trim(((custprceset)(CPBrand, x2)) & "") = "" Or Trim(((custprceset)(CPBrand, x2)) & "") = Trim(Brand)) Then
                            Exist = True
                            PartPrice = Val(((custprceset)(CPPrice, x2)) & "")
                            PL = ""
                            PriceLoading = 0
                            PbQCode = Trim((custprceset)(CPPbQCode, x2) & "")
                            ClearCustomerPLvl = True
                        End If
                    End If
                End If
                ' Part rule: the row's part must equal the item's code exactly. Within it a
                ' positive part price overrides a level, and the row's break-quantity code is
                ' taken even when neither is set.
                If Trim(((custprceset)(CPPart, x2)) & "") > "" And (Trim(((custprceset)(CPPart, x2)) & "") = Part) Then
                    If Trim(((custprceset)(CPPLvl, x2)) & "") > "" Then
                        Exist = True
                        PartPrice = OrgPrice
                        PL = Mid((custprceset)(CPPLvl, x2) & "", 1, 1)
                        PriceLoading = Val(Mid((custprceset)(CPPLvl, x2) & "", 2, 6))
                        If Val(Mid((custprceset)(CPPLvl, x2) & "", 1, 1)) > 0 Then
                            PriceLoading = Val(Mid((custprceset)(CPPLvl, x2) & "", 1, 6))
                        End If
                        CustomerPLvl = Trim((custprceset)(CPPLvl, x2))
                    End If
                    If Val(((custprceset)(CPPartPrice, x2)) & "") > 0 Then
                        Exist = True
                        PartPrice = Val(((custprceset)(CPPartPrice, x2)) & "")
                        PL = ""
                        PriceLoading = 0
                        ClearCustomerPLvl = True
                    End If
                    PbQCode = Trim((custprceset)(CPPbQCode, x2) & "")
                End If
                ' Only a row that matched at least one rule produces a price.
                If Exist = True Then
                    ' Recomputed from the row's final PL, so it ends True exactly when a fixed
                    ' price won.
                    ClearCustomerPLvl = (PL = "")
                    ' Letter levels A to F switch the base to the matching Price1 to Price6
                    ' column. Any other level keeps OrgPrice or the fixed price for the discount
                    ' below, unless a cost base replaces it further down.
                    If PL = "A" Then
                        PartPrice = Val(ps.Fields("Price1").Value & "")
                    End If
                    If PL = "B" Then
                        PartPrice = Val(ps.Fields("Price2").Value & "")
                    End If
                    If PL = "C" Then
                        PartPrice = Val(ps.Fields("Price3").Value & "")
                    End If
                    If PL = "D" Then
                        PartPrice = Val(ps.Fields("Price4").Value & "")
                    End If
                    If PL = "E" Then
                        PartPrice = Val(ps.Fields("Price5").Value & "")
                    End If
                    If PL = "F" Then
                        PartPrice = Val(ps.Fields("Price6").Value & "")
                    End If

                    ' A future price applies only when DateRef is on or after FutStartDT and
                    ' falls in the same calendar month and year. A zero future price keeps the
                    ' current one.
                    If FuturePricing = True And PricingDate > "" Then
                        If IsDBNull(ps.Fields("FutStartDT").Value) = False Then
                            If IsDate(ps.Fields("FutStartDT").Value) = True Then
                                FutDate = DateRef
                                If FutDate >= ps.Fields("FutStartDT").Value And Month(FutDate) = Month(ps.Fields("FutStartDT").Value) And Year(FutDate) = Year(ps.Fields("FutStartDT").Value) Then
                                    If PL = "A" And Val((ps.Fields("Future1").Value) & "") > 0 Then
                                        PartPrice = Val((ps.Fields("Future1").Value & ""))
                                    End If
                                    If PL = "B" And Val((ps.Fields("Future2").Value) & "") > 0 Then
                                        PartPrice = Val((ps.Fields("Future2").Value & ""))
                                    End If
                                    If PL = "C" And Val((ps.Fields("Future3").Value) & "") > 0 Then
                                        PartPrice = Val((ps.Fields("Future3").Value & ""))
                                    End If
                                    If PL = "D" And Val((ps.Fields("Future4").Value) & "") > 0 Then
                                        PartPrice = Val((ps.Fields("Future4").Value & ""))
                                    End If
                                    If PL = "E" And Val((ps.Fields("Future5").Value) & "") > 0 Then
                                        PartPrice = Val((ps.Fields("Future5").Value & ""))
                                    End If
                                    If PL = "F" And Val((ps.Fields("Future6").Value) & "") > 0 Then
                                        PartPrice = Val((ps.Fields("Future6").Value & ""))
                                    End If
                                    ' For cost level X, a positive future cost replaces the cost
                                    ' base instead of a sell price.
                                    If PL = "X" And Val((ps.Fields("FutCost").Value) & "") > 0 Then
                                        OrgCost = Val((ps.Fields("FutCost").Value & ""))
                                    End If
                                End If
                            End If
                        End If
                    End If
                    ' Letter and digit levels treat the loading as a discount off the base. For
                    ' example, a Price2 of 50 with "B10" gives 50 * 90 / 100 = 45. A fixed price
                    ' has zero loading and passes through unchanged.
                    VIP = PartPrice * (100 - PriceLoading) / 100
                    If PL = "X" Then
                        ' Level X marks up cost instead. It uses the higher of current and last
                        ' cost unless CurrentCostAsBase forces current cost. For example, current
                        ' 20, last 22 and "X25" give 22 * 125 / 100 = 27.5.
                        If OrgCost >= Val((ps.Fields("LastCost").Value) & "") Or pbsinfoset.Fields("CurrentCostAsBase").Value = True Then
                            VIP = OrgCost * (100 + PriceLoading) / 100
                        Else
                            VIP = Val((ps.Fields("LastCost").Value) & "") * (100 + PriceLoading) / 100
                        End If
                        ' With BaseCost on, current cost plus the markup is used whatever the last
                        ' cost is. The result is capped at Price4, and Price4 is also used when
                        ' the markup gives zero.
                        If Infoset.Fields("BaseCost").Value = True Then
                            VIP = OrgCost * (100 + PriceLoading) / 100
                            If Val((ps.Fields("Price4").Value) & "") < VIP Or VIP = 0 Then
                                VIP = Val((ps.Fields("Price4").Value) & "")
                            End If
                        End If
                        PGCode = ""
                    End If
                    ' V marks up average cost by the loading, and L or M mark up last cost in the
                    ' same way.
                    If PL = "V" Then
                        VIP = Val((ps.Fields("AveCost").Value) & "") * (100 + PriceLoading) / 100
                        PGCode = ""
                    End If
                    If PL = "L" Or PL = "M" Then
                        VIP = Val((ps.Fields("LastCost").Value) & "") * (100 + PriceLoading) / 100
                        PGCode = ""
                    End If
                    ' Cost-based results are before tax. When prices are shown tax-inclusive and
                    ' the customer is not exempt, the item's tax percent from TaxPC is added, so
                    ' 27.5 at 10 percent becomes 30.25. Sell-price levels are left as they are.
                    If pbsinfoset.Fields("GSTIncPrice").Value = True Then
                        If Trim(UCase(custset.Fields("GSTExempt").Value)) = False Then
                            If PL = "X" Or PL = "V" Or PL = "L" Or PL = "M" Then
                                Dim TaxPercent As Double
                                TaxPercent = TaxPC((ps.Fields("TaxCode").Value & ""), pbsinfoset)
                                VIP *= (100 + TaxPercent) / 100
                            End If
                        End If
                    End If
                    ' With CustSpecialPriceOverPQty on, any quantity-break list already built is
                    ' discarded before this rule's price is recorded, so the customer rule
                    ' replaces those breaks.
                    If CustSpecialPriceOverPQty = True Then
                        If QtyPriceLevels <> "" And QtyPriceList.Count > 0 Then
                            QtyPriceLevels = ""
                            QtyPriceList.Clear()
                        End If
                    End If
                    ' A zero or negative result is neither listed nor returned.
                    If VIP > 0 Then
                        Dim InsertAt As Integer = 0
                        Dim PriceInserted As Boolean = False
                        ' The row's break quantity, where a blank gives 0. QtyPriceList stays in
                        ' ascending quantity order: the new price goes before the first larger
                        ' quantity, replaces an entry with an equal quantity, or is appended at
                        ' the end. With breaks at 1 and 10 and a row quantity of 5, the list
                        ' becomes 1, 5, 10.
                        Dim QuantityFrom As Single = Val(((custprceset)(CPQty, x2)) & "")
                        Dim UnitPrice As Double = VIP
                        For InsertAt = 0 To QtyPriceList.Count - 1
                            If QuantityFrom < QtyPriceList(InsertAt).qty Then
                                QtyPriceList.Insert(InsertAt, New qpList(QuantityFrom, UnitPrice, QtyPriceStatus))
                                PriceInserted = True
                                Exit For
                            End If
                            If QuantityFrom = QtyPriceList(InsertAt).qty Then
                                QtyPriceList(InsertAt).qty = QuantityFrom
                                QtyPriceList(InsertAt).price = UnitPrice
                                QtyPriceList(InsertAt).status = QtyPriceStatus
                                PriceInserted = True
                                Exit For
                            End If
                        Next
                        If PriceInserted = False Then
                            QtyPriceList.Insert(QtyPriceList.Count, New qpList(QuantityFrom, UnitPrice, QtyPriceStatus))
                        End If
                        ' A row whose quantity is 1 or less, blank included, sets basePrice as the
                        ' single-unit price.
                        If (1 >= Val((custprceset)(CPQty, x2) & "")) Or (Val((custprceset)(CPQty, x2) & "")) <= 1 Then
                            basePrice = VIP
                        End If
                        ' CustPrice takes this row's price when the ordered quantity reaches the
                        ' row's break, so a CQty of 12 takes a row for 10 but not one for 20.
                        ' Later rows overwrite, so the last qualifying row wins, which need not be
                        ' the highest break.
                        If CQty >= Val((custprceset)(CPQty, x2) & "") Or (Val((custprceset)(CPQty, x2) & "")) <= 1 Then
                            CustPrice = VIP
                            ' The loading is reported in CustomerDisc only when it is positive,
                            ' and only for level A or digit levels, or for any level when
                            ' PrntRetail is off.
                            If ((PL = "A" Or Val(PL) > 0) Or Infoset.Fields("PrntRetail").Value = False) And PriceLoading > 0 Then
                                CustomerDisc = PriceLoading
                            End If
                        End If
                    End If
                End If
            End If
        Next
        ' Returns 0 when no in-date row for this customer gave a positive price for the ordered
        ' quantity.
        getCustomerPriceArray = CustPrice
    End Function
End Class
