' Posts daily kit-manufacturing labour rows from Stktrans to the general ledger as journal lines,
' unless the ledger runs on a cash basis. Each pending row's Nett, converted by the exchange rate,
' is debited to the stock control code and credited to the stock variance control code in
' GLTrnSet. A second debit/credit pair is added when the row carries a GL code and the purchase
' and stock control codes differ. All ledger and Stktrans writes share one DBEngine transaction,
' tracked by the shared DBBeginTrans flag, and any failure rolls the whole run back. Batch numbers
' come from GLInfoSet, GL codes from GLCTRLInfoSet, and the error text is kept in the shared
' errorMessage.
Imports QuasaNo.PBS
Imports QuasaNo.Common
Partial Class UpdateGL

    ''' <summary>
    ''' Returns "Success" after a run, even when nothing is pending, "!" plus the error text on
    ''' failure, and "" when cash basis skips posting; exrate scales every amount, and only a
    ''' non-empty trnid triggers the balance step.
    ''' </summary>
    Public Function KMUpdate(exrate As Single, Optional trnid As String = "") As String
        Dim TrnNo As Double, Total As Double
        Dim glDebit As String, glCredit As String, glTotal As String = "", Description As String, GLID As String
        Dim CreditSet As Microsoft.Office.Interop.Access.Dao.Recordset = Nothing
        KMUpdate = ""
        ' Under cash basis no accrual journals are written, so the function leaves with the empty
        ' result set above.
        If Pbsinfoset.Fields("GLCashBasis").Value = True Then Exit Function
        glTotal = ""
        Total = 0
        TrnNo = 0
        Try
            ' In Access SQL the * in "KM*" is the wildcard, and GLStatus='PBS' selects only rows
            ' not yet posted, because each posted row is switched to GLC below.
            strSQL = "Select * from Stktrans where ID like 'KM*' and enteredfrom ='KM' and GLStatus='PBS' order by DueDate ASC"
            Activated999 = Businfoset.Fields("Activated999").Value
            If Activated999 Then CreditSet = Pbodb.OpenRecordset(strSQL) Else CreditSet = Pbsdb.OpenRecordset(strSQL)
            ' An empty result starts no transaction and still returns "Success".
            If CreditSet.RecordCount > 0 Then
                DBEngine.BeginTrans()
                ' The flag lets the Catch block roll back only when a transaction is actually
                ' open.
                DBBeginTrans = True
                CreditSet.MoveFirst()
                While Not CreditSet.EOF
                    ' Val of the field plus "" turns Null into 0; for example, a Nett of 125.5 at
                    ' exrate 2 gives a Total of 251.
                    Total = Val(CreditSet.Fields("Nett").Value & "") * exrate
                    ' Amounts beyond plus or minus 9,999,999 are posted as zero: a Nett of
                    ' 6,000,000 at rate 2 gives 12,000,000, so Total becomes 0, yet the row is
                    ' still marked GLC.
                    If Math.Abs(Total) > 9999999 Then Total = 0
                    glDebit = SetGLDiv(GLCTRLInfoSet.Fields("StockCtrl").Value & "")
                    glCredit = SetGLDiv(GLCTRLInfoSet.Fields("StockVarCtrl").Value & "")
                    Description = "Daily KitMfg Labour "
                    GLID = "GJM"
                    ' The index key is "GJM" plus the due date as ddMMyy and a GL code, so all
                    ' rows due on the same day add into a single journal line per account.
                    GLTrnSet.Seek("=", GLID & Format(CreditSet.Fields("DueDate").Value, "ddMMyy"), glDebit)
                    ' A new debit line gets the next TrnNo and a new batch; for example, a stored
                    ' BatchNo of 41 becomes 42, is saved back to GLInfoSet, and is used for every
                    ' line this row posts.
                    If GLTrnSet.NoMatch Then
                        If AddNewRec(GLTrnSet) = False Then Throw New System.Exception(errorMessage)
                        TrnNo += 1
                        If EditRec(GLInfoSet) = False Then Throw New System.Exception(errorMessage)
                        GLBatchNo = Val(GLInfoSet.Fields("BatchNo").Value & "") + 1
                        GLInfoSet.Fields("BatchNo").Value = GLBatchNo
                        If UpdateRec(GLInfoSet) = False Then Throw New System.Exception(errorMessage)
                    Else
                        ' An exported line is left untouched, and a fresh line with a new batch is
                        ' added instead.
                        If GLTrnSet.Fields("Exported").Value = True Then
                            If AddNewRec(GLTrnSet) = False Then Throw New System.Exception(errorMessage)
                            TrnNo += 1
                            If EditRec(GLInfoSet) = False Then Throw New System.Exception(errorMessage)
                            GLBatchNo = Val(GLInfoSet.Fields("BatchNo").Value & "") + 1
                            GLInfoSet.Fields("BatchNo").Value = GLBatchNo
                            If UpdateRec(GLInfoSet) = False Then Throw New System.Exception(errorMessage)
                        Else
                            ' An unexported line is edited in place and keeps its existing batch
                            ' number.
                            If EditRec(GLTrnSet) = False Then Throw New System.Exception(errorMessage)
                            GLBatchNo = Val(GLTrnSet.Fields("Batch").Value & "")
                            TrnNo = Val(GLInfoSet.Fields("TransID").Value & "")
                        End If
                    End If
                    GLTrnSet.Fields("GLCode").Value = glDebit
                    GLTrnSet.Fields("DueDate").Value = CreditSet.Fields("DueDate")
                    GLTrnSet.Fields("Date").Value = CreditSet.Fields("DueDate")
                    GLTrnSet.Fields("ID").Value = GLID & Format(GLTrnSet.Fields("DueDate").Value, "ddMMyy")
                    GLTrnSet.Fields("TrnType").Value = "GJ"
                    GLTrnSet.Fields("Reference").Value = Description
                    ' Debit accumulates: an existing 100 plus a Total of 251 stores 351. A new
                    ' record's empty field reads as 0 through Val.
                    GLTrnSet.Fields("Debit").Value = Val(GLTrnSet.Fields("Debit").Value & "") + Total
                    GLTrnSet.Fields("GLStatus").Value = "GLC"
                    GLTrnSet.Fields("ExchangeRate").Value = exrate
                    GLTrnSet.Fields("Batch").Value = GLBatchNo
                    GLTrnSet.Fields("TransID").Value = TrnNo
                    If UpdateRec(GLTrnSet) = False Then Throw New System.Exception(errorMessage)

                    ' In this method the last PostGraph argument is -1 on each debit posting and 0
                    ' on each credit posting.
                    PostGraph(glDebit, CreditSet.Fields("DueDate").Value, "Jnl", Val(Total), -1)
                    ' glTotal collects every GL code touched in this run, to pass to GLBalance
                    ' after the commit.
                    glTotal = AddGLPost(glTotal, glDebit)
                    ' The credit leg never advances the batch number, so it carries the GLBatchNo
                    ' set by the debit leg of the same row.
                    GLTrnSet.Seek("=", GLID & Format(CreditSet.Fields("DueDate").Value, "ddMMyy"), glCredit)
                    If GLTrnSet.NoMatch Then
                        If AddNewRec(GLTrnSet) = False Then Throw New System.Exception(errorMessage)
                        TrnNo += 1
                    Else
                        If GLTrnSet.Fields("Exported").Value = True Then
                            If AddNewRec(GLTrnSet) = False Then Throw New System.Exception(errorMessage)
                            TrnNo += 1
                        Else
                            If EditRec(GLTrnSet) = False Then Throw New System.Exception(errorMessage)
                            TrnNo = Val(GLInfoSet.Fields("TransID").Value & "")
                        End If
                    End If
                    GLTrnSet.Fields("GLCode").Value = glCredit
                    GLTrnSet.Fields("DueDate").Value = CreditSet.Fields("DueDate")
                    GLTrnSet.Fields("Date").Value = CreditSet.Fields("DueDate")
                    GLTrnSet.Fields("ID").Value = GLID & Format(GLTrnSet.Fields("DueDate").Value, "ddMMyy")
                    GLTrnSet.Fields("TrnType").Value = "GJ"
                    GLTrnSet.Fields("Reference").Value = Description
                    ' Adding the same Total that went to the debit leg keeps each row's journal
                    ' balanced.
                    GLTrnSet.Fields("Credit").Value = Val(GLTrnSet.Fields("Credit").Value & "") + Total
                    GLTrnSet.Fields("GLStatus").Value = "GLC"
                    GLTrnSet.Fields("ExchangeRate").Value = exrate
                    GLTrnSet.Fields("Batch").Value = GLBatchNo
                    GLTrnSet.Fields("TransID").Value = TrnNo
                    If UpdateRec(GLTrnSet) = False Then Throw New System.Exception(errorMessage)
                    PostGraph(glCredit, CreditSet.Fields("DueDate").Value, "Jnl", Val(Total), 0)
                    glTotal = AddGLPost(glTotal, glCredit)
                    ' The extra pair applies only when the source row has a non-blank GLCode and
                    ' the trimmed purchase and stock control codes differ; these codes are trimmed
                    ' but not passed through SetGLDiv.
                    If Trim(CStr(CreditSet.Fields("GLCode").Value & "")) > "" Then
                        If Trim(GLCTRLInfoSet.Fields("PurchCtrl").Value & "") <> Trim(GLCTRLInfoSet.Fields("StockCtrl").Value & "") Then
                            ' The extra debit goes to the stock variance control code, using the
                            ' same date-keyed lookup and exported-line rule as above.
                            GLTrnSet.Seek("=", GLID & Format(CreditSet.Fields("DueDate").Value, "ddMMyy"), Trim(GLCTRLInfoSet.Fields("StockVarCtrl").Value & ""))
                            If GLTrnSet.NoMatch Then
                                If AddNewRec(GLTrnSet) = False Then Throw New System.Exception(errorMessage)
                                TrnNo += 1
                            Else
                                If GLTrnSet.Fields("Exported").Value = True Then
                                    If AddNewRec(GLTrnSet) = False Then Throw New System.Exception(errorMessage)
                                    TrnNo += 1
                                Else
                                    If EditRec(GLTrnSet) = False Then Throw New System.Exception(errorMessage)
                                    TrnNo = Val(GLInfoSet.Fields("TransID").Value & "")
                                End If
                            End If
                            GLTrnSet.Fields("GLCode").Value = Trim(GLCTRLInfoSet.Fields("StockVarCtrl").Value & "")
                            GLTrnSet.Fields("DueDate").Value = CreditSet.Fields("DueDate")
                            GLTrnSet.Fields("Date").Value = CreditSet.Fields("DueDate")
                            GLTrnSet.Fields("ID").Value = GLID & Format(GLTrnSet.Fields("DueDate").Value, "ddMMyy")
                            GLTrnSet.Fields("TrnType").Value = "GJ"
                            GLTrnSet.Fields("Reference").Value = Description
                            ' As before, the amount is added to any Debit already stored on a
                            ' matching unexported line.
                            GLTrnSet.Fields("Debit").Value = Val(GLTrnSet.Fields("Debit").Value & "") + Total
                            GLTrnSet.Fields("GLStatus").Value = "GLC"
                            GLTrnSet.Fields("ExchangeRate").Value = exrate
                            GLTrnSet.Fields("Batch").Value = GLBatchNo
                            GLTrnSet.Fields("TransID").Value = TrnNo
                            If UpdateRec(GLTrnSet) = False Then Throw New System.Exception(errorMessage)
                            PostGraph(Trim(GLCTRLInfoSet.Fields("StockVarCtrl").Value & ""),
                                      CreditSet.Fields("DueDate").Value, "Jnl", Val(Total), -1)
                            glTotal = AddGLPost(glTotal, Trim(GLCTRLInfoSet.Fields("StockVarCtrl").Value & ""))
                            ' The matching credit for the extra pair goes to the purchase control
                            ' code.
                            GLTrnSet.Seek("=", GLID & Format(CreditSet.Fields("DueDate").Value, "ddMMyy"), Trim(GLCTRLInfoSet.Fields("PurchCtrl").Value & ""))
                            If GLTrnSet.NoMatch Then
                                If AddNewRec(GLTrnSet) = False Then Throw New System.Exception(errorMessage)
                                TrnNo += 1
                            Else
                                If GLTrnSet.Fields("Exported").Value = True Then
                                    If AddNewRec(GLTrnSet) = False Then Throw New System.Exception(errorMessage)
                                    TrnNo += 1
                                Else
                                    If EditRec(GLTrnSet) = False Then Throw New System.Exception(errorMessage)
                                    TrnNo = Val(GLInfoSet.Fields("TransID").Value & "")
                                End If
                            End If
                            GLTrnSet.Fields("GLCode").Value = Trim(GLCTRLInfoSet.Fields("PurchCtrl").Value & "")
                            GLTrnSet.Fields("DueDate").Value = CreditSet.Fields("DueDate")
                            GLTrnSet.Fields("Date").Value = CreditSet.Fields("DueDate")
                            GLTrnSet.Fields("ID").Value = GLID & Format(GLTrnSet.Fields("DueDate").Value, "ddMMyy")
                            GLTrnSet.Fields("TrnType").Value = "GJ"
                            GLTrnSet.Fields("Reference").Value = Description
                            ' This credit equals the extra debit above, so the extra pair also
                            ' balances.
                            GLTrnSet.Fields("Credit").Value = Val(GLTrnSet.Fields("Credit").Value & "") + Total
                            GLTrnSet.Fields("GLStatus").Value = "GLC"
                            GLTrnSet.Fields("ExchangeRate").Value = exrate
                            GLTrnSet.Fields("Batch").Value = GLBatchNo
                            GLTrnSet.Fields("TransID").Value = TrnNo
                            If UpdateRec(GLTrnSet) = False Then Throw New System.Exception(errorMessage)
                            PostGraph(Trim(GLCTRLInfoSet.Fields("PurchCtrl").Value & ""),
                                      CreditSet.Fields("DueDate").Value, "Jnl", Val(Total), 0)
                            glTotal = AddGLPost(glTotal, Trim(GLCTRLInfoSet.Fields("PurchCtrl").Value & ""))
                        End If
                    End If

                    ' Marking the source row GLC removes it from the PBS filter on later runs, and
                    ' GLBatch records which batch posted it.
                    If EditRec(CreditSet) = False Then Throw New System.Exception(errorMessage)
                    CreditSet.Fields("GLStatus").Value = "GLC"
                    CreditSet.Fields("GLBatch").Value = GLBatchNo
                    If UpdateRec(CreditSet) = False Then Throw New System.Exception(errorMessage)
                    CreditSet.MoveNext()
                End While
                ' After a successful commit the catch block no longer rolls back. An error in Close
                ' or GLBalance still returns the "!" message.
                DBEngine.CommitTrans()
                ' Cleared right after the commit, so an error in the remaining steps does not
                ' attempt a rollback.
                DBBeginTrans = False
                CreditSet.Close()
                CreditSet = Nothing
                ' The balance step runs only for a non-empty trnid and gets every GL code this run
                ' posted to.
                If trnid > "" Then GLBalance(dbLocation, glTotal, True)
            End If
            KMUpdate = "Success"
        Catch ex As Exception
            ' The log entry names this class and method.
            LogError(Me.GetType().Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message)
            ' Rolling back undoes every GL line, batch number change and Stktrans status change
            ' made in this run.
            If DBBeginTrans = True Then DBEngine.Rollback()
            errorMessage = ex.Message
            ' The "!" prefix tells callers the posting failed, and errorMessage keeps the same
            ' text.
            KMUpdate = "!" & errorMessage
        Finally
            ' This runs on every path; after a successful run CreditSet is already closed and set
            ' to Nothing, so this matters mainly when an error skipped the close.
            closeRS(CreditSet)
        End Try
    End Function
End Class
