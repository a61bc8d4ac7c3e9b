' Converts loosely formatted text or database values into numbers and booleans, and appends
' timestamped messages to a log file in the application's base directory, retrying when the file
' cannot be opened.
Imports System.Data.SqlClient
Partial Class RennezaData


    Public Shared Function fnVal(ByVal v As String) As Double
        If IsDBNull(v) Then
            Return 0
        End If
        If v = "" Then
            Return 0
        End If
        ' Currency signs and thousands separators are stripped so Val reads the whole amount:
        ' "$1,234.50" becomes "1234.50", giving 1234.5.
        v = v.Replace("$", "").Replace(",", "")
        Return Val(v)
    End Function

    Public Shared Function fnTrue(ByVal value As Object) As Boolean
        If TypeOf (value) Is Boolean Then Return value
        value = Trim(value & "")
        ' Case is ignored, and -1 is VB's numeric True; "1" and any other text give False.
        If Val(value) = -1 Or LCase(value) = "true" Or LCase(value) = "t" Or LCase(value) = "y" Or LCase(value) = "yes" Then
            Return True
        Else
            Return False
        End If
    End Function

    Friend Function LogSteps(ByVal callerFunction As String, ByVal errMsg As String)
        Dim ind As Integer = 0
        While True
            ind = ind + 1
            ' At most 20 tries with 50 ms pauses, about one second, after which the message is
            ' dropped and True is still returned.
            If ind > 20 Then Exit While

            Try
                Using fs As New IO.FileStream(System.AppDomain.CurrentDomain.BaseDirectory & "OWSLogSteps.log", IO.FileMode.Append, IO.FileAccess.Write, IO.FileShare.Read)
                    Dim SW As New IO.StreamWriter(fs)
                    SW.WriteLine(Now.ToString("dd/MMM/yyyy:HH:mm:ss") + " : " + callerFunction + " : " & errMsg)
                    SW.Flush()
                    SW.Close()
                    Exit While
                End Using
            Catch ex As Exception
                Threading.Thread.Sleep(50)
            End Try
        End While
        Return True
    End Function
End Class
