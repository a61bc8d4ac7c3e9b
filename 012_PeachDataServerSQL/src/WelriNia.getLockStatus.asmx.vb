' Checks whether a database folder is locked by another task and turns query results into one
' delimited text string for the caller. getLockStatus reads a Lock.PBS file in the folder and
' answers "Success" or "!" plus a message. The Create…DX methods share one wire format: fields are
' joined with "~_", rows with "~|", DataSet tables with "~~", and a recordset's page list follows
' "~%". The first row is always a header whose first slot holds a record count. On any error these
' methods log it and return "!" plus the exception message instead of throwing, so callers test
' the first character.
Imports System.Web.Services
Imports System.Drawing
Imports System.IO
Imports System.Web
Imports System.Management
Imports System.Data
Imports System.Math
Imports Microsoft.Reporting.WinForms
Imports Microsoft.Office.Interop.Access.Dao
Imports Microsoft.Office.Interop.Word
Imports excel = Microsoft.Office.Interop.Excel
Imports System.Threading
Imports System.Globalization
Imports System.Data.SqlClient
Imports GemBox.Spreadsheet
Imports System.IO.Compression
Imports System.Data.OleDb
Imports System.Linq


Imports System.Diagnostics
Partial Public Class WelriNia
    Inherits QuasaNo.JalneRio

