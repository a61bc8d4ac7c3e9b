' Exports transactions from the Pbstrans table into comma-separated import files, and also holds
' helpers for the same screen. ExportSalesInvoices reads the invoice rows for the chosen date
' range and marks them exported in memory. It writes Sales.csv through exportSales_csv_Format, and
' only after that file succeeds does it send a reduced key-and-flag copy back to the database. The
' CSV writers report failure as text starting with "!", which callers check by first character;
' exportPurchases_csv_Format writes Purchases.csv the same way and derives due dates from supplier
' terms. ResetSupplierBalances clears unpaid amounts in one update, and AddGLLine feeds the GL
' mapping grid; Option Compare Text makes string comparisons here case-insensitive.
Option Compare Text

Imports System.IO

Partial Public Class GLQuickBooks
    Inherits System.Windows.Forms.UserControl

    ''' <summary>
    ''' Writes one CSV line per row of the first table in dsPbstrans under a 13-column header. It
    ''' returns "Success", or "!" followed by the exception message. It expects columns Total,
    ''' DueDate, Terms, InvNo, Name and GST, and DueDate must convert to Date.
    ''' </summary>
    Function exportPurchases_csv_Format(dsPbstrans As DataSet) As String
        lblStatus.Text = "Writing Purchases.csv File... "
        Application.DoEvents()
        ' The export folder is used as typed, trimmed, with the file name appended after a forward
        ' slash.
        Dim sPath As String = "" & Trim(txtExportFolder.Text) & "/Purchases.csv"
        Dim FILE_NAME As String = sPath


        ' FileMode.Create replaces any earlier Purchases.csv. The stream is opened before the Try,
        ' so a bad folder or a locked file raises to the caller instead of becoming a "!" result.
        Dim objFilestream As New FileStream(FILE_NAME, mode:=FileMode.Create, access:=FileAccess.ReadWrite, share:=FileShare.ReadWrite)
        Dim objStreamWriter As New StreamWriter(objFilestream)
        Try
            Dim strLine As String = ""
            Dim sep As String = ","
            Dim c As Integer = 0
            Dim currRow As DataRow
            Dim invType As String
            Dim sTerms As String

            strLine = ""
            sep = ","

            ' Each header name, including the last, is followed by the separator, and the data
            ' lines below do the same, so every line ends with a comma and the column counts stay
            ' aligned.
            strLine = strLine & "*BillNo" & sep
            strLine = strLine & "*Supplier" & sep
            strLine = strLine & "*BillDate" & sep
            strLine = strLine & "*DueDate" & sep
            strLine = strLine & "Terms" & sep
            strLine = strLine & "Location" & sep
            strLine = strLine & "Memo" & sep
            strLine = strLine & "*Account" & sep
            strLine = strLine & "LineDescription" & sep
            strLine = strLine & "*LineAmount" & sep
            strLine = strLine & "*LineTaxCode" & sep
            strLine = strLine & "LineTaxAmount" & sep
            strLine = strLine & "Currency" & sep

            objStreamWriter.WriteLine(strLine)

            Dim nDueDate As String = ""
            Dim Terms As String

            For c = 0 To dsPbstrans.Tables(0).Rows.Count - 1
                currRow = dsPbstrans.Tables(0).Rows(c)
                invType = "BILL"
                If Val(currRow("Total") & "") < 0 Then
                    invType = "Bill Refund"
                End If

                ' Default used when supplier terms are off or blank: terms "Net 30" and a due date
                ' 30 days after the row's DueDate, written day first.
                sTerms = "Net 30"
                nDueDate = Format(DateAdd(DateInterval.Day, 30, CType(currRow("DueDate"), Date)), "dd/MM/yyyy")

                ' Any non-blank trimmed Terms value passes this test. The raw terms text is
                ' exported even when neither pattern below matches, and in that case the 30-day
                ' default date stays.
                If chkSuppTerms.Checked And Trim(currRow("Terms") & "") > "" Then
                    Terms = Trim(currRow("Terms") & "")
                    sTerms = Terms

                    ' Lower-casing and removing spaces lets "30 EOM", "Net 30" and "30 Days"
                    ' reduce to plain digits once the keywords are stripped.
                    Dim stTerms As String = LCase(sTerms).Replace(" ", "")
                    If InStr(stTerms, "eom", CompareMethod.Text) > 0 Then
                        stTerms = stTerms.Replace("eom", "")
                        ' Val reads leading digits only, so "30" gives 30, and an empty remainder
                        ' gives 0, which means the end of the month itself.
                        Dim days As Integer = Val(stTerms)
                        If IsNumeric(days) Then
                            ' End-of-month calculation: it round-trips through a month-name text
                            ' date, moves one month ahead, snaps to the first, and steps back a
                            ' day to reach the last day of the bill's month, then adds the days.
                            ' For "30 EOM" on a bill dated the 15th, this yields the last day of
                            ' that month plus 30 days.
                            nDueDate = Format(CType(currRow("DueDate"), Date), "dd/MMM/yyyy")
                            Dim nDueDueDate As Date = DateAdd(DateInterval.Month, 1, CType(nDueDate, Date))
                            nDueDueDate = DateSerial(Year(nDueDueDate), Month(nDueDueDate), 1)
                            nDueDueDate = DateAdd(DateInterval.Day, -1, nDueDueDate)
                            nDueDate = Format(DateAdd(DateInterval.Day, days, nDueDueDate), "dd/MM/yyyy")
                        End If
                    End If

                    ' Runs after the EOM step on the already-stripped text, so terms containing
                    ' both keywords, such as "Net 30 EOM", finish with this plain day count from
                    ' DueDate.
                    If InStr(stTerms, "net", CompareMethod.Text) > 0 Or InStr(stTerms, "days", CompareMethod.Text) > 0 Then
                        stTerms = stTerms.Replace("net", "").Replace("days", "")
                        Dim days As Integer = Val(stTerms)
                        If IsNumeric(days) Then
                            nDueDate = Format(DateAdd(DateInterval.Day, days, CType(currRow("DueDate"), Date)), "dd/MM/yyyy")
                        End If
                    End If

                End If

                ' Refreshing the label and pumping messages on each row keeps the form repainting
                ' during large exports.
                lblStatus.Text = "Writing Purchases.csv File - (Line: " & c & ")"
                Application.DoEvents()

                ' Column order must match the header: the row's DueDate fills the bill date,
                ' nDueDate fills the due date, and Location, Memo and LineDescription stay empty.
                strLine = currRow("InvNo") & sep
                ' Commas in the supplier name become hyphens so the name cannot split into extra
                ' columns; the other fields are written unquoted.
                strLine = strLine & (Trim(currRow("Name") & "").Replace(sep, "-")) & sep
                strLine = strLine & currRow("DueDate") & sep
                strLine = strLine & nDueDate & sep
                strLine = strLine & sTerms & sep
                strLine = strLine & "" & sep
                strLine = strLine & "" & sep
                strLine = strLine & "Purchases" & sep
                strLine = strLine & "" & sep
                ' Val turns a blank or non-numeric Total into 0 instead of failing the line.
                strLine = strLine & Val(currRow("Total") & "") & sep
                strLine = strLine & "GST on purchases" & sep
                strLine = strLine & Val(currRow("GST") & "") & sep
                strLine = strLine & "AUD" & sep
                objStreamWriter.WriteLine(strLine)

            Next
            exportPurchases_csv_Format = "Success"
        Catch ex As Exception
            exportPurchases_csv_Format = "!" & ex.Message
        Finally
            ' Closing the writer flushes buffered text before the underlying stream is closed.
            objStreamWriter.Close()
            objFilestream.Close()
        End Try

    End Function
    ''' <summary>
    ''' Runs the sales-invoice export for the chosen date range. Exits by GoTo or by falling
    ''' through, and all of them end at return_, which restores the cursor and shows the result
    ''' image.
    ''' </summary>
    Sub ExportSalesInvoices()

        Try
            Me.Cursor = Cursors.WaitCursor

            'Check committed Transactions
            lblStatus.Text = "Reading Pbstrans Table..."
            Application.DoEvents()
            Dim pbsDb As String = "pbs.mdb"
            Dim pbstransDb As String = "pbs.mdb"
            ' With a split database the transaction table is read from pbo.mdb, while company info
            ' below is still read from pbs.mdb.
            If splitDB Then pbstransDb = "pbo.mdb"

            Dim dsPbstrans As New DataSet
            Dim dsCompInfo As New DataSet
            Dim datFrom As String = ""
            Dim datTo As String = ""
            ' Month-name dates keep the # literals in the query unambiguous between day-first and
            ' month-first readings.
            datFrom = dateFrom.Value.Date.ToString("dd/MMM/yyyy")
            datTo = dateTo.Value.Date.ToString("dd/MMM/yyyy")

            Dim sql As String = ""
            sql = "Select Name, Address1, Address2, Address3 from info"
            ' Reading the info table serves as a connectivity check; if no tables come back, the
            ' database is unreachable and the export stops.
            dsCompInfo = NetObj.GetPBSDataDS(sql, DBLcn, "pbs.mdb", 0, True, ServerIP, "", False, "")
            If dsCompInfo.Tables.Count = 0 Then
                MsgBox("Cannot access database...")
                GoTo return_
            End If
            sql = ""
            ' Terms come from the customer record through the join, and the inner join leaves out
            ' rows whose custcode has no customer match.
            sql = "Select p.UID, p.Name, p.InvNo, p.Glcode, p.DueDate, c.Terms, "
            sql = sql & "p.Subtotal, p.GST, p.Freight, p.Total, p.Paid, p.taxnumber, p.exported "

            sql = sql & "from Pbstrans as p inner join pbs.customer as c on p.custcode = c.custcode "
            sql = sql & "where (p.GLStatus = 'pbs' or p.GLStatus = 'glc') and (p.Suspended = false) and "
            sql = sql & " (p.duedate >=#" & datFrom & "# and p.duedate <=#" & datTo & "#) "

            ' The * wildcard in the LIKE pattern limits rows to IDs beginning "IE".
            sql = sql & " and p.id like 'IE*' "
            ' Ticking chkNoFlag re-exports rows that were already flagged.
            If Not chkNoFlag.Checked Then
                sql = sql & "and (p.exported = false) "
            End If
            sql = sql & "Order by p.ID"
            ' Typing "sql" in the admin password box, in any case, shows the query before it runs.
            If LCase(txtAdminPass.Text & "") = "sql" Then
                MsgBox(sql, , "Export Sales Invoices")
            End If
            dsPbstrans = NetObj.GetPBSDataDS(sql, DBLcn, pbstransDb, 0, True, ServerIP, "", False, "")

            If dsPbstrans.Tables.Count > 0 Then
                If dsPbstrans.Tables(0).Rows.Count > 0 Then
                    'Change currency values to string for QuickBooks CSV review
                    Dim currRow As DataRow
                    Dim c As Integer = 0

                    For c = 0 To dsPbstrans.Tables(0).Rows.Count - 1
                        currRow = dsPbstrans.Tables(0).Rows(c)
                        ' Rounds each amount to two decimals, so 12.5 becomes "12.50"; the GST
                        ' written to Sales.csv is read after this step.
                        currRow("freight") = Format(Val(currRow("freight") & ""), "#####.#0")
                        currRow("subtotal") = Format(Val(currRow("subtotal") & ""), "#####.#0")
                        currRow("GST") = Format(Val(currRow("GST") & ""), "#####.#0")
                    Next

                    For c = 0 To dsPbstrans.Tables(0).Rows.Count - 1
                        currRow = dsPbstrans.Tables(0).Rows(c)

                        'prepare for quickbooks format
                        lblStatus.Text = "Preparing for QuickBooks Format - (Line: " & c & ")"
                        Application.DoEvents()
                        ' Setting the flag here means the copy taken below already carries
                        ' Exported = True for every row.
                        currRow("Exported") = True

                    Next

                    'making Bk copy for PBSTRANS update 
                    Dim dsCopy As New DataSet
                    dsCopy = dsPbstrans.Copy

                    'Update Flag
                    lblStatus.Text = "Updating Pbstrans Exported Flag..."
                    Application.DoEvents()

                    Dim col As String = ""
                    ' Iterating the original table's columns while removing from the copy's avoids
                    ' changing the collection being enumerated. Only uid and exported remain, so
                    ' the update carries just the key and the new flag.
                    For Each colm As DataColumn In dsPbstrans.Tables(0).Columns
                        col = LCase(dsCopy.Tables(0).Columns(colm.ColumnName).ToString)
                        If col <> "uid" And col <> "exported" Then
                            dsCopy.Tables(0).Columns.Remove(colm.ColumnName)
                        End If
                    Next

                    Dim dxstr As String = ""
                    ' Built before the CSV is written, and sent only if that write succeeds.
                    dxstr = NetObj.CreateDXFromDataSet(dsCopy)

                    'Export Data to csv files
                    ' Sales invoices are written only as the QB Cloud Sales.csv. With radVCloud
                    ' unticked no file is written, so the run fails here and nothing is flagged.
                    Dim repX As String = "!Sales Invoices export to QB Cloud only..."
                    If radVCloud.Checked = True Then
                        repX = exportSales_csv_Format(dsPbstrans)
                    End If
                    If Mid(repX, 1, 1) = "!" Then
                        ' Thrown so the Catch below reports the message and shows the failure
                        ' image, skipping the flag update.
                        Throw New Exception(repX)
                    End If
                    ' The flag is written once the CSV file is, so a failed write leaves the rows
                    ' for the next run.
                    Dim rep As String = NetObj.UpdatePbsDataDX(dxstr, "PBSTRANS", DBLcn, pbstransDb, ServerIP, False, "")
                    ' If the flag update fails, the rows stay unexported, so a rerun picks them up
                    ' again and rewrites Sales.csv.
                    If Mid(rep, 1, 1) = "!" Then
                        MsgBox("Upating the 'Exported' Flag in Pbstrans failed... rerun export. ##ErrorMsg: " & rep, MsgBoxStyle.Exclamation)
                        lblStatus.Text = ">>> Export Failed, Try again..."
                        Application.DoEvents()
                        GoTo finishit
                    End If
                    GoTo finishit

                Else
                    ' An empty result for the range is treated as information, not as an error.
                    lblStatus.Text = "### No data required for export..."
                    PictureBox8.Image = My.Resources.information_24
                    GoTo return_
                End If
            Else
                lblStatus.Text = "### Error accessing database..."
                PictureBox8.Image = My.Resources.delete2_24
                GoTo return_
            End If


