' Stand-in for System.Data.OleDb with the Jet 4.0 / ACE 12.0 providers: the called OleDb types, declared Friend in each part
' that links this file (so they win over the framework's types), running on the DAO stand-in's SQLite engine (stubs/Dao).
Imports System.Data.Common
Imports Microsoft.Office.Interop.Access.Dao

Namespace Global.System.Data.OleDb

    Friend Enum OleDbType
        [Integer] = 3
        [Double] = 5
        [Date] = 7
        [Boolean] = 11
        VarChar = 200
        VarWChar = 202
        LongVarWChar = 203
    End Enum

    Friend NotInheritable Class OleDbSchemaGuid
        Public Shared ReadOnly Tables As New Guid("c8b52229-5cf3-11ce-ade5-00aa0044773d")
        Public Shared ReadOnly Columns As New Guid("c8b52214-5cf3-11ce-ade5-00aa0044773d")
    End Class

    Friend Class OleDbException
        Inherits Exception
        Public Sub New(message As String, inner As Exception)
            MyBase.New(message, inner)
        End Sub
    End Class

    ''' <summary>A Jet/ACE connection: "Data Source=" names the .mdb file (found as DAO finds it); passwords and modes are ignored.</summary>
    Friend Class OleDbConnection
        Inherits DbConnection
        Friend Jet As JetConnection
        Public Overrides Property ConnectionString As String

        Public Sub New()
        End Sub
        Public Sub New(connectionString As String)
            Me.ConnectionString = connectionString
        End Sub

        Public Overrides ReadOnly Property DataSource As String
            Get
                For Each part In (ConnectionString & "").Split(";"c)
                    Dim kv = part.Split({"="c}, 2)
                    If kv.Length = 2 AndAlso kv(0).Trim().Equals("Data Source", StringComparison.OrdinalIgnoreCase) Then Return kv(1).Trim()
                Next
                Return ""
            End Get
        End Property

        Public Overrides ReadOnly Property Database As String
            Get
                Return ""
            End Get
        End Property

        Public Overrides ReadOnly Property ServerVersion As String
            Get
                ' A fixed version is returned even while the connection is closed, whereas the
                ' framework's OleDbConnection throws InvalidOperationException there.
                Return "12.0"
            End Get
        End Property

        Public Overrides ReadOnly Property State As ConnectionState
            Get
                Return If(Jet Is Nothing, ConnectionState.Closed, ConnectionState.Open)
            End Get
        End Property

        Public Overrides Sub ChangeDatabase(databaseName As String)
        End Sub

        Public Overrides Sub Open()
            Try
                ' A second Open on an open connection does nothing here, whereas the framework
                ' throws InvalidOperationException.
                If Jet Is Nothing Then Jet = JetEngine.OpenFile(DataSource, Me)
            Catch ex As Exception
                Throw New OleDbException(ex.Message, ex)
            End Try
        End Sub

        Public Overrides Sub Close()
            If Jet IsNot Nothing Then JetEngine.CloseFile(Jet, Me)
            Jet = Nothing
        End Sub

        Protected Overrides Sub Dispose(disposing As Boolean)
            If disposing Then Close()
            MyBase.Dispose(disposing)
        End Sub

        Public Shadows Function BeginTransaction() As OleDbTransaction
            JetEngine.BeginTrans()
            Return New OleDbTransaction(Me)
        End Function

        Protected Overrides Function BeginDbTransaction(isolationLevel As IsolationLevel) As DbTransaction
            Return BeginTransaction()
        End Function

        Protected Overrides Function CreateDbCommand() As DbCommand
            ' CreateCommand therefore throws in this stub; the framework returns an OleDbCommand
            ' bound to the connection.
            Throw New NotSupportedException()
        End Function

        ''' <summary>Tables (TABLE_NAME, TABLE_TYPE) or Columns (TABLE_NAME, COLUMN_NAME, ORDINAL_POSITION, DATA_TYPE) of the file;
        ''' restriction 3 is the table name.</summary>
        Public Function GetOleDbSchemaTable(schema As Guid, restrictions As Object()) As DataTable
            Return GetSchema(If(schema = OleDbSchemaGuid.Columns, "Columns", "Tables"), If(restrictions Is Nothing, Nothing, restrictions.Select(Function(x) If(x Is Nothing, Nothing, CStr(x))).ToArray()))
        End Function

        Public Overrides Function GetSchema(collectionName As String, restrictions As String()) As DataTable
            Dim tableName = If(restrictions IsNot Nothing AndAlso restrictions.Length > 2, restrictions(2), Nothing)
            Dim names As List(Of String) = Nothing, types As List(Of String) = Nothing
            Dim tables = JetEngine.Query(Jet, "SELECT name FROM " & Jet.Schema & ".sqlite_master WHERE type = 'table' AND name NOT LIKE 'sqlite_%' ORDER BY name", Nothing, names, types).
                Select(Function(r) CStr(r(0))).Where(Function(n) tableName Is Nothing OrElse n.Equals(tableName, StringComparison.OrdinalIgnoreCase)).ToList()
            Dim dt As New DataTable(collectionName)
            dt.Columns.Add("TABLE_CATALOG") : dt.Columns.Add("TABLE_SCHEMA") : dt.Columns.Add("TABLE_NAME")
            If collectionName.Equals("Columns", StringComparison.OrdinalIgnoreCase) Then
                dt.Columns.Add("COLUMN_NAME") : dt.Columns.Add("ORDINAL_POSITION", GetType(Long)) : dt.Columns.Add("DATA_TYPE", GetType(Integer)) : dt.Columns.Add("CHARACTER_MAXIMUM_LENGTH", GetType(Long))
                For Each t In tables
                    Dim i = 0
                    For Each c In JetEngine.Columns(Jet, "", t)
                        i += 1
                        Dim dao = JetEngine.TypeOfDecl(c(1))
                        dt.Rows.Add(Nothing, Nothing, t, c(0), i, OleDbTypeOf(dao), JetEngine.SizeOfDecl(c(1)))
                    Next
                Next
            Else
                ' Every table is reported with the type "TABLE", and only the table-name
                ' restriction filters; the framework also lists views and system tables and
                ' honours the TABLE_TYPE restriction.
                dt.Columns.Add("TABLE_TYPE")
                For Each t In tables
                    dt.Rows.Add(Nothing, Nothing, t, "TABLE")
                Next
            End If
            Return dt
        End Function

        Private Shared Function OleDbTypeOf(dao As Integer) As Integer
            Select Case dao
                Case DataTypeEnum.dbText : Return 130
                Case DataTypeEnum.dbMemo : Return 130
                Case DataTypeEnum.dbLong : Return 3
                Case DataTypeEnum.dbInteger : Return 2
                Case DataTypeEnum.dbByte : Return 17
                Case DataTypeEnum.dbSingle : Return 4
                Case DataTypeEnum.dbDouble : Return 5
                Case DataTypeEnum.dbCurrency : Return 6
                Case DataTypeEnum.dbDate : Return 7
                Case DataTypeEnum.dbBoolean : Return 11
                Case Else : Return 128
            End Select
        End Function
    End Class

    Friend Class OleDbTransaction
        Inherits DbTransaction
        Private ReadOnly _conn As OleDbConnection
        Private _done As Boolean
        Friend Sub New(conn As OleDbConnection)
            _conn = conn
        End Sub
        Public Shadows ReadOnly Property Connection As OleDbConnection
            Get
                Return _conn
            End Get
        End Property
        Protected Overrides ReadOnly Property DbConnection As DbConnection
            Get
                Return _conn
            End Get
        End Property
        Public Overrides ReadOnly Property IsolationLevel As IsolationLevel
            Get
                ' The level passed to BeginTransaction is ignored and Serializable is always
                ' reported; the framework's default level is ReadCommitted.
                Return IsolationLevel.Serializable
            End Get
        End Property
        Public Overrides Sub Commit()
            ' A second Commit or Rollback calls the engine again here, whereas the framework
            ' throws once the transaction has completed.
            JetEngine.CommitTrans() : _done = True
        End Sub
        Public Overrides Sub Rollback()
            JetEngine.Rollback() : _done = True
        End Sub
        Protected Overrides Sub Dispose(disposing As Boolean)
            If Not _done Then Rollback()
            MyBase.Dispose(disposing)
        End Sub
    End Class

    Friend Class OleDbParameter
        Public Property ParameterName As String
        Public Property Value As Object
        Public Property OleDbType As OleDbType
        Public Sub New()
        End Sub
        Public Sub New(name As String, value As Object)
            ParameterName = name : Me.Value = value
        End Sub
    End Class

    ''' <summary>Parameters bind by position, as Jet binds "?" and "@name" markers.</summary>
    Friend Class OleDbParameterCollection
        Implements IEnumerable
        Friend ReadOnly List As New List(Of OleDbParameter)
        Public Function AddWithValue(name As String, value As Object) As OleDbParameter
            Dim p As New OleDbParameter(name, value)
            List.Add(p)
            Return p
        End Function
        Public Function Add(name As String, type As Object, Optional size As Integer = 0) As OleDbParameter
            ' The type and size arguments are dropped, unlike the framework, which sets OleDbType
            ' and Size on the new parameter.
            Dim p As New OleDbParameter(name, Nothing)
            List.Add(p)
            Return p
        End Function
        Public Function Add(p As OleDbParameter) As OleDbParameter
            List.Add(p)
            Return p
        End Function
        Public Sub Clear()
            List.Clear()
        End Sub
        Public ReadOnly Property Count As Integer
            Get
                Return List.Count
            End Get
        End Property
        Default Public ReadOnly Property Item(i As Integer) As OleDbParameter
            Get
                Return List(i)
            End Get
        End Property
        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return List.GetEnumerator()
        End Function
    End Class

    Friend Class OleDbCommand
        Implements IDisposable
        Public Property CommandText As String
        Public Property Connection As OleDbConnection
        ''' <summary>
        ''' Transaction, CommandType and CommandTimeout are stored but never read, so no
        ''' stored-procedure handling, timeout or check that the command joins the connection's
        ''' pending transaction takes place, as the framework's command does.
        ''' </summary>
        Public Property Transaction As OleDbTransaction
        Public Property CommandType As CommandType = CommandType.Text
        Public Property CommandTimeout As Integer = 30
        Public ReadOnly Property Parameters As New OleDbParameterCollection()

        Public Sub New()
        End Sub
        Public Sub New(cmdText As String, Optional connection As OleDbConnection = Nothing, Optional transaction As OleDbTransaction = Nothing)
            CommandText = cmdText : Me.Connection = connection : Me.Transaction = transaction
        End Sub

        ''' <summary>The Jet SQL in SQLite's form, "?" and "@name" markers numbered in order.</summary>
        Friend Function Prepared() As String
            Dim sb As New Text.StringBuilder()
            Dim n = 0
            Dim inStr As Char = Nothing
            For Each ch In CommandText
                If inStr <> Nothing Then
                    sb.Append(ch)
                    If ch = inStr Then inStr = Nothing
                ElseIf ch = "'"c OrElse ch = """"c OrElse ch = "#"c OrElse ch = "["c Then
                    sb.Append(ch) : inStr = If(ch = "["c, "]"c, ch)
                ElseIf ch = "?"c Then
                    sb.Append("@p" & n) : n += 1
                Else
                    sb.Append(ch)
                End If
            Next
            Dim sql = Text.RegularExpressions.Regex.Replace(sb.ToString(), "(?<![\w@])@(?!p\d)\w+", Function(m) "@p" & Threading.Interlocked.Increment(n) - 1)
            Return JetSql.Translate(Connection.Jet, sql, Nothing, True)
        End Function

        Friend Function Args() As Object()
            Return Parameters.List.Select(Function(p) p.Value).ToArray()
        End Function

        Public Function ExecuteNonQuery() As Integer
            Try
                Dim q = Prepared()
                Dim n = JetEngine.Run(Connection.Jet, q, Args())
                Connection.Jet.Touch(q)
                Return n
            Catch ex As Exception
                Throw New OleDbException(ex.Message, ex)
            End Try
        End Function

        Friend Function Rows(ByRef names As List(Of String), ByRef types As List(Of String)) As List(Of Object())
            Try
                Return JetEngine.Query(Connection.Jet, Prepared(), Args(), names, types)
            Catch ex As Exception
                Throw New OleDbException(ex.Message, ex)
            End Try
        End Function

        Public Function ExecuteScalar() As Object
            Dim names As List(Of String) = Nothing, types As List(Of String) = Nothing
            Dim r = Rows(names, types)
            Return If(r.Count = 0 OrElse r(0).Length = 0, Nothing, r(0)(0))
        End Function

        Public Function ExecuteReader() As DataTableReader
            ' A closed connection is opened and closed around the query, and the rows are already
            ' fetched into a DataTableReader; the framework's ExecuteReader needs an open
            ' connection and returns a streaming OleDbDataReader.
            Return OleDbDataAdapter.ToTable(Me, "Table").CreateDataReader()
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    Friend Class OleDbDataAdapter
        Implements IDisposable
        Public Property SelectCommand As OleDbCommand

        Public Sub New()
        End Sub
        Public Sub New(cmd As OleDbCommand)
            SelectCommand = cmd
        End Sub
        Public Sub New(sql As String, conn As OleDbConnection)
            SelectCommand = New OleDbCommand(sql, conn)
        End Sub
        Public Sub New(sql As String, connectionString As String)
            SelectCommand = New OleDbCommand(sql, New OleDbConnection(connectionString))
        End Sub

        ''' <summary>The rows of a command as a DataTable, columns typed from the declared Jet types.</summary>
        Friend Shared Function ToTable(cmd As OleDbCommand, name As String) As DataTable
            Dim opened = cmd.Connection.State = ConnectionState.Closed
            If opened Then cmd.Connection.Open()
            Try
                Dim names As List(Of String) = Nothing, types As List(Of String) = Nothing
                Dim rows = cmd.Rows(names, types)
                Dim dt As New DataTable(name)
                For i = 0 To names.Count - 1
                    Dim t As Type = GetType(Object)
                    Dim sample = rows.Select(Function(r) r(i)).FirstOrDefault(Function(v) Not TypeOf v Is DBNull)
                    If sample IsNot Nothing Then t = sample.GetType()
                    Dim colName = names(i), k = 1
                    While dt.Columns.Contains(colName) : colName = names(i) & k : k += 1 : End While
                    dt.Columns.Add(colName, t)
                Next
                For Each r In rows
                    dt.Rows.Add(r)
                Next
                dt.AcceptChanges()
                Return dt
            Finally
                If opened Then cmd.Connection.Close()
            End Try
        End Function

        Public Function Fill(ds As DataSet, Optional srcTable As String = "Table") As Integer
            Dim dt = ToTable(SelectCommand, srcTable)
            ' An existing table of that name is replaced, whereas the framework's Fill appends the
            ' rows to it.
            If ds.Tables.Contains(srcTable) Then ds.Tables.Remove(srcTable)
            ds.Tables.Add(dt)
            Return dt.Rows.Count
        End Function

        Public Function Fill(dt As DataTable) As Integer
            Dim src = ToTable(SelectCommand, dt.TableName)
            dt.Merge(src)
            Return src.Rows.Count
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

End Namespace
