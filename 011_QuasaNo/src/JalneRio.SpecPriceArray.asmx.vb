' Works out one item's special price for one customer and returns it as a Double, and rebuilds the
' shared quantity-break string as a side effect. It calls getCustomerPriceArray once for each
' pricing code the customer carries and keeps the last positive result, taking a promo result only
' if it is cheaper. It then filters QtyPriceList into QtyPriceLevels as comma-separated qty:price
' pairs. It depends on class-level state shared with getCustomerPriceArray: QtyPriceStatus is set
' before each call, and CustomerDisc, CustomerPLvl, QtyPriceList, QtyPriceLevels and CRefPrice are
' read or written here.
Option Strict Off
Imports System.Web.Services
Imports System.Data.OleDb
Imports System.Web.Services.Protocols
Imports System.Diagnostics
Imports System.Xml.XPath
Imports System.Xml.Serialization
Imports Microsoft.Office.Interop
Imports Microsoft.Office.Interop.Access.Dao
Imports System.Math
Imports System.Web.HttpServerUtility
Imports Microsoft.Reporting.WebForms
Imports System.Net.Mail
Imports System.Data.SqlClient
Imports System.Text.RegularExpressions
Imports System.Drawing.Printing
Imports GemBox
Imports GemBox.Spreadsheet
Partial Public Class JalneRio
    Inherits System.Web.Services.WebService
    Private Function SpecPriceArray(PriceLvl As String, Cprice As String, Infoset As Access.Dao.Recordset, ps As Access.Dao.Recordset, custset As Access.Dao.Recordset, pbsinfoset As Access.Dao.Recordset, businfoset As Access.Dao.Recordset, custprceset As Object, CQty As Integer, cRows As Integer, Optional PricingDate As String = "", Optional FuturePricing As Boolean = False) As Double
        'this function also returns the qty price pairs for the item
        'QtyPriceLevels: a string in which multiple qty/price pairs are stored. Each pair is separated from the others by a comma.
        'QtyPriceList is populated with qty price objects.

        Dim x As Integer = 0 'this index should match the SQL_qty1 field position, starting at zero
        Dim qicode As Integer = 1
        Dim cfcur As Integer = 2
        Dim cfmax As Integer = 3
        Dim q1 As Integer = 4
        Dim q2 As Integer = 5
        Dim q3 As Integer = 6
        Dim q4 As Integer = 7
        Dim q5 As Integer = 8
        Dim q6 As Integer = 9
        Dim q7 As Integer = 10
        Dim q8 As Integer = 11
        Dim q9 As Integer = 12
        Dim costpricecode As Integer

        Dim pl As String
        Dim cpp As String
        Dim pbsdate As DateTime
        Dim CustPricingDate As String
        Dim Factor1, Factor2 As Double
        Dim countpricerows As Integer
        Dim stopwatch2 = New Stopwatch()
        stopwatch2.Start()

        Factor1 = 0
        Factor2 = 0


        pbsdate = Infoset.Fields("pbsdate").Value
        If IsDate(PricingDate) Then pbsdate = PricingDate
        pl = ""
        cpp = ""
        'customer-part special price

        If ps.Fields("Fixprice").Value = False Or custset.Fields("OverRideF8").Value = True Then
            If Trim(custset.Fields("PriceAS2").Value & "") > "" Then
                ' QtyPriceStatus is set before each lookup to the labels ("2", "1", "0") that the
                ' qp.status checks below test.
                QtyPriceStatus = "2"
                Factor1 = getCustomerPriceArray(custset.Fields("PriceAs2").Value & "", custset.Fields("PriceLvl").Value & "", Cprice, Infoset, ps, custset, pbsinfoset, businfoset, custprceset, CQty, cRows, PricingDate, FuturePricing)
                If Factor1 > 0 Then
                    ' Each positive result replaces the earlier one, so the order PriceAS2,
                    ' PriceAS, CustCode sets the precedence. pl captures CustomerDisc as it stands
                    ' after the winning lookup.
                    Factor2 = Factor1
                    pl = CustomerDisc
                End If
            End If

            If Trim(custset.Fields("PriceAS").Value & "") > "" Then
                QtyPriceStatus = "1"
                Factor1 = getCustomerPriceArray(custset.Fields("PriceAs").Value & "", custset.Fields("PriceLvl").Value & "", Cprice, Infoset, ps, custset, pbsinfoset, businfoset, custprceset, CQty, cRows, PricingDate, FuturePricing)
                If Factor1 > 0 Then
                    Factor2 = Factor1
                    pl = CustomerDisc
                End If
            End If


            QtyPriceStatus = "0"
            Factor1 = getCustomerPriceArray(custset.Fields("CustCode").Value & "", custset.Fields("PriceLvl").Value & "", Cprice, Infoset, ps, custset, pbsinfoset, businfoset, custprceset, CQty, cRows, PricingDate, FuturePricing)
            If Factor1 > 0 Then
                Factor2 = Factor1
                pl = CustomerDisc
            End If


            If Trim(custset.Fields("PromoAS").Value & "") > "" Then
                QtyPriceStatus = "0"
                Factor1 = getCustomerPriceArray(custset.Fields("PromoAS").Value & "", custset.Fields("PriceLvl").Value & "", Cprice, Infoset, ps, custset, pbsinfoset, businfoset, custprceset, CQty, cRows, PricingDate, FuturePricing)
                ' A promo result wins only when it is lower than the price already found, or when
                ' nothing has been found yet.
                If Factor1 > 0 And (Factor1 < Factor2 Or Factor2 = 0) Then
                    Factor2 = Factor1
                    pl = CustomerDisc
                End If
            End If

            ' end if overrideF8
        End If
        If QtyPriceList.Count > 0 Then
            Dim minqty As Single = -1


            ' minqty ends as the qty of the last entry with status "0", or -1 if there is none.
            For Each qp As qpList In QtyPriceList
                If qp.status = "0" Then
                    minqty = qp.qty
                End If
            Next

            For Each qp As qpList In QtyPriceList
                If qp.status >= "1" Then
                    If qp.qty <= minqty Then
                    End If
                End If
            Next
            Dim pricemax As Double = 0
            ' Walking in list order, an entry is marked X when its price is not below the last
            ' price kept. For example, (1, 10.00), (5, 9.50), (10, 9.75) marks the 10-unit entry X
            ' because 9.75 >= 9.50.
            For Each qp As qpList In QtyPriceList
                If qp.status <> "X" Then
                    If pricemax > 0 And qp.price >= pricemax Then
                        qp.status = "X"
                    Else
                        pricemax = qp.price
                    End If
                End If
            Next
            ' When the first entry is a qty-0 base entry and minqty is also 0, the breaks string
            ' is emptied. QtyPriceList itself is left as it is.
            If QtyPriceList(0).qty = 0 And QtyPriceList(0).status = "0" And minqty = 0 Then 'the discount may be cancelled
                QtyPriceLevels = ""

            Else
                ' When the first break starts above 1 and the ordered quantity is at most 1, a
                ' qty-1 pair at Factor2 is put in front. A list starting at 5 then yields
                ' "1:<Factor2>,5:...".
                If QtyPriceList(0).qty > 1 And CQty <= 1 And Factor2 > 0 Then
                    QtyPriceList.Insert(0, New qpList(1, Factor2, "0"))
                End If
                QtyPriceLevels = ""
                For Each qp As qpList In QtyPriceList
                    ' An entry marked X adds no comma, so the string holds no empty slots.
                    If QtyPriceLevels > "" And qp.status <> "X" Then QtyPriceLevels = QtyPriceLevels & ","
                    ' Each pair is written as qty, a colon, and the price with four decimals, for
                    ' example "5:9.5000".
                    If qp.status <> "X" Then QtyPriceLevels = QtyPriceLevels & Trim(Str$(qp.qty)) & ":" & Format(qp.price, "f4")
                Next
            End If
            ' A single pair whose qty is 0, such as "0:12.5000", carries no real break and is
            ' cleared. An empty string also passes through this check and stays empty.
            If QtyPriceLevels.Split(",").Length = 1 Then
                If Val(QtyPriceLevels.Split(":")(0)) = 0 Then QtyPriceLevels = ""
            End If
        End If

        Dim markupcode As String

        ' Only the first letter of the shared price level is used, upper-cased. A string compare
        ' then treats letters after F as a markup code.
        markupcode = UCase(Mid$(CustomerPLvl, 1, 1))


        ' When the PriceDecimal flag is off, the result is passed through Rounding with 0.01
        ' before being returned.
        If pbsinfoset.Fields("PriceDecimal").Value = False Then Factor2 = Rounding(Factor2, 0.01)

        ' The reference price is set only for current pricing, and only when retail printing is on
        ' or the markup code is beyond F.
        If (Infoset.Fields("PrntRetail").Value = True Or markupcode > "F") And FuturePricing = False Then
            CRefPrice = Val(ps.Fields("Price1").Value & "")
            ' With RefpriceB on, customers whose price level does not begin with "A" get Price2 as
            ' the reference price instead of Price1.
            If pbsinfoset.Fields("RefpriceB").Value = True And Not Left$(custset.Fields("PriceLvl").Value & "", 1) = "A" Then CRefPrice = Val(ps.Fields("Price2").Value & "")

        Else
        End If

        If cpp > "" Then

            If Val(cpp) > 0 Then
                CRefPrice = Val(cpp)
            Else


                Dim pllet, plnum
                pllet = Mid(cpp, 1, 1)
                plnum = Val(Mid(cpp, 2, 6))

                If pllet = "P" Then CRefPrice = Factor2 * (100 + plnum) / 100
                If pllet = "X" Then
                    If pbsinfoset.Fields("POS").Value = True And Val(ps.Fields("CurrCost").Value & "") >= Val(ps.Fields("LastCost").Value & "") Or pbsinfoset.Fields("CurrentCostAsBase").Value = True Then
                        CRefPrice = Val(ps.Fields("CurrCost").Value & "") * (100 + plnum) / 100
                    Else
                        CRefPrice = Val(ps.Fields("LastCost").Value & "") * (100 + plnum) / 100
                    End If
                End If
                If pllet = "A" Then CRefPrice = Val(ps.Fields("Price1").Value & "") * (100 - plnum) / 100
                If pllet = "B" Then CRefPrice = Val(ps.Fields("Price2").Value & "") * (100 - plnum) / 100
                If pllet = "C" Then CRefPrice = Val(ps.Fields("Price3").Value & "") * (100 - plnum) / 100
                If pllet = "D" Then CRefPrice = Val(ps.Fields("Price4").Value & "") * (100 - plnum) / 100
                If pllet = "E" Then CRefPrice = Val(ps.Fields("Price5").Value & "") * (100 - plnum) / 100
                If pllet = "F" Then CRefPrice = Val(ps.Fields("Price6").Value & "") * (100 - plnum) / 100
            End If

        End If

        SpecPriceArray = Factor2
        ' CustomerDisc is written back from pl, so it holds the discount captured at the winning
        ' lookup, or "" when no lookup returned a positive price.
        CustomerDisc = pl
        stopwatch2.Stop()
    End Function
End Class
