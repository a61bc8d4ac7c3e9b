' Builds spreadsheet reports from database queries and streams them back in the page response, as
' a PDF for the stock re-order sheet and as an XLSX for a stored report request. It also emails a
' support message using SMTP settings read from a file, appends to several log files, rotates a
' message log, and routes SMS requests to their handlers. Every report and service method catches
' its own exceptions and returns the message prefixed with "!", which is the same error convention
' NetObj uses in DataSetName and GenXLRpt uses in xResult. Option Compare Text makes every string
' =, <> and > test in the file case-insensitive, so the compScheme checks match "a" as well as
' "A".
Option Compare Text

Imports System.ComponentModel
Imports System.Web
Imports System.Web.Services
Imports System.Web.Script.Services
Imports System.Web.Services.Protocols
Imports System.Web.Script.Serialization
Imports System.Threading.Thread
Imports System.IO
Imports System.Text
Imports PeachOnlineServer.NetObj
Imports Microsoft.Reporting.WebForms
Imports PeachOnlineServer.NetObj.Xitem
Imports System.Web.Mail
Imports GemBox.Spreadsheet

Partial Public Class PeachReportService
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Builds the stock re-order sheet: it reads company info and sales rows, fills product details
    ''' by part, derives the quantity column from the comparison scheme, then sends the workbook as
    ''' a PDF. The result of GenXLRpt.alphaX on params(1) is split on "~" into five fields in a
    ''' fixed order: stock type, location, scheme, sales SQL, uid. Fewer fields throw, and the Catch
    ''' returns that as "!" text.
    ''' </summary>
    Private Function prs_CustGenerateOrderPDF(ByVal params() As String) As String
        Try
            Dim add As String = ""

            Dim xD() As String = GenXLRpt.alphaX(params.GetValue(1)).Split("~")
            Dim stockType As String = xD.GetValue(0)
            Dim lcn As String = xD.GetValue(1)
            Dim compScheme As String = xD.GetValue(2)
            Dim sql As String = xD.GetValue(3)
            Dim uid As String = xD.GetValue(4)

            Dim sqlMaster As String = "select name, pbsdate from info"
            Dim info As DataTable

            ' With an empty add, data is read through GetPBSData from the lcn location. Otherwise
            ' GetServerData is called at add with a query string that carries the same SQL and
            ' location.
            If add = "" Then
                info = NetObj.GetPBSData(sqlMaster, "info", lcn, "", 0, False, "", "", False, "").Tables(0)
            Else
                Dim ln As String = "f=getpbsdatadx&sql=" & sqlMaster & "&lcn=" & lcn & "&db=pbs.mdb&maxrec=&typData=true&serverIP=&pagefield=&ownerlock=false"
                info = NetObj.GetServerData(add, ln).Tables(0)
            End If


            Dim dsTran As New DataSet
            If add = "" Then
                dsTran = NetObj.GetPBSData(sql, "Sales", lcn, "", 0, False, "", "", False, "")
            Else
                Dim ln As String = "f=getpbsdatadx&sql=" & sql & "&lcn=" & lcn & "&db=pbs.mdb&maxrec=&typData=true&serverIP=&pagefield=&ownerlock=false"
                dsTran = NetObj.GetServerData(add, ln)
            End If

            ' A DataSetName starting with "!" carries an error text, and it is passed straight
            ' back to the caller.
            If Mid(dsTran.DataSetName, 1, 1) = "!" Then Return dsTran.DataSetName

            Dim dtOld As New DataTable
            dtOld = dsTran.Tables(0)

            ' Product gets one row per sales row with only Part set, in the same order. It is then
            ' handed to GetXDS with table "Product" and key "Part", so the later loop can pair
            ' rows by index with dtOld.
            Dim ds As New DataSet
            ds.Tables.Add("Product")
            ds.Tables(0).Columns.Add("UID", Type.GetType("System.String"))
            ds.Tables(0).Columns.Add("Part", Type.GetType("System.String"))
            ds.Tables(0).Columns.Add("Descr", Type.GetType("System.String"))
            ds.Tables(0).Columns.Add("Barcode", Type.GetType("System.String"))
            ds.Tables(0).Columns.Add("UnitQty", Type.GetType("System.String"))
            ds.Tables(0).Columns.Add("UnitSale", Type.GetType("System.String"))

            ' For example, a stock type of "3 Month" gives a pkSize of 3. Any stock type without
            ' "Month" keeps 1, so the scheme A division leaves quantities unchanged.
            Dim pkSize As Integer = 1
            If InStr(stockType, "Month", vbTextCompare) > 0 Then
                pkSize = xVal(stockType.Split(" ")(0))
            End If

            Dim dr As DataRow
            For i As Integer = 0 To dtOld.Rows.Count - 1
                dr = ds.Tables(0).NewRow
                dr("Part") = UCase(xTrim(dtOld.Rows(i)("Part")))
                ds.Tables(0).Rows.Add(dr)
            Next

            ds = NetObj.GetXDS(ds, lcn & "\Pbs.mdb", "Product", "Part", "")

            If Mid(ds.DataSetName, 1, 1) = "!" Then Throw New Exception(ds.DataSetName)

            ds.Tables(0).Columns.Add("PackSize", Type.GetType("System.String"))
            ds.Tables(0).Columns.Add("Qty", Type.GetType("System.Double"))
            ds.Tables(0).Columns.Add("Order Qty", Type.GetType("System.String"))

            ds.Tables(0).Columns("Qty").ExtendedProperties.Item("ExcelAlignment") = "Center"

            Dim hasPackSize As Boolean = False
            For y As Integer = 0 To ds.Tables(0).Rows.Count - 1
                ' Rows with a blank UID, or whose Part no longer matches the sales row at the same
                ' index, are skipped. Their Qty, Order Qty and PackSize cells stay unset.
                If xTrim(ds.Tables(0).Rows(y)("UID")) = "" Then
                    Continue For
                End If

                If UCase(xTrim(ds.Tables(0).Rows(y)("Part"))) <> UCase(xTrim(dtOld.Rows(y)("Part"))) Then
                    Continue For
                End If

                Dim qty As Double = xVal(dtOld.Rows(y)("Qty"))

                ' Scheme A spreads the sales quantity over the months. For example, 10 over 3
                ' months gives 3.33, which the "#####" format rounds to "3". Any result of zero or
                ' less is raised to 1, so every matched line orders at least one.
                If compScheme = "A" Then
                    qty = xVal(Format$(xVal(qty / pkSize), "#####"))
                    If qty <= 0 Then qty = 1
                End If

                ds.Tables(0).Rows(y)("Qty") = qty
                ds.Tables(0).Rows(y)("Order Qty") = "_________"

                Dim unitSale As String = xTrim(ds.Tables(0).Rows(y)("UnitSale"))
                Dim unitQty As String = xTrim(ds.Tables(0).Rows(y)("UnitQty"))

                Dim packValue As String = ""

                ' For example, UnitSale "Box" with UnitQty "12" gives "Box (12)". UnitQty alone
                ' gives " (12)". A non-empty string is always greater than "".
                If unitSale > "" Then packValue = unitSale
                If unitQty > "" Then packValue &= " (" & unitQty & ")"
                ds.Tables(0).Rows(y)("PackSize") = packValue

                If packValue > "" Then hasPackSize = True
            Next

            ' These helper columns were only needed to build PackSize, so they are dropped before
            ' export. Descr is renamed to give a readable heading.
            ds.Tables(0).Columns.Remove("UID")
            ds.Tables(0).Columns.Remove("UnitSale")
            ds.Tables(0).Columns.Remove("UnitQty")
            ds.Tables(0).Columns("Descr").ColumnName = "Description"

            ' The PackSize column is kept only when at least one row produced text for it.
            If hasPackSize = False Then
                ds.Tables(0).Columns.Remove("PackSize")
            End If

            ' Scheme Z drops Qty before the label checks below. Once compScheme becomes "Zero
            ' Qty", the A and S tests no longer match. For scheme A the label is assigned first,
            ' so the column is renamed "Ave Qty".
            If compScheme = "Z" Then
                ds.Tables(0).Columns.Remove("Qty")
            End If

            If UCase(compScheme) = "Z" Then
                compScheme = "Zero Qty"
            End If

            If UCase(compScheme) = "A" Then
                compScheme = "Ave Qty"
                ds.Tables(0).Columns("Qty").ColumnName = compScheme
            End If

            If UCase(compScheme) = "S" Then
                compScheme = "Summed Qty"
                ds.Tables(0).Columns("Qty").ColumnName = "Sum Qty"
            End If

            Dim titleHead As String = "Generate Stock Re-Order"
            ' An empty info table throws here, and the Catch returns that as "!" text.
            Dim Co As String = xTrim(info.Rows(0)("name"))
            Dim inDate As String = xTrim(info.Rows(0)("pbsDate"))

            ' For example, uid "JS", stock type "3 Month" and scheme A give "JS (3 Month - Ave
            ' Qty)".
            Dim repType As String = uid & " (" & stockType & " - " & compScheme & ")"

            Dim isMultiSheet As Boolean = False

            Dim xiR As New Xitem

            ' The returned Xitem carries a status text in xResult and the built workbook in xEF.
            ' Only xEF is saved once the status has no "!" prefix.
            xiR = GenXLRpt.exportDStoXLS(ds.Tables(0), titleHead, Co, inDate, repType, 2)

            Dim xResult As String = ""
            xResult = xiR.xResult
            If Mid(xResult, 1, 1) = "!" Then Return xResult

            If isMultiSheet = True Then Return "Success"

            Dim pdf As Byte() = Nothing
            ' The workbook is rendered to PDF in memory, so the full byte count is known before
            ' Content-Length is set.
            Using ms As New MemoryStream()
                xiR.xEF.Save(ms, SaveOptions.PdfDefault)

                pdf = ms.ToArray()
                ms.Flush()
                ms.Close()
            End Using

            Dim xpdfFolder As String = Nothing
            ' Clearing the content and headers first makes the PDF bytes the only body of the
            ' response. The inline disposition lets a browser display the file instead of
            ' downloading it.
            Response.ClearContent()
            Response.ClearHeaders()
            Response.ContentType = "application/pdf"
            Response.AddHeader("Content-Disposition", "inline; filename=Document.pdf")
            Response.AddHeader("Content-Length", pdf.Length)
            Response.BinaryWrite(pdf)
            Response.Flush()
            Response.Close()
        Catch ex As Exception
            Return "!" & ex.Message.ToString
        End Try
        Return "Success"
    End Function

    ''' <summary>
    ''' Takes the newest stored report request (highest uid) from PeachRpt.Store, removes it,
    ''' decodes its text, runs its SQL through CreateDataSetFromDX, and streams the result as an
    ''' XLSX. An empty uid reads the local peachrpt.mdb, while any other uid sends the same query
    ''' through the server calls.
    ''' </summary>
    Private Function prs_convertDXtoDSAndExportXLS(ByVal params() As String) As String
        Try

            Dim dsX As New DataSet
            Dim xD() As String = params
            Dim rptName As String = LCase(xD(0))
            Dim uid As String = xD(1)
            Dim lcn As String = xD(2)
            Dim sqlH As String = "Select top 1 * from PeachRpt.Store "
            sqlH &= " order by uid desc"
            Dim dtH As DataTable
            If uid = "" Then
                dtH = NetObj.GetPBSData(sqlH, "RptDetail", "./reports/peachrpt.mdb", "", 0, False, "", "", False, "").Tables(0)
            Else
                Dim ln As String = "f=getpbsdatadx&sql=" & sqlH & "&lcn=./reports&db=peachrpt.mdb&maxrec=&typData=true&serverIP=&pagefield=&ownerlock=false"
                dtH = NetObj.GetServerData(uid, ln).Tables(0)
            End If

            ' An empty store throws, and the Catch returns that as "!" text.
            If dtH.Rows.Count = 0 Then Throw New Exception("Cannot find all information to generate report...")

            ' The record is deleted before its text is decoded, so each stored request is consumed
            ' once even if a later step fails.
            If uid = "" Then
                NetObj.UpdateSQL("Delete * from PeachRpt.Store where uid = " & dtH.Rows(0)("uid"), "./reports", "peachrpt.mdb", "", False, "")
            Else
                Dim ln As String = "f=updatesql&sql=Delete * from PeachRpt.Store where uid = " & dtH.Rows(0)("uid") & "&lcn=./reports&db=peachrpt.mdb"
                Dim xxR As String = NetObj.GetServerDataDX(uid, ln)
            End If

            ' ReportText holds Base64 of UTF-8 text whose fields are separated by "~~~" or "~~".
            ' "~~~" is replaced first so that it becomes a single separator rather than a
            ' separator plus a stray "~". The split must give at least six fields, or indexing
            ' throws.
            Dim b64String As String = dtH.Rows(0)("ReportText")
            Dim reportBytes As Byte() = Convert.FromBase64String(b64String)
            Dim aaa As String = Encoding.UTF8.GetString(reportBytes)
            aaa = aaa.Replace("~~~", Chr(149))
            aaa = aaa.Replace("~~", Chr(149))
            Dim xxD As String() = aaa.Split(Chr(149))

            Dim yx As String = xxD(0)
            Dim co As String = xxD(1)
            Dim dt As String = xxD(2)
            Dim rptInfo As String = xxD(3)
            Dim zy As String = xxD(4)
            Dim sql As String = xxD(5)

            ' The "^" and "`" characters in the stored SQL are mapped back to "&" and "<" before
            ' it runs.
            sql = sql.Replace("^", "&").Replace("`", "<")

            rptInfo = GenXLRpt.cleanReportText(rptInfo)

            Dim ds As New DataSet
            ds = NetObj.CreateDataSetFromDX(sql)

            If Mid(ds.DataSetName, 1, 1) = "!" Then Throw New Exception(ds.DataSetName)

            Dim dsData As New DataTable
            ' Copy gives a table detached from ds, which is then passed to the export.
            dsData = ds.Tables(0).Copy

            Dim xiR As New Xitem
            xiR = GenXLRpt.exportDStoXLS(dsData, yx, co, dt, rptInfo, 2)

            Dim xResult As String = ""
            xResult = xiR.xResult
            If Mid(xResult, 1, 1) = "!" Then Return xResult

            Dim xls As Byte() = Nothing
            ' This matches the PDF path above but saves as XLSX, with the matching content type
            ' below.
            Using ms As New MemoryStream()
                xiR.xEF.Save(ms, SaveOptions.XlsxDefault)
                xls = ms.ToArray()
                ms.Flush()
                ms.Close()
            End Using

            Response.ClearContent()
            Response.ClearHeaders()
            Response.ContentType = "application/vnd.openxmlformats-officedocument.spreadsheetml.sheet"
            Response.AddHeader("Content-Disposition", "inline; filename=Document.xlsx")
            Response.AddHeader("Content-Length", xls.Length)
            Response.BinaryWrite(xls)
            Response.Flush()
            Response.Close()

        Catch ex As Exception
            Return "!" & ex.Message.ToString
        End Try
        Return "Success"
    End Function

    ''' <summary>
    ''' Sends emailMessage as the subject of a mail with no attachments. The settings come from
    ''' bin/emailSettings.ini, which is read one value per line in a fixed order: server, port, auth
    ''' name, output type, report password, auth password, sender, receiver, CC, email type, then
    ''' three cy values.
    ''' </summary>
    Private Function prs_EmailSupportDesk(ByVal emailMessage As String) As String
        Dim attchs As New List(Of Byte())
        Dim strEmailType As String = ""

        Dim attch As Byte() = Nothing
        Dim result As String = ""

        Dim xSmtpServer As String = ""
        Dim xPort As String = ""
        Dim xAuthName As String = ""
        Dim xReportOutputType As String = ""
        Dim rptPassword As String = ""
        Dim xAuthPassword As String = ""
        Dim xSenderEmail As String = ""
        Dim xReceiverEmail As String = ""
        Dim xCC As String = ""
        Dim xSubject As String = ""
        Dim cyOEX As Integer = 0
        Dim cySSL As Boolean = False
        Dim cyFZ As String = ""

        Try
            xSubject = emailMessage

            Dim emailSettingsFile As String = System.AppDomain.CurrentDomain.BaseDirectory() & "bin/emailSettings.ini"
            If Not File.Exists(emailSettingsFile) Then Return "!Email Settings file not found"

            ' FileShare.ReadWrite lets the settings file be read while another process has it open
            ' for writing.
            Dim fs As System.IO.FileStream = New FileStream(emailSettingsFile, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
            Dim r As New StreamReader(fs)
            Try
                xSmtpServer = r.ReadLine()
                xPort = r.ReadLine()
                xAuthName = r.ReadLine()
                xReportOutputType = r.ReadLine()
                rptPassword = r.ReadLine()
                xAuthPassword = r.ReadLine()
                xSenderEmail = r.ReadLine()
                xReceiverEmail = r.ReadLine()
                xCC = r.ReadLine()
                strEmailType = r.ReadLine()

                ' cyOEX and cySSL are converted from text. A line that does not convert throws,
                ' and the inner Catch closes both streams and returns "!" text.
                cyOEX = r.ReadLine()
                cySSL = r.ReadLine()
                cyFZ = r.ReadLine()

                r.Close()
                fs.Close()
            Catch ex As Exception
                r.Close()
                fs.Close()
                Return "!" & ex.Message
            End Try

            ' Val turns the port text into a number, for example "587" into 587. The sender
            ' address fills both sender arguments.
            result = emailReportBytes(attchs, xReceiverEmail, xCC, "", xSenderEmail, xSenderEmail, xSmtpServer, xAuthName, xAuthPassword, "0", xSubject, "", strEmailType, xReportOutputType, Val(xPort), cySSL, cyFZ, False, "", "")
            Return result
        Catch ex As Exception
            Return "!" & ex.Message
        End Try
    End Function

    ''' <summary>
    ''' Appends msg as one line to a daily file named in ddMMMyyyy form under EmailLogs. It returns
    ''' "" on success or when msg is empty, and the exception text on failure.
    ''' </summary>
    Public Function addToEmailLogFile(ByVal msg As String) As String
        If msg = "" Then Return ""
        Try
            Dim zLogFile As String = "Initialise.txt"
            Dim zLogFolder As String = AppDomain.CurrentDomain.BaseDirectory() + "EmailLogs"
            If Not IO.Directory.Exists(zLogFolder) Then
                IO.Directory.CreateDirectory(zLogFolder)
            End If

            Dim zLogFilePath As String = zLogFolder & "\" & zLogFile

            ' When the Initialise.txt marker is missing, the whole EmailLogs folder and its
            ' contents are deleted and recreated with a fresh marker. Any error in this first
            ' block is ignored so the append below still runs.
            If Not IO.File.Exists(zLogFilePath) Then
                IO.Directory.Delete(zLogFolder, True)
                If Not IO.Directory.Exists(zLogFolder) Then
                    IO.Directory.CreateDirectory(zLogFolder)
                End If


                Dim zFS As FileStream = New FileStream(zLogFilePath, FileMode.Append, FileAccess.Write, FileShare.Write)
                Dim zSW As StreamWriter = New StreamWriter(zFS)
                Try
                    zSW.WriteLine("Initialised: " & Now)
                Catch
                End Try
                zSW.Close()
                zFS.Close()
            End If


        Catch ex As Exception
        End Try


        Try
            Dim zLogFile As String = Format(Today, "ddMMMyyyy")
            Dim zLogFolder As String = AppDomain.CurrentDomain.BaseDirectory() + "EmailLogs"
            If Not IO.Directory.Exists(zLogFolder) Then
                IO.Directory.CreateDirectory(zLogFolder)
            End If

            Dim zLogFilePath As String = zLogFolder & "\" & zLogFile & ".txt"

            Dim zFS As FileStream = New FileStream(zLogFilePath, FileMode.Append, FileAccess.Write, FileShare.Write)
            Dim zSW As StreamWriter = New StreamWriter(zFS)
            Try
                ' Line breaks become spaces so each entry stays on a single line.
                msg = msg.Replace(vbLf, " ").Replace(vbCr, " ")
                zSW.WriteLine("# " & Now & " *** " & msg)
            Catch
            End Try
            zSW.Close()
            zFS.Close()

        Catch ex As Exception
            Return ex.Message
        End Try
        Return ""
    End Function

    ''' <summary>
    ''' Appends strDetails to a monthly SMS_yyyyMM.log under Logs\SMS, or to fleName when one is
    ''' given. A leading backslash is added so the name joins onto the folder path.
    ''' </summary>
    Public Function addToSMSLogFile(ByVal strHeader As String, ByVal strDetails As String, Optional ByVal fleName As String = "") As String
        Try
            Dim zLogFile As String = "SMS_" & Format(Now, "yyyyMM") & ".log"
            If fleName <> "" Then
                zLogFile = fleName
            End If
            Dim exists As Boolean = False
            Dim zLogFolder As String = AppDomain.CurrentDomain.BaseDirectory() + "Logs\SMS"
            If Not IO.Directory.Exists(zLogFolder) Then
                IO.Directory.CreateDirectory(zLogFolder)
            End If
            If Left(zLogFile, 1) <> "\" Then
                zLogFile = "\" & zLogFile
            End If
            Dim zLogFilePath = zLogFolder & zLogFile
            ' exists is set when the file is absent. As a result, strHeader is written only into a
            ' newly created file, once, before its first detail line.
            If Not IO.File.Exists(zLogFilePath) Then
                exists = True
            End If
            Dim zFS As FileStream = New FileStream(zLogFilePath, FileMode.Append, FileAccess.Write, FileShare.Write)
            Dim zSW As StreamWriter = New StreamWriter(zFS)
            Try
                If exists Then
                    zSW.WriteLine(strHeader)
                End If
                zSW.WriteLine(strDetails)
            Catch
            End Try
            zSW.Close()
            zFS.Close()
        Catch ex As Exception
            Return "!" & ex.Message
        End Try
        Return "Success"
    End Function

    ''' <summary>
    ''' Appends a timestamped, single-line entry to PbsV12Log.txt in the application folder. Every
    ''' error is swallowed, so logging never interrupts the caller.
    ''' </summary>
    Public Sub addToLogFile(ByVal msg As String)
        If msg = "" Then Exit Sub
        Try
            Dim zLogFilePath As String = AppDomain.CurrentDomain.BaseDirectory() + "PbsV12Log.txt"
            Dim zFS As FileStream = New FileStream(zLogFilePath, FileMode.Append, FileAccess.Write, FileShare.Write)
            Dim zSW As StreamWriter = New StreamWriter(zFS)
            Try
                msg = msg.Replace(vbLf, " ").Replace(vbCr, " ")
                zSW.WriteLine("# " & Now & " : " & msg)
            Catch
            End Try
            zSW.Close()
            zFS.Close()
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Writes a "timestamp,errCode,message" line to PBSv12Message.log in the lcn folder. Line
    ''' breaks are removed and commas are turned into dashes so each line keeps exactly three
    ''' comma-separated fields.
    ''' </summary>
    Public Function prs_addMessageToLogFile(params As String) As String
        Try
            Dim fle As String = "PBSv12Message.log"

            Dim xD() As String = GenRpt.alphaX(params).Split("^")
            Dim lcn As String = xD(0)
            Dim errCode As String = xD(1)
            Dim MSG As String = xD(2).Replace(vbCr, "").Replace(vbLf, "").Replace(",", "-")
            Dim comma As String = ","

            Dim lcnFle As String = lcn & "\" & fle
            Dim fs As FileStream = New System.IO.FileStream(lcnFle, System.IO.FileMode.Append, System.IO.FileAccess.Write, System.IO.FileShare.ReadWrite)
            Using fs
                Dim sw As StreamWriter = New StreamWriter(fs)
                sw.WriteLine(Now.ToString("dd/MM/yyyy HH:mm") & comma & errCode & comma & MSG)
                sw.Flush()
                sw.Close()
            End Using

            Dim fsize As New System.IO.FileInfo(lcnFle)
            ' Bytes are divided by 1024 and then by 1000, so rotation starts above 10,240,000
            ' bytes. For example, 11,000,000 bytes gives 10.74 and the file is renamed.
            Dim flenkb As Double = fsize.Length / 1024 / 1000
            If flenkb > 10 Then
                ' The archive name uses the day, month name and year with slashes removed. If that
                ' name already exists, the current Ticks value is appended to keep it unique.
                Dim nfle As String = "PBSv12Message_" & Now.ToString("dd/MMM/yyyy").Replace("/", "") & ".log"
                If IO.File.Exists(lcn & "\" & nfle) Then
                    nfle = nfle.Replace(".log", "_" & Now.Ticks & ".log")
                End If
                IO.File.Move(lcn & "\" & fle, lcn & "\" & nfle)
            End If

            Return ""
        Catch ex As Exception
            Return "!" & ex.Message
        End Try
    End Function

    ''' <summary>
    ''' Renames the current PBSv12Message.log to a dated archive name whatever its size, so the next
    ''' message starts a new file. It still needs three "^" fields in params, or indexing throws.
    ''' </summary>
    Public Function prs_deleteLogFile(params As String) As String
        Try
            Dim fle As String = "PBSv12Message.log"
            Dim nfle As String = "PBSv12Message_" & Now.ToString("dd/MMM/yyyy").Replace("/", "") & ".log"
            Dim xD() As String = GenRpt.alphaX(params).Split("^")
            Dim lcn As String = xD(0)
            Dim errCode As String = xD(1)
            Dim MSG As String = xD(2).Replace(vbCr, "").Replace(vbLf, "")

            If IO.File.Exists(lcn & "\" & fle) Then
                If IO.File.Exists(lcn & "\" & nfle) Then
                    nfle = nfle.Replace(".log", "_" & Now.Ticks & ".log")
                End If
                IO.File.Move(lcn & "\" & fle, lcn & "\" & nfle)
            End If

            Return ""
        Catch ex As Exception
            Return "!" & ex.Message
        End Try
    End Function

    ''' <summary>
    ''' Joins the sender and the message with "--" and writes them to the daily email log. "Success"
    ''' means only that params split into at least two fields.
    ''' </summary>
    Public Function prs_addToEmailLogFile(params As String) As String
        Try
            Dim xD() As String = GenRpt.alphaX(params).Split("^")
            Dim s1 As String = xD(0) 'Sender
            Dim m As String = xD(1)  'Message
            addToEmailLogFile(s1 & "--" & m)
            Return "Success"
        Catch ex As Exception
            Return "!" & ex.Message
        End Try
    End Function

    ''' <summary>
    ''' The first "~" field of the GenRpt.alphaX output, lowercased, picks the handler, and the full
    ''' params text is passed on unchanged. "sendsms" and "getprice" share smsSendMessage, with True
    ''' for a price request. Any other name returns "".
    ''' </summary>
    Public Function prs_SMSWebService(ByVal params As String) As String
        Try
            Dim rptName As String = LCase(GenRpt.alphaX(params).Split("~")(0))
            Dim xResult As String = ""
            If rptName = "getstats" Then
                xResult = smsGetStats(params)
            ElseIf rptName = "sendsms" Then
                xResult = smsSendMessage(params, False)
            ElseIf rptName = "getprice" Then
                xResult = smsSendMessage(params, True)
            ElseIf rptName = "getbalance" Then
                xResult = smsGetAccountInfo(params)
            End If
            Return xResult
        Catch ex As Exception
            Return "!" & ex.Message
        End Try
    End Function
End Class
