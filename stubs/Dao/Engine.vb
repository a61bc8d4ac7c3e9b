' Stand-in for the Jet/ACE database engine under DAO: opens .mdb files as SQLite files (Mono.Data.Sqlite), maps paths,
' shares one connection per file and thread, runs engine-level transactions and converts values between Jet and SQLite.
' Public so that the OleDb stand-in (stubs/OleDb) runs on the same engine.
Imports System.Globalization
Imports System.IO
Imports System.Text.RegularExpressions
Imports Mono.Data.Sqlite

Namespace Microsoft.Office.Interop.Access.Dao

    ''' <summary>One open SQLite file shared by every Database of one thread that opened the same path.</summary>
    Public Class JetConnection
        Public ReadOnly Path As String
        Public ReadOnly Connection As SqliteConnection
        Friend Users As Integer
        Friend ChangeCount As Integer
        Friend Attached As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        Friend TransDepth As Integer
        Friend RecordsAffected As Integer

        Friend Sub New(path As String)
            Me.Path = path
            Connection = New SqliteConnection("Data Source=" & path & ";Version=3;")
            Connection.Open()
            JetEngine.Run(Me, "PRAGMA busy_timeout=30000")
        End Sub

        ''' <summary>A write happened: recordsets loaded before it reload at their next Seek/MoveFirst.</summary>
        Public Sub Touch()
            ChangeCount += 1
        End Sub

        ''' <summary>Attaches another .mdb file to this connection, once, and returns the schema alias to name it with.</summary>
        Public Function Attach(file As String) As String
            Dim full = JetEngine.MapPath(file)
            If String.Equals(full, Path, StringComparison.OrdinalIgnoreCase) Then Return "main"
            Dim alias1 As String = Nothing
            If Attached.TryGetValue(full, alias1) Then Return alias1
            If Not System.IO.File.Exists(full) Then Throw New JetException(3024, "Could not find file '" & file & "'.")
            alias1 = "db" & (Attached.Count + 1)
            Using cmd = Connection.CreateCommand()
                cmd.CommandText = "ATTACH DATABASE @f AS " & alias1
                cmd.Parameters.AddWithValue("@f", full)
                cmd.ExecuteNonQuery()
            End Using
            Attached(full) = alias1
            Return alias1
        End Function
    End Class

    ''' <summary>A DAO/Jet error: Number is the Jet error number the callers may test.</summary>
    Public Class JetException
        Inherits Exception
        Public ReadOnly Number As Integer
        Public Sub New(number As Integer, message As String, Optional inner As Exception = Nothing)
            MyBase.New(message, inner)
            Me.Number = number
        End Sub
    End Class

    ''' <summary>Engine state: connections and transactions of the current thread (DAO's DBEngine is one per process and apartment).</summary>
    Public NotInheritable Class JetEngine
        <ThreadStatic> Private Shared _open As Dictionary(Of String, JetConnection)
        <ThreadStatic> Private Shared _depth As Integer
        Private Shared _registered As Boolean

        Private Shared ReadOnly Property OpenFiles As Dictionary(Of String, JetConnection)
            Get
                If _open Is Nothing Then _open = New Dictionary(Of String, JetConnection)(StringComparer.OrdinalIgnoreCase)
                Return _open
            End Get
        End Property

        ''' <summary>Windows path to this machine's file: "\" becomes "/", ";pwd=" style suffixes are dropped and each part
        ''' of the path is found without regard to case, as on Windows.</summary>
        Public Shared Function MapPath(p As String) As String
            p = Trim(CStr(p)).Trim(""""c, "'"c).Replace("\", "/")
            Do While p.Contains("//")
                p = p.Replace("//", "/")
            Loop
            If p = "" Then Return p
            Dim full = System.IO.Path.GetFullPath(p)
            If System.IO.File.Exists(full) OrElse Directory.Exists(full) Then Return full
            Dim parts = full.Split("/"c)
            Dim cur = "/"
            For i = 1 To parts.Length - 1
                If parts(i) = "" Then Continue For
                Dim nxt = System.IO.Path.Combine(cur, parts(i))
                If Not (System.IO.File.Exists(nxt) OrElse Directory.Exists(nxt)) AndAlso Directory.Exists(cur) Then
                    For Each e In Directory.GetFileSystemEntries(cur)
                        If String.Equals(System.IO.Path.GetFileName(e), parts(i), StringComparison.OrdinalIgnoreCase) Then nxt = e : Exit For
                    Next
                End If
                cur = nxt
            Next
            Return cur
        End Function

        ''' <summary>Opens (or shares) the connection of a database file; the file must exist unless create is set.</summary>
        Public Shared Function OpenFile(name As String, Optional create As Boolean = False) As JetConnection
            RegisterFunctions()
            Dim full = MapPath(name)
            If create Then
                If System.IO.File.Exists(full) Then Throw New JetException(3204, "Database already exists.")
            ElseIf Not System.IO.File.Exists(full) Then
                Throw New JetException(3024, "Could not find file '" & name & "'.")
            End If
            Dim c As JetConnection = Nothing
            If Not OpenFiles.TryGetValue(full, c) Then
                c = New JetConnection(full)
                OpenFiles(full) = c
                For d = 1 To _depth
                    Run(c, "SAVEPOINT t" & d)
                Next
                c.TransDepth = _depth
            End If
            c.Users += 1
            Return c
        End Function

        ''' <summary>One user of the connection is done; the file closes when none is left and no transaction holds it.</summary>
        Public Shared Sub CloseFile(c As JetConnection)
            c.Users -= 1
            If c.Users <= 0 AndAlso c.TransDepth = 0 Then
                If OpenFiles.ContainsKey(c.Path) AndAlso OpenFiles(c.Path) Is c Then OpenFiles.Remove(c.Path)
                c.Connection.Close()
            End If
        End Sub

        Public Shared Sub BeginTrans()
            _depth += 1
            For Each c In OpenFiles.Values.ToList()
                Run(c, "SAVEPOINT t" & _depth)
                c.TransDepth = _depth
            Next
        End Sub

        Public Shared Sub CommitTrans()
            If _depth = 0 Then Throw New JetException(3034, "You tried to commit or rollback a transaction without first beginning a transaction.")
            EndTrans("RELEASE t" & _depth)
        End Sub

        Public Shared Sub Rollback()
            If _depth = 0 Then Throw New JetException(3034, "You tried to commit or rollback a transaction without first beginning a transaction.")
            EndTrans("ROLLBACK TO t" & _depth & "; RELEASE t" & _depth)
        End Sub

        Private Shared Sub EndTrans(sql As String)
            ' A connection that read another file through ATTACH holds it until its own transaction ends, so the files
            ' are ended in the order that frees each other: those that can end at once first, then the rest.
            Dim pending = OpenFiles.Values.Where(Function(x) x.TransDepth >= _depth).ToList()
            Do While pending.Count > 0
                Dim done = pending.Where(Function(x) TryRun(x, sql)).ToList()
                If done.Count = 0 Then Run(pending(0), sql) : done.Add(pending(0))
                For Each c In done
                    c.TransDepth = _depth - 1
                    c.Touch()
                    pending.Remove(c)
                Next
            Loop
            For Each c In OpenFiles.Values.ToList()
                If c.Users <= 0 AndAlso c.TransDepth = 0 Then
                    c.Users = 1
                    CloseFile(c)
                End If
            Next
            _depth -= 1
        End Sub

        ''' <summary>Runs a statement that must not wait for a lock: False when another connection holds the file.</summary>
        Private Shared Function TryRun(c As JetConnection, sql As String) As Boolean
            Run(c, "PRAGMA busy_timeout=0")
            Try
                Using cmd = MakeCommand(c, sql, Nothing)
                    cmd.CommandTimeout = 0
                    cmd.ExecuteNonQuery()
                End Using
                Return True
            Catch ex As SqliteException When ex.ErrorCode = SQLiteErrorCode.Busy OrElse ex.ErrorCode = SQLiteErrorCode.Locked
                Return False
            Finally
                Run(c, "PRAGMA busy_timeout=30000")
            End Try
        End Function

        Public Shared Function Run(c As JetConnection, sql As String, ParamArray args() As Object) As Integer
            Using cmd = MakeCommand(c, sql, args)
                Return cmd.ExecuteNonQuery()
            End Using
        End Function

        ''' <summary>A command whose @p0, @p1 … parameters take the given values in SQLite's form.</summary>
        Public Shared Function MakeCommand(c As JetConnection, sql As String, args() As Object) As SqliteCommand
            Dim cmd = c.Connection.CreateCommand()
            cmd.CommandText = sql
            If args IsNot Nothing Then
                For i = 0 To args.Length - 1
                    cmd.Parameters.AddWithValue("@p" & i, ToStorage(args(i)))
                Next
            End If
            Return cmd
        End Function

        ''' <summary>Reads every row of a query: column names, Jet types (from the declared column types) and values.</summary>
        Public Shared Function Query(c As JetConnection, sql As String, args() As Object, ByRef names As List(Of String), ByRef types As List(Of String)) As List(Of Object())
            Dim rows As New List(Of Object())
            Using cmd = MakeCommand(c, sql, args)
                Using r = cmd.ExecuteReader()
                    names = New List(Of String)
                    types = New List(Of String)
                    For i = 0 To r.FieldCount - 1
                        names.Add(r.GetName(i))
                        types.Add(If(r.GetDataTypeName(i), ""))
                    Next
                    While r.Read()
                        Dim row(r.FieldCount - 1) As Object
                        For i = 0 To r.FieldCount - 1
                            row(i) = FromStorage(RawValue(r, i), types(i))
                        Next
                        rows.Add(row)
                    End While
                End Using
            End Using
            Return rows
        End Function

        Private Shared Function RawValue(r As SqliteDataReader, i As Integer) As Object
            If r.IsDBNull(i) Then Return DBNull.Value
            Try
                Return r.GetValue(i)
            Catch ex As Exception
                Try
                    Return r.GetString(i)
                Catch ex2 As Exception
                    ' A value its declared type can't hold (text in a DATETIME column): the stored text, as SQLite keeps it.
                    Dim flags = Global.System.Reflection.BindingFlags.Instance Or Global.System.Reflection.BindingFlags.NonPublic
                    Dim st = GetType(SqliteDataReader).GetFields(flags).First(Function(f) f.FieldType.Name = "SqliteStatement").GetValue(r)
                    Dim eng = st.GetType().GetField("_sql", flags).GetValue(st)
                    Return eng.GetType().GetMethod("GetText", flags Or Global.System.Reflection.BindingFlags.Public).Invoke(eng, {st, i})
                End Try
            End Try
        End Function

        ' ---- types and values ----

        ''' <summary>DAO DataTypeEnum of a declared (Jet DDL) column type.</summary>
        Public Shared Function TypeOfDecl(decl As String) As DataTypeEnum
            Dim d = UCase(Trim(decl & ""))
            Dim p = d.IndexOf("("c)
            If p >= 0 Then d = Trim(d.Substring(0, p))
            Select Case d
                Case "TEXT", "VARCHAR", "CHAR", "STRING", "NVARCHAR", "NCHAR", "ALPHANUMERIC" : Return DataTypeEnum.dbText
                Case "MEMO", "LONGTEXT", "LONGCHAR", "NOTE", "NTEXT" : Return DataTypeEnum.dbMemo
                Case "BYTE", "TINYINT" : Return DataTypeEnum.dbByte
                Case "SHORT", "SMALLINT", "INTEGER2" : Return DataTypeEnum.dbInteger
                Case "LONG", "INT", "INTEGER", "INTEGER4", "COUNTER", "AUTOINCREMENT", "BIGINT" : Return DataTypeEnum.dbLong
                Case "SINGLE", "REAL", "FLOAT4", "IEEESINGLE" : Return DataTypeEnum.dbSingle
                Case "DOUBLE", "FLOAT", "NUMBER", "NUMERIC", "FLOAT8", "IEEEDOUBLE", "DECIMAL" : Return DataTypeEnum.dbDouble
                Case "CURRENCY", "MONEY" : Return DataTypeEnum.dbCurrency
                Case "DATETIME", "DATE", "TIME", "TIMESTAMP" : Return DataTypeEnum.dbDate
                Case "YESNO", "BIT", "LOGICAL", "LOGICAL1", "BOOLEAN" : Return DataTypeEnum.dbBoolean
                Case "LONGBINARY", "BLOB", "IMAGE", "OLEOBJECT", "GENERAL", "BINARY", "VARBINARY" : Return DataTypeEnum.dbLongBinary
                Case "GUID", "UNIQUEIDENTIFIER" : Return DataTypeEnum.dbGUID
            End Select
            Return 0
        End Function

        ''' <summary>DAO Field.Size of a declared column type.</summary>
        Public Shared Function SizeOfDecl(decl As String) As Integer
            Dim m = Regex.Match(decl & "", "\(\s*(\d+)")
            Select Case TypeOfDecl(decl)
                Case DataTypeEnum.dbText : Return If(m.Success, CInt(m.Groups(1).Value), 255)
                Case DataTypeEnum.dbByte, DataTypeEnum.dbBoolean : Return 1
                Case DataTypeEnum.dbInteger : Return 2
                Case DataTypeEnum.dbLong, DataTypeEnum.dbSingle : Return 4
                Case DataTypeEnum.dbDouble, DataTypeEnum.dbCurrency, DataTypeEnum.dbDate : Return 8
                Case DataTypeEnum.dbGUID : Return 16
            End Select
            Return 0
        End Function

        ''' <summary>Jet DDL type name of a DAO type (the storage contract's declared types).</summary>
        Public Shared Function DeclOfType(type As Integer, size As Integer) As String
            Select Case type
                Case DataTypeEnum.dbText : Return "TEXT(" & If(size > 0, size, 255) & ") COLLATE NOCASE"
                Case DataTypeEnum.dbMemo : Return "MEMO COLLATE NOCASE"
                Case DataTypeEnum.dbByte : Return "BYTE"
                Case DataTypeEnum.dbInteger : Return "SHORT"
                Case DataTypeEnum.dbLong : Return "LONG"
                Case DataTypeEnum.dbSingle : Return "SINGLE"
                Case DataTypeEnum.dbDouble, DataTypeEnum.dbDecimal : Return "DOUBLE"
                Case DataTypeEnum.dbCurrency : Return "CURRENCY"
                Case DataTypeEnum.dbDate : Return "DATETIME"
                Case DataTypeEnum.dbBoolean : Return "YESNO"
                Case DataTypeEnum.dbGUID : Return "GUID"
                Case Else : Return "LONGBINARY"
            End Select
        End Function

        Private Shared ReadOnly DateForms() As String = {"yyyy-MM-dd HH:mm:ss", "yyyy-MM-dd", "yyyy-MM-dd HH:mm:ss.FFFFFFF", "yyyy-MM-ddTHH:mm:ss", "yyyy-MM-dd HH:mm"}

        ''' <summary>A value as the SQLite file keeps it: dates as 'yyyy-MM-dd HH:mm:ss' text, Booleans as 0/1.</summary>
        Public Shared Function ToStorage(v As Object) As Object
            If TypeOf v Is Field Then v = DirectCast(v, Field).Value
            If v Is Nothing OrElse TypeOf v Is DBNull Then Return DBNull.Value
            If TypeOf v Is Date Then Return DirectCast(v, Date).ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture)
            If TypeOf v Is Boolean Then Return If(DirectCast(v, Boolean), 1, 0)
            If TypeOf v Is Decimal Then Return CDbl(v)
            If TypeOf v Is Char Then Return CStr(v)
            Return v
        End Function

        ''' <summary>A value read from SQLite as DAO gives it for the column's declared type (DBNull for Null).</summary>
        Public Shared Function FromStorage(v As Object, decl As String) As Object
            If v Is Nothing OrElse TypeOf v Is DBNull Then Return DBNull.Value
            Try
                Select Case TypeOfDecl(decl)
                    Case DataTypeEnum.dbText, DataTypeEnum.dbMemo
                        If TypeOf v Is Byte() Then Return Text.Encoding.UTF8.GetString(DirectCast(v, Byte()))
                        If TypeOf v Is Date Then Return DirectCast(v, Date).ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture)
                        Return Convert.ToString(v, CultureInfo.InvariantCulture)
                    Case DataTypeEnum.dbLong : Return CInt(NumberOf(v))
                    Case DataTypeEnum.dbInteger : Return CShort(NumberOf(v))
                    Case DataTypeEnum.dbByte : Return CByte(NumberOf(v))
                    Case DataTypeEnum.dbSingle : Return CSng(NumberOf(v))
                    Case DataTypeEnum.dbDouble : Return CDbl(NumberOf(v))
                    Case DataTypeEnum.dbCurrency : Return Math.Round(CDec(NumberOf(v)), 4)
                    Case DataTypeEnum.dbBoolean
                        If TypeOf v Is Boolean Then Return v
                        Return NumberOf(v) <> 0
                    Case DataTypeEnum.dbDate : Return DateOf(v)
                End Select
            Catch ex As Exception
                Return v
            End Try
            ' Computed columns carry no declared type: whole numbers as Long (Integer), date text as Date.
            If TypeOf v Is Long AndAlso CLng(v) >= Integer.MinValue AndAlso CLng(v) <= Integer.MaxValue Then Return CInt(v)
            If TypeOf v Is String Then
                Dim d As Date
                If DirectCast(v, String).Length = 19 AndAlso Date.TryParseExact(DirectCast(v, String), "yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture, DateTimeStyles.None, d) Then Return d
            End If
            Return v
        End Function

        Private Shared Function NumberOf(v As Object) As Double
            If TypeOf v Is String Then Return Conversion.Val(v)
            If TypeOf v Is Boolean Then Return If(DirectCast(v, Boolean), -1, 0)
            Return Convert.ToDouble(v, CultureInfo.InvariantCulture)
        End Function

        Public Shared Function DateOf(v As Object) As Date
            If TypeOf v Is Date Then Return DirectCast(v, Date)
            If TypeOf v Is Double OrElse TypeOf v Is Long OrElse TypeOf v Is Integer Then Return Date.FromOADate(CDbl(v))
            Dim s = CStr(v)
            Dim d As Date
            If Date.TryParseExact(s, DateForms, CultureInfo.InvariantCulture, DateTimeStyles.None, d) Then Return d
            Return CDate(s)
        End Function

        ''' <summary>A value converted to what a column of the given DAO type holds, with Jet's errors for what it refuses.</summary>
        Public Shared Function ForColumn(v As Object, type As Integer, size As Integer, name As String) As Object
            If TypeOf v Is Field Then v = DirectCast(v, Field).Value
            If v Is Nothing OrElse TypeOf v Is DBNull Then Return DBNull.Value
            Try
                Select Case type
                    Case DataTypeEnum.dbText, DataTypeEnum.dbMemo
                        Dim s As String
                        If TypeOf v Is Boolean Then
                            s = If(DirectCast(v, Boolean), "True", "False")
                        ElseIf TypeOf v Is Date Then
                            s = CStr(v)
                        Else
                            s = Convert.ToString(v, CultureInfo.CurrentCulture)
                        End If
                        If type = DataTypeEnum.dbText AndAlso size > 0 AndAlso s.Length > size Then
                            Throw New JetException(3163, "The field is too small to accept the amount of data you attempted to add.  Try inserting or pasting less data.")
                        End If
                        Return s
                    Case DataTypeEnum.dbLong : Return CInt(v)
                    Case DataTypeEnum.dbInteger : Return CShort(v)
                    Case DataTypeEnum.dbByte : Return CByte(v)
                    Case DataTypeEnum.dbSingle : Return CDbl(CSng(v))
                    Case DataTypeEnum.dbDouble : Return CDbl(v)
                    Case DataTypeEnum.dbCurrency : Return CDbl(Math.Round(CDec(v), 4))
                    Case DataTypeEnum.dbBoolean : Return If(CBool(v), 1, 0)
                    Case DataTypeEnum.dbDate
                        If TypeOf v Is Date Then Return ToStorage(v)
                        If TypeOf v Is String Then Return ToStorage(CDate(v))
                        Return ToStorage(Date.FromOADate(CDbl(v)))
                End Select
            Catch ex As JetException
                Throw
            Catch ex As Exception
                Throw New JetException(3421, "Data type conversion error. (" & name & ")", ex)
            End Try
            Return ToStorage(v)
        End Function

        ' ---- schema ----

        ''' <summary>Declared columns of a table: name, declared type, autoincrement.</summary>
        Public Shared Function Columns(c As JetConnection, schema As String, table As String) As List(Of String())
            Dim res As New List(Of String())
            Dim names As List(Of String) = Nothing, types As List(Of String) = Nothing
            Dim sql = "PRAGMA " & If(schema = "", "", schema & ".") & "table_info(" & Quote(table) & ")"
            For Each r In Query(c, sql, Nothing, names, types)
                res.Add({CStr(r(1)), CStr(If(TypeOf r(2) Is DBNull, "", r(2))), CStr(r(5)), If(TypeOf r(4) Is DBNull, Nothing, CStr(r(4)))})
            Next
            Return res
        End Function

        ''' <summary>Real name of a table of the database (found without regard to case), or Nothing.</summary>
        Public Shared Function TableName(c As JetConnection, schema As String, name As String) As String
            Dim names As List(Of String) = Nothing, types As List(Of String) = Nothing
            Dim rows = Query(c, "SELECT name FROM " & If(schema = "", "", schema & ".") & "sqlite_master WHERE type IN ('table','view') AND name = @p0 COLLATE NOCASE", {name}, names, types)
            If rows.Count = 0 Then Return Nothing
            Return CStr(rows(0)(0))
        End Function

        ''' <summary>The DAO indexes of a table: SQLite indexes named "Table.Index" (name, unique, columns with "-" for descending).</summary>
        Public Shared Function Indexes(c As JetConnection, table As String) As List(Of Index)
            Dim res As New List(Of Index)
            Dim names As List(Of String) = Nothing, types As List(Of String) = Nothing
            For Each r In Query(c, "PRAGMA index_list(" & Quote(table) & ")", Nothing, names, types)
                Dim iname = CStr(r(1))
                If Not iname.StartsWith(table & ".", StringComparison.OrdinalIgnoreCase) Then Continue For
                Dim idx As New Index()
                idx.Name = iname.Substring(table.Length + 1)
                idx.Unique = CInt(r(2)) <> 0
                idx.Primary = String.Equals(idx.Name, "PrimaryKey", StringComparison.OrdinalIgnoreCase)
                Dim cols As New List(Of String)
                For Each x In Query(c, "PRAGMA index_xinfo(" & Quote(iname) & ")", Nothing, names, types)
                    If CInt(x(5)) = 0 OrElse TypeOf x(2) Is DBNull Then Continue For
                    cols.Add(If(CInt(x(3)) <> 0, "-", "+") & CStr(x(2)))
                Next
                idx.Fields = String.Join(";", cols)
                idx.Created = True
                res.Add(idx)
            Next
            Return res
        End Function

        Public Shared Function Quote(name As String) As String
            Return """" & name.Replace("""", """""") & """"
        End Function

        Private Shared Sub RegisterFunctions()
            If _registered Then Return
            _registered = True
            JetFunctions.Register()
        End Sub
    End Class

End Namespace
