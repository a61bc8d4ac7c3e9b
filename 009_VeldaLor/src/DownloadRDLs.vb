' Brings report definition files in the store folder up to date with a server list. checkRDLFiles
' asks pbsData for the list, and DataCallResult handles both that reply and each file reply. The
' two are told apart by the tag passed as getData's third argument, which returns as DataFunction:
' "getrdlfilelist~<function>" for the list, the bare file name for a file. Missing or older local
' files are requested, and progress goes out through DownloadRDLsEvents as "show:Downloading N"
' and finally "close", driven by the shared filesToDownload counter.
Option Compare Text
Imports FentaZa
Imports System.Windows.Forms
Imports System.IO

Public Class DownloadRDLs

    Public RDLRptPath As String = "./Reports"
    Private WithEvents pbsData As New PbsAsyncData

    Public Event DownloadRDLsEvents(ByVal Status As String)


    ''' <summary>
    ''' Counts requests still outstanding. It goes up per request and down per saved or refused
    ''' file, and "close" is raised once it drops below 1. It is never reset between calls.
    ''' </summary>
    Dim filesToDownload As Integer = 0

    ''' <summary>
    ''' fct(1) is the data function and must exist; fct(3) overrides the report path when present,
    ''' and the path is reset each call so an earlier override does not linger.
    ''' </summary>
    Public Sub checkRDLFiles(fct() As String)

        Dim fn As String
        Dim dataFunction As String = LCase(fct(1))
        RDLRptPath = "./Reports"
        If fct.Length >= 4 Then RDLRptPath = fct(3)

        fn = "f=getrdlfilelist&rpt=" & RDLRptPath
        ' The data function rides in the tag after "~" so the list reply can reuse it for the file
        ' requests it issues.
        pbsData.getData(dataFunction, fnKey(fn), "getrdlfilelist~" & dataFunction)
    End Sub
    Private Sub DataCallResult(sender As Object, e As PBSEventArgs) Handles pbsData.DataCall_Completed
        ' A reply fails when DataSuccess is false or its data starts with "!"; a failed file reply
        ' still decrements the counter so "close" can still be raised.
        If e.DataSuccess = False Or Mid(e.Data, 1, 1) = "!" Then
            MsgBox("Error:" & e.DataFunction & " : " & e.Data)
            If InStr(LCase(e.DataFunction), ".rdl") > 0 Then
                filesToDownload -= 1
                If filesToDownload < 1 Then RaiseEvent DownloadRDLsEvents("close")
            End If
            Exit Sub
        End If

        If InStr(LCase(e.DataFunction), "getrdlfilelist") > 0 Then
            Dim results As String = e.Data
            Dim jj As Integer = 0
            ' Names beginning with these prefixes, compared after UCase, are never downloaded.
            Dim ignoreList() As String = "P_,C_,S_,T_".Split(",")
            Dim strfileName As String = ""
            Dim localfileName As String = ""
            Dim strlastModified As String = ""
            Dim dataFunction As String = e.DataFunction.Split("~")(1)
            If results > "" Then
                With NetObj.CreateDataTableFromDX(results)
                    For jj = 0 To .Rows.Count - 1
                        ' Stops issuing requests while 200 are outstanding; rows past that point
                        ' are skipped for this list.
                        If filesToDownload < 200 Then
                            strfileName = .Rows(jj)("RDLFileName")
                            If Not ignoreList.Contains(Mid(UCase(strfileName), 1, 2)) AndAlso IsInStoreFolder(strfileName) Then
                                localfileName = GlobalSettings.storeFolder & "\" & .Rows(jj)("RDLFileName")
                                strlastModified = .Rows(jj)("LastModified")

                                If File.Exists(localfileName) Then
                                    Dim fi As New System.IO.FileInfo(localfileName)
                                    ' Both sides are compared as text; the order is chronological
                                    ' only when LastModified uses the same 14-digit yyyyMMddHHmmss
                                    ' form.
                                    If Format(fi.LastWriteTime, "yyyyMMddHHmmss") < strlastModified Then

                                        Dim fnlocal As String
                                        fnlocal = "f=getrdlfile&rpt=" & RDLRptPath & "/" & strfileName
                                        ' Tagging with the bare file name routes the reply to the
                                        ' ".rdl" branch, which saves it under that name.
                                        pbsData.getData(dataFunction, fnKey(fnlocal), strfileName)
                                        filesToDownload += 1
                                    End If
                                Else
                                    ' no file locally, download file
                                    Dim fnlocal As String
                                    fnlocal = "f=getrdlfile&rpt=" & RDLRptPath & "/" & strfileName
                                    pbsData.getData(dataFunction, fnKey(fnlocal), strfileName)
                                    filesToDownload += 1

                                End If
                            End If
                        End If
                    Next
                    If filesToDownload > 0 Then
                        RaiseEvent DownloadRDLsEvents("show:Downloading " & CStr(filesToDownload))
                        Application.DoEvents()
                    End If
                End With
            End If


        End If
        If InStr(LCase(e.DataFunction), ".rdl") > 0 Then
            Dim fn As String = e.DataFunction
            Dim dx As String = e.Data
            Dim OutFile As FileStream
            ' Containment is checked again because the file name now comes from the reply's tag.
            If Not IsInStoreFolder(fn) Then Exit Sub
            If File.Exists(GlobalSettings.storeFolder & "\" & fn) Then File.Delete(GlobalSettings.storeFolder & "\" & fn)
            OutFile = New FileStream(GlobalSettings.storeFolder & "\" & fn, FileMode.Create, FileAccess.Write, FileShare.Read)
            ' The reply text is written as-is through a StreamWriter; closing the writer before
            ' the stream flushes it.
            Dim sw As New StreamWriter(OutFile)

            sw.Write(dx)
            sw.Close()
            OutFile.Close()
            filesToDownload -= 1
            RaiseEvent DownloadRDLsEvents("show:Downloading " & CStr(filesToDownload))
            If filesToDownload < 1 Then RaiseEvent DownloadRDLsEvents("close")
            Application.DoEvents()

        End If
    End Sub

    ''' <summary>
    ''' Resolves the folder with a trailing separator and folder plus name to full paths. The name
    ''' is accepted only if the result starts with the folder path, ignoring case, and is longer
    ''' than it, so "..\x" or a name resolving to the folder itself is refused; any path exception
    ''' also yields False.
    ''' </summary>
    Private Function IsInStoreFolder(ByVal fileName As String) As Boolean
        Try
            Dim baseDir As String = Path.GetFullPath(GlobalSettings.storeFolder & "\")
            Dim target As String = Path.GetFullPath(GlobalSettings.storeFolder & "\" & fileName)
            Return target.StartsWith(baseDir, StringComparison.OrdinalIgnoreCase) AndAlso target.Length > baseDir.Length
        Catch ex As Exception
            Return False
        End Try
    End Function

End Class
