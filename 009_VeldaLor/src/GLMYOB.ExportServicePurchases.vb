' Exports service purchase rows from Pbstrans into a tab-separated ItemPur.txt import file, then
' flags the exported rows so later runs skip them. ExportServicePurchases reads rows for the
' chosen date range and widens the DataSet with AddServicePurchDSColumns. It then fills the new
' columns row by row and splits the table into the file columns and a UID/Exported part. It writes
' the file and only then saves the flags. The radV19Prem setting must be the same when columns are
' added and when they are filled, because it decides whether the currency and location columns
' exist. ResetSupplierBalances marks exported rows in the same range as paid, and the cross-over
' handlers edit dtXover, which is shown through dvXover in dgCrossOver.
Option Compare Text

Imports System.IO

Partial Public Class GLMYOB
    Inherits System.Windows.Forms.UserControl

#Region "Generate Import File"

    ''' <summary>
    ''' Drives the whole export, and every exit passes through ErrorPoint so the cursor and status
    ''' icon are restored. Errors are reported in three ways: an empty result shows a status and
    ''' jumps to ErrorPoint, a "!" result shows a message, and exceptions go to the Catch.
    ''' </summary>
    Public Sub ExportServicePurchases()
        Dim sPBSdbName As String
        Dim sDBName As String
        Dim sSQL As String
        Dim dsPbstrans As DataSet

        Try
            Me.Cursor = Cursors.WaitCursor
            sPBSdbName = "pbs.mdb"
            sDBName = "pbs.mdb"
            ' When splitDB is set, Pbstrans is read from and updated in pbo.mdb, while the info
            ' table is always read from pbs.mdb.
            If splitDB = True Then sDBName = "pbo.mdb"

            '*************************** get the Pbstrans table data ***************************
            lblStatus.Text = "Reading Pbstrans Table..."
            Application.DoEvents()
            dsPbstrans = New DataSet
            Dim dsInfo As New DataSet
            Dim strDateFrom As String = ""
            Dim strDateTo As String = ""
            ' The month is written as a name inside # delimiters, so the date literal cannot be
            ' read with day and month swapped.
            strDateFrom = dateFrom.Value.Date.ToString("dd/MMM/yyyy")
            strDateTo = dateTo.Value.Date.ToString("dd/MMM/yyyy")

            'Warehouse Location address
            sSQL = ""
            sSQL = "Select Name, Address1, Address2, Address3 from info"

            ' The first row of info supplies the address lines for every exported row, so the
            ' table must hold at least one row.
            dsInfo = NetObj.GetPBSDataDS(sSQL, DBLcn, "pbs.mdb", 0, True, ServerIP, "", False, "")
            If dsInfo.Tables.Count = 0 Then MsgBox("Cannot access database...") : GoTo ErrorPoint

            'SQL for Pbstrans query
            sSQL = ""
            sSQL = "Select UID as pbsUID, Name, OrderNo, InvNo, Courier, Glcode, Subtotal, Reference, DueDate, "
            sSQL &= "GST, Freight, GST, Paid, BillTo, enteredfrom from Pbstrans "
            sSQL &= "where (GLStatus = 'pbs' or GLStatus = 'glc') and (Suspended = false) and "
            ' Both bounds are inclusive and use dates only. A due date of 31 March is therefore
            ' included when dateTo is 31 March.
            sSQL = sSQL & " (duedate >=#" & strDateFrom & "# and duedate <=#" & strDateTo & "#) "
            sSQL = sSQL + " and id like 'GI*' "
            ' With chkNoFlag ticked, rows that were already exported are selected again, which
            ' allows a re-export.
            If chkNoFlag.Checked = False Then sSQL = sSQL + "and (exported = false) "
            sSQL = sSQL + "Order by ID"
            ' Typing "sql" in the admin password box shows the final query before it runs, for
            ' checking.
            If LCase("" & txtAdminPass.Text) = "sql" Then MsgBox(sSQL, , "Export GI Services")

            dsPbstrans = NetObj.GetPBSDataDS(sSQL, DBLcn, sDBName, 0, True, ServerIP, "", False, "")
            If dsPbstrans.Tables.Count = 0 Then lblStatus.Text = "### Error accessing database..." : PictureBox3.Image = My.Resources.delete2_24 : GoTo ErrorPoint
            ' An empty result is not an error: it shows the information icon and ends without
            ' writing a file.
            If dsPbstrans.Tables(0).Rows.Count <= 0 Then lblStatus.Text = "### No data required for export..." : PictureBox3.Image = My.Resources.information_24 : GoTo ErrorPoint

            Dim rowP As DataRow
            'adjust for GST and Freight stored separately in pbstrans
            For lngP As Integer = 0 To dsPbstrans.Tables(0).Rows.Count - 1
                rowP = dsPbstrans.Tables(0).Rows(lngP)
                ' Val turns blank or null amounts into 0 before formatting, so the later
                ' arithmetic in this method always has a number to work on.
                rowP.Item("freight") = Format(Val("" & rowP.Item("freight") & ""), "#####.#0")
                rowP.Item("subtotal") = Format(Val("" & rowP.Item("subtotal") & ""), "#####.#0")
                rowP.Item("GST") = Format(Val("" & rowP.Item("GST") & ""), "#####.#0")
            Next

            '*************************** get the cross over glcodes from pbo.mdb ***************************
            Dim dtGLcrossover As New DataTable
            ' lookupGLCode reports failure through the returned table's name: a name starting with
            ' "!" is shown to the user. The Throw then sends control to the outer Catch, so no
            ' file is written.
            dtGLcrossover = lookupGLCode(dsPbstrans.Tables(0))
            If Mid(dtGLcrossover.TableName, 1, 1) = "!" Then MsgBox(dtGLcrossover.TableName, MsgBoxStyle.Exclamation) : Throw New Exception
            ' The new columns are appended after the queried columns. The trimming loops further
            ' down depend on this order.
            dsPbstrans = AddServicePurchDSColumns(dsPbstrans)

            Dim rowT As DataRow

            For lngBlank As Integer = 0 To dsPbstrans.Tables(0).Rows.Count - 1
                rowT = dsPbstrans.Tables(0).Rows(lngBlank)
                If lngBlank Mod 10 <> 0 Then lblStatus.Text = "Preparing for MYOB Format - (Line: " & lngBlank & ")" : Application.DoEvents()
                rowT.Item("Co./LastName") = Trim("" & rowT.Item("Name") & "")
                rowT.Item("FirstName") = ""
                ' The address comes from the info row, not from the supplier, so every row gets
                ' the same three lines.
                rowT.Item("Addr1Line1") = Trim("" & dsInfo.Tables(0).Rows(0)("Address1") & "")   ' takes it from the BENCH address 
                rowT.Item("Line2") = Trim("" & dsInfo.Tables(0).Rows(0)("Address2") & "")
                rowT.Item("Line3") = Trim("" & dsInfo.Tables(0).Rows(0)("Address3") & "")
                rowT.Item("Line4") = ""
                rowT.Item("Inclusive") = ""
                Dim sTmperv As String = ""
                ' With chkExOrdNo ticked, Purchase# is left blank instead of carrying the order
                ' number.
                If chkExOrdNo.Checked = False Then sTmperv = Trim("" & rowT.Item("OrderNo") & "")
                rowT.Item("Purchase#") = sTmperv
                rowT.Item("Date") = rowT.Item("DueDate")
                rowT.Item("SupplierInvoice#") = Trim("" & rowT.Item("InvNo") & "")
                rowT.Item("ShipVia") = Trim("" & rowT.Item("Courier") & "")
                rowT.Item("DeliveryStatus") = "A"
                rowT.Item("Description") = "Purchase " & rowT.Item("Date") & Trim("" & rowT.Item("Name") & "")
                Dim sAcctNum As String = Trim("" & rowT.Item("GLCode") & "")
                ' A row with no GL code falls back to the account typed in txtImportGI.
                If sAcctNum = "" Then sAcctNum = Trim("" & txtImportGI.Text & "")
                rowT.Item("Account#") = sAcctNum
                rowT.Item("Amount") = Val("" & rowT.Item("Subtotal") & "") ' amount in $ excluding Tax (includes everything else)
                rowT.Item("IncTaxPrice") = Val("" & rowT.Item("Subtotal") & "")
                ' Freight GST is taken as one tenth of Freight, so that part is removed from GST.
                ' Example: Subtotal 100, GST 12, Freight 20 gives 100 + (12 - 2) = 110.
                If rowT.Item("GST") <> 0 Then rowT.Item("IncTaxPrice") = Val("" & rowT.Item("Subtotal") & "") + (Val("" & rowT.Item("GST") & "") - (Val("" & rowT.Item("Freight") & "") / 10))
                rowT.Item("Job") = ""
                rowT.Item("Comment") = Trim("" & rowT.Item("Reference") & "")
                rowT.Item("JournalMemo") = "Purchase " & rowT.Item("Date") & Trim("" & rowT.Item("Name") & "")
                rowT.Item("ShippingDate") = rowT.Item("DueDate")
                ' A zero GST on a non-zero subtotal marks the line "FRE". Any other case,
                ' including a zero subtotal, gets "GST".
                If Val("" & rowT.Item("GST") & "") = 0 And Val("" & rowT.Item("Subtotal") & "") <> 0 Then
                    rowT.Item("TaxCode") = "FRE"
                Else
                    rowT.Item("TaxCode") = "GST"
                End If
                rowT.Item("NonGSTAmount") = 0
                ' Rows entered from "GIM" override the tax code chosen above. They are exported
                ' with no GST and no freight amounts at all.
                If Trim("" & rowT.Item("Enteredfrom") & "") = "GIM" Then ' so these are not just from the OZ warehouse
                    rowT.Item("TaxCode") = "FRE" ' for none Peach Payables must have nil GST.
                    rowT.Item("GSTAmount") = 0
                    rowT.Item("ImportDutyAmount") = ""
                    rowT.Item("FreightAmount") = 0
                    rowT.Item("IncTaxFreightAmount") = 0
                    rowT.Item("FreightTaxCode") = "FRE"
                    rowT.Item("FreightNonGSTAmount") = ""
                    rowT.Item("FreightGSTAmount") = 0
                    rowT.Item("FreightImportDutyAmount") = ""
                Else
                    ' Continuing the example, GSTAmount is 12 - 20/10 = 10, FreightAmount is 20,
                    ' IncTaxFreightAmount is 22 and FreightGSTAmount is 2.
                    rowT.Item("GSTAmount") = Val("" & rowT.Item("GST") & "") - (Val("" & rowT.Item("Freight") & "") / 10)
                    rowT.Item("ImportDutyAmount") = ""
                    rowT.Item("FreightAmount") = Val("" & rowT.Item("Freight") & "")
                    rowT.Item("IncTaxFreightAmount") = Val("" & rowT.Item("Freight") & "") * 1.1
                    rowT.Item("FreightTaxCode") = "GST"
                    rowT.Item("FreightNonGSTAmount") = ""
                    rowT.Item("FreightGSTAmount") = Val("" & rowT.Item("Freight") & "") / 10
                    rowT.Item("FreightImportDutyAmount") = ""
                End If
                rowT.Item("PurchaseStatus") = "B"
                ' These columns exist only when radV19Prem was checked as AddServicePurchDSColumns
                ' ran. Changing the option between the two calls would make this assignment fail.
                If radV19Prem.Checked = True Then
                    rowT.Item("CurrencyCode") = ""
                    rowT.Item("ExchangeRate") = ""
                End If
                rowT.Item("TermsPaymentisDue") = ""
                rowT.Item("DiscountDays") = ""
                rowT.Item("BalanceDueDays") = ""
                rowT.Item("Discount") = ""
                Dim curWork As Double = Val("" & rowT.Item("Paid") & "")
                ' chkPaidZero exports every purchase as unpaid, whatever Paid holds.
                If chkPaidZero.Checked = True Then curWork = 0.0
                rowT.Item("AmountPaid") = curWork
                rowT.Item("Category") = ""
                If radV19Prem.Checked = True Then rowT.Item("LocationID") = ""
                rowT.Item("CardID") = Trim("" & rowT.Item("BillTo") & "")
                rowT.Item("RecordID") = ""
                ' pbsUID is the query alias for UID. It is copied into the added UID column so the
                ' flag update can locate the source row.
                rowT.Item("UID") = rowT.Item("pbsUID")
                ' Exported is set only in memory here. It reaches the database only after the file
                ' has been written.
                rowT.Item("Exported") = True
            Next

            Dim dsHoldPbs As DataSet = New DataSet
            ' The copy keeps every column, so the flag data survives the column removals below
            ' that shape the file.
            dsHoldPbs = dsPbstrans.Copy    'to allow remove columns that must not be in the write
            'remove the UID and exported columns from the pbstrans datatable
            dsPbstrans.Tables(0).Columns.Remove("UID")
            dsPbstrans.Tables(0).Columns.Remove("Exported")

            ' Leading columns are dropped one at a time until Co./LastName comes first. Only the
            ' added file columns are left, now that UID and Exported are gone.
            For lngBlank As Integer = 0 To dsPbstrans.Tables(0).Columns.Count - 1
                dsPbstrans.Tables(0).Columns.Remove(dsPbstrans.Tables(0).Columns(0).ColumnName)
                If dsPbstrans.Tables(0).Columns(0).ColumnName = "Co./LastName" Then Exit For
            Next

            lblStatus.Text = "Updating GLTrn Exported Flag..."
            Application.DoEvents()
            ' The copy is trimmed from the front until UID leads, which leaves only UID and
            ' Exported to send back.
            For lngBlank As Integer = 0 To dsHoldPbs.Tables(0).Columns.Count - 1
                dsHoldPbs.Tables(0).Columns.Remove(dsHoldPbs.Tables(0).Columns(0).ColumnName)
                If dsHoldPbs.Tables(0).Columns(0).ColumnName = "UID" Then Exit For
            Next

            '*************************** set other pbstrans Exported = true ***************************

            Dim blnFaulted As Boolean = True
            Dim sDX As String = ""
            '*************************** Write the Pbstrans to ItemPur.txt - GI services only ***************************
            lblStatus.Text = "Writing ItemPur.txt File... " 'status updater
            Application.DoEvents()

            ' The file name is fixed, and FileMode.Create overwrites any ItemPur.txt left in the
            ' folder by an earlier run.
            Dim sFileToWrite As String = Trim(txtExportFolder.Text) & "/" & "ItemPur.txt"
            Dim fs As FileStream = New FileStream(sFileToWrite, FileMode.Create, FileAccess.ReadWrite, FileShare.ReadWrite)
            Dim srWriter As StreamWriter = New StreamWriter(fs)
            ' The Finally closes the writer even when a row fails to write. The exception then
            ' reaches the outer Catch, so the flags are never saved for a partial file.
            Try
            Dim stXtraLine As String = ""

            ' The header row holds the column names in table order, each followed by a tab.
            For lngBlank As Integer = 0 To dsPbstrans.Tables(0).Columns.Count - 1
                stXtraLine = stXtraLine & dsPbstrans.Tables(0).Columns(lngBlank).ColumnName & Chr(9)
            Next
            srWriter.WriteLine(stXtraLine)

            For lngBlank As Integer = 0 To dsPbstrans.Tables(0).Rows.Count - 1
                Dim rowW As DataRow = dsPbstrans.Tables(0).Rows(lngBlank)
                stXtraLine = ""
                If lngBlank Mod 10 <> 0 Then lblStatus.Text = "Writing ItemPur.txt File - (Line: " & lngBlank & ")" : Application.DoEvents()
                For lngCount As Integer = 0 To dsPbstrans.Tables(0).Columns.Count - 1
                    ' Each value is trimmed and tab-terminated. Null values become empty strings
                    ' through the concatenation with "".
                    stXtraLine = stXtraLine & Trim(dsPbstrans.Tables(0).Rows(lngBlank).Item(lngCount) & "") & Chr(9)
                Next
                ' Trim removes the trailing tab left by the column loop.
                srWriter.WriteLine(Trim(stXtraLine) & vbCrLf)
                stXtraLine = ""
            Next
            Finally
                srWriter.Close()
            End Try
            ' The Exported flag is saved once the file is written, so a failed write leaves the
            ' rows for the next run.
            sDX = NetObj.CreateDXFromDataSet(dsHoldPbs)
            ' Only UID and Exported are sent, so the update touches nothing else in the Pbstrans
            ' rows.
            Dim sMsg As String = NetObj.UpdatePbsDataDX(sDX, "PBSTRANS", DBLcn, sDBName, ServerIP, False, "")
            ' A result starting with ! signals failure; nothing is flagged then.
            If Mid(sMsg, 1, 1) = "!" Then
                MsgBox("Upating the 'Exported' Flag in Pbstrans failed... rerun export. ##ErrorMsg: " & sMsg, MsgBoxStyle.Exclamation)
                lblStatus.Text = ">>> Export Failed, Try again..."  'status updater
                Application.DoEvents()
                GoTo ErrorPoint
            Else
                blnFaulted = False
            End If
            lblStatus.Text = ">>> Purchases Export Completed" : PictureBox3.Image = My.Resources.check3_24
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation)
            PictureBox3.Image = My.Resources.delete2_24
        End Try

' Reached after success, after a GoTo from any early stop, and after the Catch. In every case the
' icon is shown and the normal cursor is restored.
ErrorPoint:
        PictureBox3.Visible = True
        Me.Cursor = Cursors.Default
        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Adds the import columns in the exact order they will appear in the file, after the queried
    ''' columns. Two further columns, UID and Exported, are added last so they can be split off. The
    ''' currency and location columns depend on radV19Prem at the time of the call.
    ''' </summary>
    Private Function AddServicePurchDSColumns(ByVal dsPbst As DataSet) As DataSet
        Dim aString As Type = Type.GetType("System.String")
        Dim aDouble As Type = Type.GetType("System.Double")

        dsPbst.Tables(0).Columns.Add("Co./LastName", aString)   'Name
        dsPbst.Tables(0).Columns.Add("FirstName", aString)
        dsPbst.Tables(0).Columns.Add("Addr1Line1", aString)
        dsPbst.Tables(0).Columns.Add("Line2", aString)
        dsPbst.Tables(0).Columns.Add("Line3", aString)
        dsPbst.Tables(0).Columns.Add("Line4", aString)
        dsPbst.Tables(0).Columns.Add("Inclusive", aString)

        dsPbst.Tables(0).Columns.Add("Purchase#", aString)  ' OrderNo
        dsPbst.Tables(0).Columns.Add("Date", Type.GetType("System.DateTime"))
        dsPbst.Tables(0).Columns.Add("SupplierInvoice#", aString)
        dsPbst.Tables(0).Columns.Add("ShipVia", aString)
        dsPbst.Tables(0).Columns.Add("DeliveryStatus", aString)
        dsPbst.Tables(0).Columns.Add("Description", aString)

        dsPbst.Tables(0).Columns.Add("Account#", aString)
        dsPbst.Tables(0).Columns.Add("Amount", aDouble)
        dsPbst.Tables(0).Columns.Add("IncTaxPrice", aDouble)
        dsPbst.Tables(0).Columns.Add("Job", aString)
        dsPbst.Tables(0).Columns.Add("Comment", aString)
        dsPbst.Tables(0).Columns.Add("JournalMemo", aString)
        dsPbst.Tables(0).Columns.Add("ShippingDate", Type.GetType("System.DateTime"))
        dsPbst.Tables(0).Columns.Add("TaxCode", aString)
        dsPbst.Tables(0).Columns.Add("NonGSTAmount", aDouble)
        dsPbst.Tables(0).Columns.Add("GSTAmount", aDouble)
        dsPbst.Tables(0).Columns.Add("ImportDutyAmount", aString)
        dsPbst.Tables(0).Columns.Add("FreightAmount", aDouble)
        dsPbst.Tables(0).Columns.Add("IncTaxFreightAmount", aDouble)
        dsPbst.Tables(0).Columns.Add("FreightTaxCode", aString)
        dsPbst.Tables(0).Columns.Add("FreightNonGSTAmount", aString)
        dsPbst.Tables(0).Columns.Add("FreightGSTAmount", aDouble)
        dsPbst.Tables(0).Columns.Add("FreightImportDutyAmount", aString)
        dsPbst.Tables(0).Columns.Add("PurchaseStatus", aString)
        If radV19Prem.Checked = True Then
            dsPbst.Tables(0).Columns.Add("CurrencyCode", aString)
            dsPbst.Tables(0).Columns.Add("ExchangeRate", aString)
        End If
        dsPbst.Tables(0).Columns.Add("TermsPaymentisDue", aString)
        dsPbst.Tables(0).Columns.Add("DiscountDays", aString)
        dsPbst.Tables(0).Columns.Add("BalanceDueDays", aString)
        dsPbst.Tables(0).Columns.Add("Discount", aString)
        dsPbst.Tables(0).Columns.Add("AmountPaid", aDouble)
        dsPbst.Tables(0).Columns.Add("Category", aString)
        If radV19Prem.Checked = True Then dsPbst.Tables(0).Columns.Add("LocationID", aString)
        dsPbst.Tables(0).Columns.Add("CardID", aString)
        dsPbst.Tables(0).Columns.Add("RecordID", aString)

        'extra columns not to be exported to MYOB but used in updating the Exported flag as set
        dsPbst.Tables(0).Columns.Add("UID", aDouble)
        dsPbst.Tables(0).Columns.Add("Exported", Type.GetType("System.Boolean"))
        Return dsPbst
    End Function

    ''' <summary>
    ''' Builds the item-purchase layout with item, quantity, price and total columns plus Order,
    ''' Received and Billed. It ends with UID and Exported in the same way, so the same trimming
    ''' steps would apply. Discount2 keeps the second discount column apart from the first, since a
    ''' DataTable cannot hold two columns with the same name.
    ''' </summary>
    Private Function AddPbstransDSColumns(ByVal dsPbst As DataSet) As DataSet
        Dim aString As Type = Type.GetType("System.String")
        Dim aDouble As Type = Type.GetType("System.Double")

        dsPbst.Tables(0).Columns.Add("Co./LastName", aString)   'Name
        dsPbst.Tables(0).Columns.Add("FirstName", aString)
        dsPbst.Tables(0).Columns.Add("Addr1Line1", aString)
        dsPbst.Tables(0).Columns.Add("Line2", aString)
        dsPbst.Tables(0).Columns.Add("Line3", aString)
        dsPbst.Tables(0).Columns.Add("Line4", aString)
        dsPbst.Tables(0).Columns.Add("Inclusive", aString)

        dsPbst.Tables(0).Columns.Add("Purchase#", aString)  ' OrderNo
        dsPbst.Tables(0).Columns.Add("Date", Type.GetType("System.DateTime"))
        dsPbst.Tables(0).Columns.Add("SupplierInvoice#", aString)
        dsPbst.Tables(0).Columns.Add("ShipVia", aString)
        dsPbst.Tables(0).Columns.Add("DeliveryStatus", aString)
        dsPbst.Tables(0).Columns.Add("ItemNumber", aString)
        dsPbst.Tables(0).Columns.Add("Quantity", aString)
        dsPbst.Tables(0).Columns.Add("Description", aString)

        dsPbst.Tables(0).Columns.Add("Price", aDouble)
        dsPbst.Tables(0).Columns.Add("IncTaxPrice", aDouble)
        dsPbst.Tables(0).Columns.Add("Discount", aString)
        dsPbst.Tables(0).Columns.Add("Total", aString)
        dsPbst.Tables(0).Columns.Add("IncTaxTotal", aDouble)
        dsPbst.Tables(0).Columns.Add("Job", aString)
        dsPbst.Tables(0).Columns.Add("Comment", aString)
        dsPbst.Tables(0).Columns.Add("JournalMemo", aString)
        dsPbst.Tables(0).Columns.Add("ShippingDate", Type.GetType("System.DateTime"))
        dsPbst.Tables(0).Columns.Add("TaxCode", aString)
        dsPbst.Tables(0).Columns.Add("NonGSTAmount", aDouble)
        dsPbst.Tables(0).Columns.Add("GSTAmount", aDouble)
        dsPbst.Tables(0).Columns.Add("ImportDutyAmount", aString)
        dsPbst.Tables(0).Columns.Add("FreightAmount", aDouble)
        dsPbst.Tables(0).Columns.Add("IncTaxFreightAmount", aDouble)
        dsPbst.Tables(0).Columns.Add("FreightTaxCode", aString)
        dsPbst.Tables(0).Columns.Add("FreightNonGSTAmount", aString)
        dsPbst.Tables(0).Columns.Add("FreightGSTAmount", aDouble)
        dsPbst.Tables(0).Columns.Add("FreightImportDutyAmount", aString)
        dsPbst.Tables(0).Columns.Add("PurchaseStatus", aString)
        dsPbst.Tables(0).Columns.Add("TermsPaymentisDue", aString)
        dsPbst.Tables(0).Columns.Add("DiscountDays", aString)
        dsPbst.Tables(0).Columns.Add("BalanceDueDays", aString)
        dsPbst.Tables(0).Columns.Add("Discount2", aString)
        dsPbst.Tables(0).Columns.Add("AmountPaid", aDouble)
        dsPbst.Tables(0).Columns.Add("Category", aString)
        dsPbst.Tables(0).Columns.Add("Order", aString)
        dsPbst.Tables(0).Columns.Add("Received", aString)
        dsPbst.Tables(0).Columns.Add("Billed", aString)
        dsPbst.Tables(0).Columns.Add("CardID", aString)
        dsPbst.Tables(0).Columns.Add("RecordID", aString)

        'extra columns not to be exported to MYOB but used in updating the Exported flag as set
        dsPbst.Tables(0).Columns.Add("UID", aDouble)
        dsPbst.Tables(0).Columns.Add("Exported", Type.GetType("System.Boolean"))

        Return dsPbst
    End Function

