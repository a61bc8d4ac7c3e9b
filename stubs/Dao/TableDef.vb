' Stand-in for DAO's TableDefs, TableDef, Indexes and Index on the SQLite engine: tables and typed columns of the file,
' DAO indexes as SQLite indexes named "Table.Index", CreateTableDef/CreateField/CreateIndex/Append/Delete as DDL.
Namespace Microsoft.Office.Interop.Access.Dao

    Public Class TableDefs
        Implements IEnumerable
        Private ReadOnly _db As Database
        Private _list As List(Of TableDef)

        Friend Sub New(db As Database)
            _db = db
            Refresh()
        End Sub

        Default Public ReadOnly Property Item(Index As Object) As TableDef
            Get
                If TypeOf Index Is String Then
                    Dim t = _list.FirstOrDefault(Function(x) String.Equals(x.Name, CStr(Index), StringComparison.OrdinalIgnoreCase))
                    If t Is Nothing Then Throw New JetException(3265, "Item not found in this collection.")
                    Return t
                End If
                Return _list(CInt(Index))
            End Get
        End Property

        Public ReadOnly Property Count As Short
            Get
                Return CShort(_list.Count)
            End Get
        End Property

        ''' <summary>Creates the table of a new TableDef with its fields and indexes.</summary>
        Public Sub Append(obj As Object)
            Dim td = DirectCast(obj, TableDef)
            Dim cols = td.Fields.List.Select(Function(f) JetEngine.Quote(f.Name) & " " & If((f.Attributes And FieldAttributeEnum.dbAutoIncrField) <> 0, "INTEGER PRIMARY KEY AUTOINCREMENT", JetEngine.DeclOfType(f.Type, f.Size)))
            JetEngine.Run(_db.C, "CREATE TABLE " & _db.C.Q(td.Name) & " (" & String.Join(", ", cols) & ")")
            td.Created = True
            For Each idx In td.PendingIndexes
                td.CreateIndexNow(idx)
            Next
            _db.C.Touch()
            Refresh()
        End Sub

        Public Sub Delete(Name As String)
            JetEngine.Run(_db.C, "DROP TABLE " & _db.C.Q(Name))
            _db.C.Touch()
            Refresh()
        End Sub

        Public Sub Refresh()
            Dim names As List(Of String) = Nothing, types As List(Of String) = Nothing
            _list = JetEngine.Query(_db.C, "SELECT name FROM " & _db.C.Schema & ".sqlite_master WHERE type = 'table' AND name NOT LIKE 'sqlite_%' ORDER BY name", Nothing, names, types).
                Select(Function(r) New TableDef(_db, CStr(r(0)), True)).ToList()
        End Sub

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return _list.GetEnumerator()
        End Function
    End Class

    Public Class TableDef
        Private ReadOnly _db As Database
        Friend Created As Boolean
        Friend PendingIndexes As New List(Of Index)
        Private _fields As Fields
        Private _name As String

        Friend Sub New(db As Database, name As String, created As Boolean)
            _db = db : _name = name : Me.Created = created
        End Sub

        Public Property Name As String
            Get
                Return _name
            End Get
            Set(value As String)
                If Created AndAlso Not String.Equals(value, _name, StringComparison.Ordinal) Then JetEngine.Run(_db.C, "ALTER TABLE " & _db.C.Q(_name) & " RENAME TO " & JetEngine.Quote(value))
                _name = value
            End Set
        End Property

        Public ReadOnly Property Fields As Fields
            Get
                If _fields Is Nothing Then
                    _fields = New Fields(Nothing) With {.Owner = Nothing}
                    If Created Then
                        For Each col In JetEngine.Columns(_db.C, "", _name)
                            _fields.List.Add(New Field With {.Name = col(0), .Type = CShort(JetEngine.TypeOfDecl(col(1))), .Size = JetEngine.SizeOfDecl(col(1)),
                                             .Attributes = If(col(2) <> "0" AndAlso col(1).ToUpperInvariant() = "INTEGER", FieldAttributeEnum.dbAutoIncrField, FieldAttributeEnum.dbFixedField),
                                             .OrdinalPosition = CShort(_fields.List.Count)})
                        Next
                    End If
                    _fields.Owner = Me
                End If
                Return _fields
            End Get
        End Property

        Public ReadOnly Property Indexes As Indexes
            Get
                Return New Indexes(Me, If(Created, JetEngine.Indexes(_db.C, _name), PendingIndexes))
            End Get
        End Property

        Public ReadOnly Property RecordCount As Integer
            Get
                If Not Created Then Return 0
                Using cmd = JetEngine.MakeCommand(_db.C, "SELECT COUNT(*) FROM " & _db.C.Q(_name), Nothing)
                    Return CInt(cmd.ExecuteScalar())
                End Using
            End Get
        End Property

        Public Function CreateField(Optional Name As Object = Nothing, Optional Type As Object = Nothing, Optional Size As Object = Nothing) As Field
            Return New Field With {.Name = CStr(If(Name, "")), .Type = CShort(If(Type Is Nothing OrElse TypeOf Type Is Global.System.Reflection.Missing, 0, Type)),
                                   .Size = CInt(If(Size Is Nothing OrElse TypeOf Size Is Global.System.Reflection.Missing, 0, Size))}
        End Function

        Public Function CreateIndex(Optional Name As Object = Nothing) As Index
            Return New Index With {.Name = CStr(If(Name, "")), .Table = Me}
        End Function

        ''' <summary>
        ''' Connect, SourceTableName and Attributes are only stored in this stub. In DAO, setting
        ''' Connect and SourceTableName before appending a TableDef makes it a linked table, but
        ''' Append here always issues CREATE TABLE from the table's own fields.
        ''' </summary>
        Public Property Connect As String = ""
        Public Property SourceTableName As String = ""
        Public Property Attributes As Integer

        ''' <summary>
        ''' Does nothing in this stub, where DAO refreshes a linked table's connection from Connect.
        ''' </summary>
        Public Sub RefreshLink()
        End Sub

        Friend Sub AddField(f As Field)
            If Not Created Then Return
            Dim decl = If((f.Attributes And FieldAttributeEnum.dbAutoIncrField) <> 0, "LONG", JetEngine.DeclOfType(f.Type, f.Size))
            JetEngine.Run(_db.C, "ALTER TABLE " & _db.C.Q(_name) & " ADD COLUMN " & JetEngine.Quote(f.Name) & " " & decl)
            _db.C.Touch()
        End Sub

        Friend Sub DropField(name As String)
            If Not Created Then Return
            JetEngine.Run(_db.C, "ALTER TABLE " & _db.C.Q(_name) & " DROP COLUMN " & JetEngine.Quote(name))
            _db.C.Touch()
        End Sub

        Friend Sub CreateIndexNow(idx As Index)
            Dim cols = idx.Cols.Where(Function(x) x.Trim() <> "").Select(Function(x) JetEngine.Quote(x.Trim().TrimStart("+"c, "-"c)) & If(x.Trim().StartsWith("-"), " DESC", ""))
            ' Here Primary only makes the SQLite index unique, and IgnoreNulls, Required,
            ' Clustered and Foreign are never applied. In DAO a primary index also becomes the
            ' table's primary key and rejects nulls.
            JetEngine.Run(_db.C, "CREATE " & If(idx.Unique OrElse idx.Primary, "UNIQUE ", "") & "INDEX " & _db.C.Q(_name & "." & idx.Name) & " ON " & JetEngine.Quote(_name) & " (" & String.Join(", ", cols) & ")")
            idx.Created = True
        End Sub

        Friend Sub DropIndex(name As String)
            JetEngine.Run(_db.C, "DROP INDEX " & _db.C.Q(_name & "." & name))
        End Sub
    End Class

    Public Class Indexes
        Implements IEnumerable
        Private ReadOnly _td As TableDef
        Private ReadOnly _list As List(Of Index)

        Friend Sub New(td As TableDef, list As List(Of Index))
            _td = td : _list = list
            For Each i In list
                i.Table = td
            Next
        End Sub

        Default Public ReadOnly Property Item(Index As Object) As Index
            Get
                If TypeOf Index Is String Then
                    Dim x = _list.FirstOrDefault(Function(i) String.Equals(i.Name, CStr(Index), StringComparison.OrdinalIgnoreCase))
                    If x Is Nothing Then Throw New JetException(3265, "Item not found in this collection.")
                    Return x
                End If
                Return _list(CInt(Index))
            End Get
        End Property

        Public ReadOnly Property Count As Short
            Get
                Return CShort(_list.Count)
            End Get
        End Property

        ''' <summary>Creates the index at once on a table in the database (SQLite index "Table.Index").</summary>
        Public Sub Append(obj As Object)
            Dim idx = DirectCast(obj, Index)
            If _td.Created Then _td.CreateIndexNow(idx) Else _td.PendingIndexes.Add(idx)
            _list.Add(idx)
        End Sub

        Public Sub Delete(Name As String)
            If _td.Created Then _td.DropIndex(Name)
            _list.RemoveAll(Function(i) String.Equals(i.Name, Name, StringComparison.OrdinalIgnoreCase))
        End Sub

        Public Sub Refresh()
        End Sub

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return _list.GetEnumerator()
        End Function
    End Class

    ''' <summary>A DAO index. Fields reads as "+Col1;-Col2" (the form DAO accepts when it is set) and also holds
    ''' the fields appended with CreateField.</summary>
    Public Class Index
        Friend Table As TableDef
        Friend Created As Boolean
        Private _cols As New List(Of String)

        Public Property Name As String
        Public Property Primary As Boolean
        Public Property Unique As Boolean
        Public Property IgnoreNulls As Boolean
        Public Property Required As Boolean
        Public Property Clustered As Boolean
        Public Property Foreign As Boolean

        Public Property Fields As Object
            Get
                Return New IndexFields(Me)
            End Get
            Set(value As Object)
                _cols = New List(Of String)
                For Each x In CStr(If(TypeOf value Is IndexFields, value.ToString(), value)).Split(";"c)
                    If x.Trim() <> "" Then _cols.Add(If(x.Trim().StartsWith("-") OrElse x.Trim().StartsWith("+"), x.Trim(), "+" & x.Trim()))
                Next
            End Set
        End Property

        Friend ReadOnly Property Cols As List(Of String)
            Get
                Return _cols
            End Get
        End Property

        Public Function CreateField(Optional Name As Object = Nothing, Optional Type As Object = Nothing, Optional Size As Object = Nothing) As Field
            Return New Field With {.Name = CStr(If(Name, ""))}
        End Function
    End Class

    ''' <summary>The fields of an Index (Append adds a column; the text form is "+Col1;+Col2").</summary>
    Public Class IndexFields
        Implements IEnumerable
        Private ReadOnly _idx As Index
        Friend Sub New(idx As Index)
            _idx = idx
        End Sub
        Public ReadOnly Property Count As Short
            Get
                Return CShort(_idx.Cols.Count)
            End Get
        End Property
        Default Public ReadOnly Property Item(Index As Object) As Field
            Get
                Dim f = List()
                ' A missing name throws LINQ's InvalidOperationException here. DAO raises its
                ' error 3265, "Item not found in this collection", as the other collections of
                ' this stub do.
                If TypeOf Index Is String Then Return f.First(Function(x) String.Equals(x.Name, CStr(Index), StringComparison.OrdinalIgnoreCase))
                Return f(CInt(Index))
            End Get
        End Property
        Public Sub Append(obj As Object)
            _idx.Cols.Add("+" & DirectCast(obj, Field).Name)
        End Sub
        Private Function List() As List(Of Field)
            Return _idx.Cols.Select(Function(c) New Field With {.Name = c.Substring(1)}).ToList()
        End Function
        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return List().GetEnumerator()
        End Function
        Public Overrides Function ToString() As String
            Return String.Join(";", _idx.Cols)
        End Function
    End Class

End Namespace
