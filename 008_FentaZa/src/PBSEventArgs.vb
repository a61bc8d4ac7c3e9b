''' <summary>
''' Progress event data of the report routines: the data engine's PBSEventArgs and the form that asked.
''' </summary>
Public Class PBSEventArgs
    Inherits QuasaNo.PBSEventArgs
    Public FormName As String

    Public Sub New(ByVal strData As String, ByVal strFunctionName As String, ByVal callDuration As Double)
        MyBase.New(strData, strFunctionName, callDuration)
    End Sub
End Class
