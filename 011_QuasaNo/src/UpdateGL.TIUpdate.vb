' Posts the current PbsSet transfer into the general-ledger journal as a balanced set of daily
' lines inside one database transaction, and returns "Success" or "!" followed by the error text.
' Each leg seeks GLTrnSet for the line with that day's ID and one control account. It extends the
' line while it is unexported, or else starts a new one, then adds the leg's amount times exrate
' to Credit or Debit, saves it and passes the same figures to PostGraph. The first leg fixes
' GLBatchNo, which every later line and the PbsSet record reuse, and AddGLPost gathers the touched
' accounts into one string. After commit, a non-empty trnid hands that string to GLBalance. The
' method relies on shared state being set beforehand: the current PbsSet row, GLCTRLInfoSet,
' GLInfoSet, GLSet, PBSDateDT and dbLocation.
Partial Friend Class UpdateGL

    ''' <summary>
    ''' Every amount posted is multiplied by exrate, so Credit and Debit hold converted values and
    ''' ExchangeRate stores the factor used. Any helper that returns False is turned into an
    ''' exception carrying errorMessage, so one failed write sends control to the Catch block and
    ''' undoes the whole posting.
    ''' </summary>
    Public Function TIUpdate(ByVal exrate As Single, Optional ByVal trnid As String = "") As String
        Dim GLAutoPostDiv As String
        ' Starts empty and grows through AddGLPost by one account per leg that actually runs.
        Dim GLAutoPost As String = ""
        Dim postvariance As Boolean
        Dim GLAutoPostAmt As Double
        Dim XMLReply As String
        ' This counter is local to the call. Each new line adds one to it. An extended line resets
        ' it to GLInfoSet's TransID, so the next new line counts on from there. Example: new, new,
        ' extended (TransID 40), new gives 1, 2, 40, 41.
        Dim transid As Double = 0
        ' The transaction spans every GLInfoSet, GLTrnSet and PbsSet write below. The batch
        ' counter bump, all journal lines and the posted mark on the transfer therefore commit or
        ' roll back together.
        DBEngine.BeginTrans()
        ' The flag is set straight after BeginTrans, so the Catch block knows a transaction is
        ' open and rolls back any failure from here on.
        DBBeginTrans = True
        Try

            '****************** Transfer In
            GLAutoPostDiv = SetGLDiv(Trim(GLCTRLInfoSet.Fields("PurchCtrl").Value & ""))
            ' The key is the day ID, "GJT" plus the due date as two-digit day, month and year,
            ' together with the account. All transfers due on the same day therefore add into one
            ' line per account until that line is exported.
            GLTrnSet.Seek("=", "GJT" & Format(PbsSet.Fields("DueDate").Value, "ddMMyy"), GLAutoPostDiv)
            ' There is no line yet for this day and account, so a new line is started and a new
            ' batch number is drawn for it.
            If GLTrnSet.NoMatch Then
                If AddNewRec(GLTrnSet) = False Then
                    Throw New System.Exception(errorMessage)
                End If
                transid += 1
                If EditRec(GLInfoSet) = False Then
                    Throw New System.Exception(errorMessage)
                End If
                ' The batch counter in GLInfoSet is read, incremented and written back at once; an
                ' empty field reads as 0, so the first batch drawn is 1. Only this first leg draws
                ' a batch, and every later leg and the PbsSet record stamp the same GLBatchNo.
                GLBatchNo = Val(GLInfoSet.Fields("BatchNo").Value & "") + 1
                GLInfoSet.Fields("BatchNo").Value = GLBatchNo
                If UpdateRec(GLInfoSet) = False Then
                    Throw New System.Exception(errorMessage)
                End If
            Else
                ' An exported line is treated as closed. Instead of changing it, a fresh line with
                ' the same ID and account is added and, as in the no-match case, takes a new batch
                ' number.
                If GLTrnSet.Fields("Exported").Value = True Then
                    If AddNewRec(GLTrnSet) = False Then
                        Throw New System.Exception(errorMessage)
                    End If
                    transid += 1
                    If EditRec(GLInfoSet) = False Then
                        Throw New System.Exception(errorMessage)
                    End If
                    GLBatchNo = Val(GLInfoSet.Fields("BatchNo").Value & "") + 1
                    GLInfoSet.Fields("BatchNo").Value = GLBatchNo
                    If UpdateRec(GLInfoSet) = False Then
                        Throw New System.Exception(errorMessage)
                    End If
                Else
                    If EditRec(GLTrnSet) = False Then
                        Throw New System.Exception(errorMessage)
                    End If
                    ' When an unexported line for the day is extended, it keeps its own batch
                    ' number and takes TransID from GLInfoSet rather than counting up.
                    GLBatchNo = Val(GLTrnSet.Fields("Batch").Value & "")
                    transid = Val(GLInfoSet.Fields("TransID").Value & "")
                End If
            End If
            ' From here the same fields are written whether the record is new or extended. ID and
            ' GLCode repeat the Seek key, so a later call for the same due date and account finds
            ' this line again.
            GLTrnSet.Fields("GLCode").Value = GLAutoPostDiv
            GLTrnSet.Fields("DueDate").Value = PbsSet.Fields("DueDate").Value
            GLTrnSet.Fields("FromArea").Value = PbsSet.Fields("Area").Value & ""
            GLTrnSet.Fields("Date").Value = PbsSet.Fields("Date").Value
            ' Only this first leg records EnteredFrom; the later legs leave that field as it was.
            GLTrnSet.Fields("EnteredFrom").Value = Trim(PbsSet.Fields("EnteredFrom").Value & "")
            GLTrnSet.Fields("ID").Value = "GJT" & Format(GLTrnSet.Fields("DueDate").Value, "ddMMyy")
            GLTrnSet.Fields("TrnType").Value = "GJ"
            GLTrnSet.Fields("Reference").Value = "Daily Transfer"
            ' Credit accumulates: the existing value (0 on a new record) plus the goods share,
            ' which is Total less Freight, Labour and GST, times exrate. Example: Total 115,
            ' Freight 5, Labour 10, GST 15 at rate 1 adds 85.
            GLTrnSet.Fields("Credit").Value = Val(GLTrnSet.Fields("Credit").Value & "") + (Val(PbsSet.Fields("Total").Value & "") - Val(PbsSet.Fields("Freight").Value & "") - Val(PbsSet.Fields("Labour").Value & "") - Val(PbsSet.Fields("GST").Value & "")) * exrate
            GLTrnSet.Fields("GLStatus").Value = "GLC"
            GLTrnSet.Fields("ExchangeRate").Value = exrate
            GLTrnSet.Fields("Batch").Value = GLBatchNo
            GLTrnSet.Fields("TransID").Value = transid
            ' The goods amount is worked out again on its own because PostGraph must get only this
            ' transfer's share, not the line's running total.
            GLAutoPostAmt = (Val(PbsSet.Fields("Total").Value & "") - Val(PbsSet.Fields("Freight").Value & "") - Val(PbsSet.Fields("Labour").Value & "") - Val(PbsSet.Fields("GST").Value & "")) * exrate
            If UpdateRec(GLTrnSet) = False Then
                Throw New System.Exception(errorMessage)
            End If
            ' PostGraph gets the account, due date, "Jnl", this leg's amount and a flag. The flag
            ' is 0 on every credit leg in this method and -1 on every debit leg.
            PostGraph(GLAutoPostDiv, PbsSet.Fields("DueDate").Value, "Jnl", GLAutoPostAmt, 0)
            ' Each account posted to is folded into GLAutoPost, which GLBalance receives after
            ' commit.
            GLAutoPost = AddGLPost(GLAutoPost, GLAutoPostDiv)

            ' The Labour, GST and Freight legs each run only when their amount is non-zero.
            ' Together with the goods leg they add up to Total, matching the customer debit below;
            ' in the example 85 + 10 + 15 + 5 = 115.
            If Val(PbsSet.Fields("labour").Value & "") <> 0 Then
                GLAutoPostDiv = SetGLDiv(Trim(GLCTRLInfoSet.Fields("LabourCtrl").Value & ""))
                GLTrnSet.Seek("=", "GJT" & Format(PbsSet.Fields("DueDate").Value, "ddMMyy"), GLAutoPostDiv)
                If GLTrnSet.NoMatch Then
                    If AddNewRec(GLTrnSet) = False Then
                        Throw New System.Exception(errorMessage)
                    End If
                    transid += 1
                Else
                    If GLTrnSet.Fields("Exported").Value = True Then
                        If AddNewRec(GLTrnSet) = False Then
                            Throw New System.Exception(errorMessage)
                        End If
                        transid += 1
                    Else
                        ' An extended line here does not keep its own Batch: Batch is overwritten
                        ' below with the first leg's GLBatchNo.
                        If EditRec(GLTrnSet) = False Then
                            Throw New System.Exception(errorMessage)
                        End If
                        transid = Val(GLInfoSet.Fields("TransID").Value & "")
                    End If
                End If

                GLTrnSet.Fields("GLCode").Value = GLAutoPostDiv
                GLTrnSet.Fields("DueDate").Value = PbsSet.Fields("DueDate").Value
                GLTrnSet.Fields("FromArea").Value = PbsSet.Fields("Area").Value & ""
                GLTrnSet.Fields("Date").Value = PbsSet.Fields("Date").Value
                GLTrnSet.Fields("ID").Value = "GJT" & Format(GLTrnSet.Fields("DueDate").Value, "ddMMyy")
                GLTrnSet.Fields("TrnType").Value = "GJ"
                GLTrnSet.Fields("Reference").Value = "Daily Transfer"
                ' Labour times exrate is added to the labour control line's running credit.
                GLTrnSet.Fields("Credit").Value = Val(GLTrnSet.Fields("Credit").Value & "") + Val(PbsSet.Fields("Labour").Value & "") * exrate
                GLTrnSet.Fields("GLStatus").Value = "GLC"
                GLTrnSet.Fields("ExchangeRate").Value = exrate
                GLTrnSet.Fields("Batch").Value = GLBatchNo
                GLTrnSet.Fields("TransID").Value = transid
                If UpdateRec(GLTrnSet) = False Then
                    Throw New System.Exception(errorMessage)
                End If
                PostGraph(GLAutoPostDiv, PbsSet.Fields("DueDate").Value, "Jnl", Val(PbsSet.Fields("Labour").Value & "") * exrate, 0)
                GLAutoPost = AddGLPost(GLAutoPost, GLAutoPostDiv)
            End If

            ' GST is credited in full to the GST payable control account when it is non-zero.
            If Val(PbsSet.Fields("GST").Value & "") <> 0 Then
                GLAutoPostDiv = SetGLDiv(Trim(GLCTRLInfoSet.Fields("GSTPayableCtrl").Value & ""))
                GLTrnSet.Seek("=", "GJT" & Format(PbsSet.Fields("DueDate").Value, "ddMMyy"), GLAutoPostDiv)
                If GLTrnSet.NoMatch Then
                    If AddNewRec(GLTrnSet) = False Then
                        Throw New System.Exception(errorMessage)
                    End If
                    transid += 1
                Else
                    If GLTrnSet.Fields("Exported").Value = True Then
                        If AddNewRec(GLTrnSet) = False Then
                            Throw New System.Exception(errorMessage)
                        End If
                        transid += 1
                    Else
                        If EditRec(GLTrnSet) = False Then
                            Throw New System.Exception(errorMessage)
                        End If
                        transid = Val(GLInfoSet.Fields("TransID").Value & "")
                    End If
                End If
                GLTrnSet.Fields("GLCode").Value = GLAutoPostDiv
                GLTrnSet.Fields("DueDate").Value = PbsSet.Fields("DueDate").Value
                GLTrnSet.Fields("FromArea").Value = PbsSet.Fields("Area").Value & ""
                GLTrnSet.Fields("Date").Value = PbsSet.Fields("Date").Value
                GLTrnSet.Fields("ID").Value = "GJT" & Format(GLTrnSet.Fields("DueDate").Value, "ddMMyy")
                GLTrnSet.Fields("TrnType").Value = "GJ"
                GLTrnSet.Fields("Reference").Value = "Daily Transfer"
                ' The GST amount times exrate is added to whatever credit the day's GST line
                ' already holds.
                GLTrnSet.Fields("Credit").Value = Val(GLTrnSet.Fields("Credit").Value & "") + Val(PbsSet.Fields("GST").Value & "") * exrate
                GLTrnSet.Fields("GLStatus").Value = "GLC"
                GLTrnSet.Fields("ExchangeRate").Value = exrate
                GLTrnSet.Fields("Batch").Value = GLBatchNo
                GLTrnSet.Fields("TransID").Value = transid
                If UpdateRec(GLTrnSet) = False Then
                    Throw New System.Exception(errorMessage)
                End If
                PostGraph(GLAutoPostDiv, PbsSet.Fields("DueDate").Value, "Jnl", Val(PbsSet.Fields("GST").Value & "") * exrate, 0)
                GLAutoPost = AddGLPost(GLAutoPost, GLAutoPostDiv)
            End If

            ' Freight is credited to the freight control account only when it is non-zero.
            If Val(PbsSet.Fields("Freight").Value & "") <> 0 Then
                GLAutoPostDiv = SetGLDiv(Trim(GLCTRLInfoSet.Fields("FreightCtrl").Value & ""))
                GLTrnSet.Seek("=", "GJT" & Format(PbsSet.Fields("DueDate").Value, "ddMMyy"), GLAutoPostDiv)
                If GLTrnSet.NoMatch Then
                    If AddNewRec(GLTrnSet) = False Then
                        Throw New System.Exception(errorMessage)
                    End If
                    transid += 1
                Else
                    If GLTrnSet.Fields("Exported").Value = True Then
                        If AddNewRec(GLTrnSet) = False Then
                            Throw New System.Exception(errorMessage)
                        End If
                        transid += 1
                    Else
                        If EditRec(GLTrnSet) = False Then
                            Throw New System.Exception(errorMessage)
                        End If
                        transid = Val(GLInfoSet.Fields("TransID").Value & "")
                    End If
                End If
                GLTrnSet.Fields("GLCode").Value = GLAutoPostDiv
                GLTrnSet.Fields("DueDate").Value = PbsSet.Fields("DueDate").Value
                GLTrnSet.Fields("FromArea").Value = PbsSet.Fields("Area").Value & ""
                GLTrnSet.Fields("Date").Value = PbsSet.Fields("Date").Value
                GLTrnSet.Fields("ID").Value = "GJT" & Format(GLTrnSet.Fields("DueDate").Value, "ddMMyy")
                GLTrnSet.Fields("TrnType").Value = "GJ"
                GLTrnSet.Fields("Reference").Value = "Daily Transfer"
                ' The freight amount times exrate is added to the day's freight line credit.
                GLTrnSet.Fields("Credit").Value = Val(GLTrnSet.Fields("Credit").Value & "") + Val(PbsSet.Fields("Freight").Value & "") * exrate
                GLTrnSet.Fields("GLStatus").Value = "GLC"
                GLTrnSet.Fields("ExchangeRate").Value = exrate
                GLTrnSet.Fields("Batch").Value = GLBatchNo
                GLTrnSet.Fields("TransID").Value = transid
                If UpdateRec(GLTrnSet) = False Then
                    Throw New System.Exception(errorMessage)
                End If
                PostGraph(GLAutoPostDiv, PbsSet.Fields("DueDate").Value, "Jnl", Val(PbsSet.Fields("Freight").Value & "") * exrate, 0)
                GLAutoPost = AddGLPost(GLAutoPost, GLAutoPostDiv)
            End If

            ' The debit side defaults to the customer control account. A Glcode on the transfer
            ' replaces it only when GLSet holds that code; an unknown code is ignored and the
            ' default stays.
            GLAutoPostDiv = SetGLDiv(Trim(GLCTRLInfoSet.Fields("CustCtrl").Value & ""))
            ' Comparing the trimmed text with "" is true for any non-blank code, so a blank Glcode
            ' skips the GLSet lookup.
            If Trim(PbsSet.Fields("Glcode").Value & "") > "" Then
                GLSet.Seek("=", Trim(PbsSet.Fields("Glcode").Value & ""))
                If Not GLSet.NoMatch Then
                    GLAutoPostDiv = Trim(PbsSet.Fields("Glcode").Value & "")
                End If
            End If

            ' The seek uses whichever account was chosen above, so a transfer with its own Glcode
            ' builds a separate daily line for that account.
            GLTrnSet.Seek("=", "GJT" & Format(PbsSet.Fields("DueDate").Value, "ddMMyy"), GLAutoPostDiv)
            If GLTrnSet.NoMatch Then
                If AddNewRec(GLTrnSet) = False Then
                    Throw New System.Exception(errorMessage)
                End If
                transid += 1
            Else
                If GLTrnSet.Fields("Exported").Value = True Then
                    If AddNewRec(GLTrnSet) = False Then
                        Throw New System.Exception(errorMessage)
                    End If
                    transid += 1
                Else
                    If EditRec(GLTrnSet) = False Then
                        Throw New System.Exception(errorMessage)
                    End If
                    transid = Val(GLInfoSet.Fields("TransID").Value & "")
                End If
            End If
            GLTrnSet.Fields("GLCode").Value = GLAutoPostDiv
            GLTrnSet.Fields("DueDate").Value = PbsSet.Fields("DueDate").Value
            GLTrnSet.Fields("FromArea").Value = PbsSet.Fields("Area").Value & ""
            GLTrnSet.Fields("Date").Value = PbsSet.Fields("Date").Value
            GLTrnSet.Fields("ID").Value = "GJT" & Format(GLTrnSet.Fields("DueDate").Value, "ddMMyy")
            GLTrnSet.Fields("TrnType").Value = "GJ"
            GLTrnSet.Fields("Reference").Value = "Daily Transfer"
            ' This leg debits the whole Total, balancing the four credit legs above; in the
            ' example 115 is debited against 115 credited.
            GLTrnSet.Fields("Debit").Value = Val(GLTrnSet.Fields("Debit").Value & "") + Val(PbsSet.Fields("Total").Value & "") * exrate
            GLTrnSet.Fields("GLStatus").Value = "GLC"
            GLTrnSet.Fields("ExchangeRate").Value = exrate
            GLTrnSet.Fields("Batch").Value = GLBatchNo
            GLTrnSet.Fields("TransID").Value = transid
            If UpdateRec(GLTrnSet) = False Then
                Throw New System.Exception(errorMessage)
            End If
            PostGraph(GLAutoPostDiv, PbsSet.Fields("DueDate").Value, "Jnl", Val(PbsSet.Fields("Total").Value & "") * exrate, -1)
            GLAutoPost = AddGLPost(GLAutoPost, GLAutoPostDiv)

            ' Stock moves only for the stocked part of cost, COGS less NSCOGS. The same amount is
            ' credited to the stock control account and debited to the stock variance account.
            ' Example: COGS 60 and NSCOGS 20 move 40 each way; if they are equal the pair is
            ' skipped.
            If Val(PbsSet.Fields("COGS").Value & "") - Val(PbsSet.Fields("NSCOGS").Value & "") <> 0 Then
                GLAutoPostDiv = SetGLDiv(Trim(GLCTRLInfoSet.Fields("StockCtrl").Value & ""))
                GLTrnSet.Seek("=", "GJT" & Format(PbsSet.Fields("DueDate").Value, "ddMMyy"), GLAutoPostDiv)
                If GLTrnSet.NoMatch Then
                    If AddNewRec(GLTrnSet) = False Then
                        Throw New System.Exception(errorMessage)
                    End If
                    transid += 1
                Else
                    If GLTrnSet.Fields("Exported").Value = True Then
                        If AddNewRec(GLTrnSet) = False Then
                            Throw New System.Exception(errorMessage)
                        End If
                        transid += 1
                    Else
                        If EditRec(GLTrnSet) = False Then
                            Throw New System.Exception(errorMessage)
                        End If
                        transid = Val(GLInfoSet.Fields("TransID").Value & "")
                    End If
                End If
                GLTrnSet.Fields("GLCode").Value = GLAutoPostDiv
                GLTrnSet.Fields("DueDate").Value = PbsSet.Fields("DueDate").Value
                GLTrnSet.Fields("FromArea").Value = PbsSet.Fields("Area").Value & ""
                GLTrnSet.Fields("Date").Value = PbsSet.Fields("Date").Value
                GLTrnSet.Fields("ID").Value = "GJT" & Format(GLTrnSet.Fields("DueDate").Value, "ddMMyy")
                GLTrnSet.Fields("TrnType").Value = "GJ"
                GLTrnSet.Fields("Reference").Value = "Daily Transfer"
                ' Credit grows by the stocked cost times exrate on the stock control line.
                GLTrnSet.Fields("Credit").Value = Val(GLTrnSet.Fields("Credit").Value & "") + (Val(PbsSet.Fields("COGS").Value & "") - Val(PbsSet.Fields("NSCOGS").Value & "")) * exrate
                GLTrnSet.Fields("GLStatus").Value = "GLC"
                GLTrnSet.Fields("ExchangeRate").Value = exrate
                GLTrnSet.Fields("Batch").Value = GLBatchNo
                GLTrnSet.Fields("TransID").Value = transid
                If UpdateRec(GLTrnSet) = False Then
                    Throw New System.Exception(errorMessage)
                End If
                PostGraph(GLAutoPostDiv, PbsSet.Fields("DueDate").Value, "Jnl", (Val(PbsSet.Fields("COGS").Value & "") - Val(PbsSet.Fields("NSCOGS").Value & "")) * exrate, 0)
                GLAutoPost = AddGLPost(GLAutoPost, GLAutoPostDiv)
                ' The matching debit for the same stocked cost goes to the stock variance account
                ' under the "GJT" day ID.
                GLAutoPostDiv = SetGLDiv(Trim(GLCTRLInfoSet.Fields("StockVarCtrl").Value & ""))
                GLTrnSet.Seek("=", "GJT" & Format(PbsSet.Fields("DueDate").Value, "ddMMyy"), GLAutoPostDiv)
                If GLTrnSet.NoMatch Then
                    If AddNewRec(GLTrnSet) = False Then
                        Throw New System.Exception(errorMessage)
                    End If
                    transid += 1
                Else
                    If GLTrnSet.Fields("Exported").Value = True Then
                        If AddNewRec(GLTrnSet) = False Then
                            Throw New System.Exception(errorMessage)
                        End If
                        transid += 1
                    Else
                        If EditRec(GLTrnSet) = False Then
                            Throw New System.Exception(errorMessage)
                        End If
                        transid = Val(GLInfoSet.Fields("TransID").Value & "")
                    End If
                End If
                GLTrnSet.Fields("GLCode").Value = GLAutoPostDiv
                GLTrnSet.Fields("DueDate").Value = PbsSet.Fields("DueDate").Value
                GLTrnSet.Fields("FromArea").Value = PbsSet.Fields("Area").Value & ""
                GLTrnSet.Fields("Date").Value = PbsSet.Fields("Date").Value
                GLTrnSet.Fields("ID").Value = "GJT" & Format(GLTrnSet.Fields("DueDate").Value, "ddMMyy")
                GLTrnSet.Fields("TrnType").Value = "GJ"
                GLTrnSet.Fields("Reference").Value = "Daily Transfer"
                ' The debit equals the credit just posted to the stock control account, so this
                ' pair leaves the journal balanced.
                GLTrnSet.Fields("Debit").Value = Val(GLTrnSet.Fields("Debit").Value & "") + (Val(PbsSet.Fields("COGS").Value & "") - Val(PbsSet.Fields("NSCOGS").Value & "")) * exrate
                GLTrnSet.Fields("GLStatus").Value = "GLC"
                GLTrnSet.Fields("ExchangeRate").Value = exrate
                GLTrnSet.Fields("Batch").Value = GLBatchNo
                GLTrnSet.Fields("TransID").Value = transid
                If UpdateRec(GLTrnSet) = False Then
                    Throw New System.Exception(errorMessage)
                End If
                PostGraph(GLAutoPostDiv, PbsSet.Fields("DueDate").Value, "Jnl", (Val(PbsSet.Fields("COGS").Value & "") - Val(PbsSet.Fields("NSCOGS").Value & "")) * exrate, -1)
                GLAutoPost = AddGLPost(GLAutoPost, GLAutoPostDiv)
            End If

            ' Non-stock cost is posted only when NSCOGS is non-zero and an NSCOGSCtrl account is
            ' filled in. These lines use a "GJS" day ID, so they stay apart from the "GJT" lines
            ' even for the same account, and they carry their own Reference.
            If Val(PbsSet.Fields("NSCOGS").Value & "") <> 0 And Trim(GLCTRLInfoSet.Fields("NSCOGSCtrl").Value & "") > "" Then
                GLAutoPostDiv = SetGLDiv(Trim(GLCTRLInfoSet.Fields("NSCOGSCtrl").Value & ""))
                ' The seek key uses the "GJS" prefix, matching the ID written below, so later
                ' calls find and extend this same line.
                GLTrnSet.Seek("=", "GJS" & Format(PbsSet.Fields("DueDate").Value, "ddMMyy"), GLAutoPostDiv)
                If GLTrnSet.NoMatch Then
                    If AddNewRec(GLTrnSet) = False Then
                        Throw New System.Exception(errorMessage)
                    End If
                    transid += 1
                Else
                    If GLTrnSet.Fields("Exported").Value = True Then
                        If AddNewRec(GLTrnSet) = False Then
                            Throw New System.Exception(errorMessage)
                        End If
                        transid += 1
                    Else
                        If EditRec(GLTrnSet) = False Then
                            Throw New System.Exception(errorMessage)
                        End If
                        transid = Val(GLInfoSet.Fields("TransID").Value & "")
                    End If
                End If
                GLTrnSet.Fields("GLCode").Value = GLAutoPostDiv
                GLTrnSet.Fields("DueDate").Value = PbsSet.Fields("DueDate").Value
                GLTrnSet.Fields("FromArea").Value = PbsSet.Fields("Area").Value & ""
                GLTrnSet.Fields("Date").Value = PbsSet.Fields("Date").Value
                GLTrnSet.Fields("ID").Value = "GJS" & Format(GLTrnSet.Fields("DueDate").Value, "ddMMyy")
                GLTrnSet.Fields("TrnType").Value = "GJ"
                GLTrnSet.Fields("Reference").Value = "Daily Transfer NSCOGS"
                ' NSCOGS times exrate is credited to the non-stock cost account.
                GLTrnSet.Fields("Credit").Value = Val(GLTrnSet.Fields("Credit").Value & "") + Val(PbsSet.Fields("NSCOGS").Value & "") * exrate
                GLTrnSet.Fields("GLStatus").Value = "GLC"
                GLTrnSet.Fields("ExchangeRate").Value = exrate
                GLTrnSet.Fields("Batch").Value = GLBatchNo
                GLTrnSet.Fields("TransID").Value = transid
                If UpdateRec(GLTrnSet) = False Then
                    Throw New System.Exception(errorMessage)
                End If
                PostGraph(GLAutoPostDiv, PbsSet.Fields("DueDate").Value, "Jnl", Val(PbsSet.Fields("NSCOGS").Value & "") * exrate, 0)
                GLAutoPost = AddGLPost(GLAutoPost, GLAutoPostDiv)

                ' The matching debit goes to StockVarCtrl, but on the "GJS" line for the day. That
                ' line is separate from the "GJT" StockVarCtrl line written by the stock leg
                ' above.
                GLAutoPostDiv = SetGLDiv(Trim(GLCTRLInfoSet.Fields("StockVarCtrl").Value & ""))
                GLTrnSet.Seek("=", "GJS" & Format(PbsSet.Fields("DueDate").Value, "ddMMyy"), GLAutoPostDiv)
                If GLTrnSet.NoMatch Then
                    If AddNewRec(GLTrnSet) = False Then
                        Throw New System.Exception(errorMessage)
                    End If
                    transid += 1
                Else
                    If GLTrnSet.Fields("Exported").Value = True Then
                        If AddNewRec(GLTrnSet) = False Then
                            Throw New System.Exception(errorMessage)
                        End If
                        transid += 1
                    Else
                        If EditRec(GLTrnSet) = False Then
                            Throw New System.Exception(errorMessage)
                        End If
                        transid = Val(GLInfoSet.Fields("TransID").Value & "")
                    End If
                End If
                GLTrnSet.Fields("GLCode").Value = GLAutoPostDiv
                GLTrnSet.Fields("DueDate").Value = PbsSet.Fields("DueDate").Value
                GLTrnSet.Fields("FromArea").Value = PbsSet.Fields("Area").Value & ""
                GLTrnSet.Fields("Date").Value = PbsSet.Fields("Date").Value
                GLTrnSet.Fields("ID").Value = "GJS" & Format(GLTrnSet.Fields("DueDate").Value, "ddMMyy")
                GLTrnSet.Fields("TrnType").Value = "GJ"
                GLTrnSet.Fields("Reference").Value = "Daily Transfer NSCOGS"
                ' The debit equals the NSCOGS credit just posted, keeping the "GJS" pair balanced.
                GLTrnSet.Fields("Debit").Value = Val(GLTrnSet.Fields("Debit").Value & "") + Val(PbsSet.Fields("NSCOGS").Value & "") * exrate
                GLTrnSet.Fields("GLStatus").Value = "GLC"
                GLTrnSet.Fields("ExchangeRate").Value = exrate
                GLTrnSet.Fields("Batch").Value = GLBatchNo
                GLTrnSet.Fields("TransID").Value = transid
                If UpdateRec(GLTrnSet) = False Then
                    Throw New System.Exception(errorMessage)
                End If
                PostGraph(GLAutoPostDiv, PbsSet.Fields("DueDate").Value, "Jnl", Val(PbsSet.Fields("NSCOGS").Value & "") * exrate, -1)
                GLAutoPost = AddGLPost(GLAutoPost, GLAutoPostDiv)
            End If

            ' When the transfer names a StockID, the full Total is credited to the stock variance
            ' account and debited to an internal account as one more balanced pair.
            If Trim(PbsSet.Fields("StockID").Value & "") > "" Then
                GLAutoPostDiv = SetGLDiv(GLCTRLInfoSet.Fields("StockVarCtrl").Value & "")
                GLTrnSet.Seek("=", "GJT" & Format(PbsSet.Fields("DueDate").Value, "ddMMyy"), GLAutoPostDiv)
                If GLTrnSet.NoMatch Then
                    If AddNewRec(GLTrnSet) = False Then
                        Throw New System.Exception(errorMessage)
                    End If
                    transid += 1
                Else
                    If GLTrnSet.Fields("Exported").Value = True Then
                        If AddNewRec(GLTrnSet) = False Then
                            Throw New System.Exception(errorMessage)
                        End If
                        transid += 1
                    Else
                        If EditRec(GLTrnSet) = False Then
                            Throw New System.Exception(errorMessage)
                        End If
                        transid = Val(GLInfoSet.Fields("TransID").Value & "")
                    End If
                End If
                GLTrnSet.Fields("GLCode").Value = GLAutoPostDiv
                GLTrnSet.Fields("DueDate").Value = PbsSet.Fields("DueDate").Value
                GLTrnSet.Fields("FromArea").Value = PbsSet.Fields("Area").Value & ""
                GLTrnSet.Fields("Date").Value = PbsSet.Fields("Date").Value
                GLTrnSet.Fields("ID").Value = "GJT" & Format(GLTrnSet.Fields("DueDate").Value, "ddMMyy")
                GLTrnSet.Fields("TrnType").Value = "GJ"
                GLTrnSet.Fields("Reference").Value = "Daily Transfer"
                ' The full Total times exrate is added to the variance line's credit, not just a
                ' cost figure.
                GLTrnSet.Fields("Credit").Value = Val(GLTrnSet.Fields("Credit").Value & "") + Val(PbsSet.Fields("Total").Value & "") * exrate
                GLTrnSet.Fields("GLStatus").Value = "GLC"
                GLTrnSet.Fields("ExchangeRate").Value = exrate
                GLTrnSet.Fields("Batch").Value = GLBatchNo
                GLTrnSet.Fields("TransID").Value = transid
                If UpdateRec(GLTrnSet) = False Then
                    Throw New System.Exception(errorMessage)
                End If
                PostGraph(GLAutoPostDiv, PbsSet.Fields("DueDate").Value, "Jnl", Val(PbsSet.Fields("Total").Value & "") * exrate, 0)
                GLAutoPost = AddGLPost(GLAutoPost, GLAutoPostDiv)
                ' When SetGLDiv gives an empty result for WInternalCtrl, the debit falls back to
                ' the labour control account.
                GLAutoPostDiv = SetGLDiv(Trim(GLCTRLInfoSet.Fields("WInternalCtrl").Value & ""))
                If GLAutoPostDiv = "" Then
                    GLAutoPostDiv = SetGLDiv(Trim(GLCTRLInfoSet.Fields("LabourCtrl").Value & ""))
                End If
                GLTrnSet.Seek("=", "GJT" & Format(PbsSet.Fields("DueDate").Value, "ddMMyy"), GLAutoPostDiv)
                If GLTrnSet.NoMatch Then
                    If AddNewRec(GLTrnSet) = False Then
                        Throw New System.Exception(errorMessage)
                    End If
                    transid += 1
                Else
                    If GLTrnSet.Fields("Exported").Value = True Then
                        If AddNewRec(GLTrnSet) = False Then
                            Throw New System.Exception(errorMessage)
                        End If
                        transid += 1
                    Else
                        If EditRec(GLTrnSet) = False Then
                            Throw New System.Exception(errorMessage)
                        End If
                        transid = Val(GLInfoSet.Fields("TransID").Value & "")
                    End If
                End If
                GLTrnSet.Fields("GLCode").Value = GLAutoPostDiv
                GLTrnSet.Fields("DueDate").Value = PbsSet.Fields("DueDate").Value
                GLTrnSet.Fields("FromArea").Value = PbsSet.Fields("Area").Value & ""
                GLTrnSet.Fields("Date").Value = PbsSet.Fields("Date").Value
                GLTrnSet.Fields("ID").Value = "GJT" & Format(GLTrnSet.Fields("DueDate").Value, "ddMMyy")
                GLTrnSet.Fields("TrnType").Value = "GJ"
                GLTrnSet.Fields("Reference").Value = "Daily Transfer"
                ' The internal account is debited by the same Total, balancing the credit above.
                GLTrnSet.Fields("Debit").Value = Val(GLTrnSet.Fields("Debit").Value & "") + Val(PbsSet.Fields("Total").Value & "") * exrate
                GLTrnSet.Fields("GLStatus").Value = "GLC"
                GLTrnSet.Fields("ExchangeRate").Value = exrate
                GLTrnSet.Fields("Batch").Value = GLBatchNo
                GLTrnSet.Fields("TransID").Value = transid
                If UpdateRec(GLTrnSet) = False Then
                    Throw New System.Exception(errorMessage)
                End If
                PostGraph(GLAutoPostDiv, PbsSet.Fields("DueDate").Value, "Jnl", Val(PbsSet.Fields("Total").Value & "") * exrate, -1)
                GLAutoPost = AddGLPost(GLAutoPost, GLAutoPostDiv)
            End If

            ' The transfer is marked only after every journal line has been saved. If any step
            ' before this fails, the rollback leaves the transfer unposted.
            If EditRec(PbsSet) = False Then
                Throw New System.Exception(errorMessage)
            End If
            ' GLPosted takes PBSDateDT, the same date that is compared with the due date below to
            ' decide on the variance.
            PbsSet.Fields("GLPosted").Value = PBSDateDT
            PbsSet.Fields("GLStatus").Value = "GLC"
            ' GLBatch records the batch drawn or reused by the first leg, linking the transfer to
            ' its journal lines.
            PbsSet.Fields("GLBatch").Value = GLBatchNo
            If UpdateRec(PbsSet) = False Then
                Throw New System.Exception(errorMessage)
            End If

            ' The flag is cleared once CommitTrans succeeds. From there on, the Catch block does not
            ' call Rollback.
            DBEngine.CommitTrans()
            DBBeginTrans = False
            ' GLBalance runs outside the transaction and only when a trnid is passed. If it fails,
            ' the Catch block still returns "!" with its message even though the journal lines are
            ' already committed.
            If trnid > "" Then
                postvariance = False
                ' The months and years of the posting date and the due date are compared. A
                ' transfer posted in a different month from its due date asks GLBalance to post
                ' the variance.
                If Month(PBSDateDT) <> Month(PbsSet.Fields("DueDate").Value) Or Year(PBSDateDT) <> Year(PbsSet.Fields("DueDate").Value) Then
                    ' Example: a transfer due in one month but posted in the next sets the flag,
                    ' and so does the same month in a different year.
                    postvariance = True
                End If
                GLBalance(dbLocation, GLAutoPost, postvariance)
            End If
            ' The reply is "Success" here, or "!" followed by the message when the Catch block
            ' runs.
            XMLReply = "Success"
        Catch exp As Exception
            ' The error is logged under the class and method name before any rollback.
            PBS.LogError(Me.GetType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod.Name, exp.Message)
            ' Before commit this undoes the batch counter bump, all journal lines and the PbsSet
            ' mark together.
            If DBBeginTrans = True Then
                DBEngine.Rollback()
            End If
            ' errorMessage is left holding the message, so the shared field matches the text
            ' returned after the "!".
            errorMessage = exp.Message
            XMLReply = "!" & (errorMessage)
        End Try
        Return XMLReply
    End Function
End Class
