' Posts a set of general-journal lines held in stkO into the GLTrn table as one numbered batch,
' using DAO recordsets and a DBEngine transaction. UpdateGLJournals either reuses the batch number
' from stkO row 1, first removing that batch's earlier GJ lines through GLJnlUndo, or takes the
' next number from GLInfoSet. Each posted line is converted by the exchange rate, fed to PostGraph
' and recorded for the month balance run. The posting UID in Businfoset is also advanced, the
' transaction is committed, and GLBalance runs afterwards. The Undo functions negate stored
' amounts in the graph and delete the rows; fieldExists and UpdateGLBalance are standalone
' helpers.
Imports Microsoft.Office.Interop
Imports Microsoft.Office.Interop.Access.Dao

Partial Friend Class UpdateGL

    ''' <summary>
    ''' Returns True on success and sets _TransactionID to the batch number; on any failure it
    ''' returns False with errorMessage set and rolls back everything written since BeginTrans.
    ''' </summary>
    Private Function UpdateGLJournals(ByVal exrate As Single, Optional ByVal trnid As String = "") As Boolean
        Dim BatchNumber As Double
        Dim GLCode, JnlTrnType, DocRef As String
        Dim DepDueDate As Date
        Dim Credit, Debit As Double
        Dim JnlLineNumber As Integer
        Dim JnlDate As Date
        Dim JnlDueDate As Date
        Dim batchmessage As Object

        Dim GLDate As Date
        Dim NextBatch As Double
        Dim GLRef As String
        Dim pmtMthYear As Boolean

        Dim ldebit As Double
        Dim lcredit As Double
        Dim c5 As Double
        Dim ltrn As Double = 0
        Dim lmonth As String = ""


        '***CREATE NEW BATCH
        '***************BEGIN TRANSACTION
        DBEngine.BeginTrans()
        ' The catch block reads this flag to decide whether a rollback is needed.
        DBBeginTrans = True

        Try
            'BATCH NO
            BatchNumber = Val(getO(stkO, 1, "Batch"))
            GLDate = GLInfoSet.Fields("GLDate").Value

            ' A positive batch in row 1 means an existing batch is being re-posted: its old GJ
            ' lines are backed out and deleted inside this transaction, and the new lines keep the
            ' same number.
            If BatchNumber > 0 Then
                If Not GLJnlUndo(exrate, BatchNumber) Then
                    Throw New Exception("GLPayUndo:" & errorMessage)
                End If
            Else
                If EditRec(GLInfoSet) = False Then
                    Throw New Exception(errorMessage)
                Else
                    ' Appending "" turns a Null field into an empty string, so Val gives 0 and the
                    ' first batch becomes 1; the GJBatch counter is raised alongside it.
                    BatchNumber = Val(GLInfoSet.Fields("Batchno").Value & "") + 1
                    GLInfoSet.Fields("Batchno").Value = BatchNumber
                    GLInfoSet.Fields("GJBatch").Value = Val(GLInfoSet.Fields("GJBatch").Value & "") + 1
                    If UpdateRec(GLInfoSet) = False Then
                        Throw New Exception(errorMessage)
                    End If
                End If
            End If


            '######CREATE NEW GLTRN RECORD 

            pmtMthYear = False
            ' Rows are read from index 1, so element 0 of stkO is never posted.
            For lstk = 1 To stkO.Length - 1

                Dim lGlid As String = Trim(getO(stkO, lstk, "GLID"))
                Dim lRef As String = Trim(getO(stkO, lstk, "Reference"))
                GLCode = Trim(getO(stkO, lstk, "GLCode"))
                JnlDueDate = getO(stkO, lstk, "DueDate")

                ldebit = Val(getO(stkO, lstk, "Debit"))
                lcredit = Val(getO(stkO, lstk, "Credit"))

                ' Rows with zero debit and zero credit, or with a blank GLCode, are skipped; the
                ' string comparison is True for any non-empty code.
                If (ldebit <> 0 Or lcredit <> 0) And GLCode > "" Then
                    GLSet.Seek("=", GLCode)
                    ' Seek matches against the current index of GLSet; a missing account or type
                    ' throws, which rolls back every line already added in this batch.
                    If GLSet.NoMatch Or GLCode = "" Then Throw New Exception("GLCode: " & GLCode & " not found...")

                    GLTypeSet.Seek("=", GLSet.Fields("Type").Value & "")
                    If GLTypeSet.NoMatch Or Trim(GLSet.Fields("Type").Value & "") = "" Then Throw New Exception("GLCode: " & GLCode & " type not found...")


                    If AddNewRec(GLTrnSet) = False Then Throw New Exception(errorMessage)
                    ltrn += 1

                    GLTrnSet.Fields("Trntype").Value = "GJ"
                    GLTrnSet.Fields("ID").Value = "GJ" & Left(lGlid, 8)
                    GLTrnSet.Fields("Date").Value = GLDate
                    GLTrnSet.Fields("DueDate").Value = JnlDueDate
                    GLTrnSet.Fields("GLCode").Value = GLCode
                    ' The reference is cut to the field's defined size so the update cannot fail
                    ' on an over-long value.
                    GLTrnSet.Fields("Reference").Value = Left(lRef, GLTrnSet.Fields("Reference").Size)
                    ' Amounts are stored converted, e.g. debit 100 at exrate 1.5 is written as
                    ' 150; the Undo functions rely on this and negate the stored value without
                    ' using their rate.
                    GLTrnSet.Fields("Debit").Value = ldebit * exrate
                    GLTrnSet.Fields("Credit").Value = lcredit * exrate
                    GLTrnSet.Fields("Batch").Value = BatchNumber
                    GLTrnSet.Fields("ExchangeRate").Value = exrate
                    ' Lne keeps the stkO row index, so skipped rows leave gaps: posting rows 1 and
                    ' 3 stores Lne 1 and 3.
                    GLTrnSet.Fields("Lne").Value = lstk
                    GLTrnSet.Fields("EnteredFrom").value = "GLJ"

                    If UpdateRec(GLTrnSet) = False Then Throw New Exception(errorMessage)
                    ' The graph receives the net converted amount, e.g. debit 100, credit 0, rate
                    ' 1.5 posts 150.
                    PostGraph(GLCode, JnlDueDate, "Jnl", (ldebit - lcredit) * exrate, -1)
                    lmonth = AddGLPost(lmonth, GLCode)
                    ' Example: GLDate 31 Jan and due date 1 Feb set the flag, as does the same
                    ' month in another year.
                    If Month(JnlDueDate) <> Month(GLDate) Or Year(JnlDueDate) <> Year(GLDate) Then pmtMthYear = True
                End If
            Next

            ' When no posting UID is held yet, the stored counter is incremented and taken;
            ' otherwise the stored value is only raised to the held UID, never lowered.
            If EditRec(Businfoset) = False Then Throw New Exception(errorMessage)
            If _PostingUID = 0 Then
                Businfoset.Fields("LastPostingUID").Value = Val(Businfoset.Fields("LastPostingUID").Value & "") + 1
                _PostingUID = Businfoset.Fields("LastPostingUID").Value
            Else
                If _PostingUID > Val(Businfoset.Fields("LastPostingUID").Value & "") Then Businfoset.Fields("LastPostingUID").Value = _PostingUID
            End If

            If UpdateRec(Businfoset) = False Then Throw New Exception(errorMessage)

            DBEngine.CommitTrans()
            DBBeginTrans = False

            ' This runs after the commit, so recalculating balances is not part of the
            ' transaction.
            ' pmtMthYear is True when any posted line's due date is in another month or year.
            GLBalance(dbLocation, lmonth, pmtMthYear)


            ' Str puts a leading space before positive numbers, which Trim removes, so batch 42
            ' becomes "42".
            _TransactionID = Trim(Str(BatchNumber))

            Return True

        Catch ex As Exception

            LogError(Me.GetType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message)
            ' Only the DAO work is undone; PostGraph calls already made are not reversed here.
            If DBBeginTrans = True Then DBEngine.Rollback()

            errorMessage = ex.Message

            Return False

        End Try
    End Function


    ''' <summary>
    ''' Deletes the CP lines of a batch and backs their stored amounts, which are already converted,
    ''' out of the graph. An empty batch returns True without rebalancing.
    ''' </summary>
    Private Function GLPayUndo(ByVal exRate As Single, ByVal batch As Double) As Boolean
        Dim rs As Recordset = Nothing

        Dim GLCode As String

        Try

            strSQL = "Select * from GLTrn where Batch = " & batch & " and Trntype='CP'"
            rs = Pbsdb.OpenRecordset(strSQL)

            If rs.RecordCount > 0 Then
                rs.MoveFirst()
                Do While Not rs.EOF
                    GLCode = Trim(rs.Fields("GLCode").Value & "")
                    ' A non-zero debit wins: it is negated with flag -1, and only when the debit
                    ' is zero is the credit negated with flag 0.
                    If Val(rs.Fields("Debit").Value & "") <> 0 Then
                        PostGraph(GLCode, rs.Fields("DueDate").Value, "Pmt", -Val(rs.Fields("Debit").Value & ""), -1)
                    Else
                        PostGraph(GLCode, rs.Fields("DueDate").Value, "Pmt", -Val(rs.Fields("Credit").Value & ""), 0)
                    End If
                    ' The current row is deleted before MoveNext, so the loop still visits every
                    ' matching row once.
                    DeleteRec(rs)
                    rs.MoveNext()
                Loop
                ' Balances are rebuilt for all accounts because the deleted lines may span several
                ' months.
                GLBalance(dbLocation, "ALL", True)
            End If
            rs.Close()

            Return True

        Catch ex As Exception

            closeRS(rs)

            LogError(Me.GetType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message)

            errorMessage = ex.Message

            Return False

        End Try

    End Function


    ''' <summary>
    ''' Mirrors GLPayUndo for CR lines of a batch, backing their stored amounts out of the "Rcpt"
    ''' graph and deleting them; an empty batch returns True without rebalancing.
    ''' </summary>
    Private Function GLRecUndo(ByVal exRate As Single, ByVal batch As Double) As Boolean
        Dim rs As Recordset = Nothing

        Dim GLCode As String

        Try

            strSQL = "Select * from GLTrn where Batch = " & batch & " and Trntype='CR'"
            rs = Pbsdb.OpenRecordset(strSQL)

            If rs.RecordCount > 0 Then
                rs.MoveFirst()
                Do While Not rs.EOF
                    GLCode = Trim(rs.Fields("GLCode").Value & "")
                    If Val(rs.Fields("Debit").Value & "") <> 0 Then
                        PostGraph(GLCode, rs.Fields("DueDate").Value, "Rcpt", -Val(rs.Fields("Debit").Value & ""), -1)
                    Else
                        PostGraph(GLCode, rs.Fields("DueDate").Value, "Rcpt", -Val(rs.Fields("Credit").Value & ""), 0)
                    End If
                    DeleteRec(rs)
                    rs.MoveNext()
                Loop
                GLBalance(dbLocation, "ALL", True)
            End If
            rs.Close()

            Return True

        Catch ex As Exception

            closeRS(rs)

            LogError(Me.GetType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message)

            errorMessage = ex.Message

            Return False

        End Try

    End Function


    ''' <summary>
    ''' Backs out and deletes the GJ lines of a batch for UpdateGLJournals; it runs inside the
    ''' caller's transaction, so a later failure there rolls back these deletions too.
    ''' </summary>
    Private Function GLJnlUndo(ByVal exRate As Single, ByVal batch As Double) As Boolean
        Dim rs As Recordset = Nothing

        Dim GLCode As String

        Try

            strSQL = "Select * from GLTrn where Batch = " & batch & " and Trntype='GJ'"
            rs = Pbsdb.OpenRecordset(strSQL)

            ' RecordCount serves only as an emptiness test here, which a DAO recordset gives
            ' correctly before any MoveLast.
            If rs.RecordCount > 0 Then
                rs.MoveFirst()
                Do While Not rs.EOF
                    GLCode = Trim(rs.Fields("GLCode").Value & "")
                    If Val(rs.Fields("Debit").Value & "") <> 0 Then
                        PostGraph(GLCode, rs.Fields("DueDate").Value, "Jnl", -Val(rs.Fields("Debit").Value & ""), -1)
                    Else
                        PostGraph(GLCode, rs.Fields("DueDate").Value, "Jnl", -Val(rs.Fields("Credit").Value & ""), 0)
                    End If
                    DeleteRec(rs)
                    rs.MoveNext()
                Loop
                GLBalance(dbLocation, "ALL", True)
            End If
            rs.Close()

            Return True

        Catch ex As Exception

            closeRS(rs)

            LogError(Me.GetType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message)

            errorMessage = ex.Message

            Return False

        End Try
    End Function


    ''' <summary>
    ''' Scans the recordset's Fields collection by name and returns False when none matches,
    ''' including for a recordset with no fields.
    ''' </summary>
    Function fieldExists(ByVal fldName As String, ByVal rsTable As Recordset) As Boolean
        For Each f As Object In rsTable.Fields
            If f.name = fldName Then
                Return True
            End If
        Next

        Return False
    End Function


    ''' <summary>
    ''' Opens the shared recordsets before GLBalance and closes them afterwards, then returns
    ''' GLBalance's string result unchanged.
    ''' </summary>
    Friend Function UpdateGLBalance(ByVal DBLocation As String, ByVal GLCode As String, Optional ByVal globyn As Boolean = False) As String

        OpenRecordsets(DBLocation, False)

        UpdateGLBalance = GLBalance(DBLocation, GLCode, globyn)

        closeRecordSets(False)

    End Function

End Class
