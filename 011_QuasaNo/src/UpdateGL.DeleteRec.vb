Imports DAO = Microsoft.Office.Interop.Access.Dao

Partial Class UpdateGL
    Public Delegate Sub StatusChangedEventHandler(ByVal value As String)


    Private Function DeleteRec(ByRef tbl As DAO.Recordset) As Object
        Dim i As Integer = 0
        ' Cleared so that an earlier call's message is not reported.
        errorMessage = ""
TryAgain:
        Try
            tbl.Delete()
            DeleteRec = True
        Catch x As Exception
            ' Gives up on the fifth failure, when i reaches 4, so the delete is tried at most five
            ' times with four pauses. errorMessage keeps only the last error.
            If i > 3 Then
                errorMessage = x.Message
                DeleteRec = False
                Exit Function
            Else
                Delay()
                ' Lets the database engine catch up before the next try.
                DBEngine.Idle()
            End If
            i = i + 1
            GoTo TryAgain
        End Try
    End Function
    Private Sub Delay()
        wait(1) 'wait for a second
        Dim StartTime As Integer = Now.TimeOfDay.TotalSeconds  'initialize the start time
        While StartTime = Now.TimeOfDay.TotalSeconds 'loop until the seconds change
        End While
    End Sub

    Private Sub wait(ByVal seconds As Integer)
        ' The range is inclusive, so wait(1) sleeps 11 times for 100 ms, about 1.1 seconds.
        For i As Integer = 0 To seconds * 10
            Threading.Thread.Sleep(100)
        Next
    End Sub
    ''' <summary>
    ''' Always returns True, even when Close threw.
    ''' </summary>
    Private Function closeRS(ByVal rs As DAO.Recordset) As Boolean
        'this will attempt to close a recordset regardless whether or not it is opened
        Try
            rs.Close()
        Catch ex As Exception
            'do nothing if already closed
        End Try
        Return True
    End Function
    Private Function closeDB(db As DAO.Database) As Boolean
        'this will attempt to close a database regardless whether or not it is opened
        Try
            db.Close()
        Catch ex As Exception
            'do nothing if already closed
        End Try
        Return True
    End Function

End Class
