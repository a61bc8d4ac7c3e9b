' Builds the inventory reports shown in a local report viewer, and imports supplier records into a
' local Access database. PrepReport chooses a report layout file from the checked options and
' builds one SQL string from those options and the filter check boxes. It then fetches product
' rows and one info row through NetObj.GetPBSData, may add computed stock values or placeholder
' rows, and binds both tables to ViewRpt's viewer. AddSuppliers reads supplier rows through
' pws.GetCDS and inserts only codes not already present into the DAO Supplier recordset. Both show
' a wait cursor, call DoEvents so status text repaints during blocking work, and release the
' cursor on every exit path.
Imports System.IO
Imports System.Data.SqlClient
Imports Microsoft.Reporting.WinForms


Partial Public Class DorvaVex
    Inherits System.Windows.Forms.Form

#Region "PEACH SERVER IMPORTS"
#End Region
#Region "REPORTS"


    ''' <summary>
    ''' Runs the whole report pipeline: pick the layout, build the query and heading, fetch the
    ''' data, adjust the rows, and hand both tables to the viewer.
    ''' </summary>
    Sub PrepReport()
        Try
            Cursor = Cursors.WaitCursor
            Dim sql As String = ""
            ' The general results layout is the default. Each later check overwrites ReportFile,
            ' so the last checked option in this sequence decides the file. Slow moving and
            ' cleanse share one layout, as do the two part-difference reports.
            Dim ReportFile As String = Application.StartupPath & "/ABSyncResults.rdl"
            If optCoreAddRem.Checked = True Then ReportFile = Application.StartupPath & "/ABSyncCoreStatus.rdl"
            If radCorePartDiff.Checked = True Then ReportFile = Application.StartupPath & "/ABSyncPartDiff.rdl"
            If radPrimaryPartDiff.Checked = True Then ReportFile = Application.StartupPath & "/ABSyncPartDiff.rdl"
            If radCorePartMatch.Checked = True Then ReportFile = Application.StartupPath & "/ABSyncCorePartMatches.rdl"
            If radSuperSession.Checked = True Then ReportFile = Application.StartupPath & "/ABSyncSuperSession.rdl"
            If optSlowMoving.Checked = True Then ReportFile = Application.StartupPath & "/ABSyncSlowMoving.rdl"
            If optCleanse.Checked = True Then ReportFile = Application.StartupPath & "/ABSyncSlowMoving.rdl"

            txtReportStatus.Text = "Gathering Data ... "
            ' Lets the status text paint before the blocking queries start.
            Application.DoEvents()

            ' When the layout file is absent, no query runs and only a message is shown.
            If File.Exists(ReportFile) = True Then

                Dim MyDate As Date = Now.Date
                ' One year before today, at midnight. It is the cut-off both for the "sold in last
                ' 12 months" filter and for slow-moving stock.
                Dim SlowDate As Date = CDate(MyDate.AddYears(-1).ToString("dd/MMM/yyyy"))
                ' The dates are kept as dd/MMM/yyyy text so they can be placed between #
                ' delimiters in the SQL and shown in the heading.
                Dim CleanseDate As String = Format(dteToCleanse.Value, "dd/MMM/yyyy")
                Dim SuperDate As String = Format(dtSuperseded.Value, "dd/MMM/yyyy")
                Dim HeaderStr As String = ""
                Dim ds As New DataSet
                Dim infods As New DataSet
                ' The info query returns an empty heading column. Its first row is filled from
                ' HeaderStr below, so the info table must hold at least one row; otherwise the
                ' Catch block reports the error.
                infods = NetObj.GetPBSData("Select name, pbsdate, '' as heading from info", "info", peachdb, "", 0, False, "", "", False, "")


                ' Two selects joined by UNION. Rows with Core true and Summer false are tagged
                ' ADD, and rows with Core false and Summer true are tagged REM, in the Range
                ' column that the layout groups on.
                If optCoreAddRem.Checked = True Then
                    HeaderStr = "Core Lines - Added and Removed"
                    sql = "select part, descr, grpcode, subgroup, prefsupp, currcost, avecost, price1, price6, instkqty, "
                    sql = sql & "oldcurrcost, brand, lsaledate, oem, 'ADD' as Range "
                    sql = sql & "from product where part > '.' "
                    sql = sql & "and Core = True and Summer = false "
                    ' If both chkInStock and chkNotInStock are ticked, the two quantity conditions
                    ' contradict each other, no row matches, and the report has no data.
                    If chkStocked.Checked = True Then sql = sql & " and (LSaleDate >#" & SlowDate.ToString("dd/MMM/yyyy") & "#) "
                    If chkInStock.Checked = True Then sql = sql & " and (instkqty > 0) "
                    If chkNotInStock.Checked = True Then sql = sql & " and (instkqty <= 0) "
                    sql &= " order by part "
                    sql &= " UNION "
                    sql &= "select part, descr, grpcode, subgroup, prefsupp, currcost, avecost, price1, price6, instkqty, "
                    sql &= "oldcurrcost, brand, lsaledate, oem, 'REM' as Range "
                    sql &= "from product where part > '.' "
                    sql &= "and Core = FALSE and Summer = TRUE "
                    ' The same filters are repeated on the REM half so both halves match the same
                    ' conditions. The heading suffix is added only here, so it appears once.
                    If chkStocked.Checked = True Then sql = sql & " and (LSaleDate >#" & SlowDate.ToString("dd/MMM/yyyy") & "#) " : HeaderStr &= " - Sold in last 12 months"
                    If chkInStock.Checked = True Then sql &= " and (instkqty > 0) "
                    If chkNotInStock.Checked = True Then sql = sql & " and (instkqty <= 0) "
                    sql &= " order by part"


                ElseIf radSuperSession.Checked = True Then
                    'Parts affected by Supersession
                    sql = "select suppprod, supppart, descr, barcode, grpcode, subgroup, prefsupp, suppfob, refprice, price6, instkqty, brand, lsaledate, oem "
                    ' The conditions on prodalt columns in the WHERE clause keep only products
                    ' that have a matching prodalt row with supplier code 'AB S/S' modified after
                    ' the chosen date.
                    sql &= "from product left join prodalt on product.part = prodalt.suppprod "
                    sql = sql & "where part > '.' and suppcode = 'AB S/S' and prodalt.lastmodified >#" & SuperDate & "# "
                    If chkInStock.Checked = True Then sql &= " and (product.instkqty > 0) "
                    If chkNotInStock.Checked = True Then sql &= " and (product.instkqty <= 0) "
                    sql &= " order by suppprod "
                    HeaderStr = "Parts Superseded since: " & SuperDate
                ElseIf radCorePartDiff.Checked = True Then
                    ' Core Lines with Supplier Part Numbers
                    sql = "select suppprod, supppart, descr, barcode, grpcode, subgroup, prefsupp, suppfob, refprice, price6, instkqty, brand, lsaledate "
                    sql &= "from product left join prodalt on product.part = prodalt.suppprod "
                    ' Doubling single quotes keeps the typed supplier code inside the SQL string
                    ' literal. This report differs from the primary-part report only by the extra
                    ' CORE = true condition.
                    sql = sql & "where part > '.' and CORE = true and Winter = true and suppcode = '" & txtPrefSupp.Text.Replace("'", "''") & "' "
                    If chkInStock.Checked = True Then sql &= " and (product.instkqty > 0) "
                    If chkNotInStock.Checked = True Then sql &= " and (product.instkqty <= 0) "
                    sql &= " order by suppprod "
                    HeaderStr = "Core Lines - Primary Part Number different to Supplier Part"
                ElseIf radPrimaryPartDiff.Checked = True Then
                    ' Primary Part Numbers
                    sql = "select suppprod, supppart, descr, barcode, grpcode, subgroup, prefsupp, suppfob, refprice, price6, instkqty, brand, lsaledate "
                    sql &= "from product left join prodalt on product.part = prodalt.suppprod "
                    sql = sql & "where part > '.' and Winter = true and suppcode = '" & txtPrefSupp.Text.Replace("'", "''") & "' "
                    If chkInStock.Checked = True Then sql &= " and (product.instkqty > 0) "
                    If chkNotInStock.Checked = True Then sql &= " and (product.instkqty <= 0) "
                    sql &= " order by suppprod "
                    HeaderStr = "Primary Part Number different to Supplier Part"
                ElseIf radCorePartMatch.Checked = True Then
                    ' Lists core products that also have the Spring flag set, with the same stock
                    ' filters as the other reports.
                    sql = "select part, descr, grpcode, subgroup, prefsupp, currcost, avecost, price1, price6, instkqty, oldcurrcost, brand, lsaledate "
                    sql &= "from product where part > '.' and (Core = True and Spring = True) "
                    If chkInStock.Checked = True Then sql &= " and (product.instkqty > 0) "
                    If chkNotInStock.Checked = True Then sql &= " and (product.instkqty <= 0) "
                    sql &= " order by part "
                    HeaderStr = "Core Products matched by Part Number only"
                Else
                    ' Shared column list for every remaining report. The "0 as stockperc" column
                    ' is a placeholder that is filled in later only for slow-moving and cleanse.
                    sql = "select part, barcode, descr, grpcode, subgroup, prefsupp, currcost, avecost, price1, price6, instkqty, oldcurrcost, brand, lsaledate,lpurdate, "
                    sql &= "oem, instkval,0 as stockperc, minlvlqty, maxlvlqty, location from product where part > '.' "
                    If optMissing.Checked = True Then
                        ' Unmatched products carry the supplier code with a leading asterisk. For
                        ' example, a supplier code of AB matches Prefsupp '*AB'.
                        sql = sql & "and Prefsupp = '*" & txtPrefSupp.Text.Replace("'", "''") & "' "
                        sql &= "and Autumn = false"
                        HeaderStr = "All Unmatched Products with Preferred Supplier *" & txtPrefSupp.Text
                    ElseIf optNLA.Checked = True Then
                        sql &= "and Autumn = true"
                        HeaderStr = "All Inactive Products NLA "
                    ElseIf optPrefSupp.Checked = True Then
                        sql = sql & "and Prefsupp = '" & txtPrefSupp.Text.Replace("'", "''") & "' "
                        HeaderStr = "All Products with Preferred Supplier " & txtPrefSupp.Text
                    ElseIf optCost.Checked = True Then
                        ' Keeps rows whose current cost fell more than 0.05 below the old cost.
                        ' For example, 9.90 against 10.00 gives -0.10 and is kept, while 9.97
                        ' gives -0.03 and is dropped.
                        sql = sql & "and (currcost - oldcurrcost<-.05) and (Prefsupp = '" & txtPrefSupp.Text.Replace("'", "''") & "') "
                        HeaderStr = "Automotive Brands Cost lower than Old Current Cost"
                    ElseIf optPrice.Checked = True Then
                        sql = sql & "and (Price6 > Price1) and (Prefsupp = '" & txtPrefSupp.Text.Replace("'", "''") & "') "
                        HeaderStr = "Automotive Brands Suggested RRP higher than Price A"
                    ElseIf optSlowMoving.Checked = True Then
                        '' Display products that have had no sales or Purchases in the time frame selected
                        Dim PrintDate As String = SlowDate.ToString("dd/MMM/yyyy")
                        ' A null sale or purchase date counts as slow, meaning never sold or
                        ' never purchased.
                        sql = sql & " and (LSaleDate <=#" & PrintDate & "# or LSaleDate is null) "
                        ' Both dates must be on or before the one-year cut-off, and only stock on
                        ' hand counts.
                        sql = sql & " and (LPurDate <=#" & PrintDate & "# or LPurDate is null) "
                        sql &= " and (instkqty > 0) "
                        If chkABCoreOnly.Checked = True Then sql = sql & " and (Prefsupp = '" & txtPrefSupp.Text.Replace("'", "''") & "') "
                        HeaderStr = "Slow Moving / Dead Stock"

                    ElseIf optCleanse.Checked = True Then
                        '' Display products that have had no sales or Purchases as of the date specified
                        sql = sql & " and (LSaleDate <#" & CleanseDate & "# or LSaleDate is null) "
                        ' Unlike slow moving, this uses a strict "before" comparison against the
                        ' date the user picked.
                        sql = sql & " and (LPurDate <#" & CleanseDate & "# or LPurDate is null) "
                        sql &= " and (instkqty > 0) "
                        If chkABCoreOnly.Checked = True Then sql = sql & " and (Prefsupp = '" & txtPrefSupp.Text.Replace("'", "''") & "') "
                        HeaderStr = "Stock Cleanse (Up to: " & CleanseDate & ")"
                    ElseIf optCoreLines.Checked = True Then
                        sql &= "and Core = True "
                        HeaderStr = "All Core Products "
                        If chkABCoreOnly.Checked = True Then
                            sql = sql & " and (Prefsupp = '" & txtPrefSupp.Text.Replace("'", "''") & "') "
                            HeaderStr = "Core Products (" & txtPrefSupp.Text & " Only) "
                        End If
                    End If

                    ' Common filters appended after whichever option applied. With no inner option
                    ' checked, only part > '.' and these filters restrict the rows.
                    If chkStocked.Checked = True Then sql = sql & " and (LSaleDate >#" & SlowDate.ToString("dd/MMM/yyyy") & "#) " : HeaderStr &= " - Sold in last 12 months"
                    If chkInStock.Checked = True Then sql = sql & " and (instkqty > 0) "
                    If chkNotInStock.Checked = True Then sql = sql & " and (instkqty <= 0) "
                    sql = sql & " order by part"
                End If

                ' Puts the heading into the info row so the layout can print it.
                infods.Tables(0).Rows(0)("heading") = HeaderStr
                ds = NetObj.GetPBSData(sql, "product", peachdb, "", 0, False, "", "", False, "")

                'CALCULATE Stock Values and percentage
                If optSlowMoving.Checked = True Or optCleanse.Checked = True Then
                    'GET THE TOTAL INSTOCK VALUE FOR PERCENTAGE CALCULATION
                    Dim TotalStk As New DataTable
                    ' Total stock value across every product, used as the denominator for each
                    ' row's percentage. Appending "" before Val turns a null sum into 0.
                    TotalStk = NetObj.GetPBSData("Select sum(instkqty*avecost) as Total from Product", "product", peachdb, "", 0, False, "", "", False, "").Tables(0)
                    Dim TotalInStockValue As Double = Val(TotalStk.Rows(0).Item(0) & "")


                    'INSERT STOCK VALUES AND PERCENTAGES INTO DATASET
                    For i = 0 To ds.Tables(0).Rows.Count - 1
                        ' Recomputes InStkVal as quantity times average cost, replacing the stored
                        ' value.
                        ds.Tables(0).Rows(i).Item("InStkVal") = Val(ds.Tables(0).Rows(i).Item("InStkQty") & "") * Val(ds.Tables(0).Rows(i).Item("AveCost") & "")
                        ' A percentage is computed only when both values are positive, which
                        ' avoids dividing by zero. For example, a row value of 250 against a total
                        ' of 10000 gives 2.5.
                        If TotalInStockValue > 0 And Val(ds.Tables(0).Rows(i).Item("InStkVal") & "") > 0 Then
                            ds.Tables(0).Rows(i).Item("StockPerc") = (Val(ds.Tables(0).Rows(i).Item("InStkVal") & "") * 100) / TotalInStockValue
                        Else
                            ds.Tables(0).Rows(i).Item("StockPerc") = 0
                        End If
                    Next

                End If
                'ADD EMPTY ROW IF REQIURED
                If optCoreAddRem.Checked Then
                    ' Scans the Range tags and stops as soon as both ADD and REM have been seen.
                    Dim tadd As Boolean = False
                    Dim tremove As Boolean = False
                    For i = 0 To ds.Tables(0).Rows.Count - 1
                        If Trim(ds.Tables(0).Rows(i).Item("Range") & "") = "ADD" Then tadd = True
                        If Trim(ds.Tables(0).Rows(i).Item("Range") & "") = "REM" Then tremove = True
                        If tadd = True And tremove = True Then Exit For
                    Next
                    ' A section with no rows gets a single "No Changes" row, so the layout still
                    ' shows both the ADD and REM sections. This is why this report never hits the
                    ' no-data message.
                    If Not tadd = True Then
                        Dim rinsert As DataRow = ds.Tables(0).NewRow
                        rinsert.Item("Descr") = "No Changes"
                        rinsert.Item("Range") = "ADD"
                        ds.Tables(0).Rows.Add(rinsert)
                    End If
                    If Not tremove = True Then
                        Dim rinsert As DataRow = ds.Tables(0).NewRow
                        rinsert.Item("Descr") = "No Changes"
                        rinsert.Item("Range") = "REM"
                        ds.Tables(0).Rows.Add(rinsert)
                    End If


                Else
                    ' Any other report with no rows shows a message and jumps to the cleanup,
                    ' skipping the viewer.
                    If ds.Tables(0).Rows.Count = 0 Then MsgBox("No data to show for selected filters...", vbInformation) : GoTo lbl_Exit
                End If

                'Pass result to reportviewer
                ViewRpt.ReportViewer1.LocalReport.DataSources.Clear()
                ' Data sources are cleared first so that repeated runs do not pile up. The names
                ' "product" and "info" must match the dataset names in the layout file.
                ViewRpt.ReportViewer1.LocalReport.ReportPath = ReportFile
                ViewRpt.ReportViewer1.ProcessingMode = ProcessingMode.Local
                ViewRpt.ReportViewer1.LocalReport.EnableHyperlinks = True
                ViewRpt.ReportViewer1.LocalReport.DataSources.Add(New ReportDataSource("product", ds.Tables(0)))
                ViewRpt.ReportViewer1.LocalReport.DataSources.Add(New ReportDataSource("info", infods.Tables(0)))
                ViewRpt.ReportViewer1.SetDisplayMode(DisplayMode.PrintLayout)
                ViewRpt.ReportViewer1.ZoomMode = ZoomMode.PageWidth
                ViewRpt.ReportViewer1.RefreshReport()
                ViewRpt.Show()
                ViewRpt.Focus()
            Else
                ' Shows the full expected path so the missing layout file can be located.
                MsgBox("Report Not Found: " & vbCrLf & vbCrLf & "'" & ReportFile & "'", MsgBoxStyle.Exclamation)
            End If

        Catch ex As Exception
            ' Query failures, a missing info row or viewer errors all end here and then fall
            ' through to the cleanup.
            MsgBox(ex.Message, MsgBoxStyle.Exclamation)
        End Try

