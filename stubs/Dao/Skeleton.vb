' Stand-in for DAO (Microsoft.Office.Interop.Access.Dao): temporary member list, replaced by the SQLite-backed classes.
Namespace Microsoft.Office.Interop.Access.Dao

    Public Class DBEngine
        Public Function OpenDatabase(Name As String, Optional Options As Object = Nothing, Optional [ReadOnly] As Object = Nothing, Optional Connect As Object = Nothing) As Database
            Throw New NotImplementedException()
        End Function
        Public Function CreateDatabase(Name As String, Locale As String, Optional [Option] As Object = Nothing) As Database
            Throw New NotImplementedException()
        End Function
        Public Sub BeginTrans()
        End Sub
        Public Sub CommitTrans(Optional [Option] As Integer = 0)
        End Sub
        Public Sub Rollback()
        End Sub
        Public Sub CompactDatabase(SrcName As String, DstName As String, Optional DstLocale As Object = Nothing, Optional Options As Object = Nothing, Optional SrcLocale As Object = Nothing)
        End Sub
        Public Sub RepairDatabase(Name As String)
        End Sub
        Public Sub SetOption([Option] As Object, Value As Object)
        End Sub
        Public Sub Idle(Optional Action As Object = Nothing)
        End Sub
        Public ReadOnly Property Workspaces(Index As Object) As Workspace
            Get
                Throw New NotImplementedException()
            End Get
        End Property
        Public Function CreateWorkspace(Name As String, UserName As String, Password As String, Optional UseType As Object = Nothing) As Workspace
            Throw New NotImplementedException()
        End Function
        Public ReadOnly Property Version As String
            Get
                Return "12.0"
            End Get
        End Property
    End Class

    Public Class Workspace
        Public Function OpenDatabase(Name As String, Optional Options As Object = Nothing, Optional [ReadOnly] As Object = Nothing, Optional Connect As Object = Nothing) As Database
            Throw New NotImplementedException()
        End Function
        Public Function CreateDatabase(Name As String, Locale As String, Optional [Option] As Object = Nothing) As Database
            Throw New NotImplementedException()
        End Function
        Public Sub BeginTrans()
        End Sub
        Public Sub CommitTrans(Optional [Option] As Integer = 0)
        End Sub
        Public Sub Rollback()
        End Sub
        Public Sub Close()
        End Sub
    End Class

    Public Class Database
        Public Function OpenRecordset(Name As String, Optional Type As Object = Nothing, Optional Options As Object = Nothing, Optional LockEdit As Object = Nothing) As Recordset
            Throw New NotImplementedException()
        End Function
        Public Sub Execute(Query As String, Optional Options As Object = Nothing)
        End Sub
        Public Function CreateQueryDef(Optional Name As Object = Nothing, Optional SQLText As Object = Nothing) As QueryDef
            Throw New NotImplementedException()
        End Function
        Public Function CreateTableDef(Optional Name As Object = Nothing, Optional Attributes As Object = Nothing, Optional SourceTableName As Object = Nothing, Optional Connect As Object = Nothing) As TableDef
            Throw New NotImplementedException()
        End Function
        Public ReadOnly Property TableDefs As TableDefs
            Get
                Throw New NotImplementedException()
            End Get
        End Property
        Public Sub NewPassword(bstrOld As String, bstrNew As String)
        End Sub
        Public Sub Close()
        End Sub
        Public ReadOnly Property Name As String
        Public ReadOnly Property RecordsAffected As Integer
    End Class

    Public Class Recordset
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
                Throw New NotImplementedException()
            End Get
        End Property
        Public Property Index As String
        Public Sub Seek(Comparison As String, Key1 As Object, Optional Key2 As Object = Nothing, Optional Key3 As Object = Nothing, Optional Key4 As Object = Nothing, Optional Key5 As Object = Nothing, Optional Key6 As Object = Nothing)
        End Sub
        Public ReadOnly Property NoMatch As Boolean
        Public ReadOnly Property EOF As Boolean
        Public ReadOnly Property BOF As Boolean
        Public ReadOnly Property RecordCount As Integer
        Public Sub MoveFirst()
        End Sub
        Public Sub MoveNext()
        End Sub
        Public Sub MovePrevious()
        End Sub
        Public Sub MoveLast(Optional Options As Integer = 0)
        End Sub
        Public Sub Move(Rows As Integer, Optional StartBookmark As Object = Nothing)
        End Sub
        Public Sub FindFirst(Criteria As String)
        End Sub
        Public Sub FindNext(Criteria As String)
        End Sub
        Public Sub FindLast(Criteria As String)
        End Sub
        Public Sub FindPrevious(Criteria As String)
        End Sub
        Public Function GetRows(Optional NumRows As Object = Nothing) As Object
            Throw New NotImplementedException()
        End Function
        Public Sub AddNew()
        End Sub
        Public Sub Edit()
        End Sub
        Public Sub Update(Optional UpdateType As Integer = 1, Optional Force As Boolean = False)
        End Sub
        Public Sub CancelUpdate(Optional UpdateType As Integer = 1)
        End Sub
        Public Sub Delete()
        End Sub
        Public Sub Close()
        End Sub
        Public Property Bookmark As Object
        Public ReadOnly Property LastModified As Object
        Public ReadOnly Property EditMode As Integer
        Public Property AbsolutePosition As Integer
        Public Sub Requery(Optional NewQueryDef As Object = Nothing)
        End Sub
    End Class

    Public Class Field
        Public Property Value As Object
        Public Property Name As String
        Public Property Type As Short
        Public Property Size As Integer
        Public Property Attributes As Integer
        Public Property DefaultValue As Object
        Public Property Required As Boolean
        Public Property AllowZeroLength As Boolean
        Public Property OrdinalPosition As Short
    End Class

    Public Class Fields
        Implements IEnumerable
        Default Public ReadOnly Property Item(Index As Object) As Field
            Get
                Throw New NotImplementedException()
            End Get
        End Property
        Public ReadOnly Property Count As Short
        Public Sub Append(obj As Object)
        End Sub
        Public Sub Delete(Name As String)
        End Sub
        Public Sub Refresh()
        End Sub
        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Throw New NotImplementedException()
        End Function
    End Class

    Public Class TableDef
        Public Property Name As String
        Public ReadOnly Property Fields As Fields
        Public ReadOnly Property Indexes As Indexes
        Public Function CreateField(Optional Name As Object = Nothing, Optional Type As Object = Nothing, Optional Size As Object = Nothing) As Field
            Throw New NotImplementedException()
        End Function
        Public Function CreateIndex(Optional Name As Object = Nothing) As Index
            Throw New NotImplementedException()
        End Function
        Public Property Connect As String
        Public Property SourceTableName As String
        Public Property Attributes As Integer
        Public ReadOnly Property RecordCount As Integer
        Public Sub RefreshLink()
        End Sub
    End Class

    Public Class TableDefs
        Implements IEnumerable
        Default Public ReadOnly Property Item(Index As Object) As TableDef
            Get
                Throw New NotImplementedException()
            End Get
        End Property
        Public ReadOnly Property Count As Short
        Public Sub Append(obj As Object)
        End Sub
        Public Sub Delete(Name As String)
        End Sub
        Public Sub Refresh()
        End Sub
        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Throw New NotImplementedException()
        End Function
    End Class

    Public Class Index
        Public Property Name As String
        Public Property Fields As Object
        Public Property Primary As Boolean
        Public Property Unique As Boolean
        Public Property IgnoreNulls As Boolean
        Public Property Required As Boolean
        Public Function CreateField(Optional Name As Object = Nothing, Optional Type As Object = Nothing, Optional Size As Object = Nothing) As Field
            Throw New NotImplementedException()
        End Function
    End Class

    Public Class Indexes
        Implements IEnumerable
        Default Public ReadOnly Property Item(Index As Object) As Index
            Get
                Throw New NotImplementedException()
            End Get
        End Property
        Public ReadOnly Property Count As Short
        Public Sub Append(obj As Object)
        End Sub
        Public Sub Delete(Name As String)
        End Sub
        Public Sub Refresh()
        End Sub
        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Throw New NotImplementedException()
        End Function
    End Class

    Public Class QueryDef
        Public Property SQL As String
        Public Property Name As String
        Public ReadOnly Property Parameters As Parameters
        Public Sub Execute(Optional Options As Object = Nothing)
        End Sub
        Public Function OpenRecordset(Optional Type As Object = Nothing, Optional Options As Object = Nothing, Optional LockEdit As Object = Nothing) As Recordset
            Throw New NotImplementedException()
        End Function
        Public Sub Close()
        End Sub
        Public ReadOnly Property RecordsAffected As Integer
    End Class

    Public Class Parameter
        Public Property Name As String
        Public Property Value As Object
        Public Property Type As Short
    End Class

    Public Class Parameters
        Implements IEnumerable
        Default Public ReadOnly Property Item(Index As Object) As Parameter
            Get
                Throw New NotImplementedException()
            End Get
        End Property
        Public ReadOnly Property Count As Short
        Public Sub Refresh()
        End Sub
        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Throw New NotImplementedException()
        End Function
    End Class

End Namespace
