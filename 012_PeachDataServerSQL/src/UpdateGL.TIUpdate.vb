' Posts one daily transfer record from PbsSet into the general ledger as journal rows in GLTrnSet,
' all inside one DBEngine transaction. Each component (net amount, labour, GST, freight, debtor
' total, stock cost, NSCOGS and stock) goes through the same steps. It seeks a row keyed by a
' journal ID built from the due date and a GL code, then adds a new row or reopens an unexported
' one. It adds the converted amount to Credit or Debit, saves the row, calls PostGraph and appends
' the code to AllPostDiv. The source record is then stamped as posted and the transaction
' committed. GLBalance runs afterwards only when a transaction id is supplied.
Imports Microsoft.Office.Interop

Partial Class UpdateGL

    ''' <summary>
    ''' Returns "Success", or "!" followed by the exception message on failure, so callers must test
    ''' the first character. exrate multiplies every amount taken from PbsSet before it is posted.
    ''' trnid is used only to decide whether GLBalance runs after the commit.
    ''' </summary>
    Function TIUpdate(ByVal exrate As Single, Optional ByVal trnid As String = "") As String
        Dim PostDiv As String
        Dim AllPostDiv As String = ""
        Dim LabourTot As Double
        ' Local counter for TransID values. It starts at 0 on each call, so the first new row gets
        ' 1 unless an earlier reopened row has reloaded the counter from GLInfoSet.
        Dim GLtransID As Double = 0
        Dim ReturnValue As String
        ' DBBeginTrans is not declared in this method. The Catch block reads it to decide whether
        ' a rollback is still possible, so it must be set here before any row is touched.
        DBEngine.BeginTrans() : DBBeginTrans = True
        Try

            'GST & Labour & Freight
            PostDiv = SetGLDiv(Trim(GLCTRLInfoSet.Fields("PurchCtrl").Value & ""))
            'Ar Post
            GLTrnSet.Seek("=", "GJT" + Format(PbsSet.Fields("DueDate").Value, "ddMMyy"), PostDiv)
            ' The seek matches the current index on two keys: the journal ID ("GJT" plus the due
            ' date as day, month and two-digit year) and the GL code. All transfers with the same
            ' due date therefore collect into one row per code until that row is exported.
            If GLTrnSet.NoMatch Then
                AddNewRec(GLTrnSet)
                GLtransID += 1
                EditRec(GLInfoSet)
                ' Only this first posting allocates a batch number. It reads BatchNo from
                ' GLInfoSet, adds 1 and writes it back, and every later posting in this call
                ' reuses GLBatchNo. A BatchNo of 5 gives batch 6 for the whole transfer.
                GLBatchNo = Val(GLInfoSet.Fields("BatchNo").Value & "") + 1
                GLInfoSet.Fields("BatchNo").Value = GLBatchNo
                UpdateRec(GLInfoSet)
            Else
                ' A row already flagged Exported is never reopened. A second row with the same ID
                ' and code is added, so amounts already exported stay unchanged.
                If GLTrnSet.Fields("Exported").Value = True Then
                    AddNewRec(GLTrnSet)
                    GLtransID += 1
                    EditRec(GLInfoSet)
                    GLBatchNo = Val(GLInfoSet.Fields("BatchNo").Value & "") + 1
                    GLInfoSet.Fields("BatchNo").Value = GLBatchNo
                    UpdateRec(GLInfoSet)
                Else
                    EditRec(GLTrnSet)
                    ' When an unexported row is reopened, the batch number is read without being
                    ' incremented and the TransID counter is taken from GLInfoSet. The later
                    ' postings then count on from that value.
                    GLBatchNo = Val(GLInfoSet.Fields("BatchNo").Value & "")
                    GLtransID = Val(GLInfoSet.Fields("TransID").Value & "")
                End If
            End If
            ' The key fields are written on every path, including reopened rows, so a reopened row
            ' ends up with the same values it was found by.
            GLTrnSet.Fields("GLCode").Value = PostDiv
            GLTrnSet.Fields("DueDate").Value = PbsSet.Fields("DueDate").Value
            GLTrnSet.Fields("FromArea").Value = PbsSet.Fields("Area").Value & ""
            GLTrnSet.Fields("Date").Value = PbsSet.Fields("Date").Value
            GLTrnSet.Fields("EnteredFrom").Value = Trim(PbsSet.Fields("EnteredFrom").Value & "")
            ' The ID is rebuilt from the DueDate just written to the row. It therefore always
            ' equals the seek key used above, and the next transfer for that date will find this
            ' row.
            GLTrnSet.Fields("ID").Value = "GJT" + Format(GLTrnSet.Fields("DueDate").Value, "ddMMyy")
            GLTrnSet.Fields("TrnType").Value = "GJ"
            GLTrnSet.Fields("Reference").Value = "Daily Transfer"
            ' Credit is accumulated rather than replaced, and Null becomes 0 through the & ""
            ' before Val. Example with exrate 1: Total 115, Freight 5, Labour 10 and GST 10 adds
            ' 90 to Credit. The other credits add up 90+10+10+5 = 115, which matches the 115
            ' debited to the debtor row below.
            GLTrnSet.Fields("Credit").Value = Val(GLTrnSet.Fields("Credit").Value & "") +
                                                  (Val(PbsSet.Fields("Total").Value & "") -
                                                  Val(PbsSet.Fields("Freight").Value & "") -
                                                  Val(PbsSet.Fields("Labour").Value & "") -
                                                  Val(PbsSet.Fields("GST").Value & "")) * exrate
            GLTrnSet.Fields("GLStatus").Value = "GLC"
            GLTrnSet.Fields("ExchangeRate").Value = exrate
            GLTrnSet.Fields("Batch").Value = GLBatchNo
            GLTrnSet.Fields("TransID").Value = GLtransID

            ' LabourTot holds the same net amount just credited, despite its name. It is
            ' recomputed here so PostGraph receives the value for this posting alone, not the
            ' accumulated Credit of the row.
            LabourTot = (Val(PbsSet.Fields("Total").Value & "") -
                         Val(PbsSet.Fields("Freight").Value & "") -
                         Val(PbsSet.Fields("Labour").Value & "") -
                         Val(PbsSet.Fields("GST").Value & "")) * exrate
            ' The row is saved before PostGraph and AddGLPost, so those calls follow a completed
            ' write for this posting.
            UpdateRec(GLTrnSet)
            ' The last PostGraph argument is False for every credit posting in this method and
            ' True for every debit posting.
            PostGraph(PostDiv, PbsSet.Fields("DueDate").Value, "Jnl", LabourTot, False)
            ' AllPostDiv gathers the GL codes touched by this transfer. It is used only when
            ' GLBalance is called after the commit.
            AllPostDiv = AddGLPost(AllPostDiv, PostDiv)

            'Labour
            If Val(PbsSet.Fields("labour").Value & "") <> 0 Then
                ' This block runs only when Labour is non-zero, so a negative labour value still
                ' posts and reduces the credit. The control code goes through SetGLDiv, like the
                ' other control accounts.
                PostDiv = SetGLDiv(Trim(GLCTRLInfoSet.Fields("LabourCtrl").Value & ""))
                'Labour Post
                GLTrnSet.Seek("=", "GJT" + Format(PbsSet.Fields("DueDate").Value, "ddMMyy"), PostDiv)
                If GLTrnSet.NoMatch Then
                    AddNewRec(GLTrnSet)
                    ' A new row takes the next counter value. With three new rows so far, this one
                    ' gets TransID 4.
                    GLtransID += 1
                Else
                    If GLTrnSet.Fields("Exported").Value = True Then
                        AddNewRec(GLTrnSet)
                        GLtransID += 1
                    Else
                        EditRec(GLTrnSet)
                        ' Reopening a row resets the counter from GLInfoSet instead of continuing
                        ' the local sequence.
                        GLtransID = Val(GLInfoSet.Fields("TransID").Value & "")
                    End If
                End If
                GLTrnSet.Fields("GLCode").Value = PostDiv
                GLTrnSet.Fields("DueDate").Value = PbsSet.Fields("DueDate").Value
                GLTrnSet.Fields("FromArea").Value = PbsSet.Fields("Area").Value & ""
                GLTrnSet.Fields("Date").Value = PbsSet.Fields("Date").Value
                GLTrnSet.Fields("ID").Value = "GJT" + Format(GLTrnSet.Fields("DueDate").Value, "ddMMyy")
                GLTrnSet.Fields("TrnType").Value = "GJ"
                GLTrnSet.Fields("Reference").Value = "Daily Transfer"
                ' Only the labour amount is credited here. The net line above already excluded it,
                ' so it is not counted twice.
                GLTrnSet.Fields("Credit").Value = Val(GLTrnSet.Fields("Credit").Value & "") + Val(PbsSet.Fields("Labour").Value & "") * exrate
                GLTrnSet.Fields("GLStatus").Value = "GLC"
                GLTrnSet.Fields("ExchangeRate").Value = exrate
                GLTrnSet.Fields("Batch").Value = GLBatchNo
                GLTrnSet.Fields("TransID").Value = GLtransID
                UpdateRec(GLTrnSet)
                PostGraph(PostDiv, PbsSet.Fields("DueDate").Value, "Jnl", Val(PbsSet.Fields("Labour").Value & "") * exrate, False)
                AllPostDiv = AddGLPost(AllPostDiv, PostDiv)
            End If

            'GST
            If Val(PbsSet.Fields("GST").Value & "") <> 0 Then
                ' GST posts to the GST payable control account only when GST is non-zero. The
                ' amount is converted with the same exrate as the other postings.
                PostDiv = SetGLDiv(Trim(GLCTRLInfoSet.Fields("GSTPayableCtrl").Value & ""))
                'GST Post
                GLTrnSet.Seek("=", "GJT" + Format(PbsSet.Fields("DueDate").Value, "ddMMyy"), PostDiv)
                If GLTrnSet.NoMatch Then
                    AddNewRec(GLTrnSet)
                    GLtransID += 1
                Else
                    If GLTrnSet.Fields("Exported").Value = True Then
                        AddNewRec(GLTrnSet)
                        GLtransID += 1
                    Else
                        EditRec(GLTrnSet)
                        GLtransID = Val(GLInfoSet.Fields("TransID").Value & "")
                    End If
                End If
                GLTrnSet.Fields("GLCode").Value = PostDiv
                GLTrnSet.Fields("DueDate").Value = PbsSet.Fields("DueDate").Value
                GLTrnSet.Fields("FromArea").Value = PbsSet.Fields("Area").Value & ""
                GLTrnSet.Fields("Date").Value = PbsSet.Fields("Date").Value
                GLTrnSet.Fields("ID").Value = "GJT" + Format(GLTrnSet.Fields("DueDate").Value, "ddMMyy")
                GLTrnSet.Fields("TrnType").Value = "GJ"
                GLTrnSet.Fields("Reference").Value = "Daily Transfer"
                GLTrnSet.Fields("Credit").Value = Val(GLTrnSet.Fields("Credit").Value & "") + Val(PbsSet.Fields("GST").Value & "") * exrate
                GLTrnSet.Fields("GLStatus").Value = "GLC"
                GLTrnSet.Fields("ExchangeRate").Value = exrate
                GLTrnSet.Fields("Batch").Value = GLBatchNo
                GLTrnSet.Fields("TransID").Value = GLtransID
                UpdateRec(GLTrnSet)
                PostGraph(PostDiv, PbsSet.Fields("DueDate").Value, "Jnl", Val(PbsSet.Fields("GST").Value & "") * exrate, False)
                AllPostDiv = AddGLPost(AllPostDiv, PostDiv)
            End If

            'Freight
            If Val(PbsSet.Fields("Freight").Value & "") <> 0 Then
                ' Freight is the last amount taken out of the net line. Together with labour and
                ' GST, it makes the credit side equal Total.
                PostDiv = SetGLDiv(Trim(GLCTRLInfoSet.Fields("FreightCtrl").Value & ""))
                'Freight Post
                GLTrnSet.Seek("=", "GJT" + Format(PbsSet.Fields("DueDate").Value, "ddMMyy"), PostDiv)
                If GLTrnSet.NoMatch Then
                    AddNewRec(GLTrnSet)
                    GLtransID += 1
                Else
                    If GLTrnSet.Fields("Exported").Value = True Then
                        AddNewRec(GLTrnSet)
                        GLtransID += 1
                    Else
                        EditRec(GLTrnSet)
                        GLtransID = Val(GLInfoSet.Fields("TransID").Value & "")
                    End If
                End If
                GLTrnSet.Fields("GLCode").Value = PostDiv
                GLTrnSet.Fields("DueDate").Value = PbsSet.Fields("DueDate").Value
                GLTrnSet.Fields("FromArea").Value = PbsSet.Fields("Area").Value & ""
                GLTrnSet.Fields("Date").Value = PbsSet.Fields("Date").Value
                GLTrnSet.Fields("ID").Value = "GJT" + Format(GLTrnSet.Fields("DueDate").Value, "ddMMyy")
                GLTrnSet.Fields("TrnType").Value = "GJ"
                GLTrnSet.Fields("Reference").Value = "Daily Transfer"
                GLTrnSet.Fields("Credit").Value = Val(GLTrnSet.Fields("Credit").Value & "") + Val(PbsSet.Fields("Freight").Value & "") * exrate
                GLTrnSet.Fields("GLStatus").Value = "GLC"
                GLTrnSet.Fields("ExchangeRate").Value = exrate
                GLTrnSet.Fields("Batch").Value = GLBatchNo
                GLTrnSet.Fields("TransID").Value = GLtransID
                UpdateRec(GLTrnSet)
                PostGraph(PostDiv, PbsSet.Fields("DueDate").Value, "Jnl", Val(PbsSet.Fields("Freight").Value & "") * exrate, False)
                AllPostDiv = AddGLPost(AllPostDiv, PostDiv)
            End If

            'Debtor Post
            PostDiv = SetGLDiv(Trim(GLCTRLInfoSet.Fields("CustCtrl").Value & ""))
            ' The debtor side defaults to the customer control account. A non-blank Glcode on the
            ' source record replaces it only when GLSet finds that code.
            If Trim(PbsSet.Fields("Glcode").Value & "") > "" Then
                GLSet.Seek("=", Trim(PbsSet.Fields("Glcode").Value & ""))
                ' The override code is used exactly as stored on the source record, without
                ' passing through SetGLDiv. An unknown code silently falls back to the control
                ' account.
                If Not GLSet.NoMatch Then PostDiv = Trim(PbsSet.Fields("Glcode").Value & "")
            End If
            GLTrnSet.Seek("=", "GJT" + Format(PbsSet.Fields("DueDate").Value, "ddMMyy"), PostDiv)
            If GLTrnSet.NoMatch Then
                AddNewRec(GLTrnSet)
                GLtransID += 1
            Else
                If GLTrnSet.Fields("Exported").Value = True Then
                    AddNewRec(GLTrnSet)
                    GLtransID += 1
                Else
                    EditRec(GLTrnSet)
                    GLtransID = Val(GLInfoSet.Fields("TransID").Value & "")
                End If
            End If
            GLTrnSet.Fields("GLCode").Value = PostDiv
            GLTrnSet.Fields("DueDate").Value = PbsSet.Fields("DueDate").Value
            GLTrnSet.Fields("FromArea").Value = PbsSet.Fields("Area").Value & ""
            GLTrnSet.Fields("Date").Value = PbsSet.Fields("Date").Value
            GLTrnSet.Fields("ID").Value = "GJT" + Format(GLTrnSet.Fields("DueDate").Value, "ddMMyy")
            GLTrnSet.Fields("TrnType").Value = "GJ"
            GLTrnSet.Fields("Reference").Value = "Daily Transfer"
            ' The debtor row is debited with the whole Total times exrate, which balances the
            ' credits written so far. In the earlier example it receives a debit of 115.
            GLTrnSet.Fields("Debit").Value = Val(GLTrnSet.Fields("Debit").Value & "") + Val(PbsSet.Fields("Total").Value & "") * exrate
            GLTrnSet.Fields("GLStatus").Value = "GLC"
            GLTrnSet.Fields("ExchangeRate").Value = exrate
            GLTrnSet.Fields("Batch").Value = GLBatchNo
            GLTrnSet.Fields("TransID").Value = GLtransID
            UpdateRec(GLTrnSet)
            ' This is the first debit posting, so PostGraph gets True.
            PostGraph(PostDiv, PbsSet.Fields("DueDate").Value, "Jnl", Val(PbsSet.Fields("Total").Value & "") * exrate, True)
            AllPostDiv = AddGLPost(AllPostDiv, PostDiv)

            'Cost Of Goods SOld
            If Val(PbsSet.Fields("COGS").Value & "") - Val(PbsSet.Fields("NSCOGS").Value & "") <> 0 Then
                ' The stock entries run only when COGS minus NSCOGS is non-zero. COGS 50 with
                ' NSCOGS 20 credits the stock control account with 30 and debits the stock
                ' variance account with the same 30.
                PostDiv = SetGLDiv(Trim(GLCTRLInfoSet.Fields("StockCtrl").Value & ""))
                GLTrnSet.Seek("=", "GJT" + Format(PbsSet.Fields("DueDate").Value, "ddMMyy"), PostDiv)
                If GLTrnSet.NoMatch Then
                    AddNewRec(GLTrnSet)
                    GLtransID += 1
                Else
                    If GLTrnSet.Fields("Exported").Value = True Then
                        AddNewRec(GLTrnSet)
                        GLtransID += 1
                    Else
                        EditRec(GLTrnSet)
                        GLtransID = Val(GLInfoSet.Fields("TransID").Value & "")
                    End If
                End If
                GLTrnSet.Fields("GLCode").Value = PostDiv
                GLTrnSet.Fields("DueDate").Value = PbsSet.Fields("DueDate").Value
                GLTrnSet.Fields("FromArea").Value = PbsSet.Fields("Area").Value & ""
                GLTrnSet.Fields("Date").Value = PbsSet.Fields("Date").Value
                GLTrnSet.Fields("ID").Value = "GJT" + Format(GLTrnSet.Fields("DueDate").Value, "ddMMyy")
                GLTrnSet.Fields("TrnType").Value = "GJ"
                GLTrnSet.Fields("Reference").Value = "Daily Transfer"
                ' The COGS amount goes to Credit here and to Debit on the stock variance row
                ' below, so this pair balances itself apart from the sales entries.
                GLTrnSet.Fields("Credit").Value = Val(GLTrnSet.Fields("Credit").Value & "") +
                                                      (Val(PbsSet.Fields("COGS").Value & "") -
                                                       Val(PbsSet.Fields("NSCOGS").Value & "")) * exrate
                GLTrnSet.Fields("GLStatus").Value = "GLC"
                GLTrnSet.Fields("ExchangeRate").Value = exrate
                GLTrnSet.Fields("Batch").Value = GLBatchNo
                GLTrnSet.Fields("TransID").Value = GLtransID
                UpdateRec(GLTrnSet)
                PostGraph(PostDiv, PbsSet.Fields("DueDate").Value, "Jnl", (Val(PbsSet.Fields("COGS").Value & "") -
                                                       Val(PbsSet.Fields("NSCOGS").Value & "")) * exrate, False)
                AllPostDiv = AddGLPost(AllPostDiv, PostDiv)

                ' This is the debit side of the pair. Both rows carry the same GJT journal ID and
                ' differ only in GL code.
                PostDiv = SetGLDiv(Trim(GLCTRLInfoSet.Fields("StockVarCtrl").Value & ""))
                'stock Post
                GLTrnSet.Seek("=", "GJT" + Format(PbsSet.Fields("DueDate").Value, "ddMMyy"), PostDiv)
                If GLTrnSet.NoMatch Then
                    AddNewRec(GLTrnSet)
                    GLtransID += 1
                Else
                    If GLTrnSet.Fields("Exported").Value = True Then
                        AddNewRec(GLTrnSet)
                        GLtransID += 1
                    Else
                        EditRec(GLTrnSet)
                        GLtransID = Val(GLInfoSet.Fields("TransID").Value & "")
                    End If
                End If
                GLTrnSet.Fields("GLCode").Value = PostDiv
                GLTrnSet.Fields("DueDate").Value = PbsSet.Fields("DueDate").Value
                GLTrnSet.Fields("FromArea").Value = PbsSet.Fields("Area").Value & ""
                GLTrnSet.Fields("Date").Value = PbsSet.Fields("Date").Value
                GLTrnSet.Fields("ID").Value = "GJT" + Format(GLTrnSet.Fields("DueDate").Value, "ddMMyy")
                GLTrnSet.Fields("TrnType").Value = "GJ"
                GLTrnSet.Fields("Reference").Value = "Daily Transfer"
                GLTrnSet.Fields("Debit").Value = Val(GLTrnSet.Fields("Debit").Value & "") +
                                                  (Val(PbsSet.Fields("COGS").Value & "") -
                                                   Val(PbsSet.Fields("NSCOGS").Value & "")) * exrate
                GLTrnSet.Fields("GLStatus").Value = "GLC"
                GLTrnSet.Fields("Batch").Value = GLBatchNo
                GLTrnSet.Fields("TransID").Value = GLtransID
                UpdateRec(GLTrnSet)
                PostGraph(PostDiv, PbsSet.Fields("DueDate").Value, "Jnl", (Val(PbsSet.Fields("COGS").Value & "") -
                                                   Val(PbsSet.Fields("NSCOGS").Value & "")) * exrate, True)
                AllPostDiv = AddGLPost(AllPostDiv, PostDiv)
            End If

            'NSCOGS
            If Val(PbsSet.Fields("NSCOGS").Value & "") <> 0 And Trim(GLCTRLInfoSet.Fields("NSCOGSCtrl").Value & "") > "" Then
                ' The NSCOGS entries need both a non-zero NSCOGS and a configured NSCOGS control
                ' code. When the code is blank, nothing is posted for NSCOGS.
                PostDiv = SetGLDiv(Trim(GLCTRLInfoSet.Fields("NSCOGSCtrl").Value & ""))
                'Credit Post
                GLTrnSet.Seek("=", "GJS" + Format(PbsSet.Fields("DueDate").Value, "ddMMyy"), PostDiv)
                If GLTrnSet.NoMatch Then
                    AddNewRec(GLTrnSet)
                    GLtransID += 1
                Else
                    If GLTrnSet.Fields("Exported").Value = True Then
                        AddNewRec(GLTrnSet)
                        GLtransID += 1
                    Else
                        EditRec(GLTrnSet)
                        GLtransID = Val(GLInfoSet.Fields("TransID").Value & "")
                    End If
                End If
                GLTrnSet.Fields("GLCode").Value = PostDiv
                GLTrnSet.Fields("DueDate").Value = PbsSet.Fields("DueDate").Value
                GLTrnSet.Fields("FromArea").Value = PbsSet.Fields("Area").Value & ""
                GLTrnSet.Fields("Date").Value = PbsSet.Fields("Date").Value
                ' The ID prefix must match the "GJS" seek key above, or the next transfer would
                ' not find this row again.
                GLTrnSet.Fields("ID").Value = "GJS" + Format(GLTrnSet.Fields("DueDate").Value, "ddMMyy")
                GLTrnSet.Fields("TrnType").Value = "GJ"
                GLTrnSet.Fields("Reference").Value = "Daily Transfer NSCOGS"
                ' NSCOGS is credited to its control account and debited to stock variance by the
                ' same converted amount. NSCOGS 20 at exrate 1 gives Credit +20 and Debit +20.
                GLTrnSet.Fields("Credit").Value = Val(GLTrnSet.Fields("Credit").Value & "") + Val(PbsSet.Fields("NSCOGS").Value & "") * exrate
                GLTrnSet.Fields("GLStatus").Value = "GLC"
                GLTrnSet.Fields("Batch").Value = GLBatchNo
                GLTrnSet.Fields("TransID").Value = GLtransID
                UpdateRec(GLTrnSet)
                PostGraph(PostDiv, PbsSet.Fields("DueDate").Value, "Jnl", Val(PbsSet.Fields("NSCOGS").Value & "") * exrate, False)
                AllPostDiv = AddGLPost(AllPostDiv, PostDiv)

                PostDiv = SetGLDiv(Trim(GLCTRLInfoSet.Fields("StockVarCtrl").Value & ""))
                'stock Post
                GLTrnSet.Seek("=", "GJS" + Format(PbsSet.Fields("DueDate").Value, "ddMMyy"), PostDiv)
                If GLTrnSet.NoMatch Then
                    AddNewRec(GLTrnSet)
                    GLtransID += 1
                Else
                    If GLTrnSet.Fields("Exported").Value = True Then
                        AddNewRec(GLTrnSet)
                        GLtransID += 1
                    Else
                        EditRec(GLTrnSet)
                        GLtransID = Val(GLInfoSet.Fields("TransID").Value & "")
                    End If
                End If
                GLTrnSet.Fields("GLCode").Value = PostDiv
                GLTrnSet.Fields("DueDate").Value = PbsSet.Fields("DueDate").Value
                GLTrnSet.Fields("FromArea").Value = PbsSet.Fields("Area").Value & ""
                GLTrnSet.Fields("Date").Value = PbsSet.Fields("Date").Value
                GLTrnSet.Fields("ID").Value = "GJS" + Format(GLTrnSet.Fields("DueDate").Value, "ddMMyy")
                GLTrnSet.Fields("TrnType").Value = "GJ"
                GLTrnSet.Fields("Reference").Value = "Daily Transfer NSCOGS"
                GLTrnSet.Fields("Debit").Value = Val(GLTrnSet.Fields("Debit").Value & "") + Val(PbsSet.Fields("NSCOGS").Value & "") * exrate
                GLTrnSet.Fields("GLStatus").Value = "GLC"
                GLTrnSet.Fields("ExchangeRate").Value = exrate
                GLTrnSet.Fields("Batch").Value = GLBatchNo
                GLTrnSet.Fields("TransID").Value = GLtransID
                UpdateRec(GLTrnSet)
                PostGraph(PostDiv, PbsSet.Fields("DueDate").Value, "Jnl", Val(PbsSet.Fields("NSCOGS").Value & "") * exrate, True)
                AllPostDiv = AddGLPost(AllPostDiv, PostDiv)
            End If

            'Stock
            If Trim(PbsSet.Fields("StockID").Value & "") > "" Then
                ' The stock entries run when StockID is non-blank. They credit stock variance with
                ' the full Total and debit an internal account with the same amount, apart from
                ' the debtor posting.
                PostDiv = SetGLDiv(GLCTRLInfoSet.Fields("StockVarCtrl").Value & "")
                'Stock Post
                GLTrnSet.Seek("=", "GJT" + Format(PbsSet.Fields("DueDate").Value, "ddMMyy"), PostDiv)
                If GLTrnSet.NoMatch Then
                    AddNewRec(GLTrnSet)
                    GLtransID += 1
                Else
                    If GLTrnSet.Fields("Exported").Value = True Then
                        AddNewRec(GLTrnSet)
                        GLtransID += 1
                    Else
                        EditRec(GLTrnSet)
                        GLtransID = Val(GLInfoSet.Fields("TransID").Value & "")
                    End If
                End If
                GLTrnSet.Fields("GLCode").Value = PostDiv
                GLTrnSet.Fields("DueDate").Value = PbsSet.Fields("DueDate").Value
                GLTrnSet.Fields("FromArea").Value = PbsSet.Fields("Area").Value & ""
                GLTrnSet.Fields("Date").Value = PbsSet.Fields("Date").Value
                GLTrnSet.Fields("ID").Value = "GJT" + Format(GLTrnSet.Fields("DueDate").Value, "ddMMyy")
                GLTrnSet.Fields("TrnType").Value = "GJ"
                GLTrnSet.Fields("Reference").Value = "Daily Transfer"
                ' The amount is Total, not the net figure. A Total of 115 moves 115 from stock
                ' variance to the internal account.
                GLTrnSet.Fields("Credit").Value = Val(GLTrnSet.Fields("Credit").Value & "") + Val(PbsSet.Fields("Total").Value & "") * exrate
                GLTrnSet.Fields("GLStatus").Value = "GLC"
                GLTrnSet.Fields("ExchangeRate").Value = exrate
                GLTrnSet.Fields("Batch").Value = GLBatchNo
                GLTrnSet.Fields("TransID").Value = GLtransID
                UpdateRec(GLTrnSet)
                PostGraph(PostDiv, PbsSet.Fields("DueDate").Value, "Jnl", Val(PbsSet.Fields("Total").Value & "") * exrate, False)
                AllPostDiv = AddGLPost(AllPostDiv, PostDiv)

                ' When SetGLDiv returns an empty code for the internal control field, the labour
                ' control account takes the debit.
                PostDiv = SetGLDiv(Trim(GLCTRLInfoSet.Fields("WInternalCtrl").Value & ""))
                If PostDiv = "" Then PostDiv = SetGLDiv(Trim(GLCTRLInfoSet.Fields("LabourCtrl").Value & ""))
                'Labour Post
                GLTrnSet.Seek("=", "GJT" + Format(PbsSet.Fields("DueDate").Value, "ddMMyy"), PostDiv)
                If GLTrnSet.NoMatch Then
                    AddNewRec(GLTrnSet)
                    GLtransID += 1
                Else
                    If GLTrnSet.Fields("Exported").Value = True Then
                        AddNewRec(GLTrnSet)
                        GLtransID += 1
                    Else
                        EditRec(GLTrnSet)
                        GLtransID = Val(GLInfoSet.Fields("TransID").Value & "")
                    End If
                End If
                GLTrnSet.Fields("GLCode").Value = PostDiv
                GLTrnSet.Fields("DueDate").Value = PbsSet.Fields("DueDate").Value
                GLTrnSet.Fields("FromArea").Value = PbsSet.Fields("Area").Value & ""
                GLTrnSet.Fields("Date").Value = PbsSet.Fields("Date").Value
                GLTrnSet.Fields("ID").Value = "GJT" + Format(GLTrnSet.Fields("DueDate").Value, "ddMMyy")
                GLTrnSet.Fields("TrnType").Value = "GJ"
                GLTrnSet.Fields("Reference").Value = "Daily Transfer"
                ' The debit equals the credit posted to stock variance just above, keeping the
                ' stock pair balanced.
                GLTrnSet.Fields("Debit").Value = Val(GLTrnSet.Fields("Debit").Value & "") + Val(PbsSet.Fields("Total").Value & "") * exrate
                GLTrnSet.Fields("GLStatus").Value = "GLC"
                GLTrnSet.Fields("ExchangeRate").Value = exrate
                GLTrnSet.Fields("Batch").Value = GLBatchNo
                GLTrnSet.Fields("TransID").Value = GLtransID
                UpdateRec(GLTrnSet)
                PostGraph(PostDiv, PbsSet.Fields("DueDate").Value, "Jnl", Val(PbsSet.Fields("Total").Value & "") * exrate, True)
                AllPostDiv = AddGLPost(AllPostDiv, PostDiv)
            End If

            ' The source record is stamped inside the same transaction as the journal rows, so a
            ' failure before the commit leaves it unposted. It gets the posting date PBSDateDT,
            ' status "GLC" and the batch number shared by all rows of this call.
            EditRec(PbsSet)
            PbsSet.Fields("GLPosted").Value = PBSDateDT
            PbsSet.Fields("GLStatus").Value = "GLC"
            PbsSet.Fields("GLBatch").Value = GLBatchNo
            UpdateRec(PbsSet)
            ' The flag is cleared once the commit succeeds. A failure after that, such as in
            ' GLBalance, then does not try to roll back a transaction that has already been
            ' committed.
            DBEngine.CommitTrans(0)
            DBBeginTrans = False

            ' Any non-blank trnid triggers balancing; an empty trnid skips it. The month flag
            ' compares the posting date with the due date.
            If trnid > "" Then
                Dim mth As Boolean = False
                ' mth is True when the posting date and the due date fall in different months or
                ' years.
                If Month(PBSDateDT) <> Month(PbsSet.Fields("DueDate").Value) OrElse Year(PBSDateDT) <> Year(PbsSet.Fields("DueDate").Value) Then
                    mth = True
                End If
                ' GLBalance runs after the commit. If it throws, the method returns "!" and the
                ' message, but the journal rows and the stamped source record stay saved.
                GLBalance(dbLocation, AllPostDiv, mth)
            End If

            ' This value is returned only after every posting, the commit and any balancing have
            ' finished without an exception.
            ReturnValue = "Success"

        Catch ex As Exception
            ' The error is logged with the class and method name before any rollback, so the log
            ' entry is written even if the rollback itself throws.
            Call PBS.LogError(Me.GetType().Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message)
            ' A rollback happens only while DBBeginTrans is still True, meaning the failure came
            ' before the commit.
            If DBBeginTrans Then DBEngine.Rollback()
            errorMessage = ex.Message
            ' The "!" prefix is how callers tell a failure from "Success". errorMessage keeps the
            ' same text for other code in the class.
            ReturnValue = "!" & errorMessage
        End Try
        ' Returning through the function name happens after the Try block, so either outcome
        ' reaches the caller here.
        TIUpdate = ReturnValue
    End Function

End Class
