' Plain stand-in for the report renderer behind Microsoft.Reporting.WinForms/WebForms: reads the .rdl it is given
' for its title and field names and writes them with the rows of its data sources into a simple PDF (or CSV text for "Excel").
Imports System.IO
Imports System.Text

Namespace Microsoft.Reporting

    ''' <summary>A named data source handed to a report (a DataTable or any list of rows).</summary>
    Public MustInherit Class DataSourceCore
        Public Property Name As String
        Public Property Value As Object
    End Class

    ''' <summary>What a local report holds: its definition, names and switches, and the plain renderer.</summary>
    Public MustInherit Class ReportCore
        Private definition As XDocument
        Private definitionPath As String
        Public Property ReportPath As String
        Public Property DisplayName As String
        Public Property EnableExternalImages As Boolean
        Public Property EnableHyperlinks As Boolean
        ''' <summary>Lets go of the loaded definition (the report holds nothing else).</summary>
        Public Sub Dispose()
            definition = Nothing
        End Sub

        Public Sub LoadReportDefinition(stream As Stream)
            definition = XDocument.Load(stream)
            definitionPath = ReportPath
        End Sub

        Public Sub LoadReportDefinition(reader As TextReader)
            definition = XDocument.Load(reader)
            definitionPath = ReportPath
        End Sub

        Public Sub Refresh()
        End Sub

        Protected Function CurrentDefinition() As XDocument
            ' The layout is read again when another report path has been set since.
            If ReportPath > "" AndAlso ReportPath <> definitionPath Then
                definition = XDocument.Load(File.OpenRead(ReportPath))
                definitionPath = ReportPath
            End If
            Return definition
        End Function

        ''' <summary>The title and the lines the renderer writes: per data source its name, the fields and one line per row.</summary>
        Friend Function RenderLines(sources As IEnumerable(Of DataSourceCore), ByRef title As String) As List(Of String)
            Dim rdl = CurrentDefinition()
            title = DisplayName
            If title = "" AndAlso ReportPath > "" Then title = Path.GetFileNameWithoutExtension(ReportPath)
            If title = "" Then title = "Report"
            Dim lines As New List(Of String)
            For Each src In sources
                Dim dt As DataTable = TryCast(src.Value, DataTable)
                If dt Is Nothing AndAlso TypeOf src.Value Is DataView Then dt = CType(src.Value, DataView).ToTable()
                If dt Is Nothing Then Continue For
                ' The fields the .rdl names for this data set; all columns when it names none.
                Dim fields As New List(Of String)
                If rdl IsNot Nothing Then
                    For Each ds In rdl.Descendants().Where(Function(e) e.Name.LocalName = "DataSet" AndAlso String.Equals(CStr(e.Attribute("Name")), src.Name, StringComparison.OrdinalIgnoreCase))
                        For Each f In ds.Descendants().Where(Function(e) e.Name.LocalName = "DataField")
                            If dt.Columns.Contains(f.Value) Then fields.Add(f.Value)
                        Next
                    Next
                End If
                If fields.Count = 0 Then fields.AddRange(dt.Columns.Cast(Of DataColumn).Select(Function(c) c.ColumnName))
                lines.Add(src.Name)
                lines.Add(String.Join(" | ", fields))
                For Each r As DataRow In dt.Rows
                    lines.Add(String.Join(" | ", fields.Select(Function(f) (r(f) & "").ToString())))
                Next
            Next
            Return lines
        End Function

        Protected Function RenderBytes(format As String, sources As IEnumerable(Of DataSourceCore), ByRef mimeType As String, ByRef extension As String) As Byte()
            Dim title As String = ""
            Dim lines = RenderLines(sources, title)
            If UCase(format) = "EXCEL" Then
                mimeType = "text/csv"
                extension = "csv"
                Return Encoding.UTF8.GetBytes(title & vbCrLf & String.Join(vbCrLf, lines.Select(Function(l) l.Replace(" | ", ","))) & vbCrLf)
            End If
            mimeType = "application/pdf"
            extension = "pdf"
            Return PlainPdf.Write(title, lines)
        End Function
    End Class

End Namespace
