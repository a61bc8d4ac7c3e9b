' Builds and emails transaction documents and customer statements, and writes transaction PDFs to
' disk. prs_processEmailDX reads its request fields and loads the mail profile from the userlist
' table through NetObj.GetPBSData. It then picks a report definition, finds the transaction's
' customer code in pbstrans, renders the attachment with GenerateTransaction and passes everything
' to emailReportBytes. prs_emailStatement takes the whole mail profile from its request, renders a
' PDF and optionally a spreadsheet with genStmt, and then either streams the PDF back as a preview
' or emails it. Failures travel as strings starting with "!", and Option Compare Text makes the
' "=" and InStr comparisons here case-insensitive.
Option Compare Text

#Region "Imports"
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.ComponentModel
Imports System.Web
Imports System.IO
Imports System.Xml.Serialization
Imports System.Security.Cryptography
Imports System.Text
Imports System.Drawing.Image

Imports Microsoft.Reporting.WebForms
Imports System.Drawing.Imaging
Imports System.Drawing
Imports GemBox.Spreadsheet


#End Region

Partial Public Class PeachReportService
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Request layout: index 0 is not read; 1 is the transaction code, 2 the report name, 3 the
    ''' data source handed to GetPBSData, 4 the sub-directory, 5 the title, 6 the body and 7 the
    ''' subject. The result is whatever emailReportBytes returns, or a "!" message with an
    ''' errorcode.
    ''' </summary>
    Public Function prs_processEmailDX(ByVal rqs As String()) As String

        ' Debug logging is on only when _createLogForDebug.txt exists in the application base
        ' directory, so it can be switched on without a redeploy.
        Dim UseServerEvents As Boolean = False
        Dim EmailEventLog As String = System.AppDomain.CurrentDomain.BaseDirectory & "\_createLogForDebug.txt"
        If File.Exists(EmailEventLog) = True Then
            UseServerEvents = True
            addToLogFile("POL: Send Email - Step 1: Log Detected")
        End If

        If UseServerEvents = True Then
            addToLogFile("POL: Send Email - Step 2: " & String.Join("~", rqs))
        End If

        Dim rq() As String = rqs
        Dim rqIndx As Integer = 1
        Dim rpType As String = ""
        Dim TransactionSubDir As String = ""
        Dim TransactionTitle As String = ""
        Dim BccAddress As String = ""
        Dim FromAddress As String = ""
        Dim FromDisplayName As String = ""
        Dim OutGoingServer As String = ""
        Dim UserID As String = ""
        Dim Password As String = ""
        Dim AlternateReply As String = ""
        Dim emailBody As String = ""
        Dim AllowOpen As Boolean = False
        Dim GenExpander As Boolean = False
        Dim EmailSubject As String = ""
        Dim AsAttachment As Boolean = False
        Dim Port As Integer = 0
        Dim UseTLSAuth As Boolean = False
        Dim AdHocAttachments As String = ""
        Dim ToEmailAddress As String = ""
        Dim ReturnMsg As String = ""
        Dim useTLS As String = ""
        Dim Signature As String = ""
        Dim AllowPeach As Boolean = False
        Dim attachmentName As String = ""

        Dim NameDS, CustomerCode As Object

        Try

            If UseServerEvents = True Then
                addToLogFile("POL: Send Email - Step 3: " & String.Join("~", rq))
            End If

            ' A request with fewer than eight entries makes GetValue throw, and the Catch below
            ' turns that into "!...errorcode(721)".
            CustomerCode = rq.GetValue(1)
            rpType = rq.GetValue(2)
            NameDS = rq.GetValue(3)
            TransactionSubDir = rq.GetValue(4)
            TransactionTitle = rq.GetValue(5)
            ' Both "{crlf}" tokens and the two-character sequence backslash-n become CRLF line
            ' breaks.
            emailBody = rq.GetValue(6).Replace("{crlf}", vbCrLf).Replace("\n", vbCrLf)
            EmailSubject = rq.GetValue(7)

        Catch ex As Exception
            If UseServerEvents = True Then
                addToLogFile("Send Email - Catch Error: !" & ex.Message)
            End If
            Return "!" & ex.Message & " errorcode(721)"
        End Try

        'Get info from userlist
        Dim sql As String = "select field, value from userlist where username= 'V12Global' and field like 'option_genemail*'"
        ' The query fetches every option_genemail setting stored under the V12Global user; these
        ' rows are the whole mail profile for this method.
        Dim ds As New System.Data.DataSet
        ds = NetObj.GetPBSData(sql, "UserList", NameDS, "", 0, False, "", "", False, "")

        ' GetPBSData reports failure through a DataSetName starting with "!". Here it is thrown
        ' rather than returned, because this code runs outside the Try.
        If Mid(ds.DataSetName, 1, 1) = "!" Then
            Throw New Exception(ds.DataSetName & " errorcode(721.1)")
        End If

        Dim ires As Integer

        ' Each row sets at most one profile value, and a field that appears twice keeps the later
        ' row's value. Field names match case-insensitively under Option Compare Text.
        For ires = 0 To ds.Tables(0).Rows.Count - 1
            Dim dr As DataRow = ds.Tables(0).Rows(ires)

            If xTrim(dr("Field")) = "option_genemail-displayname" Then
                FromDisplayName = xTrim(dr("Value"))
            End If

            If xTrim(dr("Field")) = "option_genemail-replyemail" Then
                FromAddress = xTrim(dr("Value"))
            End If

            If xTrim(dr("Field")) = "option_genemail-bccemail" Then
                BccAddress = xTrim(dr("Value"))
            End If

            If xTrim(dr("Field")) = "option_genemail-outgoingserver" Then
                OutGoingServer = xTrim(dr("Value"))
            End If

            If xTrim(dr("Field")) = "option_genemail-userid" Then
                UserID = xTrim(dr("Value"))
            End If

            If xTrim(dr("Field")) = "option_genemail-password" Then
                Password = xTrim(dr("Value"))
            End If

            If xTrim(dr("Field")) = "option_genemail-tlsmode" Then
                useTLS = xTrim(dr("Value"))
            End If

            If xTrim(dr("Field")) = "option_genemail-port" Then
                ' The stored port text is converted implicitly to Integer, so the value must be
                ' numeric.
                Port = xTrim(dr("Value"))
            End If

            If xTrim(dr("Field")) = "option_genemail-signature" Then
                Signature = xTrim(dr("Value"))
            End If

            If xTrim(dr("Field")) = "option_genemail-readreceipt" Then
                AlternateReply = xTrue(dr("Value"))
            End If

            If xTrim(dr("Field")) = "option_genemail-tlsauth" Then
                UseTLSAuth = xTrue(dr("Value"))
            End If
            If xTrim(dr("Field")) = "option_genemail-allowpeachonline" Then
                AllowPeach = xTrue(dr("Value"))
            End If

        Next

        ' A password stored with the "{VxH}:" marker has the marker removed and the rest passed
        ' through GenRpt.alphaX; any other password is used as stored.
        Dim PBSKEY As String = "{VxH}:"
        If InStr(Password, PBSKEY) > 0 Then
            Password = Password.Replace(PBSKEY, "")
            Password = GenRpt.alphaX(Password)
        End If

        ' Display name, reply address and outgoing server are all required; if any one is empty
        ' the method returns errorcode 722.
        If FromDisplayName = "" Or FromAddress = "" Or OutGoingServer = "" Then
            Return "!Email Profile not Setup... errorcode(722)"
        End If

        ' The allowpeachonline setting must be present and true; a missing row leaves AllowPeach
        ' False and returns errorcode 723.
        If AllowPeach = False Then
            Return "!Email Profile not Setup... errorcode(723)"
        End If

        ' For HQ_HOST the sub-directory becomes the reply address and the signature is dropped.
        If UCase(TransactionSubDir) = "HQ_HOST" Then
            TransactionSubDir = FromAddress
            Signature = ""
        End If
        If Signature > "" Then
            emailBody &= vbCrLf & vbCrLf & Signature
        End If

        Dim attachmentPtn As String
        ' With no report name, the transaction code picks one, and a later test overwrites an
        ' earlier match. "QT0042" gives CustomerOrders.rdl, and a code containing both "CO" and
        ' "IE" gives POLInvoice.rdl. An explicit name gets ".rdl" appended when missing, so
        ' "POLInvoice" becomes "POLInvoice.rdl".
        If rpType = "" Then
            If CustomerCode > "" Then
                If InStr(UCase(CustomerCode), "CO") > 0 Then rpType = "CustomerOrders.rdl"
                If InStr(UCase(CustomerCode), "QT") > 0 Then rpType = "CustomerOrders.rdl"
                If InStr(UCase(CustomerCode), "IE") > 0 Then rpType = "POLInvoice.rdl"
            End If

        Else
            If InStr(LCase(rpType), ".rdl") = 0 Then
                rpType &= ".rdl"
            End If
        End If

        attachmentPtn = ""

        'Just for the generation of PDF
        If CustomerCode > "" Then

            Dim subdir As String = System.AppDomain.CurrentDomain.BaseDirectory & "PeachReports/"
            ' Only the two built-in definitions are resolved under PeachReports and must exist
            ' there. Any other report name is passed on unchanged.
            If InStr(LCase(rpType), "customerorders") > 0 Or InStr(LCase(rpType), "polinvoice") > 0 Then
                attachmentPtn = subdir & rpType
                If Not File.Exists(attachmentPtn) Then
                    Throw New Exception("Failed to generate PDF  errorcode(723.1)")
                End If
            Else
                attachmentPtn = rpType
            End If

            ' The default subject follows the same precedence as the report choice, because later
            ' matches overwrite earlier ones.
            If EmailSubject = "" Then
                If InStr(UCase(CustomerCode), "CO") > 0 Then EmailSubject = "Order: " & CustomerCode & " attached..."
                If InStr(UCase(CustomerCode), "QT") > 0 Then EmailSubject = "Quote: " & CustomerCode & " attached..."
                If InStr(UCase(CustomerCode), "IE") > 0 Then EmailSubject = "Invoice: " & CustomerCode & " attached..."
            End If

            ' The attachment name is the transaction code plus ".PDF", for example "IE1001.PDF".
            attachmentName = CustomerCode & ".PDF"

        Else
            ' Without a transaction code, no attachment is built and the mail goes out with only
            ' the body.
            If EmailSubject = "" Then EmailSubject = "Peach Online Message"
        End If

        Dim ZoneCode As String = ""
        Dim GenEmailAttachment As Byte() = Nothing
        Dim PdfFile As String

        Dim servicedb As String


        Dim ListOfAttachments As New List(Of Byte())


        If CustomerCode > "" Then
            ' Customer-order codes are looked up in pbo.mdb and all others in the default
            ' database. Single quotes are doubled, so O'X is sent as 'O''X'.
            ds.Reset()
            servicedb = ""
            If InStr(UCase(CustomerCode), "CO") > 0 Then servicedb = "pbo.mdb"
            ds = NetObj.GetPBSData("select custcode from pbstrans where id = '" & CStr(CustomerCode).Replace("'", "''") & "'", "Pbstrans", NameDS, servicedb, 0, False, "", "", False, "")
            If Mid(ds.DataSetName, 1, 1) = "!" Then
                Throw New Exception(ds.DataSetName & " errorcode(724.0)")
            End If

            If ds.Tables(0).Rows.Count > 0 Then
                ZoneCode = xTrim(ds.Tables(0).Rows(0).Item("CustCode"))
            End If
            ' An unknown transaction, or one with an empty custcode, stops here with errorcode 724
            ' before anything is rendered.
            If ZoneCode = "" Then
                Return "!Customer Code not found... errorcode(724)"
            End If

            ' rqIndx is still 1 here, and AsAttachment stays False for this call.
            GenEmailAttachment = GenerateTransaction(attachmentPtn, CustomerCode, ZoneCode, rqIndx, NameDS, AsAttachment, AdHocAttachments)

        End If

        If Not IsNothing(GenEmailAttachment) Then
            ' The bytes are decoded only to test for an error message starting with "!", since a
            ' real PDF begins with "%PDF".
            PdfFile = System.Text.Encoding.UTF8.GetString(GenEmailAttachment)
            If Mid(PdfFile, 1, 1) = "!" Then
                Return PdfFile & " errorcode(725)"
            End If
            ListOfAttachments.Add(GenEmailAttachment)
        End If

        If UseServerEvents = True Then
            addToLogFile("POL: Send Email - Stream ready for sending")
        End If

        ' ListOfAttachments is empty when no transaction code was given. PdfFile is reused here to
        ' hold the send result.
        PdfFile = emailReportBytes(ListOfAttachments, TransactionSubDir, TransactionTitle, BccAddress, FromAddress, FromDisplayName, OutGoingServer, UserID, Password, AlternateReply, emailBody, attachmentName, EmailSubject, rqIndx, Port, UseTLSAuth, useTLS, False, ReturnMsg, AdHocAttachments)

        If UseServerEvents = True Then
            addToLogFile("POL: Send Email - " & PdfFile)
        End If

        Return PdfFile


    End Function

    ''' <summary>
    ''' The request is "~"-separated: skip token, service database, title, transaction code, data
    ''' source, type and output folder. The method writes &lt;title&gt;.pdf into the folder and
    ''' returns its path, or returns "!" plus the exception message.
    ''' </summary>
    Public Function createTransactionPDFFile(ByVal rqs As String) As String
        Try
            Dim GenEmailAttachment As Byte() = Nothing
            Dim PdfFile As String

            Dim servicedb As String = ""
            Dim TransactionTitle As String = ""
            Dim CustomerCode As String = ""
            Dim NameDS As String = ""
            Dim TransactionType As String = ""
            Dim AdHocAttachments As String = ""
            Dim SkipToken As String = ""

            Dim TransactionCount As Integer = 1

            Dim rqa() As String = rqs.Split("~")
            SkipToken = rqa.GetValue(0)
            servicedb = rqa.GetValue(1)
            TransactionTitle = rqa.GetValue(2)
            CustomerCode = rqa.GetValue(3)
            NameDS = rqa.GetValue(4)
            TransactionType = rqa.GetValue(5)
            AdHocAttachments = rqa.GetValue(6)
            ' The token "server" ignores the supplied folder and writes into Export under the
            ' application base directory.
            If SkipToken = "server" Then
                AdHocAttachments = System.AppDomain.CurrentDomain.BaseDirectory & "Export"
            End If

            GenEmailAttachment = GenerateTransaction(servicedb, TransactionTitle, CustomerCode, TransactionCount, NameDS, False, TransactionType)

            ' The folder is created only when the value contains a path separator. A bare name is
            ' resolved against the current directory when the file is written.
            If InStr(AdHocAttachments, "\") > 0 OrElse InStr(AdHocAttachments, "/") > 0 Then
                If Not Directory.Exists(AdHocAttachments) Then
                    Directory.CreateDirectory(AdHocAttachments)
                End If
            End If

            If Not IsNothing(GenEmailAttachment) Then
                PdfFile = System.Text.Encoding.UTF8.GetString(GenEmailAttachment)
                If Mid(PdfFile, 1, 1) = "!" Then
                    Return PdfFile
                End If
            End If

            ' A title such as "..\x" resolves outside the folder and is rejected. The trailing
            ' separator on the folder keeps "Export2\x.pdf" from passing as inside "Export".
            Dim PdfFilePath As String = Path.Combine(AdHocAttachments, TransactionTitle & ".pdf")
            Dim PdfFolder As String = Path.GetFullPath(AdHocAttachments).TrimEnd(Path.DirectorySeparatorChar) & Path.DirectorySeparatorChar
            If Not Path.GetFullPath(PdfFilePath).StartsWith(PdfFolder, StringComparison.OrdinalIgnoreCase) Then
                Throw New Exception("Invalid transaction title")
            End If
            ' If GenerateTransaction returned Nothing, WriteAllBytes throws and the caller
            ' receives "!" plus that message.
            File.WriteAllBytes(PdfFilePath, GenEmailAttachment)
            Return PdfFilePath

        Catch ex As Exception
            Return "!" & ex.Message
        End Try


    End Function

    ''' <summary>
    ''' The request is "~"-separated. If its first 300 characters are numeric, the whole string
    ''' first goes through GenRpt.alphaX. Index 8 is not read, and the report title also serves as
    ''' the sub-directory.
    ''' </summary>
    Public Function prs_emailStatement(ByVal rqs As String) As String

        Dim dbname As String = ""

        Dim GenEmailAttachment As Byte() = Nothing
        Dim CustomerCode As String = ""
        Dim ReportTitle As String = ""
        Dim NameDS As String = ""
        Dim AllowOpen As Boolean = False
        Dim GenExpander As Boolean = False
        Dim GenMessage As Boolean = False
        Dim AsAttachment As Boolean = False
        Dim ReportSubDir As String = ""
        Dim AdHocAttachments As String = ""
        Dim BccEmail As String = ""
        Dim ReplyEmail As String = ""
        Dim FromDispName As String = ""
        Dim OutServer As String = ""
        Dim UserID As String = ""
        Dim Password As String = ""
        Dim ToReplyEmail As String = ""
        Dim EmailBody As String = ""
        Dim Attachment As String = ""
        Dim EmailSubject As String = ""
        Dim Port As Integer = 0
        Dim UseTlsAuth As Boolean = False
        Dim rdlName As String = ""
        Dim ViewOnly As Boolean = False
        Dim Signature As String = ""
        Dim UseTlSMode As String = ""
        Dim GenXLS As Boolean = False

        Dim rq() As String
        If IsNumeric(Mid(rqs, 1, 300)) Then
            rq = GenRpt.alphaX(rqs).Split("~")
        Else
            rq = rqs.Split("~")
        End If

        dbname = rq.GetValue(0)
        CustomerCode = rq.GetValue(1)
        ReportTitle = rq.GetValue(2)
        NameDS = rq.GetValue(3)
        ' The Boolean fields convert implicitly from text such as "True" or "False". Text that
        ' does not convert throws, and this method has no Try.
        AllowOpen = rq.GetValue(4)
        GenExpander = rq.GetValue(5)
        GenMessage = rq.GetValue(6)
        AsAttachment = rq.GetValue(7)
        ReportSubDir = ReportTitle
        AdHocAttachments = ""
        BccEmail = rq.GetValue(9)
        ReplyEmail = rq.GetValue(10)
        FromDispName = rq.GetValue(11)
        OutServer = rq.GetValue(12)
        UserID = rq.GetValue(13)
        Password = rq.GetValue(14)
        ToReplyEmail = rq.GetValue(15)
        EmailBody = rq.GetValue(16).Replace("{crlf}", vbCrLf)
        Attachment = rq.GetValue(17)
        EmailSubject = rq.GetValue(18)
        ' Val returns 0 for a missing or non-numeric port.
        Port = Val(rq.GetValue(19))
        UseTlsAuth = rq.GetValue(20)
        UseTlSMode = rq.GetValue(21)
        Signature = rq.GetValue(22)
        GenXLS = rq.GetValue(23)
        rdlName = rq.GetValue(24)
        ViewOnly = rq.GetValue(25)

        ' The final argument selects the output: False renders the PDF and True the spreadsheet.
        ' The second render runs only when the PDF exists and GenXLS is set.
        GenEmailAttachment = genStmt(dbname, CustomerCode, NameDS, AllowOpen, GenExpander, GenMessage, AsAttachment, rdlName, False)

        Dim XLSAttachment As Byte() = Nothing
        If Not IsNothing(GenEmailAttachment) And GenXLS = True Then
            XLSAttachment = genStmt(dbname, CustomerCode, NameDS, AllowOpen, GenExpander, GenMessage, AsAttachment, rdlName, True)
            If Not IsNothing(XLSAttachment) Then
                ' The name list grows to match the attachments, so "Statement.pdf" becomes
                ' "Statement.pdf,Statement.xls".
                Attachment &= "," & Attachment.Replace("pdf", "xls") 'Must be able to handle multiple attachments
            End If
        End If

        ' Preview mode writes the PDF inline into the HTTP response and returns "Preview" without
        ' sending mail. Errors while writing are ignored.
        If ViewOnly = True AndAlso Not IsNothing(GenEmailAttachment) Then
            Try
                ' clear output
                Response.ClearContent()
                Response.ClearHeaders()

                ' set content type
                Response.ContentType = "application/pdf"
                Response.AddHeader("Content-Disposition", "inline; filename=" + "Statement.pdf")
                Response.AddHeader("Content-Length", GenEmailAttachment.Length)
                Response.BinaryWrite(GenEmailAttachment)
            Catch ex As Exception

            End Try
            Return "Preview"
        End If

        If IsNothing(GenEmailAttachment) Then
            ' The method uses the message left in ErrorMsgFromGenStmt and falls back to a generic
            ' one when it is empty.
            If ErrorMsgFromGenStmt = "" Then
                Return "!Error in GenStmt"
            Else
                Return ErrorMsgFromGenStmt
            End If
        End If

        Dim TotalAttachments As String = "1"
        Dim ListOfAttachments As New List(Of Byte())

        ' The PDF is added first and the spreadsheet second, in the same order as the names in
        ' Attachment.
        ListOfAttachments.Add(GenEmailAttachment)
        If Not IsNothing(XLSAttachment) Then
            ListOfAttachments.Add(XLSAttachment)
        End If

        Dim PdfFile As String = emailReportBytes(ListOfAttachments, ReportSubDir, AdHocAttachments, BccEmail, ReplyEmail, FromDispName, OutServer, UserID, Password, ToReplyEmail, EmailBody, Attachment, EmailSubject, TotalAttachments, Port, UseTlsAuth, UseTlSMode, True, Signature, rdlName) 'Supports Multi attachments send in Byte Array

        Return PdfFile

    End Function


End Class
