' Works out a customer's unit price for a stock item from a price-level code. It picks one of the
' item's six list prices or a cost figure, applies a percentage discount or markup, and can add
' tax. The result is passed through Rounding with 0.01. Besides returning the price, CalcPrice
' writes the class fields CRefPrice and CustomerDisc. For cost-based levels under tax-inclusive
' pricing, it asks TaxPC for the rate.
Option Strict Off
Option Explicit On
Imports System.Resources
Imports System.Math
Imports System.Web
Imports Microsoft.VisualBasic

Partial Friend Class RennezaData
	
    Private Function CalcPrice(ByVal PriceLvl As String, ByVal Cprice As String, ByVal Infoset As DAO.Recordset, ByVal ps As DAO.Recordset, ByVal custset As DAO.Recordset, ByVal pbsinfoset As DAO.Recordset, ByVal custprceset As DAO.Recordset) As Double
		Dim Disc As String
		Dim CDisc As Double
		Dim ThisPrice As Double

        Disc = ""
        ' The incoming Cprice value is discarded; the parameter only serves as a working variable.
        Cprice = 0
        Dim price As String = Mid(PriceLvl, 1, 1)
        ' Character 1 is the level letter and characters 2 to 6 are the percentage. If character 1
        ' is a digit, characters 1 to 5 are the percentage and are also reported as Disc, and the
        ' price stays at Price1. For example, "15" gives Price1 less 15%.
        CDisc = Val(Mid(PriceLvl, 2, 5))
        If Val(Mid(PriceLvl, 1, 1)) > 0 Then
            CDisc = Val(Mid(PriceLvl, 1, 5))
            Disc = Trim(Mid(PriceLvl, 1, 5))
        End If
        ThisPrice = Val(ps.Fields("Price1").Value & "")

        If price = "A" Then
            ThisPrice = Val(ps.Fields("Price1").Value & "")
        End If

        If price = "B" Then
            ThisPrice = Val(ps.Fields("Price2").Value & "")
        End If

        If price = "C" Then
            ThisPrice = Val(ps.Fields("Price3").Value & "")
        End If

        If price = "D" Then
            ThisPrice = Val(ps.Fields("Price4").Value & "")
        End If

        If price = "E" Then
            ThisPrice = Val(ps.Fields("Price5").Value & "")
        End If

        If price = "F" Then
            ThisPrice = Val(ps.Fields("Price6").Value & "")
        End If
        ' "CD" first takes Price3 through the "C" branch, then switches to Price4 if Price4 is
        ' higher.
        If Mid(PriceLvl, 1, 2) = "CD" And Val(ps.Fields("Price4").Value & "") > Val(ps.Fields("Price3").Value & "") Then
            ThisPrice = Val(ps.Fields("Price4").Value & "")
        End If
        ' CRefPrice is the retail Price1, or Price2 when RefpriceB is set and the customer's level
        ' is not A; otherwise it is the selected price.
        If Infoset.Fields("PrntRetail").Value = True Then
            CRefPrice = Val(ps.Fields("Price1").Value & "")
            If pbsinfoset.Fields("RefpriceB").Value = True And Left(custset.Fields("PriceLvl").Value & "", 1) <> "A" Then
                CRefPrice = Val(ps.Fields("Price2").Value & "")
            End If
        Else
            CRefPrice = ThisPrice
        End If

        ' For example, Price2 of 20 with "B10" gives 20 * 90 / 100 = 18.
        Cprice = ThisPrice * (100 - CDisc) / 100

        ' For cost-based levels the percentage is added as a markup, so a cost of 10 with "X25"
        ' gives 12.5, and no discount is reported.
        If price = "X" Then 'current cost with discount of all customers
            If Val(ps.Fields("CurrCost").Value & "") >= Val(ps.Fields("LastCost").Value & "") Or pbsinfoset.Fields("CurrentCostAsBase").Value = True Then
                Cprice = Val(ps.Fields("CurrCost").Value & "") * (100 + CDisc) / 100
            Else
                Cprice = Val(ps.Fields("LastCost").Value & "") * (100 + CDisc) / 100
            End If
            If Infoset.Fields("BaseCost").Value = True Then
                Cprice = Val(ps.Fields("CurrCost").Value & "") * (100 + CDisc) / 100
                ' With BaseCost set, the price falls back to Price4 if it exceeds Price4 or
                ' Price5, or is zero.
                If Val(ps.Fields("Price4").Value & "") < Cprice Or Val(ps.Fields("Price5").Value & "") < Cprice Or Cprice = 0 Then
                    Cprice = Val(ps.Fields("Price4").Value & "")
                End If
            End If
            Disc = ""
        End If

        If price = "V" Then
            Cprice = Val(ps.Fields("AveCost").Value & "") * (100 + CDisc) / 100
            Disc = ""
        End If

        If price = "L" Or price = "M" Then 'last cost with discount of all customers
            Cprice = Val(ps.Fields("LastCost").Value & "") * (100 + CDisc) / 100
            Disc = ""
        End If
        If pbsinfoset.Fields("GSTIncPrice").Value = True Then
            Dim TaxRate As Double
            If Not CBool(Trim(UCase(custset.Fields("GSTExempt").Value))) Then
                ' Tax is added only to cost-based levels and only for customers who are not
                ' exempt.
                If price = "X" Or price = "V" Or price = "L" Or price = "M" Then
                    TaxRate = TaxPC(ps.Fields("TaxCode").Value & "", pbsinfoset)
                    Cprice = Cprice * ((100 + TaxRate) / 100)
                End If
            End If
        End If

        CustomerDisc = Disc
        Cprice = Rounding(CDbl(Cprice), 0.01)
        Return CDbl(Cprice)
    End Function

    ''' <summary>
    ''' Every code except "F" yields TaxRateG, including codes other than "G"; "F" yields 0.
    ''' </summary>
    Private Function TaxPC(ByVal TaxCode As String, ByVal PBSInfoset As DAO.Recordset) As Double
        TaxPC = Val(PBSInfoset.Fields("TaxRateG").Value & "")
        If TaxCode = "F" Then TaxPC = 0
        If TaxCode = "G" Then TaxPC = Val(PBSInfoset.Fields("TaxRateG").Value & "")
        Return TaxPC
    End Function

End Class
