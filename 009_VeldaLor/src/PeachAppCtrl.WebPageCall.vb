' WebPageCall takes "~"-delimited command strings from the hosted web pages and runs the matching
' desktop action: printing, PDF previews, report generation, INI and cache settings, payment
' dialogs, zoom and tab handling. It swaps "&" for "^" before splitting, picks a branch by the
' first field and returns a string to the page. Branches that never reach a Return yield Nothing.
' returnResults, printingList, activeDataPath and activeServerURL persist between calls. Option
' Compare Text makes every "=", ">" and default InStr comparison here case-insensitive.
Option Compare Text

Imports System.Threading
Imports System.Data.SqlClient

Partial Public Class PeachAppCtrl
    Inherits System.Windows.Forms.UserControl

    ''' <summary>
    ''' Used here only by the clearv12cache command, which empties this browser's cache storage.
    ''' </summary>
    Private Browser1 As DotNetBrowser.Browser
    ''' <summary>
    ''' Queue of re-joined print commands appended by the printtrans, printlabel and
    ''' printcartonlabel branches before printRDLfromList is called.
    ''' </summary>
    Private printingList As New List(Of String)
    ''' <summary>
    ''' Result slot shared across calls: printxlsreport assigns it directly, and the readCommand
    ''' branches return whatever it holds once readCommand finishes.
    ''' </summary>
    Private returnResults As String

    ''' <summary>
    ''' Set only by a settablabel call made while tab 1 is active and carrying at least five fields.
    ''' </summary>
    Private activeServerURL As String
    Private activeDataPath As String

    ''' <summary>
    ''' Any branch that indexes a field beyond those supplied throws IndexOutOfRangeException,
    ''' because field counts are checked only in settablabel and clearcontaintercachesilent.
    ''' </summary>
    Private Function WebPageCall(message As String, Optional browserID As String = "") As String

        ' Ampersands become "^" before the split, and individual branches restore them later.
        ' "settablabel~R&D" gives the fields "settablabel" and "R^D", and that branch renders the
        ' label as "R&&D", which a WinForms label displays as "R&D". A literal "^" sent by the
        ' page cannot be told apart from an encoded "&".
        Dim commandArray() As String = message.Replace("&", "^").Split("~")

        ' This If stands apart from the ElseIf chain below, so after the label is updated control
        ' falls through that chain to its final Else and the call returns "".
        If LCase(commandArray(0)) = "settablabel" Then
            If commandArray.Length > 1 Then
                Dim tabNameNew As String = commandArray(1).Replace("^", "&&")
                If activeTab = 1 Then
                    ' The first three characters of the current label are kept as a prefix, so a
                    ' label "1. Old" renamed to "New" becomes "1. New".
                    ChangePBSLabelText(lblTab1, Mid(lblTab1.Text, 1, 3) & tabNameNew)
                End If
                If activeTab = 2 Then
                    ChangePBSLabelText(lblTab2, Mid(lblTab2.Text, 1, 3) & tabNameNew)
                End If
                If activeTab = 3 Then
                    ChangePBSLabelText(lblTab3, Mid(lblTab3.Text, 1, 3) & tabNameNew)
                End If
                If activeTab = 4 Then
                    ChangePBSLabelText(lblTab4, Mid(lblTab4.Text, 1, 3) & tabNameNew)
                End If
                ' The data path and server URL are captured only on tab 1 with fields 2–4 present.
                ' The 10-second download timer starts only when the path lacks "TESTSYSTEM" and
                ' NetObj.fnTrue accepts field 4.
                If activeTab = 1 And commandArray.Length > 4 Then
                    activeDataPath = commandArray(2)
                    activeServerURL = commandArray(3)
                    If InStr(UCase(activeDataPath), "TESTSYSTEM", CompareMethod.Text) = 0 Then
                        If NetObj.fnTrue(commandArray(4)) Then
                            timerDownload.Interval = 10000
                            timerDownload.Start()
                        End If
                    End If
                End If
            End If
        End If

        If LCase(commandArray(0)) = "checkv12version" Then

            Dim versionNumber As String = checkWebServerV12Version(commandArray(1))
            Return versionNumber

        ElseIf LCase(commandArray(0)) = "checkrdlfiles" Then

            ' The RDL check receives the full field array, command name included. On tab 1 it is
            ' followed by a call to getHostServerURLFromJS.
            downloadFiles.checkRDLFiles(commandArray)

            If activeTab = 1 Then
                getHostServerURLFromJS()
            End If

        ElseIf LCase(commandArray(0)) = "printxlsreport" Then
            ' An error in the Excel report path shows a message box and returns "!", the error
            ' marker that callers in this function test for with a leading "!".
            Try
                returnResults = xlReport.processReport(commandArray)
                closeVBMessage()
                Return returnResults
            Catch ex As Exception
                MsgBox(ex.Message)
                Return "!"
            End Try
        ElseIf LCase(commandArray(0)) = "printtrans" Then
            ' CBool on field 5 chooses the path: false queues the job for direct printing, and
            ' true builds a PDF preview instead. Text that is neither "True" nor "False" nor
            ' numeric throws InvalidCastException.
            If Not CBool(commandArray(5)) Then
                ' The command is joined back with "~", so the queued string keeps "^" wherever the
                ' page sent "&".
                printingList.Add(Join(commandArray, "~"))
                printRDLfromList()
                Return ""
            Else
                Dim strResults As String = previewPDF.GeneratePDF(commandArray)
                If Mid(strResults, 1, 1) = "!" Then
                    MsgBox(strResults)
                End If

                closeVBMessage()
                Application.DoEvents()
                Return ""
            End If
        ElseIf LCase(commandArray(0)) = "printlabel" Then
            printingList.Add(Join(commandArray, "~"))
            printRDLfromList()
            Return ""
        ElseIf LCase(commandArray(0)) = "printcartonlabel" Then
            printingList.Add(Join(commandArray, "~"))
            printRDLfromList()
            Return ""
        ElseIf LCase(commandArray(0)) = "sql_output" Then
            Try
                ' The value returned is whatever returnResults holds after readCommand runs. It is
                ' read straight away because any later command can overwrite the shared field.
                readCommand(commandArray)
                Dim sqlResults As String = returnResults
                closeVBMessage()
                Application.DoEvents()
                Return sqlResults
            Catch ex As Exception
                MsgBox(ex.Message)
                Return "!"
            End Try
        ElseIf LCase(commandArray(0)) = "string_output" Then
            Try
                readCommand(commandArray)
                Dim sqlResults As String = returnResults
                closeVBMessage()
                Application.DoEvents()
                Return sqlResults
            Catch ex As Exception
                MsgBox(ex.Message)
                Return "!"
            End Try
        ElseIf LCase(commandArray(0)) = "mobilereport" Then
            ' Unlike sql_output, this branch leaves the VB message open and skips DoEvents.
            Try
                readCommand(commandArray)
                Dim sqlResults As String = returnResults
                Return sqlResults
            Catch ex As Exception
                MsgBox(ex.Message)
                Return "!"
            End Try
        ElseIf LCase(commandArray(0)) = "tyroprocess" Then
            ' ShowDialog blocks until the payment dialog closes. Its returnResults is copied out
            ' before Dispose.
            Dim tyroModule As New EftPos
            tyroModule.readCommand(commandArray)
            tyroModule.ShowDialog()
            Dim results As String = tyroModule.returnResults
            tyroModule.Dispose()
            Return results
        ElseIf LCase(commandArray(0)) = "weldarenprocess" Then
            Dim weldarenModule As New Capricorn
            weldarenModule.readCommand(commandArray)
            weldarenModule.ShowDialog()
            Dim results As String = weldarenModule.returnResults
            weldarenModule.Dispose()
            Return results
        ElseIf LCase(commandArray(0)) = "weldarenpostprocess" Then
            ' Invoke runs the work synchronously on the control's UI thread, so the call waits
            ' until weldaRenPostProcess finishes.
            Me.Invoke(New ProcessCapricornPostProcess(Sub() weldaRenPostProcess(commandArray)))
        ElseIf LCase(commandArray(0)) = "printtradingsummary" Then
            Dim delimWithin As String = "~"
            Dim printDate As String = LCase(commandArray(1))
            Dim section As String = LCase(commandArray(2))
            Dim printCopy As String = LCase(commandArray(3))
            ' Fields are lowercased before being packed. The fields "X", "Y", "Z" give "TS~x~y~z"
            ' for previewSpecialPDF.
            Dim vbStr As String = "TS" + delimWithin + printDate + delimWithin + section + delimWithin + printCopy

            previewSpecialPDF.readCommand(vbStr)
            closeVBMessage()
            Application.DoEvents()

            Return "Success"

        ElseIf LCase(commandArray(0)) = "printpossummary" Then
            Dim delimWithin As String = "~"
            Dim printDate As String = LCase(commandArray(1))
            Dim printCopy As String = LCase(commandArray(2))
            Dim vbStr As String = "PS" + delimWithin + printDate + delimWithin + printCopy

            previewSpecialPDF.readCommand(vbStr)
            closeVBMessage()
            Application.DoEvents()

            Return "Success"

        ElseIf LCase(commandArray(0)) = "printdktsummary" Then
            ' The field layout matches printpossummary, but the "DS" job goes to a new PrintDoc
            ' instead of the PDF previewer, and no message is closed.
            Dim delimWithin As String = "~"
            Dim printCopy As String = LCase(commandArray(2))
            Dim printDate As String = LCase(commandArray(1))
            Dim vbStr As String = "DS" + delimWithin + printDate + delimWithin + printCopy

            Dim printDocReceipt As New PrintDoc

            printDocReceipt.readCommand(vbStr)

            Return "Success"
        ElseIf LCase(commandArray(0)) = "opencashdrawer" Then
            Dim delimWithin As String = "~"
            Dim printDate As String = LCase(commandArray(1))
            Dim printCopy As String = LCase(commandArray(2))
            Dim vbStr As String = "CD" + delimWithin + printDate + delimWithin + printCopy

            Dim printDocReceipt As New PrintDoc

            printDocReceipt.readCommand(vbStr)

            Return "Success"
        ElseIf LCase(commandArray(0)) = "opencollectiondiary" Then
            Dim delimWithin As String = "~"
            ' The whole array, command name included, follows the tag. The input
            ' "opencollectiondiary~a" becomes "CollDiary~opencollectiondiary~a".
            Dim vbStr As String = "CollDiary" & delimWithin & String.Join(delimWithin, commandArray)

            previewSpecialPDF.readCommand(vbStr)
            closeVBMessage()

            Return "Success"
        ElseIf LCase(commandArray(0)) = "opencollectionsreport" Then
            Dim delimWithin As String = "~"
            Dim vbStr As String = "CollReport" & delimWithin & String.Join(delimWithin, commandArray)

            previewSpecialPDF.readCommand(vbStr)
            closeVBMessage()

            Return "Success"
        ElseIf LCase(commandArray(0)) = "getprinternames" Then
            ' The message is shown before the printer INI file is read and closed afterwards, so
            ' it covers the whole read.
            showVBMessage("Checking Printers...")
            Dim results As String = ""
            results = ReadPrinterINIFile()
            closeVBMessage()
            Return results
        ElseIf LCase(commandArray(0)) = "saveprinters" Then
            Dim printerName As String = commandArray(1)
            ' Under Option Compare Text, "> """ holds for any non-empty name. An empty name skips
            ' the save and the function returns Nothing.
            If printerName > "" Then
                Return savePrinterInIFile(printerName)
            End If
        ElseIf LCase(commandArray(0)) = "getlocaldept" Then
            Return ReadLocalDeptINIFile()
        ElseIf LCase(commandArray(0)) = "savelocaldept" Then
            Dim deptStr As String = commandArray(1)
            Return SaveLocalDeptINIFile(deptStr)
        ElseIf LCase(commandArray(0)) = "printreport" Then
            ' The report form is shown modelessly, so the call returns Nothing straight away
            ' without waiting for the report.
            Dim pr As New PrintReport
            pr.generateReport(commandArray)
            pr.Show()
            pr.Focus()
        ElseIf LCase(commandArray(0)) = "controlpanel" Then
            ' The fields are parked in GlobalSettings.strFct before the click handler runs,
            ' because the handler is called with no arguments of its own.
            GlobalSettings.strFct = commandArray
            Me.Invoke(New ProcessCapricornPostProcess(Sub() imgControlPanel_Click(Nothing, Nothing)))
        ElseIf LCase(commandArray(0)) = "emailreport" Then
            Dim returnStr As String = PRSGate.emailReport(commandArray)
            Return returnStr
        ElseIf LCase(commandArray(0)) = "sendsms" Then
            Dim returnStr As String = PRSGate.sendSMSFromContainerOnly(commandArray)
            Return returnStr
        ElseIf LCase(commandArray(0)) = "exporttranstocsv" Then
            Dim returnStr As String = PRSGate.prs_generateCSVFileContainerOnly(commandArray)
            Return returnStr
        ElseIf LCase(commandArray(0)) = "createrdlpdf" Then
            Return previewPDF.createTransactionPDFFile(commandArray)
        ElseIf LCase(commandArray(0)) = "statement" Then
            Dim returnStr As String = ""
            returnStr = previewStatement.processStatement(commandArray)
            ' On a "!" error result the VB message is left open.
            If Mid(returnStr, 1, 1) <> "!" Then
                closeVBMessage()
            End If
            Return returnStr
        ElseIf LCase(commandArray(0)) = "storepartslist" Then
            GlobalSettings.globalPartsGridTransfer = commandArray(1)
        ElseIf LCase(commandArray(0)) = "getscreensize" Then
            Dim width As Integer = Screen.PrimaryScreen.Bounds.Width
            Dim height As Integer = Screen.PrimaryScreen.Bounds.Height
            Return width & "~" & height
        ElseIf LCase(commandArray(0)) = "storezoommode" Then
            priorZoomMode = commandArray(1)
        ElseIf LCase(commandArray(0)) = "getzoommode" Then
            Return priorZoomMode
        ElseIf LCase(commandArray(0)) = "zoomsize" Then
            ' Modes 1–9 map to 75–200 percent. "zoomsize~6" gives 125, while any other mode leaves
            ' 0, and that 0 is still passed to ZoomPercentageToZoomLevel and saveZoomSettings.
            Dim ZoomValue As Double = 0
            priorZoomMode = commandArray(1)
            If Val(commandArray(1)) = 1 Then
                ZoomValue = 75
            End If
            If Val(commandArray(1)) = 2 Then
                ZoomValue = 80
            End If
            If Val(commandArray(1)) = 3 Then
                ZoomValue = 90
            End If
            If Val(commandArray(1)) = 4 Then
                ZoomValue = 100
            End If
            If Val(commandArray(1)) = 5 Then
                ZoomValue = 110
            End If
            If Val(commandArray(1)) = 6 Then
                ZoomValue = 125
            End If
            If Val(commandArray(1)) = 7 Then
                ZoomValue = 150
            End If
            If Val(commandArray(1)) = 8 Then
                ZoomValue = 175
            End If
            If Val(commandArray(1)) = 9 Then
                ZoomValue = 200
            End If

            setZoomLevel(ZoomPercentageToZoomLevel(ZoomValue))
            saveZoomSettings(ZoomValue)
            ' All four tabs receive the raw mode number, not the percentage, so each page can sync
            ' its own zoom selector.
            invokeJSFunctionOnSpecificTab(1, "justSetZoomValueFromVB", priorZoomMode)
            invokeJSFunctionOnSpecificTab(2, "justSetZoomValueFromVB", priorZoomMode)
            invokeJSFunctionOnSpecificTab(3, "justSetZoomValueFromVB", priorZoomMode)
            invokeJSFunctionOnSpecificTab(4, "justSetZoomValueFromVB", priorZoomMode)
        ElseIf LCase(commandArray(0)) = "tabstatus" Then
            ' The implicit conversion needs field 1 to be Boolean-like text such as "true" or
            ' "false". Anything else throws.
            Dim tabIsOK As Boolean = commandArray(1)
            Dim TabNumber As Integer = Val(commandArray(2))
            If tabIsOK Then
                closeWebPage(TabNumber)

            Else
                Dim result As System.Windows.Forms.DialogResult
                Dim warningText As String = "You currently have unfinished transactions - Are you sure you want to close this window ?"
                ' Button2 is the default, so pressing Enter keeps the tab with its unfinished
                ' transactions open.
                result = MessageBox.Show(warningText, "Unfinished Transactions", MessageBoxButtons.YesNo, MessageBoxIcon.Hand, MessageBoxDefaultButton.Button2)

                If result = Windows.Forms.DialogResult.Yes Then
                    closeWebPage(TabNumber)
                End If
            End If
        ElseIf LCase(commandArray(0)) = "openspecsfile" Then
            Dim pdfPath As String = commandArray(1)
            If InStr(pdfPath, "http", CompareMethod.Text) = 0 Then
                If InStr(GlobalSettings.PBSv12URL, "https", CompareMethod.Text) > 0 Then
                    pdfPath = "https:" & pdfPath
                Else
                    pdfPath = "http:" & pdfPath
                End If
            End If
            pdfPath = pdfPath.Replace("^", "&")
            Dim specsUri As Uri = Nothing
            ' Only absolute http or https URIs go on to the shell. Anything else returns "" with
            ' no action.
            If Not Uri.TryCreate(pdfPath, UriKind.Absolute, specsUri) OrElse
               (specsUri.Scheme <> Uri.UriSchemeHttp AndAlso specsUri.Scheme <> Uri.UriSchemeHttps) Then
                Return ""
            End If
            pdfPath = specsUri.AbsoluteUri
            Dim startInfo As New ProcessStartInfo()
            With startInfo
                .FileName = pdfPath
                .UseShellExecute = True
            End With

            ' UseShellExecute hands the URL to the system's default handler. The Using block
            ' disposes the Process object straight away without waiting for it, and it also
            ' tolerates Process.Start returning Nothing.
            Using pdfOpen As Process = Process.Start(startInfo)
            End Using

            Return ""
        ElseIf LCase(commandArray(0)) = "storelastuser" Then
            storeLastUserName(commandArray(1))
        ElseIf LCase(commandArray(0)) = "getlastuser" Then
            Return getLastUserName()
        ElseIf LCase(commandArray(0)) = "loguseranalysis" Then
            logUserAnalysis(commandArray)
        ElseIf LCase(commandArray(0)) = "settabcolour" Then
        ElseIf LCase(commandArray(0)) = "storeactiveurl" Then
            storeActiveURL(commandArray(1))
            ' The base caption is always raised first. A URL containing both "beta" and "test"
            ' raises all three captions, with the Test caption last.
            RaiseEvent AppEvent("VeldaLor:caption:Peach Online - V12", Nothing)
            If InStr(LCase(commandArray(1)), "beta", CompareMethod.Text) > 0 Then
                RaiseEvent AppEvent("VeldaLor:caption:Peach Online - V12Beta", Nothing)
            End If
            If InStr(LCase(commandArray(1)), "test", CompareMethod.Text) > 0 Then
                RaiseEvent AppEvent("VeldaLor:caption:Peach Online - V12Test", Nothing)
            End If
        ElseIf LCase(commandArray(0)) = "startappstart" Then
            closePeachAppStartAppStart()
        ElseIf LCase(commandArray(0)) = "copyfilestream" Then
            Dim str As String = ""
            Try
                ' Upload failures come back to the page as "!" plus the exception message instead
                ' of a message box.
                str = PRSGate.uploadFile(commandArray(1))
            Catch ex As Exception
                str = "!" & ex.Message
            End Try
            Return str
        ElseIf LCase(commandArray(0)) = "glexport" Then
            GlobalSettings.strFct = commandArray
            ' The same hand-off as controlpanel: the fields go into strFct, then the handler runs
            ' synchronously on the UI thread.
            Me.Invoke(New ProcessCapricornPostProcess(Sub() imgGLExport_Click(Nothing, Nothing)))
        ElseIf LCase(commandArray(0)) = "pbsimport" Then
            GlobalSettings.strFct = commandArray
            Me.Invoke(New ProcessCapricornPostProcess(Sub() imgPBSImport_Click(Nothing, Nothing)))
        ElseIf LCase(commandArray(0)) = "getcomputername" Then
            Return System.Environment.MachineName
        ElseIf LCase(commandArray(0)) = "storetoken" Then
            GlobalSettings.mToken = commandArray(1)
        ElseIf LCase(commandArray(0)) = "clearv12cache" Then
            Browser1.CacheStorage.ClearCache()
            ' True is converted implicitly to the string "True" as the function's result.
            Return True
        ElseIf LCase(commandArray(0)) = "clearcontaintercachesilent" Then
            ' PBSv12URL is replaced only when more than three fields arrive and field 2 contains
            ' "http:" or "https:".
            If commandArray.Length > 3 Then
                If InStr(LCase(commandArray(2)), "http:", CompareMethod.Text) > 0 OrElse InStr(LCase(commandArray(2)), "https:", CompareMethod.Text) > 0 Then
                    GlobalSettings.PBSv12URL = commandArray(2)
                End If
            End If
            Return clearCacheSilent(commandArray(1))
        ElseIf commandArray(0) = "processnetovbcall" Then
            Return PRSGate.netoCallsFromContainerOnly(commandArray)
        ElseIf LCase(commandArray(0)) = "processxerovbcall" Then
            Return PRSGate.xeroCallsFromContainerOnly(commandArray)
        ElseIf LCase(commandArray(0)) = "processwoovbcall" Then
            Return PRSGate.wooCallsFromContainerOnly(commandArray)
        ElseIf LCase(commandArray(0)) = "processshopifyvbcall" Then
            Return PRSGate.shopifyCallsFromContainerOnly(commandArray)
        ElseIf LCase(commandArray(0)) = "getcontainerversion" Then
            Return dllVersionForJS
        ElseIf LCase(commandArray(0)) = "generateaba" Then
            Return PRSGate.prs_generateABAFileContainerOnly(commandArray)
        ElseIf LCase(commandArray(0)) = "openpbs2web" Then
            Me.Invoke(New ProcessCapricornPostProcess(Sub() openPbs2Web(commandArray)))
            Return ""
        ElseIf LCase(commandArray(0)) = "checkPSLOK" Then
            Dim returnStr As String = ""
            Try
                returnStr = PRSGate.prs_checkPSLOK()
            Catch ex As Exception
                returnStr = "False"
            End Try
            Return returnStr
        Else
            ' Unrecognised commands return an empty string.
            Return ""
        End If
    End Function

    ''' <summary>
    ''' openPbs2Web hosts the Pbs2WebNew control in a new window unless one is already open. It
    ''' scans the open forms, and if a form's active control's text contains "pbs2web" in any case,
    ''' that form is focused and the method returns. Otherwise it builds a centred, auto-sized form
    ''' with the control docked to fill it and its FormClosing wired to the control's handler.
    ''' </summary>
    Public Sub openPbs2Web(params() As String)
        'This sub will open Pbs2Web
        Dim paramsString As String = ""
        ' The fields are re-joined with "~" because Pbs2WebNew takes a single parameter string.
        paramsString = String.Join("~", params)

        Dim f As New Form
        Dim fc As FormCollection = Application.OpenForms

        For Each frm As Form In fc
            ' Forms with no active control cannot be identified this way, so they are skipped.
            If frm.ActiveControl Is Nothing Then
                Continue For
            End If

            Dim cap As String = frm.ActiveControl.ToString

            If InStr(cap, "pbs2web", CompareMethod.Text) > 0 Then
                frm.Focus()
                Exit Sub
            End If
        Next

        Dim P2W As New Pbs2WebNew(paramsString)
        ' The handler is attached before the form is shown, so the control sees its host window
        ' close.
        AddHandler f.FormClosing, AddressOf P2W.Form1_FormClosing
        f.AutoScaleMode = AutoScaleMode.Dpi
        f.StartPosition = FormStartPosition.CenterScreen
        f.MaximizeBox = False
        f.Text = "Pbs2Web - Import Web Orders"
        f.AutoSize = True
        f.Controls.Add(P2W)
        P2W.Dock = DockStyle.Fill
        f.Show()
        f.BringToFront()

    End Sub

End Class
