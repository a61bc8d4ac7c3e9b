''' <summary>
''' Module-wide shared values, including a running flag that decides whether closing is allowed.
''' </summary>
Public Module share

    Public share_dbLocation As String = ""
    Public share_serverIP As String = ""
    Public share_processIsRunning As Boolean = False

    Public Function canICloseYN() As Boolean

        ' Closing is refused while the flag is set; it starts False, so closing is allowed by
        ' default.
        If share_processIsRunning Then
            Return False
        Else
            Return True
        End If

    End Function

End Module
