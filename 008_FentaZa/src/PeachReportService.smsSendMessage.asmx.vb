' Sends SMS messages, prices them, and reads account statistics and account details through an SMS
' REST API, then turns each JSON reply into a result table. Each API method splits a
' tilde-separated parameter string after passing it through GenRpt.alphaX, and hands a URL base,
' user name, password, path and verb to postSMSWebClientCall. A reply starting with "!" raises an
' error; any other reply goes to translateSMSMessage, whose smsResult becomes a DataTable for
' NetObj. Sending splits recipients into pages of at most 1000 and posts one JSON body per page.
' Each page also gets one pipe-delimited line in a monthly log, kept locally or on a remote server
' through updateRemoteLogFile, and the page tables are merged into one DataSet. A leading "!" on a
' returned string marks failure throughout, and Option Compare Text makes "=" string comparisons
' ignore case.
Option Compare Text
Imports System.Web
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.IO
Imports System.Runtime.Serialization.Json
Imports System.Runtime.Serialization.Formatters.Binary
Imports GemBox.Spreadsheet
Imports System.Text
Imports System.Drawing
Imports System.Web.Configuration
Imports Microsoft.Reporting.WebForms
Imports System.Data.SqlClient
Imports System.Security.Cryptography
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Net
Imports System.Net.Mail
Imports System.Web.Script.Serialization
Imports OnlineAuxiliary
Imports System.Net.NetworkInformation

Partial Public Class PeachReportService
    Inherits System.Web.UI.Page

