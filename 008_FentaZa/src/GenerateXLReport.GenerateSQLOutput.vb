' Builds a one-sheet Excel workbook from the results of a SQL query run against a PBS database,
' either locally through NetObj.GetPBSData or on a remote server through NetObj.GetServerData.
' Before the main query runs, it checks a key and pin carried in serverIP against the Info table
' and the userlist table. It then lays out a three-line title, a styled column-header row and
' banded data rows, and sets freeze panes, print area, page setup, headers and footers. Option
' Compare Text makes every string comparison here case-insensitive, so checks such as "Descr" or
' "=null" match any casing. Failures are caught and reported through the returned Xitem rather
' than thrown.
Option Compare Text

#Region " Imports "


Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Data.OleDb
Imports Microsoft.VisualBasic.Strings
Imports System.IO.Path
Imports System.IO.FileStream
Imports System.IO.FileMode
Imports System.IO.FileAccess
Imports System.Math
Imports GemBox.Spreadsheet
Imports System.Net.Http

#End Region
Partial Public Class GenerateXLReport

    ''' <summary>
    ''' Returns an Xitem whose xEF holds the workbook and whose xResult is "Success", or "!"
    ''' followed by the error message. On failure, xEF still holds whatever was built before the
    ''' error.
    ''' </summary>
    Public Function GenerateSQLOutput(RptName As String, SQLQuery As String, DBLocation As String, isIE As Boolean, RptFormat As Integer, serverIP As String, Optional db As String = "pbs.mdb", Optional customFilterDisplay As String = "", Optional ShowCellBorders As Boolean = False) As Xitem
        Dim vResults As New Xitem
        Dim dt As New DataTable
        Dim dtHdr As New DataTable
        Dim ds As New DataSet
        Dim strFilters As String = ""

        Dim currentTimer As New Stopwatch
        Dim TimerList As New List(Of String)
        TimerList.Add("start")

        currentTimer.Start()

        ' The GemBox license is set before the ExcelFile is created and used.
        SpreadsheetInfo.SetLicense("YOUR-LICENSE-KEY")

        Dim xEF As New ExcelFile
        ' A subtitleHdr of 2 makes titleHdr 3, so sheet rows 0 to 2 hold the title lines, row 3
        ' holds the column headers and data starts on row 4.
        Dim subtitleHdr As Integer = 2
        Dim strSQL As String

        Try

            ' The key and pin live outside this method, so they are cleared first and values from
            ' an earlier call cannot carry over.
            validationKey = ""
            validationPinCode = ""

            ' serverIP may arrive as server@key@pin, and it is split so that serverIP keeps only
            ' the server part. If the value has an @ but fewer than three parts, the index throws
            ' and the Catch reports it. Unless bypassKeyValidation is set, a missing key or pin
            ' stops the report.
            Dim validationSQL As String = serverIP
            If validationSQL > "" AndAlso InStr(validationSQL, "@") > 0 Then
                Dim atSign() As Char = {"@"}
                serverIP = validationSQL.Split(atSign)(0)
                validationKey = validationSQL.Split(atSign)(1)
                validationPinCode = validationSQL.Split(atSign)(2)
            End If
            If (validationKey = "" Or validationPinCode = "") And Not bypassKeyValidation Then
                Throw New ArgumentException("Validation not provided")
            End If

            ' An empty db falls back to pbs.mdb, and db is the file the main query reads.
            If db = "" Then
                db = "pbs.mdb"
            End If
            ' When DBLocation names an .mdb file, the file name becomes db and its folder becomes
            ' rptLocation. For example, D:\data\\sales.mdb gives db sales.mdb and folder D:\data.
            ' Doubled backslashes are collapsed first so the split sees single separators.
            Dim rptLocation As String = DBLocation
            DBLocation = DBLocation.Replace("\\", "\")
            If InStr(Strings.LCase(DBLocation), ".mdb") > 0 Then
                Dim DBArray() As Char = {"\"}
                db = DBLocation.Split(DBArray)(DBLocation.Split(DBArray).Length - 1)
                rptLocation = DBLocation.Replace("\" & db, "")
            End If


            ' The Info row supplies the company name and PbsDate for the titles and also the value
            ' the key is checked against. It is always read from pbs.mdb, whatever db is.
            strSQL = "select name, pbsdate from info"

            Dim dsKey As New DataSet
            Dim dtKey As New DataTable

            If serverIP = "" Then
                dsKey = NetObj.GetPBSData(strSQL, "Info", rptLocation & "\pbs.mdb", "", 0, False, "", "", False, "")
            Else
                Dim reqstr = "f=getpbsdatadx&sql=" & fnWeb(strSQL) & "&lcn=" & rptLocation & "&db=pbs.mdb" & "&maxrec=" & "&typData=true&serverIP=&pagefield=&ownerlock=false"
                dsKey = NetObj.GetServerData(serverIP, reqstr)
            End If

            ' A DataSet whose name starts with "!" carries an error message from the data layer,
            ' so it is raised and the Catch returns it.
            If Mid(dsKey.DataSetName, 1, 1) = "!" Then
                Throw New Exception(dsKey.DataSetName)
            ElseIf dsKey.Tables.Count = 0 Then
                Throw New Exception(dsKey.DataSetName)
            End If

            dtHdr = dsKey.Tables(0).Copy

            If validationKey > "" And Not bypassKeyValidation Then

                ' Both sides keep only letters, digits, hyphens, slashes and dots. Only the first
                ' 20 characters of the company name take part, and the comparison ignores case.
                Dim sValidationKey = System.Text.RegularExpressions.Regex.Replace(validationKey, "[^A-Za-z0-9\-/.]", "")
                Dim sKey = System.Text.RegularExpressions.Regex.Replace(Mid(dtHdr.Rows(0).Item("Name"), 1, 20), "[^A-Za-z0-9\-/.]", "")

                If LCase(sValidationKey) <> LCase(sKey) Then
                    Throw New ArgumentException("Validation failed")
                End If

            End If

            ' pull in Key from Userlist
            Dim validationPinSQL As String = "Select value from userlist where field = 'option_reportpincode'"
            ' The pin setting must exist even when validation is bypassed, because an empty result
            ' stops the report either way.
            Dim dtPin As DataTable = Nothing
            If serverIP = "" Then
                dtPin = NetObj.GetPBSData(validationPinSQL, "userlist", rptLocation, "", 0, False, "", "", False, "").Tables(0)
            Else
                Dim reqstr = "f=getpbsdatadx&sql=" & fnWeb(validationPinSQL) & "&lcn=" & rptLocation & "&db=pbs.mdb" & "&maxrec=0" & "&typData=true&serverIP=&pagefield=&ownerlock=false"
                dtPin = NetObj.GetServerData(serverIP, reqstr).Tables(0)
            End If
            If dtPin.Rows.Count = 0 Then
                Throw New ArgumentException("Report Key not setup...")
            End If
            If validationPinCode > "" And Not bypassKeyValidation Then
                If LCase(validationPinCode) <> LCase(dtPin.Rows(0).Item("Value")) Then
                    Throw New ArgumentException("Validation Pin failed")
                End If
            End If

            currentTimer.Stop()
            TimerList.Add("info: " & currentTimer.ElapsedMilliseconds)
            currentTimer.Reset()
            currentTimer.Start()

            ' An equality test against null never matches in SQL, so = null is rewritten to is
            ' null. Spaces are removed only to detect it. For example, where x = null becomes
            ' where x is null.
            If InStr(LCase(SQLQuery.Replace(" ", "")), "=null") > 0 Then
                addToLogFile("**isNullFix** GenSQLOut: rptname: " & RptName & " ---- sql: " & SQLQuery)
                SQLQuery = System.Text.RegularExpressions.Regex.Replace(SQLQuery, "\s*=\s*null\b", " is null", System.Text.RegularExpressions.RegexOptions.IgnoreCase)
                SQLQuery = SQLQuery.Replace("=null", "is null")
            End If

            If serverIP = "" Then
                ds = NetObj.GetPBSData(SQLQuery, "data", rptLocation & "\" & db, "", 0, False, "", "", False, "")
            Else
                Dim reqstr = "f=getpbsdatadx&sql=" & fnWeb(SQLQuery) & "&lcn=" & rptLocation & "&db=" & db & "&maxrec=" & "&typData=true&serverIP=&pagefield=&ownerlock=false"
                ds = NetObj.GetServerData(serverIP, reqstr)
            End If


            ' An empty result is raised as an error, so a report with no rows is never returned as
            ' a success.
            If Mid(ds.DataSetName, 1, 1) = "!" Then
                Throw New Exception(ds.DataSetName)
            ElseIf ds.Tables.Count = 0 Then
                Throw New Exception(ds.DataSetName)
            ElseIf ds.Tables(0).Rows.Count = 0 Then
                Throw New Exception("No Data to View")
            End If

            dt = ds.Tables(0).Copy
            ' The filter text runs from the first " where" up to " order by". For example, select
            ' a from t where a=1 order by a gives " where a=1 ".
            Dim whereClause = ""
            If InStr(LCase(SQLQuery), " where") > 0 Then
                whereClause = Mid(SQLQuery, InStr(LCase(SQLQuery), " where"), SQLQuery.Length)
            End If
            If InStr(LCase(whereClause), " order by") > 0 Then
                whereClause = Mid(whereClause, 1, InStr(LCase(whereClause), " order by"))
            End If

            ' A customFilterDisplay, when given, replaces the derived filter text entirely.
            If customFilterDisplay > "" Then
                strFilters = customFilterDisplay
            Else
                strFilters = Trim(whereClause).Replace(Chr(10), "").Replace(Chr(13), "")
                If Trim(strFilters) > "" Then strFilters = cleanReportText(strFilters)
                strFilters = Trim(strFilters)

                Dim avoidCapitalize As Boolean = False
                ' The flag flips at each apostrophe, so the text between quotes is upper-cased,
                ' and the quotes are then dropped. For example, area = 'north' displays as area =
                ' NORTH.
                For a = 1 To Len(strFilters)
                    If Mid(strFilters, a, 1) = "'" Then
                        If avoidCapitalize = False Then
                            avoidCapitalize = True
                        Else
                            avoidCapitalize = False
                        End If
                    End If

                    If avoidCapitalize Then Mid(strFilters, a, 1) = UCase(Mid(strFilters, a, 1))
                Next

                strFilters = strFilters.Replace("'", "")
            End If

            currentTimer.Stop()
            TimerList.Add("main data: " & currentTimer.ElapsedMilliseconds)
            currentTimer.Reset()
            currentTimer.Start()

            ' GemBox font sizes are in twentieths of a point, so this is 10 point. The 25 * 10
            ' title lines are 12.5 point and the 22 * 10 filter line is 11 point.
            xEF.Styles.Normal.Font.Size = 10 * 20
            xEF.Styles.Normal.Font.Color = Drawing.ColorTranslator.FromHtml("#3c3c3c")

            ' Excel sheet names cannot contain / \ * ? : [ or ], so these are removed, with /
            ' turned into &. The name is then cut to 30 characters to stay within Excel's length
            ' limit.
            Dim xWsPivot As ExcelWorksheet = xEF.Worksheets.Add(Mid(RptName.Replace("/", "&").Replace("*", "").Replace("#", "").Replace(":", "").Replace("?", "").Replace("\", "").Replace("[", "").Replace("]", ""), 1, 30))
            Dim xHF As SheetHeaderFooter = xWsPivot.HeadersFooters

            ' Title
            Dim titleHdr As Integer = subtitleHdr + 1
            Dim headerRow As Integer = 0

            Dim CellA As ExcelCell

            CellA = xWsPivot.Cells(headerRow, 0)
            CellA.Value = dtHdr.Rows(0).Item("Name")
            CellA.Style.Font.Color = Drawing.Color.DimGray
            CellA.Style.HorizontalAlignment = HorizontalAlignmentStyle.Left
            CellA.Style.Font.Size = 25 * 10

            CellA = xWsPivot.Cells(headerRow + 1, 0)
            CellA.Value = RptName
            CellA.Style.Font.Color = Drawing.Color.DimGray
            CellA.Style.HorizontalAlignment = HorizontalAlignmentStyle.Left
            CellA.Style.Font.Size = 25 * 10

            CellA = xWsPivot.Cells(headerRow + 2, 0)
            ' When any of the profit-and-loss, balance-sheet, trial-balance or 12-month flags is
            ' set, the third line shows only the filters. Otherwise the data date is appended to
            ' it.
            If isProfitLoss = True Or isBalanceSheet = True Or isTrialBalance = True Or is12MonthGLRpt Then
                CellA.Value = Trim(strFilters & "")
            Else
                CellA.Value = Trim(strFilters & " Dated: " & dtHdr.Rows(0).Item("PbsDate"))
            End If
            CellA.Style.Font.Color = Drawing.Color.DimGray
            CellA.Style.HorizontalAlignment = HorizontalAlignmentStyle.Left
            CellA.Style.Font.Size = 22 * 10

            headerRow = titleHdr

            ' The header row gets a blue fill with white, wrapped, vertically centred text. Each
            ' column is left-aligned for its data, and then the header cell alone is centred.
            For c = 0 To ds.Tables(0).Columns.Count - 1
                CellA = xWsPivot.Cells(headerRow, c)
                CellA.Style.WrapText = True
                CellA.Row.SetHeight(10, LengthUnit.Millimeter)
                CellA.Style.VerticalAlignment = VerticalAlignmentStyle.Center
                CellA.Style.FillPattern.SetSolid(Drawing.ColorTranslator.FromHtml("#4c68a2"))
                CellA.Style.Font.Color = Drawing.Color.White

                If ShowCellBorders Then
                    CellA.Style.Borders.SetBorders(MultipleBorders.Right, GemBox.Spreadsheet.SpreadsheetColor.FromName(CType(27, ColorName)), LineStyle.Thin)
                    CellA.Style.Borders.SetBorders(MultipleBorders.Bottom, GemBox.Spreadsheet.SpreadsheetColor.FromName(CType(27, ColorName)), LineStyle.Thin)
                End If


                ' If cleanColumnHeader returns nothing, the raw name is proper-cased. "Descr" and
                ' "Desc" become "Description", and any two-character header is upper-cased, so
                ' "Id" shows as "ID".
                Dim colNm = cleanColumnHeader(ds.Tables(0).Columns(c).ColumnName)
                If colNm = "" Then colNm = StrConv(ds.Tables(0).Columns(c).ColumnName, VbStrConv.ProperCase)
                CellA.Value = colNm
                If CellA.Value = "Descr" Or CellA.Value = "Desc" Then
                    CellA.Value = "Description"
                End If
                If CellA.Value.length = 2 Then CellA.Value = UCase(CellA.Value)

                xWsPivot.Columns(c).Style.HorizontalAlignment = HorizontalAlignmentStyle.Left
                CellA.Style.HorizontalAlignment = HorizontalAlignmentStyle.Center

            Next

            currentTimer.Stop()
            TimerList.Add("XLS Cols: " & currentTimer.ElapsedMilliseconds)
            currentTimer.Reset()
            currentTimer.Start()


            ' Rows 0 to 3, the title and the headers, are frozen so they stay visible while
            ' scrolling, and A5 is the first cell of the scrolling pane.
            xWsPivot.Panes = New WorksheetPanes(0, 0, titleHdr + 1, "A" & Trim(Str(titleHdr + 2)), PanePosition.BottomLeft)

            ' Sheet data:
            Dim iNumFmt As New List(Of Integer)
            Dim iTextFmt As New List(Of Integer)
            ' For each column, arColWidths tracks the longer of the column name and the longest
            ' trimmed value, and the widths are set from it after the data is written.
            Dim arColWidths(ds.Tables(0).Columns.Count) As Integer
            For a = 0 To ds.Tables(0).Rows.Count - 1
                For b = 0 To ds.Tables(0).Columns.Count - 1
                    If a = 0 Then arColWidths(b) = ds.Tables(0).Columns(b).ColumnName.Length
                    If Trim(ds.Tables(0).Rows(a).Item(b) & "").Length > arColWidths(b) Then
                        arColWidths(b) = Trim(ds.Tables(0).Rows(a).Item(b) & "").Length
                    End If
                    ' Table row a lands on sheet row a + 4. Even rows are shaded WhiteSmoke and
                    ' odd rows White, which gives alternating bands.
                    Dim CellB As ExcelCell = xWsPivot.Cells(a + headerRow + 1, b)
                    CellB.Style.WrapText = False
                    CellB.Row.SetHeight(7, LengthUnit.Millimeter)
                    CellB.Style.VerticalAlignment = VerticalAlignmentStyle.Center
                    CellB.Style.Font.Color = Drawing.Color.Black
                    If ShowCellBorders Then
                        CellB.Style.Borders.SetBorders(MultipleBorders.Right, GemBox.Spreadsheet.SpreadsheetColor.FromName(CType(27, ColorName)), LineStyle.Thin)
                        CellB.Style.Borders.SetBorders(MultipleBorders.Bottom, GemBox.Spreadsheet.SpreadsheetColor.FromName(CType(27, ColorName)), LineStyle.Thin)
                    End If

                    If a Mod 2 = 0 Then
                        CellB.Style.FillPattern.SetSolid(Drawing.Color.WhiteSmoke)
                    Else
                        CellB.Style.FillPattern.SetSolid(Drawing.Color.White)
                    End If

                    ' Strings and dates are written as trimmed text and booleans as they are. Any
                    ' other type is treated as numeric and right-aligned. Numeric columns whose
                    ' name contains "qty" or "uid" are rounded to whole numbers. Other numeric
                    ' columns are rounded to two decimals, and their index is recorded so that the
                    ' whole column later gets a #.00 number format.
                    Select Case ds.Tables(0).Columns(b).DataType.Name

                        Case "String", "DateTime"
                            CellB.Value = Trim(ds.Tables(0).Rows(a).Item(b) & "")

                        Case "Boolean"
                            CellB.Value = ds.Tables(0).Rows(a).Item(b)

                        Case Else
                            CellB.Style.HorizontalAlignment = HorizontalAlignmentStyle.Right
                            If Not iNumFmt.Contains(b) And b > 0 Then
                                iNumFmt.Add(b)
                            End If

                            If InStr(LCase(ds.Tables(0).Columns(b).ColumnName), "qty") = 0 And InStr(LCase(ds.Tables(0).Columns(b).ColumnName), "uid") = 0 Then
                                CellB.Value = Convert.ToDecimal(Strings.Format(Val(ds.Tables(0).Rows(a).Item(b) & ""), "#.#0"))
                                If Not iTextFmt.Contains(b) Then
                                    iTextFmt.Add(b)
                                End If
                            Else
                                CellB.Value = Val(Strings.Format(Val(ds.Tables(0).Rows(a).Item(b) & ""), "#"))
                            End If

                    End Select
                Next

            Next

            currentTimer.Stop()
            TimerList.Add("XLS Data: " & currentTimer.ElapsedMilliseconds)
            currentTimer.Reset()
            currentTimer.Start()

            For a = 0 To iTextFmt.Count - 1
                xWsPivot.Columns(iTextFmt(a)).Style.NumberFormat = "#.00"
            Next

            ' Sheet row 3, the header row, is repeated at the top of every printed page, and the
            ' width is scaled to fit one page.
            xWsPivot.NamedRanges.SetPrintTitles(xWsPivot.Rows(3), 1)
            xWsPivot.PrintOptions.FitWorksheetWidthToPages = 1

            xWsPivot.ViewOptions.ShowGridLines = False
            xWsPivot.PrintOptions.PrintGridlines = False
            xWsPivot.ViewOptions.ViewType = ViewType.Normal

            Dim isPortrait As Boolean = True
            ' More than six columns switches printing to landscape.
            If ds.Tables(0).Columns.Count > 6 Then
                isPortrait = False
            End If


            xWsPivot.PrintOptions.Portrait = isPortrait
            xWsPivot.PrintOptions.HorizontalCentered = True
            xWsPivot.PrintOptions.LeftMargin = 0.3
            xWsPivot.PrintOptions.RightMargin = 0.3

            Dim prtArea As String
            ' The last column's first-cell address, such as F1 or AB1, yields its column letters.
            ' If the second character is not a digit, Val gives 0 and two letters are kept;
            ' otherwise one letter is kept. Joined with Rows.Count + 1, this forms the
            ' bottom-right corner. The print area starts at A4, which leaves the title rows out;
            ' the page header carries that text instead.
            prtArea = xWsPivot.Columns.Last.Cells.StartPosition & Trim(Str(xWsPivot.Rows.Count + 1))
            If Val(Mid(prtArea, 2, 1)) = 0 Then
                prtArea = Mid(xWsPivot.Columns.Last.Cells.StartPosition, 1, 2) & Trim(Str(xWsPivot.Rows.Count + 1))
            Else
                prtArea = Mid(xWsPivot.Columns.Last.Cells.StartPosition, 1, 1) & Trim(Str(xWsPivot.Rows.Count + 1))
            End If

            xWsPivot.NamedRanges.SetPrintArea(xWsPivot.Cells.GetSubrange("A" & Trim(Str(titleHdr + 1)), prtArea))

            xWsPivot.ViewOptions.ViewType = ViewType.PageLayout

            xWsPivot.ViewOptions.ShowZeroValues = False
            Dim maxColumns = xWsPivot.CalculateMaxUsedColumns()
            Dim temp = ""
            Dim colWidth = 2400

            ' Each width is 400 units per character of the widest value. It is then overridden:
            ' "name" or any name containing "desc" gets 10000, and "message" gets 15000. The first
            ' column always ends at 6500 because that rule runs last.
            For a = 0 To maxColumns - 1
                xWsPivot.Columns(a).Width = arColWidths(a) * 400

                temp = LCase(ds.Tables(0).Columns(a).ColumnName)

                If temp = "name" Or InStr(temp, "desc") > 0 Then
                    xWsPivot.Columns(a).Width = 10000
                End If

                If temp = "message" Then
                    xWsPivot.Columns(a).Width = 15000
                End If

                If a = 0 Then
                    xWsPivot.Columns(a).Width = 6500
                End If

            Next

            currentTimer.Stop()
            TimerList.Add("XLS Autofit: " & currentTimer.ElapsedMilliseconds)
            currentTimer.Reset()
            currentTimer.Start()

            ' Headers and Footers
            Dim xHdrFont As New ExcelFont
            xHdrFont.Size = 25 * 10
            xHdrFont.Name = "Arial"

            ' The left header repeats the company, the report name and the filters, and the right
            ' header shows PbsDate, on both the first and later pages. The footers show the print
            ' date and "Page X of Y".
            xHF.FirstPage.Header.LeftSection.Append(dtHdr.Rows(0).Item("Name") & vbCrLf & RptName & vbCrLf & strFilters, xHdrFont)
            xHF.DefaultPage.Header.LeftSection.Append(dtHdr.Rows(0).Item("Name") & vbCrLf & RptName & vbCrLf & strFilters, xHdrFont)
            xHF.FirstPage.Header.RightSection.Append(dtHdr.Rows(0).Item("PbsDate"))
            xHF.DefaultPage.Header.RightSection.Append(dtHdr.Rows(0).Item("PbsDate"))

            xHF.FirstPage.Footer.LeftSection.Append("Printed ").Append(HeaderFooterFieldType.Date)
            xHF.DefaultPage.Footer.LeftSection.Append("Printed ").Append(HeaderFooterFieldType.Date)
            xHF.FirstPage.Footer.RightSection.Append("Page ").Append(HeaderFooterFieldType.PageNumber).Append(" of ").Append(HeaderFooterFieldType.NumberOfPages)
            xHF.DefaultPage.Footer.RightSection.Append("Page ").Append(HeaderFooterFieldType.PageNumber).Append(" of ").Append(HeaderFooterFieldType.NumberOfPages)

            xHF.AlignWithMargins = True
            xHF.ScaleWithDoc = True


            xWsPivot.Protected = False
            xWsPivot.ProtectionSettings.AllowEditingObjects = False

            currentTimer.Stop()
            TimerList.Add("Final: " & currentTimer.ElapsedMilliseconds)

            vResults.xEF = xEF
            vResults.xResult = "Success"
            Return vResults

        Catch ex As Exception
            vResults.xEF = xEF
            vResults.xResult = "!" & ex.Message
            Return vResults
        End Try


    End Function

End Class
