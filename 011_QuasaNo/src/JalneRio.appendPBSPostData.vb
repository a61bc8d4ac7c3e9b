' Fetches PBSPost.LOG records newer than those already held in a local backup log and appends them
' to that log. The last uid found in the local log sets the starting point; the records then come
' from the server page over HTTP when serverIP is given, or from getPbsPostData otherwise. The
' result is a string: "Success:" plus the count of lines written, or "!" plus an error message.
Imports System.Data.OleDb
Imports System.IO
Imports System.Web
Imports GemBox.Spreadsheet

Partial Public Class JalneRio
    Friend Function appendPBSPostData(serverIP As String, serverFolder As String, backupFolder As String, Optional maxRec As Double = 100) As String
        Dim tfromuid As Double = 0
        Dim tResponse As String = Nothing
        Dim tData As String = ""
        Dim tPrevData As String = ""
        Dim tQuery As String = ""
        Dim tStr As String
        Dim tDatas As Task

        Try

            If System.IO.Directory.Exists(backupFolder) = False Then System.IO.Directory.CreateDirectory(backupFolder)
            ' Both .mdb files must already be in the backup folder, or nothing is fetched and zero
            ' is reported.
            If System.IO.File.Exists(backupFolder & "/pbs.mdb") = False Or System.IO.File.Exists(backupFolder & "/pbo.mdb") = False Then Return "Success:0"

            Dim tAll As Double = 0
            If System.IO.File.Exists(backupFolder & "/PBSPost.LOG") Then
                Dim tFile1 As IO.StreamReader = IO.File.OpenText(backupFolder & "/PBSPost.LOG")
                Dim tStr1 As String
                Do While tFile1.Peek >= 0
                    tStr1 = tFile1.ReadLine
                    ' Columns 22–31 hold a uid, and the last line with a positive value wins, so a
                    ' final line holding 42 there makes the request start at 43.
                    If Val(Mid(tStr1, 22, 10)) > 0 Then tAll = Val(Mid(tStr1, 22, 10))
                Loop
                tFile1.Close()
            End If
            tfromuid = tAll

            If serverIP > "" Then
                Dim tServerName As String = setProtocol(serverIP) & "/peachonline/peachonlineserver.aspx"
                tQuery = "f=getpbspostdata&folderName=" & serverFolder & "&fileName=PBSPost.LOG&fromuid=" & Str(tfromuid + 1) & "&maxrecords=" & maxRec
                ' The remote call runs on a task so that it can be abandoned after 30 seconds, and
                ' that timeout reaches the caller through the Catch.
                tDatas = Task.Run(Sub() tData = Me.getServerData(tServerName, tQuery, tResponse))
                If tDatas.Wait(TimeSpan.FromMilliseconds(30000)) = False Then Throw New Exception("No response from Server...")
            Else
                tData = Me.getPbsPostData(serverFolder, "PBSPost.LOG", tfromuid + 1, CInt(maxRec))
            End If

            ' A reply starting with "!" is this same error format, so it is raised and passed back
            ' unchanged.
            If Mid(tData, 1, 1) = "!" Then Throw New Exception(tData)

            ' Each CRLF pair becomes Chr(186), so one Split yields whole lines, while a lone LF
            ' stays inside its piece.
            tData = tData.Replace(vbCrLf, Chr(186))

            Dim tStrArray() As String = tData.Split(Chr(186))
            Dim tCount As Integer = 0
            Dim tWritten As Integer = 0
            If tData > "" Then
                If tStrArray.Length > 0 Then
                    ' Appending keeps earlier uids, so the next call resumes after the newest one.
                    Using tFile As New System.IO.FileStream(backupFolder & "/PBSPost.LOG", FileMode.Append, FileAccess.Write, FileShare.ReadWrite)
                        Dim SW As StreamWriter = New StreamWriter(tFile)
                        tStr = ""
                        For tCount = 0 To tStrArray.Length - 1
                            tStr = tStrArray(tCount)
                            If tStr <> "" Then
                                SW.WriteLine(tStr)
                                tWritten += 1
                            End If
                        Next
                        SW.Flush()
                        SW.Close()
                    End Using
                End If
            End If
            ' tWritten counts only the non-blank pieces written to the log. It
            ' stays 0 when no data came back.
            Return "Success:" & Str(tWritten)

        Catch ex As Exception
            ' Errors are returned, not thrown, so callers must check for the leading "!".
            Return "!" & ex.Message
        End Try
    End Function
End Class
