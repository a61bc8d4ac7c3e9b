' Posts the supplier invoice held in the current PbsSet record to the general ledger as GLTrnSet
' rows inside one database transaction. GIUpdate either passes floor-plan stock invoices to
' FPUpdate, or takes a new batch number from GLInfoSet and writes debit rows for purchases,
' freight and GST against one control-account credit. It then adds stock, non-stock cost of goods,
' floor-plan and variance pairs, depending on GLCTRLInfoSet, Pbsinfoset and Infoset settings. Each
' saved row is followed by PostGraph and AddGLPost, and the gathered account list goes to
' GLBalance after commit. The method reads shared recordsets at their current records and shares
' GLBatchNo, GLUpdateStock, DBBeginTrans and errorMessage with the rest of the class.
Partial Friend Class UpdateGL
 
    ''' <summary>
    ''' Returns one of three results. "Success" means the posting was committed, an empty string
    ''' means the invoice was handed to FPUpdate, and "!" followed by the error text means a
    ''' failure, so callers can test the first character. exrate scales the PbsSet amounts that are
    ''' posted and is stored on each row. A non-empty trnid only decides whether GLBalance runs
    ''' after commit.
    ''' </summary>
    Public Function GIUpdate(ByVal exrate As Single, Optional ByVal trnid As String = "") As String

        Dim Str2 As String = ""
        ' Row counter for this call. Each GLTrnSet row increments it before use, so rows are
        ' numbered 1, 2, 3 in the order written, and the count restarts on every call.
        Dim TransID As Double = 0
        Dim sDesc As String = ""
        ' Credit holds the stock value debited to StockCtrl and later credited back to
        ' StockVarCtrl in section (3), and it stays 0 when that section is skipped. Cost keeps the
        ' amount of the first debit row for PostGraph.
        Dim Credit, Cost As Double
        Dim StrAcc2 As String
        Dim CredCtrlAcc As String
        Dim DivisionCode As String = ""
        Try
            ' Invoices coded directly to the floor-plan stock account go to FPUpdate before any
            ' transaction is opened. The empty return marks this case apart from "Success". The >
            ' "" test stops an empty GLCode from matching an empty control field.
            If Trim$(PbsSet.Fields("GLCode").Value & "") > "" And Trim$(PbsSet.Fields("GLCode").Value & "") = Trim$(GLCTRLInfoSet.Fields("FloorPlanStockCtrl").Value & "") Then
                FPUpdate(exrate, "")
                Return ""
            End If
            ' The ledger rows, the batch counter increment and the PbsSet status stamp are all
            ' written between BeginTrans and CommitTrans, so a failure part way through rolls all
            ' of them back together.
            DBEngine.BeginTrans()

            ' Tells the Catch block that a transaction is open and must be rolled back.
            DBBeginTrans = True
            ' This branch handles GI invoices coded straight to StockCtrl when StockCtrl differs
            ' from PurchCtrl. It writes no purchase, creditor or GST rows: it only reserves a
            ' batch number and forces the stock section below. DivisionCode stays empty on this
            ' path.
            If Trim(PbsSet.Fields("EnteredFrom").Value & "") = "GI" And Trim(PbsSet.Fields("Glcode").Value & "") > "" And Trim(PbsSet.Fields("Glcode").Value & "") = Trim(GLCTRLInfoSet.Fields("StockCtrl").Value & "") And Trim(GLCTRLInfoSet.Fields("PurchCtrl").Value & "") <> Trim(GLCTRLInfoSet.Fields("StockCtrl").Value & "") Then
                ' Set here because this branch skips the tests that normally decide stock posting.
                GLUpdateStock = True
                EditRec(GLInfoSet)
                ' Reserves the next batch number by incrementing the counter stored in GLInfoSet,
                ' and every row of this call and the PbsSet record carry it. Val of an empty field
                ' gives 0, so the first batch is 1.
                GLBatchNo = Val(GLInfoSet.Fields("BatchNo").Value & "") + 1
                GLInfoSet.Fields("BatchNo").Value = GLBatchNo
                UpdateRec(GLInfoSet)
            Else
                ' Normal path, row (1). AddNewRec opens a new GLTrnSet row, which is filled field
                ' by field and saved by UpdateRec, the same pattern every later row follows.
                AddNewRec(GLTrnSet)
                TransID = TransID + 1

                EditRec(GLInfoSet)
                GLBatchNo = Val(GLInfoSet.Fields("BatchNo").Value & "") + 1
                GLInfoSet.Fields("BatchNo").Value = GLBatchNo
                UpdateRec(GLInfoSet)
                '(1) update the purchase account with the product ordered
                GLTrnSet.Fields("DueDate").Value = PbsSet.Fields("DueDate").Value
                GLTrnSet.Fields("FromArea").Value = PbsSet.Fields("Area").Value & ""
                GLTrnSet.Fields("EnteredFrom").Value = Trim(PbsSet.Fields("EnteredFrom").Value & "")
                GLTrnSet.Fields("Date").Value = PbsSet.Fields("Date").Value
                ' ID is the fixed prefix plus at most the first 8 characters of the invoice
                ' number. InvNo is cut to the column's Size, and every row of this invoice repeats
                ' the same pair.
                GLTrnSet.Fields("ID").Value = "CI" + Left(PbsSet.Fields("InvNo").Value & "", 8)
                GLTrnSet.Fields("InvNo").Value = Left(PbsSet.Fields("Invno").Value & "", GLTrnSet.Fields("InvNo").Size)
                GLTrnSet.Fields("TrnType").Value = "CI"
                ' Defaults to PurchCtrl passed through SetGLDiv. An invoice GLCode replaces it, as
                ' typed and without SetGLDiv, only when a Seek finds that code in GLSet; an
                ' unknown code falls back to PurchCtrl.
                GLTrnSet.Fields("GLCode").Value = SetGLDiv(Trim(GLCTRLInfoSet.Fields("PurchCtrl").Value & ""))
                If Trim(PbsSet.Fields("Glcode").Value & "") > "" Then
                    GLSet.Seek("=", Trim(PbsSet.Fields("Glcode").Value & ""))
                    If Not GLSet.NoMatch Then
                        GLTrnSet.Fields("GLCode").Value = Trim(PbsSet.Fields("Glcode").Value & "")
                    End If
                End If

                ' StrAcc2 is the account actually debited. It is reused for PostGraph, for
                ' AddGLPost and as GLFromCode on the creditor and GST rows.
                StrAcc2 = Trim(GLTrnSet.Fields("GLCode").Value & "")
                DivisionCode = ""
                ' Takes a division suffix only when GLDivision is empty. Mid starts at the dot and
                ' takes 3 characters, keeping the dot: 4000.01 gives .01 and 4000.123 gives .12.
                ' genDivision later receives this suffix for several accounts.
                If InStr(StrAcc2, ".") > 0 And GLDivision = "" Then
                    Dim D As Integer
                    D = InStr(StrAcc2, ".")
                    DivisionCode = Trim(Mid$(StrAcc2, D, 3))
                End If
                ' Cleared first so a value left on this shared flag by an earlier call does not
                ' carry over.
                GLUpdateStock = False
                ' Stock posting is turned on when the invoice's own GLUpdateStock field is True,
                ' when the debit went to PurchCtrl, or when the entry came from GI. If a GLCode
                ' found in GLSet replaced PurchCtrl on a non-GI entry, stock posting stays off
                ' unless the record flag is set.
                If (PbsSet.Fields("GLUpdateStock").Value = True Or StrAcc2 = Trim(GLCTRLInfoSet.Fields("PurchCtrl").Value & "") Or Trim(PbsSet.Fields("EnteredFrom").Value & "") = "GI") Then
                    GLUpdateStock = True
                End If
                Cost = 0
                GLTrnSet.Fields("CredCode").Value = PbsSet.Fields("SuppCode").Value & ""
                GLTrnSet.Fields("Reference").Value = Left(PbsSet.Fields("Name").Value & "", GLTrnSet.Fields("Reference").Size)
                ' With a separate freight account configured, freight gets its own row; otherwise
                ' it is folded into this debit. For example, with Subtotal 100, Freight 20 and
                ' exrate 1.5, the split case writes 150 here plus 30 on the freight row. The
                ' combined case writes 180 here.
                If Trim(GLCTRLInfoSet.Fields("GIFreightCtrl").Value & "") > "" Then
                    GLTrnSet.Fields("Debit").Value = Val(PbsSet.Fields("Subtotal").Value & "") * exrate

                Else

                    GLTrnSet.Fields("Debit").Value = (Val(PbsSet.Fields("Subtotal").Value & "") + Val(PbsSet.Fields("Freight").Value & "")) * exrate
                End If
                ' Cost is read back from the stored field so PostGraph receives the value actually
                ' saved in Debit.
                Cost = Val(GLTrnSet.Fields("Debit").Value & "")
                ' GST is recorded on this row as a field value, and it is also posted as its own
                ' debit row further down when non-zero.
                GLTrnSet.Fields("GST").Value = Val(PbsSet.Fields("GST").Value & "") * exrate
                GLTrnSet.Fields("Note").Value = Left(PbsSet.Fields("Message").Value & "", GLTrnSet.Fields("Note").Size)
                ' Only the purchase and freight rows carry the creditor and GST input control
                ' codes, and every other row leaves these blank.
                GLTrnSet.Fields("CredCtrl").Value = SetGLDiv(Trim(GLCTRLInfoSet.Fields("CredCtrl").Value & ""))
                GLTrnSet.Fields("GSTInputCtrl").Value = SetGLDiv((GLCTRLInfoSet.Fields("GSTInputCtrl").Value & ""))
                GLTrnSet.Fields("GLStatus").Value = "GLC"
                GLTrnSet.Fields("ExchangeRate").Value = exrate
                GLTrnSet.Fields("Batch").Value = GLBatchNo
                GLTrnSet.Fields("TransID").Value = TransID
                GLTrnSet.Fields("GLFromCode").Value = ""
                ' Lne is 1 on every row, so the rows of one invoice are told apart by TransID.
                GLTrnSet.Fields("Lne").Value = 1
                UpdateRec(GLTrnSet)
                ' PostGraph receives -1 with each debit row and 0 with each credit row throughout
                ' this method.
                PostGraph(StrAcc2, PbsSet.Fields("DueDate").Value, "Inv", Cost, -1)
                ' Str2 gathers each posted account through AddGLPost and is handed to GLBalance
                ' after commit.
                Str2 = AddGLPost(Str2, StrAcc2)
                If Trim(GLCTRLInfoSet.Fields("GIFreightCtrl").Value & "") > "" Then
                    ' Zero freight writes no row. The whole block is skipped when no GIFreightCtrl
                    ' is set, because freight was then included in row (1).
                    If Not Val(PbsSet.Fields("Freight").Value & "") = 0 Then
                        AddNewRec(GLTrnSet)
                        TransID = TransID + 1

                        GLTrnSet.Fields("DueDate").Value = PbsSet.Fields("DueDate").Value
                        GLTrnSet.Fields("FromArea").Value = PbsSet.Fields("Area").Value & ""
                        GLTrnSet.Fields("EnteredFrom").Value = Trim(PbsSet.Fields("EnteredFrom").Value & "")
                        GLTrnSet.Fields("Date").Value = PbsSet.Fields("Date").Value
                        GLTrnSet.Fields("ID").Value = "CI" + Left(PbsSet.Fields("InvNo").Value & "", 8)
                        GLTrnSet.Fields("InvNo").Value = Left(PbsSet.Fields("Invno").Value & "", GLTrnSet.Fields("InvNo").Size)
                        GLTrnSet.Fields("TrnType").Value = "CI"
                        ' The freight account gets the purchase account's division suffix through
                        ' genDivision.
                        GLTrnSet.Fields("GLCode").Value = genDivision(SetGLDiv(Trim(GLCTRLInfoSet.Fields("GIFreightCtrl").Value & "")), DivisionCode)
                        ' StrAcc2 now holds the freight account. The creditor and GST rows below
                        ' therefore record the freight account as GLFromCode whenever a freight
                        ' row was written, and the purchase account otherwise.
                        StrAcc2 = Trim(GLTrnSet.Fields("GLCode").Value & "")

                        GLTrnSet.Fields("CredCode").Value = PbsSet.Fields("SuppCode").Value & ""
                        GLTrnSet.Fields("Reference").Value = Left(PbsSet.Fields("Name").Value & "", GLTrnSet.Fields("Reference").Size)
                        GLTrnSet.Fields("Debit").Value = Val(PbsSet.Fields("Freight").Value & "") * exrate
                        GLTrnSet.Fields("Note").Value = Left(PbsSet.Fields("Message").Value & "", GLTrnSet.Fields("Note").Size)
                        GLTrnSet.Fields("CredCtrl").Value = SetGLDiv(Trim(GLCTRLInfoSet.Fields("CredCtrl").Value & ""))
                        GLTrnSet.Fields("GSTInputCtrl").Value = SetGLDiv((GLCTRLInfoSet.Fields("GSTInputCtrl").Value & ""))
                        GLTrnSet.Fields("GLStatus").Value = "GLC"
                        GLTrnSet.Fields("ExchangeRate").Value = exrate
                        GLTrnSet.Fields("Batch").Value = GLBatchNo
                        GLTrnSet.Fields("TransID").Value = TransID
                        GLTrnSet.Fields("GLFromCode").Value = ""

                        GLTrnSet.Fields("Lne").Value = 1
                        UpdateRec(GLTrnSet)
                        PostGraph(StrAcc2, PbsSet.Fields("DueDate").Value, "Inv", Val(PbsSet.Fields("Freight").Value & "") * exrate, -1)
                        Str2 = AddGLPost(Str2, StrAcc2)
                    End If
                End If
                '(2)update the creditor account with the order
                CredCtrlAcc = SetGLDiv(Trim(GLCTRLInfoSet.Fields("CredCtrl").Value & ""))
                ' Invoices entered from SI post the credit to CustCtrl instead of CredCtrl, and
                ' both go through SetGLDiv.
                If Trim(PbsSet.Fields("EnteredFrom").Value & "") = "SI" Then
                    CredCtrlAcc = SetGLDiv(Trim(GLCTRLInfoSet.Fields("CustCtrl").Value & ""))
                End If
                ' Row (2) is the single credit for the invoice total. The debits come to (Subtotal
                ' + Freight + GST) * exrate, so they match this credit when Total equals that sum.
                ' For example, 100 + 20 + 18 = 138 gives 138 on each side at exrate 1.
                AddNewRec(GLTrnSet)
                TransID = TransID + 1

                GLTrnSet.Fields("DueDate").Value = PbsSet.Fields("DueDate").Value
                GLTrnSet.Fields("FromArea").Value = PbsSet.Fields("Area").Value & ""

                GLTrnSet.Fields("Date").Value = PbsSet.Fields("Date").Value
                GLTrnSet.Fields("ID").Value = "CI" + Left(PbsSet.Fields("InvNo").Value & "", 8)
                GLTrnSet.Fields("InvNo").Value = Left(PbsSet.Fields("Invno").Value & "", GLTrnSet.Fields("InvNo").Size)
                GLTrnSet.Fields("TrnType").Value = "CI"
                GLTrnSet.Fields("GLCode").Value = CredCtrlAcc
                GLTrnSet.Fields("CredCode").Value = PbsSet.Fields("SuppCode").Value & ""
                GLTrnSet.Fields("Reference").Value = Left(PbsSet.Fields("Name").Value & "", GLTrnSet.Fields("Reference").Size)
                GLTrnSet.Fields("Credit").Value = Val(PbsSet.Fields("Total").Value & "") * exrate
                GLTrnSet.Fields("GST").Value = 0
                GLTrnSet.Fields("Note").Value = Left(PbsSet.Fields("Message").Value & "", GLTrnSet.Fields("Note").Size)
                GLTrnSet.Fields("CredCtrl").Value = ""
                GLTrnSet.Fields("GSTInputCtrl").Value = ""
                GLTrnSet.Fields("GLStatus").Value = "GLC"
                GLTrnSet.Fields("ExchangeRate").Value = exrate
                GLTrnSet.Fields("Batch").Value = GLBatchNo
                GLTrnSet.Fields("TransID").Value = TransID
                ' GLFromCode links this control row to the debited account held in StrAcc2.
                GLTrnSet.Fields("GLFromCode").Value = StrAcc2
                GLTrnSet.Fields("GLStatus").Value = "GLC"
                GLTrnSet.Fields("ExchangeRate").Value = exrate
                GLTrnSet.Fields("Lne").Value = 1
                UpdateRec(GLTrnSet)
                PostGraph(CredCtrlAcc, PbsSet.Fields("DueDate").Value, "Inv", Val(PbsSet.Fields("Total").Value & "") * exrate, 0)
                Str2 = AddGLPost(Str2, CredCtrlAcc)
                ' The GST input row is written only for non-zero GST. A negative GST value still
                ' posts, as a negative debit.
                If Not Val(PbsSet.Fields("GST").Value & "") = 0 Then
                    AddNewRec(GLTrnSet)
                    TransID = TransID + 1

                    GLTrnSet.Fields("DueDate").Value = PbsSet.Fields("DueDate").Value
                    GLTrnSet.Fields("FromArea").Value = PbsSet.Fields("Area").Value & ""

                    GLTrnSet.Fields("Date").Value = PbsSet.Fields("Date").Value
                    GLTrnSet.Fields("ID").Value = "CI" + Left(PbsSet.Fields("InvNo").Value & "", 8)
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
                    GLTrnSet.Fields("TransID").Value = TransID
                    GLTrnSet.Fields("GLFromCode").Value = StrAcc2
                    GLTrnSet.Fields("Lne").Value = 1
                    UpdateRec(GLTrnSet)
                    PostGraph(SetGLDiv(Trim(GLCTRLInfoSet.Fields("GSTInputCtrl").Value & "")), PbsSet.Fields("DueDate").Value, "Inv", Val(PbsSet.Fields("GST").Value & "") * exrate, -1)
                    Str2 = AddGLPost(Str2, Trim((GLCTRLInfoSet.Fields("GSTInputCtrl").Value & "")))

                End If
                'end of normal entry
            End If

            '(3) Update stock pricing controls (if different to purchase ctrls)
            '    and also freight component
            If GLUpdateStock And Pbsinfoset.Fields("GLSalesYN").Value = True And Trim(GLCTRLInfoSet.Fields("PurchCtrl").Value & "") <> Trim(GLCTRLInfoSet.Fields("StockCtrl").Value & "") Then
                'Update stock ctrl with value if that is different from purch ctrl
                If Infoset.Fields("AddFreight").Value = True Then
                    ' Section (3) runs only when stock posting is on, GLSalesYN is set and
                    ' StockCtrl differs from PurchCtrl. The stock value leaves out NSCOGS and adds
                    ' freight when AddFreight is set. For example, Subtotal 100, NSCOGS 10,
                    ' Freight 20 and exrate 1 give 110 with AddFreight and 90 without.
                    Credit = (Val(PbsSet.Fields("Subtotal").Value & "") - Val(PbsSet.Fields("NSCOGS").Value & "") + Val(PbsSet.Fields("Freight").Value & "")) * exrate
                Else
                    Credit = (Val(PbsSet.Fields("Subtotal").Value & "") - Val(PbsSet.Fields("NSCOGS").Value & "")) * exrate
                End If
                ' When both floor-plan fields in GLInfoSet are set, the floor-plan cost is taken
                ' out of the stock value, since it is posted as its own pair further on.
                ' Continuing the example, FloorPlanCost 30 turns 110 into 80.
                If Trim(GLInfoSet.Fields("FloorPlanCtrl").Value & "") > "" And Trim(GLInfoSet.Fields("FloorPlanStockCtrl").Value & "") > "" Then
                    Credit = Credit - Val(PbsSet.Fields("FloorPlanCost").Value & "")
                End If
                ' A zero stock value writes no StockCtrl debit, and the later Credit test then
                ' writes no StockVarCtrl credit either, so the two rows always appear together.
                If (Credit <> 0) Then
                    AddNewRec(GLTrnSet)
                    TransID = TransID + 1


                    GLTrnSet.Fields("DueDate").Value = PbsSet.Fields("DueDate").Value
                    GLTrnSet.Fields("FromArea").Value = PbsSet.Fields("Area").Value & ""

                    GLTrnSet.Fields("Date").Value = PbsSet.Fields("Date").Value
                    GLTrnSet.Fields("ID").Value = "CI" + Left(PbsSet.Fields("InvNo").Value & "", 8)
                    GLTrnSet.Fields("InvNo").Value = Left(PbsSet.Fields("Invno").Value & "", GLTrnSet.Fields("InvNo").Size)
                    GLTrnSet.Fields("TrnType").Value = "CI"
                    GLTrnSet.Fields("GLCode").Value = SetGLDiv(Trim(GLCTRLInfoSet.Fields("StockCtrl").Value & ""))
                    GLTrnSet.Fields("CredCode").Value = PbsSet.Fields("SuppCode").Value & ""
                    GLTrnSet.Fields("Reference").Value = Left(PbsSet.Fields("Name").Value & "", GLTrnSet.Fields("Reference").Size)
                    ' The stock value is posted on the Debit side of StockCtrl here and credited
                    ' to StockVarCtrl later. A negative value is written as it stands.
                    GLTrnSet.Fields("Debit").Value = Credit

                    GLTrnSet.Fields("GST").Value = 0
                    GLTrnSet.Fields("Note").Value = Left(PbsSet.Fields("Message").Value & "", GLTrnSet.Fields("Note").Size)
                    GLTrnSet.Fields("CredCtrl").Value = ""
                    GLTrnSet.Fields("GSTInputCtrl").Value = ""
                    GLTrnSet.Fields("GLStatus").Value = "GLC"
                    GLTrnSet.Fields("ExchangeRate").Value = exrate
                    GLTrnSet.Fields("Batch").Value = GLBatchNo
                    GLTrnSet.Fields("TransID").Value = TransID
                    GLTrnSet.Fields("GLFromCode").Value = ""
                    GLTrnSet.Fields("Lne").Value = 1
                    UpdateRec(GLTrnSet)

                    PostGraph(SetGLDiv(GLCTRLInfoSet.Fields("StockCtrl").Value & ""), PbsSet.Fields("DueDate").Value, "Inv", Credit, -1)
                    Str2 = AddGLPost(Str2, SetGLDiv(GLCTRLInfoSet.Fields("StockCtrl").Value & ""))
                End If
                ' Non-stock cost of goods gets a balancing pair: a debit to NSCOGSCtrl and a
                ' credit to StockVarCtrl, both for NSCOGS * exrate. The pair is skipped when
                ' NSCOGS is zero or NSCOGSCtrl is not configured.
                If Not Val(PbsSet.Fields("NSCOGS").Value & "") = 0 And Trim(GLCTRLInfoSet.Fields("NSCOGSCtrl").Value & "") > "" Then
                    'Debit NCOGS control for Mfg Recipe items only
                    AddNewRec(GLTrnSet)
                    TransID = TransID + 1

                    GLTrnSet.Fields("DueDate").Value = PbsSet.Fields("DueDate").Value
                    GLTrnSet.Fields("FromArea").Value = PbsSet.Fields("Area").Value & ""

                    GLTrnSet.Fields("Date").Value = PbsSet.Fields("Date").Value
                    GLTrnSet.Fields("ID").Value = "CI" + Left(PbsSet.Fields("InvNo").Value & "", 8)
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
                    GLTrnSet.Fields("TransID").Value = TransID
                    GLTrnSet.Fields("GLFromCode").Value = ""
                    GLTrnSet.Fields("Lne").Value = 1
                    UpdateRec(GLTrnSet)

                    PostGraph(SetGLDiv(GLCTRLInfoSet.Fields("NSCOGSCtrl").Value & ""), PbsSet.Fields("DueDate").Value, "Inv", Val(PbsSet.Fields("NSCOGS").Value & "") * exrate, -1)
                    Str2 = AddGLPost(Str2, GLCTRLInfoSet.Fields("NSCOGSCtrl").Value & "")


                    'Credit NCOGS variance account
                    AddNewRec(GLTrnSet)
                    TransID = TransID + 1

                    GLTrnSet.Fields("DueDate").Value = PbsSet.Fields("DueDate").Value
                    GLTrnSet.Fields("FromArea").Value = PbsSet.Fields("Area").Value & ""

                    GLTrnSet.Fields("Date").Value = PbsSet.Fields("Date").Value
                    GLTrnSet.Fields("ID").Value = "CI" + Left(PbsSet.Fields("InvNo").Value & "", 8)
                    GLTrnSet.Fields("InvNo").Value = Left(PbsSet.Fields("Invno").Value & "", GLTrnSet.Fields("InvNo").Size)
                    GLTrnSet.Fields("TrnType").Value = "CI"
                    ' Credit-side control accounts take the purchase account's division suffix
                    ' through genDivision, while the debit-side controls from section (3) onward
                    ' only go through SetGLDiv.
                    GLTrnSet.Fields("GLCode").Value = genDivision(SetGLDiv(GLCTRLInfoSet.Fields("StockVarCtrl").Value & ""), DivisionCode)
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
                    GLTrnSet.Fields("TransID").Value = TransID
                    GLTrnSet.Fields("GLFromCode").Value = ""
                    GLTrnSet.Fields("Lne").Value = 1
                    UpdateRec(GLTrnSet)
                    PostGraph(SetGLDiv(GLCTRLInfoSet.Fields("StockVarCtrl").Value & ""), PbsSet.Fields("DueDate").Value, "Inv", Val(PbsSet.Fields("NSCOGS").Value & "") * exrate, 0)
                    Str2 = AddGLPost(Str2, SetGLDiv(GLCTRLInfoSet.Fields("StockVarCtrl").Value & ""))
                End If
                ' Floor-plan cost is posted as its own pair: a debit to FloorPlanStockCtrl and a
                ' credit to FloorPlanCtrl, each for FloorPlanCost * exrate. It is written only
                ' when the cost is non-zero and both control accounts are configured.
                If Not Val(PbsSet.Fields("FloorPlanCost").Value & "") = 0 And Trim(GLCTRLInfoSet.Fields("FloorPlanCtrl").Value & "") > "" _
                    And Trim(GLCTRLInfoSet.Fields("FloorPlanStockCtrl").Value & "") > "" Then
                    'Price needs to be broken down further to include per Item Floor Plan amount
                    'Debit Floor Plan Stock control 
                    AddNewRec(GLTrnSet)
                    TransID = TransID + 1


                    GLTrnSet.Fields("DueDate").Value = PbsSet.Fields("DueDate").Value
                    GLTrnSet.Fields("FromArea").Value = PbsSet.Fields("Area").Value & ""

                    GLTrnSet.Fields("Date").Value = PbsSet.Fields("Date").Value
                    GLTrnSet.Fields("ID").Value = "CI" + Left(PbsSet.Fields("InvNo").Value & "", 8)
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
                    GLTrnSet.Fields("TransID").Value = TransID
                    GLTrnSet.Fields("GLFromCode").Value = ""
                    GLTrnSet.Fields("Lne").Value = 1
                    UpdateRec(GLTrnSet)

                    PostGraph(SetGLDiv(GLCTRLInfoSet.Fields("FloorPlanStockCtrl").Value & ""), PbsSet.Fields("DueDate").Value, "Inv", Val(PbsSet.Fields("FloorPlanCost").Value & "") * exrate, -1)
                    Str2 = AddGLPost(Str2, SetGLDiv(GLCTRLInfoSet.Fields("FloorPlanStockCtrl").Value & ""))


                    'Credit Floor Plan control
                    AddNewRec(GLTrnSet)
                    TransID = TransID + 1

                    GLTrnSet.Fields("DueDate").Value = PbsSet.Fields("DueDate").Value
                    GLTrnSet.Fields("FromArea").Value = PbsSet.Fields("Area").Value & ""

                    GLTrnSet.Fields("Date").Value = PbsSet.Fields("Date").Value
                    GLTrnSet.Fields("ID").Value = "CI" + Left(PbsSet.Fields("InvNo").Value & "", 8)
                    GLTrnSet.Fields("InvNo").Value = Left(PbsSet.Fields("Invno").Value & "", GLTrnSet.Fields("InvNo").Size)
                    GLTrnSet.Fields("TrnType").Value = "CI"
                    GLTrnSet.Fields("GLCode").Value = genDivision(SetGLDiv(GLCTRLInfoSet.Fields("FloorPlanCtrl").Value & ""), DivisionCode)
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
                    GLTrnSet.Fields("TransID").Value = TransID
                    GLTrnSet.Fields("GLFromCode").Value = ""
                    GLTrnSet.Fields("Lne").Value = 1
                    UpdateRec(GLTrnSet)
                    PostGraph(SetGLDiv(GLCTRLInfoSet.Fields("FloorPlanCtrl").Value & ""), PbsSet.Fields("DueDate").Value, "Inv", Val(PbsSet.Fields("FloorPlanCost").Value & "") * exrate, 0)
                    Str2 = AddGLPost(Str2, SetGLDiv(GLCTRLInfoSet.Fields("FloorPlanCtrl").Value & ""))

                End If


                'Zero out Stock Variance account
                If Not Credit = 0 Then
                    'Currently setup as Stock Variance control from supplier control
                    AddNewRec(GLTrnSet)
                    ' Closes section (3) by crediting StockVarCtrl with the same stock value
                    ' debited to StockCtrl, so the pair nets to zero across the two accounts.
                    TransID = TransID + 1

                    GLTrnSet.Fields("DueDate").Value = PbsSet.Fields("DueDate").Value
                    GLTrnSet.Fields("FromArea").Value = PbsSet.Fields("Area").Value & ""

                    GLTrnSet.Fields("Date").Value = PbsSet.Fields("Date").Value
                    GLTrnSet.Fields("ID").Value = "CI" + Left(PbsSet.Fields("InvNo").Value & "", 8)
                    GLTrnSet.Fields("InvNo").Value = Left(PbsSet.Fields("Invno").Value & "", GLTrnSet.Fields("InvNo").Size)
                    GLTrnSet.Fields("TrnType").Value = "CI"
                    GLTrnSet.Fields("GLCode").Value = genDivision(SetGLDiv(GLCTRLInfoSet.Fields("StockVarCtrl").Value & ""), DivisionCode)
                    GLTrnSet.Fields("CredCode").Value = PbsSet.Fields("SuppCode").Value & ""
                    GLTrnSet.Fields("Reference").Value = Left(PbsSet.Fields("Name").Value & "", GLTrnSet.Fields("Reference").Size)
                    ' Uses the stored stock value directly, with exrate already applied when it
                    ' was computed.
                    GLTrnSet.Fields("Credit").Value = Credit

                    GLTrnSet.Fields("GST").Value = 0
                    GLTrnSet.Fields("Note").Value = Left(PbsSet.Fields("Message").Value & "", GLTrnSet.Fields("Note").Size)
                    GLTrnSet.Fields("CredCtrl").Value = ""
                    GLTrnSet.Fields("GSTInputCtrl").Value = ""
                    GLTrnSet.Fields("GLStatus").Value = "GLC"
                    GLTrnSet.Fields("ExchangeRate").Value = exrate
                    GLTrnSet.Fields("Batch").Value = GLBatchNo
                    GLTrnSet.Fields("TransID").Value = TransID
                    GLTrnSet.Fields("GLFromCode").Value = ""
                    GLTrnSet.Fields("Lne").Value = 1
                    UpdateRec(GLTrnSet)

                    PostGraph(SetGLDiv(GLCTRLInfoSet.Fields("StockVarCtrl").Value & ""), PbsSet.Fields("DueDate").Value, "Inv", Credit, 0)
                    Str2 = AddGLPost(Str2, GLCTRLInfoSet.Fields("StockVarCtrl").Value & "")
                End If
            End If
            ' When StockCtrl and PurchCtrl are the same account, no separate StockCtrl or
            ' StockVarCtrl rows are written. Only the NSCOGS pair is posted: a debit to NSCOGSCtrl
            ' and a credit to PurchCtrl carrying the division suffix.
            If GLUpdateStock And Pbsinfoset.Fields("GLSalesYN").Value = True And Trim(GLCTRLInfoSet.Fields("PurchCtrl").Value & "") = Trim(GLCTRLInfoSet.Fields("StockCtrl").Value & "") Then

                If Not Val(PbsSet.Fields("NSCOGS").Value & "") = 0 And Trim(GLCTRLInfoSet.Fields("NSCOGSCtrl").Value & "") > "" Then
                    'Debit NCOGS control for Mfg Recipe items only
                    AddNewRec(GLTrnSet)
                    TransID = TransID + 1

                    GLTrnSet.Fields("DueDate").Value = PbsSet.Fields("DueDate").Value
                    GLTrnSet.Fields("FromArea").Value = PbsSet.Fields("Area").Value & ""
                    GLTrnSet.Fields("Date").Value = PbsSet.Fields("Date").Value
                    GLTrnSet.Fields("ID").Value = "CI" + Left(PbsSet.Fields("InvNo").Value & "", 8)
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
                    GLTrnSet.Fields("TransID").Value = TransID
                    GLTrnSet.Fields("GLFromCode").Value = ""
                    GLTrnSet.Fields("Lne").Value = 1
                    UpdateRec(GLTrnSet)

                    PostGraph(SetGLDiv(GLCTRLInfoSet.Fields("NSCOGSCtrl").Value & ""), PbsSet.Fields("DueDate").Value, "Inv", Val(PbsSet.Fields("NSCOGS").Value & "") * exrate, -1)
                    Str2 = AddGLPost(Str2, SetGLDiv(GLCTRLInfoSet.Fields("NSCOGSCtrl").Value & ""))


                    'Credit NCOGS purchase account
                    AddNewRec(GLTrnSet)
                    TransID = TransID + 1

                    GLTrnSet.Fields("DueDate").Value = PbsSet.Fields("DueDate").Value
                    GLTrnSet.Fields("FromArea").Value = PbsSet.Fields("Area").Value & ""

                    GLTrnSet.Fields("Date").Value = PbsSet.Fields("Date").Value
                    GLTrnSet.Fields("ID").Value = "CI" + Left(PbsSet.Fields("InvNo").Value & "", 8)
                    GLTrnSet.Fields("InvNo").Value = Left(PbsSet.Fields("Invno").Value & "", GLTrnSet.Fields("InvNo").Size)
                    GLTrnSet.Fields("TrnType").Value = "CI"
                    GLTrnSet.Fields("GLCode").Value = genDivision(SetGLDiv(GLCTRLInfoSet.Fields("PurchCtrl").Value & ""), DivisionCode)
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
                    GLTrnSet.Fields("TransID").Value = TransID
                    GLTrnSet.Fields("GLFromCode").Value = ""
                    GLTrnSet.Fields("Lne").Value = 1
                    UpdateRec(GLTrnSet)
                    PostGraph(SetGLDiv(GLCTRLInfoSet.Fields("PurchCtrl").Value & ""), PbsSet.Fields("DueDate").Value, "Inv", Val(PbsSet.Fields("NSCOGS").Value & "") * exrate, 0)
                    Str2 = AddGLPost(Str2, GLCTRLInfoSet.Fields("PurchCtrl").Value & "")
                End If


            End If

            'Update Variance Account by posting loss of stock value
            If Math.Abs(Val(PbsSet.Fields("OtherCost").Value & "")) >= 0.01 Then
                ' Runs on every path, including the GI stock branch. The threshold ignores amounts
                ' under one cent in either direction. OtherCost 0.004 posts nothing, while -2.5
                ' posts a debit of -2.5 * exrate to StockCtrl and the matching credit to
                ' StockVarCtrl.
                AddNewRec(GLTrnSet)
                TransID = TransID + 1


                GLTrnSet.Fields("DueDate").Value = PbsSet.Fields("DueDate").Value
                GLTrnSet.Fields("FromArea").Value = PbsSet.Fields("Area").Value & ""

                GLTrnSet.Fields("Date").Value = PbsSet.Fields("Date").Value
                GLTrnSet.Fields("ID").Value = "CI" + Left(PbsSet.Fields("InvNo").Value & "", 8)
                GLTrnSet.Fields("InvNo").Value = Left(PbsSet.Fields("Invno").Value & "", GLTrnSet.Fields("InvNo").Size)
                GLTrnSet.Fields("TrnType").Value = "CI"
                GLTrnSet.Fields("GLCode").Value = SetGLDiv(Trim(GLCTRLInfoSet.Fields("StockCtrl").Value & ""))
                GLTrnSet.Fields("CredCode").Value = PbsSet.Fields("SuppCode").Value & ""
                ' These two rows carry a fixed reference text in place of the supplier name, cut
                ' to the column size.
                GLTrnSet.Fields("Reference").Value = Left("Neg. Qty Variance", GLTrnSet.Fields("Reference").Size)
                GLTrnSet.Fields("Debit").Value = Val(PbsSet.Fields("OtherCost").Value & "") * exrate

                GLTrnSet.Fields("GST").Value = 0
                GLTrnSet.Fields("Note").Value = Left(PbsSet.Fields("Message").Value & "", GLTrnSet.Fields("Note").Size)
                GLTrnSet.Fields("CredCtrl").Value = ""
                GLTrnSet.Fields("GSTInputCtrl").Value = ""
                GLTrnSet.Fields("GLStatus").Value = "GLC"
                GLTrnSet.Fields("ExchangeRate").Value = exrate
                GLTrnSet.Fields("Batch").Value = GLBatchNo
                GLTrnSet.Fields("TransID").Value = TransID
                GLTrnSet.Fields("GLFromCode").Value = ""
                GLTrnSet.Fields("Lne").Value = 1
                UpdateRec(GLTrnSet)
                PostGraph(SetGLDiv(GLCTRLInfoSet.Fields("StockCtrl").Value & ""), PbsSet.Fields("DueDate").Value, "Inv", Val(PbsSet.Fields("OtherCost").Value & "") * exrate, -1)
                Str2 = AddGLPost(Str2, GLCTRLInfoSet.Fields("StockCtrl").Value & "")



                'Credit stock variance account
                AddNewRec(GLTrnSet)
                ' The matching credit uses the same OtherCost * exrate, so the variance pair nets
                ' to zero.
                TransID = TransID + 1

                GLTrnSet.Fields("DueDate").Value = PbsSet.Fields("DueDate").Value
                GLTrnSet.Fields("FromArea").Value = PbsSet.Fields("Area").Value & ""

                GLTrnSet.Fields("Date").Value = PbsSet.Fields("Date").Value
                GLTrnSet.Fields("ID").Value = "CI" + Left(PbsSet.Fields("InvNo").Value & "", 8)
                GLTrnSet.Fields("InvNo").Value = Left(PbsSet.Fields("Invno").Value & "", GLTrnSet.Fields("InvNo").Size)
                GLTrnSet.Fields("TrnType").Value = "CI"
                GLTrnSet.Fields("GLCode").Value = genDivision(SetGLDiv(GLCTRLInfoSet.Fields("StockVarCtrl").Value & ""), DivisionCode)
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
                GLTrnSet.Fields("TransID").Value = TransID
                GLTrnSet.Fields("GLFromCode").Value = ""
                GLTrnSet.Fields("Lne").Value = 1
                UpdateRec(GLTrnSet)
                PostGraph(SetGLDiv(GLCTRLInfoSet.Fields("StockVarCtrl").Value & ""), PbsSet.Fields("DueDate").Value, "Inv", Val(PbsSet.Fields("OtherCost").Value & "") * exrate, 0)
                Str2 = AddGLPost(Str2, GLCTRLInfoSet.Fields("StockVarCtrl").Value & "")
            End If

            '(6)mark the PBS record with the glbatch number and the transaction date
            EditRec(PbsSet)
            ' Stamping the invoice with the posting date, status and batch inside the transaction
            ' means a rollback also leaves the invoice unposted.
            PbsSet.Fields("GLPosted").Value = PBSDateDT
            PbsSet.Fields("GLStatus").Value = "GLC"
            PbsSet.Fields("GLBatch").Value = GLBatchNo
            UpdateRec(PbsSet)
            ' The flag is cleared once the commit succeeds, so the Catch block does not call
            ' Rollback for anything raised after it.
            DBEngine.CommitTrans(0)
            DBBeginTrans = False
            ' The balance refresh runs only when a trnid is passed, and only after commit. A
            ' failure in GLBalance therefore cannot undo the posting, but it still makes the
            ' method return the "!" error form.
            If trnid > "" Then
                Dim Zh As Boolean = False
                ' Zh is True when the posting date and the due date fall in different calendar
                ' months, including the same month in different years. Month 3 against month 4
                ' gives True, and month 3 against month 3 of the next year also gives True.
                If Month(PBSDateDT) <> Month(PbsSet.Fields("DueDate").Value) OrElse Year(PBSDateDT) <> Year(PbsSet.Fields("DueDate").Value) Then
                    Zh = True
                End If
                ' GLBalance receives the database location, the account list built by AddGLPost
                ' and the month-change flag.
                GLBalance(dbLocation, Str2, Zh)
            End If
            Return "Success"
        Catch ex As Exception
            ' The log entry names this class and method along with the exception message.
            PBS.LogError(Me.GetType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod.Name, ex.Message)
            ' Rolls back only while the transaction is still open. An error raised in the
            ' floor-plan check before BeginTrans, or one raised after commit, has nothing to undo.
            If DBBeginTrans Then
                DBEngine.Rollback()

            End If
            errorMessage = ex.Message
            ' errorMessage keeps the text in shared state, and the "!" prefix marks the result as
            ' a failure to callers.
            Return "!" & errorMessage
        End Try
    End Function


End Class
