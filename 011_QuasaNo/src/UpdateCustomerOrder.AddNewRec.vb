' Wraps the DAO recordset calls AddNew, Edit and Delete in retry loops, and adds helpers that
' close recordsets and databases. Each wrapper clears PBS.errorMessage first and stores the last
' exception message there when it gives up. Between failed attempts, Delay pauses for about a
' second and DBEngine.Idle is called.
Imports Microsoft.Office.Interop.Access.Dao
Imports Microsoft.VisualBasic.ApplicationServices
Imports System
Imports System.Net.Mail
Imports System.IO.Compression
Imports System.Web.Mail
Imports System.Security.Authentication
Imports System.Data.OleDb
Imports Microsoft.Office.Interop
Imports System.Threading
Imports GemBox.Spreadsheet
Imports GemBox.Spreadsheet.WebForm
Imports GemBox.Spreadsheet.Charts
Imports System.Data.SqlClient
Partial Class UpdateCustomerOrder
    
    ''' <summary>
    ''' Tries up to five times. With ctr at 0, 1, 2 and 3 a failure leads to Delay and another
    ''' attempt. The fifth failure, at ctr 4, returns False. Four failures and then a success return
    ''' True.
    ''' </summary>
    Private Function AddNewRec(ByRef tbl As Microsoft.Office.Interop.Access.Dao.Recordset)
        Dim ctr As Integer = 0

        PBS.errorMessage = ""
        Do
            Try
                tbl.AddNew()
                Return True

            Catch ex As Exception
                If ctr > 3 Then
                    PBS.errorMessage = ex.Message
                    Return False
                Else
                    Call Delay()
                    DBEngine.Idle()
                End If
                
            End Try
            ctr += 1
        Loop
    End Function
    ''' <summary>
    ''' Uses the same five-attempt retry and error-message rule as AddNewRec, but calls Edit.
    ''' </summary>
    Private Function EditRec(ByRef tbl As Microsoft.Office.Interop.Access.Dao.Recordset)
        Dim ctr As Integer = 0

        PBS.errorMessage = ""
        Do
            Try
                tbl.Edit()
                Return True

            Catch ex As Exception
                If ctr > 3 Then
                    PBS.errorMessage = ex.Message
                    Return False
                Else
                    Call Delay()
                    DBEngine.Idle()
                End If

            End Try
            ctr += 1
        Loop
    End Function


    ''' <summary>
    ''' Uses the same five-attempt retry policy, but calls Delete on the current record.
    ''' </summary>
    Private Function DeleteRec(ByRef tbl As Microsoft.Office.Interop.Access.Dao.Recordset)
        Dim ctr As Integer = 0

        PBS.errorMessage = ""
        Do
            Try
                tbl.Delete()
                Return True

            Catch ex As Exception
                If ctr > 3 Then
                    PBS.errorMessage = ex.Message
                    Return False
                Else
                    Call Delay()
                    DBEngine.Idle()
                End If

            End Try
            ctr += 1
        Loop
    End Function

    ''' <summary>
    ''' This is the pause between retries. It calls wait(1) first and then runs a busy loop that
    ''' compares the time of day.
    ''' </summary>
    Private Sub Delay()
        Call wait(1)
        Dim mark As Integer = Now.TimeOfDay.TotalSeconds
        Do While mark = Now.TimeOfDay.TotalSeconds
        Loop
    End Sub

    Private Sub wait(ByVal seconds As Integer)
        Dim i As Integer
        ' The range is inclusive, so wait(1) sleeps 11 times at 100 ms each, about 1.1 seconds.
        For i = 0 To seconds * 10
            System.Threading.Thread.Sleep(100)
        Next
    End Sub

    ''' <summary>
    ''' Any error from Close is discarded, so this returns True even if Close throws.
    ''' </summary>
    Private Function closeRS(ByVal rs As Microsoft.Office.Interop.Access.Dao.Recordset) As Boolean
        Try
            rs.Close()
        Catch ex As Exception

        End Try
        Return True
    End Function

    ''' <summary>
    ''' Like closeRS, this ignores errors from Close and always reports True.
    ''' </summary>
    Private Function closeDB(ByVal db As Microsoft.Office.Interop.Access.Dao.Database) As Boolean
        Try
            db.Close()
        Catch ex As Exception

        End Try
        Return True
    End Function


    Public Delegate Sub StatusChangedEventHandler(ByVal value As String)

End Class
