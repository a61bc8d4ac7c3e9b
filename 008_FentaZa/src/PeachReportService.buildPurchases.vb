' Turns accounting transaction rows into Xero invoice objects and sends them on. getSalesInvoices
' builds and runs the SQL that selects sales rows. buildPurchases and buildSalesInvoices map each
' row of their DataSet to one XeroInvoice with split line items, and createPurchases and
' createSalesInvoices hand the finished list to XeroPBS.Create. Both build methods read account
' codes from the first row of controlCodes and tax settings from the first row of infoFields, so
' each of those DataSets needs at least one row. Failures travel as exceptions whose message
' starts with "!"; each method adds its own name to messages that lack the mark, and passes marked
' messages through unchanged.
Option Compare Text
Imports System.Web
Imports System.Web.Services
Imports System.ServiceModel
Imports System.ServiceModel.Activation
Imports PeachOnlinefunctions.PeachOnlineService
Imports PeachOnlinefunctions.ResponseHelper
Imports PeachOnlinefunctions.RequestHelper
Imports Microsoft.Reporting.WebForms
Imports System.Data.SqlClient
Imports System.Net.Mail
Imports System.IO
Imports GemBox.Spreadsheet
Imports System.Web.UI.WebControls
Imports System.Xml.Serialization
Imports PeachOnlinefunctions
Imports FentaZa.Models

Partial Public Class PeachReportService
    Inherits System.Web.UI.Page


