' Talks to the Xero identity and accounting APIs for one company database. OAuth tokens live in
' Userlist rows with username XeroApi_Settings and fields xero_AccessToken, xero_RefreshToken and
' xero_TokenExpiry, each value stored through Base64Encode. xeroTokenExchange writes them after
' login and xeroRefreshToken rewrites them. ConstructRequest reads them for every api.xero.com
' call and refreshes first when the expiry has passed; it then adds the bearer token, tenant
' header and query string before the request goes out through the shared httpClient. Most
' string-returning methods catch errors and return "!" text. xeroExportContacts and the methods
' returning response objects have no handler, so exceptions from ConstructRequest reach their
' callers.
Option Compare Text

Imports System.IO
Imports System.Net.Http
Imports System.Text
Imports PeachOnlineServer.OLS
Imports PeachOnlineServer.NetworkingForWS
Imports PeachOnlineServer
Imports System.Web.Script.Serialization
Imports System.Net

Partial Public Class PeachReportService
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Swaps the authorization code from a Xero login for tokens. The client id and secret go in a
    ''' Basic header, and the code and redirectUri go in a form body. The resulting tokens are saved
    ''' to Userlist. Returns "Success" or a "!" message, not the token itself.
    ''' </summary>
    Private Async Function xeroTokenExchange(genRequest As Models.SerializableGenRequest) As Task(Of String)
        Dim funcName As String = "XeroTokenExchange"
        Try
            Dim req As New HttpRequestMessage
            req.Headers.Add("Authorization", "Basic " & Base64Encode(genRequest.xeroClientId & ":" & genRequest.xeroClientSecret, False))

            Dim bodyFields As New Dictionary(Of String, String)
            bodyFields.Add("grant_type", "authorization_code")
            bodyFields.Add("code", genRequest.code)

            bodyFields.Add("redirect_uri", genRequest.redirectUri)

            req.Method = HttpMethod.Post
            req.RequestUri = New Uri(XeroPBS.XeroUrl("https://identity.xero.com/connect/token"))

            req.Content = New FormUrlEncodedContent(bodyFields)


            Dim resp As HttpResponseMessage = Await httpClient.SendAsync(req)
            Dim respStr As String = Await resp.Content.ReadAsStringAsync()
            Dim statusString As String = "(" & resp.StatusCode & ") " & resp.ReasonPhrase


            addToIntegrationLogFile(funcName & " : " & statusString)
            If Not resp.IsSuccessStatusCode Then
                addToIntegrationLogFile("[ERROR] " & funcName & " :  Response = " & respStr)


                Return "!" & funcName & " : Failed access token exchange " & statusString
            Else
                Dim tokenResp As Models.XeroAccessToken = Deserialize(Of Models.XeroAccessToken)(respStr)
                ' The expiry is computed locally as now plus expires_in seconds; for example,
                ' expires_in 1800 gives a time 30 minutes ahead. A non-numeric value makes Val
                ' return 0, so the token counts as expired at once.
                tokenResp.expiry_date = Now.AddSeconds(Val(tokenResp.expires_in))

                ' Reads every XeroApi_Settings row only to learn the uid of each token field that
                ' already exists.
                Dim sqlstring As String = "select uid, username, field, value from [" & "userlist" & "] where " & "username = 'XeroApi_Settings'"
                Dim mysourceds As New DataSet
                mysourceds = NetObj.GetPBSDataDS(sqlstring, genRequest.dbLocation, genRequest.db, 0, True, genRequest.serverIP, "", False, "")
                If mysourceds.DataSetName.StartsWith("!") Then Return "!" & funcName & " : Failed getting UserList data : " & mysourceds.DataSetName
                If mysourceds.Tables.Count = 0 Then Return "!" & funcName & " : No UserList data"
                addToIntegrationLogFile(funcName & " : Received UserList Data")

                Dim usertable As DataTable = mysourceds.Tables(0)
                Dim requiredFields() As String = {"xero_AccessToken", "xero_RefreshToken", "xero_TokenExpiry"}
                ' Maps each of the three token fields to its existing uid, defaulting to 0 for a
                ' field that has no row yet.
                Dim XeroAuth As New Dictionary(Of String, Integer)
                For Each itm As String In requiredFields
                    XeroAuth.Add(itm, 0)
                Next

                For Each row As DataRow In usertable.Rows
                    If requiredFields.Contains(row.Item("field")) Then
                        XeroAuth.Item(row.Item("field")) = row.Item("uid")
                    End If
                Next

                ' Clone copies the schema without rows, so dsu holds only the three rows built
                ' below. They are sent to UpdatePbsDataDX as one DX update.
                Dim dsu As DataSet = mysourceds.Clone
                For Each fld As String In requiredFields
                    Dim dsrow As DataRow = dsu.Tables(0).NewRow

                    dsrow.Item("uid") = XeroAuth.Item(fld)
                    dsrow.Item("username") = "XeroApi_Settings"
                    dsrow.Item("field") = fld

                    Dim valueString As String = ""
                    Select Case fld
                        Case "xero_AccessToken"
                            valueString = tokenResp.access_token
                        Case "xero_RefreshToken"
                            valueString = tokenResp.refresh_token
                        Case "xero_TokenExpiry"
                            valueString = tokenResp.expiry_date
                    End Select
                    ' Stored values go through Base64Encode; xeroRefreshToken and ConstructRequest
                    ' read them back with Base64Decode.
                    dsrow.Item("value") = Base64Encode(valueString, True)

                    dsu.Tables(0).Rows.Add(dsrow)
                Next

                Dim dxs As String = NetObj.CreateDXFromDataSet(dsu)
                If dxs.StartsWith("!") Then Return "!" & funcName & " : Failed creating dx for update"
                Dim dxfile As String = NetObj.UpdatePbsDataDX(dxs, "Userlist", genRequest.dbLocation, genRequest.db, genRequest.serverIP, False, "")
                If dxfile.StartsWith("!") Then Return "!" & funcName & " : Failed updating Userlist from dx"


                addToIntegrationLogFile(funcName & " : Success")
                Return "Success"
            End If

        Catch ex As Exception
            Dim errresp As String = ex.Message
            If Not errresp.StartsWith("!") Then errresp = "!" & funcName & " : " & errresp
            addToIntegrationLogFile(errresp)
            Return errresp
        End Try
    End Function

    ''' <summary>
    ''' Returns the raw JSON account list from Xero, or a "!" message. Any token refresh happens
    ''' inside ConstructRequest.
    ''' </summary>
    Private Async Function xeroGetGlCodes(genRequest As Models.SerializableGenRequest) As Task(Of String)
        Dim funcName As String = "XeroGetGLCodes"
        Try
            Dim req As HttpRequestMessage = Await ConstructRequest(genRequest, HttpMethod.Get, "https://api.xero.com/api.xro/2.0/Accounts/", Nothing, Nothing)
            Dim resp As HttpResponseMessage = Await httpClient.SendAsync(req)
            Dim respStr As String = Await resp.Content.ReadAsStringAsync()
            Dim statusString As String = "(" & resp.StatusCode & ") " & resp.ReasonPhrase

            addToIntegrationLogFile(funcName & " : " & statusString)
            If Not resp.IsSuccessStatusCode Then
                addToIntegrationLogFile("[ERROR] " & funcName & " :  Response = " & respStr)


                Return "!" & funcName & " : Failed getting data from Xero " & statusString
            Else
                addToIntegrationLogFile(funcName & " : Success")
                Return respStr
            End If

        Catch ex As Exception
            Dim errresp As String = ex.Message
            If Not errresp.StartsWith("!") Then errresp = "!" & funcName & " : " & errresp
            addToIntegrationLogFile(errresp)
            Return errresp
        End Try
    End Function

    ''' <summary>
    ''' The connections endpoint lists the tenants the token can reach. The tenant id sent later in
    ''' the Xero-Tenant-Id header comes from genRequest, not from this response.
    ''' </summary>
    Private Async Function xeroGetConnections(genRequest As Models.SerializableGenRequest) As Task(Of String)
        Dim funcName As String = "XeroGetConnections"
        Try
            Dim req As HttpRequestMessage = Await ConstructRequest(genRequest, HttpMethod.Get, "https://api.xero.com/connections/", Nothing, Nothing)
            Dim resp As HttpResponseMessage = Await httpClient.SendAsync(req)
            Dim respStr As String = Await resp.Content.ReadAsStringAsync()
            Dim statusString As String = "(" & resp.StatusCode & ") " & resp.ReasonPhrase

            addToIntegrationLogFile(funcName & " : " & statusString)
            If Not resp.IsSuccessStatusCode Then
                addToIntegrationLogFile("[ERROR] " & funcName & " :  Response = " & respStr)


                Return "!" & funcName & " : Failed getting data from Xero " & statusString
            Else
                Return respStr
            End If

        Catch ex As Exception
            Dim errresp As String = ex.Message
            If Not errresp.StartsWith("!") Then errresp = "!" & funcName & " : " & errresp
            addToIntegrationLogFile(errresp)
            Return errresp
        End Try
    End Function

    ''' <summary>
    ''' Exports one page of Xero contacts per call, with the page number taken from genRequest.page.
    ''' It appends one pipe-delimited line per contact to XeroCustomers.txt or XeroSuppliers.txt. It
    ''' returns "Complete" on an empty page and "Success~" otherwise, so a caller can stop paging at
    ''' "Complete". With no exception handler, request and file errors propagate.
    ''' </summary>
    Private Async Function xeroExportContacts(genRequest As Models.SerializableGenRequest) As Task(Of String)
        Dim csvFullPath As String = csvPathInBase(genRequest.csvFile)
        ' Both output paths reuse csvFile's folder by swapping its file name within the full path.
        Dim custcsvFullPath As String = csvPathInBase(csvFullPath.Replace(genRequest.csvFile, "XeroCustomers.txt"))
        Dim suppcsvFullPath As String = csvPathInBase(csvFullPath.Replace(genRequest.csvFile, "XeroSuppliers.txt"))

        Dim pageNum As Integer = genRequest.page
        Dim parlist As New Dictionary(Of String, String)
        parlist.Add("page", pageNum)
        Dim req As HttpRequestMessage = Await ConstructRequest(genRequest, HttpMethod.Get, "https://api.xero.com/api.xro/2.0/Contacts", parlist, Nothing)
        Dim resp As HttpResponseMessage = Await httpClient.SendAsync(req)
        Dim respBody As String = Await resp.Content.ReadAsStringAsync
        If Not resp.IsSuccessStatusCode Then
            addToIntegrationLogFile("[ERROR] XeroExportContacts :  Response = " & respBody)
            Return "!Failed getting contacts from Xero. " & resp.StatusCode & " : " & resp.ReasonPhrase
        End If

        Dim contactsResponse As Models.XeroContactsResponse = Deserialize(Of Models.XeroContactsResponse)(respBody)
        ' A response without a Contacts list is treated as a failure, unlike an empty list, which
        ' means paging is finished.
        If contactsResponse.Contacts Is Nothing Then Return "!Failed getting contacts from Xero. No contacts returned in response"
        Dim contacts As List(Of Models.XeroContact) = contactsResponse.Contacts

        If contacts.Count > 0 Then
            Dim tmpcustList As New List(Of String)
            Dim tmpsuppList As New List(Of String)

            For Each contact As Models.XeroContact In contacts
                Dim csvromList As New List(Of String)
                csvromList.Add(xTrim(contact.ContactID))
                csvromList.Add(xTrim(contact.Name))
                csvromList.Add(xTrim(contact.FirstName))
                csvromList.Add(xTrim(contact.LastName))
                csvromList.Add(xTrim(contact.EmailAddress))
                Dim address1Pobox As String = ""
                Dim cityPobox As String = ""
                Dim postcodePobox As String = ""

                Dim address1Street As String = ""
                Dim cityStreet As String = ""
                Dim postcodeStreet As String = ""
                Dim addPhone As String = ""
                Dim addFax As String = ""
                Dim addMobile As String = ""

                If Not contact.Addresses Is Nothing Then
                    If contact.Addresses.Count > 0 Then
                        ' When a contact has several addresses of one type, the last one listed
                        ' wins, and other address types are ignored.
                        For Each add As Models.XeroAddress In contact.Addresses
                            If add.AddressType = "POBOX" Then
                                address1Pobox = add.AddressLine1
                                cityPobox = add.City
                                postcodePobox = add.PostalCode
                            ElseIf add.AddressType = "STREET" Then
                                address1Street = add.AddressLine1
                                cityStreet = add.City
                                postcodeStreet = add.PostalCode
                            End If
                        Next
                    End If
                End If

                'Phones
                If Not contact.Phones Is Nothing Then
                    If contact.Phones.Count > 0 Then
                        For Each phn As Models.XeroPhone In contact.Phones
                            If phn.PhoneType = "DEFAULT" Then
                                ' Phone parts are joined with single spaces; for example, country
                                ' 1, area 2 and number 345 give "1 2 345". Blank parts leave extra
                                ' spaces.
                                addPhone = phn.PhoneCountryCode & " " & phn.PhoneAreaCode & " " & phn.PhoneNumber
                            ElseIf phn.PhoneType = "FAX" Then
                                addFax = phn.PhoneCountryCode & " " & phn.PhoneAreaCode & " " & phn.PhoneNumber
                            ElseIf phn.PhoneType = "MOBILE" Then
                                addMobile = phn.PhoneCountryCode & " " & phn.PhoneAreaCode & " " & phn.PhoneNumber
                            End If
                        Next
                    End If
                End If

                csvromList.Add(xTrim(address1Pobox))
                csvromList.Add(xTrim(cityPobox))
                csvromList.Add(xTrim(postcodePobox))
                csvromList.Add(xTrim(address1Street))
                csvromList.Add(xTrim(cityStreet))
                csvromList.Add(xTrim(postcodeStreet))
                csvromList.Add(xTrim(addPhone))
                csvromList.Add(xTrim(addFax))
                csvromList.Add(xTrim(addMobile))

                'write to custcsvFullPath
                If contact.IsCustomer Then
                    ' CRLF is replaced before lone CR so that a Windows line break becomes one
                    ' space. Lone LF is removed, which keeps each contact on a single line.
                    writeToCSV(Join(csvromList.ToArray, "|").Replace(vbCrLf, " ").Replace(vbCr, " ").Replace(vbLf, ""), custcsvFullPath)
                Else
                    'else write to suppcsvFullPath
                    writeToCSV(Join(csvromList.ToArray, "|").Replace(vbCrLf, " ").Replace(vbCr, " ").Replace(vbLf, ""), suppcsvFullPath)
                End If
            Next
        Else
            Return "Complete"
        End If

        Dim pgString As String = "Success~"
        Return pgString
    End Function

    ''' <summary>
    ''' Creates a fixed set of eight accounts in Xero, one PUT each, in list order. The first
    ''' failure returns a "!" message, and accounts created before it remain in Xero.
    ''' </summary>
    Private Async Function xeroCreateGLCodes(genRequest As Models.SerializableGenRequest) As Task(Of String)
        Dim glCodeList As New List(Of String)
        ' Each entry is code|name|type|enable-payments flag, split on the pipe below; the flag
        ' goes through xTrue to become a Boolean.
        glCodeList.Add("1010|Cash On Hand|CURRENT|true")
        glCodeList.Add("7001|Opening Stock|EXPENSE|false")
        glCodeList.Add("7999|Closing Stock|EXPENSE|false")
        glCodeList.Add("201|Freight Sales|OTHERINCOME|false")
        glCodeList.Add("202|Labour Sales|OTHERINCOME|false")
        glCodeList.Add("611|Peach Debtors|CURRENT|false")
        glCodeList.Add("631|Stock on Hand|CURRENT|false")
        glCodeList.Add("802|Peach Creditors|CURRLIAB|false")

        For Each glLine As String In glCodeList
            Dim glCodeNo As String = Split(glLine, "|")(0)
            Dim glName As String = Split(glLine, "|")(1)
            Dim glType As String = Split(glLine, "|")(2)
            Dim enablePayments As Boolean = xTrue(Split(glLine, "|")(3))
            Dim glCode As New Models.XeroGLCode
            glCode.code = glCodeNo
            glCode.name = glName
            glCode.type = glType
            glCode.EnablePaymentsToAccount = enablePayments
            Dim glBody As String = Serialize(Of Models.XeroGLCode)(glCode)
            ' The Try also covers ConstructRequest, so a missing login or a failed refresh comes
            ' back as a "!" string instead of an exception.
            Try
                Dim req As HttpRequestMessage = Await ConstructRequest(genRequest, HttpMethod.Put, "https://api.xero.com/api.xro/2.0/Accounts", Nothing, glBody)
                Dim resp As HttpResponseMessage = Await httpClient.SendAsync(req)
                Dim respStr As String = Await resp.Content.ReadAsStringAsync()
                If Not resp.IsSuccessStatusCode Then
                    addToIntegrationLogFile("[ERROR] XeroCreateGLCodes :  Response = " & respStr)
                    Return "!XeroCreateGLCodes : Failed creating account " & glCodeNo & " (" & resp.StatusCode & ") " & resp.ReasonPhrase
                End If
            Catch ex As Exception
                Dim errresp As String = ex.Message
                If Not errresp.StartsWith("!") Then errresp = "!XeroCreateGLCodes : " & errresp
                addToIntegrationLogFile(errresp)
                Return errresp
            End Try
        Next

        Return "Success"
    End Function

    ''' <summary>
    ''' Uses the stored refresh token to get new tokens and saves them back to Userlist. It returns
    ''' the new access token itself, which ConstructRequest uses directly. Failures return a "!"
    ''' string, which ConstructRequest checks for.
    ''' </summary>
    Private Async Function xeroRefreshToken(genRequest As Models.SerializableGenRequest) As Task(Of String)
        Dim funcName As String = "XeroRefreshToken"
        Try
            ' The uids of the rows read here are reused below as the uids of the rewritten rows.
            Dim sqlstring As String = "select uid, username, field, value from [" & "userlist" & "] where " & "username = 'XeroApi_Settings' and field like 'xero_*token*'"
            Dim mysourceds As New DataSet
            mysourceds = NetObj.GetPBSDataDS(sqlstring, genRequest.dbLocation, genRequest.db, 0, True, genRequest.serverIP, "", False, "")

            If mysourceds.DataSetName.StartsWith("!") Then Throw New Exception("!XeroRefreshToken : Failed reading current token info - " & mysourceds.DataSetName)
            If mysourceds.Tables.Count = 0 Then Throw New Exception("!XeroRefreshToken : No data returned")

            Dim usertable As DataTable = mysourceds.Tables(0)
            Dim refreshToken As String = ""

            For Each row As DataRow In usertable.Rows
                Select Case LCase(row.Item("field"))
                    Case "xero_refreshtoken"
                        refreshToken = Base64Decode(row.Item("value"))
                End Select
            Next

            ' Without a refresh token no refresh is possible. The thrown "!" message reaches the
            ' caller as the return value through the Catch.
            If String.IsNullOrEmpty(refreshToken) Then Throw New Exception("!XeroRefreshToken : No refresh token: please login with Xero")

            Dim bodyFields As New Dictionary(Of String, String)
            bodyFields.Add("grant_type", "refresh_token")
            bodyFields.Add("refresh_token", refreshToken)
            ' The client id and secret go in the form body here, whereas xeroTokenExchange sends
            ' them as a Basic header.
            bodyFields.Add("client_id", genRequest.xeroClientId)
            bodyFields.Add("client_secret", genRequest.xeroClientSecret)
            Dim req As New HttpRequestMessage
            req.RequestUri = New Uri(XeroPBS.XeroUrl("https://identity.xero.com/connect/token"))
            req.Method = HttpMethod.Post
            req.Content = New FormUrlEncodedContent(bodyFields)

            req.Headers.Add("grant_type", "refresh_token")
            req.Headers.Add("Accept", "application/json")
            Dim resp As HttpResponseMessage = Await httpClient.SendAsync(req)
            Dim respStr As String = Await resp.Content.ReadAsStringAsync()
            Dim statusString As String = "(" & resp.StatusCode & ") " & resp.ReasonPhrase


            addToIntegrationLogFile(funcName & " : " & statusString)
            If Not resp.IsSuccessStatusCode Then
                addToIntegrationLogFile("[ERROR] " & funcName & " :  Response = " & respStr)


                Return "!" & funcName & " : Failed refreshing access token " & statusString
            Else
                Dim tokenResp As Models.XeroAccessToken = Deserialize(Of Models.XeroAccessToken)(respStr)
                tokenResp.expiry_date = Now.AddSeconds(Val(tokenResp.expires_in))

                'save new tokens to Userlist
                Dim dsu As DataSet = mysourceds.Clone
                ' Uses the same three fields and uid lookup as xeroTokenExchange, so each refresh
                ' rewrites the access token, the new refresh token and the new expiry together.
                Dim requiredFields() As String = {"xero_AccessToken", "xero_RefreshToken", "xero_TokenExpiry"}
                Dim XeroAuth As New Dictionary(Of String, Integer)
                For Each itm As String In requiredFields
                    XeroAuth.Add(itm, 0)
                Next

                For Each row As DataRow In usertable.Rows
                    If requiredFields.Contains(row.Item("field")) Then
                        XeroAuth.Item(row.Item("field")) = row.Item("uid")
                    End If
                Next

                For Each fld As String In requiredFields
                    Dim dsrow As DataRow = dsu.Tables(0).NewRow

                    dsrow.Item("uid") = XeroAuth.Item(fld)
                    dsrow.Item("username") = "XeroApi_Settings"
                    dsrow.Item("field") = fld

                    Dim valueString As String = ""
                    Select Case LCase(fld)
                        Case "xero_accesstoken"
                            valueString = tokenResp.access_token
                        Case "xero_refreshtoken"
                            valueString = tokenResp.refresh_token
                        Case "xero_tokenexpiry"
                            valueString = tokenResp.expiry_date
                    End Select
                    dsrow.Item("value") = Base64Encode(valueString, True)

                    dsu.Tables(0).Rows.Add(dsrow)
                Next

                Dim dxs As String = NetObj.CreateDXFromDataSet(dsu)
                If dxs.StartsWith("!") Then Throw New Exception("!" & funcName & " : Failed creating dx update - " & dxs)
                Dim dxfile As String = NetObj.UpdatePbsDataDX(dxs, "Userlist", genRequest.dbLocation, genRequest.db, genRequest.serverIP, False, "")
                If dxfile.StartsWith("!") Then Throw New Exception("!" & funcName & " : Failed updating dx - " & dxfile)

                ' Only the access token is returned; ConstructRequest reads the refreshed expiry
                ' from Userlist on its next call.
                Return tokenResp.access_token

            End If

        Catch ex As Exception
            Dim errresp As String = ex.Message
            If Not errresp.StartsWith("!") Then errresp = "!" & funcName & " : " & errresp
            addToIntegrationLogFile(errresp)
            Return errresp
        End Try
    End Function

    ''' <summary>
    ''' Builds an authenticated request to a Xero API URL. It loads the stored tokens and refreshes
    ''' them if expired. It then adds Bearer, Xero-Tenant-Id and Accept headers, an optional JSON
    ''' body and an optional query string. Any failure is logged and rethrown as an exception whose
    ''' message starts with "!".
    ''' </summary>
    Private Async Function ConstructRequest(genRequest As Models.SerializableGenRequest, method As HttpMethod, uri As String, pars As Dictionary(Of String, String), jsonBody As String) As Task(Of HttpRequestMessage)
        Dim funcName As String = "XeroConstructRequest"
        Try
            Dim sqlstring As String = "select uid, username, field, value from [" & "userlist" & "] where " & "username = 'XeroApi_Settings' and field like 'xero_*'"
            Dim mysourceds As New DataSet
            mysourceds = NetObj.GetPBSDataDS(sqlstring, genRequest.dbLocation, genRequest.db, 0, True, genRequest.serverIP, "", False, "")
            If mysourceds.DataSetName.StartsWith("!") Then Throw New Exception("!" & funcName & " : Failed reading Userlist for accesstoken info - " & mysourceds.DataSetName)
            If mysourceds.Tables.Count = 0 Then Throw New Exception("!" & funcName & " : No data returned")

            Dim usertable As DataTable = mysourceds.Tables(0)
            Dim accessToken As String = ""
            ' tokenExpiry keeps Date's default minimum value when no expiry row exists or its
            ' value is blank, and that forces a refresh below.
            Dim tokenExpiry As Date
            Dim refreshToken As String = ""

            Dim tokenString As String
            For Each row As DataRow In usertable.Rows
                Select Case LCase(row.Item("field"))
                    Case "xero_accesstoken"
                        accessToken = Base64Decode(xTrim(row.Item("value")))

                    Case "xero_tokenexpiry"
                        tokenString = Base64Decode(xTrim(row.Item("value")))
                        If xTrim(tokenString) > "" Then
                            tokenExpiry = Date.Parse(xTrim(tokenString))
                        End If

                    Case "xero_refreshtoken"
                        refreshToken = Base64Decode(xTrim(row.Item("value")))
                End Select
            Next

            ' A missing refresh token means no login has been completed, so no request is built.
            If String.IsNullOrEmpty(refreshToken) Then Throw New Exception("!" & funcName & " : Not authenticated. Please login to Xero")

            ' Refresh happens at or after the stored expiry, not before, and its result replaces
            ' the access token read above.
            If tokenExpiry <= Now Then
                accessToken = Await xeroRefreshToken(genRequest)
                If accessToken.StartsWith("!") Then Throw New Exception(accessToken)
            End If

            Dim req As New HttpRequestMessage
            req.Method = method

            req.Headers.Add("Authorization", "Bearer " & accessToken)
            req.Headers.Add("Xero-Tenant-Id", genRequest.xeroTenantId)
            req.Headers.Add("Accept", "application/json")

            req.RequestUri = New Uri(XeroPBS.XeroUrl(uri))

            If Not String.IsNullOrEmpty(jsonBody) Then
                req.Content = New StringContent(jsonBody, System.Text.Encoding.UTF8, "application/json")
            End If
            If Not pars Is Nothing Then
                Dim parlist As New List(Of String)
                For Each key As String In pars.Keys
                    parlist.Add(key & "=" & pars(key))
                Next

                ' Parameters are appended as raw key=value pairs joined by "&", without URL
                ' encoding and in dictionary order; for example, page=2 and summarizeErrors=true
                ' give ?page=2&summarizeErrors=true.
                req.RequestUri = New Uri(req.RequestUri.ToString & "?" & Join(parlist.ToArray, "&"))
            End If

            Return req


        Catch ex As Exception
            Dim errMsg As String = ex.Message
            If Not errMsg.StartsWith("!") Then errMsg = "!XeroConstructRequest  : " & errMsg

            addToIntegrationLogFile(errMsg)
            ' Callers without their own handler receive this exception, with the "!" text as its
            ' message.
            Throw New Exception(errMsg)
        End Try
    End Function

    ''' <summary>
    ''' Posts manual journals in one PUT with summarizeErrors=true. On success it returns a new,
    ''' empty error object; on failure it returns Xero's error body deserialized. Callers therefore
    ''' judge the outcome from the object's contents.
    ''' </summary>
    Private Async Function xeroCreateJournals(genRequest As Models.SerializableGenRequest, manualJournals As List(Of Models.XeroJournal)) As Task(Of Models.XeroJournalErrorResponse)
        Dim errorObj As New Models.XeroJournalErrorResponse

        Dim tmpBody As New Models.XeroManualJournal
        tmpBody.manualJournals = manualJournals
        Dim bodyString As String = Serialize(Of Models.XeroManualJournal)(tmpBody)

        Dim pars As New Dictionary(Of String, String)
        pars.Add("summarizeErrors", "true")

        Dim req As HttpRequestMessage = Await ConstructRequest(genRequest, HttpMethod.Put, "https://api.xero.com/api.xro/2.0/ManualJournals", pars, bodyString)
        Dim resp As HttpResponseMessage = Await httpClient.SendAsync(req)
        Dim respStr As String = Await resp.Content.ReadAsStringAsync()

        If Not resp.IsSuccessStatusCode Then
            addToIntegrationLogFile("[ERROR] CreateJournals :  Response = " & respStr)
            errorObj = Deserialize(Of Models.XeroJournalErrorResponse)(respStr)

            Return errorObj

        Else
            Return errorObj
        End If

    End Function

    ''' <summary>
    ''' Sends the list to CreditNotes when genRequest.isCredit is set and to Invoices otherwise,
    ''' wrapped in the matching body type. Xero's response is deserialized into the error object
    ''' whatever the status, so success and failure are told apart by its contents.
    ''' </summary>
    Private Async Function xeroCreateInvoices(genRequest As Models.SerializableGenRequest, invoiceList As List(Of Models.XeroInvoice)) As Task(Of Models.XeroInvoiceErrorResponse)
        Dim errorObj As New Models.XeroInvoiceErrorResponse

        Dim tmpBody As New Models.XeroInvoices
        Dim tmpCreditBody As New Models.XeroCreditNotes
        Dim bodyString As String = Serialize(Of Models.XeroInvoices)(tmpBody)
        Dim url As String = ""
        Dim pars As New Dictionary(Of String, String)
        pars.Add("summarizeErrors", "true")
        If genRequest.isCredit Then
            url = "https://api.xero.com/api.xro/2.0/CreditNotes"

            tmpCreditBody.CreditNotes = invoiceList
            bodyString = Serialize(Of Models.XeroCreditNotes)(tmpCreditBody)
        Else
            url = "https://api.xero.com/api.xro/2.0/Invoices"
            tmpBody.Invoices = invoiceList
            bodyString = Serialize(Of Models.XeroInvoices)(tmpBody)
        End If


        Dim req As HttpRequestMessage = Await ConstructRequest(genRequest, HttpMethod.Put, url, pars, bodyString)
        Dim resp As HttpResponseMessage = Await httpClient.SendAsync(req)
        Dim respStr As String = Await resp.Content.ReadAsStringAsync()
        errorObj = Deserialize(Of Models.XeroInvoiceErrorResponse)(respStr)
        Return errorObj

    End Function

    ''' <summary>
    ''' Uses the same request shape as xeroCreateInvoices: isCredit picks the CreditNotes or
    ''' Invoices endpoint, and the response is deserialized regardless of status.
    ''' </summary>
    Private Async Function xeroUpdateCreditNotes(genRequest As Models.SerializableGenRequest, invoiceList As List(Of Models.XeroInvoice)) As Task(Of Models.XeroInvoiceErrorResponse)
        Dim errorObj As New Models.XeroInvoiceErrorResponse
        Dim tmpBody As New Models.XeroInvoices
        Dim tmpCreditBody As New Models.XeroCreditNotes
        Dim bodyString As String = ""
        Dim url As String = ""
        Dim pars As New Dictionary(Of String, String)
        pars.Add("summarizeErrors", "true")
        If genRequest.isCredit Then
            url = "https://api.xero.com/api.xro/2.0/CreditNotes"
            tmpCreditBody.CreditNotes = invoiceList
            bodyString = Serialize(Of Models.XeroCreditNotes)(tmpCreditBody)
        Else
            url = "https://api.xero.com/api.xro/2.0/Invoices"
            tmpBody.Invoices = invoiceList
            bodyString = Serialize(Of Models.XeroInvoices)(tmpBody)

        End If


        Dim req As HttpRequestMessage = Await ConstructRequest(genRequest, HttpMethod.Put, url, pars, bodyString)
        Dim resp As HttpResponseMessage = Await httpClient.SendAsync(req)
        Dim respStr As String = Await resp.Content.ReadAsStringAsync()

        errorObj = Deserialize(Of Models.XeroInvoiceErrorResponse)(respStr)
        Return errorObj

    End Function

    ''' <summary>
    ''' Entries with a blank InvoiceNumber are dropped before the list goes to Invoices; for
    ''' example, three invoices, one without a number, send two.
    ''' </summary>
    Private Async Function xeroCreatePayments(genRequest As Models.SerializableGenRequest, invoiceList As List(Of Models.XeroInvoice)) As Task(Of Models.XeroInvoiceErrorResponse)
        Dim newInvoiceList As New List(Of Models.XeroInvoice)
        For Each inv As Models.XeroInvoice In invoiceList
            If xTrim(inv.InvoiceNumber) > "" Then newInvoiceList.Add(inv)
        Next
        Dim errorObj As New Models.XeroInvoiceErrorResponse
        Dim tmpBody As New Models.XeroInvoices
        Dim bodyString As String = ""
        Dim url As String = ""
        Dim pars As New Dictionary(Of String, String)
        pars.Add("summarizeErrors", "true")

        url = "https://api.xero.com/api.xro/2.0/Invoices"
        tmpBody.Invoices = newInvoiceList
        bodyString = Serialize(Of Models.XeroInvoices)(tmpBody)


        Dim req As HttpRequestMessage = Await ConstructRequest(genRequest, HttpMethod.Put, url, pars, bodyString)
        Dim resp As HttpResponseMessage = Await httpClient.SendAsync(req)
        Dim respStr As String = Await resp.Content.ReadAsStringAsync()

        errorObj = Deserialize(Of Models.XeroInvoiceErrorResponse)(respStr)
        Return errorObj

    End Function

    ''' <summary>
    ''' This overload is picked for credit note items. Only items with a CreditNoteNumber are kept,
    ''' and the list goes to the CreditNotes endpoint.
    ''' </summary>
    Private Async Function xeroCreatePayments(genRequest As Models.SerializableGenRequest, invoiceList As List(Of Models.XeroCreditNoteItem)) As Task(Of Models.XeroInvoiceErrorResponse)
        Dim newInvoiceList As New List(Of Models.XeroInvoice)
        For Each inv As Models.XeroCreditNoteItem In invoiceList
            If xTrim(inv.CreditNoteNumber) > "" Then newInvoiceList.Add(inv)
        Next
        Dim errorObj As New Models.XeroInvoiceErrorResponse
        Dim tmpCreditBody As New Models.XeroCreditNotes
        Dim bodyString As String = ""
        Dim url As String = ""
        Dim pars As New Dictionary(Of String, String)
        pars.Add("summarizeErrors", "true")

        url = "https://api.xero.com/api.xro/2.0/CreditNotes"
        tmpCreditBody.CreditNotes = newInvoiceList
        bodyString = Serialize(Of Models.XeroCreditNotes)(tmpCreditBody)


        Dim req As HttpRequestMessage = Await ConstructRequest(genRequest, HttpMethod.Put, url, pars, bodyString)
        Dim resp As HttpResponseMessage = Await httpClient.SendAsync(req)
        Dim respStr As String = Await resp.Content.ReadAsStringAsync()

        errorObj = Deserialize(Of Models.XeroInvoiceErrorResponse)(respStr)
        Return errorObj

    End Function

    ''' <summary>
    ''' Builds one payment per invoice or credit note and posts them all in one PUT. Every payment
    ''' uses the crossover account derived from BankCtrl5 in the first row of controlDs. An entry
    ''' with a CreditNoteNumber is paid as a credit note for its RemainingCredit; any other is paid
    ''' as an invoice for its AmountDue. Each payment is dated with the entry's DueDateString,
    ''' referenced "PBS" and marked AUTHORISED.
    ''' </summary>
    Private Async Function xeroCreateInvoicePayments(genRequest As Models.SerializableGenRequest, invoiceList As List(Of Models.XeroInvoice), controlDs As DataSet, crossOverType As String) As Task(Of Models.XeroCreatePaymentResponse)
        Dim crossOverCode As String = getCrossOverCode(xTrim(controlDs.Tables(0).Rows(0).Item("BankCtrl5")), getCrossOverCodes(genRequest))
        Dim paymentList As New List(Of Models.XeroPayment)
        For Each inv As Models.XeroInvoice In invoiceList
            Dim payment As New Models.XeroPayment
            Dim account As New Models.XeroGLCode
            If xTrim(inv.CreditNoteNumber) > "" Then
                payment.CreditNote = inv
                payment.amount = inv.RemainingCredit
            Else
                payment.invoice = inv
                payment.amount = inv.AmountDue
            End If
            account.code = crossOverCode
            payment.account = account
            payment.date = inv.DueDateString
            payment.reference = "PBS"
            payment.status = "AUTHORISED"
            paymentList.Add(payment)
        Next

        Dim paymentResp As New Models.XeroCreatePaymentResponse
        Dim bodyString As String = ""
        Dim url As String = ""
        Dim pars As New Dictionary(Of String, String)
        ' summarizeErrors is false here, unlike the other calls, so Xero reports validation for
        ' each payment in the response rather than rejecting the whole batch.
        pars.Add("summarizeErrors", "false")
        Dim paymentBody As New Models.XeroCreatePayment

        url = "https://api.xero.com/api.xro/2.0/Payments"
        paymentBody.Payments = paymentList
        bodyString = Serialize(Of Models.XeroCreatePayment)(paymentBody)

        Dim req As HttpRequestMessage = Await ConstructRequest(genRequest, HttpMethod.Put, url, pars, bodyString)
        Dim resp As HttpResponseMessage = Await httpClient.SendAsync(req)
        Dim respStr As String = Await resp.Content.ReadAsStringAsync()

        ' The response is deserialized without checking the status code, and callers read the
        ' outcome from the returned object.
        paymentResp = Deserialize(Of Models.XeroCreatePaymentResponse)(respStr)
        Return paymentResp

    End Function

End Class
