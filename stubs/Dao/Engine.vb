' Stand-in for the Jet/ACE database engine under DAO: opens .mdb files as SQLite files (Mono.Data.Sqlite), maps paths,
' attaches every file a thread opens to that thread's one SQLite connection (so one transaction spans them all and each
' reads the others' uncommitted writes), runs engine-level transactions and converts values between Jet and SQLite.
' Public so that the OleDb stand-in (stubs/OleDb) runs on the same engine.
Imports System.Globalization
Imports System.IO
Imports System.Text.RegularExpressions
Imports Mono.Data.Sqlite

Namespace Microsoft.Office.Interop.Access.Dao

    ''' <summary>One .mdb file as a thread sees it: an ATTACHed schema of the thread's session, shared by every Database of
    ''' the thread that opened the same path and by the SQL that reaches the file (IN 'file', pbs./pbo. prefixes).</summary>
    Public Class JetConnection
        Public ReadOnly Path As String
        Public ReadOnly Session As JetSession
        ''' <summary>The schema name the file is attached under: SQL names its tables Schema."Table".</summary>
        Public ReadOnly Schema As String
        Friend ReadOnly Owners As New List(Of WeakReference)
        Friend Reached As Boolean     ' SQL of another file named it: it stays attached while the session lives
        Friend ChangeCount As Integer
        Private _tables As HashSet(Of String)

        Friend Sub New(path As String, session As JetSession, schema As String)
            Me.Path = path : Me.Session = session : Me.Schema = schema
        End Sub

        Public ReadOnly Property Connection As SqliteConnection
            Get
                Return Session.Connection
            End Get
        End Property

        ''' <summary>Databases (and OleDb connections) holding the file open.</summary>
        Friend ReadOnly Property Users As Integer
            Get
                Return Owners.Count
            End Get
        End Property

        ''' <summary>A write happened: recordsets loaded before it reload at their next Seek/MoveFirst. Files that the
        ''' written SQL names by their schema are touched too.</summary>
        Public Sub Touch(Optional sql As String = Nothing)
            ChangeCount += 1
            _tables = Nothing
            If sql Is Nothing Then Return
            For Each f In Session.Files.Values
                If f IsNot Me AndAlso sql.Contains(f.Schema & ".") Then f.ChangeCount += 1 : f._tables = Nothing
            Next
        End Sub

        ''' <summary>The table (or view) is in this file (the list is read again after each write).</summary>
        Friend Function HasTable(name As String) As Boolean
            If _tables Is Nothing Then
                Dim names As List(Of String) = Nothing, types As List(Of String) = Nothing
                _tables = New HashSet(Of String)(JetEngine.Query(Me, "SELECT name FROM " & Schema & ".sqlite_master WHERE type IN ('table','view')", Nothing, names, types).Select(Function(r) CStr(r(0))), StringComparer.OrdinalIgnoreCase)
            End If
            Return _tables.Contains(name)
        End Function

        ''' <summary>A table of this file as SQL names it: Schema."Table".</summary>
        Public Function Q(table As String) As String
            Return Schema & "." & JetEngine.Quote(table)
        End Function

        ''' <summary>Attaches another .mdb file to this file's session, once, and returns the schema to name it with.</summary>
        Public Function Attach(file As String) As String
            Dim full = JetEngine.MapPath(file)
            If String.Equals(full, Path, StringComparison.OrdinalIgnoreCase) Then Return Schema
            Dim c As JetConnection = Nothing
            If Not Session.Files.TryGetValue(full, c) Then
                If Not System.IO.File.Exists(full) Then Throw New JetException(3024, "Could not find file '" & file & "'.")
                If Not Session.HasRoom() Then Throw New JetException(3048, "Cannot open any more databases.")
                c = Session.Add(full)
            End If
            c.Reached = True
            Return c.Schema
        End Function
    End Class

    ''' <summary>The SQLite connection of one thread: its main is an empty in-memory database and each file is ATTACHed to
    ''' it. SQLite attaches at most 10 files (SQLITE_MAX_ATTACHED of Debian's libsqlite3); a thread that holds more files
    ''' open at once gets a further session for the rest.</summary>
    Public Class JetSession
        Public Const MaxAttached As Integer = 10
        Public ReadOnly Connection As SqliteConnection
        Friend ReadOnly Files As New Dictionary(Of String, JetConnection)(StringComparer.OrdinalIgnoreCase)
        ' the schema name each path was given, kept after DETACH so SQL already translated still names the file
        Private ReadOnly _schemas As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        Friend TransDepth As Integer
        Friend ReadOnly Thread As List(Of JetSession)

        Friend Sub New(thread As List(Of JetSession), depth As Integer)
            Me.Thread = thread
            Connection = New SqliteConnection("Data Source=:memory:;Version=3;")
            Connection.Open()
            Exec("PRAGMA busy_timeout=30000")
            For d = 1 To depth
                Exec("SAVEPOINT t" & d)
            Next
            TransDepth = depth
        End Sub

        Friend Sub Exec(sql As String, Optional file As String = Nothing)
            Using cmd = Connection.CreateCommand()
                cmd.CommandText = sql
                If file IsNot Nothing Then cmd.Parameters.AddWithValue("@f", file)
                cmd.ExecuteNonQuery()
            End Using
        End Sub

        Friend Function Add(full As String) As JetConnection
            Dim schema As String = Nothing
            If Not _schemas.TryGetValue(full, schema) Then
                schema = "db" & (_schemas.Count + 1)
                _schemas(full) = schema
            End If
            Exec("ATTACH DATABASE @f AS " & schema, full)
            Dim c As New JetConnection(full, Me, schema)
            Files(full) = c
            Return c
        End Function

        ''' <summary>Room for one more file: a free slot, or one freed from a file no Database holds any more (closed, or
        ''' dropped without Close and collected).</summary>
        Friend Function HasRoom(Optional collect As Boolean = True) As Boolean
            If Files.Count < MaxAttached Then Return True
            For pass = 0 To If(collect, 1, 0)
                If pass = 1 Then
                    GC.Collect()
                    GC.WaitForPendingFinalizers()
                End If
                For Each c In Files.Values.ToList()
                    c.Owners.RemoveAll(Function(w) Not w.IsAlive)
                    If c.Users = 0 AndAlso Detach(c) Then Return True
                Next
            Next
            Return False
        End Function

        ''' <summary>Detaches a file; False when SQLite refuses (a transaction still holds it).</summary>
        Friend Function Detach(c As JetConnection) As Boolean
            Try
                Exec("DETACH DATABASE " & c.Schema)
            Catch ex As SqliteException
                Return False
            End Try
            Files.Remove(c.Path)
            Return True
        End Function

        ''' <summary>Files no Database holds are detached (those other files' SQL reached stay while the session lives);
        ''' the session closes when no file is held.</summary>
        Friend Sub Release()
            If TransDepth > 0 Then Return
            For Each c In Files.Values.ToList()
                c.Owners.RemoveAll(Function(w) Not w.IsAlive)
                If c.Users = 0 AndAlso Not c.Reached Then Detach(c)
            Next
            If Files.Values.Any(Function(x) x.Users > 0) Then Return
            Connection.Close()
            Files.Clear()
            Thread.Remove(Me)
        End Sub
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

    ''' <summary>Engine state: sessions and transactions of the current thread (DAO's DBEngine is one per process and apartment).</summary>
    Public NotInheritable Class JetEngine
        <ThreadStatic> Private Shared _sessions As List(Of JetSession)
        <ThreadStatic> Private Shared _depth As Integer
        Private Shared _registered As Boolean

        Private Shared ReadOnly Property Sessions As List(Of JetSession)
            Get
                If _sessions Is Nothing Then _sessions = New List(Of JetSession)
                Return _sessions
            End Get
        End Property

        ''' <summary>Windows path to this machine's file: "\" becomes "/", ";pwd=" style suffixes are dropped and each part
        ''' of the path is found without regard to case, as on Windows.</summary>
        Public Shared Function MapPath(p As String) As String
            p = Trim(p).Trim(""""c, "'"c).Replace("\", "/")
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

        ''' <summary>Opens (or shares) a database file for its owner (a Database or an OleDb connection); the file must exist
        ''' unless create is set. A file already open or reached on this thread is the same attachment.</summary>
        Public Shared Function OpenFile(name As String, owner As Object, Optional create As Boolean = False) As JetConnection
            RegisterFunctions()
            Dim full = MapPath(name)
            If create Then
                If System.IO.File.Exists(full) Then Throw New JetException(3204, "Database already exists.")
            ElseIf Not System.IO.File.Exists(full) Then
                Throw New JetException(3024, "Could not find file '" & name & "'.")
            End If
            Dim c As JetConnection = Nothing
            For Each s In Sessions
                If s.Files.TryGetValue(full, c) Then Exit For
            Next
            ' a file only reached by SQL so far is attached afresh (outside a transaction), as a new open finds it on disk
            If c IsNot Nothing AndAlso c.Users = 0 AndAlso c.Session.Detach(c) Then
                c = c.Session.Add(full)
                c.Reached = True
            End If
            If c Is Nothing Then
                Dim s = If(Sessions.FirstOrDefault(Function(x) x.HasRoom(False)), Sessions.FirstOrDefault(Function(x) x.HasRoom(True)))
                If s Is Nothing Then
                    s = New JetSession(Sessions, _depth)
                    Sessions.Add(s)
                End If
                c = s.Add(full)
            End If
            c.Owners.Add(New WeakReference(owner))
            Return c
        End Function

        ''' <summary>The owner is done with the file: it is detached when nobody holds it and no transaction is open.</summary>
        Public Shared Sub CloseFile(c As JetConnection, owner As Object)
            Dim i = c.Owners.FindIndex(Function(w) w.Target Is owner)
            If i >= 0 Then c.Owners.RemoveAt(i)
            If c.Users = 0 Then c.Session.Release()
        End Sub

        Public Shared Sub BeginTrans()
            _depth += 1
            For Each s In Sessions.ToList()
                s.Exec("SAVEPOINT t" & _depth)
                s.TransDepth = _depth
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
            ' Sessions of one thread (more than one only past SQLite's attach limit) may hold each other's files until their
            ' transactions end, so they are ended in the order that frees each other: those that can end at once first.
            Dim pending = Sessions.Where(Function(x) x.TransDepth >= _depth).ToList()
            Do While pending.Count > 0
                Dim done = pending.Where(Function(x) TryRun(x, sql)).ToList()
                If done.Count = 0 Then pending(0).Exec(sql) : done.Add(pending(0))
                For Each s In done
                    s.TransDepth = _depth - 1
                    For Each f In s.Files.Values
                        f.Touch()
                    Next
                    pending.Remove(s)
                Next
            Loop
            _depth -= 1
            If _depth = 0 Then
                For Each s In Sessions.ToList()
                    s.Release()
                Next
            End If
        End Sub

        ''' <summary>Runs a statement that must not wait for a lock: False when another connection holds a file.</summary>
        Private Shared Function TryRun(s As JetSession, sql As String) As Boolean
            If Sessions.Count = 1 Then s.Exec(sql) : Return True
            s.Exec("PRAGMA busy_timeout=0")
            Try
                s.Exec(sql)
                Return True
            Catch ex As SqliteException When ex.ErrorCode = SQLiteErrorCode.Busy OrElse ex.ErrorCode = SQLiteErrorCode.Locked
                Return False
            Finally
                s.Exec("PRAGMA busy_timeout=30000")
            End Try
        End Function

        ''' <summary>Compacts a file on a connection of its own (VACUUM runs outside any transaction).</summary>
        Public Shared Sub Vacuum(full As String)
            Using cn As New SqliteConnection("Data Source=" & full & ";Version=3;")
                cn.Open()
                Using cmd = cn.CreateCommand()
                    cmd.CommandText = "PRAGMA busy_timeout=30000; VACUUM"
                    cmd.ExecuteNonQuery()
                End Using
            End Using
        End Sub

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
            Dim repeated As Boolean = False
            Using cmd = MakeCommand(c, sql, args)
                Using r = cmd.ExecuteReader()
                    names = New List(Of String)
                    types = New List(Of String)
                    For i = 0 To r.FieldCount - 1
                        ' a name the query repeats (Select GST, Freight, GST) goes by Jet's ExprNNNN for its second use
                        If names.Contains(r.GetName(i), StringComparer.OrdinalIgnoreCase) Then
                            repeated = True
                            names.Add("Expr" & (1000 + i))
                        Else
                            names.Add(r.GetName(i))
                        End If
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
            ' columns of two tables that share a name go by their tables as the query writes them (p.ID, c.ID), as in Jet
            If repeated Then
                Run(c, "PRAGMA short_column_names = 0")
                Try
                    Using cmd = MakeCommand(c, sql, args)
                        Using r = cmd.ExecuteReader(CommandBehavior.SchemaOnly)
                            Dim written = Enumerable.Range(0, r.FieldCount).Select(Function(i) r.GetName(i).Replace("""", "")).ToList()
                            For i = 0 To names.Count - 1
                                Dim n = written(i).Substring(written(i).LastIndexOf("."c) + 1)
                                Dim first = written.FindIndex(Function(w) String.Equals(w.Substring(w.LastIndexOf("."c) + 1), n, StringComparison.OrdinalIgnoreCase))
                                If first < i AndAlso Not String.Equals(written(first), written(i), StringComparison.OrdinalIgnoreCase) Then names(first) = written(first) : names(i) = written(i)
                            Next
                        End Using
                    End Using
                Finally
                    Run(c, "PRAGMA short_column_names = 1")
                End Try
            End If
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
                    Case DataTypeEnum.dbDouble : Return NumberOf(v)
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
            Dim sql = "PRAGMA " & If(schema = "", c.Schema, schema) & ".table_info(" & Quote(table) & ")"
            For Each r In Query(c, sql, Nothing, names, types)
                res.Add({CStr(r(1)), CStr(If(TypeOf r(2) Is DBNull, "", r(2))), CStr(r(5)), If(TypeOf r(4) Is DBNull, Nothing, CStr(r(4)))})
            Next
            Return res
        End Function

        ''' <summary>Real name of a table of the database (found without regard to case), or Nothing.</summary>
        Public Shared Function TableName(c As JetConnection, schema As String, name As String) As String
            Dim names As List(Of String) = Nothing, types As List(Of String) = Nothing
            Dim rows = Query(c, "SELECT name FROM " & If(schema = "", c.Schema, schema) & ".sqlite_master WHERE type IN ('table','view') AND name = @p0 COLLATE NOCASE", {name}, names, types)
            If rows.Count = 0 Then Return Nothing
            Return CStr(rows(0)(0))
        End Function

        ''' <summary>The DAO indexes of a table: SQLite indexes named "Table.Index" (name, unique, columns with "-" for descending).</summary>
        Public Shared Function Indexes(c As JetConnection, table As String) As List(Of Index)
            Dim res As New List(Of Index)
            Dim names As List(Of String) = Nothing, types As List(Of String) = Nothing
            For Each r In Query(c, "PRAGMA " & c.Schema & ".index_list(" & Quote(table) & ")", Nothing, names, types)
                Dim iname = CStr(r(1))
                If Not iname.StartsWith(table & ".", StringComparison.OrdinalIgnoreCase) Then Continue For
                Dim idx As New Index()
                idx.Name = iname.Substring(table.Length + 1)
                idx.Unique = CInt(r(2)) <> 0
                idx.Primary = String.Equals(idx.Name, "PrimaryKey", StringComparison.OrdinalIgnoreCase)
                Dim cols As New List(Of String)
                For Each x In Query(c, "PRAGMA " & c.Schema & ".index_xinfo(" & Quote(iname) & ")", Nothing, names, types)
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
