' Writes batches of row changes into Access tables through DAO inside one transaction, and adds
' small helpers that fetch files, text or JSON from URLs, plus a multi-query reader built on
' PBS.getD. UpdateTablesDX takes three parallel separator-delimited lists (tables, index names,
' row data). It seeks each row by its index key and deletes, edits or adds it, then bumps
' BusInfo.LastPostingUID before committing. GetPBSDataSQL runs each query in a list, optionally
' counting matching rows first, and returns the last result with the count in its table name. Each
' method reports a caught exception as "!" followed by the message.
Imports System.Data
Imports System.Web
Imports System.Data.OleDb
Imports System.IO
Imports Microsoft.Office.Interop.Access.Dao
Imports Microsoft.Office.Interop.Access
Imports System.IO.Directory
Imports System.Security.Cryptography
Imports GemBox.Spreadsheet
Imports System.Web.UI
Imports Microsoft.Reporting.WebForms
Imports System.Net
Partial Public Class JalneRio

#Region "Global Variables"

#End Region

    ''' <summary>
    ''' dxTable, dxIndex and dx split on "~~" into parallel lists, one entry per table. Each dx
    ''' entry holds rows separated by "~|": the first row is the field-name header, and each later
    ''' row holds values separated by "~_", as in a header "Code~_Name~_UID" followed by the row
    ''' "A1~_Widget~_5". The method returns "Success" or "!" plus the message.
    ''' </summary>
    Friend Function UpdateTablesDX(ByVal dx As String, ByVal dxTable As String, ByVal dxIndex As String, ByVal dbLocation As String, ByVal db As String) As String
        dx = dx.Replace("^", "&")
        dx = dx.Replace("`", "<")

        Dim Re As Microsoft.Office.Interop.Access.Dao.Recordset
        Dim i As Integer, [lib] As Integer, indexFields() As Integer, fld() As String
        Dim openTransaction2 As Integer
        Dim response As String
        Dim db2 As Microsoft.Office.Interop.Access.Dao.Database
        Dim k As Integer, key As String
        Dim lastPostingUID As Double

        Dim sep As String = Chr(149)
        Dim nsep As String = Chr(151)
        Dim bsep As String = Chr(155)
        dxTable = dxTable.Replace("~~", sep)
        dxIndex = dxIndex.Replace("~~", sep)
        dx = dx.Replace("~~", sep)
        dx = dx.Replace("~_", nsep)
        dx = dx.Replace("~|", bsep)

        Dim arDxTable() As String = dxTable.Split(sep)
        Dim arDx() As String = dx.Split(sep)
        Dim arDxIndex() As String = dxIndex.Split(sep)
        If dbLocation = "." Then dbLocation = System.AppDomain.CurrentDomain.BaseDirectory()
        If Left(dbLocation, 2) = "./" Then
            dbLocation = System.AppDomain.CurrentDomain.BaseDirectory() & Mid(dbLocation, 3, Len(dbLocation) - 2)
            dbLocation = dbLocation.Replace("/", "\")
        End If
        If dbLocation > "" And InStr(dbLocation, "\") = 0 Then
            If InStr(dbLocation, ".") = 0 Then dbLocation = "\" & dbLocation
            dbLocation = dbLocation.Replace(".", "\")
        End If
        If dbLocation = "" Then dbLocation = "c:\pbsvb"
        If Not Right(dbLocation, 1) = "\" Then dbLocation = dbLocation & "\"
        Dim rec As Integer
        Try
            db2 = DBEngine.OpenDatabase(dbLocation & db, False, False, ";pwd=" & dbPwd)
            ' Setting openTransaction2 to -1 records that BeginTrans has run, so the catch rolls
            ' back only an open transaction. Every table change and the counter increment commit
            ' or roll back together.
            DBEngine.BeginTrans() : openTransaction2 = -1
            For rec = 0 To arDx.Length - 1
                Re = db2.OpenRecordset(arDxTable(rec))
                Re.Index = arDxIndex(rec)
                ' indexFields maps each key field of the named index to the position of the same
                ' column in the header, matched case-insensitively. A key field missing from the
                ' header keeps 0 and so reads the first column.
                ReDim indexFields(db2.TableDefs(arDxTable(rec)).Indexes(arDxIndex(rec)).Fields.count - 1)
                ' uidIdx is the header position of a "uid" column, or -1 when the header has none.
                Dim uidIdx As Integer = -1
                Dim tmpFields() As String = arDx(rec).Split(bsep)
                Dim thisUpper As Integer = 0
                fld = tmpFields(0).Split(nsep)
                thisUpper = fld.GetUpperBound(0)
                Dim fldLCase(thisUpper) As String
                For [lib] = 0 To thisUpper
                    fldLCase([lib]) = LCase(fld([lib]))
                    If LCase(fldLCase([lib])) = "uid" Then uidIdx = [lib]
                Next
                key = ""
                For k = 0 To db2.TableDefs(arDxTable(rec)).Indexes(arDxIndex(rec)).Fields.count - 1
                    key = LCase(db2.TableDefs(arDxTable(rec)).Indexes(arDxIndex(rec)).Fields(k).name)
                    For i = 0 To thisUpper
                        If key = fldLCase(i) Then indexFields(k) = i
                    Next
                Next
                ' Data rows start at 1 because row 0 is the header.
                For i = 1 To tmpFields.GetUpperBound(0)
                    fld = tmpFields(i).Split(nsep)
                    thisUpper = fld.GetUpperBound(0)
                    If fld.Length < 1 Then Exit For
                    ' Only indexes of one to three fields can be searched; a longer index throws
                    ' and rolls back the whole batch.
                    If indexFields.Length = 1 Then
                        Re.Seek("=", fld(indexFields(0)))
                    ElseIf indexFields.Length = 2 Then
                        Re.Seek("=", fld(indexFields(0)), fld(indexFields(1)))
                    ElseIf indexFields.Length = 3 Then
                        Re.Seek("=", fld(indexFields(0)), fld(indexFields(1)), fld(indexFields(2)))
                    Else
                        Throw New Exception("Only 3 fields in each index are supported for this search...")
                    End If
                    ' With a uid column, a negative uid deletes the matched record, does nothing
                    ' when no record matches, and skips field assignment. Otherwise, exactly as
                    ' when there is no uid column, a match is edited and a miss is added.
                    If uidIdx > -1 Then
                        If Val(fld(uidIdx)) < 0 Then
                            If Not Re.NoMatch Then
                                If DeleteRec(Re) = False Then Throw New Exception("Error-Deleting " & Re.Name & "-" & errorMessage)
                            End If
                            Continue For
                        Else
                            If Not Re.NoMatch Then
                                If EditRec(Re) = False Then Throw New Exception("Error-Edit " & Re.Name & "-" & errorMessage)
                            Else
                                If AddNewRec(Re) = False Then Throw New Exception("Error-AddNew " & Re.Name & "-" & errorMessage)
                            End If
                        End If
                    Else
                        If Not Re.NoMatch Then
                            If EditRec(Re) = False Then Throw New Exception("Error-Edit " & Re.Name & "-" & errorMessage)
                        Else
                            If AddNewRec(Re) = False Then Throw New Exception("Error-AddNew " & Re.Name & "-" & errorMessage)
                        End If
                    End If

                    ' The uid and recordcount columns are never written. Type 10 values are cut to
                    ' the field Size and trimmed (Size 5 turns "Widgets" into "Widge"), and empty
                    ' becomes Null. Numeric types go through Val, so text like "abc" stores 0.
                    ' Dates are written only when IsDate accepts them, otherwise the field is left
                    ' as it was. Booleans store -1 for "true" or -1 and 0 for anything else.
                    For k = 0 To thisUpper
                        key = LCase(fldLCase(k))
                        If Not key = "uid" And Not key = "recordcount" Then
                            If Re.Fields(key).Type = 10 Then
                                If fld(k) > "" Then Re.Fields(key).Value = Trim(Left(fld(k), Re.Fields(key).Size) + "") Else Re.Fields(key).Value = System.DBNull.Value
                            ElseIf Re.Fields(key).Type = 4 Or Re.Fields(key).Type = 5 Or Re.Fields(key).Type = 6 Or Re.Fields(key).Type = 7 Then
                                Re.Fields(key).Value = Val(fld(k) + "")
                            ElseIf Re.Fields(key).Type = 8 Then
                                If IsDate(fld(k)) Then Re.Fields(key).Value = fld(k)
                            ElseIf Re.Fields(key).Type = 1 Then
                                If LCase(fld(k)) = "true" Or Val(fld(k)) = -1 Then Re.Fields(key).Value = -1 Else Re.Fields(key).Value = 0
                            Else
                                If fld(k) > "" Then Re.Fields(key).Value = fld(k) Else Re.Fields(key).Value = System.DBNull.Value
                            End If
                        End If
                    Next
                    If UpdateRec(Re) = False Then Throw New Exception("Error-Update " & Re.Name & "-" & errorMessage)
                Next
                Re.Close()
            Next

            ' The posting counter is incremented inside the same transaction, so it advances only
            ' when the whole batch commits.
            Re = db2.OpenRecordset("Select LastPostingUID from businfo")
            If EditRec(Re) = False Then Throw New Exception("Error-Edit " & Re.Name & "-" & errorMessage)
            Re.Fields("LastPostingUID").Value = Val(Re.Fields("LastPostingUID").Value & "") + 1

            lastPostingUID = Re.Fields("LastPostingUID").Value
            If UpdateRec(Re) = False Then Throw New Exception("Error-Update " & Re.Name & "-" & errorMessage)

            Re.Close()
            DBEngine.CommitTrans()
            db2.Close()
            response = Trim("Success")
        Catch ex As Exception
            PBS.LogError(Me.GetType().Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message)
            ' The rollback discards every table change made before the failure, and the recordset
            ' and database are closed even if they were never opened.
            If openTransaction2 = -1 Then DBEngine.Rollback()
            closeRS(Re)
            closeDB(db2)
            response = "!" + ex.Message
        End Try
        UpdateTablesDX = response
    End Function
    ''' <summary>
    ''' Downloads serverURL into fileName. An existing file is overwritten with the downloaded
    ''' bytes, and a new file is created through DownloadFile. HttpListenerException returns "!"
    ''' without logging, while any other exception is logged as well.
    ''' </summary>
    Friend Function copyFileFromServer(ByVal serverURL As String, ByVal fileName As String) As String
        Dim response As String
        Try
            Using client As New WebClient
                If Not File.Exists(fileName) Then
                    client.DownloadFile(serverURL, fileName)
                Else
                    File.WriteAllBytes(fileName, client.DownloadData(serverURL))
                End If
            End Using
            response = "Success"
        Catch ex As System.Net.HttpListenerException
            response = "!" & ex.Message
        Catch ex As Exception
            PBS.LogError(Me.GetType().Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message)
            response = "!" & ex.Message
        End Try

        copyFileFromServer = response
    End Function

    ''' <summary>
    ''' Returns the body at sURL as a string; on failure it returns "!" plus at most 250 characters
    ''' of the message.
    ''' </summary>
    Friend Function getWebData(ByVal sURL As String) As String
        ' load data from another source
        Dim response As String
        Try
            Using wc As New System.Net.WebClient()
                response = wc.DownloadString(sURL)
            End Using

        Catch ex As Exception
            PBS.LogError(Me.GetType().Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message)
            response = "!" & Mid(ex.Message, 1, 250)
        End Try

        getWebData = response
    End Function
    ''' <summary>
    ''' Both URLs are unescaped first. The same client instance then requests the login URL and then
    ''' the request URL, and only the second response is returned; the login response is discarded.
    ''' </summary>
    Friend Function getPartsCatalogData(ByVal dxLogin As String, ByVal dxRequests As String)
        Dim json As String = ""

        dxLogin = dxLogin.Replace("^", "&")
        dxLogin = dxLogin.Replace("`", "<")
        dxRequests = dxRequests.Replace("^", "&")
        dxRequests = dxRequests.Replace("`", "<")
        Try
            Using client As New CookieAwareWebClient
                Dim loginResponse As String = client.DownloadString(dxLogin)
                Dim file As String = client.DownloadString(dxRequests)
                json = file
            End Using
            getPartsCatalogData = json

        Catch ex As Exception
            PBS.LogError(Me.GetType().Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message)
            getPartsCatalogData = "!" & Mid(ex.Message, 1, 250)
        End Try
    End Function

    ''' <summary>
    ''' sqlCmd holds queries separated by "~~". In each query "^" becomes "&amp;", "`" becomes
    ''' "&lt;" and every "~" becomes "=". Each result replaces output, so only the last query's
    ''' DataSet is returned, with its table named like "12 Rows".
    ''' </summary>
    Friend Function GetPBSDataSQL(ByVal sqlCmd As String, ByVal DBLocation As String, Optional ByVal db As String = "", Optional ByVal maxRecords As Integer = 0) As DataSet
        Dim output As DataSet = New DataSet()
        Dim pbsData As DataTable
        Dim rc As Integer
        Dim sqlCount As String
        Dim sql As String = ""
        Dim errorDetails As String = ""
        Dim i As Integer

        Dim pos As Integer
        Dim sep As String = Chr(149)
        Dim ptrSep As String = Chr(151)
        Dim transSep As String = Chr(155)
        sqlCmd = sqlCmd.Replace("~~", sep)
        sqlCmd = sqlCmd.Replace("~_", ptrSep)
        sqlCmd = sqlCmd.Replace("~|", transSep)
        Dim sql3 As String = sqlCmd
        Dim arSQL() As String = sql3.Split(sep)
        Try
            errorDetails = ""
            Dim Stopwatch1 As New Stopwatch
            Dim timeTaken As String = ""
            Stopwatch1.Start()
            Dim sqlno As Integer
            For sqlno = 0 To arSQL.Length - 1
                Dim Stopwatch2 As New Stopwatch
                timeTaken = ""
                Stopwatch2.Start()
                sql = arSQL(sqlno)
                sql = sql.Replace("^", "&")
                sql = sql.Replace("`", "<")
                sql = sql.Replace("~", "=")
                If maxRecords > 0 Then
                    Dim tallyIt As Boolean = InStr(sql, ",") > 0 And InStr(sql, ".") = 0 And InStr(LCase(sql), "sum") = 0 And InStr(LCase(sql), "count") = 0 And InStr(LCase(sql), " as ") = 0
                    If tallyIt Then
                        pos = InStr(LCase(sql), "from ")
                        Dim firstField As String = Mid(sql, 1, pos)
                        Dim fields() As String = firstField.Split(",")
                        Dim newfield As String = fields(0)
                        Dim from As Integer = 0
                        For i = 1 To Len(newfield)
                            If Mid(newfield, i, 1) = " " Then from = i
                        Next
                        fields(0) = Mid(newfield, from, Len(newfield) - from + 1)
                        Dim last As String = Trim(fields(fields.Length - 1))
                        Dim to1 As Integer = 0

                        For i = 1 To Len(last)
                            If Mid(last, i, 1) = " " Then
                                to1 = i
                                Exit For
                            End If

                        Next

                        fields(fields.Length - 1) = Mid(last, 1, to1)
                        Dim countFields As String = String.Join(",", fields)
                        countFields = countFields.Replace(" ", "")

                    End If
                    ' The count query reuses the FROM clause up to ORDER BY, or up to PIVOT when
                    ' there is no ORDER BY. For "SELECT a FROM T WHERE x=1 ORDER BY a", Mid stops
                    ' before the space ahead of ORDER BY, giving "Select Count (*) FROM T WHERE
                    ' x=1".
                    pos = InStr(LCase(sql), "from ")
                    Dim pos2 As Integer = InStr(LCase(sql), "order by")
                    If pos2 = 0 Then pos2 = InStr(LCase(sql), "pivot")
                    If pos2 > 0 Then
                        sqlCount = "Select Count (*) " & Mid(sql, pos, pos2 - pos - 1)
                    Else
                        sqlCount = "Select Count (*) " & Mid(sql, pos, Len(sql) - pos + 1)
                    End If
                    output = PBS.getD(sqlCount, DBLocation, db)
                    If Mid(output.DataSetName, 1, 1) = "!" Then Throw New Exception(output.DataSetName)
                    pbsData = output.Tables(0)
                    If pbsData.Rows.Count > 0 Then
                        ' The first cell of the count result becomes rc; an empty result gives 0.
                        rc = pbsData.Rows(0)(0)
                    Else
                        rc = 0
                    End If
                End If
                output = PBS.getD(sql, DBLocation, db)
                If Mid(output.DataSetName, 1, 1) = "!" Then Throw New Exception(output.DataSetName)
                pbsData = output.Tables(0)
                ' With maxRecords 0 the name uses the returned row count; otherwise it uses the
                ' count query's total, which can differ from the rows in the returned table.
                If maxRecords = 0 Then rc = pbsData.Rows.Count
                pbsData.TableName = Trim(Str(rc)) + " Rows"
                Stopwatch2.Stop()
            Next
            Stopwatch1.Stop()
            GetPBSDataSQL = output
        Catch es As Exception
            ' On failure DataSetName carries "!" plus the message, and output may still hold an
            ' earlier query's result.
            Dim error3 As String = "!" & es.Message
            output.DataSetName = error3
            PBS.LogError("DataAccess : " + System.Reflection.MethodBase.GetCurrentMethod().Name, es.Message + " " + sqlCmd)
            GetPBSDataSQL = output
        End Try
    End Function

End Class
