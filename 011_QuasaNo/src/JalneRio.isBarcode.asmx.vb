' Checks whether a string looks like a barcode, meaning it is 8 to 14 characters long and every
' character is a digit.
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Web
Imports System.Data.SqlClient
Imports System.Math
Imports Microsoft.Reporting.WebForms
Imports GemBox.Spreadsheet

Partial Public Class JalneRio
    Inherits System.Web.Services.WebService

    Private Function isBarcode(ByVal s As String) As Boolean
        'checks if the given string is a barcode
        Dim totest As Integer
        Dim result As Boolean = False
        ' Len gives 0 for Nothing, so null or empty input yields False. A 13-digit string passes
        ' this check and then has each character tested.
        If Len(s) >= 8 And Len(s) <= 14 Then
            result = True
            For totest = 1 To Len(s)
                If Mid(s, totest, 1) < "0" Or Mid(s, totest, 1) > "9" Then
                    result = False
                    ' Exit Function returns the function's never-assigned implicit value, which is
                    ' False.
                    Exit Function
                End If
            Next
        End If
        Return result
    End Function

End Class
