' Validates imported spreadsheet rows, summarises which ones will be added or edited, and sends
' the chosen rows to the server in batches of 1000. checkDataIndex normalises the key columns and
' rejects blank or duplicate keys. btnUpdate_Click counts the flagged rows in dtXLS and opens
' pnlUpdate. The All, New and Edit buttons then call UpdateProcess with a mode letter and close
' the panel. setRowColor colours grid cells from each row's UID and CellStyle markers and records
' its timings in timestamp, which a double-click on PictureBox1 displays.
Option Compare Text
Imports FentaZa
Imports PeachOnlineServer
Imports GemBox.Spreadsheet
Imports System.IO
Partial Public Class PBSImport
    Inherits System.Windows.Forms.UserControl

    ''' <summary>
    ''' Trims and uppercases currIndex1 (and currIndex2 when it is set) in place in every row, and
    ''' sets UID to 0, the value the rest of this class treats as a new record. It throws
    ''' ArgumentException at the first blank key, so it either returns True or throws. Duplicates
    ''' are checked after uppercasing, so "ab1" and "AB1 " count as the same key.
    ''' </summary>
    Public Function checkDataIndex(dt As DataTable) As Boolean
        lblStatus.Text = "Checking Blank And Duplicate Records..."
        displayFloatingMessage(True, "Checking Data...", "")
        Application.DoEvents()

        For i As Integer = 0 To dt.Rows.Count - 1
            If xTrim(dt.Rows(i).Item(currIndex1)) = "" Then
                Throw New ArgumentException("Blank " + currIndex1 + " Found...")
            End If
            dt.Rows(i).Item(currIndex1) = UCase(xTrim(dt.Rows(i).Item(currIndex1)))
            ' With Option Compare Text, a string greater than "" is any non-empty name, so the
            ' second index is checked only when one is configured.
            If currIndex2 > "" Then
                If xTrim(dt.Rows(i).Item(currIndex2)) = "" Then
                    Throw New ArgumentException("Blank " + currIndex2 + " Found...")
                End If
                dt.Rows(i).Item(currIndex2) = UCase(xTrim(dt.Rows(i).Item(currIndex2)))
            End If

            dt.Rows(i).Item("UID") = 0
        Next

        ' These four tables may repeat the first key across rows, so they skip the duplicate
        ' check.
        If currTable <> "ProdAlt" And currTable <> "ProdCsgn" And currTable <> "CustPrce" And currTable <> "RefPart" Then
            ' Field(Of String) needs currIndex1 to be a string column; grouping returns each key
            ' value that occurs more than once.
            Dim dup = From row In dt.AsEnumerable()
                      Group By PartCode = row.Field(Of String)(currIndex1)
                      Into Cnt = Count()
                      Where Cnt > 1
                      Select PartCode

            ' For example, if AB1 occurs twice and CD2 three times, the message starts with "2
            ' Duplicate" and lists AB1 and CD2 on separate lines.
            If dup.Count > 0 Then
                Dim s As String = vbCrLf
                For i As Integer = 0 To dup.Count - 1
                    s = s + dup.ElementAtOrDefault(i) + vbCrLf
                Next
                Throw New ArgumentException(CStr(dup.Count) + " Duplicate " + currIndex1 + " Found: " + s)
            End If
        End If

        Return True
    End Function

    ''' <summary>
    ''' Counts flagged rows in dtXLS as edits (UID above zero) or adds, plus the fields that will be
    ''' clipped, and shows the totals on pnlUpdate.
    ''' </summary>
    Private Sub btnUpdate_Click(sender As System.Object, e As System.EventArgs) Handles btnUpdate.Click
        Try
            Dim totUpdates As Integer = 0
            Dim totSkipped As Integer = 0
            Dim totAdds As Integer = 0
            Dim totEdits As Integer = 0
            Dim totOversize As Integer = 0
            For i As Integer = 0 To dtXLS.Rows.Count - 1
                If dtXLS.Rows(i).Item("Update") = True Then
                    totUpdates += 1
                    ' Appending "" turns a DBNull or missing UID into an empty string, which Val
                    ' reads as 0, so such a row counts as an add.
                    If Val(dtXLS.Rows(i).Item("UID") & "") > 0 Then
                        totEdits += 1
                    Else
                        totAdds += 1
                    End If
                    ' Each "!" marks one oversize field. Split gives one more piece than there are
                    ' marks, so "1*X,!Desc,!Qty" yields 3 pieces and adds 2.
                    If InStr(xTrim(dtXLS.Rows(i).Item("CellStyle")), "!") > 0 Then
                        totOversize += xTrim(dtXLS.Rows(i).Item("CellStyle")).Split("!").Length - 1
                    End If
                Else
                    totSkipped += 1
                End If
            Next
            ' With nothing flagged, the panel is never shown and no update can start.
            If totUpdates = 0 Then
                MsgBox("No records selected to update...", MsgBoxStyle.Information, "Nothing to update...")
                Return
            End If

            btnEditOnly.Enabled = True
            btnNewOnly.Enabled = True
            ' A mode button stays disabled when its group is empty, so New Only or Edit Only
            ' cannot start a run with no rows.
            If totEdits = 0 Then btnEditOnly.Enabled = False
            If totAdds = 0 Then btnNewOnly.Enabled = False

            If totOversize > 0 Then
                pnlUpdateOversizeWarn.Visible = True
                lblUpdateOversizeWarn.Text = totOversize & " fields will be clipped"
                lblUpdateOversizeWarn.Tag = totOversize
            Else
                pnlUpdateOversizeWarn.Visible = False
            End If

            lblSkipped.Text = "Skipped Records: " & totSkipped
            txtEditCnt.Text = totEdits & " of " & totUpdates
            txtAddCnt.Text = totAdds & " of " & totUpdates
            txtAllCnt.Text = totUpdates & " Records"
            lblUpdateCount.Text = ""
            lblUpdateCount.Visible = True

            Label1.Select()
            pnlUpdate.BringToFront()
            pnlUpdate.Left = 0
            pnlUpdate.Top = 0
            pnlUpdate.Dock = DockStyle.Fill
            pnlUpdate.Visible = True
            Application.DoEvents()

        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "Error..")
            lblStatus.Text = ex.Message
        End Try
    End Sub

    ''' <summary>
    ''' The mode buttons call this after UpdateProcess whether or not it succeeded, because
    ''' UpdateProcess catches its own errors.
    ''' </summary>
    Public Sub closeUpdatePanel()
        pnlUpdate.Visible = False
        StatusStrip1.Visible = True
    End Sub

    Private Sub btnAll_Click(sender As System.Object, e As System.EventArgs) Handles btnAll.Click
        UpdateProcess("A")
        closeUpdatePanel()
    End Sub

    Private Sub btnNewOnly_Click(sender As System.Object, e As System.EventArgs) Handles btnNewOnly.Click
        UpdateProcess("N")
        closeUpdatePanel()
    End Sub

    Private Sub btnEditOnly_Click(sender As System.Object, e As System.EventArgs) Handles btnEditOnly.Click
        UpdateProcess("E")
        closeUpdatePanel()
    End Sub

    ''' <summary>
    ''' meth is "A" (all flagged rows), "N" (only new rows, UID 0) or "E" (only existing rows, UID
    ''' above 0). UpdateProcess works on a copy, so clearing flags and removing columns never
    ''' touches the grid's table.
    ''' </summary>
    Public Sub UpdateProcess(meth As String)
        Try
            Me.Cursor = Cursors.WaitCursor

            lblStatus.Text = "Updating Server..."
            Application.DoEvents()
            Dim dtOnlineData As New DataTable
            cboFilter.SelectedIndex = 0
            ' dvData.Table is the underlying table, not the filtered view, so the copy holds every
            ' row whatever filter is selected.
            dtOnlineData = dvData.Table.Copy

            ' Any type not matched below stays "Customer". Any item containing "Matrix", in any
            ' case, maps to CustPrce.
            Dim tableName As String = "Customer"
            If cboType.SelectedItem = "Product" Then tableName = "Product"
            If cboType.SelectedItem = "Product - Barcode/Part" Then tableName = "Product"
            If cboType.SelectedItem = "ProdPack" Then tableName = "ProdPack"
            If cboType.SelectedItem = "Supplier" Then tableName = "Supplier"
            If cboType.SelectedItem = "Alternates - Part/SuppPart" Then tableName = "ProdAlt"
            If cboType.SelectedItem = "Alternates - Part/SuppCode" Then tableName = "ProdAlt"
            If InStr(cboType.SelectedItem, "Matrix", vbTextCompare) > 0 Then tableName = "CustPrce"
            If cboType.SelectedItem = "ProdCsgn" Then tableName = "ProdCsgn"
            If cboType.SelectedItem = "Reference File - Mfg/Part" Then tableName = "RefPart"
            If cboType.SelectedItem = "Reference File - Part/Brand" Then tableName = "RefPart"
            If cboType.SelectedItem = "A1 Promotional Catalogue" Then tableName = "Product"
            If cboType.SelectedItem = "PeachOnline Users" Then tableName = "POLUsers"


            ' Edit-only mode unflags new rows; the next block does the reverse for new-only mode.
            ' Mode "A" keeps the user's flags as they are.
            If meth = "E" Then
                For i As Integer = 0 To dtOnlineData.Rows.Count - 1
                    If Val(dtOnlineData.Rows(i).Item("UID") & "") = 0 Then dtOnlineData.Rows(i).Item("Update") = False
                Next
            End If

            If meth = "N" Then
                For i As Integer = 0 To dtOnlineData.Rows.Count - 1
                    If Val(dtOnlineData.Rows(i).Item("UID") & "") > 0 Then dtOnlineData.Rows(i).Item("Update") = False
                Next
            End If

            If meth = "A" Then
            End If

            'Removing unselected records for either "all" or "edit/add" records
            Dim rec As Integer = dtOnlineData.Rows.Count - 1
            ' VB fixes the loop bound at its original value, so the i <= rec guard skips indexes
            ' past the shrinking table. After a removal, i - 2 followed by Next re-checks the row
            ' that moved into slot i. Example: for flags [F,T,F], rows 0 and 2 are removed and [T]
            ' remains.
            For i As Integer = 0 To rec
                ' After removing row 0, i becomes -2 and then -1 after Next; this sets it back to
                ' 0.
                If i = -1 Then i = 0
                If i <= rec AndAlso dtOnlineData.Rows(i).Item("Update") = False Then
                    dtOnlineData.Rows.RemoveAt(i)
                    rec = dtOnlineData.Rows.Count - 1
                    i = i - 2
                End If
            Next

            ' Update and CellStyle are screen-only columns and are dropped before sending.
            dtOnlineData.Columns.Remove("Update")
            dtOnlineData.Columns.Remove("CellStyle")

            Dim str As String = "part, custcode, suppcode, grpcode, subgroup, group, code, rptcode, area, mktcode, cycle, billto, location, prefsupp"


            For col As Integer = 0 To dtOnlineData.Columns.Count - 1
                ' InStr does a substring match against the whole list, so any column name found
                ' inside it counts as a match, not only exact entries. Matching values are trimmed
                ' and uppercased, and nulls become "".
                If InStr(str, LCase(dtOnlineData.Columns(col).ColumnName), vbTextCompare) > 0 Then
                    For row As Integer = 0 To dtOnlineData.Rows.Count - 1
                        dtOnlineData.Rows(row).Item(col) = UCase(Trim(dtOnlineData.Rows(row).Item(col) & ""))
                    Next
                End If
            Next

            Dim DBname As String = "pbs.mdb"
            ' The database file depends on currTable, not on the tableName worked out above.
            If currTable = "RefPart" Then DBname = "pbsref.mdb"


            ' Math.Ceiling rounds up, so 2500 rows give 3 batches of 1000, 1000 and 500. Zero rows
            ' give no batches and no server call, but the success message still appears.
            Dim parts As Integer = Math.Ceiling(dtOnlineData.Rows.Count / 1000)
            dtOnlineData.TableName = tableName

            Dim pn As Integer = 0
            Dim updates As Integer = 0
            Dim rtn As String
            Dim g As Integer = 0

            For pn = 0 To parts - 1

                Dim dtParts As New DataTable
                ' Clone copies the schema and TableName but no rows.
                dtParts = dtOnlineData.Clone()
                ' updates holds the next unsent row index across batches, and the inner loop stops
                ' at the (pn + 1) * 1000 boundary.
                For i As Integer = updates To dtOnlineData.Rows.Count - 1
                    dtParts.ImportRow(dtOnlineData.Rows(i))
                    updates = updates + 1
                    If updates >= (pn + 1) * 1000 Then Exit For
                Next
                g += dtParts.Rows.Count
                lblUpdateCount.Text = "Updating: " & g & " / " & dtOnlineData.Rows.Count
                Application.DoEvents()

                Dim dsUpdate As New DataSet
                dsUpdate.Tables.Add(dtParts)
                Dim dxData As String = ""
                ' UID is moved to the first column of every batch before it is serialised.
                dsUpdate.Tables(0).Columns("UID").SetOrdinal(0)
                dxData = NetObj.CreateDXFromDataSet(dsUpdate)
                ' Both spellings of the blank marker are collapsed before "<" and "&" are swapped
                ' for "`" and "^".
                dxData = dxData.Replace("~_{blank}~", "~_~")
                dxData = dxData.Replace("~_{BLANK}~", "~_~")
                dxData = dxData.Replace("<", "`").Replace("&", "^")

                rtn = NetObj.UpdatePbsDataDX(dxData, tableName, DBLocation, DBname, ServerIP, False, "")
                ' A reply that starts with "!" throws, which stops the remaining batches. Batches
                ' already sent are not undone.
                If Mid(rtn, 1, 1) = "!" Then Throw New ArgumentException("Update Error: " & rtn)
            Next

            MsgBox("Success! Records updated...", MsgBoxStyle.Information, "Completed")
            dgData.DataSource = Nothing
            ' Clearing the grid and disabling Update stops the same data from being sent twice.
            btnUpdate.Enabled = False

            lblStatus.Text = "Success! Records updated..."
            lblUpdateCount.Text = ""
            Application.DoEvents()

        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "Error..")
            lblStatus.Text = ex.Message
        End Try
        ' This sits outside the Try, so the cursor is reset after both success and error.
        Me.Cursor = Cursors.Default
    End Sub

    Private Sub Form1_Resize(sender As Object, e As System.EventArgs) Handles Me.Resize

    End Sub

    Public Sub resizeGrid()
    End Sub

    ''' <summary>
    ''' Recounts totalNew, totalEdited and totalOver from scratch, and exits without a table or a
    ''' UID column. The first pass colours the key of each new row light blue. The second pass
    ''' applies the CellStyle markers. Each pass's elapsed time goes into timestamp.
    ''' </summary>
    Public Sub setRowColor(Optional ByVal customMsg As String = "")
        totalNew = 0
        totalEdited = 0
        totalOver = 0

        If IsNothing(dvData.Table) Then Exit Sub
        If dvData.Table.Columns.Contains("UID") = False Then Exit Sub
        lblStatus.Text = "Setting Row Colour..."
        If customMsg = "" Then customMsg = "Formatting..."
        displayFloatingMessage(True, customMsg, "")
        Application.DoEvents()

        sw.Stop()
        sw.Reset()
        sw.Start()

        For row As Integer = 0 To dgData.Rows.Count - 1
            If Val(dgData.Rows(row).Cells("UID").Value & "") = 0 Then
                totalNew += 1
                dgData.Rows(row).Cells(currIndex1).Style.BackColor = Color.LightBlue
            Else
                totalEdited += 1
            End If
        Next

        sw.Stop()
        timestamp.Add(lblStatus.Text & " (Blue Scan) " & Format(sw.Elapsed.TotalSeconds, "0.000"))
        sw.Reset()
        sw.Start()

        Dim changeSrc As Boolean = False
        If cboType.SelectedItem = "A1 Promotional Catalogue" Then changeSrc = True



        Dim str As String = ""
        Dim t As String = ""
        For row As Integer = 0 To dgData.Rows.Count - 1
            str = xTrim(dgData.Rows(row).Cells("CellStyle").Value)
            '1*NewDesc,3*OldSrc,UpperR*UpperL,Qty,4*Category,
            If str > "" Then
                ' Nothing is coloured unless CellStyle has at least two comma-separated parts.
                ' Part 0 is never treated as a cell name and only drives the green source
                ' colouring. For "1*X,!Desc,Qty", Desc turns yellow and raises totalOver, and Qty
                ' turns orange.
                If str.Split(",").Count > 1 Then 'if there is more than one cell per single field

                    For inx As Integer = 1 To str.Split(",").Count - 1
                        t = str.Split(",")(inx)
                        If t > "" Then
                            If Mid(t, 1, 1) = "!" Then
                                dgData.Rows(row).Cells(t.Replace("!", "")).Style.BackColor = Color.Yellow
                                totalOver += 1
                            Else
                                dgData.Rows(row).Cells(t).Style.BackColor = Color.Orange
                            End If
                        End If
                    Next

                    If changeSrc Then
                        ' The number before "*" in part 0 picks which key column turns pale green:
                        ' 1 for currIndex1, 2 for currIndex2. This applies only to the A1
                        ' catalogue type.
                        If Val(str.Split(",")(0).Split("*")(0)) = 1 Then
                            dgData.Rows(row).Cells(currIndex1).Style.BackColor = Color.PaleGreen
                        ElseIf Val(str.Split(",")(0).Split("*")(0)) = 2 Then
                            dgData.Rows(row).Cells(currIndex2).Style.BackColor = Color.PaleGreen
                        End If
                    End If
                End If
            End If
        Next
        sw.Stop()
        timestamp.Add(lblStatus.Text & " (Orange Scan)  " & Format(sw.Elapsed.TotalSeconds, "0.000"))

        lblStatus.Text = "Displaying " & dgData.Rows.Count & " Rows ..."
        Application.DoEvents()
        displayFloatingMessage(False, "", "")
    End Sub

    Public Sub compareCells()
    End Sub

    ''' <summary>
    ''' Appending "" turns Nothing or DBNull into an empty string before trimming, so callers can
    ''' compare against "".
    ''' </summary>
    Public Function xTrim(s As Object) As String
        s = Trim(s & "")
        Return s
    End Function

    ''' <summary>
    ''' After trimming and lowercasing, only true/t, -1/1 and yes/y give True. Empty or any other
    ''' text gives False.
    ''' </summary>
    Public Function xTrue(s As String) As Boolean
        s = LCase(Trim(s & ""))
        If s = "true" Or s = "t" Then Return True
        If s = "-1" Or s = "1" Then Return True
        If s = "yes" Or s = "y" Then Return True

        Return False
    End Function

    Private Sub dgData_CellClick(sender As Object, e As System.Windows.Forms.DataGridViewCellEventArgs) Handles dgData.CellClick
        ' A header click (row -1) starts a sort, so the wait cursor shows until dgData_Sorted
        ' recolours the rows and restores it.
        If e.RowIndex = -1 Then Me.Cursor = Cursors.WaitCursor
    End Sub

    Private Sub dgData_Sorted(sender As Object, e As System.EventArgs) Handles dgData.Sorted
        setRowColor("Sorting...")
        Me.Cursor = Cursors.Default
    End Sub

    ''' <summary>
    ''' Handling DataError replaces the grid's default error dialog with this message.
    ''' </summary>
    Private Sub dgData_DataError(sender As Object, e As System.Windows.Forms.DataGridViewDataErrorEventArgs) Handles dgData.DataError
        MsgBox("Not a Valid format...", MsgBoxStyle.Exclamation, "Error..")
    End Sub

    Private Sub lnkLoadXLS_LinkClicked(sender As System.Object, e As System.Windows.Forms.LinkLabelLinkClickedEventArgs) Handles lnkLoadXLS.LinkClicked
        LoadXLSFile()
    End Sub

    ''' <summary>
    ''' Returns False if the column is missing and True if it already has the target type. Otherwise
    ''' it inserts a new column at the same position, converts each value, removes the original and
    ''' renames the new one. A value that fails conversion, such as "abc" or DBNull to Integer,
    ''' stays DBNull in the new column.
    ''' </summary>
    Public Function ChangeDataTableColumnDataType(ByVal i_dtTable As DataTable _
                                               , ByVal i_sColumnName As String _
                                               , ByVal i_oNewType As System.Type) As Boolean
        If Not i_dtTable.Columns.Contains(i_sColumnName) Then
            Return False
        End If

        Dim originalDataColumn As System.Data.DataColumn = i_dtTable.Columns(i_sColumnName)
        If (originalDataColumn.DataType Is i_oNewType) Then
            Return True
        End If

        Try
            Dim temporaryDataColumn As System.Data.DataColumn = New System.Data.DataColumn("$temporary^", i_oNewType)
            i_dtTable.Columns.Add(temporaryDataColumn)
            temporaryDataColumn.SetOrdinal(i_dtTable.Columns.IndexOf(originalDataColumn))
            For Each row As System.Data.DataRow In i_dtTable.Rows
                Try
                    row("$temporary^") = Convert.ChangeType(row(i_sColumnName), i_oNewType)
                Catch ex As Exception
                End Try
            Next
            i_dtTable.Columns.Remove(i_sColumnName)
            temporaryDataColumn.ColumnName = i_sColumnName
        Catch ex As Exception
            Return False
        End Try

        Return True
    End Function

    ''' <summary>
    ''' Builds a one-sheet template: row 0 holds the column names of dtCurrTable, and row 1 holds
    ''' the first record's values in italic when there is one. It saves the file next to the
    ''' executable and opens it.
    ''' </summary>
    Private Sub lnkExport_LinkClicked(sender As System.Object, e As System.Windows.Forms.LinkLabelLinkClickedEventArgs) Handles lnkExport.LinkClicked
        Dim ef As New ExcelFile
        Dim strFile As String = ""
        Try

            Dim sheetName As String = cboType.SelectedItem.replace("/", "").replace("\", "")
            Dim ws As ExcelWorksheet = ef.Worksheets.Add(sheetName)

            ' GemBox font sizes are in twentieths of a point, so 11 * 20 means 11 pt.
            ef.Styles.Normal.Font.Size = 11 * 20
            ef.Styles.Normal.Font.Name = "Arial"

            Dim cell As ExcelCell

            Dim ForeColor As SpreadsheetColor = GemBox.Spreadsheet.SpreadsheetColor.FromName(CType(64, GemBox.Spreadsheet.ColorName))

            For i As Integer = 0 To dtCurrTable.Columns.Count - 1
                cell = ws.Cells(0, i)
                cell.Value = dtCurrTable.Columns(i).ColumnName
                If dtCurrTable.Rows.Count > 0 Then
                    cell = ws.Cells(1, i)
                    cell.Style.Font.Size = 10 * 20
                    cell.Style.Font.Italic = True
                    cell.Style.Font.Color = ForeColor
                    cell.Value = dtCurrTable.Rows(0).Item(dtCurrTable.Columns(i).ColumnName)
                End If
            Next

            strFile = Application.StartupPath & "\" & sheetName & " Struture.xls"

            ef.Save(strFile)

            If File.Exists(strFile) Then System.Diagnostics.Process.Start(strFile)
        Catch ex As Exception
            Dim m As String = ex.Message
            ' A locked file is detected by its message text. Only Yes saves a second copy; No and
            ' Cancel both leave silently.
            If InStr(m, "because it is being used by another process.", vbTextCompare) > 0 Then
                m = "File already open, save as a separate file?"
                Dim result As DialogResult = MessageBox.Show(m, "", MessageBoxButtons.YesNoCancel)
                If result = System.Windows.Forms.DialogResult.Cancel Then Exit Sub
                If result = System.Windows.Forms.DialogResult.No Then Exit Sub
                If result = System.Windows.Forms.DialogResult.Yes Then
                    Try
                        ' Appending the current tick count gives the copy a new name, so it does
                        ' not collide with the open file.
                        strFile = strFile.Replace(".xls", "_" & Now.Ticks & ".xls")

                        ef.Save(strFile)
                        If File.Exists(strFile) Then System.Diagnostics.Process.Start(strFile)
                    Catch ex2 As Exception
                        MsgBox(ex2.Message, MsgBoxStyle.Exclamation, "Error..")
                    End Try
                End If

            Else
                MsgBox(m, MsgBoxStyle.Exclamation, "Error..")
            End If
        End Try

    End Sub

    ''' <summary>
    ''' Lists the timestamp entries in the order they were added; each setRowColor run adds two.
    ''' </summary>
    Private Sub PictureBox1_DoubleClick(sender As Object, e As System.EventArgs) Handles PictureBox1.DoubleClick
        Dim msg As String = "Time Log:"
        For Each s As String In timestamp
            msg = msg + vbCrLf + s
        Next
        MsgBox(msg, MsgBoxStyle.Information, "Time Log")
    End Sub

    ''' <summary>
    ''' Closes the panel without sending anything.
    ''' </summary>
    Private Sub picCloseUpdate_Click(sender As Object, e As System.EventArgs) Handles picCloseUpdate.Click
        closeUpdatePanel()
    End Sub

End Class
