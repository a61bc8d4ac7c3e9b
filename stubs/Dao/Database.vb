' Stand-in for DAO's DBEngine, Workspace, Database, QueryDef and Parameters on the SQLite engine (Engine.vb):
' OpenDatabase/CreateDatabase, engine-level transactions, Execute and OpenRecordset of Jet SQL, CompactDatabase.
Imports System.IO

Namespace Microsoft.Office.Interop.Access.Dao

    Public Class DBEngine
        Private ReadOnly _ws As New Workspace()

        Public Function OpenDatabase(Name As String, Optional Options As Object = Nothing, Optional [ReadOnly] As Object = Nothing, Optional Connect As Object = Nothing) As Database
            ' Options, ReadOnly and Connect are ignored here, so a file asked for as exclusive or
            ' read-only still opens writable, unlike DAO, which honours both.
            Return New Database(Name, False)
        End Function
        Public Function CreateDatabase(Name As String, Locale As String, Optional [Option] As Object = Nothing) As Database
            ' Locale and Option are ignored, so no collating order, file version or encryption is
            ' applied as DAO would apply them.
            Return New Database(Name, True)
        End Function
        Public Sub BeginTrans()
            JetEngine.BeginTrans()
        End Sub
        Public Sub CommitTrans(Optional [Option] As Integer = 0)
            ' Option is ignored, so DAO's dbForceOSFlush has no effect here.
            JetEngine.CommitTrans()
        End Sub
        Public Sub Rollback()
            JetEngine.Rollback()
        End Sub
        ''' <summary>Copies the database to a new file and compacts the copy (VACUUM).</summary>
        Public Sub CompactDatabase(SrcName As String, DstName As String, Optional DstLocale As Object = Nothing, Optional Options As Object = Nothing, Optional SrcLocale As Object = Nothing)
            Dim src = JetEngine.MapPath(SrcName)
            If Not File.Exists(src) Then Throw New JetException(3024, "Could not find file '" & SrcName & "'.")
            Dim dst = JetEngine.MapPath(DstName)
            If File.Exists(dst) Then Throw New JetException(3204, "Database already exists.")
            File.Copy(src, dst)
            JetEngine.Vacuum(dst)
        End Sub
        ''' <summary>Checks the file and compacts it in place.</summary>
        Public Sub RepairDatabase(Name As String)
            Dim full = JetEngine.MapPath(Name)
            If Not File.Exists(full) Then Throw New JetException(3024, "Could not find file '" & Name & "'.")
            JetEngine.Vacuum(full)
        End Sub
        ''' <summary>Jet tuning options: SQLite has nothing to tune.</summary>
        Public Sub SetOption([Option] As Object, Value As Object)
        End Sub
        ''' <summary>
        ''' The body is empty, whereas DAO's Idle lets the engine finish background work such as
        ''' freeing read locks.
        ''' </summary>
        Public Sub Idle(Optional Action As Object = Nothing)
        End Sub
        ''' <summary>
        ''' Any Index gives the one shared workspace here, while DAO looks the index up in the
        ''' Workspaces collection and raises an error for one that does not exist.
        ''' </summary>
        Public ReadOnly Property Workspaces(Optional Index As Object = 0) As Workspace
            Get
                Return _ws
            End Get
        End Property
        Public Function CreateWorkspace(Name As String, UserName As String, Password As String, Optional UseType As Object = Nothing) As Workspace
            ' UserName and Password are not checked against any workgroup here, unlike DAO.
            Return New Workspace()
        End Function
        Public ReadOnly Property Version As String
            Get
                ' This is a fixed value, where DAO reports the version of the installed engine.
                Return "12.0"
            End Get
        End Property
    End Class

    Public Class Workspace
        Public Function OpenDatabase(Name As String, Optional Options As Object = Nothing, Optional [ReadOnly] As Object = Nothing, Optional Connect As Object = Nothing) As Database
            Return New Database(Name, False)
        End Function
        Public Function CreateDatabase(Name As String, Locale As String, Optional [Option] As Object = Nothing) As Database
            Return New Database(Name, True)
        End Function
        Public Sub BeginTrans()
            JetEngine.BeginTrans()
        End Sub
        Public Sub CommitTrans(Optional [Option] As Integer = 0)
            JetEngine.CommitTrans()
        End Sub
        Public Sub Rollback()
            JetEngine.Rollback()
        End Sub
        ''' <summary>
        ''' The body is empty, whereas DAO's Close also closes the workspace's open databases and
        ''' rolls back its pending transactions.
        ''' </summary>
        Public Sub Close()
        End Sub
    End Class

    ''' <summary>A database property (the callers read Name and Value of Database.Properties).</summary>
    Public Class [Property]
        Public Property Name As String
        Public Property Value As Object
    End Class

    Public Class Database
        Friend Conn As JetConnection
        Private _closed As Boolean
        Private _affected As Integer

        Friend Sub New(name As String, create As Boolean)
            Conn = JetEngine.OpenFile(name, Me, create)
        End Sub

        Friend ReadOnly Property C As JetConnection
            Get
                If _closed Then Throw New JetException(3420, "Object invalid or no longer set.")
                Return Conn
            End Get
        End Property

        Public ReadOnly Property Name As String
            Get
                Return Conn.Path
            End Get
        End Property

        Public ReadOnly Property RecordsAffected As Integer
            Get
                Return _affected
            End Get
        End Property

        Public ReadOnly Property Version As String
            Get
                ' This is fixed, where DAO gives the file format version of the open database.
                Return "12.0"
            End Get
        End Property

        Public ReadOnly Property Properties As List(Of [Property])
            Get
                ' Only Name and Version are listed, far fewer than the properties in DAO's
                ' Properties collection.
                Return New List(Of [Property]) From {New [Property] With {.Name = "Name", .Value = Name}, New [Property] With {.Name = "Version", .Value = Version}}
            End Get
        End Property

        ''' <summary>A table name gives a table-type recordset (Index/Seek); SQL gives a dynaset, updatable when it reads one table.</summary>
        Public Function OpenRecordset(Name As String, Optional Type As Object = Nothing, Optional Options As Object = Nothing, Optional LockEdit As Object = Nothing) As Recordset
            ' Options and LockEdit are dropped, so dbReadOnly, dbAppendOnly and lock settings do
            ' not apply here as they do in DAO.
            Return OpenWith(Name, Nothing, Type)
        End Function

        Friend Function OpenWith(Name As String, args() As Object, type As Object, Optional paramNames As List(Of String) = Nothing) As Recordset
            Dim sql = Trim(Name)
            Dim tbl As String = Nothing
            If Not sql.Contains(" ") OrElse (sql.StartsWith("[") AndAlso sql.EndsWith("]")) Then tbl = JetEngine.TableName(C, "", sql.Trim("["c, "]"c))
            If tbl IsNot Nothing Then
                If type IsNot Nothing AndAlso Not TypeOf type Is Global.System.Reflection.Missing AndAlso IsNumeric(type) AndAlso CInt(type) <> RecordsetTypeEnum.dbOpenTable Then
                    Return New Recordset(Me, "SELECT rowid AS __rid, * FROM " & C.Q(tbl), Nothing, tbl, False)
                End If
                Return New Recordset(Me, Nothing, Nothing, tbl, True)
            End If
            If Not sql.Contains(" ") Then Throw New JetException(3078, "The Microsoft Office Access database engine cannot find the input table or query '" & sql & "'.  Make sure it exists and that its name is spelled correctly.")
            Return Recordset.FromSql(Me, sql, args, paramNames)
        End Function

        ''' <summary>Old DAO forms: OpenTable, CreateDynaset, CreateSnapshot.</summary>
        Public Function OpenTable(Name As String, Optional Options As Object = Nothing) As Recordset
            Return OpenRecordset(Name, RecordsetTypeEnum.dbOpenTable)
        End Function
        Public Function CreateDynaset(Name As String, Optional Options As Object = Nothing, Optional Inconsistent As Object = Nothing) As Recordset
            Return OpenRecordset(Name, RecordsetTypeEnum.dbOpenDynaset)
        End Function
        Public Function CreateSnapshot(Source As String, Optional Options As Object = Nothing) As Recordset
            Return OpenRecordset(Source, RecordsetTypeEnum.dbOpenSnapshot)
        End Function

        Public Sub Execute(Query As String, Optional Options As Object = Nothing)
            ' Options is ignored, so flags such as dbFailOnError change nothing in this stub.
            _affected = ExecuteWith(Query, Nothing, Nothing)
        End Sub

        ''' <summary>Runs one Jet action statement (SELECT … INTO included); returns the rows affected.</summary>
        Friend Function ExecuteWith(sql As String, args() As Object, paramNames As List(Of String)) As Integer
            Dim cn = C
            Try
                Dim pn = If(paramNames, New List(Of String))
                Dim target As String = Nothing
                Dim sel = JetSql.SplitSelectInto(sql, target)
                Dim n As Integer, q As String
                If sel IsNot Nothing Then
                    q = JetSql.TargetName(cn, target)
                    n = SelectInto(cn, q, JetSql.Translate(cn, sel, pn), args)
                Else
                    q = JetSql.Translate(cn, sql, pn)
                    If q.StartsWith("SELECT", StringComparison.OrdinalIgnoreCase) Then Throw New JetException(3065, "Cannot execute a select query.")
                    n = JetEngine.Run(cn, q, args)
                End If
                cn.Touch(q)
                Return n
            Catch ex As JetException
                Throw
            Catch ex As Exception
                Throw New JetException(3000, ex.Message & " [" & sql & "]", ex)
            End Try
        End Function

        ''' <summary>SELECT … INTO: creates the table with the declared types of the selected columns, then fills it.</summary>
        Private Shared Function SelectInto(cn As JetConnection, target As String, sel As String, args() As Object) As Integer
            Dim cols As New List(Of String)
            Using cmd = JetEngine.MakeCommand(cn, sel, args)
                Using r = cmd.ExecuteReader()
                    Dim has = r.Read()
                    For i = 0 To r.FieldCount - 1
                        Dim decl = If(r.GetDataTypeName(i), "")
                        ' A make-table copy keeps the AutoNumber (the INTEGER primary key), as Jet's does; SQLite allows one.
                        If decl.Equals("INTEGER", StringComparison.OrdinalIgnoreCase) Then decl = If(cols.Exists(Function(c) c.EndsWith(" AUTOINCREMENT")), "LONG", "INTEGER PRIMARY KEY AUTOINCREMENT")
                        If decl = "" AndAlso has AndAlso Not r.IsDBNull(i) Then
                            Dim v = r.GetValue(i)
                            decl = If(TypeOf v Is Long, "LONG", If(TypeOf v Is Double, "DOUBLE", If(TypeOf v Is String, "TEXT(255)", "")))
                        End If
                        Dim dt = JetEngine.TypeOfDecl(decl)
                        If dt = DataTypeEnum.dbText OrElse dt = DataTypeEnum.dbMemo Then decl = JetEngine.DeclOfType(dt, JetEngine.SizeOfDecl(decl))
                        cols.Add(JetEngine.Quote(r.GetName(i)) & " " & decl)
                    Next
                End Using
            End Using
            JetEngine.Run(cn, "CREATE TABLE " & target & " (" & String.Join(", ", cols) & ")")
            Return JetEngine.Run(cn, "INSERT INTO " & target & " " & sel, args)
        End Function

        Public Function CreateQueryDef(Optional Name As Object = Nothing, Optional SQLText As Object = Nothing) As QueryDef
            ' Name is ignored, so the query is never saved to the database, whereas DAO appends a
            ' named QueryDef to QueryDefs.
            Return New QueryDef(Me, CStr(If(SQLText, "")))
        End Function

        Public ReadOnly Property TableDefs As TableDefs
            Get
                Return New TableDefs(Me)
            End Get
        End Property

        Public Function CreateTableDef(Optional Name As Object = Nothing, Optional Attributes As Object = Nothing, Optional SourceTableName As Object = Nothing, Optional Connect As Object = Nothing) As TableDef
            ' Attributes, SourceTableName and Connect are ignored, so no linked table can be made
            ' here as it can in DAO.
            Return New TableDef(Me, CStr(If(Name, "")), False)
        End Function

        ''' <summary>Passwords are not kept on the SQLite files: accepted and ignored, as ";pwd=" is on open.</summary>
        Public Sub NewPassword(bstrOld As String, bstrNew As String)
        End Sub

        Public Sub Close()
            If _closed Then Return
            _closed = True
            JetEngine.CloseFile(Conn, Me)
        End Sub
    End Class

    Public Class QueryDef
        Private ReadOnly _db As Database
        Private _sql As String
        Private _names As New List(Of String)
        Private _params As Parameters
        Private _affected As Integer

        Friend Sub New(db As Database, sql As String)
            _db = db
            Me.SQL = sql
        End Sub

        Public Property Name As String = ""

        Public Property SQL As String
            Get
                Return _sql
            End Get
            Set(value As String)
                _sql = value
                _names = New List(Of String)
                JetSql.Translate(_db.C, value, _names)
                _params = New Parameters(_names)
            End Set
        End Property

        Public ReadOnly Property Parameters As Parameters
            Get
                Return _params
            End Get
        End Property

        Public ReadOnly Property RecordsAffected As Integer
            Get
                Return _affected
            End Get
        End Property

        Public Sub Execute(Optional Options As Object = Nothing)
            _affected = _db.ExecuteWith(_sql, _params.Values(), New List(Of String))
        End Sub

        Public Function OpenRecordset(Optional Type As Object = Nothing, Optional Options As Object = Nothing, Optional LockEdit As Object = Nothing) As Recordset
            Return _db.OpenWith(_sql, _params.Values(), Type, New List(Of String))
        End Function

        Public Sub Close()
        End Sub
    End Class

    Public Class Parameter
        Public Property Name As String
        Public Property Value As Object = DBNull.Value
        Public Property Type As Short = DataTypeEnum.dbText
    End Class

    Public Class Parameters
        Implements IEnumerable
        Private ReadOnly _list As New List(Of Parameter)

        Friend Sub New(names As List(Of String))
            For Each n In names
                _list.Add(New Parameter With {.Name = n})
            Next
        End Sub

        Default Public ReadOnly Property Item(Index As Object) As Parameter
            Get
                If TypeOf Index Is String Then
                    Dim p = _list.FirstOrDefault(Function(x) String.Equals(x.Name, CStr(Index), StringComparison.OrdinalIgnoreCase))
                    If p Is Nothing Then Throw New JetException(3265, "Item not found in this collection.")
                    Return p
                End If
                Return _list(CInt(Index))
            End Get
        End Property

        Public ReadOnly Property Count As Short
            Get
                Return CShort(_list.Count)
            End Get
        End Property

        Friend Function Values() As Object()
            Return _list.Select(Function(p) p.Value).ToArray()
        End Function

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return _list.GetEnumerator()
        End Function
    End Class

End Namespace
