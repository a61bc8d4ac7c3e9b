' Exports purchase invoices from the Pbstrans table to a Purchases.csv file laid out as a Xero
' import, maps the GL codes, and then flags the exported rows. Supplier balances can be reset for
' a date range, and the GL crossover grid that drives the code mapping is kept here.
' ExportPurchases queries the rows, runs them through lookupGLCode (which reads dtXover), and
' builds one or two CSV lines per invoice with createPurchaseDT's columns. It saves the Exported
' flags through NetObj only after the file has been written. Option Compare Text makes every "="
' and ">" string test below case-insensitive, so "gisum" matches "GISUM".
Option Compare Text

Imports PeachOnlineServer.BL
Imports RalreNor
Imports System.IO
Imports GemBox

Partial Public Class GLXero
    Inherits System.Windows.Forms.UserControl

    ''' <summary>
    ''' Merges split-tax rows in a copy of dt and returns that copy. Purchase rows (ID GISUM) that
    ''' share a reference and have exactly one PurchCtrl row and one GSTInputCtrl row become one
    ''' row. For daily sales, the GSTPayableCtrl row is dropped once a single SalesCtrl row has been
    ''' tagged.
    ''' </summary>
    Public Function CombineGSTWithTotal(ByVal dt As DataTable) As DataTable
        ' The column is added to the caller's table before the copy is taken, so the copy has it
        ' too. Calling twice on the same table throws DuplicateNameException.
        dt.Columns.Add("tax")

        Dim dvCombine As DataView
        Dim dr As DataRow
        Dim reference As String
        Dim ID As String
        Dim j As Integer
        ' Holds purchase references and sales IDs already handled, so later rows of the same group
        ' are skipped. Both kinds of key share this one list.
        Dim arrID As New List(Of String)

        dvCombine = New DataView
        dvCombine.Table = dt.Copy
        If dvCombine.Count > 0 Then
            reference = ""
            ' Rows are only edited or marked inside the loop and are deleted afterwards, so the
            ' row indices stay stable while the loop runs.
            For j = 0 To dvCombine.Table.Rows.Count - 1
                dr = dvCombine.Table.Rows(j)
                If Trim(dr.Item("ID") & "") = "GISUM" Then     'CHECK FOR SPLIT TAX - purchases
                    reference = Trim(dr.Item("reference") & "")
                    If arrID.Contains(reference) = False Then
                        With dvCombine
                            ' Single quotes in the reference are doubled so the RowFilter literal
                            ' stays valid. The filter narrows the view to this invoice's
                            ' control-account rows.
                            .RowFilter = "reference = '" & Replace(reference, "'", "''") & "' and (glcode = '" & PurchCtrl & "' or glcode = '" & GSTInputCtrl & "')"
                            ' A merge happens only when exactly two rows match. With one row (no
                            ' GST line) or three or more, the group is recorded nowhere and is
                            ' left untouched.
                            If dvCombine.Count = 2 Then
                                ' The first row the filtered view returns absorbs the second one's
                                ' values. With numeric columns, credits of 100 and 10 give 110 on
                                ' the kept row.
                                dvCombine.Item(0).Item("Credit") = dvCombine.Item(0).Item("Credit") + dvCombine.Item(1).Item("Credit") 'add totals (gst+total)
                                dvCombine.Item(0).Item("Debit") = dvCombine.Item(0).Item("Debit") + dvCombine.Item(1).Item("Debit") 'add totals (gst+total)
                                dvCombine.Item(0).Item("Amount") = dvCombine.Item(0).Item("Amount") + dvCombine.Item(1).Item("Amount") 'add totals (gst+total)
                                '-------------------------------------------------
                                dvCombine.Item(0).Item("GLCODE") = PurchCtrl
                                ' The row is only tagged here, so the filter and the loop still
                                ' see it. Real deletion waits until every group is done.
                                dvCombine.Item(1).Item("GLCODE") = "DELETE"                 'mark for deletion
                                dvCombine.Item(0).Item("Tax") = "GST on Expenses"
                                arrID.Add(reference)
                            End If

                            ' The filter is cleared so the next pass through the loop starts from
                            ' the whole table.
                            .RowFilter = ""
                        End With
                    End If
                ElseIf Trim(dr.Item("Reference") & "") = "Daily Sales" Then     'CHECK FOR SPLIT TAX - sales
                    ' Sales rows are grouped by ID rather than by reference, because every sales
                    ' row has the same "Daily Sales" reference.
                    ID = Trim(dr.Item("ID") & "")
                    If arrID.Contains(ID) = False Then
                        With dvCombine
                            .RowFilter = "id = '" & Replace(ID, "'", "''") & "' and (glcode = '" & SalesCtrl & "')"
                            ' The GST row is removed only when the ID has exactly one sales row.
                            ' That tagged row then carries the tax instead.
                            If dvCombine.Count = 1 Then
                                dvCombine.Item(0).Item("Tax") = "GST on Income"
                                With dvCombine
                                    .RowFilter = "id = '" & Replace(ID, "'", "''") & "' and (glcode = '" & GSTPayableCtrl & "')"
                                    If dvCombine.Count = 1 Then
                                        dvCombine.Item(0).Item("GLCODE") = "DELETE"
                                    End If
                                End With
                                arrID.Add(ID)
                            End If
                            .RowFilter = ""
                        End With
                    End If
                End If
            Next
        End If

        'Remove Deleted .....
        dvCombine.RowFilter = "glcode = 'DELETE'"
        ' Each Delete drops the row from the filtered view, so index 0 is always the next marked
        ' row. The loop ends when none are left. Rows that were not newly added stay in the table
        ' in Deleted state until AcceptChanges is called.
        While dvCombine.Count > 0
            dvCombine.Item(0).Delete()
        End While
        dvCombine.RowFilter = ""
        Return dvCombine.Table

    End Function
    ''' <summary>
    ''' Runs the whole purchase export: query, GL mapping, CSV build, file write, then flag update.
    ''' Every exit path reaches Exit_Renamed, which restores the cursor and shows the status icon.
    ''' </summary>
    Public Sub ExportPurchases()
        Try
            Me.Cursor = Cursors.WaitCursor

            Dim pbsDB As String = "pbs.mdb"
            Dim whereDB As String = "pbs.mdb"
            ' With a split database, Pbstrans is read from pbo.mdb while supplier still comes from
            ' pbs.mdb, as the qualified table names in the query show.
            If splitDB Then whereDB = "pbo.mdb"

            lblStatus.Text = "Reading Pbstrans Table..."
            Application.DoEvents()

            'GET FREIGHT GLCODE FROM XERO TAB
            Dim frt As String = txtFreightPurch.Text

            'READ PBSTRANS TABLE (GL)
            Dim dsX As New DataSet
            Dim SqlPBS As String = ""
            Dim fDate As String = ""
            Dim tDate As String = ""
            ' Dates go into Access-style #...# literals with the month spelled out, so day and
            ' month cannot be swapped.
            fDate = dateFrom.Value.Date.ToString("dd/MMM/yyyy")
            tDate = dateTo.Value.Date.ToString("dd/MMM/yyyy")
            Dim dtPbstrans As DataTable
            Dim k As Integer
            Dim i As Integer
            Dim j As Integer


            SqlPBS = ""
            SqlPBS = ""
            SqlPBS = "Select p.UID, p.Name, p.OrderNo, p.InvNo, p.Glcode, p.Subtotal, p.DueDate, "
            SqlPBS &= "p.GST, p.Freight, p.Paid, p.enteredfrom, s.days, p.Exported "
            If splitDB Then
                SqlPBS &= " from pbo.Pbstrans as p left join pbs.supplier as s "
            Else
                SqlPBS &= " from Pbstrans as p left join supplier as s "
            End If
            ' Only rows with GLStatus pbs or glc that are not suspended are taken. The left join
            ' keeps invoices whose supplier has no matching record, and their Days value is then
            ' empty.
            SqlPBS &= "on p.suppcode = s.suppcode where (GLStatus = 'pbs' or GLStatus = 'glc') and (Suspended = false) and "
            SqlPBS &= " (duedate >=#" & fDate & "# and duedate <=#" & tDate & "#) "
            ' In Access SQL, * is the Like wildcard, so this keeps IDs beginning with GI.
            SqlPBS &= " and p.id like 'GI*' "
            ' Ticking chkNoFlag drops the exported filter, so rows already exported are sent
            ' again.
            If chkNoFlag.Checked = False Then
                SqlPBS &= "and (exported = false) "
            End If
            SqlPBS &= "Order by p.ID"

            ' Typing "sql" in the admin box shows the built query before it runs.
            If LCase(txtAdminPass.Text & "") = "sql" Then MsgBox(SqlPBS, , "Export GI Services")
            dsX = NetObj.GetPBSDataDS(SqlPBS, DBLcn, whereDB, 0, True, ServerIP, "", False, "")

            If dsX.Tables.Count > 0 Then
                If dsX.Tables(0).Rows.Count > 0 Then
                    Dim dr As DataRow
                    For k = 0 To dsX.Tables(0).Rows.Count - 1
                        dr = dsX.Tables(0).Rows(k)
                        ' Each amount is rounded to two decimals, so a freight of 12.5 is stored
                        ' back as "12.50". Empty values become 0.00.
                        dr.Item("freight") = Format(Val(dr.Item("freight") & ""), "#####.#0")
                        dr.Item("subtotal") = Format(Val(dr.Item("subtotal") & ""), "#####.#0")
                        dr.Item("GST") = Format(Val(dr.Item("GST") & ""), "#####.#0")
                    Next
                    dtPbstrans = New DataTable      'HOLDS THE NEW Converted GL CROSSOVER VALUES
                    ' lookupGLCode changes the table it is given and returns it, so dtPbstrans and
                    ' dsX.Tables(0) are the same object from here on.
                    dtPbstrans = lookupGLCode(dsX.Tables(0))
                    ' A table name starting with "!" is how lookupGLCode reports a failure. The
                    ' throw sends control to the Catch, which shows the error icon.
                    If Mid(dtPbstrans.TableName, 1, 1) = "!" Then
                        MsgBox(dtPbstrans.TableName, MsgBoxStyle.Exclamation)
                        Throw New Exception
                    End If
                    '------------------------------------------
                    Dim dtXero As DataTable 'HOLDS THE CONVERTED DATA FROM PBSTRANS
                    Dim drNew As DataRow
                    Dim drPbs As DataRow
                    dtXero = New DataTable
                    dtXero = createPurchaseDT(dtXero)
                    For i = 0 To dsX.Tables(0).Rows.Count - 1
                        drPbs = dsX.Tables(0).Rows(i)
                        If i Mod 10 <> 0 Then
                            lblStatus.Text = "Preparing for XERO Format - (Line: " & i & ")"
                            Application.DoEvents()
                        End If
                        'CREATE PURCHASES DT
                        '---------- - ----------- -- - --- - - --  - -- - - - -- - --- - - - -- - -
                        ' POPULATE DR Start --------------------------------------------------------
                        drNew = dtXero.NewRow
                        ' Xero's contact fields other than the name are sent blank on every line.
                        drNew.Item("*ContactName") = Trim(drPbs.Item("Name") & "")
                        drNew.Item("EmailAddress") = ""
                        drNew.Item("POAddressLine1") = ""
                        drNew.Item("POAddressLine2") = ""
                        drNew.Item("POAddressLine3") = ""
                        drNew.Item("POAddressLine4") = ""
                        drNew.Item("POCity") = ""
                        drNew.Item("PORegion") = ""
                        drNew.Item("POPostalCode") = ""
                        drNew.Item("POCountry") = ""
                        drNew.Item("*InvoiceNumber") = Trim(drPbs.Item("InvNo") & "")
                        drNew.Item("*InvoiceDate") = Trim(drPbs.Item("DueDate") & "")
                        drNew.Item("*DueDate") = Trim(drPbs.Item("DueDate") & "")
                        '-------------------------------------------------------------------------------
                        'GET DUE DATE OFFSET
                        Dim diff As Integer = Val(drPbs.Item("Days") & "")
                        ' A supplier with no Days value, or with zero, gets 30 days.
                        If diff = 0 Then diff = 30
                        Dim dat As Date = Format(CDate(Trim(drPbs.Item("DueDate") & "")), "dd/MMM/yyyy")
                        ' Day 0 of the following month is the last day of this month. A due date
                        ' of 15 Mar becomes 31 Mar, and with 30 days the Xero due date is 30 Apr.
                        ' For December, month 13 day 0 gives 31 Dec.
                        dat = DateSerial(Year(dat), Month(dat) + 1, 0)     'last day of due date month
                        Dim dueDte As Date = DateAdd(DateInterval.Day, diff, dat)
                        drNew.Item("*DueDate") = dueDte
                        '-------------------------------------------------------------------------------
                        drNew.Item("InventoryItemCode") = ""
                        drNew.Item("Description") = "Purchase " & Trim(drPbs.Item("DueDate") & "") & " " & Trim(drPbs.Item("Name") & "")
                        drNew.Item("*Quantity") = 1
                        ' The quantity is fixed at 1, so the whole subtotal is the unit amount.
                        ' Freight goes on a separate line.
                        drNew.Item("*UnitAmount") = Val(drPbs.Item("SubTotal") & "")
                        drNew.Item("*AccountCode") = Trim(drPbs.Item("GLCode") & "")
                        ' A line is GST-free only when it has no GST but a non-zero subtotal. When
                        ' both are zero the line is still sent as GST on Expenses.
                        If Val(drPbs.Item("GST") & "") = 0 And Val(drPbs.Item("Subtotal") & "") <> 0 Then
                            drNew.Item("*TaxType") = "GST Free Expenses"
                        Else
                            drNew.Item("*TaxType") = "GST on Expenses"
                        End If
                        drNew.Item("TrackingName1") = ""
                        drNew.Item("TrackingOption1") = ""
                        drNew.Item("TrackingName2") = ""
                        drNew.Item("TrackingOption2") = ""
                        drNew.Item("Currency") = ""
                        ' POPULATE DR End ----------------------------------------------------------
                        '---------- - ----------- -- - --- - - --  - -- - - - -- - --- - - - -- - -
                        dtXero.Rows.Add(drNew)

                        'CHECK FOR SPLIT FREIGHT AND CREATE NEW LINE (XERO)
                        If Val(drPbs.Item("Freight") & "") <> 0 Then
                            ' The freight line copies the contact, invoice and due-date values of
                            ' the main line, so Xero groups both under one invoice number.
                            drNew = dtXero.NewRow
                            drNew.Item("*ContactName") = Trim(drPbs.Item("Name") & "")
                            drNew.Item("EmailAddress") = ""
                            drNew.Item("POAddressLine1") = ""
                            drNew.Item("POAddressLine2") = ""
                            drNew.Item("POAddressLine3") = ""
                            drNew.Item("POAddressLine4") = ""
                            drNew.Item("POCity") = ""
                            drNew.Item("PORegion") = ""
                            drNew.Item("POPostalCode") = ""
                            drNew.Item("POCountry") = ""
                            drNew.Item("*InvoiceNumber") = Trim(drPbs.Item("InvNo") & "")
                            drNew.Item("*InvoiceDate") = Trim(drPbs.Item("DueDate") & "")
                            drNew.Item("*DueDate") = Trim(drPbs.Item("DueDate") & "")
                            '-------------------------------------------------------------------------------
                            'GET DUE DATE OFFSET
                            diff = Val(drPbs.Item("Days") & "")
                            If diff = 0 Then diff = 30
                            dat = Format(CDate(Trim(drPbs.Item("DueDate") & "")), "dd/MMM/yyyy")
                            dat = DateSerial(Year(dat), Month(dat) + 1, 0)     'last day of due date month
                            dueDte = DateAdd(DateInterval.Day, diff, dat)
                            drNew.Item("*DueDate") = dueDte
                            '-------------------------------------------------------------------------------
                            drNew.Item("InventoryItemCode") = ""
                            drNew.Item("Description") = "Freight " & Trim(drPbs.Item("DueDate") & "") & " " & Trim(drPbs.Item("Name") & "")
                            drNew.Item("*Quantity") = 1
                            drNew.Item("*UnitAmount") = Val(drPbs.Item("Freight") & "")
                            ' Freight is posted to the code typed in txtFreightPurch, not to the
                            ' mapped GL code.
                            drNew.Item("*AccountCode") = frt
                            If Val(drPbs.Item("GST") & "") = 0 And Val(drPbs.Item("Subtotal") & "") <> 0 Then
                                drNew.Item("*TaxType") = "GST Free Expenses"
                            Else
                                drNew.Item("*TaxType") = "GST on Expenses"  'should be the same as main line
                            End If
                            drNew.Item("TrackingName1") = ""
                            drNew.Item("TrackingOption1") = ""
                            drNew.Item("TrackingName2") = ""
                            drNew.Item("TrackingOption2") = ""
                            drNew.Item("Currency") = ""
                            dtXero.Rows.Add(drNew)
                        End If
                        ' The flag is set only in memory here. It is stored later through
                        ' UpdatePbsDataDX.
                        drPbs.Item("Exported") = True
                    Next
                    '-------------------------------------------------------------CSV FILE
                    lblStatus.Text = "Updating Pbstrans Exported Flag..."
                    Application.DoEvents()
                    Dim dsSQL As DataSet = New DataSet
                    ' The copy is trimmed to UID and Exported so that only the flag is written
                    ' back. The loop walks dtPbstrans's columns, which have the same names, so
                    ' removing columns from the copy does not upset the loop.
                    dsSQL = dsX.Copy
                    For i = 0 To dtPbstrans.Columns.Count - 1
                        With dtPbstrans.Columns(i)
                            If .ColumnName <> "UID" And .ColumnName <> "Exported" Then
                                dsSQL.Tables(0).Columns.Remove(.ColumnName)
                            End If
                        End With
                    Next

                    Dim flagErr As Boolean = True
                    Dim sDX As String = ""
                    Dim strErr As String = ""
                    sDX = NetObj.CreateDXFromDataSet(dsSQL)
                    '----------------------------------------------------------
                    lblStatus.Text = "Writing Purchases.csv File... "
                    Application.DoEvents()

                    'WRITE DATATABLES TO FILE
                    Dim filePath As String = Trim(txtExportFolder.Text) & "/Purchases.csv"
                    ' FileMode.Create overwrites any earlier Purchases.csv in the chosen folder.
                    Dim FS As FileStream = New FileStream(filePath, FileMode.Create, FileAccess.ReadWrite, FileShare.ReadWrite)
                    Dim SR As StreamWriter = New StreamWriter(FS)
                    Try
                    'WRITE HEADER LINE ----------------------------------------------------------------------
                    Dim str As String = ""
                    Dim cell As String = ","
                    For x As Integer = 0 To dtXero.Columns.Count - 1 Step 1
                        ' Every column name is followed by a comma, so the header line ends with a
                        ' trailing comma. Each data line below ends the same way.
                        str &= dtXero.Columns(x).ColumnName & cell
                    Next
                    SR.WriteLine(str)

                    'WRITE DATA ----------------------------------------------------------------------
                    For i = 0 To dtXero.Rows.Count - 1
                        dr = dtXero.Rows(i)
                        str = ""
                        If i Mod 10 <> 0 Then
                            lblStatus.Text = "Writing Purchases.csv File - (Line: " & i & ")"
                            Application.DoEvents()
                        End If
                        For j = 0 To dtXero.Columns.Count - 1
                            ' Each value is trimmed and passed through CsvQuoteField before it is
                            ' joined. Date columns come out as text in the current culture's
                            ' format.
                            str &= CsvQuoteField(Trim(dtXero.Rows(i).Item(j) & "")) & cell
                        Next
                        SR.WriteLine(Trim(str))
                        str = ""
                    Next

                    'FINISHED WRITE CLEAN UP----------------------------------------------------------------
                    Finally
                        ' Closing the writer also closes the FileStream, even when writing a line
                        ' throws.
                        SR.Close()
                    End Try

                    strErr = NetObj.UpdatePbsDataDX(sDX, "PBSTRANS", DBLcn, whereDB, ServerIP, False, "")
                    ' The flags are saved only once the file is written. A result starting with "!"
                    ' is a failure: nothing has been flagged, so a rerun exports these rows again.
                    If Mid(strErr, 1, 1) = "!" Then
                        MsgBox("Updating the 'Exported' Flag in Pbstrans failed... rerun export. ##ErrorMsg: " & strErr, MsgBoxStyle.Exclamation)
                        lblStatus.Text = ">>> Export Failed, Try again..."
                        Application.DoEvents()
                        GoTo Exit_Renamed
                    Else
                        flagErr = False
                    End If

                Else
                    ' The query ran but matched no rows, so nothing is written and no flags
                    ' change.
                    lblStatus.Text = "### No data required for export..."
                    PictureBox3.Image = My.Resources.information_24
                    GoTo Exit_Renamed
                End If
            Else
                lblStatus.Text = "### Error accessing database..."
                PictureBox3.Image = My.Resources.delete2_24
                GoTo Exit_Renamed
            End If

            lblStatus.Text = ">>> Purchases Export Completed"
            PictureBox3.Image = My.Resources.check3_24

        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation)
            PictureBox3.Image = My.Resources.delete2_24
        End Try

