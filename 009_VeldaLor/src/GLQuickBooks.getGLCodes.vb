' Prepares general-ledger journal lines for export to QuickBooks-style files and marks them as
' exported. getGLCodes loads the ledger code list into dsGLCodes and resolves the names of the
' control accounts. It must run before convertGLNames, which reads that list to replace codes with
' names. ExportGLJrnls gathers GLTrn rows from up to three queries merged into dsGLtrn, adds
' reversed import-clearing lines, and signs and formats the amounts. It sets the Exported flag in
' the database before writing a CSV or IIF file, and puts the old flags back if writing fails.
' Under Option Compare Text, the = and > string tests in this file ignore case.
Option Compare Text

Imports VeldaLor.NetObj

Partial Public Class GLQuickBooks
    Inherits System.Windows.Forms.UserControl

    ''' <summary>
    ''' Fills dsGLCodes, which convertGLNames later reads, and sets the control-account codes and
    ''' their names from the first GLInfo row. An empty GLInfo table makes Rows(0) throw, which the
    ''' Catch reports with the error icon.
    ''' </summary>
    Public Sub getGLCodes()
        Dim Rnd_GLCode, sP As String
        Dim dt As DataTable

        Try

            Me.Cursor = Cursors.WaitCursor
            dsGLCodes.Reset()

            ' Only codes that sort after '.' are kept, ordered by code.
            sP = "Select GLCode, Name, addto from GLedger where GLCode > '.' order by GLCode"
            dsGLCodes = GetPBSDataDS(sP, DBLcn, "pbs.mdb", 0, True, ServerIP, "", False, "")

            sP = "Select CredCtrl, PurchCtrl, GSTInputCtrl, GIFreightCtrl, CustCtrl from GLInfo "
            dt = GetPBSDataDS(sP, DBLcn, "pbs.mdb", 0, True, ServerIP, "", False, "").Tables(0)

            CredCtrl = Trim(dt.Rows(0).Item("CredCtrl") & "")
            PurchCtrl = Trim(dt.Rows(0).Item("PurchCtrl") & "")
            GSTInputCtrl = Trim(dt.Rows(0).Item("GSTInputCtrl") & "")
            GIFreightCtrl = Trim(dt.Rows(0).Item("GIFreightCtrl") & "")
            CustCtrl = Trim(dt.Rows(0).Item("CustCtrl") & "")
            ' NameColumn and the rounding code are read from the text boxes at load time, so later
            ' edits to those boxes need another call.
            NameColumn = Trim(txtFillNameWith.Text)
            Rnd_GLCode = UCase(txtGLRounding.Text)

            ' Every row is tested against every control code and there is no Exit For, so if codes
            ' repeat after trimming, the last matching row's name wins. A code with no match
            ' leaves its _Name field unchanged.
            For ii As Integer = 0 To dsGLCodes.Tables(0).Rows.Count - 1
                If Rnd_GLCode = Trim(dsGLCodes.Tables(0).Rows(ii).Item("GLCode") & "") Then
                    GLName_Round = Trim(dsGLCodes.Tables(0).Rows(ii).Item("Name") & "")
                End If

                If CredCtrl = Trim(dsGLCodes.Tables(0).Rows(ii).Item("GLCode") & "") Then
                    CredCtrl_Name = Trim(dsGLCodes.Tables(0).Rows(ii).Item("Name") & "")
                End If
                If PurchCtrl = Trim(dsGLCodes.Tables(0).Rows(ii).Item("GLCode") & "") Then
                    PurchCtrl_Name = Trim(dsGLCodes.Tables(0).Rows(ii).Item("Name") & "")
                End If
                If GSTInputCtrl = Trim(dsGLCodes.Tables(0).Rows(ii).Item("GLCode") & "") Then
                    GSTInputCtrl_Name = Trim(dsGLCodes.Tables(0).Rows(ii).Item("Name") & "")
                End If
                If GIFreightCtrl = Trim(dsGLCodes.Tables(0).Rows(ii).Item("GLCode") & "") Then
                    GIFreightCtrl_Name = Trim(dsGLCodes.Tables(0).Rows(ii).Item("Name") & "")
                End If
            Next

        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation)
            PictureBox1.Image = My.Resources.delete2_24
        End Try

        ' Runs after both success and failure, so the cursor is always restored.
        Me.Cursor = Cursors.Default
        PictureBox1.Visible = True
        Application.DoEvents()

    End Sub

    ''' <summary>
    ''' Modifies the passed table in place and returns the same instance. It relies on dsGLCodes
    ''' having been loaded by getGLCodes.
    ''' </summary>
    Public Function convertGLNames(ByVal dt As DataTable) As DataTable
        Dim iName As String = ""
        Dim rvGLName As String = ""

        ' GLName is added only when missing, so a table can be passed through more than once
        ' without error.
        If dt.Columns.Contains("GLName") = False Then '<---Create if not there!
            dt.Columns.Add("GLName")
        End If

        For ii As Integer = 0 To dt.Rows.Count - 1          'Prep. data for Chart CSV Export to Quickbooks (i.e. Chart = GLCode, Name = GLName)

            iName = Trim(dt.Rows(ii).Item("GLCode") & "")
            rvGLName = ""
            ' The code itself is the fallback. For example, 9999 with no ledger match stays 9999,
            ' while 4000 found with Name Sales becomes Sales.
            dt.Rows(ii).Item("GLName") = iName

            ' Blank codes skip the search and keep an empty GLName.
            If iName > "" Then
                For iCtrl As Integer = 0 To dsGLCodes.Tables(0).Rows.Count - 1
                    If UCase(iName) = UCase(Trim(dsGLCodes.Tables(0).Rows(iCtrl).Item("GLCode") & "")) Then    '<--NEW MUST CONVERT NAMES...
                        rvGLName = Trim(dsGLCodes.Tables(0).Rows(iCtrl).Item("Name") & "")
                        dt.Rows(ii).Item("GLName") = rvGLName
                        ' The first matching ledger row supplies the name.
                        Exit For
                    End If
                Next


            End If

        Next

        Return dt

    End Function

    ''' <summary>
    ''' Settings are read from the form's controls. Each early exit goes through Exit Try, so the
    ''' cursor and icon updates after End Try still run.
    ''' </summary>
    Public Sub ExportGLJrnls()
        Dim dtFrom, dtTo As String
        Dim sP As String
        Dim dsIMPGL, dsIMPgl_Purch, dsOrig As DataSet
        Dim ImportClearingCredit, ImportClearingDebit As Double
        Dim drOrig As DataRow

        Try
            Me.Cursor = Cursors.WaitCursor
            lblStatus.Text = "Reading GLTrn Table..."
            Application.DoEvents()

            TotalCredit = Format(TotalCredit, "0.#0")
            TotalDebit = Format(TotalDebit, "0.#0")
            ' The running totals start at zero for each run. The loop below adds to them and
            ' echoes them to the text boxes.
            TotalCredit = 0 : TotalDebit = 0
            txtTotalCredit.Text = 0 : txtTotalDebit.Text = 0
            txtVariance.Text = 0


            dtFrom = "" : dtTo = ""


            Dim ShopOnHand As String = Trim(txtSOH.Text & "")
            Dim ShopCloseStk As String = Trim(txtCloseStk.Text & "")
            Dim ImportClearing As String = Trim(txtImpClearing.Text & "")

            ' The month is written as a name inside the #...# date literals, so the database
            ' cannot confuse day and month.
            dtFrom = dateFrom.Value.Date.ToString("dd/MMM/yyyy")
            dtTo = dateTo.Value.Date.ToString("dd/MMM/yyyy")
            sP = ""

            sP = "Select t.UID, t.id, t.duedate, t.reference, t.glcode, t.debit, t.credit, t.Exported, g.name,"
            sP += " '' as lne from GLTrn as t inner join GLedger as g on t.glcode = g.glcode "
            sP += " where (t.duedate >=#" & dtFrom & "# and t.duedate <=#" & dtTo & "#) "
            ' Customer-invoice rows (TrnType CI) are left out here. The two optional queries below
            ' bring back only the CI rows posted to the stock and import-clearing accounts.
            sP += " and (t.credit <> 0 or t.Debit <> 0) and (t.TrnType <> 'CI') "  '<-- Export CUSTOMERS
            If chkNoFlag.Checked = False Then sP += "and (t.exported = false) "
            If chkExportIESales.Checked = True Then sP += "and (t.reference <> 'Daily Sales') "
            If chkNoCRExport.Checked = True Then sP += "and (t.TrnType <> 'CR') "
            sP += "Order by t.ID, t.Reference"
            ' Typing sql in the admin password box shows each built query before it runs.
            If LCase(txtAdminPass.Text & "") = "sql" Then MsgBox(sP, , "ExportGLJrnls # 1")
            dsGLtrn.Reset()
            dsGLtrn = GetPBSDataDS(sP, DBLcn, "pbs.mdb", 0, True, ServerIP, "", False, "")

            If chkExportGIServices.Checked = True And chkIncludePurchJrnls.Checked = True Then

                sP = "Select t.UID, t.id, t.duedate, t.reference, t.glcode, t.debit, t.credit, t.Exported, g.name,"
                sP += "'' as lne from GLTrn as t inner join GLedger as g on t.glcode = g.glcode "
                sP += "where (t.duedate >=#" & dtFrom & "# and t.duedate <=#" & dtTo & "#) "
                sP += "and (t.credit <> 0 or t.Debit <> 0) "
                If chkEnableDiv.Checked = True Then     '<-- MUST PICK UP ShopOnHand Div.
                    ' In division mode, LIKE with the * wildcard matches every code that begins
                    ' with the control code and a dot, for example 1300.02. Quotes in the codes
                    ' are doubled so they stay inside the SQL string literal.
                    sP += "and (t.GLCode like '" & Replace(ShopOnHand, "'", "''") & ".*' or t.GLCode like '" & Replace(ShopCloseStk, "'", "''") & ".*') and t.TrnType = 'CI'  "
                Else
                    sP += "and (t.GLCode = '" & Replace(ShopOnHand, "'", "''") & "' or t.GLCode = '" & Replace(ShopCloseStk, "'", "''") & "') and t.TrnType = 'CI'  "
                End If
                If chkNoFlag.Checked = False Then sP += "and (t.exported = false) "
                sP += "Order by t.ID, t.Reference"
                If LCase(txtAdminPass.Text & "") = "sql" Then MsgBox(sP, , "ExportGLJrnls # 2")
                dsIMPGL = New DataSet
                dsIMPGL = GetPBSDataDS(sP, DBLcn, "pbs.mdb", 0, True, ServerIP, "", False, "")

                dsGLtrn.Tables(0).Merge(dsIMPGL.Tables(0))

            End If

            ' Needs both the import-clearing text box and ImportClearingCtrl to be non-empty, and
            ' purchase journals to be included.
            If ImportClearing > "" And ImportClearingCtrl > "" And chkIncludePurchJrnls.Checked = True Then

                dsIMPgl_Purch = New DataSet
                sP = "Select t.UID, t.id, t.duedate, t.reference, t.glcode, t.debit, t.credit, t.Exported, g.name,"
                sP += "'' as lne from GLTrn as t inner join GLedger as g on t.glcode = g.glcode "
                sP += "where (t.duedate >=#" & dtFrom & "# and t.duedate <=#" & dtTo & "#) "
                sP += "and (t.credit <> 0 or t.Debit <> 0) "
                If chkEnableDiv.Checked = True Then
                    sP += "and (t.GLCode like '" & Replace(ImportClearingCtrl, "'", "''") & ".*') and t.TrnType = 'CI'  "
                Else
                    sP += "and (t.GLCode = '" & Replace(ImportClearingCtrl, "'", "''") & "') and t.TrnType = 'CI'  "
                End If
                If chkNoFlag.Checked = False Then sP += "and (t.exported = false) "
                sP += "Order by t.ID, t.Reference"
                If LCase(txtAdminPass.Text & "") = "sql" Then MsgBox(sP, , "ExportGLJrnls # 3")
                dsIMPgl_Purch = New DataSet
                dsIMPgl_Purch = GetPBSDataDS(sP, DBLcn, "pbs.mdb", 0, True, ServerIP, "", False, "")

                dsGLtrn.Tables(0).Merge(dsIMPgl_Purch.Tables(0))

                'TEMPORARY MUST LOOP AND CONVERT ALL IMPORT CLEARING TO CORRECT GL CODE TO PLACE INTO QUICKBOOKS
                dsOrig = New DataSet
                ' The copy is changed, not the rows already merged into dsGLtrn, so the swapped
                ' lines are added to the originals and do not replace them.
                dsOrig = dsIMPgl_Purch.Copy

                If dsOrig.Tables(0).Rows.Count > 0 Then

                    For iPC As Integer = 0 To dsOrig.Tables(0).Rows.Count - 1         '<--- Have to swap DR and CR around for import clearing
                        drOrig = dsOrig.Tables(0).Rows(iPC)
                        ImportClearingCredit = Val(drOrig.Item("credit") & "")
                        ImportClearingDebit = Val(drOrig.Item("debit") & "")
                        drOrig.Item("debit") = ImportClearingCredit
                        drOrig.Item("credit") = ImportClearingDebit
                        ' An exact match of the control code, or in division mode one of its
                        ' sub-codes, is recoded, and sub-codes keep their division suffix; the debit
                        ' and credit swap applies to every row.
                        If Trim(drOrig.Item("glcode") & "") = ImportClearingCtrl Then
                            drOrig.Item("glcode") = ImportClearing
                        ElseIf chkEnableDiv.Checked = True And Mid(Trim(drOrig.Item("glcode") & ""), 1, Len(ImportClearingCtrl) + 1) = ImportClearingCtrl & "." Then
                            ' With control 1200 and clearing code 1250, Mid from position 5 of
                            ' 1200.03 gives .03, so the new code is 1250.03.
                            drOrig.Item("glcode") = ImportClearing & Mid(Trim(drOrig.Item("glcode") & ""), Len(ImportClearingCtrl) + 1)
                        End If

                    Next

                    ' Only the copied rows with swapped sides and new codes are merged here.
                    dsGLtrn.Tables(0).Merge(dsOrig.Tables(0))

                End If

            End If


            If dsGLtrn.Tables.Count > 0 Then

                If dsGLtrn.Tables(0).Rows.Count > 0 Then

                    Dim dtGLtrn = New DataTable
                    ' A table name beginning with ! is taken as an error text from the lookup. It
                    ' is shown and then thrown, so nothing is flagged or written.
                    dtGLtrn = lookupGLCode(dsGLtrn.Tables(0))  '<--- CHECK ALL GLCodes...!
                    dtGLtrn = convertGLNames(dtGLtrn)

                    If Mid(dtGLtrn.TableName, 1, 1) = "!" Then   '<-- Must be an Accounts ID issue.
                        MsgBox(dtGLtrn.TableName, MsgBoxStyle.Exclamation)
                        Throw New System.Exception
                    End If


                    ' The Amount column is typed as Double, so the signed sum below is stored as a
                    ' number and not as text.
                    dtGLtrn.Columns.Add("Amount", Type.GetType("System.Double"))
                    Dim wasExported As New List(Of Object)

                    For ii As Integer = 0 To dtGLtrn.Rows.Count - 1

                        Dim dRow As DataRow = dtGLtrn.Rows(ii)
                        lblStatus.Text = "Preparing for QuickBooks Format - (Line: " & ii & ")"
                        txtTotalCredit.Text = TotalCredit : txtTotalDebit.Text = TotalDebit
                        Application.DoEvents()

                        ' Lne numbers the export lines from 1 in the final row order.
                        dRow("Lne") = ii + 1

                        If UCase(Mid(Trim(dRow.Item("ID") & ""), 1, 2)) = "CR" Then
                            ' The longer Direct - prefix is tested first; otherwise the shorter
                            ' test would leave - ABC. For example, Direct - ABC becomes ABC, and
                            ' DirectABC becomes ABC.
                            If Mid(Trim(dRow.Item("Reference") & ""), 1, 9) = "Direct - " Then
                                dRow.Item("Reference") = Mid(Trim(dRow.Item("Reference") & ""), 10, 100)
                            ElseIf Mid(Trim(dRow.Item("Reference") & ""), 1, 6) = "Direct" Then
                                dRow.Item("Reference") = Mid(Trim(dRow.Item("Reference") & ""), 7, 100)
                            End If
                        End If

                        If radVCloud.Checked = True Then 'New VCloud Setting
                            dRow.Item("Credit") = Val(dRow.Item("Credit") & "")
                        Else
                            ' Outside VCloud, credits are made negative so that Amount carries the
                            ' sign. For example, a credit of 25 gives -25.00 and an Amount of -25.
                            dRow.Item("Credit") = Val(dRow.Item("Credit") & "") * -1
                        End If

                        dRow.Item("Debit") = Val(dRow.Item("Debit") & "")

                        ' #####.#0 keeps two decimals and drops a leading zero: 12.5 becomes 12.50
                        ' and 0.5 becomes .50, which Val still reads as 0.5.
                        dRow.Item("Credit") = Format(Val(dRow.Item("Credit") & ""), "#####.#0")
                        dRow.Item("Debit") = Format(Val(dRow.Item("Debit") & ""), "#####.#0")
                        dRow.Item("Amount") = Val(dRow.Item("Debit") & "") + Val(dRow.Item("Credit") & "")

                        TotalCredit += Val(dRow.Item("Credit") & "")
                        TotalDebit += Val(dRow.Item("Debit") & "")

                        ' The flag is saved before the file is written. If writing fails
                        ' afterwards, the flags are put back to their earlier values.
                        wasExported.Add(dRow.Item("exported"))
                        ' Only the in-memory row is changed here. The database is updated from
                        ' dsUpd after the loop.
                        dRow.Item("exported") = True

                    Next

                    txtTotalCredit.Text = Format(TotalCredit, "0.#0")
                    txtTotalDebit.Text = Format(TotalDebit, "0.#0")
                    ' VCloud keeps credits positive, so they are subtracted. Elsewhere they are
                    ' negated and added: debits 100 plus credits -100 give 0.
                    If radVCloud.Checked = True Then
                        txtVariance.Text = Format(Val(TotalDebit) - Val(TotalCredit), "0.#0")
                    Else
                        txtVariance.Text = Format(Val(TotalCredit) + Val(TotalDebit), "0.#0")
                    End If

                    lblStatus.Text = "Updating GLTrn Exported Flag..."
                    Application.DoEvents()
                    Dim dsUpd As New DataSet
                    ' The copy keeps the row order of dtGLtrn, so row iU in dsUpd matches entry iU
                    ' of wasExported when the flags are restored.
                    dsUpd.Tables.Add(dtGLtrn.Copy)

                    ' Columns are read from dtGLtrn and removed from the copy, so the loop does
                    ' not change the collection it walks. Only UID and Exported are sent to the
                    ' update.
                    For Each dtCol As DataColumn In dtGLtrn.Columns
                        If dtCol.ColumnName <> "UID" And dtCol.ColumnName <> "Exported" Then
                            dsUpd.Tables(0).Columns.Remove(dtCol.ColumnName)
                        End If
                    Next

                    Dim sMsg As String = ""
                    Dim RetStr As String

                    sMsg = CreateDXFromDataSet(dsUpd)
                    RetStr = UpdatePbsDataDX(sMsg, "GLTRN", DBLcn, "pbs.mdb", ServerIP, False, "")

                    ' A reply beginning with ! counts as a failure. No file is written in that
                    ' case.
                    If Mid(RetStr, 1, 1) = "!" Then
                        MsgBox("Upating the 'Exported' Flag in GLTrn failed... rerun export. ##ErrorMsg: " & RetStr, MsgBoxStyle.Exclamation)
                        lblStatus.Text = ">>> Export Failed, Try again..."
                        Application.DoEvents()
                        Exit Try
                    End If

                    Dim pSts As String = ""

                    Try
                        If radVCloud.Checked = True Then
                            ' A writer error is turned into a !-prefixed status, so failures that
                            ' throw and failures that return ! go through the same restore path.
                            pSts = exportJrnls_csv_Format(dtGLtrn)
                        Else
                            pSts = exportJrnls_iif_Format(dtGLtrn)
                        End If
                    Catch exW As Exception
                        pSts = "!" & exW.Message
                    End Try

                    If Mid(pSts, 1, 1) = "!" Then
                        For iU As Integer = 0 To dsUpd.Tables(0).Rows.Count - 1
                            dsUpd.Tables(0).Rows(iU).Item("Exported") = wasExported(iU)
                        Next
                        ' Writes the saved flags back, then raises the status so the outer Catch
                        ' shows it with the error icon.
                        UpdatePbsDataDX(CreateDXFromDataSet(dsUpd), "GLTRN", DBLcn, "pbs.mdb", ServerIP, False, "")
                        Throw New System.Exception(pSts)
                    End If

                Else
                    ' A query that returns no rows ends with the information icon and is not
                    ' treated as an error.
                    lblStatus.Text = "### No data required for export..."
                    PictureBox1.Image = My.Resources.information_24
                    Application.DoEvents()
                    Exit Try
                End If
            Else
                ' A result with no tables is reported as a database access error.
                lblStatus.Text = "### Error accessing database..."
                PictureBox1.Image = My.Resources.delete2_24
                Exit Try
            End If

            ' Reached only when the flags were saved and the file writer returned a status without
            ' a leading !.
            lblStatus.Text = ">>> GLJrnls Export Completed"
            PictureBox1.Image = My.Resources.check3_24

        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation)
            PictureBox1.Image = My.Resources.delete2_24
        End Try

        Me.Cursor = Cursors.Default
        PictureBox1.Visible = True
        Application.DoEvents()

    End Sub


End Class
