' Posts one purchase-style invoice, the current record of PbsSet, to the general ledger as a batch
' of rows in GLTrnSet, all inside one DBEngine transaction. Control account codes come from
' GLCTRLInfoSet and the next batch number comes from GLInfoSet. Each row written is also passed to
' PostGraph, and its account is added to the PostedGL list through AddGLPost. Invoices coded to
' the floor plan stock control are handed to FPUpdate instead. After the purchase rows come
' optional stock, non-stock COGS, floor plan and other-cost pairs. The invoice is then stamped as
' posted, the transaction is committed and, when trnid is given, GLBalance runs over the posted
' codes.
Partial Friend Class UpdateGL
    Public Function GIUpdate(ByVal exrate As Single, Optional ByVal trnid As String = "") As String
        Dim BugStr As String
        Dim TheCode As String
        Dim PostedGL As String
        Dim Division As String
        Dim RecNo As Double
        Dim TheDiv As String
        Dim StockCost As Double

        ' PostedGL collects every account code touched, for GLBalance after the commit. RecNo
        ' numbers this call's rows from 1 upward. TheDiv stays empty unless the purchase branch
        ' finds a division suffix.
        BugStr = ""
        PostedGL = ""
        RecNo = 0
        TheDiv = ""

        Try
            ' Trim(x & "") turns a null field into an empty string, so the > "" test means
            ' non-blank. A non-blank GLCode equal to the floor plan stock control leaves the whole
            ' posting to FPUpdate. This happens before BeginTrans, trnid is not passed on,
            ' FPUpdate's result is discarded, and an empty string is returned instead of "Success"
            ' or a "!" result.
            If Trim(PbsSet.Fields("GLCode").Value & "") > "" And Trim(PbsSet.Fields("GLCode").Value & "") = Trim(GLCTRLInfoSet.Fields("FloorPlanStockCtrl").Value & "") Then
                FPUpdate(exrate, "")
                GIUpdate = ""
                Exit Function
            End If
            ' Everything from here to CommitTrans is one transaction. DBBeginTrans tells the catch
            ' block whether a rollback is due, so it must be set straight after BeginTrans.
            DBEngine.BeginTrans()
            DBBeginTrans = True

            ' A GI entry coded directly to the stock control, where purchases and stock use
            ' different controls, skips the purchase, freight, creditor and GST rows entirely. It
            ' only forces GLUpdateStock on and takes a batch number, so the stock block below can
            ' still run. On this path TheDiv stays empty, so genDivision is given an empty
            ' division.
            If Trim(PbsSet.Fields("EnteredFrom").Value & "") = "GI" And Trim(PbsSet.Fields("Glcode").Value & "") > "" And Trim(PbsSet.Fields("Glcode").Value & "") = Trim(GLCTRLInfoSet.Fields("StockCtrl").Value & "") And Trim(GLCTRLInfoSet.Fields("PurchCtrl").Value & "") <> Trim(GLCTRLInfoSet.Fields("StockCtrl").Value & "") Then
                GLUpdateStock = True
                If EditRec(GLInfoSet) = False Then
                    Throw New Exception(errorMessage)
                End If
                ' Takes the next batch number: BatchNo is read (blank counts as 0), increased by
                ' one and saved back, so a stored 41 gives 42 for every row of this call. The
                ' write happens inside the transaction opened above.
                GLBatchNo = Val(GLInfoSet.Fields("BatchNo").Value & "") + 1
                GLInfoSet.Fields("BatchNo").Value = GLBatchNo
                If UpdateRec(GLInfoSet) = False Then
                    Throw New Exception(errorMessage)
                End If
            Else
                ' The purchase branch opens its first GLTrnSet row here, before the batch number
                ' is taken. The row's fields are filled only after GLInfoSet has been saved.
                If AddNewRec(GLTrnSet) = False Then
                    Throw New Exception(errorMessage)
                End If
                ' RecNo counts the rows written by this call and becomes each row's TransID. The
                ' purchase row is 1, and the freight, creditor, GST and later rows follow in write
                ' order. A skipped row takes no number.
                RecNo = RecNo + 1

                If EditRec(GLInfoSet) = False Then
                    Throw New Exception(errorMessage)
                End If
                GLBatchNo = Val(GLInfoSet.Fields("BatchNo").Value & "") + 1
                GLInfoSet.Fields("BatchNo").Value = GLBatchNo
                If UpdateRec(GLInfoSet) = False Then
                    Throw New Exception(errorMessage)
                End If

                ' Header fields are copied from the invoice onto each row: due date, date, area,
                ' an ID of CI plus the first eight characters of the invoice number, and the
                ' invoice number cut to the column's Size so an over-long value cannot overflow
                ' the field. Only this row and the freight row also carry EnteredFrom.
                GLTrnSet.Fields("DueDate").Value = PbsSet.Fields("DueDate").Value
                GLTrnSet.Fields("FromArea").Value = PbsSet.Fields("Area").Value & ""
                GLTrnSet.Fields("EnteredFrom").Value = Trim(PbsSet.Fields("EnteredFrom").Value & "")
                GLTrnSet.Fields("Date").Value = PbsSet.Fields("Date").Value
                GLTrnSet.Fields("ID").Value = "CI" & Left(PbsSet.Fields("InvNo").Value & "", 8)
                GLTrnSet.Fields("InvNo").Value = Left(PbsSet.Fields("Invno").Value & "", GLTrnSet.Fields("InvNo").Size)
                GLTrnSet.Fields("TrnType").Value = "CI"
                ' The debit account defaults to the purchases control passed through SetGLDiv. It
                ' is replaced by the invoice's own GLCode only when a Seek on GLSet finds that
                ' code, so an unknown or blank code leaves the purchases control in place.
                GLTrnSet.Fields("GLCode").Value = SetGLDiv(Trim(GLCTRLInfoSet.Fields("PurchCtrl").Value & ""))
                If Trim(PbsSet.Fields("Glcode").Value & "") > "" Then
                    GLSet.Seek("=", Trim(PbsSet.Fields("Glcode").Value & ""))
                    If Not GLSet.NoMatch Then
                        GLTrnSet.Fields("GLCode").Value = Trim(PbsSet.Fields("Glcode").Value & "")
                    End If
                End If
                ' Division keeps the trimmed debit code. It is later used for PostGraph and
                ' AddGLPost, and as GLFromCode on the creditor and GST rows.
                Division = Trim(GLTrnSet.Fields("GLCode").Value & "")
                Dim DotPos As Integer
                TheDiv = ""
                ' When no global GLDivision is set and the code contains a dot, TheDiv takes the
                ' dot and up to two following characters. For example, "4000.01" has its dot at
                ' position 5, so Mid gives ".01". TheDiv is then handed to genDivision for the
                ' freight, variance, floor plan and purchases codes below.
                If InStr(Division, ".") > 0 And GLDivision = "" Then
                    DotPos = InStr(Division, ".")
                    TheDiv = Trim(Mid(Division, DotPos, 3))
                End If
                ' GLUpdateStock decides whether the stock blocks below run. It is set when the
                ' invoice's GLUpdateStock field is True, when the debit code equals the trimmed
                ' purchases control, or for any GI entry; otherwise it stays False.
                GLUpdateStock = False
                If PbsSet.Fields("GLUpdateStock").Value = True Or Division = Trim(GLCTRLInfoSet.Fields("PurchCtrl").Value & "") Or Trim(PbsSet.Fields("EnteredFrom").Value & "") = "GI" Then
                    GLUpdateStock = True
                End If
                Dim GIPurchTot As Double

                GIPurchTot = 0
                GLTrnSet.Fields("CredCode").Value = PbsSet.Fields("SuppCode").Value & ""
                GLTrnSet.Fields("Reference").Value = Left(PbsSet.Fields("Name").Value & "", GLTrnSet.Fields("Reference").Size)
                ' With a separate freight control, freight is left out of this debit and posted on
                ' its own row below; without one, it is folded in. Example at exrate 1.5 with
                ' Subtotal 100 and Freight 10: either 150 here plus a freight row of 15, or a
                ' single 165. GIPurchTot takes this debit for PostGraph.
                If Trim(GLCTRLInfoSet.Fields("GIFreightCtrl").Value & "") > "" Then
                    GLTrnSet.Fields("Debit").Value = Val(PbsSet.Fields("Subtotal").Value & "") * exrate
                Else
                    GLTrnSet.Fields("Debit").Value = (Val(PbsSet.Fields("Subtotal").Value & "") + Val(PbsSet.Fields("Freight").Value & "")) * exrate
                End If
                GIPurchTot = Val(GLTrnSet.Fields("Debit").Value & "")
                ' GST is recorded on the purchase row only, converted at the same rate. The
                ' creditor and later rows set GST to 0.
                GLTrnSet.Fields("GST").Value = Val(PbsSet.Fields("GST").Value & "") * exrate
                GLTrnSet.Fields("Note").Value = Left(PbsSet.Fields("Message").Value & "", GLTrnSet.Fields("Note").Size)
                GLTrnSet.Fields("CredCtrl").Value = SetGLDiv(Trim(GLCTRLInfoSet.Fields("CredCtrl").Value & ""))
                GLTrnSet.Fields("GSTInputCtrl").Value = SetGLDiv(GLCTRLInfoSet.Fields("GSTInputCtrl").Value & "")
                GLTrnSet.Fields("GLStatus").Value = "GLC"
                ' Every row also carries the exchange rate, the shared batch number, its RecNo as
                ' TransID, status GLC and Lne 1.
                GLTrnSet.Fields("ExchangeRate").Value = exrate
                GLTrnSet.Fields("Batch").Value = GLBatchNo
                GLTrnSet.Fields("TransID").Value = RecNo
                GLTrnSet.Fields("GLFromCode").Value = ""
                GLTrnSet.Fields("Lne").Value = 1
                If UpdateRec(GLTrnSet) = False Then
                    Throw New Exception(errorMessage)
                End If
                ' Every row written is passed to PostGraph with its account, due date, "Inv" and
                ' the converted amount. The last argument is -1 for debit rows and 0 for credit
                ' rows throughout. AddGLPost then adds the account to PostedGL.
                PostGraph(Division, PbsSet.Fields("DueDate").Value, "Inv", GIPurchTot, -1)
                PostedGL = AddGLPost(PostedGL, Division)

                ' The freight row is written only when a freight control exists and the freight is
                ' non-zero. A zero freight adds no row, and RecNo does not advance.
                If Trim(GLCTRLInfoSet.Fields("GIFreightCtrl").Value & "") > "" Then
                    If Val(PbsSet.Fields("Freight").Value & "") <> 0 Then
                        If AddNewRec(GLTrnSet) = False Then
                            Throw New Exception(errorMessage)
                        End If
                        RecNo = RecNo + 1
                        GLTrnSet.Fields("DueDate").Value = PbsSet.Fields("DueDate").Value
                        GLTrnSet.Fields("FromArea").Value = PbsSet.Fields("Area").Value & ""
                        GLTrnSet.Fields("EnteredFrom").Value = Trim(PbsSet.Fields("EnteredFrom").Value & "")
                        GLTrnSet.Fields("Date").Value = PbsSet.Fields("Date").Value
                        GLTrnSet.Fields("ID").Value = "CI" & Left(PbsSet.Fields("InvNo").Value & "", 8)
                        GLTrnSet.Fields("InvNo").Value = Left(PbsSet.Fields("Invno").Value & "", GLTrnSet.Fields("InvNo").Size)
                        GLTrnSet.Fields("TrnType").Value = "CI"
                        ' The freight account is the freight control passed through SetGLDiv and
                        ' then genDivision with TheDiv. Division is overwritten with it, so the
                        ' creditor and GST rows then take the freight code as GLFromCode.
                        GLTrnSet.Fields("GLCode").Value = genDivision(SetGLDiv(Trim(GLCTRLInfoSet.Fields("GIFreightCtrl").Value & "")), TheDiv)
                        Division = Trim(GLTrnSet.Fields("GLCode").Value & "")

                        GLTrnSet.Fields("CredCode").Value = PbsSet.Fields("SuppCode").Value & ""
                        GLTrnSet.Fields("Reference").Value = Left(PbsSet.Fields("Name").Value & "", GLTrnSet.Fields("Reference").Size)

                        GLTrnSet.Fields("Debit").Value = Val(PbsSet.Fields("Freight").Value & "") * exrate
                        GIPurchTot = Val(GLTrnSet.Fields("Debit").Value & "") * exrate
                        GLTrnSet.Fields("Note").Value = Left(PbsSet.Fields("Message").Value & "", GLTrnSet.Fields("Note").Size)
                        GLTrnSet.Fields("CredCtrl").Value = SetGLDiv(Trim(GLCTRLInfoSet.Fields("CredCtrl").Value & ""))
                        GLTrnSet.Fields("GSTInputCtrl").Value = SetGLDiv(GLCTRLInfoSet.Fields("GSTInputCtrl").Value & "")
                        GLTrnSet.Fields("GLStatus").Value = "GLC"
                        GLTrnSet.Fields("ExchangeRate").Value = exrate
                        GLTrnSet.Fields("Batch").Value = GLBatchNo
                        GLTrnSet.Fields("TransID").Value = RecNo
                        GLTrnSet.Fields("GLFromCode").Value = ""
                        GLTrnSet.Fields("Lne").Value = 1
                        If UpdateRec(GLTrnSet) = False Then
                            Throw New Exception(errorMessage)
                        End If
                        PostGraph(Division, PbsSet.Fields("DueDate").Value, "Inv", Val(PbsSet.Fields("Freight").Value & "") * exrate, -1)
                        PostedGL = AddGLPost(PostedGL, Division)
                    End If
                End If

                ' The balancing credit goes to the creditors control, or to the customer control
                ' when the entry came from SI.
                TheCode = SetGLDiv(Trim(GLCTRLInfoSet.Fields("CredCtrl").Value & ""))

                If Trim(PbsSet.Fields("EnteredFrom").Value & "") = "SI" Then
                    TheCode = SetGLDiv(Trim(GLCTRLInfoSet.Fields("CustCtrl").Value & ""))
                End If

                If AddNewRec(GLTrnSet) = False Then
                    Throw New Exception(errorMessage)
                End If
                RecNo = RecNo + 1
                GLTrnSet.Fields("DueDate").Value = PbsSet.Fields("DueDate").Value
                GLTrnSet.Fields("FromArea").Value = PbsSet.Fields("Area").Value & ""
                GLTrnSet.Fields("Date").Value = PbsSet.Fields("Date").Value
                GLTrnSet.Fields("ID").Value = "CI" & Left(PbsSet.Fields("InvNo").Value & "", 8)
                GLTrnSet.Fields("InvNo").Value = Left(PbsSet.Fields("Invno").Value & "", GLTrnSet.Fields("InvNo").Size)
                GLTrnSet.Fields("TrnType").Value = "CI"
                GLTrnSet.Fields("GLCode").Value = TheCode

                GLTrnSet.Fields("CredCode").Value = PbsSet.Fields("SuppCode").Value & ""
                GLTrnSet.Fields("Reference").Value = Left(PbsSet.Fields("Name").Value & "", GLTrnSet.Fields("Reference").Size)

                ' The credit is the invoice Total at the exchange rate; for example, Total 115 at
                ' rate 2 gives 230. The debits above are built separately from Subtotal, Freight
                ' and GST, so the rows balance only when Total equals their sum.
                GLTrnSet.Fields("Credit").Value = Val(PbsSet.Fields("Total").Value & "") * exrate
                GLTrnSet.Fields("GST").Value = 0
                GLTrnSet.Fields("Note").Value = Left(PbsSet.Fields("Message").Value & "", GLTrnSet.Fields("Note").Size)
                GLTrnSet.Fields("CredCtrl").Value = ""
                GLTrnSet.Fields("GSTInputCtrl").Value = ""
                GLTrnSet.Fields("GLStatus").Value = "GLC"
                GLTrnSet.Fields("ExchangeRate").Value = exrate
                GLTrnSet.Fields("Batch").Value = GLBatchNo
                GLTrnSet.Fields("TransID").Value = RecNo
                ' GLFromCode links this credit to the debit account held in Division. The purchase
                ' and freight rows leave it empty.
                GLTrnSet.Fields("GLFromCode").Value = Division
                GLTrnSet.Fields("GLStatus").Value = "GLC"
                GLTrnSet.Fields("ExchangeRate").Value = exrate
                GLTrnSet.Fields("Lne").Value = 1
                If UpdateRec(GLTrnSet) = False Then
                    Throw New Exception(errorMessage)
                End If
                PostGraph(TheCode, PbsSet.Fields("DueDate").Value, "Inv", Val(PbsSet.Fields("Total").Value & "") * exrate, 0)
                PostedGL = AddGLPost(PostedGL, TheCode)

                ' A GST row is added only for non-zero GST, debiting the GST input control with
                ' the converted GST.
                If Val(PbsSet.Fields("GST").Value & "") <> 0 Then
                    If AddNewRec(GLTrnSet) = False Then
                        Throw New Exception(errorMessage)
                    End If
                    RecNo = RecNo + 1

                    GLTrnSet.Fields("DueDate").Value = PbsSet.Fields("DueDate").Value
                    GLTrnSet.Fields("FromArea").Value = PbsSet.Fields("Area").Value & ""
                    GLTrnSet.Fields("Date").Value = PbsSet.Fields("Date").Value
                    GLTrnSet.Fields("ID").Value = "CI" & Left(PbsSet.Fields("InvNo").Value & "", 8)
                    GLTrnSet.Fields("InvNo").Value = Left(PbsSet.Fields("Invno").Value & "", GLTrnSet.Fields("InvNo").Size)
                    GLTrnSet.Fields("TrnType").Value = "CI"
                    GLTrnSet.Fields("GLCode").Value = SetGLDiv(GLCTRLInfoSet.Fields("GSTInputCtrl").Value & "")
                    GLTrnSet.Fields("CredCode").Value = PbsSet.Fields("SuppCode").Value & ""
                    GLTrnSet.Fields("Reference").Value = Left(PbsSet.Fields("Name").Value & "", GLTrnSet.Fields("Reference").Size)

                    GLTrnSet.Fields("Debit").Value = Val(PbsSet.Fields("GST").Value & "") * exrate
                    GLTrnSet.Fields("GST").Value = 0
                    GLTrnSet.Fields("Note").Value = Left(PbsSet.Fields("Message").Value & "", GLTrnSet.Fields("Note").Size)
                    GLTrnSet.Fields("CredCtrl").Value = ""
                    GLTrnSet.Fields("GSTInputCtrl").Value = ""
                    GLTrnSet.Fields("GLStatus").Value = "GLC"
                    GLTrnSet.Fields("ExchangeRate").Value = exrate
                    GLTrnSet.Fields("Batch").Value = GLBatchNo
                    GLTrnSet.Fields("TransID").Value = RecNo
                    GLTrnSet.Fields("GLFromCode").Value = Division

                    GLTrnSet.Fields("Lne").Value = 1
                    If UpdateRec(GLTrnSet) = False Then
                        Throw New Exception(errorMessage)
                    End If
                    PostGraph(SetGLDiv(Trim(GLCTRLInfoSet.Fields("GSTInputCtrl").Value & "")), PbsSet.Fields("DueDate").Value, "Inv", Val(PbsSet.Fields("GST").Value & "") * exrate, -1)
                    PostedGL = AddGLPost(PostedGL, Trim(GLCTRLInfoSet.Fields("GSTInputCtrl").Value & ""))
                End If
            End If


            ' These stock postings cover the case where purchases and stock have separate
            ' controls, and they need both GLUpdateStock from above and GLSalesYN on Pbsinfoset.
            ' The block further down covers equal controls, so at most one of the two runs.
            If GLUpdateStock = True And Pbsinfoset.Fields("GLSalesYN").Value = True And Not (Trim(GLCTRLInfoSet.Fields("PurchCtrl").Value & "") = Trim(GLCTRLInfoSet.Fields("StockCtrl").Value & "")) Then
                If Infoset.Fields("AddFreight").Value = True Then
                    ' StockCost is the stock part of the invoice: Subtotal less non-stock COGS,
                    ' plus Freight when AddFreight is set, converted at exrate. Example at rate 1
                    ' with Subtotal 200, NSCOGS 50 and Freight 20: 170 with AddFreight, 150
                    ' without it.
                    StockCost = (Val(PbsSet.Fields("Subtotal").Value & "") - Val(PbsSet.Fields("NSCOGS").Value & "") + Val(PbsSet.Fields("Freight").Value & "")) * exrate
                Else
                    StockCost = (Val(PbsSet.Fields("Subtotal").Value & "") - Val(PbsSet.Fields("NSCOGS").Value & "")) * exrate
                End If

                ' When both floor plan controls are set, FloorPlanCost is taken out of StockCost
                ' as stored, without applying exrate, and posted by its own pair below. For
                ' example, 170 with FloorPlanCost 30 becomes 140.
                If Trim(GLCTRLInfoSet.Fields("FloorPlanCtrl").Value & "") > "" And Trim(GLCTRLInfoSet.Fields("FloorPlanStockCtrl").Value & "") > "" Then
                    StockCost = StockCost - Val(PbsSet.Fields("FloorPlanCost").Value & "")
                End If

                ' This row debits the stock control with StockCost. Its matching credit to the
                ' stock variance account is the last row of this block, guarded by the same
                ' StockCost <> 0 test, so the two always appear together.
                If StockCost <> 0 Then
                    If AddNewRec(GLTrnSet) = False Then
                        Throw New Exception(errorMessage)
                    End If
                    RecNo = RecNo + 1
                    GLTrnSet.Fields("DueDate").Value = PbsSet.Fields("DueDate").Value
                    GLTrnSet.Fields("FromArea").Value = PbsSet.Fields("Area").Value & ""
                    GLTrnSet.Fields("Date").Value = PbsSet.Fields("Date").Value
                    GLTrnSet.Fields("ID").Value = "CI" & Left(PbsSet.Fields("InvNo").Value & "", 8)
                    GLTrnSet.Fields("InvNo").Value = Left(PbsSet.Fields("Invno").Value & "", GLTrnSet.Fields("InvNo").Size)
                    GLTrnSet.Fields("TrnType").Value = "CI"
                    ' The stock debit uses the stock control through SetGLDiv only, without
                    ' TheDiv. The matching variance credit goes through genDivision.
                    GLTrnSet.Fields("GLCode").Value = SetGLDiv(Trim(GLCTRLInfoSet.Fields("StockCtrl").Value & ""))
                    GLTrnSet.Fields("CredCode").Value = PbsSet.Fields("SuppCode").Value & ""
                    GLTrnSet.Fields("Reference").Value = Left(PbsSet.Fields("Name").Value & "", GLTrnSet.Fields("Reference").Size)
                    GLTrnSet.Fields("Debit").Value = StockCost
                    GLTrnSet.Fields("GST").Value = 0
                    GLTrnSet.Fields("Note").Value = Left(PbsSet.Fields("Message").Value & "", GLTrnSet.Fields("Note").Size)
                    GLTrnSet.Fields("CredCtrl").Value = ""
                    GLTrnSet.Fields("GSTInputCtrl").Value = ""
                    GLTrnSet.Fields("GLStatus").Value = "GLC"
                    GLTrnSet.Fields("ExchangeRate").Value = exrate
                    GLTrnSet.Fields("Batch").Value = GLBatchNo
                    GLTrnSet.Fields("TransID").Value = RecNo
                    GLTrnSet.Fields("GLFromCode").Value = ""
                    GLTrnSet.Fields("Lne").Value = 1
                    If UpdateRec(GLTrnSet) = False Then
                        Throw New Exception(errorMessage)
                    End If
                    PostGraph(SetGLDiv(GLCTRLInfoSet.Fields("StockCtrl").Value & ""), PbsSet.Fields("DueDate").Value, "Inv", StockCost, -1)

                    PostedGL = AddGLPost(PostedGL, SetGLDiv(GLCTRLInfoSet.Fields("StockCtrl").Value & ""))
                End If

                ' Non-stock COGS is moved out when it is non-zero and a COGS control exists: a
                ' debit to that control here, then an equal credit to the stock variance account.
                If Val(PbsSet.Fields("NSCOGS").Value & "") <> 0 And Trim(GLCTRLInfoSet.Fields("NSCOGSCtrl").Value & "") > "" Then
                    If AddNewRec(GLTrnSet) = False Then
                        Throw New Exception(errorMessage)
                    End If
                    RecNo = RecNo + 1
                    GLTrnSet.Fields("DueDate").Value = PbsSet.Fields("DueDate").Value
                    GLTrnSet.Fields("FromArea").Value = PbsSet.Fields("Area").Value & ""
                    GLTrnSet.Fields("Date").Value = PbsSet.Fields("Date").Value
                    GLTrnSet.Fields("ID").Value = "CI" & Left(PbsSet.Fields("InvNo").Value & "", 8)
                    GLTrnSet.Fields("InvNo").Value = Left(PbsSet.Fields("Invno").Value & "", GLTrnSet.Fields("InvNo").Size)
                    GLTrnSet.Fields("TrnType").Value = "CI"
                    GLTrnSet.Fields("GLCode").Value = SetGLDiv(Trim(GLCTRLInfoSet.Fields("NSCOGSCtrl").Value & ""))

                    GLTrnSet.Fields("CredCode").Value = PbsSet.Fields("SuppCode").Value & ""

                    GLTrnSet.Fields("Reference").Value = Left(PbsSet.Fields("Name").Value & "", GLTrnSet.Fields("Reference").Size)
                    GLTrnSet.Fields("Debit").Value = Val(PbsSet.Fields("NSCOGS").Value & "") * exrate
                    GLTrnSet.Fields("GST").Value = 0
                    GLTrnSet.Fields("Note").Value = Left(PbsSet.Fields("Message").Value & "", GLTrnSet.Fields("Note").Size)
                    GLTrnSet.Fields("CredCtrl").Value = ""
                    GLTrnSet.Fields("GSTInputCtrl").Value = ""
                    GLTrnSet.Fields("GLStatus").Value = "GLC"
                    GLTrnSet.Fields("ExchangeRate").Value = exrate
                    GLTrnSet.Fields("Batch").Value = GLBatchNo
                    GLTrnSet.Fields("TransID").Value = RecNo
                    GLTrnSet.Fields("GLFromCode").Value = ""
                    GLTrnSet.Fields("Lne").Value = 1
                    If UpdateRec(GLTrnSet) = False Then
                        Throw New Exception(errorMessage)
                    End If
                    PostGraph(SetGLDiv(GLCTRLInfoSet.Fields("NSCOGSCtrl").Value & ""), PbsSet.Fields("DueDate").Value, "Inv", Val(PbsSet.Fields("NSCOGS").Value & "") * exrate, -1)
                    PostedGL = AddGLPost(PostedGL, GLCTRLInfoSet.Fields("NSCOGSCtrl").Value & "")

                    ' This is the credit half of the non-stock COGS pair: the same converted
                    ' amount on the variance account, with TheDiv applied through genDivision.
                    If AddNewRec(GLTrnSet) = False Then
                        Throw New Exception(errorMessage)
                    End If
                    RecNo = RecNo + 1
                    GLTrnSet.Fields("DueDate").Value = PbsSet.Fields("DueDate").Value
                    GLTrnSet.Fields("FromArea").Value = PbsSet.Fields("Area").Value & ""
                    GLTrnSet.Fields("Date").Value = PbsSet.Fields("Date").Value
                    GLTrnSet.Fields("ID").Value = "CI" & Left(PbsSet.Fields("InvNo").Value & "", 8)
                    GLTrnSet.Fields("InvNo").Value = Left(PbsSet.Fields("Invno").Value & "", GLTrnSet.Fields("InvNo").Size)
                    GLTrnSet.Fields("TrnType").Value = "CI"
                    GLTrnSet.Fields("GLCode").Value = genDivision(SetGLDiv(GLCTRLInfoSet.Fields("StockVarCtrl").Value & ""), TheDiv)
                    GLTrnSet.Fields("CredCode").Value = PbsSet.Fields("SuppCode").Value & ""

                    GLTrnSet.Fields("Reference").Value = Left(PbsSet.Fields("Name").Value & "", GLTrnSet.Fields("Reference").Size)
                    GLTrnSet.Fields("Credit").Value = Val(PbsSet.Fields("NSCOGS").Value & "") * exrate
                    GLTrnSet.Fields("GST").Value = 0
                    GLTrnSet.Fields("Note").Value = Left(PbsSet.Fields("Message").Value & "", GLTrnSet.Fields("Note").Size)
                    GLTrnSet.Fields("CredCtrl").Value = ""
                    GLTrnSet.Fields("GSTInputCtrl").Value = ""
                    GLTrnSet.Fields("GLStatus").Value = "GLC"

                    GLTrnSet.Fields("ExchangeRate").Value = exrate
                    GLTrnSet.Fields("Batch").Value = GLBatchNo
                    GLTrnSet.Fields("TransID").Value = RecNo
                    GLTrnSet.Fields("GLFromCode").Value = ""
                    GLTrnSet.Fields("Lne").Value = 1
                    If UpdateRec(GLTrnSet) = False Then
                        Throw New Exception(errorMessage)
                    End If
                    PostGraph(SetGLDiv(GLCTRLInfoSet.Fields("StockVarCtrl").Value & ""), PbsSet.Fields("DueDate").Value, "Inv", Val(PbsSet.Fields("NSCOGS").Value & "") * exrate, 0)
                    PostedGL = AddGLPost(PostedGL, SetGLDiv(GLCTRLInfoSet.Fields("StockVarCtrl").Value & ""))
                End If

                ' Floor plan cost is posted as a balanced pair only when it is non-zero and both
                ' floor plan controls are set, which are the same controls that reduced StockCost
                ' above. The pair debits floor plan stock first, then credits the floor plan
                ' control.
                If Val(PbsSet.Fields("FloorPlanCost").Value & "") <> 0 And Trim(GLCTRLInfoSet.Fields("FloorPlanCtrl").Value & "") > "" And Trim(GLCTRLInfoSet.Fields("FloorPlanStockCtrl").Value & "") > "" Then
                    If AddNewRec(GLTrnSet) = False Then
                        Throw New Exception(errorMessage)
                    End If
                    RecNo = RecNo + 1
                    GLTrnSet.Fields("DueDate").Value = PbsSet.Fields("DueDate").Value
                    GLTrnSet.Fields("FromArea").Value = PbsSet.Fields("Area").Value & ""
                    GLTrnSet.Fields("Date").Value = PbsSet.Fields("Date").Value
                    GLTrnSet.Fields("ID").Value = "CI" & Left(PbsSet.Fields("InvNo").Value & "", 8)
                    GLTrnSet.Fields("InvNo").Value = Left(PbsSet.Fields("Invno").Value & "", GLTrnSet.Fields("InvNo").Size)
                    GLTrnSet.Fields("TrnType").Value = "CI"

                    GLTrnSet.Fields("GLCode").Value = SetGLDiv(Trim(GLCTRLInfoSet.Fields("FloorPlanStockCtrl").Value & ""))
                    GLTrnSet.Fields("CredCode").Value = PbsSet.Fields("SuppCode").Value & ""

                    GLTrnSet.Fields("Reference").Value = Left(PbsSet.Fields("Name").Value & "", GLTrnSet.Fields("Reference").Size)

                    GLTrnSet.Fields("Debit").Value = Val(PbsSet.Fields("FloorPlanCost").Value & "") * exrate
                    GLTrnSet.Fields("GST").Value = 0
                    GLTrnSet.Fields("Note").Value = Left(PbsSet.Fields("Message").Value & "", GLTrnSet.Fields("Note").Size)
                    GLTrnSet.Fields("CredCtrl").Value = ""
                    GLTrnSet.Fields("GSTInputCtrl").Value = ""
                    GLTrnSet.Fields("GLStatus").Value = "GLC"
                    GLTrnSet.Fields("ExchangeRate").Value = exrate
                    GLTrnSet.Fields("Batch").Value = GLBatchNo
                    GLTrnSet.Fields("TransID").Value = RecNo
                    GLTrnSet.Fields("GLFromCode").Value = ""
                    GLTrnSet.Fields("Lne").Value = 1
                    If UpdateRec(GLTrnSet) = False Then
                        Throw New Exception(errorMessage)
                    End If
                    PostGraph(SetGLDiv(GLCTRLInfoSet.Fields("FloorPlanStockCtrl").Value & ""), PbsSet.Fields("DueDate").Value, "Inv", Val(PbsSet.Fields("FloorPlanCost").Value & "") * exrate, -1)
                    PostedGL = AddGLPost(PostedGL, SetGLDiv(GLCTRLInfoSet.Fields("FloorPlanStockCtrl").Value & ""))

                    ' This is the credit half of the floor plan pair, with TheDiv applied to the
                    ' floor plan control.
                    If AddNewRec(GLTrnSet) = False Then
                        Throw New Exception(errorMessage)
                    End If
                    RecNo = RecNo + 1
                    GLTrnSet.Fields("DueDate").Value = PbsSet.Fields("DueDate").Value
                    GLTrnSet.Fields("FromArea").Value = PbsSet.Fields("Area").Value & ""
                    GLTrnSet.Fields("Date").Value = PbsSet.Fields("Date").Value
                    GLTrnSet.Fields("ID").Value = "CI" & Left(PbsSet.Fields("InvNo").Value & "", 8)
                    GLTrnSet.Fields("InvNo").Value = Left(PbsSet.Fields("Invno").Value & "", GLTrnSet.Fields("InvNo").Size)
                    GLTrnSet.Fields("TrnType").Value = "CI"

                    GLTrnSet.Fields("GLCode").Value = genDivision(SetGLDiv(GLCTRLInfoSet.Fields("FloorPlanCtrl").Value & ""), TheDiv)
                    GLTrnSet.Fields("CredCode").Value = PbsSet.Fields("SuppCode").Value & ""

                    GLTrnSet.Fields("Reference").Value = Left(PbsSet.Fields("Name").Value & "", GLTrnSet.Fields("Reference").Size)
                    GLTrnSet.Fields("Credit").Value = Val(PbsSet.Fields("FloorPlanCost").Value & "") * exrate
                    GLTrnSet.Fields("GST").Value = 0
                    GLTrnSet.Fields("Note").Value = Left(PbsSet.Fields("Message").Value & "", GLTrnSet.Fields("Note").Size)
                    GLTrnSet.Fields("CredCtrl").Value = ""
                    GLTrnSet.Fields("GSTInputCtrl").Value = ""
                    GLTrnSet.Fields("GLStatus").Value = "GLC"
                    GLTrnSet.Fields("ExchangeRate").Value = exrate
                    GLTrnSet.Fields("Batch").Value = GLBatchNo
                    GLTrnSet.Fields("TransID").Value = RecNo
                    GLTrnSet.Fields("GLFromCode").Value = ""
                    GLTrnSet.Fields("Lne").Value = 1
                    If UpdateRec(GLTrnSet) = False Then
                        Throw New Exception(errorMessage)
                    End If
                    PostGraph(SetGLDiv(GLCTRLInfoSet.Fields("FloorPlanCtrl").Value & ""), PbsSet.Fields("DueDate").Value, "Inv", Val(PbsSet.Fields("FloorPlanCost").Value & "") * exrate, 0)
                    PostedGL = AddGLPost(PostedGL, SetGLDiv(GLCTRLInfoSet.Fields("FloorPlanCtrl").Value & ""))
                End If

                ' This credit balances the stock debit written at the start of this block, on the
                ' stock variance account with TheDiv applied.
                If StockCost <> 0 Then
                    If AddNewRec(GLTrnSet) = False Then
                        Throw New Exception(errorMessage)
                    End If
                    RecNo = RecNo + 1
                    GLTrnSet.Fields("DueDate").Value = PbsSet.Fields("DueDate").Value
                    GLTrnSet.Fields("FromArea").Value = PbsSet.Fields("Area").Value & ""
                    GLTrnSet.Fields("Date").Value = PbsSet.Fields("Date").Value
                    GLTrnSet.Fields("ID").Value = "CI" & Left(PbsSet.Fields("InvNo").Value & "", 8)
                    GLTrnSet.Fields("InvNo").Value = Left(PbsSet.Fields("Invno").Value & "", GLTrnSet.Fields("InvNo").Size)
                    GLTrnSet.Fields("TrnType").Value = "CI"
                    GLTrnSet.Fields("GLCode").Value = genDivision(SetGLDiv(GLCTRLInfoSet.Fields("StockVarCtrl").Value & ""), TheDiv)
                    GLTrnSet.Fields("CredCode").Value = PbsSet.Fields("SuppCode").Value & ""

                    GLTrnSet.Fields("Reference").Value = Left(PbsSet.Fields("Name").Value & "", GLTrnSet.Fields("Reference").Size)
                    GLTrnSet.Fields("Credit").Value = StockCost
                    GLTrnSet.Fields("GST").Value = 0
                    GLTrnSet.Fields("Note").Value = Left(PbsSet.Fields("Message").Value & "", GLTrnSet.Fields("Note").Size)
                    GLTrnSet.Fields("CredCtrl").Value = ""
                    GLTrnSet.Fields("GSTInputCtrl").Value = ""
                    GLTrnSet.Fields("GLStatus").Value = "GLC"
                    GLTrnSet.Fields("ExchangeRate").Value = exrate
                    GLTrnSet.Fields("Batch").Value = GLBatchNo
                    GLTrnSet.Fields("TransID").Value = RecNo
                    GLTrnSet.Fields("GLFromCode").Value = ""
                    GLTrnSet.Fields("Lne").Value = 1
                    If UpdateRec(GLTrnSet) = False Then
                        Throw New Exception(errorMessage)
                    End If
                    PostGraph(SetGLDiv(GLCTRLInfoSet.Fields("StockVarCtrl").Value & ""), PbsSet.Fields("DueDate").Value, "Inv", StockCost, 0)
                    PostedGL = AddGLPost(PostedGL, GLCTRLInfoSet.Fields("StockVarCtrl").Value & "")
                End If
            End If

            ' When purchases and stock share one control, no stock rows are written. Only
            ' non-stock COGS is moved from the shared purchases control to the COGS control.
            If GLUpdateStock = True And Pbsinfoset.Fields("GLSalesYN").Value = True And (Trim(GLCTRLInfoSet.Fields("PurchCtrl").Value & "") = Trim(GLCTRLInfoSet.Fields("StockCtrl").Value & "")) Then
                If Val(PbsSet.Fields("NSCOGS").Value & "") <> 0 And Trim(GLCTRLInfoSet.Fields("NSCOGSCtrl").Value & "") > "" Then
                    If AddNewRec(GLTrnSet) = False Then
                        Throw New Exception(errorMessage)
                    End If
                    RecNo = RecNo + 1
                    GLTrnSet.Fields("DueDate").Value = PbsSet.Fields("DueDate").Value
                    GLTrnSet.Fields("FromArea").Value = PbsSet.Fields("Area").Value & ""
                    GLTrnSet.Fields("Date").Value = PbsSet.Fields("Date").Value
                    GLTrnSet.Fields("ID").Value = "CI" & Left(PbsSet.Fields("InvNo").Value & "", 8)
                    GLTrnSet.Fields("InvNo").Value = Left(PbsSet.Fields("Invno").Value & "", GLTrnSet.Fields("InvNo").Size)
                    GLTrnSet.Fields("TrnType").Value = "CI"
                    GLTrnSet.Fields("GLCode").Value = SetGLDiv(Trim(GLCTRLInfoSet.Fields("NSCOGSCtrl").Value & ""))
                    GLTrnSet.Fields("CredCode").Value = PbsSet.Fields("SuppCode").Value & ""

                    GLTrnSet.Fields("Reference").Value = Left(PbsSet.Fields("Name").Value & "", GLTrnSet.Fields("Reference").Size)
                    GLTrnSet.Fields("Debit").Value = Val(PbsSet.Fields("NSCOGS").Value & "") * exrate
                    GLTrnSet.Fields("GST").Value = 0
                    GLTrnSet.Fields("Note").Value = Left(PbsSet.Fields("Message").Value & "", GLTrnSet.Fields("Note").Size)
                    GLTrnSet.Fields("CredCtrl").Value = ""
                    GLTrnSet.Fields("GSTInputCtrl").Value = ""
                    GLTrnSet.Fields("GLStatus").Value = "GLC"
                    GLTrnSet.Fields("ExchangeRate").Value = exrate
                    GLTrnSet.Fields("Batch").Value = GLBatchNo
                    GLTrnSet.Fields("TransID").Value = RecNo
                    GLTrnSet.Fields("GLFromCode").Value = ""
                    GLTrnSet.Fields("Lne").Value = 1
                    If UpdateRec(GLTrnSet) = False Then
                        Throw New Exception(errorMessage)
                    End If
                    PostGraph(SetGLDiv(GLCTRLInfoSet.Fields("NSCOGSCtrl").Value & ""), PbsSet.Fields("DueDate").Value, "Inv", Val(PbsSet.Fields("NSCOGS").Value & "") * exrate, -1)
                    PostedGL = AddGLPost(PostedGL, SetGLDiv(GLCTRLInfoSet.Fields("NSCOGSCtrl").Value & ""))

                    ' This is the credit half: the converted NSCOGS leaves the purchases control,
                    ' with TheDiv applied.
                    If AddNewRec(GLTrnSet) = False Then
                        Throw New Exception(errorMessage)
                    End If
                    RecNo = RecNo + 1
                    GLTrnSet.Fields("DueDate").Value = PbsSet.Fields("DueDate").Value
                    GLTrnSet.Fields("FromArea").Value = PbsSet.Fields("Area").Value & ""
                    GLTrnSet.Fields("Date").Value = PbsSet.Fields("Date").Value
                    GLTrnSet.Fields("ID").Value = "CI" & Left(PbsSet.Fields("InvNo").Value & "", 8)
                    GLTrnSet.Fields("InvNo").Value = Left(PbsSet.Fields("Invno").Value & "", GLTrnSet.Fields("InvNo").Size)
                    GLTrnSet.Fields("TrnType").Value = "CI"
                    GLTrnSet.Fields("GLCode").Value = genDivision(SetGLDiv(GLCTRLInfoSet.Fields("PurchCtrl").Value & ""), TheDiv)
                    GLTrnSet.Fields("CredCode").Value = PbsSet.Fields("SuppCode").Value & ""

                    GLTrnSet.Fields("Reference").Value = Left(PbsSet.Fields("Name").Value & "", GLTrnSet.Fields("Reference").Size)
                    GLTrnSet.Fields("Credit").Value = Val(PbsSet.Fields("NSCOGS").Value & "") * exrate
                    GLTrnSet.Fields("GST").Value = 0
                    GLTrnSet.Fields("Note").Value = Left(PbsSet.Fields("Message").Value & "", GLTrnSet.Fields("Note").Size)
                    GLTrnSet.Fields("CredCtrl").Value = ""
                    GLTrnSet.Fields("GSTInputCtrl").Value = ""
                    GLTrnSet.Fields("GLStatus").Value = "GLC"
                    GLTrnSet.Fields("ExchangeRate").Value = exrate
                    GLTrnSet.Fields("Batch").Value = GLBatchNo
                    GLTrnSet.Fields("TransID").Value = RecNo
                    GLTrnSet.Fields("GLFromCode").Value = ""
                    GLTrnSet.Fields("Lne").Value = 1
                    If UpdateRec(GLTrnSet) = False Then
                        Throw New Exception(errorMessage)
                    End If
                    PostGraph(SetGLDiv(GLCTRLInfoSet.Fields("PurchCtrl").Value & ""), PbsSet.Fields("DueDate").Value, "Inv", Val(PbsSet.Fields("NSCOGS").Value & "") * exrate, 0)
                    PostedGL = AddGLPost(PostedGL, GLCTRLInfoSet.Fields("PurchCtrl").Value & "")
                End If
            End If

            ' Other cost is posted as a stock debit and a variance credit of the same signed
            ' amount, whatever GLUpdateStock is. The test on the absolute value skips anything
            ' under one cent: -5 posts two rows of -5 each, while 0.004 posts nothing.
            If Math.Abs(Val(PbsSet.Fields("OtherCost").Value & "")) >= 0.01 Then
                'allow for negative other costs
                If AddNewRec(GLTrnSet) = False Then
                    Throw New Exception(errorMessage)
                End If
                RecNo = RecNo + 1
                GLTrnSet.Fields("DueDate").Value = PbsSet.Fields("DueDate").Value
                GLTrnSet.Fields("FromArea").Value = PbsSet.Fields("Area").Value & ""
                GLTrnSet.Fields("Date").Value = PbsSet.Fields("Date").Value
                GLTrnSet.Fields("ID").Value = "CI" & Left(PbsSet.Fields("InvNo").Value & "", 8)
                GLTrnSet.Fields("InvNo").Value = Left(PbsSet.Fields("Invno").Value & "", GLTrnSet.Fields("InvNo").Size)
                GLTrnSet.Fields("TrnType").Value = "CI"
                GLTrnSet.Fields("GLCode").Value = SetGLDiv(Trim(GLCTRLInfoSet.Fields("StockCtrl").Value & ""))

                GLTrnSet.Fields("CredCode").Value = PbsSet.Fields("SuppCode").Value & ""

                ' Other-cost rows use a fixed reference text instead of the supplier name, cut to
                ' the column size.
                GLTrnSet.Fields("Reference").Value = Left("Neg. Qty Variance", GLTrnSet.Fields("Reference").Size)
                ' The signed amount is written straight into Debit, so a negative other cost gives
                ' a negative debit rather than a credit.
                GLTrnSet.Fields("Debit").Value = Val(PbsSet.Fields("OtherCost").Value & "") * exrate
                GLTrnSet.Fields("GST").Value = 0
                GLTrnSet.Fields("Note").Value = Left(PbsSet.Fields("Message").Value & "", GLTrnSet.Fields("Note").Size)
                GLTrnSet.Fields("CredCtrl").Value = ""
                GLTrnSet.Fields("GSTInputCtrl").Value = ""
                GLTrnSet.Fields("GLStatus").Value = "GLC"
                GLTrnSet.Fields("ExchangeRate").Value = exrate
                GLTrnSet.Fields("Batch").Value = GLBatchNo
                GLTrnSet.Fields("TransID").Value = RecNo
                GLTrnSet.Fields("GLFromCode").Value = ""
                GLTrnSet.Fields("Lne").Value = 1
                If UpdateRec(GLTrnSet) = False Then
                    Throw New Exception(errorMessage)
                End If
                PostGraph(SetGLDiv(GLCTRLInfoSet.Fields("StockCtrl").Value & ""), PbsSet.Fields("DueDate").Value, "Inv", Val(PbsSet.Fields("OtherCost").Value & "") * exrate, -1)
                PostedGL = AddGLPost(PostedGL, GLCTRLInfoSet.Fields("StockCtrl").Value & "")

                ' This is the matching credit to the variance account, with TheDiv applied and the
                ' same signed amount.
                If AddNewRec(GLTrnSet) = False Then
                    Throw New Exception(errorMessage)
                End If
                RecNo = RecNo + 1
                GLTrnSet.Fields("DueDate").Value = PbsSet.Fields("DueDate").Value
                GLTrnSet.Fields("FromArea").Value = PbsSet.Fields("Area").Value & ""
                GLTrnSet.Fields("Date").Value = PbsSet.Fields("Date").Value
                GLTrnSet.Fields("ID").Value = "CI" & Left(PbsSet.Fields("InvNo").Value & "", 8)
                GLTrnSet.Fields("InvNo").Value = Left(PbsSet.Fields("Invno").Value & "", GLTrnSet.Fields("InvNo").Size)
                GLTrnSet.Fields("TrnType").Value = "CI"
                GLTrnSet.Fields("GLCode").Value = genDivision(SetGLDiv(GLCTRLInfoSet.Fields("StockVarCtrl").Value & ""), TheDiv)

                GLTrnSet.Fields("CredCode").Value = PbsSet.Fields("SuppCode").Value & ""

                GLTrnSet.Fields("Reference").Value = Left("Neg. Qty Variance", GLTrnSet.Fields("Reference").Size)
                GLTrnSet.Fields("Credit").Value = Val(PbsSet.Fields("OtherCost").Value & "") * exrate
                GLTrnSet.Fields("GST").Value = 0
                GLTrnSet.Fields("Note").Value = Left(PbsSet.Fields("Message").Value & "", GLTrnSet.Fields("Note").Size)
                GLTrnSet.Fields("CredCtrl").Value = ""
                GLTrnSet.Fields("GSTInputCtrl").Value = ""
                GLTrnSet.Fields("GLStatus").Value = "GLC"
                GLTrnSet.Fields("ExchangeRate").Value = exrate
                GLTrnSet.Fields("Batch").Value = GLBatchNo
                GLTrnSet.Fields("TransID").Value = RecNo
                GLTrnSet.Fields("GLFromCode").Value = ""
                GLTrnSet.Fields("Lne").Value = 1
                If UpdateRec(GLTrnSet) = False Then
                    Throw New Exception(errorMessage)
                End If
                PostGraph(SetGLDiv(GLCTRLInfoSet.Fields("StockVarCtrl").Value & ""), PbsSet.Fields("DueDate").Value, "Inv", Val(PbsSet.Fields("OtherCost").Value & "") * exrate, 0)
                PostedGL = AddGLPost(PostedGL, GLCTRLInfoSet.Fields("StockVarCtrl").Value & "")
            End If

            ' The invoice is stamped with the posting date, GLC status and the batch number inside
            ' the same transaction as its rows, so the stamp is committed or rolled back together
            ' with them.
            If EditRec(PbsSet) = False Then
                Throw New Exception(errorMessage)
            End If
            PbsSet.Fields("GLPosted").Value = PBSDateDT
            PbsSet.Fields("GLStatus").Value = "GLC"
            PbsSet.Fields("GLBatch").Value = GLBatchNo
            If UpdateRec(PbsSet) = False Then
                Throw New Exception(errorMessage)
            End If

            ' The flag is cleared after committing, so the catch block rolls back a failed commit
            ' but never a committed posting.
            DBEngine.CommitTrans()
            DBBeginTrans = False

            ' Balances are refreshed only when a trnid is given, and only after the commit. The
            ' same month number in another year also counts as a change.
            If trnid > "" Then
                Dim DateChanged As Boolean
                DateChanged = False
                ' The month and year of the posting date and the due date are compared.
                If Month(PBSDateDT) <> Month(PbsSet.Fields("DueDate").Value) Or Year(PBSDateDT) <> Year(PbsSet.Fields("DueDate").Value) Then
                    ' For example, posting in month 3 with the due date in month 4 gives True,
                    ' while two days in the same month and year give False.
                    DateChanged = True
                End If
                ' GLBalance receives the database location, the accumulated list of posted codes
                ' and the month flag.
                GLBalance(dbLocation, PostedGL, DateChanged)
            End If
            ' "Success" is returned only on this path, after the commit and the optional
            ' balancing.
            GIUpdate = "Success"
            Exit Function

        Catch ex As Exception
            ' Any failed step throws with errorMessage and lands here. The error is logged under
            ' the class and method name, and a rollback happens only if the transaction is still
            ' open. An error from GLBalance arrives after the commit, so the posting stays while
            ' the result still starts with "!".
            PBS.LogError(Me.GetType().Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message)
            If DBBeginTrans = True Then DBEngine.Rollback()
            errorMessage = ex.Message
            ' A failure is marked by a leading "!" followed by the message, and errorMessage keeps
            ' the same text.
            GIUpdate = "!" & errorMessage
        End Try
    End Function
End Class
