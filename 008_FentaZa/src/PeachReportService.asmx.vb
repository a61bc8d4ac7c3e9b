' Turns one tilde-separated request string into a report email. The request may arrive plain,
' passed through GenRpt.alphaX, or Base64-encoded. Field 0 picks a branch: rdltrans (one or more
' transaction reports), rdlreport (one report), xlsreport (a GemBox workbook saved as PDF, XLSX or
' XPS) or msgonly (no attachment). Each branch reads its own fixed field positions, builds zero or
' more attachment byte arrays, and everything ends in emailReportBytes. Any string starting with
' "!" is an error and is returned at once. Option Compare Text makes every "=" string test here,
' including the "!" checks and branch names, case-insensitive.
Option Compare Text
Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Web.Script.Services
Imports System.Web.Script.Serialization
Imports System.Xml.Serialization
Imports System.IO
Imports System.IO.Compression
Imports System.Web
Imports System.Text
Imports System.Data
Imports System.Data.SqlClient
Imports System.Net.Http
Imports System.Runtime.Serialization.Formatters.Binary
Imports Microsoft.Reporting.WebForms
Imports PeachOnlineServer
Imports GemBox.Spreadsheet

Partial Public Class PeachReportService
    Inherits System.Web.UI.Page

#Region "Declarations"
#End Region

    Public Function prs_sendEmail(ByVal rqs As String) As String
        ' Logging is on only while the marker file exists in the application base directory, and
        ' every later log call checks this flag.
        Dim xLogMe As Boolean = False
        Dim debugLogFile As String = AppDomain.CurrentDomain.BaseDirectory & "\_createLogForDebug.txt"
        If File.Exists(debugLogFile) Then
            xLogMe = True
            addToLogFile("Send Email - Step 1: Log Detected")
        End If
        If xLogMe = True Then addToLogFile("Send Email - Step 2: Request received, length " & Len(rqs))
        Dim bAttachmentBytes As New List(Of Byte())
        Dim bAttachment As Byte() = Nothing
        ' CSVAttachmentBytes is a field of the class, not a local, so it is cleared at the start
        ' of each call instead of keeping a value from an earlier request.
        CSVAttachmentBytes = Nothing
        Dim bRunSQL As Boolean = False
        Dim rptOptions As String = ""
        Dim rptState As String = ""
        Dim rptPages As Integer = 0
        Dim rptReportNo As String = ""
        Dim rptGroupBy As String = ""
        Dim rptIncludeGroupValue As String = ""
        Dim UseLFont As Boolean = False
        Dim UseWFont As Boolean = False
        Dim xFunction As String = ""
        Dim rptObjName As String = ""
        Dim rptLogo As String = ""
        Dim rptWatermark As String = ""
        Dim rptReportList As String = ""
        Dim rptSettlementNumber As String = ""
        Dim rptDatabaseToUse As String = ""
        Dim LicensedUser As Boolean = False
        Dim PDFGo As Boolean = False
        Dim XLGo As Boolean = False
        Dim isAdmin As Boolean = False
        Dim dont_use_SQLID As Boolean = False
        Dim rptDatabase As String = ""
        Dim rptDescription As String = ""
        Dim rptFromDate As String = ""
        Dim rptToDate As String = ""
        Dim rptTillNo As String = ""
        Dim rptTransNo As String = ""
        Dim rptUsername As String = ""
        Dim rptPassword As String = ""
        Dim rptSqlUsername As String = ""
        Dim rptSqlPassword As String = ""
        Dim rptXLFileName As String = ""
        Dim rptGroupBreak As String = ""
        Dim rptKeepBlankSpace As Boolean = False
        Dim rptRunReportSQL As Integer = 0
        Dim rptUseSameFile As Boolean = False
        Dim rptScheduleDetail As String = ""
        Dim rptExtraCriteria As String = ""
        Dim ReportRowCount As String = ""
        Dim schJobId As String = ""
        Dim xResult As String

        Dim xCriteria As String()
        ' Mid returns the whole string when it is shorter than 300 characters, so a short
        ' all-digit request also goes through GenRpt.alphaX before being split.
        If IsNumeric(Mid(rqs, 1, 300)) Then
            xCriteria = GenRpt.alphaX(rqs).Split("~")
        Else
            xCriteria = rqs.Split("~")
        End If
        ' A single element means no "~" was found. The original rqs, not the alphaX output, is
        ' then read as Base64 of ASCII text and split again.
        If xCriteria.Length = 1 Then
            Dim b64Str As String = rqs
            Dim b64Byt As Byte() = Convert.FromBase64String(b64Str)
            Dim b64OString As String = System.Text.ASCIIEncoding.ASCII.GetString(b64Byt)
            xCriteria = b64OString.Split("~")
        End If
        ' get call
        xFunction = LCase(xCriteria.GetValue(0))

        If xFunction = "rdltrans" Then
            Try
                Dim xDebug As String = ""
                ' The debug copy replaces indices 12 to 14 (password and SQL credentials) with
                ' asterisks. For example, field 12 "secret" is logged as "******".
                If xLogMe = True Then xDebug = String.Join("~", xCriteria.Select(Function(v, i) If(i >= 12 AndAlso i <= 14, "******", v)))

                rptObjName = xCriteria.GetValue(1)
                rptReportList = xCriteria.GetValue(2)
                rptSettlementNumber = xCriteria.GetValue(3)
                ' These assignments rely on implicit conversion. Text that is not numeric or
                ' Boolean (e.g. "yes" at index 18) throws InvalidCastException, which this
                ' branch's Catch turns into an "!" reply.
                rptPages = xCriteria.GetValue(4)
                rptReportNo = xCriteria.GetValue(5)
                rptDescription = xCriteria.GetValue(6)
                rptFromDate = xCriteria.GetValue(7)
                rptToDate = xCriteria.GetValue(8)
                rptTillNo = xCriteria.GetValue(9)
                rptTransNo = xCriteria.GetValue(10)
                rptUsername = xCriteria.GetValue(11)
                rptPassword = xCriteria.GetValue(12)
                rptSqlUsername = xCriteria.GetValue(13)
                rptSqlPassword = xCriteria.GetValue(14)
                rptXLFileName = xCriteria.GetValue(15).Replace("{crlf}", vbCrLf)
                rptOptions = xCriteria.GetValue(16)
                ' Any ".xlsx" inside the options text is rewritten to ".xls" before it reaches the
                ' mailer.
                rptOptions = rptOptions.Replace(".xlsx", ".xls")
                rptGroupBreak = xCriteria.GetValue(17)
                rptKeepBlankSpace = xCriteria.GetValue(18)
                ' Val yields 0 for non-numeric text instead of throwing.
                rptRunReportSQL = Val(xCriteria.GetValue(19)) 'Runs FrontEnd DB Query which we will use as a Data Source
                rptUseSameFile = xCriteria.GetValue(20)
                rptScheduleDetail = xCriteria.GetValue(21)
                ReportRowCount = xCriteria.GetValue(22)
                schJobId = xCriteria.GetValue(23)

                If xLogMe = True Then addToLogFile("Send Email - Step 3: " & xDebug)
                ' A comma means several reports. Spaces are removed first, so "12, 15" becomes
                ' "12,15" and GenerateTransaction runs once for "12" and once for "15", each
                ' result going into the attachment list in order.
                If InStr(rptReportList, ",", CompareMethod.Text) > 0 Then
                    rptReportList = rptReportList.Replace(" ", "")
                    Dim rptCount As Integer = 0
                    Dim xReportX As String() = rptReportList.Split(",")
                    For rptCount = 0 To xReportX.Count - 1
                        bAttachment = GenerateTransaction(rptObjName, xReportX(rptCount), rptSettlementNumber, rptPages, rptReportNo, rptKeepBlankSpace, rptScheduleDetail)
                        If Not IsNothing(bAttachment) Then
                            ' The bytes are decoded only to test the first character. One failing
                            ' report aborts the whole email, even if earlier reports succeeded.
                            xResult = System.Text.Encoding.UTF8.GetString(bAttachment)
                            If Mid(xResult, 1, 1) = "!" Then Return xResult
                        End If
                        bAttachmentBytes.Add(bAttachment)
                    Next
                Else
                    ' The single result stays in bAttachment and is added to the list after the
                    ' branches.
                    bAttachment = GenerateTransaction(rptObjName, rptReportList, rptSettlementNumber, rptPages, rptReportNo, rptKeepBlankSpace, rptScheduleDetail)
                End If

                If xLogMe = True Then addToLogFile("Send Email - Step 4: Returned to Email")
            Catch ex As Exception
                If xLogMe = True Then addToLogFile("Send Email - Catch Error: !" & ex.Message)
                ' The exception text gets the same "!" prefix callers use to detect failure.
                Return "!" & ex.Message
            End Try

        ElseIf xFunction = "rdlreport" Then

            rptObjName = xCriteria.GetValue(1)
            rptState = xCriteria.GetValue(2)
            ' Backtick and caret in the state field are turned back into "<" and "&".
            rptState = rptState.Replace("`", "<").Replace("^", "&")
            rptReportNo = xCriteria.GetValue(3)
            ' Val is used here, so a bad page value becomes 0 rather than an exception.
            rptPages = Val(xCriteria.GetValue(4))
            rptLogo = xCriteria.GetValue(5)
            rptWatermark = xCriteria.GetValue(6)
            UseLFont = xCriteria.GetValue(7)
            UseWFont = xCriteria.GetValue(8)
            rptDatabaseToUse = xCriteria.GetValue(9)
            ' NextReport is always passed as an empty string from this method.
            Dim NextReport As String = ""

            rptDescription = xCriteria.GetValue(10)
            rptFromDate = xCriteria.GetValue(11)
            rptToDate = xCriteria.GetValue(12)
            rptTillNo = xCriteria.GetValue(13)
            rptTransNo = xCriteria.GetValue(14)
            rptUsername = xCriteria.GetValue(15)
            rptPassword = xCriteria.GetValue(16)
            rptSqlUsername = xCriteria.GetValue(17)
            rptSqlPassword = xCriteria.GetValue(18)
            rptXLFileName = xCriteria.GetValue(19).Replace("{crlf}", vbCrLf)
            rptOptions = xCriteria.GetValue(20)
            rptGroupBreak = xCriteria.GetValue(21)
            ' Index 22 is not read in this layout.
            rptRunReportSQL = Val(xCriteria.GetValue(23)) 'Runs FrontEnd DB Query which we will use as a Data Source
            rptUseSameFile = xCriteria.GetValue(24)
            rptScheduleDetail = xCriteria.GetValue(25)
            ReportRowCount = xCriteria.GetValue(26)
            schJobId = xCriteria.GetValue(27)

            ' This branch has no Try, so exceptions from GenerateReport leave the method rather
            ' than becoming "!" strings.
            bAttachment = GenerateReport(rptObjName, rptState, rptReportNo, rptPages, rptLogo, rptWatermark, UseLFont, UseWFont, rptDatabaseToUse, NextReport)

        ElseIf xFunction = "xlsreport" Then
            bRunSQL = xCriteria.GetValue(1)
            Dim xSQL As String = xCriteria.GetValue(2)

            rptState = xCriteria.GetValue(3)
            rptReportNo = xCriteria.GetValue(4)
            rptPages = xCriteria.GetValue(5)
            rptGroupBy = xCriteria.GetValue(6)
            rptIncludeGroupValue = xCriteria.GetValue(7)
            UseLFont = xCriteria.GetValue(8)
            UseWFont = xCriteria.GetValue(9)
            rptDatabaseToUse = xCriteria.GetValue(10)
            LicensedUser = xCriteria.GetValue(11)
            PDFGo = xCriteria.GetValue(12)
            XLGo = xCriteria.GetValue(13)
            isAdmin = xCriteria.GetValue(14)
            dont_use_SQLID = xCriteria.GetValue(15)
            ' Indices 16, 31 and 34 are not read in this layout.
            rptScheduleDetail = xCriteria.GetValue(17)
            rptDatabase = xCriteria.GetValue(18)
            rptDescription = xCriteria.GetValue(19)
            rptFromDate = xCriteria.GetValue(20)
            rptToDate = xCriteria.GetValue(21)
            rptTillNo = xCriteria.GetValue(22)
            rptTransNo = xCriteria.GetValue(23)
            rptUsername = xCriteria.GetValue(24)
            rptPassword = xCriteria.GetValue(25)
            rptSqlUsername = xCriteria.GetValue(26)
            rptSqlPassword = xCriteria.GetValue(27)
            rptXLFileName = xCriteria.GetValue(28)
            rptOptions = xCriteria.GetValue(29)
            rptGroupBreak = xCriteria.GetValue(30)
            rptRunReportSQL = Val(xCriteria.GetValue(32)) 'Runs FrontEnd DB Query which we will use as a Data Source
            rptUseSameFile = xCriteria.GetValue(33)
            ReportRowCount = xCriteria.GetValue(35)
            schJobId = xCriteria.GetValue(36)
            Dim OutRes As New Xitem
            ' rptExtraCriteria is still the empty string from its declaration at this point.
            OutRes = GenXLRpt.GenerateXLData(bRunSQL, xSQL, rptState, rptReportNo, rptPages, rptGroupBy, rptIncludeGroupValue, UseLFont, UseWFont, rptDatabaseToUse,
LicensedUser, PDFGo, XLGo, isAdmin, dont_use_SQLID, rptExtraCriteria, rptScheduleDetail, rptDatabase)
            xResult = OutRes.xResult
            ' An empty result also ends the call, unlike the other branches, which fall through to
            ' emailing.
            If Mid(xResult, 1, 1) = "!" Or xResult = "" Then
                Return xResult
            End If

            Using ms As MemoryStream = New MemoryStream()
                ' rptPages chooses the output format: 1 PDF, 2 XLSX, 0 XPS. Any other value leaves
                ' bAttachment Nothing, so the email is sent with no attachment.
                Select Case rptPages
                    Case 1 ' PDF
                        OutRes.xEF.Save(ms, SaveOptions.PdfDefault)
                        bAttachment = ms.ToArray()
                    Case 2 ' XL
                        OutRes.xEF.Save(ms, SaveOptions.XlsxDefault)
                        bAttachment = ms.ToArray()
                    Case 0 ' XPS
                        OutRes.xEF.Save(ms, SaveOptions.XpsDefault)
                        bAttachment = ms.ToArray()
                End Select
            End Using
        ElseIf xFunction = "msgonly" Then

            ' Field 1 is not read. This branch builds no attachment, so the mailer gets an empty
            ' list.
            rptDescription = xCriteria.GetValue(2)
            rptFromDate = xCriteria.GetValue(3)
            rptToDate = xCriteria.GetValue(4)
            rptTillNo = xCriteria.GetValue(5)
            rptTransNo = xCriteria.GetValue(6)
            rptUsername = xCriteria.GetValue(7)
            rptPassword = xCriteria.GetValue(8)
            rptSqlUsername = xCriteria.GetValue(9)
            rptSqlPassword = xCriteria.GetValue(10)
            rptXLFileName = xCriteria.GetValue(11).Replace("{crlf}", vbCrLf)
            ' Options are forced blank, so nothing from the request can add file options to a
            ' message-only email.
            rptOptions = ""
            rptGroupBreak = xCriteria.GetValue(13)
            rptRunReportSQL = Val(xCriteria.GetValue(15)) 'Runs FrontEnd DB Query which we will use as a Data Source
            rptUseSameFile = xCriteria.GetValue(16)
            ReportRowCount = xCriteria.GetValue(18)
            schJobId = xCriteria.GetValue(19)

        Else
            ' An unrecognised first field stops here, before anything is sent.
            Return "!No Function detected"
        End If

        ' This shared check covers the single-attachment paths. Binary files whose first byte is
        ' not "!" pass through untouched.
        If Not IsNothing(bAttachment) Then
            xResult = System.Text.Encoding.UTF8.GetString(bAttachment)
            If Mid(xResult, 1, 1) = "!" Then
                Return xResult
            End If
        End If
        ' The count test stops the multi-report path from adding its last bAttachment a second
        ' time. Nothing is added when no bytes were produced.
        If bAttachmentBytes.Count = 0 AndAlso Not IsNothing(bAttachment) Then bAttachmentBytes.Add(bAttachment)

        If xLogMe = True Then addToLogFile("Send Email - Stream ready for sending")

        ' Whatever emailReportBytes returns, error or not, is logged and passed straight back to
        ' the caller.
        xResult = emailReportBytes(bAttachmentBytes, rptDescription, rptFromDate, rptToDate, rptTillNo, rptTransNo, rptUsername, rptPassword, rptSqlUsername, rptSqlPassword, rptXLFileName, rptOptions, rptGroupBreak, rptPages, rptRunReportSQL, rptUseSameFile, schJobId, False, ReportRowCount, rptScheduleDetail)
        If xLogMe = True Then addToLogFile("Send Email - " & xResult)
        Return xResult
    End Function
End Class
