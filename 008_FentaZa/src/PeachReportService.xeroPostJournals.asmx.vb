' Sends accounting data from the local database to Xero: GL journals, CI and GIM journals,
' purchase bills, sales invoices, cash sales and contacts. Each export builds a XeroPBS object
' from params and calls its xeroInitialise. It loads control GL codes, info fields and crossover
' codes through the helpers lower down, posts the built payloads and then records the export in
' the database. Failures travel as strings that start with "!", and the helpers that read the
' database log such strings and then throw them. Option Compare Text makes "=", "<>" and Like on
' strings here case-insensitive, including the checks against "Success".
Option Compare Text

Imports System.Web
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Data.OleDb
Imports System.Drawing
Imports System.IO
Imports System.IO.Ports
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.Web.Script.Services
Imports System.Web.Script.Serialization
Imports GemBox.Spreadsheet
Imports System.Text.RegularExpressions
Imports System.Net.Mail
Imports System.Math
Imports System.Data.DataTableExtensions
Imports System.Net.Http
Imports System.Net.Http.Headers


Partial Public Class PeachReportService
    Inherits System.Web.UI.Page

#Region "xeroExport"


    '////////////////////////////////////
    'Xero Export Journals
    '////////////////////////////////////
    Private Async Function xeroPostJournals(ByVal params As Models.XeroPBSParams) As Task(Of String)
        ' Runs the full journal export in a fixed order. It refuses if the period is already
        ' exported, fetches the export range, initialises Xero and loads GST accounts, tracking
        ' categories and GLTrn rows. getSalesJournals splits those rows into one payload string
        ' per transaction type, and each non-empty payload is then posted. Per-type failures are
        ' only collected in msg. The return value comes from the registration step after the Try
        ' block, or from an early "!" return or exception inside it.
        Dim xeroInitRes As String
        Dim journalsAlreadyExportedCheck As String
        Dim crossoverCodesCheck As String
        Dim msg As String
        Dim exportValues As String
        Dim exportVals As String()
        Dim exportFrom As String
        Dim exportTo As String
        Dim jrnl As Models.XeroJournal
        Dim serialJrnl As String
        Dim controlCodes As DataSet
        Dim crossoverCodes As Dictionary(Of String, String)
        Dim codesCheck As String
        Dim xJournals As List(Of Models.XeroJournal)
        Dim myObj As New XeroPBS(params)
        Dim infoFields As DataSet
        Dim dxExported As String
        Dim glTrans As DataSet
        Dim gst As XeroPBS.GSTAccnts
        Dim totgst As Decimal
        Dim totcost As Decimal
        Dim exptotcost As Decimal
        Dim expgst As Decimal
        Dim sjml As String
        Dim pjml As String()
        Dim jml As String
        Dim vojml As String()
        Dim tracking As List(Of Models.TrackingCategory)
        Dim lineItem As Models.XeroLineItem
        Dim bidLineItem As Models.XeroLineItem
        Dim salesCreditNoteLineItem As Models.XeroLineItem
        Dim salesQTYReturnedLineItem As Models.XeroLineItem
        Dim portionBalanceCreditNoteLineItem As Models.XeroLineItem
        Dim subContractCreditNoteLineItem As Models.XeroLineItem
        Dim isControlCode As Boolean

        Dim op As String
        Dim serverMsg As String


        ' True when the settings row for the old journals method exists. In that mode nothing is
        ' posted, and each non-empty payload only adds a "not exported" note to msg.
        Dim oldJrnlsMethod As Boolean
        ' Assigned before the Try so the registration step after it reads definite values; on a
        ' normal run exportTo is replaced by the second field of the export values.
        exportVals = {}
        exportFrom = ""
        exportTo = ""

        Try


            ' A crossover read failure throws a "!" message, which the Catch below returns
            ' unchanged.
            crossoverCodes = getCrossOverCodes(params)


            ''Changed datediff from 365 to 33 so only 1 month worth of trans comes back.
            journalsAlreadyExportedCheck = NetObj.AccountsManualJournalCheck(params.dbLocation, params.db, "Xero", "", 33, 1, {0, 0}, False, False, False, "", {}, params.serverIP, False, "")
            ' The check result is compared whole, and case-insensitively, with the
            ' already-exported text. That text, or any reply starting with "!", ends the export
            ' before anything is posted.
            If journalsAlreadyExportedCheck = "Accounts imported already,Please enable Bypass flag for Re-Exporting" Then
                Return journalsAlreadyExportedCheck
            Else
                If Left(journalsAlreadyExportedCheck, 1) = "!" Then
                    Return journalsAlreadyExportedCheck
                End If
            End If

            ' The reply is pipe-delimited, with the range start first and the range end second; a
            ' leading "!" marks an error and is returned as is.
            exportValues = NetObj.AccountsManualJournalExport(params.dbLocation, params.db, True, {0, 0}, {}, 1, {-1, -1}, True, 0, "Xero", params.stockTable, "", params.serverIP, False, "")
            If Left(exportValues, 1) = "!" Then
                Return exportValues
            End If

            ' A reply with no "|" leaves exportVals with one element, so reading exportVals(1)
            ' throws IndexOutOfRangeException, which the Catch returns as "!xeroPostJournals :
            ' ..." text.
            exportVals = exportValues.Split("|")
            exportFrom = exportVals(0)
            exportTo = exportVals(1)

            ''Crossover codes are codes that have been entered in the system that do not exist in XERO. In the integration set up those codes will be entered and matched up to XERO codes.

            controlCodes = getControlGLCodes(params)
            infoFields = getInfoFields(params)


            codesCheck = AccountsCodesCheck(controlCodes)


            ' Must succeed before any post. A non-"Success" reply is returned, prefixed with the
            ' method name unless it already starts with "!", so callers can still test the first
            ' character.
            msg = myObj.xeroInitialise(params, False)
            If msg <> "Success" Then
                If Not msg.StartsWith("!") Then
                    msg = "!xeroPostJournals : " & msg
                End If
                Return msg
            End If

            crossoverCodesCheck = checkXeroCrossoverCodes("journals", crossoverCodes)


            ' Read once here and used below to choose, for every payload type, between posting it
            ' and merely noting it.
            oldJrnlsMethod = isOldJrnlsMethod(params)


            ''Get GST codes (inputgst and outputgst codes) from Xero glcodes table
            gst = myObj.getGSTAccountsFromGLCodes(params.dbLocation, params.db, params.serverIP)


            ' Loaded before getSalesJournals because the list is passed into it.
            tracking = getTrackingCategoriesLatestVersion(params)




            ' GLTrn rows for the period, each flagged IsGST or IsDebtorCtrl by getJournals; here
            ' the set is only passed on to getSalesJournals.
            glTrans = getJournals(params, controlCodes, infoFields)


            sjml = ""

            ''this function will return the sales/purchases/bid journals/purchase return journals/creditnote journals
            ''gst logic here:
            ''gst lines will only be pulled into the export where both the debtor control code appears in the linetext field of gltrn and gst appears in the gst field of gltrn
            ''It will pull back only the lines relevant to such transactions from the gltrn table (so debtor control and GST lines)
            ''It will also pull in those same lines from the pbstrans table and line items from pbstrans

            pjml = myObj.getSalesJournals(params, params.fromDate, controlCodes, glTrans, gst, tracking)
            ' pjml holds one payload string per transaction type, and an empty string means
            ' nothing to send for that type. Indices read below: 0 sales journals, 1 purchases, 2
            ' sales credit notes, 3 LC credit notes, 7 purchase invoices, 8 purchase credit notes,
            ' 9 purchase quantity returned, 12 bid invoices, 13 sales quantity returned. Indices
            ' 5, 15 and 16 go as the fourth argument of their posts.
            sjml = pjml(0)


            serverMsg = ""


            'If Tracking flag is off, All Trackingcategory fields data will be cleared in the export,(default all trackings data should be blank value)
            If params.trackingCategories = 0 Then
                ' The payload strings in pjml are already built at this point, so only later reads
                ' of myObj.TrackingCategories see the blanked names and options.
                For Each trackingCategory As Models.TrackingCategory In myObj.TrackingCategories
                    trackingCategory.Name = ""
                    trackingCategory.Option = ""
                Next


            End If


            ' Sales journals go as a manual journal through postJournals rather than xeroPost,
            ' labelled "Sales".
            If Not oldJrnlsMethod Then

                If sjml <> "" Then
                    ' msg still holds "Success" from initialisation, so any failure note is
                    ' appended after that word.
                    serverMsg = Await myObj.postJournals(params, sjml, "Sales", pjml(15))
                    If serverMsg <> "Success" Then
                        msg = msg & vbCrLf & "Journals not exported to Xero." & vbCrLf & serverMsg & vbCrLf
                    End If
                    sjml = ""
                End If

            Else

                If sjml <> "" Then
                    msg = msg & vbCrLf & "Journals not exported to Xero." & vbCrLf
                End If

            End If


            serverMsg = ""
            sjml = ""


            ''Purchases
            serverMsg = ""

            If Not oldJrnlsMethod Then

                If pjml(1) <> "" Then
                    ' serverMsg was just reset to "", so the += below leaves it equal to the
                    ' reply; the same reset-then-append pattern repeats for every later type.
                    Dim xeroModel = Await myObj.xeroPost(params, pjml(1), "PURCHASES", pjml(5))
                    serverMsg += xeroModel
                    If serverMsg <> "Success" Then
                        msg = msg & vbCrLf & "Some Purchase(s) not exported to Xero." & vbCrLf & serverMsg & vbCrLf
                    End If
                End If

            Else

                If pjml(1) <> "" Then
                    msg = msg & vbCrLf & "Some Purchase(s) not exported to Xero." & vbCrLf
                End If

            End If


            ''Sales Credit Notes
            serverMsg = ""

            If Not oldJrnlsMethod Then

                If pjml(2) <> "" Then
                    ' Sales credit notes use the "CREDITNOTES" label and no fourth argument.
                    Dim xeroModel = Await myObj.xeroPost(params, pjml(2), "CREDITNOTES")
                    serverMsg += xeroModel
                    If serverMsg <> "Success" Then
                        msg = msg & vbCrLf & "Some Sales Credit Note(s) not exported to Xero." & vbCrLf & serverMsg & vbCrLf
                    End If
                End If

                ' LC credit note journals are posted only when jrnlsacct is 1, and only under the
                ' new method; the old method adds no note for them.
                If params.jrnlsacct = 1 Then
                    If pjml(3) <> "" Then
                        serverMsg = Await myObj.postJournals(params, pjml(3), "SalesCreditNotes", pjml(16))
                        If serverMsg <> "Success" Then
                            msg = msg & vbCrLf & "Some LC Credit Note(s) not exported to Xero." & vbCrLf
                        End If
                    End If
                End If

            Else

                If pjml(2) <> "" Then
                    msg = msg & vbCrLf & "Some Sales Credit Note(s) not exported to Xero." & vbCrLf
                End If

            End If


            ''Bid Invoices
            serverMsg = ""

            If Not oldJrnlsMethod Then

                If pjml(12) <> "" Then
                    Dim xeroModel = Await myObj.xeroPost(params, pjml(12), "BID-SALES")
                    serverMsg += xeroModel
                    If serverMsg <> "Success" Then
                        msg = msg & vbCrLf & "Bid Invoices not exported to Xero." & vbCrLf
                    End If
                End If

            Else

                If pjml(12) <> "" Then
                    msg = msg & vbCrLf & "Bid Invoices not exported to Xero." & vbCrLf
                End If

            End If


            ' xeroPostPurchases exits straight after its prepayment step for params whose
            ' jrnlsMethod is 1.
            params.jrnlsMethod = 1 ''sales >> BACS >> CRs >> DCs >> PRETRANs >> Credit/Debit notes >> Accruals/Prepayments

            ''Credit/Debit notes will be processed automatically by the Xero process. Payment will be applied in the correct order.


            ''Purchase Credit Note Transactions
            serverMsg = ""

            If Not oldJrnlsMethod Then

                If pjml(8) <> "" Then
                    ' Purchase credit notes share the "CREDITNOTES" label with sales credit notes.
                    Dim xeroModel = Await myObj.xeroPost(params, pjml(8), "CREDITNOTES")
                    serverMsg += xeroModel
                    If serverMsg <> "Success" Then
                        msg = msg & vbCrLf & "Some Purchase Credit Note(s) not exported to Xero." & vbCrLf
                    End If
                End If

            Else

                If pjml(8) <> "" Then
                    msg = msg & vbCrLf & "Some Purchase Credit Note(s) not exported to Xero." & vbCrLf
                End If

            End If


            ''Sales Quantity Returned Creditnotes
            serverMsg = ""

            ' Quantity-returned credit notes, for sales here and for purchases below, have no
            ' old-method branch, so under the old method nothing is noted for them.
            If Not oldJrnlsMethod Then

                If pjml(13) <> "" Then
                    Dim xeroModel = Await myObj.xeroPost(params, pjml(13), "SALES_QTY_RETURNED_CREDITNOTES")
                    serverMsg += xeroModel
                    If serverMsg <> "Success" Then
                        msg = msg & vbCrLf & "Some Sales Quantity Returned Credit Notes not exported to Xero." & vbCrLf
                    End If
                End If

            End If


            ''Purchases Quantity Returned Creditnotes
            serverMsg = ""

            If Not oldJrnlsMethod Then

                If pjml(9) <> "" Then
                    ' The purchase quantity-returned payload is sent with the "BILLS" label, the
                    ' same as purchase invoices below.
                    Dim xeroModel = Await myObj.xeroPost(params, pjml(9), "BILLS")
                    serverMsg += xeroModel
                    If serverMsg <> "Success" Then
                        msg = msg & vbCrLf & "Some Purchase Quantity Returned Credit Notes not exported to Xero." & vbCrLf
                    End If
                End If

            End If


            ''Purchase Invoice Transactions
            serverMsg = ""

            If Not oldJrnlsMethod Then

                ' Purchase invoices are the last payload posted; pjml(1) above uses the
                ' "PURCHASES" label while this one uses "BILLS".
                If pjml(7) <> "" Then
                    Dim xeroModel = Await myObj.xeroPost(params, pjml(7), "BILLS")
                    serverMsg += xeroModel
                    If serverMsg <> "Success" Then
                        msg = msg & vbCrLf & "Some Purchase(s) not exported to Xero." & vbCrLf
                    End If
                End If

            Else

                If pjml(7) <> "" Then
                    msg = msg & vbCrLf & "Some Purchase(s) not exported to Xero." & vbCrLf
                End If

            End If


        Catch ex As Exception
            Dim errMsg As String
            errMsg = ex.Message
            ' Exceptions become return values, so callers see every failure as text starting with
            ' "!".
            If Not errMsg.StartsWith("!") Then errMsg = "!xeroPostJournals : " & errMsg
            Return errMsg


        End Try

