' Runs one or more SQL queries against a password-protected Access database through DAO and
' returns each result as DX text, or hands the request to a remote server. GetPBSDataDX first
' normalises the database folder and checks the read lock. It then splits the command into
' separate queries and, where a record limit applies, runs a count query before opening each real
' recordset. Two helpers post form data to a remote server page and return the reply either as
' text or wrapped in a DataSet. Errors are reported in the returned value: a string, table name or
' DataSet name starting with "!" marks a failure, and every error path calls LogError.
Option Strict Off
Imports System.Data.SqlClient

Imports Microsoft.Office
Imports System.Data
Imports System.Data.OleDb
Imports Microsoft.Office.Interop.Access.Dao
Imports DAO = Microsoft.Office.Interop.Access.Dao
Imports System.IO.Compression
Imports GemBox.Spreadsheet
Imports QuasaNo.PeachWeb


Partial Public Class JalneRio
    Inherits System.Web.Services.WebService

    ''' <summary>
    ''' Returns the DX text of each query in sqlCmd, in order and joined by "~~", or "!" plus a
    ''' message. maxRecords, TypedData and the matching pageField entry are passed to the DX
    ''' builders for each query.
    ''' </summary>
    Friend Function GetPBSDataDX(ByVal sqlCmd As String, ByVal DBLocation As String, ByVal db As String, Optional ByVal maxRecords As Integer = 0, Optional ByVal TypedData As Boolean = False, Optional ByVal remoteServerIP As String = "", Optional ByVal pageField As String = "", Optional ByVal ownerLock As Boolean = False, Optional ByVal key As String = "") As String
        Dim dtTable As String
        Dim tbls() As String
        Dim pgeFlds() As String
        Dim xmlData As String
        Dim errMessage As String

        Dim db1 As DAO.Database
        Dim rs1 As DAO.Recordset
        Dim SQLdata As String
        Dim t As Integer
        Dim dataStr As String

        Dim swTotal As New Stopwatch
        swTotal.Start()

        Dim swConnect As New Stopwatch
        swConnect.Start()

        ' A location in the peach\peachacc folder, written with single or doubled backslashes, is
        ' replaced by p:\peachacc before the remote branch, so remote calls get the rewritten
        ' value too.
        If InStr(LCase(DBLocation), "peach\peachacc") > 0 Or InStr(LCase(DBLocation), "peach\\peachacc") > 0 Then DBLocation = "p:\peachacc"

        ' A non-empty remoteServerIP hands the whole request, still encoded, to
        ' getRemotePbsDataDX, and nothing below runs.
        If remoteServerIP > "" Then
            Return getRemotePbsDataDX(sqlCmd, DBLocation, db, remoteServerIP, maxRecords, TypedData, pageField, ownerLock, key)
        End If

        ' Unless the caller already owns the lock, a READ lock status starting with "!" is
        ' returned unchanged.
        If Not ownerLock Then
            Dim lockStatus As String = getLockStatus(DBLocation, "READ", "")
            If Mid(lockStatus, 1, 1) = "!" Then Return lockStatus
        End If

        dtTable = ""
        xmlData = ""
        errMessage = ""
        SQLdata = ""
        dataStr = ""

        Dim fldSep As String = Chr(149)
        Dim rowSep As String = Chr(151)
        Dim colSep As String = Chr(155)
        ' The three escapes become single separator characters before the split. Because of this,
        ' a "~_" or "~|" inside a query becomes a separator here and is never decoded later as "="
        ' plus a character.
        sqlCmd = sqlCmd.Replace("~~", fldSep) 'to allow for calendar query delimiter
        sqlCmd = sqlCmd.Replace("~_", rowSep) 'to allow for calendar query delimiter
        sqlCmd = sqlCmd.Replace("~|", colSep) 'to allow for calendar query delimiter
        pageField = pageField.Replace("~~", fldSep) 'to allow for calendar query delimiter
        tbls = sqlCmd.Split(fldSep)
        pgeFlds = pageField.Split(fldSep)

        Dim t1 As New Stopwatch
        t1.Start()


        Try

            ' "." means the application base folder, and "./a/b" becomes the base folder plus
            ' "a\b". A value with no backslash uses dots as separators, so "c:.pbs" becomes
            ' "c:\pbs" and "data" becomes "\data".
            If DBLocation = "." Then DBLocation = AppDomain.CurrentDomain.BaseDirectory
            If Left(DBLocation, 2) = "./" Then
                DBLocation = AppDomain.CurrentDomain.BaseDirectory & Mid(DBLocation, 3, Len(DBLocation) - 2)
                DBLocation = DBLocation.Replace("/", "\")
            End If
            If DBLocation > "" And InStr(DBLocation, "\") = 0 Then
                If InStr(DBLocation, ".") = 0 Then DBLocation = "\" & DBLocation
                DBLocation = DBLocation.Replace(".", "\")
            End If

            If DBLocation = "" Then DBLocation = "c:\pbsvb"


            ' The trailing backslash is needed because the file name in db is appended directly
            ' when opening.
            If Right(DBLocation, 1) <> "\" Then DBLocation = DBLocation + "\"
            If InStr(LCase(DBLocation), "\reports\") > 0 Then DBLocation = setDBLcn(DBLocation)
            swConnect.Stop()

            ' DAO opens the file shared and read-only, using the dbPwd password.
            db1 = DBEngine.OpenDatabase(DBLocation & db, False, True, ";pwd=" & dbPwd)

            t1.Stop()
            Dim hasActivation999 As Boolean = False

            ' Activated999 is read only for pbs.mdb queries that mention pbstrans or stktrans. If
            ' BusInfo cannot be read, the error is swallowed and the flag stays False, so no
            ' sql999 rewrite is done.
            If LCase(db) = "pbs.mdb" And (InStr(LCase(sqlCmd), "pbstrans") > 0 Or InStr(LCase(sqlCmd), "stktrans") > 0) Then
                Try
                    Dim rs2 As DAO.Recordset
                    rs2 = db1.OpenRecordset("Select Activated999 from BusInfo")
                    hasActivation999 = CBool(rs2.Fields("Activated999").Value)
                    closeRS(rs2)
                Catch ex As Exception
                End Try
            End If
            Dim pbsTrans As String = ""


            Dim t5 As New Stopwatch
            Dim t6 As New Stopwatch
            t5.Start()

            For t = 0 To tbls.Length - 1
                'test for maxRecords parameter
                dataStr = ""
                pbsTrans = ""
                dataStr = tbls(t)
                dataStr = dataStr.Replace("^", "&").Replace("`", "<").Replace("~", "=") 'encoding of the reserved characters
                Dim fromLoc As Integer
                Dim intRecCnt As Integer
                ' A total count is computed only when a limit applies, through maxRecords or a TOP
                ' clause; otherwise intRecCnt is 0.
                If maxRecords > 0 Or InStr(LCase(dataStr), " top ") > 0 Then
                    t5.Start()
                    ' The bare column list pbsTrans is derived only for simple selects: a comma
                    ' present, and no dots, sum, count or transform.
                    If InStr(dataStr, ",") > 0 And InStr(dataStr, ".") = 0 And InStr(LCase(dataStr), "sum") = 0 And InStr(LCase(dataStr), "count") = 0 And InStr(LCase(dataStr), "transform") = 0 Then
                        ' fromLoc points at the "f" of " from ", so "select part, descr from
                        ' product" gives "select part, descr f". That splits into "select part"
                        ' and " descr f", which are cut to " part" (from the last space) and
                        ' "descr " (up to the first space). Joining them and removing spaces gives
                        ' "part,descr".
                        fromLoc = InStr(LCase(dataStr), " from ") + 1
                        Dim frmStr As String = Mid(dataStr, 1, fromLoc)
                        frmStr = frmStr.Replace(" ,", ",")
                        Dim fldsArray() As String = frmStr.Split(",")
                        Dim useFld As String = fldsArray(0)
                        Dim lastSpace As Integer = 0
                        Dim arSize As Integer = fldsArray.Length
                        For s = 1 To Len(useFld)
                            If Mid(useFld, s, 1) = " " Then lastSpace = s
                        Next
                        fldsArray(0) = Mid(useFld, lastSpace, Len(useFld) - lastSpace + 1)
                        Dim lastStr As String = Trim(fldsArray(arSize - 1))
                        Dim lastSpace2 As Integer = 0
                        For s = 1 To Len(lastStr)
                            If Mid(lastStr, s, 1) = " " Then
                                lastSpace2 = s
                                Exit For
                            End If
                        Next
                        fldsArray(arSize - 1) = Mid(lastStr, 1, lastSpace2)
                        pbsTrans = String.Join(",", fldsArray)
                        pbsTrans = pbsTrans.Replace(" ", "")
                    End If
                    ' The count query keeps the FROM clause up to the first "order by", else
                    ' "pivot", else "union", and drops the space before it. For example, "select
                    ' a,b from t order by a" gives "Select Count (*) from t".
                    fromLoc = InStr(LCase(dataStr), " from ") + 1
                    Dim orderBy As Integer = InStr(LCase(dataStr), "order by")
                    If orderBy = 0 Then orderBy = InStr(LCase(dataStr), "pivot")
                    If orderBy = 0 Then orderBy = InStr(LCase(dataStr), "union") '***09/04/2017 to account for union queries in client side
                    If orderBy > 0 Then
                        SQLdata = "Select Count (*) " & Mid(dataStr, fromLoc, orderBy - fromLoc - 1)
                    Else
                        SQLdata = "Select Count (*) " & Mid(dataStr, fromLoc, Len(dataStr) - fromLoc + 1)
                    End If
                    If hasActivation999 Then SQLdata = sql999(SQLdata) 'to account for the 999 transaction
                    SQLdata = setDBOpenString(SQLdata, DBLocation) 'added for logging
                    ' A failed open is retried once after Delay(). A second failure aborts the
                    ' whole request through the outer Catch.
                    Try
                        rs1 = db1.OpenRecordset(SQLdata)
                    Catch ex As Exception
                        Delay()
                        Try
                            rs1 = db1.OpenRecordset(SQLdata)
                        Catch ex1 As Exception
                            Throw New Exception(ex1.Message)     'access database may be locked wait for next server try
                        End Try
                    End Try
                    intRecCnt = 0
                    If rs1.RecordCount > 0 Then
                        '***09/08/2017
                        intRecCnt = rs1.Fields(0).Value
                    End If
                    closeRS(rs1)
                Else
                    intRecCnt = 0
                End If
                t5.Stop()
                t6.Start()
                If hasActivation999 Then dataStr = sql999(dataStr)
                dataStr = setDBOpenString(dataStr, DBLocation) 'added for logging
                Try
                    rs1 = db1.OpenRecordset(dataStr)
                Catch ex As Exception
                    Delay()
                    Try
                        rs1 = db1.OpenRecordset(dataStr)
                    Catch ex1 As Exception
                        Throw New Exception(ex1.Message)     'access database may be locked wait for next server try
                    End Try
                End Try

                Dim srtScr As String = ""
                ' The paging field is the pageField entry at the same index as the query, or empty
                ' when there is no such entry.
                If pageField > "" Then If pgeFlds.Length > t Then srtScr = pgeFlds(t)

                ' Any " as " in the query clears pbsTrans, so the builders receive an empty column
                ' list.
                If InStr(LCase(dataStr), " as ") > 0 Then pbsTrans = ""

                If Not TypedData Then
                    dtTable = CreateDXFromRecordset(rs1, intRecCnt, pbsTrans, maxRecords, srtScr)
                Else
                    dtTable = CreateTypedDXFromRecordset(rs1, intRecCnt, pbsTrans, maxRecords, srtScr)
                End If

                ' Results are joined with the literal "~~" text, not with the separator character
                ' used to split the input.
                If t = 0 Then
                    xmlData += dtTable
                Else
                    xmlData += "~~" + dtTable
                End If

                closeRS(rs1)
            Next


            t6.Stop()

            closeDB(db1)


            swTotal.Stop()
            Return xmlData
        Catch ex As Exception
            ' The "!" prefix lets callers test the first character; the original sqlCmd is logged
            ' with the message.
            Dim retError As String = "!" & ex.Message
            closeRS(rs1)
            closeDB(db1)
            LogError("DataAccess : " & _
           System.Reflection.MethodBase.GetCurrentMethod().Name, _
           ex.Message & " " & sqlCmd)
            Return retError
        End Try

    End Function


    ''' <summary>
    ''' Sends postdata, after fnPOLKey, as UTF-8 form data to the server page under ServerURL and
    ''' returns the reply text. On failure it returns "!" plus at most 250 characters of the
    ''' message.
    ''' </summary>
    Friend Function getServerDataDX(ServerURL As String, postdata As String) As String

        Dim cResult As String = ""
        Dim finalResults = ""
        Dim pURL As String

        Try

            pURL = setProtocol(ServerURL) & "/peachonline/peachonlineserver.aspx"
            postdata = fnPOLKey(postdata)
            Using client As New System.Net.WebClient
                Dim encoding As New System.Text.UTF8Encoding
                Dim byteData As Byte() = encoding.GetBytes(postdata)
                ' Setting Proxy to Nothing makes WebClient connect directly rather than through a
                ' system proxy.
                client.Proxy = Nothing
                client.Headers.Add("Content-Type", "application/x-www-form-urlencoded")

                Dim postArr As Byte() = client.UploadData(New Uri(pURL), "POST", byteData)
                cResult = encoding.GetString(postArr)

            End Using

            ' A reply starting with "!" is thrown so that it is logged in the Catch. The returned
            ' text then begins "!!", because the message itself already starts with "!".
            If Mid(cResult, 1, 1) = "!" Then
                Throw New System.Exception(cResult)
            End If
            finalResults = cResult
            Return finalResults
        Catch ex As Exception
            LogError("DataAccess : " & _
        System.Reflection.MethodBase.GetCurrentMethod().Name, _
        ex.Message & " " & postdata)
            Return "!" & Mid(ex.Message, 1, 250)
        End Try
    End Function
    ''' <summary>
    ''' Makes the same request as getServerDataDX but wraps the reply in a one-table DataSet.
    ''' Failures are signalled by a DataSetName starting with "!", not by an exception.
    ''' </summary>
    Friend Function getServerData(ServerURL As String, postdata As String) As DataSet
        Dim cResult As String = ""
        Dim finalResults = ""
        Dim pURL As String
        Dim resultSet As New DataSet
        Try
            pURL = setProtocol(ServerURL) & "/peachonline/peachonlineserver.aspx"
            postdata = fnPOLKey(postdata)
            Using client As New System.Net.WebClient
                Dim encoding As New System.Text.UTF8Encoding
                Dim byteData As Byte() = encoding.GetBytes(postdata)
                client.Proxy = Nothing
                client.Headers.Add("Content-Type", "application/x-www-form-urlencoded")
                Dim postArr As Byte() = client.UploadData(New Uri(pURL), "POST", byteData)
                cResult = encoding.GetString(postArr)
            End Using
            If Mid(cResult, 1, 1) = "!" Then
                Throw New System.Exception(cResult)
            End If
            Dim dt As New DataTable

            ' A reply containing "~" is parsed as DX text, and "|datatype" in any case selects the
            ' typed parser.
            If InStr(cResult, "~") > 0 Then

                If InStr(LCase(cResult), "|datatype") = 0 Then dt = CreateDataTableFromDX(cResult) Else dt = CreateTypedDataTableFromDX(cResult)

                ' The parser's table name carries status. A "!" name is copied to the DataSet
                ' name; a positive number such as "25" becomes "Data:25"; anything else becomes
                ' "Data".
                If Mid(dt.TableName, 1, 1) = "!" Then
                    resultSet.DataSetName = dt.TableName
                ElseIf fnVal(dt.TableName) > 0 Then
                    dt.TableName = "Data:" & dt.TableName
                Else
                    dt.TableName = "Data"
                End If
            Else
                ' A reply without "~" becomes a one-row "Result" table, and its first 250
                ' characters name both the table and the DataSet.
                dt.Columns.Add("Result")
                dt.Rows.Add(cResult)
                dt.TableName = Mid(cResult, 1, 250)
                resultSet.DataSetName = Mid(cResult, 1, 250)
            End If

            resultSet.Tables.Add(dt)
            Return resultSet
        Catch ex As Exception
            ' On this path the DataSet may hold no table, so DataSetName must be checked before
            ' reading Tables.
            resultSet.DataSetName = "!" & Mid(ex.Message, 1, 250)
            LogError("DataAccess : " & _
        System.Reflection.MethodBase.GetCurrentMethod().Name, _
        ex.Message & " " & postdata)
            Return resultSet


        End Try
    End Function

End Class
