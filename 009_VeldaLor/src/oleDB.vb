Option Compare Text

Imports System.Data.OleDb
Imports System.IO

''' <summary>
''' The optimiser's OleDb helper: one Access database (the working database, GlobalSettings.dbName,
''' when openPBS names none), statements run on it, and rows read through rs.
''' </summary>
Friend Class oleDB
    Public Conn As OleDbConnection
    Public rs As New Recordset

    Public Sub openPBS(Optional dbFile As String = "")
        If dbFile = "" Then dbFile = GlobalSettings.dbName
        Conn = New OleDbConnection("Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & dbFile)
        Conn.Open()
    End Sub

    Public Sub closePBS()
        Close()
    End Sub

    Public Sub Close()
        If Conn IsNot Nothing Then Conn.Close()
    End Sub

    Private Function command(sql As String) As OleDbCommand
        If Conn Is Nothing Then openPBS()
        If Conn.State = ConnectionState.Closed Then Conn.Open()
        Return New OleDbCommand(sql, Conn)
    End Function

    ''' <summary>False when the statement fails (a dropped table that is not there, …).</summary>
    Public Function executeNonQuery(sql As String) As Boolean
        Try
            command(sql).ExecuteNonQuery()
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    Public Function executeScalar(sql As String) As Object
        Return command(sql).ExecuteScalar()
    End Function

    ''' <summary>The first column of each row, joined by commas; "" when the query fails.</summary>
    Public Function executeJSV(sql As String) As String
        Try
            Dim dt As New DataTable
            Dim da As New OleDbDataAdapter(command(sql))
            da.Fill(dt)
            Return String.Join(",", dt.Rows.Cast(Of DataRow).Select(Function(r) r(0) & ""))
        Catch ex As Exception
            Return ""
        End Try
    End Function

    ''' <summary>Rows of a query read from the first: EOF and BOF are both true when there are none.</summary>
    Friend Class Recordset
        Private dt As DataTable
        Private pos As Integer

        Public Sub Open(sql As String, cn As OleDbConnection)
            dt = New DataTable
            Dim da As New OleDbDataAdapter(sql, cn)
            da.Fill(dt)
            pos = 0
        End Sub

        Public ReadOnly Property EOF As Boolean
            Get
                Return pos >= dt.Rows.Count
            End Get
        End Property

        Public ReadOnly Property BOF As Boolean
            Get
                Return dt.Rows.Count = 0
            End Get
        End Property

        Public Function Fields(name As String) As Field
            Return New Field With {.Value = dt.Rows(pos)(name)}
        End Function

        Public Sub Close()
            dt = Nothing
        End Sub
    End Class

    Friend Class Field
        Public Value As Object
    End Class
End Class

''' <summary>Values read from the database with DBNull and Nothing made plain.</summary>
Module CheckNull
    Public Function CheckDate(value As Object) As Date
        If IsDBNull(value) OrElse value Is Nothing OrElse Not IsDate(value) Then Return Date.MinValue
        Return CDate(value)
    End Function

    Public Function CheckString(value As Object) As String
        If IsDBNull(value) OrElse value Is Nothing Then Return ""
        Return CStr(value)
    End Function
End Module

''' <summary>
''' The working database's task marks: a task under way leaves "taskName.task" (its start time)
''' beside the database until it completes.
''' </summary>
Friend Class PBS_DB
    Private Function flagFile(taskName As String) As String
        Return Path.GetDirectoryName(GlobalSettings.dbName) & "\" & taskName & ".task"
    End Function

    Public Sub FlagTaskStart(taskName As String)
        File.WriteAllText(flagFile(taskName), Now.ToString("dd/MMM/yyyy HH:mm:ss"))
    End Sub

    Public Sub FlagTaskComplete(taskName As String)
        File.Delete(flagFile(taskName))
    End Sub

    ''' <summary>Drops the temporary tables (~TMP…, tmp…) a stopped copy leaves in the working database.</summary>
    Public Shared Sub RemoveOrphanTables()
        Dim db As New oleDB
        db.openPBS()
        For Each row As DataRow In db.Conn.GetSchema("Tables", Nothing).Rows
            Dim t As String = row("TABLE_NAME")
            If t Like "~*" Or t Like "tmp*" Then db.executeNonQuery("DROP TABLE [" & t & "]")
        Next
        db.Close()
    End Sub
End Class
