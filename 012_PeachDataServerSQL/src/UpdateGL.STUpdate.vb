' Posts pending stocktake adjustments from the stock transaction table into the general ledger as
' journal entries. STUpdate reads every Stktrans row still tagged 'STOCKTAKE+' with GLStatus 'PBS'
' and converts its Nett value by the exchange rate. For each row it adds matching debit and credit
' amounts to GLTrnSet lines keyed by journal ID and account, reusing a line that has not been
' exported yet. All writes made while looping over the rows run inside one DBEngine transaction,
' and each source row is then retagged so a later call skips it. The result is "Success", an empty
' string on a cash-basis ledger, or the error text prefixed with "!".
Imports Microsoft.Office.Interop
Imports System.Web
Partial Class UpdateGL

    ''' <summary>
    ''' Every Nett value is multiplied by exrate before posting. trnid is only tested for being
    ''' non-empty, which triggers the GLBalance call after commit. The function returns "Success"
    ''' even when no rows were pending.
    ''' </summary>
    Public Function STUpdate(ByVal exrate As Single, Optional ByVal trnid As String = "") As String


        Dim glstring As String
        Dim STNettAmt As Double
        glstring = ""
        STNettAmt = 0

        ' Cash-basis ledgers get no stocktake journals: the function returns an empty string, not
        ' "Success", and reads or writes no transaction rows.
        If Pbsinfoset.Fields("GLCashBasis").Value = True Then
            STUpdate = ""
            Exit Function
        End If
        Dim STGrnGLCode, STGrnGLDiv, STGrnReference, STGrnTransID As String
        Dim STGrnBatchNo As Double

        STGrnGLCode = ""
        STGrnGLDiv = ""
        STGrnBatchNo = 0






        ' Starts as Nothing so the Finally block can tell whether a recordset was opened.
        Dim STrans As Access.Dao.Recordset = Nothing
        Try
            ' Only rows still tagged 'STOCKTAKE+' and not yet posted (GLStatus 'PBS') are picked.
            ' The loop retags each processed row, and that retagging is what stops a second call
            ' from posting it again.
            strSQL = "Select * from Stktrans " _
            & "where Reference = 'STOCKTAKE+' and GLStatus='PBS' order by DueDate ASC"

            ' The Businfoset flag decides whether Stktrans is read from Pbodb or Pbsdb.
            Activated999 = Businfoset.Fields("Activated999").Value
            If Activated999 = True Then
                STrans = Pbodb.OpenRecordset(strSQL)
            Else
                STrans = Pbsdb.OpenRecordset(strSQL)
            End If


            ' With no pending rows, no transaction is opened and the function still returns
            ' "Success".
            If STrans.RecordCount > 0 Then
                ' One transaction covers every ledger write and source-row update in the loop, so
                ' an exception part way through is rolled back rather than leaving half-posted
                ' journals. DBBeginTrans tells the Catch block that a rollback is due.
                DBEngine.BeginTrans()
                DBBeginTrans = True
                STrans.MoveFirst()
                While STrans.EOF = False
                    ' Appending "" lets Val read a Null Nett as 0. Example: Nett 150 at exrate 1.2
                    ' gives about 180.
                    STNettAmt = Val(STrans.Fields("Nett").Value & "") * exrate
                    ' A converted amount beyond ±9,999,999 is zeroed, not rejected, so the row is
                    ' still posted and retagged with a zero amount. Example: Nett 20,000,000 at
                    ' rate 1 becomes 0.
                    If Math.Abs(STNettAmt) > 9999999 Then
                        STNettAmt = 0
                    End If
                    ' A row with its own GLCode is a transfer under prefix GJK: that account takes
                    ' the debit leg and stock control the credit leg, with the amount negated. For
                    ' example, 180 becomes -180, so the debit column of the GLCode line grows by
                    ' -180. Without a GLCode, stock control takes the debit and stock variance the
                    ' credit at the positive amount, under prefix GJX.
                    If Trim(STrans.Fields("GLCode").Value & "") > "" Then
                        STGrnGLCode = Trim(STrans.Fields("GLCode").Value & "")
                        STGrnGLDiv = SetGLDiv(GLCTRLInfoSet.Fields("StockCtrl").Value & "")
                        STGrnReference = "Daily Stocktake Tfr "
                        STGrnTransID = "GJK"
                        STNettAmt = STNettAmt * -1
                    Else
                        STGrnGLCode = SetGLDiv(GLCTRLInfoSet.Fields("StockCtrl").Value & "")
                        STGrnGLDiv = SetGLDiv(GLCTRLInfoSet.Fields("StockVarCtrl").Value & "")
                        STGrnReference = "Daily Stocktake "
                        STGrnTransID = "GJX"

                    End If
                    ' glstring collects the accounts touched, through AddGLPost, for the GLBalance
                    ' call after commit.
                    glstring = AddGLPost(glstring, STGrnGLCode)
                    glstring = AddGLPost(glstring, STGrnGLDiv)

                    ' The lookup key is the journal ID plus the account. The ID is the prefix
                    ' followed by the due date as ddMMyy, so stocktake rows of one kind that share
                    ' a due date accumulate into one line per account.
                    GLTrnSet.Seek("=", STGrnTransID & Format(STrans.Fields("DueDate").Value, "ddMMyy"), STGrnGLCode)

                    ' A new line is created when none exists or the existing one was already
                    ' exported. Only then is the batch counter in GLInfoSet bumped and stored, and
                    ' the local TransID counter advanced. An unexported line is reopened instead,
                    ' and its Batch and TransID are reused, so later amounts join the same batch.
                    If GLTrnSet.NoMatch Then
                        AddNewRec(GLTrnSet)
                        STGrnBatchNo = STGrnBatchNo + 1
                        EditRec(GLInfoSet)
                        GLBatchNo = Val(GLInfoSet.Fields("BatchNo").Value & "") + 1
                        GLInfoSet.Fields("BatchNo").Value = GLBatchNo
                        UpdateRec(GLInfoSet)
                    Else
                        If GLTrnSet.Fields("Exported").Value = True Then
                            AddNewRec(GLTrnSet)
                            STGrnBatchNo = STGrnBatchNo + 1
                            EditRec(GLInfoSet)
                            GLBatchNo = Val(GLInfoSet.Fields("BatchNo").Value & "") + 1
                            GLInfoSet.Fields("BatchNo").Value = GLBatchNo
                            UpdateRec(GLInfoSet)
                        Else
                            EditRec(GLTrnSet)
                            GLBatchNo = Val(GLTrnSet.Fields("Batch").Value & "")
                            STGrnBatchNo = Val(GLTrnSet.Fields("TransID").Value & "")
                        End If
                    End If

                    GLTrnSet.Fields("GLCode").Value = STGrnGLCode
                    GLTrnSet.Fields("DueDate").Value = STrans.Fields("DueDate")
                    GLTrnSet.Fields("Date").Value = STrans.Fields("DueDate")
                    GLTrnSet.Fields("ID").Value = STGrnTransID & Format(GLTrnSet.Fields("DueDate").Value, "ddMMyy")
                    GLTrnSet.Fields("TrnType").Value = "GJ"
                    GLTrnSet.Fields("Reference").Value = STGrnReference
                    ' The debit is added to rather than replaced, since the line may already hold
                    ' amounts from earlier rows with the same date. A new record starts from Null,
                    ' which Val reads as 0.
                    GLTrnSet.Fields("Debit").Value = Val(GLTrnSet.Fields("Debit").Value & "") + STNettAmt
                    GLTrnSet.Fields("GLStatus").Value = "GLC"
                    GLTrnSet.Fields("ExchangeRate").Value = exrate
                    GLTrnSet.Fields("Batch").Value = GLBatchNo
                    GLTrnSet.Fields("TransID").Value = STGrnBatchNo
                    UpdateRec(GLTrnSet)
                    ' The last argument is -1 for every debit leg and 0 for every credit leg.
                    PostGraph(STGrnGLCode, STrans.Fields("DueDate").Value, "Jnl", Val(STNettAmt), -1)

                    glstring = AddGLPost(glstring, STGrnGLCode)


                    ' The credit leg looks up its own line but never allocates a batch number. It
                    ' takes GLBatchNo from the debit leg, so both sides of the pair carry the same
                    ' Batch.
                    GLTrnSet.Seek("=", STGrnTransID & Format(STrans.Fields("DueDate").Value, "ddMMyy"), STGrnGLDiv)

                    If GLTrnSet.NoMatch Then
                        AddNewRec(GLTrnSet)
                        STGrnBatchNo = STGrnBatchNo + 1

                    Else
                        If GLTrnSet.Fields("Exported").Value = True Then
                            AddNewRec(GLTrnSet)
                            STGrnBatchNo = STGrnBatchNo + 1
                        Else
                            EditRec(GLTrnSet)
                            STGrnBatchNo = Val(GLTrnSet.Fields("TransID").Value & "")
                        End If
                    End If
                    GLTrnSet.Fields("GLCode").Value = STGrnGLDiv
                    GLTrnSet.Fields("DueDate").Value = STrans.Fields("DueDate")
                    GLTrnSet.Fields("Date").Value = STrans.Fields("DueDate")
                    GLTrnSet.Fields("ID").Value = STGrnTransID & Format(GLTrnSet.Fields("DueDate").Value, "ddMMyy")
                    GLTrnSet.Fields("TrnType").Value = "GJ"
                    GLTrnSet.Fields("Reference").Value = STGrnReference
                    GLTrnSet.Fields("Credit").Value = Val(GLTrnSet.Fields("Credit").Value & "") + STNettAmt
                    GLTrnSet.Fields("GLStatus").Value = "GLC"
                    GLTrnSet.Fields("ExchangeRate").Value = exrate
                    GLTrnSet.Fields("Batch").Value = GLBatchNo
                    GLTrnSet.Fields("TransID").Value = STGrnBatchNo
                    UpdateRec(GLTrnSet)
                    PostGraph(STGrnGLDiv, STrans.Fields("DueDate").Value, "Jnl", Val(STNettAmt), 0)

                    glstring = AddGLPost(glstring, STGrnGLDiv)

                    ' Transfers get a second pair, debiting stock variance and crediting purchases
                    ' control, only when the trimmed purchases and stock control codes differ.
                    ' These codes are used as stored, not passed through SetGLDiv, and the amount
                    ' is the already negated one.
                    If Trim(STrans.Fields("GLCode").Value & "") > "" Then
                        If Trim(GLCTRLInfoSet.Fields("PurchCtrl").Value & "") <> Trim(GLCTRLInfoSet.Fields("StockCtrl").Value & "") Then

                            GLTrnSet.Seek("=", STGrnTransID & Format(STrans.Fields("DueDate").Value, "ddMMyy"), Trim(GLCTRLInfoSet.Fields("StockVarCtrl").Value & ""))

                            If GLTrnSet.NoMatch Then
                                AddNewRec(GLTrnSet)
                                STGrnBatchNo = STGrnBatchNo + 1

                            Else
                                If GLTrnSet.Fields("Exported").Value = True Then
                                    AddNewRec(GLTrnSet)
                                    STGrnBatchNo = STGrnBatchNo + 1
                                Else
                                    EditRec(GLTrnSet)
                                    STGrnBatchNo = Val(GLTrnSet.Fields("TransID").Value & "")
                                End If
                            End If
                            GLTrnSet.Fields("GLCode").Value = Trim(GLCTRLInfoSet.Fields("StockVarCtrl").Value & "")
                            GLTrnSet.Fields("DueDate").Value = STrans.Fields("DueDate")
                            GLTrnSet.Fields("Date").Value = STrans.Fields("DueDate")
                            GLTrnSet.Fields("ID").Value = STGrnTransID & Format(GLTrnSet.Fields("DueDate").Value, "ddMMyy")
                            GLTrnSet.Fields("TrnType").Value = "GJ"
                            GLTrnSet.Fields("Reference").Value = STGrnReference
                            GLTrnSet.Fields("Debit").Value = Val(GLTrnSet.Fields("Debit").Value & "") + STNettAmt
                            GLTrnSet.Fields("GLStatus").Value = "GLC"
                            GLTrnSet.Fields("ExchangeRate").Value = exrate
                            GLTrnSet.Fields("Batch").Value = GLBatchNo
                            GLTrnSet.Fields("TransID").Value = STGrnBatchNo
                            UpdateRec(GLTrnSet)
                            PostGraph(Trim(GLCTRLInfoSet.Fields("StockVarCtrl").Value & ""), STrans.Fields("DueDate").Value, "Jnl", Val(STNettAmt), -1)

                            glstring = AddGLPost(glstring, Trim(GLCTRLInfoSet.Fields("StockVarCtrl").Value & ""))


                            GLTrnSet.Seek("=", STGrnTransID & Format(STrans.Fields("DueDate").Value, "ddMMyy"), Trim(GLCTRLInfoSet.Fields("PurchCtrl").Value & ""))

                            If GLTrnSet.NoMatch Then
                                AddNewRec(GLTrnSet)
                                STGrnBatchNo = STGrnBatchNo + 1

                            Else
                                If GLTrnSet.Fields("Exported").Value = True Then
                                    AddNewRec(GLTrnSet)
                                    STGrnBatchNo = STGrnBatchNo + 1
                                Else
                                    EditRec(GLTrnSet)
                                    STGrnBatchNo = Val(GLTrnSet.Fields("TransID").Value & "")
                                End If
                            End If
                            GLTrnSet.Fields("GLCode").Value = Trim(GLCTRLInfoSet.Fields("PurchCtrl").Value & "")
                            GLTrnSet.Fields("DueDate").Value = STrans.Fields("DueDate")
                            GLTrnSet.Fields("Date").Value = STrans.Fields("DueDate")
                            GLTrnSet.Fields("ID").Value = STGrnTransID & Format(GLTrnSet.Fields("DueDate").Value, "ddMMyy")
                            GLTrnSet.Fields("TrnType").Value = "GJ"
                            GLTrnSet.Fields("Reference").Value = STGrnReference
                            GLTrnSet.Fields("Credit").Value = Val(GLTrnSet.Fields("Credit").Value & "") + STNettAmt
                            GLTrnSet.Fields("GLStatus").Value = "GLC"
                            GLTrnSet.Fields("ExchangeRate").Value = exrate
                            GLTrnSet.Fields("Batch").Value = GLBatchNo
                            GLTrnSet.Fields("TransID").Value = STGrnBatchNo
                            UpdateRec(GLTrnSet)
                            PostGraph(Trim(GLCTRLInfoSet.Fields("PurchCtrl").Value & ""), STrans.Fields("DueDate").Value, "Jnl", Val(STNettAmt), 0)

                            glstring = AddGLPost(glstring, Trim(GLCTRLInfoSet.Fields("PurchCtrl").Value & ""))


                        End If
                    End If

                    ' Changing Reference from 'STOCKTAKE+' takes the row out of the selection
                    ' filter. GLBatch records the batch set by the first debit leg for this row.
                    EditRec(STrans)
                    STrans.Fields("Reference").Value = "STOCKTAKE"
                    STrans.Fields("GLStatus").Value = "GLC"
                    STrans.Fields("GLBatch").Value = GLBatchNo
                    UpdateRec(STrans)

                    STrans.MoveNext()

                End While
                ' Cleared once the commit succeeds, so the error handler does not call Rollback on
                ' committed work.
                DBEngine.CommitTrans()
                DBBeginTrans = False
                STrans.Close()
                ' Cleared after closing so the Finally block does not close the recordset a second
                ' time.
                STrans = Nothing
                ' GLBalance runs only when a trnid was passed, after the commit, over the accounts
                ' collected in glstring.
                If trnid > "" Then
                    GLBalance(dbLocation, glstring, True)
                End If

            End If


            STUpdate = "Success"
        Catch ex As Exception
            LogError(Me.GetType().Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message)
            ' Rolls back only if the transaction was begun and not yet committed, then clears the
            ' flag for later calls.
            If DBBeginTrans = True Then DBEngine.Rollback()
            DBBeginTrans = False
            errorMessage = ex.Message
            ' The leading "!" lets callers tell a failure from "Success" or the cash-basis empty
            ' string.
            STUpdate = "!" & errorMessage
        Finally
            ' Closes a recordset left open when no rows were found or when an exception
            ' interrupted the loop.
            If STrans IsNot Nothing Then STrans.Close()
        End Try

    End Function


End Class
