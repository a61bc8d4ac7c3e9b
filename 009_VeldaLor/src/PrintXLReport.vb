' Turns positional string-array commands into spreadsheet, PDF or XPS report files in
' exportFolder, then opens them or tells the host about them. processReport picks a builder from
' the first array element. Each builder reads its parameters by position, deletes any older file
' with the target name, has the GenerateXLReport instance build a workbook, and saves it in the
' format the report type selects. It then either raises CPEvents for the host or launches the file
' itself. Generator progress is relayed through the same event. Builders return "" on success and
' a string starting with "!" on failure. Option Compare Text makes plain string comparisons here
' case-insensitive.
Option Compare Text

Imports System.Data.OleDb
Imports System.Data.Odbc
Imports System.IO
Imports FentaZa
Imports RalreNor
Imports System.Net.Mail

Public Class PrintXLReport
    ''' <summary>
    ''' Declared WithEvents so DataCallResult can handle its Report_Progress event through a Handles
    ''' clause.
    ''' </summary>
    Private WithEvents GenXLRpt As New GenerateXLReport
    ''' <summary>
    ''' Mail sender used only by emailReport.
    ''' </summary>
    Private prs As New PeachReportService
    ''' <summary>
    ''' One channel for all host notifications; the payload is "progress~label~text",
    ''' "error:message", "previewPDF:name" or "previewXLS:name".
    ''' </summary>
    Public Event CPEvents(ByVal Status As String)
    Private _PDFBytes() As Byte
    ''' <summary>
    ''' Holds the joined parameter array from the most recent createXLReport call.
    ''' </summary>
    Private parentParams As String

    Public Property PDFByteArray() As Byte()
        Get
            Return _PDFBytes
        End Get
        Set(ByVal value As Byte())
            _PDFBytes = value
        End Set
    End Property

    ''' <summary>
    ''' An empty localFolder leaves the shared GlobalSettings.storeFolder unchanged, so every
    ''' instance shares whichever folder was set last.
    ''' </summary>
    Public Sub New(Optional ByVal localFolder As String = "")
        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        If localFolder > "" Then
            GlobalSettings.storeFolder = localFolder
        End If
    End Sub
    ''' <summary>
    ''' Matches the command word in element 0 case-insensitively; an unrecognised command returns ""
    ''' and builds nothing. The rest of the array is handed to the builder unchanged.
    ''' </summary>
    Public Function processReport(ByVal jsString() As String) As String
        processReport = ""
        If LCase(jsString(0)) = "printxlsreport" Then
            processReport = createXLReport(jsString)

        ElseIf LCase(jsString(0)) = "sql_output" Then
            processReport = createSQLtoXLReport(jsString)

        ElseIf LCase(jsString(0)) = "mobilereport" Then
            processReport = createMobileXLReport(jsString)

        ElseIf LCase(jsString(0)) = "string_output" Then
            processReport = createStringDataToXLReport(jsString)
        End If
    End Function

    ''' <summary>
    ''' Element 0 is the command word; elements 1 to 18 are the positional options read below.
    ''' </summary>
    Public Function createXLReport(ByVal jsString() As String) As String
        parentParams = String.Join("~", jsString.ToArray)
        Dim useActiveScreenFields As Boolean
        Dim rSource As String = ""
        Dim rSkeleton As String = ""
        Dim rFilename As String = ""
        Dim onScreenFlag As Boolean = False
        Dim rPreview As Boolean = False
        Dim rPrint As Boolean = False
        Dim rPDFIdent As String = ""
        Dim rDisplay As Boolean = False
        Dim rPrint_Deliveries As Boolean = False
        Dim rPrint_Invoices As Boolean = False
        Dim rPrint_Remittance As Boolean = False
        Dim rPrint_Statements As Boolean = False
        Dim rPageSetting As String = ""
        Dim size As Integer = 2
        Dim rOrientation As String = ""
        Dim rprogLBL As String = ""
        Dim rFinal As String = "XLS"
        Dim rGroupBy As String = ""
        Dim rSortBy As String = ""
        Dim gparams As String() = jsString
        ' Uses VB's implicit String-to-Boolean conversion, whereas the flags at 8 and 11 to 15 go
        ' through xTrue and accept words such as "no".
        useActiveScreenFields = gparams.GetValue(1)
        rSource = gparams.GetValue(2)
        rSkeleton = gparams.GetValue(3)
        ' Backticks and carets in the incoming skeleton stand for "<" and "&" and are restored
        ' before use.
        rSkeleton = rSkeleton.Replace("`", "<").Replace("^", "&")
        rFilename = gparams.GetValue(4)
        ' size selects the output: 0 for XPS, 1 for PDF, 2 for spreadsheet.
        size = gparams.GetValue(5)
        rOrientation = gparams.GetValue(6)
        rPageSetting = gparams.GetValue(7)
        rPrint = xTrue(gparams.GetValue(8))
        ' Preview is always passed as False, whatever the caller sends.
        rPreview = False
        rPDFIdent = gparams.GetValue(10)
        rPrint_Deliveries = xTrue(gparams.GetValue(11))
        rPrint_Invoices = xTrue(gparams.GetValue(12))
        rPrint_Remittance = xTrue(gparams.GetValue(13))
        rPrint_Statements = xTrue(gparams.GetValue(14))
        rDisplay = xTrue(gparams.GetValue(15))
        rprogLBL = gparams.GetValue(16)
        rGroupBy = gparams.GetValue(17)
        rSortBy = gparams.GetValue(18)
        ' onScreenFlag is set only when printing is requested.
        If rPrint Then
            onScreenFlag = True
        End If

        Dim fExists As String = rSource
        ' The display name is the text after the first "|" in the source; path and wildcard
        ' characters are turned into spaces so the name is a single file in exportFolder.
        Dim fName As String = fExists.Split("|")(1)
        fName = fName.Replace("\", " ").Replace("*", " ").Replace("/", " ").Replace(":", " ")
        If size = 0 Then fName = fName & ".xps"
        If size = 1 Then fName = fName & ".pdf"
        If size = 2 Then fName = fName & ".xls"
        fName = exportFolder & "\" & Trim(fName)

        ' If the old file cannot be deleted, a "being used by another process" message becomes a
        ' prompt to close the file. Any other error is shown as is, and the method returns "!".
        If IO.File.Exists(fName) Then
            Try
                File.Delete(fName)
            Catch ex As Exception
                If InStr(ex.Message.ToString, "because it is being used by another process.", CompareMethod.Text) > 0 Then
                    MsgBox("Close " & fName & " first...", vbExclamation)
                Else
                    MsgBox(ex.Message, vbExclamation)
                End If
                Return "!"
            End Try
        End If

        Dim xDS = GenXLRpt.GenerateXLData(useActiveScreenFields, rSource, rSkeleton, rFilename, size, rOrientation, rPageSetting, rPrint, rPreview, rPDFIdent, rPrint_Deliveries, rPrint_Invoices, rPrint_Remittance, rPrint_Statements, rDisplay, rprogLBL, rGroupBy, rSortBy)
        ' Generator failures are passed back to the caller without a message box, unlike the other
        ' builders.
        If Mid(xDS.xResult, 1, 1) = "!" Then
            Return xDS.xResult
        End If
        If size = 0 Then rFinal = "XPS"
        If size = 1 Then rFinal = "PDF"
        If size = 2 Then rFinal = "XLS"

        Dim filename As String = rSource
        If InStr(rSource, "|", CompareMethod.Text) > 0 Then
            filename = rSource.Split("|")(1)
        End If
        filename = filename.Replace("\", " ").Replace("*", " ").Replace("/", " ").Replace(":", " ")

        If UCase(rFinal) = "PDF" Then
            ' The host receives the progress label from element 16 together with the stage text.
            RaiseEvent CPEvents("progress~" & rprogLBL & "~Generating PDF...")
            Dim fullFilePath As String = exportFolder & "\" & Trim(filename & ".pdf")
            Try
                xDS.xEF.Save(fullFilePath)
            Catch ex As Exception
                RaiseEvent CPEvents("error:" & ex.Message)
                Return "!"
            End Try
            RaiseEvent CPEvents("previewPDF:" & Trim(filename))
        End If

        If UCase(rFinal) = "XLS" Then
            RaiseEvent CPEvents("progress~" & rprogLBL & "~Generating XLS...")
            Dim fullFilePath As String = exportFolder & "\" & Trim(filename & ".xlsx")
            ' An existing .xlsx is not overwritten; the tick count is appended instead, for
            ' example "Sales" becomes "Sales_638…", and the preview event carries the suffixed
            ' name.
            If IO.File.Exists(fullFilePath) Then
                filename = filename & "_" & Now.Ticks
                fullFilePath = exportFolder & "\" & Trim(filename & ".xlsx")
            End If
            Try
                xDS.xEF.Save(fullFilePath)
            Catch ex As Exception
                RaiseEvent CPEvents("error:" & ex.Message)
                Return "!"
            End Try
            ' The host is given only the bare name without folder or extension, so it must rebuild
            ' the path from exportFolder.
            RaiseEvent CPEvents("previewXLS:" & Trim(filename))
        End If

        ' Only the XPS output is opened directly here; PDF and XLS are left to the host through
        ' CPEvents.
        If rFinal = "XPS" Then
            Dim fullFilePath As String = exportFolder & "\" & Trim(filename & ".xps")
            Try
                xDS.xEF.Save(fullFilePath)
            Catch ex As Exception
                If InStr(ex.Message.ToString, "because it is being used by another process.", CompareMethod.Text) > 0 Then
                    MsgBox("Close " & Trim(filename) & ".xps first...", vbExclamation)
                Else
                    MsgBox(ex.Message, vbExclamation)
                End If
                Return "!"
            End Try
            Dim startInfo = New ProcessStartInfo()
            Dim shellPath As String = Trim(fullFilePath)
            With startInfo
                .FileName = shellPath.Trim
                .WindowStyle = ProcessWindowStyle.Maximized
            End With
            Process.Start(startInfo)
        End If
        Return ""
    End Function

    ''' <summary>
    ''' Elements: 1 source table (optionally "x|name"), 2 encoded skeleton, 3 file name, 4 render
    ''' flag, 5 report type (0 XPS, 1 PDF, 2 XLSX), 6 user id.
    ''' </summary>
    Function createSQLtoXLReport(ByVal jsString() As String) As String
        Dim sourceTbl As String = ""
        Dim rSkeleton As String = ""
        Dim rFilename As String = ""
        Dim printFlag As String = ""
        Dim renderFlag As Boolean = False
        Dim reportType As Integer = 2
        Dim userID As String = ""
        Dim rFinal As String = "XLS"

        Dim gparam As String() = jsString
        sourceTbl = gparam.GetValue(1)
        rSkeleton = gparam.GetValue(2)
        rSkeleton = rSkeleton.Replace("`", "<").Replace("^", "&")
        rFilename = gparam.GetValue(3)
        ' Converted implicitly from the string element, so it must be text VB accepts as a
        ' Boolean.
        renderFlag = gparam.GetValue(4)
        reportType = gparam.GetValue(5)
        printFlag = ""
        userID = gparam.GetValue(6)

        Dim fName As String = sourceTbl
        If InStr(sourceTbl, "|", CompareMethod.Text) > 0 Then
            fName = sourceTbl.Split("|")(1)
        End If
        fName = fName.Replace("\", " ").Replace("*", " ").Replace("/", " ").Replace(":", " ")
        If reportType = 0 Then fName = fName & ".xps"
        If reportType = 1 Then fName = fName & ".pdf"
        ' The extension here matches the format saved below, so the same path is both cleared and
        ' written.
        If reportType = 2 Then fName = fName & ".xlsx"

        Dim xlFilePath As String = exportFolder & "\" & Trim(fName)
        If IO.File.Exists(xlFilePath) Then
            Try
                File.Delete(xlFilePath)
            Catch ex As Exception
                If InStr(ex.Message.ToString, "because it is being used by another process.", CompareMethod.Text) > 0 Then
                    MsgBox("Close " & xlFilePath & " first...", vbExclamation)
                Else
                    MsgBox(ex.Message, vbExclamation)
                End If
                Return "!"
            End Try
        End If

        ' The database name "pbs.mdb" is fixed here rather than taken from the parameters.
        Dim xDS = GenXLRpt.GenerateSQLOutput(sourceTbl, rSkeleton, rFilename, renderFlag, reportType, userID, "pbs.mdb", "", False)
        If Mid(xDS.xResult, 1, 1) = "!" Then
            ' Unlike createXLReport, failures are shown to the user as well as returned.
            MsgBox(xDS.xResult, vbExclamation)
            Return xDS.xResult
        End If

        If reportType = 0 Then rFinal = "XPS"
        If reportType = 1 Then rFinal = "PDF"
        If reportType = 2 Then rFinal = "XLS"

        'check for PDF...
        If UCase(rFinal) = "PDF" Then

            Try
                xDS.xEF.Save(xlFilePath)
            Catch ex As Exception
                If InStr(ex.Message.ToString, "because it is being used by another process.", CompareMethod.Text) > 0 Then
                    MsgBox("Close " & Trim(xlFilePath) & " first...", vbExclamation)
                Else
                    MsgBox(ex.Message, vbExclamation)
                End If
                Return "!"
            End Try

            Dim startInfo = New ProcessStartInfo()
            Dim shellPath As String = Trim(xlFilePath)
            With startInfo
                .FileName = shellPath.Trim
                .WindowStyle = ProcessWindowStyle.Maximized
            End With
            Process.Start(startInfo)
        End If

        'check for XLS
        If UCase(rFinal) = "XLS" Then

            Try
                ' Saved explicitly as XLSX through the GemBox save options instead of relying on
                ' the file extension.
                xDS.xEF.Save(Trim(xlFilePath), GemBox.Spreadsheet.SaveOptions.XlsxDefault)
            Catch ex As Exception
                If InStr(ex.Message.ToString, "because it is being used by another process.", CompareMethod.Text) > 0 Then
                    MsgBox("Close " & Trim(xlFilePath) & " first...", vbExclamation)
                Else
                    MsgBox(ex.Message, vbExclamation)
                End If
                Return "!"
            End Try

            Dim startInfo = New ProcessStartInfo()
            Dim shellPath As String = Trim(xlFilePath)
            With startInfo
                .FileName = "excel.exe"
                ' Excel's /r switch opens the workbook read-only, and the quotes keep paths with
                ' spaces as one argument.
                .Arguments = "/r " & Chr(34) & shellPath.Trim & Chr(34)
                .WindowStyle = ProcessWindowStyle.Maximized
            End With
            Process.Start(startInfo)
        End If

        'check for XPS
        If rFinal = "XPS" Then

            Try
                xDS.xEF.Save(Trim(xlFilePath))
            Catch ex As Exception
                If InStr(ex.Message.ToString, "because it is being used by another process.", CompareMethod.Text) > 0 Then
                    MsgBox("Close " & Trim(xlFilePath) & " first...", vbExclamation)
                Else
                    MsgBox(ex.Message, vbExclamation)
                End If
                Return "!"
            End Try

            Dim startInfo = New ProcessStartInfo()
            Dim shellPath As String = Trim(xlFilePath)
            With startInfo
                .FileName = shellPath.Trim
                .WindowStyle = ProcessWindowStyle.Maximized
            End With
            Process.Start(startInfo)
        End If

        Return ""
    End Function

    ''' <summary>
    ''' Every element of jsString, including the command word at index 0, is passed on as the data
    ''' to lay out.
    ''' </summary>
    Function createStringDataToXLReport(ByVal jsString() As String) As String
        Dim sourceTbl As String = ""
        Dim rSkeleton As String = ""
        Dim rFilename As String = ""
        Dim printFlag As String = ""
        Dim renderFlag As Boolean = False
        ' reportType keeps its initial value of 2 in this method, so the name always gets ".xlsx"
        ' and only the spreadsheet branch runs.
        Dim reportType As Integer = 2
        Dim userID As String = ""
        Dim nextReport As String = ""
        Dim rFinal As String = "XLS"
        Dim execString As String
        Dim xDS = New Xitem
        xDS.xResult = "!No Routine detected"
        Dim xlFilePath As String = ""

        Dim gparam As String() = jsString
        sourceTbl = gparam.GetValue(1)
        Dim fName As String = sourceTbl
        If InStr(sourceTbl, "|", CompareMethod.Text) > 0 Then
            fName = sourceTbl.Split("|")(1)
        End If

        ' Here the path and wildcard characters are removed rather than turned into spaces, so
        ' "a/b" becomes "ab".
        fName = fName.Replace("\", "").Replace("*", "").Replace("/", "").Replace(":", "")

        If reportType = 0 Then fName = fName & ".xps"
        If reportType = 1 Then fName = fName & ".pdf"
        If reportType = 2 Then fName = fName & ".xlsx"

        xlFilePath = exportFolder & "\" & Trim(fName)
        If IO.File.Exists(xlFilePath) Then
            Try
                File.Delete(xlFilePath)
            Catch ex As Exception
                If InStr(ex.Message.ToString, "because it is being used by another process.", CompareMethod.Text) > 0 Then
                    MsgBox("Close " & xlFilePath & " first...", vbExclamation)
                Else
                    MsgBox(ex.Message, vbExclamation)
                End If
                Return "!"
            End Try
        End If

        ' The elements are rejoined with carriage returns, so the builder gets one line per
        ' element.
        execString = String.Join(vbCr, gparam)
        xDS = GenXLRpt.buildStringDataIntoDS(execString)
        If Mid(xDS.xResult, 1, 1) = "!" Then
            MsgBox(xDS.xResult, vbExclamation)
            Return xDS.xResult
        End If

        If reportType = 2 Then rFinal = "XLS"
        'check for XLS
        If UCase(rFinal) = "XLS" Then

            Try
                xDS.xEF.Save(Trim(xlFilePath))
            Catch ex As Exception
                If InStr(ex.Message.ToString, "because it is being used by another process.", CompareMethod.Text) > 0 Then
                    MsgBox("Close " & Trim(xlFilePath) & " first...", vbExclamation)
                Else
                    MsgBox(ex.Message, vbExclamation)
                End If
                Return "!"
            End Try

            Dim startInfo = New ProcessStartInfo()
            Dim shellPath As String = Trim(xlFilePath)
            With startInfo
                .FileName = "excel.exe"
                .Arguments = "/r " & Chr(34) & shellPath.Trim & Chr(34)
                .WindowStyle = ProcessWindowStyle.Maximized
            End With
            Process.Start(startInfo)
        End If

        Return ""
    End Function

    ''' <summary>
    ''' The whole array, command word included, is rejoined with "~" and parsed by the generator.
    ''' </summary>
    Public Function createMobileXLReport(ByVal jsString() As String) As String
        Dim execString As String = String.Join("~", jsString)
        Dim xDS = GenXLRpt.generateMobileReport(execString)
        If Mid(xDS.xResult, 1, 1) = "!" Then
            MsgBox(xDS.xResult, vbExclamation)
            Return xDS.xResult
        End If
        Dim rfilename As String = ""
        ' The output name comes from the active worksheet of the generated workbook, for example
        ' sheet "Stock" gives "Stock.xls".
        If rfilename = "" Then rfilename = xDS.xEF.Worksheets.ActiveWorksheet.Name & ".xls"
        If rfilename = "" Then rfilename = Now.Ticks

        Dim xlFilePath As String = exportFolder & "\" & Trim(rfilename)
        ' An older file with that name is deleted first, and a lock on it aborts with "!".
        If File.Exists(xlFilePath) Then
            Try
                IO.File.Delete(xlFilePath)
            Catch ex As Exception
                If InStr(ex.Message.ToString, "because it is being used by another process.", CompareMethod.Text) > 0 Then
                    MsgBox("Close " & xlFilePath & " first...", vbExclamation)
                Else
                    MsgBox(ex.Message, vbExclamation)
                End If
                Return "!"
            End Try
        End If

        Try
            xDS.xEF.Save(Trim(xlFilePath))
        Catch ex As Exception
            If InStr(ex.Message.ToString, "because it is being used by another process.", CompareMethod.Text) > 0 Then
                MsgBox("Close " & Trim(xlFilePath) & " first...", vbExclamation)
            Else
                MsgBox(ex.Message, vbExclamation)
            End If
            Return "!"
        End Try

        ' The saved workbook is opened read-only in Excel, the same way as the SQL and string
        ' reports.
        Dim startInfo = New ProcessStartInfo()
        Dim shellPath As String = Trim(xlFilePath)
        With startInfo
            .FileName = "excel.exe"
            .Arguments = "/r " & Chr(34) & shellPath.Trim & Chr(34)
            .WindowStyle = ProcessWindowStyle.Maximized
        End With
        Process.Start(startInfo)
        Return ""
    End Function

    ''' <summary>
    ''' Relays generator progress to the host as a CPEvents progress message, and shows failures in
    ''' a message box instead of forwarding them.
    ''' </summary>
    Private Sub DataCallResult(ByVal sender As Object, ByVal e As FentaZa.PBSEventArgs) Handles GenXLRpt.Report_Progress

        ' Either an unsuccessful call or data starting with "!" counts as an error.
        If Not e.DataSuccess Or Mid(e.Data, 1, 1) = "!" Then
            MsgBox("Error:" & e.DataFunction & " : " & e.Data)
            Return
        End If

        Dim rprogLBL As String = e.FormName
        Dim pVal As String = e.DataFunction
        ' Data is appended only when it reads as a positive number: "42" gives "function : 42",
        ' while "0" or plain text leaves just the function name.
        If Val(e.Data) > 0 Then
            pVal = pVal & " : " & e.Data

        End If
        RaiseEvent CPEvents("progress~" & rprogLBL & "~" & pVal)

    End Sub

    ''' <summary>
    ''' Every "emailreport~" in the joined string is removed, not just a leading one. String.Replace
    ''' matches exact case, so a differently cased command word stays in.
    ''' </summary>
    Public Function emailReport(ByVal jsString() As String) As String
        Dim vString As String = String.Join("~", jsString)
        vString = vString.Replace("emailreport~", "")
        ' The mail service's reply is returned to the caller unchanged.
        Dim msg As String = prs.prs_sendEmail(vString)
        Return msg
    End Function
    ''' <summary>
    ''' Reads s two characters at a time, puts "1" in front, subtracts 70 and emits that character
    ''' code; for example the pair "35" gives 135 − 70 = 65. An odd final character is read as a
    ''' single digit.
    ''' </summary>
    Public Function alphaX(ByVal s As String) As String
        Dim incrAmt As Integer
        Dim x As Integer
        Dim y As Integer
        Dim sRet As String
        sRet = ""
        incrAmt = 1
        For x = incrAmt To Len(s) Step 2
            y = Val("1" & Mid(s, x, 2)) - 70
            sRet = sRet & Chr(y)
        Next
        alphaX = sRet
    End Function
    ''' <summary>
    ''' Empty, Nothing, "0", "no" and "false" in any case and with surrounding spaces count as
    ''' False. Any other text, such as "yes", "1" or "N", counts as True.
    ''' </summary>
    Public Function xTrue(ByVal s) As Boolean
        ' Appending "" turns Nothing into an empty string before trimming.
        s = Trim(s & "")
        s = LCase(s)
        If s = "" Then Return False
        If s = "0" Then Return False
        If s = "no" Then Return False
        If s = "false" Then Return False
        Return True
    End Function
    ''' <summary>
    ''' Trims any value, including Nothing, to a string, and returns "" if the conversion throws.
    ''' </summary>
    Public Function xTrim(ByVal s) As String
        Dim sRet As String
        Try
            s = Trim(s & "")
            sRet = s
        Catch ex As Exception
            sRet = ""
        End Try
        Return sRet
    End Function
    ''' <summary>
    ''' Val reads only the leading number, so "12abc" gives 12 and text with no leading number gives
    ''' 0. A conversion error also yields 0.
    ''' </summary>
    Public Function xVal(ByVal s) As Double
        Dim sRet As Double
        Try
            s = Val(s & "")
            sRet = s
        Catch ex As Exception
            sRet = 0
        End Try
        Return sRet
    End Function
    Private Sub PrintXLReport_Load(sender As System.Object, e As System.EventArgs) Handles MyBase.Load

    End Sub
End Class