#Region "SMS Clicksend"
    ''' <summary>
    ''' Expects at least eleven tilde-separated fields. Fewer raise an index error before the Try,
    ''' so that error reaches the caller instead of becoming a "!" string. With getPriceOnlyYN the
    ''' same body goes to /sms/price and nothing is logged. The result is NetObj's text for the
    ''' merged DataSet, or "!" plus the error message.
    ''' </summary>
    Private Function smsSendMessage(ByVal params As String, ByVal Optional getPriceOnlyYN As Boolean = False) As String
        Dim rtn As String = ""
        Dim aryStr As String()
        Dim s As String = GenRpt.alphaX(params)
        aryStr = s.Split("~")
        Dim strID As String = aryStr(0)
        Dim theLabelType As String = aryStr(1)
        Dim theFormNumber As String = aryStr(2)
        Dim companyCode As String = aryStr(3)
        Dim smsSendTo As String = aryStr(4)
        Dim smsDescription As String = aryStr(5)
        Dim smsSentFrom As String = aryStr(6)
        Dim smsMessage As String = aryStr(7)
        Dim smsCustomString As String = aryStr(8)
        Dim smsServerCompNum As String = aryStr(9)
        Dim smsSendUUID As String = aryStr(10)

        Dim dsDXDataSet As New DataSet
        Try
            Dim ListSMSTo As New List(Of String)
            ' Commas and semicolons both separate recipients. An empty list still yields one empty
            ' entry, so one page runs, and the JSON builder skips that entry.
            ListSMSTo.AddRange(cleanSMSSpecChars(smsSendTo).Replace(",", ";").Split(";"))

            Dim maxPageCount As Integer = 1000
            ' Integer / Integer gives a Double here, so Ceiling rounds up: 2500 recipients give 3
            ' pages holding 1000, 1000 and 500.
            Dim maxCalcCnt As Integer = Math.Ceiling(ListSMSTo.Count / maxPageCount)
            Dim idxI As Integer = 0
            Dim idxJ As Integer = 0
            Dim idxK As Integer = 0
            Dim idxL As Integer = 0

            ' idxJ carries the next unread recipient across pages. The inner loop stops once idxJ
            ' reaches (idxI + 1) * 1000, so the second page takes indexes 1000 to 1999.
            For idxI = 0 To maxCalcCnt - 1
                Dim ListSMSToPerPage As New List(Of String)
                For idxK = idxJ To ListSMSTo.Count - 1
                    ListSMSToPerPage.Add(ListSMSTo(idxK))
                    idxJ += 1
                    If idxJ >= (idxI + 1) * maxPageCount Then Exit For
                Next idxK

                Dim strtoNum As String = String.Join(";", ListSMSToPerPage)
                Dim ListHdr As New List(Of String)
                ListHdr.AddRange("ReqTime|User|SendTo|From|Message|RespTime|Response result".Split("|"))

                Dim ListLog As New List(Of String)
                ' Log fields follow the ListHdr order: request time, then UUID and form number as
                ' the user, recipients, sender, message, response time and response.
                ListLog.Add("# Request >> " & Format(Now, "dd/MM/yyyy hh:mm:ss tt"))
                ListLog.Add(smsSendUUID & ":" & theFormNumber)
                ListLog.Add(strtoNum)
                ' The sender is logged before a REPLY-NUM value is blanked, so the log keeps the
                ' requested value while the API receives an empty from.
                ListLog.Add(smsSentFrom)

                If UCase(smsSentFrom) = "REPLY-NUM" Then
                    smsSentFrom = ""
                End If

                ' A message prefixed {SxH}: is Base64 of ASCII, URL-encoded text in which other
                ' characters appear as %u plus four hex digits. The marker is removed on the first
                ' page, so later pages reuse the decoded text and do not decode again.
                If InStr(smsMessage, "{SxH}:", CompareMethod.Text) > 0 Then
                    smsMessage = smsMessage.Replace("{SxH}:", "")

                    Dim rtnTxt As String = ""
                    Dim resultstring As String = smsMessage

                    Dim myByteArray As Byte() = Convert.FromBase64String(resultstring)
                    rtnTxt = Encoding.ASCII.GetString(myByteArray)
                    ' Each %u is first rewritten to a private-use character plus u so UrlDecode
                    ' leaves those sequences alone. The regex then turns each marker plus four hex
                    ' digits into that code point, so %u00E9 becomes é. UrlDecode also turns +
                    ' into a space.
                    rtnTxt = rtnTxt.Replace("%u", ChrW(&HE000) & "u")
                    rtnTxt = HttpUtility.UrlDecode(rtnTxt)
                    rtnTxt = RegularExpressions.Regex.Replace(rtnTxt, ChrW(&HE000) & "u([0-9A-Fa-f]{4})", Function(m) CStr(ChrW(Convert.ToInt32(m.Groups(1).Value, 16))))
                    smsMessage = rtnTxt

                End If
                ' Line breaks become spaces so that one log entry stays on one line.
                ListLog.Add(smsMessage.Replace(vbCrLf, " ").Replace(vbLf, " ").Replace(vbCr, " "))

                Dim webMethod As String = "/sms/send"
                If getPriceOnlyYN Then webMethod = "/sms/price"

                Dim crrSendMethod As String = "POST"
                Dim ListSMSToArr As New List(Of String)
                ' The page's recipients are split again, so each non-blank recipient gets its own
                ' message object in the messages array.
                ListSMSToArr.AddRange(cleanSMSSpecChars(strtoNum).Replace(",", ";").Split(";"))

                Dim sbParam As New StringBuilder("")

                sbParam = New StringBuilder("")
                sbParam.Append("{")
                sbParam.Append("`messages`:[")
                For idxL = 0 To ListSMSToArr.Count - 1
                    ' Under Option Compare Text this is a text comparison, and entries that are
                    ' blank after trimming are skipped.
                    If ListSMSToArr(idxL).Trim > "" Then
                        If idxL > 0 Then
                            sbParam.Append(",")
                        End If
                        sbParam.Append("{")
                        ' Graves inside values are swapped for Chr(186) before they go between
                        ' grave quotes, so the later grave-to-quote swap only touches the
                        ' delimiters. The body is also JSON-escaped.
                        sbParam.Append("`body`: `" & HttpUtility.JavaScriptStringEncode(cleanSMSSpecChars(smsMessage)) & "`,")
                        sbParam.Append("`to`: `" & ListSMSToArr(idxL) & "`,")
                        sbParam.Append("`from`: `" & cleanSMSSpecChars(smsSentFrom) & "`,")
                        sbParam.Append("`custom_string`: `" & cleanSMSSpecChars(smsSendUUID) & "`")
                        sbParam.Append("}")
                    End If
                Next
                sbParam.Append("]")
                sbParam.Append("}")

                ' The order of the two swaps matters. Delimiters become double quotes first, then
                ' Chr(186) turns back into a grave, so a user's grave survives as an ordinary
                ' character. For example, body a`b is built as `a<186>b` and ends as "a`b".
                Dim rstParamPost As String = replaceSMSSpecChars(sbParam.ToString.Replace("`", """"))
                ' Any raw line break left in the text becomes the two-character sequence \n\r.
                ' CrLf is replaced first, so a CR-LF pair becomes one sequence rather than two.
                rstParamPost = rstParamPost.Replace(vbCrLf, "\n\r")
                rstParamPost = rstParamPost.Replace(vbLf, "\n\r")
                rstParamPost = rstParamPost.Replace(vbCr, "\n\r")

                ' By position, the label type, form number and company code fill the URL base,
                ' user name and password of postSMSWebClientCall.
                rtn = postSMSWebClientCall(theLabelType, theFormNumber, companyCode, webMethod, crrSendMethod, rstParamPost)
                ListLog.Add("# Response >> " & Format(Now, "dd/MM/yyyy hh:mm:ss tt"))
                ListLog.Add(rtn.Replace(vbCrLf, " ").Replace(vbLf, " ").Replace(vbCr, " "))


                ' The log line is written before the reply is checked, so failed sends are logged
                ' too. The result in rslt is not inspected, so a failed log write does not stop
                ' sending. An empty smsServerCompNum selects the local log; any other value is
                ' passed on as the remote server address.
                If getPriceOnlyYN = False Then
                    Dim logHdr As String = String.Join("|", ListHdr)
                    Dim logLine As String = String.Join("|", ListLog)
                    Dim nxtFleNm As String = "SMS_" & Format(Now, "yyyyMMM") & ".log"
                    Dim rslt As String = ""

                    If smsServerCompNum = "" Then
                        rslt = addToSMSLogFile(logHdr, logLine, nxtFleNm)
                    Else
                        rslt = updateRemoteLogFile(smsServerCompNum, "./Logs/SMS", nxtFleNm, logHdr, logLine)
                    End If
                End If

                ' A "!" prefix means postSMSWebClientCall caught an exception. WebClient reports
                ' HTTP error statuses as exceptions whose message contains the status code, which
                ' is why the text is searched for 401. Throwing ends the loop, so later pages are
                ' not sent, and the catch below discards tables from earlier pages even though
                ' those messages were already posted.
                If Mid(rtn, 1, 1) = "!" Then
                    If InStr(rtn, "401", CompareMethod.Text) <> 0 Then
                        'API Credential Error.
                        Throw New Exception("Invalid API Credentials...")
                    ElseIf InStr(rtn, "The remote name could not be resolved", CompareMethod.Text) > 0 Then
                        'No Internet Connection
                        Throw New Exception("The remote name could not be resolved")
                    Else
                        Throw New Exception(rtn)
                    End If
                Else
                    Dim smsMsgCode As String = rtn

                    Dim dxRow As New smsResult
                    dxRow = translateSMSMessage(smsMsgCode)
                    Dim dtDX0 As New DataTable
                    dtDX0 = dxRow.createDataTablefromSmsResult

                    ' Every page yields a table with the same name, so later pages are merged into
                    ' the first table instead of being added beside it.
                    If dsDXDataSet.Tables.Contains(dtDX0.TableName) = False Then
                        dsDXDataSet.Tables.Add(dtDX0)
                    Else
                        dsDXDataSet.Tables(dtDX0.TableName).Merge(dtDX0)
                    End If
                End If
            Next idxI

            Dim rxl As String = NetObj.CreateDXFromDataSet(dsDXDataSet)
            Return rxl
        Catch ex As Exception
            ' Exclamation marks inside the message are stripped so that the only one left is the
            ' leading failure flag.
            rtn = "!" & ex.Message.Replace("!", "")
            Return rtn
        End Try
    End Function
    ''' <summary>
    ''' Reads /statistics/sms with GET. By position, smsServerCompNum, smsSendUUID and smsSendUser
    ''' fill the URL base, user name and password. There is no Try here, so failures are thrown to
    ''' the caller rather than returned as "!" strings.
    ''' </summary>
    Private Function smsGetStats(ByVal params As String) As String
        Dim rtn As String = ""
        Dim aryStr As String()
        Dim s As String = GenRpt.alphaX(params)
        aryStr = s.Split("~")
        Dim companyCode As String = aryStr(0)
        Dim smsServerCompNum As String = aryStr(1)
        Dim smsSendUUID As String = aryStr(2)
        Dim smsSendUser As String = aryStr(3)

        Dim webMethod As String = "/statistics/sms"
        Dim crrSendMethod As String = "GET"
        Dim crrSendParams As String = ""

        rtn = postSMSWebClientCall(smsServerCompNum, smsSendUUID, smsSendUser, webMethod, crrSendMethod, crrSendParams)
        If Mid(rtn, 1, 1) = "!" Then
            If InStr(rtn, "401", CompareMethod.Text) <> 0 Then
                'API Credential Error.
                Throw New Exception("Invalid API Credentials...")
            ElseIf InStr(rtn, "The remote name could not be resolved", CompareMethod.Text) > 0 Then
                'No Internet Connection
                Throw New Exception("The remote name could not be resolved")
            Else
                Throw New Exception(rtn)
            End If
        Else
            Dim smsMsgCode As String = rtn

            Dim dxRow As New smsResult
            dxRow = translateSMSMessage(smsMsgCode)
            ' DefaultMsg carries the raw JSON reply, because translateSMSMessage only picks out a
            ' few known keys.
            dxRow.DefaultMsg = rtn
            Dim dtDX0 As New DataTable
            dtDX0 = dxRow.createDataTablefromSmsResult

            Dim rxl As String = NetObj.CreateDXFromDataTable(dtDX0, 0)
            Return rxl
        End If
    End Function
    ''' <summary>
    ''' Same flow as smsGetStats but against /account, with smsSendUUID, smsSendUser and smsSendPwd
    ''' as URL base, user name and password. translateSMSMessage copies data.balance into
    ''' AccBalance.
    ''' </summary>
    Private Function smsGetAccountInfo(ByVal params As String) As String
        Dim rtn As String = ""
        Dim aryStr As String()
        Dim s As String = GenRpt.alphaX(params)
        aryStr = s.Split("~")
        Dim companyCode As String = aryStr(0)
        Dim smsSendUUID As String = aryStr(1)
        Dim smsSendUser As String = aryStr(2)
        Dim smsSendPwd As String = aryStr(3)

        Dim webMethod As String = "/account"
        Dim crrSendMethod As String = "GET"
        Dim crrSendParams As String = ""

        rtn = postSMSWebClientCall(smsSendUUID, smsSendUser, smsSendPwd, webMethod, crrSendMethod, crrSendParams)
        If Mid(rtn, 1, 1) = "!" Then
            If InStr(rtn, "401", CompareMethod.Text) <> 0 Then
                'API Credential Error.
                Throw New Exception("Invalid API Credentials...")
            ElseIf InStr(rtn, "The remote name could not be resolved", CompareMethod.Text) > 0 Then
                'No Internet Connection
                Throw New Exception("The remote name could not be resolved")
            Else
                Throw New Exception(rtn)
            End If
        Else
            Dim smsMsgCode As String = rtn

            Dim dxRow As New smsResult
            dxRow = translateSMSMessage(smsMsgCode)
            dxRow.DefaultMsg = rtn
            Dim dtDX0 As New DataTable
            dtDX0 = dxRow.createDataTablefromSmsResult

            Dim rxl As String = NetObj.CreateDXFromDataTable(dtDX0, 0)
            Return rxl
        End If
    End Function
    Private Function cleanSMSSpecChars(str As String) As String
        ''grave is used for String representation in json.
        ''Chr(186) stands in for the grave while the json is built.
        Return str.Replace("`", Chr(186))
    End Function
    Private Function replaceSMSSpecChars(str As String) As String
        ''grave is used for String representation in json.
        ''Chr(186) stands in for the grave while the json is built.
        Return str.Replace(Chr(186), "`")
    End Function
    ''' <summary>
    ''' Returns the response body as text, or "!" plus the exception message for any failure,
    ''' including the empty-argument checks, so callers never get an exception from here. smsAction
    ''' is the path appended to the URL base. webMethod chooses GET or POST, and params is only sent
    ''' with POST.
    ''' </summary>
    Private Function postSMSWebClientCall(smsAPIUrl As String, user As String, pwd As String, smsAction As String, webMethod As String, params As String) As String
#Region "For Azure"
        Try
            If smsAPIUrl = "" Then
                Throw New Exception("URL Empty")
            End If
            If user = "" Then
                Throw New Exception("Username Empty")
            End If
            If pwd = "" Then
                Throw New Exception("Password Empty")
            End If
            If webMethod = "" Then
                Throw New Exception("Method Empty")
            End If
            ' Basic authentication joins user and pwd with a colon, encodes the result as UTF-8,
            ' then Base64. User a with password b gives Basic YTpi.
            Dim userPwdHead As String = "Basic " & System.Convert.ToBase64String(System.Text.Encoding.UTF8.GetBytes(user & ":" & pwd))
            Dim saveHere As String = ""

            Dim strULoadUrl As String = smsAPIUrl & smsAction
            Using client As New WebClient
                ' Setting Proxy to Nothing makes WebClient connect directly, ignoring any system
                ' proxy.
                client.Proxy = Nothing
                client.Headers.Add("Accept-Encoding", "identity")
                client.Headers.Add("Host", "rest.clicksend.com")
                client.Headers.Add("Cache-Control", "no-cache")
                client.Headers.Add("Accept", "*/*")
                client.Headers.Add("Authorization", userPwdHead)
                client.Headers.Add("Content-Type", "application/json")

                Dim response As String
                ' Because UCase is applied, get in any letter case selects DownloadString; every
                ' other verb is sent as a POST with the UTF-8 bytes of params.
                If UCase(webMethod) = "GET" Then
                    response = client.DownloadString(strULoadUrl)
                Else
                    Dim byteData As Byte() = System.Text.Encoding.UTF8.GetBytes(params)
                    Dim response1 As Byte() = client.UploadData(New Uri(strULoadUrl), "POST", byteData)
                    response = Encoding.UTF8.GetString(response1)
                End If
                Return response
            End Using
        Catch ex As Exception
            Return "!" & ex.Message
        End Try
#End Region
    End Function
    ''' <summary>
    ''' Parses a JSON reply into an smsResult. Each lookup is guarded only by a case-insensitive
    ''' substring test on the raw text, so a key that merely appears elsewhere in the text makes the
    ''' lookup throw. The empty catch then leaves that field and all later ones blank, and invalid
    ''' JSON leaves every field blank.
    ''' </summary>
    Private Function translateSMSMessage(smsMsgCode As String) As smsResult
        Dim carCoRawNum As String = ""
        Dim strHttp As String = ""
        Dim accBal As String = ""
        Dim strResp As String = ""

        Dim strTP As String = ""
        Try
            Dim dataList As New List(Of String)
            Dim serializer As New JavaScriptSerializer()

            ' Deserializing the Json string to a Dictionary object
            Dim deserializedResult As Dictionary(Of String, Object) = serializer.Deserialize(Of Dictionary(Of String, Object))(smsMsgCode)
            If InStr(smsMsgCode, "http_code", CompareMethod.Text) > 0 Then
                strHttp = deserializedResult("http_code")
            End If
            If InStr(smsMsgCode, "response_code", CompareMethod.Text) > 0 Then
                strResp = deserializedResult("response_code")
            End If

            Dim row As Object
            If InStr(smsMsgCode, "data", CompareMethod.Text) > 0 And InStr(smsMsgCode, "messages", CompareMethod.Text) > 0 And InStr(smsMsgCode, "status", CompareMethod.Text) > 0 Then
                ' Each message contributes to:status, and the entries are joined with |. Two
                ' recipients might give A:SUCCESS|B:INVALID_RECIPIENT.
                For Each row In deserializedResult("data")("messages")
                    dataList.Add(row("to") & ":" & row("status"))
                Next
                carCoRawNum = String.Join("|", dataList)
            End If
            If InStr(smsMsgCode, "data", CompareMethod.Text) > 0 And InStr(smsMsgCode, "total_price", CompareMethod.Text) > 0 Then
                strTP = deserializedResult("data")("total_price")
            End If
            If InStr(smsMsgCode, "data", CompareMethod.Text) > 0 And InStr(smsMsgCode, "balance", CompareMethod.Text) > 0 Then
                accBal = deserializedResult("data")("balance")
            End If

        Catch ex As Exception
            'do nothing.
        End Try

        ' colChkHttp and colRespCodes are parallel lists: the code at index i maps to the text at
        ' index i, so both must keep the same order and length of 28. Texts that start with ! mark
        ' failure codes.
        Dim colChkHttp As New List(Of String)
        colChkHttp.Add("200")   'Completed Successfully.
        colChkHttp.Add("400")   'The request was invalid or cannot be otherwise served. An accompanying error message will explain further.
        colChkHttp.Add("401")   'Authentication credentials were missing or incorrect.
        colChkHttp.Add("403")   'The request is understood, but it has been refused or access is not allowed. An accompanying error message will explain why.
        colChkHttp.Add("404")   'The URI requested is invalid or the resource requested does not exists.
        colChkHttp.Add("405")   'Method doesn't exist or is not allowed.
        colChkHttp.Add("429")   'Rate Limit Exceeded. Returned when a request cannot be served due to the application’s rate limit having been exhausted for the resource. See Rate Limiting.
        colChkHttp.Add("500")   'Something is broken
        colChkHttp.Add("SUCCESS")
        colChkHttp.Add("MISSING_CREDENTIALS")
        colChkHttp.Add("ACCOUNT_NOT_ACTIVATED")
        colChkHttp.Add("INVALID_RECIPIENT")
        colChkHttp.Add("THROTTLED")
        colChkHttp.Add("INVALID_SENDER_ID")
        colChkHttp.Add("INSUFFICIENT_CREDIT")
        colChkHttp.Add("INVALID_CREDENTIALS")
        colChkHttp.Add("ALREADY_EXISTS")
        colChkHttp.Add("EMPTY_MESSAGE")
        colChkHttp.Add("TOO_MANY_RECIPIENTS")
        colChkHttp.Add("MISSING_REQUIRED_FIELDS")
        colChkHttp.Add("INVALID_SCHEDULE")
        colChkHttp.Add("NOT_ENOUGH_PERMISSION_TO_LIST_ID")
        colChkHttp.Add("INTERNAL_ERROR")
        colChkHttp.Add("INVALID_LANG")
        colChkHttp.Add("INVALID_VOICE")
        colChkHttp.Add("SUBJECT_REQUIRED")       'Usually happens when MMS Subject is empty.
        colChkHttp.Add("INVALID_MEDIA_FILE")     'Usually MMS media file is invalid file.
        colChkHttp.Add("SOMETHING_IS_WRONG")

        Dim colRespCodes As New List(Of String)
        colRespCodes.Add("Completed Successfully.")
        colRespCodes.Add("!The request was invalid or cannot be otherwise served. An accompanying error message will explain further.")
        colRespCodes.Add("!Authentication credentials were missing or incorrect.")
        colRespCodes.Add("!The request is understood, but it has been refused or access is not allowed. An accompanying error message will explain why.")
        colRespCodes.Add("!The URI requested is invalid or the resource requested does not exists.")
        colRespCodes.Add("!Method doesn't exist or is not allowed.")
        colRespCodes.Add("!Rate Limit Exceeded. Returned when a request cannot be served due to the application’s rate limit having been exhausted for the resource. See Rate Limiting.")
        colRespCodes.Add("!Something is broken")
        colRespCodes.Add("Message added to queue OK. Use delivery reports to get an update on the delivery status.")
        colRespCodes.Add("!Not enough information has been supplied for authentication. Please ensure that your Username and Unique Key are supplied in your request.")
        colRespCodes.Add("!Your account has not been activated.")
        colRespCodes.Add("!The destination mobile number is invalid.")
        colRespCodes.Add("!Identical message body recently sent to the same recipient. Please try again in a few seconds.")
        colRespCodes.Add("!Invalid Sender ID. Please ensure Sender ID is no longer than 11 characters (if alphanumeric), and contains no spaces.")
        colRespCodes.Add("!You have reached the end of your message credits. You will need to purchase more message credits.")
        colRespCodes.Add("!Your Username or Unique Key is incorrect.")
        colRespCodes.Add("!The resource you're trying to add already exists.")
        colRespCodes.Add("!Message is empty.")
        colRespCodes.Add("!Too many recipients.")
        colRespCodes.Add("!Some required fields are missing.")
        colRespCodes.Add("!The schedule specified is invalid. Use a unix timestamp e.g. 1429170372.")
        colRespCodes.Add("!Don't have enough privilege to access or send to a list_id.")
        colRespCodes.Add("!Internal error.")
        colRespCodes.Add("!An invalid language option has been provided.")
        colRespCodes.Add("!An invalid voice (gender) option has been provided.")
        colRespCodes.Add("!Usually happens when MMS Subject is empty.")
        colRespCodes.Add("!Usually MMS media file is invalid file.")
        colRespCodes.Add("!Generic Error happened.")

        Dim dxRow As New smsResult
        dxRow.DefaultMsg = ""
        Try
            Dim totPrice As String = ""
            Dim errMsg As String = ""
            dxRow.CarrierCodeRaw = carCoRawNum
            dxRow.HttpCodeRaw = strHttp
            dxRow.RespCodeRaw = strResp
            dxRow.TotalPrice = strTP
            dxRow.AccBalance = accBal
            ' IndexOf matches exactly and is case-sensitive, unaffected by Option Compare. An
            ' unknown or empty code leaves the Clean field unassigned. For example, http_code 401
            ' matches index 2 and yields the authentication failure text.
            If colChkHttp.IndexOf(strHttp) > -1 Then
                dxRow.HttpCodeClean = colRespCodes(colChkHttp.IndexOf(strHttp))
            End If
            If colChkHttp.IndexOf(strResp) > -1 Then
                dxRow.RespCodeClean = colRespCodes(colChkHttp.IndexOf(strResp))
            End If
        Catch ex As Exception
            Dim errM As String = ex.Message
        End Try

        Return dxRow
    End Function
#End Region
    ''' <summary>
    ''' Appends one delimited record to a log file on another server by posting form fields to
    ''' peachonlineserver.aspx there. Returns that server's reply as ASCII text, or "!" plus the
    ''' message on failure.
    ''' </summary>
    Public Function updateRemoteLogFile(ByVal serverIP As String, ByVal RemoteLogFolder As String, ByVal RemoteFileName As String, ByVal strHeader As String, ByVal strDetails As String) As String

        ' In the details text, & becomes ^ and < becomes a grave before URL escaping; the header
        ' is sent unchanged.
        strDetails = strDetails.Replace("&", ChrW(94)).Replace("<", ChrW(96))

        Dim rtn As String = ""
        ' Each value is percent-escaped so that separators inside it cannot split the form.
        ' appendyn is concatenated from True, so it sends the text True.
        Dim strParams As String = "f=updateFileDataDelimited" &
                                    "&lcn=" & Uri.EscapeDataString(RemoteLogFolder) &
                                    "&fle=" & Uri.EscapeDataString(RemoteFileName) &
                                    "&header=" & Uri.EscapeDataString(strHeader) &
                                    "&details=" & Uri.EscapeDataString(strDetails) &
                                    "&appendyn=" & True

        Dim fullPath As String = setProtocol(serverIP) & "/peachonline/peachonlineserver.aspx"
        rtn = ""

        Try
            Using client As New WebClient
                client.Proxy = Nothing
                client.Headers.Add("Content-Type", "application/x-www-form-urlencoded")
                ' ASCII encoding is enough here because the escaped form string contains only
                ' ASCII characters.
                Dim byteData As Byte() = System.Text.ASCIIEncoding.ASCII.GetBytes(strParams)
                Dim response1 As Byte() = client.UploadData(New Uri(fullPath), "POST", byteData)
                rtn = Encoding.ASCII.GetString(response1)
                Return rtn
            End Using
        Catch ex As Exception
            Return "!" & ex.Message
        End Try
    End Function

End Class