' Reached only when the Try block finishes without returning, so the export is registered even if
' some payload posts failed.
registerJournalsAsExported:
        ''Register journals as being exported
        Dim jrnlExportDes As String
        ' exportTo is read as dd/mm/yyyy: characters 7-10 give the year, 4-5 the month and 1-2 the
        ' day, so the description ends in yyyymmdd form.
        jrnlExportDes = "Export up to " & Mid(exportTo, 7, 4) & Mid(exportTo, 4, 2) & Mid(exportTo, 1, 2)
        ' Same call as the range fetch above, but with the caller's bypass flag, item number and
        ' this description, which records the export. Only a leading "!" in the reply stops
        ' "Success" from being returned.
        exportValues = NetObj.AccountsManualJournalExport(params.dbLocation, params.db, True, {0, 0}, {}, 1, {-1, -1}, params.bypassExportFlag, params.jrnlExportItemNo, jrnlExportDes, params.stockTable, "", params.serverIP, False, "")
        If Left(exportValues, 1) = "!" Then
            Return exportValues
        End If

        Return "Success"
    End Function


    '////////////////////////////////////
    'Xero Export CI
    '////////////////////////////////////
    Private Async Function xeroPostCIJournals(ByVal params As Models.XeroPBSParams) As Task(Of String)
        ' Exports CI journals. It loads codes and crossovers and initialises Xero. buildJournals
        ' turns the rows from getCIJournals into manual journals, which are serialised in a
        ' XeroManualJournal and posted. The export is then registered under the description "CI".
        Dim xeroInitRes As String
        Dim journalsAlreadyExportedCheck As String
        Dim crossoverCodesCheck As String
        Dim msg As String
        Dim sjml As Object
        Dim vjml As String()
        Dim exportValues As String
        Dim exportVals As String()
        Dim exportFrom As String
        Dim exportTo As String
        Dim jrnl As Models.XeroJournal
        Dim serialJrnl As String
        Dim controlCodes As DataSet
        Dim crossoverCodes As Dictionary(Of String, String)
        Dim codesCheck As String
        Dim xJournals As List(Of Models.XeroJournal)
        Dim myObj As New XeroPBS(params)
        Dim infoFields As DataSet
        Dim exportCIFromDateDX As String
        Dim exportCIFromDate As String
        Dim dxExported As String

        exportVals = {}
        exportFrom = ""
        exportTo = ""

        Try

            controlCodes = getControlGLCodes(params)
            infoFields = getInfoFields(params)

            crossoverCodes = getCrossOverCodes(params)


            msg = myObj.xeroInitialise(params, False)
            If msg <> "Success" Then
                If Not msg.StartsWith("!") Then
                    msg = "!xeroPostCIJournals : " & msg
                End If
                Return msg
            End If


            ' Serialize runs even when getCIJournals returns no rows, so whether anything is
            ' posted depends only on the serialised text being non-empty.
            sjml = Serialize(New Models.XeroManualJournal With {.manualJournals = buildJournals(params, getCIJournals(params, controlCodes, infoFields), controlCodes, crossoverCodes, infoFields)})

            msg = ""
            If sjml <> "" Then
                ' The fourth argument is the GST payable control code from the first glinfo row.
                msg = Await myObj.postJournals(params, sjml, "CISales", controlCodes.Tables(0).Rows(0).Item("GSTPayableCtrl"))

                ' The note built here is not returned; control goes on to the registration call
                ' whatever postJournals replied.
                If msg <> "Success" Then
                    msg = msg & vbCrLf & "Some CI Journals not exported to Xero." & vbCrLf
                End If

            End If

            ''Register journals as being exported
            exportValues = NetObj.AccountsManualJournalExport(params.dbLocation, params.db, True, {0, 0}, {}, 1, {-1, -1}, params.bypassExportFlag, params.jrnlExportItemNo, "CI", params.stockTable, "", params.serverIP, False, "")
            If Left(exportValues, 1) = "!" Then
                Return exportValues
            End If

            Return "Success"

        Catch ex As Exception
            Dim errMsg As String
            errMsg = ex.Message
            If Not errMsg.StartsWith("!") Then errMsg = "!xeroPostCIJournals : " & errMsg
            ' Logged before returning, unlike the failure paths of xeroPostJournals.
            addToIntegrationLogFile(errMsg)
            Return errMsg


        End Try

    End Function

    ''' <summary>
    ''' Follows the same steps as xeroPostCIJournals, but with rows from getGIMJournals. It uses the
    ''' same "CISales" label, the same "CI" registration description and the "!xeroPostCIJournals"
    ''' message prefix.
    ''' </summary>
    Private Async Function xeroPostGIMJournals(ByVal params As Models.XeroPBSParams) As Task(Of String)
        Dim xeroInitRes As String
        Dim journalsAlreadyExportedCheck As String
        Dim crossoverCodesCheck As String
        Dim msg As String
        Dim sjml As String
        Dim vjml As String()
        Dim exportValues As String
        Dim exportVals As String()
        Dim exportFrom As String
        Dim exportTo As String
        Dim jrnl As Models.XeroJournal
        Dim serialJrnl As String
        Dim controlCodes As DataSet
        Dim crossoverCodes As Dictionary(Of String, String)
        Dim codesCheck As String
        Dim xJournals As List(Of Models.XeroJournal)
        Dim myObj As New XeroPBS(params)
        Dim infoFields As DataSet
        Dim exportCIFromDateDX As String
        Dim exportCIFromDate As String
        Dim dxExported As String

        exportVals = {}
        exportFrom = ""
        exportTo = ""

        Try

            controlCodes = getControlGLCodes(params)
            infoFields = getInfoFields(params)

            crossoverCodes = getCrossOverCodes(params)


            msg = myObj.xeroInitialise(params, False)
            If msg <> "Success" Then
                If Not msg.StartsWith("!") Then
                    msg = "!xeroPostCIJournals : " & msg
                End If
                Return msg
            End If


            sjml = Serialize(New Models.XeroManualJournal With {.manualJournals = buildJournals(params, getGIMJournals(params, controlCodes, infoFields), controlCodes, crossoverCodes, infoFields)})

            msg = ""
            If sjml <> "" Then
                ' The fourth argument is the GST payable control code, read from the first row of
                ' the control codes.
                msg = Await myObj.postJournals(params, sjml, "CISales", controlCodes.Tables(0).Rows(0).Item("GSTPayableCtrl"))

                If msg <> "Success" Then
                    msg = msg & vbCrLf & "Some CI Journals not exported to Xero." & vbCrLf
                End If

            End If

            ''Register journals as being exported
            exportValues = NetObj.AccountsManualJournalExport(params.dbLocation, params.db, True, {0, 0}, {}, 1, {-1, -1}, params.bypassExportFlag, params.jrnlExportItemNo, "CI", params.stockTable, "", params.serverIP, False, "")
            ' A leading "!" in the registration reply is the only failure this method returns
            ' after the post.
            If Left(exportValues, 1) = "!" Then
                Return exportValues
            End If

            Return "Success"

        Catch ex As Exception
            Dim errMsg As String
            errMsg = ex.Message
            If Not errMsg.StartsWith("!") Then errMsg = "!xeroPostCIJournals : " & errMsg
            addToIntegrationLogFile(errMsg)
            Return errMsg


        End Try

    End Function


    ''' <summary>
    ''' Exports purchases. It first checks that the prepayment creditors control code is set,
    ''' initialises Xero and optionally posts purchase prepayments. Unless jrnlsMethod is 1, it then
    ''' builds the period's bills or credit notes, posts them and tags the source rows with the
    ''' batch ID.
    ''' </summary>
    Private Async Function xeroPostPurchases(ByVal params As Models.XeroPBSParams) As Task(Of String)
        Dim xeroInitRes As String
        Dim journalsAlreadyExportedCheck As String
        Dim crossoverCodesCheck As String
        Dim msg As String
        Dim sjml As String
        Dim vjml As String()
        Dim apjml As String
        Dim exportValues As String
        Dim exportVals As String()
        Dim exportFrom As String
        Dim exportTo As String
        Dim jrnl As Models.XeroJournal
        Dim serialJrnl As String
        Dim controlCodes As DataSet
        Dim crossoverCodes As Dictionary(Of String, String)
        Dim codesCheck As String
        Dim xJournals As List(Of Models.XeroJournal)
        Dim xInvoice As Models.XeroInvoice
        Dim myObj As New XeroPBS(params)
        Dim infoFields As DataSet
        Dim exportCIFromDateDX As String
        Dim exportCIFromDate As String
        Dim dxExported As String


        exportVals = {}
        exportFrom = ""
        exportTo = ""

        Try


            controlCodes = getControlGLCodes(params)
            infoFields = getInfoFields(params)

            crossoverCodes = getCrossOverCodes(params)

            Dim pPayable As String
            ' Read from the first glinfo row; an empty code stops the export before Xero is
            ' contacted.
            pPayable = controlCodes.Tables(0).Rows(0).Item("PAPAYABLECTRL")
            If pPayable = "" Then
                Return "!Prepayment Creditors Control Code (PRETRANACCT) not set up in GL Codes"


            End If


            msg = myObj.xeroInitialise(params, False)
            If msg <> "Success" Then
                If Not msg.StartsWith("!") Then
                    msg = "!xeroExportAccounts : " & msg
                End If
                Return msg
            End If


            ' Prepayment cheques are posted before prepayment orders, and either failure returns
            ' at once with a "!" message, before any bill is built.
            If params.isSalesPrepayment Then

                apjml = getPurchasePrepaymentsForCreditnote(params, controlCodes, infoFields)

                msg = myObj.postPurchasePrepaymentCheques(params)
                If msg <> "Success" Then
                    Return "!Some Purchase Prepayments not created. Error: " & msg
                End If

                msg = myObj.postPurchasePrepaymentsOrders(params)
                If msg <> "Success" Then
                    Return "!Some Purchase Prepayments for Supplier Invoices not created. Error: " & msg
                End If


            End If

            If params.jrnlsMethod = 1 Then

                ' Exit Function in a function returns the default of its return type, so the task
                ' completes with Nothing rather than "Success".
                Exit Function

            End If

            ' The period's purchase invoices (or credit notes when isCredit) as Xero bills.
            Dim purchases As DataSet = getPurchases(params, controlCodes, infoFields)
            Dim xInvoices As List(Of Models.XeroInvoice) = buildPurchases(params, purchases, crossoverCodes, controlCodes, infoFields)
            ' No bills built means nothing is posted and no rows are tagged.
            If xInvoices.Count = 0 Then Return "Success"
            ' isCredit picks both the wrapper (CreditNotes or Invoices) and the label (CREDITNOTES
            ' or BILLS) for the same invoice list.
            If params.isCredit Then
                msg = Await myObj.xeroPost(params, Serialize(New Models.XeroCreditNotes With {.CreditNotes = xInvoices}), "CREDITNOTES")
            Else
                msg = Await myObj.xeroPost(params, Serialize(New Models.XeroInvoices With {.Invoices = xInvoices}), "BILLS")
            End If
            ' Rows are tagged only after Xero reports success; tagTransactions throws on failure,
            ' and the Catch turns that into "!" text.
            Return If(msg <> "Success", msg, tagTransactions(params, purchases, "pbstrans", params.db))

        Catch ex As Exception
            Dim errMsg As String
            errMsg = ex.Message
            If Not errMsg.StartsWith("!") Then errMsg = "!xeroPostPurchases : " & errMsg
            addToIntegrationLogFile(errMsg)
            Return errMsg
        End Try

    End Function

    ''' <summary>
    ''' Exports sales invoices. It initialises Xero and takes the ready-made invoice JSON strings
    ''' from getSalesJsons. When exportSales is set it posts them one by one, then registers the
    ''' export under the description "SL".
    ''' </summary>
    Private Async Function xeroPostSales(ByVal params As Models.XeroPBSParams) As Task(Of String)
        Dim xeroInitRes As String
        Dim journalsAlreadyExportedCheck As String
        Dim crossoverCodesCheck As String
        Dim msg As String
        Dim sjml As String
        Dim vjml As String()
        Dim exportValues As String
        Dim exportVals As String()
        Dim exportFrom As String
        Dim exportTo As String
        Dim jrnl As Models.XeroJournal
        Dim serialJrnl As String
        Dim controlCodes As DataSet
        Dim crossoverCodes As Dictionary(Of String, String)
        Dim codesCheck As String
        Dim xJournals As List(Of Models.XeroJournal)
        Dim myObj As New XeroPBS(params)
        Dim infoFields As DataSet
        Dim exportCIFromDateDX As String
        Dim exportCIFromDate As String
        Dim dxExported As String

        If params.recreateSalesArray Then
            Dim x As Integer
            x = 0

        End If

        exportVals = {}
        exportFrom = ""
        exportTo = ""

        Try


            msg = myObj.xeroInitialise(params, False)
            If msg <> "Success" Then
                If Not msg.StartsWith("!") Then
                    msg = "!xeroPostSales : " & msg
                End If
                Return msg
            End If


            Dim xJsons As List(Of String)
            xJsons = myObj.getSalesJsons(params, "")

            msg = ""
            Dim xJson As String


            If params.recreateSalesArray Then

                Dim json As String
                Dim x As Integer
                Dim sx As String

                x = 0
                For Each xJson In xJsons
                    json = xJson
                    x = x + 1
                    sx = "" & x - 1

                Next

            End If


            If params.exportSales Then
                For Each xJson In xJsons
                    Dim tempStr As String
                    tempStr = ""


                    ' The JSON text may carry markers of the form
                    ' Paid_<amount>/Outstanding_<amount>/_, Outstanding_<amount>/Total_<amount>/
                    ' or Paid_<amount>/_; these three patterns look for them.
                    Dim matchOutstandingPre = Regex.Match(xJson, "Paid_[^/]*/Outstanding_[^/]*/_")
                    Dim matchOutstanding = Regex.Match(xJson, "Outstanding_[^/]*/Total_[^/]*/")
                    Dim matchPaid = Regex.Match(xJson, "Paid_[^/]*/_")

                    Dim paidAmount As String
                    Dim outstandingAmount As String


                    ' For "Paid_10.00/Outstanding_5.00/_" the first pattern matches, but that
                    ' value has no "/Total_" part. matchTemp therefore fails, both amounts stay
                    ' blank and control jumps to createJson.
                    If matchOutstandingPre.Success Then
                        Dim matchTemp = Regex.Match(matchOutstandingPre.Value, "Outstanding_[^/]*/Total_[^/]*/")


                        If Not matchTemp.Success Then
                            paidAmount = ""
                            outstandingAmount = ""
                            tempStr = xJson
                            GoTo createJson
                        Else
                            paidAmount = Regex.Replace(matchOutstandingPre.Value, "Outstanding_[^/]*/_", "")
                            outstandingAmount = Regex.Replace(matchOutstandingPre.Value, "Paid_[^/]*/Outstanding_|/_", "")
                        End If

                    Else
                        ' For "Outstanding_5.00/Total_15.00/" the number pattern returns its first
                        ' match, "5.00", as the outstanding amount.
                        If matchOutstanding.Success Then
                            paidAmount = ""
                            outstandingAmount = Regex.Match(matchOutstanding.Value, "([0-9]*\.[0-9]*)").Value
                        Else
                            ' For "Paid_10.00/_", removing "Paid_" and "/_" leaves "10.00". With
                            ' no match the value is "", and so is the paid amount.
                            paidAmount = Regex.Replace(matchPaid.Value, "Paid_|/_", "")
                            outstandingAmount = ""

                        End If
                    End If

