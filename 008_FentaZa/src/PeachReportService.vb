' Builds report files on the server from RDL definitions. Each function gets a DataSet from
' GenRpt, loads the matching RDL file from the Reports folder under the application base directory
' and edits its XML in memory. It then binds every table as a report data source and renders with
' LocalReport to PDF (format 1) or Excel (format 2). The rendered bytes are written to the current
' HTTP response and also returned, while any error comes back as UTF-8 bytes of "!" followed by
' the message, the same marker GenRpt puts at the start of DataSetName. Option Compare Text makes
' the string comparisons and InStr calls here case-insensitive.
Option Compare Text
Imports System
Imports System.IO
Imports System.Xml
Imports System.Text
Imports System.Data.SqlClient
Imports System.Data
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.Web
Imports System.Web.HttpContext
Imports System.Web.HttpApplication
Imports System.Web.UI
Imports System.Web.UI.Page
Imports Microsoft.Reporting.WebForms
Imports GemBox.Spreadsheet

Partial Public Class PeachReportService
    Inherits Page

#Region " Reporting functions "
    ''' <summary>
    ''' Renders a general report from WhereSQL, the grouping and summary arguments and optional
    ''' wizard SQL, returning PDF or Excel bytes, Nothing for any other RptFormat, or "!"+message
    ''' bytes on failure.
    ''' </summary>
    Private Function GenerateReport(ByVal rptFile As String, ByVal WhereSQL As String, ByVal DBLocation As String, ByVal RptFormat As Integer, ByVal grp1 As String, ByVal grp2 As String, ByVal summ1 As Boolean, ByVal summ2 As Boolean, ByVal rptExtraOptions As String, ByVal wizardSQL As String) As Byte()
        Try
            Dim warnings() As Warning = Nothing
            Dim streamids() As String = Nothing
            Dim mimeType As String = Nothing
            Dim encodingName As String = Nothing
            Dim extension As String = Nothing
            Dim bytes As Byte() = Nothing

            Dim RootDirectory As String
            RootDirectory = AppDomain.CurrentDomain.BaseDirectory

            Dim PeachReport As New LocalReport
            Dim ds As New DataSet
            ' GenRpt signals failure with a DataSetName starting with "!". Rethrowing it sends
            ' that text to the Catch below, which returns it to the caller.
            ds = GenRpt.qryDataset(False, rptFile, WhereSQL, DBLocation, RptFormat, grp1, grp2, summ1, summ2, rptExtraOptions, wizardSQL)
            If Mid(ds.DataSetName, 1, 1) = "!" Then
                Throw New Exception(ds.DataSetName)
            End If

            Dim Xml As New XmlDocument
            ' A name that already contains ".rdl" is used as given; otherwise the extension is
            ' appended, so "stock" loads Reports/stock.rdl.
            If InStr(LCase(rptFile), ".rdl") > 0 Then
                Xml.Load(RootDirectory & "Reports/" & rptFile)
            Else
                Xml.Load(RootDirectory & "Reports/" & rptFile & ".rdl")
            End If

            ' These lists hold nodes of the loaded document, so setting a child's value below
            ' changes the XML that is serialized before rendering.
            Dim colColumn As XmlNodeList = Xml.GetElementsByTagName("TablixColumn")
            Dim ndeHi As XmlNodeList = Xml.GetElementsByTagName("InteractiveHeight")
            Dim xmlRowList As XmlNodeList = Xml.GetElementsByTagName("CellContents")

            ' For a wizard report, each non-empty headN field in the first row of the "wizardds"
            ' table sets TablixColumn N to 3.2cm. Index 0 is never touched, so head1 maps to the
            ' second column.
            If wizardSQL <> "" Then
                For x As Integer = 1 To 30
                    If ds.Tables("wizardds").Rows(0).Item("head" & x) <> "" Then
                        colColumn(x).ChildNodes.Item(0).ChildNodes.Item(0).Value = "3.2cm"
                    End If
                Next
            End If

            ' Only the first InteractiveHeight element is changed, and only when the definition
            ' has one.
            If ndeHi.Count > 0 Then
                ndeHi(0).ChildNodes.Item(0).Value = "16.5cm"
            End If

            Dim prdList As Boolean = False
            ' InStr without a compare argument follows Option Compare Text, so any casing of
            ' "prodcsgn.area" in WhereSQL matches.
            If InStr(WhereSQL, "prodcsgn.area") > 0 Then
                prdList = True
            Else
                prdList = False
            End If

            If prdList = False And LCase(Mid(rptFile, 1, 2)) = "p_" Then
            End If

            ' rptExtraOptions is split on "@": item 1 is the sort key and item 2 the
            ' include-non-stock flag, so "x@n@False" gives sort "n" and flag "False".
            If InStr(rptFile, "splist.rdl") > 0 Then
                Dim sortby As String = rptExtraOptions.Split("@")(1)
                Dim incnonstockprods As String = rptExtraOptions.Split("@")(2)

                ' Hiding a column moves its width into column 1 so the table width stays the same.
                ' Val reads the leading number, so "5cm" and "2.5cm" give "7.5cm" for column 1 and
                ' "0cm" for column 2.
                If incnonstockprods = False Then
                    'change tablix start to include the -4 to 10 steps
                    colColumn(1).ChildNodes.Item(0).ChildNodes.Item(0).Value = Val(colColumn(1).ChildNodes.Item(0).ChildNodes.Item(0).Value) + Val(colColumn(2).ChildNodes.Item(0).ChildNodes.Item(0).Value) & "cm"
                    colColumn(2).ChildNodes.Item(0).ChildNodes.Item(0).Value = "0cm"
                End If

                ' The same width merge is done for sort by name, folding column 3 into column 1.
                ' It runs after the step above, so column 1 can absorb both.
                If LCase(sortby) = "n" Then ' Name
                    colColumn(1).ChildNodes.Item(0).ChildNodes.Item(0).Value = Val(colColumn(1).ChildNodes.Item(0).ChildNodes.Item(0).Value) + Val(colColumn(3).ChildNodes.Item(0).ChildNodes.Item(0).Value) & "cm"
                    colColumn(3).ChildNodes.Item(0).ChildNodes.Item(0).Value = "0cm"
                End If
            End If

            PeachReport.ReportPath = String.Empty
            PeachReport.DisplayName = "Peach Report"
            ' The edited XML is serialized to UTF-8 and loaded through a stream, so the file on
            ' disk is unchanged and ReportPath stays empty.
            Dim byteArray As Byte() = Encoding.UTF8.GetBytes(Xml.OuterXml)
            Dim xmlString As New MemoryStream(byteArray)

            If RptFormat = 1 Then
                PeachReport.ReportPath = String.Empty
                PeachReport.DisplayName = "Peach Report"
                PeachReport.LoadReportDefinition(xmlString)
                PeachReport.Refresh()

                ' Each table is bound under its own TableName, so dataset names in the RDL must
                ' match the table names GenRpt produces.
                For x As Integer = 0 To ds.Tables.Count - 1
                    PeachReport.DataSources.Add(New ReportDataSource(ds.Tables(x).TableName, CType(ds.Tables(x), DataTable)))
                Next

                'export to PDF
                Dim devInfo As String = Nothing
                bytes = PeachReport.Render("PDF", devInfo, mimeType, encodingName, extension, streamids, warnings)

                ' Errors while writing to the HTTP response are swallowed, so the rendered bytes
                ' are still returned.
                Try
                    Response.ClearContent()
                    Response.ClearHeaders()
                    Response.ContentType = "application/pdf"
                    Response.BinaryWrite(bytes)

                Catch ex As Exception
                End Try
            End If

            ' Format 2 follows the PDF path but uses the EXCEL renderer. The literal ".xls" sits
            ' in the output extension argument, so the extension the renderer reports is not kept.
            If RptFormat = 2 Then
                PeachReport.ReportPath = String.Empty
                PeachReport.DisplayName = "Peach Report"
                PeachReport.LoadReportDefinition(xmlString)
                PeachReport.Refresh()

                For x As Integer = 0 To ds.Tables.Count - 1
                    PeachReport.DataSources.Add(New ReportDataSource(ds.Tables(x).TableName, CType(ds.Tables(x), DataTable)))
                Next

                'export to excel
                bytes = PeachReport.Render("EXCEL", Nothing, mimeType, encodingName, ".xls", streamids, warnings)

                Try
                    Response.ClearContent()
                    Response.ClearHeaders()
                    Response.ContentType = "application/vnd.ms-excel"
                    Response.BinaryWrite(bytes)


                Catch ex As Exception
                End Try
            End If
            ' bytes stays Nothing when RptFormat is neither 1 nor 2.
            Return bytes

        Catch ex As Exception
            ' Under Option Compare Text any non-empty message compares greater than "" and is
            ' returned prefixed by "!"; an empty message yields Nothing.
            If ex.Message.ToString > "" Then
                Return Encoding.UTF8.GetBytes("!" & ex.Message.ToString)
            Else
                Return Nothing
            End If
        End Try
    End Function

#End Region


    ''' <summary>
    ''' Holds the CSV made by the latest GenerateTransaction call that reached the attachment step.
    ''' A call that fails before that step leaves the previous value in place.
    ''' </summary>
    Private CSVAttachmentBytes() As Byte

    ''' <summary>
    ''' Renders one transaction chosen by TransID and CustSupp; serverIP is passed through to GenRpt
    ''' and to the CSV builder.
    ''' </summary>
    Public Function GenerateTransaction(ByVal rptFile As String, ByVal TransID As String, ByVal CustSupp As String, ByVal RptFormat As Integer, ByVal DBLocation As String, Optional ByVal incCSVAttachment As Boolean = False, Optional ByVal serverIP As String = "") As Byte()
        Try
            Dim warnings() As Warning = Nothing
            Dim streamids() As String = Nothing
            Dim mimeType As String = Nothing
            Dim encodingName As String = Nothing
            Dim extension As String = Nothing
            Dim bytes As Byte() = Nothing

            Dim RootDirectory As String
            RootDirectory = AppDomain.CurrentDomain.BaseDirectory

            Dim PeachReport As New LocalReport
            Dim ds As New DataSet
            ds = GenRpt.GenerateTransaction(rptFile, TransID, CustSupp, DBLocation, serverIP)
            If Mid(ds.DataSetName, 1, 1) = "!" Then
                Throw New Exception(ds.DataSetName)
            End If

            Dim Xml As New XmlDocument
            ' A name containing a backslash is read directly as a full file path. Other names
            ' resolve under Reports, with ".rdl" added when missing.
            If InStr(rptFile, "\") > 0 Then
                Xml.LoadXml(File.ReadAllText(rptFile))
            Else
                If InStr(LCase(rptFile), ".rdl") > 0 Then
                    Xml.Load(RootDirectory & "Reports/" & rptFile)
                Else
                    Xml.Load(RootDirectory & "Reports/" & rptFile & ".rdl")
                End If
            End If

            ' The two strings differ only in the spacing after commas, so both layouts of the
            ' payment-method Switch expression are found. Each is replaced by the plain pmtmethod
            ' field, which leaves the code value itself in the report.
            Dim stringFind As String = "=Switch(First(Fields!pmtmethod.Value, 'pbstrans') = '1','Cash', First(Fields!pmtmethod.Value, 'pbstrans') = '2','EFTPos', First(Fields!pmtmethod.Value, 'pbstrans') = '3','BankCard', First(Fields!pmtmethod.Value, 'pbstrans') = '4','MasterCard', First(Fields!pmtmethod.Value, 'pbstrans') = '5','Visa', First(Fields!pmtmethod.Value, 'pbstrans') = '6', 'Amex/Other', First(Fields!pmtmethod.Value, 'pbstrans')  = '7','Direct Payment', First(Fields!pmtmethod.Value, 'pbstrans') = '8', 'Cheque',  First(Fields!pmtmethod.Value, 'pbstrans') = '9', 'Account')".Replace("'", """")
            Dim stringFind2 As String = "=Switch(First(Fields!pmtmethod.Value, 'pbstrans') = '1', 'Cash', First(Fields!pmtmethod.Value, 'pbstrans') = '2', 'EFTPos', First(Fields!pmtmethod.Value, 'pbstrans') = '3', 'BankCard', First(Fields!pmtmethod.Value, 'pbstrans') = '4', 'MasterCard', First(Fields!pmtmethod.Value, 'pbstrans') = '5', 'Visa', First(Fields!pmtmethod.Value, 'pbstrans') = '6', 'Amex/Other', First(Fields!pmtmethod.Value, 'pbstrans') = '7', 'Direct Payment', First(Fields!pmtmethod.Value, 'pbstrans') = '8', 'Cheque', First(Fields!pmtmethod.Value, 'pbstrans') = '9', 'Account')".Replace("'", """")
            Dim replace As String = "=First(Fields!pmtmethod.Value, 'pbstrans')".Replace("'", """")
            ' Assigning InnerXml reparses the whole document, so the replacements are in place
            ' before the InteractiveHeight node is looked up below.
            Xml.InnerXml = Xml.InnerXml.Replace(stringFind, replace).Replace(stringFind2, replace)
            Xml.InnerXml = Xml.InnerXml.Replace("Report by Peach Software", "Powered by Peach Software")
            Dim ndeHi As XmlNodeList = Xml.GetElementsByTagName("InteractiveHeight")
            If ndeHi.Count > 0 Then
                ndeHi(0).ChildNodes.Item(0).Value = "16.5cm"
            End If

            PeachReport.ReportPath = String.Empty
            PeachReport.DisplayName = "View Transaction"
            Dim byteArray As Byte() = Encoding.UTF8.GetBytes(Xml.OuterXml)
            Dim xmlString As New MemoryStream(byteArray)

            Dim deviceInfo As String = ""
            PeachReport.ReportPath = String.Empty
            PeachReport.DisplayName = "Peach Report"
            PeachReport.LoadReportDefinition(xmlString)
            PeachReport.Refresh()

            For x As Integer = 0 To ds.Tables.Count - 1
                PeachReport.DataSources.Add(New ReportDataSource(ds.Tables(x).TableName, CType(ds.Tables(x), DataTable)))
            Next

            ' The CSV is built from the same DataSet after the data sources are bound and before
            ' rendering, so it is produced even when RptFormat is neither 1 nor 2.
            If incCSVAttachment = True Then
                'generate the CSV attachement at this point
                CSVAttachmentBytes = createCSVBytes(ds, TransID, CustSupp, DBLocation, serverIP)
            Else
                CSVAttachmentBytes = Nothing
            End If

            If RptFormat = 1 Then
                'export to PDF

                Dim devInfo As String = Nothing
                bytes = PeachReport.Render("PDF", devInfo, mimeType, encodingName, extension, streamids, warnings)

                Try
                    Response.ClearContent()
                    Response.ClearHeaders()
                    Response.ContentType = "application/pdf"
                    ' Inline disposition asks the browser to show the PDF instead of saving it,
                    ' and Content-Length is set from the rendered byte count.
                    Response.AddHeader("Content-Disposition", "inline; filename=test.pdf")
                    Response.AddHeader("Content-Length", bytes.Length)
                    Response.BinaryWrite(bytes)

                Catch ex As Exception
                End Try
            End If

            If RptFormat = 2 Then
                'export to excel
                bytes = PeachReport.Render("EXCEL", Nothing, mimeType, encodingName, ".xls", streamids, warnings)

                Try
                    Response.ClearContent()
                    Response.ClearHeaders()
                    Response.ContentType = "application/vnd.ms-excel"
                    Response.BinaryWrite(bytes)
                Catch ex As Exception
                End Try
            End If
            Return bytes


        Catch ex As Exception
            If ex.Message.ToString > "" Then

                Dim msg As String = ex.Message.ToString
                ' Only the second-level inner exception is appended, giving "message : inner-inner
                ' text". A first-level inner exception on its own is not included.
                If Not IsNothing(ex.InnerException) AndAlso Not IsNothing(ex.InnerException.InnerException) Then
                    msg = msg & " : " & ex.InnerException.InnerException.ToString
                End If

                Return Encoding.UTF8.GetBytes("!" & msg)
            Else
                Return Nothing
            End If
        End Try
    End Function

End Class
