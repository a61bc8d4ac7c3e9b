' Exports general-invoice service purchases from the Pbstrans table to a QuickBooks import file
' and then marks the exported rows. ExportServicePurchases reads rows whose due date falls in the
' chosen range, normalises amounts and a US-format date, and fills blank GL codes. It then passes
' the rows to the writer chosen by radVCloud; exportPurchases_iif_Format writes the tab-separated
' IIF file. Writers report failure by returning text that begins with '!', and the caller turns
' that into an exception before any flag is written. Option Compare Text makes the string
' comparisons and InStr searches here case-insensitive.
Option Compare Text

Imports bc = BCnumbers.AllNumbers
Imports System.Math
Imports System.IO
Imports System.Data.OleDb
Imports GemBox.Spreadsheet

Partial Public Class GLQuickBooks
    Inherits System.Windows.Forms.UserControl

#Region "Export Service Purchases"
    ''' <summary>
    ''' Runs the whole export from the form's controls and shows progress in lblStatus. Every path
    ''' ends at ReadError, which shows PictureBox3 and restores the cursor, whether the export
    ''' finishes, is caught, or jumps ahead with GoTo.
    ''' </summary>
    Public Sub ExportServicePurchases()
        Try

            Me.Cursor = Cursors.WaitCursor
            lblStatus.Text = "Reading Pbstrans Table..."
            Application.DoEvents()

            Dim dbname As String = "pbs.mdb"
            Dim dbsales As String = "pbs.mdb"
            ' When the database is split, transactions are read and updated in pbo.mdb, while the
            ' info table is still read from pbs.mdb.
            If splitDB = True Then dbsales = "pbo.mdb"

            Dim dsTrans As New DataSet
            Dim dsInfo As New DataSet

            Dim dateStart As String = ""
            Dim DateEnd As String = ""

            ' The month is spelled out so the #...# date literals below can't be read with day and
            ' month swapped.
            dateStart = dateFrom.Value.Date.ToString("dd/MMM/yyyy")
            DateEnd = dateTo.Value.Date.ToString("dd/MMM/yyyy")

            Dim strSQL As String = ""

            strSQL = ""
            strSQL = "Select Name, Address1, Address2, Address3 from info"
            ' A result with no tables means the database couldn't be reached, so the export stops
            ' before Pbstrans is queried.
            dsInfo = NetObj.GetPBSDataDS(strSQL, DBLcn, "pbs.mdb", 0, True, ServerIP, "", False, "")
            If dsInfo.Tables.Count = 0 Then
                MsgBox("Cannot access database...")
                GoTo ReadError
            End If

            strSQL = ""
            ' Selects GI rows with GL status pbs or glc that are not suspended and fall due within
            ' the range, with both ends inclusive. Each row is joined to its supplier to pick up
            ' Terms.
            strSQL = "Select p.UID, p.Name, p.InvNo, p.Glcode, p.DueDate, s.Terms, "
            strSQL &= "p.Subtotal, p.GST, p.Freight, p.Total, p.Paid, p.enteredfrom, p.exported "
            strSQL &= "from Pbstrans as p inner join pbs.supplier as s on p.suppcode = s.suppcode "
            strSQL &= "where (p.GLStatus = 'pbs' or p.GLStatus = 'glc') and (p.Suspended = false) and "
            strSQL &= " (p.duedate >=#" & dateStart & "# and p.duedate <=#" & DateEnd & "#) "
            strSQL &= " and p.id like 'GI*' "
            ' Unless chkNoFlag is ticked, rows already marked exported are skipped, so repeated
            ' runs don't produce the same bills again.
            If chkNoFlag.Checked = False Then strSQL &= "and (exported = false) "
            strSQL &= "Order by ID"

            ' Typing sql into the admin password box shows the query text before it runs.
            If LCase(txtAdminPass.Text & "") = "sql" Then
                MsgBox(strSQL, , "Export GI Services")
            End If

            dsTrans = NetObj.GetPBSDataDS(strSQL, DBLcn, dbsales, 0, True, ServerIP, "", False, "")
            If dsTrans.Tables.Count > 0 Then
                If dsTrans.Tables(0).Rows.Count > 0 Then

                    ' USdate holds the due date as MM/dd/yyyy, the form written to the DATE fields
                    ' of the file.
                    If dsTrans.Tables(0).Columns.Contains("USdate") = False Then
                        dsTrans.Tables(0).Columns.Add("USdate")
                    End If

                    For ctr As Integer = 0 To dsTrans.Tables(0).Rows.Count - 1
                        Dim dt As DataRow = dsTrans.Tables(0).Rows(ctr)
                        ' Amounts are rewritten as two-decimal text; Val turns a blank or
                        ' non-numeric value into 0 first.
                        dt("freight") = Format(Val(dt("freight") & ""), "#####.#0")
                        dt("subtotal") = Format(Val(dt("subtotal") & ""), "#####.#0")
                        dt("GST") = Format(Val(dt("GST") & ""), "#####.#0")
                        dt("USdate") = Format(dt("DueDate"), "MM/dd/yyyy")
                    Next

                    Dim dtGLCodes As New DataTable
                    dtGLCodes = lookupGLCode(dsTrans.Tables(0))
                    dtGLCodes = convertGLNames(dtGLCodes)

                    ' The lookup helpers report an error by returning a table whose name starts
                    ' with '!'. The message is shown and the throw sends control to the Catch.
                    If Mid(dtGLCodes.TableName, 1, 1) = "!" Then
                        MsgBox(dtGLCodes.TableName, MsgBoxStyle.Exclamation)
                        Throw New System.Exception
                    End If

                    For ctr As Integer = 0 To dsTrans.Tables(0).Rows.Count - 1
                        Dim dt As DataRow = dsTrans.Tables(0).Rows(ctr)

                        lblStatus.Text = "Preparing for QuickBooks Format - (Line: " & ctr & ")"
                        Application.DoEvents()

                        Dim GLCode As String = Trim(dt("GLCode") & "")
                        ' A row with no GL code falls back to the default in txtImportGI.
                        If GLCode = "" Then
                            GLCode = Trim(txtImportGI.Text & "")
                        End If
                        dt("GLCode") = GLCode

                        Dim paid As Double = Val(dt("Paid") & "")
                        If chkPaidZero.Checked = True Then
                            paid = 0
                        End If

                        ' Setting the flag here means the copy taken next carries Exported = True
                        ' for every row.
                        dt("Exported") = True
                    Next

                    Dim dsComplete As New DataSet
                    dsComplete = dsTrans.Copy


                    lblStatus.Text = "Updating Pbstrans Exported Flag..."
                    Application.DoEvents()


                    Dim columnName As String = ""
                    ' The loop walks the original table's columns so that removing columns from
                    ' the copy doesn't disturb the enumeration. Only uid and exported survive in
                    ' the copy, so the update payload holds nothing but the key and the flag.
                    For Each col As DataColumn In dsTrans.Tables(0).Columns
                        columnName = LCase(dsComplete.Tables(0).Columns(col.ColumnName).ToString)

                        If Not columnName = "uid" And Not columnName = "exported" Then
                            dsComplete.Tables(0).Columns.Remove(col.ColumnName)
                        End If
                    Next

                    Dim dx As String = ""
                    ' The update payload is built now, before the file is written, but applied
                    ' only after the writer succeeds.
                    dx = NetObj.CreateDXFromDataSet(dsComplete)
                    Dim result As String = ""
                    Dim success As String = ""
                    If radVCloud.Checked = True Then
                        success = exportPurchases_csv_Format(dsTrans)
                    Else
                        success = exportPurchases_iif_Format(dsTrans)
                    End If


                    ' A writer result beginning with '!' carries its error text into the Catch, so
                    ' no row is flagged.
                    If Mid(success, 1, 1) = "!" Then
                        Throw New System.Exception(success)
                    End If

                    ' The flag update runs once the file is written, so a failed write leaves the
                    ' rows for the next run.
                    result = NetObj.UpdatePbsDataDX(dx, "PBSTRANS", DBLcn, dbsales, ServerIP, False, "")

                    ' If the flag update fails, the file has already been written, so the message
                    ' asks for a rerun.
                    If Mid(result, 1, 1) = "!" Then
                        MsgBox("Upating the 'Exported' Flag in Pbstrans failed... rerun export. ##ErrorMsg: " & result, MsgBoxStyle.Exclamation)
                        lblStatus.Text = ">>> Export Failed, Try again..."
                        Application.DoEvents()
                        GoTo WriteError
                    End If

WriteError:

                Else
                    lblStatus.Text = "### No data required for export..."
                    PictureBox3.Image = My.Resources.information_24
                    GoTo ReadError
                End If
            Else
                lblStatus.Text = "### Error accessing database..."
                PictureBox3.Image = My.Resources.delete2_24
                GoTo ReadError
            End If


            lblStatus.Text = ">>> Purchases Export Completed"
            PictureBox3.Image = My.Resources.check3_24

        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation)
            PictureBox3.Image = My.Resources.delete2_24
        End Try

ReadError:
        PictureBox3.Visible = True
        Me.Cursor = Cursors.Default
        Application.DoEvents()

    End Sub

    ''' <summary>
    ''' Writes Purchases.iif into the export folder, replacing any earlier file, and returns
    ''' "Success" or '!' followed by the error message. Each row becomes one balanced bill: a TRNS
    ''' line crediting CredCtrl_Name with the negated Total, SPL lines for subtotal, freight, GST
    ''' and any rounding, then ENDTRNS. The stream is opened outside the Try, so a failure to create
    ''' the file reaches the caller's Catch as an exception rather than as a returned string.
    ''' </summary>
    Public Function exportPurchases_iif_Format(ByVal dsPbstrans As DataSet) As String
        lblStatus.Text = "Writing Purchases.iif File... "
        Application.DoEvents()

        Dim fileName As String = Trim(txtExportFolder.Text) & "/Purchases.iif"
        Dim result As String
        Dim fs As New FileStream(fileName, FileMode.Create, FileAccess.ReadWrite, FileShare.ReadWrite)
        Dim sw As New StreamWriter(fs)
        Try

            Dim strLine As String = ""
            ' The three header rows declare the column order of TRNS, SPL and ENDTRNS lines. Every
            ' data line below keeps the same number and order of tab-separated fields, with empty
            ' fields written as bare tabs.
            strLine = "!TRNS" & vbTab
            strLine &= "TRNSID" & vbTab
            strLine &= "TRNSTYPE" & vbTab
            strLine &= "DATE" & vbTab
            strLine &= "ACCNT" & vbTab
            strLine &= "NAME" & vbTab
            strLine &= "CLASS" & vbTab
            strLine &= "AMOUNT" & vbTab
            strLine &= "DOCNUM" & vbTab
            strLine &= "MEMO" & vbTab
            strLine &= "CLEAR" & vbTab
            strLine &= "TOPRINT" & vbTab
            strLine &= "ADDR5" & vbTab
            strLine &= "DUEDATE" & vbTab
            strLine &= "TERMS" & vbTab
            sw.WriteLine(strLine)

            strLine = "!SPL" & vbTab
            strLine &= "SPLID" & vbTab
            strLine &= "TRNSTYPE" & vbTab
            strLine &= "DATE" & vbTab
            strLine &= "ACCNT" & vbTab
            strLine &= "NAME" & vbTab
            strLine &= "CLASS" & vbTab
            strLine &= "AMOUNT" & vbTab
            strLine &= "DOCNUM" & vbTab
            strLine &= "MEMO" & vbTab
            strLine &= "CLEAR" & vbTab
            strLine &= "QNTY" & vbTab
            strLine &= "REIMBEXP" & vbTab
            strLine &= "SERVICEDATE" & vbTab
            strLine &= "OTHER2" & vbTab
            sw.WriteLine(strLine)

            strLine = "!ENDTRNS" & vbTab
            strLine &= vbTab
            strLine &= vbTab
            strLine &= vbTab
            strLine &= vbTab
            strLine &= vbTab
            strLine &= vbTab
            strLine &= vbTab
            strLine &= vbTab
            strLine &= vbTab
            strLine &= vbTab
            strLine &= vbTab
            strLine &= vbTab
            strLine &= vbTab
            strLine &= vbTab
            sw.WriteLine(strLine)

            For ctr As Integer = 0 To dsPbstrans.Tables(0).Rows.Count - 1
                Dim dr As DataRow = dsPbstrans.Tables(0).Rows(ctr)

                Dim trnsType As String = "BILL"
                ' A negative Total is written as a refund; its TRNS amount then turns positive and
                ' the splits negative.
                If Val(dr("Total") & "") < 0 Then
                    trnsType = "Bill Refund"
                End If

                ' Default terms are Net 30, with the due date 30 days after the row's DueDate.
                ' Supplier terms replace both only when chkSuppTerms is ticked and the supplier
                ' has terms.
                Dim terms As String = "Net 30"
                Dim strDueDate As String = Format(DateAdd(DateInterval.Day, 30, CDate(dr("DueDate"))), "MM/dd/yyyy")

                If chkSuppTerms.Checked And Trim(dr("Terms") & "") > "" Then
                    terms = Trim(dr("Terms") & "")
                    Dim strTerms As String = LCase(terms).Replace(" ", "")

                    ' EOM terms count days from the last day of the DueDate's month. For "30 EOM"
                    ' and a DueDate of 15 Mar, strTerms becomes "30", one month on gives 15 Apr,
                    ' the first of April less a day gives 31 Mar, and adding 30 days gives 30 Apr.
                    If InStr(strTerms, "eom") > 0 Then
                        strTerms = strTerms.Replace("eom", "")
                        Dim eomDays As Integer = CInt(Val(strTerms))
                        If IsNumeric(eomDays) Then
                            strDueDate = Format(CDate(dr("DueDate")), "dd/MMM/yyyy")
                            Dim eomDate As Date = DateAdd(DateInterval.Month, 1, CDate(strDueDate))
                            eomDate = DateSerial(Year(eomDate), Month(eomDate), 1)
                            eomDate = DateAdd(DateInterval.Day, -1, eomDate)
                            strDueDate = Format(DateAdd(DateInterval.Day, eomDays, eomDate), "MM/dd/yyyy")
                        End If
                    End If

                    ' Net or day terms count from DueDate itself: "Net 14 days" leaves "14" and
                    ' yields DueDate plus 14. This test runs after the EOM branch, so terms such
                    ' as "30 days EOM" end here and the EOM date is replaced. Terms matching
                    ' neither keyword are written as given, with the default 30-day date.
                    If InStr(strTerms, "net") > 0 Or InStr(strTerms, "days") > 0 Then
                        strTerms = strTerms.Replace("net", "").Replace("days", "")
                        Dim netDays As Integer = CInt(Val(strTerms))
                        If IsNumeric(netDays) Then
                            strDueDate = Format(DateAdd(DateInterval.Day, netDays, CDate(dr("DueDate"))), "MM/dd/yyyy")
                        End If
                    End If
                End If

                lblStatus.Text = "Writing Purchases.iif File - (Line: " & ctr & ")"
                Application.DoEvents()

                ' TRNSID and CLASS stay empty, and the amount is negated so the TRNS line and its
                ' splits sum to zero.
                strLine = "TRNS" & vbTab
                strLine &= vbTab
                strLine = strLine & trnsType & vbTab
                strLine = strLine & dr("USdate") & vbTab
                strLine = strLine & CredCtrl_Name & vbTab
                strLine = strLine & Trim(dr("Name") & "") & vbTab
                strLine &= vbTab
                strLine = strLine & Val(dr("Total") & "") * -1 & vbTab
                strLine = strLine & dr("InvNo") & vbTab
                ' With chkBlankMemo ticked, the memo field is left empty but its tab is kept so
                ' later fields stay in place.
                If chkBlankMemo.Checked = False Then
                    strLine = strLine & "Purchase " & dr("USdate") & " " & Trim(dr("Name") & "") & vbTab
                Else
                    strLine &= vbTab
                End If
                ' CLEAR and TOPRINT are both N, and ADDR5 is left empty before the due date and
                ' terms.
                strLine &= "N" & vbTab
                strLine &= "N" & vbTab
                strLine &= vbTab
                strLine = strLine & strDueDate & vbTab
                strLine = strLine & terms & vbTab
                sw.WriteLine(strLine)

                ' Splits carry positive amounts posted to the purchase, freight and GST accounts
                ' in turn; a zero freight or GST still gets its line.
                strLine = "SPL" & vbTab
                strLine &= vbTab
                strLine = strLine & trnsType & vbTab
                strLine = strLine & dr("USdate") & vbTab
                strLine = strLine & PurchCtrl_Name & vbTab
                strLine = strLine & Trim(dr("Name") & "") & vbTab
                strLine &= vbTab
                strLine = strLine & Val(dr("SubTotal") & "") & vbTab
                strLine = strLine & dr("InvNo") & vbTab
                If chkBlankMemo.Checked = False Then
                    strLine = strLine & "Purchase " & dr("USdate") & " " & Trim(dr("Name") & "") & vbTab
                Else
                    strLine &= vbTab
                End If
                strLine &= "N" & vbTab
                strLine &= vbTab
                strLine &= vbTab
                strLine &= vbTab
                strLine &= vbTab
                sw.WriteLine(strLine)

                strLine = "SPL" & vbTab
                strLine &= vbTab
                strLine = strLine & trnsType & vbTab
                strLine = strLine & dr("USdate") & vbTab
                strLine = strLine & GIFreightCtrl_Name & vbTab
                strLine = strLine & Trim(dr("Name") & "") & vbTab
                strLine &= vbTab
                strLine = strLine & Val(dr("Freight") & "") & vbTab
                strLine = strLine & dr("InvNo") & vbTab
                If chkBlankMemo.Checked = False Then
                    strLine = strLine & "Purchase " & dr("USdate") & " " & Trim(dr("Name") & "") & vbTab
                Else
                    strLine &= vbTab
                End If
                strLine &= "N" & vbTab
                strLine &= vbTab
                strLine &= vbTab
                strLine &= vbTab
                strLine &= vbTab
                sw.WriteLine(strLine)

                strLine = "SPL" & vbTab
                strLine &= vbTab
                strLine = strLine & trnsType & vbTab
                strLine = strLine & dr("USdate") & vbTab
                strLine = strLine & GSTInputCtrl_Name & vbTab
                strLine = strLine & Trim(dr("Name") & "") & vbTab
                strLine &= vbTab
                strLine = strLine & Val(dr("GST") & "") & vbTab
                strLine = strLine & dr("InvNo") & vbTab
                If chkBlankMemo.Checked = False Then
                    strLine = strLine & "Purchase " & dr("USdate") & " " & Trim(dr("Name") & "") & vbTab
                Else
                    strLine &= vbTab
                End If
                strLine &= "N" & vbTab
                strLine &= vbTab
                strLine &= vbTab
                strLine &= vbTab
                strLine &= vbTab
                sw.WriteLine(strLine)

                Dim roundAmt As Double = 0
                Dim total As Double = Val(dr("Total") & "")
                Dim subTotal As Double = Val(dr("Subtotal") & "")
                Dim freight As Double = Val(dr("freight") & "")
                Dim gst As Double = Val(dr("GST") & "")
                ' Any gap between Total and its parts goes to the rounding account so the bill
                ' balances. For example, Total 110.00 with subtotal 90.00, freight 10.00 and GST
                ' 9.99 gives 0.01, written as its own split.
                roundAmt = total - (subTotal + freight + gst)

                ' Formatting to two decimals first drops floating-point residue, so a difference
                ' like 1E-14 formats as .00, Val gives 0 and no split is written.
                If Val(Format(roundAmt, "####.#0")) <> 0 Then
                    strLine = "SPL" & vbTab
                    strLine &= vbTab
                    strLine = strLine & trnsType & vbTab
                    strLine = strLine & dr("USdate") & vbTab
                    strLine = strLine & GLName_Round & vbTab
                    strLine = strLine & Trim(dr("Name") & "") & vbTab
                    strLine &= vbTab
                    strLine = strLine & roundAmt & vbTab
                    strLine = strLine & dr("InvNo") & vbTab
                    If chkBlankMemo.Checked = False Then
                        strLine = strLine & "Purchase " & dr("USdate") & " " & Trim(dr("Name") & "") & vbTab
                    Else
                        strLine &= vbTab
                    End If
                    strLine &= "N" & vbTab
                    strLine &= vbTab
                    strLine &= vbTab
                    strLine &= vbTab
                    strLine &= vbTab
                    sw.WriteLine(strLine)
                End If

                ' ENDTRNS closes this bill with the same field count as its header row.
                strLine = "ENDTRNS" & vbTab
                strLine &= vbTab
                strLine &= vbTab
                strLine &= vbTab
                strLine &= vbTab
                strLine &= vbTab
                strLine &= vbTab
                strLine &= vbTab
                strLine &= vbTab
                strLine &= vbTab
                strLine &= vbTab
                strLine &= vbTab
                strLine &= vbTab
                strLine &= vbTab
                strLine &= vbTab
                sw.WriteLine(strLine)
            Next

            result = "Success"

        Catch ex As Exception
            ' The caller checks for the leading '!' and raises this text as an error.
            result = "!" & ex.Message
        Finally
            ' The writer is closed before the stream, flushing buffered lines, and both close even
            ' when writing failed.
            sw.Close()
            fs.Close()
        End Try

        Return result
    End Function

#End Region

End Class
