' Handles the user interactions of a partial general-ledger export control and adds a separate
' bridge class that answers named string requests. Changing either date re-enables transaction
' export, and the close button raises the control's GLEvents event with "close:". The
' unexported-transactions link queries two databases for pending transaction counts per due date
' and shows them in a docked panel. The bridge routes each request by the text before its first
' "~": printer and parts requests are answered directly, and anything else is raised as
' jsBridgeEvent and answered with whatever vbReturnString holds after the handlers have run.
Option Compare Text
Imports RalreNor
Imports System.IO
Imports System.Data.OleDb
Imports System.Drawing.Printing
Partial Public Class GLXero
    Inherits System.Windows.Forms.UserControl

    ''' <summary>
    ''' Any change to either end of the date range re-enables export, so the new range can be
    ''' exported.
    ''' </summary>
    Private Sub dateFrom_ValueChanged(sender As Object, e As EventArgs) Handles dateFrom.ValueChanged
        btnExportTrans.Enabled = True
    End Sub

    Private Sub dateTo_ValueChanged(sender As Object, e As EventArgs) Handles dateTo.ValueChanged
        btnExportTrans.Enabled = True
    End Sub

    Private Sub Button1_Click(sender As Object, e As EventArgs) Handles Button1.Click
        closeForm()
    End Sub
    ''' <summary>
    ''' This only raises GLEvents with the "close:" status; closing is left to whatever handles that
    ''' event.
    ''' </summary>
    Public Sub closeForm()
        RaiseEvent GLEvents("close:")
    End Sub
    Private Sub txtImportGI_TextChanged(sender As Object, e As EventArgs) Handles txtImportGI.TextChanged
        ' Appending "" turns a Nothing Text into an empty string, and under Option Compare Text
        ' any non-blank entry compares greater than "". Blanking the import field also empties the
        ' clearing field, so no old value is left behind.
        If Trim(txtImportGI.Text & "") > "" Then
            txtImpClearing.Enabled = True
        Else
            txtImpClearing.Enabled = False
            txtImpClearing.Clear()
        End If
    End Sub


    Private Sub btnOpenFolder_Click(sender As Object, e As EventArgs) Handles btnOpenFolder.Click
        Try
            ' The folder is created first so Explorer opens it instead of failing on a missing
            ' path. Any error, such as an empty or invalid path, is shown in a message box.
            If Not Directory.Exists(txtExportFolder.Text) Then
                Directory.CreateDirectory(txtExportFolder.Text)
            End If
            Process.Start("explorer.exe", txtExportFolder.Text)
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub


    ''' <summary>
    ''' Hovering over an icon raises the legend group above other controls, and leaving it sends the
    ''' legend back behind them.
    ''' </summary>
    Private Sub PictureBox1_MouseHover(sender As Object, e As EventArgs) Handles PictureBox1.MouseHover
        grpLegend.BringToFront()
    End Sub
    Private Sub PictureBox2_MouseHover(sender As Object, e As EventArgs)
        grpLegend.BringToFront()
    End Sub
    Private Sub PictureBox3_MouseHover(sender As Object, e As EventArgs) Handles PictureBox3.MouseHover
        grpLegend.BringToFront()
    End Sub
    Private Sub PictureBox1_MouseLeave(sender As Object, e As EventArgs) Handles PictureBox1.MouseLeave
        grpLegend.SendToBack()
    End Sub
    Private Sub PictureBox2_MouseLeave(sender As Object, e As EventArgs)
        grpLegend.SendToBack()
    End Sub
    Private Sub PictureBox3_MouseLeave(sender As Object, e As EventArgs) Handles PictureBox3.MouseLeave
        grpLegend.SendToBack()
    End Sub
    Private Sub lblNotExported_LinkClicked(sender As Object, e As LinkLabelLinkClickedEventArgs) Handles lblNotExported.LinkClicked

        Try
            Me.Cursor = Cursors.WaitCursor
            Dim ds, dsTrn As DataSet
            Dim glfile = "pbs.mdb"
            Dim sql As String
            Dim pbssfile = "pbs.mdb"
            ' GLTrn counts always come from pbs.mdb, but PBSTRANS counts come from pbo.mdb when
            ' splitDB is set.
            If splitDB = True Then pbssfile = "pbo.mdb"

            ' Auto-generation is off, so the grids keep their designer columns bound by name. Both
            ' queries must therefore return the DueDate and TrnCount aliases.
            dgPbstrans.AutoGenerateColumns = False
            dgPbstrans.Columns(0).DataPropertyName = "DueDate"
            dgPbstrans.Columns(1).DataPropertyName = "TrnCount"

            dgGL.AutoGenerateColumns = False
            dgGL.Columns(0).DataPropertyName = "DueDate"
            dgGL.Columns(1).DataPropertyName = "TrnCount"

            sql = ""
            sql = "SELECT DueDate, count(uid) as TrnCount FROM PBSTRANS where exported = false group by duedate order by duedate"
            ds = New DataSet
            dsTrn = New DataSet
            ds = NetObj.GetPBSDataDS(sql, DBLcn, pbssfile, 0, True, ServerIP, "", False, "")
            ' A DataSetName starting with "!" is treated as an error message and shown. The code
            ' still goes on to bind Tables(0).
            If Mid(ds.DataSetName, 1, 1) = "!" Then
                MsgBox(ds.DataSetName, MsgBoxStyle.Exclamation)
            End If
            dgPbstrans.DataSource = ""
            dgPbstrans.DataSource = ds.Tables(0)

            sql = "SELECT DueDate, count(uid) as TrnCount FROM GLTrn where exported = false group by duedate order by duedate"
            dsTrn = NetObj.GetPBSDataDS(sql, DBLcn, glfile, 0, True, ServerIP, "", False, "")
            If Mid(dsTrn.DataSetName, 1, 1) = "!" Then
                MsgBox(dsTrn.DataSetName, MsgBoxStyle.Exclamation)
            End If
            dgGL.DataSource = ""
            dgGL.DataSource = dsTrn.Tables(0)
            Me.Cursor = Cursors.Default

            ' The panel opens when either table has pending rows; for example, no GLTrn rows but
            ' three PBSTRANS due dates still opens it. Only when both tables are empty is
            ' everything reported as exported.
            If dsTrn.Tables(0).Rows.Count > 0 Or ds.Tables(0).Rows.Count > 0 Then
                pnlTrnGrid.Dock = DockStyle.Fill
                pnlTrnGrid.Visible = True
            Else
                MsgBox("All transactions exported...", MsgBoxStyle.Information)
            End If
        Catch ex As Exception
            Me.Cursor = Cursors.Default
            MsgBox(ex.Message, MsgBoxStyle.Exclamation)
        End Try
    End Sub

    Private Sub btnSaveGLCodes_Click(sender As Object, e As EventArgs) Handles btnSaveGLCodes.Click
        updateCrossOver()
    End Sub

    Private Sub btnTrnClose_Click(sender As Object, e As EventArgs) Handles btnTrnClose.Click
        pnlTrnGrid.Visible = False
    End Sub
    Private Sub radXeroSummary_Click(sender As Object, e As EventArgs) Handles radXeroSummary.Click
        showChecks()
    End Sub

    Private Sub radXeroStd_Click(sender As Object, e As EventArgs) Handles radXeroStd.Click
        showChecks()
    End Sub


    Private Sub chkAddGST_CheckedChanged(sender As Object, e As EventArgs) Handles chkAddGST.CheckedChanged
    End Sub


    ''' <summary>
    ''' Switches the purchases checkbox label between including purchases in a summary export and
    ''' exporting them separately, depending on which Xero option is chosen.
    ''' </summary>
    Sub showChecks()
        If radXeroSummary.Checked Then
            chkIncCOGS.Visible = True
            chkExportGIServices.Text = "Include Purchases"
        Else
            chkIncCOGS.Visible = False
            chkExportGIServices.Text = "Export Purchases"
        End If
        chkIncCOGS.Visible = False
    End Sub

    Public Delegate Sub GLEventsEventHandler(ByVal Status As String)