finishit:

            lblStatus.Text = ">>> Purchases Export Completed"
            PictureBox8.Image = My.Resources.check3_24

        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation)
            PictureBox8.Image = My.Resources.delete2_24
        End Try

' Reached by GoTo and by falling out of the Try or Catch, so the image and cursor reset always
' run.
return_:
        PictureBox8.Visible = True
        Me.Cursor = Cursors.Default
        Application.DoEvents()
    End Sub
    ''' <summary>
    ''' Writes Sales.csv with a 15-column header and one line per row, returning "Success" or "!"
    ''' plus the exception message, like the purchases writer. Both the invoice date and the due
    ''' date come from the row's DueDate.
    ''' </summary>
    Function exportSales_csv_Format(dsPbstrans As DataSet) As String
        lblStatus.Text = "Writing Sales.csv File... "
        Application.DoEvents()
        Dim sPath As String = "" & Trim(txtExportFolder.Text) & "/Sales.csv"
        Dim FILE_NAME As String = sPath

        ' As in the purchases writer, the file is replaced, and an open failure is raised before
        ' the Try; inside ExportSalesInvoices it lands in that method's Catch.
        Dim objFilestream As New FileStream(FILE_NAME, mode:=FileMode.Create, access:=FileAccess.ReadWrite, share:=FileShare.ReadWrite)
        Dim objStreamWriter As New StreamWriter(objFilestream)
        Try
            Dim strLine As String = ""
            Dim sep As String = ","
            Dim c As Integer = 0
            Dim currRow As DataRow
            Dim taxCode As String
            Dim sTerms As String

            strLine = ""
            sep = ","
            strLine = strLine & "*InvoiceNo" & sep
            strLine = strLine & "*Customer" & sep
            strLine = strLine & "*InvoiceDate" & sep
            strLine = strLine & "*DueDate" & sep
            strLine = strLine & "Terms" & sep
            strLine = strLine & "Location" & sep
            strLine = strLine & "Memo" & sep
            strLine = strLine & "*Item(Product/Service)" & sep
            strLine = strLine & "ItemDescription" & sep
            strLine = strLine & "ItemQuantity" & sep
            strLine = strLine & "ItemRate" & sep
            strLine = strLine & "*ItemAmount" & sep
            strLine = strLine & "Item Tax Amount" & sep
            strLine = strLine & "*Item Tax Code" & sep
            strLine = strLine & "Currency" & sep

            objStreamWriter.WriteLine(strLine)


            For c = 0 To dsPbstrans.Tables(0).Rows.Count - 1
                currRow = dsPbstrans.Tables(0).Rows(c)
                taxCode = "GST"

                ' Customer terms are upper-cased as exported, and blank terms default to "Net 30".
                ' Unlike the purchases writer, no due date is derived from them.
                sTerms = UCase(Trim(currRow("Terms") & ""))
                If sTerms = "" Then sTerms = "Net 30"

                ' A case-insensitive match on the customer's tax number sets the tax-free code;
                ' any other value keeps "GST".
                If UCase(Trim(currRow("TaxNumber") & "")) = "EXEMPT" Then
                    taxCode = "GST Free"
                End If

                lblStatus.Text = "Writing Sales.csv File - (Line: " & c & ")"
                Application.DoEvents()

                strLine = currRow("InvNo") & sep
                strLine = strLine & (Trim(currRow("Name") & "").Replace(sep, "-")) & sep

                strLine = strLine & currRow("DueDate") & sep
                strLine = strLine & currRow("DueDate") & sep
                strLine = strLine & sTerms & sep
                strLine = strLine & "" & sep
                strLine = strLine & "" & sep
                ' The item column always holds the same fixed name.
                strLine = strLine & "PEACH SALES" & sep
                ' The sign of Total picks the description and quantity. Zero or positive writes
                ' the sales description with quantity 1, and negative writes the credit
                ' description with quantity -1; ItemRate is left empty.
                If Val(currRow("Total") & "") >= 0 Then
                    strLine = strLine & "PEACH SALES" & sep
                    strLine = strLine & "1" & sep
                Else
                    strLine = strLine & "PEACH CREDIT" & sep
                    strLine = strLine & "-1" & sep
                End If
                strLine = strLine & "" & sep

                ' ItemAmount is the full Total, and Item Tax Amount is the GST as formatted by the
                ' caller.
                strLine = strLine & NetObj.fnVal(currRow("Total") & "") & sep
                strLine = strLine & NetObj.fnVal(currRow("GST") & "") & sep

                strLine = strLine & taxCode & sep
                strLine = strLine & "AUD" & sep
                objStreamWriter.WriteLine(strLine)

            Next

            exportSales_csv_Format = "Success"

        Catch ex As Exception
            exportSales_csv_Format = "!" & ex.Message

        Finally
            objStreamWriter.Close()
            objFilestream.Close()
        End Try

    End Function
    ''' <summary>
    ''' Appends a fixed set of typed columns to the first table of dsPbst and returns the same
    ''' DataSet, so the caller's object changes in place. Columns.Add throws if a name already
    ''' exists in the table, so a table can pass through only once. Text columns use String and
    ''' money columns use Double, along with DateTime dates and a Boolean Exported flag.
    ''' </summary>
    Private Function AddServicePurchDSColumns(ByVal dsPbst As DataSet) As DataSet
        Dim strType As Type
        Dim numType As Type
        strType = Type.GetType("System.String")
        numType = Type.GetType("System.Double")

        dsPbst.Tables(0).Columns.Add("Co./LastName", strType)
        dsPbst.Tables(0).Columns.Add("FirstName", strType)
        dsPbst.Tables(0).Columns.Add("Addr1Line1", strType)
        dsPbst.Tables(0).Columns.Add("Line2", strType)
        dsPbst.Tables(0).Columns.Add("Line3", strType)
        dsPbst.Tables(0).Columns.Add("Line4", strType)
        dsPbst.Tables(0).Columns.Add("Inclusive", strType)
        dsPbst.Tables(0).Columns.Add("Purchase#", strType)
        dsPbst.Tables(0).Columns.Add("Date", Type.GetType("System.DateTime"))
        dsPbst.Tables(0).Columns.Add("SupplierInvoice#", strType)
        dsPbst.Tables(0).Columns.Add("ShipVia", strType)
        dsPbst.Tables(0).Columns.Add("DeliveryStatus", strType)
        dsPbst.Tables(0).Columns.Add("Description", strType)
        dsPbst.Tables(0).Columns.Add("Account#", strType)
        dsPbst.Tables(0).Columns.Add("Amount", numType)
        dsPbst.Tables(0).Columns.Add("IncTaxPrice", numType)
        dsPbst.Tables(0).Columns.Add("Job", strType)
        dsPbst.Tables(0).Columns.Add("Comment", strType)
        dsPbst.Tables(0).Columns.Add("JournalMemo", strType)
        dsPbst.Tables(0).Columns.Add("ShippingDate", Type.GetType("System.DateTime"))
        dsPbst.Tables(0).Columns.Add("TaxCode", strType)
        dsPbst.Tables(0).Columns.Add("NonGSTAmount", numType)
        dsPbst.Tables(0).Columns.Add("GSTAmount", numType)
        dsPbst.Tables(0).Columns.Add("ImportDutyAmount", strType)
        dsPbst.Tables(0).Columns.Add("FreightAmount", numType)
        dsPbst.Tables(0).Columns.Add("IncTaxFreightAmount", numType)
        dsPbst.Tables(0).Columns.Add("FreightTaxCode", strType)
        dsPbst.Tables(0).Columns.Add("FreightNonGSTAmount", strType)
        dsPbst.Tables(0).Columns.Add("FreightGSTAmount", numType)
        dsPbst.Tables(0).Columns.Add("FreightImportDutyAmount", strType)
        dsPbst.Tables(0).Columns.Add("PurchaseStatus", strType)
        dsPbst.Tables(0).Columns.Add("TermsPaymentisDue", strType)
        dsPbst.Tables(0).Columns.Add("DiscountDays", strType)
        dsPbst.Tables(0).Columns.Add("BalanceDueDays", strType)
        dsPbst.Tables(0).Columns.Add("Discount", strType)
        dsPbst.Tables(0).Columns.Add("AmountPaid", numType)
        dsPbst.Tables(0).Columns.Add("Category", strType)
        dsPbst.Tables(0).Columns.Add("CardID", strType)
        dsPbst.Tables(0).Columns.Add("RecordID", strType)
        dsPbst.Tables(0).Columns.Add("UID", numType)
        dsPbst.Tables(0).Columns.Add("Exported", Type.GetType("System.Boolean"))
        Return dsPbst
    End Function
    ''' <summary>
    ''' Follows the same pattern as AddServicePurchDSColumns, with item-level columns added.
    ''' DataTable column names must be unique, which is why the second discount column is named
    ''' Discount2.
    ''' </summary>
    Private Function AddPbstransDSColumns(ByVal dsPbst As DataSet) As DataSet
        Dim strType As Type
        Dim numType As Type
        strType = Type.GetType("System.String")
        numType = Type.GetType("System.Double")

        dsPbst.Tables(0).Columns.Add("Co./LastName", strType)
        dsPbst.Tables(0).Columns.Add("FirstName", strType)
        dsPbst.Tables(0).Columns.Add("Addr1Line1", strType)
        dsPbst.Tables(0).Columns.Add("Line2", strType)
        dsPbst.Tables(0).Columns.Add("Line3", strType)
        dsPbst.Tables(0).Columns.Add("Line4", strType)
        dsPbst.Tables(0).Columns.Add("Inclusive", strType)
        dsPbst.Tables(0).Columns.Add("Purchase#", strType)
        dsPbst.Tables(0).Columns.Add("Date", Type.GetType("System.DateTime"))
        dsPbst.Tables(0).Columns.Add("SupplierInvoice#", strType)
        dsPbst.Tables(0).Columns.Add("ShipVia", strType)
        dsPbst.Tables(0).Columns.Add("DeliveryStatus", strType)
        dsPbst.Tables(0).Columns.Add("ItemNumber", strType)
        dsPbst.Tables(0).Columns.Add("Quantity", strType)
        dsPbst.Tables(0).Columns.Add("Description", strType)
        dsPbst.Tables(0).Columns.Add("Price", numType)
        dsPbst.Tables(0).Columns.Add("IncTaxPrice", numType)
        dsPbst.Tables(0).Columns.Add("Discount", strType)
        dsPbst.Tables(0).Columns.Add("Total", strType)
        dsPbst.Tables(0).Columns.Add("IncTaxTotal", numType)
        dsPbst.Tables(0).Columns.Add("Job", strType)
        dsPbst.Tables(0).Columns.Add("Comment", strType)
        dsPbst.Tables(0).Columns.Add("JournalMemo", strType)
        dsPbst.Tables(0).Columns.Add("ShippingDate", Type.GetType("System.DateTime"))
        dsPbst.Tables(0).Columns.Add("TaxCode", strType)
        dsPbst.Tables(0).Columns.Add("NonGSTAmount", numType)
        dsPbst.Tables(0).Columns.Add("GSTAmount", numType)
        dsPbst.Tables(0).Columns.Add("ImportDutyAmount", strType)
        dsPbst.Tables(0).Columns.Add("FreightAmount", numType)
        dsPbst.Tables(0).Columns.Add("IncTaxFreightAmount", numType)
        dsPbst.Tables(0).Columns.Add("FreightTaxCode", strType)
        dsPbst.Tables(0).Columns.Add("FreightNonGSTAmount", strType)
        dsPbst.Tables(0).Columns.Add("FreightGSTAmount", numType)
        dsPbst.Tables(0).Columns.Add("FreightImportDutyAmount", strType)
        dsPbst.Tables(0).Columns.Add("PurchaseStatus", strType)
        dsPbst.Tables(0).Columns.Add("TermsPaymentisDue", strType)
        dsPbst.Tables(0).Columns.Add("DiscountDays", strType)
        dsPbst.Tables(0).Columns.Add("BalanceDueDays", strType)
        dsPbst.Tables(0).Columns.Add("Discount2", strType)
        dsPbst.Tables(0).Columns.Add("AmountPaid", numType)
        dsPbst.Tables(0).Columns.Add("Category", strType)
        dsPbst.Tables(0).Columns.Add("Order", strType)
        dsPbst.Tables(0).Columns.Add("Received", strType)
        dsPbst.Tables(0).Columns.Add("Billed", strType)
        dsPbst.Tables(0).Columns.Add("CardID", strType)
        dsPbst.Tables(0).Columns.Add("RecordID", strType)
        dsPbst.Tables(0).Columns.Add("UID", numType)
        dsPbst.Tables(0).Columns.Add("Exported", Type.GetType("System.Boolean"))
        Return dsPbst
    End Function
    ''' <summary>
    ''' After a Yes confirmation, settles every matching transaction in one update: unpaid is
    ''' zeroed, paid is set to total, and reason is stamped so reset rows can be told apart.
    ''' </summary>
    Sub ResetSupplierBalances()
        Me.Cursor = Cursors.WaitCursor
        Try
            Dim pbsLoc As String = "pbs.mdb"
            ' The update goes to pbo.mdb when the database is split, matching where the export
            ' reads the transaction table.
            If splitDB Then pbsLoc = "pbo.mdb"

            ' Declining jumps straight to return_, so the wait cursor is still restored.
            If MsgBox("Reset Supplier Balances for Date Range?", MsgBoxStyle.YesNo) = vbNo Then GoTo return_
            Dim SQL As String = ""
            Dim sPurched As String
            Dim sPurchec As String
            ' Only the date part is kept, and the month name keeps the # literals unambiguous;
            ' both ends of the range are inclusive.
            sPurched = Format(dateFrom.Value, "dd/MMM/yyyy")
            sPurchec = Format(dateTo.Value, "dd/MMM/yyyy")
            SQL = "update pbstrans set unpaid = 0, paid = total, reason = '**PBSreset' "
            SQL = SQL & "Where (pbstrans.duedate >= #" & sPurched & "#) "
            SQL = SQL & "AND (pbstrans.duedate <= #" & sPurchec & "#) "
            ' Limited to IDs starting "GI" that still owe money, are not suspended and are already
            ' exported, so unexported rows keep their balances.
            SQL = SQL & "AND (id like 'GI*') AND (unpaid <>0) and suspended = false and (exported = true)"

            Dim reply As String = ""
            reply = NetObj.UpdateSQL(SQL, DBLcn, pbsLoc, ServerIP, False, "")
            ' The update helper reports errors as text starting with "!" rather than by throwing.
            If Mid(reply, 1, 1) = "!" Then
                MsgBox("Reset Supplier Balances failed: " & reply, MsgBoxStyle.Critical)
                GoTo return_
            End If
            MsgBox("Completed... Supplier Balances Reset. " & vbCrLf & vbCrLf & "Must run Generate Statistics for changes to take effect.", MsgBoxStyle.Information)

        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Critical)
        End Try

