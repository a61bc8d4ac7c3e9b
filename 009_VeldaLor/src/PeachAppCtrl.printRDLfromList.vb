' Runs queued print jobs one at a time, routes status strings from the report, preview and
' control-panel objects, checks and applies client updates, and keeps the status bar and browser
' tabs in step. printRDLfromList takes the head of printingList, a "~"-separated job string, and
' hands its fields to one of three printer objects on the thread pool. printingStatus stays True
' until that printer's result event removes the head, clears the flag and calls printRDLfromList
' again, which chains the queue. The other event handlers split their status text on ":" or "~",
' act on the first field, and use Invoke to open PDF and spreadsheet previews on the UI thread.
' checkWebServerV12Version compares the local and server version files and, on any difference,
' downloads an update package, unpacks it and swaps files in the startup folder, while
' showVBMessage and closeVBMessage go through thread-marshalling helpers so events from worker
' threads can update the status bar.
Option Compare Text
Imports DotNetBrowser
Imports DotNetBrowser.WinForms
Imports System.IO
Imports System.Threading
Imports System.Data.OleDb

Imports System.IO.StringReader
Imports System.Globalization
Imports Microsoft.Reporting.WinForms
Imports System.Data.Common
Imports System.Net.Mail
Imports GemBox.Spreadsheet
Imports System.Xml.Serialization

