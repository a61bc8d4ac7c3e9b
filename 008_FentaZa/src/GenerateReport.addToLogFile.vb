' Appends each message as one timestamped line to a log file in the application's base directory,
' and a shared lock keeps concurrent callers in order. Any failure is swallowed, so logging never
' raises an error to the caller.
Option Compare Text

Imports System
Imports System.Linq
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.IO
Imports GemBox.Spreadsheet


Partial Public Class GenerateReport

    Friend Shared ReadOnly logFileLock As New Object()

    Sub addToLogFile(ByVal msg As String)
        ' A Nothing message also equals "" in Visual Basic and is skipped.
        If msg = "" Then
            Exit Sub
        End If
        Try
            Dim FilePath As String = System.AppDomain.CurrentDomain.BaseDirectory + "PbsV12Log.txt"
            SyncLock logFileLock
                Dim fs As New FileStream(FilePath, FileMode.Append, FileAccess.Write, FileShare.Read)
                Dim s As New StreamWriter(fs)
                Try
                    ' Line breaks become spaces so each message stays on one log line.
                    msg = msg.Replace(vbLf, " ").Replace(vbCr, " ")
                    s.WriteLine("# " & Now() & " : " & msg)
                Catch ex As Exception
                End Try
                s.Close()
                fs.Close()
            End SyncLock
        Catch ex As Exception
            Dim exp As Exception = ex
        End Try
    End Sub

End Class