return_:
        Me.Cursor = Cursors.Default
    End Sub

    ''' <summary>
    ''' Adds an empty mapping row for the user to fill in.
    ''' </summary>
    Private Sub btnAddLine_Click(sender As Object, e As EventArgs) Handles btnAddLine.Click
        AddGLLine("")
    End Sub

    ''' <summary>
    ''' Adds one row to the mapping table and rebinds the grid. A non-empty glLine must hold two
    ''' values separated by "|", which fill the two GL columns in order; text after a second pipe is
    ''' ignored, and without any pipe str(1) raises IndexOutOfRangeException. Empty or Nothing input
    ''' adds a blank row.
    ''' </summary>
    Sub AddGLLine(glLine As String)
        Dim currRow As DataRow
        currRow = dtXover.NewRow
        ' Lne numbers rows from 1 by taking the count before the new row is added, so the third
        ' row gets 3.
        currRow("Lne") = dtXover.Rows.Count + 1
        If glLine > "" Then
            Dim str() As String
            str = glLine.Split("|"c)
            currRow("PeachGL") = str(0)
            currRow("QuickBooksGL") = str(1)
        Else
            currRow("PeachGL") = ""
            currRow("QuickBooksGL") = ""
        End If
        dtXover.Rows.Add(currRow)
        ' Reassigning the view and the data source refreshes the grid with the new row.
        dvXover.Table = dtXover
        dgCrossOver.DataSource = dvXover
    End Sub

End Class