createJson:

                    tempStr += ""

                    ' Each JSON string is its own post with the "INVOICES" label. The first
                    ' failure returns "Failure!" at once, leaving later invoices unsent and the
                    ' export unregistered.
                    Dim xeroResponse = Await myObj.xeroPost(params, xJson, "INVOICES")
                    If xeroResponse <> "Success" Then
                        Return "Failure!"
                    End If


                    If msg <> "Success" Then
                        msg = msg & vbCrLf & "Some Sales Invoice(s) and Linked Payment Journal(s) not exported to Xero." & vbCrLf
                    End If

                Next
            End If


            ''Register journals as being exported
            exportValues = NetObj.AccountsManualJournalExport(params.dbLocation, params.db, True, {0, 0}, {}, 1, {-1, -1}, params.bypassExportFlag, params.jrnlExportItemNo, "SL", params.stockTable, "", params.serverIP, False, "")

        Catch ex As Exception
            Dim errMsg As String
            errMsg = ex.Message
            If Not errMsg.StartsWith("!") Then errMsg = "!xeroPostJournals : " & errMsg
            addToIntegrationLogFile(errMsg)
            Return errMsg


        End Try

' Reached after the Try block ends normally. The registration reply inside it is not tested, so
' "Success" is returned whatever it contains.
registerJournalsAsExported:
        ''Register journals as being exported


        Return "Success"
    End Function

