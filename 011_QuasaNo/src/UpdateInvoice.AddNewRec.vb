Imports System.Math
Imports DAO = Microsoft.Office.Interop.Access.Dao
Partial Class UpdateInvoice
    Public Delegate Sub StatusChangedEventHandler(ByVal value As String)

    Private Function AddNewRec(ByRef tbl As DAO.Recordset)
        Dim t As Integer = 0
        ' Cleared first so that a successful call leaves no earlier error behind.
        PBS.errorMessage = ""
        Do
            Try
                tbl.AddNew()
                Return True
            Catch ex As Exception
                ' t counts failures: failures at t = 0 to 3 retry, and the fifth failure (t = 4)
                ' gives up, so AddNew is tried five times with four delays.
                If t <= 3 Then
                    Delay()
                    DBEngine.Idle()
                Else
                    PBS.errorMessage = ex.Message
                    Return False
                End If
            End Try
            t = t + 1
        Loop
    End Function
    Private Function EditRec(ByRef tbl As DAO.Recordset)
        Dim t As Integer = 0
        PBS.errorMessage = ""
        Do
            Try
                tbl.Edit()
                Return True
            Catch ex As Exception
                If t <= 3 Then
                    Delay()
                    DBEngine.Idle()
                Else
                    PBS.errorMessage = ex.Message
                    Return False
                End If
            End Try
            t = t + 1
        Loop
    End Function
    Private Function DeleteRec(ByRef tbl As DAO.Recordset)
        Dim t As Integer = 0
        PBS.errorMessage = ""
        Do
            Try
                tbl.Delete()
                Return True
            Catch ex As Exception
                If t <= 3 Then
                    Delay()
                    DBEngine.Idle()
                Else
                    PBS.errorMessage = ex.Message
                    Return False
                End If
            End Try
            t = t + 1
        Loop
    End Function

    Private Sub Delay()
        wait(1)
        Dim i As Integer
        i = CInt(Now.TimeOfDay.TotalSeconds)
        Do While i = Now.TimeOfDay.TotalSeconds
        Loop
    End Sub
    Private Sub wait(ByVal seconds As Int32)
        Dim i As Int32
        ' The bounds are inclusive, so this makes seconds × 10 + 1 sleeps; wait(1) sleeps 11 × 100
        ' ms, about 1.1 s.
        For i = 0 To seconds * 10
            System.Threading.Thread.Sleep(100) 'sleep is in milliseconds
        Next i
    End Sub
    Private Function closeRS(ByVal rs As DAO.Recordset) As Boolean
        ' Any exception from Close is ignored and True is returned anyway, so a failing close
        ' never reaches the caller.
        Try
            rs.Close()
        Catch ex As Exception
        End Try
        Return True
    End Function
    Private Function closeDB(ByVal db As DAO.Database) As Boolean
        Try
            db.Close()
        Catch ex As Exception
        End Try
        Return True
    End Function
    Private Sub Qtrn(ByRef tbl As DAO.Recordset, ByVal fld As String, ByVal Tvalue As String)
        ' Type 10 is DAO's text type. Blank text is stored as Null. Other text is cut to the field
        ' Size and then trimmed: with Size 5, "  abcdefg" becomes "  abc" and then "abc". Non-text
        ' fields get the raw string.
        If tbl.Fields(fld).Type = 10 Then
            If Trim(Tvalue) > "" Then
                tbl.Fields(fld).Value = Trim(Left(Tvalue, tbl.Fields(fld).Size))
            Else
                tbl.Fields(fld).Value = DBNull.Value
            End If
        Else
            tbl.Fields(fld).Value = Tvalue
        End If
    End Sub
    Private Sub Qrec(ByVal tbl As DAO.Recordset, ByVal fld As String, ByVal SrchFor As String, ByVal qty As Double)
        ' Converting invariantly turns a Null field into "", and Val("") is 0, so an empty quantity counts
        ' as zero.
        tbl.Fields(fld).Value = Val(Convert.ToString(tbl.Fields(fld).Value, System.Globalization.CultureInfo.InvariantCulture)) + qty
    End Sub

End Class
