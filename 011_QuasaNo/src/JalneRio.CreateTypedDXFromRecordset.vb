' Converts DAO recordsets and ADO.NET tables into a delimited text format and parses that text
' back into DataTables. In the text, fields are joined with "~_", rows with "~|" and tables with
' "~~", and the first cell of the header row holds a record count. CreateTypedDXFromRecordset adds
' a second row of DAO type codes, which CreateTypedDataTableFromDX reads to rebuild typed columns.
' Text from CreateDXFromDataTable has no type row and is read back by CreateDataTableFromDX as
' string columns. Failures caught in the Try blocks are logged through PBS.LogError and copied to
' errorMessage. The builders then return "!" plus the message, and the readers put it in the table
' name.
Imports System.Web
Imports System.Web.Services
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.IO
Imports Microsoft.VisualBasic
Imports System.Data
Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports System.Data.Common
Imports System.Xml.XPath
Imports System.Xml.Serialization
Imports System.Math
Imports System.Security.Cryptography
Imports System
Imports System.Reflection
Imports System.Diagnostics
Imports System.Web.Services.WebDataAccessPeachService
Imports System.Threading

Imports Microsoft.Office.Interop.Access.Dao

Imports GemBox.Spreadsheet

Partial Public Class JalneRio
    Inherits System.Web.Services.WebService

    ''' <summary>
    ''' Output is a header row, a row of type codes, then one row per record. recordCount, when
    ''' above zero, replaces the real count in the first header cell, so a paged caller can report
    ''' the full total while sending only maxRecords rows.
    ''' </summary>
    Friend Function CreateTypedDXFromRecordset(rs As Recordset, recordCount As Integer, Optional ByVal headerString As String = "", Optional ByVal maxRecords As Integer = 0, Optional pageField As String = "") As String
        Try
            Dim n As Integer
            Dim txt As String
            Dim strArr() As String
            Dim hdrArr() As String
            Dim rowArr() As String
            Dim i As Integer
            Dim j As Integer
            Dim d As Integer
            Dim colCount As Integer
            Dim rows As Object
            Dim fld As Object
            Dim rowCount As Integer
            ' With this culture, dates turned into strings below come out as dd/MM/yyyy, which the
            ' typed reader can parse again under en-AU.
            System.Threading.Thread.CurrentThread.CurrentCulture = New System.Globalization.CultureInfo("en-AU")
            System.Threading.Thread.CurrentThread.CurrentCulture.DateTimeFormat.ShortDatePattern = "dd/MM/yyyy"
            Dim col As New Stopwatch
            ' A DAO RecordCount may count only the records visited so far, so the code moves to
            ' the last record and back first, which makes the count complete.
            If (rs.RecordCount > 0) Then
                rs.MoveLast()
                rs.MoveFirst()
            End If
            rowCount = rs.RecordCount
            n = rowCount
            ' Example: 200 records with maxRecords 50 give n = 50. With maxRecords 0 or 300, n
            ' stays 200.
            If maxRecords > 0 And maxRecords < rowCount Then n = maxRecords
            colCount = rs.Fields.Count
            txt = ""
            ReDim strArr(colCount)
            ' Upper bounds are inclusive in VB, so strArr has a slot for the count plus one per
            ' field, and rowArr has n + 2 slots: the header, the types, then n rows.
            ReDim rowArr(n + 1)
            ReDim hdrArr(colCount)
            i = 0
            If recordCount > 0 Then strArr(0) = Trim(Str(recordCount)) Else strArr(0) = Trim(Str(rowCount))
            If headerString = "" Then
                For Each fld In rs.Fields
                    i = i + 1
                    strArr(i) = fld.Name
                Next
            Else
                ' Spaces are removed before splitting, so "Part, Name" gives the headers "Part"
                ' and "Name".
                headerString = headerString.Replace(" ", "")
                hdrArr = headerString.Split(",")
                For i = 0 To hdrArr.Length - 1
                    strArr(i + 1) = hdrArr(i)
                Next
            End If
            Dim picName As Integer = -1
            Dim pickey As Integer = -1
            ' Looks for a "picturefile" header (case-insensitive) and, once it is found, for the
            ' first "part", "custcode" or "suppcode" header. That second column's value is used
            ' below to name the image file.
            For c = 0 To strArr.Length - 1
                If LCase(strArr(c)) = "picturefile" Then
                    pickey = c
                    For k = 0 To strArr.Length - 1
                        If LCase(strArr(k)) = "part" Or LCase(strArr(k)) = "custcode" Or LCase(strArr(k)) = "suppcode" Then
                            picName = k
                            Exit For
                        End If
                    Next
                    Exit For
                End If
            Next
            rowArr(0) = String.Join("~_", strArr)
            i = 0
            ' The second row starts with "DataType" and then holds each field's numeric DAO type
            ' code, in field order.
            strArr(i) = "DataType"
            For Each fld In rs.Fields
                i = i + 1
                strArr(i) = Trim(fld.Type)
            Next
            rowArr(1) = String.Join("~_", strArr)
            If rowCount > 0 Then
                j = 0
                ' GetRows returns a two-dimensional array indexed as (field, record), which is why
                ' the loop reads rows(j, i).
                rows = rs.GetRows(n)
                col.Start()
                For i = 0 To n - 1
                    d = 0
                    ' Data rows are numbered from 0 here, while the DataTable builders number rows
                    ' from 1.
                    strArr(d) = Trim(Str(i))
                    For j = 0 To colCount - 1
                        d = d + 1
                        ' Every tilde in every value becomes "-", so no field can contain the
                        ' "~_", "~|" or "~~" separators.
                        strArr(d) = (rows(j, i) & "").Replace("~", "-")
                        If InStr(rows(j, i) & "", "~") > 0 Then
                            If InStr(rows(j, i) & "", "~_") > 0 Then strArr(d) = (rows(j, i) & "").Replace("~", "-")
                            If InStr(rows(j, i) & "", "~|)_") > 0 Then strArr(d) = (rows(j, i) & "").Replace("~", "-")
                            If InStr(rows(j, i) & "", "~~)_") > 0 Then strArr(d) = (rows(j, i) & "").Replace("~", "-")
                        End If
                    Next

                    ' For each row, the picture cell becomes the key value plus ".jpg" if that
                    ' file exists in the application's pics folder. If not, ".png" is tried, and
                    ' when neither exists the original value stays.
                    If pickey > -1 And picName > -1 Then
                        If System.IO.File.Exists(System.AppDomain.CurrentDomain.BaseDirectory() & "\pics\" & Trim(strArr(picName)) & ".jpg") Then
                            strArr(pickey) = Trim(strArr(picName)) & ".jpg"
                        ElseIf System.IO.File.Exists(System.AppDomain.CurrentDomain.BaseDirectory() & "\pics\" & Trim(strArr(picName)) & ".png") Then
                            strArr(pickey) = Trim(strArr(picName)) & ".png"
                        End If
                    End If

                    rowArr(i + 2) = String.Join("~_", strArr)
                    ' The DX readers turn the separators into these three characters before
                    ' splitting. Removing them from the row text keeps stray split points out of
                    ' the data.
                    If InStr(rowArr(i + 2), Chr(149), CompareMethod.Binary) > 0 Then
                        rowArr(i + 2) = rowArr(i + 2).Replace(Chr(149), "")
                    End If
                    If InStr(rowArr(i + 2), Chr(151), CompareMethod.Binary) > 0 Then
                        rowArr(i + 2) = rowArr(i + 2).Replace(Chr(151), "")
                    End If
                    If InStr(rowArr(i + 2), Chr(155), CompareMethod.Binary) > 0 Then
                        rowArr(i + 2) = rowArr(i + 2).Replace(Chr(155), "")
                    End If
                Next

            End If
            ' With no records, only the header and type rows are joined.
            txt = String.Join("~|", rowArr)
            col.Stop()
            CreateTypedDXFromRecordset = txt
        Catch ex As Exception
            PBS.LogError("DataAccess : " & System.Reflection.MethodInfo.GetCurrentMethod.Name, ex.Message)
            errorMessage = ex.Message
            ' Callers can tell a failure from data by the leading "!".
            CreateTypedDXFromRecordset = "!" & ex.Message
        End Try
    End Function

    ''' <summary>
    ''' A header row holds the count and the column names, and each data row holds its 1-based
    ''' number and the values as strings. Example: columns A and B with one row ("x", 5) give
    ''' "1~_A~_B~|1~_x~_5".
    ''' </summary>
    Friend Function CreateDXFromDataTable(dt As DataTable, Optional rowDataCount As Double = 0) As String
        Dim m As Integer
        Dim i As Integer
        Dim j As Integer
        Dim txt As String
        Dim strArr() As String
        Dim rowArr() As String
        Dim rowCount As Integer
        Dim colCount As Integer

        Try
            ReDim rowArr(dt.Rows.Count)
            ReDim strArr(dt.Columns.Count)

            m = 0
            i = 0
            rowCount = dt.Rows.Count
            colCount = dt.Columns.Count
            ' A non-zero rowDataCount replaces the table's own row count in the first header cell.
            If rowDataCount = 0 Then
                strArr(0) = Trim(Str(dt.Rows.Count()))
            Else
                strArr(0) = rowDataCount
            End If
            For j = 0 To colCount - 1
                strArr(j + 1) = dt.Columns(j).ColumnName
            Next

            rowArr(m) = String.Join("~_", strArr)
            For i = 0 To rowCount - 1
                strArr(0) = Trim(Str(i + 1))
                For j = 0 To colCount - 1
                    ' Appending "" turns DBNull into an empty string.
                    strArr(j + 1) = dt.Rows(i).Item(j) & ""
                Next
                rowArr(i + 1) = String.Join("~_", strArr)
            Next

            txt = String.Join("~|", rowArr)
            CreateDXFromDataTable = txt

        Catch ex As Exception
            PBS.LogError("DataAccess : " & System.Reflection.MethodInfo.GetCurrentMethod.Name, ex.Message)
            errorMessage = ex.Message
            CreateDXFromDataTable = "!" & ex.Message
        End Try
    End Function

    ''' <summary>
    ''' Each table is written in the same form as CreateDXFromDataTable, always with its own row
    ''' count, and the tables are joined in order with "~~".
    ''' </summary>
    Friend Function CreateDXFromDataSet(ds As DataSet) As String
        Dim i As Integer
        Dim m As Integer
        Dim j As Integer
        Dim dt As DataTable
        Dim txt As String
        Dim txt2 As String
        Dim strArr() As String
        Dim rowArr() As String
        Dim rowCount As Integer
        Dim colCount As Integer

        Try
            txt2 = ""

            For i = 0 To ds.Tables.Count - 1
                txt = ""
                dt = ds.Tables(i)

                ReDim rowArr(dt.Rows.Count)
                ReDim strArr(dt.Columns.Count)

                m = 0
                j = 0
                rowCount = dt.Rows.Count
                colCount = dt.Columns.Count
                strArr(0) = Trim(Str(dt.Rows.Count()))
                For j = 0 To colCount - 1
                    strArr(j + 1) = dt.Columns(j).ColumnName
                Next

                rowArr(m) = String.Join("~_", strArr)
                For m = 0 To rowCount - 1
                    strArr(0) = Trim(Str(m + 1))
                    For j = 0 To colCount - 1
                        strArr(j + 1) = dt.Rows(m).Item(j) & ""
                    Next
                    rowArr(m + 1) = String.Join("~_", strArr)
                Next

                txt = String.Join("~|", rowArr)
                ' The first table's text is used on its own, so no leading "~~" is added.
                If txt2 > "" Then
                    txt2 = txt2 & "~~" & txt
                Else
                    txt2 = txt
                End If
            Next

            CreateDXFromDataSet = txt2

        Catch ex As Exception
            PBS.LogError("DataAccess : " & System.Reflection.MethodInfo.GetCurrentMethod.Name, ex.Message)
            errorMessage = ex.Message
            CreateDXFromDataSet = "!" & ex.Message
        End Try
    End Function

    ''' <summary>
    ''' Expects the format written by CreateDXFromDataTable: row 0 is the header and every later row
    ''' is data. All columns are strings.
    ''' </summary>
    Friend Function CreateDataTableFromDX(dx As String) As DataTable
        Dim i As Integer
        Dim j As Integer
        Dim dt As New DataTable("dt")
        Dim strArr() As String
        Dim hdrArr() As String
        Dim row As DataRow
        Dim rowArr() As String
        Dim soh As String
        Dim stx As String
        Dim etx As String

        Dim colindex As Integer

        soh = Chr(149)
        stx = Chr(151)
        etx = Chr(155)

        ' Each two-character separator is replaced by a single character so that Split can cut on
        ' it.
        dx = dx.Replace("~~", soh)
        dx = dx.Replace("~_", stx)
        dx = dx.Replace("~|", etx)

        rowArr = dx.Split(etx)
        hdrArr = rowArr(0).Split(stx)
        colindex = 0
        ' Index 0 is the count cell, so the names start at 1. Empty names are skipped, and their
        ' values are not copied.
        For j = 1 To hdrArr.Length - 1
            If hdrArr(j) > "" Then
                dt.Columns.Add(hdrArr(j), System.Type.GetType("System.String"))
                colindex = colindex + 1
            End If
        Next
        Try
            For i = 1 To rowArr.Length - 1
                strArr = rowArr(i).Split(stx)
                row = dt.NewRow
                For j = 1 To hdrArr.Length - 1
                    ' Values are matched to columns by header name and trimmed. A row with fewer
                    ' cells than the header raises an exception, which the Catch below handles.
                    If hdrArr(j) > "" Then row(hdrArr(j)) = Trim(strArr(j) & "")
                Next
                dt.Rows.Add(row)
            Next
            CreateDataTableFromDX = dt
        Catch ex As Exception
            PBS.LogError("DataAccess : " & System.Reflection.MethodInfo.GetCurrentMethod.Name, ex.Message)
            errorMessage = ex.Message
            ' The table is still returned with any rows added so far. Its name carries "!" and the
            ' first 100 characters of the error.
            dt.TableName = "!" & Mid(errorMessage, 1, 100)
            CreateDataTableFromDX = dt
        End Try
    End Function

    ''' <summary>
    ''' Expects the layout from CreateTypedDXFromRecordset: row 0 names, row 1 type codes, data from
    ''' row 2. IsDate and Convert.ToDateTime below use this en-AU culture, so dates are read day
    ''' before month.
    ''' </summary>
    Friend Function CreateTypedDataTableFromDX(dx As String) As DataTable
        System.Threading.Thread.CurrentThread.CurrentCulture = New System.Globalization.CultureInfo("en-AU")
        Dim dt As DataTable
        dt = New DataTable("dt")
        Dim i As Integer
        Dim strArr() As String
        Dim hdrArr() As String
        Dim typeArr() As String
        Dim txtArr() As String
        Dim row As DataRow
        Dim soh As String
        Dim stx As String
        Dim etx As String
        Dim rowCount As Double = 0

        Try
            soh = Chr(149)
            stx = Chr(151)
            etx = Chr(155)

            dx = dx.Replace("~~", soh)
            dx = dx.Replace("~_", stx)
            dx = dx.Replace("~|", etx)

            txtArr = dx.Split(etx)
            hdrArr = txtArr(0).Split(stx)
            typeArr = txtArr(1).Split(stx)

            ' The count from the first header cell is kept and becomes the table name at the end,
            ' so callers can read the total that the writer stored there.
            If hdrArr.Length > 0 Then rowCount = PBS.fnVal(hdrArr(0))
            For i = 1 To hdrArr.Length - 1
                ' The codes are DAO field types: 1 is Boolean, 2 to 7 are numeric, and 8 is a
                ' date. Any other code gives a String column.
                If Val(typeArr(i)) = 1 Then
                    ' Boolean column
                    dt.Columns.Add(hdrArr(i), System.Type.GetType("System.Boolean"))
                ElseIf Val(typeArr(i)) = 2 Or Val(typeArr(i)) = 3 Or Val(typeArr(i)) = 4 Or Val(typeArr(i)) = 5 Or Val(typeArr(i)) = 6 Or Val(typeArr(i)) = 7 Then
                    ' Numeric columns
                    dt.Columns.Add(hdrArr(i), System.Type.GetType("System.Double"))
                ElseIf Val(typeArr(i)) = 8 Then
                    ' Date column
                    dt.Columns.Add(hdrArr(i), System.Type.GetType("System.DateTime"))
                Else
                    ' Text column
                    dt.Columns.Add(hdrArr(i), System.Type.GetType("System.String"))
                End If
            Next

            ' Cell 0 of each row is its number, so cell j fills column j - 1.
            For i = 2 To txtArr.Length - 1
                strArr = txtArr(i).Split(stx)
                row = dt.NewRow
                For j = 1 To strArr.Length - 1
                    If Val(typeArr(j)) = 1 Then
                        ' Boolean column
                        row(j - 1) = PBS.fnTrue(strArr(j))
                    ElseIf Val(typeArr(j)) = 2 Or Val(typeArr(j)) = 3 Or Val(typeArr(j)) = 4 Or Val(typeArr(j)) = 5 Or Val(typeArr(j)) = 6 Or Val(typeArr(j)) = 7 Then
                        ' Numeric columns
                        If Trim(strArr(j)) = "" Then
                        Else
                            ' A blank numeric cell is not written, so that column stays DBNull in
                            ' the row.
                            row(j - 1) = Val(strArr(j))
                        End If
                    ElseIf Val(typeArr(j)) = 8 Then
                        ' Date column
                        If IsDate(strArr(j)) Then row(j - 1) = Convert.ToDateTime(strArr(j))
                    Else
                        ' Any other type code stores the trimmed text.
                        row(j - 1) = Trim(strArr(j))
                    End If
                Next
                dt.Rows.Add(row)
            Next
            ' For example, a header starting with "200" gives the table name "200", even when only
            ' 50 rows were sent.
            dt.TableName = Trim(Str(rowCount))
            CreateTypedDataTableFromDX = dt
        Catch ex As Exception
            PBS.LogError("DataAccess : " & System.Reflection.MethodInfo.GetCurrentMethod.Name, ex.Message)
            errorMessage = ex.Message
            dt.TableName = "!" & Mid(errorMessage, 1, 100)
            CreateTypedDataTableFromDX = dt
        End Try
    End Function
End Class
