' Stand-in for GemBox.Spreadsheet (not served): the called members only, an in-memory workbook whose reading and
' writing of .xlsx/.xls files is handed to NPOI; a PDF save is the plain PDF writer (cell values as lines of text).
Imports System.Drawing
Imports System.IO
Imports NPOI.SS.UserModel
Imports NPOI.SS.Util

Namespace GemBox.Spreadsheet

    ''' <summary>Accepts the key it is given; it grants nothing beyond what NPOI does.</summary>
    Public NotInheritable Class SpreadsheetInfo
        Private Shared licenseKey As String
        ''' <summary>
        ''' The key is only stored and never checked, so this stub puts no limit on how many rows or
        ''' sheets a workbook may have, unlike GemBox, whose free key limits both.
        ''' </summary>
        Public Shared Sub SetLicense(key As String)
            licenseKey = key
        End Sub
    End Class

    Public Enum CellValueType
        Null
        Int
        [Double]
        [Boolean]
        [String]
        DateTime
    End Enum

    Public Enum HorizontalAlignmentStyle
        General
        Left
        Center
        Right
    End Enum

    Public Enum VerticalAlignmentStyle
        Top
        Center
        Bottom
    End Enum

    <Flags>
    Public Enum MultipleBorders
        None = 0
        Top = 1
        Bottom = 2
        Left = 4
        Right = 8
        Outside = 15
    End Enum

    Public Enum LineStyle
        None
        Thin
        Medium
        Thick
    End Enum

    Public Enum LengthUnit
        Point
        Pixel
        Millimeter
    End Enum

    Public Enum HeaderFooterFieldType
        PageNumber
        NumberOfPages
        [Date]
    End Enum

    Public Enum PanesState
        Frozen
    End Enum

    Public Enum PanePosition
        TopLeft
        BottomLeft
    End Enum

    Public Enum ViewType
        Normal
        PageLayout
    End Enum

    ''' <summary>Palette colour names; the numbers are Excel's palette indexes.</summary>
    Public Enum ColorName
        Grey = 22
        Grey25 = 22
        Grey50 = 23
        Black = 8
        White = 9
    End Enum

    Public Structure SpreadsheetColor
        Public ReadOnly Color As Color
        Public Sub New(c As Color)
            Color = c
        End Sub
        Public Shared Function FromName(name As ColorName) As SpreadsheetColor
            Select Case CInt(name)
                Case ColorName.Black : Return New SpreadsheetColor(Color.Black)
                Case ColorName.White : Return New SpreadsheetColor(Color.White)
                Case ColorName.Grey50 : Return New SpreadsheetColor(Color.Gray)
                Case ColorName.Grey25, 27 : Return New SpreadsheetColor(Color.Silver)
                Case 64 : Return New SpreadsheetColor(Color.Black)
                Case Else
                    Dim p = NPOI.HSSF.Util.HSSFColor.GetIndexHash()
                    If p.ContainsKey(CInt(name)) Then
                        Dim t = p(CInt(name)).GetTriplet()
                        Return New SpreadsheetColor(Color.FromArgb(t(0), t(1), t(2)))
                    End If
                    Return New SpreadsheetColor(Color.Black)
            End Select
        End Function
        Public Shared Widening Operator CType(c As Color) As SpreadsheetColor
            Return New SpreadsheetColor(c)
        End Operator
    End Structure

    Public Class LoadOptions
        Friend ReadOnly Xls As Boolean
        Private Sub New(xls As Boolean)
            Me.Xls = xls
        End Sub
        Public Shared ReadOnly Property XlsxDefault As New LoadOptions(False)
        Public Shared ReadOnly Property XlsDefault As New LoadOptions(True)
    End Class

    Public Class SaveOptions
        Friend ReadOnly Kind As String
        Private Sub New(kind As String)
            Me.Kind = kind
        End Sub
        Public Shared ReadOnly Property XlsxDefault As New SaveOptions("xlsx")
        Public Shared ReadOnly Property XlsDefault As New SaveOptions("xls")
        Public Shared ReadOnly Property PdfDefault As New SaveOptions("pdf")
        Public Shared ReadOnly Property XpsDefault As New SaveOptions("pdf")   ' the plain PDF writer stands in for XPS too
        Friend Shared Function ForFile(fileName As String) As SaveOptions
            Select Case LCase(Path.GetExtension(fileName & ""))
                Case ".xls" : Return XlsDefault
                Case ".pdf", ".xps" : Return PdfDefault
                Case Else : Return XlsxDefault
            End Select
        End Function
    End Class

    Public Class ExcelFont
        Friend _name As String, _size As Integer?, _weight As Integer?, _italic As Boolean?, _color As Color?
        Public Const NormalWeight As Integer = 400
        Public Const BoldWeight As Integer = 700
        Public Property Name As String
            Get
                Return If(_name, "Arial")
            End Get
            Set(value As String)
                _name = value
            End Set
        End Property
        ''' <summary>In twentieths of a point.</summary>
        Public Property Size As Integer
            Get
                Return If(_size, 200)
            End Get
            Set(value As Integer)
                _size = value
            End Set
        End Property
        Public Property Weight As Integer
            Get
                Return If(_weight, NormalWeight)
            End Get
            Set(value As Integer)
                _weight = value
            End Set
        End Property
        Public Property Italic As Boolean
            Get
                Return If(_italic, False)
            End Get
            Set(value As Boolean)
                _italic = value
            End Set
        End Property
        Public Property Color As SpreadsheetColor
            Get
                Return New SpreadsheetColor(If(_color, Global.System.Drawing.Color.Black))
            End Get
            Set(value As SpreadsheetColor)
                _color = value.Color
            End Set
        End Property
    End Class

    Public Class FillPattern
        Friend _color As Color?
        Public Sub SetSolid(color As SpreadsheetColor)
            _color = color.Color
        End Sub
    End Class

    Public Class CellBorders
        Friend sides As MultipleBorders, color As Color, style As LineStyle
        Public Sub SetBorders(borders As MultipleBorders, color As SpreadsheetColor, style As LineStyle)
            sides = sides Or borders
            Me.color = color.Color
            Me.style = style
        End Sub
    End Class

    ''' <summary>A cell's, column's or workbook's style; a property never set falls back to the column's, then the workbook's.</summary>
    Public Class CellStyle
        Public Property Font As New ExcelFont
        Public Property FillPattern As New FillPattern
        Public ReadOnly Property Borders As New CellBorders
        Friend _h As HorizontalAlignmentStyle?, _v As VerticalAlignmentStyle?, _wrap As Boolean?, _fmt As String
        Public Property HorizontalAlignment As HorizontalAlignmentStyle
            Get
                Return If(_h, HorizontalAlignmentStyle.General)
            End Get
            Set(value As HorizontalAlignmentStyle)
                _h = value
            End Set
        End Property
        Public Property VerticalAlignment As VerticalAlignmentStyle
            Get
                Return If(_v, VerticalAlignmentStyle.Bottom)
            End Get
            Set(value As VerticalAlignmentStyle)
                _v = value
            End Set
        End Property
        Public Property WrapText As Boolean
            Get
                Return If(_wrap, False)
            End Get
            Set(value As Boolean)
                _wrap = value
            End Set
        End Property
        Public Property NumberFormat As String
            Get
                Return If(_fmt, "General")
            End Get
            Set(value As String)
                _fmt = value
            End Set
        End Property
    End Class

    Public Class CellStyleCollection
        Public ReadOnly Property Normal As New CellStyle
    End Class

    Public Class ExcelCell
        Private _style As CellStyle
        Friend ReadOnly rowObj As ExcelRow
        Friend ReadOnly columnIndex As Integer
        Friend Sub New(row As ExcelRow, column As Integer)
            rowObj = row
            columnIndex = column
        End Sub
        Public Property Value As Object
        Public Property Formula As String
        Public ReadOnly Property Row As ExcelRow
            Get
                Return rowObj
            End Get
        End Property
        Friend ReadOnly Property HasStyle As Boolean
            Get
                Return _style IsNot Nothing
            End Get
        End Property
        Public Property Style As CellStyle
            Get
                If _style Is Nothing Then _style = New CellStyle
                Return _style
            End Get
            Set(value As CellStyle)
                _style = value
            End Set
        End Property
        Public ReadOnly Property ValueType As CellValueType
            Get
                Select Case True
                    Case Value Is Nothing OrElse TypeOf Value Is DBNull : Return CellValueType.Null
                    Case TypeOf Value Is String : Return CellValueType.String
                    Case TypeOf Value Is Boolean : Return CellValueType.Boolean
                    Case TypeOf Value Is Date : Return CellValueType.DateTime
                    Case TypeOf Value Is Integer OrElse TypeOf Value Is Short OrElse TypeOf Value Is Long : Return CellValueType.Int
                    Case Else : Return CellValueType.Double
                End Select
            End Get
        End Property
    End Class

    Public Class ExcelRow
        Friend ReadOnly cellList As New List(Of ExcelCell)
        Friend heightPoints As Double?
        Friend Sub New()
        End Sub
        ''' <summary>The cells from the first column to the last one used in this row.</summary>
        Public ReadOnly Property AllocatedCells As IList(Of ExcelCell)
            Get
                Return cellList
            End Get
        End Property
        Friend Function Cell(column As Integer) As ExcelCell
            While cellList.Count <= column
                cellList.Add(New ExcelCell(Me, cellList.Count))
            End While
            Return cellList(column)
        End Function
        Public Sub SetHeight(value As Double, unit As LengthUnit)
            Select Case unit
                Case LengthUnit.Pixel : heightPoints = value * 0.75
                Case LengthUnit.Millimeter : heightPoints = value * 72 / 25.4
                Case Else : heightPoints = value
            End Select
        End Sub
        ''' <summary>The row takes the height its text needs (the sheet's default).</summary>
        Public Sub AutoFit()
            heightPoints = Nothing
        End Sub
    End Class

    Public Class ExcelRowCollection
        Implements IEnumerable(Of ExcelRow)
        Friend ReadOnly list As New List(Of ExcelRow)
        Default Public ReadOnly Property Item(index As Integer) As ExcelRow
            Get
                Allocate(index)
                Return list(index)
            End Get
        End Property
        Friend Sub Allocate(index As Integer)
            While list.Count <= index
                list.Add(New ExcelRow)
            End While
        End Sub
        Public ReadOnly Property Count As Integer
            Get
                Return list.Count
            End Get
        End Property
        Public Sub Remove(index As Integer)
            If index < list.Count Then list.RemoveAt(index)
        End Sub
        Public Function GetEnumerator() As IEnumerator(Of ExcelRow) Implements IEnumerable(Of ExcelRow).GetEnumerator
            Return list.GetEnumerator()
        End Function
        Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return list.GetEnumerator()
        End Function
    End Class

    Public Class ExcelColumn
        Friend ReadOnly sheet As ExcelWorksheet
        Friend ReadOnly index As Integer
        Friend widthSet As Integer?
        Private _style As CellStyle
        Friend Sub New(sheet As ExcelWorksheet, index As Integer)
            Me.sheet = sheet
            Me.index = index
        End Sub
        ''' <summary>In 1/256 of a character's width.</summary>
        Public Property Width As Integer
            Get
                Return If(widthSet, 2340)
            End Get
            Set(value As Integer)
                widthSet = value
            End Set
        End Property
        Friend ReadOnly Property HasStyle As Boolean
            Get
                Return _style IsNot Nothing
            End Get
        End Property
        Public ReadOnly Property Style As CellStyle
            Get
                If _style Is Nothing Then _style = New CellStyle
                Return _style
            End Get
        End Property
        Public ReadOnly Property Cells As CellRange
            Get
                Return New CellRange(sheet, 0, index, Math.Max(0, sheet.Rows.Count - 1), index)
            End Get
        End Property
    End Class

    Public Class ExcelColumnCollection
        Implements IEnumerable(Of ExcelColumn)
        Private ReadOnly sheet As ExcelWorksheet
        Friend ReadOnly list As New List(Of ExcelColumn)
        Friend Sub New(sheet As ExcelWorksheet)
            Me.sheet = sheet
        End Sub
        Default Public ReadOnly Property Item(index As Integer) As ExcelColumn
            Get
                While list.Count <= index
                    list.Add(New ExcelColumn(sheet, list.Count))
                End While
                Return list(index)
            End Get
        End Property
        ''' <summary>The columns up to the last one used by a cell or given a width or style.</summary>
        Public ReadOnly Property Count As Integer
            Get
                Return Math.Max(list.Count, sheet.CalculateMaxUsedColumns())
            End Get
        End Property
        Public Function GetEnumerator() As IEnumerator(Of ExcelColumn) Implements IEnumerable(Of ExcelColumn).GetEnumerator
            Return Enumerable.Range(0, Count).Select(Function(i) Item(i)).GetEnumerator()
        End Function
        Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function
    End Class

    ''' <summary>A rectangle of cells, named as in "A1".</summary>
    Public Class CellRange
        Friend ReadOnly sheet As ExcelWorksheet
        Friend ReadOnly firstRow, firstColumn, lastRow, lastColumn As Integer
        Friend Sub New(sheet As ExcelWorksheet, r1 As Integer, c1 As Integer, r2 As Integer, c2 As Integer)
            Me.sheet = sheet : firstRow = r1 : firstColumn = c1 : lastRow = r2 : lastColumn = c2
        End Sub
        Default Public ReadOnly Property Item(row As Integer, column As Integer) As ExcelCell
            Get
                Return sheet.Rows(firstRow + row).Cell(firstColumn + column)
            End Get
        End Property
        Default Public ReadOnly Property Item(name As String) As ExcelCell
            Get
                Dim a As New CellReference(name)
                Return sheet.Rows(a.Row).Cell(a.Col)
            End Get
        End Property
        Public ReadOnly Property StartPosition As String
            Get
                Return New CellReference(firstRow, firstColumn).FormatAsString().Replace("$", "")
            End Get
        End Property
        Public Function GetSubrange(firstCell As String, lastCell As String) As CellRange
            Dim a As New CellReference(firstCell), b As New CellReference(lastCell)
            Return New CellRange(sheet, a.Row, a.Col, b.Row, b.Col)
        End Function
    End Class

    Public Class HeaderFooterSection
        ''' <summary>The section's text in Excel's header/footer codes (&amp;P, &amp;N, &amp;D).</summary>
        Public Property Content As String = ""
        Public Function Append(text As String) As HeaderFooterSection
            Content &= (text & "").Replace("&", "&&")
            Return Me
        End Function
        Public Function Append(text As String, font As ExcelFont) As HeaderFooterSection
            Content &= "&""" & font.Name & ",Regular""&" & (font.Size \ 20) & (text & "").Replace("&", "&&")
            Return Me
        End Function
        Public Function Append(field As HeaderFooterFieldType) As HeaderFooterSection
            Content &= If(field = HeaderFooterFieldType.PageNumber, "&P", If(field = HeaderFooterFieldType.NumberOfPages, "&N", "&D"))
            Return Me
        End Function
    End Class

    Public Class HeaderFooterSections
        Public ReadOnly Property LeftSection As New HeaderFooterSection
        Public ReadOnly Property CenterSection As New HeaderFooterSection
        Public ReadOnly Property RightSection As New HeaderFooterSection
    End Class

    Public Class HeaderFooterPage
        Public ReadOnly Property Header As New HeaderFooterSections
        Public ReadOnly Property Footer As New HeaderFooterSections
    End Class

    Public Class SheetHeaderFooter
        Public ReadOnly Property DefaultPage As New HeaderFooterPage
        ''' <summary>
        ''' FirstPage, AlignWithMargins and ScaleWithDoc are kept but never copied into a saved file
        ''' by NpoiWriter, unlike GemBox, which writes a separate first-page header and footer and
        ''' both flags; only DefaultPage reaches the sheet.
        ''' </summary>
        Public ReadOnly Property FirstPage As New HeaderFooterPage
        Public Property AlignWithMargins As Boolean
        Public Property ScaleWithDoc As Boolean
    End Class

    Public Class ExcelPrintOptions
        Public Property PrintGridlines As Boolean
        Public Property Portrait As Boolean = True
        Public Property HorizontalCentered As Boolean
        Public Property FitWorksheetWidthToPages As Integer
        Public Property LeftMargin As Double = 0.7
        Public Property RightMargin As Double = 0.7
    End Class

    Public Class ExcelViewOptions
        Public Property ShowGridLines As Boolean = True
        Public Property ShowZeroValues As Boolean = True
        ''' <summary>
        ''' ViewType is never written when saving in this stub, so a sheet set to PageLayout still
        ''' opens in normal view, unlike GemBox, which saves the chosen view.
        ''' </summary>
        Public Property ViewType As ViewType
    End Class

    Public Class WorksheetProtection
        Public Property AllowEditingObjects As Boolean
    End Class

    ''' <summary>Frozen panes: the rows above and columns left of the split stay in view.</summary>
    Public Class WorksheetPanes
        Friend ReadOnly columns, rows As Integer
        Public Sub New(state As PanesState, columnsLeft As Integer, rowsTop As Integer, topLeftCell As String, activePane As PanePosition)
            ' Only the split counts are kept: state, topLeftCell and activePane are ignored,
            ' unlike GemBox, which stores them. NpoiWriter always writes a freeze pane whose
            ' scroll position and active pane are left to NPOI.
            columns = columnsLeft
            rows = rowsTop
        End Sub
    End Class

    Public Class NamedRangeCollection
        Friend titleRow As Integer = -1, titleCount As Integer
        Friend printArea As CellRange
        Public Sub SetPrintTitles(row As ExcelRow, count As Integer)
            titleRow = printRows.list.IndexOf(row)
            titleCount = count
        End Sub
        Public Sub SetPrintArea(range As CellRange)
            printArea = range
        End Sub
        Friend printRows As ExcelRowCollection
    End Class

    Public Class ExcelWorksheet
        Public Property Name As String
        Public ReadOnly Property Rows As New ExcelRowCollection
        Public ReadOnly Property Columns As ExcelColumnCollection
        Public ReadOnly Property HeadersFooters As New SheetHeaderFooter
        Public ReadOnly Property PrintOptions As New ExcelPrintOptions
        Public ReadOnly Property ViewOptions As New ExcelViewOptions
        Public ReadOnly Property NamedRanges As New NamedRangeCollection
        Public ReadOnly Property ProtectionSettings As New WorksheetProtection
        Public Property Panes As WorksheetPanes
        Public Property [Protected] As Boolean
        Friend Sub New(name As String)
            Me.Name = name
            Columns = New ExcelColumnCollection(Me)
            NamedRanges.printRows = Rows
        End Sub
        Public ReadOnly Property Cells As CellRange
            Get
                Return New CellRange(Me, 0, 0, Math.Max(0, Rows.Count - 1), Math.Max(0, CalculateMaxUsedColumns() - 1))
            End Get
        End Property
        Public Function CalculateMaxUsedColumns() As Integer
            Return If(Rows.list.Count = 0, 0, Rows.list.Max(Function(r) r.cellList.Count))
        End Function
    End Class

    Public Class ExcelWorksheetCollection
        Implements IEnumerable(Of ExcelWorksheet)
        Friend ReadOnly list As New List(Of ExcelWorksheet)
        Public Function Add(name As String) As ExcelWorksheet
            Dim ws As New ExcelWorksheet(name)
            list.Add(ws)
            Return ws
        End Function
        Default Public ReadOnly Property Item(index As Integer) As ExcelWorksheet
            Get
                Return list(index)
            End Get
        End Property
        Default Public ReadOnly Property Item(name As String) As ExcelWorksheet
            Get
                Return list.First(Function(w) String.Equals(w.Name, name, StringComparison.OrdinalIgnoreCase))
            End Get
        End Property
        Public ReadOnly Property Count As Integer
            Get
                Return list.Count
            End Get
        End Property
        Public ReadOnly Property ActiveWorksheet As ExcelWorksheet
            Get
                ' The first sheet is always returned and cannot be changed, unlike GemBox, where
                ' the active worksheet is the one the file marks as active and can be set.
                Return list.FirstOrDefault()
            End Get
        End Property
        Public Function GetEnumerator() As IEnumerator(Of ExcelWorksheet) Implements IEnumerable(Of ExcelWorksheet).GetEnumerator
            Return list.GetEnumerator()
        End Function
        Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return list.GetEnumerator()
        End Function
    End Class

    Public Class ExcelFile
        Public ReadOnly Property Worksheets As New ExcelWorksheetCollection
        Public ReadOnly Property Styles As New CellStyleCollection

        Public Shared Function Load(fileName As String) As ExcelFile
            Using fs As New FileStream(fileName, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
                Return Load(fs, LoadOptions.XlsxDefault)
            End Using
        End Function

        Public Shared Function Load(fileName As String, options As LoadOptions) As ExcelFile
            ' options is ignored, and so is the XLSX option passed by the overload above:
            ' WorkbookFactory picks XLS or XLSX from the file's bytes. GemBox instead reads the
            ' file in the format the options name.
            Return Load(fileName)
        End Function

        ''' <summary>Reads every sheet's cell values (the format is found from the file's content).</summary>
        Public Shared Function Load(stream As Stream, options As LoadOptions) As ExcelFile
            ' Only cell values are read in this stub. A formula cell gives its cached result and
            ' no Formula. Styles, column widths, row heights, panes and print settings are
            ' dropped. GemBox loads all of these.
            Dim ef As New ExcelFile
            Dim wb = WorkbookFactory.Create(stream)
            For s As Integer = 0 To wb.NumberOfSheets - 1
                Dim sh = wb.GetSheetAt(s)
                Dim ws = ef.Worksheets.Add(sh.SheetName)
                For r As Integer = 0 To sh.LastRowNum
                    Dim row = sh.GetRow(r)
                    ws.Rows.Allocate(r)
                    If row Is Nothing OrElse row.LastCellNum <= 0 Then Continue For
                    For c As Integer = 0 To row.LastCellNum - 1
                        ws.Rows(r).Cell(c).Value = ReadValue(row.GetCell(c))
                    Next
                Next
            Next
            Return ef
        End Function

        Private Shared Function ReadValue(cell As ICell) As Object
            If cell Is Nothing Then Return Nothing
            Dim t = cell.CellType
            If t = NPOI.SS.UserModel.CellType.Formula Then t = cell.CachedFormulaResultType
            Select Case t
                Case NPOI.SS.UserModel.CellType.String : Return cell.StringCellValue
                Case NPOI.SS.UserModel.CellType.Boolean : Return cell.BooleanCellValue
                Case NPOI.SS.UserModel.CellType.Numeric
                    If DateUtil.IsCellDateFormatted(cell) Then Return cell.DateCellValue
                    Dim d = cell.NumericCellValue
                    If d = Math.Floor(d) AndAlso Math.Abs(d) < Integer.MaxValue Then Return CInt(d)
                    Return d
                Case Else : Return Nothing
            End Select
        End Function

        Public Sub Save(fileName As String)
            Save(fileName, SaveOptions.ForFile(fileName))
        End Sub

        Public Sub Save(fileName As String, options As SaveOptions)
            Using fs As New FileStream(fileName, FileMode.Create, FileAccess.Write)
                Save(fs, options)
            End Using
        End Sub

        Public Sub Save(response As System.Web.HttpResponse, fileName As String)
            Save(response, fileName, SaveOptions.ForFile(fileName))
        End Sub

        Public Sub Save(response As System.Web.HttpResponse, fileName As String, options As SaveOptions)
            Dim ms As New MemoryStream
            Save(ms, options)
            response.Clear()
            response.ContentType = If(options.Kind = "pdf", "application/pdf", If(options.Kind = "xls", "application/vnd.ms-excel", "application/vnd.openxmlformats-officedocument.spreadsheetml.sheet"))
            response.AddHeader("Content-Disposition", "attachment; filename=" & fileName)
            response.BinaryWrite(ms.ToArray())
        End Sub

        Public Sub Save(stream As Stream, options As SaveOptions)
            If options.Kind = "pdf" Then
                SavePdf(stream)
                Return
            End If
            Dim wb As IWorkbook = If(options.Kind = "xls", CType(New NPOI.HSSF.UserModel.HSSFWorkbook(), IWorkbook), New NPOI.XSSF.UserModel.XSSFWorkbook())
            Dim writer As New NpoiWriter(Me, wb)
            For Each ws In Worksheets
                writer.WriteSheet(ws)
            Next
            ' NPOI closes the stream it writes to; write to a copy so the caller's stream stays open.
            Dim ms As New MemoryStream
            wb.Write(ms)
            Dim bytes = ms.ToArray()
            stream.Write(bytes, 0, bytes.Length)
        End Sub

        ''' <summary>Plain stand-in: each sheet's name, then its rows of cell values as lines of text.</summary>
        Private Sub SavePdf(stream As Stream)
            Dim lines As New List(Of String)
            For Each ws In Worksheets
                lines.Add(ws.Name)
                For Each r In ws.Rows
                    lines.Add(String.Join("  ", r.cellList.Select(Function(c) (c.Value & "").ToString())))
                Next
            Next
            Dim bytes = PlainPdf.Write(If(Worksheets.Count > 0, Worksheets(0).Name, ""), lines)
            stream.Write(bytes, 0, bytes.Length)
        End Sub
    End Class

    ''' <summary>Copies the in-memory workbook into an NPOI workbook, sharing one NPOI style per distinct look.</summary>
    Friend Class NpoiWriter
        Private ReadOnly ef As ExcelFile
        Private ReadOnly wb As IWorkbook
        Private ReadOnly styles As New Dictionary(Of String, ICellStyle)
        Private ReadOnly fonts As New Dictionary(Of String, IFont)

        Friend Sub New(ef As ExcelFile, wb As IWorkbook)
            Me.ef = ef
            Me.wb = wb
        End Sub

        Friend Sub WriteSheet(ws As ExcelWorksheet)
            Dim sh = wb.CreateSheet(ws.Name)
            For r As Integer = 0 To ws.Rows.list.Count - 1
                Dim xr = ws.Rows.list(r)
                Dim row = sh.CreateRow(r)
                If xr.heightPoints.HasValue Then row.HeightInPoints = CSng(xr.heightPoints.Value)
                For c As Integer = 0 To xr.cellList.Count - 1
                    Dim xc = xr.cellList(c)
                    Dim col As ExcelColumn = If(c < ws.Columns.list.Count, ws.Columns.list(c), Nothing)
                    If xc.Value Is Nothing AndAlso Not xc.HasStyle AndAlso (col Is Nothing OrElse Not col.HasStyle) Then Continue For
                    Dim cell = row.CreateCell(c)
                    WriteValue(cell, xc)
                    cell.CellStyle = StyleFor(xc, col)
                Next
            Next
            For Each col In ws.Columns.list
                If col.widthSet.HasValue Then sh.SetColumnWidth(col.index, Math.Max(0, Math.Min(255 * 256, col.Width)))
            Next
            If ws.Panes IsNot Nothing Then sh.CreateFreezePane(ws.Panes.columns, ws.Panes.rows)
            sh.DisplayGridlines = ws.ViewOptions.ShowGridLines
            sh.DisplayZeros = ws.ViewOptions.ShowZeroValues
            sh.IsPrintGridlines = ws.PrintOptions.PrintGridlines
            sh.HorizontallyCenter = ws.PrintOptions.HorizontalCentered
            sh.PrintSetup.Landscape = Not ws.PrintOptions.Portrait
            If ws.PrintOptions.FitWorksheetWidthToPages > 0 Then
                sh.FitToPage = True
                sh.PrintSetup.FitWidth = CShort(ws.PrintOptions.FitWorksheetWidthToPages)
                sh.PrintSetup.FitHeight = 0
            End If
            sh.SetMargin(MarginType.LeftMargin, ws.PrintOptions.LeftMargin)
            sh.SetMargin(MarginType.RightMargin, ws.PrintOptions.RightMargin)
            Dim hf = ws.HeadersFooters.DefaultPage
            sh.Header.Left = hf.Header.LeftSection.Content
            sh.Header.Center = hf.Header.CenterSection.Content
            sh.Header.Right = hf.Header.RightSection.Content
            sh.Footer.Left = hf.Footer.LeftSection.Content
            sh.Footer.Center = hf.Footer.CenterSection.Content
            sh.Footer.Right = hf.Footer.RightSection.Content
            Dim nr = ws.NamedRanges
            If nr.titleRow >= 0 Then sh.RepeatingRows = New CellRangeAddress(nr.titleRow, nr.titleRow + Math.Max(1, nr.titleCount) - 1, -1, -1)
            If nr.printArea IsNot Nothing Then wb.SetPrintArea(wb.GetSheetIndex(sh), nr.printArea.firstColumn, nr.printArea.lastColumn, nr.printArea.firstRow, nr.printArea.lastRow)
            ' Protection is written with an empty password, and
            ' ProtectionSettings.AllowEditingObjects is never applied in this stub, unlike GemBox,
            ' which saves that permission with the sheet.
            If ws.Protected Then sh.ProtectSheet("")
        End Sub

        Private Sub WriteValue(cell As ICell, xc As ExcelCell)
            If xc.Formula > "" Then
                cell.SetCellFormula(xc.Formula.TrimStart("="c))
                Return
            End If
            Dim v = xc.Value
            Select Case xc.ValueType
                Case CellValueType.Null
                Case CellValueType.String : cell.SetCellValue(CStr(v))
                Case CellValueType.Boolean : cell.SetCellValue(CBool(v))
                Case CellValueType.DateTime : cell.SetCellValue(CDate(v))
                Case Else : cell.SetCellValue(Convert.ToDouble(v))
            End Select
        End Sub

        ' Each property: the cell's own, else the column's, else the workbook's Normal style.
        Private Function StyleFor(xc As ExcelCell, col As ExcelColumn) As ICellStyle
            Dim n = ef.Styles.Normal
            Dim cs = If(xc.HasStyle, xc.Style, Nothing)
            Dim ks = If(col IsNot Nothing AndAlso col.HasStyle, col.Style, Nothing)
            Dim chain = {cs, ks, n}
            Dim h = Pick(chain, Function(s) s._h, HorizontalAlignmentStyle.General)
            Dim v = Pick(chain, Function(s) s._v, VerticalAlignmentStyle.Bottom)
            Dim wrap = Pick(chain, Function(s) s._wrap, False)
            Dim fmt = If(cs?._fmt, If(ks?._fmt, If(n._fmt, "General")))
            Dim fill As Color? = If(cs?.FillPattern._color, ks?.FillPattern._color)
            Dim fName = If(cs?.Font._name, If(ks?.Font._name, If(n.Font._name, "Arial")))
            Dim fSize = Pick(chain, Function(s) s.Font._size, 200)
            Dim fWeight = Pick(chain, Function(s) s.Font._weight, ExcelFont.NormalWeight)
            Dim fItalic = Pick(chain, Function(s) s.Font._italic, False)
            Dim fColor = Pick(chain, Function(s) s.Font._color, Color.Black)
            Dim b = If(cs?.Borders, New CellBorders)
            Dim key = String.Join("|", h, v, wrap, fmt, If(fill.HasValue, fill.Value.ToArgb(), 0), fName, fSize, fWeight, fItalic, fColor.ToArgb(), b.sides, b.style, b.color.ToArgb())
            Dim st As ICellStyle = Nothing
            If styles.TryGetValue(key, st) Then Return st
            st = wb.CreateCellStyle()
            st.Alignment = If(h = HorizontalAlignmentStyle.Left, NPOI.SS.UserModel.HorizontalAlignment.Left, If(h = HorizontalAlignmentStyle.Center, NPOI.SS.UserModel.HorizontalAlignment.Center, If(h = HorizontalAlignmentStyle.Right, NPOI.SS.UserModel.HorizontalAlignment.Right, NPOI.SS.UserModel.HorizontalAlignment.General)))
            st.VerticalAlignment = If(v = VerticalAlignmentStyle.Top, NPOI.SS.UserModel.VerticalAlignment.Top, If(v = VerticalAlignmentStyle.Center, NPOI.SS.UserModel.VerticalAlignment.Center, NPOI.SS.UserModel.VerticalAlignment.Bottom))
            st.WrapText = wrap
            If fmt <> "General" Then st.DataFormat = wb.CreateDataFormat().GetFormat(fmt)
            If fill.HasValue Then
                st.FillPattern = NPOI.SS.UserModel.FillPattern.SolidForeground
                SetColor(st, fill.Value)
            End If
            Dim fkey = String.Join("|", fName, fSize, fWeight, fItalic, fColor.ToArgb())
            Dim font As IFont = Nothing
            If Not fonts.TryGetValue(fkey, font) Then
                font = wb.CreateFont()
                font.FontName = fName
                font.FontHeight = fSize
                font.IsBold = fWeight >= 600
                font.IsItalic = fItalic
                ' The font colour is always rounded to the nearest palette index, even in an XLSX
                ' workbook where the fill keeps its exact RGB, unlike GemBox, which stores a
                ' font's exact colour in XLSX files.
                font.Color = ColorIndex(fColor)
                fonts(fkey) = font
            End If
            st.SetFont(font)
            Dim bs = If(b.style = LineStyle.Thick, BorderStyle.Thick, If(b.style = LineStyle.Medium, BorderStyle.Medium, BorderStyle.Thin))
            If (b.sides And MultipleBorders.Top) <> 0 Then st.BorderTop = bs
            If (b.sides And MultipleBorders.Bottom) <> 0 Then st.BorderBottom = bs
            If (b.sides And MultipleBorders.Left) <> 0 Then st.BorderLeft = bs
            If (b.sides And MultipleBorders.Right) <> 0 Then st.BorderRight = bs
            styles(key) = st
            Return st
        End Function

        Private Shared Function Pick(Of T As Structure)(chain As CellStyle(), f As Func(Of CellStyle, T?), dflt As T) As T
            For Each s In chain
                If s IsNot Nothing AndAlso f(s).HasValue Then Return f(s).Value
            Next
            Return dflt
        End Function

        Private Sub SetColor(st As ICellStyle, c As Color)
            If TypeOf st Is NPOI.XSSF.UserModel.XSSFCellStyle Then
                CType(st, NPOI.XSSF.UserModel.XSSFCellStyle).SetFillForegroundColor(New NPOI.XSSF.UserModel.XSSFColor(New Byte() {c.R, c.G, c.B}))
            Else
                st.FillForegroundColor = ColorIndex(c)
            End If
        End Sub

        ' The nearest colour of the workbook's palette.
        Private Function ColorIndex(c As Color) As Short
            Dim best As Short = NPOI.HSSF.Util.HSSFColor.Black.Index, dist As Integer = Integer.MaxValue
            For Each kv In NPOI.HSSF.Util.HSSFColor.GetIndexHash()
                Dim t = kv.Value.GetTriplet()
                Dim d = (CInt(t(0)) - c.R) ^ 2 + (CInt(t(1)) - c.G) ^ 2 + (CInt(t(2)) - c.B) ^ 2
                If d < dist Then dist = d : best = CShort(kv.Key)
            Next
            Return best
        End Function
    End Class

End Namespace
