' Code-behind for a GL export control that keeps a table mapping Peach GL codes to QuickBooks GL
' codes and applies it to transaction tables, reports transaction counts not yet exported, and
' toggles export options in response to user input. The cross-over rows live in dtXover, which the
' grid edits through dvXover; lookupGLCode reads the same table to rewrite codes. Closing is
' signalled to the host as a status string through the GLEvents event. Option Compare Text makes
' the plain string comparisons below case-insensitive.
Option Compare Text

Imports System.IO
Imports System.Data
Imports System.Data.SqlClient
Imports System.Data.OleDb
Imports GemBox.Spreadsheet

Partial Public Class GLQuickBooks
    Inherits System.Windows.Forms.UserControl

    ''' <summary>
    ''' Signature for status-string notifications; closeForm sends "close:" through it.
    ''' </summary>
    Public Delegate Sub GLEventsEventHandler(ByVal Status As String)

    ''' <summary>
    ''' Deletes the grid's current cross-over row, then renumbers the remaining rows so Lne stays a
    ''' gapless 1-based sequence in table order.
    ''' </summary>
    Private Sub btnDelLine_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnDelLine.Click
        'Delete cross-over line
        Dim loop1 As Integer
        Dim lne As Integer = 0

        If dvXover.Count > 0 Then
            If MsgBox("Delete Selected Line..?", MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then
                ' The grid's current row index is used as the position in the view, so the delete
                ' applies to whichever row the view has at that index.
                dvXover.Delete(dgCrossOver.CurrentCell.RowIndex)
                For loop1 = 0 To dtXover.Rows.Count - 1
                    If dtXover.Rows(loop1).RowState <> DataRowState.Deleted Then
                        lne += 1
                        dtXover.Rows(loop1)("Lne") = lne
                    End If
                Next
            End If
        End If

    End Sub

    ''' <summary>
    ''' Saving simply hands off to updateCrossOver.
    ''' </summary>
    Private Sub btnSaveGLCodes_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSaveGLCodes.Click
        updateCrossOver()
    End Sub

    Public Function lookupGLCode(ByVal dt As DataTable) As DataTable
        Try
            'This lookup function converts the Peach GL codes to QuickBooks GL codes in the datatable passed to it
            ' - the dt datatable should have the original peach gl code before it is converted
            Dim row As DataRow
            ' Each cross-over row is applied to the whole table in turn. A row already converted
            ' is not converted again, so with rows A to B and then B to C, a code A ends up as B.
            Dim doneRows As New HashSet(Of DataRow)
            For Each row In dtXover.Rows
                Dim row2 As DataRow
                For Each row2 In dt.Rows 'Convert glcode in trnGrid
                    ' Trim plus & "" turns DBNull into an empty string, and Option Compare Text
                    ' makes the match case-insensitive, so " abc" and "ABC" match.
                    If Not doneRows.Contains(row2) AndAlso Trim(row("PeachGL") & "") = Trim(row2("GLCode") & "") Then
                        row2("GLCode") = Trim(row("QuickBooksGL") & "")
                        doneRows.Add(row2)
                    End If
                Next
            Next

            Return dt
        Catch ex As Exception
            MsgBox("Lookup GL Crossover error: " & ex.Message, vbExclamation)
            ' A leading "!" on the name marks failure, the same convention the DataSetName checks
            ' use after the data calls below; dt is still returned, possibly partly converted.
            dt.TableName = "!" & ex.Message
        End Try
        Return dt
    End Function

    Private Sub chkNoFlag_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles chkNoFlag.CheckedChanged
        If chkNoFlag.Checked = True Then
            chkNoFlag.ForeColor = Color.Red
            lblBypass.Visible = True
        Else
            chkNoFlag.ForeColor = Color.Black
            lblBypass.Visible = False
        End If

    End Sub

    Private Sub txtAdminPass_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtAdminPass.TextChanged
        ' The entered text is lower-cased and compared to a fixed set of values; a match unlocks
        ' the bypass and purchase-journal options. Nothing re-disables them if the text later
        ' changes.
        If LCase(txtAdminPass.Text) = "pbsadmin" Or LCase(txtAdminPass.Text) = "bypass" Or LCase(txtAdminPass.Text) = "+" Then
            chkNoFlag.Enabled = True
            chkIncludePurchJrnls.Enabled = True
            lblSQL.Visible = True
        End If
    End Sub

    Private Sub dateFrom_ValueChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles dateFrom.ValueChanged
        ' Any change to either date re-enables export, so a new range can be exported.
        btnExportTrans.Enabled = True
    End Sub

    Private Sub dateTo_ValueChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles dateTo.ValueChanged
        btnExportTrans.Enabled = True
    End Sub

    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click
        closeForm()
    End Sub

    Sub closeForm()
        ' Raises the close status string for the host to act on.
        RaiseEvent GLEvents("close:")
    End Sub

    Private Sub txtImportGI_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtImportGI.TextChanged
        ' Clearing is only enabled while the import field has non-blank text; blanking it also
        ' empties the clearing field.
        If Trim(txtImportGI.Text & "") > "" Then
            txtImpClearing.Enabled = True
        Else
            txtImpClearing.Enabled = False
            txtImpClearing.Clear()
        End If
    End Sub

    Private Sub btnOpenFolder_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnOpenFolder.Click
        Try
            ' The folder is created if missing so Explorer always has something to open.
            If System.IO.Directory.Exists(txtExportFolder.Text) = False Then
                System.IO.Directory.CreateDirectory(txtExportFolder.Text)
            End If
            Process.Start("explorer.exe", txtExportFolder.Text)
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub

    Private Sub PictureBox1_MouseHover(ByVal sender As Object, ByVal e As System.EventArgs) Handles PictureBox1.MouseHover
        ' The legend shows in front while the pointer hovers over any of the four icons and is
        ' sent back when the pointer leaves.
        grpLegend.BringToFront()
    End Sub

    Private Sub PictureBox2_MouseHover(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles PictureBox2.MouseHover
        grpLegend.BringToFront()
    End Sub

    Private Sub PictureBox3_MouseHover(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles PictureBox3.MouseHover
        grpLegend.BringToFront()
    End Sub

    Private Sub PictureBox8_MouseHover(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles PictureBox8.MouseHover
        grpLegend.BringToFront()
    End Sub

    Private Sub PictureBox1_MouseLeave(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles PictureBox1.MouseLeave
        grpLegend.SendToBack()
    End Sub

    Private Sub PictureBox2_MouseLeave(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles PictureBox2.MouseLeave
        grpLegend.SendToBack()
    End Sub

    Private Sub PictureBox3_MouseLeave(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles PictureBox3.MouseLeave
        grpLegend.SendToBack()
    End Sub

    Private Sub PictureBox8_MouseLeave(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles PictureBox8.MouseLeave
        grpLegend.SendToBack()
    End Sub

    Private Sub lblNotExported_LinkClicked(ByVal sender As System.Object, ByVal e As System.Windows.Forms.LinkLabelLinkClickedEventArgs) Handles lblNotExported.LinkClicked
        Try
            Me.Cursor = Cursors.WaitCursor
            Dim sqlstr As String
            Dim gltrndsRet As DataSet
            Dim pbstransRet As DataSet

            Dim dbtype As String = "pbs.mdb"
            Dim dbtypePBS As String = "pbs.mdb"
            ' PBSTRANS is read from pbo.mdb when the database is split; GLTrn always comes from
            ' pbs.mdb.
            If splitDB = True Then dbtypePBS = "pbo.mdb"

            dgPbstrans.AutoGenerateColumns = False
            ' Columns are bound by name so only DueDate and TrnCount appear, matching the aliases
            ' in the queries.
            dgPbstrans.Columns(0).DataPropertyName = "DueDate"
            dgPbstrans.Columns(1).DataPropertyName = "TrnCount"

            dgGL.AutoGenerateColumns = False
            dgGL.Columns(0).DataPropertyName = "DueDate"
            dgGL.Columns(1).DataPropertyName = "TrnCount"
            'Fill the grids with the unexported transaction counts per due date
            sqlstr = ""
            sqlstr = "SELECT DueDate, count(uid) as TrnCount FROM PBSTRANS where exported = false group by duedate order by duedate"
            pbstransRet = New DataSet 'this is used to store result from PBS trans
            gltrndsRet = New DataSet 'this is used to store result from GLTRn
            pbstransRet = NetObj.GetPBSDataDS(sqlstr, DBLcn, dbtypePBS, 0, True, ServerIP, "", False, "")
            ' A DataSetName starting with "!" carries an error message; it is shown, and the
            ' following Tables(0) access then falls to the Catch if no table came back.
            If Mid(pbstransRet.DataSetName, 1, 1) = "!" Then MsgBox(pbstransRet.DataSetName, MsgBoxStyle.Exclamation)
            ' Setting the source to an empty string clears the old binding before the new table is
            ' attached.
            dgPbstrans.DataSource = ""
            dgPbstrans.DataSource = pbstransRet.Tables(0)

            sqlstr = "SELECT DueDate, count(uid) as TrnCount FROM GLTrn where exported = false group by duedate order by duedate"
            gltrndsRet = NetObj.GetPBSDataDS(sqlstr, DBLcn, dbtype, 0, True, ServerIP, "", False, "")
            If Mid(gltrndsRet.DataSetName, 1, 1) = "!" Then MsgBox(gltrndsRet.DataSetName, MsgBoxStyle.Exclamation)
            dgGL.DataSource = ""
            dgGL.DataSource = gltrndsRet.Tables(0)

            Me.Cursor = Cursors.Default
            ' The panel opens if either source has unexported rows; only when both are empty is
            ' the user told everything is exported.
            If gltrndsRet.Tables(0).Rows.Count > 0 Or pbstransRet.Tables(0).Rows.Count > 0 Then
                pnlTrnGrid.Dock = DockStyle.Fill
                pnlTrnGrid.Visible = True
            Else
                MsgBox("All transactions exported...", MsgBoxStyle.Information)
            End If
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation)
        Finally
            Me.Cursor = Cursors.Default
        End Try
    End Sub

    Private Sub btnTrnClose_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnTrnClose.Click
        pnlTrnGrid.Visible = False
    End Sub

    Private Sub radVCloud_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles radVCloud.CheckedChanged
        ' Selecting this option forces the name to be included and turns on both export options;
        ' clearing it hides the extra options and unticks sales export, while chkNoCRExport keeps
        ' whatever checked state it had.
        If radVCloud.Checked = True Then
            chkIncludeName.Checked = True
            chkIncludeName.Enabled = False
            txtFillNameWith.Enabled = True
            chkMemoToDecr.Enabled = True
            txtAddToReplace.Enabled = True
            chkExportIESales.Enabled = True
            chkExportIESales.Checked = True
            chkNoCRExport.Enabled = True
            chkNoCRExport.Checked = True
        Else
            chkIncludeName.Enabled = True
            txtFillNameWith.Enabled = False
            chkMemoToDecr.Enabled = False
            txtAddToReplace.Enabled = False
            chkExportIESales.Enabled = False
            chkExportIESales.Checked = False
            chkNoCRExport.Enabled = False
        End If
    End Sub
End Class