Partial Public Class PeachAppCtrl
    Inherits UserControl

    ''' <summary>
    ''' Shown tab 1's view: closeWebPage reloads the start URL in it rather than removing it.
    ''' </summary>
    Private browserView1 As WinFormsBrowserView

    ''' <summary>
    ''' True from the moment a job is handed to a printer until that printer's result event clears
    ''' it, so at most one job runs at a time.
    ''' </summary>
    Private printingStatus As Boolean

#Region "SilentPrinting"
    ''' <summary>
    ''' Starts the job at the head of printingList. The head is only removed by the result handlers,
    ''' so the same item stays first while it prints.
    ''' </summary>
    Private Sub printRDLfromList()
        ' Called again by every result handler and possibly by new requests, so this guard stops a
        ' second job starting while one is in flight.
        If printingStatus Then Exit Sub
        ' An empty queue does nothing and leaves printingStatus False.
        If printingList.Count > 0 Then
            printingStatus = True
            ' Each item is a "~"-separated string whose first field names the kind of job. The
            ' whole field array is passed as the work item's state.
            Dim db As String = CStr(printingList(0))
            Dim separatedDBfields As String() = db.Split(New Char() {"~"c})
            If separatedDBfields(0) = "printtrans" Then
                ' The count shown includes the job about to start.
                showVBMessage("Print Queue :" & printingList.Count)
                Application.DoEvents()
                ' The culture is set on the calling thread before the job is queued.
                Dim currentCulture As New CultureInfo("en-AU")
                Thread.CurrentThread.CurrentCulture = currentCulture
                Thread.CurrentThread.CurrentUICulture = currentCulture
                'Setup Culture for 1 decimal place calculations
                System.Threading.ThreadPool.QueueUserWorkItem(New System.Threading.WaitCallback(AddressOf silentPrintRDL.printRDL), separatedDBfields)
            ElseIf separatedDBfields(0) = "printlabel" Then
                showVBMessage("Print Queue :" & printingList.Count)
                Application.DoEvents()
                Dim currentCulture As New CultureInfo("en-AU")
                Thread.CurrentThread.CurrentCulture = currentCulture
                Thread.CurrentThread.CurrentUICulture = currentCulture
                ' Label jobs go to labelPrintRDL, whose LabelPrintingEvent is handled by
                ' labelPrintingResult.
                System.Threading.ThreadPool.QueueUserWorkItem(New System.Threading.WaitCallback(AddressOf labelPrintRDL.printRDL), separatedDBfields)
            ElseIf separatedDBfields(0) = "printcartonlabel" Then
                showVBMessage("Print Queue :" & printingList.Count)
                Application.DoEvents()
                Dim currentCulture As New CultureInfo("en-AU")
                Thread.CurrentThread.CurrentCulture = currentCulture
                Thread.CurrentThread.CurrentUICulture = currentCulture
                ' Carton label jobs go to catronlabelPrintRDL, handled by
                ' cartonLabelPrintingResult.
                System.Threading.ThreadPool.QueueUserWorkItem(New System.Threading.WaitCallback(AddressOf catronlabelPrintRDL.printRDL), separatedDBfields)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Handles the three states listed below. "!" and "success" both drop the head item, clear
    ''' printingStatus and start the next job, which keeps the queue moving after a failure.
    ''' </summary>
    Private Sub silentPrintingResult(ByVal status As String) Handles silentPrintRDL.SilentPrintingEvent
        'States : !, success, retry
        Application.DoEvents()
        ' A leading "!" marks an error. The message is left in the status bar rather than closed.
        If Mid(status, 1, 1) = "!" Then
            showVBMessage(status)
            If printingList.Count > 0 Then printingList.Remove(printingList(0))
            printingStatus = False
            printRDLfromList()
        ElseIf LCase(status) = "success" Then
            closeVBMessage()
            If printingList.Count > 0 Then printingList.Remove(printingList(0))
            printingStatus = False
            printRDLfromList()
        ElseIf LCase(status) = "retry" Then
            ' Retry reads the head item again. It needs at least seven "~" fields, or indexing
            ' field 6 throws.
            Dim db As String = CStr(printingList(0))
            Dim separatedDBfields As String() = db.Split(New Char() {"~"c})
            Dim CopyParam As String = separatedDBfields(1)
            ' Every "@" is stripped from the printer field, so "@Office" is listed as "Office".
            Dim PrinterName As String = separatedDBfields(3).Replace("@", "")
            Dim FileName As String = separatedDBfields(6)

            Dim msgLogoffORNo As DialogResult
            msgLogoffORNo = New DialogResult
            Dim Alertbox As String = "Unsuccessful Print Job:                        "
            ' Under Option Compare Text, a test against "" is true for any non-empty field, so
            ' empty fields are left out of the list.
            If CopyParam > "" Then Alertbox = Alertbox & vbNewLine & "- " & CopyParam
            If PrinterName > "" Then Alertbox = Alertbox & vbNewLine & "- " & PrinterName
            If FileName > "" Then Alertbox = Alertbox & vbNewLine & "- " & FileName
            Alertbox = Alertbox & vbNewLine & vbNewLine & "Try again...?"
            ' The default button is the second one, so pressing Enter answers No.
            msgLogoffORNo = MessageBox.Show(Alertbox, "Printing...", MessageBoxButtons.YesNo, MessageBoxIcon.Hand, MessageBoxDefaultButton.Button2)
            If msgLogoffORNo = DialogResult.Yes Then
                ' Yes appends a copy of the head item to the end of the queue. The head itself is
                ' not removed in this branch.
                printingList.Add(printingList(0))
            End If
        Else
            'Something went wrong - Please try again...
            showVBMessage(status)
        End If
    End Sub
#End Region
#Region "Reporting"
    ''' <summary>
    ''' Same flow as silentPrintingResult but with no retry state. Any status other than "!…" or
    ''' "success" is only displayed, and the queue is not advanced.
    ''' </summary>
    Private Sub labelPrintingResult(ByVal status As String) Handles labelPrintRDL.LabelPrintingEvent

        Application.DoEvents()
        If Mid(status, 1, 1) = "!" Then
            showVBMessage(status)
            If printingList.Count > 0 Then printingList.Remove(printingList(0))
            printingStatus = False
            printRDLfromList()
        ElseIf LCase(status) = "success" Then
            closeVBMessage()
            If printingList.Count > 0 Then printingList.Remove(printingList(0))
            printingStatus = False
            printRDLfromList()
        Else
            'Something went wrong - Please try again...
            showVBMessage(status)
        End If

    End Sub
    ''' <summary>
    ''' Mirrors labelPrintingResult for carton labels: "!" or "success" advances the queue, anything
    ''' else is only shown.
    ''' </summary>
    Private Sub cartonLabelPrintingResult(ByVal status As String) Handles catronlabelPrintRDL.LabelPrintingEvent
        Application.DoEvents()

        If Mid(status, 1, 1) = "!" Then
            showVBMessage(status)
            If printingList.Count > 0 Then printingList.Remove(printingList(0))
            printingStatus = False
            printRDLfromList()
        ElseIf LCase(status) = "success" Then
            closeVBMessage()
            If printingList.Count > 0 Then printingList.Remove(printingList(0))
            printingStatus = False
            printRDLfromList()
        Else
            'Something went wrong - Please try again...
            showVBMessage(status)
        End If


    End Sub
    ''' <summary>
    ''' The report object's result is kept in returnResults. Its progress and preview requests come
    ''' back through xlReportResult.
    ''' </summary>
    Private Sub readCommand(ByVal params() As String)

        Dim PDFfilesPath As String = GlobalSettings.storeFolder
        returnResults = xlReport.processReport(params)
    End Sub
    ''' <summary>
    ''' Status formats: "previewPDF:name", "previewXLS:name" and "progress~id~text". Every test runs
    ''' on the same string, so only the matching prefix acts.
    ''' </summary>
    Public Sub xlReportResult(ByVal status As String) Handles xlReport.CPEvents
        Dim actionParts As String() = status.Split(New Char() {":"c})
        If actionParts(0) = "close" Then
        End If
        actionParts = status.Split(New Char() {":"c})
        If actionParts(0) = "previewPDF" Then
            ' Only the part between the first and second colon is used, and spaces become "~", so
            ' "previewPDF:Sales Report" sets "Sales~Report.pdf".
            GlobalSettings.PDFFileName = status.Split(New Char() {":"c})(1).Replace(" ", "~") & ".pdf"
            ' Invoke runs the opener on the thread that owns this control and waits for it,
            ' because the event may be raised from another thread.
            Invoke(New MethodInvoker(AddressOf OpenPDFFileInIEBrowser))
        End If
        actionParts = status.Split(New Char() {":"c})
        If actionParts(0) = "previewXLS" Then
            ' Unlike the PDF name, spaces are kept here: "previewXLS:Stock List" sets "Stock
            ' List.xlsx".
            GlobalSettings.XLSFileName = status.Split(New Char() {":"c})(1) & ".xlsx"
            Invoke(New MethodInvoker(AddressOf OpenREFileInIEBrowser))
        End If
        actionParts = status.Split(New Char() {"~"c})
        ' The second "~" field is the report id and the third is shown, so "progress~7~Loading"
        ' shows "Loading".
        If actionParts(0) = "progress" Then
            Dim reportID As String = status.Split(New Char() {"~"c})(1)
            Dim progessMsg As String = status.Split(New Char() {"~"c})(2)
            showVBMessage(progessMsg)
        End If
    End Sub
    ''' <summary>
    ''' Accepts "preview:name", "progress~text" and "error~text". Progress and error text both go to
    ''' the status bar.
    ''' </summary>
    Public Sub PreviewPDFResult(ByVal status As String) Handles previewPDF.CreatePDFFromRDLEvent
        Dim actionParts As String() = status.Split(New Char() {":"c})
        If actionParts(0) = "close" Then
        End If
        actionParts = status.Split(New Char() {":"c})
        If actionParts(0) = "preview" Then
            ' Spaces in the name become "~" before ".pdf" is added, the same as in xlReportResult.
            GlobalSettings.PDFFileName = status.Split(New Char() {":"c})(1).Replace(" ", "~") & ".pdf"
            Invoke(New MethodInvoker(AddressOf OpenPDFFileInIEBrowser))
        End If
        actionParts = status.Split(New Char() {"~"c})
        If actionParts(0) = "progress" Then
            Dim progessMsg As String = status.Split(New Char() {"~"c})(1)
            showVBMessage(progessMsg)
        End If
        actionParts = status.Split(New Char() {"~"c})
        If actionParts(0) = "error" Then
            Dim reportError As String = status.Split(New Char() {"~"c})(1)
            showVBMessage(reportError)

        End If
    End Sub

    ''' <summary>
    ''' Same "preview:" and "progress~" handling as PreviewPDFResult, without the error state.
    ''' </summary>
    Public Sub previewStatementResult(ByVal status As String) Handles previewStatement.statementsEvent
        Dim actionParts As String() = status.Split(New Char() {":"c})
        If actionParts(0) = "close" Then
        End If
        actionParts = status.Split(New Char() {":"c})
        If actionParts(0) = "preview" Then
            GlobalSettings.PDFFileName = status.Split(New Char() {":"c})(1).Replace(" ", "~") & ".pdf"
            Invoke(New MethodInvoker(AddressOf OpenPDFFileInIEBrowser))
        End If
        actionParts = status.Split(New Char() {"~"c})
        If actionParts(0) = "progress" Then
            Dim progessMsg As String = status.Split(New Char() {"~"c})(1)
            showVBMessage(progessMsg)
        End If

    End Sub

    ''' <summary>
    ''' Same "preview:" and "progress~" handling as previewStatementResult, for the special PDF
    ''' report.
    ''' </summary>
    Public Sub PreviewSpecialPDFReportResult(ByVal status As String) Handles previewSpecialPDF.CreateSpecialPDFFromRDLEvent
        Dim actionParts As String() = status.Split(New Char() {":"c})
        If actionParts(0) = "close" Then
        End If
        actionParts = status.Split(New Char() {":"c})
        If actionParts(0) = "preview" Then
            GlobalSettings.PDFFileName = status.Split(New Char() {":"c})(1).Replace(" ", "~") & ".pdf"
            Invoke(New MethodInvoker(AddressOf OpenPDFFileInIEBrowser))
        End If
        actionParts = status.Split(New Char() {"~"c})
        If actionParts(0) = "progress" Then
            Dim progessMsg As String = status.Split(New Char() {"~"c})(1)
            showVBMessage(progessMsg)
        End If

    End Sub
    ''' <summary>
    ''' "show:text" displays the text after the first colon. Only an exact "close" clears the status
    ''' bar.
    ''' </summary>
    Public Sub DownloadRDLsEvent(ByVal status As String) Handles downloadFiles.DownloadRDLsEvents
        Dim actionParts As String() = status.Split(New Char() {":"c})
        If actionParts(0) = "show" Then
            showVBMessage(status.Split(New Char() {":"c})(1))
        End If
        If status = "close" Then closeVBMessage()
    End Sub
