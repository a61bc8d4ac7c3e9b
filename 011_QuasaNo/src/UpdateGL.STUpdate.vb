' Posts pending stocktake lines from Stktrans into the general ledger transaction table as debit
' and credit journal pairs, all inside one DAO transaction. STUpdate selects lines still marked
' 'STOCKTAKE+' with GLStatus 'PBS' in due-date order and converts each Nett by the exchange rate.
' It adds the amount to GL lines keyed by journal type, due date and GL code, either extending an
' unexported line with that key or opening a new one under a fresh batch number. Each source line
' is then re-marked so later runs skip it, and PostGraph and the postLines list are fed as it
' goes. The result is "Success", "POSTAGAIN" when a record limit cut the run short, "" on
' cash-basis ledgers, or "!" plus the error message after a rollback.
Imports Microsoft.Office.Interop
Imports CommonLibrary

Partial Friend Class UpdateGL


    ''' <summary>
    ''' A maxRecords of zero means no limit. With a trnid the limit only caps the query and the
    ''' touched GL codes are rebalanced after commit; without one, a "POSTAGAIN" result means
    ''' pending lines remain that a further call would pick up.
    ''' </summary>
    Function STUpdate(exrate As Single, Optional maxRecords As Integer = 0, Optional trnid As String = "") As String
        Dim rectotal As Double = 0
        Dim GLCode As String
        Dim uid As String
        Dim postLines As String = ""
        ' Running TransID: it goes up by one for each new GL line and is reset to an existing
        ' line's TransID when that line is extended, so it is not a count of lines written.
        Dim stRecs As Double
        Dim stGLCode As String
        Dim typeOfSale As String
        Dim glType As String
        Dim rs As Access.Dao.Recordset = Nothing
        ' Cash-basis ledgers get no stocktake journals; the empty result differs from both
        ' "Success" and the "!" error form.
        If Pbsinfoset.Fields("GLCashBasis").Value = True Then Return ""
        stGLCode = ""
        stRecs = 0
        Try
            If maxRecords = 0 Then
                strSQL = "Select * from Stktrans where Reference = 'STOCKTAKE+' and GLStatus='PBS' order by DueDate ASC"
            Else
                ' Without a trnid one extra row is fetched so the loop can tell that more remain;
                ' Str pads positive numbers with a leading space, which falls between 'top' and
                ' the count.
                strSQL = "Select top " & Str(If(trnid = "", maxRecords + 1, maxRecords)) & " * from Stktrans where Reference = 'STOCKTAKE+' and GLStatus='PBS' order by DueDate ASC"
            End If
            ' Activated999 chooses whether Pbodb or Pbsdb supplies the Stktrans rows, and it is
            ' kept in a shared member rather than a local.
            Activated999 = Businfoset.Fields("Activated999").Value
            If Activated999 Then
                rs = Pbodb.OpenRecordset(strSQL)
            Else
                rs = Pbsdb.OpenRecordset(strSQL)
            End If
            Dim overmax As Boolean = False
            If rs.RecordCount > 0 Then
                ' Everything up to the commit is one transaction, and DBBeginTrans tells the error
                ' handler whether a rollback is due.
                DBEngine.BeginTrans()
                DBBeginTrans = True
                rs.MoveFirst()
                Dim c As Integer = 0
                Do While rs.EOF = False
                    ' ?)It is intended not to do a recreate. If a user does a full run and there 
                    '   are postings to clear then the runs are usually small.
                    c += 1
                    ' The limit applies only when trnid is empty. One record beyond the count is
                    ' selected and left unposted: with maxRecords = 5, five are posted, the sixth
                    ' stays pending and the result is "POSTAGAIN".
                    If trnid = "" And maxRecords > 0 And c > maxRecords Then
                        overmax = True
                        Exit Do
                    End If
                    ' Example: a Nett of 100 at exrate 1.5 gives 150; a blank or non-numeric Nett
                    ' becomes 0 through Val.
                    rectotal = Val(rs.Fields("Nett").Value & "") * exrate
                    ' An out-of-range amount is posted as zero rather than skipped, so the source
                    ' line is still marked as posted below.
                    If Math.Abs(rectotal) > 9999999 Then
                        rectotal = 0 'sanity check to avoid scientific values
                    End If
                    'Called by Stock take update also, so could be a "Variance"
                    If Trim(rs.Fields("GLCode").Value & "") > "" Then
                        GLCode = Trim(rs.Fields("GLCode").Value & "")
                        uid = SetGLDiv(GLCTRLInfoSet.Fields("StockCtrl").Value & "")
                        typeOfSale = "Daily Stocktake Tfr "
                        glType = "GJK"
                        rectotal = rectotal * -1
                    Else
                        GLCode = SetGLDiv(GLCTRLInfoSet.Fields("StockCtrl").Value & "")
                        uid = SetGLDiv(GLCTRLInfoSet.Fields("StockVarCtrl").Value & "")
                        typeOfSale = "Daily Stocktake "
                        glType = "GJX"
                    End If
                    postLines = AddGLPost(postLines, GLCode)
                    postLines = AddGLPost(postLines, uid)


                    ' Seek matches on the journal ID (type plus the ddMMyy due date) and the GL
                    ' code, the same ID written below, so all amounts for one type, day and code
                    ' gather on one GL line while it is unexported.
                    GLTrnSet.Seek("=", glType & Format(rs.Fields("DueDate").Value, "ddMMyy"), GLCode)
                    ' A missing or already exported line gets a new record, a TransID one past the
                    ' last used, and a fresh batch number from GLInfoSet; the credit and control
                    ' lines that follow reuse that batch.
                    If GLTrnSet.NoMatch Then
                        If AddNewRec(GLTrnSet) = False Then Throw New Exception(errorMessage)
                        stRecs += 1
                        If EditRec(GLInfoSet) = False Then Throw New Exception(errorMessage)
                        GLBatchNo = Val(GLInfoSet.Fields("BatchNo").Value & "") + 1
                        GLInfoSet.Fields("BatchNo").Value = GLBatchNo
                        If UpdateRec(GLInfoSet) = False Then Throw New Exception(errorMessage)
                    Else
                        If GLTrnSet.Fields("Exported").Value = True Then
                            If AddNewRec(GLTrnSet) = False Then Throw New Exception(errorMessage)
                            stRecs += 1
                            If EditRec(GLInfoSet) = False Then Throw New Exception(errorMessage)
                            GLBatchNo = Val(GLInfoSet.Fields("BatchNo").Value & "") + 1
                            GLInfoSet.Fields("BatchNo").Value = GLBatchNo
                            If UpdateRec(GLInfoSet) = False Then Throw New Exception(errorMessage)
                        Else
                            If EditRec(GLTrnSet) = False Then Throw New Exception(errorMessage)
                            ' Extending an unexported line keeps the line's own batch and TransID
                            ' rather than increasing either.
                            GLBatchNo = Val(GLTrnSet.Fields("Batch").Value & "")
                            stRecs = Val(GLTrnSet.Fields("TransID").Value & "")
                        End If

                    End If
                    GLTrnSet.Fields("GLCode").Value = GLCode
                    ' DueDate and Date both take the source line's due date, so the journal is
                    ' dated by the stocktake and not by the run.
                    GLTrnSet.Fields("DueDate").Value = rs.Fields("DueDate")
                    GLTrnSet.Fields("Date").Value = rs.Fields("DueDate")
                    GLTrnSet.Fields("ID").Value = glType & Format(GLTrnSet.Fields("DueDate").Value, "ddMMyy")
                    GLTrnSet.Fields("TrnType").Value = "GJ"
                    GLTrnSet.Fields("Reference").Value = typeOfSale
                    ' Debit is added to rather than replaced because an extended line already
                    ' carries earlier totals; an empty Debit reads as 0 through Val.
                    GLTrnSet.Fields("Debit").Value = Val(GLTrnSet.Fields("Debit").Value & "") + rectotal
                    GLTrnSet.Fields("GLStatus").Value = "GLC"
                    GLTrnSet.Fields("ExchangeRate").Value = exrate
                    GLTrnSet.Fields("Batch").Value = GLBatchNo
                    GLTrnSet.Fields("TransID").Value = stRecs
                    If UpdateRec(GLTrnSet) = False Then Throw New Exception(errorMessage)

                    ' PostGraph receives the same signed amount as the ledger line, so for a
                    ' transfer it also records a negative debit.
                    PostGraph(GLCode, CDate(rs.Fields("DueDate").Value), "Jnl", Val(rectotal), EntryType.Debit)

                    postLines = AddGLPost(postLines, GLCode)
                    '--------------------CODE---------------------------------------------------------------------------------------
                    GLTrnSet.Seek("=", glType & Format(rs.Fields("DueDate").Value, "ddMMyy"), uid)
                    If GLTrnSet.NoMatch Then
                        If AddNewRec(GLTrnSet) = False Then Throw New Exception(errorMessage)
                        stRecs += 1
                    Else
                        If GLTrnSet.Fields("Exported").Value = True Then
                            If AddNewRec(GLTrnSet) = False Then Throw New Exception(errorMessage)
                            stRecs += 1
                        Else
                            If EditRec(GLTrnSet) = False Then Throw New Exception(errorMessage)
                            stRecs = Val(GLTrnSet.Fields("TransID").Value & "")
                        End If
                    End If
                    GLTrnSet.Fields("GLCode").Value = uid
                    GLTrnSet.Fields("DueDate").Value = rs.Fields("DueDate")
                    GLTrnSet.Fields("Date").Value = rs.Fields("DueDate")
                    GLTrnSet.Fields("ID").Value = glType & Format(GLTrnSet.Fields("DueDate").Value, "ddMMyy")
                    GLTrnSet.Fields("TrnType").Value = "GJ"
                    GLTrnSet.Fields("Reference").Value = typeOfSale
                    GLTrnSet.Fields("Credit").Value = Val(GLTrnSet.Fields("Credit").Value & "") + rectotal
                    GLTrnSet.Fields("GLStatus").Value = "GLC"
                    GLTrnSet.Fields("ExchangeRate").Value = exrate
                    GLTrnSet.Fields("Batch").Value = GLBatchNo
                    GLTrnSet.Fields("TransID").Value = stRecs
                    If UpdateRec(GLTrnSet) = False Then Throw New Exception(errorMessage)
                    PostGraph(uid, CDate(rs.Fields("DueDate").Value), "Jnl", Val(rectotal), EntryType.Credit)

                    postLines = AddGLPost(postLines, uid)

                    ' For transfers only, when purchases control differs from stock control, a
                    ' second pair debits stock variance control and credits purchases control with
                    ' the same signed amount; these two codes are used trimmed, without SetGLDiv.
                    If Trim(rs.Fields("GLCode").Value & "") > "" Then
                        If Trim(GLCTRLInfoSet.Fields("PurchCtrl").Value & "") <> Trim(GLCTRLInfoSet.Fields("StockCtrl").Value & "") Then
                            GLTrnSet.Seek("=", glType & Format(rs.Fields("DueDate").Value, "ddMMyy"), Trim(GLCTRLInfoSet.Fields("StockVarCtrl").Value & ""))
                            If GLTrnSet.NoMatch Then
                                If AddNewRec(GLTrnSet) = False Then Throw New Exception(errorMessage)
                                stRecs += 1
                            Else
                                If GLTrnSet.Fields("Exported").Value = True Then
                                    If AddNewRec(GLTrnSet) = False Then Throw New Exception(errorMessage)
                                    stRecs += 1
                                Else
                                    If EditRec(GLTrnSet) = False Then Throw New Exception(errorMessage)
                                    stRecs = Val(GLTrnSet.Fields("TransID").Value & "")
                                End If
                            End If
                            GLTrnSet.Fields("GLCode").Value = Trim(GLCTRLInfoSet.Fields("StockVarCtrl").Value & "")
                            GLTrnSet.Fields("DueDate").Value = rs.Fields("DueDate")
                            GLTrnSet.Fields("Date").Value = rs.Fields("DueDate")
                            GLTrnSet.Fields("ID").Value = glType & Format(GLTrnSet.Fields("DueDate").Value, "ddMMyy")
                            GLTrnSet.Fields("TrnType").Value = "GJ"
                            GLTrnSet.Fields("Reference").Value = typeOfSale
                            GLTrnSet.Fields("Debit").Value = Val(GLTrnSet.Fields("Debit").Value & "") + rectotal
                            GLTrnSet.Fields("GLStatus").Value = "GLC"
                            GLTrnSet.Fields("ExchangeRate").Value = exrate
                            GLTrnSet.Fields("Batch").Value = GLBatchNo
                            GLTrnSet.Fields("TransID").Value = stRecs
                            If UpdateRec(GLTrnSet) = False Then Throw New Exception(errorMessage)
                            PostGraph(Trim(GLCTRLInfoSet.Fields("StockVarCtrl").Value & ""), CDate(rs.Fields("DueDate").Value), "Jnl", Val(rectotal), EntryType.Debit)

                            postLines = AddGLPost(postLines, Trim(GLCTRLInfoSet.Fields("StockVarCtrl").Value & ""))
                            '--------------------CODE---------------------------------------------------------------------------------------------------------------------------
                            GLTrnSet.Seek("=", glType & Format(rs.Fields("DueDate").Value, "ddMMyy"), Trim(GLCTRLInfoSet.Fields("PurchCtrl").Value & ""))
                            If GLTrnSet.NoMatch Then
                                If AddNewRec(GLTrnSet) = False Then Throw New Exception(errorMessage)
                                stRecs += 1
                            Else
                                If GLTrnSet.Fields("Exported").Value = True Then
                                    If AddNewRec(GLTrnSet) = False Then Throw New Exception(errorMessage)
                                    stRecs += 1
                                Else
                                    If EditRec(GLTrnSet) = False Then Throw New Exception(errorMessage)
                                    stRecs = Val(GLTrnSet.Fields("TransID").Value & "")
                                End If
                            End If

                            GLTrnSet.Fields("GLCode").Value = Trim(GLCTRLInfoSet.Fields("PurchCtrl").Value & "")
                            GLTrnSet.Fields("DueDate").Value = rs.Fields("DueDate")
                            GLTrnSet.Fields("Date").Value = rs.Fields("DueDate")
                            GLTrnSet.Fields("ID").Value = glType & Format(GLTrnSet.Fields("DueDate").Value, "ddMMyy")
                            GLTrnSet.Fields("TrnType").Value = "GJ"
                            GLTrnSet.Fields("Reference").Value = typeOfSale
                            GLTrnSet.Fields("Credit").Value = Val(GLTrnSet.Fields("Credit").Value & "") + rectotal
                            GLTrnSet.Fields("GLStatus").Value = "GLC"
                            GLTrnSet.Fields("ExchangeRate").Value = exrate
                            GLTrnSet.Fields("Batch").Value = GLBatchNo
                            GLTrnSet.Fields("TransID").Value = stRecs
                            If UpdateRec(GLTrnSet) = False Then Throw New Exception(errorMessage)
                            PostGraph(Trim(GLCTRLInfoSet.Fields("PurchCtrl").Value & ""), CDate(rs.Fields("DueDate").Value), "Jnl", Val(rectotal), EntryType.Credit)
                            postLines = AddGLPost(postLines, Trim(GLCTRLInfoSet.Fields("PurchCtrl").Value & ""))
                        End If
                    End If


                    ' Rewriting Reference to 'STOCKTAKE' and GLStatus to 'GLC' drops the line out
                    ' of the selection, so a rerun after "POSTAGAIN" starts at the first unposted
                    ' line. GLBatch records the batch its journal was written under.
                    If EditRec(rs) = False Then Throw New Exception(errorMessage)
                    rs.Fields("Reference").Value = "STOCKTAKE"
                    rs.Fields("GLStatus").Value = "GLC"
                    rs.Fields("GLBatch").Value = GLBatchNo
                    If UpdateRec(rs) = False Then Throw New Exception(errorMessage)
                    rs.MoveNext()
                Loop
                ' The commit comes only after every selected line has been posted and marked. Any
                ' AddNewRec, EditRec or UpdateRec that fails throws, and the whole run is undone.
                DBEngine.CommitTrans()
                DBBeginTrans = False


                rs.Close()
                rs = Nothing

                ' postLines holds each GL code touched, and only runs given a trnid rebalance
                ' those codes here.
                If trnid > "" Then
                    GLBalance(dbLocation, postLines, True)
                End If

            Else
                rs.Close()
                rs = Nothing
            End If
            Dim result As String
            ' overmax is set only on a capped run without trnid that reached the extra row.
            If overmax Then
                result = "POSTAGAIN"
            Else
                result = "Success"
            End If
            Return result

        Catch ex As Exception
            ' Logs under the class and method name and rolls back if the transaction is still
            ' open. It returns the message with a leading "!" so callers can tell it from
            ' "Success" and "POSTAGAIN", while errorMessage keeps the plain text.
            PBS.LogError(Me.GetType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message)
            If DBBeginTrans Then DBEngine.Rollback()
            DBBeginTrans = False
            closeRS(rs)
            errorMessage = ex.Message
            Return "!" & errorMessage

        End Try
    End Function

End Class
