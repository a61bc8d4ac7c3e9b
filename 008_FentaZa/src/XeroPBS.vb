' Exports PBS accounting data to Xero over HTTP. xeroInitialise has to run first: it loads the
' access token, tenant and client values from the userlist into this instance and into params, and
' send then puts them in the Authorization and Xero-Tenant-Id headers of every request. The
' builder methods read PBS tables through NetObj.GetPBSDataDS and turn the rows into JSON bodies,
' using DataContractJsonSerializer for model types and JavaScriptSerializer for anonymous objects.
' postJournals, xeroPost and the prepayment posts hand those bodies to send, which first rewrites
' each address through XeroUrl. Most methods report failure as a string starting with "!" instead
' of throwing.
Option Compare Text

Imports System.IO
Imports System.Net.Http
Imports System.Web.Script.Serialization

''' <summary>
''' The Xero export worker of PeachReportService: reads the tokens kept in the userlist
''' (XeroApi_Settings), builds the journal and invoice bodies and sends them to the Xero API,
''' whose addresses are the settings XeroApiUrl and XeroIdentityUrl (web.config appSettings).
''' </summary>
Friend Class XeroPBS

    ''' <summary>
    ''' GST control codes read from glinfo by getGSTAccountsFromGLCodes; both stay "" when glinfo
    ''' has no row.
    ''' </summary>
    Public Class GSTAccnts
        Public inputGST As String = ""
        Public outputGST As String = ""
    End Class

    Public Class refreshAccessTokenResult
        Public access_token As String
        Public refresh_token As String
        Public expires_in As String
        Public token_type As String
        Public id_token As String
    End Class

    Public Class Customer
        Inherits Models.XeroContact
    End Class

    Public Class Contacts
        Public Status As String = ""
        Public Contacts As New List(Of Customer)

        ''' <summary>
        ''' Serializes the whole object, Status and Contacts, into one JSON file, overwriting any
        ''' existing file; returns "Success" or "!" and the exception message.
        ''' </summary>
        Public Function SaveToFile(fileName As String) As String
            Try
                File.WriteAllText(fileName, New JavaScriptSerializer().Serialize(Me))
                Return "Success"
            Catch ex As Exception
                Return "!" & ex.Message
            End Try
        End Function
    End Class

    ''' <summary>
    ''' Set by getSalesJournals; a Nothing list passed there becomes an empty list here.
    ''' </summary>
    Public TrackingCategories As New List(Of Models.TrackingCategory)
    ''' <summary>
    ''' Filled by xeroInitialise and read by send for every request, so send before initialising
    ''' goes out with an empty bearer token.
    ''' </summary>
    Public accessToken As String = ""
    Public refreshToken As String = ""
    Public contactsCacheFileName As String = "XeroContactsCache.json"
    Private params As Models.XeroPBSParams
    ''' <summary>
    ''' One HttpClient shared by all instances; token and tenant headers go on each request rather
    ''' than on the client, so instances with different tenants do not mix.
    ''' </summary>
    Private Shared client As New HttpClient

    ''' <summary>
    ''' send and GetBase64Auth use this stored params; methods that take params as an argument use
    ''' that argument instead.
    ''' </summary>
    Public Sub New(ByVal params As Models.XeroPBSParams)
        Me.params = params
    End Sub

    ''' <summary>Maps a Xero address onto the configured server (XeroApiUrl / XeroIdentityUrl).</summary>
    Public Shared Function XeroUrl(ByVal url As String) As String
        Dim api As String = System.Configuration.ConfigurationManager.AppSettings("XeroApiUrl")
        Dim idt As String = System.Configuration.ConfigurationManager.AppSettings("XeroIdentityUrl")
        If api > "" Then url = url.Replace("https://api.xero.com", api.TrimEnd("/"c))
        If idt > "" Then url = url.Replace("https://identity.xero.com", idt.TrimEnd("/"c))
        Return url
    End Function

    Private Shared Function Untag(ByVal s As String) As String
        Const tag As String = "{SxH}:"
        ' Untagged values come back as they are; tagged values are read as base64 UTF-8 text after
        ' the tag, and malformed base64 throws FormatException.
        If Not s.StartsWith(tag) Then Return s
        Return System.Text.Encoding.UTF8.GetString(Convert.FromBase64String(s.Substring(tag.Length)))
    End Function

    ''' <summary>Reads the tokens and tenant from the userlist; "Success" or a "!" message.</summary>
    Public Function xeroInitialise(ByVal params As Models.XeroPBSParams, ByVal forceRefresh As Boolean) As String
        ' Failure is reported through a DataSetName starting with "!", not an exception.
        Dim ds As DataSet = NetObj.GetPBSDataDS("select uid, username, field, value from [userlist] where username = 'XeroApi_Settings'", params.dbLocation, params.db, 0, True, params.serverIP, "", False, "")
        If ds.DataSetName.StartsWith("!") Then Return "!xeroInitialise : " & ds.DataSetName
        If ds.Tables.Count = 0 Then Return "!xeroInitialise : No UserList data"
        For Each row As DataRow In ds.Tables(0).Rows
            Dim v As String = Untag(Trim(row("value") & ""))
            ' Field names are matched case-insensitively after trimming; unknown fields are
            ' ignored, and for a repeated field the last row wins.
            Select Case LCase(Trim(row("field") & ""))
                Case "xero_accesstoken" : accessToken = v
                Case "xero_refreshtoken" : refreshToken = v
                ' Tenant and client values already present in params take precedence over the
                ' stored ones.
                Case "xero_tenantid" : If params.xeroTenantId = "" Then params.xeroTenantId = v
                Case "xero_clientid" : If params.xeroClientId = "" Then params.xeroClientId = v
                Case "xero_clientsecret" : If params.xeroClientSecret = "" Then params.xeroClientSecret = v
            End Select
        Next
        ' An access token passed in params overrides the stored one, and the result is written
        ' back so params carries the token used.
        If params.accessToken > "" Then accessToken = params.accessToken
        If accessToken = "" Then Return "!xeroInitialise : Not authenticated. Please login to Xero"
        params.accessToken = accessToken
        Return "Success"
    End Function

    ''' <summary>
    ''' Basic authorization value: "clientId:clientSecret" encoded as UTF-8 and then base64.
    ''' </summary>
    Public Function GetBase64Auth() As String
        Return Convert.ToBase64String(System.Text.Encoding.UTF8.GetBytes(params.xeroClientId & ":" & params.xeroClientSecret))
    End Function

    Public Function getGSTAccountsFromGLCodes(ByVal dbLocation As String, ByVal db As String, ByVal serverIP As String) As GSTAccnts
        Dim gst As New GSTAccnts
        ' Only the first glinfo row is read, and DataSetName is not checked here; a missing row
        ' leaves both codes "".
        Dim ds As DataSet = NetObj.GetPBSDataDS("select top 1 gstpayablectrl, gstinputctrl from [glinfo]", dbLocation, db, 0, True, serverIP, "", False, "")
        If ds.Tables.Count > 0 AndAlso ds.Tables(0).Rows.Count > 0 Then
            gst.outputGST = Trim(ds.Tables(0).Rows(0)("gstpayablectrl") & "")
            gst.inputGST = Trim(ds.Tables(0).Rows(0)("gstinputctrl") & "")
        End If
        Return gst
    End Function

    ''' <summary>
    ''' Builds the journal groups of a batch from the GL lines (glTrans) as ManualJournals bodies.
    ''' Slot 0 holds the sales journals (one journal per transaction id, lines by GL code), slot 15
    ''' its GST code; the other groups of the 17 stay empty when the batch has none.
    ''' </summary>
    Public Function getSalesJournals(ByVal params As Models.XeroPBSParams, ByVal fromDate As String, ByVal controlCodes As DataSet, ByVal glTrans As DataSet, ByVal gst As GSTAccnts, ByVal tracking As List(Of Models.TrackingCategory)) As String()
        ' Seventeen slots, indexes 0 to 16, returned even when there are no GL lines, so callers
        ' can always index them.
        Dim slots(16) As String
        For i As Integer = 0 To 16 : slots(i) = "" : Next
        slots(15) = gst.outputGST
        slots(16) = gst.outputGST
        slots(5) = gst.inputGST
        TrackingCategories = If(tracking, New List(Of Models.TrackingCategory))
        If glTrans Is Nothing OrElse glTrans.Tables.Count = 0 OrElse glTrans.Tables(0).Rows.Count = 0 Then Return slots

        Dim t As DataTable = glTrans.Tables(0)
        Dim journals As New List(Of Models.XeroJournal)
        ' ToTable(True, "id") gives the distinct ids, so each transaction becomes exactly one
        ' journal.
        For Each id As DataRow In New DataView(t).ToTable(True, "id").Rows
            Dim jr As New Models.XeroJournal
            jr.narration = "PBS " & id("id")
            jr.status = params.xeroJournalStatus
            jr.lineAmountTypes = "Exclusive"
            jr.journalLines = New List(Of Models.XeroJournalLine)
            ' Doubling apostrophes keeps the filter expression valid; id O'Neil becomes 'O''Neil'.
            For Each r As DataRow In t.Select("id = '" & Replace(id("id") & "", "'", "''") & "'")
                Dim ln As New Models.XeroJournalLine
                ln.accountCode = Trim(r("glcode") & "")
                ln.description = Trim(r("reference") & "")
                ' Debits are positive and credits negative: debit 100, credit 0 gives 100; debit
                ' 0, credit 25.5 gives -25.5. Val gives 0 for empty text.
                ln.lineAmount = Val(r("debit") & "") - Val(r("credit") & "")
                jr.journalLines.Add(ln)
                ' The journal date comes from the last line with a valid duedate; with none, date
                ' stays unset.
                If IsDate(r("duedate")) Then jr.date = CDate(r("duedate")).ToString("yyyy-MM-dd")
            Next
            journals.Add(jr)
        Next
        Dim body As New Models.XeroManualJournal
        body.manualJournals = journals
        slots(0) = ToJson(body)
        Return slots
    End Function

    Private Shared Function ToJson(Of T)(ByVal obj As T) As String
        ' The serializer is built for the compile-time type T, and the UTF-8 bytes it writes are
        ' decoded back into a string.
        Dim ser As New System.Runtime.Serialization.Json.DataContractJsonSerializer(GetType(T))
        Using ms As New MemoryStream
            ser.WriteObject(ms, obj)
            Return System.Text.Encoding.UTF8.GetString(ms.ToArray())
        End Using
    End Function

    ''' <summary>Sends a request to Xero with the token and tenant; the reply text, or "!" and the status.</summary>
    Private Async Function send(ByVal method As HttpMethod, ByVal url As String, ByVal body As String) As Task(Of String)
        Dim req As New HttpRequestMessage(method, XeroUrl(url))
        req.Headers.Add("Authorization", "Bearer " & accessToken)
        req.Headers.Add("Xero-Tenant-Id", params.xeroTenantId & "")
        req.Headers.Add("Accept", "application/json")
        If body IsNot Nothing Then req.Content = New StringContent(body, System.Text.Encoding.UTF8, "application/json")
        Dim resp As HttpResponseMessage = Await client.SendAsync(req)
        Dim txt As String = Await resp.Content.ReadAsStringAsync()
        ' A failed call keeps the reply text for the caller; a 401 with body X gives "!(401) X".
        If Not resp.IsSuccessStatusCode Then Return "!(" & CInt(resp.StatusCode) & ") " & txt
        Return txt
    End Function

    Public Async Function postJournals(ByVal params As Models.XeroPBSParams, ByVal json As String, ByVal journalType As String, ByVal gstCode As String) As Task(Of String)
        Try
            ' Xero's "!" message from send is prefixed with the journal type, so the caller can
            ' tell which group failed.
            Dim r As String = Await send(HttpMethod.Put, "https://api.xero.com/api.xro/2.0/ManualJournals", json)
            If r.StartsWith("!") Then Return "!postJournals " & journalType & " : " & r
            Return "Success"
        Catch ex As Exception
            Return "!postJournals " & journalType & " : " & ex.Message
        End Try
    End Function

    ''' <summary>Posts invoice, bill or credit note bodies; CREDITNOTES go to CreditNotes, the rest to Invoices.</summary>
    Public Async Function xeroPost(ByVal params As Models.XeroPBSParams, ByVal json As String, ByVal postType As String, Optional ByVal gstCode As String = "") As Task(Of String)
        Try
            ' String.Contains is case-sensitive even under Option Compare Text, so only upper-case
            ' "CREDITNOTES" selects the CreditNotes endpoint.
            Dim url As String = "https://api.xero.com/api.xro/2.0/" & If(postType.Contains("CREDITNOTES"), "CreditNotes", "Invoices")
            Dim r As String = Await send(HttpMethod.Put, url, json)
            If r.StartsWith("!") Then Return "!xeroPost " & postType & " : " & r
            Return "Success"
        Catch ex As Exception
            Return "!xeroPost " & postType & " : " & ex.Message
        End Try
    End Function

    Public Shared Async Function Create(ByVal params As Models.XeroPBSParams, ByVal purchases As List(Of Models.XeroInvoice)) As Task(Of String)
        ' A new instance loads its tokens from the userlist; any result other than "Success" is
        ' returned unchanged and nothing is posted.
        Dim x As New XeroPBS(params)
        Dim msg As String = x.xeroInitialise(params, False)
        If msg <> "Success" Then Return msg
        Dim body As New Models.XeroInvoices
        body.Invoices = purchases
        ' "BILLS" has no CREDITNOTES in it, so the bills go to the Invoices endpoint.
        Return Await x.xeroPost(params, ToJson(body), "BILLS")
    End Function

    ''' <summary>The supplier prepayments not yet exported (pbstrans ID GIPrePay) and the glinfo bank and prepayment codes.</summary>
    Private Function prepayments(ByVal params As Models.XeroPBSParams, ByRef bank As String, ByRef prepaid As String) As DataTable
        ' An empty glinfo makes Rows(0) throw; both callers catch this and return a "!" message.
        Dim gl As DataSet = NetObj.GetPBSDataDS("select top 1 bankctrl5, papayablectrl from [glinfo]", params.dbLocation, params.db, 0, True, params.serverIP, "", False, "")
        If gl.DataSetName.StartsWith("!") Then Throw New Exception(gl.DataSetName)
        bank = Trim(gl.Tables(0).Rows(0)("bankctrl5") & "") : prepaid = Trim(gl.Tables(0).Rows(0)("papayablectrl") & "")
        ' Only rows still flagged exported = false are read; nothing in this class sets that flag.
        Dim ds As DataSet = NetObj.GetPBSDataDS("select uid, suppcode, invno, [date], total, unpaid from [pbstrans] where id = 'GIPrePay' and exported = false", params.dbLocation, params.db, 0, True, params.serverIP, "", False, "")
        If ds.DataSetName.StartsWith("!") Then Throw New Exception(ds.DataSetName)
        Return ds.Tables(0)
    End Function

    ''' <summary>Posts each prepayment paid to a supplier as a Xero SPEND-PREPAYMENT bank transaction: "Success" or "!".</summary>
    Public Function postPurchasePrepaymentCheques(ByVal params As Models.XeroPBSParams) As String
        Try
            Dim bank As String = "", prepaid As String = ""
            Dim items As New List(Of Object)
            For Each r As DataRow In prepayments(params, bank, prepaid).Rows
                ' JavaScriptSerializer writes the anonymous properties under the names used here;
                ' a date that CDate cannot read throws into the Catch.
                items.Add(New With {.Type = "SPEND-PREPAYMENT", .Contact = New With {.Name = Trim(r("suppcode") & "")}, .Date = CDate(r("date")).ToString("yyyy-MM-dd"),
                          .Reference = "PrePay " & r("uid"), .BankAccount = New With {.Code = bank}, .LineAmountTypes = "Inclusive",
                          .LineItems = {New With {.Description = "Prepayment " & Trim(r("invno") & ""), .Quantity = 1, .UnitAmount = Val(r("total") & ""), .AccountCode = prepaid}}})
            Next
            ' With no prepayments no request is made and the result is "Success".
            If items.Count = 0 Then Return "Success"
            ' Result blocks until the single PUT carrying every transaction finishes; a "!" reply
            ' is returned without a method-name prefix.
            Dim res As String = send(HttpMethod.Put, "https://api.xero.com/api.xro/2.0/BankTransactions", New JavaScriptSerializer().Serialize(New With {.BankTransactions = items})).Result
            Return If(res.StartsWith("!"), res, "Success")
        Catch ex As Exception
            Return "!postPurchasePrepaymentCheques : " & ex.Message
        End Try
    End Function

    ''' <summary>Posts the part of each prepayment applied to supplier invoices (total less unpaid) as a Xero ACCPAYCREDIT credit note: "Success" or "!".</summary>
    Public Function postPurchasePrepaymentsOrders(ByVal params As Models.XeroPBSParams) As String
        Try
            Dim bank As String = "", prepaid As String = ""
            Dim notes As New List(Of Object)
            For Each r As DataRow In prepayments(params, bank, prepaid).Rows
                ' Total 500 with 200 unpaid gives 300 applied; a prepayment still fully unpaid
                ' gives 0 and is skipped.
                Dim applied As Double = Val(r("total") & "") - Val(r("unpaid") & "")
                If applied = 0 Then Continue For
                notes.Add(New With {.Type = "ACCPAYCREDIT", .Contact = New With {.Name = Trim(r("suppcode") & "")}, .Date = CDate(r("date")).ToString("yyyy-MM-dd"),
                          .CreditNoteNumber = "PrePay " & r("uid"), .LineAmountTypes = "Inclusive",
                          .LineItems = {New With {.Description = "Prepayment applied " & Trim(r("invno") & ""), .Quantity = 1, .UnitAmount = applied, .AccountCode = prepaid}}})
            Next
            If notes.Count = 0 Then Return "Success"
            ' "CREDITNOTES" routes the post to the CreditNotes endpoint in xeroPost.
            Return xeroPost(params, New JavaScriptSerializer().Serialize(New With {.CreditNotes = notes}), "CREDITNOTES").Result
        Catch ex As Exception
            Return "!postPurchasePrepaymentsOrders : " & ex.Message
        End Try
    End Function

    ''' <summary>The sales invoices of the period as Invoices bodies, one per customer invoice (pbstrans, type IE).</summary>
    Public Function getSalesJsons(ByVal params As Models.XeroPBSParams, ByVal filter As String) As List(Of String)
        Dim list As New List(Of String)
        ' filter is appended straight after the type test, so it must begin with " and ", e.g. "
        ' and exported = false".
        Dim ds As DataSet = NetObj.GetPBSDataDS("select uid, id, custcode, [date], duedate, glcode, subtotal from [pbstrans] where trntype = 'IE'" & filter, params.dbLocation, params.db, 0, True, params.serverIP, "", False, "")
        ' Without tables the list is empty; DataSetName is not checked, so a failed read looks
        ' like no invoices.
        If ds.Tables.Count = 0 Then Return list
        For Each r As DataRow In ds.Tables(0).Rows
            Dim inv As New Models.XeroInvoice
            inv.Type = "ACCREC"
            ' Id 1234 gives invoice number PBS1234, which is also the description of its single
            ' line.
            inv.InvoiceNumber = "PBS" & Trim(r("id") & "")
            inv.Contact = New Models.XeroContact
            inv.Contact.Name = Trim(r("custcode") & "")
            inv.DateString = CDate(r("date")).ToString("yyyy-MM-dd")
            inv.DueDateString = CDate(r("duedate")).ToString("yyyy-MM-dd")
            Dim li As New Models.XeroLineItem
            li.Description = inv.InvoiceNumber
            li.Quantity = "1"
            ' Invariant culture always writes "." as the decimal point, so 12.5 becomes "12.5" on
            ' any machine locale.
            li.UnitAmount = Val(r("subtotal") & "").ToString(Globalization.CultureInfo.InvariantCulture)
            li.AccountCode = Trim(r("glcode") & "")
            inv.LineItems = New List(Of Models.XeroLineItem) From {li}
            Dim body As New Models.XeroInvoices
            body.Invoices = New List(Of Models.XeroInvoice) From {inv}
            ' Each invoice gets its own body, so they can be posted and fail one at a time.
            list.Add(ToJson(body))
        Next
        Return list
    End Function

    ''' <summary>The store's customers as Xero contacts (customer table), Status "OK" when read.</summary>
    Public Function getContactsCache(ByVal params As Models.XeroPBSParams) As Contacts
        Dim c As New Contacts
        Dim ds As DataSet = NetObj.GetPBSDataDS("select custcode, name, accountsemail from [customer]", params.dbLocation, params.db, 0, True, params.serverIP, "", False, "")
        ' A failed read returns Nothing, not a Contacts object, so callers must test for Nothing
        ' before reading Status.
        If ds.DataSetName.StartsWith("!") OrElse ds.Tables.Count = 0 Then Return Nothing
        For Each r As DataRow In ds.Tables(0).Rows
            Dim cu As New Customer
            cu.ContactNumber = Trim(r("custcode") & "")
            cu.Name = Trim(r("name") & "")
            cu.EmailAddress = Trim(r("accountsemail") & "")
            cu.IsCustomer = True
            c.Contacts.Add(cu)
        Next
        ' Status becomes "OK" only after every row has been read.
        c.Status = "OK"
        Return c
    End Function
End Class