' Reached on every path (shown report, no data, missing file or exception), so the status and wait
' cursor are always cleared.
lbl_Exit:
        txtReportStatus.Clear()
        Cursor = Nothing

    End Sub

    Private Sub btnImportGroups_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnImportGroups.Click
        If chkMatrix.Checked = True Then
            ' Answering No cancels the import. Any other answer continues.
            If MsgBox("Import Matrix is ticked; this will delete all Matrix lines under custoemr 'ABMATRIX' and import new codes.", MsgBoxStyle.YesNo) = MsgBoxResult.No Then Exit Sub
        End If
        ' The first argument is the opposite of the radGrpAndSubgroup selection, and the Matrix
        ' tick is passed through unchanged.
        If radGrpAndSubgroup.Checked = True Then
            AddGroupsANDSubgroups(False, chkMatrix.Checked)
        Else
            AddGroupsANDSubgroups(True, chkMatrix.Checked)
        End If
    End Sub

    Private Sub btnImportSuppliers_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnImportSuppliers.Click
        AddSuppliers()
    End Sub

    ''' <summary>
    ''' Inserts only suppliers whose trimmed code is not already in the local Supplier table.
    ''' Existing records are left unchanged.
    ''' </summary>
    Sub AddSuppliers()
        Cursor = Cursors.WaitCursor
        Dim SupplierTb As Microsoft.Office.Interop.Access.Dao.Recordset = Nothing
        Try

            ' Opens pbs.mdb into the form-level Pbsdb. Every path below closes both the recordset
            ' and the database.
            Pbsdb = DBEngine.OpenDatabase(Share.DbLocation & "\pbs.mdb", False, False, "")
            SupplierTb = Pbsdb.OpenRecordset("Supplier")
            ' Setting the index to SuppCode is what makes the Seek below look up by supplier code.
            SupplierTb.Index = "SuppCode"

            toolStatus.Text = "Importing Suppliers..."
            Application.DoEvents()

            Dim SupplierList As New DataSet
            SupplierList = pws.GetCDS("Select * from Supplier", "Supplier", WebRefFileLcn, db)
            ' With no table returned, the import stops early, and the status text stays at
            ' "Importing Suppliers...".
            If SupplierList.Tables.Count = 0 Then SupplierTb.Close() : Pbsdb.Close() : GoTo lbl_exit

            If SupplierList.Tables(0).Rows.Count > 0 Then

                ' The value runs from 0 to count minus 1, so the bar stops one step short of the
                ' maximum before being reset to 0.
                toolProgress.Maximum = SupplierList.Tables(0).Rows.Count
                Application.DoEvents()


                Dim currow As DataRow

                Dim i As Integer = 0

                For i = 0 To SupplierList.Tables(0).Rows.Count - 1
                    currow = SupplierList.Tables(0).Rows(i)

                    ' Increase progress bar.
                    toolProgress.Value = i
                    toolStatus.Text = "Importing Suppliers..." & i
                    Application.DoEvents()


                    'Check for existing record
                    SupplierTb.Seek("=", Trim(currow("SuppCode") & ""))

                    ' NoMatch after an exact Seek means the code is new. Only then is a record
                    ' added and given defaults.
                    If SupplierTb.NoMatch = True Then
                        AddNewRec(SupplierTb)
                        ' The code is written only when its trimmed text sorts after "." (an empty
                        ' code does not), and Mid cuts it to the column's defined size.
                        If Trim(currow("SuppCode") & "") > "." Then SupplierTb.Fields("SuppCode").Value = Mid(Trim(currow("SuppCode") & ""), 1, SupplierTb.Fields("SuppCode").Size)
                        ' Name is stored as "Name (ShortCode)", cut to the column size, and only
                        ' when the name itself is not blank.
                        Dim SFName As String = Trim(currow("Name") & "") & " (" & Trim(currow("ShortCode") & "") & ")"
                        If Trim(currow("Name") & "") > "." Then SupplierTb.Fields("Name").Value = Mid(SFName, 1, SupplierTb.Fields("Name").Size)

                        'OTHER FIELDS
                        SupplierTb.Fields("RptCode").Value = "AB"
                        SupplierTb.Fields("TaxInc").Value = True
                        SupplierTb.Fields("GSTEligible").Value = True
                        SupplierTb.Fields("MarkupYn").Value = True
                        SupplierTb.Fields("Active").Value = True
                        SupplierTb.Fields("Address1").Value = "[Enter Contact details]"
                        SupplierTb.Fields("LastModified").Value = Today.ToShortDateString
                        UpdateRec(SupplierTb)
                    End If

                Next

            Else
                ' Even with no rows, execution continues: the database is closed and the
                ' completion message is still written.
                WriteAction("No Suppliers available..!", True)
            End If

            toolProgress.Value = 0
            SupplierTb.Close()
            Pbsdb.Close()

            WriteAction("Completed, Please enter contact details for relevant suppliers and Assign PrefSupp Codes to Products.", False)

            toolStatus.Text = "Completed..."
            Application.DoEvents()

        Catch ex As Exception
            ' The inner Try keeps close failures from hiding the original error. SupplierTb is
            ' Nothing when opening failed before the recordset was assigned.
            Try
                If SupplierTb IsNot Nothing Then SupplierTb.Close()
                Pbsdb.Close()
            Catch
            End Try
            WriteAction("Supplier Import: " & ex.Message, True)
            toolStatus.Text = ">>>>Finished with Errors..."
            Application.DoEvents()
        End Try

' Early exit and normal completion both end here to restore the cursor.
lbl_exit:

        Cursor = Cursors.Default
    End Sub
#End Region

End Class
