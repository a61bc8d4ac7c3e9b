''' <summary>
''' Holds settings and batch counters shared by the whole program, plus two helpers: one appends
''' timestamped lines to a log beside the executable, the other returns a database version from
''' whether a marker file exists.
''' </summary>
Module Share

    Friend maxRecordsToSend As Integer = 1000
    Friend firstPbstransBatchNo As Double = 0
    Friend lastPbstransBatchNo As Double = 0
    Friend dbPwd As String = "<DB_PASSWORD>"

    Friend PbsDate As String
    Friend StoreCode As String
    Friend StoreName As String
    Friend ServerIP As String
    Friend ServerLocation As String
    Friend WebRefFileLcn As String
    Friend DBLocation As String

    Friend Sub WriteLog(strMessage As String, isError As Boolean)
        Try

            ' Append mode means each call adds one line, and any failure, such as a locked file,
            ' is swallowed so the message is lost.
            Dim fStream As New System.IO.FileStream(Application.StartupPath & "\SendSales.pbs", IO.FileMode.Append)
            Dim wStream As New System.IO.StreamWriter(fStream)

            wStream.WriteLine(Now.ToString & " : " & strMessage)

            wStream.Close()
            fStream.Close()

        Catch ex As Exception
        End Try
    End Sub

    Friend Function accessVersion() As Integer
        ' Only the file's presence decides the result, and its contents are never read.
        If System.IO.File.Exists(AppDomain.CurrentDomain.BaseDirectory & "DBVersion12.ini") Then
            Return 12
        End If
        Return 2
    End Function
End Module