Exit_Renamed:
        PictureBox3.Visible = True
        Me.Cursor = Cursors.Default
        Application.DoEvents()

    End Sub
    Private Function createPurchaseDT(ByVal dt As DataTable) As DataTable
        Dim triString As Type = Type.GetType("System.String")
        Dim triDouble As Type = Type.GetType("System.Double")
        dt.Columns.Add("*ContactName", triString)
        dt.Columns.Add("EmailAddress", triString)
        dt.Columns.Add("POAddressLine1", triString)
        dt.Columns.Add("POAddressLine2", triString)
        dt.Columns.Add("POAddressLine3", triString)
        dt.Columns.Add("POAddressLine4", triString)
        dt.Columns.Add("POCity", triString)
        dt.Columns.Add("PORegion", triString)
        dt.Columns.Add("POPostalCode", triString)
        dt.Columns.Add("POCountry", triString)
        dt.Columns.Add("*InvoiceNumber", triString)
        dt.Columns.Add("*InvoiceDate", Type.GetType("System.DateTime"))
        dt.Columns.Add("*DueDate", Type.GetType("System.DateTime"))
        dt.Columns.Add("InventoryItemCode", triString)
        dt.Columns.Add("Description", triString)
        dt.Columns.Add("*Quantity", triDouble)
        dt.Columns.Add("*UnitAmount", triDouble)
        dt.Columns.Add("*AccountCode", triString)
        dt.Columns.Add("*TaxType", triString)
        dt.Columns.Add("TrackingName1", triString)
        dt.Columns.Add("TrackingOption1", triString)
        dt.Columns.Add("TrackingName2", triString)
        dt.Columns.Add("TrackingOption2", triString)
        dt.Columns.Add("Currency", triString)

        Return dt
    End Function
    ''' <summary>
    ''' Marks exported, unpaid GI purchases with due dates in the chosen range as fully paid, after
    ''' the user confirms. pbsDB points at pbo.mdb when the database is split.
    ''' </summary>
    Public Sub ResetSupplierBalances()
        Me.Cursor = Cursors.WaitCursor
        Try
            Dim pbsDB As String = "pbs.mdb"
            If splitDB Then pbsDB = "pbo.mdb"

            ' Answering No jumps to Err_Renamed, which only restores the cursor.
            If MsgBox("Reset Supplier Balances for Date Range?", MsgBoxStyle.YesNo) = MsgBoxResult.No Then GoTo Err_Renamed

            Dim fDte As String = Format(dateFrom.Value, "dd/MMM/yyyy")
            Dim tDte As String = Format(dateTo.Value, "dd/MMM/yyyy")

            'Exported, unpaid purchases in the date range are marked as fully paid

            Dim SQL As String = ""


            SQL = "update pbstrans set unpaid = 0, paid = total, reason = '**PBSreset' "
            SQL &= "Where (pbstrans.duedate >= #" & fDte & "#) "
            SQL &= "AND (pbstrans.duedate <= #" & tDte & "#) "
            ' Only rows that are exported, not suspended and still owe something are changed, so
            ' rows that were never exported keep their balances.
            SQL &= "AND (id like 'GI*') AND (unpaid <>0) and suspended = false and (exported = true)"

            Dim ERR As String = ""
            ' NetObj returns text starting with "!" on failure, the same convention the export
            ' uses.
            ERR = NetObj.UpdateSQL(SQL, DBLcn, pbsDB, ServerIP, False, "")

            If Mid(ERR, 1, 1) = "!" Then
                MsgBox("Reset Supplier Balances failed: " & ERR, MsgBoxStyle.Critical)
                GoTo Err_Renamed
            Else
                MsgBox("Completed... Supplier Balances Reset. " & vbCrLf & vbCrLf & "Must run Generate Statistics for changes to take effect.", MsgBoxStyle.Information)
            End If

        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Critical)
        End Try

