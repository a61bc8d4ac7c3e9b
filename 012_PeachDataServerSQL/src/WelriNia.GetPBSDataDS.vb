' Gets query results either from a remote server over HTTP or from the local SQL Server
' connection, and returns a DataSet or text rather than throwing. GetPBSDataDS chooses the route
' and turns DX text into a DataTable named "Data", or "Data:" plus a count. GetPBSDataSQL runs one
' or more commands on sqldb. getServerDataDX and getServerData post form data to the server page
' and return the reply as text or as a table. A leading "!" in DataSetName or in the returned
' string marks failure.
Option Strict Off
Imports Microsoft.VisualBasic
Imports System.Data
Imports System.Data.SqlTypes
Partial Public Class WelriNia

    Friend Function GetPBSDataDS(sqlCmd As String, DBLocation As String, db As String, Optional maxRecords As Integer = 0, Optional TypedData As Boolean = False, Optional remoteServerIP As String = "", Optional pageField As String = "", Optional ownerLock As Boolean = False, Optional key As String = "") As DataSet
        Dim ds As New DataSet
        Dim dt As DataTable
        Try
            ' Only a non-empty address that does not contain "localhost" goes remote. "&" and "<"
            ' in the SQL are sent as "^" and "`" so they do not break the form fields, the same
            ' substitution this class reverses on incoming text. key is appended only when given.
            If remoteServerIP > "" And InStr(LCase(remoteServerIP), "localhost") = 0 Then
                ' SQLCMD should have everything in it now... 
                ds = getServerData(remoteServerIP, "f=getpbsdatadx&sql=" & sqlCmd.Replace("&", "^").Replace("<", "`") & "&lcn=" & DBLocation & "&db=" & db & "&maxrecs=" & Trim(Str(maxRecords)) & "&typeData=" & CStr(TypedData) & "&serverip=" & "&pageField=" & pageField & "&ownerlock=" & ownerLock.ToString & If(key > "", "&key=" & key, ""))
            Else
                Dim dx As String = GetPBSDataSQLDX(sqlCmd, DBLocation, db, maxRecords, TypedData)
                If Mid(dx, 1, 1) = "!" Then
                    Throw New Exception(dx)
                End If
                dt = New DataTable
                ' DX containing "|datatype" carries column types and goes to the typed parser; any
                ' other DX gives string columns.
                If InStr(LCase(dx), "|datatype") = 0 Then
                    dt = CreateDataTableFromDX(dx)
                Else
                    dt = CreateTypedDataTableFromDX(dx)
                End If

                ' A numeric TableName from the parser is kept after "Data:", so "25" becomes
                ' "Data:25"; anything else becomes just "Data".
                If PBS.fnVal(dt.TableName) > 0 Then
                    dt.TableName = "Data:" & dt.TableName
                Else
                    dt.TableName = "Data"
                End If
                ds.Tables.Add(dt)
            End If

            Return ds
        Catch ex As Exception
            ' DataSetName gets the message cut to 250 characters, while the log gets the full
            ' message and the SQL.
            ds.DataSetName = "!" & Mid(ex.Message, 1, 250)
            PBS.LogError("DataAccess : " & System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message & " " & sqlCmd)
            Return ds
        End Try
    End Function

    ''' <summary>
    ''' Runs commands separated by "~~" in order on one sqldb connection and returns the DataSet of
    ''' the last one, since ds is replaced on every pass. In each command, "^", "`" and any
    ''' remaining "~" are turned back into "&amp;", "&lt;" and "=".
    ''' </summary>
    Friend Function GetPBSDataSQL(sqlCmd As String, DBLocation As String, Optional db As String = "", Optional maxRecords As Integer = 0) As DataSet
        ' Version 3.0.3.3 - added for P2PB into updates

        Dim i, x, y, numRows As Integer
        Dim sorter As String = ""
        Dim tableName As String = ""
        Dim rr() As String
        Dim s As String = ""
        Dim dt As DataTable
        Dim sqlCmd1 As String = ""
        Dim ds As New DataSet
        Dim cell1, cell2, cell3 As String
        cell1 = Chr(149)
        cell2 = Chr(151)
        cell3 = Chr(155)
        sqlCmd = sqlCmd.Replace("~~", cell1)
        sqlCmd = sqlCmd.Replace("~_", cell2)
        sqlCmd = sqlCmd.Replace("~|", cell3)
        rr = sqlCmd.Split(cell1)
        Try
            s = ""
            Dim sw1 As New Stopwatch
            sw1.Start()
            sqldb.open(DBLocation, db)
            For i = 0 To rr.Length - 1
                Dim sw2 As New Stopwatch
                s = ""
                sw2.Start()
                Dim cmd As String = rr(i)
                cmd = cmd.Replace("^", "&").Replace("`", "<").Replace("~", "=")
                If maxRecords > 0 Then
                    If (InStr(cmd, ",") > 0 And InStr(cmd, ".") = 0 And InStr(LCase(cmd), "sum") = 0 And InStr(LCase(cmd), "count") = 0 And InStr(LCase(cmd), " as ") = 0) Then
                        ' if there is more than one column and we have NOT told it the column name... 
                        x = InStr(LCase(cmd), "from ")
                        Dim r1 As String = Mid(cmd, 1, x)
                        Dim rrr() As String = r1.Split(",")
                        Dim lastFld As String = rrr(0)
                        Dim fldstart As Integer = 0
                        Dim end1 As Integer = rrr.Length
                        For y = 1 To Len(lastFld)
                            ' find the first table name...
                            If Mid(lastFld, y, 1) = " " Then
                                fldstart = y
                            End If
                        Next
                        rrr(0) = Mid(lastFld, fldstart, Len(lastFld) - fldstart + 1)
                        Dim l1 As String = Trim(rrr(end1 - 1))
                        Dim ff As Integer = 0
                        For y = 1 To Len(l1)
                            If Mid(l1, y, 1) = " " Then
                                ff = y
                                Exit For
                            End If
                        Next
                        rrr(end1 - 1) = Mid(l1, 1, ff)
                        s = String.Join(",", rrr)
                        s = s.Replace(" ", "")
                    End If
                    ' The command itself still runs unchanged; maxRecords only makes the row count
                    ' come from a separate Count(*) over the FROM part. That part is cut before
                    ' "order by", or else before "pivot". For "select a,b from T order by a", x is
                    ' 12, y is 19 and Mid takes 6 characters, giving "Select Count (*) from T".
                    x = InStr(LCase(cmd), "from ")
                    y = InStr(LCase(cmd), "order by")
                    If y = 0 Then y = InStr(LCase(cmd), "pivot")
                    If y > 0 Then
                        sqlCmd1 = "Select Count (*) " & Mid(cmd, x, y - x - 1)
                    Else
                        sqlCmd1 = "Select Count (*) " & Mid(cmd, x, Len(cmd) - x + 1)
                    End If
                    ds = sqldb.getData(sqlCmd1, "")
                    If Mid(ds.DataSetName, 1, 1) = "!" Then Throw New Exception(ds.DataSetName)
                    dt = ds.Tables(0)
                    If dt.Rows.Count > 0 Then
                        numRows = CInt(dt.Rows(0)(0))
                    Else
                        numRows = 0
                    End If
                End If
                ' Go get the Result set from the SQLDB ... 
                ds = sqldb.getData(cmd, "")
                If Mid(ds.DataSetName, 1, 1) = "!" Then Throw New Exception(ds.DataSetName)

                dt = ds.Tables(0)
                ' Without maxRecords the count is simply the number of rows returned; either way
                ' the table is named like "25 Rows".
                If maxRecords = 0 Then
                    ' then assign the Real number of rows instead of limiting it to just the maxRecords...
                    numRows = dt.Rows.Count
                End If
                dt.TableName = Trim(Str(numRows)) & " Rows"
                sw2.Stop()

            Next
            sqldb.close()
            sw1.Stop()
            Return ds

        Catch ex As Exception
            sqldb.close()
            Dim errText As String = "!" & ex.Message
            ds.DataSetName = errText
            PBS.LogError("DataAccess : " & System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message & " " & sqlCmd)
            Return ds
        End Try
    End Function


    ''' <summary>
    ''' Posts postdata, after fnPOLKey, as a UTF-8 form body with no proxy to the
    ''' peachonlineserver.aspx page under the address from setProtocol, and returns the reply text.
    ''' A reply starting with "!" is logged and returned cut to 250 characters, as are network
    ''' errors.
    ''' </summary>
    Friend Function getServerDataDX(ServerURL As String, postdata As String) As String
        Dim res As String = ""
        Try
            Dim url As String = setProtocol(ServerURL) & "/peachonline/peachonlineserver.aspx"
            postdata = fnPOLKey(postdata)
            Using wc As New System.Net.WebClient
                wc.Proxy = Nothing
                wc.Headers.Add("Content-Type", "application/x-www-form-urlencoded")
                Dim postBINdata As Byte() = System.Text.Encoding.UTF8.GetBytes(postdata)
                Dim responseData As Byte() = wc.UploadData(New Uri(url), "POST", postBINdata)
                res = System.Text.Encoding.UTF8.GetString(responseData)
            End Using
            If Mid(res, 1, 1) = "!" Then
                Throw New Exception(res)
            End If

            Return res
        Catch ex As Exception
            PBS.LogError("DataAccess : " & System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message & " " & postdata)
            Return "!" & Mid(ex.Message, 1, 250)
        End Try
    End Function
    ''' <summary>
    ''' Makes the same post as getServerDataDX. A reply containing "~" is parsed as DX, like local
    ''' results. Any other reply becomes a one-column "Result" table holding that text as its single
    ''' row, and the text, cut to 250 characters, also goes into TableName and DataSetName, so a
    ''' plain "OK" reply gives DataSetName "OK".
    ''' </summary>
    Friend Function getServerData(ServerURL As String, postdata As String) As DataSet
        Dim res As String = ""
        Dim ds As New DataSet
        Try
            Dim url As String = setProtocol(ServerURL) & "/peachonline/peachonlineserver.aspx"
            postdata = fnPOLKey(postdata)

            Using wc As New System.Net.WebClient
                wc.Proxy = Nothing
                wc.Headers.Add("Content-Type", "application/x-www-form-urlencoded")
                Dim postBINdata As Byte() = System.Text.Encoding.UTF8.GetBytes(postdata)
                Dim responseData As Byte() = wc.UploadData(New Uri(url), "POST", postBINdata)
                res = System.Text.Encoding.UTF8.GetString(responseData)
            End Using
            If Mid(res, 1, 1) = "!" Then
                Throw New Exception(res)
            End If
            Dim dt As New DataTable
            If InStr(res, "~") > 0 Then
                If InStr(LCase(res), "|datatype") = 0 Then
                    dt = CreateDataTableFromDX(res)
                Else
                    dt = CreateTypedDataTableFromDX(res)
                End If
                If PBS.fnVal(dt.TableName) > 0 Then
                    dt.TableName = "Data:" & dt.TableName
                Else
                    dt.TableName = "Data"
                End If
            Else
                dt.Columns.Add("Result")
                dt.Rows.Add(res)
                dt.TableName = Mid(res, 1, 250)
                ds.DataSetName = Mid(res, 1, 250)
            End If
            ds.Tables.Add(dt)
            Return ds
        Catch ex As Exception
            ds.DataSetName = "!" & Mid(ex.Message, 1, 250)
            PBS.LogError("DataAccess : " & System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message & " " & postdata)
            Return ds
        End Try
    End Function


End Class
