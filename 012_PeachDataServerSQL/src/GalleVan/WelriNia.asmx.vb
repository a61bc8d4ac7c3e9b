' Converts a cost into a retail price using a markup percentage found in a pricing recordset keyed
' by customer code, product group and subgroup. Both functions run a cascade of DAO Seek calls to
' find a pricing row, apply the markup from its disc field, optionally add tax via TaxPC, then
' round. CalcMU reads group, subgroup, tax code and the fixed-price flag from a product row, while
' CalcNewPartMU takes group and subgroup as arguments. Seek needs PrceSet's current index to cover
' those three keys in that order.
Option Strict Off
Option Explicit On
Imports PeachDataServerSQL
Imports System
Imports System.Data.Odbc
Imports System.Data.OleDb
Imports System.Web
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports Microsoft.Office.Interop
Imports System.Math
Imports Microsoft.VisualBasic
Imports System.ServiceModel
Imports Microsoft.Office.Interop.Word
Imports System.Security.Cryptography
Imports System.Web.HttpServerUtility
Partial Public Class WelriNia
    Inherits QuasaNo.JalneRio

    ''' <summary>
    ''' Returns 0 for an empty customer code, no matching pricing row, a fixed-price product, or a
    ''' disc code that is not a markup.
    ''' </summary>
    Private Function CalcMU(ByVal PriceAsCustCode As String, ByVal MCost As Double, ByVal Roundto90 As Boolean, ByVal Prodset As Microsoft.Office.Interop.Access.Dao.Recordset, ByVal PrceSet As Microsoft.Office.Interop.Access.Dao.Recordset, ByVal pbsinfoset As Microsoft.Office.Interop.Access.Dao.Recordset)
        Dim RetailPrice, ThisDisc As Double
        RetailPrice = 0 : ThisDisc = 0
        If PriceAsCustCode > "" Then
            Dim g, SG As String
            g = Trim$(Prodset.Fields("GrpCode").Value & "") : SG = Trim$(Prodset.Fields("SubGroup").Value & "")
            ' Falls back in order: exact subgroup, then "00" only when the subgroup is blank, then
            ' empty string, then Null, stopping at the first match.
            PrceSet.Seek("=", PriceAsCustCode, g, SG)
            If PrceSet.NoMatch And SG = "" Then
                SG = "00"
                PrceSet.Seek("=", PriceAsCustCode, g, SG)
            End If
            If PrceSet.NoMatch Then
                PrceSet.Seek("=", PriceAsCustCode, g, "")
            End If
            If PrceSet.NoMatch Then
                PrceSet.Seek("=", PriceAsCustCode, g, DBNull.Value)
            End If
            If Not PrceSet.NoMatch Then
                ' Only disc codes whose first letter sorts after "F" are markups, so "D10" or "25"
                ' leave the price at 0.
                If Prodset.Fields("Fixprice").Value = False And UCase$(Mid$(PrceSet.Fields("disc").Value & "", 1, 1)) > "F" Then
                    ThisDisc = Val(Mid$(PrceSet.Fields("disc").Value & "", 2, 10))
                    ' With disc "M25" and MCost 40, ThisDisc is 25 and RetailPrice is 40 * 125 /
                    ' 100 = 50.
                    RetailPrice = MCost * (100 + ThisDisc) / 100
                    If pbsinfoset.Fields("GSTIncPrice").Value = True Then
                        ' TaxPC's result is taken as a percentage, so "15" turns 50 into 57.5.
                        Dim tp As String = TaxPC(Prodset.Fields("TaxCode").Value & "", pbsinfoset)
                        RetailPrice = RetailPrice * (100 + CDbl(tp)) / 100
                    End If
                    ' The 0.9 step applies only when 90cRoundFrom is positive and the price
                    ' exceeds it.
                    If Roundto90 Then
                        If Val(pbsinfoset.Fields("90cRoundFrom").Value & "") > 0 Then
                            If Val(RetailPrice) > Val(pbsinfoset.Fields("90cRoundFrom").Value & "") Then
                                RetailPrice = Rounding(RetailPrice, 0.9)
                            End If
                        End If
                    Else
                        RetailPrice = Rounding(RetailPrice, 0.01)
                    End If
                    ' Runs on every path, so 0.01 rounding is always the last step.
                    RetailPrice = Rounding(RetailPrice, 0.01)
                End If
            End If
        End If
        Return RetailPrice
    End Function
    ''' <summary>
    ''' Prices a part that has no product row, so there is no fixed-price check.
    ''' </summary>
    Private Function CalcNewPartMU(ByVal PriceAsCustCode As String, ByVal MCost As Double, ByVal Roundto90 As Boolean, ByVal GrpCode As String, ByVal SubGroup As String, ByVal PrceSet As Microsoft.Office.Interop.Access.Dao.Recordset, ByVal pbsinfoset As Microsoft.Office.Interop.Access.Dao.Recordset)
        Dim RetailPrice, ThisDisc As Double
        RetailPrice = 0 : ThisDisc = 0
        If PriceAsCustCode > "" Then
            PrceSet.Seek("=", PriceAsCustCode, GrpCode, SubGroup)
            If PrceSet.NoMatch And SubGroup = "" Then
                SubGroup = "00"
                PrceSet.Seek("=", PriceAsCustCode, GrpCode, SubGroup)
            End If
            If PrceSet.NoMatch Then
                PrceSet.Seek("=", PriceAsCustCode, GrpCode, "")
            End If
            If PrceSet.NoMatch Then
                PrceSet.Seek("=", PriceAsCustCode, GrpCode, DBNull.Value)
            End If
            If Not PrceSet.NoMatch Then
                If UCase(Mid$(PrceSet.Fields("disc").Value & "", 1, 1)) > "F" Then
                    ThisDisc = Val(Mid$(PrceSet.Fields("disc").Value & "", 2, 10))
                    RetailPrice = MCost * (100 + ThisDisc) / 100
                    If pbsinfoset.Fields("GSTIncPrice").Value = True Then
                        ' Always uses tax code "G" rather than a product's own tax code.
                        Dim tp As String = TaxPC("G", pbsinfoset)
                        RetailPrice = RetailPrice * (100 + CDbl(tp)) / 100
                    End If
                    If Roundto90 Then
                        If Val(pbsinfoset.Fields("90cRoundFrom").Value & "") > 0 Then
                            If Val(RetailPrice) > Val(pbsinfoset.Fields("90cRoundFrom").Value & "") Then
                                RetailPrice = Rounding(RetailPrice, 0.9)
                            End If
                        End If
                    Else
                        RetailPrice = Rounding(RetailPrice, 0.01)
                    End If
                    RetailPrice = Rounding(RetailPrice, 0.01)
                End If
            End If
        End If
        Return RetailPrice
    End Function

End Class
