' Stand-in for DAO's Recordset, Field and Fields on the SQLite engine: table-type recordsets with Index/Seek/NoMatch,
' dynasets (updatable when they read one table), AddNew/Edit/Update/Delete, Find, GetRows; values typed as DAO gives them.
Imports System.Globalization

Namespace Microsoft.Office.Interop.Access.Dao

    Friend Class RsRow
        Public RowId As Long = -1
        Public Values() As Object
    End Class

    Public Class Recordset
        Private ReadOnly _db As Database
        Private ReadOnly _sql As String
        Private ReadOnly _args() As Object
        Private ReadOnly _table As String          ' table written to (Nothing: read-only)
        Private ReadOnly _isTable As Boolean
        Friend Names As New List(Of String)
        Friend Decls As New List(Of String)
        Private _rows As List(Of RsRow)
        Private _pos As Integer
        Private _deleted As Boolean   ' the current row was deleted: the next MoveNext may reach EOF without error, as in DAO
        Private _loadedAt As Integer = -1
        Private _index As String = ""
        Private _keyCols As New List(Of Integer)
        Private _keyDesc As New List(Of Boolean)
        Private _edit As Integer
        Private _buffer() As Object
        Private _changed() As Boolean
        Private _fields As Fields
        Private _closed As Boolean
        Private _noMatch As Boolean
        Private _last As RsRow

        Friend Sub New(db As Database, sql As String, args() As Object, table As String, isTable As Boolean)
            _db = db : _sql = sql : _args = args : _table = table : _isTable = isTable
            If isTable Then
                For Each col In JetEngine.Columns(db.C, "", table)
                    Names.Add(col(0)) : Decls.Add(col(1))
                Next
            End If
            Load()
            _fields = New Fields(Me)
        End Sub

        ''' <summary>A dynaset on Jet SQL: TRANSFORM is pivoted, one-table SELECTs carry the rowid so they can be updated.</summary>
        Friend Shared Function FromSql(db As Database, sql As String, args() As Object, paramNames As List(Of String)) As Recordset
            Dim c = db.C
            Try
                Dim pn = If(paramNames, New List(Of String))
                Dim q As String
                Dim a = args
                If sql.TrimStart().StartsWith("TRANSFORM", StringComparison.OrdinalIgnoreCase) Then
                    Dim outArgs As List(Of Object) = Nothing
                    q = JetSql.Transform(c, sql, args, outArgs)
                    a = outArgs.ToArray()
                Else
                    q = JetSql.Translate(c, sql, pn)
                End If
                Dim tbl As String = Nothing
                Dim upd = JetSql.Updatable(q, tbl)
                If upd IsNot Nothing Then
                    Try
                        Return New Recordset(db, upd, a, tbl, False)
                    Catch ex As Exception
                    End Try
                End If
                Return New Recordset(db, q, a, Nothing, False)
            Catch ex As JetException
                Throw
            Catch ex As Exception
                Throw New JetException(3000, ex.Message & " [" & sql & "]", ex)
            End Try
        End Function

        ''' <summary>The written table as SQL names it: schema."Table", the schema of its file.</summary>
        Private Function TableRef() As String
            Return TableSchema() & "." & JetEngine.Quote(TablePart())
        End Function

        Private Function TableSchema() As String
            Dim p = _table.IndexOf("."c)
            Return If(p > 0 AndAlso Not _isTable, _table.Substring(0, p), _db.C.Schema)
        End Function

        Private Function TablePart() As String
            Dim p = _table.IndexOf("."c)
            Return If(p > 0 AndAlso Not _isTable, _table.Substring(p + 1), _table)
        End Function

        Private Sub Load()
            Dim names As List(Of String) = Nothing, types As List(Of String) = Nothing
            Dim rows As List(Of Object())
            If _isTable Then
                rows = JetEngine.Query(_db.C, "SELECT rowid, * FROM " & TableRef(), Nothing, names, types)
                For Each r In rows
                    For i = 1 To r.Length - 1
                        r(i) = JetEngine.FromStorage(JetEngine.ToStorage(r(i)), Decls(i - 1))
                    Next
                Next
            Else
                rows = JetEngine.Query(_db.C, _sql, _args, names, types)
                Dim skip = If(_table IsNot Nothing, 1, 0)
                Me.Names = names.Skip(skip).ToList()
                Me.Decls = types.Skip(skip).ToList()
                If skip = 0 Then rows = rows.Select(Function(r) (New Object() {-1L}).Concat(r).ToArray()).ToList()
                ' A computed column has no declared type: Jet types it by its values (text, number, date, Yes/No).
                For i = 0 To Decls.Count - 1
                    If Decls(i) <> "" Then Continue For
                    Dim v = rows.Select(Function(r) r(i + 1)).FirstOrDefault(Function(x) Not TypeOf x Is DBNull)
                    Decls(i) = If(TypeOf v Is String, "TEXT", If(TypeOf v Is Integer, "LONG", If(TypeOf v Is Double, "DOUBLE", If(TypeOf v Is Date, "DATETIME", If(TypeOf v Is Boolean, "YESNO", "")))))
                Next
            End If
            _rows = rows.Select(Function(r) New RsRow With {.RowId = If(TypeOf r(0) Is DBNull, -1L, Convert.ToInt64(r(0))), .Values = r.Skip(1).ToArray()}).ToList()
            _loadedAt = _db.C.ChangeCount
            Sort()
            _pos = 0
        End Sub

        Private Sub Refresh()
            If _isTable AndAlso _loadedAt <> _db.C.ChangeCount Then Load()
        End Sub

        Private Function CompareKeys(a() As Object, b() As Object, n As Integer) As Integer
            For k = 0 To n - 1
                Dim r = CompareValues(a(k), b(k))
                If r <> 0 Then Return If(_keyDesc(k), -r, r)
            Next
            Return 0
        End Function

        ''' <summary>Jet's order: Null first, text without regard to case, numbers and dates by value.</summary>
        Friend Shared Function CompareValues(x As Object, y As Object) As Integer
            If TypeOf x Is Field Then x = DirectCast(x, Field).Value
            If TypeOf y Is Field Then y = DirectCast(y, Field).Value
            Dim xn = x Is Nothing OrElse TypeOf x Is DBNull, yn = y Is Nothing OrElse TypeOf y Is DBNull
            If xn OrElse yn Then Return If(xn AndAlso yn, 0, If(xn, -1, 1))
            If TypeOf x Is String OrElse TypeOf y Is String Then
                If TypeOf x Is String AndAlso TypeOf y Is String Then Return String.Compare(CStr(x), CStr(y), StringComparison.OrdinalIgnoreCase)
                If IsNumeric(x) AndAlso IsNumeric(y) Then Return CDbl(x).CompareTo(CDbl(y))
                If TypeOf x Is Date OrElse TypeOf y Is Date Then Return JetEngine.DateOf(x).CompareTo(JetEngine.DateOf(y))
                Return String.Compare(CStr(x), CStr(y), StringComparison.OrdinalIgnoreCase)
            End If
            If TypeOf x Is Date OrElse TypeOf y Is Date Then Return JetEngine.DateOf(x).CompareTo(JetEngine.DateOf(y))
            If TypeOf x Is Boolean Then x = If(CBool(x), -1, 0)
            If TypeOf y Is Boolean Then y = If(CBool(y), -1, 0)
            Return Convert.ToDouble(x, CultureInfo.InvariantCulture).CompareTo(Convert.ToDouble(y, CultureInfo.InvariantCulture))
        End Function

        Private Function KeyOf(r As RsRow) As Object()
            Return _keyCols.Select(Function(k) r.Values(k)).ToArray()
        End Function

        Private Sub Sort()
            If _keyCols.Count = 0 Then Return
            Dim n = _keyCols.Count
            _rows = _rows.OrderBy(Function(r) r, Comparer(Of RsRow).Create(Function(a, b)
                                                                              Dim r1 = CompareKeys(KeyOf(a), KeyOf(b), n)
                                                                              Return If(r1 <> 0, r1, a.RowId.CompareTo(b.RowId))
                                                                          End Function)).ToList()
        End Sub

        ' ---- DAO members ----

        Default Public Property Item(Index As Object) As Object
            Get
                Return Fields(Index)
            End Get
            Set(value As Object)
                Fields(Index).Value = value
            End Set
        End Property

        Public ReadOnly Property Fields As Fields
            Get
                Return _fields
            End Get
        End Property

        Public ReadOnly Property Name As String
            Get
                Return If(_table, _sql)
            End Get
        End Property

        ''' <summary>The current index of a table-type recordset: the SQLite index "Table.Index".</summary>
        Public Property Index As String
            Get
                Return _index
            End Get
            Set(value As String)
                If Not _isTable Then Throw New JetException(3251, "Operation is not supported for this type of object.")
                Dim idx = JetEngine.Indexes(_db.C, _table).FirstOrDefault(Function(x) String.Equals(x.Name, value, StringComparison.OrdinalIgnoreCase))
                If idx Is Nothing Then Throw New JetException(3800, "'" & value & "' is not an index in this table.")
                _index = idx.Name
                _keyCols.Clear() : _keyDesc.Clear()
                For Each col In idx.Cols
                    _keyDesc.Add(col.StartsWith("-"))
                    _keyCols.Add(Names.FindIndex(Function(nm) String.Equals(nm, col.Substring(1), StringComparison.OrdinalIgnoreCase)))
                Next
                Refresh()
                Sort()
                _pos = 0
            End Set
        End Property

        ''' <summary>Seek on the current index with "=", "&gt;=", "&gt;", "&lt;=", "&lt;" and 1 … n keys (a prefix of the index).</summary>
        Public Sub Seek(Comparison As String, Key1 As Object, Optional Key2 As Object = Nothing, Optional Key3 As Object = Nothing, Optional Key4 As Object = Nothing, Optional Key5 As Object = Nothing, Optional Key6 As Object = Nothing, Optional Key7 As Object = Nothing, Optional Key8 As Object = Nothing, Optional Key9 As Object = Nothing, Optional Key10 As Object = Nothing, Optional Key11 As Object = Nothing, Optional Key12 As Object = Nothing, Optional Key13 As Object = Nothing)
            ' A dynaset has no index columns, so Seek on it gives error 3019 here; DAO raises
            ' 3251, because Seek only works on table-type recordsets.
            If _keyCols.Count = 0 Then Throw New JetException(3019, "Operation invalid without a current index.")
            CheckEdit()
            Refresh()
            Dim keys As New List(Of Object)
            For Each k In {Key1, Key2, Key3, Key4, Key5, Key6, Key7, Key8, Key9, Key10, Key11, Key12, Key13}
                If k Is Nothing OrElse TypeOf k Is Global.System.Reflection.Missing OrElse keys.Count >= _keyCols.Count Then Exit For
                If TypeOf k Is Field Then k = DirectCast(k, Field).Value
                keys.Add(k)
            Next
            Dim n = keys.Count
            Dim key = keys.ToArray()
            Dim cmpOp = Trim(Comparison)
            _noMatch = True
            If cmpOp = "<" OrElse cmpOp = "<=" Then
                For i = _rows.Count - 1 To 0 Step -1
                    Dim r = CompareKeys(KeyOf(_rows(i)), key, n)
                    If r < 0 OrElse (r = 0 AndAlso cmpOp = "<=") Then _pos = i : _noMatch = False : Return
                Next
            Else
                ' first row not below the key (binary search), then step as the comparison asks
                Dim lo = 0, hi = _rows.Count
                While lo < hi
                    Dim m = (lo + hi) \ 2
                    If CompareKeys(KeyOf(_rows(m)), key, n) < 0 Then lo = m + 1 Else hi = m
                End While
                If cmpOp = ">" Then
                    While lo < _rows.Count AndAlso CompareKeys(KeyOf(_rows(lo)), key, n) = 0 : lo += 1 : End While
                End If
                If lo < _rows.Count AndAlso (cmpOp <> "=" OrElse CompareKeys(KeyOf(_rows(lo)), key, n) = 0) Then _pos = lo : _noMatch = False : Return
            End If
            _pos = _rows.Count
        End Sub

        Public ReadOnly Property NoMatch As Boolean
            Get
                Return _noMatch
            End Get
        End Property

        Public ReadOnly Property EOF As Boolean
            Get
                Return _rows.Count = 0 OrElse _pos >= _rows.Count
            End Get
        End Property

        Public ReadOnly Property BOF As Boolean
            Get
                Return _rows.Count = 0 OrElse _pos < 0
            End Get
        End Property

        ''' <summary>
        ''' This is the full row count from the moment the recordset opens. A table-type recordset
        ''' in DAO gives the same total, but a DAO dynaset counts only the records accessed so far,
        ''' until MoveLast is called.
        ''' </summary>
        Public ReadOnly Property RecordCount As Integer
            Get
                Return _rows.Count
            End Get
        End Property

        Public Property AbsolutePosition As Integer
            Get
                Return If(EOF OrElse BOF, -1, _pos)
            End Get
            Set(value As Integer)
                ' Any value is stored without a check, so a position outside 0 to RecordCount - 1
                ' simply leaves the recordset at BOF or EOF. DAO raises an error for a position
                ' outside the recordset.
                _pos = value
            End Set
        End Property

        Public ReadOnly Property EditMode As Integer
            Get
                Return _edit
            End Get
        End Property

        Public ReadOnly Property Updatable As Boolean
            Get
                Return _table IsNot Nothing
            End Get
        End Property

        Private Sub CheckEdit()
            If _closed Then Throw New JetException(3420, "Object invalid or no longer set.")
            _edit = EditModeEnum.dbEditNone
        End Sub

        Private Sub NeedRows()
            If _rows.Count = 0 Then Throw New JetException(3021, "No current record.")
        End Sub

        Public Sub MoveFirst()
            CheckEdit() : Refresh() : NeedRows()
            _pos = 0
        End Sub
        ''' <summary>
        ''' Options is ignored. In DAO it can ask for the move to run asynchronously (dbRunAsync).
        ''' </summary>
        Public Sub MoveLast(Optional Options As Integer = 0)
            CheckEdit() : Refresh() : NeedRows()
            _pos = _rows.Count - 1
        End Sub
        Public Sub MoveNext()
            CheckEdit()
            If EOF AndAlso Not _deleted Then Throw New JetException(3021, "No current record.")
            _deleted = False
            _pos += 1
        End Sub
        Public Sub MovePrevious()
            CheckEdit()
            If BOF Then Throw New JetException(3021, "No current record.")
            _pos -= 1
        End Sub
        ''' <summary>
        ''' The target is clamped to the BOF/EOF positions (-1 and RecordCount), so Move never
        ''' raises an error here. This holds even on an empty recordset or when already at BOF or
        ''' EOF. DAO raises 3021 when asked to move further past BOF or EOF.
        ''' </summary>
        Public Sub Move(Rows As Integer, Optional StartBookmark As Object = Nothing)
            CheckEdit()
            If TypeOf StartBookmark Is RsRow Then _pos = _rows.IndexOf(DirectCast(StartBookmark, RsRow))
            _pos = Math.Max(-1, Math.Min(_rows.Count, _pos + Rows))
        End Sub

        Public Property Bookmark As Object
            Get
                If EOF OrElse BOF Then Throw New JetException(3021, "No current record.")
                Return _rows(_pos)
            End Get
            Set(value As Object)
                Dim i = _rows.IndexOf(TryCast(value, RsRow))
                If i < 0 Then Throw New JetException(3159, "Not a valid bookmark.")
                _pos = i
            End Set
        End Property

        Public ReadOnly Property LastModified As Object
            Get
                If _last Is Nothing Then Throw New JetException(3021, "No current record.")
                Return _last
            End Get
        End Property

        ''' <summary>FindFirst/Next/Last/Previous with a Jet criteria, evaluated by SQLite on the rows of the recordset's table.</summary>
        Public Sub FindFirst(Criteria As String)
            ' All four Find methods also run on table-type recordsets here. DAO raises an error
            ' for Find on a table-type recordset, because there Find serves only dynasets and
            ' snapshots.
            Find(Criteria, 0, 1)
        End Sub
        Public Sub FindNext(Criteria As String)
            Find(Criteria, _pos + 1, 1)
        End Sub
        Public Sub FindLast(Criteria As String)
            Find(Criteria, _rows.Count - 1, -1)
        End Sub
        Public Sub FindPrevious(Criteria As String)
            Find(Criteria, _pos - 1, -1)
        End Sub

        Private Sub Find(criteria As String, start As Integer, dir As Integer)
            CheckEdit()
            Dim hits As New HashSet(Of Long)
            Dim names As List(Of String) = Nothing, types As List(Of String) = Nothing
            Dim byValue As List(Of Object()) = Nothing
            If _table IsNot Nothing Then
                For Each r In JetEngine.Query(_db.C, JetSql.Translate(_db.C, "SELECT rowid FROM " & TableSchema() & ".[" & TablePart() & "] WHERE " & criteria), Nothing, names, types)
                    hits.Add(Convert.ToInt64(r(0)))
                Next
            Else
                byValue = JetEngine.Query(_db.C, "SELECT * FROM (" & _sql & ") WHERE " & JetSql.Translate(_db.C, "SELECT 1 FROM x WHERE " & criteria).Substring(21), _args, names, types)
            End If
            Dim i = start
            While i >= 0 AndAlso i < _rows.Count
                If If(byValue Is Nothing, hits.Contains(_rows(i).RowId), byValue.Any(Function(v) Enumerable.Range(0, v.Length).All(Function(k) CompareValues(v(k), _rows(i).Values(k)) = 0))) Then
                    _pos = i : _noMatch = False : Return
                End If
                i += dir
            End While
            _noMatch = True
        End Sub

        ''' <summary>Up to NumRows rows from the current one, as an array (field, row); the current row moves past them.</summary>
        Public Function GetRows(Optional NumRows As Object = Nothing) As Object
            Dim n = If(NumRows Is Nothing OrElse TypeOf NumRows Is Global.System.Reflection.Missing, 1, CInt(NumRows))
            n = Math.Max(0, Math.Min(n, _rows.Count - Math.Max(_pos, 0)))
            Dim a(Names.Count - 1, n - 1) As Object
            For r = 0 To n - 1
                For f = 0 To Names.Count - 1
                    a(f, r) = _rows(_pos + r).Values(f)
                Next
            Next
            _pos += n
            Return a
        End Function

        Public Sub AddNew()
            If _table Is Nothing Then Throw New JetException(3027, "Cannot update.  Database or object is read-only.")
            _edit = EditModeEnum.dbEditAdd
            ReDim _buffer(Names.Count - 1)
            For i = 0 To _buffer.Length - 1 : _buffer(i) = DBNull.Value : Next
            ReDim _changed(Names.Count - 1)
            ' Jet gives an AutoNumber its value at AddNew, so the new row's counter can be read before Update.
            Dim schema = TableSchema()
            Dim tbl = TablePart()
            For Each col In JetEngine.Columns(_db.C, schema, tbl)
                Dim ci = Names.FindIndex(Function(nm) String.Equals(nm, col(0), StringComparison.OrdinalIgnoreCase))
                ' A new row starts with each field's default value, as in Jet (Yes/No fields default to No).
                If ci >= 0 AndAlso col(3) IsNot Nothing Then
                    Dim dv = col(3).Trim()
                    If dv.StartsWith("'") Then
                        _buffer(ci) = dv.Trim("'"c).Replace("''", "'")
                    ElseIf IsNumeric(dv) Then
                        _buffer(ci) = CDbl(Val(dv))
                    End If
                End If
                If col(2) <> "1" OrElse Not col(1).Equals("INTEGER", StringComparison.OrdinalIgnoreCase) OrElse ci < 0 Then Continue For
                Dim nms As List(Of String) = Nothing, types As List(Of String) = Nothing
                Dim seqTable = schema & ".sqlite_sequence"
                Dim hasSeq = JetEngine.Query(_db.C, "SELECT 1 FROM " & schema & ".sqlite_master WHERE name = 'sqlite_sequence'", Nothing, nms, types).Count > 0
                Dim nxt = JetEngine.Query(_db.C, "SELECT max(" & If(hasSeq, "ifnull((SELECT seq FROM " & seqTable & " WHERE name = @p0), 0)", "0") & ", ifnull((SELECT max(rowid) FROM " & TableRef() & "), 0)) + 1", {tbl}, nms, types)
                _buffer(ci) = CInt(nxt(0)(0))
            Next
        End Sub

        Public Sub Edit()
            If _table Is Nothing Then Throw New JetException(3027, "Cannot update.  Database or object is read-only.")
            If EOF OrElse BOF Then Throw New JetException(3021, "No current record.")
            _edit = EditModeEnum.dbEditInProgress
            _buffer = CType(_rows(_pos).Values.Clone(), Object())
            ReDim _changed(Names.Count - 1)
        End Sub

        Public Sub CancelUpdate(Optional UpdateType As Integer = UpdateTypeEnum.dbUpdateRegular)
            _edit = EditModeEnum.dbEditNone
        End Sub

        ''' <summary>
        ''' UpdateType and Force are ignored. In DAO they choose batch updating and overwriting
        ''' changes made by other users.
        ''' </summary>
        Public Sub Update(Optional UpdateType As Integer = UpdateTypeEnum.dbUpdateRegular, Optional Force As Boolean = False)
            If _edit = EditModeEnum.dbEditNone Then Throw New JetException(3020, "Update or CancelUpdate without AddNew or Edit.")
            Dim cols As New List(Of String), vals As New List(Of Object)
            For i = 0 To Names.Count - 1
                If _changed(i) Then
                    cols.Add(JetEngine.Quote(Names(i)))
                    vals.Add(JetEngine.ForColumn(_buffer(i), JetEngine.TypeOfDecl(Decls(i)), JetEngine.SizeOfDecl(Decls(i)), Names(i)))
                End If
            Next
            Dim c = _db.C
            Try
                If _edit = EditModeEnum.dbEditAdd Then
                    Dim sql = If(cols.Count = 0, "INSERT INTO " & TableRef() & " DEFAULT VALUES",
                                 "INSERT INTO " & TableRef() & " (" & String.Join(", ", cols) & ") VALUES (" & String.Join(", ", vals.Select(Function(v, k) "@p" & k)) & ")")
                    JetEngine.Run(c, sql, vals.ToArray())
                    Dim rid As Long
                    Using cmd = JetEngine.MakeCommand(c, "SELECT last_insert_rowid()", Nothing)
                        rid = Convert.ToInt64(cmd.ExecuteScalar())
                    End Using
                    Dim row As New RsRow With {.RowId = rid, .Values = ReadBack(rid)}
                    If _isTable AndAlso _keyCols.Count > 0 Then
                        Dim i = 0
                        While i < _rows.Count AndAlso CompareKeys(KeyOf(_rows(i)), KeyOf(row), _keyCols.Count) <= 0 : i += 1 : End While
                        _rows.Insert(i, row)
                        If i <= _pos Then _pos += 1
                    Else
                        _rows.Add(row)
                    End If
                    _last = row
                ElseIf cols.Count > 0 Then
                    Dim row = _rows(_pos)
                    vals.Add(row.RowId)
                    JetEngine.Run(c, "UPDATE " & TableRef() & " SET " & String.Join(", ", cols.Select(Function(x, k) x & " = @p" & k)) & " WHERE rowid = @p" & cols.Count, vals.ToArray())
                    row.Values = ReadBack(row.RowId)
                    If _isTable AndAlso _keyCols.Count > 0 Then
                        _rows.RemoveAt(_pos)
                        Dim i = 0
                        While i < _rows.Count AndAlso CompareKeys(KeyOf(_rows(i)), KeyOf(row), _keyCols.Count) <= 0 : i += 1 : End While
                        _rows.Insert(i, row)
                        _pos = i
                    End If
                    _last = row
                End If
            Catch ex As Mono.Data.Sqlite.SqliteException
                If ex.Message.Contains("UNIQUE") Then Throw New JetException(3022, "The changes you requested to the table were not successful because they would create duplicate values in the index, primary key, or relationship.", ex)
                Throw New JetException(3000, ex.Message, ex)
            End Try
            _edit = EditModeEnum.dbEditNone
            c.Touch(TableRef())
            If _isTable Then _loadedAt = c.ChangeCount
        End Sub

        ''' <summary>The row as stored now (defaults and counters filled in), in this recordset's field order.</summary>
        Private Function ReadBack(rid As Long) As Object()
            Dim names As List(Of String) = Nothing, types As List(Of String) = Nothing
            Dim r = JetEngine.Query(_db.C, "SELECT * FROM " & TableRef() & " WHERE rowid = @p0", {rid}, names, types)
            Dim vals(Me.Names.Count - 1) As Object
            For i = 0 To Me.Names.Count - 1
                Dim k = names.FindIndex(Function(nm) String.Equals(nm, Me.Names(i), StringComparison.OrdinalIgnoreCase))
                vals(i) = If(k >= 0 AndAlso r.Count > 0, JetEngine.FromStorage(JetEngine.ToStorage(r(0)(k)), Decls(i)), _buffer(i))
            Next
            Return vals
        End Function

        Public Sub Delete()
            If _table Is Nothing Then Throw New JetException(3027, "Cannot update.  Database or object is read-only.")
            If EOF OrElse BOF Then Throw New JetException(3021, "No current record.")
            JetEngine.Run(_db.C, "DELETE FROM " & TableRef() & " WHERE rowid = @p0", _rows(_pos).RowId)
            ' DAO: the deleted row stays current (and invalid) until the next move; here the next row moves into its place.
            _rows.RemoveAt(_pos)
            ' Until the next move, the row before the deleted one (or BOF) is current, so its
            ' field values can be read. DAO raises error 3167 when a field of the deleted record
            ' is read.
            _pos -= 1
            _deleted = True
            _db.C.Touch(TableRef())
            If _isTable Then _loadedAt = _db.C.ChangeCount
        End Sub

        Public Sub Requery(Optional NewQueryDef As Object = Nothing)
            ' NewQueryDef is ignored, so the original SQL or table is always reloaded. DAO would
            ' requery with that QueryDef's SQL instead.
            Load()
        End Sub

        Public Sub Close()
            ' The flag is checked only by the Move, Find and Seek methods and by field reads
            ' outside an edit. AddNew, Edit, Update, Delete and the position properties keep
            ' working after Close, whereas DAO raises 3420 on those calls.
            _closed = True
        End Sub

        ' ---- field access for Field ----

        Friend Function GetValue(i As Integer) As Object
            If _edit <> EditModeEnum.dbEditNone Then Return _buffer(i)
            If _closed Then Throw New JetException(3420, "Object invalid or no longer set.")
            If EOF OrElse BOF Then Throw New JetException(3021, "No current record.")
            Return _rows(_pos).Values(i)
        End Function

        Friend Sub SetValue(i As Integer, v As Object)
            If _edit = EditModeEnum.dbEditNone Then Throw New JetException(3020, "Update or CancelUpdate without AddNew or Edit.")
            If TypeOf v Is Field Then v = DirectCast(v, Field).Value
            ' convert now, as DAO does, so a wrong value fails at the assignment
            _buffer(i) = JetEngine.FromStorage(JetEngine.ForColumn(v, JetEngine.TypeOfDecl(Decls(i)), JetEngine.SizeOfDecl(Decls(i)), Names(i)), Decls(i))
            If Decls(i) = "" Then _buffer(i) = If(v, DBNull.Value)
            _changed(i) = True
        End Sub
    End Class

    ''' <summary>A field of a recordset (Value reads/writes the current row), of a TableDef or of an Index.</summary>
    Public Class Field
        Implements IConvertible
        Friend Rs As Recordset
        Friend Ordinal As Integer
        Friend Owner As TableDef
        Private _name As String
        Private _type As Short
        Private _size As Integer
        Private _value As Object = DBNull.Value

        Public Property Name As String
            Get
                Return If(Rs IsNot Nothing, Rs.Names(Ordinal), _name)
            End Get
            Set(value As String)
                _name = value
            End Set
        End Property

        Public Property Type As Short
            Get
                Return If(Rs IsNot Nothing, CShort(JetEngine.TypeOfDecl(Rs.Decls(Ordinal))), _type)
            End Get
            Set(value As Short)
                _type = value
            End Set
        End Property

        Public Property Size As Integer
            Get
                Return If(Rs IsNot Nothing, JetEngine.SizeOfDecl(Rs.Decls(Ordinal)), If(_size = 0, JetEngine.SizeOfDecl(JetEngine.DeclOfType(_type, 0)), _size))
            End Get
            Set(value As Integer)
                _size = value
            End Set
        End Property

        Public Property Value As Object
            Get
                Return If(Rs IsNot Nothing, Rs.GetValue(Ordinal), _value)
            End Get
            Set(value As Object)
                If Rs IsNot Nothing Then Rs.SetValue(Ordinal, value) Else _value = value
            End Set
        End Property

        Public Property Attributes As Integer
        Public Property DefaultValue As Object = ""
        Public Property Required As Boolean
        Public Property AllowZeroLength As Boolean
        Public Property OrdinalPosition As Short

        Public Overrides Function ToString() As String
            Return Convert.ToString(Value, CultureInfo.CurrentCulture)
        End Function

        ' Late-bound arithmetic and comparisons on a field (rs!Qty + 1, rs!Part = "A") work on its value, as DAO's default member does.
        Public Shared Operator +(a As Field, b As Object) As Object
            Return CompilerServices.Operators.AddObject(a.Value, If(TypeOf b Is Field, DirectCast(b, Field).Value, b))
        End Operator
        Public Shared Operator +(a As Object, b As Field) As Object
            Return CompilerServices.Operators.AddObject(If(TypeOf a Is Field, DirectCast(a, Field).Value, a), b.Value)
        End Operator
        Public Shared Operator +(a As Field, b As Field) As Object
            Return CompilerServices.Operators.AddObject(a.Value, b.Value)
        End Operator
        Public Shared Operator -(a As Field, b As Object) As Object
            Return CompilerServices.Operators.SubtractObject(a.Value, If(TypeOf b Is Field, DirectCast(b, Field).Value, b))
        End Operator
        Public Shared Operator -(a As Object, b As Field) As Object
            Return CompilerServices.Operators.SubtractObject(If(TypeOf a Is Field, DirectCast(a, Field).Value, a), b.Value)
        End Operator
        Public Shared Operator -(a As Field, b As Field) As Object
            Return CompilerServices.Operators.SubtractObject(a.Value, b.Value)
        End Operator
        Public Shared Operator *(a As Field, b As Object) As Object
            Return CompilerServices.Operators.MultiplyObject(a.Value, If(TypeOf b Is Field, DirectCast(b, Field).Value, b))
        End Operator
        Public Shared Operator *(a As Object, b As Field) As Object
            Return CompilerServices.Operators.MultiplyObject(If(TypeOf a Is Field, DirectCast(a, Field).Value, a), b.Value)
        End Operator
        Public Shared Operator *(a As Field, b As Field) As Object
            Return CompilerServices.Operators.MultiplyObject(a.Value, b.Value)
        End Operator
        Public Shared Operator /(a As Field, b As Object) As Object
            Return CompilerServices.Operators.DivideObject(a.Value, If(TypeOf b Is Field, DirectCast(b, Field).Value, b))
        End Operator
        Public Shared Operator /(a As Object, b As Field) As Object
            Return CompilerServices.Operators.DivideObject(If(TypeOf a Is Field, DirectCast(a, Field).Value, a), b.Value)
        End Operator
        Public Shared Operator /(a As Field, b As Field) As Object
            Return CompilerServices.Operators.DivideObject(a.Value, b.Value)
        End Operator
        Public Shared Operator \(a As Field, b As Object) As Object
            Return CompilerServices.Operators.IntDivideObject(a.Value, If(TypeOf b Is Field, DirectCast(b, Field).Value, b))
        End Operator
        Public Shared Operator \(a As Object, b As Field) As Object
            Return CompilerServices.Operators.IntDivideObject(If(TypeOf a Is Field, DirectCast(a, Field).Value, a), b.Value)
        End Operator
        Public Shared Operator \(a As Field, b As Field) As Object
            Return CompilerServices.Operators.IntDivideObject(a.Value, b.Value)
        End Operator
        Public Shared Operator Mod(a As Field, b As Object) As Object
            Return CompilerServices.Operators.ModObject(a.Value, If(TypeOf b Is Field, DirectCast(b, Field).Value, b))
        End Operator
        Public Shared Operator Mod(a As Object, b As Field) As Object
            Return CompilerServices.Operators.ModObject(If(TypeOf a Is Field, DirectCast(a, Field).Value, a), b.Value)
        End Operator
        Public Shared Operator Mod(a As Field, b As Field) As Object
            Return CompilerServices.Operators.ModObject(a.Value, b.Value)
        End Operator
        Public Shared Operator ^(a As Field, b As Object) As Object
            Return CompilerServices.Operators.ExponentObject(a.Value, If(TypeOf b Is Field, DirectCast(b, Field).Value, b))
        End Operator
        Public Shared Operator ^(a As Object, b As Field) As Object
            Return CompilerServices.Operators.ExponentObject(If(TypeOf a Is Field, DirectCast(a, Field).Value, a), b.Value)
        End Operator
        Public Shared Operator ^(a As Field, b As Field) As Object
            Return CompilerServices.Operators.ExponentObject(a.Value, b.Value)
        End Operator
        Public Shared Operator &(a As Field, b As Object) As Object
            Return CompilerServices.Operators.ConcatenateObject(a.Value, If(TypeOf b Is Field, DirectCast(b, Field).Value, b))
        End Operator
        Public Shared Operator &(a As Object, b As Field) As Object
            Return CompilerServices.Operators.ConcatenateObject(If(TypeOf a Is Field, DirectCast(a, Field).Value, a), b.Value)
        End Operator
        Public Shared Operator &(a As Field, b As Field) As Object
            Return CompilerServices.Operators.ConcatenateObject(a.Value, b.Value)
        End Operator
        Public Shared Operator And(a As Field, b As Object) As Object
            Return CompilerServices.Operators.AndObject(a.Value, If(TypeOf b Is Field, DirectCast(b, Field).Value, b))
        End Operator
        Public Shared Operator And(a As Object, b As Field) As Object
            Return CompilerServices.Operators.AndObject(If(TypeOf a Is Field, DirectCast(a, Field).Value, a), b.Value)
        End Operator
        Public Shared Operator And(a As Field, b As Field) As Object
            Return CompilerServices.Operators.AndObject(a.Value, b.Value)
        End Operator
        Public Shared Operator Or(a As Field, b As Object) As Object
            Return CompilerServices.Operators.OrObject(a.Value, If(TypeOf b Is Field, DirectCast(b, Field).Value, b))
        End Operator
        Public Shared Operator Or(a As Object, b As Field) As Object
            Return CompilerServices.Operators.OrObject(If(TypeOf a Is Field, DirectCast(a, Field).Value, a), b.Value)
        End Operator
        Public Shared Operator Or(a As Field, b As Field) As Object
            Return CompilerServices.Operators.OrObject(a.Value, b.Value)
        End Operator
        Public Shared Operator =(a As Field, b As Object) As Object
            Return CompilerServices.Operators.CompareObjectEqual(a.Value, If(TypeOf b Is Field, DirectCast(b, Field).Value, b), False)
        End Operator
        Public Shared Operator =(a As Object, b As Field) As Object
            Return CompilerServices.Operators.CompareObjectEqual(If(TypeOf a Is Field, DirectCast(a, Field).Value, a), b.Value, False)
        End Operator
        Public Shared Operator =(a As Field, b As Field) As Object
            Return CompilerServices.Operators.CompareObjectEqual(a.Value, b.Value, False)
        End Operator
        Public Shared Operator <>(a As Field, b As Object) As Object
            Return CompilerServices.Operators.CompareObjectNotEqual(a.Value, If(TypeOf b Is Field, DirectCast(b, Field).Value, b), False)
        End Operator
        Public Shared Operator <>(a As Object, b As Field) As Object
            Return CompilerServices.Operators.CompareObjectNotEqual(If(TypeOf a Is Field, DirectCast(a, Field).Value, a), b.Value, False)
        End Operator
        Public Shared Operator <>(a As Field, b As Field) As Object
            Return CompilerServices.Operators.CompareObjectNotEqual(a.Value, b.Value, False)
        End Operator
        Public Shared Operator <(a As Field, b As Object) As Object
            Return CompilerServices.Operators.CompareObjectLess(a.Value, If(TypeOf b Is Field, DirectCast(b, Field).Value, b), False)
        End Operator
        Public Shared Operator <(a As Object, b As Field) As Object
            Return CompilerServices.Operators.CompareObjectLess(If(TypeOf a Is Field, DirectCast(a, Field).Value, a), b.Value, False)
        End Operator
        Public Shared Operator <(a As Field, b As Field) As Object
            Return CompilerServices.Operators.CompareObjectLess(a.Value, b.Value, False)
        End Operator
        Public Shared Operator >(a As Field, b As Object) As Object
            Return CompilerServices.Operators.CompareObjectGreater(a.Value, If(TypeOf b Is Field, DirectCast(b, Field).Value, b), False)
        End Operator
        Public Shared Operator >(a As Object, b As Field) As Object
            Return CompilerServices.Operators.CompareObjectGreater(If(TypeOf a Is Field, DirectCast(a, Field).Value, a), b.Value, False)
        End Operator
        Public Shared Operator >(a As Field, b As Field) As Object
            Return CompilerServices.Operators.CompareObjectGreater(a.Value, b.Value, False)
        End Operator
        Public Shared Operator <=(a As Field, b As Object) As Object
            Return CompilerServices.Operators.CompareObjectLessEqual(a.Value, If(TypeOf b Is Field, DirectCast(b, Field).Value, b), False)
        End Operator
        Public Shared Operator <=(a As Object, b As Field) As Object
            Return CompilerServices.Operators.CompareObjectLessEqual(If(TypeOf a Is Field, DirectCast(a, Field).Value, a), b.Value, False)
        End Operator
        Public Shared Operator <=(a As Field, b As Field) As Object
            Return CompilerServices.Operators.CompareObjectLessEqual(a.Value, b.Value, False)
        End Operator
        Public Shared Operator >=(a As Field, b As Object) As Object
            Return CompilerServices.Operators.CompareObjectGreaterEqual(a.Value, If(TypeOf b Is Field, DirectCast(b, Field).Value, b), False)
        End Operator
        Public Shared Operator >=(a As Object, b As Field) As Object
            Return CompilerServices.Operators.CompareObjectGreaterEqual(If(TypeOf a Is Field, DirectCast(a, Field).Value, a), b.Value, False)
        End Operator
        Public Shared Operator >=(a As Field, b As Field) As Object
            Return CompilerServices.Operators.CompareObjectGreaterEqual(a.Value, b.Value, False)
        End Operator
        Public Shared Operator -(a As Field) As Object
            Return CompilerServices.Operators.NegateObject(a.Value)
        End Operator
        Public Shared Operator Not(a As Field) As Object
            Return CompilerServices.Operators.NotObject(a.Value)
        End Operator

        ' Late-bound code uses a field as its value (rs!Part & "", CDbl(rs!Qty)): IConvertible hands on the value.
        Private ReadOnly Property V As IConvertible
            Get
                Return TryCast(Value, IConvertible)
            End Get
        End Property
        Public Function GetTypeCode() As TypeCode Implements IConvertible.GetTypeCode
            Dim x = Value
            If TypeOf x Is DBNull Then Return TypeCode.DBNull
            If V Is Nothing Then Return TypeCode.Object
            Return V.GetTypeCode()
        End Function
        Public Function ToBoolean(p As IFormatProvider) As Boolean Implements IConvertible.ToBoolean
            Return CBool(Value)
        End Function
        Public Function ToChar(p As IFormatProvider) As Char Implements IConvertible.ToChar
            Return CChar(Value)
        End Function
        Public Function ToSByte(p As IFormatProvider) As SByte Implements IConvertible.ToSByte
            Return CSByte(Value)
        End Function
        Public Function ToByte(p As IFormatProvider) As Byte Implements IConvertible.ToByte
            Return CByte(Value)
        End Function
        Public Function ToInt16(p As IFormatProvider) As Short Implements IConvertible.ToInt16
            Return CShort(Value)
        End Function
        Public Function ToUInt16(p As IFormatProvider) As UShort Implements IConvertible.ToUInt16
            Return CUShort(Value)
        End Function
        Public Function ToInt32(p As IFormatProvider) As Integer Implements IConvertible.ToInt32
            Return CInt(Value)
        End Function
        Public Function ToUInt32(p As IFormatProvider) As UInteger Implements IConvertible.ToUInt32
            Return CUInt(Value)
        End Function
        Public Function ToInt64(p As IFormatProvider) As Long Implements IConvertible.ToInt64
            Return CLng(Value)
        End Function
        Public Function ToUInt64(p As IFormatProvider) As ULong Implements IConvertible.ToUInt64
            Return CULng(Value)
        End Function
        Public Function ToSingle(p As IFormatProvider) As Single Implements IConvertible.ToSingle
            Return CSng(Value)
        End Function
        Public Function ToDouble(p As IFormatProvider) As Double Implements IConvertible.ToDouble
            Return CDbl(Value)
        End Function
        Public Function ToDecimal(p As IFormatProvider) As Decimal Implements IConvertible.ToDecimal
            Return CDec(Value)
        End Function
        Public Function ToDateTime(p As IFormatProvider) As Date Implements IConvertible.ToDateTime
            Return CDate(Value)
        End Function
        Public Function ToString1(p As IFormatProvider) As String Implements IConvertible.ToString
            Return If(TypeOf Value Is DBNull, "", CStr(Value))
        End Function
        Public Function ToType(conversionType As Type, p As IFormatProvider) As Object Implements IConvertible.ToType
            Return Convert.ChangeType(Value, conversionType, p)
        End Function
    End Class

    ''' <summary>The fields of a recordset, TableDef or Index: by name or position; For Each gives Field objects.</summary>
    Public Class Fields
        Implements IEnumerable
        Private ReadOnly _rs As Recordset
        Friend ReadOnly List As New List(Of Field)
        Friend Owner As TableDef

        Friend Sub New(rs As Recordset)
            _rs = rs
            If rs IsNot Nothing Then
                For i = 0 To rs.Names.Count - 1
                    List.Add(New Field With {.Rs = rs, .Ordinal = i, .OrdinalPosition = CShort(i)})
                Next
            End If
        End Sub

        Default Public ReadOnly Property Item(Index As Object) As Field
            Get
                If TypeOf Index Is Field Then Index = DirectCast(Index, Field).Value
                If TypeOf Index Is String Then
                    Dim nm = CStr(Index).Trim("["c, "]"c)
                    Dim f = List.FirstOrDefault(Function(x) String.Equals(x.Name, nm, StringComparison.OrdinalIgnoreCase))
                    If f Is Nothing Then Throw New JetException(3265, "Item not found in this collection.")
                    Return f
                End If
                Dim n = CInt(Index)
                If n < 0 OrElse n >= List.Count Then Throw New JetException(3265, "Item not found in this collection.")
                Return List(n)
            End Get
        End Property

        Public ReadOnly Property Count As Short
            Get
                Return CShort(List.Count)
            End Get
        End Property

        ''' <summary>Appends a new field; on a TableDef already in the database the column is added at once.</summary>
        Public Sub Append(obj As Object)
            ' Without an owning TableDef, the field is still added to the list, even for a
            ' recordset's Fields. DAO does not allow appending to a recordset's Fields collection.
            Dim f = DirectCast(obj, Field)
            If Owner IsNot Nothing Then Owner.AddField(f)
            List.Add(f)
        End Sub

        Public Sub Delete(Name As String)
            If Owner IsNot Nothing Then Owner.DropField(Name)
            List.RemoveAll(Function(x) String.Equals(x.Name, Name, StringComparison.OrdinalIgnoreCase))
        End Sub

        ''' <summary>
        ''' This has an empty body, so nothing is reloaded. DAO's Refresh rereads the collection's
        ''' members from the database.
        ''' </summary>
        Public Sub Refresh()
        End Sub

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return List.GetEnumerator()
        End Function
    End Class

End Namespace
