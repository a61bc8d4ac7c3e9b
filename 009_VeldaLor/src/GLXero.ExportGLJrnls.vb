' Builds Xero journal import files from GLTrn rows dated within the chosen range, then marks those
' rows as exported. The main query is widened, depending on the options, by stock-on-hand and
' closing-stock CI entries (either in detail or summed per date and code) and by import-clearing
' CI entries paired with mirrored offset rows; all of these are merged into dsGLtrn. The merged
' table passes through lookupGLCode, gets sign-converted amounts and running totals, and is
' written to Jrnls.csv in ID/Reference groups, each closed by an optional rounding line and a
' blank line. Only after the file is written are the Exported flags saved, and the file is then
' re-split into dated files of roughly 300 lines, each starting with the header. Option Compare
' Text makes every = and > string test here case-insensitive.
Option Compare Text
Imports System.IO
Partial Public Class GLXero
    Inherits UserControl

    ''' <summary>
    ''' Reads the date pickers, GL code boxes and option checkboxes, and writes to lblStatus,
    ''' PictureBox1, the total boxes and txtRounding; every early exit still reaches the cursor
    ''' reset after the Try.
    ''' </summary>
    Sub ExportGLJrnls()
        Try
            Cursor = Cursors.WaitCursor
            'This code will create the "Jrnls.csv" file required for GL Entries"
            '-----------------------------------------------------------------------
            lblStatus.Text = "Reading GLTrn Table..."
            ' Lets the label repaint before the long-running query blocks the UI thread.
            Application.DoEvents()
            'clear GL Debit/Credit Totals
            TotalCredit = Format(TotalCredit, "0.#0")
            TotalDebit = Format(TotalDebit, "0.#0")

            ' Totals are module-level and accumulate in the row loop below, so they must start
            ' from zero on every run.
            TotalCredit = 0
            TotalDebit = 0
            txtTotalCredit.Text = 0
            txtTotalDebit.Text = 0
            txtVariance.Text = 0

            Dim StartDate, EndDate As String
            StartDate = ""
            EndDate = ""
            Dim Cde As String, CloseCde As String, ImpClearing As String, GSTPay As String, GSTFreightPurch As String


            ' The "" & prefix turns a Nothing Text into an empty string before Trim.
            Cde = Trim("" & txtSOH.Text)
            CloseCde = Trim("" & txtCloseStk.Text)
            ImpClearing = Trim("" & txtImpClearing.Text)
            GSTPay = Trim("" & txtGSTPayable.Text)
            GSTFreightPurch = Trim("" & txtFreightPurch.Text)


            ' Writing the month as text keeps the #-delimited date literals in the queries from
            ' being read with day and month swapped.
            StartDate = CDate(dateFrom.Value.Date).ToString("dd/MMM/yyyy")
            EndDate = CDate(dateTo.Value.Date).ToString("dd/MMM/yyyy")

            Dim sSQLcmd As String = ""
            '08Oct22 ... include 'credit notes' ...
            '04Mar23 ... + Exported
            sSQLcmd = "Select UID, id, duedate, reference, glcode, debit, credit, Exported,"
            sSQLcmd &= " '' as lne from GLTrn "
            ' Both ends are inclusive, and rows whose debit and credit are both zero are dropped.
            sSQLcmd &= " where (duedate >=#" & StartDate & "# and duedate <=#" & EndDate & "#) "
            sSQLcmd &= " and (credit <> 0 or Debit <> 0) "
            ' Summary mode takes only the 'Daily Sales' rows; standard mode takes everything
            ' except CI rows, which the later queries add back selectively.
            If radXeroSummary.Checked Then
                sSQLcmd &= " and (Reference = 'Daily Sales') "
            Else
                sSQLcmd &= " and (TrnType <> 'CI') "
            End If
            ' With chkNoFlag unchecked, rows already flagged as exported are skipped, so a rerun
            ' does not duplicate them.
            If chkNoFlag.Checked = False Then sSQLcmd &= "and (exported = false) "
            sSQLcmd &= "Order by ID, Reference"
            ' Typing "sql" in the admin password box shows each generated query before it runs.
            If LCase(Me.txtAdminPass.Text & "") = "sql" Then
                MsgBox(sSQLcmd, , "ExportGLJrnls # 1")
            End If
            ' Reset clears the previous run's tables before the dataset is replaced.
            dsGLtrn.Reset()
            dsGLtrn = NetObj.GetPBSDataDS(sSQLcmd, DBLcn, "pbs.mdb", 0, True, ServerIP, "", False, "")
            '---------------------------------------------------------------------------------------------
            If chkExportGIServices.Checked = True And chkIncludePurchJrnls.Checked = True Then
                'Read Cash Flow Detail from the Journals Table
                'Retrieve the Cash Flow Transaction (CI) Entries...
                If radXeroStd.Checked Then
                    '08Oct22 ... add 'credit notes' ...
                    sSQLcmd = "Select UID, id, duedate, reference, glcode, debit, credit, Exported,"
                    sSQLcmd &= "'' as lne from GLTrn "
                    sSQLcmd &= "where (duedate >=#" & StartDate & "# and duedate <=#" & EndDate & "#) "
                    sSQLcmd &= "and (credit <> 0 or Debit <> 0) "
                    If chkEnableDiv.Checked Then
                        ' With divisions enabled, the pattern "code.*" matches division
                        ' sub-accounts such as 1000.01 for code 1000, but not the bare code
                        ' itself.
                        sSQLcmd &= "and (GLCode like '" & Replace(Cde, "'", "''") & ".*' or GLCode like '" & Replace(CloseCde, "'", "''") & ".*') and TrnType = 'CI'  "
                    Else
                        sSQLcmd &= "and (GLCode = '" & Replace(Cde, "'", "''") & "' or GLCode = '" & Replace(CloseCde, "'", "''") & "') and TrnType = 'CI'  "
                    End If
                    If chkNoFlag.Checked = False Then sSQLcmd &= "and (exported = false) "
                    sSQLcmd &= "Order by ID, Reference"
                    If LCase(Me.txtAdminPass.Text & "") = "sql" Then
                        MsgBox(sSQLcmd, , "ExportGLJrnls # 2")
                    End If
                    Dim dsCI As New DataSet
                    dsCI = NetObj.GetPBSDataDS(sSQLcmd, DBLcn, "pbs.mdb", 0, True, ServerIP, "", False, "")
                    'Merge the CI entries into dsGLtrn....
                    dsGLtrn.Tables(0).Merge(dsCI.Tables(0))
                Else
                    'XeroSUmmary ... run a 'group by' for the "Global CI Clearing Code for a specific date"
                    sSQLcmd = "Select duedate, glcode, sum(debit) as dbt, sum(credit) as crd from GLTrn "
                    sSQLcmd &= "where (duedate >=#" & StartDate & "# and duedate <=#" & EndDate & "#) "
                    sSQLcmd &= "and TrnType = 'CI' and (credit <> 0 or Debit <> 0)  "
                    If chkNoFlag.Checked = False Then sSQLcmd &= "and (exported = false) "
                    sSQLcmd &= "group by duedate, glcode"
                    If LCase(Me.txtAdminPass.Text & "") = "sql" Then
                        MsgBox(sSQLcmd, , "ExportGLJrnls # 2")
                    End If
                    Dim dsCI As New DataSet
                    dsCI = NetObj.GetPBSDataDS(sSQLcmd, DBLcn, "pbs.mdb", 0, True, ServerIP, "", False, "")
                    ' The summary rows lack the detail columns; adding them and renaming dbt/crd
                    ' makes the column names line up, so Merge appends the rows into the existing
                    ' columns.
                    dsCI.Tables(0).Columns.Add("UID", Type.GetType("System.Double"))         'New column added to UID
                    dsCI.Tables(0).Columns.Add("id", Type.GetType("System.String"))
                    dsCI.Tables(0).Columns.Add("reference", Type.GetType("System.String"))
                    dsCI.Tables(0).Columns.Add("Exported", Type.GetType("System.Boolean"))   'New column added to Exported
                    dsCI.Tables(0).Columns.Add("lne", Type.GetType("System.String"))
                    dsCI.Tables(0).Columns.Item("dbt").ColumnName = "debit"
                    dsCI.Tables(0).Columns.Item("crd").ColumnName = "credit"
                    For r As Integer = 0 To dsCI.Tables(0).Rows.Count - 1
                        ' UID 0 keeps these synthetic rows out of the Exported flag update, which
                        ' only takes UIDs above zero.
                        dsCI.Tables(0).Rows(r).Item("UID") = 0
                        dsCI.Tables(0).Rows(r).Item("id") = "GISUM"

                        ' The reference is the due date with its slashes removed, so each day's
                        ' summary forms its own ID/Reference group in the file.
                        dsCI.Tables(0).Rows(r).Item("Reference") = Trim("" & dsCI.Tables(0).Rows(r).Item("DueDate") & "").Replace("/", "")
                    Next
                    'MERGE with dsGLtrn
                    dsGLtrn.Tables(0).Merge(dsCI.Tables(0))
                End If
            End If
            '---------------------------------------------------------------------------------------------
            '30JUN22 ... Need to incorporate GLCode for ImpClearing (Clearing Code for Peach) ... ImportClearingCtrl
            'Data is merged with the dsGLtrn Table....
            If radXeroStd.Checked Then
                ' Runs only when both clearing codes are set and purchase journals are included.
                If ImpClearing > "" And ImportClearingCtrl > "" And chkIncludePurchJrnls.Checked = True Then
                    sSQLcmd = "Select UID, id, duedate, reference, glcode, debit, credit, Exported, "
                    sSQLcmd &= "'' as lne from GLTrn "               '04Mar23 + Exported
                    sSQLcmd &= "where (duedate >=#" & StartDate & "# and duedate <=#" & EndDate & "#) "
                    sSQLcmd &= "and (credit <> 0 or Debit <> 0) "
                    If chkEnableDiv.Checked Then
                        sSQLcmd = sSQLcmd & "and (GLCode like '" & Replace(ImportClearingCtrl, "'", "''") & ".*') and TrnType = 'CI'  "
                    Else
                        sSQLcmd = sSQLcmd & "and (GLCode = '" & Replace(ImportClearingCtrl, "'", "''") & "') and TrnType = 'CI'  "
                    End If
                    If chkNoFlag.Checked = False Then sSQLcmd &= "and (exported = false) "
                    sSQLcmd &= "Order by ID, Reference"
                    If LCase(Me.txtAdminPass.Text & "") = "sql" Then
                        MsgBox(sSQLcmd, , "ExportGLJrnls # 3")
                    End If
                    Dim dsCPT As New DataSet
                    dsCPT = NetObj.GetPBSDataDS(sSQLcmd, DBLcn, "pbs.mdb", 0, True, ServerIP, "", False, "")
                    ' The clearing-control CI rows are exported as they stand, and an opposite
                    ' copy of each is added below.
                    dsGLtrn.Tables(0).Merge(dsCPT.Tables(0))
                    'Swap it over to the Creditor Purchases CTRL
                    Dim dsSwap As New DataSet
                    ' Each copied row has debit and credit exchanged and its GL code moved to
                    ' ImpClearing. Example: a 50.00 debit on 2100.02 with divisions enabled and
                    ' ImpClearing 2150 becomes a 50.00 credit on 2150.02.
                    dsSwap = dsCPT.Copy
                    If dsSwap.Tables(0).Rows.Count > 0 Then
                        For Each Rw As DataRow In dsSwap.Tables(0).Rows
                            Dim dblDB As Double = Val("" & Rw.Item("credit") & "")
                            Dim dblCR As Double = Val("" & Rw.Item("debit") & "")
                            Rw.Item("debit") = dblDB
                            Rw.Item("credit") = dblCR
                            ' Exact matches are recoded. With divisions, the division suffix is kept.
                            Dim swGL As String = Trim("" & Rw.Item("glcode") & "")
                            If swGL = ImportClearingCtrl Then
                                Rw.Item("glcode") = ImpClearing
                            ElseIf chkEnableDiv.Checked And swGL.StartsWith(ImportClearingCtrl & ".", StringComparison.OrdinalIgnoreCase) Then
                                Rw.Item("glcode") = ImpClearing & swGL.Substring(ImportClearingCtrl.Length)
                            End If
                        Next
                        ' The swapped copies keep the UID of the rows they came from, so they are
                        ' flagged together with them.
                        dsGLtrn.Tables(0).Merge(dsSwap.Tables(0))
                    End If

                End If
            End If

            ' A missing table is treated as a database failure; an empty table means there is
            ' nothing to export.
            If dsGLtrn.Tables.Count > 0 Then
                If dsGLtrn.Tables(0).Rows.Count > 0 Then
                    Dim tbl As New DataTable
                    tbl = lookupGLCode(dsGLtrn.Tables(0))
                    ' A table name starting with "!" carries an error message from lookupGLCode;
                    ' it is shown, and the bare exception then ends the run in the Catch.
                    If Mid(tbl.TableName, 1, 1) = "!" Then MsgBox(tbl.TableName, MsgBoxStyle.Exclamation) : Throw New Exception
                    'Add the Numeric data column here....
                    tbl.Columns.Add("Amount", Type.GetType("System.Double"))
                    Dim r As DataRow
                    'Now for the sequence numbering patch
                    For R2 As Integer = 0 To tbl.Rows.Count - 1
                        ' Rows keep their merged order here; the sort for writing is applied
                        ' later.
                        r = tbl.Rows(R2)
                        If R2 Mod 10 <> 0 Then Me.lblStatus.Text = "Preparing for XERO Format - (Line: " & R2 & ")" : txtTotalCredit.Text = TotalCredit : txtTotalDebit.Text = TotalDebit : Application.DoEvents()
                        'Add the LNE field Value
                        r.Item("Lne") = R2 + 1
                        ' For IDs starting "CR", a leading "Direct - " or "Direct" is stripped
                        ' from the reference, case-insensitively, keeping at most 100 characters.
                        If UCase(Mid(Trim("" & r.Item("ID") & ""), 1, 2)) = "CR" Then
                            'If there is a 'Direct' in the Reference - Remove it...
                            If Mid(Trim("" & r.Item("Reference") & ""), 1, 9) = "Direct - " Then
                                r.Item("Reference") = Mid(Trim("" & r.Item("Reference") & ""), 10, 100)
                            ElseIf Mid(Trim("" & r.Item("Reference") & ""), 1, 6) = "Direct" Then
                                r.Item("Reference") = Mid(Trim("" & r.Item("Reference") & ""), 7, 100)
                            End If
                        End If
                        'Swap the Credit/Debit sign
                        r.Item("Credit") = Val("" & r.Item("Credit") & "") * -1
                        r.Item("Debit") = Val("" & r.Item("Debit") & "")

                        '27Sep2020 ... Format the Amount Fields....
                        r.Item("Credit") = Format(Val("" & r.Item("Credit") & ""), "#####.#0")
                        r.Item("Debit") = Format(Val("" & r.Item("Debit") & ""), "#####.#0")

                        'Obtain the Correct Amount Value....
                        r.Item("Amount") = Val("" & r.Item("Debit") & "") + Val("" & r.Item("Credit") & "")
                        'Now get GL Credit/Debit Totals...
                        TotalCredit = TotalCredit + Val("" & r.Item("Credit") & "")
                        TotalDebit = TotalDebit + Val("" & r.Item("Debit") & "")
                        'Flag tblGLtrn as EXPORTED
                        r.Item("exported") = True
                    Next
                    txtTotalCredit.Text = Format(TotalCredit, "0.#0")
                    txtTotalDebit.Text = Format(TotalDebit, "0.#0")
                    txtVariance.Text = Format(Val(TotalCredit) + Val(TotalDebit), "0.#0")

                    'Update the "Exported" Flag on tblGLTrn (once and only once)
                    '------------------------------------------------------------
                    lblStatus.Text = "Updating GLTrn Exported Flag..."
                    Application.DoEvents()
                    Dim tblDS As New DataSet
                    ' The working copy is cut down to just UID and Exported, then rebuilt holding
                    ' only rows whose UID is above zero, so the update payload leaves out the
                    ' summary rows.
                    tblDS.Tables.Add(tbl.Copy)
                    For C As Integer = 0 To tbl.Columns.Count - 1
                        Dim col As DataColumn = tbl.Columns(C)
                        If Not col.ColumnName = "UID" And Not col.ColumnName = "Exported" Then
                            tblDS.Tables(0).Columns.Remove(col.ColumnName)
                        End If
                    Next
                    Dim dt As New DataTable
                    dt = tblDS.Tables(0).Copy()
                    tblDS.Reset()
                    tblDS.Tables.Add(dt.Clone)
                    'add back the Exported & UID values...
                    Dim rr As DataRow
                    For r2 = 0 To dt.Rows.Count - 1
                        If dt.Rows(r2).Item("UID") > 0 Then
                            rr = tblDS.Tables(0).NewRow
                            rr.Item("UID") = dt.Rows(r2).Item("UID")
                            rr.Item("Exported") = dt.Rows(r2).Item("Exported")
                            tblDS.Tables(0).Rows.Add(rr)
                        End If
                    Next
                    'Now Convert the DS into a Bulk Insert String for DX(Create Data Package)
                    Dim flgOK As Boolean = True
                    Dim result As String = ""
                    Dim SQLcmd As String = ""
                    ' The update command is built now, before CombineGSTWithTotal can reshape tbl,
                    ' and applied only after the file is complete.
                    SQLcmd = NetObj.CreateDXFromDataSet(tblDS)

                    'Add new columns here if required...
                    '-----------------------------------
                    If chkAddGST.Checked Then tbl = Me.CombineGSTWithTotal(tbl)
                    '-----------------------------------

                    lblStatus.Text = "Writing GLJrnls Export File... "
                    Application.DoEvents()
                    Dim FILE_NAME1 As String = Trim(Me.txtExportFolder.Text) & "/" & "Jrnls.csv"
                    ' FileMode.Create overwrites any Jrnls.csv left in the export folder.
                    Dim fs As New FileStream(FILE_NAME1, FileMode.Create, FileAccess.ReadWrite, FileShare.ReadWrite)
                    Dim sw As New StreamWriter(fs)
                    Try
                    Dim line As String = ""
                    Dim separator As String = ","
                    line = "*Narration" & separator           '*Narration,
                    line &= "*Date" & separator                     '*Date,
                    line &= "Description" & separator
                    line &= "*AccountCode" & separator
                    line &= "*TaxRate" & separator
                    line &= "*Amount" & separator
                    line &= "TrackingName1" & separator
                    line &= "TrackingOption1" & separator
                    line &= "TrackingName2" & separator
                    line &= "TrackingOption2" & separator
                    sw.WriteLine(line)
                    'REads the Table
                    tbl.DefaultView.Sort = "ID, Reference ASC, Credit"
                    Dim dv As DataRowView
                    ' RndCtrl is the account that receives any rounding lines.
                    Dim RndCtrl As String = Trim(Me.txtGLRounding.Text) & ""
                    Dim SubTotalCr As Double
                    Dim SubTotalDb As Double
                    For n As Integer = 0 To tbl.DefaultView.Count - 1
                        If n Mod 10 <> 0 Then Me.lblStatus.Text = "Writing Jrnls.csv File - (Line: " & n & ")" : Application.DoEvents()
                        dv = tbl.DefaultView(n)
                        line = ""

                        ' Narration and Description both use "ID: Reference", quoted when they
                        ' contain a comma or a quote.
                        line = CsvQuoteField(dv.Item("ID") & ": " & dv.Item("Reference")) & separator
                        line &= dv.Item("DueDate") & separator
                        'Description
                        line &= CsvQuoteField(dv.Item("ID") & ": " & dv.Item("Reference")) & separator
                        line &= dv.Item("GLCode") & separator
                        If chkAddGST.Checked Then
                            ' A Tax value that sorts after "." is used as the tax rate; otherwise
                            ' the rate is chosen by whether the account is the sales or purchase
                            ' control.
                            If Trim("" & dv.Item("Tax") & "") > "." Then
                                line &= Trim("" & dv.Item("Tax") & "") & separator
                            Else
                                If Trim("" & dv.Item("GLCode") & "") = SalesCtrl Then
                                    line &= "GST Free Income" & separator
                                ElseIf Trim("" & dv.Item("GLCode") & "") = PurchCtrl Then
                                    line &= "GST Free Expenses" & separator
                                Else
                                    line &= "BAS EXCLUDED" & separator
                                End If
                            End If
                        Else
                            line &= "BAS EXCLUDED" & separator           '*TaxRate,
                        End If
                        line &= Format(Val(dv.Item("Amount") & ""), "####.#0") & separator
                        line &= "" & separator
                        line &= "" & separator
                        line &= "" & separator
                        line &= ""
                        sw.WriteLine(line)
                        'Increment the SubTotalCr & SubTotalDb amounts here....
                        SubTotalCr = SubTotalCr + Format(Val(dv.Item("Credit") & ""), "0.#0")
                        SubTotalDb = SubTotalDb + Format(Val(dv.Item("Debit") & ""), "0.#0")
                        'Check if the next line contains a different Invoice#/ID and add a rounding line...
                        ' - Once found calculate Variance_
                        ' - Check the Next Record to see if it has the same ID...
                        ' - Add a Rounding Jrnl to make SubTotalCr & SubTotalDb equal....
                        Dim flgAddRnd As Boolean = False
                        ' A group ends at the last row or where the next row's ID or Reference
                        ' differs.
                        If n = tbl.DefaultView.Count - 1 Then
                            flgAddRnd = True
                        ElseIf Trim("" & tbl.DefaultView(n + 1).Item("ID") & "") <> Trim("" & tbl.DefaultView(n).Item("ID") & "") Then
                            flgAddRnd = True
                        ElseIf Trim("" & tbl.DefaultView(n + 1).Item("Reference") & "") <> Trim("" & tbl.DefaultView(n).Item("Reference") & "") Then
                            flgAddRnd = True
                        End If
                        If flgAddRnd Then
                            Dim SkipAddingTax As Boolean = False
                            If chkAddGST.Checked Then
                                Dim dvTax As New DataView
                                dvTax.Table = tbl.Copy
                                ' The filter value has its quotes doubled so that an ID containing
                                ' a quote still parses.
                                dvTax.RowFilter = "ID = '" & Replace(dv.Item("ID") & "", "'", "''") & "'"
                                ' A journal that already carries "GST on Income" on any of its
                                ' rows gets no rounding line, and its imbalance is not added to
                                ' txtRounding.
                                For d = 0 To dvTax.Count - 1
                                    If Trim("" & dvTax.Item(d).Item("Tax") & "") = "GST on Income" Then
                                        SkipAddingTax = True
                                        Exit For
                                    End If
                                Next
                            End If
                            If SkipAddingTax = False Then
                                ' The pattern splits only on commas outside quoted fields, so a
                                ' quoted narration stays whole and the group's last line serves as
                                ' a template for the rounding line.
                                Dim fields() As String = System.Text.RegularExpressions.Regex.Split(line, ",(?=(?:[^""]*""[^""]*"")*[^""]*$)")
                                ' With credits negative, this is the net of the group. For
                                ' example, debit 100.00 and credit -99.99 give 0.01, and the
                                ' rounding line then posts -0.01 to RndCtrl.
                                Dim Variance As Double = Format(Val(SubTotalDb) - Val(SubTotalCr) * -1, "0.#0")
                                'Add Variance to the Total
                                Me.txtRounding.Text = Format(Val(Me.txtRounding.Text & "") + Variance, "0.#0")
                                SubTotalDb = 0
                                SubTotalCr = 0

                                If Not Variance = 0 Then
                                    Variance = Format(Val(Variance), "0.#0") * -1
                                    ' Description, account and amount are replaced; the narration,
                                    ' date and tax rate are kept from the group's last line.
                                    fields(2) = CsvQuoteField(dv.Item("ID") & ": " & dv.Item("Reference") & ": ## Rounding Jrnl")
                                    fields(3) = RndCtrl
                                    fields(5) = Format(Val(Variance), "0.#0")
                                    line = ""
                                    For Each s In fields
                                        line &= s & separator
                                    Next
                                    sw.WriteLine(line)
                                End If
                            End If
                            SubTotalDb = 0
                            SubTotalCr = 0
                            ' Each group ends with a blank line; these blank lines are the only
                            ' places the split step below may cut the file.
                            sw.WriteLine("")
                        End If
                    Next
                    Finally
                    ' Closing in Finally releases the file even when writing fails; the exception
                    ' then goes to the Catch, and the flags are never saved.
                    sw.Close()
                    fs.Close()
                    End Try

                    ' The Exported flags are saved once the file is written, so a failed write
                    ' leaves the rows for the next run.
                    result = NetObj.UpdatePbsDataDX(SQLcmd, "GLTrn", DBLcn, "pbs.mdb", ServerIP, False, "")
                    ' A result starting with "!" signals failure. Exit Try skips the file splitting
                    ' and the completed status.
                    If Mid(result, 1, 1) = "!" Then
                        MsgBox("Updating the 'Exported' Flag in GLTrn failed... rerun export. ##ErrorMsg: " & result, MsgBoxStyle.Exclamation)
                        lblStatus.Text = ">>> Export Failed, Try again..."
                        Application.DoEvents()
                        Exit Try
                    Else
                        flgOK = False
                    End If

                    'Here we must check the number of lines, if the file is bigger than Xeros Max limit...
                    'We will read the whole file, and write them into multi files...
                    'split the output every 300 lines ... insert a #NEWFILE line...
                    ' ####################################################################################
                    ' ####################################################################################
                    Dim file As System.IO.FileStream
                    Dim objReader As System.IO.StreamReader
                    file = New System.IO.FileStream(FILE_NAME1, IO.FileMode.Open, FileAccess.ReadWrite, IO.FileShare.ReadWrite)
                    objReader = New System.IO.StreamReader(file)
                    Dim ArrList As New List(Of String)
                    ' The whole finished file is read back into memory so the split points can be
                    ' marked.
                    Do While objReader.Peek() > 0
                        ArrList.Add(objReader.ReadLine)
                    Loop
                    objReader.Close()
                    file.Close()
                    For i = 0 To ArrList.Count - 1
                        If i Mod 300 = 0 And i > 0 Then
                            Dim OK As Boolean = False
                            Dim ctr As Integer = 0
                            While OK = False
                                If Trim("" & ArrList(i - ctr) & "") = "" Then
                                    ArrList(i - ctr) = "#NEWFILE"
                                    OK = True
                                End If
                                ctr = ctr + 1
                            End While
                            OK = False
                        End If
                    Next
                    'Now Re-Write the file into multiples...
                    '----------------------------------------
                    Dim fileCount As Integer = 1
                    Dim OpenNewFile As Boolean = True
                    ' A file of at most 300 lines is simply renamed with the suffix _1 instead of
                    ' being split.
                    If ArrList.Count > 300 Then
                        Dim tStr As String = ""
                        Dim fil As String = ""
                        Dim fs2 As FileStream = Nothing
                        Dim sw2 As StreamWriter = Nothing
                        For n = 0 To ArrList.Count - 1
                            If OpenNewFile = True Then
                                ' The file names use today's date as day, month abbreviation and
                                ' two-digit year with the slashes removed, not the export range,
                                ' plus a running file number.
                                tStr = "/" & "Jrnls_" & Replace(Format(Now, "dd/MMM/yy"), "/", "") & "_" & CStr(fileCount) & ".csv"
                                fil = Trim(Me.txtExportFolder.Text) & tStr
                                fs2 = New FileStream(fil, FileMode.Create, FileAccess.ReadWrite, FileShare.ReadWrite)
                                sw2 = New StreamWriter(fs2)
                                OpenNewFile = False
                            End If
                            'Write the lineinto file....
                            If Trim("" & ArrList(n) & "") = "#NEWFILE" Then
                                ' The marker line is replaced by the header, ArrList(0), so every
                                ' later file opens with the column titles.
                                sw2.WriteLine(ArrList(0))
                            Else
                                sw2.WriteLine(ArrList(n))
                            End If
                            'is Next line #NEWFILE???
                            'Start the next file
                            If ArrList.Count - 1 > n Then
                                If Trim("" & ArrList(n + 1) & "") = "#NEWFILE" Then
                                    fileCount = fileCount + 1
                                    OpenNewFile = True
                                End If
                            End If

                            ' The writer is closed both at a split and after the final line, so
                            ' every file is flushed.
                            If OpenNewFile = True Or ArrList.Count - 1 = n Then
                                If Not IsNothing(fs2) Then
                                    sw2.Close()
                                    fs2.Close()
                                End If
                            End If

                        Next
                    Else
                        IO.File.Move(Trim(Me.txtExportFolder.Text) & "/Jrnls.csv", Trim(Me.txtExportFolder.Text) & "/Jrnls_" & Replace(Format(Now, "dd/MMM/yy"), "/", "") & "_1.csv")
                    End If
                    'Removes the Jrnls.csv file from the Export Folder....
                    If IO.File.Exists(Trim(Me.txtExportFolder.Text) & "/Jrnls.csv") Then
                        IO.File.Delete(Trim(Me.txtExportFolder.Text) & "/Jrnls.csv")
                    End If
                    ' The jump skips the no-data and database-error branches and goes straight to
                    ' the completed status.
                    GoTo Export_Finished
                Else
                    lblStatus.Text = "### No data required for export..."
                    PictureBox1.Image = My.Resources.information_24
                    Application.DoEvents()
                    ' Exit Try leaves the Try block without setting the completed status, but the
                    ' cursor reset after End Try still runs.
                    Exit Try
                End If
            Else
                lblStatus.Text = "### Error accessing database..."
                PictureBox1.Image = My.Resources.delete2_24
                Exit Try
            End If
Export_Finished:
            lblStatus.Text = ">>> GLJrnls Export Completed"
            PictureBox1.Image = My.Resources.check3_24
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation)
            PictureBox1.Image = My.Resources.delete2_24
        End Try

        ' Runs after success, failure and every early exit.
        Cursor = Cursors.Default
        PictureBox1.Visible = True
        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Quotes a CSV field only when it contains a comma or a double quote, and doubles any embedded
    ''' quotes; for example, A1: x, "y" becomes "A1: x, ""y""" with the outer quotes added.
    ''' </summary>
    Private Function CsvQuoteField(ByVal s As String) As String
        If s.Contains(",") Or s.Contains("""") Then Return """" & s.Replace("""", """""") & """"
        Return s
    End Function


End Class
