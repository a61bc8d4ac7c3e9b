' Posts one supplier cash payment, read from the current PbsSet record, straight to the general
' ledger as three GL transaction rows inside one database transaction. The rows are the purchase
' or expense debit net of GST, the bank credit for the full amount, and the GST input debit. A new
' batch number is taken from GLInfoSet and stamped on all three rows and on the payment, which is
' then marked GLC. After the commit, and only when trnid is non-blank, the accounts gathered in
' PostList are rebalanced through GLBalance. The caller gets "Success", or "!" followed by the
' error message.
Imports System.Data.OleDb
Imports Microsoft.VisualBasic
Partial Class UpdateGL


    ''' <summary>
    ''' exrate is copied unchanged into each row's ExchangeRate, and trnid is only tested for being
    ''' non-blank, so any non-blank value turns on rebalancing.
    ''' </summary>
    Function CashBasisSPUpdate(ByVal exrate As Single, Optional ByVal trnid As String = "") As String

        Dim GLAccountCode As String
        Dim BankCtrl1 As String
        Dim ReturnResult As String
        ' TranID counts the rows written in this call, so the three rows get TransID 1, 2 and 3.
        Dim TranID As Double
        Dim BankCtrlAcct As String
        ' PostList collects each account touched, through AddGLPost, for the later GLBalance call.
        Dim PostList As String
        Dim GSTTAX As Double
        Dim updategraph As Boolean

        PostList = ""

        ReturnResult = ""

        TranID = 0
        Dim GSTAmt As Double
        GSTAmt = 0


        ' because GLClassic does not GL first when you pay the payments we have to GL these immediate.

        'if  sup -  expense


        DBEngine.BeginTrans()
        ' DBBeginTrans tells the Catch block whether a rollback is still owed.
        DBBeginTrans = True

        Try
            ' The debit account starts as the purchase control account and is replaced by the
            ' supplier's own GLCode when that is non-blank. If the supplier is not found, the
            ' control account and the default GST rate both stand.
            GLAccountCode = SetGLDiv(GLCTRLInfoSet.Fields("PurchCtrl").Value & "")

            SuppSet.Seek("=", PbsSet.Fields("SuppCode").Value & "")
            GSTRate = Val(Pbsinfoset.Fields("TaxRateG").Value & "")

            If Not SuppSet.NoMatch Then

                ' A trimmed value compared > "" is true only when the code is non-blank.
                If Trim(SuppSet.Fields("GLCode").Value & "") > "" Then GLAccountCode = Trim(SuppSet.Fields("GLCode").Value & "")

                If SuppSet.Fields("GstEligible").Value = False Then GSTRate = 0


            End If


            ' The bank account starts as BankCtrl1 and is replaced by the payment's GLCtrl only
            ' when that code exists in GLSet.
            BankCtrl1 = SetGLDiv(GLCTRLInfoSet.Fields("BankCtrl1").Value & "")


            If Trim(PbsSet.Fields("GLCtrl").Value & "") > "" Then
                GLSet.Seek("=", Trim(PbsSet.Fields("GLCtrl").Value & ""))
                If Not GLSet.NoMatch Then BankCtrl1 = SetGLDiv(Trim(PbsSet.Fields("GLCtrl").Value & ""))
            End If

            ' GST is taken out of the gross amount paid, not added to it. At a TaxRateG of 15,
            ' Received 115 gives 115 * 15 / 115 = 15 of GST. The rate comes from GSTRate,
            ' which is zero for a supplier not eligible for GST.
            GSTTAX = (Val(PbsSet.Fields("Received").Value & "") * GSTRate / (100 + GSTRate))

            ' The new row is opened before the batch number is taken, and its fields are filled
            ' after the batch update.
            If AddNewRec(GLTrnSet) = False Then Throw New Exception(errorMessage)

            TranID = TranID + 1

            If EditRec(GLInfoSet) = False Then Throw New Exception(errorMessage)
            ' The batch number is read, incremented and written back inside the transaction, so a
            ' rollback also returns it. For example, a stored 41 gives batch 42 for all three rows
            ' and for the payment.
            GLBatchNo = Val(GLInfoSet.Fields("BatchNo").Value & "") + 1
            GLInfoSet.Fields("BatchNo").Value = GLBatchNo
            If UpdateRec(GLInfoSet) = False Then Throw New Exception(errorMessage)

            'Paymentappliedto sup
            GLTrnSet.Fields("DueDate").Value = PbsSet.Fields("DueDate").Value
            GLTrnSet.Fields("FromArea").Value = PbsSet.Fields("Area").Value & ""
            GLTrnSet.Fields("EnteredFrom").Value = Trim(PbsSet.Fields("EnteredFrom").Value & "")
            GLTrnSet.Fields("Date").Value = PbsSet.Fields("Date").Value
            GLTrnSet.Fields("ID").Value = Left("CP" & PbsSet.Fields("Chequeno").Value & "", 10)
            GLTrnSet.Fields("ChqNo").Value = Left(PbsSet.Fields("Chequeno").Value & "", GLTrnSet.Fields("ChqNo").Size)
            GLTrnSet.Fields("TrnType").Value = "CP"
            GLTrnSet.Fields("GLCode").Value = GLAccountCode
            GLTrnSet.Fields("CredCode").Value = PbsSet.Fields("Suppcode").Value & ""
            GLTrnSet.Fields("Reference").Value = Left(PbsSet.Fields("Name").Value & "", GLTrnSet.Fields("Reference").Size)
            ' The debit is the net amount. Received 115 at a rate of 15 gives 115 - 15 = 100 here,
            ' and GST 15 in the next field.
            GLTrnSet.Fields("Debit").Value = Val(PbsSet.Fields("Received").Value & "") - GSTTAX
            GLTrnSet.Fields("GST").Value = GSTTAX
            GLTrnSet.Fields("Note").Value = Left(PbsSet.Fields("Reference").Value & "", GLTrnSet.Fields("Note").Size)
            GLTrnSet.Fields("BankCtrl").Value = BankCtrl1
            GLTrnSet.Fields("Presented").Value = PbsSet.Fields("GLPresented")
            GLTrnSet.Fields("GLStatus").Value = "GLC"
            GLTrnSet.Fields("ExchangeRate").Value = exrate
            GLTrnSet.Fields("Batch").Value = GLBatchNo
            GLTrnSet.Fields("TransID").Value = TranID
            GLTrnSet.Fields("GLFromCode").Value = ""
            GLTrnSet.Fields("Lne").Value = 1


            If UpdateRec(GLTrnSet) = False Then Throw New Exception(errorMessage)

            ' The graph entry for the debit account uses the same net amount as the row.
            PostGraph(GLAccountCode, PbsSet.Fields("DueDate").Value, "Pmt", Val(PbsSet.Fields("Received").Value & "") - GSTTAX, -1)

            PostList = AddGLPost(PostList, GLAccountCode)


            'from sup to DR
            If AddNewRec(GLTrnSet) = False Then Throw New Exception(errorMessage)

            TranID = TranID + 1
            GLTrnSet.Fields("DueDate").Value = PbsSet.Fields("DueDate").Value
            GLTrnSet.Fields("FromArea").Value = PbsSet.Fields("Area").Value & ""
            GLTrnSet.Fields("Date").Value = PbsSet.Fields("Date").Value
            GLTrnSet.Fields("ID").Value = Left("CP" & PbsSet.Fields("Chequeno").Value & "", 10)
            GLTrnSet.Fields("ChqNo").Value = Left(PbsSet.Fields("Chequeno").Value & "", GLTrnSet.Fields("ChqNo").Size)
            GLTrnSet.Fields("TrnType").Value = "CP"
            GLTrnSet.Fields("GLCode").Value = BankCtrl1
            GLTrnSet.Fields("CredCode").Value = ""
            GLTrnSet.Fields("Reference").Value = Left(PbsSet.Fields("Name").Value & "", GLTrnSet.Fields("Reference").Size)
            ' The bank row is credited with the full gross, 115 in the example, which balances the
            ' debits of 100 and 15.
            GLTrnSet.Fields("Credit").Value = Val(PbsSet.Fields("Received").Value & "")
            GLTrnSet.Fields("Note").Value = Left(PbsSet.Fields("Reference").Value & "", GLTrnSet.Fields("Note").Size)

            ' The bank row carries no BankCtrl of its own. Its GLFromCode points back to the debit
            ' account.
            GLTrnSet.Fields("BankCtrl").Value = ""
            GLTrnSet.Fields("Presented").Value = PbsSet.Fields("GLPresented")
            GLTrnSet.Fields("GLStatus").Value = "GLC"
            GLTrnSet.Fields("ExchangeRate").Value = exrate
            GLTrnSet.Fields("Batch").Value = GLBatchNo
            GLTrnSet.Fields("TransID").Value = TranID
            GLTrnSet.Fields("GLFromCode").Value = GLAccountCode
            GLTrnSet.Fields("Lne").Value = 1


            If UpdateRec(GLTrnSet) = False Then Throw New Exception(errorMessage)

            PostGraph(BankCtrl1, PbsSet.Fields("DueDate").Value, "Pmt", Val(PbsSet.Fields("Received").Value & ""), 0)
            PostList = AddGLPost(PostList, BankCtrl1)

            ' from GST TO SUP
            If AddNewRec(GLTrnSet) = False Then Throw New Exception(errorMessage)

            TranID = TranID + 1
            GLTrnSet.Fields("Trntype").Value = "CP"
            GLTrnSet.Fields("ID").Value = Left("CP" & PbsSet.Fields("Chequeno").Value & "", 10)
            GLTrnSet.Fields("ChqNo").Value = Left(PbsSet.Fields("Chequeno").Value & "", GLTrnSet.Fields("ChqNo").Size)
            GLTrnSet.Fields("Reference").Value = Left(PbsSet.Fields("Name").Value & "", GLTrnSet.Fields("Reference").Size)
            ' This is the GST input row, again linked back to the debit account through
            ' GLFromCode. When GSTRate is zero the row is still written, with a debit of 0.
            GLTrnSet.Fields("GLCode").Value = SetGLDiv(GLCTRLInfoSet.Fields("GSTinputCtrl").Value & "")
            GLTrnSet.Fields("DueDate").Value = PbsSet.Fields("DueDate").Value
            GLTrnSet.Fields("FromArea").Value = PbsSet.Fields("Area").Value & ""
            GLTrnSet.Fields("Date").Value = PbsSet.Fields("Date").Value


            GLTrnSet.Fields("DueDate").Value = PbsSet.Fields("DueDate").Value

            GLTrnSet.Fields("FromArea").Value = PbsSet.Fields("Area").Value & ""
            ' The GST amount is posted as a debit in its own right, and GST on this row is 0 so it
            ' is not counted twice.
            GLTrnSet.Fields("Debit").Value = GSTTAX
            GLTrnSet.Fields("GST").Value = 0
            GLTrnSet.Fields("GLStatus").Value = "GLC"
            GLTrnSet.Fields("ExchangeRate").Value = exrate
            GLTrnSet.Fields("Batch").Value = GLBatchNo
            GLTrnSet.Fields("TransID").Value = TranID
            GLTrnSet.Fields("GLFromCode").Value = GLAccountCode
            GLTrnSet.Fields("Lne").Value = 1


            If UpdateRec(GLTrnSet) = False Then Throw New Exception(errorMessage)

            PostGraph(SetGLDiv(GLCTRLInfoSet.Fields("GSTinputCtrl").Value & ""), PbsSet.Fields("DueDate").Value, "Pmt", GSTTAX, -1)
            PostList = AddGLPost(PostList, SetGLDiv(GLCTRLInfoSet.Fields("GSTinputCtrl").Value & ""))

            ' The payment is marked GLC with the posting date and batch inside the same
            ' transaction, so it fails or succeeds together with the three ledger rows.
            If EditRec(PbsSet) = False Then Throw New Exception(errorMessage)
            PbsSet.Fields("GLPosted").Value = PBSDateDT
            PbsSet.Fields("GLStatus").Value = "GLC"
            PbsSet.Fields("GLBatch").Value = GLBatchNo
            If UpdateRec(PbsSet) = False Then Throw New Exception(errorMessage)

            ' The flag is cleared once the commit succeeds. Any error after that, including from
            ' rebalancing, then skips the rollback of work that is already committed.
            DBEngine.CommitTrans()
            DBBeginTrans = False

            ' Balances are rebuilt only when trnid is non-blank. Graph data is refreshed when the
            ' posting month or year differs from the due-date month or year.
            If trnid > "" Then

                updategraph = False
                ' The graph is refreshed when the posting month or year differs from the due
                ' date's. For example, a posting date in March against a February due date sets
                ' updategraph True.
                If Month(PBSDateDT) <> Month(PbsSet.Fields("DueDate").Value) Or Year(PBSDateDT) <> Year(PbsSet.Fields("DueDate").Value) Then updategraph = True



                ' GLBalance gets the accumulated account list, so only the accounts posted here
                ' are rebuilt.
                GLBalance(dbLocation, PostList, updategraph)

            End If


            ReturnResult = "Success"

        Catch ex As Exception

            ' Inserts Code to implement the actions that the sub is 
            ' to take when an error occurs.
            LogError(Me.GetType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod.Name, ex.Message)

            If DBBeginTrans Then
                ' The rollback undoes the ledger rows, the batch number and the payment's status,
                ' but only while the flag is still set.
                DBEngine.Rollback()
            End If

            errorMessage = ex.Message
            ' The leading "!" marks failure for the caller, and errorMessage keeps the text for
            ' later use.
            ReturnResult = "!" & errorMessage

        End Try

        Return ReturnResult

    End Function

End Class