#End Region


    ''' <summary>
    ''' Zeroes every ageing bucket and the total for suppliers whose total is non-zero. It works on
    ''' the database file named pbs.mdb at params.dbLocation rather than on params.db, and a "!"
    ''' reply is thrown as an exception.
    ''' </summary>
    Private Function xeroResetSupplierBalances(ByVal params As Models.XeroPBSParams) As String

        Dim sql As String
        Dim msg As String

        sql = "update [supplier] set current = 0, thirtydays = 0, sixtydays = 0, ninetydays = 0, total = 0 where total <> 0"
        msg = NetObj.UpdateSQL(sql, params.dbLocation, "pbs.mdb", params.serverIP, False, "")
        If msg.StartsWith("!") Then
            Throw New Exception("!XeroResetSupplierBalances: Failed updating supplier table - " & msg)
        End If


        Return "Success"
    End Function

    ''' <summary>
    ''' Prepares the contact export files. Any existing XeroCustomers.txt and XeroSuppliers.txt
    ''' beside the configured csv file are moved to time-stamped .csv archives, then both are
    ''' recreated holding only the pipe-delimited header.
    ''' </summary>
    Private Function xeroBeginExportContacts(ByVal pbsparams As Models.XeroPBSParams) As String
        Dim xeroCustomerLocation As String
        Dim xeroCustomerFullPath As String
        Dim xeroCustomeroldLocation As String
        Dim xeroCustomerheader As String

        Dim xeroSupplierLocation As String
        Dim xeroSuppliroldLocation As String

        Try


            xeroCustomerFullPath = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, pbsparams.csvFile)
            ' The csv file name inside the combined path is swapped for the text file names, so
            ' the contact files sit in the same folder.
            xeroCustomerLocation = xeroCustomerFullPath.Replace(pbsparams.csvFile, "XeroCustomers.txt")
            xeroSupplierLocation = xeroCustomerFullPath.Replace(pbsparams.csvFile, "XeroSuppliers.txt")

            ' The archive name carries the time to the second. File.Move throws if that name
            ' already exists, and the Catch returns it as "!" text.
            xeroCustomeroldLocation = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, Now.ToString("ddMMMyy-HHmmss") & "_XeroCustomers.csv")
            If File.Exists(xeroCustomerLocation) Then
                File.Move(xeroCustomerLocation, xeroCustomeroldLocation)
            End If

            xeroSuppliroldLocation = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, Now.ToString("ddMMMyy-HHmmss") & "_XeroSuppliers.csv")
            If File.Exists(xeroSupplierLocation) Then
                File.Move(xeroSupplierLocation, xeroSuppliroldLocation)
            End If

            xeroCustomerheader = "ID|Name|FirstName|LastName|EmailAddress|Address1|Address2|Address3|Delad1|Delad2|Delad3|Phone|Fax|Mobile"
            File.WriteAllText(xeroCustomerLocation, xeroCustomerheader & Environment.NewLine)

            ' The supplier file gets the same header as the customer file.
            File.WriteAllText(xeroSupplierLocation, xeroCustomerheader & Environment.NewLine)




            Return "Success"

        Catch ex As Exception
            Return "!XeroBeginExportContacts : " & ex.Message
        End Try
    End Function

    ''' <summary>
    ''' Exports contacts. It initialises Xero and loads the contacts cache from XeroPBS. When the
    ''' cache's Status is "OK" it posts all the contacts through xeroPostContacts, then saves the
    ''' cache to fileLocation plus contactsCacheFileName.
    ''' </summary>
    Private Async Function xeroExportContacts(ByVal pbsparams As Models.XeroPBSParams) As Task(Of String)
        Dim xeroInitRes As String
        Dim contacts As XeroPBS.Contacts
        Dim msg As String
        Dim temp As String
        Dim contactsFile As String
        Dim xeroCustomerLocation As String
        Dim xeroCustomerFullPath As String
        Dim xeroSupplierLocation As String
        Dim xeroSupplierFullPath As String
        Dim contact As XeroPBS.Customer
        Dim myObj As New XeroPBS(pbsparams)

        Try
            xeroCustomerFullPath = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, pbsparams.csvFile)
            xeroCustomerLocation = xeroCustomerFullPath.Replace(pbsparams.csvFile, "XeroCustomers.txt")
            xeroSupplierLocation = xeroCustomerFullPath.Replace(pbsparams.csvFile, "XeroSuppliers.txt")

            msg = myObj.xeroInitialise(pbsparams, False)
            If msg <> "Success" Then
                If Not msg.StartsWith("!") Then
                    msg = "!xeroPostContacts : " & msg
                End If
                If msg.Contains("consumer_key must not be null") Then
                    ' The replacement text has no leading "!".
                    msg = "Error with Xero Credentials: consumer_key must not be null"
                End If
                Return msg
            End If


            contacts = myObj.getContactsCache(pbsparams)
            If contacts Is Nothing Then
                Return "!xeroExportContacts : Failed to getContactsCache"
            End If


            Dim xContacts As List(Of XeroPBS.Customer)
            xContacts = New List(Of XeroPBS.Customer)

            ' Any status other than "OK" returns an error without posting or saving.
            If contacts.Status = "OK" Then

                For Each contact In contacts.Contacts
                    xContacts.Add(contact)
                Next

                ' The cache is saved only after xeroPostContacts reports "Success", so a failed
                ' post leaves any earlier cache file untouched.
                msg = xeroPostContacts(pbsparams, xContacts)
                If msg <> "Success" Then
                    Return msg
                End If

                Dim toDate = DateAdd(DateInterval.Day, -1, Now)
                Dim newCacheFileLoc = pbsparams.fileLocation & myObj.contactsCacheFileName
                msg = contacts.SaveToFile(newCacheFileLoc)
                If msg.StartsWith("!") Then
                    Return "!xeroExportContacts : Error Saving Contacts Cache File - " & msg
                End If

            Else
                Return "!xeroExportContacts : Failed to 'OK' Contacts"
            End If

            Return "Success"
        Catch ex As Exception
            Return "!xeroExportContacts : " & ex.Message

        End Try

    End Function

    ''' <summary>
    ''' Exports cash sales. It loads codes and crossovers, initialises Xero and builds invoices from
    ''' the getCashSales rows. It then posts them with the "INVOICES" label and tags the source rows
    ''' in pbstrans with the batch ID.
    ''' </summary>
    Private Async Function xeroPostCashSales(ByVal params As Models.XeroPBSParams) As Task(Of String)
        Dim xeroInitRes As String
        Dim journalsAlreadyExportedCheck As String
        Dim crossoverCodesCheck As String
        Dim msg As String
        Dim sjml As String
        Dim vjml As String()
        Dim exportValues As String
        Dim exportVals As String()
        Dim exportFrom As String
        Dim exportTo As String
        Dim jrnl As Models.XeroJournal
        Dim serialJrnl As String
        Dim controlCodes As DataSet
        Dim crossoverCodes As Dictionary(Of String, String)
        Dim codesCheck As String
        Dim xJournals As List(Of Models.XeroJournal)
        Dim myObj As New XeroPBS(params)
        Dim infoFields As DataSet
        Dim exportCIFromDateDX As String
        Dim exportCIFromDate As String
        Dim dxExported As String


        exportVals = {}
        exportFrom = ""
        exportTo = ""

        Try


            controlCodes = getControlGLCodes(params)
            infoFields = getInfoFields(params)

            crossoverCodes = getCrossOverCodes(params)

            msg = myObj.xeroInitialise(params, False)
            If msg <> "Success" Then
                If Not msg.StartsWith("!") Then
                    msg = "!xeroPostCashSales : " & msg
                End If
                Return msg
            End If

            ' The period's cash sales (IE, payment method other than 9) as invoices to the cash customer.
            Dim cashSales As DataSet = getCashSales(params, controlCodes, infoFields)
            Dim xInvoices As List(Of Models.XeroInvoice) = buildCashSales(params, cashSales, controlCodes, crossoverCodes, infoFields)
            ' When no invoices are built, msg still holds "Success" from initialisation, so the
            ' rows in cashSales are tagged anyway.
            If xInvoices.Count > 0 Then msg = Await myObj.xeroPost(params, Serialize(New Models.XeroInvoices With {.Invoices = xInvoices}), "INVOICES")

            Return If(msg <> "Success", msg, tagTransactions(params, cashSales, "pbstrans", params.db))

        Catch ex As Exception
            Dim errMsg As String
            errMsg = ex.Message
            If Not errMsg.StartsWith("!") Then errMsg = "!xeroPostCashSales : " & errMsg
            addToIntegrationLogFile(errMsg)
            Return errMsg


        End Try

