' Serves a web page's data back end: it reads an Access user database and runs queries through OLE
' DB, returning the results as delimited text. It also provides a character-shift string encoder,
' numeric keys derived from a checksum, a daily token kept in key.pbs, and a retrying error log.
' Getv12User and GetCDX take the same steps. Each resolves the database folder and picks the JET
' or ACE provider from whether DBVersion12.ini exists. Each fills a DataSet and flattens it into
' rows joined by "~|" whose fields are joined by "~_". Failures are written through LogError and
' returned as the message prefixed with "!", so callers tell errors apart by the leading
' character.
Imports System.Web.HttpContext
Imports System.Windows
Imports System.Data
Imports System.IO
Imports System.Data.OleDb
Imports System.Drawing.Imaging
Imports System.Math
Imports System.IO.Compression

Namespace PeachOnlineServer
Partial Public Class PeachOnlineServer

    Inherits System.Web.UI.Page


    ''' <summary>
    ''' Returns 12 when DBVersion12.ini sits in the application base folder and 2 otherwise; the
    ''' query methods below repeat the same file test to choose the ACE 12 provider over JET 4.0.
    ''' </summary>
    Private Function accessVersion() As Integer
        If File.Exists(AppDomain.CurrentDomain.BaseDirectory & "DBVersion12.ini") Then
            Return 12
        End If
        Return 2
    End Function
    Private Function isSQLConnection() As Boolean
        If File.Exists(AppDomain.CurrentDomain.BaseDirectory & "SQLConnection.ini") Then
            Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' Encodes when decodeYN is False and decodes when it is True. The input is reversed, then
    ''' every character at an odd index whose code is 127 or less is shifted by one: up when
    ''' encoding, down when decoding. Example encode of "abc": reversed "cba", index 1 'b' becomes
    ''' 'c', giving "cca", returned as "#@!cca"; decoding "#@!cca" strips the prefix, reverses to
    ''' "acc" and lowers index 1, giving "abc".
    ''' </summary>
    Public Function encData(ByVal strParam As String, ByVal decodeYN As Boolean)

        Dim sw As New Stopwatch : sw.Start()


        Dim ascit As Integer = 0
        Dim ckkk As Char()

        Try
            encData = ""
            If decodeYN Then
                ' Drops the three-character marker that encoding adds in front.
                strParam = strParam.Remove(0, 3) '"#@!" "it still has to be reveristed and decoded
            End If

            ckkk = Reverse(strParam.ToCharArray())
            For charIndex As Integer = 0 To ckkk.Length - 1
                ascit = Asc(ckkk(charIndex))
                ' Characters above 127 are never shifted, whatever their position.
                If charIndex Mod 2 = 0 Or ascit > 127 Then
                    If decodeYN Then
                        ascit = Asc(ckkk(charIndex)) - 0
                    Else
                        ascit = Asc(ckkk(charIndex)) + 0
                    End If
                Else
                    If decodeYN Then
                        ascit = Asc(ckkk(charIndex)) - 1
                    Else
                        ascit = Asc(ckkk(charIndex)) + 1
                    End If

                End If
                ckkk(charIndex) = Chr(ascit)
            Next
            encData = String.Join("", New String() {New String(ckkk)})
            If Not decodeYN Then encData = "#@!" & encData

            sw.Stop()
            Return encData

        Catch ex As Exception
            LogError(Me.GetType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message)
            ' Errors come back as "!" plus the message instead of throwing, after being logged.
            Return "!" & ex.Message
        End Try
    End Function

    ''' <summary>
    ''' Builds an eight-digit checksum key: each of the first 300 characters contributes its
    ''' character code times the square of its 1-based position. The sum is reduced modulo
    ''' 10,000,000 and offset by 90,000,000, so the key lies between 90000000 and 99999999. Example
    ''' "AB": 65*1 + 66*4 = 329, giving "90000329". Trim removes the leading sign space that Str
    ''' adds to positive numbers.
    ''' </summary>
    Private Function createKey(ByVal rpContents As String) As String

        Dim KeyC As Integer = Len(rpContents)
        Dim KeyD As Double = 0
        For KeyB = 1 To Len(rpContents)
            If KeyB <= 300 Then
                KeyD = KeyD + (Asc(Mid(rpContents, KeyB, 1)) * KeyB * KeyB)
            End If
        Next KeyB
        KeyD = (KeyD Mod 10000000) + 90000000

        createKey = Trim(Str(KeyD))
    End Function

    ''' <summary>
    ''' Appends "&amp;key=" plus the same checksum as createKey, followed by the current file time
    ''' with its first digit replaced by "O". Input that already contains "&amp;key" in any letter
    ''' case is returned unchanged, so repeated calls do not stack keys.
    ''' </summary>
    Private Function fnPOLKey(ByVal strParam As String) As String

        Dim KeyC As Integer = Len(strParam)
        Dim KeyD As Double
        For KeyB = 1 To KeyC
            If KeyB <= 300 Then KeyD = KeyD + (Asc(Mid(strParam, KeyB, 1)) * KeyB * KeyB)
        Next KeyB
        KeyD = (KeyD Mod 10000000) + 90000000
        If InStr(LCase(strParam), "&key") > 0 Then
            fnPOLKey = strParam
        Else
            Dim ggg As String = Now.ToFileTime
            ' The Mid statement overwrites the first character in place, leaving the string length
            ' unchanged.
            Mid(ggg, 1, 1) = "O"
            fnPOLKey = strParam & "&key=" & Trim(Str(KeyD)) & ggg
        End If

    End Function

    Public Function Reverse(ByVal value As String) As String
        Dim arr() As Char = value.ToCharArray()
        Array.Reverse(arr)
        Return New String(arr)
    End Function

    ''' <summary>
    ''' Returns a file-time number stored on the first line of key.pbs, replacing it with the
    ''' current time when the stored value is not dated today. When key.pbs does not exist, nothing
    ''' is read or written and an empty string is returned.
    ''' </summary>
    Friend Function getToken() As String
        Try
            getToken = ""
            Dim existingToken As String = ""
            Dim aa As DateTime
            If File.Exists(AppDomain.CurrentDomain.BaseDirectory & "key.pbs") Then
                Using md As New FileStream(AppDomain.CurrentDomain.BaseDirectory & "key.pbs", FileMode.OpenOrCreate, FileAccess.ReadWrite,
                                                FileShare.ReadWrite)
                    Using sr As StreamReader = New StreamReader(md)
                        existingToken = sr.ReadLine
                        getToken = existingToken
                        sr.Close()
                    End Using
                End Using
                ' An empty or non-numeric stored value is treated as yesterday's time, so the date
                ' check below always forces a fresh token to be written.
                If existingToken = "" Or Not IsNumeric(existingToken) Then
                    existingToken = DateAdd(DateInterval.Day, -1, Now).ToFileTime
                End If
                aa = DateTime.FromFileTime(existingToken)
                If DateDiff(DateInterval.Day, Now, aa) <> 0 Then
                    existingToken = Now.ToFileTime
                    ' OpenOrCreate does not truncate the file, so the new value overwrites the old
                    ' one starting at the first byte.
                    Using mb As New FileStream(AppDomain.CurrentDomain.BaseDirectory & "key.pbs",
                                         FileMode.OpenOrCreate, FileAccess.ReadWrite, FileShare.ReadWrite)
                        Using sw As StreamWriter = New StreamWriter(mb)
                            sw.WriteLine(existingToken)
                            sw.Close()
                        End Using
                    End Using

                End If
            Else
            End If
            getToken = existingToken
            Return getToken
        Catch ex As Exception
            LogError(Me.GetType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message)
            ' Unlike the other methods, the error marker here begins with a space before the "!".
            getToken = " !" & ex.Message
            Exit Function
        End Try
    End Function

    Friend Function readFile(ByVal filename As String) As String
        Dim obj1 As StreamReader
        readFile = ""
        If System.IO.File.Exists(filename) Then
            obj1 = System.IO.File.OpenText(filename)
            readFile = obj1.ReadToEnd
            obj1.Close()
        End If
    End Function

    ''' <summary>
    ''' Appends one timestamped line to POLError.log. When the file cannot be opened, for example
    ''' because another request holds it, the method waits 50 ms and tries again, giving up silently
    ''' after 20 attempts. It always returns True.
    ''' </summary>
    Friend Function LogError(ByVal callerFunction As String, ByVal errMsg As String)
        Dim iter As Integer = 0
        Do
            iter += 1
            If iter > 20 Then Exit Do
            Try


                Using md As New FileStream(AppDomain.CurrentDomain.BaseDirectory & "POLError.log", FileMode.Append, FileAccess.Write,
                                            FileShare.Read)
                    Dim sw As StreamWriter = New StreamWriter(md)
                    ' Carriage returns and line feeds in the message become spaces, so each entry
                    ' stays on a single line.
                    sw.WriteLine(Now.ToString("dd/MMM/yyyy:hh:mm:ss") & " : " & callerFunction & " : " & errMsg.Replace(vbCr, " ").Replace(vbLf, " "))
                    sw.Flush()
                    sw.Close()
                    Exit Do
                End Using

            Catch ex As Exception
                System.Threading.Thread.Sleep(50)

            End Try
        Loop
        Return True

    End Function

    ''' <summary>
    ''' Strips dollar signs and thousands separators before parsing. Val reads only the leading
    ''' numeric part, so "$1,234.50" gives 1234.5, "12abc" gives 12, and an empty string gives 0.
    ''' </summary>
    Public Function fnVal(ByVal v As String) As Double
        If IsDBNull(v) Then Return 0
        If v = "" Then Return 0
        v = v.Replace("$", "")
        v = v.Replace(",", "")
        Return Val(v)

    End Function

    ''' <summary>
    ''' A real Boolean is returned as is and DBNull gives False. Any other value is true when it
    ''' parses to 1 or -1, or when it is "true", "t", "y" or "yes" in any letter case.
    ''' </summary>
    Public Function fnTrue(ByVal value As Object) As Boolean
        If IsDBNull(value) Then Return False
        If TypeOf value Is Boolean Then
            Return value
        End If
        Dim rrr = Val(value) = -1 Or Val(value) = 1 Or LCase(value) = "true" Or LCase(value) = "t" Or LCase(value) = "y" Or LCase(value) = "yes"
        If rrr Then Return True
        Return False
    End Function

    ''' <summary>
    ''' Looks up the account record in pbsusers.mdb and returns it in the "~|" / "~_" text format.
    ''' The username must contain an underscore: the part before the first underscore plus "_ADMIN"
    ''' is always the name searched. The password is checked only when the part after the underscore
    ''' is "admin". A username with no underscore fails on Split(1) and comes back as an "!" error.
    ''' </summary>
    Friend Function Getv12User(ByVal username As String, ByVal password As String, ByVal internalServer As Boolean, ByVal ssl As Boolean, Optional ByVal standbyServer As Boolean = False) As String

        Dim DBLocation As String = "./"
        Dim db As String = "pbsusers.mdb"

        Dim sqlquery As String = ""
        Dim serverid As String = ""
        Dim pbsuser As String = ""
        Dim pbsLocation As String = ""
        Dim adminuser As String = username.Split("_")(0) & "_ADMIN"


        Dim ds As New DataSet
        Dim connStr As String
        Dim datestr As String = AppDomain.CurrentDomain.BaseDirectory

        Dim counter As Integer
        Dim cmd As OleDbCommand
        Dim adp As OleDbDataAdapter
        Dim conn As OleDbConnection
        Dim s1, s2 As String
        Dim cols, rows As Integer


        Try
            cmd = New OleDbCommand
            ' Turns the relative "./" location into the application base folder and converts
            ' forward slashes to backslashes.
            If Left(DBLocation, 2) = "./" Then
                DBLocation = datestr & Mid(DBLocation, 3, Len(DBLocation) - 2)
                For counter = 1 To Len(DBLocation)
                    If Mid(DBLocation, counter, 1) = "/" Then Mid(DBLocation, counter, 1) = "\"
                Next
            End If
            If DBLocation = "" Then DBLocation = datestr
            If LCase(db) = "v12users.mdb" Or LCase(db) = "pbsusers.mdb" Then
                ' Deployments whose base path contains v12beta or v12test read the user database
                ' from the matching lower-cased v12 folder, so they share one user list.
                If InStr(LCase(AppDomain.CurrentDomain.BaseDirectory), "v12beta") > 0 Then DBLocation = LCase(AppDomain.CurrentDomain.BaseDirectory).Replace("v12beta", "v12")
                If InStr(LCase(AppDomain.CurrentDomain.BaseDirectory), "v12test") > 0 Then DBLocation = LCase(AppDomain.CurrentDomain.BaseDirectory).Replace("v12test", "v12")
            End If
            If Right(DBLocation, 1) <> "\" Then DBLocation &= "\"
            connStr = "Provider=Microsoft.JET.OLEDB.4.0;data source=" & DBLocation & db & ";Jet OLEDB:Database Password=YOUR_DB_PASSWORD;Mode = Read;"
            If File.Exists(AppDomain.CurrentDomain.BaseDirectory & "DBVersion12.ini") Then
                connStr = "Provider=Microsoft.ACE.OLEDB.12.0;data source=" & DBLocation & db & ";Jet OLEDB:Database Password=YOUR_DB_PASSWORD;Mode = Read;"
            End If
            conn = New OleDbConnection(connStr)
            counter = 0
            Dim isAdmin As Boolean = LCase(username).Split("_")(1) = "admin"
            If isAdmin Then 'if admin, then check password
                sqlquery = "Select * from Users where Username = ? and password = ?"
            Else 'not admin user then check only username. In vb, it can be uppercase/small characters
                sqlquery = "Select * from Users where Username = ?"
            End If
            adp = New OleDbDataAdapter(sqlquery, conn)
            adp.SelectCommand.Parameters.AddWithValue("@Username", adminuser)
            If isAdmin Then adp.SelectCommand.Parameters.AddWithValue("@password", password)
            ' Fill opens and closes the connection itself, so the connection is disposed straight
            ' after.
            adp.Fill(ds, "tbl")
            adp.Dispose()
            conn.Dispose()
            cols = ds.Tables(0).Columns.Count
            rows = ds.Tables(0).Rows.Count
            If rows = 0 Then
                Throw New Exception("Invalid Username and Password")
            End If

            Dim colNames(cols) As String
            Dim fieldList(rows) As String
            Dim betaApproval As Boolean = False
            Dim devApproval As Boolean = False
            ' When no beta or dev folder is found at this location, the Beta or Dev field in the
            ' output is forced to false for every row.
            Dim checkbetapath As String = System.IO.Directory.GetParent(DBLocation).FullName & "\beta"
            Dim checkdevpath As String = System.IO.Directory.GetParent(DBLocation).FullName & "\dev"
            If Not System.IO.Directory.Exists(checkbetapath) Then
                betaApproval = True
            End If
            If Not System.IO.Directory.Exists(checkdevpath) Then
                devApproval = True
            End If

            ' Both columns must exist; a missing one leaves Columns(...) as Nothing and the
            ' resulting exception is returned as an "!" error.
            Dim betaCol As Integer = ds.Tables(0).Columns("Beta").Ordinal
            Dim devCol As Integer = ds.Tables(0).Columns("Dev").Ordinal


            ' counter is always 0 here, so field 0 of the header and of every data row is the row
            ' count.
            If counter > 0 Then
                colNames(0) = counter
            Else
                colNames(0) = rows
            End If
            For counter = 0 To cols - 1
                colNames(counter + 1) = ds.Tables(0).Columns(counter).ColumnName
            Next
            ' Header line: row count followed by column names, e.g.
            ' "1~_Username~_Password~_Beta..." for one matching row.
            fieldList(0) = String.Join("~_", colNames)
            For counter = 0 To rows - 1

                Dim columnCounter As Integer
                For columnCounter = 0 To cols - 1
                    ' Concatenating "" turns DBNull values into empty strings.
                    colNames(columnCounter + 1) = ds.Tables(0).Rows(counter).Item(columnCounter) & ""

                    If betaApproval Then
                        If columnCounter = betaCol Then
                            colNames(columnCounter + 1) = "false"

                        End If
                    End If

                    If devApproval Then
                        If columnCounter = devCol Then
                            colNames(columnCounter + 1) = "False"
                        End If
                    End If

                    ' The password column is masked in every row returned.
                    If LCase(ds.Tables(0).Columns.Item(columnCounter).ColumnName) = "password" Then
                        colNames(columnCounter + 1) = "******"
                    End If
                Next columnCounter
                fieldList(counter + 1) = String.Join("~_", colNames)

            Next counter
            ' These columns must also exist in the first row; if one is missing, the exception is
            ' caught below.
            If fnTrue(internalServer) Then
                serverid = ds.Tables(0).Rows(0).Item("InternalServerIP")
            Else
                serverid = ds.Tables(0).Rows(0).Item("ExternalServerIP")
            End If
            If (standbyServer) Then
                If fnTrue(internalServer) Then
                    serverid = ds.Tables(0).Rows(0).Item("StandbyInternalServerIP")
                Else
                    serverid = ds.Tables(0).Rows(0).Item("StandbyExternalServerIP")
                End If
            End If

            pbsLocation = ds.Tables(0).Rows(0).Item("DataPath")
            s1 = String.Join("~|", fieldList)

            ds.Clear()
            s2 = s1

            Getv12User = s2

        Catch ex As System.Exception
            LogError(Me.GetType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message)
            Getv12User = "!" & ex.Message
            Exit Function
        End Try

    End Function

    ''' <summary>
    ''' Runs the given SQL against db in DBLocation and returns every row in the same "~|" / "~_"
    ''' format as Getv12User, with the row count in field 0 of each line. A query that returns no
    ''' rows yields just the header line beginning with "0".
    ''' </summary>
    Friend Function GetCDX(ByVal strSQL As String, ByVal DBLocation As String, ByVal db As String) As String
        Dim ds As New DataSet
        Dim datestr As String = AppDomain.CurrentDomain.BaseDirectory
        Dim counter As Integer
        Dim cmd As OleDbCommand
        Dim adp As OleDbDataAdapter
        Dim conn As OleDbConnection
        Dim connStr As String
        Dim s1, s2 As String
        Dim cols, rows As Integer

        Try
            cmd = New OleDbCommand
            If Left(DBLocation, 2) = "./" Then
                DBLocation = datestr & Mid(DBLocation, 3, Len(DBLocation) - 2)
                For counter = 1 To Len(DBLocation)
                    If Mid(DBLocation, counter, 1) = "/" Then Mid(DBLocation, counter, 1) = "\"
                Next
            End If
            If DBLocation = "" Then DBLocation = datestr

            ' Arguments arrive with "^" standing for "&" and "`" for "<", and the SQL may contain
            ' "&gt;"; these are turned back into literal characters before use.
            DBLocation = DBLocation.Replace("^", "&")
            DBLocation = DBLocation.Replace("`", "<")

            db = db.Replace("^", "&")
            db = db.Replace("`", "<")

            strSQL = strSQL.Replace("^", "&")
            strSQL = strSQL.Replace("`", "<")
            strSQL = strSQL.Replace("&gt;", ">")


            ' The shared user database is redirected from v12beta or v12test to v12 in the same
            ' way as in Getv12User.
            If LCase(db) = "v12users.mdb" Or LCase(db) = "pbsusers.mdb" Then
                If InStr(LCase(AppDomain.CurrentDomain.BaseDirectory), "v12beta") > 0 Then DBLocation = LCase(AppDomain.CurrentDomain.BaseDirectory).Replace("v12beta", "v12")
                If InStr(LCase(AppDomain.CurrentDomain.BaseDirectory), "v12test") > 0 Then DBLocation = LCase(AppDomain.CurrentDomain.BaseDirectory).Replace("v12test", "v12")

            End If
            If Right(DBLocation, 1) <> "\" Then DBLocation &= "\"
            connStr = "Provider=Microsoft.JET.OLEDB.4.0;data source=" & DBLocation & db & ";Jet OLEDB:Database Password=YOUR_DB_PASSWORD;Mode = Read;"
            If File.Exists(AppDomain.CurrentDomain.BaseDirectory & "DBVersion12.ini") Then
                connStr = "Provider=Microsoft.ACE.OLEDB.12.0;data source=" & DBLocation & db & ";Jet OLEDB:Database Password=YOUR_DB_PASSWORD;Mode = Read;"
            End If
            conn = New OleDbConnection(connStr)
            counter = 0
            Dim tbl As String = strSQL
            adp = New OleDbDataAdapter(tbl, conn)
            adp.Fill(ds, "tbl")
            adp.Dispose()
            conn.Dispose()
            cols = ds.Tables(0).Columns.Count
            rows = ds.Tables(0).Rows.Count
            Dim colNames(cols) As String
            Dim fieldList(rows) As String
            If counter > 0 Then
                colNames(0) = counter
            Else
                colNames(0) = rows
            End If
            For counter = 0 To cols - 1
                colNames(counter + 1) = ds.Tables(0).Columns(counter).ColumnName
            Next
            fieldList(0) = String.Join("~_", colNames)
            For counter = 0 To rows - 1
                For cc = 0 To cols - 1
                    colNames(cc + 1) = ds.Tables(0).Rows(counter).Item(cc) & ""
                Next
                fieldList(counter + 1) = String.Join("~_", colNames)
            Next
            s1 = String.Join("~|", fieldList)
            ds.Clear()
            s2 = s1
            GetCDX = s2
            Exit Function
        Catch ex As System.Exception
            LogError(Me.GetType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message)
            GetCDX = "!" & ex.Message
            Exit Function
        End Try
    End Function


End Class

End Namespace
