' Exports GI purchase rows from Pbstrans to a tab-separated ItemPur.txt in the export folder, then
' marks those rows as exported in the database. ExportGITrans reads the business address once,
' then selects rows by due date, status and exported flag, and checks GL codes through
' lookupGLCode. It then adds the import-file columns and fills them row by row. The filled set is
' split in two: g keeps only the file columns for writing, and copy keeps UID onward for the flag
' update. That update runs only after the file is closed. Option Compare Text makes the string
' comparisons below, such as "GIM", "!" and the column-name checks, case-insensitive.
Option Compare Text

Imports FentaZa
Imports RalreNor
Imports System.IO

Partial Public Class GLMYOB
    Inherits System.Windows.Forms.UserControl


#Region "GI Trans"
    ' ##################################################################################################################################
    '  GI Trans (Purchases) Export
    '
    Sub ExportGITrans()
        Dim g As DataSet
        Dim PBSSet As DataSet

        Dim sql As String
        Dim strCriteria As String
        Dim strDateFrom As String
        Dim strDateTo As String

        Dim filePath As String
        Dim fileName As String

        Dim dt, dt1 As DataRow
        Dim inx As Integer
        Dim rowInx As Integer
        Dim linStr As String

        Dim updateRecord As Boolean
        Dim updateStr As String
        Dim checkStr As String

        Dim I As Integer
        Dim iX As Integer

        Dim acct As String
        Dim custPONo As String

        Dim frtInclGst As Double

        Try
            Cursor = Cursors.WaitCursor

            filePath = "pbs.mdb"
            fileName = "pbs.mdb"
            ' splitDB changes the file only for the transactions query and the flag update; the
            ' address query below always reads pbs.mdb.
            If splitDB Then fileName = "pbo.mdb"

            lblStatus.Text = "Reading Pbstrans Table..."
            Application.DoEvents()

            g = New DataSet
            PBSSet = New DataSet

            'Get GI Trans
            strCriteria = ""
            strDateFrom = ""
            strDateTo = ""

            strDateFrom = dateFrom.Value.Date.ToString("dd/MMM/yyyy")
            strDateTo = dateTo.Value.Date.ToString("dd/MMM/yyyy")

            sql = ""
            ' Only the first row of this result is used, as the address copied onto every exported
            ' line.
            sql = "Select Name, Address1, Address2, Address3  from info, businfo"

            PBSSet = NetObj.GetPBSDataDS(sql, DBLcn, "pbs.mdb", 0, True, ServerIP, "", False, "")

            ' No table back means the query failed; EndSub then restores the cursor and leaves the
            ' status image as it was.
            If PBSSet.Tables.Count = 0 Then
                MsgBox("Cannot access database...")
                GoTo EndSub
            End If

            'Build Pbstrans Select string
            'using entity has only 1 record, so dont need to check entity selected
            sql = ""
            ' UID is aliased to pbsUID so the UID column added later can be filled from it without
            ' a name clash.
            sql = "Select UID as pbsUID, Name, OrderNo, InvNo, Courier, Glcode, Subtotal, Reference, DueDate, "
            sql += "GST, Freight, GST, Paid, BillTo, SuppCode, EnteredFrom from Pbstrans "
            '
            ' ############# Dont need to check the entity since there is only one
            '
            sql += "where (GLStatus = 'pbs' or GLStatus = 'glc') and (Suspended = false) and "
            ' Both date ends are inclusive, and the # literals take the dd/MMM/yyyy text built
            ' above; 'GI*' uses * as the LIKE wildcard.
            sql += " (duedate >=#" & strDateFrom & "# and duedate <=#" & strDateTo & "#) "
            sql += " and id like 'GI*' "

            ' Ticking chkNoFlag re-exports rows that are already flagged as exported.
            If chkNoFlag.Checked = False Then
                sql += "and (exported = false) "
            End If

            sql += "Order by ID"

            '-----------------------------------------------------------------------------------------
            If LCase(txtAdminPass.Text & "") = "sql" Then
                MsgBox(sql, , "Export GI Trans")
            End If
            '-----------------------------------------------------------------------------------------

            g = NetObj.GetPBSDataDS(sql, DBLcn, fileName, 0, True, ServerIP, "", False, "")

            If g.Tables.Count > 0 Then

                If g.Tables(0).Rows.Count > 0 Then

                    ' Freight, subtotal and GST are rewritten in place with the #####.#0 pattern,
                    ' so every later Val call reads these formatted values.
                    For rowInx = 0 To g.Tables(0).Rows.Count - 1
                        dt = g.Tables(0).Rows(rowInx)
                        dt("freight") = Format(Val(dt("freight") & ""), "#####.#0")
                        dt("subtotal") = Format(Val(dt("subtotal") & ""), "#####.#0")
                        dt("GST") = Format(Val(dt("GST") & ""), "#####.#0")
                    Next

                    Dim rstGLcode As New DataTable

                    'Lookup OrderNos For PbsCodes
                    '
                    ' ####################################################### New function
                    '
                    rstGLcode = lookupGLCode(g.Tables(0))
                    ' lookupGLCode reports errors through a table name starting with "!"; the
                    ' throw sends control to the Catch, which skips the file and the flag update.
                    If Mid(rstGLcode.TableName, 1, 1) = "!" Then
                        MsgBox(rstGLcode.TableName, MsgBoxStyle.Exclamation)
                        Throw New Exception
                    End If

                    'Add MYOB Pbstrans fields
                    g = AddPbstransDSColumns(g)

                    For rowInx = 0 To g.Tables(0).Rows.Count - 1
                        dt = g.Tables(0).Rows(rowInx)

                        ' Status text and DoEvents run on rows whose index is not a multiple of
                        ' ten, keeping the form responsive on long runs.
                        If rowInx Mod 10 <> 0 Then
                            lblStatus.Text = "Preparing for MYOB Format - (Line: " & rowInx & ")"
                            System.Windows.Forms.Application.DoEvents()
                        End If

                        ' ##################################################################
                        '
                        ' Assign contents acct link printout to the file fields
                        '
                        ' ##################################################################
                        dt("Co./LastName") = Trim(dt("Name") & "")
                        dt("FirstName") = ""
                        dt("Addr1Line1") = Trim(PBSSet.Tables(0).Rows(0)("Address1") & "")
                        dt("Line2") = Trim(PBSSet.Tables(0).Rows(0)("Address2") & "")
                        dt("Line3") = Trim(PBSSet.Tables(0).Rows(0)("Address3") & "")
                        dt("Line4") = ""
                        dt("Inclusive") = ""
                        custPONo = ""
                        If chkExOrdNo.Checked = False Then
                            custPONo = Trim(dt("OrderNo") & "")
                        End If
                        dt("Purchase#") = custPONo
                        dt("Date") = dt("DueDate")
                        dt("SupplierInvoice#") = Trim(dt("InvNo") & "")
                        dt("ShipVia") = Trim(dt("Courier") & "")
                        dt("DeliveryStatus") = "A"

                        ' Rows without a GL code take the account typed in txtImportGI, which may
                        ' itself be blank.
                        acct = Trim(dt("GLCode") & "")
                        If acct = "" Then
                            acct = Trim(txtImportGI.Text & "")
                        End If
                        dt("ItemNumber") = acct
                        dt("Quantity") = "1"
                        dt("Description") = "Purchase " & dt("Date") & Trim(dt("Name") & "")
                        dt("Price") = Val(dt("Subtotal") & "")
                        dt("IncTaxPrice") = Val(dt("Subtotal") & "")
                        ' The tax-inclusive price adds only the GST that is not freight GST, taken
                        ' as one tenth of freight; e.g. Subtotal 100, GST 15, Freight 50 gives 100
                        ' + (15 - 5) = 110. With zero GST it equals the subtotal.
                        If Val(dt("GST") & "") <> 0 Then
                            dt("IncTaxPrice") = Val(dt("Subtotal") & "") + (Val(dt("GST") & "") - (Val(dt("Freight") & "") / 10))
                        End If
                        dt("Discount") = ""
                        dt("Total") = Val(dt("Subtotal") & "")
                        dt("IncTaxTotal") = Val(dt("Subtotal") & "")
                        If Val(dt("GST") & "") <> 0 Then
                            dt("IncTaxTotal") = Val(dt("Subtotal") & "") + (Val(dt("GST") & "") - (Val(dt("Freight") & "") / 10))
                        End If
                        dt("Job") = ""
                        dt("Comment") = Trim(dt("Reference") & "")
                        dt("JournalMemo") = "Purchase " & dt("Date") & Trim(dt("Name") & "")
                        dt("ShippingDate") = dt("DueDate")
                        ' Total was just set to the subtotal, so FRE goes to a nonzero subtotal
                        ' without GST, while a zero subtotal with zero GST gets GST.
                        If Val(dt("GST") & "") = 0 And Val(dt("Total") & "") <> 0 Then
                            dt("TaxCode") = "FRE"
                        Else
                            dt("TaxCode") = "GST"
                        End If
                        dt("NonGSTAmount") = 0

                        'if it is a FX Purchase
                        If Trim(dt("Enteredfrom") & "") = "GIM" Then
                            dt("TaxCode") = "FRE"
                            dt("GSTAmount") = 0
                            dt("ImportDutyAmount") = ""
                            dt("FreightAmount") = 0
                            dt("IncTaxFreightAmount") = 0
                            dt("FreightTaxCode") = "FRE"
                            dt("FreightNonGSTAmount") = ""
                            dt("FreightGSTAmount") = 0
                            dt("FreightImportDutyAmount") = ""
                        Else
                            ' The stored GST is split into item and freight parts; e.g. GST 15 and
                            ' Freight 50 give GSTAmount 10, FreightGSTAmount 5 and
                            ' IncTaxFreightAmount 55.
                            dt("GSTAmount") = Val(dt("GST") & "") - (Val(dt("Freight") & "") / 10)
                            dt("ImportDutyAmount") = ""
                            dt("FreightAmount") = Val(dt("Freight") & "")
                            dt("IncTaxFreightAmount") = Val(dt("Freight") & "") * 1.1
                            dt("FreightTaxCode") = "GST"
                            dt("FreightNonGSTAmount") = ""
                            dt("FreightGSTAmount") = Val(dt("Freight") & "") / 10
                            dt("FreightImportDutyAmount") = ""
                        End If
                        dt("PurchaseStatus") = "B"
                        dt("TermsPaymentisDue") = ""
                        dt("DiscountDays") = ""
                        dt("BalanceDueDays") = ""
                        dt("Discount") = ""
                        ' frtInclGst holds the Paid value here; chkPaidZero exports each purchase
                        ' with nothing paid.
                        frtInclGst = Val(dt("Paid") & "")
                        If chkPaidZero.Checked = True Then
                            frtInclGst = 0
                        End If
                        dt("AmountPaid") = frtInclGst
                        dt("Category") = ""
                        dt("Order") = ""
                        dt("Received") = ""
                        dt("Billed") = ""
                        dt("CardID") = Trim(dt("SuppCode") & "")
                        dt("RecordID") = ""
                        ' UID and Exported are what is later written back; Exported is set only in
                        ' memory until the update after the file is written.
                        dt("UID") = dt("pbsUID")
                        dt("Exported") = True

                    Next
                    '
                    ' end Pbstrans updates
                    ' ----------------------------------------------------------------------

                    Dim copy As New DataSet
                    ' The copy keeps every column for the flag update, while g is cut down to the
                    ' file columns.
                    copy = g.Copy

                    ' The loop below strips only the columns in front of Co./LastName, so these
                    ' two would otherwise stay in the file.
                    g.Tables(0).Columns.Remove("UID")
                    g.Tables(0).Columns.Remove("Exported")

                    'delete current cols until col = 'Co./LastName'
                    For iX = 0 To g.Tables(0).Columns.Count - 1
                        g.Tables(0).Columns.Remove(g.Tables(0).Columns(0).ColumnName)
                        If g.Tables(0).Columns(0).ColumnName = "Co./LastName" Then Exit For
                    Next

                    lblStatus.Text = "Updating Pbstrans Exported Flag..."
                    Application.DoEvents()

                    'mark records in Pbstrans as exported, End of file processing
                    'delete current cols until col = 'UID'
                    For I = 0 To copy.Tables(0).Columns.Count - 1
                        copy.Tables(0).Columns.Remove(copy.Tables(0).Columns(0).ColumnName)
                        If copy.Tables(0).Columns(0).ColumnName = "UID" Then Exit For
                    Next

                    ' Only the headings change; the values stay in the same columns.
                    If radV2020.Checked Then
                        ' --------------------------------------------------------------------------------
                        ' For Aussie ver 2020.1
                        ' rename fields to new field names for ver 2021.1
                        ' --------------------------------------------------------------------------------
                        If g.Tables(0).Columns.Contains("ItemNumber") = True Then g.Tables(0).Columns("ItemNumber").ColumnName = "Account#"
                        If g.Tables(0).Columns.Contains("Total") = True Then g.Tables(0).Columns("Total").ColumnName = "Amount"
                        If g.Tables(0).Columns.Contains("IncTaxTotal") = True Then g.Tables(0).Columns("IncTaxTotal").ColumnName = "IncTaxAmount"

                    End If

                    'copy remaining data to MYOB file
                    lblStatus.Text = "Writing ItemPur.txt File... "
                    Application.DoEvents()

                    ' FileMode.Create overwrites any existing ItemPur.txt; a bad folder path
                    ' throws to the outer Catch before any flag is updated.
                    Dim file As String = Trim(txtExportFolder.Text) & "/ItemPur.txt"

                    Dim fs As New FileStream(file, FileMode.Create, FileAccess.ReadWrite, FileShare.ReadWrite)
                    Dim s1 As New StreamWriter(fs)
                    Try

                    linStr = ""

                    'Write headings to MYOB file
                    For inx = 0 To g.Tables(0).Columns.Count - 1
                        ' Each heading is followed by a tab, including the last one.
                        linStr += g.Tables(0).Columns(inx).ColumnName & Chr(9)
                    Next

                    s1.WriteLine(linStr)

                    For iX = 0 To g.Tables(0).Rows.Count - 1
                        dt1 = g.Tables(0).Rows(iX)
                        linStr = ""

                        If iX Mod 10 <> 0 Then
                            lblStatus.Text = "Writing ItemPur.txt File - (Line: " & iX & ")"
                            System.Windows.Forms.Application.DoEvents()
                        End If

                        For inx = 0 To g.Tables(0).Columns.Count - 1
                            ' DBNull & "" gives an empty field, so every row has one
                            ' tab-terminated value per heading.
                            linStr = linStr & Trim(g.Tables(0).Rows(iX).Item(inx) & "") & Chr(9)
                        Next inx

                        ' Trim removes only spaces, so the trailing tab stays; vbCrLf plus
                        ' WriteLine's own line end leaves a blank line after each record.
                        s1.WriteLine(Trim(linStr) & vbCrLf)
                        linStr = ""
                    Next iX

                    Finally
                        ' Closing the writer also closes the FileStream, even when a write throws.
                        s1.Close()
                    End Try

                    ' The Exported flag is saved once ItemPur.txt is written, so a failed write
                    ' leaves the rows for the next run.
                    updateRecord = True
                    updateStr = ""
                    updateStr = NetObj.CreateDXFromDataSet(copy)
                    ' The update goes to the same file the rows were read from, so splitDB applies
                    ' here as well.
                    checkStr = NetObj.UpdatePbsDataDX(updateStr, "PBSTRANS", DBLcn, fileName, ServerIP, False, "")
                    ' Errors come back as a string starting with "!"; nothing is flagged then.
                    If Mid(checkStr, 1, 1) = "!" Then
                        MsgBox("Upating the 'Exported' Flag in Pbstrans failed... rerun export. ##ErrorMsg: " & checkStr, MsgBoxStyle.Exclamation)
                        lblStatus.Text = ">>> Export Failed, Try again..."
                        Application.DoEvents()
                        GoTo EndSub
                    End If
                    updateRecord = False

                Else

                    lblStatus.Text = "### No data required for export..."
                    PictureBox3.Image = My.Resources.information_24
                    GoTo EndSub

                End If

                ' Reached only when both the file and the flag update succeeded; the empty and
                ' error branches go straight to EndSub.
                GoTo Completed

            Else

                lblStatus.Text = "### Error accessing database..."
                PictureBox3.Image = My.Resources.delete2_24
                GoTo EndSub

            End If

Completed:

            lblStatus.Text = ">>> Purchases Export Completed"
            PictureBox3.Image = My.Resources.check3_24

        Catch ex As Exception

            ' Exceptions from the GL lookup, the file write or the data calls all land here with
            ' the failure image.
            MsgBox(ex.Message, MsgBoxStyle.Exclamation)

            PictureBox3.Image = My.Resources.delete2_24

        End Try

' Every path ends here, showing the status image and restoring the cursor.
EndSub:
        PictureBox3.Visible = True
        Cursor = Cursors.Default
        Application.DoEvents()
        Exit Sub

    End Sub
#End Region

End Class
