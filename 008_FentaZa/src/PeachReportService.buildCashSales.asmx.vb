' Builds receivable invoices from a table of cash sales, and dispatches Woo web-service requests
' by function name. buildCashSales groups the sale rows by due date and payment method and gives
' each group its own invoice named by payment method. Rows whose totPc share is positive also add
' to one shared invoice per due date. Every invoice keeps one line per account code and
' description and sums row amounts into it. Both methods label failures with a "!"-prefixed
' message naming the method. Option Compare Text makes every string = and > in this file
' case-insensitive, including those inside the lambdas.
Option Compare Text

Imports System.ComponentModel
Imports System.Data.Odbc
Imports System.Drawing
Imports System.Net.Http
Imports System.Web
Imports System.Web.Script.Serialization
Imports System.Web.UI
Imports Microsoft.Reporting.WebForms
Imports PeachOnlineServer
Imports System.Security.Cryptography
Imports Models

Partial Public Class PeachReportService
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Returns invoices in the order they are created: a shared invoice appears the first time a
    ''' row of its due date needs it, and each group's own invoice follows once all of that group's
    ''' rows are read. controlCodes and infoFields must each hold a row in their first table, since
    ''' row 0 is read before any check. An empty cashSales gives an empty list.
    ''' </summary>
    Private Function buildCashSales(ByVal params As XeroPBSParams, ByVal cashSales As DataSet, ByVal controlCodes As DataSet, crossoverCodes As Dictionary(Of String, String), ByVal infoFields As DataSet) As List(Of XeroInvoice)
        ' Labour and freight lines post to these control accounts, mapped through crossoverCodes.
        ' Parts and tax lines post to each row's own GLCode instead.
        Dim freightControl As String = getCrossOverCode(xTrim(controlCodes.Tables(0).Rows(0).Item("FreightCtrl")), crossoverCodes)
        Dim labourControl As String = getCrossOverCode(xTrim(controlCodes.Tables(0).Rows(0).Item("LabourCtrl")), crossoverCodes)
        Dim salesControl As String = getCrossOverCode(xTrim(controlCodes.Tables(0).Rows(0).Item("SalesCtrl")), crossoverCodes)

        Dim isGSTIncludedInPrice As Boolean = xTrue(infoFields.Tables(0).Rows(0).Item("gstincprice"))
        Dim defaultTax As String = xTrim(infoFields.Tables(0).Rows(0).Item("DefaultTax"))
        ' The rate column is picked by the default tax code, so a DefaultTax of 2 reads column
        ' TaxRate2. The rate is rounded to two places, and only the pos branch uses it.
        Dim taxRate As Decimal = Math.Round(xVal(infoFields.Tables(0).Rows(0).Item("TaxRate" & defaultTax)), 2, MidpointRounding.AwayFromZero)

        Dim b2bNow As DateTime = Now()
        ' The build time, on a 24-hour clock, is part of every reference. References differ
        ' between runs that start at different seconds, and all invoices within one run share the
        ' same stamp.
        Dim todaystring As String = b2bNow.ToString("HHmmss")
        ' Holds the contact name of the group being built so the catch block can say which group
        ' failed. It stays empty if the failure comes before the first group.
        Dim shortStringTmp As String = ""
        Try
            Dim pymtListing As New PaymentSourceListing
            Dim returnList As New List(Of XeroInvoice)
            Dim sharedInvoices As New List(Of XeroInvoice)
            ' No table or no rows means nothing to post, so an empty list goes back rather than an
            ' error.
            If cashSales.Tables.Count = 0 Then
                Return returnList
            End If
            If cashSales.Tables(0).Rows.Count = 0 Then
                Return returnList
            End If

            Dim sepList As New List(Of String)
            Dim dv As DataView = New DataView(cashSales.Tables(0))
            ' ToTable with distinct set to True keeps one row per due date and payment method
            ' pair, so each pair is processed once however many sales share it.
            Dim distinctPaymentTypes As DataTable = dv.ToTable(True, "duedate", "pmtmethod")


            For Each crs As DataRow In distinctPaymentTypes.Rows
                Dim dd As String = xTrim(crs.Item("duedate"))
                Dim oo As String = xTrim(crs.Item("pmtmethod"))
                ' The pair is packed into one string with "~_" between its parts and split apart
                ' again in the next loop.
                Dim combined As String = dd & "~_" & oo
                sepList.Add(combined)
            Next

            For Each disRow As String In sepList
                ' Parsing gives back a DateTime. Its time of day is dropped for the date strings,
                ' but the full value goes into the row filter and the line descriptions.
                Dim duedate As DateTime = DateTime.Parse(Split(disRow, "~_")(0))
                Dim pymtMde As String = Split(disRow, "~_")(1)
                ' A payment code with no known name falls back to the code itself.
                Dim pmtName As String = pymtListing.getPaymentName(pymtMde)
                If pmtName = "" Then pmtName = pymtMde
                Dim dte2 As New DateTime(duedate.Year, duedate.Month, duedate.Day)
                Dim dueDateText As String = dte2.ToString("yyyy-MM-dd")

                ' The group's own invoice is named by its payment method. reference always uses
                ' the name for code "1", so every group of the same due date in one run shares one
                ' reference. For a run at 14:30:05 and a payment name of Cash, the name is SUM,
                ' the six-digit due date, then "143005-Cash".
                Dim salesContactName As String = "SUM" & duedate.ToString("ddMMyy") & todaystring & "-" & pmtName
                Dim reference As String = "SUM" & duedate.ToString("ddMMyy") & todaystring & "-" & pymtListing.getPaymentName("1")
                shortStringTmp = salesContactName

                ' *********************************************************
                ' Reference will determine whether an Invoice should be
                ' written for the sales contact specified
                ' While looping thru each SALES ROW we need to work out
                ' if we need to create a NEW XERO INVOICE or add a sales row 
                ' to the existing Invoice (we'll store the array ref for the 
                ' invoiceNum). The only other pivot will be item.account code.
                ' If that account code is already on a salesline then accumulate 
                ' otherwise add a salesline.
                ' *******************************************************

                Dim filteredDRs() As DataRow = cashSales.Tables(0).Select("duedate = '" & duedate & "' and pmtmethod = '" & pymtMde & "'")
                If filteredDRs.Count > 0 Then

                    ' Looks for the shared invoice that an earlier group made for this due date.
                    ' Membership in sharedInvoices is required because a group paid by code "1"
                    ' gives its own invoice the same reference text, and that invoice must not be
                    ' picked. -1 means none exists yet; one is made only when a row needs it.
                    Dim invCount As Integer = returnList.FindIndex(Function(m) m.Reference = reference AndAlso sharedInvoices.Contains(m))

                    ' *********************************************************
                    ' At this point the invoiceNum is either EMPTY - which means
                    ' we will have to CREATE a New XeroInvoice object or POPULATED
                    ' which means we can just add to the SaleLine
                    Dim newInvoice As New XeroInvoice
                    ' Collects the lines of this group's own invoice, which is assembled and
                    ' appended only after every row of the group is read.
                    Dim newSalesLineList As New List(Of XeroLineItem)
                    ' Overwritten by each row, so the group's invoice takes the contact of its
                    ' last row.
                    Dim cashSaleCustomerID As String = ""
                    Dim cashSaleCustomerName As String = ""


                    ' *********************************************************
                    ' The enumeration of each sale will create either a pay line total
                    ' or it will find an invoice row for the specified stock / material / item
                    ' It will also create any new lines that are required for toally new
                    ' items.

                    For Each cashcustrow As DataRow In filteredDRs
                        Dim GLCode As String = xTrim(cashcustrow("GLCode"))
                        If GLCode = "" Then
                            ' A row without a GLCode stops the whole build. The catch below turns
                            ' this into a "!buildCashSales:" message naming the group.
                            Throw New Exception("Missing GLCode on PBS Transaction")
                        End If
                        Dim lineType As String = xTrim(cashcustrow("EnteredFrom"))

                        ' Every amount is rounded to cents, with halves away from zero, before
                        ' use, so all later sums work on two-place values.
                        Dim tot As Decimal = Math.Round(xVal(cashcustrow("tot")), 2, MidpointRounding.AwayFromZero)
                        Dim rec As Decimal = Math.Round(xVal(cashcustrow("rec")), 2, MidpointRounding.AwayFromZero)
                        Dim pri As Decimal = Math.Round(xVal(cashcustrow("pri")), 2, MidpointRounding.AwayFromZero)
                        Dim ten As Decimal = Math.Round(xVal(cashcustrow("ten")), 2, MidpointRounding.AwayFromZero)
                        Dim subTotal As Decimal = Math.Round(xVal(cashcustrow("SubTotal")), 2, MidpointRounding.AwayFromZero)
                        Dim partsAmount As Decimal = Math.Round(xVal(cashcustrow("Parts")), 2, MidpointRounding.AwayFromZero)
                        Dim labourAmount As Decimal = Math.Round(xVal(cashcustrow("Labour")), 2, MidpointRounding.AwayFromZero)
                        Dim freightAmount As Decimal = Math.Round(xVal(cashcustrow("Freight")), 2, MidpointRounding.AwayFromZero)
                        Dim gstAmount As Decimal = Math.Round(xVal(cashcustrow("GST")), 2, MidpointRounding.AwayFromZero)
                        Dim taxFreight As Decimal = Math.Round(xVal(cashcustrow("TaxF")), 2, MidpointRounding.AwayFromZero)
                        Dim taxGoods As Decimal = Math.Round(xVal(cashcustrow("TaxG")), 2, MidpointRounding.AwayFromZero)

                        ' calcPc splits each row into two shares of tot. totPc, from ten, goes to
                        ' the shared invoice. priPc, from rec less ten and pri, goes to the
                        ' group's own invoice. Both are rounded to two places.
                        Dim totProportion As Decimal = ten
                        Dim recProportion As Decimal = rec - ten - pri
                        Dim totPc As Decimal = Math.Round(calcPc(totProportion, tot), 2, MidpointRounding.AwayFromZero)
                        Dim priPc As Decimal = Math.Round(calcPc(recProportion, tot), 2, MidpointRounding.AwayFromZero)

                        ' GET THE FIXED FACTS
                        Dim preTaxAmount As Decimal = 0
                        Dim taxAmount As Decimal = 0
                        Dim noTax As Boolean = False
                        ' A row with no TaxG counts as untaxed. It gets no tax line, and its
                        ' parts, labour and freight lines are marked EXEMPTOUTPUT.
                        If taxGoods = 0 Then noTax = True

                        ' EnteredFrom picks how the pre-tax parts value and the tax value are
                        ' found. Any other value leaves both at zero, so that row adds no tax line
                        ' and, if taxed, a parts line worth nothing.
                        If LCase(lineType) = "bci" Then
                            preTaxAmount = partsAmount
                            ' For bci the tax is what remains of SubTotal after freight, labour
                            ' and parts: a SubTotal of 115 with 10 freight, 20 labour and 50 parts
                            ' gives 35.
                            taxAmount = subTotal - freightAmount - labourAmount - partsAmount
                        ElseIf LCase(lineType) = "wi" Then
                            ' For wi the TaxF amount is both the tax and what is taken off Parts
                            ' to get the pre-tax value.
                            preTaxAmount = partsAmount - taxFreight
                            taxAmount = taxFreight
                        ElseIf LCase(lineType) = "ie" Then
                            preTaxAmount = taxGoods
                            taxAmount = taxFreight
                        ElseIf LCase(lineType) = "pos" Then
                            ' For pos the pre-tax value comes from calcPreTax applied to TaxG and
                            ' the default tax rate.
                            preTaxAmount = calcPreTax(taxGoods, taxRate)
                            taxAmount = taxFreight

                        End If

                        ' linkCode names the column holding the customer ID. It is read per row,
                        ' and the final row's value is the one left for the group's invoice.
                        cashSaleCustomerID = xTrim(cashcustrow.Item(linkCode))
                        cashSaleCustomerName = xTrim(cashcustrow.Item("Name"))
                        ' *********************************************************
                        ' IF WE DON'T ALREADY HAVE AN INVOICE OBJECT CREATE NOW 
                        ' AND EXTRACTION OF CLIENT DETAIL
                        If (totPc > 0) AndAlso (invCount = -1) Then
                            Dim newCashSale As New XeroInvoice
                            Dim newContact As New XeroContact
                            newContact.Name = cashSaleCustomerName
                            newContact.IsCustomer = True
                            newContact.IsSupplier = False
                            ' An empty ID leaves ContactID unset, so the contact is known by name
                            ' alone.
                            If cashSaleCustomerID > "" Then
                                newContact.ContactID = cashSaleCustomerID
                            End If
                            newCashSale.Reference = reference
                            newCashSale.LineItems = New List(Of XeroLineItem)
                            newCashSale.Status = "AUTHORISED"
                            newCashSale.Type = "ACCREC"
                            newCashSale.Contact = newContact
                            ' Date and due date are both the due date with its time dropped,
                            ' written as yyyy-MM-dd.
                            newCashSale.DateString = dueDateText
                            newCashSale.DueDateString = dueDateText
                            returnList.Add(newCashSale)
                            sharedInvoices.Add(newCashSale)

                            ' RETURN INVOICE OBJECT NUMBER (SHOULD BE THE LAST ELEMENT OF DIMed ARRAY)
                            invCount = returnList.FindIndex(Function(m) m.Reference = reference AndAlso sharedInvoices.Contains(m))

                        End If


                        ' A tax line is written only for taxed rows whose tax value is not zero.
                        ' It carries the EXEMPTOUTPUT tax type and the NoTax description.
                        If (noTax = False) And (taxAmount <> 0) Then
                            Dim noTaxDescription As String = "SUM Sale:NoTax " & duedate
                            If totPc > 0 Then
                                ' Lines are matched on account code and description together. Each
                                ' distinct pair becomes one line whose UnitAmount is a running
                                ' total across rows and groups.
                                Dim invLineIdx As Integer = returnList(invCount).LineItems.FindIndex(Function(m) m.AccountCode = getCrossOverCode(GLCode, crossoverCodes) AndAlso m.Description = noTaxDescription)
                                If invLineIdx = -1 Then
                                    Dim invLine As New XeroLineItem
                                    invLine.ItemCode = ""
                                    invLine.Quantity = CStr(1)
                                    invLine.UnitAmount = CStr(0D)
                                    invLine.AccountCode = getCrossOverCode(GLCode, crossoverCodes)
                                    invLine.Description = noTaxDescription
                                    invLine.TaxType = "EXEMPTOUTPUT"
                                    returnList(invCount).LineItems.Add(invLine)
                                    ' After the add, the same search finds the new line, since no
                                    ' match existed before it.
                                    invLineIdx = returnList(invCount).LineItems.FindIndex(Function(m) m.AccountCode = getCrossOverCode(GLCode, crossoverCodes) AndAlso m.Description = noTaxDescription)
                                End If
                                ' The shared invoice gets the totPc share of the tax, rounded to
                                ' cents before it is added, so the line total is a sum of rounded
                                ' parts.
                                Dim invLineValue As Decimal = calcPcValue(totPc, taxAmount)
                                invLineValue = Math.Round(invLineValue, 2, MidpointRounding.AwayFromZero)
                                returnList(invCount).LineItems(invLineIdx).UnitAmount += Convert.ToDouble(invLineValue)
                            End If
                            ' The group's own invoice gets this line whenever the condition above
                            ' holds, whatever priPc is; only the amount depends on it.
                            Dim saleLineIdx As Integer = newSalesLineList.FindIndex(Function(m) m.AccountCode = getCrossOverCode(GLCode, crossoverCodes) AndAlso m.Description = noTaxDescription)
                            If saleLineIdx = -1 Then
                                Dim saleLine As New XeroLineItem
                                saleLine.ItemCode = ""
                                saleLine.Quantity = CStr(1)
                                saleLine.UnitAmount = CStr(0D)
                                saleLine.AccountCode = getCrossOverCode(GLCode, crossoverCodes)
                                saleLine.Description = noTaxDescription
                                saleLine.TaxType = "EXEMPTOUTPUT"
                                newSalesLineList.Add(saleLine)
                                saleLineIdx = newSalesLineList.FindIndex(Function(m) m.AccountCode = getCrossOverCode(GLCode, crossoverCodes) AndAlso m.Description = noTaxDescription)
                            End If
                            Dim saleLineValue As Decimal = calcPcValue(priPc, taxAmount)
                            saleLineValue = Math.Round(saleLineValue, 2, MidpointRounding.AwayFromZero)
                            newSalesLineList(saleLineIdx).UnitAmount += Convert.ToDouble(saleLineValue)
                        End If

                        ' STOCK LINES ONLY

                        If partsAmount <> 0 Then
                            ' Parts lines post to the row's own GLCode after crossover mapping, so
                            ' sales to different ledgers stay on separate lines.
                            Dim partsDescription As String = "SUM Sale:Parts " & duedate
                            If totPc > 0 Then
                                Dim invLineIdx As Integer = returnList(invCount).LineItems.FindIndex(Function(m) m.AccountCode = getCrossOverCode(GLCode, crossoverCodes) AndAlso m.Description = partsDescription)
                                If invLineIdx = -1 Then
                                    Dim invLine As New XeroLineItem
                                    invLine.ItemCode = ""
                                    invLine.Quantity = CStr(1)
                                    invLine.UnitAmount = CStr(0D)
                                    invLine.AccountCode = getCrossOverCode(GLCode, crossoverCodes)
                                    invLine.Description = partsDescription
                                    If noTax Then
                                        invLine.TaxType = "EXEMPTOUTPUT"
                                    Else
                                        invLine.TaxType = "OUTPUT"
                                    End If
                                    returnList(invCount).LineItems.Add(invLine)
                                    invLineIdx = returnList(invCount).LineItems.FindIndex(Function(m) m.AccountCode = getCrossOverCode(GLCode, crossoverCodes) AndAlso m.Description = partsDescription)
                                End If
                                Dim invLineValue As Decimal = 0
                                ' Taxed rows post the pre-tax value found by the EnteredFrom
                                ' branch, and untaxed rows post the raw Parts amount.
                                If noTax = False Then
                                    invLineValue = calcPcValue(totPc, preTaxAmount)
                                Else
                                    invLineValue = calcPcValue(totPc, partsAmount)
                                End If
                                invLineValue = Math.Round(invLineValue, 2, MidpointRounding.AwayFromZero)
                                returnList(invCount).LineItems(invLineIdx).UnitAmount += Convert.ToDouble(invLineValue)
                            End If
                            Dim saleLineIdx As Integer = newSalesLineList.FindIndex(Function(m) m.AccountCode = getCrossOverCode(GLCode, crossoverCodes) AndAlso m.Description = partsDescription)
                            If saleLineIdx = -1 Then
                                Dim saleLine As New XeroLineItem
                                saleLine.ItemCode = ""
                                saleLine.Quantity = CStr(1)
                                saleLine.UnitAmount = CStr(0D)
                                saleLine.AccountCode = getCrossOverCode(GLCode, crossoverCodes)
                                saleLine.Description = partsDescription
                                If noTax Then
                                    saleLine.TaxType = "EXEMPTOUTPUT"
                                Else
                                    saleLine.TaxType = "OUTPUT"
                                End If
                                newSalesLineList.Add(saleLine)
                                saleLineIdx = newSalesLineList.FindIndex(Function(m) m.AccountCode = getCrossOverCode(GLCode, crossoverCodes) AndAlso m.Description = partsDescription)
                            End If
                            Dim saleLineValue As Decimal = 0
                            If noTax = False Then
                                saleLineValue = calcPcValue(priPc, preTaxAmount)
                            Else
                                saleLineValue = calcPcValue(priPc, partsAmount)
                            End If
                            saleLineValue = Math.Round(saleLineValue, 2, MidpointRounding.AwayFromZero)
                            newSalesLineList(saleLineIdx).UnitAmount += Convert.ToDouble(saleLineValue)
                        End If

                        If labourAmount <> 0 Then
                            ' Labour and freight lines post to the control accounts read at the
                            ' start, not to GLCode, so each invoice has one labour line and one
                            ' freight line at most. Their amount is the raw Labour or Freight
                            ' figure, taxed or not.
                            Dim labourDescription As String = "SUM Sale:Labour " & duedate
                            If totPc > 0 Then
                                Dim invLineIdx As Integer = returnList(invCount).LineItems.FindIndex(Function(m) m.AccountCode = labourControl AndAlso m.Description = labourDescription)
                                If invLineIdx = -1 Then
                                    Dim invLine As New XeroLineItem
                                    invLine.ItemCode = ""
                                    invLine.Quantity = CStr(1)
                                    invLine.UnitAmount = CStr(0D)
                                    invLine.AccountCode = labourControl
                                    invLine.Description = labourDescription
                                    If noTax Then
                                        invLine.TaxType = "EXEMPTOUTPUT"
                                    Else
                                        invLine.TaxType = "OUTPUT"
                                    End If
                                    returnList(invCount).LineItems.Add(invLine)
                                    invLineIdx = returnList(invCount).LineItems.FindIndex(Function(m) m.AccountCode = labourControl AndAlso m.Description = labourDescription)
                                End If
                                Dim invLineValue As Decimal = 0
                                invLineValue = calcPcValue(totPc, labourAmount)
                                invLineValue = Math.Round(invLineValue, 2, MidpointRounding.AwayFromZero)
                                returnList(invCount).LineItems(invLineIdx).UnitAmount += Convert.ToDouble(invLineValue)
                            End If
                            Dim saleLineIdx As Integer = newSalesLineList.FindIndex(Function(m) m.AccountCode = labourControl AndAlso m.Description = labourDescription)
                            If saleLineIdx = -1 Then
                                Dim saleLine As New XeroLineItem
                                saleLine.ItemCode = ""
                                saleLine.Quantity = CStr(1)
                                saleLine.UnitAmount = CStr(0D)
                                saleLine.AccountCode = labourControl
                                saleLine.Description = labourDescription
                                If noTax Then
                                    saleLine.TaxType = "EXEMPTOUTPUT"
                                Else
                                    saleLine.TaxType = "OUTPUT"
                                End If
                                newSalesLineList.Add(saleLine)
                                saleLineIdx = newSalesLineList.FindIndex(Function(m) m.AccountCode = labourControl AndAlso m.Description = labourDescription)
                            End If
                            Dim saleLineValue As Decimal = 0
                            saleLineValue = calcPcValue(priPc, labourAmount)
                            saleLineValue = Math.Round(saleLineValue, 2, MidpointRounding.AwayFromZero)
                            newSalesLineList(saleLineIdx).UnitAmount += Convert.ToDouble(saleLineValue)
                        End If

                        If freightAmount <> 0 Then
                            ' Freight follows the labour pattern, with freightControl as the
                            ' account.
                            Dim freightDescription As String = "SUM Sale:Freight " & duedate
                            If totPc > 0 Then
                                Dim invLineIdx As Integer = returnList(invCount).LineItems.FindIndex(Function(m) m.AccountCode = freightControl AndAlso m.Description = freightDescription)
                                If invLineIdx = -1 Then
                                    Dim invLine As New XeroLineItem
                                    invLine.ItemCode = ""
                                    invLine.Quantity = CStr(1)
                                    invLine.UnitAmount = CStr(0D)
                                    invLine.AccountCode = freightControl
                                    invLine.Description = freightDescription
                                    If noTax Then
                                        invLine.TaxType = "EXEMPTOUTPUT"
                                    Else
                                        invLine.TaxType = "OUTPUT"
                                    End If
                                    returnList(invCount).LineItems.Add(invLine)
                                    invLineIdx = returnList(invCount).LineItems.FindIndex(Function(m) m.AccountCode = freightControl AndAlso m.Description = freightDescription)
                                End If
                                Dim invLineValue As Decimal = 0
                                invLineValue = calcPcValue(totPc, freightAmount)
                                invLineValue = Math.Round(invLineValue, 2, MidpointRounding.AwayFromZero)
                                returnList(invCount).LineItems(invLineIdx).UnitAmount += Convert.ToDouble(invLineValue)
                            End If
                            Dim saleLineIdx As Integer = newSalesLineList.FindIndex(Function(m) m.AccountCode = freightControl AndAlso m.Description = freightDescription)
                            If saleLineIdx = -1 Then
                                Dim saleLine As New XeroLineItem
                                saleLine.ItemCode = ""
                                saleLine.Quantity = CStr(1)
                                saleLine.UnitAmount = CStr(0D)
                                saleLine.AccountCode = freightControl
                                saleLine.Description = freightDescription
                                If noTax Then
                                    saleLine.TaxType = "EXEMPTOUTPUT"
                                Else
                                    saleLine.TaxType = "OUTPUT"
                                End If
                                newSalesLineList.Add(saleLine)
                                saleLineIdx = newSalesLineList.FindIndex(Function(m) m.AccountCode = freightControl AndAlso m.Description = freightDescription)
                            End If
                            Dim saleLineValue As Decimal = 0
                            saleLineValue = calcPcValue(priPc, freightAmount)
                            saleLineValue = Math.Round(saleLineValue, 2, MidpointRounding.AwayFromZero)
                            newSalesLineList(saleLineIdx).UnitAmount += Convert.ToDouble(saleLineValue)
                        End If
                    Next


                    ' ASSEMBLE THE INVOICE

                    newInvoice.LineItems = newSalesLineList
                    ' The group's invoice is built only after the row loop, so it holds every line
                    ' the group accumulated. Its reference is the payment-specific name, unlike
                    ' the shared invoice.
                    newInvoice.Type = "ACCREC"
                    newInvoice.Reference = salesContactName
                    newInvoice.Status = "AUTHORISED"
                    newInvoice.DateString = dueDateText
                    newInvoice.DueDateString = dueDateText

                    ' PLUGIN NEW CONTACT OBJECT NOW THAT WE HAVE INVOICE
                    Dim cashSaleContact As New XeroContact
                    ' The contact takes the name and ID left by the last row of the group.
                    cashSaleContact.Name = cashSaleCustomerName
                    cashSaleContact.IsCustomer = True
                    cashSaleContact.IsSupplier = False
                    If cashSaleCustomerID > "" Then
                        cashSaleContact.ContactID = cashSaleCustomerID
                    End If
                    newInvoice.Contact = cashSaleContact

                    ' Added for every group with at least one matching row, even if it ends with
                    ' no lines.
                    returnList.Add(newInvoice)


                End If
            Next

            Return returnList
        Catch ex As Exception
            Dim emsg As String = ex.Message
            ' A message already starting with "!" was labelled by an inner handler and passes on
            ' as is. Otherwise it is prefixed with the method name and the group's contact name.
            ' The new Exception carries only the message text.
            If Not emsg.StartsWith("!") Then
                emsg = "!buildCashSales:" & shortStringTmp & " : " & emsg
            End If
            Throw New Exception(emsg)
        End Try

    End Function

    ''' <summary>
    ''' Decodes the request string with GenRpt.alphaX, deserializes it into WooPBSParams, and runs
    ''' the task whose name matches funcName, ignoring case, blocking on its Result. An unknown
    ''' funcName returns an empty string. Errors are logged and returned as a "!"-prefixed message
    ''' instead of being thrown, so callers must check the text for a leading "!".
    ''' </summary>
    Public Function prs_WooWebService(ByVal [params] As String) As String
        Try

            Dim returnString As String = ""
            Dim plist As Models.WooPBSParams = Deserialize(Of WooPBSParams)(GenRpt.alphaX([params]))

            ' Get the ALPHA from QS
            Dim alphaString As String = GenRpt.alphaX([params])
            ' The decoded parameters go to the integration log before any work runs.
            addToIntegrationLogFile("WooWebService Params = " & alphaString)

            Dim stp As New PBSStopwatch
            stp.Start()

            If LCase(plist.funcName) = "checkconnection" Then

                ' Result blocks until the asynchronous call finishes, so the method returns only
                ' after the remote work is done.
                returnString = wooCheckConnection(plist).Result

            ElseIf LCase(plist.funcName) = "getorders" Then

                returnString = wooGetWooOrders(plist).Result

            ElseIf LCase(plist.funcName) = "getcustomers" Then

                returnString = wooGetWooCustomers(plist).Result

            ElseIf LCase(plist.funcName) = "updateorders" Then

                returnString = wooUpdateOrders(plist).Result

            ElseIf LCase(plist.funcName) = "uploadproducts" Then

                returnString = wooUploadProducts(plist).Result

            ElseIf LCase(plist.funcName) = "getpictures" Then

                returnString = wooGetWooPictures(plist).Result

            End If


            ' Timing is logged under funcName only when the call completes; a failure skips this
            ' step.
            stp.WriteLogStep(plist.funcName, "wooWebService - TOTAL TIME")
            Return returnString
        Catch ex As Exception
            Dim emsg As String = ex.Message
            ' Same "!" convention as buildCashSales: a message that is already labelled passes on
            ' unchanged.
            If Not emsg.StartsWith("!") Then emsg = "!prs_WooWebService : " & emsg
            addToIntegrationLogFile(emsg)
            Return emsg
        End Try

    End Function


End Class
