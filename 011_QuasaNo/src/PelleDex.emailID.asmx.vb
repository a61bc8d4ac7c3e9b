' Sends transaction reports by e-mail and provides file and drive listings for the web service.
' emailID reads the sender and SMTP settings through GetPBSData and builds the message. When a
' transaction is given, it calls getBytePDF, which renders a local RDL report to PDF bytes for the
' attachment. getServerDrives, getRDLFileList and getFileList_OLD return delimited text: "~_"
' separates fields, "~|" separates rows, and the first row is a header. The other string-returning
' methods report failure as "!" followed by the message, while getBytePDF returns Nothing instead.
Imports System
Imports System.Collections.Generic
Imports System.Web
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Data
Imports System.Data.Odbc
Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports System.Security.Cryptography
Imports System.Xml
Imports System.Text
Imports System.IO
Imports Microsoft.Reporting.WebForms
Imports System.Net.Mail
Imports GemBox.Spreadsheet
Imports GemBox.Spreadsheet.Charts
Imports System.Reflection

Partial Public Class JalneRio

    Inherits System.Web.Services.WebService

#Region "Emailing"

    ''' <summary>
    ''' Returns "Success" or a reason starting with "!". Before the settings lookup, eEmailTo is
    ''' only checked for an "@". Anything else wrong with it is left to MailMessage, whose
    ''' exceptions are caught below and returned as "!Error in Email:" plus the message.
    ''' </summary>
    Friend Function emailID(ByVal transactionID As String, ByVal reportName As String, ByVal DBLocation As String, ByVal eEmailTo As String, ByVal eEmailCC As String, ByVal EmailMessage As String) As String
        If (InStr(eEmailTo, "@") > 0) Then
            Dim query As String = ""
            Dim set1 As New DataSet
            Dim emailfrom, emailDisplay, emailBCCList, EmailHostSMTP, emailHostLogon, emailPassword As String
            ' Reads Info and Businfo together, but only the first row of the result is used, so
            ' the sender, host, logon and BCC all come from that one row.
            query = "Select Name,Address1,Address2,Address3,Phone, Fax,EmailHost, EmailUserID,EmailPassword,EmailFrom,EmailName, EmailBCC from Info,Businfo"
            set1 = GetPBSData(query, "BusInfo", DBLocation, "", 0, False, "", "", False, "")
            If set1.Tables.Count < 1 Then
                Return "!Incorrect Email Details on Server"
            ElseIf set1.Tables(0).Rows.Count = 0 Then
                Return "!Incorrect Email Details on Server"
            Else
                ' Appending "" turns a DBNull column into an empty string before Trim, so a
                ' missing host gives the error below rather than an exception.
                EmailHostSMTP = Trim(set1.Tables(0).Rows(0).Item("EmailHost") & "")
                If Trim(EmailHostSMTP) = "" Then
                    Return "!Incorrect Email Host Details on Server"
                Else
                    emailHostLogon = Trim(set1.Tables(0).Rows(0).Item("EmailUserID") & "")
                    emailPassword = Trim(set1.Tables(0).Rows(0).Item("EmailPassword") & "")
                    ' At least one of EmailFrom and EmailName must hold an "@"; the branch below
                    ' decides which of the two is the address.
                    If InStr(Trim(set1.Tables(0).Rows(0).Item("EmailFrom") & ""), "@") = 0 And InStr(Trim(set1.Tables(0).Rows(0).Item("EmailName") & ""), "@") = 0 Then
                        Return "!Incorrect Email Details on Server"
                    Else

                        If InStr(Trim(set1.Tables(0).Rows(0).Item("EmailName") & ""), "@") > 0 Then
                            'Display name in set1.Tables(0).Rows(0).Item("EmailFrom") & ""
                            emailfrom = Trim(set1.Tables(0).Rows(0).Item("EmailName") & "")
                            emailDisplay = Trim(set1.Tables(0).Rows(0).Item("EmailFrom") & "")
                        Else
                            emailfrom = Trim(set1.Tables(0).Rows(0).Item("EmailFrom") & "")
                            emailDisplay = Trim(set1.Tables(0).Rows(0).Item("EmailName") & "")
                        End If
                        emailBCCList = ""
                        ' A BCC value without "@" is ignored, leaving emailBCCList empty so no Bcc
                        ' is added below.
                        If InStr(Trim(set1.Tables(0).Rows(0).Item("EmailBCC") & ""), "@") > 0 Then
                            'BCC for sender
                            emailBCCList = Trim(set1.Tables(0).Rows(0).Item("EmailBCC") & "")
                        End If
                        Try
                            Using myMessage As New MailMessage
                            If InStr(eEmailTo, ",") > 0 Then
                                If eEmailTo.Split(",").Length > 1 Then
                                    For a = 0 To eEmailTo.Split(",").Length - 1
                                        If InStr(eEmailTo.Split(",")(a), "@") > 0 Then
                                            myMessage.To.Add(eEmailTo.Split(",")(a))
                                        End If
                                    Next
                                End If
                            End If
                            If InStr(eEmailTo, ";") > 0 Then
                                If eEmailTo.Split(";").Length > 1 Then
                                    For a = 0 To eEmailTo.Split(";").Length - 1
                                        If InStr(eEmailTo.Split(";")(a), "@") > 0 Then
                                            myMessage.To.Add(eEmailTo.Split(";")(a))
                                        End If
                                    Next
                                End If
                            End If

                            ' With no separator the loops add nothing, so the whole string goes in
                            ' as a single address.
                            If myMessage.To.Count = 0 Then
                                myMessage.To.Add(eEmailTo)
                            End If
                            ' eEmailCC is passed whole to CC.Add, so several CC addresses rely on
                            ' MailAddressCollection accepting a comma-separated list.
                            If InStr(eEmailCC, "@") > 0 Then
                                myMessage.CC.Add(eEmailCC)
                            End If
                            If InStr(emailBCCList, "@") > 0 Then
                                myMessage.Bcc.Add(emailBCCList)
                            End If

                            myMessage.From = New MailAddress(emailfrom, emailDisplay)
                            ' A transaction ID turns on the transaction subject, the body prefix
                            ' and, through the same test further down, the PDF attachment. An
                            ' empty transactionID sorts before "." and sends EmailMessage as a
                            ' plain message.
                            If transactionID > "." Then
                                myMessage.Subject = "Transaction " & transactionID & " attached from " & emailDisplay
                                myMessage.Body = "Transaction " & transactionID & " attached from " & emailDisplay & " " & EmailMessage
                            Else
                                myMessage.Subject = "Message from " & emailDisplay
                                myMessage.Body = EmailMessage
                            End If
                            ' Asks the server for delivery notifications only on failure or delay.
                            myMessage.DeliveryNotificationOptions = DeliveryNotificationOptions.OnFailure Or DeliveryNotificationOptions.Delay

                            Using mySmtpClient As New SmtpClient()
                            Dim basicAuthenticationInfo As New System.Net.NetworkCredential(emailHostLogon, emailPassword)
                            mySmtpClient.Host = EmailHostSMTP
                            ' UseDefaultCredentials is set before Credentials because setting it
                            ' replaces the Credentials value; swapping these two lines would
                            ' discard the EmailUserID/EmailPassword login.
                            mySmtpClient.UseDefaultCredentials = False
                            mySmtpClient.Credentials = basicAuthenticationInfo
                            If transactionID > "." Then
                                ' The report is rendered before Send. A Nothing result,
                                ' getBytePDF's failure value, ends the method with an error, and
                                ' no mail is sent.
                                Dim pdfBytes As Byte() = getBytePDF(transactionID, reportName, DBLocation)
                                If pdfBytes Is Nothing Then
                                    Return "!Error in Email:Report could not be generated"
                                End If
                                ' The stream is positioned at its start so the attachment reads
                                ' the whole PDF, which is named after the transaction, e.g.
                                ' "1001.pdf".
                                Dim ms As New MemoryStream(pdfBytes)
                                ms.Seek(0, SeekOrigin.Begin)
                                ' create the attachment with the stream
                                Dim AttachFile As New System.Net.Mail.Attachment(ms, transactionID & ".pdf")
                                myMessage.Attachments.Add(AttachFile)
                            End If
                            ' Send is synchronous; any SMTP or address failure is caught below and
                            ' returned as text rather than thrown.
                            mySmtpClient.Send(myMessage)
                            Return "Success"
                            End Using
                            End Using

                        Catch ex As Exception
                            Return "!Error in Email:" & ex.Message
                        End Try
                    End If
                End If
            End If
        Else
            Return "!Invalid Email Address"
        End If
    End Function
    ''' <summary>
    ''' Renders reportName's RDL from the PeachReports folder under the application base directory
    ''' to PDF, returning the bytes, or Nothing after logging any failure. Each query in the RDL is
    ''' run through GetPBSData and bound under a label derived from its text, so the RDL's data
    ''' source names must equal those labels.
    ''' </summary>
    Friend Function getBytePDF(ByVal transactionID As String, ByVal reportName As String, ByVal DBLocation As String) As Byte()
        Dim bytes As Byte() = Nothing
        Dim streamIds As String() = Nothing
        Dim mimeType As String = Nothing
        Dim encoding As String = Nothing
        Dim extension As String = Nothing
        Dim deviceInfo As String = Nothing
        Dim warnings As Warning() = Nothing
        Dim report As LocalReport = New LocalReport()
        Dim query2 As String
        Dim appPath As String = System.AppDomain.CurrentDomain.BaseDirectory
        ' transactionID is either a bare ID or, if it contains "where" in any case, a complete
        ' filter clause used as is. A bare ID has its single quotes doubled, so O'Neil becomes
        ' where Pbstrans.ID='O''Neil'.
        If InStr(LCase(transactionID), "where") = 0 Then
            query2 = "where Pbstrans.ID='" & Replace(transactionID, "'", "''") & "'"
        Else
            query2 = transactionID
        End If
        Try

            Dim appPath0 As String = System.AppDomain.CurrentDomain.BaseDirectory
            Using report1 As LocalReport = New LocalReport()
            report1.ReportPath = appPath0 & "PeachReports/" & reportName & ".rdl"
            Dim doc As New XmlDocument
            doc.XmlResolver = Nothing
            doc.Load(appPath0 & "PeachReports/" & reportName & ".rdl")
            ' Each CommandText element is a dataset query to run here. The RDL is loaded as XML
            ' only to read these, with XmlResolver cleared so no external resources are fetched.
            Dim xmlNL As XmlNodeList = doc.GetElementsByTagName("CommandText")
            Dim thisNode As Object
            Dim query As String
            Dim ipos As Integer
            Dim dsLabel As String
            Dim set1 As DataSet
            Dim ifrompos As Integer
            For Each thisNode In xmlNL
                query = thisNode.innerXML
                ifrompos = InStr(LCase(query), " from ")
                ' The label is the first word after " from ", lower-cased, with pbo./pbs. prefixes
                ' and opening brackets removed; "SELECT * FROM pbo.PbsTrans t" gives "pbstrans".
                ' Only 20 characters after "from" are read, so a longer name is cut short.
                dsLabel = LCase(Trim(Mid(query, ifrompos + 5, 20)))
                ipos = InStr(dsLabel, " ")
                If ipos > 0 Then
                    dsLabel = Mid(dsLabel, 1, ipos - 1)
                End If
                dsLabel = dsLabel.Replace("(pbo.", "")
                dsLabel = dsLabel.Replace("(pbs.", "")
                dsLabel = dsLabel.Replace("pbo.", "")
                dsLabel = dsLabel.Replace("pbs.", "")
                dsLabel = dsLabel.Replace("(", "")
                ' Queries whose label contains "info" run unfiltered. Every other query gets
                ' query2 appended, so its CommandText must end where a where clause is valid.
                If InStr(LCase(dsLabel), "info") = 0 Then
                    query = thisNode.innerXML & " " & query2
                End If
                set1 = GetPBSData(query, dsLabel, DBLocation, "", 0, False, "", "", False, "")
                ' Only the first table of each result is bound, under the same label used to fetch
                ' it.
                report1.DataSources.Add(New ReportDataSource(dsLabel, set1.Tables(0)))
            Next
            deviceInfo = "<DeviceInfo><SimplePageHeaders>True</SimplePageHeaders></DeviceInfo>"
            ' The out parameters are required by Render but their values are not used afterwards.
            bytes = report1.Render("PDF", Nothing, mimeType, encoding, extension, streamIds, warnings)
            Return bytes
            End Using

        Catch ex As Exception
            ' The failure is logged with the class and method name, and bytes is returned as it
            ' stands, which emailID treats as a report that could not be generated when it is
            ' Nothing.
            LogError(Me.GetType().Name & " : " & MethodInfo.GetCurrentMethod().Name, ex.Message)
            Return bytes
        Finally
            report.Dispose()
        End Try
    End Function


#End Region


#Region "Utilities"


    ''' <summary>
    ''' Returns the text of an RDL file, or "!" plus the error. "./" becomes the application base
    ''' directory, backslashes become forward slashes, and ".rdl" is appended when absent, so
    ''' "./PeachReports/Invoice" opens PeachReports/Invoice.rdl under the base directory.
    ''' FileShare.ReadWrite lets the read proceed while another process has the file open for
    ''' writing.
    ''' </summary>
    Friend Function getRDLFile(ByVal reportName As String) As String
        Try
            Dim rdlfile As String = reportName
            rdlfile = rdlfile.Replace("./", System.AppDomain.CurrentDomain.BaseDirectory).Replace("\", "/")
            If InStr(LCase(rdlfile), ".rdl") = 0 Then rdlfile = rdlfile & ".rdl"
            Dim fs As New FileStream(rdlfile, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
            Dim sr As New StreamReader(fs)
            Dim rdl As String = sr.ReadToEnd()
            sr.Close()
            Return rdl
        Catch ex As Exception
            LogError(Me.GetType().Name & " : " & MethodInfo.GetCurrentMethod().Name, ex.Message)
            Return "!" & ex.Message
        End Try
    End Function
    ''' <summary>
    ''' Lists every drive as a header row starting with the drive count, then one row per drive
    ''' beginning with its 1-based position.
    ''' </summary>
    Friend Function getServerDrives() As String
        Dim drives() As DriveInfo = DriveInfo.GetDrives()
        Dim d As DriveInfo
        Dim count As Integer
        Dim sList As String = ""
        count = 0
        sList = Trim(Str(drives.Length)) & "~_Name~_VolumeLabel~_DriveType~_isReady~_TotalSize~_AvailableFreeSpace~_DriveFormat"
        For Each d In drives
            count = count + 1
            sList = sList & "~|"
            ' Label, sizes and format are read only for ready drives, since DriveInfo throws on
            ' those properties otherwise. Drives that are not ready keep the same number of
            ' fields, with those left empty.
            If d.IsReady Then
                sList = sList & Trim(Str(count)) & "~_" & d.Name & "~_" & d.VolumeLabel & "~_" & d.DriveType & "~_" & d.IsReady & "~_" & d.TotalSize & "~_" & d.AvailableFreeSpace & "~_" & d.DriveFormat
            Else
                sList = sList & Trim(Str(count)) & "~_" & d.Name & "~_" & "~_" & d.DriveType & "~_" & d.IsReady & "~_" & "~_" & "~_"
            End If
        Next
        Return sList
    End Function
    ''' <summary>
    ''' Lists the *.rdl files in a folder, with "./" resolved as in getRDLFile. The result is a
    ''' header row with the file count, then one row per file: position, name, last-write time as
    ''' yyyyMMddHHmmss, and size in bytes. Errors such as a missing folder return "!" plus the
    ''' message.
    ''' </summary>
    Friend Function getRDLFileList(ByVal fileFolder As String) As String
        Try
            Dim rdllist As String
            fileFolder = fileFolder.Replace("./", System.AppDomain.CurrentDomain.BaseDirectory).Replace("\", "/")
            Dim rdlFiles As String = ""
            Dim di As New DirectoryInfo(fileFolder)
            Dim aryFi As FileInfo() = di.GetFiles("*.rdl")
            Dim fi As FileInfo
            rdllist = ""
            Dim count As Integer = 0
            Dim pos As Integer
            Dim rdlfilename As String
            rdllist = Trim(Str(aryFi.Length)) & "~_RDLFileName~_LastModified~_Size"
            For Each fi In aryFi
                rdlfilename = fi.Name
                pos = InStr(rdlfilename, ".")
                ' The header already makes rdllist non-empty, so every file row is preceded by the
                ' "~|" row separator.
                If rdllist > "" Then
                    rdllist = rdllist & "~|"
                End If
                ' NUL characters in a name are replaced by spaces so the returned text contains
                ' none.
                rdlfilename = rdlfilename.Replace(Chr(0), " ")
                count = count + 1
                rdllist = rdllist & Trim(Str(count)) & "~_" & rdlfilename & "~_" & Format(fi.LastWriteTime, "yyyyMMddHHmmss") & "~_" & fi.Length
            Next
            Return rdllist
        Catch ex As Exception
            LogError(Me.GetType().Name & " : " & MethodInfo.GetCurrentMethod().Name, ex.Message)
            Return "!" & ex.Message
        End Try
    End Function
    ''' <summary>
    ''' Gives the same listing as getRDLFileList but for any GetFiles pattern in fileName, with the
    ''' date and size columns only when showProperties is True. Here "/" is turned into "\" rather
    ''' than the reverse.
    ''' </summary>
    Friend Function getFileList_OLD(ByVal fileFolder As String, ByVal fileName As String, Optional ByVal showProperties As Boolean = True) As String
        Try
            Dim rdllist As String
            fileFolder = fileFolder.Replace("./", System.AppDomain.CurrentDomain.BaseDirectory).Replace("/", "\")
            Dim rdlFiles As String = ""
            Dim di As New DirectoryInfo(fileFolder)
            Dim aryFi As FileInfo() = di.GetFiles(fileName)
            Dim fi As FileInfo
            rdllist = ""
            Dim count As Integer = 0
            Dim pos As Integer
            Dim rdlfilename As String
            If showProperties = True Then
                rdllist = Trim(Str(aryFi.Length)) & "~_RDLFileName~_LastModified~_Size"
            Else
                rdllist = Trim(Str(aryFi.Length)) & "~_RDLFileName"
            End If
            For Each fi In aryFi
                rdlfilename = fi.Name
                pos = InStr(rdlfilename, ".")
                If rdllist > "" Then
                    rdllist = rdllist & "~|"
                End If
                rdlfilename = rdlfilename.Replace(Chr(0), " ")
                count = count + 1
                If showProperties = True Then
                    rdllist = rdllist & Trim(Str(count)) & "~_" & rdlfilename & "~_" & Format(fi.LastWriteTime, "yyyyMMddHHmmss") & "~_" & fi.Length
                Else
                    rdllist = rdllist & Trim(Str(count)) & "~_" & rdlfilename

                End If
            Next
            Return rdllist
        Catch ex As Exception
            LogError(Me.GetType().Name & " : " & MethodInfo.GetCurrentMethod().Name, ex.Message)
            Return "!" & ex.Message
        End Try
    End Function
    ''' <summary>
    ''' Builds a DataTable of files and returns it through CreateDXFromDataTable. fileName may be
    ''' empty for every file, a single wildcard pattern, or several patterns joined by "|", such as
    ''' "*.rdl|*.xml".
    ''' </summary>
    Friend Function getFileList(ByVal fileFolder As String, ByVal fileName As String, Optional ByVal showProperties As Boolean = True) As String
        Try
            Dim dt As DataTable
            Dim drNew As DataRow
            fileFolder = fileFolder.Replace("./", System.AppDomain.CurrentDomain.BaseDirectory).Replace("\", "/")
            If Not Right(fileFolder, 1) = "/" Then fileFolder = fileFolder & "/"
            Dim arr As List(Of String) = New List(Of String)
            If fileName = "" Then
                arr.AddRange(Directory.GetFiles(fileFolder))
            ElseIf InStr(fileName, "|") = 0 Then
                arr.AddRange(Directory.GetFiles(fileFolder, fileName))
            Else
                ' Each pattern is searched separately and the combined full paths are sorted, so a
                ' file matching two patterns appears twice. The empty and single-pattern cases are
                ' not sorted here.
                Dim words As String() = fileName.Split(New Char() {"|"c})
                Dim words2 As String()
                For Each word As String In words
                    words2 = Directory.GetFiles(fileFolder, word)
                    arr.AddRange(words2)
                Next
                arr.Sort()
            End If

            dt = New DataTable
            dt.Columns.Add("Filename")
            ' Size and LastModified exist only with showProperties, and the loop writes them under
            ' the same test, keeping rows in step with the columns.
            If showProperties = True Then
                dt.Columns.Add("Size")
                dt.Columns.Add("LastModified")
            End If

            Dim fi As FileInfo
            For r = 0 To arr.Count - 1
                fi = New FileInfo(arr(r))
                drNew = dt.NewRow
                drNew.Item("Filename") = fi.Name
                If showProperties = True Then
                    drNew.Item("Size") = fi.Length
                    drNew.Item("LastModified") = fi.LastWriteTime
                End If
                dt.Rows.Add(drNew)
            Next


            Dim xstr As String = CreateDXFromDataTable(dt, 0)
            ' The result is returned by assigning to the function name; on error the catch logs
            ' and returns "!" plus the message instead.
            getFileList = xstr


        Catch ex As Exception
            LogError(Me.GetType().Name & " : " & MethodInfo.GetCurrentMethod().Name, ex.Message)
            Return "!" & ex.Message
        End Try
    End Function


#End Region

End Class
