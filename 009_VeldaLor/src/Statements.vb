' Turns a tilde-delimited statement request into a printed, previewed or emailed customer
' statement. processStatement parses the parameter array, checks that the report file exists under
' storeFolder and records the printer and customer code in fields. It then either builds the
' statement data set and hands it to printReport, or passes the whole request string to the email
' service. printReport binds each data table to a local report and either prints the rendered PDF
' or, for previews, calls savePDF to write it under exportFolder and announces the file name
' through statementsEvent. Option Compare Text makes the string comparisons below
' case-insensitive.
Option Compare Text

Imports System.IO

Public Class Statements

    ''' <summary>
    ''' Raised with status strings: "progress~Generating Statement" before generation, and
    ''' "preview:" plus the exported file's base name after a preview PDF is written.
    ''' </summary>
    Public Event statementsEvent(ByVal Status As String)
    Private GenRpt As New FentaZa.GenerateReport
    Private prs As New FentaZa.PeachReportService
    Private pbsDB As String
    Private pboDB As String
    Private PbsvbFolder As String
    Private rdlFile As String = ""
    Private PreviewDoc As Boolean = False
    Private strPageType As String = "Portrait"
    Private parentParams As String = ""
    ''' <summary>
    ''' Set from the second request element by processStatement and read later by printReport to
    ''' choose the printer, so printReport depends on an earlier processStatement call.
    ''' </summary>
    Private PrinterName As String
    ''' <summary>
    ''' Customer code of the current request; printReport builds the preview file name from it.
    ''' </summary>
    Private currentCustCode As String
    ''' <summary>
    ''' Holds the last PDF rendered by savePDF, exposed through PDFByteArray.
    ''' </summary>
    Private _PDFBytes As Byte()

    Property PDFByteArray As Byte()
        Get
            Return _PDFBytes
        End Get
        Set(value As Byte())
            _PDFBytes = value
        End Set
    End Property

    ''' <summary>
    ''' A non-empty localFolder replaces storeFolder; an empty one leaves storeFolder as it was.
    ''' </summary>
    Public Sub New(Optional localFolder As String = "")
        ' This call is required by the Windows Form Designer.
        InitializeComponent()
        ' Add any initialization after the InitializeComponent() call.
        If localFolder > "" Then storeFolder = localFolder

    End Sub


    ''' <summary>
    ''' Returns "Success" after printing, "True" after a preview, the email service's reply for
    ''' other requests, or "!" followed by the error text when anything fails; errors are also shown
    ''' in a message box instead of being thrown to the caller.
    ''' </summary>
    Public Function processStatement(ByVal stmtParams() As String) As String

        Me.Cursor = Cursors.WaitCursor

        Try

            PrinterName = stmtParams(1)

            Dim PreviewOnly As Boolean = False

            If LCase(PrinterName) = "previewonly" Then PreviewOnly = True

            Dim sParams = String.Join("~", stmtParams)
            ' Mid is one-based, so starting at character 11 drops the first ten characters of the
            ' joined string; the next step removes the printer name and its separator, or drops
            ' one more character when there is no printer name.
            sParams = Mid(sParams, 11, sParams.Length)
            sParams = If(PrinterName = "", Mid(sParams, 2), sParams.Replace(PrinterName & "~", ""))

            Dim reportRDL As String = ""
            Dim CustID As String = ""
            Dim DateRng As String = ""
            Dim AsAtDate As String = ""
            Dim DetOverdue As Boolean = False
            Dim DetFuture As Boolean = False
            Dim detPaid As Boolean = False
            Dim doZeros As Boolean = False

            Dim EmailYN As String = ""
            Dim WhichEmail As String = ""
            Dim PrimaryEmail As String = ""
            Dim Email2 As String = ""
            Dim Email3 As String = ""
            Dim CustName As String = ""
            Dim FlgName As String = ""
            Dim ReportType As String = ""
            Dim DueDate As String = ""
            Dim MsgStr As String = ""
            Dim PlainMsgStr As String = ""
            Dim emailSubject As String = ""
            Dim DefaultEmlType As Integer = 0
            Dim alwaysAttachYN As Boolean = False
            Dim AlwaysAttachStmt As String = ""
            Dim EmailAddress As String = ""
            Dim AlwaysAttachAddress As String = ""
            Dim AttachAttachmentYN As Boolean = False

            ' Fields are positional: at least 25 are needed because index 24 is read. Fewer fields
            ' raise an index error, and text that CBool cannot convert raises a cast error; both
            ' end in the Catch. Index 8 is not read.
            Dim stmtArr As Array = sParams.Split("~")
            reportRDL = CStr(stmtArr(0))
            CustID = CStr(stmtArr(1))
            DateRng = CStr(stmtArr(2))
            AsAtDate = CStr(stmtArr(3))
            DetOverdue = CBool(stmtArr(4))
            DetFuture = CBool(stmtArr(5))
            detPaid = CBool(stmtArr(6))
            doZeros = CBool(stmtArr(7))
            EmailYN = DateRng
            WhichEmail = ""
            PrimaryEmail = CStr(stmtArr(9))
            Email2 = CStr(stmtArr(10))
            Email3 = CStr(stmtArr(11))
            CustName = CStr(stmtArr(12))
            FlgName = CStr(stmtArr(13))
            ReportType = CStr(stmtArr(14))
            DueDate = CStr(stmtArr(15))
            MsgStr = CStr(stmtArr(16).Replace("{crlf}", vbCrLf))
            emailSubject = CStr(stmtArr(17))
            PlainMsgStr = CStr(stmtArr(18))
            ' Val yields 0 for non-numeric text, so an unreadable email type becomes 0 instead of
            ' failing.
            DefaultEmlType = CInt(Val(stmtArr(19)))
            alwaysAttachYN = CBool(stmtArr(20))
            AlwaysAttachStmt = CStr(stmtArr(21))
            AlwaysAttachAddress = CStr(stmtArr(22))
            AttachAttachmentYN = CBool(stmtArr(23))
            EmailAddress = CStr(stmtArr(24))

            reportRDL = storeFolder & "\" & reportRDL
            ' The email service receives the full request with its first field, the report name,
            ' qualified by storeFolder.
            sParams = storeFolder & "\" & sParams

            If Not File.Exists(reportRDL) Then
                Throw New ArgumentException("!Report File Not Found: " & reportRDL)
            End If

            currentCustCode = CustID

            RaiseEvent statementsEvent("progress~Generating Statement")

            Dim ds As New DataSet
            ' A date-range field of **Print Statement** (in any case) or a preview request renders
            ' locally; every other request is emailed.
            If DateRng = "**Print Statement**" Or PreviewOnly Then
                ds = GenRpt.GenerateStatement(reportRDL, CustID, AsAtDate, DetOverdue, DetFuture, detPaid, doZeros, EmailAddress)
                ' GenerateStatement signals failure through a data set name starting with "!",
                ' which is rethrown so the Catch reports it.
                If Mid(ds.DataSetName, 1, 1) = "!" Then
                    Throw New Exception(ds.DataSetName)
                End If
                If PreviewOnly Then
                    ' printReport returns True, so a preview yields the string "True".
                    processStatement = CStr(printReport(ds, reportRDL, True))
                Else
                    printReport(ds, reportRDL, False)
                    processStatement = "Success"
                End If

            Else
                Dim retVal As String = ""
                retVal = prs.prs_emailStatement(sParams)

                processStatement = retVal
            End If

        Catch ex As Exception

            MsgBox(ex.Message, vbExclamation)
            processStatement = "!" & ex.Message
        Finally
            ' Runs on both success and failure, so the wait cursor is always reset.
            Me.Cursor = Cursors.Default
        End Try

    End Function

    Public Function printReport(ByVal ds As DataSet,
                                ByVal reportFileName As String, ByVal previewYN As Boolean)

        Dim component As [String]
        Dim table As DataTable
        Dim ReportViewer1 As New Microsoft.Reporting.WinForms.LocalReport()

        ' A bare name such as Stmt.rdl is looked up in storeFolder; any name containing a
        ' backslash is used as given.
        If InStr(reportFileName, "\") = 0 Then reportFileName = storeFolder & "\" & reportFileName

        If Not File.Exists(reportFileName) Then
            Throw New ArgumentException("!Report File Not Found: " & reportFileName)
        End If

        ReportViewer1.ReportPath = reportFileName

        table = New DataTable()
        ' Each table is registered under its lowercased name, so the report's data set names must
        ' match those lowercase names.
        For i = 0 To ds.Tables.Count - 1
            component = ds.Tables(i).TableName
            table = ds.Tables(i)
            ReportViewer1.DataSources.Add(New Microsoft.Reporting.WinForms.ReportDataSource(LCase(component), table))
        Next

        ' Printing renders to PDF bytes in memory. The PrinterName test keeps the default printer
        ' for an empty name or "." and otherwise uses the named printer. The document name strips
        ' folder and extension, e.g. C:\store\Stmt.rdl gives "FentaZa Stmt".
        If Not previewYN Then
            ' /* Assign Pdf-Print instance */
            Dim pdfPrint1 As New Winnovative.PdfPrint.PdfPrint()

            ' /* Pdf-Print License Key*/
            pdfPrint1.LicenseKey = GlobalPDFDocLicenseKey

            ' /* Print to the named printer*/
            If PrinterName > "." Then pdfPrint1.PrinterSettings.PrinterName = PrinterName

            ' /* Set margins in points*/
            pdfPrint1.DefaultPageSettings.Margins = New Drawing.Printing.Margins(10, 10, 10, 15)

            ' /* Set the document name */
            pdfPrint1.DocumentName = "FentaZa " & reportFileName.Split("\")(reportFileName.Split("\").Length - 1).Replace(".rdl", "").Replace(".RDL", "")

            ' /* Render the report as a pdf document */
            Dim pdfBytes As Byte() = ReportViewer1.Render(
        "PDF", "", Nothing, Nothing, Nothing, Nothing, Nothing)

            ' /* Send the pdf content to be printed */
            pdfPrint1.Print(pdfBytes)
        Else

            ' Spaces are stripped from the customer code to form the file name, e.g. "AB 12" gives
            ' AB12.pdf.
            Dim shortName = currentCustCode.Replace(" ", "")

            Dim exportFileFolder = exportFolder

            If Not Directory.Exists(exportFileFolder) Then
                Directory.CreateDirectory(exportFileFolder)
            End If

            Dim exportFileName As String = exportFileFolder & "\" & shortName & ".pdf"

            ' An existing file is not overwritten; the current tick count supplies a fresh name
            ' instead, and that name is the one the event reports.
            If File.Exists(exportFileName) Then
                shortName = Now.Ticks
                exportFileName = exportFileFolder & "\" & shortName & ".pdf"
            End If

            savePDF(ds, reportFileName, PreviewDoc, exportFileName)

            ' Listeners receive only the base name; the file itself is exportFolder\name.pdf.
            RaiseEvent statementsEvent("preview:" & shortName)

        End If

        Return True

    End Function

    ''' <summary>
    ''' Repeats printReport's data binding, then renders the PDF into _PDFBytes so that PDFByteArray
    ''' returns it afterwards, and writes it to fleName, replacing any file already there.
    ''' </summary>
    Public Function savePDF(ByVal ds As DataSet,
                                ByVal reportFileName As String, ByVal previewYN As Boolean, ByVal fleName As String)

        Dim component As [String]
        Dim table As DataTable
        Dim ReportViewer1 As New Microsoft.Reporting.WinForms.LocalReport()

        ReportViewer1.ReportPath = reportFileName

        table = New DataTable()
        For i = 0 To ds.Tables.Count - 1
            component = ds.Tables(i).TableName
            table = ds.Tables(i)
            ReportViewer1.DataSources.Add(New Microsoft.Reporting.WinForms.ReportDataSource(LCase(component), table))
        Next

        _PDFBytes = ReportViewer1.Render(
    "PDF", "", Nothing, Nothing, Nothing, Nothing, Nothing)

        IO.File.WriteAllBytes(fleName, _PDFBytes)

        Return True

    End Function

End Class
