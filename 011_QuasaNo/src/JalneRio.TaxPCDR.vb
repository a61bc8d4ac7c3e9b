' Returns a tax rate for a code, read from the first row of the given table, or zero for code F.
Option Strict Off
Imports System.Data.SqlClient
Imports GemBox.Spreadsheet
Imports System.Web
Imports System.Web.Services
Imports Microsoft.Reporting.WebForms
Partial Public Class JalneRio

    Private Function TaxPCDR(ByVal TaxCode As String, ByVal dtPBSInfo As DataTable) As Double
        ' Every code except F keeps this TaxRateG value. A null or non-numeric cell yields 0
        ' through Val, and a table with no rows throws.
        TaxPCDR = Val(dtPBSInfo.Rows(0).Item("TaxRateG") & "")
        If TaxCode = "F" Then
            TaxPCDR = 0
        End If
        If TaxCode = "G" Then
            TaxPCDR = Val(dtPBSInfo.Rows(0).Item("TaxRateG") & "")
        End If
    End Function

End Class
