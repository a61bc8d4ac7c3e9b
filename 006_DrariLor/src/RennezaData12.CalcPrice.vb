' Works out a customer's unit price for one stock item from a price-level code and from DAO
' recordsets holding the item, settings and customer rows. CalcPrice takes a sell-price column or
' a cost column from the code's first character. It applies the rest of the code as a percentage:
' a discount on sell prices, a markup on costs. It may add tax to cost-based prices through TaxPC
' and rounds the result to cents. It also sets CRefPrice and CustomerDisc on the instance.
Option Strict Off
Imports System.Web.Services
Imports System.Data.SqlClient
Imports Microsoft.Office.Interop.Access

Partial Friend Class RennezaData12
    '---------------------------------------------
    ' Calculate price of Stockcode based on PriceLvl and Customer and CatsetPrice
    '---------------------------------------------
    Private Function CalcPrice(ByVal PriceLvl As String, ByVal Cprice As String, ByVal Infoset As Dao.Recordset, ByVal ps As Dao.Recordset, ByVal custset As Dao.Recordset, ByVal pbsinfoset As Dao.Recordset, ByVal custprceset As Dao.Recordset) As Double
        ' Set for codes starting with a digit, cleared for cost-based codes, and copied to the
        ' instance field at the end.
        Dim CustomerDisc As String = ""
        Dim Disct As Double
        Dim basep As String
        'set as starting point
        Cprice = 0
        'test for customer a combo i.e. Customer LVL & CustomerDisc
        basep = Mid(PriceLvl, 1, 1)
        ' Takes up to five characters after the first as the percentage, so "B10" gives letter B
        ' and 10.
        Disct = Val(Mid(PriceLvl, 2, 5))
        'disct is % discount
        'test for combination of A5 0.21
        If Val(Mid(PriceLvl, 1, 1)) > 0 Then
            ' A code starting with a nonzero digit is read whole as the percentage, so "5" gives
            ' 5; its letter then matches no column and Price1 is used.
            Disct = Val(Mid(PriceLvl, 1, 5))
            CustomerDisc = Trim(Mid(PriceLvl, 1, 5))
        End If
        'set to start
        Dim newprice As Double
        ' Pricing Conversion to V8.1 NOT set to Disct value
        newprice = Val(ps.Fields.Item("Price1").Value & "")
        ' Letters A to F pick Price1 to Price6; any other letter keeps the Price1 default.
        If (basep = "A") Then
            newprice = Val(ps.Fields.Item("Price1").Value & "")
        End If
        If (basep = "B") Then
            newprice = Val(ps.Fields.Item("Price2").Value & "")
        End If
        If (basep = "C") Then
            newprice = Val(ps.Fields.Item("Price3").Value & "")
        End If
        If (basep = "D") Then
            newprice = Val(ps.Fields.Item("Price4").Value & "")
        End If
        If (basep = "E") Then
            newprice = Val(ps.Fields.Item("Price5").Value & "")
        End If
        If (basep = "F") Then
            newprice = Val(ps.Fields.Item("Price6").Value & "")
        End If
        ' For "CD" the higher of Price3 and Price4 is the base.
        If Mid(PriceLvl, 1, 2) = "CD" And Val(ps.Fields.Item("Price4").Value & "") > Val(ps.Fields.Item("Price3").Value & "") Then
            newprice = Val(ps.Fields.Item("Price4").Value & "")
        End If

        'Pricing Conversion to V8.1 Set reference price for exclusive GST
        If Infoset.Fields.Item("PrntRetail").Value = True Then
            ' With retail printing on, the reference price is Price1, or Price2 when RefpriceB is
            ' set and the customer's own level does not start with A.
            CRefPrice = Val(ps.Fields.Item("Price1").Value & "")
            If pbsinfoset.Fields.Item("RefpriceB").Value = True And (Left(CStr(custset.Fields.Item("PriceLvl").Value & ""), 1) <> "A") Then
                CRefPrice = ps.Fields.Item("Price2").Value & ""
            End If
        Else
            CRefPrice = newprice
        End If

        ' Discount on the chosen sell price: "B10" with Price2 = 50 gives 50 × 90 / 100 = 45.
        Cprice = CStr(newprice * (100 - Disct) / 100)

        ' Cost-based codes replace the sell price and add the percentage as a markup.
        If (basep = "X") Then
            ' Uses the current cost when it is not below the last cost or the settings say so:
            ' "X20" with CurrCost 10 and LastCost 8 gives 12.
            If Val(ps.Fields.Item("CurrCost").Value & "") >= Val(ps.Fields.Item("LastCost").Value & "") _
                Or pbsinfoset.Fields.Item("CurrentCostAsBase").Value = True Then
                Cprice = Val(ps.Fields.Item("CurrCost").Value & "") * (100 + Disct) / 100
            Else
                Cprice = Val(ps.Fields.Item("LastCost").Value & "") * (100 + Disct) / 100
            End If
            ' BaseCost marks up the current cost only, then falls back to Price4 if Price4 or
            ' Price5 is below it or it comes out zero.
            If Infoset.Fields.Item("BaseCost").Value = True Then
                Cprice = Val(ps.Fields.Item("CurrCost").Value & "") * (100 + Disct) / 100
                If Val(ps.Fields.Item("Price4").Value & "") < Cprice Or Val(ps.Fields.Item("Price5").Value & "") < Cprice Or Cprice = 0 Then
                    Cprice = Val(ps.Fields.Item("Price4").Value & "")
                End If
            End If
            CustomerDisc = ""
        End If

        If (basep = "V") Then
            Cprice = Val(ps.Fields.Item("AveCost").Value & "") * (100 + Disct) / 100
            CustomerDisc = ""
        End If

        If (basep = "L") Or (basep = "M") Then
            Cprice = Val(ps.Fields.Item("LastCost").Value & "") * (100 + Disct) / 100
            CustomerDisc = ""
        End If
        ' Tax is added only to cost-based prices, and only for customers not marked exempt.
        If pbsinfoset.Fields.Item("GSTIncPrice").Value = True Then
            Dim TaxRate As Double
            If Not CBool(Trim(UCase(custset.Fields.Item("GSTExempt").Value))) Then
                'not Exempt
                If (basep = "X") Or (basep = "V") Or (basep = "L") Or (basep = "M") Then
                    'cost basis pricing 
                    TaxRate = TaxPC(CStr(ps.Fields.Item("TaxCode").Value & ""), pbsinfoset)
                    Cprice = Cprice * ((100 + TaxRate) / 100)
                End If
            End If
        End If
        ' Stores the discount code for callers to read; it is blank for cost-based codes.
        Me.CustomerDisc = CustomerDisc
        Cprice = Rounding(Cprice, 0.01)
        Return Cprice
    End Function
    ''' <summary>
    ''' Returns the TaxRateG percentage for any code except F, which gives zero.
    ''' </summary>
    Private Function TaxPC(ByVal TaxCode As String, ByVal PBSInfoset As Dao.Recordset) As Double
        Dim Taxpercent As Double
        Taxpercent = Val(PBSInfoset.Fields.Item("TaxRateG").Value & "")
        If TaxCode = "F" Then Taxpercent = 0
        If TaxCode = "G" Then Taxpercent = Val(PBSInfoset.Fields.Item("TaxRateG").Value & "")
        Return Taxpercent
    End Function

End Class
