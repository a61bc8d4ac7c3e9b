' Lets the user pick a spreadsheet, loads it into dtXLS through getDSGemXL and shows it in dgData
' through dvData. It then fixes which columns are visible, editable and frozen, auto-sizes the key
' columns and reports any spreadsheet headers that were not matched. Each stage is timed with sw
' and logged to timestamp under the current lblStatus text. Option Compare Text makes the string
' comparisons in this file, such as currIndex2 > "" and missHeaders > "", ignore case.
Option Compare Text

#Region " Imports "

Imports System.Math
Imports System.ComponentModel
Imports System.ComponentModel.TypeDescriptor
Imports System.Data.SqlClient
Imports System.Text.RegularExpressions
Imports Microsoft.Office.Interop
Imports GemBox.Spreadsheet
Imports GemBox.Spreadsheet.WinFromExcel
Imports PdfPrintingNet
Imports WnvPdfPrint.Commands
Imports PeachProgramControl
Imports BluePrint
Imports DGVPrinterHelper

#End Region

Partial Public Class PBSImport
    Inherits System.Windows.Forms.UserControl

#Region " Declarations "

#End Region

#Region " Load XLS File "

    Sub LoadXLSFile()

        Try

            ' Timings from earlier loads are dropped, so timestamp only holds the stages of this
            ' load.
            timestamp.Clear()

            OpenFileDialog1.Title = "Open File Dialog"
            OpenFileDialog1.FileName = ""
            OpenFileDialog1.Filter = "All files (*.*)|*.*|Excel 12 (*.xlsx)|*.xlsx|Excel (*.xls*)|*.xls*"
            ' FilterIndex counts from 1, so 3 preselects the "Excel (*.xls*)" entry.
            OpenFileDialog1.FilterIndex = 3
            OpenFileDialog1.RestoreDirectory = True

            ' Cancelling leaves before the cursor or any grid state is touched, so the previous
            ' load stays on screen.
            If OpenFileDialog1.ShowDialog = DialogResult.Cancel Then Exit Sub
            Me.Cursor = Cursors.WaitCursor
            ' SafeFileName is the bare file name and is used only for display; the full path in
            ' FileName is what gets loaded.
            Dim res As String = OpenFileDialog1.SafeFileName
            lblFileName.Text = res

            ' The old table, its columns and the grid binding are cleared first, so columns from a
            ' previous file don't stay behind the new data.
            dtXLS.Reset()
            dgData.Columns.Clear()
            dgData.DataSource = Nothing
            cboFilter.SelectedIndex = 0
            dgData.RowsDefaultCellStyle.ForeColor = Color.Black
            pnlFiltering.Visible = False
            txtFreeFilter.Clear()

            dtXLS = getDSGemXL(OpenFileDialog1.FileName)

            ' An empty sheet skips all column setup and jumps to skip, which still shows the
            ' filter panel and restores the cursor; btnUpdate keeps its earlier state.
            If dtXLS.Rows.Count = 0 Then GoTo skip

            dvData.Table = dtXLS
            dgData.DataSource = dvData
            setRowColor("")

            displayNote()

            ' The loaded table must contain Update, UID and CellStyle columns; if one is missing
            ' the name lookup gives Nothing, and the resulting exception is handled by the Catch
            ' below.
            dgData.Columns("Update").DisplayIndex = 0
            dgData.Columns("Update").Frozen = True
            dgData.Columns("Update").SortMode = DataGridViewColumnSortMode.Automatic

            dgData.Columns("UID").ReadOnly = True
            dgData.Columns("UID").Visible = False
            dgData.Columns("CellStyle").Visible = False
            If dtXLS.Columns.Contains("CreateDate") Then dgData.Columns("CreateDate").Visible = False
            If dtXLS.Columns.Contains("DateUpdated") Then dgData.Columns("DateUpdated").Visible = False
            If dtXLS.Columns.Contains("LastModified") Then dgData.Columns("LastModified").Visible = False

            ' currIndex1 must name a loaded column; currIndex2 is optional and is applied only
            ' when it is non-empty.
            dgData.Columns(currIndex1).ReadOnly = True
            dgData.Columns(currIndex1).Frozen = True
            If currIndex2 > "" Then dgData.Columns(currIndex2).ReadOnly = True

            btnUpdate.Enabled = True
            dgData.ReadOnly = False

            ' Stop, record, reset and restart times each stage on its own; for example, 1.23456
            ' elapsed seconds is logged as "1.235".
            sw.Stop()
            timestamp.Add(lblStatus.Text & "   " & Format(sw.Elapsed.TotalSeconds, "0.000"))
            sw.Reset()
            sw.Start()

            lblStatus.Text = "Auto sizing Columns..."

            displayFloatingMessage(True, "Resizing...", "")
            ' DoEvents lets the floating message paint before the resize loop below holds the UI
            ' thread.
            Application.DoEvents()

            For i As Integer = 0 To dgData.Columns.Count - 1
                ' Only the key column and the "name" and "descr" columns are auto-sized, because
                ' sizing every column to all its cells would be slow on large sheets.
                If LCase(dgData.Columns(i).Name) = LCase(currIndex1) Or _
                        LCase(dgData.Columns(i).Name) = "name" Or LCase(dgData.Columns(i).Name) = "descr" Then
                    ' The width is measured from every cell, capped at 500 so long text can't
                    ' stretch the grid, and then fixed by switching auto-size off, so later edits
                    ' don't resize the column.
                    dgData.Columns(i).AutoSizeMode = DataGridViewAutoSizeColumnMode.AllCells
                    If dgData.Columns(i).Width > 500 Then
                        dgData.Columns(i).Width = 500
                    Else
                        dgData.Columns(i).Width = dgData.Columns(i).Width
                    End If
                    dgData.Columns(i).AutoSizeMode = DataGridViewAutoSizeColumnMode.None
                End If
            Next

            sw.Stop()
            timestamp.Add(lblStatus.Text & "   " & Format(sw.Elapsed.TotalSeconds, "0.000"))
            sw.Reset()
            sw.Start()


            For i As Integer = 0 To dtXLS.Rows.Count - 1
                If dtXLS.Columns.Contains("Part") Then
                    ' trim empty spaces
                    If xTrim(dtXLS.Rows(i)("Part") & "") <> UCase(xTrim(dtXLS.Rows(i)("Part") & "")) Then
                        dtXLS.Rows(i)("Part") = UCase(xTrim(dtXLS.Rows(i)("Part") & ""))
                    End If
                End If
                If dtXLS.Columns.Contains("SuppPart") Then
                    If xTrim(dtXLS.Rows(i)("SuppPart")) <> UCase(xTrim(dtXLS.Rows(i)("SuppPart") & "")) Then
                        dtXLS.Rows(i)("SuppPart") = UCase(xTrim(dtXLS.Rows(i)("SuppPart") & ""))
                    End If
                End If
                If dtXLS.Columns.Contains("SuppProd") Then
                    If xTrim(dtXLS.Rows(i)("SuppProd")) <> UCase(xTrim(dtXLS.Rows(i)("SuppProd") & "")) Then
                        dtXLS.Rows(i)("SuppProd") = UCase(xTrim(dtXLS.Rows(i)("SuppProd") & ""))
                    End If
                End If
                If dtXLS.Columns.Contains("CustCode") Then
                    If xTrim(dtXLS.Rows(i)("CustCode")) <> UCase(xTrim(dtXLS.Rows(i)("CustCode") & "")) Then
                        dtXLS.Rows(i)("CustCode") = UCase(xTrim(dtXLS.Rows(i)("CustCode") & ""))
                    End If
                End If
                If dtXLS.Columns.Contains("SuppCode") Then
                    If xTrim(dtXLS.Rows(i)("SuppCode")) <> UCase(xTrim(dtXLS.Rows(i)("SuppCode") & "")) Then
                        dtXLS.Rows(i)("SuppCode") = UCase(xTrim(dtXLS.Rows(i)("SuppCode") & ""))
                    End If
                End If
                If dtXLS.Columns.Contains("GrpCode") Then
                    If xTrim(dtXLS.Rows(i)("GrpCode")) <> UCase(xTrim(dtXLS.Rows(i)("GrpCode") & "")) Then
                        dtXLS.Rows(i)("GrpCode") = UCase(xTrim(dtXLS.Rows(i)("GrpCode") & ""))
                    End If
                End If
                If dtXLS.Columns.Contains("Group") Then
                    If xTrim(dtXLS.Rows(i)("Group")) <> UCase(xTrim(dtXLS.Rows(i)("Group") & "")) Then
                        dtXLS.Rows(i)("Group") = UCase(xTrim(dtXLS.Rows(i)("Group") & ""))
                    End If
                End If
                If dtXLS.Columns.Contains("SubGroup") Then
                    If xTrim(dtXLS.Rows(i)("SubGroup")) <> UCase(xTrim(dtXLS.Rows(i)("SubGroup") & "")) Then
                        dtXLS.Rows(i)("SubGroup") = UCase(xTrim(dtXLS.Rows(i)("SubGroup") & ""))
                    End If
                End If
                If dtXLS.Columns.Contains("Markup") Then
                    If xTrim(dtXLS.Rows(i)("Markup")) <> UCase(xTrim(dtXLS.Rows(i)("Markup") & "")) Then
                        dtXLS.Rows(i)("Markup") = UCase(xTrim(dtXLS.Rows(i)("Markup") & ""))
                    End If
                End If
                If dtXLS.Columns.Contains("PriceLvl") Then
                    If xTrim(dtXLS.Rows(i)("PriceLvl")) <> UCase(xTrim(dtXLS.Rows(i)("PriceLvl") & "")) Then
                        dtXLS.Rows(i)("PriceLvl") = UCase(xTrim(dtXLS.Rows(i)("PriceLvl") & ""))
                    End If
                End If
                If dtXLS.Columns.Contains("PrefSupp") Then
                    If xTrim(dtXLS.Rows(i)("PrefSupp")) <> UCase(xTrim(dtXLS.Rows(i)("PrefSupp") & "")) Then
                        dtXLS.Rows(i)("PrefSupp") = UCase(xTrim(dtXLS.Rows(i)("PrefSupp") & ""))
                    End If
                End If
                If dtXLS.Columns.Contains("PrefSupp2") Then
                    If xTrim(dtXLS.Rows(i)("PrefSupp2")) <> UCase(xTrim(dtXLS.Rows(i)("PrefSupp2") & "")) Then
                        dtXLS.Rows(i)("PrefSupp2") = UCase(xTrim(dtXLS.Rows(i)("PrefSupp2") & ""))
                    End If
                End If
            Next

            resizeGrid()

            ' The unmatched header names are shown only when there are any, as one list in a
            ' single message box.
            If missHeaders > "" Then
                MsgBox("Columns that were not matched from XLS: " & vbNewLine & missHeaders, MsgBoxStyle.Information, "Unmatched Columns...")
            End If

            ' end processing..
            lblStatus.Text = "Displaying " & dgData.Rows.Count & " Rows ..."
            displayFloatingMessage(False, "", "")
            dgData.CurrentCell = dgData.Rows(0).Cells("Update")
            Application.DoEvents()

        Catch ex As Exception
            ' On any failure, updating is disabled and the file label is reset so no partial load
            ' can be saved; the message also stays in lblStatus.
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "Error..")
            btnUpdate.Enabled = False
            lblFileName.Text = "..."
            lblStatus.Text = ex.Message
            displayFloatingMessage(False, "", "")
        End Try

skip:
        ' Both the success path and the error path fall through to this label, so the filter panel
        ' always reappears and the wait cursor is always cleared.
        pnlFiltering.Visible = True
        Me.Cursor = Cursors.Default

    End Sub


#End Region

End Class
