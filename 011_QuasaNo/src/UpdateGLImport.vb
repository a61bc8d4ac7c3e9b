' Posts the import invoice in the current PbsSet record to the general ledger as one balanced
' journal, inside a single database transaction. The landed costs and the invoice total are
' converted with the exchange rate. A new batch number is taken, then three lines are written: a
' debit to the stock or purchases account, a credit to the creditors control for the goods and a
' credit to the import clearing control for the costs. A stock and stock variance pair may follow.
' Every written line is followed by PostGraph and AddGLPost, and after commit the touched accounts
' may be rebalanced.
Partial Class UpdateGL

    ''' <summary>
    ''' Returns "Success", or "!" followed by the error text. exrate multiplies every amount, and
    ''' trnid only decides whether balances are recalculated after commit. PbsSet must already be
    ''' positioned on the invoice, and GLCTRLInfoSet and Pbsinfoset must be current.
    ''' </summary>
    Public Function GImportUpdate(ByVal exrate As Single, Optional ByVal trnid As String = "") As String
        Dim msg As String
        Dim GLPostedStr As String = ""
        Dim L1Value As Double, L2Value As Double
        ' Each AddNewRec is followed by an increment, so the lines of one call get TransID 1, 2
        ' and 3, and 4 and 5 when the stock pair is written.
        Dim TransId As Double = 0
        Dim GLStockCode As String
        Dim stockvalue As Double

        msg = ""
        'create journal

        DBEngine.BeginTrans()
        ' The Catch block reads this shared flag to decide whether a rollback is still owed.
        DBBeginTrans = True
        Try

            'build value of the line
            L1Value = (Val(PbsSet.Fields("Freight").Value & "") +
                       Val(PbsSet.Fields("Duty").Value & "") +
                       Val(PbsSet.Fields("Insurance").Value & "") +
                       Val(PbsSet.Fields("AgentCost").Value & "")) * exrate

            ' Null fields become empty strings before Val, so they count as zero. For example,
            ' Freight 100, Duty 50, Insurance 0 and AgentCost 10 at rate 0.5 give L1Value 80, and
            ' a Total of 1000 gives L2Value 500 + 80 = 580.
            L2Value = Val(PbsSet.Fields("Total").Value & "") * exrate + L1Value


            'Do for imports clearing
            If AddNewRec(GLTrnSet) = False Then Throw New Exception(errorMessage)
            TransId = TransId + 1
            'dr gl entry

            If EditRec(GLInfoSet) = False Then Throw New Exception(errorMessage)
            ' The batch counter is read, incremented and written back inside the transaction, so a
            ' rollback also undoes the increment and no batch number is consumed by a failed post.
            GLBatchNo = Val(GLInfoSet.Fields("BatchNo").Value & "") + 1
            GLInfoSet.Fields("BatchNo").Value = GLBatchNo
            If UpdateRec(GLInfoSet) = False Then Throw New Exception(errorMessage)


            GLTrnSet.Fields("DueDate").Value = PbsSet.Fields("DueDate").Value
            GLTrnSet.Fields("FromArea").Value = PbsSet.Fields("Area").Value & ""
            GLTrnSet.Fields("EnteredFrom").Value = Trim(PbsSet.Fields("EnteredFrom").Value & "")
            GLTrnSet.Fields("Date").Value = PbsSet.Fields("Date").Value
            ' The ID is "CI" plus at most the first eight characters of the invoice number. InvNo,
            ' Reference and Note are cut to their column sizes so the assignments fit the table.
            GLTrnSet.Fields("ID").Value = "CI" & Mid((PbsSet.Fields("InvNo").Value & ""), 1, 8)
            GLTrnSet.Fields("InvNo").Value = Mid((PbsSet.Fields("Invno").Value & ""), 1, GLTrnSet.Fields("InvNo").Size)
            GLTrnSet.Fields("TrnType").Value = "CI"
            ' The purchases control is the default debit account. It is replaced just below only
            ' when the invoice carries a GL code that exists.
            GLTrnSet.Fields("GLCode").Value = SetGLDiv(GLCTRLInfoSet.Fields("PurchCtrl").Value & "")

            'get the record
            If Trim(PbsSet.Fields("Glcode").Value & "") > "" Then
                ' Seek uses GLSet's current index. When the code is not found, NoMatch stays true
                ' and the debit silently stays on the purchases control.
                GLSet.Seek("=", Trim((PbsSet.Fields("Glcode").Value) & ""))
                If GLSet.NoMatch = False Then
                    GLTrnSet.Fields("GLCode").Value = Trim(PbsSet.Fields("Glcode").Value & "")
                End If
            End If
            ' The final debit account is kept here because it is used as GLFromCode on every later
            ' line and in the stock test below.
            GLStockCode = Trim(GLTrnSet.Fields("GLCode").Value & "")

            'calculate glstockupdate
            GLUpdateStock = False
            ' GLUpdateStock is a shared field rather than a local, so the value set here remains
            ' visible after the call. It becomes true for any of three reasons: the invoice flag
            ' is set, the debit landed on the purchases control, or the invoice was entered from
            ' "GIM".
            If PbsSet.Fields("GLUpdateStock").Value = True Or GLStockCode = Trim(GLCTRLInfoSet.Fields("PurchCtrl").Value & "") Or Trim(PbsSet.Fields("EnteredFrom").Value & "") = "GIM" Then
                GLUpdateStock = True
            End If

            GLTrnSet.Fields("CredCode").Value = PbsSet.Fields("SuppCode").Value & ""
            GLTrnSet.Fields("Reference").Value = Mid(PbsSet.Fields("Name").Value & "", 1, GLTrnSet.Fields("Reference").Size)
            ' The debit carries the full converted value, 580 in the example. GST is stored as on
            ' the invoice, without the exchange rate.
            GLTrnSet.Fields("Debit").Value = L2Value
            GLTrnSet.Fields("GST").Value = Val(PbsSet.Fields("GST").Value & "")
            GLTrnSet.Fields("Note").Value = Mid(PbsSet.Fields("Message").Value & "", 1, GLTrnSet.Fields("Note").Size)
            GLTrnSet.Fields("CredCtrl").Value = SetGLDiv(Trim(GLCTRLInfoSet.Fields("CredCtrl").Value & ""))
            GLTrnSet.Fields("GSTInputCtrl").Value = SetGLDiv(GLCTRLInfoSet.Fields("GSTInputCtrl").Value & "")
            GLTrnSet.Fields("GLStatus").Value = "GLC"
            GLTrnSet.Fields("ExchangeRate").Value = exrate
            GLTrnSet.Fields("Batch").Value = GLBatchNo
            GLTrnSet.Fields("TransID").Value = TransId
            GLTrnSet.Fields("GLFromCode").Value = ""
            GLTrnSet.Fields("Lne").Value = 1
            If UpdateRec(GLTrnSet) = False Then Throw New Exception(errorMessage)
            'post the balances
            PostGraph(GLStockCode, PbsSet.Fields("DueDate").Value, "Inv", L2Value, -1)
            ' GLPostedStr collects every account touched by this journal and is handed to
            ' GLBalance after commit.
            GLPostedStr = AddGLPost(GLPostedStr, GLStockCode)



            'cr gl entry
            If AddNewRec(GLTrnSet) = False Then Throw New Exception(errorMessage)
            TransId = TransId + 1

            'cr gl entry
            GLTrnSet.Fields("DueDate").Value = PbsSet.Fields("DueDate").Value
            GLTrnSet.Fields("FromArea").Value = PbsSet.Fields("Area").Value & ""
            GLTrnSet.Fields("Date").Value = PbsSet.Fields("Date").Value
            GLTrnSet.Fields("ID").Value = "CI" & Left((PbsSet.Fields("InvNo").Value & ""), 8)
            GLTrnSet.Fields("InvNo").Value = Mid((PbsSet.Fields("Invno").Value & ""), 1, GLTrnSet.Fields("InvNo").Size)
            GLTrnSet.Fields("TrnType").Value = "CI"
            GLTrnSet.Fields("GLCode").Value = SetGLDiv(Trim(GLCTRLInfoSet.Fields("CredCtrl").Value & ""))
            GLTrnSet.Fields("CredCode").Value = PbsSet.Fields("SuppCode").Value & ""

            GLTrnSet.Fields("Reference").Value = Mid(PbsSet.Fields("Name").Value & "", 1, GLTrnSet.Fields("Reference").Size)
            ' This credit equals the converted invoice total alone (580 - 80 = 500). Together with
            ' the clearing credit of 80, it matches the 580 debit.
            GLTrnSet.Fields("Credit").Value = L2Value - L1Value
            GLTrnSet.Fields("GST").Value = 0
            GLTrnSet.Fields("Note").Value = Mid(PbsSet.Fields("Message").Value & "", 1, GLTrnSet.Fields("Note").Size)
            GLTrnSet.Fields("CredCtrl").Value = ""
            GLTrnSet.Fields("GSTInputCtrl").Value = ""
            GLTrnSet.Fields("GLStatus").Value = "GLC"
            GLTrnSet.Fields("ExchangeRate").Value = exrate
            GLTrnSet.Fields("ExchangeRate").Value = exrate
            GLTrnSet.Fields("Batch").Value = GLBatchNo
            GLTrnSet.Fields("TransID").Value = TransId
            ' GLFromCode ties each credit line back to the account that received the debit.
            GLTrnSet.Fields("GLFromCode").Value = GLStockCode
            GLTrnSet.Fields("GLStatus").Value = "GLC"
            GLTrnSet.Fields("ExchangeRate").Value = exrate
            GLTrnSet.Fields("Lne").Value = 1
            If UpdateRec(GLTrnSet) = False Then Throw New Exception(errorMessage)
            'post the balances
            PostGraph(SetGLDiv(Trim(GLCTRLInfoSet.Fields("CredCtrl").Value & "")), PbsSet.Fields("DueDate").Value, "Inv", L2Value - L1Value, 0)

            ' The creditors control code is rebuilt with SetGLDiv exactly as on the line itself,
            ' so the recorded code matches the posted one.
            GLPostedStr = AddGLPost(GLPostedStr, SetGLDiv(Trim(GLCTRLInfoSet.Fields("CredCtrl").Value & "")))

            'Do for Imports Clearing
            'cr gl entry
            If AddNewRec(GLTrnSet) = False Then Throw New Exception(errorMessage)
            TransId = TransId + 1

            'cr gl entry
            GLTrnSet.Fields("DueDate").Value = PbsSet.Fields("DueDate").Value
            GLTrnSet.Fields("FromArea").Value = PbsSet.Fields("Area").Value & ""
            GLTrnSet.Fields("Date").Value = PbsSet.Fields("Date").Value
            GLTrnSet.Fields("ID").Value = "CI" & Mid((PbsSet.Fields("InvNo").Value & ""), 1, 8)
            GLTrnSet.Fields("InvNo").Value = Mid((PbsSet.Fields("Invno").Value & ""), 1, GLTrnSet.Fields("InvNo").Size)
            GLTrnSet.Fields("TrnType").Value = "CI"
            GLTrnSet.Fields("GLCode").Value = SetGLDiv(Trim(GLCTRLInfoSet.Fields("ImportClearingCtrl").Value & ""))
            GLTrnSet.Fields("CredCode").Value = PbsSet.Fields("SuppCode").Value & ""
            GLTrnSet.Fields("Reference").Value = Left(PbsSet.Fields("Name").Value & "", GLTrnSet.Fields("Reference").Size)
            ' The clearing credit takes only the converted landed costs, so the costs are held in
            ' clearing rather than owed to the supplier.
            GLTrnSet.Fields("Credit").Value = L1Value
            GLTrnSet.Fields("GST").Value = 0
            GLTrnSet.Fields("Note").Value = Left(PbsSet.Fields("Message").Value & "", GLTrnSet.Fields("Note").Size)
            GLTrnSet.Fields("CredCtrl").Value = ""
            GLTrnSet.Fields("GSTInputCtrl").Value = ""
            GLTrnSet.Fields("GLStatus").Value = "GLC"
            GLTrnSet.Fields("ExchangeRate").Value = exrate
            GLTrnSet.Fields("ExchangeRate").Value = exrate
            GLTrnSet.Fields("Batch").Value = GLBatchNo
            GLTrnSet.Fields("TransID").Value = TransId
            GLTrnSet.Fields("GLFromCode").Value = GLStockCode
            GLTrnSet.Fields("GLStatus").Value = "GLC"
            GLTrnSet.Fields("ExchangeRate").Value = exrate
            GLTrnSet.Fields("Lne").Value = 1
            If UpdateRec(GLTrnSet) = False Then Throw New Exception(errorMessage)

            'post the balances
            PostGraph(SetGLDiv(Trim(GLCTRLInfoSet.Fields("ImportClearingCtrl").Value & "")), PbsSet.Fields("DueDate").Value, "Inv", L1Value, 0)
            GLPostedStr = AddGLPost(GLPostedStr, SetGLDiv(Trim(GLCTRLInfoSet.Fields("ImportClearingCtrl").Value & "")))


            ' The stock pair is written only when stock is to be updated, the GLSalesYN setting is
            ' on, and the purchases and stock controls differ. When the two controls are equal,
            ' the first debit already sits on the stock account.
            If GLUpdateStock = True And Pbsinfoset.Fields("GLSalesYN").Value = True And Not (Trim(GLCTRLInfoSet.Fields("PurchCtrl").Value & "") = Trim(GLCTRLInfoSet.Fields("StockCtrl").Value & "")) Then

                ' The whole landed value moves, for example 580 debited to stock and 580 credited
                ' to stock variance, so the pair nets to zero.
                stockvalue = L2Value
                'dr entry
                If AddNewRec(GLTrnSet) = False Then Throw New Exception(errorMessage)
                TransId = TransId + 1

                GLTrnSet.Fields("DueDate").Value = PbsSet.Fields("DueDate").Value
                GLTrnSet.Fields("FromArea").Value = PbsSet.Fields("Area").Value & ""
                GLTrnSet.Fields("Date").Value = PbsSet.Fields("Date").Value
                GLTrnSet.Fields("ID").Value = "CI" & Mid((PbsSet.Fields("InvNo").Value & ""), 1, 8)
                GLTrnSet.Fields("InvNo").Value = Mid((PbsSet.Fields("Invno").Value & ""), 1, GLTrnSet.Fields("InvNo").Size)
                GLTrnSet.Fields("TrnType").Value = "CI"
                GLTrnSet.Fields("GLCode").Value = SetGLDiv(Trim(GLCTRLInfoSet.Fields("StockCtrl").Value & ""))
                GLTrnSet.Fields("CredCode").Value = PbsSet.Fields("SuppCode").Value & ""
                GLTrnSet.Fields("Reference").Value = Mid(PbsSet.Fields("Name").Value & "", 1, GLTrnSet.Fields("Reference").Size)
                GLTrnSet.Fields("Debit").Value = stockvalue
                GLTrnSet.Fields("GST").Value = 0
                GLTrnSet.Fields("Note").Value = Mid(PbsSet.Fields("Message").Value & "", 1, GLTrnSet.Fields("Note").Size)
                GLTrnSet.Fields("CredCtrl").Value = ""
                GLTrnSet.Fields("GSTInputCtrl").Value = ""
                GLTrnSet.Fields("GLStatus").Value = "GLC"
                GLTrnSet.Fields("ExchangeRate").Value = exrate
                GLTrnSet.Fields("Batch").Value = GLBatchNo
                GLTrnSet.Fields("TransID").Value = TransId
                GLTrnSet.Fields("GLFromCode").Value = GLStockCode
                GLTrnSet.Fields("Lne").Value = 1
                If UpdateRec(GLTrnSet) = False Then Throw New Exception(errorMessage)

                'post the balances
                PostGraph(SetGLDiv(Trim(GLCTRLInfoSet.Fields("StockCtrl").Value & "")), PbsSet.Fields("DueDate").Value, "Inv", stockvalue, -1)
                GLPostedStr = AddGLPost(GLPostedStr, SetGLDiv(Trim(GLCTRLInfoSet.Fields("StockCtrl").Value & "")))

                If AddNewRec(GLTrnSet) = False Then Throw New Exception(errorMessage)
                TransId = TransId + 1

                'cr gl entry
                GLTrnSet.Fields("DueDate").Value = PbsSet.Fields("DueDate").Value
                GLTrnSet.Fields("FromArea").Value = PbsSet.Fields("Area").Value & ""
                GLTrnSet.Fields("Date").Value = PbsSet.Fields("Date").Value
                GLTrnSet.Fields("ID").Value = "CI" & Left((PbsSet.Fields("InvNo").Value & ""), 8)
                GLTrnSet.Fields("InvNo").Value = Left((PbsSet.Fields("Invno").Value & ""), GLTrnSet.Fields("InvNo").Size)
                GLTrnSet.Fields("TrnType").Value = "CI"
                ' The matching credit goes to the stock variance control, keeping the journal
                ' balanced.
                GLTrnSet.Fields("GLCode").Value = SetGLDiv(Trim(GLCTRLInfoSet.Fields("StockVarCtrl").Value & ""))
                GLTrnSet.Fields("CredCode").Value = PbsSet.Fields("SuppCode").Value & ""
                GLTrnSet.Fields("Reference").Value = Left(PbsSet.Fields("Name").Value & "", GLTrnSet.Fields("Reference").Size)
                GLTrnSet.Fields("Credit").Value = stockvalue
                GLTrnSet.Fields("GST").Value = 0
                GLTrnSet.Fields("Note").Value = Left(PbsSet.Fields("Message").Value & "", GLTrnSet.Fields("Note").Size)
                GLTrnSet.Fields("CredCtrl").Value = ""
                GLTrnSet.Fields("GSTInputCtrl").Value = ""
                GLTrnSet.Fields("GLStatus").Value = "GLC"
                GLTrnSet.Fields("ExchangeRate").Value = exrate
                GLTrnSet.Fields("Batch").Value = GLBatchNo
                GLTrnSet.Fields("TransID").Value = TransId
                GLTrnSet.Fields("GLFromCode").Value = GLStockCode
                GLTrnSet.Fields("Lne").Value = 1
                If UpdateRec(GLTrnSet) = False Then Throw New Exception(errorMessage)

                ' As with the other lines, each posted credit is also recorded in GLPostedStr for
                ' the later recalculation.
                PostGraph(SetGLDiv(Trim(GLCTRLInfoSet.Fields("StockVarCtrl").Value & "")), PbsSet.Fields("DueDate").Value, "Inv", stockvalue, 0)
                GLPostedStr = AddGLPost(GLPostedStr, SetGLDiv(Trim(GLCTRLInfoSet.Fields("StockVarCtrl").Value & "")))
            End If

            ' Marking the invoice is the last step before commit. If this update fails, the whole
            ' journal is rolled back and the invoice is not left half posted.
            If EditRec(PbsSet) = False Then Throw New Exception(errorMessage)
            ' PBSDateDT is stored as the posting date. It is also compared with the due date
            ' below.
            PbsSet.Fields("GLPosted").Value = PBSDateDT
            PbsSet.Fields("GLStatus").Value = "GLC"
            PbsSet.Fields("GLBatch").Value = GLBatchNo

            If UpdateRec(PbsSet) = False Then Throw New Exception(errorMessage)

            ' The flag is cleared after the commit, so a failed commit is rolled back and an error
            ' in the recalculation below does not call Rollback on a transaction that has ended.
            DBEngine.CommitTrans()
            DBBeginTrans = False


            'recalc

            If trnid > "" Then
                Dim anotherTeller As Boolean = False
                ' The months and years of the posting date and the due date are compared.
                If Month(PBSDateDT) <> Month(PbsSet.Fields("DueDate").Value) Or Year(PBSDateDT) <> Year(PbsSet.Fields("DueDate").Value) Then anotherTeller = True

                ' GLBalance runs outside the transaction on the committed data. anotherTeller is
                ' true when the due date falls in a different month or year from PBSDateDT, for
                ' example a posting date in one month and a due date in the next.
                GLBalance(dbLocation, GLPostedStr, anotherTeller)
            End If

            GImportUpdate = "Success"

        Catch ex As Exception
            ' The log entry names the class and method so that the failing routine can be found.
            PBS.LogError(Me.GetType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod.Name, ex.Message)

            ' The rollback happens only when the failure occurred before the commit finished. An
            ' error during recalculation still returns a "!" result, although the journal remains
            ' committed.
            If DBBeginTrans Then DBEngine.Rollback()
            ' errorMessage is shared state, so callers and later calls see the text of this
            ' failure.
            errorMessage = ex.Message
            ' The leading "!" is how the caller tells a failure from "Success".
            GImportUpdate = "!" & errorMessage
        End Try

    End Function


End Class
