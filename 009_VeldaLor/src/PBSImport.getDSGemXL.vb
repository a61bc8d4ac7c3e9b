' Reads the first worksheet of a spreadsheet with GemBox and turns it into a DataTable shaped like
' dtCurrTable, with each row marked against records that already exist on the server. The work
' runs in phases: load the sheet and drop an optional type-hint row, create one blank row per data
' row, fill the columns whose headers match, report values that are too long, drop table columns
' the sheet lacks, check for duplicates, look up existing records in batches of 1000, then compare
' each row with its match. The phases share class state: missHeaders, cellFlags, the sw stopwatch
' and timestamp log, currTable, currIndex1 and currIndex2. On any exception the table is reset and
' returned empty after an error box. Option Compare Text makes every =, > and InStr string
' comparison in the file ignore case.
Option Compare Text

Imports System.IO
Imports Tyro.CoreObjects
Imports PdfPrintingNet

Partial Public Class PBSImport
    Inherits System.Windows.Forms.UserControl

    ''' <summary>
    ''' Returns the prepared import table. If any phase throws, it returns an empty table with no
    ''' columns.
    ''' </summary>
    Private Function getDSGemXL(ByVal fle As String) As DataTable

        Dim dt As New DataTable
        ' missHeaders collects sheet headers that have no matching column, one per line, and is
        ' rebuilt on every call.
        missHeaders = ""
        cellFlags.Clear()
        ' Holds the upper-cased names of size-limited text columns (type 10) where at least one
        ' cell is longer than the column's "size" property.
        Dim enumList As New List(Of String)
        Dim strColHeaders As String
        Dim lngXlRow As Integer
        Dim lngXlCol As Integer
        Dim strXLPath As String
        Dim ef As GemBox.Spreadsheet.ExcelFile
        Dim lngExcelColCount As Integer
        Dim currColType As Integer
        Dim currDataSize As Integer
        Dim cellContent As Object
        Dim dr As DataRow
        Dim lngCurr As Integer
        Dim currHdr As String
        Dim lngCell As Integer
        Dim ws As GemBox.Spreadsheet.ExcelWorksheet
        Dim lngTotRows As Integer
        Dim blnHeader As Boolean
        Dim currRow As String
        Dim enumStr As String
        Dim skipWord As String
        Dim arSkipWords As String()
        Dim dsRtn As DataSet
        Dim currUpdateFields As String
        Dim currCheckIndexes As List(Of String)
        Dim lngRow As Integer
        Dim lngCol As Integer
        Dim tmpRow As DataTable
        Dim exitAttr As Boolean
        Dim excludeChar As String
        Dim currDataType As String

        Try

            ''''''''''''''''''''''''''''''''''''''''''
            ' Read the XL file to a datatable
            ''''''''''''''''''''''''''''''''''''''''''

            sw.Start()
            lblStatus.Text = "Loading XLS File..."
            displayFloatingMessage(True, "Loading XLS...", "")
            Application.DoEvents()

            ef = New GemBox.Spreadsheet.ExcelFile
            strXLPath = fle
            ' Only worksheet 0 of the loaded file is used.
            ef = GemBox.Spreadsheet.ExcelFile.Load(strXLPath)

            lngCurr = 0
            lngXlRow = 0
            lngXlCol = 0
            lngCell = 0

            ws = ef.Worksheets(0)

            dt.TableName = System.IO.Path.GetFileName(fle)

            lngTotRows = ws.Rows.Count
            ' The column count comes from the allocated cells of the header row, so data to the
            ' right of the last header cell is never read.
            lngExcelColCount = ws.Rows(0).AllocatedCells.Count

            If lngTotRows > 1 Then
                blnHeader = False
                ' Row 1 may hold type hints rather than data.
                currRow = xTrim(ws.Cells(1, 0).Value)
                ' A first cell such as "Text (50)" passes this check: Mid gives "Text (" and the
                ' last character is ")".
                If Mid(currRow, 1, 6) = "Text (" And Microsoft.VisualBasic.Right(currRow, 1) = ")" Then blnHeader = True
                If currRow = "Num" Or currRow = "dd/MM/yyyy" Then blnHeader = True

                ' The hint row is removed from the sheet itself, so every later row index refers
                ' to real data.
                If blnHeader Then
                    ws.Rows.Remove(1)
                    lngTotRows = lngTotRows - 1
                End If
            End If

            ' At least a header plus one data row is needed. A sheet with only a header, or a
            ' header and a hint row, ends here.
            If lngTotRows <= 1 Then
                Throw New Exception("This file does not have any rows")
            End If

            ' Clone copies only the structure of dtCurrTable, including the "size" and "type"
            ' extended properties read below. It copies no rows.
            dt = dtCurrTable.Clone()

            sw.Stop()
            ' Each phase logs its status text with its elapsed seconds to three decimals, then
            ' resets the stopwatch for the next phase.
            timestamp.Add(lblStatus.Text & "   " & Format(sw.Elapsed.TotalSeconds, "0.000"))
            sw.Reset()

            ''''''''''''''''''''''''''''''''''''''''''
            ' Initialise the datatable structure
            ''''''''''''''''''''''''''''''''''''''''''

            sw.Start()
            lblStatus.Text = "Initialising Rows..."
            displayFloatingMessage(True, "Initialising...", "")
            Application.DoEvents()

            dt.Columns.Add("UID", GetType(Integer))
            dt.Columns.Add("Update", GetType(Boolean))

            ' Defaults decide what blank rows hold. Strings and dates start null, Booleans start
            ' False and Update starts True. Everything else starts at 0, including UID, so every
            ' row begins as "update, no match".
            For i As Integer = 0 To dt.Columns.Count - 1
                If dt.Columns(i).DataType.Name = "String" Then
                    dt.Columns(i).DefaultValue = DBNull.Value
                ElseIf dt.Columns(i).DataType.Name = "Boolean" Then
                    dt.Columns(i).DefaultValue = False
                    If dt.Columns(i).ColumnName = "Update" Then dt.Columns(i).DefaultValue = True
                ElseIf dt.Columns(i).DataType.Name = "DateTime" Then
                    dt.Columns(i).DefaultValue = DBNull.Value
                Else
                    dt.Columns(i).DefaultValue = 0
                End If
            Next

            ' Creates one row per sheet data row. Sheet row n maps to table row n-1; for example,
            ' 11 sheet rows give 10 table rows.
            For i As Integer = 1 To lngTotRows - 1
                dr = dt.NewRow
                dt.Rows.Add(dr)
            Next

            sw.Stop()
            timestamp.Add(lblStatus.Text & "   " & Format(sw.Elapsed.TotalSeconds, "0.000"))
            sw.Reset()

            ''''''''''''''''''''''''''''''''''''''''''
            ' read the data into the datatable
            ''''''''''''''''''''''''''''''''''''''''''

            sw.Start()
            lblStatus.Text = "Reading XLS Data..."
            displayFloatingMessage(True, "Reading XLS...", "")
            Application.DoEvents()

            currHdr = ""
            strColHeaders = ""
            currDataSize = 0
            currColType = 0

            ' Columns with these descriptive names get their line breaks turned into spaces.
            excludeChar = "desc,descr,description,name"
            arSkipWords = excludeChar.Split(",")

            For lngXlCol = 0 To lngExcelColCount - 1
                currHdr = xTrim(ws.Cells(0, lngXlCol).Value)
                ' Builds a pipe-separated list of every header, unmatched ones included, which the
                ' column-stripping phase uses later.
                strColHeaders = strColHeaders + currHdr + "|"

                If dt.Columns.Contains(currHdr) Then
                    ' Every column cloned from dtCurrTable is expected to carry "size" and "type".
                    ' Type 1 is read as a Boolean, and type 10 is a text column whose length limit
                    ' is enforced.
                    currDataSize = dt.Columns(currHdr).ExtendedProperties("size")
                    currColType = dt.Columns(currHdr).ExtendedProperties("type")

                    For lngXlRow = 1 To lngTotRows - 1
                        If dt.Columns(currHdr).DataType.Name = "Boolean" Or currColType = 1 Then
                            cellContent = xTrue(ws.Cells(lngXlRow, lngXlCol).Value)
                        ElseIf dt.Columns(currHdr).DataType.Name = "String" Then
                            cellContent = xTrim(ws.Cells(lngXlRow, lngXlCol).Value)

                            ' An over-length value is only recorded. The full text is still
                            ' stored, so with size 20 a 25-character value lands whole and the
                            ' header is added to enumList once.
                            If currDataSize > 0 And currColType = 10 And cellContent.length > currDataSize Then
                                If Not enumList.Contains(UCase(currHdr)) Then enumList.Add(UCase(currHdr))
                            End If

                            ' The header is lower-cased because the array Contains uses the
                            ' default case-sensitive string comparer, not Option Compare Text.
                            If arSkipWords.Contains(LCase(currHdr)) Then cellContent = cellContent.replace(vbCrLf, " ").replace(vbCr, " ").replace(vbLf, " ")

                        ElseIf dt.Columns(currHdr).DataType.Name = "DateTime" Then
                            cellContent = xTrim(ws.Cells(lngXlRow, lngXlCol).Value)
                        Else
                            ' Numeric cells stay blank when empty. Otherwise Val takes the leading
                            ' number, so "12abc" gives 12 and "abc" gives 0.
                            cellContent = xTrim(ws.Cells(lngXlRow, lngXlCol).Value & "")

                            If cellContent > "" Then
                                cellContent = Val(ws.Cells(lngXlRow, lngXlCol).Value & "")
                            End If
                        End If

                        ' A trimmed-empty value becomes DBNull. A numeric 0 trims to "0", so it is
                        ' kept as 0.
                        If xTrim(cellContent) = "" Then cellContent = DBNull.Value
                        ' Offset by one because sheet row 0 is the header.
                        dt.Rows(lngXlRow - 1)(currHdr) = cellContent

                    Next

                Else

                    If Trim(currHdr) > "" Then
                        ' InStr with the header plus a newline lists each unmatched header only
                        ' once.
                        If InStr(missHeaders, currHdr + vbNewLine) = 0 Then
                            missHeaders = missHeaders + currHdr + vbNewLine
                        End If
                    End If

                End If

            Next

            ''''''''''''''''''''''''''''''''''''''''''
            ' Check for data that is too big
            ''''''''''''''''''''''''''''''''''''''''''

            If enumList.Count > 0 Then
                ' Over-length columns are split into index columns (currIndex1 or currIndex2) and
                ' other columns, because the two groups are handled differently.
                Dim tooBigIndex As New List(Of String)
                Dim tooBigOther As New List(Of String)

                For Each enumStr In enumList
                    If UCase(enumStr) = UCase(currIndex1) Or UCase(enumStr) = UCase(currIndex2) Then
                        tooBigIndex.Add("- " & enumStr & " (Limit: " & dt.Columns(enumStr).ExtendedProperties("size") & ")")
                    Else
                        tooBigOther.Add("- " & enumStr & " (Limit: " & dt.Columns(enumStr).ExtendedProperties("size") & ")")
                    End If
                Next

                Dim complaint As String = ""

                ' An over-length index field aborts the import, because its value is used to match
                ' records. If only other fields are over length, the user sees a notice and the
                ' import continues.
                If tooBigIndex.Count > 0 Then
                    complaint = "Some index fields are longer than their limits allow." & vbCrLf & vbCrLf
                    complaint = complaint & String.Join(vbCr, tooBigIndex) & vbCrLf & vbCrLf
                    complaint = complaint & "Since indexes are used to match existing records, this process cannot proceed until the spreadsheet is corrected."

                    If tooBigOther.Count > 0 Then
                        complaint = complaint & vbCrLf & "--------------------------------------------------"
                        complaint = complaint & vbCrLf & "Other fields that are over the limit are: " & vbCrLf & vbCrLf
                        complaint = complaint & String.Join(vbCr, tooBigOther) & vbCrLf & vbCrLf
                        complaint = complaint & "These fields will automatically shorten and will not affect matching records."
                    End If

                    Throw New Exception(complaint)
                End If

                If tooBigOther.Count > 0 Then
                    If tooBigOther.Count > 0 Then
                        complaint = "Some fields are longer than their limits allow:" & vbCrLf & vbCrLf
                        complaint = complaint & String.Join(vbCr, tooBigOther) & vbCrLf & vbCrLf
                        complaint = complaint & "Tip: " & vbCrLf
                        complaint = complaint & "- Use the filter in the top left corner to show clipped rows." & vbCrLf
                        complaint = complaint & "- Field sizes are displayed onscreen during Step 1." & vbCrLf & vbCrLf
                        complaint = complaint & "These fields will automatically shorten when updated, otherwise adjust on screen or via the Excel document and reload..."
                        MsgBox(complaint, MsgBoxStyle.Information)
                    End If
                End If
            End If

            sw.Stop()
            timestamp.Add(lblStatus.Text & "   " & Format(sw.Elapsed.TotalSeconds, "0.000"))
            sw.Reset()

            ''''''''''''''''''''''''''''''''''''''''''
            ' Strip out extra columns
            ''''''''''''''''''''''''''''''''''''''''''

            sw.Start()
            lblStatus.Text = "Validating Columns..."
            displayFloatingMessage(True, "Validating XLS...", "")
            Application.DoEvents()

            exitAttr = False
            tmpRow = New DataTable
            ' The loop walks a clone, so removing columns from dt does not shift the index being
            ' iterated.
            tmpRow = dt.Clone

            For lngRow = 0 To tmpRow.Columns.Count - 1

                ' The index column, UID and Update are always kept, even if the sheet has no
                ' header for them.
                If Not UCase(tmpRow.Columns(lngRow).ColumnName) = UCase(currIndex1) And _
                   Not UCase(tmpRow.Columns(lngRow).ColumnName) = "UID" And _
                   Not UCase(tmpRow.Columns(lngRow).ColumnName) = "UPDATE" Then

                    ' to avoid removing the index columns
                    ' afterwards look to see if the column was NOT in the file

                    exitAttr = True

                    ' The comparison ignores case through UCase. The trailing "|" adds an empty
                    ' last element that matches no column name.
                    For lngCol = 0 To strColHeaders.Split("|").Count - 1
                        If UCase(strColHeaders.Split("|")(lngCol)) = UCase(tmpRow.Columns(lngRow).ColumnName) Then
                            exitAttr = False
                            Exit For
                        End If
                    Next

                    ' Columns from dtCurrTable that the sheet never supplied are dropped, so they
                    ' are neither compared nor written.
                    If exitAttr Then dt.Columns.Remove(tmpRow.Columns(lngRow).ColumnName)
                End If
            Next

            ''''''''''''''''''''''''''''''''''''''''''
            ' Check for duplicate records on the spreadsheet
            ''''''''''''''''''''''''''''''''''''''''''

            If checkDataIndex(dt) = False Then
                ' The import stops when checkDataIndex reports false for the prepared table.
                Throw New ArgumentException("Duplicate Records found... ")
            End If

            sw.Stop()
            timestamp.Add(lblStatus.Text & "   " & Format(sw.Elapsed.TotalSeconds, "0.000"))
            sw.Reset()

            ''''''''''''''''''''''''''''''''''''''''''
            ' Search for existing records
            ''''''''''''''''''''''''''''''''''''''''''

            sw.Start()
            lblStatus.Text = "Getting Existing Matches..."
            displayFloatingMessage(True, "Getting Data...", "")
            Application.DoEvents()

            ' These audit columns are added untyped, so they are String columns. They are filled
            ' per row in the final phase.
            If currTable = "Customer" Or currTable = "Supplier" Or currTable = "Product" Then
                dt.Columns.Add("CreateDate")
                dt.Columns.Add("LastModified")
            End If

            If currTable = "RefPart" Then dt.Columns.Add("DateUpdated")
            If currTable = "POLUsers" Then dt.Columns.Add("LastModified")

            Dim tmpRow2 As New DataTable
            ' This copy, minus Update and named after currTable, is what gets serialised and sent
            ' to the server.
            tmpRow2 = dt.Copy
            tmpRow2.Columns.Remove("Update")
            tmpRow2.TableName = currTable

            ' The database and the server-side index names depend on currTable and the cboType
            ' choice. RefPart uses pbsRefDB instead of pbsDB.
            Dim checkDB As String = pbsDB
            Dim currSQLIndex As String = currIndex1
            Dim currSQLIndex2 As String = ""

            ' Check for client specific SQL index
            If currTable = "ProdCsgn" Then
                currSQLIndex = "Part"
            End If

            If currTable = "CustPrce" Then

                If cboType.SelectedItem = "Matrix - Part" Then currSQLIndex = "CustomerProd"
                If cboType.SelectedItem = "Matrix - Grp/Sub" Then currSQLIndex = "CustGrp"
                If cboType.SelectedItem = "Customer Promotion Matrix" Then
                    currSQLIndex = "PromoPart"
                    currSQLIndex2 = "PromoGroup"
                End If
                If cboType.SelectedItem = "Matrix - Brand" Then currSQLIndex = "CustBrand"
                If cboType.SelectedItem = "Matrix - Grp/Sub/Brand" Then currSQLIndex = "CustBrandGroup"
            End If

            If currTable = "RefPart" Then
                checkDB = pbsRefDB
                currSQLIndex = "MfgPart"
                If cboType.SelectedItem = "Reference File - Part/Brand" Then currSQLIndex = "PartBrand"
            End If

            If currTable = "ProdAlt" Then

                If cboType.SelectedItem = "Alternates - Part/SuppPart" Then
                    currSQLIndex = "ProdPart"
                End If

                If cboType.SelectedItem = "Alternates - Part/SuppCode" Then
                    currSQLIndex = "ProdSupp"
                End If

            End If

            ' For the catalogue import, currTable is reassigned to "Product". The change outlives
            ' this call, and the final phase looks up results by the new name.
            If cboType.SelectedItem = "A1 Promotional Catalogue" Then
                currTable = "Product"
                currSQLIndex = currIndex1
                currSQLIndex2 = currIndex2
            End If

            Dim itemsProcessed As Integer

            dsRtn = New DataSet
            ' Batches of 1000 rows; for example, 2500 rows give Ceiling(2.5) = 3 batches of 1000,
            ' 1000 and 500.
            itemsProcessed = Math.Ceiling(tmpRow2.Rows.Count / 1000)

            Dim indx As Integer = 0
            Dim uid As Integer = 0
            Dim currRec As Integer
            Dim i1 As Integer = 0
            Dim strXDX As String
            Dim tmpRow1 As New DataTable
            Dim strThisSQL As String

            tmpRow1 = tmpRow2.Clone()

            For indx = 0 To itemsProcessed - 1

                tmpRow1.Clear()

                ' Here uid is a running row cursor, not a record UID. It resumes where the
                ' previous batch stopped and stops at the next multiple of 1000.
                For currRec = uid To tmpRow2.Rows.Count - 1
                    tmpRow1.ImportRow(tmpRow2.Rows(currRec))
                    uid = uid + 1
                    If uid >= ((indx + 1) * 1000) Then Exit For
                Next

                i1 = i1 + tmpRow1.Rows.Count

                lblStatus.Text = "Getting Existing Matches: " & i1 & " / " & tmpRow2.Rows.Count
                displayFloatingMessage(True, "Getting Data...", i1 & " / " & tmpRow2.Rows.Count)
                Application.DoEvents()

                ' Get current batch of records

                strXDX = ""
                strXDX = NetObj.CreateDXFromDataTable(tmpRow1, 0)
                ' & and < are swapped out before the data is placed in the request string. An &
                ' would otherwise end the dxData parameter early.
                strXDX = strXDX.Replace("&", "^")
                strXDX = strXDX.Replace("<", "`")
                Dim currDB As New DataSet

                strThisSQL = "f=GetXDX&dxData=" & strXDX & _
                                        "&lcn=" & checkDB & _
                                        "&tablename=" & tmpRow2.TableName & _
                                        "&index1=" & currSQLIndex & _
                                        "&index2=" & currSQLIndex2

                ' The request string passes through GlobalSettings.fnKey before it is sent to
                ' ServerIP.
                currDB = NetObj.GetServerData(ServerIP, GlobalSettings.fnKey(strThisSQL))

                ' The server reports a failure through a DataSetName that starts with "!", which
                ' carries the message.
                If Mid(currDB.DataSetName, 1, 1) = "!" Then
                    Throw New ArgumentException("Checking Existing Records: " & currDB.DataSetName)
                End If

                ' The first batch's table is copied and renamed, and later batches are merged into
                ' it. The comparison below pairs result rows with dt rows by position, so both
                ' must have the same order and count.
                If dsRtn.Tables.Count = 0 Then
                    dsRtn.Tables.Add(currDB.Tables(0).Copy)
                    dsRtn.Tables(0).TableName = tmpRow2.TableName
                Else
                    dsRtn.Tables(0).Merge(currDB.Tables(0))
                End If
            Next

            ''''''''''''''''''''''''''''''''''''''''''''''''
            'Mark fields with problem data
            ''''''''''''''''''''''''''''''''''''''''''''''''

            dt.Columns.Add("CellStyle")

            ' The change list has the form "UID,index,field,...". A "!" before a field marks an
            ' over-length value; for example, "57,Code,Price,Desc,!Desc".
            currUpdateFields = ""
            currDataType = ""
            ' These columns are never compared. The names are upper-case because lookups use
            ' UCase.
            currCheckIndexes = New List(Of String)
            currCheckIndexes.Add(UCase(currIndex1))
            currCheckIndexes.Add("UID")
            currCheckIndexes.Add("UPDATE")
            currCheckIndexes.Add("CELLSTYLE")
            currCheckIndexes.Add("LASTMODIFIED")
            currCheckIndexes.Add("DATEUPDATED")

            blnHeader = False
            ' blnHeader is reused here as the flag for the catalogue import.
            If cboType.SelectedItem = "A1 Promotional Catalogue" Then blnHeader = True

            skipWord = ""

            For lngRow = 0 To dsRtn.Tables(currTable).Rows.Count - 1

                ' A UID greater than 0 means the server found an existing record for this row.
                ' Otherwise the row is treated as new.
                If Val(dsRtn.Tables(currTable).Rows(lngRow)("UID") & "") > 0 Then
                    dt.Rows(lngRow)("UID") = Val(dsRtn.Tables(currTable).Rows(lngRow)("UID") & "")
                    currUpdateFields = ""

                    If currTable = "Customer" Or currTable = "Supplier" Or currTable = "Product" Then
                        dt.Rows(lngRow)("LastModified") = PbsDate
                    End If

                    If currTable = "RefPart" Then
                        dt.Rows(lngRow)("DateUpdated") = PbsDate
                    End If

                    If currTable = "POLUsers" Then
                        dt.Rows(lngRow)("LastModified") = PbsDate
                    End If

                    For lngCol = 0 To dt.Columns.Count - 1

                        skipWord = dt.Columns(lngCol).ColumnName

                        If Not currCheckIndexes.Contains(UCase(skipWord)) Then

                            currDataType = dt.Columns(lngCol).DataType.Name

                            If currDataType = "String" Then

                                currDataSize = dt.Columns(lngCol).ExtendedProperties("size")
                                currColType = dt.Columns(lngCol).ExtendedProperties("type")

                                ' A blank sheet cell is filled from the existing value and does
                                ' not count as a change. Only an over-length flag can be added,
                                ' and it has no UID prefix, for example ",!Desc".
                                If xTrim(dt.Rows(lngRow)(skipWord)) = "" Then
                                    dt.Rows(lngRow)(skipWord) = xTrim(dsRtn.Tables(currTable).Rows(lngRow)(skipWord))
                                    If currColType = 10 And currDataSize > 0 And dt.Rows(lngRow)(skipWord).length > currDataSize Then currUpdateFields = currUpdateFields & ",!" & skipWord
                                    Continue For
                                End If

                                ' Under Option Compare Text, values that differ only in case
                                ' compare equal and are not flagged.
                                If xTrim(dt.Rows(lngRow)(skipWord)) = xTrim(dsRtn.Tables(currTable).Rows(lngRow)(skipWord)) Then Continue For

                                ' In the catalogue import, differences in the second index are not
                                ' treated as changes.
                                If blnHeader And skipWord = currIndex2 Then Continue For

                                If currUpdateFields = "" Then currUpdateFields = dt.Rows(lngRow)("UID") & "," & currIndex1
                                currUpdateFields = currUpdateFields & "," & skipWord

                                If currColType = 10 And currDataSize > 0 And dt.Rows(lngRow)(skipWord).length > currDataSize Then currUpdateFields = currUpdateFields & ",!" & skipWord

                            ElseIf currDataType = "DateTime" Then

                                ' Drops the midnight time part from the server's date text, so a
                                ' date-only sheet value can compare equal to it.
                                dsRtn.Tables(currTable).Rows(lngRow)(skipWord) = xTrim(dsRtn.Tables(currTable).Rows(lngRow)(skipWord)).Replace(" 12:00:00 AM", "")

                                If xTrim(dt.Rows(lngRow)(skipWord)) = "" Then
                                    cellContent = xTrim(dsRtn.Tables(currTable).Rows(lngRow)(skipWord))
                                    If cellContent = "" Then cellContent = DBNull.Value
                                    dt.Rows(lngRow)(skipWord) = cellContent
                                Else
                                    If xTrim(dt.Rows(lngRow)(skipWord)) = xTrim(dsRtn.Tables(currTable).Rows(lngRow)(skipWord)) Then Continue For
                                    If currUpdateFields = "" Then currUpdateFields = dt.Rows(lngRow)("UID") & "," & currIndex1
                                    currUpdateFields = currUpdateFields & "," & skipWord
                                End If

                            ElseIf currDataType = "Boolean" Then

                                ' Both sides pass through xTrue, so different spellings of the
                                ' same truth value do not count as a change.
                                If xTrue(CStr(dt.Rows(lngRow)(skipWord))) = xTrue(dsRtn.Tables(currTable).Rows(lngRow)(skipWord) & "") Then Continue For
                                If currUpdateFields = "" Then currUpdateFields = dt.Rows(lngRow)("UID") & "," & currIndex1
                                currUpdateFields = currUpdateFields & "," & skipWord

                            Else

                                ' A blank numeric cell takes the existing value through Val.
                                If xTrim(dt.Rows(lngRow)(skipWord)) = "" Then
                                    dt.Rows(lngRow)(skipWord) = Val(dsRtn.Tables(currTable).Rows(lngRow)(skipWord) & "")
                                Else
                                    If xTrim(dt.Rows(lngRow)(skipWord)) = xTrim(dsRtn.Tables(currTable).Rows(lngRow)(skipWord)) Then Continue For
                                    If currUpdateFields = "" Then currUpdateFields = dt.Rows(lngRow)("UID") & "," & currIndex1
                                    currUpdateFields = currUpdateFields & "," & skipWord
                                End If

                            End If

                        End If

                    Next

                    ' figure out which row to update...
                    If currUpdateFields = "" Then dt.Rows(lngRow)("Update") = False

                    ' Rows with no differences already had Update set to False above. The change
                    ' list is then stored on the row either way.
                    dt.Rows(lngRow)("CellStyle") = currUpdateFields

                    ' For the catalogue import, a "1*" prefix marks a match on the first index and
                    ' copies in the server's second-index value. A "2*" prefix marks a match only
                    ' on the second index.
                    If blnHeader Then
                        If currIndex2 > "" Then
                            If dt.Rows(lngRow)(currIndex1) = xTrim(dsRtn.Tables(currTable).Rows(lngRow)(currIndex1)) Then
                                dt.Rows(lngRow)("CellStyle") = "1*" & dt.Rows(lngRow)("CellStyle")
                                dt.Rows(lngRow)(dt.Columns(currIndex2)) = xTrim(dsRtn.Tables(currTable).Rows(lngRow)(currIndex2))
                            ElseIf dt.Rows(lngRow)(currIndex2) = xTrim(dsRtn.Tables(currTable).Rows(lngRow)(currIndex2)) Then
                                dt.Rows(lngRow)("CellStyle") = "2*" & dt.Rows(lngRow)("CellStyle")
                            End If
                        End If
                    End If

                Else
                    ' New records are not compared. Only over-length fields are flagged, and
                    ' Update keeps its default of True.
                    currUpdateFields = ""

                    For lngCol = 0 To dt.Columns.Count - 1

                        skipWord = dt.Columns(lngCol).ColumnName

                        If Not currCheckIndexes.Contains(UCase(skipWord)) Then

                            currDataSize = dt.Columns(lngCol).ExtendedProperties("size")
                            currColType = dt.Columns(lngCol).ExtendedProperties("type")

                            If xTrim(dt.Rows(lngRow)(skipWord)) = "" Then Continue For

                            If currColType = 10 And currDataSize > 0 And dt.Rows(lngRow)(skipWord).length > currDataSize Then currUpdateFields = currUpdateFields & ",!" & skipWord

                        End If

                    Next

                    dt.Rows(lngRow)("CellStyle") = currUpdateFields

                    If currTable = "Customer" Or currTable = "Supplier" Or currTable = "Product" Then
                        ' New rows get both a create date and a last-modified date of PbsDate,
                        ' while matched rows only get their modified date refreshed.
                        dt.Rows(lngRow)("CreateDate") = PbsDate
                        dt.Rows(lngRow)("LastModified") = PbsDate
                    End If

                    If currTable = "RefPart" Then
                        dt.Rows(lngRow)("DateUpdated") = PbsDate
                    End If

                    If currTable = "POLUsers" Then
                        dt.Rows(lngRow)("LastModified") = PbsDate
                    End If

                End If

            Next

            sw.Stop()
            timestamp.Add(lblStatus.Text & "   " & Format(sw.Elapsed.TotalSeconds, "0.000"))
            sw.Reset()

        Catch ex As Exception
            ' Reset removes every column and row, so the caller receives an empty table. The
            ' status label shows the message on one line.
            dt.Reset()
            MsgBox(ex.Message, MsgBoxStyle.Critical, "Error..")
            lblStatus.Text = ex.Message.Replace(vbCr, " ").Replace(vbLf, " ")
            displayFloatingMessage(False, "", "")
        End Try

        ' On success the table holds the sheet rows, UID, Update, CellStyle and any audit columns.
        Return dt

    End Function

End Class
