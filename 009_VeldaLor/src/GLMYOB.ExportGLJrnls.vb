' Exports general-ledger transactions from GLTrn in a date range as a tab-delimited journal import
' file, then marks the exported rows in the database. The first query picks up the main journal
' rows; depending on the mode and check boxes, extra CI rows for the stock and division control
' codes and for the import clearing code are fetched and merged in, and the import clearing rows
' are also added a second time reversed onto a replacement code. The merged table passes through
' lookupGLCode, has negative amounts moved to the opposite side and is totalled, and is then
' written sorted by journal and memo, with a balancing rounding line and blank lines after each
' group. The UID/Exported snapshot is serialized before the file is written and is only sent back
' to GLTrn once the writer has closed. Option Compare Text makes every string comparison here
' case-insensitive, including the GL code and "Direct" prefix checks.
Option Compare Text

Imports System.IO

Partial Public Class GLMYOB
    Inherits System.Windows.Forms.UserControl

Public Sub ExportGLJrnls()
        Try
            Dim PeachDB As String, DateStr, DateStr2 As String, SOHCtrl, DivCtrl, ImportClearingRep As String
            Dim dsResult2, dsResults As DataSet
            Dim MyRow As DataRow, vAmt2 As Double, vAmt1 As Double, X As Integer
            Dim Fs As FileStream
            Dim Sw As StreamWriter, A As String
            Dim T, C As String, RowV As DataRowView, FirstLine As Boolean
            Dim JournalArray() As String, ArrayJrnls As String, vRounding, vTotalCredit, vTotalDebit As Double
            Dim vGLRounding As String

            Cursor = Cursors.WaitCursor
            PeachDB = Trim(txtPeachDB.Text) & "\pbs.mdb"

            lblStatus.Text = "Reading GLTrn Table..."
            Application.DoEvents()

            TotalCredit = Format(TotalCredit, "0.#0")
            TotalDebit = Format(TotalDebit, "0.#0")

            ' The running totals and display boxes start at zero on each run; TotalCredit and
            ' TotalDebit are then summed row by row in the preparation loop.
            TotalCredit = 0
            TotalDebit = 0

            txtTotalCredit.Text = 0
            txtTotalDebit.Text = 0
            txtVariance.Text = 0

            DateStr = ""
            DateStr2 = ""
            SOHCtrl = Trim(txtSOH.Text & "")
            DivCtrl = Trim(txtCloseStk.Text & "")
            ImportClearingRep = Trim(txtImpClearing.Text & "")


            ' The month is written as its abbreviated name so the #...# date literal cannot be
            ' read with day and month swapped.
            DateStr = dateFrom.Value.Date.ToString("dd/MMM/yyyy")
            DateStr2 = dateTo.Value.Date.ToString("dd/MMM/yyyy")


            A = ""
            A = "Select UID, id, duedate, reference, glcode, debit, credit, "
            A = A & "'' as job, '' as allocationmemo, '' as category, Exported, '' as lne from GLTrn "
            A = A & " where (duedate >=#" & DateStr & "# and duedate <=#" & DateStr2 & "#) "
            A = A & " and (credit <> 0 or Debit <> 0) "
            ' Unless chkNoFlag is ticked, only rows not yet flagged as exported are selected,
            ' which is what keeps reruns from duplicating journals.
            If chkNoFlag.Checked = False Then A = A & "and (exported = false) "

            ' In GI services mode CI rows are always kept out of this query and only come in
            ' through the narrower queries below; in other modes they are included whenever
            ' purchase journals are ticked.
            If radExportGIServices.Checked = True Then
                A = A & "and (TrnType <> 'CI') "
            Else
                If chkIncludePurchJrnls.Checked = False Then A = A & "and (TrnType <> 'CI') "
            End If
            A = A & "Order by ID, Reference"


            ' Typing "sql" (any case) into the admin password box shows each query before it runs.
            If LCase(txtAdminPass.Text & "") = "sql" Then MsgBox(A, , "ExportGLJrnls # 1")

            dsGLtrn.Reset()
            dsGLtrn = NetObj.GetPBSDataDS(A, DBLcn, "pbs.mdb", 0, True, ServerIP, "", False, "")

            ' Adds back only the CI rows posted to the stock-on-hand and division control codes.
            If radExportGIServices.Checked = True And chkIncludePurchJrnls.Checked = True Then

                A = "Select UID, id, duedate, reference, glcode, debit, credit, "
                A = A & "'' as job, '' as allocationmemo, '' as category, Exported, '' as lne from GLTrn "
                A = A & "where (duedate >=#" & DateStr & "# and duedate <=#" & DateStr2 & "#) "
                A = A & "and (credit <> 0 or Debit <> 0) "

                If chkEnableDiv.Checked = True Then
                    ' Quotes in the codes are doubled so they stay inside the SQL literal; with
                    ' divisions enabled the like pattern targets sub-codes of the form
                    ' "Code.suffix" instead of an exact match.
                    A = A & "and (GLCode like '" & Replace(SOHCtrl, "'", "''") & ".*' or GLCode like '" & Replace(DivCtrl, "'", "''") & ".*') and TrnType = 'CI'  "
                Else
                    A = A & "and (GLCode = '" & Replace(SOHCtrl, "'", "''") & "' or GLCode = '" & Replace(DivCtrl, "'", "''") & "') and TrnType = 'CI'  "
                End If
                If chkNoFlag.Checked = False Then A = A & "and (exported = false) "
                A = A & "Order by ID, Reference"


                If LCase(txtAdminPass.Text & "") = "sql" Then MsgBox(A, , "ExportGLJrnls # 2")

                dsResults = New DataSet
                dsResults = NetObj.GetPBSDataDS(A, DBLcn, "pbs.mdb", 0, True, ServerIP, "", False, "")

                dsGLtrn.Tables(0).Merge(dsResults.Tables(0))

            End If

            ' Runs only when both the replacement code and ImportClearingCtrl are non-empty and
            ' purchase journals are ticked.
            If ImportClearingRep > "" And ImportClearingCtrl > "" And chkIncludePurchJrnls.Checked = True Then

                dsResult2 = New DataSet

                A = "Select UID, id, duedate, reference, glcode, debit, credit, "
                A = A & "'' as job, '' as allocationmemo, '' as category, Exported, '' as lne from GLTrn "
                A = A & "where (duedate >=#" & DateStr & "# and duedate <=#" & DateStr2 & "#) "
                A = A & "and (credit <> 0 or Debit <> 0) "

                If chkEnableDiv.Checked = True Then
                    A = A & "and (GLCode like '" & Replace(ImportClearingCtrl, "'", "''") & ".*') and TrnType = 'CI'  "
                Else
                    A = A & "and (GLCode = '" & Replace(ImportClearingCtrl, "'", "''") & "') and TrnType = 'CI'  "
                End If
                If chkNoFlag.Checked = False Then A = A & "and (exported = false) "
                A = A & "Order by ID, Reference"


                If LCase(txtAdminPass.Text & "") = "sql" Then MsgBox(A, , "ExportGLJrnls # 3")

                dsResult2 = New DataSet
                dsResult2 = NetObj.GetPBSDataDS(A, DBLcn, "pbs.mdb", 0, True, ServerIP, "", False, "")

                ' In the other modes the first query already holds every CI row.
                If radExportGIServices.Checked = True Then dsGLtrn.Tables(0).Merge(dsResult2.Tables(0))

                dsResults = New DataSet
                ' The reversal works on a copy, so the rows in dsResult2 keep their original
                ' signs.
                dsResults = dsResult2.Copy
                If dsResults.Tables(0).Rows.Count > 0 Then

                    ' The copy swaps debit and credit, so credit 150 becomes debit 150 and the
                    ' entry is reversed. Rows whose trimmed code equals ImportClearingCtrl are
                    ' re-coded to ImportClearingRep. Divisional codes such as "Ctrl.01" keep
                    ' their suffix on the replacement code.
                    For X = 0 To dsResults.Tables(0).Rows.Count - 1
                        MyRow = dsResults.Tables(0).Rows(X)

                        vAmt2 = Val(MyRow("credit") & "")
                        vAmt1 = Val(MyRow("debit") & "")

                        MyRow("debit") = vAmt2
                        MyRow("credit") = vAmt1

                        If Trim(MyRow("glcode") & "") = ImportClearingCtrl Then
                            MyRow("glcode") = ImportClearingRep
                        ElseIf chkEnableDiv.Checked = True And Mid(Trim(MyRow("glcode") & ""), 1, Len(ImportClearingCtrl) + 1) = ImportClearingCtrl & "." Then
                            MyRow("glcode") = ImportClearingRep & Mid(Trim(MyRow("glcode") & ""), Len(ImportClearingCtrl) + 1)
                        End If
                    Next
                    dsGLtrn.Tables(0).Merge(dsResults.Tables(0))
                End If


            End If

            If dsGLtrn.Tables.Count > 0 Then
                If dsGLtrn.Tables(0).Rows.Count > 0 Then
                    Dim dsJournals As DataTable

                    dsJournals = New DataTable
                    ' lookupGLCode signals failure by returning a table whose name starts with
                    ' "!", which holds the message; throwing sends control to the Catch below.
                    dsJournals = lookupGLCode(dsGLtrn.Tables(0))


                    If Mid(dsJournals.TableName, 1, 1) = "!" Then
                        MsgBox(dsJournals.TableName, MsgBoxStyle.Exclamation)
                        Throw New Exception
                    End If

                    For X = 0 To dsJournals.Rows.Count - 1

                        MyRow = dsJournals.Rows(X)

                        If X Mod 10 <> 0 Then
                            lblStatus.Text = "Preparing for MYOB Format - (Line: " & X & ")"
                            txtTotalCredit.Text = TotalCredit
                            txtTotalDebit.Text = TotalDebit
                            Application.DoEvents()
                        End If
                        ' Lne is numbered from 1 in the order of the merged table, before any
                        ' sorting.
                        MyRow("Lne") = X + 1

                        ' For IDs starting with CR, a leading "Direct - " or "Direct" is stripped:
                        ' "Direct - ABC" becomes "ABC" and "DirectABC" becomes "ABC".
                        If UCase(Mid(Trim(MyRow("ID") & ""), 1, 2)) = "CR" Then
                            If Mid(Trim(MyRow("Reference") & ""), 1, 9) = "Direct - " Then
                                MyRow("Reference") = Mid(Trim(MyRow("Reference") & ""), 10, 100)
                            ElseIf Mid(Trim(MyRow("Reference") & ""), 1, 6) = "Direct" Then
                                MyRow("Reference") = Mid(Trim(MyRow("Reference") & ""), 7, 100)
                            End If
                        End If

                        ' A negative amount is moved to the other side as a positive one: Debit 0,
                        ' Credit -25 becomes Debit 25, Credit 0. Credit is handled first, so a row
                        ' with both negative ends up with Debit 0.
                        If Val(MyRow("Credit") & 0) < 0 Then
                            MyRow("Debit") = Val(MyRow("Debit") & "") + (Val(MyRow("Credit")) * -1)
                            MyRow("Credit") = 0
                        End If
                        If Val(MyRow("Debit") & 0) < 0 Then
                            MyRow("Credit") = Val(MyRow("Credit") & "") + (Val(MyRow("Debit")) * -1)
                            MyRow("Debit") = 0
                        End If

                        TotalCredit = TotalCredit + Val(MyRow("Credit") & "")
                        TotalDebit = TotalDebit + Val(MyRow("Debit") & "")

                        ' The memo gets the journal ID as a prefix, e.g. ID "CR12" and reference
                        ' "ABC" give "CR12: ABC", and the ID is also kept as the allocation memo.
                        MyRow("Reference") = Trim(MyRow("ID") & "") & ": " & Trim(MyRow("Reference") & "") & ""
                        MyRow("allocationmemo") = Trim(MyRow("ID") & "")
                        ' This is set in memory only and written back to GLTrn after the file is
                        ' written. Once stored, these rows drop out of later runs unless chkNoFlag
                        ' is ticked.
                        MyRow("Exported") = True
                    Next

                    ' The columns are renamed to the file's header names; the sort and the writing
                    ' loop below look them up by these new names.
                    dsJournals.Columns.Item("ID").ColumnName = "Journal Number"
                    dsJournals.Columns.Item("DueDate").ColumnName = "Date"
                    dsJournals.Columns.Item("Reference").ColumnName = "Memo"
                    dsJournals.Columns.Item("Glcode").ColumnName = "Account Number"
                    dsJournals.Columns.Item("Debit").ColumnName = "Debit Amount"
                    dsJournals.Columns.Item("Credit").ColumnName = "Credit Amount"
                    dsJournals.Columns.Item("allocationmemo").ColumnName = "Allocation Memo"

                    txtTotalCredit.Text = Format(TotalCredit, "0.#0")
                    txtTotalDebit.Text = Format(TotalDebit, "0.#0")
                    txtVariance.Text = Format(Val(TotalCredit) - Val(TotalDebit), "0.#0")

                    lblStatus.Text = "Updating GLTrn Exported Flag..."
                    Application.DoEvents()

                    ' The snapshot keeps only UID and Exported and is serialized now, but it is
                    ' written back only after the file has been produced.
                    dsResult2 = New DataSet
                    dsResult2.Tables.Add(dsJournals.Copy)
                    For X = 0 To dsJournals.Columns.Count - 1
                        With dsJournals.Columns(X)
                            If .ColumnName <> "UID" And .ColumnName <> "Exported" Then
                                dsResult2.Tables(0).Columns.Remove(.ColumnName)
                            End If
                        End With
                    Next

                    Dim InsertResult As Boolean = True
                    Dim sDxGL, sResult As String
                    sDxGL = ""
                    sDxGL = NetObj.CreateDXFromDataSet(dsResult2)

                    lblStatus.Text = "Writing GLJrnls Export File... "
                    Application.DoEvents()

                    ' FileMode.Create replaces any Jrnls.txt already in the export folder.
                    Fs = New FileStream(Trim(txtExportFolder.Text) & "/" & "Jrnls" & ".txt", FileMode.Create, FileAccess.ReadWrite, FileShare.ReadWrite)
                    Sw = New StreamWriter(Fs)
                    Try

                    A = ""
                    A = "Journal Number" & Chr(9)
                    A = A & "Date" & Chr(9)
                    A = A & "Memo" & Chr(9)
                    A = A & "Account Number" & Chr(9)
                    A = A & "Debit Amount" & Chr(9)
                    A = A & "Credit Amount" & Chr(9)
                    A = A & "Job" & Chr(9)
                    ' The V19 Premier layout adds two currency columns; each data row fills them
                    ' with empty cells.
                    If radV19Prem.Checked = True Then
                        A = A & "CurrencyCode" & Chr(9)
                        A = A & "ExchangeRate" & Chr(9)
                    End If
                    A = A & "Allocation Memo" & Chr(9)
                    A = A & "Category"

                    Sw.WriteLine(A)

                    vGLRounding = Trim(txtGLRounding.Text) & ""

                    ' Sorting by journal number and then memo puts each group's lines together,
                    ' which the group-end check below depends on.
                    dsJournals.DefaultView.Sort = "Journal Number, Memo ASC"

                    For X = 0 To dsJournals.DefaultView.Count - 1

                        If X Mod 10 <> 0 Then
                            lblStatus.Text = "Writing Jrnls.txt File - (Line: " & X & ")"
                            Application.DoEvents()
                        End If


                        RowV = dsJournals.DefaultView.Item(X)

                        A = ""

                        A = RowV("Journal Number") & Chr(9)
                        A = A & RowV("Date") & Chr(9)
                        A = A & RowV("Memo") & Chr(9)
                        A = A & RowV("Account Number") & Chr(9)

                        C = Format(Val(RowV("Debit Amount") & ""), "0.#0")
                        T = Format(Val(RowV("Credit Amount") & ""), "0.#0")

                        ' For the 2013 and 2020 layouts a zero amount is left blank instead of
                        ' being written as 0.00.
                        If radV2013.Checked = True Or radV2020.Checked = True Then
                            If Val(C) = 0 Then C = ""
                            If Val(T) = 0 Then T = ""
                        End If

                        A = A & C & Chr(9)
                        A = A & T & Chr(9)
                        A = A & RowV("Job") & Chr(9)

                        If radV19Prem.Checked = True Then
                            A = A & Chr(9)
                            A = A & Chr(9)
                        End If

                        A = A & RowV("Allocation Memo") & Chr(9)
                        A = A & RowV("Category")

                        ' The group totals add the two-decimal formatted values, so the rounding
                        ' line balances the amounts actually written.
                        vTotalCredit = vTotalCredit + Format(Val(RowV("Credit Amount") & ""), "0.#0")
                        vTotalDebit = vTotalDebit + Format(Val(RowV("Debit Amount") & ""), "0.#0")

                        Sw.WriteLine(A)

                        FirstLine = False
                        ' A group ends at the last row or where the next row's trimmed journal
                        ' number or memo differs.
                        If X = dsJournals.DefaultView.Count - 1 Then
                            FirstLine = True
                        ElseIf Trim(dsJournals.DefaultView.Item(X + 1)("Journal Number")) & "" <> Trim(dsJournals.DefaultView.Item(X)("Journal Number") & "") Then
                            FirstLine = True
                        ElseIf Trim(dsJournals.DefaultView.Item(X + 1)("Memo")) & "" <> Trim(dsJournals.DefaultView.Item(X)("Memo") & "") Then
                            FirstLine = True
                        End If
                        If FirstLine = True Then
                            ' The rounding line reuses the fields of the line just written: index
                            ' 0 journal number, 2 memo, 3 account, 4 debit, 5 credit, the rest
                            ' kept as they were.
                            JournalArray = A.Split(Chr(9))

                            ' Example: group credits 100.00 and debits 99.99 give vRounding 0.01,
                            ' so a debit of 0.01 to the rounding account is written; credits 99.99
                            ' and debits 100.00 give -0.01 and a credit of 0.01.
                            vRounding = Format(Val(vTotalCredit) - Val(vTotalDebit), "0.#0")

                            ' txtRounding adds on to whatever it already holds and is not cleared
                            ' at the start of this method.
                            txtRounding.Text = Format(Val(txtRounding.Text & "") + vRounding, "0.#0")
                            vTotalDebit = 0
                            vTotalCredit = 0

                            If vRounding <> 0 Then
                                If vRounding < 0 Then
                                    A = ""
                                    JournalArray(2) = JournalArray(0) & ": ## Rounding Jrnl"
                                    JournalArray(3) = vGLRounding
                                    JournalArray(4) = "0.00"
                                    If radV2013.Checked = True Or radV2020.Checked = True Then
                                        JournalArray(4) = ""
                                    End If
                                    JournalArray(5) = Format(Val(vRounding), "0.#0") * -1
                                    For Each ArrayJrnls In JournalArray
                                        A = A & ArrayJrnls & Chr(9)
                                    Next
                                ElseIf vRounding > 0 Then
                                    A = ""
                                    JournalArray(2) = JournalArray(0) & ": ## Rounding Jrnl"
                                    JournalArray(3) = vGLRounding
                                    JournalArray(4) = Format(Val(vRounding), "0.#0")
                                    JournalArray(5) = "0.00"
                                    If radV2013.Checked = True Or radV2020.Checked = True Then
                                        JournalArray(5) = ""
                                    End If

                                    For Each ArrayJrnls In JournalArray
                                        A = A & ArrayJrnls & Chr(9)
                                    Next
                                End If
                                Sw.WriteLine(A)
                            End If

                            ' Blank lines separate the groups: one for the 2020 layout, two for
                            ' every other layout.
                            If radV2020.Checked = True Then
                                Sw.WriteLine("")
                            Else
                                Sw.WriteLine("")
                                Sw.WriteLine("")
                            End If
                        End If
                    Next

                    Finally
                        ' Closing the writer in Finally also closes the file stream, even when
                        ' writing fails part way.
                        Sw.Close()
                    End Try

                    lblStatus.Text = "Updating GLTrn Exported Flag..."
                    Application.DoEvents()

                    ' The Exported flags from the snapshot are written to GLTrn only after the
                    ' file has been closed.
                    sResult = NetObj.UpdatePbsDataDX(sDxGL, "GLTrn", DBLcn, "pbs.mdb", ServerIP, False, "")
                    ' A leading "!" means the update failed and the rows stay unflagged, so the
                    ' next run exports them again.
                    If Mid(sResult, 1, 1) = "!" Then
                        MsgBox("Upating the 'Exported' Flag in GLTrn failed... rerun export. ##ErrorMsg: " & sResult, MsgBoxStyle.Exclamation)
                        lblStatus.Text = ">>> Export Failed, Try again..."
                        Application.DoEvents()
                        ' Jumps past the completed status so the failure message stays shown.
                        GoTo bm_Exit
                    Else
                        InsertResult = False
                    End If

                    GoTo 1000
                End If

                ' Reached when the queries returned a table but it has no rows.
                lblStatus.Text = "### No data required for export..."
                PictureBox1.Image = My.Resources.information_24
                Application.DoEvents()
                GoTo bm_Exit
            End If

            ' Reached when the result set holds no table at all.
            lblStatus.Text = "### Error accessing database..."
            PictureBox1.Image = My.Resources.delete2_24
            GoTo bm_Exit
1000:
            lblStatus.Text = ">>> GLJrnls Export Completed"
            PictureBox1.Image = My.Resources.check3_24
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation)
            PictureBox1.Image = My.Resources.delete2_24
        End Try
' Every path ends here, including after the Catch, so the cursor and status picture are always
' restored.
bm_Exit:
        Cursor = System.Windows.Forms.Cursors.Default
        PictureBox1.Visible = True
        Application.DoEvents()
    End Sub

End Class
