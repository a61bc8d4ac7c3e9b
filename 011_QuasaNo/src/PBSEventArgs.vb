' Wraps the result text of a named call, with its length and duration, for event handlers, and
' marks the call failed when the text starts with "!".
Imports System.Web

Public Class PBSEventArgs
    Inherits System.EventArgs

    Public DataSuccess As Boolean
    Public Data As String
    Public DataFunction As String
    Public DataLength As Double
    Public DataDuration As Double

    Public Sub New(ByVal strData As String, ByVal strFunctionName As String, callDuration As Double)

        ' Empty data also counts as success, since Mid then returns an empty string.
        If Mid(strData, 1, 1) <> "!" Then
            DataSuccess = True
        Else
            DataSuccess = False

        End If

        Data = strData
        DataFunction = strFunctionName
        DataLength = Data.Length

        DataDuration = callDuration
    End Sub

End Class
