' Sends an HTML email over SMTP carrying report attachments and returns "Success" or an error
' string starting with "!". Each byte array in byteList becomes an attachment. The CSV bytes and
' file name held in the shared CSVAttachmentBytes and CSVAttachmentFileName fields, which
' createCSVBytes fills, are added when present, and an optional file from the Upload folder is
' attached too. A summary of the parameters, without the password, is logged only after the send
' succeeds.
Option Compare Text

Imports System.Data.OleDb
Imports System.Web.Services
Imports System.Web.Script.Services
Imports System.Web.Services.Protocols
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.IO
Imports System.Xml.XPath
Imports System.Xml.Serialization
Imports System.Net
Imports System.Security.Cryptography
Imports System.Web.Script.Serialization
Imports System.Net.Mail
Imports Microsoft.Reporting.WebForms

Imports System.Math
Imports System.Collections.Generic
Imports System.Net.Http.Headers
Imports System.Net.Http

Partial Public Class PeachReportService
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Returns before building any message when eEmailTo has no "@".
    ''' </summary>
    Public Function emailReportBytes(ByVal byteList As List(Of Byte()), ByVal eEmailTo As String, ByVal eEmailCC As String, ByVal eEmailBcc As String, ByVal eReplyEmail As String, ByVal eDisplayName As String, ByVal eOutgoingMail As String, ByVal eUsername As String, ByVal ePassword As String, ByVal eReadReceipt As String, ByVal eBody As String, ByVal RptName As String, ByVal eSubject As String, ByVal RptFormat As String, ByVal portNo As Integer, ByVal tlsAuth As Boolean, ByVal tlsMode As String, ByVal stmtYN As Boolean, ByVal extraAttachment As String, ByVal serverIP As String) As String
        Dim retMsg As String
        ' The summary holds every parameter except ePassword, and the numeric and boolean values
        ' are converted to text when added.
        Dim emailStr As New List(Of String)
        emailStr.Add(eEmailTo)
        emailStr.Add(eEmailCC)
        emailStr.Add(eEmailBcc)
        emailStr.Add(eReplyEmail)
        emailStr.Add(eDisplayName)
        emailStr.Add(eOutgoingMail)
        emailStr.Add(eUsername)
        emailStr.Add(eReadReceipt)
        emailStr.Add(eBody)
        emailStr.Add(RptName)
        emailStr.Add(eSubject)
        emailStr.Add(RptFormat)
        emailStr.Add(portNo)
        emailStr.Add(tlsAuth)
        emailStr.Add(tlsMode)
        emailStr.Add(stmtYN)
        emailStr.Add(extraAttachment)
        emailStr.Add(byteList.Count)
        If InStr(eEmailTo, "@", CompareMethod.Text) > 0 Then
            Try
                Using MyMessage As New MailMessage()
                eEmailTo = eEmailTo.Replace(",", ";")
                If InStr(eEmailTo, ";", CompareMethod.Text) > 0 Then
                    If eEmailTo.Split(";").Count > 1 Then
                        For ia As Integer = 0 To eEmailTo.Split(";").Count - 1
                            If InStr(eEmailTo.Split(";")(ia), "@", CompareMethod.Text) > 0 Then
                                MyMessage.To.Add(eEmailTo.Split(";")(ia))
                            End If
                        Next
                    End If
                End If
                ' A single address with no separator skips the loop and is added whole with any
                ' semicolons removed.
                If MyMessage.To.Count = 0 Then MyMessage.To.Add(eEmailTo.Replace(";", ""))
                ' CC and BCC use the same splitting but are skipped entirely when they contain no
                ' "@".
                If InStr(eEmailCC, "@", CompareMethod.Text) > 0 Then
                    eEmailCC = eEmailCC.Replace(",", ";")
                    If InStr(eEmailCC, ";", CompareMethod.Text) > 0 Then
                        If eEmailCC.Split(";").Count > 1 Then
                            For ia As Integer = 0 To eEmailCC.Split(";").Count - 1
                                If InStr(eEmailCC.Split(";")(ia), "@", CompareMethod.Text) > 0 Then
                                    MyMessage.CC.Add(eEmailCC.Split(";")(ia))
                                End If
                            Next
                        End If
                    End If
                    If MyMessage.CC.Count = 0 Then MyMessage.CC.Add(eEmailCC.Replace(";", ""))
                End If
                If InStr(eEmailBcc, "@", CompareMethod.Text) > 0 Then
                    eEmailBcc = eEmailBcc.Replace(",", ";")
                    If InStr(eEmailBcc, ";", CompareMethod.Text) > 0 Then
                        If eEmailBcc.Split(";").Count > 1 Then
                            For ia As Integer = 0 To eEmailBcc.Split(";").Count - 1
                                If InStr(eEmailBcc.Split(";")(ia), "@", CompareMethod.Text) > 0 Then
                                    MyMessage.Bcc.Add(eEmailBcc.Split(";")(ia))
                                End If
                            Next
                        End If
                    End If
                    If MyMessage.Bcc.Count = 0 Then MyMessage.Bcc.Add(eEmailBcc.Replace(";", ""))
                End If
                ' The reply address is also the From address.
                MyMessage.From = New MailAddress(eReplyEmail, eDisplayName)
                MyMessage.IsBodyHtml = True
                ' "{crlf}" placeholders become CRLF first so that, with real line breaks, they are
                ' all turned into <br> on the next step.
                eBody = eBody.Replace("{crlf}", vbCrLf)
                Dim isPDF As Boolean = (Val(RptFormat) = 1) Or (LCase(RptFormat) = "pdf")
                eBody = eBody.Replace(vbCrLf, "<br>")
                ' A body without <html> is wrapped in a fixed HTML page as one paragraph; a body
                ' that already has it is sent as given.
                If InStr(LCase(eBody), "<html>", CompareMethod.Text) = 0 Then
                    Dim htmlTop As String = "<html>  " & _
                                        "  <head>  " & _
                                        "<meta http-equiv=Content-Type content='text/html; charset=windows-1252'>  " & _
                                        "<meta name=Generator content='Microsoft Word 14 (filtered)'>  " & _
                                        "<style>  " & _
                                        "<!--  " & _
                                        " /* Font Definitions */  " & _
                                        " @font-face  " & _
                                        "	{font-family:'Cambria Math';  " & _
                                        "	panose-1:2 4 5 3 5 4 6 3 2 4;}  " & _
                                        "@font-face  " & _
                                        "	{font-family:Calibri;  " & _
                                        "	panose-1:2 15 5 2 2 2 4 3 2 4;}  " & _
                                        " /* Style Definitions */  " & _
                                        " p.MsoNormal, li.MsoNormal, div.MsoNormal  " & _
                                        "	{margin-top:0cm;  " & _
                                        "	margin-right:0cm;  " & _
                                        "	margin-bottom:0cm;  " & _
                                        "	margin-left:0cm;  " & _
                                        "	line-height:normal;  " & _
                                        "	font-size:11.0pt;  " & _
                                        "	font-family:'Calibri','sans-serif';}  " & _
                                        ".MsoChpDefault  " & _
                                        "	{font-family:'Calibri','sans-serif';}  " & _
                                        ".MsoPapDefault  " & _
                                        "	{margin-bottom:10.0pt;  " & _
                                        "	line-height:115%;}  " & _
                                        " .tableTD {background-color: navy;color: white;width: 115.5pt;border: solid windowtext 1.0pt;padding: 0cm 5.4pt 0cm 5.4pt;} " & _
                                        "@page WordSection1  " & _
                                        "	{size:595.3pt 841.9pt;  " & _
                                        "	margin:72.0pt 72.0pt 72.0pt 72.0pt;}  " & _
                                        "div.WordSection1  " & _
                                        "	{page:WordSection1;}  " & _
                                        "-->  " & _
                                        "</style>  " & _
                                        "  </head>  " & _
                                        "  <body lang=EN-AU>  " & _
                                        "  <div class=WordSection1>"
                    Dim constP As String = "<p class=MsoNormal>" & eBody & "</p>"
                    Dim htmlend As String = "</div>  " & _
                                        "  </body>  " & _
                                        "  </html>"
                    eBody = htmlTop + constP + htmlend
                End If
                MyMessage.Body = eBody
                If xTrue(eReadReceipt) Then
                    ' A read receipt is requested from the reply address when eReadReceipt is
                    ' true.
                    MyMessage.Headers.Add("Disposition-Notification-To", eReplyEmail)
                End If

                MyMessage.DeliveryNotificationOptions = CType(DeliveryNotificationOptions.OnFailure Or DeliveryNotificationOptions.Delay, DeliveryNotificationOptions)

                Using SmtpMail As New SmtpClient()
                If tlsAuth Then
                    SmtpMail.EnableSsl = True
                    SmtpMail.DeliveryMethod = SmtpDeliveryMethod.Network
                    If Trim(tlsMode) = "1.1" Then
                        ' The chosen TLS version is ORed into the process-wide SecurityProtocol,
                        ' so it stays enabled for all later connections; any mode other than "1.1"
                        ' adds TLS 1.2.
                        System.Net.ServicePointManager.SecurityProtocol = System.Net.ServicePointManager.SecurityProtocol Or SecurityProtocolType.Tls11
                    ElseIf Trim(tlsMode) = "1.2" Then
                        System.Net.ServicePointManager.SecurityProtocol = System.Net.ServicePointManager.SecurityProtocol Or SecurityProtocolType.Tls12
                    Else
                        System.Net.ServicePointManager.SecurityProtocol = System.Net.ServicePointManager.SecurityProtocol Or SecurityProtocolType.Tls12
                    End If
                End If

                ' A port of zero or less keeps the SmtpClient default.
                If Val(portNo) > 0 Then SmtpMail.Port = portNo
                Dim encryptStr As String = "{VxH}:"
                ' When the password contains this marker, the marker is removed and the rest is
                ' passed through GenRpt.alphaX before use.
                If InStr(ePassword, encryptStr, CompareMethod.Text) > 0 Then
                    ePassword = ePassword.Replace(encryptStr, "")
                    ePassword = GenRpt.alphaX(ePassword)
                End If
                Dim SMTPUserInfo As New System.Net.NetworkCredential(eUsername, ePassword)
                SmtpMail.Host = eOutgoingMail
                SmtpMail.UseDefaultCredentials = False
                SmtpMail.Credentials = SMTPUserInfo

                Dim c As Integer
                Dim attachName As String
                If byteList.Count > 0 Then
                    c = 0
                    ' Names come from the comma-separated RptName by position, else "attach" plus
                    ' the index, e.g. "Inv.pdf,Stmt.pdf" with three arrays gives Inv.pdf, Stmt.pdf
                    ' and attach2.
                    For c = 0 To byteList.Count - 1
                        If Not IsNothing(byteList(c)) Then
                            attachName = "attach" & c
                            If RptName.Split(",").Count > c Then
                                attachName = RptName.Split(",")(c)
                            End If
                            Dim AttachData As New MemoryStream(byteList(c))
                            AttachData.Seek(0, SeekOrigin.Begin)
                            Dim Attach As New Attachment(AttachData, attachName)
                            MyMessage.Attachments.Add(Attach)
                            MyMessage.Subject = eSubject
                        Else
                            ' One missing array stops the whole email from being sent.
                            Return "!Atttachment failed to generate..."
                        End If
                    Next
                Else
                    ' With no byte arrays the email is sent with just the subject and body.
                    RptName = "Message"
                    MyMessage.Subject = eSubject
                End If

                If Not IsNothing(CSVAttachmentBytes) Then
                    Dim CSVAttachData As New MemoryStream(CSVAttachmentBytes)
                    CSVAttachData.Seek(0, SeekOrigin.Begin)
                    ' Without a stored name the CSV takes the first attachment's name with ".pdf"
                    ' replaced by ".csv", or "File.csv" when there are no attachments.
                    If CSVAttachmentFileName = "" Then
                        If MyMessage.Attachments.Count > 0 Then
                            CSVAttachmentFileName = MyMessage.Attachments(0).Name.ToString()
                            CSVAttachmentFileName = CSVAttachmentFileName.Replace(".pdf", ".csv")
                        Else
                            CSVAttachmentFileName = "File.csv"
                        End If

                    End If
                    Dim CSVAttach As New Attachment(CSVAttachData, CSVAttachmentFileName)
                    MyMessage.Attachments.Add(CSVAttach)
                End If

                If extraAttachment > "" Then
                    ' The extra file's path is normalised, and it must still start with the Upload
                    ' folder path and exist, otherwise the method returns an error without
                    ' sending.
                    Dim uploadDir As String = Path.GetFullPath(AppDomain.CurrentDomain.BaseDirectory + "/Upload/")
                    Dim filename As String = Path.GetFullPath(uploadDir & extraAttachment)
                    If filename.StartsWith(uploadDir, StringComparison.OrdinalIgnoreCase) AndAlso File.Exists(filename) = True Then
                        Dim attachment As System.Net.Mail.Attachment
                        attachment = New System.Net.Mail.Attachment(filename)
                        MyMessage.Attachments.Add(attachment)
                    Else
                        Return "!Error in Email: Attachment not found (File: " & filename & ")"
                    End If
                End If
                ' The recipients actually assigned and the final attachment count are appended
                ' after a marker, and the parts are joined with "|".
                emailStr.Add("--Assigned--")
                emailStr.Add(MyMessage.To.ToString())
                emailStr.Add(MyMessage.CC.ToString())
                emailStr.Add(MyMessage.Bcc.ToString())
                emailStr.Add(MyMessage.Attachments.Count.ToString())
                Dim emailStr2 As String = String.Join("|", emailStr)
                SmtpMail.Send(MyMessage)
                ' The log line is written only after Send returns, so any exception, including one
                ' from Send, skips logging and returns "!Error in Email:" plus the message.
                addToEmailLogFile(emailStr2)
                retMsg = "Success"
                End Using
                End Using
            Catch ex As Exception
                retMsg = "!Error in Email:" & ex.Message
            End Try
        Else
            Return "!Invalid Email Address"
        End If
        Return retMsg
    End Function

End Class
