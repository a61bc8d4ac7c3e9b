' Works out a marked-up selling price from a cost for a customer price code, using a markup row
' looked up in a price table keyed on price code, group and subgroup. Both functions follow the
' same path. They seek the row with fallbacks on the subgroup, read a percentage from the disc
' field when its first letter sorts after "F", and apply it to the cost. Then they optionally add
' tax and round the result. CalcMU reads group, subgroup, fixed-price flag and tax code from the
' current product record, while CalcNewPartMU takes group and subgroup as arguments and uses tax
' code "G". DAO Seek needs PrceSet to be a table-type recordset whose current index covers these
' three keys.
Option Strict Off
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System
Imports Microsoft.Office.Interop
Imports System.Net.Mail
Imports System.IO.Ports
Imports System.Math
Imports System.Threading.Thread
Imports System.IO.Compression
Imports Microsoft.Reporting.WebForms.ReportServerException
Imports Microsoft.Office.Interop.Access
Imports System.Printing
Imports GemBox.Spreadsheet
Imports Microsoft.Office.Interop.Access.Dao
Imports Microsoft.Office.Interop.Excel
Partial Public Class JalneRio
    Inherits System.Web.Services.WebService

    ''' <summary>
    ''' Prodset must already be positioned on the product being priced, since its group, subgroup,
    ''' Fixprice and TaxCode fields are read directly.
    ''' </summary>
    Private Function CalcMU(ByVal PriceAsCustCode As String, ByVal MCost As Double, ByVal Roundto90 As Boolean, ByVal Prodset As Microsoft.Office.Interop.Access.Dao.Recordset, ByVal PrceSet As Microsoft.Office.Interop.Access.Dao.Recordset, ByVal pbsinfoset As Microsoft.Office.Interop.Access.Dao.Recordset)
        Dim Spgroup As String
        Dim GrpCode As String
        Dim marginfactor As Double
        Dim MarginDisc As Double
        Dim TaxPercent As String
        marginfactor = 0
        MarginDisc = 0
        ' An empty price code skips the lookup, so the result stays 0.
        If PriceAsCustCode > "" Then
            GrpCode = Trim(Prodset!GrpCode & "")
            Spgroup = Trim(Prodset!SubGroup & "")
            PrceSet.Seek("=", PriceAsCustCode, GrpCode, Spgroup)
            ' The "00" retry happens only for a blank subgroup. The empty-string and Null retries
            ' below run for any subgroup still unmatched, so "A1" with no row falls back to a
            ' group-level row.
            If PrceSet.NoMatch And Spgroup = "" Then
                Spgroup = "00"
                PrceSet.Seek("=", PriceAsCustCode, GrpCode, Spgroup)
            End If
            If PrceSet.NoMatch Then
                PrceSet.Seek("=", PriceAsCustCode, GrpCode, "")
            End If
            If PrceSet.NoMatch Then
                PrceSet.Seek("=", PriceAsCustCode, GrpCode, DBNull.Value)
            End If
            If Not PrceSet.NoMatch Then
                ' Fixed-price products get no markup. With disc "M25", "M" sorts after "F", so 25
                ' is read; a disc starting with "A" to "F", a digit, or an empty disc leaves the
                ' result at 0.
                If Prodset!Fixprice = False And UCase(Mid$(PrceSet!disc & "", 1, 1)) > "F" Then
                    MarginDisc = Val(Mid$(PrceSet!disc & "", 2, 10))
                    marginfactor = MCost * (100 + MarginDisc) / 100
                    If pbsinfoset!GSTIncPrice = True Then
                        TaxPercent = TaxPC(Prodset!TaxCode & "", pbsinfoset)
                        marginfactor = marginfactor * (100 + TaxPercent) / 100
                    End If
                    If Roundto90 Then
                        ' The 90c rounding applies only when the threshold setting is positive and
                        ' the price exceeds it; the 0.01 rounding below always follows.
                        If Val(pbsinfoset.Fields("90cRoundFrom").Value & "") > 0 Then
                            If Val(marginfactor) > Val(pbsinfoset.Fields("90cRoundFrom").Value & "") Then marginfactor = Rounding(marginfactor, 0.9)
                        End If
                    Else
                        marginfactor = Rounding(marginfactor, 0.01)
                    End If
                    marginfactor = Rounding(marginfactor, 0.01)
                End If
            End If
        End If
        Return marginfactor
    End Function


    ''' <summary>
    ''' Differs from CalcMU only in taking group and subgroup as arguments, skipping the Fixprice
    ''' check and always using tax code "G".
    ''' </summary>
    Private Function CalcNewPartMU(ByVal PriceAsCustCode As String, ByVal MCost As Double, ByVal Roundto90 As Boolean, ByVal GrpCode As String, ByVal SubGroup As String, ByVal PrceSet As Microsoft.Office.Interop.Access.Dao.Recordset, ByVal pbsinfoset As Microsoft.Office.Interop.Access.Dao.Recordset)
        Dim marginfactor As Double
        Dim MarginDisc As Double
        Dim TaxPercent As String
        marginfactor = 0
        MarginDisc = 0
        If PriceAsCustCode > "" Then
            PrceSet.Seek("=", PriceAsCustCode, GrpCode, SubGroup)
            ' SubGroup is passed ByVal, so setting it to "00" changes only the local copy.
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
                If UCase(Mid$(PrceSet!disc & "", 1, 1)) > "F" Then
                    MarginDisc = Val(Mid$(PrceSet!disc & "", 2, 10))
                    marginfactor = MCost * (100 + MarginDisc) / 100
                    If pbsinfoset!GSTIncPrice = True Then
                        TaxPercent = TaxPC("G", pbsinfoset)
                        marginfactor = marginfactor * (100 + TaxPercent) / 100
                    End If
                    If Roundto90 Then
                        If Val(pbsinfoset.Fields("90cRoundFrom").Value & "") > 0 Then
                            If Val(marginfactor) > Val(pbsinfoset.Fields("90cRoundFrom").Value & "") Then marginfactor = Rounding(marginfactor, 0.9)
                        End If
                    Else
                        marginfactor = Rounding(marginfactor, 0.01)
                    End If
                    marginfactor = Rounding(marginfactor, 0.01)
                End If
            End If
        End If
        ' Returns 0 when no price row matches or the disc code is not a markup.
        Return marginfactor
    End Function


End Class
