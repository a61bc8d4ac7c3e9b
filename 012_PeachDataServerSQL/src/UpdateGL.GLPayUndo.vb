' Reverses posted GL transaction batches and recalculates balances. Each undo function selects the
' GLTrn rows of one batch and one transaction type (CP, CR or GJ). For each row it posts a
' negated, exchange-rate-scaled amount to PostGraph under a matching label, then applies DeleteRec
' to the row, and it calls GLBalance for all codes after the loop. The functions share the class's
' strSQL, Pbsdb, dbLocation and errorMessage members, and they log and return False on failure.
' UpdateGLBalance runs GLBalance between OpenRecordsets and closeRecordSets.
Imports System.Data.OleDb
Imports GemBox.Spreadsheet
Imports Microsoft.Office.Interop

Partial Friend Class UpdateGL

    Private Function GLPayUndo(ByVal exRate As Single, ByVal batch As Double) As Boolean
        Dim x As String
        Dim GL As Microsoft.Office.Interop.Access.Dao.Recordset
        Try
            ' Only this batch's CP rows are undone; GLRecUndo and GLJnlUndo repeat these steps for
            ' CR and GJ.
            strSQL = "Select * from GLTrn where Batch = " & batch & " and Trntype='CP'"
            GL = Pbsdb.OpenRecordset(strSQL)

            ' With no matching rows, both the loop and the balance rebuild are skipped, and the
            ' function still returns True.
            If GL.RecordCount > 0 Then
                GL.MoveFirst()
                Do Until GL.EOF
                    x = Trim(GL.Fields("GLCode").Value & "")
                    ' Appending "" turns a null field into an empty string, so Val gives 0 and a
                    ' row with no debit takes the credit branch.
                    If Val(GL.Fields("Debit").Value & "") <> 0 Then
                        ' Example: Debit 100 with exRate 1.5 posts -150 with flag -1; a credit of
                        ' 100 posts -150 with flag 0.
                        PostGraph(x, GL.Fields("DueDate").Value, "Pmt", -((Val(GL.Fields("Debit").Value & "")) * exRate), -1)
                    Else
                        PostGraph(x, GL.Fields("DueDate").Value, "Pmt", -((Val(GL.Fields("Credit").Value & "")) * exRate), 0)
                    End If
                    ' DeleteRec is applied before MoveNext, so the cursor then leaves the handled
                    ' row.
                    DeleteRec(GL)
                    GL.MoveNext()
                Loop
                ' Balances are rebuilt once, after every row of the batch is handled.
                GLBalance(dbLocation, "ALL", True)
            End If
            GL.Close()
            GLPayUndo = True
        Catch ex As Exception
            LogError(Me.GetType().Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod().Name, ex.Message)
            errorMessage = ex.Message
            ' closeRS is used because the error may occur before or after GL was opened.
            closeRS(GL)
            Return False
        End Try

    End Function
    Private Function GLRecUndo(ByVal exRate As Single, ByVal batch As Double) As Boolean
        Dim x As String
        Dim GL As Microsoft.Office.Interop.Access.Dao.Recordset
        Try
            strSQL = "Select * from GLTrn where Batch = " & batch & " and Trntype='CR'"

            GL = Pbsdb.OpenRecordset(strSQL)
            If GL.RecordCount > 0 Then
                GL.MoveFirst()
                Do Until GL.EOF
                    x = Trim(GL.Fields("GLCode").Value & "")
                    If Val(GL.Fields("Debit").Value & "") <> 0 Then
                        PostGraph(x, GL.Fields("DueDate").Value, "Rcpt", -((Val(GL.Fields("Debit").Value & "")) * exRate), -1)
                    Else
                        PostGraph(x, GL.Fields("DueDate").Value, "Rcpt", -((Val(GL.Fields("Credit").Value & "")) * exRate), 0)
                    End If
                    DeleteRec(GL)
                    GL.MoveNext()
                Loop
                GLBalance(dbLocation, "ALL", True)
            End If
            GL.Close()
            GLRecUndo = True
        Catch ex As Exception
            LogError(Me.GetType().Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod().Name, ex.Message)
            errorMessage = ex.Message
            closeRS(GL)
            GLRecUndo = False
        End Try

    End Function
    Private Function GLJnlUndo(ByVal exRate As Single, ByVal batch As Double) As Boolean
        Dim x As String
        Dim GL As Microsoft.Office.Interop.Access.Dao.Recordset
        Try
            strSQL = "Select * from GLTrn where Batch = " & batch & " and Trntype='GJ'"

            GL = Pbsdb.OpenRecordset(strSQL)

            If GL.RecordCount > 0 Then
                GL.MoveFirst()
                Do Until GL.EOF
                    x = Trim(GL.Fields("GLCode").Value & "")
                    If Val(GL.Fields("Debit").Value & "") <> 0 Then
                        PostGraph(x, GL.Fields("DueDate").Value, "Jnl", -((Val(GL.Fields("Debit").Value & "")) * exRate), -1)
                    Else
                        PostGraph(x, GL.Fields("DueDate").Value, "Jnl", -((Val(GL.Fields("Credit").Value & "")) * exRate), 0)
                    End If
                    DeleteRec(GL)
                    GL.MoveNext()
                Loop
                GLBalance(dbLocation, "ALL", True)
            End If
            GL.Close()
            GLJnlUndo = True
        Catch ex As Exception
            LogError(Me.GetType().Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod().Name, ex.Message)
            errorMessage = ex.Message
            closeRS(GL)
            GLJnlUndo = False
        End Try
    End Function

    Function fieldExists(ByVal fldName As String, ByVal rsTable As Microsoft.Office.Interop.Access.Dao.Recordset) As Boolean

        ' Returns on the first field whose name matches; a recordset with no fields gives False.
        For Each fld As Object In rsTable.Fields
            If fld.name = fldName Then
                Return True
            End If
        Next
        Return False
    End Function

    Friend Function UpdateGLBalance(ByVal DBLocation As String, ByVal GLCode As String, Optional ByVal globyn As Boolean = False) As String

        ' Recordsets are opened before GLBalance and closed after it; GLBalance's result is
        ' returned unchanged.
        OpenRecordsets(DBLocation, False)
        UpdateGLBalance = GLBalance(DBLocation, GLCode, globyn)
        closeRecordSets(False)
    End Function

End Class
