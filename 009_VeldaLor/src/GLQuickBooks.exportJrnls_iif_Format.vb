' Writes journal and supplier export files from the form's controls. Two functions turn a journal
' DataTable into a tab-separated IIF file or a comma-separated file in the folder named in
' txtExportFolder, and ExportSuppliers writes Suppliers.txt from the query built by
' buildSupplierSQL. Both journal writers sort the table's default view by ID then Reference and
' treat each run of rows sharing both as one journal. After a run's last row they may add a
' rounding line posted to GLName_Round, and they add the run's imbalance to the running total
' shown in txtRounding. Option Compare Text makes the = and <> string tests in this file,
' including the run-boundary checks, ignore case.
Option Compare Text

Imports System.IO

Partial Public Class GLQuickBooks
    Inherits System.Windows.Forms.UserControl

    'SUBROUTINE FOR EXPORTING JOURNAL: ALTERNATIVE FORMAT
    Function exportJrnls_iif_Format(ByVal dtr As DataTable) As String
        ' The file is opened before the Try, so a bad folder path or a locked file raises to the
        ' caller instead of returning the "!" message. FileMode.Create overwrites any earlier
        ' Jrnls.iif.
        Dim fsJrnls As New FileStream(Trim(txtExportFolder.Text) & "/Jrnls.iif", FileMode.Create, FileAccess.ReadWrite, FileShare.ReadWrite)
        Dim srw As New StreamWriter(fsJrnls)

        Try
            'FIRST LINE OF HEADERS
            Dim strData As String = ""
            'STRING TO STORE DATA FOR INDIVIDUAL COLUMN ENTRIES
            strData = "!TRNS" & vbTab
            strData = strData & "TRNSID" & vbTab
            strData = strData & "TRNSTYPE" & vbTab
            strData = strData & "DATE" & vbTab
            strData = strData & "ACCNT" & vbTab
            strData = strData & "CLASS" & vbTab
            strData = strData & "AMOUNT" & vbTab
            strData = strData & "DOCNUM" & vbTab
            strData = strData & "MEMO" & vbTab

            ' The NAME column is added to all three header lines and to every data and ENDTRNS
            ' line under the same checkbox, so all rows keep the same field count.
            If chkIncludeName.Checked = True Then
                strData = strData & "NAME" & vbTab
            End If

            srw.WriteLine(strData)

            'SECOND LINE OF HEADERS
            strData = "!SPL" & vbTab
            strData = strData & "SPLID" & vbTab
            strData = strData & "TRNSTYPE" & vbTab
            strData = strData & "DATE" & vbTab
            strData = strData & "ACCNT" & vbTab
            strData = strData & "CLASS" & vbTab
            strData = strData & "AMOUNT" & vbTab
            strData = strData & "DOCNUM" & vbTab
            strData = strData & "MEMO" & vbTab

            If chkIncludeName.Checked = True Then
                strData = strData & "NAME" & vbTab
            End If

            srw.WriteLine(strData)

            'ENDTRNS ROW
            strData = "!ENDTRNS" & vbTab
            strData = strData & "" & vbTab
            strData = strData & "" & vbTab
            strData = strData & "" & vbTab
            strData = strData & "" & vbTab
            strData = strData & "" & vbTab
            strData = strData & "" & vbTab
            strData = strData & "" & vbTab
            strData = strData & "" & vbTab
            If chkIncludeName.Checked = True Then
                strData = strData & "" & vbTab
            End If
            srw.WriteLine(strData)

            ' Sorting by ID then Reference puts every line of one journal next to each other. The
            ' run detection below depends on this: rows of one ID and Reference that were apart
            ' would come out as separate transactions.
            dtr.DefaultView.Sort = "ID, Reference ASC"
            ' TRNS marks the first line of a journal and SPL every later line. It is set back to
            ' TRNS after each ENDTRNS.
            Dim JrnlCounter As String = "TRNS"
            ' Per-journal sums of Credit and Debit, cleared when a run ends.
            Dim TotalCredit As Double
            Dim TotalDeposits As Double
            For i As Integer = 0 To dtr.DefaultView.Count - 1
                lblStatus.Text = "Writing Jrnls.iif File - (Line: " & i & ")"
                Application.DoEvents()
                Dim dr As DataRowView = dtr.DefaultView(i)
                strData = JrnlCounter & vbTab
                strData = strData & "" & vbTab
                strData = strData & "GENERAL JOURNAL" & vbTab
                strData = strData & Format(dr.Item("DueDate"), "MM/dd/yyyy") & vbTab
                strData = strData & dr.Item("GLName") & vbTab
                strData = strData & "" & vbTab
                ' The Amount column, not Debit or Credit, fills AMOUNT. "####.#0" keeps two
                ' decimals with no leading zero, so 1234.5 becomes 1234.50 and 0.5 becomes .50. A
                ' null Amount becomes "" through & "", and Val turns that into 0.
                strData = strData & Format(Val(dr.Item("Amount") & ""), "####.#0") & vbTab
                ' ID goes into DOCNUM and Reference into MEMO; TRNSID and CLASS stay blank.
                strData = strData & dr.Item("ID") & vbTab
                strData = strData & dr.Item("Reference") & vbTab

                If chkIncludeName.Checked = True Then
                    strData = strData & dr.Item("Name") & vbTab
                End If
                srw.WriteLine(strData)

                'CHANGE 2 - ROUNDING OF A TRANSACTION IF TRANS IS NOT ADD TO
                Dim strSplit() As String
                ' Each value is rounded to two decimals by Format before it is summed, so three
                ' debits of 33.333 add to 99.99, not 99.999.
                TotalCredit = TotalCredit + (Format(Val(dr.Item("Credit") & ""), "0.#0"))
                TotalDeposits = TotalDeposits + (Format(Val(dr.Item("Debit") & ""), "0.#0"))

                Dim EndSplit As Boolean = False
                ' A run ends at the last row, or where the next row's trimmed ID or Reference
                ' differs, with case ignored.
                If i = dtr.DefaultView.Count - 1 Then
                    EndSplit = True
                ElseIf Trim(dtr.DefaultView.Item(i + 1).Item("ID")) & "" <> Trim(dtr.DefaultView.Item(i).Item("ID") & "") Then
                    EndSplit = True
                ElseIf Trim(dtr.DefaultView.Item(i + 1).Item("Reference")) & "" <> Trim(dtr.DefaultView.Item(i).Item("Reference") & "") Then
                    EndSplit = True
                End If

                If EndSplit = False Then
                    JrnlCounter = "SPL"
                Else
                    'FOR ROUNDING JOURNAL/TRANS - WRITE AN EXTRA LINE HERE
                    strSplit = strData.Split(vbTab)

                    ' The credit total is negated and then subtracted, which adds it to the debit
                    ' total. Debits of 100.00 and credits of -99.99 give 0.01. Rounding to two
                    ' decimals also removes floating-point residue from the sums.
                    Dim TotalDifference As Double = Format(Val(TotalDeposits) - (Val(TotalCredit) * -1), "0.#0")
                    ' The difference is added to whatever txtRounding already holds. Nothing here
                    ' clears it, so it totals every journal written since the box was last set.
                    txtRounding.Text = Format(Val(txtRounding.Text & "") + TotalDifference, "0.#0")

                    TotalDeposits = 0
                    TotalCredit = 0
                    If TotalDifference <> 0 Then
                        ' The rounding line carries the difference with its sign flipped, so 0.01
                        ' is posted as -0.01.
                        TotalDifference = Format(Val(TotalDifference), "0.#0") * -1
                        ' The rounding line copies the run's last line, keeping TRNSTYPE, DATE,
                        ' DOCNUM and NAME. Index 0 becomes SPL, 4 (ACCNT) the rounding account, 6
                        ' (AMOUNT) the negated difference, and 8 (MEMO) gets a suffix.
                        strSplit(0) = "SPL"
                        strSplit(4) = GLName_Round
                        strSplit(6) = Format(Val(TotalDifference), "0.#0")
                        strSplit(8) = strSplit(8) & ": ## Rounding Jrnl"

                        strData = ""
                        ' Every element, including the empty one after the original trailing tab,
                        ' is rejoined with a tab after it.
                        For Each strEntry As String In strSplit
                            strData = strData & strEntry & vbTab
                        Next
                        srw.WriteLine(strData)
                    End If

                    ' ENDTRNS comes after any rounding line, so that line stays inside the same
                    ' transaction.
                    strData = "ENDTRNS" & vbTab
                    strData = strData & "" & vbTab
                    strData = strData & "" & vbTab
                    strData = strData & "" & vbTab
                    strData = strData & "" & vbTab
                    strData = strData & "" & vbTab
                    strData = strData & "" & vbTab
                    strData = strData & "" & vbTab
                    strData = strData & "" & vbTab
                    If chkIncludeName.Checked = True Then
                        strData = strData & "" & vbTab
                    End If

                    srw.WriteLine(strData)

                    JrnlCounter = "TRNS"

                End If
            Next i

            ' Errors raised while writing are returned as text starting with "!" rather than
            ' thrown. The Finally block closes the writer and the stream on both paths.
            Return "Success"
        Catch ex As Exception
            Return "!" & ex.Message
        Finally
            srw.Close()
            fsJrnls.Close()
        End Try

    End Function
    'SUBROUTINE FOR EXPORTING JOURNAL: ALTERNATIVE FORMAT
    Function exportJrnls_csv_Format(ByVal dtr As DataTable) As String
        ' File handling matches the IIF export: the file is opened outside the Try and overwritten
        ' on each run.
        Dim fsJrnls As New FileStream(Trim(txtExportFolder.Text) & "/Jrnls.csv", FileMode.Create, FileAccess.ReadWrite, FileShare.ReadWrite)
        Dim srw As New StreamWriter(fsJrnls)

        Try
            'FIRST LINE OF HEADERS
            Dim strData As String = ""
            'STRING TO STORE DATA FOR INDIVIDUAL COLUMN ENTRIES
            Dim strSpacer As String = ","
            ' Each header and data field is followed by a comma, so every line ends with one.
            ' These eleven headers line up with the eleven fields written per row.
            strData = "*JournalNo" & strSpacer
            strData = strData & "*JournalDate" & strSpacer
            strData = strData & "*Currency" & strSpacer
            strData = strData & "Memo" & strSpacer
            strData = strData & "AccountName" & strSpacer
            strData = strData & "Debits" & strSpacer
            strData = strData & "Credits" & strSpacer
            strData = strData & "Description" & strSpacer
            strData = strData & "Name" & strSpacer
            strData = strData & "Location" & strSpacer
            strData = strData & "Class" & strSpacer

            srw.WriteLine(strData)

            'CHANGE 1 - ADD IN A LIST OF JRNL'S TO BE TREATED AS ADD TO
            Dim lstAddTo As New List(Of String)
            ' The Add To list comes from txtAddToReplace split on semicolons. Entries are not
            ' trimmed, and List.Contains compares exactly, so case and any spaces around the
            ' semicolons must match the AddTo values.
            If txtAddToReplace.Text > "" Then
                lstAddTo.AddRange(txtAddToReplace.Text.Split(";"))
            End If

            dtr.DefaultView.Sort = "ID, Reference ASC"
            Dim TotalCredit As Double
            Dim TotalDeposits As Double
            For i As Integer = 0 To dtr.DefaultView.Count - 1
                lblStatus.Text = "Writing Jrnls.csv File - (Line: " & i & ")"
                Application.DoEvents()
                Dim dr As DataRowView = dtr.DefaultView(i)

                'CHANGE 3 - IF CODE IS AN ADD TO CODE T&E OVERWRITE THE NAME WITH THE NAME FROM ADD TO
                If lstAddTo.Count > 0 Then
                    Dim drGLCodes As DataRow = Nothing
                    Dim drSavedCodes As DataRow = Nothing

                    Dim blnAddTo As Boolean = False

                    'FIND SAVED CODE
                    For j As Integer = 0 To dsGLCodes.Tables(0).Rows.Count - 1
                        drGLCodes = dsGLCodes.Tables(0).Rows(j)

                        'CHECK IF ROW IS ADD TO
                        If dr.Item("GLCode") & "" = Trim(drGLCodes.Item("GLCode") & "") Then
                            If lstAddTo.Contains(Trim(drGLCodes.Item("AddTo") & "")) Then
                                blnAddTo = True
                                Exit For
                            End If
                        End If
                    Next

                    ' blnAddTo guards the second scan because drGLCodes is left on the table's
                    ' last row when nothing matched.
                    If blnAddTo = True And IsNothing(drGLCodes) = False Then
                        'FIND CODE
                        For j As Integer = 0 To dsGLCodes.Tables(0).Rows.Count - 1
                            drSavedCodes = dsGLCodes.Tables(0).Rows(j)

                            If Trim(drGLCodes.Item("AddTo") & "") = Trim(drSavedCodes.Item("GLCode") & "") Then
                                ' This writes into the source DataTable, so the replaced Name
                                ' remains in dtr after the export. It is the value written to
                                ' AccountName below.
                                dr.Item("Name") = Trim(drSavedCodes.Item("Name") & "")
                                Exit For
                            End If
                        Next
                    End If
                End If

                'CHANGE 2 - ZERO VALUES
                Dim strDebit As String = Format(Val(dr.Item("Debit") & ""), "0.#0")
                ' Zero or missing amounts become empty cells, so a line shows only the side that
                ' has a value. For example, Debit 12.5 with a null Credit gives "12.50" and "".
                Dim strCredit As String = Format(Val(dr.Item("Credit") & ""), "0.#0")
                If Val(strDebit) = 0 Then strDebit = ""
                If Val(strCredit) = 0 Then strCredit = ""

                strData = dr.Item("ID") & strSpacer
                ' Dates are day-month-year here, unlike the month-day-year of the IIF file. The
                ' currency is always AUD.
                strData = strData & Format(dr.Item("DueDate"), "dd/MM/yyyy") & strSpacer
                strData = strData & "AUD" & strSpacer

                ' chkMemoToDecr moves Reference from the Memo column to the Description column and
                ' leaves the other empty. Commas in Reference and Name become hyphens so they
                ' don't shift later fields.
                If chkMemoToDecr.Checked = False Then
                    strData = strData & CStr(Trim(dr.Item("Reference") & "")).Replace(strSpacer, "-") & strSpacer
                Else
                    strData = strData & "" & strSpacer
                End If

                ' The row's Name, possibly replaced by the Add To lookup above, fills AccountName.
                strData = strData & CStr(Trim(dr.Item("Name") & "")).Replace(strSpacer, "-") & strSpacer

                strData = strData & strDebit & strSpacer
                strData = strData & strCredit & strSpacer
                If chkMemoToDecr.Checked = True Then
                    strData = strData & CStr(Trim(dr.Item("Reference") & "")).Replace(strSpacer, "-") & strSpacer
                Else
                    strData = strData & "" & strSpacer
                End If
                ' The Name column gets the NameColumn field on every row, not the row's own Name.
                strData = strData & NameColumn & strSpacer
                strData = strData & "" & strSpacer
                strData = strData & "" & strSpacer
                srw.WriteLine(strData)


                'CHANGE 2 - IF DEFFERED AMOUNT IS NOT 0 - PUT IT THROUGH THE ROUNDING ACCOUNT HERE
                Dim strSplit() As String
                ' Totals use the Debit and Credit values rounded per row, not the blanked strings;
                ' an empty cell counts as 0.
                TotalCredit = TotalCredit + (Format(Val(dr.Item("Credit") & ""), "0.#0"))
                TotalDeposits = TotalDeposits + (Format(Val(dr.Item("Debit") & ""), "0.#0"))

                Dim EndSplit As Boolean = False
                ' Same run rule as the IIF export: last row, or a change in trimmed ID or
                ' Reference.
                If i = dtr.DefaultView.Count - 1 Then
                    EndSplit = True
                ElseIf Trim(dtr.DefaultView.Item(i + 1).Item("ID")) & "" <> Trim(dtr.DefaultView.Item(i).Item("ID") & "") Then
                    EndSplit = True
                ElseIf Trim(dtr.DefaultView.Item(i + 1).Item("Reference")) & "" <> Trim(dtr.DefaultView.Item(i).Item("Reference") & "") Then
                    EndSplit = True
                End If

                If EndSplit = True Then
                    'FOR ROUNDING JOURNAL/TRANS - WRITE AN EXTRA LINE HERE
                    strSplit = strData.Split(strSpacer)

                    ' Here credits are subtracted from debits. E.g. debits 100.00 and credits
                    ' 99.99 give 0.01, and the rounding line credits 0.01. Debits 99.98 and
                    ' credits 100.00 give -0.02, and the rounding line debits 0.02.
                    Dim TotalDifference As Double = Format(Val(TotalDeposits) - Val(TotalCredit), "0.#0")
                    ' As in the IIF export, the difference is added to the running total in
                    ' txtRounding, which is never cleared here.
                    txtRounding.Text = Format(Val(txtRounding.Text & "") + TotalDifference, "0.#0")

                    TotalDeposits = 0
                    TotalCredit = 0
                    If TotalDifference <> 0 Then
                        strData = ""

                        ' Indexes follow the header: 3 Memo gets the journal number plus a suffix,
                        ' 4 AccountName the rounding account, and 5 Debits or 6 Credits the
                        ' amount. Date, currency, Description and the Name column are kept from
                        ' the run's last line.
                        strSplit(3) = strSplit(0) & ": ## Rounding Jrnl"
                        strSplit(4) = GLName_Round
                        If TotalDifference < 0 Then
                            strSplit(5) = Format(Val(TotalDifference) * -1, "0.#0")
                            strSplit(6) = ""
                        ElseIf TotalDifference > 0 Then
                            strSplit(5) = ""
                            strSplit(6) = Format(Val(TotalDifference), "0.#0")
                        End If
                        ' The trailing empty element from the final comma is rejoined too, so
                        ' every field is again followed by a comma.
                        For Each strEntry As String In strSplit
                            strData = strData & strEntry & strSpacer
                        Next
                        srw.WriteLine(strData)

                    End If

                End If

            Next i


            ' Write errors are returned as "!" plus the message, and the Finally block closes both
            ' streams.
            Return "Success"
        Catch ex As Exception
            Return "!" & ex.Message
        Finally
            srw.Close()
            fsJrnls.Close()
        End Try

    End Function

    ''' <summary>
    ''' Runs the supplier query, turns the GST flag into a tax code and writes every column and row
    ''' tab-separated to Suppliers.txt. The outcome is reported through lblStatus and the
    ''' PictureBox2 icon, not a return value, and exceptions are shown in a message box.
    ''' </summary>
    Sub ExportSuppliers()
        Try
            Me.Cursor = Cursors.WaitCursor

            'GET THE PATH FOR THE DATABASE
            Dim spath As String = Trim(txtPeachDB.Text) & "\pbs.mdb"

            lblStatus.Text = "Reading Supplier Table..."
            Application.DoEvents()

            'GET DATASET ROW AND COLUMNS
            Dim dsData As New DataSet
            Dim strSQL As String = ""

            strSQL = buildSupplierSQL()

            dsData = NetObj.GetPBSDataDS(strSQL, DBLcn, "pbs.mdb", 0, True, ServerIP, "", False, "")

            ' No tables is reported as a database error; a first table with no rows is reported as
            ' nothing to export.
            If dsData.Tables.Count > 0 Then
                If dsData.Tables(0).Rows.Count > 0 Then

                    For i As Integer = 0 To dsData.Tables(0).Rows.Count - 1
                        Dim dr As DataRow = dsData.Tables(0).Rows(i)
                        lblStatus.Text = "Preparing for QuickBooks Format - (Line: " & i & ")"
                        Application.DoEvents()

                        ' True maps to tax code GST and anything else to FRE. The code goes into
                        ' the empty 100_TaxCode column that the query supplies.
                        If dr.Item("GSTEligible") = True Then
                            dr.Item("100_TaxCode") = "GST"
                        Else
                            dr.Item("100_TaxCode") = "FRE"
                        End If
                    Next

                    ' The header and the records are both built from the table's columns, so
                    ' removing the helper column keeps it out of the file.
                    dsData.Tables(0).Columns.Remove("GSTEligible")

                    lblStatus.Text = "Writing Supplier Export File... "
                    Application.DoEvents()

                    'OPEN FILE STREAM TO WRITE OUT SUPPLIER EXPORT FILE
                    Dim pString As String = Trim(txtExportFolder.Text) & "/Suppliers.txt"
                    Dim fsExport As New FileStream(pString, FileMode.Create, FileAccess.ReadWrite, FileShare.ReadWrite)
                    Dim srw As New StreamWriter(fsExport)

                    Dim strData As String = ""

                    For i As Integer = 0 To dsData.Tables(0).Columns.Count - 1
                        ' The header is the alias names from buildSupplierSQL in query order, each
                        ' followed by a tab.
                        strData = strData & dsData.Tables(0).Columns(i).ColumnName & vbTab
                    Next

                    'WRITE THE HEADER OUT
                    srw.WriteLine(strData)

                    'WRITE COLUMN DETAILS OUT TO RECORD ONTO FILE 
                    For i As Integer = 0 To dsData.Tables(0).Rows.Count - 1
                        Dim dr As DataRow = dsData.Tables(0).Rows(i)

                        strData = ""

                        lblStatus.Text = "Writing Supplier.txt File - (Line: " & i & ")"
                        Application.DoEvents()

                        For j As Integer = 0 To dsData.Tables(0).Columns.Count - 1
                            ' Values are trimmed, and null becomes empty through & "". Trim
                            ' removes spaces but not the trailing tab, and the vbNewLine added
                            ' before WriteLine leaves an empty line after each record.
                            strData = strData & Trim(dsData.Tables(0).Rows(i).Item(j) & "") & vbTab
                        Next
                        'WRITE STRING AND GO BACK FOR NEXT LINE'
                        srw.WriteLine(Trim(strData) & vbNewLine)
                        strData = ""
                    Next

                    'FINISHED CLOSE STREAM WRITER
                    srw.Close()

                    lblStatus.Text = ">>> Supplier Export Completed"
                    PictureBox2.Image = My.Resources.check3_24

                Else
                    lblStatus.Text = "### No data required for export..."
                    PictureBox2.Image = My.Resources.information_24
                End If
            Else
                lblStatus.Text = "### Error accessing database..."
                PictureBox2.Image = My.Resources.delete2_24

            End If

        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, Nothing)
            PictureBox2.Image = My.Resources.delete2_24
        End Try

        ' These lines run after success and failure alike, restoring the cursor and showing
        ' whichever icon was set.
        PictureBox2.Visible = True
        Me.Cursor = Cursors.Default
        Application.DoEvents()


    End Sub
    ''' <summary>
    ''' Builds one SELECT on the supplier table that renames source columns to numbered field names
    ''' and fills unused fields with empty strings. The order of the result's columns is therefore
    ''' the field order of Suppliers.txt.
    ''' </summary>
    Function buildSupplierSQL() As String
        Dim strSQL As String = ""

        strSQL = "Select "
        strSQL = strSQL & " Name as 1_CoLastName,"
        strSQL = strSQL & " '' as 2_FirstName,"
        strSQL = strSQL & " SuppCode as 3_CardID,"
        strSQL = strSQL & " '' as 4_CardStatus,"
        strSQL = strSQL & " Address1 as 5_Addr1Line1,"
        strSQL = strSQL & " Address2 as 6_Line2,"
        strSQL = strSQL & " Address3 as 7_Line3,"
        strSQL = strSQL & " '' as 8_Line4,"
        strSQL = strSQL & " '' as 9_City,"
        strSQL = strSQL & " '' as 10_State,"
        strSQL = strSQL & " Pcode as 11_Postcode,"
        strSQL = strSQL & " '' as 12_Country,"
        strSQL = strSQL & " Phone as 13_Phone1,"
        strSQL = strSQL & " Mobile as 14_Phone2,"
        strSQL = strSQL & " '' as 15_Phone3,"
        strSQL = strSQL & " Fax as 16_Fax,"
        strSQL = strSQL & " AccountsEmail as 17_Email,"
        strSQL = strSQL & " '' as 18_WWW,"
        strSQL = strSQL & " Contact1 as 19_ContactName,"
        strSQL = strSQL & " '' as 20_Salutation,"
        strSQL = strSQL & " Delad1 as 21_Addr2Line1,"
        strSQL = strSQL & " Delad2 as 22_Line2,"
        strSQL = strSQL & " Delad3 as 23_Line3,"
        strSQL = strSQL & " DelPcode as 24_Line4,"
        strSQL = strSQL & " '' as 25_City,"
        strSQL = strSQL & " '' as 26_State,"
        strSQL = strSQL & " '' as 27_Postcode,"
        strSQL = strSQL & " '' as 28_Country,"
        strSQL = strSQL & " '' as 29_Phone1,"
        strSQL = strSQL & " '' as 30_Phone2,"
        strSQL = strSQL & " '' as 31_Phone3,"
        strSQL = strSQL & " '' as 32_Fax,"
        strSQL = strSQL & " salesemail as 33_Email,"
        strSQL = strSQL & " '' as 34_WWW,"
        strSQL = strSQL & " '' as 35_ContactName,"
        strSQL = strSQL & " '' as 36_Salutation,"
        strSQL = strSQL & " '' as 37_Addr3Line1,"
        strSQL = strSQL & " '' as 38_Line2,"
        strSQL = strSQL & " '' as 39_Line3,"
        strSQL = strSQL & " '' as 40_Line4,"
        strSQL = strSQL & " '' as 41_City,"
        strSQL = strSQL & " '' as 42_State,"
        strSQL = strSQL & " '' as 43_Postcode,"
        strSQL = strSQL & " '' as 44_Country,"
        strSQL = strSQL & " '' as 45_Phone1,"
        strSQL = strSQL & " '' as 46_Phone2,"
        strSQL = strSQL & " '' as 47_Phone3,"
        strSQL = strSQL & " '' as 48_Fax,"
        strSQL = strSQL & " '' as 49_Email,"
        strSQL = strSQL & " '' as 50_WWW,"
        strSQL = strSQL & " '' as 51_ContactName,"
        strSQL = strSQL & " '' as 52_Salutation,"
        strSQL = strSQL & " '' as 53_Addr4Line1,"
        strSQL = strSQL & " '' as 54_Line2,"
        strSQL = strSQL & " '' as 55_Line3,"
        strSQL = strSQL & " '' as 56_Line4,"
        strSQL = strSQL & " '' as 57_City,"
        strSQL = strSQL & " '' as 58_State,"
        strSQL = strSQL & " '' as 59_Postcode,"
        strSQL = strSQL & " '' as 60_Country,"
        strSQL = strSQL & " '' as 61_Phone1,"
        strSQL = strSQL & " '' as 62_Phone2,"
        strSQL = strSQL & " '' as 63_Phone3,"
        strSQL = strSQL & " '' as 64_Fax,"
        strSQL = strSQL & " '' as 65_Email,"
        strSQL = strSQL & " '' as 66_WWW,"
        strSQL = strSQL & " '' as 67_ContactName,"
        strSQL = strSQL & " '' as 68_Salutation,"
        strSQL = strSQL & " '' as 69_Addr5Line1,"
        strSQL = strSQL & " '' as 70_Line2,"
        strSQL = strSQL & " '' as 71_Line3,"
        strSQL = strSQL & " '' as 72_Line4,"
        strSQL = strSQL & " '' as 73_City,"
        strSQL = strSQL & " '' as 74_State,"
        strSQL = strSQL & " '' as 75_Postcode,"
        strSQL = strSQL & " '' as 76_Country,"
        strSQL = strSQL & " '' as 77_Phone1,"
        strSQL = strSQL & " '' as 78_Phone2,"
        strSQL = strSQL & " '' as 79_Phone3,"
        strSQL = strSQL & " '' as 80_Fax,"
        strSQL = strSQL & " '' as 81_Email,"
        strSQL = strSQL & " '' as 82_WWW,"
        strSQL = strSQL & " '' as 83_ContactName,"
        strSQL = strSQL & " '' as 84_Salutation,"
        strSQL = strSQL & " '' as 85_Picture,"
        strSQL = strSQL & " '' as 86_Notes,"
        strSQL = strSQL & " '' as 87_Identifiers,"
        strSQL = strSQL & " '' as 88_CustomList1,"
        strSQL = strSQL & " '' as 89_CustomList2,"
        strSQL = strSQL & " '' as 90_CustomList3,"
        strSQL = strSQL & " '' as 91_CustomField1,"
        strSQL = strSQL & " '' as 92_CustomField2,"
        strSQL = strSQL & " '' as 93_CustomField3,"
        ' The numbering jumps from 93 to 96; no columns are produced for 94 and 95.
        strSQL = strSQL & " Terms as 96_TermsPaymentisDue,"
        strSQL = strSQL & " Days as 97_DiscountDays,"
        strSQL = strSQL & " '' as 98_BalanceDueDays,"
        strSQL = strSQL & " Discount as 99_Discount,"
        ' GSTEligible keeps its own name because ExportSuppliers reads it to fill 100_TaxCode and
        ' then removes it.
        strSQL = strSQL & " GSTEligible,"
        strSQL = strSQL & " '' as 100_TaxCode,"
        strSQL = strSQL & " '' as 101_CreditLimit,"
        strSQL = strSQL & " '' as 102_TaxIDNo,"
        strSQL = strSQL & " '' as 103_PaymentMethod,"
        strSQL = strSQL & " '' as 104_PaymentNotes,"
        strSQL = strSQL & " '' as 105_NameonCard,"
        strSQL = strSQL & " '' as 106_CardNumber,"
        strSQL = strSQL & " '' as 107_ExpiryDate,"
        strSQL = strSQL & " BsbNo as 108_BSB,"
        strSQL = strSQL & " Acctno as 109_AccountNumber,"
        ' Name is selected twice, as the card's name in 1_CoLastName and as the bank account name
        ' here.
        strSQL = strSQL & " Name as 110_AccountName,"
        strSQL = strSQL & " '' as 111_StatementText,"
        strSQL = strSQL & " '' as 112_SendRemittance,"
        strSQL = strSQL & " '' as 113_RemittanceMethod,"
        strSQL = strSQL & " '' as 114_RemittanceAddress,"
        strSQL = strSQL & " ABN as 115_ABN,"
        strSQL = strSQL & " '' as 116_ABNBranch,"
        strSQL = strSQL & " '' as 117_VolumeDiscount,"
        strSQL = strSQL & " '' as 118_SalesPurchaseLayout,"
        strSQL = strSQL & " '' as 119_Account,"
        strSQL = strSQL & " '' as 120_Comment,"
        strSQL = strSQL & " '' as 121_ShippingMethod,"
        strSQL = strSQL & " '' as 122_PrintedForm,"
        strSQL = strSQL & " '' as 123_FreightTaxCode,"
        strSQL = strSQL & " '' as 124_UseSuppliersTaxCode,"
        strSQL = strSQL & " '' as 125_PaymentMemo,"
        strSQL = strSQL & " '' as 126_InvoicePurchaseOrderDelivery,"
        strSQL = strSQL & " '' as 127_Invoice,"
        strSQL = strSQL & " '' as 128_PurchandRecordID"
        ' Only suppliers with a non-empty code and NOGL false are exported, ordered by name then
        ' code. A null SuppCode also fails the > '' test.
        strSQL = strSQL & " from supplier where suppcode > '' and NOGL = false order by Name, suppcode"

        Return strSQL
    End Function

End Class
