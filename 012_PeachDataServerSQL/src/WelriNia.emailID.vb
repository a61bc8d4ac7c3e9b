' Emails transaction reports as PDF attachments rendered from RDL files, and lists reports, files
' and server drives for remote callers. emailID reads the SMTP and sender settings from the
' database and builds the message. When a transaction id is given, it calls getBytePDF, which
' loads the RDL, runs each dataset query with a transaction filter appended and renders the PDF.
' The listing functions return text with "~_" between fields and "~|" between records, led by a
' header record that starts with a count; getFileList instead passes a DataTable to
' CreateDXFromDataTable. Failures come back as strings beginning "!" rather than as exceptions.
Imports System.IO

Partial Public Class WelriNia
    ''' <summary>
    ''' Returns "Success", or a message beginning "!" on any failure. Every failure path returns
    ''' instead of throwing, so callers must check the first character.
    ''' </summary>
    Friend Function emailID(ByVal transactionID As String, ByVal reportName As String, ByVal DBLocation As String, ByVal eEmailTo As String, ByVal eEmailCC As String, ByVal EmailMessage As String) As String
        ' A To string with no "@" is rejected before any database or network work is done.
        If InStr(eEmailTo, "@") > 0 Then
            Dim sql As String = ""
            Dim myFromAddress As String
            Dim myUserName As String
            Dim myMainFrom As String
            Dim myPassword As String
            Dim myName As String

            Dim ds As New DataSet
            ' Info and Businfo are listed with no join condition, so the result is their cross
            ' product. Only row 0 is read, which expects each table to hold a single settings row.
            sql = "Select Name,Address1,Address2,Address3,Phone, Fax,EmailHost, EmailUserID,EmailPassword,EmailFrom,EmailName, EmailBCC from Info,Businfo"
            ds = GetPBSData(sql, "BusInfo", DBLocation, "", 0, False, "", "", False, "")
            ' No table, or no row, means the settings could not be read, so nothing is sent.
            If ds.Tables.Count < 1 Then
                Return "!Incorrect Email Details on Server"
            Else
                If ds.Tables(0).Rows.Count = 0 Then
                    Return "!Incorrect Email Details on Server"
                Else
                    ' Despite its name, bcc holds the EmailHost value; it becomes
                    ' mySmtpClient.Host further down.
                    Dim bcc = Trim(ds.Tables(0).Rows(0).Item("EmailHost") & "")
                    If Trim(bcc) = "" Then
                        Return "!Incorrect Email Host Details on Server"
                    Else
                        myUserName = Trim(ds.Tables(0).Rows(0).Item("EmailUserID") & "")
                        myPassword = Trim(ds.Tables(0).Rows(0).Item("EmailPassword") & "")

                        ' At least one of EmailFrom and EmailName must contain "@". Whichever does
                        ' becomes the sender address, and the other becomes the display name.
                        If InStr(Trim(ds.Tables(0).Rows(0).Item("EmailFrom") & ""), "@") = 0 And InStr(Trim(ds.Tables(0).Rows(0).Item("EmailName") & ""), "@") = 0 Then
                            Return "!Incorrect Email Details on Server"
                        Else
                            ' EmailName wins when both contain "@". For example, EmailName "a@x"
                            ' and EmailFrom "b@y" give address "a@x" shown with display name
                            ' "b@y".
                            If InStr(Trim(ds.Tables(0).Rows(0).Item("EmailName") & ""), "@") > 0 Then
                                myFromAddress = Trim(ds.Tables(0).Rows(0).Item("EmailName") & "")
                                myMainFrom = Trim(ds.Tables(0).Rows(0).Item("EmailFrom") & "")
                            Else
                                myFromAddress = Trim(ds.Tables(0).Rows(0).Item("EmailFrom") & "")
                                myMainFrom = Trim(ds.Tables(0).Rows(0).Item("EmailName") & "")
                            End If

                            Dim BCCAddress As String = ""
                            ' The configured BCC is kept only if it contains "@"; otherwise
                            ' BCCAddress stays empty and the check before mm.Bcc.Add skips it.
                            If InStr(Trim(ds.Tables(0).Rows(0).Item("EmailBCC") & ""), "@") > 0 Then
                                BCCAddress = Trim(ds.Tables(0).Rows(0).Item("EmailBCC") & "")
                            End If

                            Dim mm As New System.Net.Mail.MailMessage
                            Dim mySmtpClient As System.Net.Mail.SmtpClient = Nothing
                            Try
                                Dim basicAuthenticationInfo As System.Net.NetworkCredential
                                ' Comma-separated and semicolon-separated recipients are split in
                                ' two separate passes, and each piece containing "@" is added. For
                                ' example, "a@x;b@y" adds two addresses, both from the semicolon
                                ' pass.
                                If InStr(eEmailTo, ",") > 0 Then
                                    If eEmailTo.Split(",").Length > 1 Then
                                        For i = 0 To eEmailTo.Split(",").Length - 1
                                            If InStr(eEmailTo.Split(",")(i), "@") > 0 Then
                                                mm.[To].Add(eEmailTo.Split(",")(i))
                                            End If
                                        Next

                                    End If
                                End If
                                If InStr(eEmailTo, ";") > 0 Then
                                    If eEmailTo.Split(";").Length > 1 Then
                                        For i = 0 To eEmailTo.Split(";").Length - 1
                                            If InStr(eEmailTo.Split(";")(i), "@") > 0 Then
                                                mm.[To].Add(eEmailTo.Split(";")(i))
                                            End If
                                        Next

                                    End If
                                End If

                                ' With no separator in the string, the whole To string is added as
                                ' one address.
                                If mm.To.Count = 0 Then
                                    mm.[To].Add(eEmailTo)
                                End If
                                ' The CC string is added as a single unsplit value when it
                                ' contains "@".
                                If InStr(eEmailCC, "@") > 0 Then
                                    mm.CC.Add(eEmailCC)
                                End If


                                If InStr(BCCAddress, "@") > 0 Then
                                    mm.Bcc.Add(BCCAddress)
                                End If

                                mm.From = New System.Net.Mail.MailAddress(myFromAddress, myMainFrom)
                                ' This is a string comparison, not a numeric one. An empty
                                ' transactionID, or one sorting at or before ".", sends a plain
                                ' message with no attachment. For example, "INV42" or "1001" gets
                                ' the transaction subject and a PDF.
                                If transactionID > "." Then
                                    mm.Subject = "Transaction " & transactionID & " attached from " & myMainFrom
                                    mm.Body = "Transaction " & transactionID & " attached from " & myMainFrom & " " & EmailMessage
                                Else
                                    mm.Subject = "Message from " & myMainFrom
                                    mm.Body = EmailMessage
                                End If
                                ' Delivery status notifications are requested for failure and
                                ' delay only, not for success.
                                mm.DeliveryNotificationOptions = System.Net.Mail.DeliveryNotificationOptions.OnFailure Or System.Net.Mail.DeliveryNotificationOptions.Delay

                                mySmtpClient = New System.Net.Mail.SmtpClient
                                ' The stored EmailUserID and EmailPassword authenticate to the
                                ' host, not the process identity, because UseDefaultCredentials is
                                ' turned off.
                                basicAuthenticationInfo = New System.Net.NetworkCredential(myUserName, myPassword)
                                mySmtpClient.Host = bcc
                                mySmtpClient.UseDefaultCredentials = False
                                mySmtpClient.Credentials = basicAuthenticationInfo

                                If transactionID > "." Then
                                    ' getBytePDF logs its own errors and returns Nothing. Sending
                                    ' stops here, before any mail goes out.
                                    Dim pdfBytes As Byte() = getBytePDF(transactionID, reportName, DBLocation)
                                    If pdfBytes Is Nothing Then Return "!Error in Email:Report could not be generated"
                                    Dim thePDFFileNew As MemoryStream = New MemoryStream(pdfBytes)
                                    ' The attachment is read from the stream's start and is named
                                    ' after the transaction id plus ".pdf".
                                    thePDFFileNew.Seek(0, SeekOrigin.Begin)

                                    'with file name as second parameter
                                    Dim attachFile As Net.Mail.Attachment = New Net.Mail.Attachment(thePDFFileNew, transactionID & ".pdf")
                                    mm.Attachments.Add(attachFile)

                                End If

                                ' Any SMTP error, or any address parse error from the To, CC or
                                ' From lines above, lands in the Catch. It is returned with the
                                ' "!Error in Email:" prefix.
                                mySmtpClient.Send(mm)
                                Return "Success"
                            Catch ex As Exception
                                Return "!Error in Email:" & ex.Message
                            Finally
                                ' Disposing the message also disposes its attachments and their
                                ' memory stream. The client is disposed only if its construction
                                ' was reached.
                                mm.Dispose()
                                If mySmtpClient IsNot Nothing Then mySmtpClient.Dispose()
                            End Try
                        End If
                    End If
                End If
            End If
        Else
            Return "!Invalid Email Address"
        End If
        Return ""

    End Function
    ''' <summary>
    ''' Renders PeachReports\reportName.rdl under the application base directory as PDF bytes,
    ''' filling each dataset from the database. On any error it logs and returns Nothing.
    ''' </summary>
    Friend Function getBytePDF(ByVal transactionID As String, ByVal reportName As String, ByVal DBLocation As String) As Byte()
        Dim warnings As Microsoft.Reporting.WebForms.Warning() = Nothing
        Dim streamIds As String() = Nothing
        Dim mimeType As String = Nothing
        Dim encoding As String = Nothing
        Dim extension As String = Nothing

        Dim devInfo As String = Nothing


        Dim pdfContent As Byte() = Nothing
        Dim localReport As New Microsoft.Reporting.WebForms.LocalReport
        Dim sqlR As String
        Dim trans As String
        Dim myPath As String = AppDomain.CurrentDomain.BaseDirectory()

        ' A transactionID containing "where" is taken as a ready-made filter clause. Otherwise it
        ' is treated as a PbsTrans ID with single quotes doubled, so O'1 becomes where
        ' Pbstrans.ID='O''1'.
        If InStr(LCase(transactionID), "where") = 0 Then
            trans = "where Pbstrans.ID='" & Replace(transactionID, "'", "''") & "'"
        Else
            trans = transactionID
        End If


        Try

            Dim reportPath As String = AppDomain.CurrentDomain.BaseDirectory()

            Dim rp As New Microsoft.Reporting.WebForms.LocalReport
            rp.ReportPath = reportPath & "PeachReports\" & reportName & ".rdl"

            Dim doc As System.Xml.XmlDocument
            doc = New System.Xml.XmlDocument()
            ' The RDL is parsed as XML separately, to read each dataset's CommandText query.
            doc.Load(reportPath & "PeachReports\" & reportName & ".rdl")
            Dim nodes As System.Xml.XmlNodeList = doc.GetElementsByTagName("CommandText")

            Dim foundChar As Integer
            Dim remainder As String
            Dim sqlLength As Integer
            Dim tempTable As String
            For Each node As Object In nodes
                sqlR = node.innerXML
                ' The table name is the first word after " from ", scanning only 20 characters.
                ' Example: "select * from pbo.PbsTrans t" is read from the space after "from",
                ' trimmed and lowercased to "pbo.pbstrans t", cut at the space to "pbo.pbstrans",
                ' and stripped of the prefix to "pbstrans".
                foundChar = InStr(LCase(sqlR), " from ")
                tempTable = LCase(Trim(Mid(sqlR, foundChar + 5, 20)))
                sqlLength = InStr(tempTable, " ")
                If sqlLength > 0 Then tempTable = Mid(tempTable, 1, sqlLength - 1)
                tempTable = tempTable.Replace("(pbo.", "")
                tempTable = tempTable.Replace("(pbs.", "")
                tempTable = tempTable.Replace("pbo.", "")
                tempTable = tempTable.Replace("pbs.", "")
                tempTable = tempTable.Replace("(", "")
                ' Queries on tables whose name contains "info" run unfiltered. Every other query
                ' gets the transaction where clause appended, so those CommandTexts must end where
                ' a where clause can follow.
                If InStr(LCase(tempTable), "info") = 0 Then
                    sqlR = node.innerXML & " " & trans
                End If

                Dim ds As DataSet
                ' The derived name serves as both the DataSet table name and the report data
                ' source name, so it must match the dataset name the RDL expects.
                ds = GetPBSData(sqlR, tempTable, DBLocation, "", 0, False, "", "", False, "")


                rp.DataSources.Add(New Microsoft.Reporting.WebForms.ReportDataSource(tempTable, ds.Tables(0)))
            Next
            devInfo = "<DeviceInfo><SimplePageHeaders>True</SimplePageHeaders></DeviceInfo>"

            pdfContent = rp.Render("PDF", Nothing, mimeType, encoding, extension, streamIds, warnings)

            Return pdfContent
        Catch ex As Exception
            PBS.LogError(Me.GetType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message)
            ' pdfContent is still Nothing here unless Render itself succeeded, which is how
            ' callers detect failure.
            Return pdfContent
        End Try


    End Function

    ''' <summary>
    ''' Returns the RDL file's text, or "!" plus the error message. A "./" maps to the application
    ''' base directory and forward slashes become backslashes. ".rdl" is appended only when the name
    ''' contains it nowhere, in any case.
    ''' </summary>
    Friend Function getRDLFile(ByVal reportName As String) As String
        Try
            Dim fullFileName As String
            fullFileName = reportName
            fullFileName = fullFileName.Replace("./", AppDomain.CurrentDomain.BaseDirectory()).Replace("/", "\")

            If InStr(LCase(fullFileName), ".rdl") = 0 Then
                fullFileName = fullFileName & ".rdl"
            End If

            ' FileShare.ReadWrite lets the file be read while another process has it open for
            ' writing.
            Dim fs As New FileStream(fullFileName, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
            Dim sr As New StreamReader(fs)
            Dim ReportText As String

            ReportText = sr.ReadToEnd
            sr.Close()

            Return ReportText
        Catch ex As Exception
            PBS.LogError(Me.GetType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message)
            Return "!" & ex.Message
        End Try
    End Function


    ''' <summary>
    ''' Returns a header record of the drive count and column names, then one record per drive
    ''' numbered from 1. For example, two drives give "2~_Name~_...~|1~_C:\~_...~|2~_...".
    ''' </summary>
    Friend Function getServerDrives() As String

        Dim drives() As IO.DriveInfo = IO.DriveInfo.GetDrives
        Dim FOut As String = ""
        Dim d As IO.DriveInfo
        Dim noOfRecs As Integer = 0

        FOut = Trim(Str(drives.Length)) & "~_Name~_VolumeLabel~_DriveType~_isReady~_TotalSize~_AvailableFreeSpace~_DriveFormat"
        For Each d In drives
            noOfRecs = noOfRecs + 1
            FOut = FOut & "~|"
            ' Drives that are not ready would throw on VolumeLabel, TotalSize and the other size
            ' and format properties. Those fields are left empty here, while the field count stays
            ' the same.
            If d.IsReady = True Then
                FOut = FOut & Trim(Str(noOfRecs)) & "~_" & d.Name & "~_" & d.VolumeLabel & "~_" & d.DriveType & "~_" & d.IsReady & "~_" & d.TotalSize & "~_" & d.AvailableFreeSpace & "~_" & d.DriveFormat
            Else
                FOut = FOut & Trim(Str(noOfRecs)) & "~_" & d.Name & "~_" & "~_" & d.DriveType & "~_" & d.IsReady & "~_" & "~_" & "~_" & ""
            End If
        Next

        Return FOut

    End Function

    ''' <summary>
    ''' Lists the *.rdl files of a folder in the "~_"/"~|" format: a count header, then for each
    ''' file its number, name, last write time as yyyyMMddHHmmss, and size in bytes.
    ''' </summary>
    Friend Function getRDLFileList(ByVal fileFolder As String) As String
        Try
            fileFolder = fileFolder.Replace("./", AppDomain.CurrentDomain.BaseDirectory()).Replace("/", "\")

            Dim fileN As String

            Dim lastFound As String = ""
            Dim directory As New IO.DirectoryInfo(fileFolder)
            Dim fileList As IO.FileInfo() = directory.GetFiles("*.rdl")
            Dim f As IO.FileInfo
            Dim fOut As String
            Dim li As Integer
            Dim noOfRecs As Integer = 0
            Dim locFound As Integer
            fOut = ""
            fOut = Trim(Str(fileList.Length)) & "~_RDLFileName~_LastModified~_Size"
            For Each f In fileList
                fileN = f.Name

                locFound = InStr(fileN, ".")

                ' fOut already holds the header, so this is always true and every record is
                ' preceded by "~|".
                If fOut > "" Then fOut = fOut & "~|"
                ' NUL characters in a file name become spaces in the output.
                fileN = fileN.Replace(Chr(0), " ")
                noOfRecs = noOfRecs + 1
                fOut = fOut & Trim(Str(noOfRecs)) & "~_" & fileN & "~_" & Format(f.LastWriteTime, "yyyyMMddHHmmss") & "~_" & f.Length
            Next

            Return fOut

        Catch ex As Exception
            PBS.LogError(Me.GetType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message)
            Return "!" & ex.Message
        End Try

    End Function


    ''' <summary>
    ''' Uses the same format as getRDLFileList, but with a caller-given search pattern. With
    ''' showProperties False, only number and name are sent, and the header lists only RDLFileName.
    ''' </summary>
    Friend Function getFileList_OLD(ByVal fileFolder As String, ByVal fileName As String, Optional ByVal showProperties As Boolean = True) As String
        Try
            fileFolder = fileFolder.Replace("./", AppDomain.CurrentDomain.BaseDirectory()).Replace("/", "\")

            Dim fileN As String

            Dim lastFound As String = ""
            Dim directory As New IO.DirectoryInfo(fileFolder)
            Dim fileList As IO.FileInfo() = directory.GetFiles(fileName)
            Dim f As IO.FileInfo
            Dim fOut As String
            Dim li As Integer
            Dim noOfRecs As Integer = 0
            Dim locFound As Integer
            fOut = ""

            If showProperties = True Then
                ' The header's count is the number of matches, which equals the number of records
                ' that follow.
                fOut = Trim(Str(fileList.Length)) & "~_RDLFileName~_LastModified~_Size"
            Else
                fOut = Trim(Str(fileList.Length)) & "~_RDLFileName"
            End If
            For Each f In fileList
                fileN = f.Name

                locFound = InStr(fileN, ".")

                If fOut > "" Then fOut = fOut & "~|"
                fileN = fileN.Replace(Chr(0), " ")
                noOfRecs = noOfRecs + 1
                If showProperties = True Then
                    fOut = fOut & Trim(Str(noOfRecs)) & "~_" & fileN & "~_" & Format(f.LastWriteTime, "yyyyMMddHHmmss") & "~_" & f.Length
                Else
                    fOut = fOut & Trim(Str(noOfRecs)) & "~_" & fileN
                End If

            Next

            Return fOut

        Catch ex As Exception
            PBS.LogError(Me.GetType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message)
            Return "!" & ex.Message
        End Try
    End Function
    ''' <summary>
    ''' Lists files matching the pattern, or all files when fileName is empty, and returns them
    ''' through CreateDXFromDataTable. Its column order is Filename, Size, LastModified, unlike the
    ''' LastModified-then-Size order of getFileList_OLD.
    ''' </summary>
    Friend Function getFileList(ByVal fileFolder As String, ByVal fileName As String, Optional ByVal showProperties As Boolean = True) As String
        Try
            fileFolder = fileFolder.Replace("./", AppDomain.CurrentDomain.BaseDirectory()).Replace("/", "\")
            If Right(fileFolder, 1) <> "\" Then fileFolder = fileFolder & "\"
            Dim fileN As String

            Dim fileList As String()
            If fileName = "" Then
                fileList = IO.Directory.GetFiles(fileFolder)
            Else
                fileList = IO.Directory.GetFiles(fileFolder, fileName)
            End If

            Dim fOut As String

            Dim DTLi As DataTable
            DTLi = New DataTable

            Dim dr As DataRow
            ' Columns added without a type are String columns. Size and LastModified are therefore
            ' stored as their string forms, with the date in the current culture's format.
            DTLi.Columns.Add("Filename")
            If showProperties = True Then
                DTLi.Columns.Add("Size")
                DTLi.Columns.Add("LastModified")
            End If

            For i = 0 To fileList.Length - 1
                ' Directory.GetFiles returns full paths; FileInfo.Name keeps only the file name
                ' for the output.
                Dim myFILE As New FileInfo(fileList(i))
                dr = DTLi.NewRow
                dr("Filename") = myFILE.Name
                If showProperties = True Then
                    dr("Size") = myFILE.Length
                    dr("LastModified") = myFILE.LastWriteTime
                End If
                DTLi.Rows.Add(dr)
            Next
            fOut = CreateDXFromDataTable(DTLi, 0)
            Return fOut

        Catch ex As Exception
            PBS.LogError(Me.GetType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message)
            Return "!" & ex.Message
        End Try
    End Function
End Class
