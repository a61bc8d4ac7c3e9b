' Posts kit-manufacture labour stock transactions to the general ledger as daily journal lines.
' KMUpdate reads the Stktrans rows still waiting for posting and converts each row's Nett amount
' by the exchange rate. It adds each amount onto GL transaction rows keyed by a daily journal ID
' and ledger code, reusing an unexported row for the same day and code or opening a new one. All
' writes run inside one DBEngine transaction, which is rolled back if an error occurs after it
' starts. Shared class state such as GLTrnSet, GLInfoSet, GLBatchNo and DBBeginTrans carries
' cursors and batch values between the steps.
Imports System.Web
Imports Microsoft.Office.Interop.Access.Dao
Imports Microsoft.Office.Interop.Excel.XlColorIndex
Imports System.Data.SqlClient

Partial Friend Class UpdateGL

#Region "Kit Manufacture Labour Posting"

    ''' <summary>
    ''' Returns "" when the ledger runs on cash basis, "Success" when posting finishes (also when no
    ''' rows qualify), or "!" followed by the error message on failure. exrate multiplies every Nett
    ''' amount; trnid only decides whether GLBalance runs at the end.
    ''' </summary>
    Public Function KMUpdate(ByVal exrate As Single, Optional ByVal trnid As String = "") As String

        ' On a cash-basis ledger no journal is posted and the source rows keep their PBS status.
        If Pbsinfoset("GLCashBasis").Value = True Then
            Return ""
        End If

        ' Collects every ledger code touched, through AddGLPost, so GLBalance can rebalance just
        ' those codes.
        Dim PLTrnID As String = ""
        Dim POLref As String = ""
        Dim Refnr As String
        Dim gldiv As String    ' ledger divsion
        Dim JnlID As String
        ' GL variables
        Dim GLAmount As Double = 0
        ' Goes up by one for each new GL row, but is reloaded from GLInfoSet TransID whenever an
        ' existing unexported row is edited instead.
        Dim PrevTransID As Double = 0
        Dim Presultset As Recordset = Nothing

        Try

            ' The 'KM*' wildcard is Access/DAO syntax. Ordering by DueDate makes each day's
            ' journal lines fill in date order, and the PBS filter keeps rows already posted out
            ' of the set.
            strSQL = "Select * from Stktrans where ID like 'KM*' and enteredfrom ='KM' and GLStatus='PBS' order by DueDate ASC"
            Activated999 = Businfoset("Activated999").Value
            ' The Activated999 setting picks which database holds the stock transactions.
            If Activated999 Then
                Presultset = Pbodb.OpenRecordset(strSQL)
            Else
                Presultset = Pbsdb.OpenRecordset(strSQL)
            End If

            ' With no rows, no transaction starts and the method still returns "Success".
            If Presultset.RecordCount > 0 Then

                ' DBBeginTrans tells the Catch block whether there is a transaction to roll back.
                DBEngine.BeginTrans()
                DBBeginTrans = True

                Presultset.MoveFirst()
                Do While Not Presultset.EOF

                    ' Appending "" makes Val return 0 for a null Nett. For example, Nett 150 at
                    ' exrate 1.2 gives 180.
                    GLAmount = (Val(Presultset("Nett").Value & "") * exrate)
                    ' An amount beyond plus or minus 9,999,999 is posted as zero, yet the source
                    ' row is still marked as posted below.
                    If System.Math.Abs(GLAmount) > 9999999 Then
                        GLAmount = 0
                    End If

                    ' gldiv takes the debit for WIP stock and gldiv2 takes the matching credit to
                    ' stock variance, so each row posts a balanced pair.
                    gldiv = SetGLDiv(GLCTRLInfoSet("StockCtrl").Value & "") ' all labour goes to WIP Stock under the glucode fromm GLCTRLInfoSet
                    Dim gldiv2 = SetGLDiv(GLCTRLInfoSet("StockVarCtrl").Value & "")
                    Refnr = "Daily KitMfg Labour "
                    JnlID = "GJM"
                    ' DEBIT WIP Stock Account
                    GLTrnSet.Seek("=", JnlID & Format(Presultset("DueDate").Value, "ddMMyy"), gldiv)
                    ' The Seek key is "GJM" plus the DueDate as day, month and two-digit year,
                    ' together with the ledger code. No match means a new row and a new batch
                    ' number, taken by raising BatchNo in GLInfoSet.
                    If GLTrnSet.NoMatch Then
                        AddNewRec(GLTrnSet)
                        PrevTransID += 1
                        EditRec(GLInfoSet)
                        GLBatchNo = Val(GLInfoSet("BatchNo").Value & "") + 1
                        GLInfoSet("BatchNo").Value = GLBatchNo
                        UpdateRec(GLInfoSet)
                    Else
                        ' Exported rows are never changed; a fresh row and batch are opened
                        ' instead.
                        If GLTrnSet("Exported").Value = True Then
                            AddNewRec(GLTrnSet)
                            PrevTransID += 1
                            EditRec(GLInfoSet)
                            GLBatchNo = Val(GLInfoSet("BatchNo").Value & "") + 1
                            GLInfoSet("BatchNo").Value = GLBatchNo
                            UpdateRec(GLInfoSet)
                        Else
                            EditRec(GLTrnSet)
                            ' Appending to an unexported line keeps the line's own batch number.
                            GLBatchNo = Val(GLTrnSet("Batch").Value & "") ' record this batch number if in cache
                            ' TransID comes from GLInfoSet, not from the row being edited.
                            PrevTransID = Val(GLInfoSet("TransID").Value & "")
                        End If
                    End If

                    GLTrnSet("GLCode").Value = gldiv
                    GLTrnSet("DueDate").Value = Presultset("DueDate")
                    GLTrnSet("Date").Value = Presultset("DueDate")
                    GLTrnSet("ID").Value = JnlID & Format(GLTrnSet("DueDate").Value, "ddMMyy")
                    GLTrnSet("TrnType").Value = "GJ"
                    GLTrnSet("Reference").Value = Refnr
                    ' Adds to any debit already on the day's row. For example, an existing 200
                    ' plus 180 gives 380.
                    GLTrnSet("Debit").Value = Val(GLTrnSet("Debit").Value & "") + GLAmount
                    GLTrnSet("GLStatus").Value = "GLC"
                    GLTrnSet("ExchangeRate").Value = exrate
                    GLTrnSet("Batch").Value = GLBatchNo
                    GLTrnSet("TransID").Value = PrevTransID
                    UpdateRec(GLTrnSet)

                    ' PostGraph gets -1 on debit postings and 0 on credit postings.
                    PostGraph(gldiv, Presultset("DueDate").Value, "Jnl", Val(GLAmount), -1)
                    PLTrnID = AddGLPost(PLTrnID, gldiv)

                    ' CREDIT Stock Variance Account
                    GLTrnSet.Seek("=", JnlID & Format(Presultset("DueDate").Value, "ddMMyy"), gldiv2)
                    ' The credit side never raises BatchNo. It reuses the GLBatchNo set during the
                    ' debit step, so both sides of the pair carry the same batch.
                    If GLTrnSet.NoMatch Then
                        AddNewRec(GLTrnSet)
                        PrevTransID += 1
                    Else
                        If GLTrnSet("Exported").Value = True Then
                            AddNewRec(GLTrnSet)
                            PrevTransID += 1
                        Else
                            EditRec(GLTrnSet)
                            PrevTransID = Val(GLInfoSet("TransID").Value & "")
                        End If
                    End If

                    GLTrnSet("GLCode").Value = gldiv2
                    GLTrnSet("DueDate").Value = Presultset("DueDate")
                    GLTrnSet("Date").Value = Presultset("DueDate")
                    GLTrnSet("ID").Value = JnlID & Format(GLTrnSet("DueDate").Value, "ddMMyy")
                    GLTrnSet("TrnType").Value = "GJ"
                    GLTrnSet("Reference").Value = Refnr
                    ' Credits build up on the day's variance row in the same way the debits build
                    ' up on the WIP row.
                    GLTrnSet("Credit").Value = Val(GLTrnSet("Credit").Value & "") + GLAmount
                    GLTrnSet("GLStatus").Value = "GLC"
                    GLTrnSet("ExchangeRate").Value = exrate
                    GLTrnSet("Batch").Value = GLBatchNo
                    GLTrnSet("TransID").Value = PrevTransID
                    UpdateRec(GLTrnSet)

                    ' gldiv2 is added to PLTrnID so the later GLBalance call covers the variance
                    ' account too.
                    PostGraph(gldiv2, Presultset("DueDate").Value, "Jnl", Val(GLAmount), 0)
                    PLTrnID = AddGLPost(PLTrnID, gldiv2)

                    ' DEBIT Stock Variance Account when the purchase control account differs from the stock control account
                    If Trim(Presultset("GLCode").Value & "") > "" Then
                        ' The extra pair is posted only when the source row has a GLCode and the
                        ' purchase and stock control accounts differ. These codes are used
                        ' trimmed, without passing through SetGLDiv.
                        If (Trim(GLCTRLInfoSet("PurchCtrl").Value & "") <> Trim(GLCTRLInfoSet("StockCtrl").Value & "")) Then
                            GLTrnSet.Seek("=", JnlID & Format(Presultset("DueDate").Value, "ddMMyy"), Trim(GLCTRLInfoSet("StockVarCtrl").Value & ""))
                            If GLTrnSet.NoMatch Then
                                AddNewRec(GLTrnSet)
                                PrevTransID += 1
                            Else
                                If GLTrnSet("Exported").Value = True Then
                                    AddNewRec(GLTrnSet)
                                    PrevTransID += 1
                                Else
                                    EditRec(GLTrnSet)
                                    PrevTransID = Val(GLInfoSet("TransID").Value & "")
                                End If
                            End If

                            GLTrnSet("GLCode").Value = Trim(GLCTRLInfoSet("StockVarCtrl").Value & "")
                            GLTrnSet("DueDate").Value = Presultset("DueDate")
                            GLTrnSet("Date").Value = Presultset("DueDate")
                            GLTrnSet("ID").Value = JnlID & Format(GLTrnSet("DueDate").Value, "ddMMyy")
                            GLTrnSet("TrnType").Value = "GJ"
                            GLTrnSet("Reference").Value = Refnr
                            ' This debit may land on the same variance row credited above when the
                            ' trimmed StockVarCtrl matches gldiv2, so that row ends up holding
                            ' both a debit and a credit.
                            GLTrnSet("Debit").Value = Val(GLTrnSet("Debit").Value & "") + GLAmount
                            GLTrnSet("GLStatus").Value = "GLC"
                            GLTrnSet("ExchangeRate").Value = exrate
                            GLTrnSet("Batch").Value = GLBatchNo
                            GLTrnSet("TransID").Value = PrevTransID
                            UpdateRec(GLTrnSet)

                            PostGraph(Trim(GLCTRLInfoSet("StockVarCtrl").Value & ""), Presultset("DueDate").Value, "Jnl", Val(GLAmount), -1)
                            PLTrnID = AddGLPost(PLTrnID, Trim(GLCTRLInfoSet("StockVarCtrl").Value & ""))

                            ' CREDIT Purchase Control Account
                            GLTrnSet.Seek("=", JnlID & Format(Presultset("DueDate").Value, "ddMMyy"), Trim(GLCTRLInfoSet("PurchCtrl").Value & ""))
                            If GLTrnSet.NoMatch Then
                                AddNewRec(GLTrnSet)
                                PrevTransID += 1
                            Else
                                If GLTrnSet("Exported").Value = True Then
                                    AddNewRec(GLTrnSet)
                                    PrevTransID += 1
                                Else
                                    EditRec(GLTrnSet)
                                    PrevTransID = Val(GLInfoSet("TransID").Value & "")
                                End If
                            End If

                            ' The purchase control credit balances the extra variance debit. It
                            ' uses the same amount, batch and journal ID.
                            GLTrnSet("GLCode").Value = Trim(GLCTRLInfoSet("PurchCtrl").Value & "")
                            GLTrnSet("DueDate").Value = Presultset("DueDate")
                            GLTrnSet("Date").Value = Presultset("DueDate")
                            GLTrnSet("ID").Value = JnlID & Format(GLTrnSet("DueDate").Value, "ddMMyy")
                            GLTrnSet("TrnType").Value = "GJ"
                            GLTrnSet("Reference").Value = Refnr
                            GLTrnSet("Credit").Value = Val(GLTrnSet("Credit").Value & "") + GLAmount
                            GLTrnSet("GLStatus").Value = "GLC"
                            GLTrnSet("ExchangeRate").Value = exrate
                            GLTrnSet("Batch").Value = GLBatchNo
                            GLTrnSet("TransID").Value = PrevTransID
                            UpdateRec(GLTrnSet)

                            PostGraph(Trim(GLCTRLInfoSet("PurchCtrl").Value & ""), Presultset("DueDate").Value, "Jnl", Val(GLAmount), 0)
                            PLTrnID = AddGLPost(PLTrnID, Trim(GLCTRLInfoSet("PurchCtrl").Value & ""))
                        End If

                    End If

                    ' Marking the row GLC with its batch keeps it out of the next run's PBS query,
                    ' and the status change is committed or rolled back together with the ledger
                    ' rows.
                    EditRec(Presultset)
                    Presultset("GLStatus").Value = "GLC"
                    Presultset("GLBatch").Value = GLBatchNo
                    UpdateRec(Presultset)

                    Presultset.MoveNext()

                Loop

                ' Commit happens only after every row is posted, so a failure partway through
                ' leaves nothing applied.
                DBEngine.CommitTrans()
                DBBeginTrans = False
                Presultset.Close()
                Presultset = Nothing

                ' GLBalance runs only for a non-empty trnid, and it receives the accumulated
                ' ledger codes.
                If trnid > "" Then '  this call for individual transaction does not go via the GLTransNextNo procedure
                    GLBalance(dbLocation, PLTrnID, True)
                End If
            End If

            Return "Success"

        Catch Excep As Exception
            LogError(Me.GetType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name, Excep.Message)
            ' Rollback happens only when DBBeginTrans shows an open transaction. Callers detect
            ' failure from the leading "!".
            If DBBeginTrans = True Then DBEngine.Rollback()
            errorMessage = Excep.Message
            Return "!" & errorMessage
        Finally
            ' After success Presultset is already Nothing, so the recordset is closed here only on
            ' the error path or when no rows were found.
            If Presultset IsNot Nothing Then Presultset.Close()
        End Try

    End Function

#End Region

End Class
