' Reads general-ledger and purchase rows from the PBS database through SQL built from request
' parameters, turns the ledger rows into Xero manual journals and posts them. getGIMJournals
' selects the import-clearing rows, buildJournals groups them by id into journals and balancing
' lines, and createJournals sends the finished list. getPurchases separately selects GI purchase
' transactions. All these methods read only the first row of the first table of controlCodes and
' infoFields. The error handlers prefix messages with "!" and the method name, and pass on any
' message already starting with "!" unchanged, so the innermost context is kept. Option Compare
' Text makes every string comparison here case-insensitive.
Option Compare Text

Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.ComponentModel
Imports System.Xml.Serialization
Imports System.Web.Script.Services
Imports System.Web
Imports System.Runtime.Serialization.Json
Imports GemBox.Spreadsheet
Imports System.Threading.Tasks
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports Models
Imports FentaZa.XeroOm

Imports System.Web.UI

Partial Public Class PeachReportService
    Inherits System.Web.UI.Page



#Region "Journals"
    ''' <summary>
    ''' Builds the journal query as a string, with # around date literals and * as the LIKE
    ''' wildcard, and returns the raw rows for buildJournals.
    ''' </summary>
    Private Function getGIMJournals(ByVal params As XeroPBSParams, ByVal controlCodes As DataSet, ByVal infoFields As DataSet) As DataSet
        Dim currentMethod As String = "getGIMJournals"
        Try

            Dim journals As DataSet
            Dim tSql As String = ""
            Dim stockCtrl As String = xTrim(controlCodes.Tables(0).Rows(0)("StockCtrl"))
            Dim stockVarCtrl As String = xTrim(controlCodes.Tables(0).Rows(0)("StockVarCtrl"))
            ' Only this control code is used to filter the query; it limits the rows to the
            ' import-clearing account.
            Dim importClearingCode As String = xTrim(controlCodes.Tables(0).Rows(0)("ImportClearingCtrl"))

            ' DateTime.Parse throws on an empty or invalid DateLocked; the catch below then adds
            ' the "!getGIMJournals" prefix.
            Dim DateLocked As DateTime = DateTime.Parse(xTrim(infoFields.Tables(0).Rows(0)("DateLocked")))
            Dim startDate As String = ""
            Dim endDate As String = ""

            ' The MMM pattern writes the month as its abbreviated name in the current culture, so
            ' the database cannot mix up day and month.
            Dim lockedDate As String = DateLocked.ToString("dd/MMM/yyyy")

            ' Both dates must be non-empty to use them as a range; if either is missing, the query
            ' falls back to DateLocked as a lower bound with no upper bound.
            If xTrim(params.fromDate) > "" And xTrim(params.toDate) > "" Then
                Dim xStartDate As DateTime = DateTime.Parse(params.fromDate)
                startDate = xStartDate.ToString("dd/MMM/yyyy")
                Dim xtoDate As DateTime = DateTime.Parse(params.toDate)
                endDate = xtoDate.ToString("dd/MMM/yyyy")
            End If

            tSql = "Select UID, id, duedate, reference, glcode, debit, credit, gst, Exported, "
            tSql &= "'' as lne from GLTrn "
            If xTrim(params.fromDate) > "" And xTrim(params.toDate) > "" Then
                tSql &= "where (duedate >=#" & startDate & "# and duedate <=#" & endDate & "#) "
            Else
                tSql &= "where (duedate >=#" & lockedDate & "#) "
            End If
            ' The id range excludes fromUID and includes toUID. The values are quoted, so they
            ' compare as text, not numbers ("10" sorts before "9"). Single quotes are doubled so
            ' they stay inside the literal.
            tSql &= " and (id > '" & Replace(params.fromUID, "'", "''") & "' and id <= '" & Replace(params.toUID, "'", "''") & "') "

            tSql &= "and (credit <> 0 or Debit <> 0) "
            ' When glDivision is set, the LIKE pattern also matches sub-accounts written as the
            ' code, a dot, and a suffix. Otherwise only the exact code matches. Both forms keep
            ' only CI transactions.
            If params.glDivision = True Then
                tSql &= "and (GLCode like '" & importClearingCode & ".*') and TrnType = 'CI'  "
            Else
                tSql &= "and (GLCode = '" & importClearingCode & "') and TrnType = 'CI'  "
            End If

            ' Unless bypassExportFlag is set, rows already marked exported are left out.
            If params.bypassExportFlag = False Then
                tSql &= "and (exported = false) "
            End If
            tSql &= "Order by ID, Reference"


            journals = New DataSet
            ' GetPBSDataDS reports failure through a DataSetName starting with "!" instead of
            ' throwing, so the next check turns that into an exception.
            journals = NetObj.GetPBSDataDS(tSql, params.dbLocation, params.db, 0, True, params.serverIP, "", False, "")

            If journals.DataSetName.StartsWith("!") Then
                Throw New Exception(journals.DataSetName)
            End If

            ' Columns.Add with only a name creates empty string columns; nothing in this method
            ' fills them.
            journals.Tables(0).Columns.Add("IsGST")
            journals.Tables(0).Columns.Add("IsDebtorCtrl")

            Return journals
        Catch ex As Exception

            ' Messages already starting with "!" come from a deeper step and are rethrown as they
            ' are.
            Dim xStr = ex.Message
            If Not xStr.StartsWith("!") Then
                xStr = "!" & currentMethod & " : " & xStr
            End If
            Throw New Exception(xStr)
        End Try

    End Function
    ''' <summary>
    ''' Makes one XeroJournal for each distinct id, with one line per non-zero row. For daily-sales
    ''' journals in the new method, it also adds tax-free split lines and a rounding adjustment.
    ''' </summary>
    Private Function buildJournals(ByVal params As XeroPBSParams, ByVal journals As DataSet, _
                                   ByVal controlCodes As DataSet, _
                                   ByVal crossoverCodes As Dictionary(Of String, String), _
                                   ByVal infoFields As DataSet) As List(Of XeroJournal)
        Dim oldMethod As Boolean = False


        ' The old method skips the tax-free split and the rounding adjustment, and keeps the GST
        ' control lines.
        oldMethod = isOldJrnlsMethod(params)

        ' currentID is declared outside the Try so the catch can name the journal that failed.
        Dim currentID As String = ""
        Try

            Dim distinctDT As DataTable
            Dim journalLine As XeroJournalLine


            Dim gTotal, gTotalInc, gTotalTax, gTotalGst As Decimal
            Dim docNos As New List(Of String)

            Dim dv As New DataView(journals.Tables(0))
            ' ToTable with distinct True keeps one row per id, so each id becomes exactly one
            ' journal.
            distinctDT = dv.ToTable(True, "id")


            Dim gstInputCtrl As String = xTrim(controlCodes.Tables(0).Rows(0)("GSTInputCtrl"))
            Dim gstPayableCtrl As String = xTrim(controlCodes.Tables(0).Rows(0)("GSTPayableCtrl"))
            Dim debtorsCtrl As String = xTrim(controlCodes.Tables(0).Rows(0)("CustCtrl"))
            Dim creditorsCtrl As String = xTrim(controlCodes.Tables(0).Rows(0)("PurchCtrl"))
            Dim costOfSaleCtrl As String = xTrim(controlCodes.Tables(0).Rows(0)("StockVarCtrl"))
            Dim stockOnHandcode As String = xTrim(controlCodes.Tables(0).Rows(0)("StockCtrl"))
            ' When the creditors control and the stock control are the same account, CI journals
            ' get the COGS balancing line below.
            Dim isDebtorsInputCtrl As Boolean = LCase(creditorsCtrl) = LCase(stockOnHandcode)


            ' Daily-sales lines on these three accounts are not treated as taxable sales: they get
            ' no OUTPUT tax, no split and no adjustment.
            Dim combinedGST As New List(Of String)
            combinedGST.Add(gstInputCtrl)
            combinedGST.Add(gstPayableCtrl)
            combinedGST.Add(debtorsCtrl)
            Dim defaultTax As String = xTrim(infoFields.Tables(0).Rows(0)("DefaultTax"))
            ' The rate column name is built from DefaultTax, so DefaultTax "1" reads the TaxRate1
            ' field.
            Dim defaultTaxRate As Decimal = Math.Round(xVal(infoFields.Tables(0).Rows(0)("TaxRate" & defaultTax)), 2, MidpointRounding.AwayFromZero)


            For Each rw As DataRow In distinctDT.Rows
                docNos.Add(xTrim(rw("id")))
            Next


            Dim journalCollection As New List(Of XeroJournal)
            Dim journal As XeroJournal
            For Each id As String In docNos
                currentID = id
                Dim addAsOneLine As Boolean = False


                ' The totals are reset per journal, so each journal balances on its own.
                gTotalTax = 0
                gTotal = 0
                gTotalInc = 0
                gTotalGst = 0

                Dim rws() As DataRow = journals.Tables(0).Select("id = '" & id & "'")
                If rws.Count > 0 Then
                    journal = New XeroJournal
                    Dim journalLines As New List(Of XeroJournalLine)


                    ' The narration is also tested at the COGS step: an id such as "CI12" gives
                    ' "PBSCI12", which contains "pbsci".
                    journal.narration = "PBS" & xTrim(id)

                    ' The journal date comes from the first matching row only.
                    Dim dte As String = xTrim(rws(0)("duedate"))
                    Dim journalDate As DateTime = DateTime.Parse(dte)
                    journal.date = journalDate.ToString("yyyy-MM-dd")
                    ' Only "draft", in any letter case, gives DRAFT; any other value, including
                    ' empty, posts.
                    Select Case LCase(xTrim(params.xeroJournalStatus))
                        Case "draft"
                            journal.status = "DRAFT"
                        Case Else
                            journal.status = "POSTED"
                    End Select

                    For Each rw As DataRow In rws


                        journalLine = New XeroJournalLine
                        ' A single daily-sales row in the journal is enough to enable the
                        ' balancing adjustment after the loop.
                        If LCase(xTrim(rw("reference"))) = "daily sales" Then
                            addAsOneLine = True
                        End If
                        journalLine.description = xTrim(rw("reference"))
                        Dim dr As Decimal = Math.Round(xVal(rw("debit")), 2, MidpointRounding.AwayFromZero)
                        Dim cr As Decimal = Math.Round(xVal(rw("credit")), 2, MidpointRounding.AwayFromZero)
                        Dim tax As Decimal = Math.Round(xVal(rw("gst")), 2, MidpointRounding.AwayFromZero)
                        Dim taxFreeLineAmt As Decimal = 0

                        ' Credits are negated and used only when debit is zero; the tax is negated
                        ' too so it follows the line's sign. Example: debit 0, credit 100, gst 15
                        ' gives a line of -100 with tax -15. If both are non-zero, the credit is
                        ' ignored.
                        cr = cr * -1

                        If dr <> 0 Then
                            journalLine.lineAmount = dr
                        Else
                            journalLine.lineAmount = cr
                            tax = tax * -1
                        End If

                        'New Taxfree code 16May2018
                        If LCase(xTrim(rw("reference"))) = "daily sales" And Not combinedGST.Any(Function(x) x = xTrim(rw("glcode"))) And Not oldMethod Then
                            ' The tax-free split compares the tax the default rate would give with
                            ' the tax actually recorded. Example at rate 15: expected tax 15 and
                            ' recorded 12 leave 3 untaxed, and 3 / 15 * 100 = 20 moves to a NONE
                            ' line, leaving 80 taxed. A default rate of zero skips the
                            ' split.
                            taxFreeLineAmt = Math.Round(calcTaxInc(journalLine.lineAmount, defaultTaxRate) - journalLine.lineAmount, 2, MidpointRounding.AwayFromZero)
                            Dim taxFreeTax As Decimal = taxFreeLineAmt - tax
                            Dim tfPercTaxFree As Decimal = If(defaultTaxRate <> 0, (taxFreeTax / defaultTaxRate) * 100, 0D)
                            ' A result of zero means the recorded tax fully matches the default
                            ' rate, so no split line is added.
                            If tfPercTaxFree <> 0 Then
                                Dim journalLineTaxFree As New XeroJournalLine
                                journalLineTaxFree.accountCode = xTrim(rw("glcode"))
                                journalLineTaxFree.description = xTrim(rw("reference")) & " (TAXFREE)"
                                journalLineTaxFree.lineAmount = tfPercTaxFree
                                gTotal += journalLineTaxFree.lineAmount
                                journalLineTaxFree.taxType = "NONE"
                                journalLines.Add(journalLineTaxFree)

                                ' The taxed line is reduced by the split amount, so the two lines
                                ' still add up to the original row amount.
                                journalLine.lineAmount -= tfPercTaxFree
                            End If
                        End If
                        ' End New Taxfree code 16May2018
                        journalLine.accountCode = xTrim(rw("glcode"))




                        ' Lines default to no tax. OUTPUT is set for daily-sales lines outside the
                        ' GST and debtor controls, in both methods. gTotalInc adds the tax the
                        ' default rate gives on the remaining taxed amount.
                        journalLine.taxType = "NONE"
                        If journalLine.description.ToLower = "daily sales" And Not combinedGST.Any(Function(x) x = xTrim(rw("glcode"))) Then
                            journalLine.taxType = "OUTPUT"
                            gTotal += journalLine.lineAmount
                            Dim taxInc As Decimal = calcTaxInc(journalLine.lineAmount, defaultTaxRate)
                            gTotalInc += Math.Round(taxInc - journalLine.lineAmount, 2, MidpointRounding.AwayFromZero)
                        End If

                        ' The debtor-control amount is the figure the sales side has to match in
                        ' the adjustment below.
                        If LCase(xTrim(rw("reference"))) = "daily sales" And xTrim(rw("glcode")) = debtorsCtrl Then

                            gTotalTax += journalLine.lineAmount

                        End If

                        ' Daily-sales GST control lines count toward gTotalGst but are added to
                        ' the journal only in the old method. Any zero amount line is always
                        ' dropped.
                        If LCase(xTrim(rw("reference"))) = "daily sales" And (xTrim(rw("glcode")) = gstInputCtrl Or xTrim(rw("glcode")) = gstPayableCtrl) Then
                            gTotalGst += journalLine.lineAmount
                            If oldMethod = True Then
                                If journalLine.lineAmount <> 0 Then
                                    journalLines.Add(journalLine)
                                End If
                            End If
                        Else
                            If journalLine.lineAmount <> 0 Then
                                journalLines.Add(journalLine)
                            End If
                        End If

                    Next

                    ' Example: sales plus computed tax of -115.02 against debtors of 115.00 gives
                    ' a diff of 0.02. Because fullTotal is negative, a +0.02 line is added, which
                    ' brings the sales side to -115.00.
                    If addAsOneLine = True And Not oldMethod Then
                        journal.lineAmountTypes = "Exclusive"
                        Dim fullTotal As Decimal = gTotal + gTotalInc
                        Dim diff As Decimal = Math.Round(Math.Abs(fullTotal) - Math.Abs(gTotalTax), 2, MidpointRounding.AwayFromZero)
                        If diff <> 0 Then
                            ' Exit For straight after Add is needed: continuing a For Each over a
                            ' list that has just changed would throw.
                            For Each journalItem As Models.XeroJournalLine In journalLines
                                If LCase(journalItem.description) = "daily sales" AndAlso Not combinedGST.Any(Function(x) x = journalItem.accountCode) Then
                                    Dim journalTax As New XeroJournalLine
                                    journalTax.accountCode = journalItem.accountCode
                                    journalTax.description = "Adjustment"
                                    journalTax.taxType = "NONE"
                                    If fullTotal < 0 Then
                                        journalTax.lineAmount = diff
                                    Else
                                        journalTax.lineAmount = diff * -1
                                    End If
                                    journalLines.Add(journalTax)
                                    Exit For
                                End If
                            Next
                        End If

                    End If

                    If isDebtorsInputCtrl And journal.narration.ToLower.IndexOf("pbsci") > -1 Then     'This is a catch all for a problem that has come up in a few journals.
                        'Basically the Stock on hand line is missing from the GL which causes xero to reject the journal.
                        Dim cogsLineDescription As String = "COGS Adjustment"
                        ' If the journal has no lines, a zero COGS line with the default
                        ' description is still added.
                        Dim cosAdjustment As Decimal = 0
                        If journalLines.Count > 0 Then
                            Dim idxOf = journalLines.FindIndex(Function(x) x.accountCode = stockOnHandcode)
                            If idxOf > -1 Then
                                cogsLineDescription = journalLines(idxOf).description
                                ' The COGS line reverses the stock-on-hand amount, so a stock line
                                ' of 50 adds -50 on the StockVarCtrl account.
                                cosAdjustment = (journalLines(idxOf).lineAmount * -1)
                            Else
                                ' The "!" prefix makes the catch pass this message on unchanged.
                                Throw New Exception("!Detected a CI journal (" & currentID & ") with no Stock on Hand component. This may indicate an issue with this journal.")
                            End If
                        End If
                        Dim journalLineSOH As New Models.XeroJournalLine
                        journalLineSOH.accountCode = costOfSaleCtrl
                        journalLineSOH.description = cogsLineDescription
                        journalLineSOH.taxType = "NONE"
                        journalLineSOH.lineAmount = cosAdjustment
                        journalLines.Add(journalLineSOH)
                    End If

                    journal.journalLines = journalLines
                    journalCollection.Add(journal)

                End If


            Next

            ' Account codes are mapped only after all journals are built, so the stock and GST
            ' lookups above use the original codes.
            For Each journalItem In journalCollection
                For Each journalLineItem In journalItem.journalLines

                    If crossoverCodes.ContainsKey(journalLineItem.accountCode) Then
                        journalLineItem.accountCode = crossoverCodes(journalLineItem.accountCode)
                    End If
                Next
            Next

            Return journalCollection
        Catch ex As Exception
            ' The prefix includes the id being processed when the failure happened.
            Dim xstr As String = ex.Message
            If Not xstr.StartsWith("!") Then
                xstr = "!buildJournals:" & currentID & " : " & xstr
            End If
            Throw New Exception(xstr)
        End Try
    End Function
    ''' <summary>
    ''' Hands the whole collection to JournalCall with the company UID and access token, and returns
    ''' its response without any error wrapping.
    ''' </summary>
    Private Async Function createJournals(ByVal params As XeroPBSParams, _
                                          ByVal journalCollection As List(Of XeroJournal)) _
                                  As Task(Of XeroJournalErrorResponse)


        Dim journalErrorResponse = Await JournalCall(params.xeroCompanyUID, journalCollection, params.accessToken)


        Return journalErrorResponse


    End Function
    ''' <summary>
    ''' Selects purchase transactions with ids starting with GI, joined to their supplier. The same
    ''' date, UID and export filters apply as for journals, and the rows are split into credits or
    ''' non-credits.
    ''' </summary>
    Private Function getPurchases(ByVal params As XeroPBSParams, ByVal controlCodes As DataSet, ByVal infoFields As DataSet) As DataSet
        Dim currentMethod As String = "getPurchases"

        Try
            Dim purchases As DataSet
            Dim tSql As String = ""
            Dim startDate As String = ""
            Dim endDate As String = ""

            ' Each date is parsed on its own, but the range is used only when both are present;
            ' otherwise DateLocked is the lower bound.
            If xTrim(params.fromDate) > "" Then
                Dim xStartDate As DateTime = DateTime.Parse(params.fromDate)
                startDate = xStartDate.ToString("dd/MMM/yyyy")
            End If

            If xTrim(params.toDate) > "" Then
                Dim xtoDate As DateTime = DateTime.Parse(params.toDate)
                endDate = xtoDate.ToString("dd/MMM/yyyy")
            End If

            Dim activated999 As Boolean = False
            Dim dateLocked As DateTime = DateTime.Parse(xTrim(infoFields.Tables(0).Rows(0)("DateLocked")))
            Dim lockedDate As String = dateLocked.ToString("dd/MMM/yyyy")
            If infoFields.Tables.Count > 0 And infoFields.Tables(0).Rows.Count > 0 Then
                ' activated999 switches the query to the pbo and pbs qualified table names.
                activated999 = xTrue(infoFields.Tables(0).Rows(0)("activated999"))
            End If

            tSql = ""
            tSql = ""
            ' The supplier column name is taken from linkCode at run time.
            tSql = "Select p.UID, s.UID as supplieruid, p.ID, p.enteredfrom, s." & linkCode & ", p.suppcode, p.billto, s.Name, p.OrderNo, p.InvNo, p.Glcode, p.Subtotal, p.parts, p.labour, p.DueDate, "
            tSql &= "p.GST, p.taxf, p.taxg, p.Freight, p.total, p.Paid, p.enteredfrom, s.days, p.Exported"
            If activated999 Then
                tSql &= " from pbo.Pbstrans as p left join pbs.supplier as s "
            Else
                tSql &= " from Pbstrans as p left join supplier as s "
            End If
            ' Only rows with GLStatus pbs or glc that are not suspended are selected; suppliers
            ' are matched on billto.
            tSql &= "on p.billto = s.suppcode where (p.GLStatus = 'pbs' or p.GLStatus = 'glc') and (p.Suspended = false) and "
            If xTrim(params.fromDate) > "" And xTrim(params.toDate) > "" Then
                tSql &= " (p.duedate >=#" & startDate & "# and p.duedate <=#" & endDate & "#) "
            Else
                tSql &= " (p.duedate >=#" & lockedDate & "#) "
            End If

            ' The UID range is numeric. CLng throws on a non-numeric fromUID or toUID, and only
            ' the converted number goes into the SQL.
            tSql &= " and (p.uid > " & CStr(CLng(params.fromUID)) & " and p.uid <= " & CStr(CLng(params.toUID)) & ") "
            tSql &= " and p.id like 'GI*' "
            ' Credits are negative totals; a zero total counts as a non-credit.
            If params.isCredit Then
                tSql &= " and p.total < 0 "
            Else
                tSql &= " and p.total >= 0 "
            End If

            If params.bypassExportFlag = False Then
                tSql &= "and (p.exported = false) "
            End If
            tSql &= "Order by p.ID"

            purchases = New DataSet
            purchases = NetObj.GetPBSDataDS(tSql, params.dbLocation, params.db, 0, True, params.serverIP, "", False, "")

            If purchases.DataSetName.StartsWith("!") Then
                Throw New Exception(purchases.DataSetName)
            End If


            Return purchases
        Catch ex As Exception
            Dim xStr = ex.Message
            If Not xStr.StartsWith("!") Then
                xStr = "!" & currentMethod & " : " & xStr
            End If
            Throw New Exception(xStr)
        End Try

    End Function
#End Region





End Class
