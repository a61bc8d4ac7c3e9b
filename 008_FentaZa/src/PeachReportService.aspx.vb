' Takes a request, picks an operation from its first parameter value, runs the matching handler
' and writes the handler's string result as plain text with a wildcard Access-Control-Allow-Origin
' header. Parameter values come from one of two places. A URL-encoded request body gives values
' only, with keys dropped. Otherwise they come from Request.Params, where a numeric first value is
' passed through GenRpt.alphaX and split into an operation and one argument. Handlers report
' failure with a leading "!", and Page_Load turns any exception into the same form. The two upload
' handlers share uploadFilePath, which keeps every write inside the Upload folder under the
' application base directory.
Option Compare Text

Imports System.Data
Imports System.Net
Imports System.IO
Imports System.Net.Mail
Imports System.Web.HttpUtility
Imports Microsoft.Reporting.WebForms
Imports System.Drawing.Printing
Imports System.Data.OleDb
Imports GemBox.Spreadsheet
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Globalization
Imports System.Math
Imports System.Xml
Imports System.Collections.Generic
Imports System.Security.Cryptography
Imports System.Text
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports System.Threading.Thread

Partial Public Class PeachReportService
    Inherits System.Web.UI.Page

    Dim errorMessage As String = ""
    Dim dbPwd As String = "YOUR_DB_PASSWORD"
    ''' <summary>
    ''' Each page instance gets its own report helpers; the count handlers below use their alphaX,
    ''' GenerateXLData, qryDataset, getPriorDBSQL and convertXLSToDx members.
    ''' </summary>
    Dim GenRpt As New GenerateReport
    Dim GenXLRpt As New GenerateXLReport
    Dim ErrorMsgFromGenStmt As String = ""
    Dim CSVAttachmentFileName As String = ""
    Dim httpClient As HttpClient = New HttpClient()

    Private linkCode As String = "LinkCode1"

    Public Sub New()
        ' SecurityProtocol is a static setting, so assigning it here changes outgoing connections
        ' for the whole application domain, not only for this page.
        System.Net.ServicePointManager.SecurityProtocol = System.Net.SecurityProtocolType.Tls12   'to allow communication with AUP
        ' The culture is set on the thread that builds the page, so later CDate calls in this
        ' class read date text with Australian day-month ordering.
        System.Threading.Thread.CurrentThread.CurrentCulture = New System.Globalization.CultureInfo("en-AU")
    End Sub

    Private Sub Page_Disposed(sender As Object, e As EventArgs) Handles Me.Disposed

    End Sub
    ''' <summary>
    ''' Dispatches on ps(0). Each handler receives ps(1), a few fixed slots, or the whole ps array.
    ''' Every handler failure and every parse failure, including a too-short ps array, ends in the
    ''' Catch and goes back as "!" plus the exception message.
    ''' </summary>
    Protected Sub Page_Load(sender As Object, e As EventArgs) Handles Me.Load

        Dim reportName As String
        Dim request1 As String
        ' This default content type stays only for branches that write nothing when their result
        ' does not start with "!".
        Response.ContentType = "text/xml"
        Dim x As System.Collections.Specialized.NameValueCollection = Request.Params

        Try
            If Request.Params.Count > 0 Then

                ' Gives slots 0 to 10. The body branch replaces this array with one sized to the
                ' number of pairs, so a body with two pairs makes ps(2) throw for handlers that
                ' read it.
                Dim ps(10) As String
                ' When the request has a body, the body takes precedence over Request.Params and
                ' the query string is ignored for dispatch.
                If Request.InputStream.Length > 0 Then
                    Dim URLAutoReg As String = ""

                    Dim reader As StreamReader
                    Dim receiveStream As Stream
                    receiveStream = Request.InputStream
                    ' Reading Request.Params can already have consumed the body while parsing form
                    ' fields, so the stream is rewound before it is read in full.
                    receiveStream.Seek(0, SeekOrigin.Begin)
                    reader = New StreamReader(receiveStream)

                    URLAutoReg = reader.ReadToEnd
                    ' UrlDecode turns "+" into a space. Encoding it as %2B first keeps a literal
                    ' plus, so "a+b" decodes to "a+b", not "a b".
                    URLAutoReg = URLAutoReg.Replace("+", "%2B")

                    ' The whole body is decoded before it is split. An encoded %26 inside a value
                    ' therefore becomes "&" and starts a new pair.
                    Dim decodedRequest As String = UrlDecode(URLAutoReg)
                    Dim vs() As String = decodedRequest.Split("&")
                    ps = decodedRequest.Split("&")

                    ' Keeps everything after the first "=" of each pair. "f=prs_uploadfile" yields
                    ' "prs_uploadfile", "d=a=b" yields "a=b", and a pair with no "=" is kept whole
                    ' because InStr returns 0.
                    For iLoop As Integer = 0 To vs.Length - 1
                        Dim ifq As Integer = InStr(vs(iLoop), "=")
                        ps(iLoop) = Mid(vs(iLoop), ifq + 1, Len(vs(iLoop)) - ifq)
                    Next
                Else
                    Dim rqs As String
                    Dim writeStage As Boolean = False
                    ' Only the first 200 characters are tested, but the full value goes to alphaX.
                    ' Its output must contain at least one "&", or taking element 1 throws.
                    If IsNumeric(Mid(Request.Params(0), 1, 200)) Then
                        rqs = GenRpt.alphaX(Request.Params(0))
                        Dim sk As String = rqs.Split("&")(0)
                        Dim webid As String = rqs.Split("&")(1)
                        ps(0) = sk
                        ps(1) = webid
                        writeStage = True
                    End If
                    If writeStage = False Then
                        ' Request.Params lists query string, then form, then cookie and server
                        ' variables. With fewer than nine query or form values, the remaining
                        ' slots up to index 8 fill with cookie or server values. Slots 9 and 10
                        ' stay Nothing.
                        For i As Integer = 0 To Request.Params.Count - 1
                            If i >= 9 Then Exit For
                            ps(i) = Request.Params(i)
                        Next
                    End If

                End If
                ' Option Compare Text already makes the "=" tests below case-insensitive, so
                ' lowercasing here only normalises the stored name.
                reportName = LCase(ps(0))

                ' The branches are separate If blocks rather than ElseIf, so every name is
                ' compared. Because the names differ, at most one branch sets this flag.
                Dim fExists As Boolean = False

                If reportName = "prs_uploadfile" Then
                    fExists = True
                    ' For upload, ps(1) is the whole "name;...,base64" text that prs_uploadFile
                    ' splits itself.
                    Dim tdata As String = ps(1)
                    request1 = prs_uploadFile(tdata)
                    Response.ContentType = "text/plain"
                    Response.AddHeader("Access-Control-Allow-Origin", "*")
                    Response.Clear()
                    Response.Write(request1)
                End If
                If reportName = "prs_saveandconvertxlsfiletodx" Then
                    fExists = True
                    Dim tdata As String = ps(1)
                    request1 = prs_saveAndConvertXLSFileToDX(tdata)
                    Response.ContentType = "text/plain"
                    Response.AddHeader("Access-Control-Allow-Origin", "*")
                    Response.Clear()
                    Response.Write(request1)
                End If
                If reportName = "prs_sendemail" Then
                    fExists = True
                    Dim tdata = ps(1)
                    request1 = prs_sendEmail(tdata)
                    Response.ContentType = "text/plain"
                    Response.AddHeader("Access-Control-Allow-Origin", "*")
                    Response.Clear()
                    Response.Write(request1)
                End If
                If reportName = "prs_processemaildx" Then
                    fExists = True
                    request1 = prs_processEmailDX(ps)
                    Response.ContentType = "text/plain"
                    Response.AddHeader("Access-Control-Allow-Origin", "*")
                    Response.Clear()
                    Response.Write(request1)
                End If
                If reportName = "prs_custgenorderpdf" Then
                    fExists = True
                    request1 = prs_CustGenerateOrderPDF(ps)
                    ' Only a "!" result is written here; any other result produces no output from
                    ' this block.
                    If Mid(request1, 1, 1) = "!" Then
                        Response.ContentType = "text/plain"
                        Response.AddHeader("Access-Control-Allow-Origin", "*")
                        Response.Clear()
                        Response.Write(request1)
                    End If
                End If
                If reportName = "prs_createtransactionpdffile" Then
                    fExists = True
                    Dim ri = ps(1)
                    request1 = createTransactionPDFFile(ri)
                    Response.ContentType = "text/plain"
                    Response.AddHeader("Access-Control-Allow-Origin", "*")
                    Response.Clear()
                    Response.Write(request1)
                End If
                If reportName = "prs_getreportcountdx" Then
                    fExists = True
                    Dim rqs = ps(1)
                    request1 = prs_GetReportCountDX(rqs)
                    Response.ContentType = "text/plain"
                    Response.AddHeader("Access-Control-Allow-Origin", "*")
                    Response.Clear()
                    Response.Write(request1)
                End If

                If reportName = "prs_getrdlreportcountdx" Then
                    fExists = True
                    Dim rqs = ps(1)
                    request1 = prs_GetRDLReportCountDX(rqs)
                    Response.ContentType = "text/plain"
                    Response.AddHeader("Access-Control-Allow-Origin", "*")
                    Response.Clear()
                    Response.Write(request1)
                End If

                If reportName = "prs_updatereportdx" Then
                    fExists = True
                    Dim rqs = ps(1)
                    ' This handler receives the whole ps array, not the rqs value read just above.
                    request1 = prs_updatereportdx(ps)
                    Response.ContentType = "text/plain"
                    Response.AddHeader("Access-Control-Allow-Origin", "*")
                    Response.Clear()
                    Response.Write(request1)
                End If

                If reportName = "prs_emailstatement" Then
                    fExists = True
                    Dim rqs = ps(1)
                    request1 = prs_emailStatement(rqs)
                    If LCase(request1) = "preview" Then
                        'temporary showing up the compose e-mail screen and never return
                    Else
                        Response.ContentType = "text/plain"
                        Response.AddHeader("Access-Control-Allow-Origin", "*")
                        Response.Clear()
                        Response.Write(request1)
                    End If
                End If

                If reportName = "prs_printtradingsummary" Then
                    fExists = True
                    ' Reads ps(1) to ps(3). In the request-body form, fewer than four pairs makes
                    ' this indexing throw into the Catch.
                    Dim rqs = prs_printTradingSummary(ps(1), ps(2), ps(3))
                    If Mid(rqs, 1, 1) = "!" Then
                        Response.ContentType = "text/plain"
                        Response.AddHeader("Access-Control-Allow-Origin", "*")
                        Response.Clear()
                        Response.Write(rqs)
                    End If
                End If
                If reportName = "prs_printpossummary" Then
                    fExists = True
                    Dim rqs = prs_printPOSSummary(ps(1), ps(2))
                    If Mid(rqs, 1, 1) = "!" Then
                        Response.ContentType = "text/plain"
                        Response.AddHeader("Access-Control-Allow-Origin", "*")
                        Response.Clear()
                        Response.Write(rqs)
                    End If
                End If
                If reportName = "prs_printdktsummary" Then
                    fExists = True
                    Dim rqs = prs_printDKTSummary(ps(1), ps(2))
                    If Mid(rqs, 1, 1) = "!" Then
                        Response.ContentType = "text/plain"
                        Response.AddHeader("Access-Control-Allow-Origin", "*")
                        Response.Clear()
                        Response.Write(rqs)
                    End If
                End If
                If reportName = "prs_opencashdrawer" Then
                    fExists = True
                    Dim rqs = prs_openCashDrawer(ps(1), ps(2))
                    If Mid(rqs, 1, 1) = "!" Then
                        Response.ContentType = "text/plain"
                        Response.AddHeader("Access-Control-Allow-Origin", "*")
                        Response.Clear()
                        Response.Write(rqs)
                    End If
                End If

                If reportName = "prs_opencollectionsdiary" Then
                    fExists = True
                    Dim rqs = prs_openCollectionsDiary(ps(1))
                    If Mid(rqs, 1, 1) = "!" Then
                        Response.ContentType = "text/plain"
                        Response.AddHeader("Access-Control-Allow-Origin", "*")
                        Response.Clear()
                        Response.Write(rqs)
                    End If
                End If
                If reportName = "prs_opencollectionsreport" Then
                    fExists = True
                    Dim rqs = prs_openCollectionsReport(ps(1))
                    If Mid(rqs, 1, 1) = "!" Then
                        Response.ContentType = "text/plain"
                        Response.AddHeader("Access-Control-Allow-Origin", "*")
                        Response.Clear()
                        Response.Write(rqs)
                    End If
                End If
                If reportName = "prs_opencalendarreport" Then
                    fExists = True
                    Dim rqs = prs_openCalendarReport(ps)
                    If Mid(rqs, 1, 1) = "!" Then
                        Response.ContentType = "text/plain"
                        Response.AddHeader("Access-Control-Allow-Origin", "*")
                        Response.Clear()
                        Response.Write(rqs)
                    End If
                End If
                If reportName = "prs_emailsupportdesk" Then
                    fExists = True
                    Dim rqs = prs_EmailSupportDesk(ps(1))
                    If Mid(rqs, 1, 1) = "!" Then
                        Response.ContentType = "text/plain"
                        Response.AddHeader("Access-Control-Allow-Origin", "*")
                        Response.Clear()
                        Response.Write(rqs)
                    End If
                End If
                If reportName = "prs_netowebservice" Then
                    fExists = True
                    Dim rqs As String = prs_NetoWebService(ps(1))
                    Response.ContentType = "text/plain"
                    Response.AddHeader("Access-Control-Allow-Origin", "*")
                    Response.Clear()
                    Response.Write(rqs)
                End If
                If reportName = "prs_smswebservice" Then
                    fExists = True
                    Dim rqs As String = prs_SMSWebService(ps(1))
                    Response.ContentType = "text/plain"
                    Response.AddHeader("Access-Control-Allow-Origin", "*")
                    Response.Clear()
                    Response.Write(rqs)
                End If
                If reportName = "prs_addmessagetologfile" Then
                    fExists = True
                    Dim rqs As String = prs_addMessageToLogFile(ps(1))
                    Response.ContentType = "text/plain"
                    Response.AddHeader("Access-Control-Allow-Origin", "*")
                    Response.Clear()
                    Response.Write(rqs)
                End If
                If reportName = "prs_addtoemaillogfile" Then
                    fExists = True
                    Dim rqs As String = prs_addToEmailLogFile(ps(1))
                    Response.ContentType = "text/plain"
                    Response.AddHeader("Access-Control-Allow-Origin", "*")
                    Response.Clear()
                    Response.Write(rqs)
                End If
                If reportName = "prs_generateabaexport" Then
                    fExists = True
                    ' The second argument is passed as an empty string on every call from this
                    ' page.
                    Dim rqs As String = prs_generateABAExport(ps, "")
                    Response.ContentType = "text/plain"
                    Response.AddHeader("Access-Control-Allow-Origin", "*")
                    Response.Clear()
                    Response.Write(rqs)
                End If
                If reportName = "prs_generatepassword" Then
                    fExists = True
                    ' CBool accepts "True"/"False" in any case, or numeric text with zero as
                    ' False. Other text throws InvalidCastException, which is returned as "!" plus
                    ' the message.
                    Dim rqs As String = prs_generatePassword(ps(1), CBool(ps(2)))
                    Response.ContentType = "text/plain"
                    Response.AddHeader("Access-Control-Allow-Origin", "*")
                    Response.Clear()
                    Response.Write(rqs)
                End If
                If reportName = "prs_convertdxtodsandexportxls" Then
                    fExists = True
                    Dim rqs As String = prs_convertDXtoDSAndExportXLS(ps)
                    If Mid(rqs, 1, 1) = "!" Then
                        Response.ContentType = "text/plain"
                        Response.AddHeader("Access-Control-Allow-Origin", "*")
                        Response.Clear()
                        Response.Write(rqs)
                    End If
                End If

                If reportName = "prs_getwebdata" Then
                    fExists = True

                    ' Main function logic
                    Dim i As Integer = 1
                    ' Rebuilds a query string for prs_getWebData: the value in slot 1 goes first
                    ' with no key, and each later value is paired with the key at the same index.
                    Dim parameters As New List(Of String)
                    Dim finalString As String = ""

                    ' Form keys are used when the request has any; otherwise query string keys are
                    ' used. This relies on ps having been filled in the same order as those keys.
                    Dim keys() As String = If(Request.Form.AllKeys.Length > 0, Request.Form.AllKeys, Request.QueryString.AllKeys)
                    ' Worked case: query "f=prs_getwebdata&x=abc&p=1&q=2" gives ps
                    ' {prs_getwebdata, abc, 1, 2} and keys {f, x, p, q}. The result is
                    ' "abc&p=1&q=2". Min stops at the shorter of ps and keys.
                    For i = 1 To Min(ps.Length, keys.Length) - 1
                        If i = 1 Then
                            parameters.Add(ps(i))
                        Else
                            Dim key As String = keys(i)
                            parameters.Add(key & "=" & ps(i))
                        End If
                    Next

                    Dim toSend As String = String.Join("&", parameters)
                    Dim rqs As String = prs_getWebData(toSend)
                    Response.ContentType = "text/plain"
                    Response.AddHeader("Access-Control-Allow-Origin", "*")
                    Response.Clear()
                    Response.Write(rqs)
                End If
                If reportName = "prs_xerowebservice" Then
                    fExists = True
                    Dim rqs As String = prs_XeroWebService(ps(1))
                    Response.ContentType = "text/plain"
                    Response.AddHeader("Access-Control-Allow-Origin", "*")
                    Response.Clear()
                    Response.Write(rqs)
                End If
                If reportName = "prs_woowebservice" Then
                    fExists = True
                    Dim rqs As String = prs_WooWebService(ps(1))
                    Response.ContentType = "text/plain"
                    Response.AddHeader("Access-Control-Allow-Origin", "*")
                    Response.Clear()
                    Response.Write(rqs)
                End If
                If reportName = "prs_shopifywebservice" Then
                    fExists = True
                    Dim rqs As String = prs_ShopifyWebService(ps(1))
                    Response.ContentType = "text/plain"
                    Response.AddHeader("Access-Control-Allow-Origin", "*")
                    Response.Clear()
                    Response.Write(rqs)
                End If
                ' An unmatched name still returns HTTP success, with this text as the body instead
                ' of a "!" error.
                If fExists = False Then
                    request1 = "Function not found"
                    Response.ContentType = "text/plain"
                    Response.AddHeader("Access-Control-Allow-Origin", "*")
                    Response.Clear()
                    Response.Write(request1)
                    Exit Sub
                End If

            Else
                ' Reached only when Request.Params is empty; the reply is an empty text body.
                request1 = ""
                Response.ContentType = "text/plain"
                Response.AddHeader("Access-Control-Allow-Origin", "*")
                Response.Clear()
                Response.Write(request1)
            End If
        Catch ex As Exception
            ' Uses the same "!" prefix handlers return, so callers can test the first character
            ' whether the failure came from a handler or from this method.
            request1 = "!" & ex.Message
            Response.ContentType = "text/plain"
            Response.AddHeader("Access-Control-Allow-Origin", "*")
            Response.Clear()
            Response.Write(request1)
        End Try
    End Sub

#Region "PeachReportService"

    ''' <summary>
    ''' Returns a record count as text, or the "!" text returned by GenerateXLData or the DataSet
    ''' name. The alphaX-decoded rqs is a "~"-separated list read by position up to index 16, so
    ''' fewer than 17 fields throws and is reported by Page_Load.
    ''' </summary>
    Private Function prs_GetReportCountDX(ByVal rqs As String) As String
        Dim rqs3 As String

        Dim getEncrypted As Boolean
        Dim sqlx As String, server As String, tblName As String, server2 As String, sql1 As String
        Dim rqs2 As String = "", getManip As Boolean, writeVariations As Boolean
        Dim passUp As String
        Dim rs As String, maxRec As Integer, lcOwnerLock As Boolean, qids As Boolean, db As String, reportWriter As String
        Dim subst As Boolean, typData As Boolean, trans As Boolean, action As String
        Dim periodOption As String
        Dim rs3 As String

        maxRec = 2
        server = ""
        tblName = ""
        server2 = ""
        subst = False
        trans = False
        reportWriter = ""
        qids = False
        typData = False
        getManip = False
        writeVariations = False
        lcOwnerLock = False
        passUp = ""
        action = ""
        periodOption = ""
        rqs3 = GenXLRpt.alphaX(rqs)
        Dim ia1() As String = rqs3.Split("~")
        ' The Object-to-Boolean conversion accepts "True"/"False" or numeric text; anything else
        ' throws.
        getEncrypted = ia1.GetValue(0)
        rqs = ia1.GetValue(1) : rqs2 = ia1.GetValue(2)
        ' "`" and "^" stand in for "<" and "&" in this field, so those characters can travel
        ' inside a request whose values are split on "&".
        rqs2 = rqs2.Replace("`", "<").Replace("^", "&")
        ' maxRec is converted from text to Integer, so non-numeric text throws here.
        server = ia1.GetValue(3) : maxRec = ia1.GetValue(4) : tblName = ia1.GetValue(5) : db = ia1.GetValue(6)
        subst = xTrue(ia1.GetValue(7))
        ' Always False here, whatever field 8 holds.
        trans = False
        reportWriter = ia1.GetValue(9)
        qids = xTrue(ia1.GetValue(10))
        typData = xTrue(ia1.GetValue(11))
        getManip = xTrue(ia1.GetValue(12))
        writeVariations = xTrue(ia1.GetValue(13))
        lcOwnerLock = xTrue(ia1.GetValue(14))
        lcOwnerLock = xTrue(ia1.GetValue(14))
        passUp = ia1.GetValue(6)
        action = ia1.GetValue(16)

        server = ia1(3)

        ' With two or more "@", only the second and third "@"-separated parts are kept, so
        ' "x@a@b@c" becomes "@a@b". A single "@", as in "x@a", makes index 2 throw.
        If action > "" AndAlso InStr(action, "@") > 0 Then
            action = "@" & action.Split("@")(1) & "@" & action.Split("@")(2)
        End If

        rs = ""
        ' The xResult text is used below as SQL for GetPBSData and is searched for marker phrases.
        ' An empty or "!" result is passed straight back without querying.
        rs = GenXLRpt.GenerateXLData(getEncrypted, rqs, rqs2, server, maxRec, tblName, db, subst, trans, reportWriter, qids, typData, getManip, writeVariations, lcOwnerLock, periodOption, action, passUp).xResult
        If Microsoft.VisualBasic.Left(rs, 1) = "!" Or rs = "" Then
            Return rs
        End If
        Dim cnt As Integer = 0
        Dim iName As String = ""

        Dim aso As String = "pbs.mdb"

        ' Non-SQL Server locations are turned into a folder path with a trailing backslash. "."
        ' becomes the base directory. "./sub/dir" becomes the base directory plus "sub\dir\".
        ' "data.store" becomes "data\store\". "abc" becomes "\abc\". Empty becomes "c:\pbsvb\".
        If InStr(LCase(server), "sqlserver") = 0 Then
            If server = "." Then
                server = System.AppDomain.CurrentDomain.BaseDirectory
            End If
            If Left(server, 2) = "./" Then
                server = System.AppDomain.CurrentDomain.BaseDirectory & Mid(server, 3, Len(server) - 2)
                server = server.Replace("/", "\")
            End If
            If server > "" And InStr(server, "\") = 0 Then
                If InStr(server, ".") = 0 Then
                    server = "\" & server
                End If
                server = server.Replace(".", "\")
            End If
            If server = "" Then
                server = "c:\pbsvb"
            End If
            If Microsoft.VisualBasic.Right(server, 1) <> "\" Then server += "\"
        End If

        Dim qval As String
        qval = 0
        Dim ds As New DataSet
        ' GetPBSData signals failure through a DataSetName starting with "!", which both checks
        ' below test instead of an exception.
        ds = NetObj.GetPBSData(rs, "", server, "", 0, False, "", "", False, "")

        ' Runs only when the query succeeded, rqs starts with "T|", and the SQL holds the due-date
        ' marker. The marker test is case-insensitive under Option Compare Text.
        If Mid(ds.DataSetName, 1, 1) <> "!" AndAlso InStr(rqs, "T|") = 1 Then
            server2 = ""
            sql1 = "pbstrans.duedate >= datevalue(#"
            If InStr(rs, sql1) > 0 Then
                Dim ds2 As New DataTable
                sqlx = "Select PbsDate from Info"
                If server2 = "" Then
                    ds2 = NetObj.GetPBSData(sqlx, "Info", server, "", 0, False, "", "", False, "").Tables(0)
                Else
                    passUp = "f=getpbsdatadx&sql=" & sqlx & "&lcn=" & server & "&db=pbs.mdb&maxrec=0&typData=true&serverIP=&pagefield=&ownerlock=false"
                    ds2 = NetObj.GetServerData(server2, passUp).Tables(0)
                End If
                ' The marker is swapped for Chr(160) so one Split isolates what follows it. The
                ' date is the text before the next "#". "…datevalue(#01/07/2019#)…" yields
                ' "01/07/2019".
                Dim sql As String = rs.Replace(sql1, Chr(160)).Split(Chr(160))(1)
                Dim tdate As String = sql.Split("#")(0)
                Dim curYear As Date = CDate(tdate)
                Dim pbsYear As Date = CDate(ds2.Rows(0)("Pbsdate"))

                ' DateDiff in months counts month boundaries crossed. A due date in July 2019
                ' against a PbsDate in August 2021 gives 25, so the result is rebuilt through
                ' getPriorDBSQL. A gap of 23 months keeps the first result.
                If DateDiff(DateInterval.Month, curYear, pbsYear) >= 24 Then
                    ds = GenXLRpt.getPriorDBSQL(True, ds, rs, pbsYear, curYear, "Data", server, server2)
                End If
            End If
        End If

        If Mid(ds.DataSetName, 1, 1) = "!" Then
            iName = ds.DataSetName
        Else
            ' The InStr test is case-insensitive here, so "COUNT(*)" also counts. Without a count
            ' the answer is the number of returned rows; with one it is the first cell of the
            ' first row.
            If InStr(rs, "count(*)") = 0 Then
                iName = ds.Tables(0).Rows.Count
            Else
                iName = ds.Tables(0).Rows(0)(0)
            End If

        End If
        If IsNumeric(iName) Then
            ' Str puts a leading space before non-negative numbers, so 42 becomes " 42" and Trim
            ' returns "42". Non-numeric text, such as a "!" error name, is only trimmed.
            rs3 = Trim(Str(iName))

        Else
            rs3 = Trim(iName)
        End If

        Return rs3
    End Function
    Private Function prs_GetRDLReportCountDX(ByVal rqs As String) As String
        ' rqs (alphaX): report~where~data folder~format~group 1~group 2~summary 1~summary 2~extra options, as the RDL viewer page is asked
        Dim ia1() As String = GenXLRpt.alphaX(rqs).Split("~")
        Dim ds As DataSet
        ' qryDataset builds the query for these settings and returns it in DataSetName. That text
        ' is then run through GetPBSData against the data folder in field 2, and the resulting
        ' rows are counted.
        ds = GenRpt.qryDataset(True, ia1.GetValue(0), ia1.GetValue(1).Replace("`", "<").Replace("^", "&"), ia1.GetValue(2), Val(ia1.GetValue(3)), ia1.GetValue(4), ia1.GetValue(5), xTrue(ia1.GetValue(6)), xTrue(ia1.GetValue(7)), ia1.GetValue(8), "")
        If Mid(ds.DataSetName, 1, 1) <> "!" Then ds = NetObj.GetPBSData(ds.DataSetName, "", ia1.GetValue(2), "", 0, False, "", "", False, "")
        ' Either step can fail with a "!" DataSetName, and that text is returned unchanged in
        ' place of a count.
        If Mid(ds.DataSetName, 1, 1) = "!" Then Return ds.DataSetName
        Return Trim(Str(ds.Tables(0).Rows.Count))
    End Function

    ''' <summary>
    ''' Expects "name;...,base64". The file name is everything before the first ";" and the bytes
    ''' come from the text between the first and second ",". Example:
    ''' "sheet.xlsx;base64,&lt;data&gt;" writes sheet.xlsx into the Upload folder.
    ''' </summary>
    Function prs_uploadFile(ByVal rqs As String) As String
        Dim dirToSave As String = AppDomain.CurrentDomain.BaseDirectory
        Dim sfile As String = rqs.Split(";")(0)
        Dim dataBinary() As Byte = Nothing
        ' Decoding happens before the Try, so invalid base64 throws FormatException to Page_Load.
        ' That still returns "!" plus the message, but from the outer handler.
        dataBinary = System.Convert.FromBase64String(rqs.Split(",")(1))
        Try
            Dim file_path = uploadFilePath(dirToSave, sfile)
            Dim blockedExt() As String = {".aspx", ".asp", ".ashx", ".asmx", ".ascx", ".asax", ".axd", ".master", ".cshtml", ".vbhtml", ".svc", ".xamlx", ".rem", ".soap", ".config", ".asa", ".cer", ".cdx", ".shtml", ".shtm", ".stm", ".php"}
            ' The extension is compared after trailing spaces and dots are removed and case is
            ' folded, so ".ASPX" matches ".aspx". A listed extension throws and the call returns
            ' "!" plus the message.
            If Array.IndexOf(blockedExt, Path.GetExtension(file_path).TrimEnd(" "c, "."c).ToLowerInvariant()) >= 0 Then
                Throw New UnauthorizedAccessException("Invalid file type: " & sfile)
            End If

            ' WriteAllBytes replaces any existing file of the same name. A missing Upload folder
            ' throws and comes back as "!" plus the message.
            File.WriteAllBytes(file_path, dataBinary)
            ' Assigning to the function name sets the return value, so a completed write returns
            ' "Success".
            prs_uploadFile = ("Success")
        Catch ex As Exception
            Return "!" & ex.Message
        End Try

    End Function
    ''' <summary>
    ''' Writes the upload first, then rebuilds the same path from the same name and passes it to
    ''' convertXLSToDx. Nothing is converted unless the write succeeded.
    ''' </summary>
    Function prs_saveAndConvertXLSFileToDX(ByVal rqs As String) As String

        Dim request1 As String = prs_uploadFile(rqs)
        Dim tmp As String
        Dim dirToSave As String
        Try
            ' The upload's "!" text becomes the exception message and is prefixed again in the
            ' Catch, so the result starts "!!". Callers test only the first character, so this
            ' still reads as a failure.
            If Mid(request1, 1, 1) = "!" Then
                Throw New Exception(request1)
            End If

            dirToSave = AppDomain.CurrentDomain.BaseDirectory
            Dim sfile As String = rqs.Split(";")(0)

            Dim file_path = uploadFilePath(dirToSave, sfile)
            tmp = GenXLRpt.convertXLSToDx(file_path)
            Return tmp
        Catch ex As Exception
            Return ("!" & ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Resolves the name against the Upload folder and rejects any result outside it. GetFullPath
    ''' collapses "..", so "..\web.config" resolves outside the folder and throws. The length check
    ''' also rejects an empty name, which resolves to the folder itself.
    ''' </summary>
    Private Function uploadFilePath(ByVal dirToSave As String, ByVal sfile As String) As String
        Dim uploadDir As String = Path.GetFullPath(dirToSave + "/Upload/")
        Dim file_path As String = Path.GetFullPath(dirToSave + "/Upload/" + sfile)
        If Not file_path.StartsWith(uploadDir, StringComparison.OrdinalIgnoreCase) OrElse file_path.Length <= uploadDir.Length Then
            Throw New UnauthorizedAccessException("Invalid file name: " & sfile)
        End If
        Return file_path
    End Function

#End Region
End Class
