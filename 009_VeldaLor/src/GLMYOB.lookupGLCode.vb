' Translates GL codes for the exports and holds the control's smaller event handlers. lookupGLCode
' rewrites a table's GLCode values in place from the PeachGL to MYOBGL pairs that getCrossOver
' loads into dtXover during Load, so it maps nothing before Load has run. The other handlers
' enable or clear related boxes, open the export folder, show the icon legend, and raise GLEvents
' so the host can close the control. The link handler lists, by due date, how many transactions
' are still not exported. Option Compare Text makes the string comparisons here case-insensitive.
Option Compare Text
Imports System
Imports System.IO
Partial Public Class GLMYOB
    Inherits System.Windows.Forms.UserControl

    ''' <summary>
    ''' closeForm raises GLEvents with a Status of "close:".
    ''' </summary>
    Public Delegate Sub GLEventsEventHandler(ByVal Status As String)

    ''' <summary>
    ''' Crossover rows are applied in dtXover order, and a match is a trimmed, case-insensitive text
    ''' comparison. The same table is changed and returned.
    ''' </summary>
    Public Function lookupGLCode(dt As DataTable) As DataTable
        Try
            Dim i As Integer
            Dim row As DataRow
            Dim doneRows As New System.Collections.Generic.HashSet(Of Integer)
            For i = 0 To dtXover.Rows.Count - 1
                row = dtXover.Rows(i)
                For g = 0 To dt.Rows.Count - 1
                    ' doneRows lets each row be mapped only once. With pairs 1000|2000 then
                    ' 2000|3000, a row holding 1000 becomes 2000 and stays 2000 instead of going
                    ' on to 3000. If a PeachGL code appears twice, the first pair wins.
                    If Not doneRows.Contains(g) AndAlso Trim(row("PeachGL") & "") = Trim(dt.Rows(g)("GLCode") & "") Then
                        dt.Rows(g)("GLCode") = Trim(row("MYOBGL") & "")
                        doneRows.Add(g)
                    End If
                Next g
            Next i
            Return dt
        Catch ex As Exception
            MsgBox("Lookup GL Crossover error: " & ex.Message, MsgBoxStyle.Exclamation)
            ' Callers can detect the failure from the "!" prefix on TableName, the same convention
            ' the data service uses on DataSetName. Rows mapped before the error keep their new
            ' codes.
            dt.TableName = "!" & ex.Message
            Return dt
        End Try
    End Function
    Private Sub chkNoFlag_CheckedChanged(sender As Object, e As EventArgs) Handles chkNoFlag.CheckedChanged
        If chkNoFlag.Checked Then

            chkNoFlag.ForeColor = Color.Red
            lblBypass.Visible = True
        Else
            chkNoFlag.ForeColor = Color.Black
            lblBypass.Visible = False
        End If
    End Sub

    Private Sub txtAdminPass_TextChanged(sender As Object, e As EventArgs) Handles txtAdminPass.TextChanged
        ' Typing any of the listed words enables the bypass checkbox, and nothing in this handler
        ' disables it again.
        If LCase(txtAdminPass.Text) = "pbsadmin" Or LCase(txtAdminPass.Text) = "bypass" Or LCase(txtAdminPass.Text) = "+" Then
            chkNoFlag.Enabled = True
            lblSQL.Visible = True
        End If
    End Sub
    Private Sub dateFrom_ValueChanged(sender As Object, e As EventArgs) Handles dateFrom.ValueChanged
        ' btnExportTrans_Click disables the export button, and choosing a new date range enables
        ' it again.
        btnExportTrans.Enabled = True
    End Sub

    Private Sub dateTo_ValueChanged(sender As Object, e As EventArgs) Handles dateTo.ValueChanged
        btnExportTrans.Enabled = True
    End Sub


    Private Sub Button1_Click(sender As Object, e As EventArgs) Handles Button1.Click
        closeForm()
    End Sub
    Public Sub closeForm()
        RaiseEvent GLEvents("close:")
    End Sub

    Private Sub txtImportGI_TextChanged(sender As Object, e As EventArgs) Handles txtImportGI.TextChanged
        If Trim(txtImportGI.Text & "") > "" Then
            txtImpClearing.Enabled = True
        Else
            txtImpClearing.Enabled = False
            ' Clearing the box makes updateOptions save an empty clearing code, which matches the
            ' export check that needs that code only when an import GL code is set.
            txtImpClearing.Clear()
        End If
    End Sub

    Private Sub btnOpenFolder_Click(sender As Object, e As EventArgs) Handles btnOpenFolder.Click
        Try
            ' The folder is created first so Explorer opens it instead of failing on a missing
            ' path.
            If Not Directory.Exists(txtExportFolder.Text) Then
                Directory.CreateDirectory(txtExportFolder.Text)
            End If
            System.Diagnostics.Process.Start("explorer.exe", txtExportFolder.Text)
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try

    End Sub
    Private Sub PictureBox1_MouseHover(sender As Object, e As EventArgs) Handles PictureBox1.MouseHover
        ' The legend explains the status icons and is shown only while the pointer is over one of
        ' them.
        grpLegend.BringToFront()
    End Sub
    Private Sub PictureBox2_MouseHover(sender As Object, e As EventArgs) Handles PictureBox2.MouseHover
        grpLegend.BringToFront()
    End Sub
    Private Sub PictureBox3_MouseHover(sender As Object, e As EventArgs) Handles PictureBox3.MouseHover
        grpLegend.BringToFront()
    End Sub

    Private Sub PictureBox1_MouseLeave(sender As Object, e As EventArgs) Handles PictureBox1.MouseLeave
        grpLegend.SendToBack()
    End Sub

    Private Sub PictureBox2_MouseLeave(sender As Object, e As EventArgs) Handles PictureBox2.MouseLeave
        grpLegend.SendToBack()
    End Sub

    Private Sub PictureBox3_MouseLeave(sender As Object, e As EventArgs) Handles PictureBox3.MouseLeave
        grpLegend.SendToBack()
    End Sub

    Private Sub lblNotExported_LinkClicked(sender As Object, e As LinkLabelLinkClickedEventArgs) Handles lblNotExported.LinkClicked
        Try
            Me.Cursor = Cursors.WaitCursor
            Dim dsPBSTrans As DataSet
            Dim dsGLTrn As DataSet
            Dim myobPath As String = "pbs.mdb"
            Dim sql As String
            Dim pbsPath As String = "pbs.mdb"
            ' With a split database, PBSTRANS is read from pbo.mdb, while GLTrn is always read
            ' from pbs.mdb.
            If splitDB Then pbsPath = "pbo.mdb"
            dgPbstrans.AutoGenerateColumns = False
            dgPbstrans.Columns(0).DataPropertyName = "DueDate"
            dgPbstrans.Columns(1).DataPropertyName = "TrnCount"

            dgGL.AutoGenerateColumns = False
            dgGL.Columns(0).DataPropertyName = "DueDate"
            dgGL.Columns(1).DataPropertyName = "TrnCount"
            sql = ""
            sql = "SELECT DueDate, count(uid) as TrnCount FROM PBSTRANS where exported = false group by duedate order by duedate"
            dsPBSTrans = New DataSet
            dsGLTrn = New DataSet
            dsPBSTrans = NetObj.GetPBSDataDS(sql, DBLcn, pbsPath, 0, True, ServerIP, "", False, "")
            If Mid(dsPBSTrans.DataSetName, 1, 1) = "!" Then
                MsgBox(dsPBSTrans.DataSetName, MsgBoxStyle.Exclamation)
            End If
            dgPbstrans.DataSource = ""
            dgPbstrans.DataSource = dsPBSTrans.Tables(0)
            sql = "SELECT DueDate, count(uid) as TrnCount FROM GLTrn where exported = false group by duedate order by duedate"
            dsGLTrn = NetObj.GetPBSDataDS(sql, DBLcn, myobPath, 0, True, ServerIP, "", False, "")
            If Mid(dsGLTrn.DataSetName, 1, 1) = "!" Then
                MsgBox(dsGLTrn.DataSetName, MsgBoxStyle.Exclamation)
            End If
            dgGL.DataSource = ""
            dgGL.DataSource = dsGLTrn.Tables(0)
            Me.Cursor = Cursors.Default
            ' The panel appears if either source still has unexported rows, and the message
            ' appears only when both are empty.
            If dsGLTrn.Tables(0).Rows.Count > 0 Or dsPBSTrans.Tables(0).Rows.Count > 0 Then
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

    Private Sub btnTrnClose_Click(sender As Object, e As EventArgs) Handles btnTrnClose.Click
        pnlTrnGrid.Visible = False
    End Sub
End Class
