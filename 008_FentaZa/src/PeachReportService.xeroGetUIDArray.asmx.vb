' Builds the work plan for a Xero export run. It queries the local ledger and transaction tables
' for work that still needs posting, cuts that work into batches, and returns everything as one
' serialized list of groups; each batch is tagged with the name of the posting function that
' should process it. Plain, CI and GIM journals share one "Journal" group, and purchase invoices
' and credits form a "Purchase" group. Account invoices, account credits and cash-sale dates form
' a "Sale" group, and receipts are fetched straight from the Xero Payments API. Every local query
' shares the same due-date window and exported-flag filter, and every failure comes back as a
' string starting with "!" instead of an exception.
Option Compare Text

Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Web
Imports System.Web.HttpContext
Imports System.Security.Cryptography.Pkcs
Imports System.Net.Mail

Imports GemBox.Spreadsheet
Imports PeachOnlineServer
Imports System.Web.Script.Serialization
Imports PeachOnlineServerBackG
Imports System.Net.Http

Partial Public Class PeachReportService
    Inherits System.Web.UI.Page


    ''' <summary>
    ''' Returns either a serialized List(Of XeroUIDArrayList) or an error string starting with "!",
    ''' so callers must check that first character before deserializing. The export flags in params
    ''' decide which sections run, but the Journal group is always added. A call with every flag off
    ''' therefore still returns one Journal entry with zero counts. Sections run in a fixed order,
    ''' and the first failing query ends the whole call and discards any groups already built.
    ''' </summary>
    Private Function xeroGetUIDArray(ByVal params As Models.XeroPBSParams) As String

        ' funcName is the prefix on every log line and error message written here, so log entries
        ' and returned errors can be traced to this function.
        Dim funcName As String = "XeroGetUIDArray"
        Try

            ' Both lookups are read only from row 0 of table 0. An empty result makes the indexing
            ' below throw, and the Catch turns that into a "!" error string.
            Dim controlGLCodes As System.Data.DataSet = getControlGLCodes(params)
            Dim paysetup As System.Data.DataSet = getInfoFields(params)

            ' Single quotes are doubled because these codes are spliced into quoted SQL literals
            ' below; an apostrophe in a code would otherwise close the literal early. The
            ' StockCtrl and StockVarCtrl values select the CI journal lines.
            Dim debtorsCtrl As String = Replace(xTrim(controlGLCodes.Tables(0).Rows(0)("StockCtrl")), "'", "''")
            Dim creditorsCtrl As String = Replace(xTrim(controlGLCodes.Tables(0).Rows(0)("StockVarCtrl")), "'", "''")
            ' The ImportClearingCtrl value is used only by the GIM journal section, with the same
            ' quote doubling.
            Dim invClearingCtrl As String = Replace(xTrim(controlGLCodes.Tables(0).Rows(0)("ImportClearingCtrl")), "'", "''")

            ' When the caller gives no full date range, this date is the lower bound for every
            ' query. A value that DateTime.Parse cannot read throws, and the Catch ends the call.
            Dim periodDateLocked As DateTime = DateTime.Parse(xTrim(paysetup.Tables(0).Rows(0)("DateLocked")))

            ' When true, the purchase and sales sections read pbo.mdb and pbo.Pbstrans instead of
            ' pbs.mdb and Pbstrans. It stays False when the setup table has no rows.
            Dim activated999 As Boolean = False
            If (paysetup.Tables.Count > 0) And (paysetup.Tables(0).Rows.Count > 0) Then
                activated999 = xTrue(paysetup.Tables(0).Rows(0)("activated999"))
            End If

            ' Groups are added in this order: Journal, then Purchase, Sale and Receipt as their
            ' flags allow. The whole list is serialized as the result.
            Dim uidArrayListColl As New List(Of Models.XeroUIDArrayList)

            ' Collects up to three batch arrays (plain, CI and GIM journals) and sums their
            ' counts. maxRecs records the slice size used when cutting those arrays.
            Dim journalArray As New Models.XeroUIDArrayList
            journalArray.type = "Journal"
            journalArray.maxRecs = params.maxJournalRecs

            Dim fromDateStr As String = ""
            Dim toDateStr As String = ""

            ' Dates are written as dd/MMM/yyyy inside #...# literals. For example, day 5 of March
            ' becomes 05/Mar/ followed by the year. The month abbreviation comes from the current
            ' culture because no format provider is passed.
            Dim periodLockedDateStr As String = periodDateLocked.ToString("dd/MMM/yyyy")

            ' A range is used only when both ends are non-blank. If either end is missing, every
            ' query falls back to due dates on or after the locked date with no upper bound.
            If (xTrim(params.fromDate) > "") And (xTrim(params.toDate) > "") Then
                fromDateStr = DateTime.Parse(params.fromDate).ToString("dd/MMM/yyyy")
                toDateStr = DateTime.Parse(params.toDate).ToString("dd/MMM/yyyy")
            End If

            If params.exportJournals Then

                ' Ordinary journals are the distinct journal ids that have a non-zero line. CI
                ' lines are excluded here because the CI and GIM sections pick them up.
                Dim sqlStr As String = "Select distinct id from GLTRN"

                If (xTrim(params.fromDate) > "") And (xTrim(params.toDate) > "") Then
                    sqlStr &= " where (duedate >=#" & fromDateStr & "# and duedate <=#" & toDateStr & "#) "
                Else
                    sqlStr &= " where (duedate >=#" & periodLockedDateStr & "#) "
                End If

                sqlStr &= " and (credit <> 0 or Debit <> 0) "
                sqlStr &= " and (TrnType <> 'CI') "

                ' Lines referenced 'Daily Sales' are excluded whenever the Sale group is also
                ' being built. CR lines are excluded whenever receipts are imported from Xero.
                If params.exportSales Then
                    sqlStr &= " and (reference <> 'Daily Sales') " 'covers us for exported flag
                End If

                If params.importCR Then
                    sqlStr &= " and (trntype <> 'CR') " 'covers us for exported flag
                End If

                ' bypassExportFlag lets rows that are already exported be selected again.
                ' Otherwise only rows with exported = false qualify, and every query below follows
                ' the same rule.
                If Not params.bypassExportFlag Then
                    sqlStr &= "and (exported = false) "
                End If

                ' The ordering matters because the slicing below takes every Nth row as a
                ' boundary. Those boundaries are only ascending if the rows are sorted by id.
                sqlStr &= "order by id "

                addToIntegrationLogFile(funcName & " : JournalSQL = " & sqlStr)

                Dim idArrayds As New System.Data.DataSet
                ' GetPBSDataDS reports failure through a DataSetName beginning with "!" rather
                ' than by throwing, so every call is followed by this check.
                idArrayds = NetObj.GetPBSDataDS(sqlStr, params.dbLocation, params.db, Nothing, True, params.serverIP, "", False, "")

                If idArrayds.DataSetName.StartsWith("!") Then
                    Return "!" & funcName & " : Failed getting Journals ID array - " & idArrayds.DataSetName
                End If

                addToIntegrationLogFile(funcName & " : Journals IDArray Success")

                ' The count repeats the id query's filters but counts uid, meaning individual
                ' lines rather than distinct journal ids. The two queries must keep identical
                ' filters, or recordCount and idCount will describe different sets.
                Dim countStr As String = "select count(uid) as recordCount from GLTRN "

                If (xTrim(params.fromDate) > "") And (xTrim(params.toDate) > "") Then
                    countStr &= " where (duedate >=#" & fromDateStr & "# and duedate <=#" & toDateStr & "#) "
                Else
                    countStr &= " where (duedate >=#" & periodLockedDateStr & "#) "
                End If

                countStr &= " and (credit <> 0 or Debit <> 0) "
                countStr &= " and (TrnType <> 'CI') "
                If params.exportSales Then
                    countStr &= " and (reference <> 'Daily Sales') " 'covers us for exported flag
                End If

                If params.importCR Then
                    countStr &= " and (trntype <> 'CR') " 'covers us for exported flag
                End If

                If Not params.bypassExportFlag Then
                    countStr &= "and (exported = false) "
                End If

                Dim countDS As New System.Data.DataSet
                countDS = NetObj.GetPBSDataDS(countStr, params.dbLocation, params.db, Nothing, True, params.serverIP, "", False, "")

                If countDS.DataSetName.StartsWith("!") Then
                    Return "!" & funcName & " : Failed getting Journals Count - " & countDS.DataSetName
                End If

                ' The column is read as "RecordCount" while the alias is recordCount. DataRow name
                ' lookup falls back to a case-insensitive match, so the value is still found.
                Dim recordCount As Integer = xVal(countDS.Tables(0).Rows(0)("RecordCount"))

                addToIntegrationLogFile(funcName & " : Journals Count Success (" & recordCount & ")")

                ' uidArrMain holds batch boundaries, not the full id list.
                Dim uidArrMain As New List(Of String)
                Dim uidArrList As New Models.XeroUIDArray
                uidArrList.funcName = "xeropostjournals"

                ' The list always starts with a blank entry. An empty result is therefore [""],
                ' and uidArrayCount includes this blank.
                uidArrMain.Add("")

                ' There are three shapes. No ids gives [""]. Up to maxJournalRecs ids gives ["",
                ' lastId]. More ids give the blank, every maxJournalRecs-th id, and then the last
                ' id.
                If idArrayds.Tables(0).Rows.Count = 0 Then    'blank array

                    uidArrList.uidArray = uidArrMain.ToArray

                ElseIf idArrayds.Tables(0).Rows.Count <= params.maxJournalRecs Then

                    ' Only the last id is kept because a single batch needs just its upper bound.
                    ' The ID value enters the List(Of String) by implicit conversion.
                    uidArrMain.Add(idArrayds.Tables(0).Rows(idArrayds.Tables(0).Rows.Count - 1)("ID"))

                    uidArrList.uidArray = uidArrMain.ToArray

                Else 'we have multiples 
                    ' Example with maxJournalRecs = 100: 250 ids give rows 0, 100 and 200 plus row
                    ' 249, so the array is ["", id0, id100, id200, id249] with a count of 5. With
                    ' 101 ids, row 100 is both a multiple and the last row, so its id appears
                    ' twice. A maxJournalRecs of 0 with any ids reaches this loop, and Mod by zero
                    ' throws.
                    For c As Integer = 0 To idArrayds.Tables(0).Rows.Count - 1

                        If (c Mod params.maxJournalRecs = 0) Then

                            Dim dr1 As DataRow = idArrayds.Tables(0).Rows(c)

                            uidArrMain.Add(dr1("ID"))

                        End If
                    Next
                    uidArrMain.Add(idArrayds.Tables(0).Rows(idArrayds.Tables(0).Rows.Count - 1)("ID"))

                    uidArrList.uidArray = uidArrMain.ToArray

                End If

                ' The count includes the leading blank, so one non-empty batch reports 2.
                uidArrList.uidArrayCount = uidArrMain.Count

                ' These totals add up across the plain, CI and GIM sections, so they describe the
                ' whole Journal group.
                journalArray.uidArrayCount += uidArrMain.Count
                journalArray.uidArrayCollection.Add(uidArrList)
                journalArray.recordCount += recordCount
                ' idCount counts distinct journal ids, while recordCount counts lines.
                journalArray.idCount += idArrayds.Tables(0).Rows.Count 'no of separate id's.

            End If

            ' CI journals are controlled by the purchases flag, not the journals flag. They are
            ' the CI lines posted to either of the two control codes.
            If params.exportPurchases Then

                Dim sqlStr As String = "Select distinct id from GLTRN "
                If (xTrim(params.fromDate) > "") And (xTrim(params.toDate) > "") Then
                    sqlStr &= "where (duedate >=#" & fromDateStr & "# and duedate <=#" & toDateStr & "#) "
                Else
                    sqlStr &= "where (duedate >=#" & periodLockedDateStr & "#) "
                End If
                sqlStr &= "and (credit <> 0 or Debit <> 0) "

                ' With glDivision set, the Access-style pattern 'code.*' matches the control code
                ' followed by a dot and any suffix, so a bare code without a dot does not match.
                ' Without glDivision, only an exact code matches.
                If params.glDivision Then 'action any division change.
                    sqlStr &= "and (GLCode like '" & debtorsCtrl & ".*' or GLCode like '" & creditorsCtrl & ".*') and TrnType = 'CI'  "
                Else
                    sqlStr &= "and (GLCode = '" & debtorsCtrl & "' or GLCode = '" & creditorsCtrl & "') and TrnType = 'CI'  "
                End If

                If Not params.bypassExportFlag Then
                    sqlStr &= "and (exported = false) "
                End If
                sqlStr &= " order by id "

                addToIntegrationLogFile(funcName & " : CIJournalSQL = " & sqlStr)

                Dim idArrayds As New System.Data.DataSet
                ' This uses the same data call and the same "!"-prefixed DataSetName failure
                ' convention as the plain journals.
                idArrayds = NetObj.GetPBSDataDS(sqlStr, params.dbLocation, params.db, Nothing, True, params.serverIP, "", False, "")

                If idArrayds.DataSetName.StartsWith("!") Then
                    Return "!" & funcName & " : Failed getting CI Journals - " & idArrayds.DataSetName
                End If

                addToIntegrationLogFile(funcName & " : CI Journals IDArray Success")

                ' This count must keep the same filters as the CI id query above, including the
                ' glDivision branch.
                Dim countStr As String = "select count(uid) as recordCount from GLTRN "
                If (xTrim(params.fromDate) > "") And (xTrim(params.toDate) > "") Then
                    countStr &= "where (duedate >=#" & fromDateStr & "# and duedate <=#" & toDateStr & "#) "
                Else
                    countStr &= "where (duedate >=#" & periodLockedDateStr & "#) "
                End If
                countStr &= "and (credit <> 0 or Debit <> 0) "

                If params.glDivision Then 'action any division change.
                    countStr &= "and (GLCode like '" & debtorsCtrl & ".*' or GLCode like '" & creditorsCtrl & ".*') and TrnType = 'CI'  "
                Else
                    countStr &= "and (GLCode = '" & debtorsCtrl & "' or GLCode = '" & creditorsCtrl & "') and TrnType = 'CI'  "
                End If


                If Not params.bypassExportFlag Then
                    countStr &= "and (exported = false) "
                End If

                Dim countDS As New System.Data.DataSet
                countDS = NetObj.GetPBSDataDS(countStr, params.dbLocation, params.db, Nothing, True, params.serverIP, "", False, "")

                If countDS.DataSetName.StartsWith("!") Then
                    Return "!" & funcName & " : Failed getting CI Journals Count - " & countDS.DataSetName
                End If

                Dim recordCount As Integer = xVal(countDS.Tables(0).Rows(0)("RecordCount"))

                addToIntegrationLogFile(funcName & " : CI Journals Count Success (" & recordCount & ")")

                Dim uidArrMain As New List(Of String)
                Dim uidArrList As New Models.XeroUIDArray
                ' Batches are sliced exactly like plain journals, still using maxJournalRecs, and
                ' tagged xeropostcijournals.
                uidArrList.funcName = "xeropostcijournals"

                uidArrMain.Add("")

                If idArrayds.Tables(0).Rows.Count = 0 Then    'blank array

                    uidArrList.uidArray = uidArrMain.ToArray

                ElseIf idArrayds.Tables(0).Rows.Count <= params.maxJournalRecs Then

                    uidArrMain.Add(idArrayds.Tables(0).Rows(idArrayds.Tables(0).Rows.Count - 1)("ID"))

                    uidArrList.uidArray = uidArrMain.ToArray

                Else 'we have multiples 
                    For c As Integer = 0 To idArrayds.Tables(0).Rows.Count - 1

                        If (c Mod params.maxJournalRecs = 0) Then

                            Dim dr1 As DataRow = idArrayds.Tables(0).Rows(c)

                            uidArrMain.Add(dr1("ID"))

                        End If
                    Next
                    uidArrMain.Add(idArrayds.Tables(0).Rows(idArrayds.Tables(0).Rows.Count - 1)("ID"))

                    uidArrList.uidArray = uidArrMain.ToArray

                End If

                uidArrList.uidArrayCount = uidArrMain.Count

                ' These amounts are added to the totals already built by the plain journal
                ' section.
                journalArray.uidArrayCount += uidArrMain.Count
                journalArray.uidArrayCollection.Add(uidArrList)
                journalArray.recordCount += recordCount
                journalArray.idCount += idArrayds.Tables(0).Rows.Count 'no of separate id's

            End If

            ' GIM journals need both flags. They select CI lines on the import clearing code
            ' instead of the two codes used by the CI section.
            If params.exportGIM And params.exportPurchases Then

                Dim sqlStr As String = "Select distinct ID from GLTRN "
                If (xTrim(params.fromDate) > "") And (xTrim(params.toDate) > "") Then
                    sqlStr &= "where (duedate >=#" & fromDateStr & "# and duedate <=#" & toDateStr & "#) "
                Else
                    sqlStr &= "where (duedate >=#" & periodLockedDateStr & "#) "
                End If
                sqlStr &= "and (credit <> 0 or Debit <> 0) "

                If params.glDivision Then 'action any division change.
                    ' The same glDivision pattern rule applies as in the CI section: 'code.*'
                    ' requires a dot after the code.
                    sqlStr &= "and (GLCode like '" & invClearingCtrl & ".*') and TrnType = 'CI'  "
                Else
                    sqlStr &= "and (GLCode = '" & invClearingCtrl & "') and TrnType = 'CI'  "
                End If

                If Not params.bypassExportFlag Then
                    sqlStr &= "and (exported = false) "
                End If
                sqlStr &= " order by id "

                addToIntegrationLogFile(funcName & " : GIM Journal SQL = " & sqlStr)

                Dim idArrayds As New System.Data.DataSet
                idArrayds = NetObj.GetPBSDataDS(sqlStr, params.dbLocation, params.db, Nothing, True, params.serverIP, "", False, "")

                If idArrayds.DataSetName.StartsWith("!") Then
                    Return "!" & funcName & " : Failed getting GIM Journals  - " & idArrayds.DataSetName
                End If

                addToIntegrationLogFile(funcName & " : GIM Journal Array Success")

                ' This count mirrors the GIM id query's filters.
                Dim countStr As String = "select count(uid) as recordCount from GLTRN "
                If (xTrim(params.fromDate) > "") And (xTrim(params.toDate) > "") Then
                    countStr &= "where (duedate >=#" & fromDateStr & "# and duedate <=#" & toDateStr & "#) "
                Else
                    countStr &= "where (duedate >=#" & periodLockedDateStr & "#) "
                End If
                countStr &= "and (credit <> 0 or Debit <> 0) "
                If params.glDivision Then 'action any division change.
                    countStr &= "and (GLCode like '" & invClearingCtrl & ".*') and TrnType = 'CI'  "
                Else
                    countStr &= "and (GLCode = '" & invClearingCtrl & "') and TrnType = 'CI'  "
                End If


                If Not params.bypassExportFlag Then
                    countStr &= "and (exported = false) "
                End If

                Dim countDS As New System.Data.DataSet
                countDS = NetObj.GetPBSDataDS(countStr, params.dbLocation, params.db, Nothing, True, params.serverIP, "", False, "")

                If countDS.DataSetName.StartsWith("!") Then
                    Return "!" & funcName & " : Failed getting GIM Journals Count - " & countDS.DataSetName
                End If

                Dim recordCount As Integer = xVal(countDS.Tables(0).Rows(0)("RecordCount"))

                addToIntegrationLogFile(funcName & " : GIM Journals Count Success (" & recordCount & ")")

                Dim uidArrMain As New List(Of String)
                Dim uidArrList As New Models.XeroUIDArray
                ' Tagged xeropostgimjournals and sliced like the other journal arrays.
                uidArrList.funcName = "xeropostgimjournals"

                uidArrMain.Add("")

                If idArrayds.Tables(0).Rows.Count = 0 Then    'blank array

                    uidArrList.uidArray = uidArrMain.ToArray

                ElseIf idArrayds.Tables(0).Rows.Count <= params.maxJournalRecs Then

                    uidArrMain.Add(idArrayds.Tables(0).Rows(idArrayds.Tables(0).Rows.Count - 1)("ID"))

                    uidArrList.uidArray = uidArrMain.ToArray

                Else 'we have multiples 
                    For c As Integer = 0 To idArrayds.Tables(0).Rows.Count - 1

                        If (c Mod params.maxJournalRecs = 0) Then

                            Dim dr1 As DataRow = idArrayds.Tables(0).Rows(c)

                            uidArrMain.Add(dr1("ID"))

                        End If
                    Next
                    uidArrMain.Add(idArrayds.Tables(0).Rows(idArrayds.Tables(0).Rows.Count - 1)("ID"))

                    uidArrList.uidArray = uidArrMain.ToArray

                End If

                uidArrList.uidArrayCount = uidArrMain.Count

                journalArray.uidArrayCount += uidArrMain.Count
                journalArray.uidArrayCollection.Add(uidArrList)
                journalArray.recordCount += recordCount
                journalArray.idCount += idArrayds.Tables(0).Rows.Count 'no of separate id's

            End If

            ' Added unconditionally, so Journal is always the first group, even when none of its
            ' sections ran.
            uidArrayListColl.Add(journalArray)

            ' Purchases are GI ids. Rows with totals of zero or more go to an invoice array and
            ' negative totals go to a credit array, and GetUIDArrayDX does the batching using
            ' maxPurchaseRecs.
            If params.exportPurchases Then 'invoices   XEROPOSTPURCHASES

                Dim uidArrayList As New Models.XeroUIDArrayList
                uidArrayList.type = "Purchase"
                uidArrayList.maxRecs = params.maxPurchaseRecs

                ' The file name is joined to dbLocation for GetUIDArrayDX. The journal and
                ' cash-sale queries use params.db instead.
                Dim dbStr As String = "pbs.mdb"
                If activated999 Then
                    dbStr = "pbo.mdb"
                End If

                ' Only the text after "where" is actually sent. The select list and from clause
                ' built here appear only in the log line.
                Dim uidArray1Sql As String = "Select UID, Name, OrderNo, InvNo, Glcode, Subtotal, DueDate, "
                uidArray1Sql &= "GST, Freight, Paid, enteredfrom, Exported "
                If activated999 Then
                    uidArray1Sql &= " from pbo.Pbstrans "
                Else
                    uidArray1Sql &= " from Pbstrans "
                End If
                ' Only rows whose GLStatus is pbs or glc and that are not suspended qualify.
                uidArray1Sql &= "where (GLStatus = 'pbs' or GLStatus = 'glc') and (Suspended = false) and "

                If (xTrim(params.fromDate) > "") And (xTrim(params.toDate) > "") Then
                    uidArray1Sql &= " (duedate >=#" & fromDateStr & "# and duedate <=#" & toDateStr & "#) "
                Else
                    uidArray1Sql &= " (duedate >=#" & periodLockedDateStr & "#) "
                End If

                uidArray1Sql &= " and id like 'GI*' "

                ' total >= 0 here and total < 0 in the credit query place each matching row in
                ' exactly one of the two arrays. A zero total counts as an invoice.
                uidArray1Sql &= " and total >= 0 "

                If Not params.bypassExportFlag Then
                    uidArray1Sql &= "and (exported = false) "
                End If

                addToIntegrationLogFile(funcName & " : Purchases SQL = " & uidArray1Sql)

                ' IndexOf is case-sensitive here and finds the lowercase "where" written above.
                ' Split then keeps the text after the first "where", which is the bare condition
                ' GetUIDArrayDX takes alongside the table name. If the condition itself contained
                ' "where" in any case, it would be cut short at that point.
                If uidArray1Sql.IndexOf(LCase("where")) > -1 Then
                    uidArray1Sql = Split(uidArray1Sql, "where", , CompareMethod.Text)(1)
                End If

                ' VB strings have no escape sequences, so "\\" inserts two backslash characters.
                ' The reply starts with "!" on failure; otherwise it is a comma-separated uid
                ' list, then "~~", then a count.
                Dim uidArray1 As String = NetObj.GetUIDArrayDX(params.dbLocation & "\\" & dbStr, "PBSTRANS", params.maxPurchaseRecs, uidArray1Sql, True, params.serverIP)

                If uidArray1.StartsWith("!") Then
                    Return "!" & funcName & " : Failed getting Purchases UIDArray - " & uidArray1
                End If

                addToIntegrationLogFile(funcName & " : Purchases Success")

                Dim newTransArray As New Models.XeroUIDArray
                newTransArray.funcName = "xeropostpurchases"
                newTransArray.isCredit = False
                ' Example: "u1,u2,u3~~250" gives uidArray [u1,u2,u3] and uidArrayCount 3, and adds
                ' 250 to both recordCount and idCount. A reply without "~~" makes index (1) throw,
                ' and the Catch handles it.
                newTransArray.uidArray = Split(uidArray1, "~~", , CompareMethod.Text)(0).Split(",")
                newTransArray.uidArrayCount = newTransArray.uidArray.Count

                uidArrayList.recordCount += xVal(Split(uidArray1, "~~", , CompareMethod.Text)(1))
                ' recordCount and idCount both receive the same number from the reply.
                uidArrayList.idCount += xVal(Split(uidArray1, "~~", , CompareMethod.Text)(1))

                uidArrayList.uidArrayCount += newTransArray.uidArray.Length

                uidArrayList.uidArrayCollection.Add(newTransArray)

                'Credit notes

                Dim uidArray2Sql As String = "Select UID, Name, OrderNo, InvNo, Glcode, Subtotal, DueDate, "
                uidArray2Sql &= "GST, Freight, Paid, enteredfrom, Exported "
                If activated999 Then
                    uidArray2Sql &= " from pbo.Pbstrans "
                Else
                    uidArray2Sql &= " from Pbstrans "
                End If
                ' The credit query repeats the invoice filters except for the sign of total.
                uidArray2Sql &= "where (GLStatus = 'pbs' or GLStatus = 'glc') and (Suspended = false) and "

                If (xTrim(params.fromDate) > "") And (xTrim(params.toDate) > "") Then
                    uidArray2Sql &= " (duedate >=#" & fromDateStr & "# and duedate <=#" & toDateStr & "#) "
                Else
                    uidArray2Sql &= " (duedate >=#" & periodLockedDateStr & "#) "
                End If

                uidArray2Sql &= " and id like 'GI*' "

                uidArray2Sql &= " and total < 0 "

                If Not params.bypassExportFlag Then
                    uidArray2Sql &= "and (exported = false) "
                End If

                addToIntegrationLogFile(funcName & " : Purchase Credits SQL = " & uidArray2Sql)

                ' The same trimming to the bare condition is done as for invoices.
                If uidArray2Sql.IndexOf(LCase("where")) > -1 Then
                    uidArray2Sql = Split(uidArray2Sql, "where", , CompareMethod.Text)(1)
                End If

                Dim uidArray2 As String = NetObj.GetUIDArrayDX(params.dbLocation & "\\" & dbStr, "PBSTRANS", params.maxPurchaseRecs, uidArray2Sql, True, params.serverIP)

                If uidArray2.StartsWith("!") Then
                    Return "!" & funcName & " : Failed getting Purchase Credits UIDArray - " & uidArray2
                End If

                addToIntegrationLogFile(funcName & " : Purchases Credits Success")

                ' Credits share the funcName xeropostpurchases, and only isCredit = True separates
                ' them from the invoice batch.
                Dim newCreditTransArray As New Models.XeroUIDArray
                newCreditTransArray.funcName = "xeropostpurchases"
                newCreditTransArray.isCredit = True
                newCreditTransArray.uidArray = Split(uidArray2, "~~", , CompareMethod.Text)(0).Split(",")
                newCreditTransArray.uidArrayCount = newCreditTransArray.uidArray.Count

                uidArrayList.recordCount += xVal(Split(uidArray2, "~~", , CompareMethod.Text)(1))
                uidArrayList.idCount += xVal(Split(uidArray2, "~~", , CompareMethod.Text)(1))

                uidArrayList.uidArrayCount += newCreditTransArray.uidArray.Length

                uidArrayList.uidArrayCollection.Add(newCreditTransArray)

                ' The Purchase group is added only after both the invoice and credit calls
                ' succeed.
                uidArrayListColl.Add(uidArrayList)

            End If

            ' The Sale group holds three arrays: account invoices, account credits (pmtmethod
            ' '9'), and cash sales grouped by due date (any other pmtmethod). Despite its name,
            ' creditsArrayList holds all three.
            If params.exportSales Then 'sales

                Dim creditsArrayList As New Models.XeroUIDArrayList
                creditsArrayList.type = "Sale"
                creditsArrayList.maxRecs = params.maxSaleRecs

                Dim dbStr As String = "pbs.mdb"
                If activated999 Then
                    dbStr = "pbo.mdb"
                End If

                'Invoices

                Dim uidArray1Sql As String = "Select UID, Name, OrderNo, InvNo, Glcode, Subtotal, DueDate, "
                uidArray1Sql &= "GST, Freight, Paid, enteredfrom, Exported "
                If activated999 Then
                    uidArray1Sql &= " from pbo.Pbstrans "
                Else
                    uidArray1Sql &= " from Pbstrans "
                End If
                uidArray1Sql &= "where (GLStatus = 'pbs' or GLStatus = 'glc') and (Suspended = false) and "

                If (xTrim(params.fromDate) > "") And (xTrim(params.toDate) > "") Then
                    uidArray1Sql &= " (duedate >=#" & fromDateStr & "# and duedate <=#" & toDateStr & "#) "
                Else
                    uidArray1Sql &= " (duedate >=#" & periodLockedDateStr & "#) "
                End If

                ' IE ids with pmtmethod '9' and a total of zero or more are the account invoices.
                uidArray1Sql &= " and id like 'IE*' "
                uidArray1Sql &= " and total >= 0 "
                uidArray1Sql &= " and pmtmethod = '9' "
                If Not params.bypassExportFlag Then
                    uidArray1Sql &= "and (exported = false) "
                End If

                addToIntegrationLogFile(funcName & " : Sales Invoice SQL = " & uidArray1Sql)

                If uidArray1Sql.IndexOf(LCase("where")) > -1 Then
                    uidArray1Sql = Split(uidArray1Sql, "where", , CompareMethod.Text)(1)
                End If

                ' maxSaleRecs is the batch size here, and the reply format is the same as for
                ' purchases.
                Dim uidArray1 As String = NetObj.GetUIDArrayDX(params.dbLocation & "\\" & dbStr, "PBSTRANS", params.maxSaleRecs, uidArray1Sql, True, params.serverIP)

                If uidArray1.StartsWith("!") Then
                    Return "!" & funcName & " : Failed getting Sales Invoices UIDArray - " & uidArray1
                End If

                addToIntegrationLogFile(funcName & " : Sales Invoices Success")


                Dim creditArray As New Models.XeroUIDArray
                creditArray.funcName = "xeropostsales"
                creditArray.isCredit = False
                ' The same "list~~count" parsing is used as for purchase invoices.
                creditArray.uidArray = Split(uidArray1, "~~", , CompareMethod.Text)(0).Split(",")
                creditArray.uidArrayCount = creditArray.uidArray.Count

                creditsArrayList.recordCount += xVal(Split(uidArray1, "~~", , CompareMethod.Text)(1))
                creditsArrayList.idCount += xVal(Split(uidArray1, "~~", , CompareMethod.Text)(1))
                creditsArrayList.uidArrayCount += creditArray.uidArray.Length
                creditsArrayList.uidArrayCollection.Add(creditArray)


                'Credit Notes
                Dim uidArray2Sql As String = "Select UID, Name, OrderNo, InvNo, Glcode, Subtotal, DueDate, "
                uidArray2Sql &= "GST, Freight, Paid, enteredfrom, Exported "
                If activated999 Then
                    uidArray2Sql &= " from pbo.Pbstrans "
                Else
                    uidArray2Sql &= " from Pbstrans "
                End If
                ' Account credits use the same filters with a negative total.
                uidArray2Sql &= "where (GLStatus = 'pbs' or GLStatus = 'glc') and (Suspended = false) and "

                If (xTrim(params.fromDate) > "") And (xTrim(params.toDate) > "") Then
                    uidArray2Sql &= " (duedate >=#" & fromDateStr & "# and duedate <=#" & toDateStr & "#) "
                Else
                    uidArray2Sql &= " (duedate >=#" & periodLockedDateStr & "#) "
                End If

                uidArray2Sql &= " and id like 'IE*' "
                uidArray2Sql &= " and total < 0 "
                uidArray2Sql &= " and pmtmethod = '9' "

                If Not params.bypassExportFlag Then
                    uidArray2Sql &= "and (exported = false) "
                End If

                addToIntegrationLogFile(funcName & " : Sales Credits SQL = " & uidArray2Sql)

                If uidArray2Sql.IndexOf(LCase("where")) > -1 Then
                    uidArray2Sql = Split(uidArray2Sql, "where", , CompareMethod.Text)(1)
                End If

                Dim uidArray2 As String = NetObj.GetUIDArrayDX(params.dbLocation & "\\" & dbStr, "PBSTRANS", params.maxSaleRecs, uidArray2Sql, True, params.serverIP)

                If uidArray2.StartsWith("!") Then
                    Return "!" & funcName & " : Failed getting Sales Credits UIDArray - " & uidArray2
                End If

                addToIntegrationLogFile(funcName & " : Sales Credits Success")

                ' Credits share xeropostsales with invoices and are marked by isCredit = True.
                Dim creditSalesArray As New Models.XeroUIDArray
                creditSalesArray.funcName = "xeropostsales"
                creditSalesArray.isCredit = True
                creditSalesArray.uidArray = Split(uidArray2, "~~", , CompareMethod.Text)(0).Split(",")
                creditSalesArray.uidArrayCount = creditSalesArray.uidArray.Count

                creditsArrayList.recordCount += xVal(Split(uidArray2, "~~", , CompareMethod.Text)(1))
                creditsArrayList.idCount += xVal(Split(uidArray2, "~~", , CompareMethod.Text)(1))
                creditsArrayList.uidArrayCount += creditSalesArray.uidArray.Length

                creditsArrayList.uidArrayCollection.Add(creditSalesArray)

                'Cash Invoices (pmtmethod <> '9') by due date

                Dim cashDateSql As String = "select distinct duedate"

                ' Unlike the invoice and credit queries, this one runs through GetPBSDataDS
                ' against params.db with its full statement, so the from clause chosen here is
                ' actually used.
                If activated999 Then
                    cashDateSql &= " from pbo.Pbstrans "
                Else
                    cashDateSql &= " from Pbstrans "
                End If

                cashDateSql &= "where (GLStatus = 'pbs' or GLStatus = 'glc') and (Suspended = false) and "

                If (xTrim(params.fromDate) > "") And (xTrim(params.toDate) > "") Then
                    cashDateSql &= " (duedate >=#" & fromDateStr & "# and duedate <=#" & toDateStr & "#) "
                Else
                    cashDateSql &= " (duedate >=#" & periodLockedDateStr & "#) "
                End If

                cashDateSql &= " and (id like 'IE*' ) "

                ' pmtmethod <> '9' makes this the complement of the account queries. There is no
                ' total filter, so positive and negative totals both contribute a date.
                cashDateSql &= " and pmtmethod <> '9' "


                If Not params.bypassExportFlag Then
                    cashDateSql &= "and (exported = false) "
                End If

                addToIntegrationLogFile(funcName & " : Cash Sales SQL = " & cashDateSql)

                Dim dateArrayds As New System.Data.DataSet
                dateArrayds = NetObj.GetPBSDataDS(cashDateSql, params.dbLocation, params.db, Nothing, True, params.serverIP, "", False, "")

                If dateArrayds.DataSetName.StartsWith("!") Then
                    Return "!" & funcName & " : Failed getting Cash Sales Date Array - " & dateArrayds.DataSetName
                End If
                addToIntegrationLogFile(funcName & " : Cash Sales Success")

                ' cashRecCount is the number of distinct dates, not invoices, and it is added to
                ' both recordCount and idCount.
                Dim cashRecCount As Integer = xVal(dateArrayds.Tables(0).Rows.Count)

                Dim datesMain As New List(Of String)
                ' The blank-first convention holds here too. Three dates give ["", d1, d2, d3] and
                ' uidArrayCount 4, with one entry per date and no slicing by maxSaleRecs.
                datesMain.Add("")
                For Each dr1 As DataRow In dateArrayds.Tables(0).Rows
                    datesMain.Add(xTrim(dr1("duedate")))
                Next

                Dim cashinvoicesArray As New Models.XeroUIDArray
                cashinvoicesArray.funcName = "xeropostcashsales"
                cashinvoicesArray.isCredit = False
                cashinvoicesArray.uidArray = datesMain.ToArray
                cashinvoicesArray.uidArrayCount = cashinvoicesArray.uidArray.Count

                creditsArrayList.recordCount += cashRecCount
                creditsArrayList.idCount += cashRecCount
                creditsArrayList.uidArrayCount += cashinvoicesArray.uidArray.Length

                creditsArrayList.uidArrayCollection.Add(cashinvoicesArray)

                uidArrayListColl.Add(creditsArrayList)

            End If

            ' Receipts are read from Xero rather than from the local database. They are paged
            ' until a short page arrives.
            If params.importCR Then

                Dim receiptsRecs As New List(Of Models.XeroPayment)
                Dim page As Integer = 1
                Dim continueFlag As Boolean = False
                ' The value is logged as returned, before any conversion to ISO 8601.
                Dim xMod As String = getUpdatedDateUTC(params)
                addToIntegrationLogFile(funcName & " : GetUpdatedDateUTC = " & xMod)

                While Not continueFlag

                    Dim parameters As New Dictionary(Of String, String)

                    ' The value is re-checked on every page. A value that is not a date falls back
                    ' to one day before the local current time, and either way it is formatted as
                    ' ISO 8601 round-trip ("O").
                    If IsDate(xMod) Then 'convert to ISO8601
                        xMod = (DateTime.Parse(xMod)).ToString("O")
                    Else
                        xMod = (Now.AddDays(-1)).ToString("O")
                    End If

                    parameters.Add("page", page)

                    ' .Result blocks until the request is built. The page number travels in the
                    ' parameters dictionary, converted implicitly to a string.
                    Dim request = ConstructRequest(params, HttpMethod.Get, "https://api.xero.com/api.xro/2.0/Payments", parameters, Nothing).Result
                    ' TryAddWithoutValidation is used because ISO 8601 text is not the HTTP-date
                    ' form that the typed header parser accepts. Xero uses this header to return
                    ' only payments modified since that time.
                    request.Headers.TryAddWithoutValidation("If-Modified-Since", xMod)

                    ' The send and the body read both block with .Result, so the pages are fetched
                    ' strictly one after another.
                    Dim response = httpClient.SendAsync(request).Result
                    Dim responseBody = response.Content.ReadAsStringAsync().Result
                    Dim responseReason As String = "(" & CInt(response.StatusCode) & ") " & response.ReasonPhrase
                    addToIntegrationLogFile(funcName & " : Page=" & page & " " & responseReason)

                    ' On an HTTP error, the body goes only to the log. The returned message has no
                    ' funcName prefix, unlike the local failures.
                    If Not response.IsSuccessStatusCode Then
                        addToIntegrationLogFile("[ERROR] " & funcName & " : Page=" & page & " Response = " & responseBody)
                        Return "!Failed getting payments from Xero API " & responseReason
                    End If

                    Dim xeroPayResp = Deserialize(Of Models.XeroPaymentResponse)(responseBody)

                    ' The code treats 100 as a full page. For example, 250 payments give pages of
                    ' 100, 100 and 50, and the loop stops after page 3; exactly 200 payments need
                    ' an empty third page to stop.
                    If xeroPayResp.payments.Count < 100 Or xeroPayResp.payments.Count = 0 Then
                        addToIntegrationLogFile(funcName & " : Finished paging payments (" & page & ") pages")
                        continueFlag = True
                    Else
                        page = page + 1
                    End If

                    ' This runs after the stop decision, so the final partial page is still kept.
                    receiptsRecs.AddRange(xeroPayResp.payments)

                End While

                ' Receipts carry the payments themselves as serialized text in dx instead of a
                ' boundary array. uidArrayCount is the number of payments.
                Dim recptArray As New Models.XeroUIDArray
                recptArray.funcName = "xeropostsalesreceipts"
                recptArray.dx = Serialize(Of List(Of Models.XeroPayment))(receiptsRecs)
                recptArray.uidArrayCount = receiptsRecs.Count

                ' The group's idCount and recordCount both equal the payment count. Its
                ' uidArrayCount is not assigned here.
                Dim receiptsArrayList As New Models.XeroUIDArrayList
                receiptsArrayList.type = "Receipt"
                receiptsArrayList.maxRecs = params.maxReceiptRecs
                receiptsArrayList.idCount = receiptsRecs.Count
                receiptsArrayList.recordCount = receiptsRecs.Count

                receiptsArrayList.uidArrayCollection.Add(recptArray)

                uidArrayListColl.Add(receiptsArrayList)

            End If

            ' The success result holds the groups in the order they were added.
            Return Serialize(Of List(Of Models.XeroUIDArrayList))(uidArrayListColl)

        Catch ex As Exception
            ' Parse failures, missing rows, malformed replies, division by zero in slicing and
            ' exceptions from the HTTP calls all end here. The message gets the "!" and funcName
            ' prefix unless it already starts with "!", so callers see a single error convention.
            Dim errMsg As String = ex.Message
            If Not errMsg.StartsWith("!") Then
                errMsg = "!" & funcName & " : " & errMsg
            End If
            addToIntegrationLogFile(errMsg)
            Return errMsg
        End Try
    End Function
End Class