#End Region

#Region "Reset Supplier Balances"
    ''' <summary>
    ''' Asks for confirmation, then runs one update over the dateFrom to dateTo range.
    ''' </summary>
    Public Sub ResetSupplierBalances()
        Me.Cursor = Cursors.WaitCursor
        Try
            Dim SQL As String
            Dim strDateFrom As String
            Dim strDateTo As String
            Dim sMsg As String
            Dim sDBName As String = "pbs.mdb"
            If splitDB = True Then sDBName = "pbo.mdb"

            If MsgBox("Reset Supplier Balances for Date Range?", MsgBoxStyle.YesNo) = MsgBoxResult.No Then GoTo ErrorPoint

            SQL = ""
            strDateFrom = Format(dateFrom.Value, "dd/MMM/yyyy")
            strDateTo = Format(dateTo.Value, "dd/MMM/yyyy")

            ' Each matching row is marked fully paid, with paid set to total, and tagged in reason
            ' so the reset rows can be picked out later.
            SQL = "update pbstrans set unpaid = 0, paid = total, reason = '**PBSreset' "
            SQL = SQL & "Where (pbstrans.duedate >= #" & strDateFrom & "#) "
            SQL = SQL & "AND (pbstrans.duedate <= #" & strDateTo & "#) "
            ' Only rows that were already exported, are not suspended and still show an unpaid
            ' amount are changed. Running the reset twice therefore changes nothing the second
            ' time.
            SQL = SQL & "AND (id like 'GI*') AND (unpaid <>0) and suspended = false and (exported = true)"

            sMsg = ""
            sMsg = NetObj.UpdateSQL(SQL, DBLcn, sDBName, ServerIP, False, "")
            ' A reply starting with "!" is an error message from the update, and the success
            ' message is skipped.
            If Mid(sMsg, 1, 1) = "!" Then MsgBox("Reset Supplier Balances failed: " & sMsg, MsgBoxStyle.Critical) : GoTo ErrorPoint
            MsgBox("Completed... Supplier Balances Reset. " & vbCrLf & vbCrLf & "Must run Generate Statistics for changes to take effect.", MsgBoxStyle.Information)

        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Critical)
        End Try

ErrorPoint:
        Me.Cursor = Cursors.Default
    End Sub
#End Region

#Region "GL Cross Over"

    Private Sub btnAddLine_Click(sender As Object, e As EventArgs) Handles btnAddLine.Click
        AddGLLine("")
    End Sub

    ''' <summary>
    ''' Appends one row to dtXover and rebinds the grid to show it. A non-empty glLine must hold two
    ''' codes separated by "|", as in "A|B", which fill PeachGL and MYOBGL. An empty glLine adds a
    ''' blank row.
    ''' </summary>
    Public Sub AddGLLine(ByVal glLine As String)
        Dim drw As DataRow = dtXover.NewRow
        ' Lne is 1-based and continues from the current row count, so a table of three rows gets 4
        ' for the new line.
        drw.Item("Lne") = dtXover.Rows.Count + 1
        If glLine > "" Then
            Dim gls() As String = glLine.Split("|"c)
            drw.Item("PeachGL") = gls(0)
            drw.Item("MYOBGL") = gls(1)
        Else
            drw.Item("PeachGL") = ""
            drw.Item("MYOBGL") = ""
        End If
        dtXover.Rows.Add(drw)
        dvXover.Table = dtXover
        dgCrossOver.DataSource = dvXover
    End Sub

    Private Sub btnDelLine_Click(sender As Object, e As EventArgs) Handles btnDelLine.Click
        If dvXover.Count > 0 Then
            If MsgBox("Delete Selected Line..?", MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then
                ' The grid's current row index is used as the view index, which assumes the grid
                ' shows dvXover in its own order.
                dvXover.Delete(dgCrossOver.CurrentCell.RowIndex)
                'Line Legend Renumbering
                Dim l As Integer
                For l = 0 To dtXover.Rows.Count - 1
                    dtXover.Rows(l)("Lne") = l + 1
                Next
            End If
        End If
    End Sub

    ''' <summary>
    ''' Saving is handed entirely to updateCrossOver, using the rows currently in dtXover.
    ''' </summary>
    Private Sub btnSaveGLCodes_Click(sender As Object, e As EventArgs) Handles btnSaveGLCodes.Click
        updateCrossOver()
    End Sub

#End Region

End Class