Err_Renamed:
        Me.Cursor = Cursors.Default

    End Sub
    Private Sub btnAddLine_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnAddLine.Click
        ' An empty string adds a blank mapping line for the user to fill in.
        AddGLLine("")
    End Sub
    ''' <summary>
    ''' Appends a crossover line numbered after the existing rows. A non-empty glLine is read as
    ''' "PeachGL|XEROGL", and a value with no "|" raises IndexOutOfRangeException on valarr(1). The
    ''' grid is rebound to the view after each add.
    ''' </summary>
    Public Sub AddGLLine(ByVal glLine As String)
        Dim dr As DataRow = dtXover.NewRow
        dr.Item("Lne") = dtXover.Rows.Count + 1
        If glLine > "" Then
            Dim valarr As String() = glLine.Split("|"c)
            dr.Item("PeachGL") = valarr(0)
            dr.Item("XEROGL") = valarr(1)
        Else
            dr.Item("PeachGL") = ""
            dr.Item("XEROGL") = ""
        End If
        dtXover.Rows.Add(dr)
        dvXover.Table = dtXover
        dgCrossOver.DataSource = dvXover
    End Sub
    Private Sub btnDelLine_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnDelLine.Click
        ' The row removed is the one at the grid's current row index in the view. Lne is then
        ' renumbered from 1, so the numbers have no gaps.
        If dvXover.Count > 0 Then
            If MsgBox("Delete Selected Line..?", MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then
                dvXover.Delete(dgCrossOver.CurrentCell.RowIndex)
                Dim i As Integer
                For i = 0 To dtXover.Rows.Count - 1
                    dtXover.Rows(i).Item("Lne") = i + 1
                Next
            End If
        End If
    End Sub
    ''' <summary>
    ''' Replaces each record's GLCode with the mapped code and leaves codes with no mapping
    ''' unchanged. Mapping lines are applied in Lne order, and a record already mapped is not
    ''' mapped again by a later line.
    ''' </summary>
    Public Function lookupGLCode(ByVal dt As DataTable) As DataTable
        Try
            Dim i As Integer
            Dim j As Integer
            Dim doneRows As New HashSet(Of Integer)
            For i = 0 To dtXover.Rows.Count - 1
                Dim dr As DataRow = dtXover.Rows(i)
                For j = 0 To dt.Rows.Count - 1
                    ' Codes are trimmed and compared without regard to case. A record that matches
                    ' no line keeps its code.
                    If Not doneRows.Contains(j) AndAlso Trim(dr.Item("PeachGL") & "") = Trim(dt.Rows(j).Item("GLCode") & "") Then
                        dt.Rows(j).Item("GLCode") = Trim(dr.Item("XEROGL") & "")
                        doneRows.Add(j)
                    End If
                Next
            Next
            Return dt

        Catch ex As Exception
            MsgBox("Lookup GL Crossover error: " & ex.Message, MsgBoxStyle.Exclamation)
            ' On error the table is returned with a "!" name, and any records already remapped
            ' stay changed. ExportPurchases checks this prefix and aborts.
            dt.TableName = "!" & ex.Message
            GoTo Err_Renamed
        End Try
        Exit Function
Err_Renamed:
        Return dt

    End Function
    Private Sub chkNoFlag_CheckedChanged(ByVal sender As Object, ByVal e As EventArgs) Handles chkNoFlag.CheckedChanged
        ' Red text and the bypass label warn that the export will ignore the Exported flag.
        If chkNoFlag.Checked Then
            chkNoFlag.ForeColor = Color.Red
            lblBypass.Visible = True
        Else
            chkNoFlag.ForeColor = Color.Black
            lblBypass.Visible = False
        End If
    End Sub
    Private Sub txtAdminPass_TextChanged(ByVal sender As Object, ByVal e As EventArgs) Handles txtAdminPass.TextChanged
        ' Any of these three entries enables the bypass checkbox and shows lblSQL. Nothing here
        ' disables them again when the text changes.
        If LCase(txtAdminPass.Text) = "pbsadmin" Or LCase(txtAdminPass.Text) = "bypass" Or LCase(txtAdminPass.Text) = "+" Then
            chkNoFlag.Enabled = True
            lblSQL.Visible = True
        End If
    End Sub

End Class
