' Turns a DataTable into a formatted GemBox Excel workbook for a report, and builds an OR-joined
' SQL filter from a comma-separated list. exportDStoXLS writes three title rows, a heading row and
' one sheet row per table row. A hidden XLSDEF column picks each row's look, and column
' ExtendedProperties (ExcelAlignment, ExcelFormat, ExcelBorder, ExcelWidth) override the defaults.
' It then sets page setup, print area and headers/footers, and returns the workbook with a status
' text. Option Compare Text makes every string comparison here case-insensitive, so "h:" matches
' "H:" and "left" matches "Left".
Option Compare Text

Imports System.Data
Imports System.Data.SqlClient
Imports GemBox.Spreadsheet
Imports System.Web
Imports System.Web.UI.WebControls
Imports System.Drawing
Imports System.Linq

Partial Public Class GenerateXLReport


  ''' <summary>
  ''' Returns an Xitem whose xEF always holds the workbook, even after an error; xResult is
  ''' "Success" or "!" plus the exception message, so callers can test the leading "!". Only
  ''' RptFormat = 1 selects the coded header layout; any other value uses the plain appended header.
  ''' </summary>
  Public Function exportDStoXLS(ByVal dtData As DataTable, ByVal RptName As String, ByVal CompanyName As String, ByVal PBSDate As String, ByVal RptFilters As String, Optional ByVal RptFormat As Integer = 2) As FentaZa.Xitem

    Dim rslt As New FentaZa.Xitem
    ' dt indexes DataTable columns, while dx indexes sheet columns, which skip XLSDEF and so stay
    ' contiguous.
    Dim dt As Integer
    Dim dx As Integer
    SpreadsheetInfo.SetLicense("YOUR-LICENSE-KEY")

    Dim XLS As New ExcelFile
    Dim fontStyle As New Font_Style
    fontStyle.name = "Arial"
    fontStyle.size = 250.0
    fontStyle.weight = 200
    fontStyle.italic = False
    fontStyle.underline = False

    Dim subHeading1Style As New Font_Style
    subHeading1Style.name = "Arial"
    subHeading1Style.size = 220.0
    subHeading1Style.weight = 600
    subHeading1Style.italic = True
    subHeading1Style.underline = False

    Dim subHeading2Style As New Font_Style
    subHeading2Style.name = "Arial"
    subHeading2Style.size = 220.0
    subHeading2Style.weight = 400
    subHeading2Style.italic = True
    subHeading2Style.underline = False

    Dim RepNormalStyle As New Font_Style
    RepNormalStyle.name = "Arial"
    RepNormalStyle.size = 200.0
    RepNormalStyle.weight = 400
    RepNormalStyle.italic = False
    RepNormalStyle.underline = False

    Dim RepNormalStyle2 As New Font_Style
    RepNormalStyle2.name = "Arial"
    RepNormalStyle2.size = 200.0
    RepNormalStyle2.weight = 400
    RepNormalStyle2.italic = False
    RepNormalStyle2.underline = False

    Dim RepHeaderStyle As New Font_Style
    RepHeaderStyle.name = "Arial"
    RepHeaderStyle.size = 200.0
    RepHeaderStyle.weight = 600
    RepHeaderStyle.italic = False
    RepHeaderStyle.underline = False

    Try
      ' **** Setup the crud ****

      If PBSDate > "" Then
        ' The date gets its prefix once here, so the title row and the page header both show " as
        ' at: <date>"; an empty or Nothing date fails the test and stays empty.
        PBSDate = " as at: " & PBSDate
      End If
      ' GemBox font sizes are in twentieths of a point, so 200 is 10 pt and the 250 used below is
      ' 12.5 pt.
      XLS.Styles.Normal.Font.Size = 200
      XLS.Styles.Normal.Font.Color = ColorTranslator.FromHtml("#3c3c3c")

      '___________________________________________________________________________
      Dim rowCount As Integer
      Dim XLSheet As ExcelWorksheet
      ' Sheet names cannot contain these characters, so "/" becomes "&", the others are dropped
      ' and the result is cut to 30 characters, e.g. "Sales/Returns: Q1" becomes "Sales&Returns
      ' Q1".
      XLSheet = XLS.Worksheets.Add(Mid(RptName.Replace("/", "&").Replace("*", "").Replace("#", "").Replace(":", "").Replace("?", "").Replace("\", "").Replace("[", "").Replace("]", ""), 1, 30))
      Dim hf As SheetHeaderFooter = XLSheet.HeadersFooters
      ' Rows 0 to 2 hold company, report name and filters; row 3 is the heading row and data
      ' starts at row 4.
      rowCount = 3
      Dim xcell_1 As ExcelCell
      xcell_1 = XLSheet.Cells(0, 0)
      xcell_1.Value = CompanyName
      xcell_1.Style.Font.Color = Drawing.Color.DimGray
      xcell_1.Style.HorizontalAlignment = HorizontalAlignmentStyle.Left
      xcell_1.Style.Font.Size = fontStyle.size
      xcell_1.Style.Font.Weight = fontStyle.weight
      xcell_1 = XLSheet.Cells(1, 0)
      xcell_1.Value = RptName
      xcell_1.Style.Font.Color = Drawing.Color.DimGray
      xcell_1.Style.HorizontalAlignment = HorizontalAlignmentStyle.Left
      xcell_1.Style.Font.Size = fontStyle.size
      xcell_1.Style.Font.Weight = fontStyle.weight
      xcell_1 = XLSheet.Cells(2, 0)
      xcell_1.Value = RptFilters & " " & PBSDate
      xcell_1.Style.Font.Color = Drawing.Color.DimGray
      xcell_1.Style.HorizontalAlignment = HorizontalAlignmentStyle.Left
      xcell_1.Style.Font.Size = 220

      '___________________________________________________________________________
      rowCount = 3

      ' Rows are looked up by Item("XLSDEF") below, so the column must exist; an added column
      ' holds DBNull, which & "" turns into "", giving plain striped rows.
      If Not dtData.Columns.Contains("XLSDEF") Then
        dtData.Columns.Add("XLSDEF")
      End If
      dx = -1
      For dt = 0 To dtData.Columns.Count - 1
        If UCase(dtData.Columns(dt).ColumnName) <> "XLSDEF" Then
          dx = dx + 1
          Dim cell_1 As ExcelCell = XLSheet.Cells(rowCount, dx)
          cell_1.Style.WrapText = True
          cell_1.Row.AutoFit()
          cell_1.Style.VerticalAlignment = VerticalAlignmentStyle.Center
          cell_1.Style.FillPattern.SetSolid(ColorTranslator.FromHtml("#4c68a2"))
          cell_1.Style.Font.Color = Drawing.Color.White
          cell_1.Value = dtData.Columns(dt).ColumnName
          ' Two-letter headings are upper-cased, e.g. "id" becomes "ID".
          If cell_1.Value.length = 2 Then
            cell_1.Value = UCase(cell_1.Value)
          End If
          XLSheet.Columns(dx).Style.HorizontalAlignment = Gembox.Spreadsheet.HorizontalAlignmentStyle.Left
        End If
      Next

      ' Splits the panes after four rows with A5 as the first scrolling cell, so titles and
      ' headings stay visible while scrolling.
      XLSheet.Panes = New WorksheetPanes(PanesState.Frozen,
                                         0,
                                         rowCount + 1,
                                         "A" & Trim(Str(rowCount + 2)),
                                      PanePosition.BottomLeft)
      '___________________________________________________________________________


      Dim alignList As New List(Of Integer)
      Dim numericList As New List(Of Integer)
      ' maxLen is indexed by dt and holds the longest trimmed text, heading included. It is filled
      ' only per data row, so it stays 0 when the table has no rows; the widths below also take the
      ' heading's length.
      Dim maxLen(dtData.Columns.Count) As Integer
      ' Table row r goes to sheet row r + 4, e.g. the first data row lands on Excel row 5.
      For r = 0 To dtData.Rows.Count - 1
        dx = -1
        For dt = 0 To dtData.Columns.Count - 1
          If UCase(dtData.Columns(dt).ColumnName) <> "XLSDEF" Then
            If dtData.Columns(dt).ColumnName.Length > maxLen(dt) Then
              maxLen(dt) = dtData.Columns(dt).ColumnName.Length
            End If
            If Trim(dtData.Rows(r).Item(dt) & "").Length > maxLen(dt) Then
              maxLen(dt) = Trim(dtData.Rows(r).Item(dt) & "").Length
            End If
            dx = dx + 1
            Dim cell_1 As ExcelCell = XLSheet.Cells(r + rowCount + 1, dx)
            cell_1.Style.WrapText = False
            cell_1.Row.AutoFit()
            cell_1.Style.VerticalAlignment = VerticalAlignmentStyle.Center
            cell_1.Style.Font.Color = Drawing.Color.Black
            ' A blank marker gives alternate striping by row index (r = 0 WhiteSmoke, r = 1
            ' White); "H:" bolds the row, "S:" fills it light blue and "G:" uses the heading
            ' colours. Any other marker leaves the cell unfilled.
            If Trim(dtData.Rows(r).Item("XLSDEF") & "") = "" Then
              If r Mod 2 = 0 Then
                ' light grey tint
                cell_1.Style.FillPattern.SetSolid(Drawing.Color.WhiteSmoke)
              Else
                cell_1.Style.FillPattern.SetSolid(Drawing.Color.White)
              End If
            Else
              If Trim(dtData.Rows(r).Item("XLSDEF") & "") = "H:" Then
                ' bold font
                cell_1.Style.Font.Color = Drawing.Color.Black
                cell_1.Style.Font.Weight = 600
              End If
              If Trim(dtData.Rows(r).Item("XLSDEF") & "") = "S:" Then
                ' light blue fill
                cell_1.Style.FillPattern.SetSolid(ColorTranslator.FromHtml("#cde4f2"))
                cell_1.Style.Font.Color = Drawing.Color.Black
              End If
              If Trim(dtData.Rows(r).Item("XLSDEF") & "") = "G:" Then
                cell_1.Style.FillPattern.SetSolid(ColorTranslator.FromHtml("#4c68a2"))
                cell_1.Style.Font.Color = Drawing.Color.White
              End If
            End If
            ' String and DateTime values are written as trimmed text, Boolean as its raw value,
            ' and every other type takes the numeric path below.
            Dim dt_Type As String = dtData.Columns(dt).DataType.Name
            If dt_Type = "String" Or dt_Type = "DateTime" Then
              '_________________________________________________________
              cell_1.Value = Trim(dtData.Rows(r).Item(dt) & "")
            Else
              If dt_Type = "Boolean" Then
                cell_1.Value = dtData.Rows(r).Item(dt)
              Else
                ' An ExcelAlignment property sets the alignment per cell; without it the column
                ' index is queued so the whole column is right-aligned later, except column 0.
                If dtData.Columns(dt).ExtendedProperties("ExcelAlignment") > "" Then ' User ed prop 
                  If dtData.Columns(dt).ExtendedProperties("ExcelAlignment") = "Left" Then
                    cell_1.Style.HorizontalAlignment = HorizontalAlignmentStyle.Left
                  End If
                  If dtData.Columns(dt).ExtendedProperties("ExcelAlignment") = "Center" Then
                    cell_1.Style.HorizontalAlignment = HorizontalAlignmentStyle.Center
                  End If
                  If dtData.Columns(dt).ExtendedProperties("ExcelAlignment") = "Right" Then
                    cell_1.Style.HorizontalAlignment = HorizontalAlignmentStyle.Right
                  End If
                Else
                  If Not alignList.Contains(dt) And dt > 0 Then ' right align all but first col.
                    alignList.Add(dt)
                  End If
                End If
                If dtData.Columns(dt).ExtendedProperties("ExcelFormat") > "" Then ' User ed prop 
                  ' The value is formatted and then read back as a number, so the format only sets
                  ' rounding. Separators and currency symbols are read with the current culture.
                  cell_1.Value = readFormatted(Format(Val(dtData.Rows(r).Item(dt) & ""), dtData.Columns(dt).ExtendedProperties("ExcelFormat")))
                Else
                  ' Columns without ExcelFormat whose name does not contain "qty" are rounded to
                  ' two places and given a "#.00" column format later, e.g. 3.14159 becomes 3.14.
                  ' "qty" columns round to whole numbers, e.g. 7.6 becomes 8. Val reads only the
                  ' leading number and yields 0 for non-numeric text.
                  If InStr(LCase(dtData.Columns(dt).ColumnName), "qty") = 0 Then
                    cell_1.Value = Convert.ToDecimal(Format(Val(dtData.Rows(r).Item(dt) & ""), "#.#0"))
                    If Not numericList.Contains(dt) Then
                      numericList.Add(dt)
                    End If
                  Else
                    cell_1.Value = Val(Format(Val(dtData.Rows(r).Item(dt) & ""), "#"))
                  End If
                End If

              End If
            End If
            ' Only the exact value "BorderRight" (in any case) adds a thin light-grey right border
            ' to each data cell.
            If dtData.Columns(dt).ExtendedProperties("ExcelBorder") = "BorderRight" Then
              cell_1.Style.Borders.SetBorders(MultipleBorders.Right, SpreadsheetColor.FromName(ColorName.Grey25), LineStyle.Thin)
            End If
          End If
        Next
      Next

      ' For the title and heading rows (0 to 3), copies the fill and font of column 0 across the
      ' other columns so each band reads as one strip.
      For r = 0 To rowCount
        dx = 4

        For dt = 1 To dtData.Columns.Count - 1
          If UCase(dtData.Columns(dt).ColumnName) <> "XLSDEF" Then
            XLSheet.Cells(r, dt).Style.FillPattern = XLSheet.Cells(r, 0).Style.FillPattern
            XLSheet.Cells(r, dt).Style.Font = XLSheet.Cells(r, 0).Style.Font
          End If
        Next

      Next

      ' Column formats and alignment are applied once here from the lists collected during the row
      ' loop, not per cell.
      For rc = 0 To numericList.Count - 1
        XLSheet.Columns(numericList(rc)).Style.NumberFormat = "#.00"
      Next
      For rc = 0 To alignList.Count - 1
        XLSheet.Columns(alignList(rc)).Style.HorizontalAlignment = Gembox.Spreadsheet.HorizontalAlignmentStyle.Right
      Next
      ' Repeats the heading row at the top of each printed page.
      XLSheet.NamedRanges.SetPrintTitles(XLSheet.Rows(3), 1)
      XLSheet.PrintOptions.FitWorksheetWidthToPages = 1
      XLSheet.ViewOptions.ShowGridLines = False
      XLSheet.PrintOptions.PrintGridlines = False
      XLSheet.ViewOptions.ViewType = ViewType.Normal
      Dim orient As Boolean = True
      ' The count includes XLSDEF, so tables with more than seven columns in total print
      ' landscape.
      If dtData.Columns.Count > 7 Then
        orient = False
      End If
      XLSheet.PrintOptions.Portrait = orient
      XLSheet.PrintOptions.HorizontalCentered = True
      XLSheet.PrintOptions.LeftMargin = 0.3
      XLSheet.PrintOptions.RightMargin = 0.3
      ' The print area's end cell is the last column's letters plus a row number. If the second
      ' character is a letter (Val gives 0) the column has two letters, e.g. "AB1" gives "AB…";
      ' otherwise one, e.g. "C1" gives "C…".
      Dim rCell As String = XLSheet.Columns.Last().Cells.StartPosition & Trim(Str(XLSheet.Rows.Count + 1))
      If Val(Mid(rCell, 2, 1)) = 0 Then
        rCell = Mid(XLSheet.Columns.Last().Cells.StartPosition, 1, 2) & Trim(Str(XLSheet.Rows.Count + 1))
      Else
        rCell = Mid(XLSheet.Columns.Last().Cells.StartPosition, 1, 1) & Trim(Str(XLSheet.Rows.Count + 1))
      End If
      ' The print area starts at A4, the heading row, so the title rows print only through the
      ' page header.
      XLSheet.NamedRanges.SetPrintArea(XLSheet.Cells.GetSubrange("A" & Trim(Str(rowCount + 1)), rCell))

      ' This later assignment overrides the Normal view set above, so the sheet opens in page
      ' layout; zero values are shown blank.
      XLSheet.ViewOptions.ViewType = ViewType.PageLayout
      XLSheet.ViewOptions.ShowZeroValues = False

      ' Widths are in 1/256 of a character, so a longest value of 10 characters gives 4000. "name"
      ' or "desc" columns get 10000, "message" 15000, and column 0 always 6500; an ExcelWidth
      ' property replaces all of these.
      Dim colCount As Integer = XLSheet.CalculateMaxUsedColumns()

      Dim fld As String = ""
      For dt = 0 To colCount - 1
        If dtData.Columns(dt).ExtendedProperties("ExcelWidth") > "" Then ' User ed prop 
          XLSheet.Columns(dt).Width = Val(dtData.Columns(dt).ExtendedProperties("ExcelWidth"))
        Else
          XLSheet.Columns(dt).Width = Math.Max(maxLen(dt), dtData.Columns(dt).ColumnName.Length) * 400
          fld = LCase(dtData.Columns(dt).ColumnName)
          If fld = "name" Or InStr(fld, "desc") > 0 Then
            XLSheet.Columns(dt).Width = 50 * 200
          End If
          If fld = "message" Then
            XLSheet.Columns(dt).Width = 75 * 200
          End If
          If dt = 0 Then
            XLSheet.Columns(dt).Width = 6500
          End If
        End If
      Next

      Dim fontDetail As New ExcelFont()
      fontDetail.Size = 250
      fontDetail.Name = "Arial"
      ' Header/footer failures are only logged, and the workbook is still returned as "Success".
      Try

        ' Both the first page and every later page get "Printed <date>" at left and "Page n of m"
        ' at right.
        hf.FirstPage.Footer.LeftSection.Append("Printed ").Append(HeaderFooterFieldType.Date)
        hf.DefaultPage.Footer.LeftSection.Append("Printed ").Append(HeaderFooterFieldType.Date)
        hf.FirstPage.Footer.RightSection.Append("Page ").Append(HeaderFooterFieldType.PageNumber).Append(" of ").Append(HeaderFooterFieldType.NumberOfPages)
        hf.DefaultPage.Footer.RightSection.Append("Page ").Append(HeaderFooterFieldType.PageNumber).Append(" of ").Append(HeaderFooterFieldType.NumberOfPages)
        hf.AlignWithMargins = True
        hf.ScaleWithDoc = True
        If RptFormat = 1 Then
          hf.FirstPage.Header.CenterSection.Content = "&""Arial,Regular""&12&I" & CompanyName.Replace("&", "&&")
          hf.DefaultPage.Header.CenterSection.Content = "&""Arial,Regular""&12&I" & CompanyName.Replace("&", "&&")
          hf.FirstPage.Header.LeftSection.Content = "&""Arial,Regular""&12&I" & RptName.Replace("&", "&&") & vbNewLine & "&""Arial,Regular""&10&I" & RptFilters.Replace("&", "&&")
          hf.DefaultPage.Header.LeftSection.Content = "&""Arial,Regular""&12&I" & RptName.Replace("&", "&&") & vbNewLine & "&""Arial,Regular""&10&I" & RptFilters.Replace("&", "&&")
          If PBSDate > "" Then
            hf.FirstPage.Header.RightSection.Content = "&""Arial,Regular""&10&I" & PBSDate
            hf.DefaultPage.Header.RightSection.Content = "&""Arial,Regular""&10&I" & PBSDate
          End If
        Else
          ' Filters are cut to 200 characters and placed under the report name in the left
          ' section, in the 12.5 pt Arial fontDetail.
          Dim headerData As String = RptName
          If RptFilters > "" Then
            headerData = RptName & vbNewLine & Mid(RptFilters, 1, 200)
          End If
          hf.FirstPage.Header.CenterSection.Append(CompanyName)
          hf.DefaultPage.Header.CenterSection.Append(CompanyName)
          hf.FirstPage.Header.LeftSection.Append(headerData, fontDetail)
          hf.DefaultPage.Header.LeftSection.Append(headerData, fontDetail)
          If PBSDate > "" Then
            hf.FirstPage.Header.RightSection.Append(PBSDate)
            hf.DefaultPage.Header.RightSection.Append(PBSDate)
          End If

        End If
      Catch ex As Exception
        addToLogFile("Reports headerFooter error: " & ex.Message)
      End Try
      XLSheet.Protected = False
      XLSheet.ProtectionSettings.AllowEditingObjects = False
      rslt.xEF = XLS
      rslt.xResult = "Success"
      Return rslt

    Catch ex As Exception
      rslt.xEF = XLS
      rslt.xResult = "!" & ex.Message
      Return rslt
    End Try


  End Function

  ''' <summary>
  ''' Parses with the current culture and any number style, e.g. "1,234.50" gives 1234.5 under
  ''' en-US, where Val would stop at the comma and give 1. Val is the fallback, so unparsable text
  ''' gives 0.
  ''' </summary>
  Private Function readFormatted(ByVal s As String) As Double
    Dim v As Double
    If Double.TryParse(s, System.Globalization.NumberStyles.Any, System.Globalization.CultureInfo.CurrentCulture, v) Then
      Return v
    End If
    Return Val(s)
  End Function

  ''' <summary>
  ''' Builds a bracketed OR of equality tests with single quotes doubled. For example, "A,B'C" with
  ''' field "area" gives "(area = 'A' or area = 'B''C')". Items are not trimmed, and an empty list
  ''' still yields one empty item, giving "(area = '')".
  ''' </summary>
  Public Function extendCsgnArea(ByVal csgnArray, ByVal slqField) As String
    Dim csgnList As String = ""
    Dim chkArray() As String = csgnArray.split(",")
    For i As Integer = 0 To chkArray.Count - 1
      If csgnList > "" Then
        csgnList &= " or "
      End If
      csgnList &= slqField & " = '" & chkArray(i).Replace("'", "''") & "'"
    Next
    If csgnList > "" Then
      csgnList = "(" & csgnList & ")"
    End If
    Return csgnList
  End Function

End Class