#Region "Lock Functions"

    ''' <summary>
    ''' Returns "Success" when the caller may go ahead, or "!" plus a reason when a live lock blocks
    ''' it. DBMode is compared with "WRITE" exactly, case and all. lockReason only matters when it
    ''' has a "prefix:name" form.
    ''' </summary>
    Friend Function getLockStatus(ByVal DBLocation As String, ByVal DBMode As String, Optional ByVal lockReason As String = "") As String
        Dim lockString As String = ""
        Dim lockType As String = ""
        Dim lockTask As String = ""
        Dim currTaskString As String = ""
        Try
            ' A leading "./" is resolved against the application's base folder. Replace changes
            ' every "./" in the string, not only the first, and then turns forward slashes into
            ' backslashes.
            If Left(DBLocation, 2) = "./" Then
                DBLocation = DBLocation.Replace("./", AppDomain.CurrentDomain.BaseDirectory)
                DBLocation = DBLocation.Replace("/", "\")

            End If

            ' With no lock file the database counts as unlocked.
            If File.Exists(DBLocation & "\Lock.PBS") Then
                ' FileShare.ReadWrite lets this read succeed while another process still has the
                ' lock file open for writing.
                Using lfs As New FileStream(DBLocation & "\Lock.PBS", FileMode.OpenOrCreate, FileAccess.Read, FileShare.ReadWrite)
                    Dim lsr As New StreamReader(lfs)
                    ' Only the first line is read. An empty file gives Nothing, Len gives 0, and
                    ' the code falls through to "Success".
                    lockString = lsr.ReadLine()
                    lsr.Close()
                    If Len(lockString) > 0 Then
                        ' The line must split into at least four "_" parts: type, task, start and
                        ' end. Shorter lines, or lock types other than LOCKREAD and LOCKWRITE,
                        ' fall through to "Success".
                        If lockString.Split("_"c).Length > 3 Then

                            lockType = UCase(lockString.Split("_"c)(0))
                            lockTask = UCase(lockString.Split("_"c)(1))
                            ' The task part may take a "prefix:name" form, and only the text after
                            ' the first colon is compared, so "Post:INVOICE" gives "INVOICE".
                            If lockTask.Split(":"c).Length > 1 Then
                                lockTask = lockTask.Split(":"c)(1)

                            End If
                            ' Only the part after the first colon of lockReason is kept,
                            ' uppercased. A reason without a colon leaves currTaskString empty, so
                            ' no task match can happen.
                            If lockReason > "" Then
                                If lockReason.Split(":"c).Length > 1 Then
                                    currTaskString = UCase(lockReason.Split(":"c)(1))
                                End If

                            End If
                            ' If the lock belongs to the same task the caller names, the lock is
                            ' not enforced against it. For example, a lock task "Post:INVOICE" and
                            ' a reason "Run:invoice" both give "INVOICE".
                            If lockTask > "" And currTaskString > "" Then
                                If lockTask = currTaskString Then
                                    getLockStatus = "Success"
                                    Exit Function

                                End If

                            End If

                            ' A LOCKREAD lock blocks every mode. A LOCKWRITE lock blocks only
                            ' callers in "WRITE" mode.
                            If lockType = "LOCKREAD" Or (lockType = "LOCKWRITE" And DBMode = "WRITE") Then
                                ' Taken from the raw line rather than the uppercased lockTask, so
                                ' the message shows the task as it was written.
                                Dim processTask As String = lockString.Split("_"c)(1)

                                ' The date text is converted to Date with the thread's current
                                ' culture. Text that cannot be parsed throws, and that lands in
                                ' the outer Catch as a "!" result.
                                Dim startDate As Date = lockString.Split("_"c)(2)
                                Dim endDate As Date = lockString.Split("_"c)(3)

                                ' DateDiff counts minute boundaries crossed from the end time to
                                ' now. A lock whose end time passed into an earlier minute counts
                                ' as expired and is cleared.
                                If DateDiff(DateInterval.Minute, endDate, Now) > 0 Then
                                    Try
                                        ' A failed delete is ignored. The caller still gets
                                        ' "Success" because the lock has expired.
                                        File.Delete(DBLocation & "\Lock.PBS")
                                    Catch ex As Exception

                                    End Try

                                    getLockStatus = "Success"
                                    Exit Function

                                Else
                                    ' The outer Catch catches this exception, so the caller gets
                                    ' "!Server Lock: …" back rather than an exception.
                                    Throw New Exception("Server Lock: " & processTask & vbNewLine & "Lock Start:" & startDate & " Finish:" & endDate & vbNewLine & "Please wait until process is finished or lock time has exipired (or Click 'Unlock DB') and try again...")
                                End If

                            End If

                        End If

                    End If

                End Using

            Else
                getLockStatus = "Success"
                Exit Function

            End If

            ' Reached when a lock file exists but its line is empty, too short, of another type,
            ' or does not block this mode.
            getLockStatus = "Success"
            Exit Function


        Catch ex As Exception
            ' The "!" prefix marks the result as an error and not a status.
            Dim errorNo As String = "!" & ex.Message
            LogError("DataAccess : " + System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message)
            Return errorNo
        End Try

    End Function

#End Region
    ''' <summary>
    ''' Builds a header row of field names (or headerString names), then one row per record with a
    ''' zero-based row number in slot 0. It can optionally stop at maxRecords rows and add a list of
    ''' page-start values.
    ''' </summary>
    Friend Function CreateDXFromRecordset(ByVal rs As Microsoft.Office.Interop.Access.Dao.Recordset, ByVal recordCount As Integer, ByVal headerString As String,
                                  Optional maxRecords As Integer = 0, Optional pageField As String = "") As String
        Dim result As String
        Try
            ' Sets the en-AU culture with dd/MM/yyyy so dates in the values and counts turn into
            ' text the same way on every call. The setting stays on this thread after the call.
            System.Threading.Thread.CurrentThread.CurrentCulture = New System.Globalization.CultureInfo("en-AU")
            System.Threading.Thread.CurrentThread.CurrentCulture.DateTimeFormat.ShortDatePattern = "dd/MM/yyyy"
            Dim pageString As String = ""
            Dim watch As New Stopwatch
            ' DAO's RecordCount only counts records visited so far. Moving to the last record and
            ' back makes it return the full count.
            If rs.RecordCount > 0 Then
                rs.MoveLast()
                rs.MoveFirst()
            End If

            Dim records As Integer = rs.RecordCount
            Dim tagRecords As Integer = records
            ' maxRecords of 0, or one at or above the record count, means all records are sent.
            ' For example, 25 records and maxRecords 10 gives 10 data rows.
            If maxRecords > 0 And maxRecords < records Then
                tagRecords = maxRecords

            End If

            Dim fields As Integer = rs.Fields.Count
            Dim strData As String = ""
            ' Each row array has fields + 1 slots: slot 0 is the count or row number and slots
            ' 1..fields hold values. strTagData has one more slot than tagRecords, for the header.
            Dim strRec(fields) As String
            Dim strTagData(tagRecords) As String
            Dim strheaders(fields) As String
            Dim f As Integer = 0
            watch.Start()

            Dim tField As Object
            ' A headerString with more names than the recordset has fields goes past strRec's
            ' bounds and ends in the Catch. Names beyond the given list stay Nothing and join as
            ' empty text.
            If headerString = "" Then
                For Each tField In rs.Fields
                    f += 1
                    strRec(f) = tField.Name

                Next

            Else
                headerString = headerString.Replace(" ", "")
                strheaders = headerString.Split(","c)
                For f = 0 To strheaders.Length - 1
                    strRec(f + 1) = strheaders(f)

                Next

            End If

            ' A positive recordCount argument replaces the real count in the header, so a caller
            ' can report a total larger than the page sent.
            If recordCount > 0 Then
                strRec(0) = Trim(Str(recordCount))

            Else
                strRec(0) = Trim(Str(records))

            End If

            ' Finds the first "picturefile" column, then the first column named part, custcode or
            ' suppcode. The picture name is worked out from that column's value for each row.
            Dim picIndex As Integer = -1
            Dim partIndex As Integer = -1
            For f = 0 To strRec.Length - 1
                If LCase(strRec(f)) = "picturefile" Then
                    picIndex = f
                    For p = 0 To strRec.Length - 1
                        If LCase(strRec(p)) = "part" Or LCase(strRec(p)) = "custcode" Or LCase(strRec(p)) = "suppcode" Then
                            partIndex = p
                            Exit For

                        End If

                    Next
                    Exit For

                End If

            Next

            strTagData(0) = String.Join("~_", strRec)

            If records > 0 Then
                f = 0

                ' GetRows returns a two-dimensional array indexed (field, row) and moves the
                ' cursor forward. The paging pass below therefore calls MoveFirst again.
                Dim recData As Object = rs.GetRows(tagRecords)

                For i = 0 To tagRecords - 1
                    f = 0
                    ' Row numbers here start at 0, while the DataTable methods number rows from 1.
                    strRec(f) = Trim(Str(i))

                    For p = 0 To fields - 1
                        f += 1
                        ' Appending "" turns Null into empty text. Each "~" becomes "-" so a value
                        ' cannot hold a field, row or page separator.
                        strRec(f) = (recData(p, i) & "").Replace("~", "-")
                        If InStr(recData(p, i) & "", "~") > 0 Then
                            If InStr(recData(p, i) & "", "~_") > 0 Then
                                strRec(f) = (recData(p, i) & "").Replace("~", "-")

                            End If
                            If InStr(recData(p, i) & "", "~|)_") > 0 Then
                                strRec(f) = (recData(p, i) & "").Replace("~", "-")

                            End If
                            If InStr(recData(p, i) & "", "~~)_") > 0 Then
                                strRec(f) = (recData(p, i) & "").Replace("~", "-")

                            End If

                        End If

                    Next

                    ' If pics\<code>.jpg exists under the base folder, the picture column is set
                    ' to that file name. Otherwise .png is tried, and if neither exists the
                    ' database value is kept.
                    If picIndex > -1 And partIndex > -1 Then
                        If IO.File.Exists(AppDomain.CurrentDomain.BaseDirectory + "\pics\" & Trim(strRec(partIndex)) & ".jpg") Then
                            strRec(picIndex) = Trim(strRec(partIndex)) & ".jpg"


                        ElseIf IO.File.Exists(AppDomain.CurrentDomain.BaseDirectory + "\pics\" & Trim(strRec(partIndex)) & ".png") Then
                            strRec(picIndex) = Trim(strRec(partIndex)) & ".png"


                        End If

                    End If

                    strTagData(i + 1) = String.Join("~_", strRec)
                    ' These three character codes are removed from the joined row text.
                    If InStr(strTagData(i + 1), Chr(149)) > 0 Then
                        strTagData(i + 1) = strTagData(i + 1).Replace(Chr(149), "")

                    End If
                    If InStr(strTagData(i + 1), Chr(151)) > 0 Then
                        strTagData(i + 1) = strTagData(i + 1).Replace(Chr(151), "")

                    End If
                    If InStr(strTagData(i + 1), Chr(155)) > 0 Then
                        strTagData(i + 1) = strTagData(i + 1).Replace(Chr(155), "")

                    End If

                Next

                ' Walks the whole recordset, not just the rows sent, and takes pageField from
                ' every maxRecords-th record. For example, 25 records with maxRecords 10 takes
                ' records 0, 10 and 20, so there are three page values.
                If pageField > "" And maxRecords > 0 And rs.RecordCount > 0 Then
                    rs.MoveFirst()
                    Dim cntr As Integer = 0
                    Dim pageCntr As Integer = 0
                    Do While rs.EOF = False
                        If cntr Mod maxRecords = 0 Then
                            If pageCntr > 0 Then
                                pageString += "~_"
                            End If
                            pageString &= rs.Fields(pageField).Value
                            pageCntr += 1
                        End If
                        cntr += 1
                        rs.MoveNext()
                    Loop
                End If

            End If

            ' With no records the result is only the header row, for example "0~_Code~_Name".
            strData = String.Join("~|", strTagData)
            If pageString > "" Then
                strData += "~%" + pageString
            End If

            watch.Stop()

            result = strData
        Catch ex As Exception
            LogError("DataAccess : " + System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message)
            errorMessage = ex.Message

            ' errorMessage keeps the last failure's message for other members that read it.
            result = "!" & ex.Message
        End Try

        Return result
    End Function
    ''' <summary>
    ''' Works like CreateDXFromRecordset, but adds a second row that starts with "DataType" and
    ''' lists each DAO field's Type code. It adds no page list.
    ''' </summary>
    Friend Function CreateTypedDXFromRecordset(ByVal rs As Microsoft.Office.Interop.Access.Dao.Recordset, ByVal recordCount As Integer, Optional ByVal headerString As String = "",
                                               Optional maxRecords As Integer = 0, Optional pageField As String = "") As String

        Dim result As String
        Try
            System.Threading.Thread.CurrentThread.CurrentCulture = New System.Globalization.CultureInfo("en-AU")
            System.Threading.Thread.CurrentThread.CurrentCulture.DateTimeFormat.ShortDatePattern = "dd/MM/yyyy"

            Dim watch As New Stopwatch
            If rs.RecordCount > 0 Then
                rs.MoveLast()
                rs.MoveFirst()
            End If

            Dim records As Integer = rs.RecordCount
            Dim tagRecords As Integer = records
            If maxRecords > 0 And maxRecords < records Then
                tagRecords = maxRecords

            End If

            Dim fields As Integer = rs.Fields.Count
            Dim strData As String = ""
            Dim strInfo(fields) As String
            ' Two slots come before the data rows, header and type row, so data row i is stored at
            ' i + 2.
            Dim strTagData(tagRecords + 1) As String
            Dim strheaders(fields) As String
            Dim f As Integer = 0


            If recordCount > 0 Then
                strInfo(0) = Trim(Str(recordCount))

            Else
                strInfo(0) = Trim(Str(records))

            End If

            If headerString = "" Then
                Dim tField As Object
                For Each tField In rs.Fields
                    f += 1
                    strInfo(f) = tField.Name

                Next

            Else
                headerString = headerString.Replace(" ", "")
                strheaders = headerString.Split(","c)
                For f = 0 To strheaders.Length - 1
                    strInfo(f + 1) = strheaders(f)

                Next

            End If

            Dim picIndex As Integer = -1
            Dim partIndex As Integer = -1

            For f = 0 To strInfo.Length - 1
                If LCase(strInfo(f)) = "picturefile" Then
                    picIndex = f
                    For p = 0 To strInfo.Length - 1
                        If LCase(strInfo(p)) = "part" Or LCase(strInfo(p)) = "custcode" Or LCase(strInfo(p)) = "suppcode" Then
                            partIndex = p
                            Exit For

                        End If

                    Next
                    Exit For

                End If

            Next

            ' The header is joined before strInfo is reused for the type row, which replaces slot
            ' 0 with "DataType".
            strTagData(0) = String.Join("~_", strInfo)

            f = 0
            strInfo(f) = "DataType"
            Dim tField5 As Object
            For Each tField5 In rs.Fields
                f += 1
                ' The type row always has one entry per recordset field, whatever names
                ' headerString gave.
                strInfo(f) = Trim(tField5.Type)

            Next

            strTagData(1) = String.Join("~_", strInfo)

            If records > 0 Then
                f = 0

                Dim recData As Object = rs.GetRows(tagRecords)

                watch.Start()

                For i = 0 To tagRecords - 1
                    f = 0
                    strInfo(f) = Trim(Str(i))

                    For p = 0 To fields - 1
                        f += 1
                        ' As in CreateDXFromRecordset, every "~" becomes "-" so a value cannot
                        ' add a delimiter.
                        strInfo(f) = (recData(p, i) & "").Replace("~", "-")

                        If InStr(recData(p, i) & "", "~") > 0 Then
                            If InStr(recData(p, i) & "", "~_") > 0 Then
                                strInfo(f) = (recData(p, i) & "").Replace("~", "-")

                            End If
                            If InStr(recData(p, i) & "", "~|)_") > 0 Then
                                strInfo(f) = (recData(p, i) & "").Replace("~", "-")

                            End If
                            If InStr(recData(p, i) & "", "~~)_") > 0 Then
                                strInfo(f) = (recData(p, i) & "").Replace("~", "-")

                            End If


                        End If

                    Next

                    If picIndex > -1 And partIndex > -1 Then
                        If IO.File.Exists(AppDomain.CurrentDomain.BaseDirectory + "\pics\" & Trim(strInfo(partIndex)) & ".jpg") Then
                            strInfo(picIndex) = Trim(strInfo(partIndex)) & ".jpg"


                        ElseIf IO.File.Exists(AppDomain.CurrentDomain.BaseDirectory + "\pics\" & Trim(strInfo(partIndex)) & ".png") Then
                            strInfo(picIndex) = Trim(strInfo(partIndex)) & ".png"


                        End If

                    End If

                    strTagData(i + 2) = String.Join("~_", strInfo)
                    If InStr(strTagData(i + 2), Chr(149)) > 0 Then
                        strTagData(i + 2) = strTagData(i + 2).Replace(Chr(149), "")

                    End If
                    If InStr(strTagData(i + 2), Chr(151)) > 0 Then
                        strTagData(i + 2) = strTagData(i + 2).Replace(Chr(151), "")

                    End If
                    If InStr(strTagData(i + 2), Chr(155)) > 0 Then
                        strTagData(i + 2) = strTagData(i + 2).Replace(Chr(155), "")

                    End If


                Next


            End If

            ' With no records the result still has two rows, header and type row.
            strData = String.Join("~|", strTagData)

            watch.Stop()

            result = strData


        Catch ex As Exception
            LogError("DataAccess : " + System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message)
            errorMessage = ex.Message
            result = "!" & ex.Message

        End Try

        Return result
    End Function

    ''' <summary>
    ''' Serialises a DataTable in the shared format. Values pass through unchanged, so a "~" inside
    ''' a value is not replaced.
    ''' </summary>
    Friend Function CreateDXFromDataTable(ByVal dt As System.Data.DataTable, Optional ByVal rowDataCount As Double = 0) As String
        Dim result As String

        Try
            Dim strData As String
            Dim strRows(dt.Rows.Count) As String
            Dim strColumns(dt.Columns.Count) As String
            Dim rowIndex As Integer = 0
            Dim colIndex As Integer = 0
            Dim rowCount As Integer = dt.Rows.Count
            Dim colCount As Integer = dt.Columns.Count
            ' A non-zero rowDataCount is converted to text and replaces the real row count in the
            ' header slot.
            If rowDataCount = 0 Then
                strColumns(0) = Trim(Str(dt.Rows.Count))

            Else
                strColumns(0) = rowDataCount

            End If


            For f = 0 To colCount - 1
                strColumns(f + 1) = dt.Columns(f).ColumnName

            Next

            strRows(rowIndex) = String.Join("~_", strColumns)

            For rowIndex = 0 To rowCount - 1

                ' Data rows are numbered from 1 here.
                strColumns(0) = Trim(Str(rowIndex + 1))
                For colIndex = 0 To colCount - 1
                    ' Appending "" turns DBNull into empty text.
                    strColumns(colIndex + 1) = dt.Rows(rowIndex)(colIndex) & ""

                Next

                strRows(rowIndex + 1) = String.Join("~_", strColumns)

            Next

            ' For example, two rows with columns Id and Name give
            ' "2~_Id~_Name~|1~_5~_Bob~|2~_6~_Ann".
            strData = String.Join("~|", strRows)

            result = strData


        Catch ex As Exception
            LogError("DataAccess : " + System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message)
            errorMessage = ex.Message
            result = "!" & ex.Message

        End Try

        Return result
    End Function

    ''' <summary>
    ''' Serialises every table of a DataSet in order, with the same layout as CreateDXFromDataTable,
    ''' and joins the tables with "~~".
    ''' </summary>
    Friend Function CreateDXFromDataSet(ByVal ds As System.Data.DataSet) As String
        Dim result As String

        Try

            Dim i As Integer

            Dim finalData As String = ""

            For i = 0 To ds.Tables.Count - 1


                Dim strData As String = ""
                Dim dt As System.Data.DataTable = ds.Tables(i)
                Dim strRows(dt.Rows.Count) As String
                Dim strColumns(dt.Columns.Count) As String
                Dim rowIndex As Integer = 0
                Dim colIndex As Integer = 0
                Dim rowCount As Integer = dt.Rows.Count
                Dim colCount As Integer = dt.Columns.Count

                ' Unlike CreateDXFromDataTable, the header always carries each table's real row
                ' count.
                strColumns(0) = Trim(Str(dt.Rows.Count))

                For f = 0 To colCount - 1
                    strColumns(f + 1) = dt.Columns(f).ColumnName

                Next

                strRows(rowIndex) = String.Join("~_", strColumns)

                For rowIndex = 0 To rowCount - 1

                    strColumns(0) = Trim(Str(rowIndex + 1))
                    For colIndex = 0 To colCount - 1
                        strColumns(colIndex + 1) = dt.Rows(rowIndex)(colIndex) & ""

                    Next

                    strRows(rowIndex + 1) = String.Join("~_", strColumns)

                Next
                strData = String.Join("~|", strRows)

                ' Every table gives at least its header, so finalData is non-empty after the first
                ' table and "~~" falls only between tables.
                If finalData > "" Then
                    finalData += "~~"
                End If
                finalData += strData

            Next

            ' A DataSet with no tables returns empty text, not "!".
            result = finalData


        Catch ex As Exception
            LogError("DataAccess : " + System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message)
            errorMessage = ex.Message
            result = "!" & ex.Message

        End Try

        Return result

    End Function


End Class