#End Region
#Region "ctrlPanel and open closeApp options"
    ''' <summary>
    ''' Acts on "clearcache" or "reloadurl" as the first colon-separated field. Other statuses are
    ''' ignored.
    ''' </summary>
    Public Sub ctrlPanelEvent(ByVal status As String) Handles ctrlPanelAction.CtrlPanelEvents
        Dim actionParts As String() = status.Split(New Char() {":"c})
        If actionParts(0) = "clearcache" Then
            clearCache()
        End If
        actionParts = status.Split(New Char() {":"c})
        If actionParts(0) = "reloadurl" Then
            reloadURL()
        End If
    End Sub

#End Region


#Region "Version Check"

    ''' <summary>
    ''' Returns "RestartNeeded" only when the main executable was replaced while Panel2 was hidden.
    ''' Every other path returns "".
    ''' </summary>
    Public Function checkWebServerV12Version(ByVal ServerIP As String) As String
        ' In dev mode no check or update is made.
        If GlobalSettings.devMode Then Return ""

        Dim extractFolder As String
        Dim versionAndUpdateFolderName As String
        Dim versiontxtFileName As String
        Dim GetVersionVars As String
        Dim ServerVersion As String
        Dim logFound As Boolean = False

        ' Detailed step logging is written only while this file exists beside the executable.
        Dim logFile As String = Application.StartupPath & "\_createLogForDebug.txt"
        If File.Exists(logFile) Then
            logFound = True
            GlobalSettings.share_addToLogFile("Check Version Step 1: Log Detected")
        End If

        If logFound Then
            GlobalSettings.share_addToLogFile("Check Version Step 2: " & ServerIP)
        End If

        ServerVersion = ""
        showVBMessage("Checking Version...")
        versionAndUpdateFolderName = "./v12Update"
        versiontxtFileName = "Version.v12"
        ' Asks the server for the content of the version file in its update folder.
        GetVersionVars = "f=getfiledata&folderName=" & versionAndUpdateFolderName & "&fileName=" & versiontxtFileName
        If logFound Then GlobalSettings.share_addToLogFile("Check Version Step 3: " & GetVersionVars)

        ServerVersion = NetObj.GetServerDataDX(ServerIP, GetVersionVars)
        If logFound Then GlobalSettings.share_addToLogFile("Check Version Step 4: " & ServerVersion)

        closeVBMessage()
        ' A leading "!" from the server call means failure: it is only logged, and nothing is
        ' updated.
        If Mid(ServerVersion, 1, 1) = "!" Then
            If logFound Then GlobalSettings.share_addToLogFile("Check Version Step 5 (Fail): " & ServerVersion)

        Else


            If logFound Then GlobalSettings.share_addToLogFile("Check Version Step 5 (Success): " & ServerVersion)

            Dim ClientVersion As String = ""
            Dim ClientRevision As String = ""
            ' A missing or unreadable local version file leaves ClientVersion "", which always
            ' differs from a non-empty server version.
            Dim Clientversiontxt As String = Application.StartupPath & "/v12update/Version.v12"
            If File.Exists(Clientversiontxt) Then
                Dim ClientReadFile As New FileStream(Clientversiontxt, FileMode.Open, FileAccess.ReadWrite, FileShare.ReadWrite)
                Dim ReadReader As New StreamReader(ClientReadFile)
                Try
                    ClientVersion = ReadReader.ReadLine
                Catch ex As Exception

                End Try
                ReadReader.Close()
                ClientReadFile.Close()
            End If


            ' Spaces and line breaks are removed from both values, so "12.1 " and "12.1" plus a CR
            ' LF compare equal. Any difference, not only a newer server value, triggers the
            ' update.
            ClientVersion = Trim(ClientVersion).Replace(vbCr, "").Replace(vbLf, "").Replace(" ", "")
            ServerVersion = Trim(ServerVersion).Replace(vbCr, "").Replace(vbLf, "").Replace(" ", "")
            Dim doUpdate As Boolean = False
            If ClientVersion <> ServerVersion Then
                doUpdate = True
            End If

            ' With a second tab open, the update is skipped for this check.
            If doUpdate = True And Panel2.Visible = True Then
                If logFound Then GlobalSettings.share_addToLogFile("Skip Update - Multiple tabs open. [step:5-6]")
                Invoke(New MethodInvoker(AddressOf hideVersionAndUpdateProgress))
                Return ""
            End If

            If logFound Then GlobalSettings.share_addToLogFile("Check Version Step 6: " & doUpdate)
            'Step 2 Update...
            If doUpdate = True Then
                Dim pathToExtractTo As String = Application.StartupPath
                Dim serverLocation As String = "http://"
                If InStr(LCase(ServerIP), "http") = 1 Then serverLocation = ""
                Dim versionAndUpdateLocation As String = serverLocation & ServerIP & "/peachonline/v12update/v12Update.zip"
                Dim cmdToRun As String = ""
                If logFound Then GlobalSettings.share_addToLogFile("Check Version Step 7: " & versionAndUpdateLocation)
                showVBMessage("Updating Client...")
                Try
                    cmdToRun = CopyExtractRemoteFile(versionAndUpdateLocation, pathToExtractTo)
                    If logFound Then GlobalSettings.share_addToLogFile("Check Version Step 8: Downloaded Zip: " & cmdToRun)
                Catch ex As Exception
                    cmdToRun = "!" & ex.Message
                    If logFound Then GlobalSettings.share_addToLogFile("Check Version Step 9: " & cmdToRun)

                End Try

                'Step 3 Run and Copy Zip
                If Mid(cmdToRun, 1, 1) = "!" Then
                    ' Deleting the local version file makes the next check see a mismatch and try
                    ' the update again.
                    If File.Exists(Clientversiontxt) Then File.Delete(Clientversiontxt)
                    Dim strMsg As String = "Restart Peach V12 ..."
                    MsgBox(strMsg, MsgBoxStyle.Information)
                    Invoke(New MethodInvoker(AddressOf closeAllThenCloseVBMSGAndStartUpdate))
                Else
                    Dim msg As String = ""
                    Dim ReplaceTheseFiles As String()
                    Dim foundFiles As String
                    Try
                        ' Files unpacked into the "bin" subfolder are moved up into the startup
                        ' folder itself.
                        ReplaceTheseFiles = Directory.GetFiles(pathToExtractTo & "/bin")
                        For i = 0 To ReplaceTheseFiles.Length - 1
                            ' Splitting on both slash kinds keeps only the file name, whichever
                            ' separator the path uses.
                            Dim tmp As String() = ReplaceTheseFiles(i).Split(New Char() {"\"c, "/"c})
                            foundFiles = pathToExtractTo & "/" & tmp(tmp.Count - 1)
                            If InStr(LCase(foundFiles), "veldalor") > 0 Then
                                ' File.Copy will not overwrite, so any earlier "_New.dll" copy is
                                ' deleted first.
                                If File.Exists(foundFiles.Replace(".dll", "_New.dll")) Then File.Delete(foundFiles.Replace(".dll", "_New.dll"))
                                File.Copy(ReplaceTheseFiles(i), foundFiles.Replace(".dll", "_New.dll"))
                            End If
                            If File.Exists(foundFiles) Then
                                ' The backup of "x.dll" is "x_dll.bak". A name without ".dll" is
                                ' left unchanged by Replace, so "a.xml" is backed up as
                                ' "a.xml.bak".
                                File.Replace(ReplaceTheseFiles(i), foundFiles, If(foundFiles.Replace(".dll", "_dll.bak") <> foundFiles, foundFiles.Replace(".dll", "_dll.bak"), foundFiles & ".bak"))
                            Else
                                File.Copy(ReplaceTheseFiles(i), foundFiles)
                            End If
                            If logFound Then GlobalSettings.share_addToLogFile("Check Version Step 10 Replaced: " & foundFiles)
                        Next
                        ' Only the first file in the "app" subfolder is considered, and it is
                        ' replaced only when its FileVersion differs from the installed one.
                        ReplaceTheseFiles = Directory.GetFiles(pathToExtractTo & "/app")
                        If ReplaceTheseFiles.Length > 0 Then
                            Dim tmp As String() = ReplaceTheseFiles(0).Split(New Char() {"\"c, "/"c})
                            foundFiles = pathToExtractTo & "/" & tmp(tmp.Count - 1)

                            Dim sourceFile As String = ReplaceTheseFiles(0)
                            Dim destinationFile As String = foundFiles
                            Dim destinationFileBak As String = foundFiles.Replace(".exe", "_exe.bak")
                            Dim sourceVersion = System.Diagnostics.FileVersionInfo.GetVersionInfo(sourceFile)
                            ' If the destination file does not exist, this throws and the catch
                            ' below runs.
                            Dim destinationVersion = System.Diagnostics.FileVersionInfo.GetVersionInfo(destinationFile)
                            If sourceVersion.FileVersion <> destinationVersion.FileVersion Then
                                If logFound Then GlobalSettings.share_addToLogFile("Check Version Step 11 - Needs Replacing: " & sourceFile)
                                File.Replace(sourceFile, foundFiles, destinationFileBak)
                                ' With no second tab open, the host is told to reload and the
                                ' function returns at once. Otherwise the update goes on after
                                ' closeWPSC runs on the UI thread.
                                If Panel2.Visible = False Then
                                    closeVBMessage()
                                    RaiseEvent AppEvent("VeldaLor:reload:Version Change", Nothing)
                                    checkWebServerV12Version = "RestartNeeded"
                                    Exit Function
                                Else
                                    Invoke(New MethodInvoker(AddressOf closeWPSC))
                                End If
                                If logFound Then GlobalSettings.share_addToLogFile("Check Version Step 12 - Replaced: " & sourceFile)
                            Else
                                'No Change..
                            End If


                        End If
                        closeVBMessage()
                    Catch ex As Exception
                        ' As in the download failure, the version file is removed so the next
                        ' check retries the update.
                        If File.Exists(Clientversiontxt) Then File.Delete(Clientversiontxt)
                        Dim strMsg As String = "Restart Peach V12.." & vbNewLine & vbNewLine & "Error Updating changes: " & ex.Message.ToString
                        If Not IsNothing(ex.InnerException) Then strMsg = strMsg & vbNewLine & " *** More:" & ex.InnerException.ToString
                        strMsg = strMsg & vbNewLine & vbNewLine & "**** Close and re-open PeachApp to complete Update."
                        ' The full error text is shown only when the debug log file exists.
                        ' Otherwise a short restart notice is shown.
                        If logFound Then
                            MsgBox(strMsg, MsgBoxStyle.Information)
                            GlobalSettings.share_addToLogFile("Check Version - Ex Catch: " & strMsg)
                        Else
                            strMsg = "Restart Peach V12 ..."
                            MsgBox(strMsg, MsgBoxStyle.Information)
                        End If
                        Invoke(New MethodInvoker(AddressOf closeAllThenCloseVBMSGAndStartUpdate))
                    End Try
                End If
                closeVBMessage()
            End If
        End If
        Return ""

    End Function
    ''' <summary>
    ''' The message is shown before the colour turns red, because a red status bar makes
    ''' showVBMessage and closeVBMessage do nothing. This keeps the restart notice from being
    ''' replaced.
    ''' </summary>
    Private Sub imgCloseApp_Click(sender As Object, e As EventArgs) Handles imgCloseApp.Click
        showVBMessage("Update: Restart PeachApp")
        lblStatus.Text = "Update: Restart PeachApp"
        lblStatus.BackColor = Color.Red

    End Sub


    ''' <summary>
    ''' The package is always saved in the startup folder. extractToFolder only sets where it is
    ''' unpacked, and a blank value skips unpacking.
    ''' </summary>
    Public Function CopyExtractRemoteFile(ByVal WebURI As String, ByVal extractToFolder As String) As String
        Try
            Dim pathToExtractTo As String
            pathToExtractTo = Application.StartupPath
            Dim WebClient As New System.Net.WebClient

            ' LastIndexOf is zero-based and Mid is one-based, so +2 starts just after the last
            ' "/": ".../v12update/v12Update.zip" gives "v12Update.zip", cut at 100 characters.
            Dim filename As String = Mid(WebURI, WebURI.LastIndexOf("/") + 2, 100)
            WebClient.DownloadFile(WebURI, pathToExtractTo & "\" & filename)

            If Trim(extractToFolder) > "" Then
                Dim extractZIP As String = VBShare.ExtractZipFile(pathToExtractTo & "\" & filename, extractToFolder, "")
                ' A failed extraction returns its own "!" message. Callers test only the first
                ' character.
                If Mid(extractZIP, 1, 1) = "!" Then Return extractZIP
            End If

            Return "Success"


        Catch ex As Exception
            Dim ResInfo As String = ""
            ResInfo = ex.Message.ToString
            ' The inner exception's ToString is appended, so the result may include a stack trace.
            If Not IsNothing(ex.InnerException) Then ResInfo = ResInfo & ". " & ex.InnerException.ToString
            Return "!" & ResInfo
        End Try

    End Function

#End Region

#Region "Status Bar"
    Public Sub showVBMessage(ByVal msg As String)
        ' A red background acts as a lock. Once imgCloseApp_Click has set it, no message can
        ' replace or clear the notice.
        If lblStatus.BackColor = Color.Red Then Exit Sub
        ' Both helpers marshal to the UI thread, so this can be called from printer and report
        ' events raised on other threads.
        ChangeVisibility(pnlStatus, True)
        ChangeText(lblStatus, msg)
        Application.DoEvents()
    End Sub
    Public Sub closeVBMessage()
        If lblStatus.BackColor = Color.Red Then Exit Sub
        ChangeVisibility(pnlStatus, False)
        ChangeText(lblStatus, "")
        Application.DoEvents()
    End Sub

#End Region
#Region "TabPages"

    ''' <summary>
    ''' Tab 1 is never closed, only reset to the start URL. Tabs 2–4 hide their panel, show the
    ''' previous web page panel and dispose their browser.
    ''' </summary>
    Public Sub closeWebPage(ByVal tabNo As Integer)
        If tabNo = 1 Then
            browserView1.Browser.LoadURL(GlobalSettings.PBSv12URL)

        End If
        If tabNo = 2 Then
            Panel2.Visible = False
            pnlWebPage2.Visible = False
            pnlWebPage1.Visible = True
            lblTab2.Text = ""
            ' The view is removed from its panel before the browser is disposed. addNewTab later
            ' builds a new browser and view for the same panel.
            pnlWebPage2.Controls.Remove(browserView2)
            browserView2.Browser.Dispose()
            ' The panel must leave listTabs before alignTabInOrder, which repacks slots and
            ' renumbers captions from the list.
            listTabs.Remove(Panel2)
            alignTabInOrder()
        End If
        If tabNo = 3 Then
            Panel3.Visible = False
            pnlWebPage3.Visible = False
            pnlWebPage2.Visible = True
            lblTab3.Text = ""
            pnlWebPage3.Controls.Remove(browserView3)
            browserView3.Browser.Dispose()
            listTabs.Remove(Panel3)
            alignTabInOrder()
        End If
        If tabNo = 4 Then
            Panel4.Visible = False
            lblTab4.Text = ""
            pnlWebPage4.Visible = False
            pnlWebPage3.Visible = True
            pnlWebPage4.Controls.Remove(browserView4)
            browserView4.Browser.Dispose()
            listTabs.Remove(Panel4)
            alignTabInOrder()
        End If
        ' Panel5 is only hidden, because it is never added to listTabs by addNewTab.
        If tabNo = 5 Then
            Panel5.Visible = False
            alignTabInOrder()
        End If
    End Sub

    Private Delegate Sub openURLDelegate(ByVal ctrl As Browser, ByVal pdfContent As Byte())
    ''' <summary>
    ''' ctrl is typed Object, so InvokeRequired, Invoke and opendocument are resolved at run time
    ''' and must exist on the object passed in.
    ''' </summary>
    Private Sub openURL(ByVal ctrl As Object, ByVal pdfContent As Byte())
        ' Handle the case where the content is requested by some non-GUI thread
        ' and needs to be marshaled over to the GUI thread that owns 'ctrl'...
        If ctrl.InvokeRequired Then
            ' On a non-UI thread, the call re-enters this method on the owning thread and returns
            ' without opening the document here.
            ctrl.Invoke(New openURLDelegate(AddressOf openURL), New Object() {ctrl, pdfContent})
            Return
        End If
        ctrl.opendocument(pdfContent)
    End Sub
#End Region

#Region "ChangingControls"

    Private Delegate Sub ChangeTextDelegate(ByVal ctrl As Control, ByVal text As String)
    Private Sub ChangeText(ByVal ctrl As Control, ByVal text As String)
        If ctrl.InvokeRequired Then
            ' Invoke is synchronous, so the calling thread waits until the text has been set.
            ctrl.Invoke(New ChangeTextDelegate(AddressOf ChangeText), ctrl, text)
        Else
            ctrl.Text = text
        End If
    End Sub
    Private Delegate Sub AddControlDelegate(ByVal ctrl1 As Control, ByVal ctrl2 As Control)
    Private Sub AddControl(ByVal ctrl1 As Control, ByVal ctrl2 As Control)
        If ctrl1.InvokeRequired Then
            ' Adding a child must happen on the thread that owns ctrl1, so the call is re-entered
            ' there.
            ctrl1.Invoke(New AddControlDelegate(AddressOf AddControl), ctrl1, ctrl2)
        Else
            ctrl1.Controls.Add(ctrl2)
        End If
    End Sub

    ''' <summary>
    ''' Send message to porgress screen - XP Version Issue
    ''' </summary>
    ''' <param name="ctrl">
    ''' System.Control - Label Object
    ''' </param>
    ''' <param name="text">
    ''' System.String - the message string
    ''' </param>
    Private Sub ChangePBSLabelText(ByVal ctrl As RalreNor.PBSLabel, ByVal text As String)
        If ctrl.InvokeRequired Then
            ' The marshalled call goes through ChangeText, not back into this method.
            ctrl.Invoke(New ChangeTextDelegate(AddressOf ChangeText), ctrl, text)
        Else
            ctrl.Text = text
        End If
    End Sub
    Private Delegate Sub ChangeVisibilityDelegate(ByVal ctrl As Control, ByVal bool As Boolean)
    Private Sub ChangeVisibility(ByVal ctrl As Control, ByVal bool As Boolean)
        ' Handle the case where the content is requested by some non-GUI thread
        ' and needs to be marshaled over to the GUI thread that owns 'ctrl'...
        If ctrl.InvokeRequired Then
            ' Invoke waits for the change, so the panel's visibility is final by the time
            ' showVBMessage goes on.
            ctrl.Invoke(New ChangeVisibilityDelegate(AddressOf ChangeVisibility), ctrl, bool)
        Else
            ctrl.Visible = bool
        End If
    End Sub
    Private Delegate Sub ChangeBackgroundimageDelegate(ByVal ctrl As Control, ByVal objResource As Object)
    Private Sub ChangebackgroundImage(ByVal ctrl As Control, ByVal objResource As Object)
        ' Handle the case where the content is requested by some non-GUI thread
        ' and needs to be marshaled over to the GUI thread that owns 'ctrl'...
        If ctrl.InvokeRequired Then
            ' objResource is assigned as it is to BackgroundImage, so it must be an Image or
            ' Nothing.
            ctrl.Invoke(New ChangeBackgroundimageDelegate(AddressOf ChangebackgroundImage), ctrl, objResource)
        Else
            ctrl.BackgroundImage = objResource
        End If
    End Sub
#End Region

    Private Sub lblStatus_Click(sender As Object, e As EventArgs) Handles lblStatus.Click
        ' The full status text is shown in a message box, then the bar is cleared unless it has
        ' been locked red.
        MsgBox(lblStatus.Text)
        closeVBMessage()
    End Sub

    Private Sub lblStatus_MouseHover(sender As Object, e As EventArgs) Handles lblStatus.MouseHover
        ' The tooltip repeats the current status text at the moment of hovering.
        toolTip1.SetToolTip(lblStatus, lblStatus.Text)
    End Sub
End Class