End Class

''' <summary>
''' Receives named calls as strings and returns string results.
''' </summary>
Public Class jsBridge
    Public Event jsBridgeEvent(ByVal nName As String, ByVal fnparams As String)


    Public Function processFunction(ByVal fnName As String, ByVal fnparams As String) As String

        ' Only the part before the first "~" selects the case, so "getprinternames~x" still
        ' returns the printer list. Unknown names pass the full fnName and fnparams to
        ' jsBridgeEvent, whose handlers run before vbReturnString is returned.
        Select Case fnName.Split("~"c)(0)

            Case "getprinternames"
                Return ReadPrinterINIFile()

            Case "getpartslist"
                Return globalPartsGridTransfer

            Case Else
                RaiseEvent jsBridgeEvent(fnName, fnparams)
                Return vbReturnString

        End Select
    End Function
    ''' <summary>
    ''' Builds the installed printers joined by "@", then "%" and the default printer. If
    ''' pbsprint.ini exists in storeFolder, it then adds "^" and the file's lines joined by "@". For
    ''' example, printers A and B with default B and a two-line ini give "A@B%B^line1@line2". The
    ''' result is also kept in the shared PublicPrinterNames.
    ''' </summary>
    Function ReadPrinterINIFile() As String
        PublicPrinterNames = getInstalledPrinters()

        Dim fn As String = storeFolder & "\pbsprint.ini"

        If File.Exists(fn) Then
            ' The file is opened with shared read-write access, so it can be read while another
            ' process has it open.
            Dim FileStream As New FileStream(fn, FileMode.Open, FileAccess.ReadWrite, FileShare.ReadWrite)
            Dim FileReader As New StreamReader(FileStream)
            Try
                Dim tot As String = ""
                While FileReader.Peek > 0
                    ' A separator goes only before the second and later lines, so one line
                    ' produces no "@".
                    If tot > "" Then tot &= "@"
                    tot &= FileReader.ReadLine
                End While
                PublicPrinterNames = PublicPrinterNames & "^" & tot
            Catch ex As Exception
                Return ""
            End Try
            FileReader.Close()
            FileStream.Close()
        End If
        Return PublicPrinterNames
    End Function
    Function getInstalledPrinters() As String
        Try
            Dim installedPrinters As String = ""

            ' Each installed printer name is joined with "@", and a new PrinterSettings supplies
            ' the default printer's name. Any failure returns "" rather than a partial list.
            For Each item In System.Drawing.Printing.PrinterSettings.InstalledPrinters
                If installedPrinters > "" Then installedPrinters &= "@"
                installedPrinters &= item
            Next
            Dim ps As PrinterSettings = New PrinterSettings()
            Dim deflt = ps.PrinterName
            installedPrinters &= "%" & deflt
            Return installedPrinters
        Catch ex As Exception
            Return ""
        End Try

    End Function

End Class