registerJournalsAsExported:
        ''Register journals as being exported

        Return "Success"
    End Function

    '///////////////////////////////////////////////
    ' Initialise Connection to XERO
    '//////////////////////////////////////////////
    Private Async Function xeroInitialise(ByVal params As Models.XeroPBSParams) As Task(Of String)
        ' Raises the serialiser's length limit to Int32.MaxValue.
        Dim jsonSerialiser As New JavaScriptSerializer()
        jsonSerialiser.MaxJsonLength = Int32.MaxValue

        Dim xeroResult As XeroPBS.refreshAccessTokenResult
        Dim msg As String
        Dim ctrlCodes As DataSet
        Dim infoFields As DataSet
        Dim controlCodes As DataSet
        Dim glInfoFields As DataSet
        Dim xeroSettings As Dictionary(Of String, String)
        Dim crossoverCodes As Dictionary(Of String, String)

        Dim updatedDateUTC As String


        Dim myObj As New XeroPBS(params)

        Try
            ' Initialises the XeroPBS connection, then runs each settings read. The values loaded
            ' are not returned, but any read failure throws and comes back as "!" text. A
            ' "Success" here therefore means Xero and all four reads succeeded.
            msg = myObj.xeroInitialise(params, False)
            If msg <> "Success" Then
                If Not msg.StartsWith("!") Then
                    msg = "!xeroInitialise : " & msg
                End If
                Return msg
            End If

            controlCodes = getControlGLCodes(params)
            infoFields = getInfoFields(params)
            crossoverCodes = getCrossOverCodes(params)
            updatedDateUTC = getUpdatedDateUTC(params)

            Return "Success"

        Catch ex As Exception
            Dim errMsg As String
            errMsg = ex.Message
            If Not errMsg.StartsWith("!") Then errMsg = "!xeroInitialise : " & errMsg
            addToIntegrationLogFile(errMsg)
            Return errMsg
        End Try
    End Function

    ''' <summary>
    ''' Reads the control GL codes from the first glinfo row. Callers index Tables(0).Rows(0)
    ''' directly, so an empty glinfo table makes them throw.
    ''' </summary>
    Private Function getControlGLCodes(ByVal params As Models.XeroPBSParams) As DataSet
        Try
            Dim controlCodes As DataSet
            Dim crCtrlCode As String
            Dim apCtrlCode As String
            Dim sql As String
            Dim msg As String

            sql = "select top 1 bankctrl5, credctrl, custctrl, purchctrl, gstpayablectrl, gstinputctrl, salesctrl, freightctrl, gifreightctrl, labourctrl, stockctrl, stockopenctrl, stockvarctrl, "
            sql &= " importclearingctrl, exchangectrl, papayablectrl from [glinfo]"
            controlCodes = New DataSet

            controlCodes = NetObj.GetPBSDataDS(sql, params.dbLocation, params.db, 0, True, params.serverIP, "", False, "")
            ' NetObj signals a failed read by a DataSetName starting with "!".
            If controlCodes.DataSetName.StartsWith("!") Then
                Throw New Exception("!XeroGetControlCodes : Failed getting ControlCodes - " & controlCodes.DataSetName)
            End If

            Return controlCodes

        Catch ex As Exception
            Dim errMsg As String
            errMsg = ex.Message
            If Not errMsg.StartsWith("!") Then errMsg = "!XeroGetControlCodes : " & errMsg
            addToIntegrationLogFile(errMsg)
            ' After logging, rethrows as a plain Exception whose message starts with "!"; callers
            ' such as xeroPostJournals return that message.
            Throw New Exception(errMsg)
        Finally

        End Try

    End Function

    Private Function getInfoFields(ByVal params As Models.XeroPBSParams) As DataSet
        Try
            Dim infoFields As DataSet
            Dim sql As String
            Dim msg As String

            ' With no join condition, the FROM list forms a cross product of the four tables and
            ' TOP 1 keeps one combined row; if any of them is empty, no row comes back. DateLocked
            ' from this row sets the default start date in getJournals and getCIJournals.
            sql = "select top 1 info.cashcust, pbsinfo.taxratea, pbsinfo.taxrateb, pbsinfo.taxratec, pbsinfo.taxrated, pbsinfo.taxratee, pbsinfo.taxratef, pbsinfo.taxrateg, pbsinfo.taxrateh, activated999, gstincprice, datelocked, defaulttax"
            sql &= " from [businfo], [glinfo], [pbsinfo], [info]"
            infoFields = New DataSet
            infoFields = NetObj.GetPBSDataDS(sql, params.dbLocation, params.db, 0, True, params.serverIP, "", False, "")
            If infoFields.DataSetName.StartsWith("!") Then
                Throw New Exception("!XeroGetInfoFields : Failed reading Info Fields - " & infoFields.DataSetName)
            End If

            Return infoFields

        Catch ex As Exception
            Dim errMsg As String
            errMsg = ex.Message
            If Not errMsg.StartsWith("!") Then errMsg = "!XeroGetInfoFields : " & errMsg
            addToIntegrationLogFile(errMsg)
            Throw New Exception(errMsg)
        Finally


        End Try

    End Function

    Private Function getCrossOverCodes(ByVal params As Models.XeroPBSParams) As Dictionary(Of String, String)

        Try
            Dim crossoverCodes As Dictionary(Of String, String)
            Dim codes As String
            Dim msg As String
            Dim sql As String
            Dim codePairs() As String
            Dim codeParts() As String
            Dim pbsCode As String
            Dim xeroCode As String

            ' All crossover pairs are stored in one userlist value under XeroApi_Settings.
            sql = "select uid, username, field, value from [userlist] where username = 'XeroApi_Settings' and field = 'xero_crossover'"
            Dim ds As New DataSet
            ds = NetObj.GetPBSDataDS(sql, params.dbLocation, params.db, 0, True, params.serverIP, "", False, "")
            If ds.DataSetName.StartsWith("!") Then
                Throw New Exception("!XeroGetCrossoverCodes : Failed getting crossover codes - " & ds.DataSetName)
            End If

            If ds.Tables.Count = 0 Then
                Throw New Exception("!XeroGetCrossoverCodes : No data returned")
            End If

            crossoverCodes = New Dictionary(Of String, String)

            ' A reply with no table has already thrown above, so the non-short-circuit Or cannot
            ' index a missing table; no row gives an empty map.
            If ds.Tables.Count = 0 Or ds.Tables(0).Rows.Count = 0 Then
                Return crossoverCodes
            End If


            ' Only the first matching settings row is read.
            codes = ds.Tables(0).Rows(0).Item("value")

            ' The value holds pairs separated by "_", each written first|second; "A|B_C|D" becomes
            ' A→B and C→D, with both sides trimmed. A pair without "|" throws
            ' IndexOutOfRangeException, and a repeated first code makes Add throw
            ' ArgumentException; both are logged and rethrown as "!" text.
            codePairs = Split(codes, "_")
            For Each cp As String In codePairs

                codeParts = Split(cp, "|")
                xeroCode = xTrim(codeParts(0))
                pbsCode = xTrim(codeParts(1))

                crossoverCodes.Add(xeroCode, pbsCode)

            Next

            Return crossoverCodes

        Catch ex As Exception
            Dim errMsg As String
            errMsg = ex.Message
            If Not errMsg.StartsWith("!") Then errMsg = "!XeroGetCrossoverCodes : " & errMsg
            addToIntegrationLogFile(errMsg)
            Throw New Exception(errMsg)
        Finally

        End Try

    End Function

    ''' <summary>
    ''' Returns the mapped code when searchCode is a key, otherwise searchCode itself; with the map
    ''' above, "A" gives "B" and "X" gives "X". The dictionary compares case-sensitively and its
    ''' keys are stored trimmed, so a differently cased or untrimmed code falls through unchanged.
    ''' </summary>
    Private Function getCrossOverCode(ByVal searchCode As String, ByVal crossoverCodes As Dictionary(Of String, String)) As String
        If crossoverCodes.ContainsKey(searchCode) Then
            Return crossoverCodes.Item(searchCode)
        Else
            Return searchCode

        End If
    End Function

    ''' <summary>
    ''' Returns the trimmed Xero_UpdatedDateUTC setting, or "" when the row is absent; Tables(0) is
    ''' assumed to be present.
    ''' </summary>
    Private Function getUpdatedDateUTC(ByVal params As Models.XeroPBSParams) As String
        Try
            Dim msg As String
            Dim sql As String
            Dim ds As DataSet
            Dim updatedDateUTC As String

            sql = "select uid, username, field, value from [userlist] where username = 'XeroApi_Settings' and field = 'Xero_UpdatedDateUTC'"
            ds = New DataSet
            ds = NetObj.GetPBSDataDS(sql, params.dbLocation, params.db, 0, True, params.serverIP, "", False, "")
            If ds.DataSetName.StartsWith("!") Then
                Throw New Exception("!XeroGetUpdatedDateUTC : Failed reading UpdatedDateUTC from userlist - " & ds.DataSetName)
            End If

            updatedDateUTC = ""
            If ds.Tables(0).Rows.Count() > 0 Then
                updatedDateUTC = xTrim(ds.Tables(0).Rows(0).Item("value"))
            End If

            Return updatedDateUTC

        Catch ex As Exception
            Dim errMsg As String
            errMsg = ex.Message
            If Not errMsg.StartsWith("!") Then errMsg = "!XeroGetUpdatedDateUTC : " & errMsg
            addToIntegrationLogFile(errMsg)
            Throw New Exception(errMsg)
        Finally

        End Try
    End Function

#Region "XeroRefreshToken"

    ''/////////////////////////////////////
    '' XERO REFRESH TOKEN
    ''/////////////////////////////////////
    Private Async Function xeroRefreshToken(ByVal params As Models.XeroPBSParams) As Task(Of String)
        ' Asks the Xero identity endpoint for a new access token using the stored refresh token,
        ' authenticating with Basic credentials from GetBase64Auth. The response is deserialised
        ' into refreshAccessTokenResult but kept only in a local. "Success" is returned whenever
        ' neither the request nor the deserialisation throws.
        Dim msg As String
        Dim response As String
        Dim jsonSerialiser As New JavaScriptSerializer()
        Dim xeroResult As XeroPBS.refreshAccessTokenResult
        Dim myObj As New XeroPBS(params)
        Dim client As New HttpClient()
        Dim formContent As List(Of KeyValuePair(Of [String], [String]))
        Dim authString As String

        Try
            authString = myObj.GetBase64Auth()

            client.DefaultRequestHeaders.Authorization = New AuthenticationHeaderValue("Basic", authString)

            formContent = New List(Of KeyValuePair(Of [String], [String]))()
            formContent.Add(New KeyValuePair(Of [String], [String])("grant_type", "refresh_token"))
            formContent.Add(New KeyValuePair(Of [String], [String])("refresh_token", myObj.refreshToken))

            ' PostAsync does not throw on an HTTP error status, so a rejected refresh still
            ' reaches the deserialise step.
            Dim result = Await client.PostAsync(XeroPBS.XeroUrl("https://identity.xero.com/connect/token"), New FormUrlEncodedContent(formContent))
            response = Await result.Content.ReadAsStringAsync()

            xeroResult = jsonSerialiser.Deserialize(Of XeroPBS.refreshAccessTokenResult)(response)

            jsonSerialiser = Nothing

            Return "Success"

        Catch ex As Exception
            Dim errMsg As String
            errMsg = ex.Message
            If Not errMsg.StartsWith("!") Then errMsg = "!XeroRefreshToken : " & errMsg
            addToIntegrationLogFile(errMsg)
            Return errMsg
        End Try

    End Function

#End Region

#Region "HttpHelper"

    ''' <summary>
    ''' Builds an HttpRequestMessage for a Xero URL without sending it. Nothing is awaited, so the
    ''' returned task is already complete.
    ''' </summary>
    Private Async Function ConstructRequest(ByVal pbsparams As Models.XeroPBSParams, ByVal method As System.Net.Http.HttpMethod, ByVal requestUri As String, Optional ByVal queryParams As Dictionary(Of String, String) = Nothing, Optional ByVal bodyText As String = Nothing) As Task(Of System.Net.Http.HttpRequestMessage)

        Dim request = New HttpRequestMessage()
        request.Method = method

        ' Build request uri
        Dim builder = New UriBuilder(XeroPBS.XeroUrl(requestUri))

        ' Destructively convert querystring to appended encoded text
        If queryParams IsNot Nothing Then
            ' ParseQueryString on an empty string gives a collection whose ToString URL-encodes
            ' keys and values; for example, {page: 2, order: Name} becomes page=2&order=Name.
            Dim query = System.Web.HttpUtility.ParseQueryString(String.Empty)
            For Each item In queryParams
                query(item.Key) = item.Value
            Next
            builder.Query = query.ToString()
        End If

        request.RequestUri = builder.Uri
        ' The body, when given, is sent as UTF-8 with the application/json content type.
        If bodyText IsNot Nothing Then request.Content = New StringContent(bodyText, System.Text.Encoding.UTF8, "application/json")

        Return request
    End Function

#End Region

#Region "XeroExportHelpers"

    ''' <summary>
    ''' Rewrites glcode in place on every row of the first table whose trimmed code is a crossover
    ''' key, and returns the same DataSet. Codes without a mapping keep their original, untrimmed
    ''' value.
    ''' </summary>
    Private Function washCrossoverCodes(ByVal transactions As DataSet, ByVal crossoverCodes As Dictionary(Of String, String)) As DataSet
        Dim code As String = ""

        Try

            If transactions.Tables.Count = 0 Then Return transactions
            If transactions.Tables(0).Rows.Count = 0 Then Return transactions

            For Each tr As DataRow In transactions.Tables(0).Rows
                code = xTrim(tr.Item("glcode"))
                If crossoverCodes.ContainsKey(code) Then
                    tr.Item("glcode") = crossoverCodes.Item(code)
                End If
            Next

            Return transactions


        Catch ex As Exception
            Dim errMsg As String
            errMsg = ex.Message
            ' code holds the last code read, so the message names the row that failed.
            If Not errMsg.StartsWith("!") Then errMsg = "!WashCrossoverCodes:" & code & " : " & errMsg
            addToIntegrationLogFile(errMsg)
            Throw New Exception(errMsg)
        Finally


        End Try
    End Function

    ''' <summary>
    ''' Marks source rows as exported. It builds a table of uid, exported = True and the batch ID,
    ''' and writes it back to the named table through a DX update. When resetBalances is set, it
    ''' also clears supplier balances.
    ''' </summary>
    Private Function tagTransactions(ByVal params As Models.XeroPBSParams, ByVal dataSet As DataSet, ByVal table As String, ByVal db As String, Optional ByVal resetBalances As Boolean = False) As String
        Dim msg As String
        Dim stockField As String
        Dim databoxField As String
        Dim mssg As String = "tagTransactions:" & table

        Try

            stockField = "stockid"

            databoxField = "exportedid"


            Dim ds As New DataSet
            Dim dx As String
            Dim dt As New DataTable

            dt.Columns.Add("uid")
            dt.Columns.Add("exported", GetType(Boolean))

            ' pbstrans stores the batch in stockid and every other table in exportedid; LCase
            ' makes the table-name test case-insensitive.
            If LCase(table) = "pbstrans" Then
                dt.Columns.Add(stockField)
            Else
                dt.Columns.Add(databoxField)
            End If

            ' Paid and UnPaid are added only when resetBalances is set and the source has a Paid
            ' column. Each row then gets unpaid 0 and paid equal to its total.
            If resetBalances And dataSet.Tables(0).Columns.Contains("Paid") Then
                dt.Columns.Add("Paid")
                dt.Columns.Add("UnPaid")
            End If


            Dim dr As DataRow
            For Each tr As DataRow In dataSet.Tables(0).Rows
                dr = dt.NewRow
                dr.Item("uid") = tr.Item("uid")
                dr.Item("exported") = True

                If resetBalances And dataSet.Tables(0).Columns.Contains("Paid") Then
                    ' DataRow name lookup ignores case when no two columns differ only by case, so
                    ' "unpaid" and "paid" reach the UnPaid and Paid columns.
                    dr.Item("unpaid") = 0
                    dr.Item("paid") = tr.Item("total")
                End If

                If LCase(table) = "pbstrans" Then
                    dr.Item(stockField) = params.batchID
                Else
                    dr.Item(databoxField) = params.batchID
                End If
                dt.Rows.Add(dr)
            Next
            ds.Tables.Add(dt)

            ' An empty source table returns "Success" without creating or sending a DX update.
            If dt.Rows.Count = 0 Then
                Return "Success"
            End If

            ' CreateDXFromDataSet turns the table into DX text for UpdatePbsDataDX; a leading "!"
            ' in either reply throws.
            dx = NetObj.CreateDXFromDataSet(ds)
            If dx.StartsWith("!") Then
                Throw New Exception("!" & mssg & " : Failed creating dx update - " & dx)
            End If

            msg = NetObj.UpdatePbsDataDX(dx, table, params.dbLocation, db, params.serverIP, False, "")
            If msg.StartsWith("!") Then
                Throw New Exception("!" & mssg & " : Failed updating dx - " & msg)
            End If

            If resetBalances Then
                ' xeroResetSupplierBalances throws on failure, so its error reaches the Catch
                ' here; on success it returns "Success".
                msg = xeroResetSupplierBalances(params)

            End If

            Return "Success"
        Catch ex As Exception
            Dim errMsg As String
            errMsg = ex.Message
            If Not errMsg.StartsWith("!") Then errMsg = "!" & mssg & " : " & errMsg
            addToIntegrationLogFile(errMsg)
            Throw New Exception(errMsg)
        Finally


        End Try
    End Function
    '' < Summary>
    '' Check if business uses the Old journals export method
    '' This method will create manual journals for all transactions including invoices and payments
    '' This can be viewed in the Xero Audit Tab
    '' </summary>
    '' <param name="params"></param>
    ''<returns>
    ''</returns >
    Private Function isOldJrnlsMethod(ByVal params As Models.XeroPBSParams) As Boolean
        ' Returns True whenever a xero_OldJrnlsMethod row exists for XeroApi_Settings, whatever
        ' its value holds; an error reply or a missing table throws instead.
        Dim ds As DataSet
        Dim sql As String
        Dim mssg As String

        mssg = "CheckJrnlsMethod"
        Try
            sql = "select uid, username, field, value from [userlist] where username = 'XeroApi_Settings' and field = 'xero_OldJrnlsMethod' "
            ds = New DataSet
            ds = NetObj.GetPBSDataDS(sql, params.dbLocation, params.db, 0, True, params.serverIP, "", False, "")
            If ds.DataSetName.StartsWith("!") Then
                Throw New Exception("!" & mssg & " : Failed reading Userlist for jrnlsmethod info - " & ds.DataSetName)
            End If

            If ds.Tables.Count = 0 Then
                Throw New Exception("!" & mssg & " : No data returned")
            End If


            Dim xeroJrnlsMethodDT As DataTable
            xeroJrnlsMethodDT = ds.Tables(0)

            If xeroJrnlsMethodDT.Rows.Count > 0 Then
                Return True
            Else
                Return False

            End If

        Catch ex As Exception
            Dim errMsg As String
            errMsg = ex.Message
            If Not errMsg.StartsWith("!") Then errMsg = "!XeroCheckJrnlsMethod  : " & errMsg
            addToIntegrationLogFile(errMsg)
            Throw New Exception(errMsg)

        Finally
        End Try

    End Function

#End Region

#Region "GetJournals"

    ''' <summary>
    ''' Selects the GLTrn lines to export. Lines must fall within the requested dates, or from the
    ''' lock date onward when either date is blank, and within the ID range. Zero lines and CI lines
    ''' are left out, and Daily Sales, CR and already-exported lines are optionally excluded. Each
    ''' selected line is then flagged as GST or debtor control.
    ''' </summary>
    Private Function getJournals(
                            ByVal params As Models.XeroPBSParams, ByVal controlCodes As DataSet, ByVal infoFields As DataSet) As DataSet

        Dim mssg As String = "getJournals"

        Try
            Dim sql As String

            Dim stockCode As String
            Dim varianceCode As String
            Dim importClearingCode As String
            Dim gstInputCode As String
            Dim gstOutputCode As String
            Dim debtorcontrolCode As String

            Dim dateDX As DateTime
            Dim lockDD As DateTime
            Dim fromDate As String
            Dim toDate As String
            Dim lockDate As String

            Dim ds As DataSet

            sql = ""

            ' All codes come from the first control-code row and are trimmed so they compare with
            ' the trimmed glcode values below.
            stockCode = xTrim(controlCodes.Tables(0).Rows(0).Item("StockCtrl"))
            varianceCode = xTrim(controlCodes.Tables(0).Rows(0).Item("StockVarCtrl"))
            importClearingCode = xTrim(controlCodes.Tables(0).Rows(0).Item("ImportClearingCtrl"))
            gstInputCode = xTrim(controlCodes.Tables(0).Rows(0).Item("GSTInputCtrl"))
            gstOutputCode = xTrim(controlCodes.Tables(0).Rows(0).Item("GSTPayableCtrl"))
            debtorcontrolCode = xTrim(controlCodes.Tables(0).Rows(0).Item("CustCtrl"))


            ' DateLocked must parse as a date. DateTime.Parse throws otherwise, and the Catch
            ' rethrows it with a "!getJournals" prefix.
            lockDD = DateTime.Parse(xTrim(infoFields.Tables(0).Rows(0).Item("DateLocked")))
            fromDate = "" : toDate = ""
            lockDate = lockDD.ToString("dd/MMM/yyyy")
            ' Both dates must be non-blank for the explicit range; with only one given, the query
            ' starts at the lock date and has no upper bound.
            If xTrim(params.fromDate) > "" And xTrim(params.toDate) > "" Then
                dateDX = DateTime.Parse(params.fromDate)
                ' Dates are written with a month name inside the # literals, so day and month
                ' cannot swap when the literal is read.
                fromDate = dateDX.ToString("dd/MMM/yyyy")
                dateDX = DateTime.Parse(params.toDate)
                toDate = dateDX.ToString("dd/MMM/yyyy")

            End If

            sql = "Select UID, id, duedate, reference, glcode, debit, credit, gst, Exported,"
            sql &= " '' as lne from GLTrn "
            If xTrim(params.fromDate) > "" And xTrim(params.toDate) > "" Then
                sql &= " where (duedate >=#" & fromDate & "# and duedate <=#" & toDate & "#) "
            Else
                sql &= " where (duedate >=#" & lockDate & "#) "

            End If

            ' The lower ID is exclusive and the upper inclusive; single quotes are doubled so the
            ' values stay inside the SQL string literals.
            sql &= " and (id > '" & Replace(params.fromUID, "'", "''") & "' and id <= '" & Replace(params.toUID, "'", "''") & "') "
            sql &= " and (credit <> 0 or Debit <> 0) "

            sql &= " and (TrnType <> 'CI') "

            If params.exportSales Then
                sql &= " and (reference <> 'Daily Sales') "

            End If

            If params.importCR Then
                sql &= " and (TrnType <> 'CR') "
            End If

            ' With the bypass flag set, lines already marked exported are selected again.
            If params.bypassExportFlag = False Then
                sql &= "and (exported = false) "
            End If

            sql &= "Order by UID"

            ds = New DataSet
            ds = NetObj.GetPBSDataDS(sql, params.dbLocation, params.db, 0, True, params.serverIP, "", False, "")
            If ds.DataSetName.StartsWith("!") Then
                Throw New Exception(ds.DataSetName)
            End If

            ' Added without a type, these columns hold strings: flagged rows get "True" and all
            ' others stay DBNull.
            ds.Tables(0).Columns.Add("IsGST")
            ds.Tables(0).Columns.Add("IsDebtorCtrl")


            Dim dr As DataRow


            For Each dr In ds.Tables(0).Rows

                ''get all GST journals based on the gstcode and lineitem text
                If xTrim(dr.Item("glcode")) = gstInputCode Or xTrim(dr.Item("glcode")) = gstOutputCode Then
                    dr.Item("IsGST") = True
                End If

                If xTrim(dr.Item("glcode")) = debtorcontrolCode Then
                    dr.Item("IsDebtorCtrl") = True
                End If

            Next


            Return ds

        Catch ex As Exception
            Dim errMsg As String
            errMsg = ex.Message
            If Not errMsg.StartsWith("!") Then errMsg = "!" & mssg & " : " & errMsg
            Throw New Exception(errMsg)

        Finally


        End Try

    End Function


    ''' <summary>
    ''' Selects the CI lines on the stock control or stock variance code for the same date and ID
    ''' window as getJournals, ordered by ID then Reference. It adds empty IsGST and IsDebtorCtrl
    ''' columns, so the result has the same columns as the output of getJournals.
    ''' </summary>
    Private Function getCIJournals(ByVal params As Models.XeroPBSParams, ByVal controlCodes As DataSet, ByVal infoFields As DataSet) As DataSet

        Dim mssg As String = "getCIJournals"
        Try
            Dim sql As String

            Dim icCode As String
            Dim icpurchCode As String
            Dim varianceCode As String
            Dim importClearingCode As String
            Dim isPurchCtrl As Boolean

            Dim fromDate As String
            Dim toDate As String
            Dim lockDate As String

            Dim lockDD As DateTime
            Dim ds As DataSet

            sql = ""

            icCode = xTrim(controlCodes.Tables(0).Rows(0).Item("StockCtrl"))
            icpurchCode = xTrim(controlCodes.Tables(0).Rows(0).Item("PurchCtrl"))
            varianceCode = xTrim(controlCodes.Tables(0).Rows(0).Item("StockVarCtrl"))
            importClearingCode = xTrim(controlCodes.Tables(0).Rows(0).Item("ImportClearingCtrl"))

            isPurchCtrl = LCase(icCode) = LCase(icpurchCode)

            lockDD = DateTime.Parse(xTrim(infoFields.Tables(0).Rows(0).Item("DateLocked")))
            fromDate = "" : toDate = ""
            lockDate = lockDD.ToString("dd/MMM/yyyy")
            Dim dateDX As DateTime
            If xTrim(params.fromDate) > "" And xTrim(params.toDate) > "" Then
                dateDX = DateTime.Parse(params.fromDate)
                fromDate = dateDX.ToString("dd/MMM/yyyy")
                dateDX = DateTime.Parse(params.toDate)
                toDate = dateDX.ToString("dd/MMM/yyyy")

            End If

            sql = "Select UID, id, duedate, reference, glcode, debit, credit, gst, Exported,"
            sql &= "'' as lne from GLTrn "
            If xTrim(params.fromDate) > "" And xTrim(params.toDate) > "" Then
                sql &= "where (duedate >=#" & fromDate & "# and duedate <=#" & toDate & "#) "


            Else
                ' Without a full date range, every CI line from the lock date onward is included.
                sql &= "where (duedate >=#" & lockDate & "#) "

            End If

            sql &= " and (id > '" & Replace(params.fromUID, "'", "''") & "' and id <= '" & Replace(params.toUID, "'", "''") & "') "
            sql &= "and (credit <> 0 or Debit <> 0) "

            If params.glDivision Then
                ' With glDivision set, Like with "code.*" picks codes made of the control code, a
                ' dot and any suffix; the bare code without a dot is not matched.
                sql &= "and (GLCode like '" & Replace(icCode, "'", "''") & ".*' or GLCode like '" & Replace(varianceCode, "'", "''") & ".*') and TrnType = 'CI'  "
            Else
                sql &= "and (GLCode = '" & Replace(icCode, "'", "''") & "' or GLCode = '" & Replace(varianceCode, "'", "''") & "') and TrnType = 'CI'  "
            End If

            If params.bypassExportFlag = False Then
                sql &= "and (exported = false) "
            End If

            sql &= "Order by ID, Reference"


            ds = New DataSet
            ds = NetObj.GetPBSDataDS(sql, params.dbLocation, params.db, 0, True, params.serverIP, "", False, "")
            If ds.DataSetName.StartsWith("!") Then
                Throw New Exception(ds.DataSetName)
            End If

            ds.Tables(0).Columns.Add("IsGST")
            ds.Tables(0).Columns.Add("IsDebtorCtrl")

            Return ds

        Catch ex As Exception
            Dim errMsg As String
            errMsg = ex.Message
            If Not errMsg.StartsWith("!") Then errMsg = "!" & mssg & " : " & errMsg
            Throw New Exception(errMsg)

        Finally


        End Try

    End Function

#End Region




End Class
