''' <summary>
''' Event arguments that wrap a returned data string, marking it failed when it starts with "!", and
''' record its function name, character length and call duration.
''' </summary>
Public Class PBSEventArgs
    Inherits EventArgs
    Public DataSuccess As Boolean
    Public Data As String
    Public DataFunction As String
    Public DataLength As Double
    Public DataDuration As Double

    Public Sub New(strData As String, strFunctionName As String, callDuration As Double)
        ' Mid is 1-based, so this tests the first character; an empty string gives "", which
        ' counts as success.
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