#Region "xero"


    Private Function buildPurchases(ByVal params As XeroPBSParams, ByVal purchases As DataSet, ByVal crossoverCodeas As Dictionary(Of String, String), ByVal controlCodes As DataSet, ByVal infoFields As DataSet) As List(Of XeroInvoice)
        Dim crossOverCodeFreight = getCrossOverCode(xTrim(controlCodes.Tables(0).Rows(0).Item("GIFreightCtrl")), crossoverCodeas)
        Dim purchaseUID As String
        Dim defTaxCode As String
        defTaxCode = xTrim(infoFields.Tables(0).Rows(0).Item("DefaultTax"))
        ' The rate is looked up through a column name built from the default tax code, for example
        ' "TaxRate" & "1". It is rounded to 2 places and later divided into the GST remainder,
        ' which is why it is treated as a percentage.
        Dim purchaseTaxRate As Decimal = Math.Round(xVal(infoFields.Tables(0).Rows(0).Item("TaxRate" & defTaxCode)), 2, MidpointRounding.AwayFromZero)

        purchaseUID = ""

        Try
            Dim contactName As String
            Dim purchaseID As String
            Dim purchaseSubTotal As Decimal
            Dim purchaseDueDate As String
            Dim purchaseDateString As String
            Dim purchaseTransID As String


            Dim myInvoices As New List(Of XeroInvoice)

            ' A DataSet with no tables yields an empty list, and a table with no rows skips the
            ' loop, so both give an empty list.
            If purchases.Tables.Count = 0 Then
                Return myInvoices
            End If

            Dim thisInvoice As XeroInvoice
            Dim nextPurchase As Decimal
            Dim nextPurchaseNoTax As Decimal
            Dim nextpurchaseNoTaxx As Decimal

            Dim purchaseStatus As String
            Dim purchaseTax As Decimal
            Dim purchaseTaxx As Decimal

            Dim purchaseNo As String
            Dim freight As Decimal
            Dim taxFreight As Decimal
            Dim taxInclFreight As Decimal
            Dim GST As Decimal
            Dim incGST As Boolean
            Dim includedTax As Decimal
            Dim excludedTax As Decimal
            Dim transAcctCode As String
            Dim dueDateD As Date
            Dim contactID As String

            Dim lineItems As List(Of XeroLineItem)
            Dim myLineItem As XeroLineItem

            For Each pRow As DataRow In purchases.Tables(0).Rows
                purchaseID = xTrim(pRow("ID"))
                purchaseNo = xTrim(pRow("InvNo"))

                ' Kept outside the loop so the Catch can say which row was being processed when a
                ' failure happened.
                purchaseUID = purchaseID

                contactName = xTrim(pRow("Name")) & " (" & xTrim(pRow("BillTo")) & ")"

                purchaseTransID = xTrim(pRow("Name"))
                purchaseDueDate = xTrim(pRow("duedate"))
                ' Date.Parse follows the current culture, and an unparseable due date throws,
                ' which aborts the whole batch. Rebuilding the DateTime from year, month and day
                ' drops any time part, so the invoice date and the due date are both just the due
                ' day.
                dueDateD = Date.Parse(purchaseDueDate)
                Dim tempDate = New DateTime(dueDateD.Year, dueDateD.Month, dueDateD.Day)
                Dim tempDateS = tempDate
                purchaseDateString = tempDateS.ToString("yyyy-MM-dd")

                transAcctCode = xTrim(pRow("GLCode"))
                thisInvoice = New XeroInvoice
                lineItems = New List(Of XeroLineItem)
                purchaseSubTotal = Math.Round(xVal(pRow("SubTotal")), 2, MidpointRounding.AwayFromZero)
                freight = Math.Round(xVal(pRow("Freight")), 2, MidpointRounding.AwayFromZero)

                GST = Math.Round(xVal(pRow("GST")), 2, MidpointRounding.AwayFromZero)

                incGST = False

                'get freight number
                ' get fright cost
                'get tax inclusive
                ' get tax
                ' add them.
                taxInclFreight = Math.Round(calcTaxInc(freight, purchaseTaxRate), 2, MidpointRounding.AwayFromZero)
                ' The names are crossed here: taxFreight holds the tax-inclusive subtotal, not
                ' freight. includedTax and excludedTax are the tax portions that calcTaxInc adds
                ' to freight and to the subtotal.
                taxFreight = Math.Round(calcTaxInc(purchaseSubTotal, purchaseTaxRate), 2, MidpointRounding.AwayFromZero)
                includedTax = taxInclFreight - freight
                excludedTax = taxFreight - purchaseSubTotal

                'add them.
                purchaseTax = includedTax + excludedTax
                ' This is the part of the row's GST not explained by freight. For example, if
                ' calcTaxInc adds nothing to a zero freight, GST 5 leaves nextPurchase 5.
                nextPurchase = GST - includedTax 'dollar value of tax

                nextpurchaseNoTaxx = 0
                purchaseTaxx = 0

                ' By default the whole subtotal goes on the parts line. It is replaced only when
                ' the recorded GST disagrees with the tax computed at the default rate.
                nextpurchaseNoTaxx = purchaseSubTotal
                ' incGST is set only when GST is non-zero and differs from purchaseTax. A zero
                ' GST, or a GST equal to the computed tax, keeps the whole subtotal taxable.
                If GST <> 0 And GST <> purchaseTax Then
                    incGST = True
                End If

                If incGST Then 'its an included tax.. work out without tax - add later!?
                    ' Works back from the GST remainder to the taxable base. For example, with
                    ' rate 10, remainder 5 and subtotal 80, the base is 5/10*100 = 50 and
                    ' purchaseTaxx is 30. So 30 goes out as EXEMPTEXPENSES and 50 as INPUT. A zero
                    ' rate here raises a divide-by-zero, which the Catch rewraps.
                    nextpurchaseNoTaxx = (nextPurchase / purchaseTaxRate) * 100
                    purchaseTaxx = purchaseSubTotal - nextpurchaseNoTaxx
                End If

                ' The contact id comes from the column named by linkCode. It is copied to the
                ' contact only when non-empty, so empty ids leave ContactID unset.
                contactID = xTrim(pRow.Item(linkCode))

                'build contact
                Dim contact As New XeroContact
                contact.Name = contactName
                contact.IsSupplier = True
                contact.IsCustomer = False
                If contactID > "" Then contact.ContactID = contactID

                thisInvoice.Contact = contact
                thisInvoice.Type = "ACCPAY"

                ' Credit runs set CreditNoteNumber and regular runs set InvoiceNumber. Both are
                ' "PBS" followed by the row's InvNo.
                If params.isCredit Then
                    thisInvoice.Type = "ACCPAYCREDIT"
                    thisInvoice.CreditNoteNumber = "PBS" & purchaseNo
                Else
                    thisInvoice.InvoiceNumber = "PBS" & purchaseNo
                End If


                purchaseStatus = LCase(xTrim(params.xeroInvoiceStatus))
                ' Every status other than "draft", after trimming and case folding, becomes
                ' AUTHORISED, including an empty status.
                If purchaseStatus <> "draft" Then thisInvoice.Status = "AUTHORISED" Else thisInvoice.Status = "DRAFT"


                thisInvoice.DateString = purchaseDateString
                thisInvoice.DueDateString = purchaseDateString
                If incGST Then
                    myLineItem = New XeroLineItem
                    myLineItem.AccountCode = getCrossOverCode(transAcctCode, crossoverCodeas)
                    myLineItem.Description = "Purchase:NoTax " & purchaseDueDate & " " & contactName
                    myLineItem.ItemCode = ""
                    nextPurchaseNoTax = purchaseTaxx
                    ' For credit runs each amount is negated before rounding, so amounts stored
                    ' negative in the source go out positive.
                    If params.isCredit Then
                        nextPurchaseNoTax = nextPurchaseNoTax * -1
                    End If

                    nextPurchaseNoTax = Math.Round(nextPurchaseNoTax, 2, MidpointRounding.AwayFromZero)


                    myLineItem.UnitAmount = nextPurchaseNoTax
                    myLineItem.Quantity = 1
                    myLineItem.TaxType = "EXEMPTEXPENSES"
                    lineItems.Add(myLineItem)
                End If


                ' The parts line is written whenever the subtotal is non-zero. Its amount is the
                ' full subtotal, or just the derived taxable base when incGST is set.
                If purchaseSubTotal <> 0 Then
                    myLineItem = New XeroLineItem
                    myLineItem.AccountCode = getCrossOverCode(transAcctCode, crossoverCodeas)
                    myLineItem.Description = "Purchase:Parts " & purchaseDueDate & " " & contactName

                    myLineItem.ItemCode = ""
                    If params.isCredit Then
                        nextpurchaseNoTaxx = nextpurchaseNoTaxx * -1
                    End If

                    nextpurchaseNoTaxx = Math.Round(nextpurchaseNoTaxx, 2, MidpointRounding.AwayFromZero)


                    myLineItem.UnitAmount = nextpurchaseNoTaxx
                    myLineItem.Quantity = 1
                    ' A row with zero GST makes its parts line EXEMPTEXPENSES; otherwise the line
                    ' is INPUT.
                    If GST = 0 And purchaseSubTotal <> 0 Then myLineItem.TaxType = "EXEMPTEXPENSES" Else myLineItem.TaxType = "INPUT"
                    lineItems.Add(myLineItem)
                End If

                'add freight item
                If freight <> 0 Then
                    myLineItem = New XeroLineItem
                    myLineItem.ItemCode = ""
                    ' Freight lines always post to the account mapped from the GIFreightCtrl
                    ' control code, not the row's GLCode.
                    myLineItem.AccountCode = crossOverCodeFreight
                    myLineItem.Description = "Purchase:Freight " & purchaseDueDate & " " & contactName

                    If params.isCredit Then
                        ' freight is reassigned from each row at the top of the loop, so negating
                        ' it in place does not carry into the next row.
                        freight = freight * -1
                    End If
                    myLineItem.UnitAmount = freight
                    myLineItem.Quantity = 1
                    If GST = 0 And freight <> 0 Then myLineItem.TaxType = "EXEMPTEXPENSES" Else myLineItem.TaxType = "INPUT"
                    lineItems.Add(myLineItem)
                End If

                ' A row whose subtotal and freight are both zero, with no tax-exempt line, still
                ' yields an invoice. It gets a single zero-amount line on the row's GL account
                ' with no TaxType set.
                If lineItems.Count = 0 Then
                    myLineItem = New XeroLineItem
                    myLineItem.ItemCode = ""
                    myLineItem.AccountCode = getCrossOverCode(transAcctCode, crossoverCodeas)
                    myLineItem.Description = "Purchase:Zero Total (Prepayment or blank invoice)"
                    myLineItem.UnitAmount = 0
                    myLineItem.Quantity = 1
                    lineItems.Add(myLineItem)
                End If
                thisInvoice.LineItems = lineItems

                myInvoices.Add(thisInvoice)

            Next

            Return myInvoices

        Catch ex As Exception
            Dim newErr As String
            newErr = ex.Message
            ' Marked messages come from a lower layer or from NetObj and already carry their
            ' origin. Only unmarked ones get the "!", the method name and the row ID.
            If newErr.StartsWith("!") = False Then ' dont append to coded message!
                newErr = "!buildPurchases:" & purchaseUID & " : " & newErr
            End If
            Throw New Exception(newErr)

        End Try


    End Function

    ''' <summary>
    ''' In DEBUG builds, posting happens only when the debugExportXero setting passes xTrue; release
    ''' builds always post. Every path returns Nothing, so a failure inside XeroPBS.Create reaches
    ''' the caller only as an exception from the awaited task.
    ''' </summary>
    Private Async Function createPurchases(ByVal params As XeroPBSParams, ByVal purchaseCollection As List(Of XeroInvoice)) As Task(Of XeroInvoiceErrorResponse)
        Dim exportToXero As Boolean
#If DEBUG Then
        exportToXero = xTrue(WebConfig.GetParameter("debugExportXero"))

#Else
        exportToXero = True ' assume in live
#End If
        If exportToXero = False Then Return Nothing

        Await XeroPBS.Create(params, purchaseCollection)
        Return Nothing
    End Function

    ''' <summary>
    ''' Selects the sales rows to export from the PBS transaction table joined to customers on
    ''' billto. It returns the DataSet as fetched, ordered by ID, so buildSalesInvoices produces
    ''' invoices in ID order.
    ''' </summary>
    Private Function getSalesInvoices(ByVal params As XeroPBSParams, ByVal controlCodes As DataSet, infoFields As DataSet) As DataSet
        Dim thisSub As String = "getSalesInvoices"

        Dim sqlstring As String
        Try

            Dim fromDateS As String
            Dim toDateS As String

            Dim dLocked As String
            Dim isPBO As Boolean

            fromDateS = ""
            toDateS = ""


            ' Each bound is parsed with the current culture and reformatted as, for example,
            ' 05/Mar/2024 for the # date literals below. An empty bound is left as an empty
            ' string.
            If params.fromDate > "" Then
                Dim tempD As Date
                tempD = Date.Parse(params.fromDate)
                fromDateS = tempD.ToString("dd/MMM/yyyy")

            End If
            If params.toDate > "" Then
                Dim tempD As Date
                tempD = Date.Parse(params.toDate)
                toDateS = tempD.ToString("dd/MMM/yyyy")
            End If

            isPBO = False

            'get settings
            'build sql
            Dim tTime As Date
            ' The lock date uses the full month name (dd/MMMM/yyyy). It is only used when either
            ' date bound is missing.
            tTime = Date.Parse(xTrim(infoFields.Tables(0).Rows(0).Item("DateLocked")))
            dLocked = tTime.ToString("dd/MMMM/yyyy")
            If infoFields.Tables.Count > 0 And infoFields.Tables(0).Rows.Count > 0 Then
                ' When the activated999 flag is set, both tables are read through the pbo and pbs
                ' schema prefixes instead of the default ones.
                isPBO = xTrue(infoFields.Tables(0).Rows(0).Item("activated999"))
            End If

            sqlstring = ""
            sqlstring = ""
            ' orderno is Trade account, Invoice No is delivery docket or Cash rec no. 
            sqlstring = "Select p.UID, c.uid as customeruid, p.ID, p.enteredfrom, c." & linkCode & ", p.custcode, p.billto, c.Name, p.OrderNo, p.InvNo, p.Glcode, p.Subtotal, p.parts, p.labour, p.DueDate, "
            sqlstring &= "p.GST, p.taxf, p.taxg, p.Freight, p.Paid, p.total, p.enteredfrom, p.Exported "
            If isPBO Then
                sqlstring &= " from pbo.Pbstrans as p left join pbs.customer as c "
            Else
                sqlstring &= " from Pbstrans as p left join customer as c "
            End If
            sqlstring &= "on c.custcode = p.billto where  (p.Suspended = false) and "

            ' The date range is applied only when both bounds are given. If either is missing, the
            ' query takes everything due on or after the lock date, with no upper limit.
            If xTrim(params.fromDate) > "" And xTrim(params.toDate) > "" Then
                sqlstring &= " (p.duedate >=#" & fromDateS & "# and p.duedate <=#" & toDateS & "#) "
            Else
                sqlstring &= " (p.duedate >=#" & dLocked & "#) "
            End If

            ' Val and CLng turn non-numeric UID text into 0, and the lower bound is exclusive. For
            ' example, fromUID "100" and toUID "250" select UIDs 101 to 250.
            sqlstring &= " and (p.uid > " & CLng(Val(params.fromUID)) & " and p.uid <= " & CLng(Val(params.toUID)) & ") "

            ' The * wildcard, # date literals and "= false" tests are written for a SQL dialect
            ' that accepts them. Only IE-prefixed IDs with payment method 9 are selected.
            sqlstring &= " and ((p.id like 'IE*' and p.pmtmethod = '9') )"
            ' The sign of the total splits rows between the two runs: negative totals go to credit
            ' runs, and zero or positive totals go to invoice runs. No row is picked up by both.
            If params.isCredit Then
                sqlstring &= " and p.total < 0 " ' was > but if credit enabled on invoice, then -ve values have to be used due to nature of other programs using xero.
            Else
                sqlstring &= " and p.total >= 0 "
            End If


            ' Unless bypassExportFlag is set, rows already marked exported are skipped.
            If params.bypassExportFlag = False Then
                sqlstring &= "and (p.exported = false) "
            End If

            sqlstring &= "Order by p.ID"
            'open recordset

            Dim pds As New DataSet

            pds = NetObj.GetPBSDataDS(sqlstring, params.dbLocation, params.db, 0, True, params.serverIP, "", False, "")

            ' A DataSet name starting with "!" is NetObj's way of reporting an error; it is
            ' rethrown as-is so the Catch keeps the coded message.
            If pds.DataSetName.StartsWith("!") Then Throw New Exception(pds.DataSetName)

            Return pds

        Catch ex As Exception
            Dim newErr As String
            newErr = ex.Message
            If newErr.StartsWith("!") = False Then ' dont append to coded message!
                newErr = "!" & thisSub & " : " & newErr
            End If
            Throw New Exception(newErr)
        End Try
    End Function

    ''' <summary>
    ''' Builds one ACCREC invoice, or ACCRECCREDIT, per sales row. Each row is split into an
    ''' optional tax-exempt line and parts, labour and freight lines. Labour, freight and zero-total
    ''' lines use accounts mapped from control codes, while the exempt and parts lines use the row's
    ''' GLCode.
    ''' </summary>
    Private Function buildSalesInvoices(ByVal params As XeroPBSParams, ByVal salesInvoices As DataSet, ByVal crossoverCodeas As Dictionary(Of String, String), ByVal controlCodes As DataSet, ByVal infoFields As DataSet) As List(Of XeroInvoice)
        Dim incGSTPrices As Boolean
        Dim crossOverCodeFreight = getCrossOverCode(xTrim(controlCodes.Tables(0).Rows(0).Item("FreightCtrl")), crossoverCodeas)
        Dim crossOverCodeLabour = getCrossOverCode(xTrim(controlCodes.Tables(0).Rows(0).Item("LabourCtrl")), crossoverCodeas)
        Dim invoiceUID As String
        Dim crossOverCodeSales = getCrossOverCode(xTrim(controlCodes.Tables(0).Rows(0).Item("SalesCtrl")), crossoverCodeas)
        incGSTPrices = xTrue(infoFields.Tables(0).Rows(0).Item("gstincprice"))
        Dim defTaxCode As String
        defTaxCode = xTrim(infoFields.Tables(0).Rows(0).Item("DefaultTax"))
        Dim defaultTaxRate As Decimal = Math.Round(xVal(infoFields.Tables(0).Rows(0).Item("TaxRate" & defTaxCode)), 2, MidpointRounding.AwayFromZero)

        invoiceUID = ""

        Try
            Dim contactName As String
            Dim enteredFrom As String
            Dim invoiceID As String
            Dim invoiceSubTotal As Decimal

            Dim invoiceDueDate As String
            Dim invoiceDateString As String


            Dim myInvoices As New List(Of XeroInvoice)

            ' Both a missing table and an empty table return an empty list before any row is read.
            If salesInvoices.Tables.Count = 0 Then
                Return myInvoices
            End If

            If salesInvoices.Tables(0).Rows.Count = 0 Then
                Return myInvoices
            End If

            Dim thisInvoice As XeroInvoice

            Dim invoiceTaxx As String

            Dim freight As Decimal
            Dim labour As Decimal
            Dim taxparts As Decimal

            Dim transAcctCode As String
            Dim dueDateD As Date
            Dim contactID As String

            Dim lineItems As List(Of XeroLineItem)
            Dim myLineItem As XeroLineItem
            Dim gst As Decimal
            Dim taxG As Decimal
            Dim noGST As Boolean
            Dim includeSales As Decimal
            Dim includeParts As Decimal
            Dim excludeParts As Decimal
            Dim noTaxAmount As Decimal
            For Each pRow As DataRow In salesInvoices.Tables(0).Rows
                invoiceID = xTrim(pRow("ID"))
                invoiceUID = invoiceID
                invoiceDueDate = xTrim(pRow("duedate"))
                dueDateD = Date.Parse(invoiceDueDate)
                contactName = xTrim(pRow("Name")) & " (" & xTrim(pRow("CustCode")) & ")"

                Dim contactNameDeliver = xTrim(pRow("Name")) & " (" & xTrim(pRow("BillTo")) & ")"

                Dim tempDate = New DateTime(dueDateD.Year, dueDateD.Month, dueDateD.Day)
                Dim tempDateS = tempDate
                invoiceDateString = tempDateS.ToString("yyyy-MM-dd")


                thisInvoice = New XeroInvoice
                lineItems = New List(Of XeroLineItem)
                transAcctCode = xTrim(pRow("GLCode"))
                ' A row without a GLCode throws. The Catch prefixes it with this row's ID, and no
                ' invoices from the batch are returned.
                If transAcctCode = "" Then
                    Throw New Exception("Missing GLCode on PBS Transaction")
                End If

                enteredFrom = xTrim(pRow("EnteredFrom"))


                invoiceSubTotal = Math.Round(xVal(pRow("SubTotal")), 2, MidpointRounding.AwayFromZero)
                includeParts = Math.Round(xVal(pRow("Parts")), 2, MidpointRounding.AwayFromZero)
                labour = Math.Round(xVal(pRow("Labour")), 2, MidpointRounding.AwayFromZero)
                freight = Math.Round(xVal(pRow("Freight")), 2, MidpointRounding.AwayFromZero)
                gst = Math.Round(xVal(pRow("GST")), 2, MidpointRounding.AwayFromZero)
                taxparts = Math.Round(xVal(pRow("TaxF")), 2, MidpointRounding.AwayFromZero)
                taxG = Math.Round(xVal(pRow("TaxG")), 2, MidpointRounding.AwayFromZero)
                includeSales = 0
                excludeParts = 0
                noGST = False  ' this flag as pos used to insert "gst exempt" as tax code - ie: not to an account.

                ' TaxG is rounded to cents first, so anything under half a cent counts as zero. In
                ' that case every line of the invoice becomes EXEMPTOUTPUT.
                If taxG = 0 Then
                    noGST = True
                End If

                ' Splits parts into a taxable amount (includeSales) and an exempt amount
                ' (excludeParts) by the row's source. Any other EnteredFrom value leaves both at
                ' zero, so no NoTax line is written. The parts line, when GST applies, then
                ' carries zero.
                Select Case LCase(enteredFrom)
                    Case "bci"
                        includeSales = includeParts
                        ' For bci the exempt share is what is left of the subtotal after freight,
                        ' labour and parts. For example, 200 - 20 - 50 - 130 = 0, so no NoTax line
                        ' is written.
                        excludeParts = invoiceSubTotal - freight - labour - includeParts  ' will net to zero.. use whatever has been set in GST (GST col from PBS TaxCol
                    Case "wi"
                        ' For wi the exempt TaxF amount is taken out of parts. For example, parts
                        ' 110 and TaxF 10 give a 100 OUTPUT line and a 10 EXEMPTOUTPUT line.
                        includeSales = includeParts - taxparts
                        excludeParts = taxparts
                    Case "ie"
                        includeSales = taxG
                        excludeParts = taxparts
                    Case "pos"
                        ' For pos the taxable amount is TaxG passed through calcPreTax at the
                        ' default rate, while ie uses TaxG unchanged.
                        includeSales = calcPreTax(taxG, defaultTaxRate)
                        excludeParts = taxparts
                End Select


                contactID = xTrim(pRow.Item(linkCode))

                'build contact
                Dim contact As New XeroContact
                contact.Name = contactNameDeliver

                contact.IsCustomer = True
                contact.IsSupplier = False
                If contactID > "" Then contact.ContactID = contactID


                thisInvoice.Contact = contact
                thisInvoice.Type = "ACCREC"
                If params.isCredit Then
                    thisInvoice.Type = "ACCRECCREDIT"
                    thisInvoice.CreditNoteNumber = "PBS" & invoiceID
                Else
                    thisInvoice.InvoiceNumber = "PBS" & invoiceID
                End If
                ' Reference repeats the number so it is present on credit notes too, where
                ' InvoiceNumber is not set. Sales numbers use the row's ID, while purchases use
                ' InvNo.
                thisInvoice.Reference = "PBS" & invoiceID

                invoiceTaxx = LCase(xTrim(params.xeroInvoiceStatus))
                If invoiceTaxx <> "draft" Then thisInvoice.Status = "AUTHORISED" Else thisInvoice.Status = "DRAFT"
                thisInvoice.DateString = invoiceDateString
                thisInvoice.DueDateString = invoiceDateString

                ' Label sale lines less gst
                If Not noGST And excludeParts <> 0 Then
                    myLineItem = New XeroLineItem
                    noTaxAmount = excludeParts
                    If params.isCredit Then
                        noTaxAmount = noTaxAmount * -1
                    End If

                    noTaxAmount = Math.Round(noTaxAmount, 2, MidpointRounding.AwayFromZero)
                    myLineItem.AccountCode = getCrossOverCode(transAcctCode, crossoverCodeas)
                    myLineItem.Description = "Sale:NoTax " & invoiceDueDate & " " & contactName
                    myLineItem.ItemCode = ""
                    myLineItem.UnitAmount = noTaxAmount
                    myLineItem.Quantity = 1
                    myLineItem.TaxType = "EXEMPTOUTPUT"
                    lineItems.Add(myLineItem)
                End If


                ' Whether this line is written depends on the raw Parts column. Its amount is the
                ' taxable share when GST applies, or all of Parts when it does not.
                If includeParts <> 0 Then
                    myLineItem = New XeroLineItem
                    myLineItem.AccountCode = getCrossOverCode(transAcctCode, crossoverCodeas)
                    myLineItem.Description = "Sale:Parts " & invoiceDueDate & " " & contactName

                    myLineItem.ItemCode = ""
                    Dim amt As Decimal
                    amt = 0
                    If noGST = False Then
                        amt = includeSales
                    Else
                        amt = includeParts
                    End If

                    If params.isCredit Then
                        amt = amt * -1
                    End If
                    amt = Math.Round(amt, 2, MidpointRounding.AwayFromZero)


                    myLineItem.UnitAmount = amt
                    myLineItem.Quantity = 1
                    If noGST Then
                        myLineItem.TaxType = "EXEMPTOUTPUT"
                    Else
                        myLineItem.TaxType = "OUTPUT"
                    End If

                    lineItems.Add(myLineItem)
                End If

                ' Labour is never split; it goes whole to the LabourCtrl account, with its tax
                ' type set by noGST.
                If labour <> 0 Then
                    myLineItem = New XeroLineItem
                    myLineItem.AccountCode = crossOverCodeLabour
                    myLineItem.Description = "Sale:Labour " & invoiceDueDate & " " & contactName

                    myLineItem.ItemCode = ""
                    Dim amt As Decimal
                    amt = 0
                    amt = labour
                    If params.isCredit Then
                        amt = amt * -1
                    End If

                    amt = Math.Round(amt, 2, MidpointRounding.AwayFromZero)

                    myLineItem.UnitAmount = amt
                    myLineItem.Quantity = 1
                    If noGST Then
                        myLineItem.TaxType = "EXEMPTOUTPUT"
                    Else
                        myLineItem.TaxType = "OUTPUT"
                    End If
                    lineItems.Add(myLineItem)
                End If

                'add freight item
                If freight <> 0 Then
                    myLineItem = New XeroLineItem
                    myLineItem.ItemCode = ""
                    myLineItem.AccountCode = crossOverCodeFreight

                    myLineItem.Description = "Sale:Freight " & invoiceDueDate & " " & contactName
                    Dim amt As Decimal
                    amt = 0
                    amt = freight


                    If params.isCredit Then
                        amt = amt * -1
                    End If

                    amt = Math.Round(amt, 2, MidpointRounding.AwayFromZero)
                    myLineItem.UnitAmount = amt
                    myLineItem.Quantity = 1
                    If noGST Then
                        myLineItem.TaxType = "EXEMPTOUTPUT"
                    Else
                        myLineItem.TaxType = "OUTPUT"
                    End If
                    lineItems.Add(myLineItem)
                End If

                ' A row with no non-zero amounts still exports as a single zero line. Unlike
                ' purchases, it posts to the SalesCtrl account rather than the row's GLCode.
                If lineItems.Count = 0 Then
                    myLineItem = New XeroLineItem
                    myLineItem.ItemCode = ""
                    myLineItem.AccountCode = crossOverCodeSales
                    myLineItem.Description = "Sale:Zero Total (Prepayment or blank invoice)"
                    myLineItem.UnitAmount = 0
                    myLineItem.Quantity = 1
                    lineItems.Add(myLineItem)
                End If
                thisInvoice.LineItems = lineItems

                myInvoices.Add(thisInvoice)

            Next

            Return myInvoices

        Catch ex As Exception
            Dim newErr As String
            newErr = ex.Message
            If newErr.StartsWith("!") = False Then ' dont append to coded message!
                newErr = "!buildSalesInvoices:" & invoiceUID & " : " & newErr
            End If
            Throw New Exception(newErr)

        End Try
    End Function

    ''' <summary>
    ''' Uses the same posting rule as createPurchases: DEBUG builds post only when debugExportXero
    ''' passes xTrue, and the result is always Nothing, so failures surface only as exceptions.
    ''' </summary>
    Private Async Function createSalesInvoices(ByVal params As XeroPBSParams, ByVal salesInvoiceCollection As List(Of XeroInvoice)) As Task(Of XeroInvoiceErrorResponse)
        Dim exportToXero As Boolean
#If DEBUG Then
        exportToXero = xTrue(WebConfig.GetParameter("debugExportXero"))

#Else
        exportToXero = True ' assume in live
#End If

        If exportToXero = False Then Return Nothing

        Await XeroPBS.Create(params, salesInvoiceCollection)

        Return Nothing
    End Function

#End Region 'xero
End Class
