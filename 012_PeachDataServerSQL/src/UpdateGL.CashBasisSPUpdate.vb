' Posts one cash-basis supplier payment, taken from the current PbsSet record, to the general
' ledger as three GLTrnSet rows: the expense account is debited with the net amount, the bank
' account is credited with the gross amount received, and the GST input control is debited with
' the tax part. Every write, including the GLInfoSet batch number increment and the posted marker
' on PbsSet, runs inside one DBEngine transaction tracked by the shared DBBeginTrans flag. After
' the commit, an optional balancing pass runs over the accounts that were touched. The caller
' reads the outcome from the returned string: "Success", or "!" followed by the error text.
Imports Microsoft.Office
Imports Microsoft.Office.Interop
Imports Microsoft.Office.Interop.Access.Dao

Partial Friend Class UpdateGL

    ''' <summary>
    ''' PbsSet must already be positioned on the payment to post, and SuppSet and GLSet must be
    ''' indexed for Seek. A non-empty trnid only turns on the balancing pass after the commit.
    ''' </summary>
    Public Function CashBasisSPUpdate(exrate As Single, Optional trnid As String = "") As String
        Dim TrnsPostList As String = ""
        Dim ChqAmount As Double = 0
        Dim GSTAmount As Double
        ' Local counter, so the three rows of each call always get TransID 1, 2 and 3.
        Dim GLTransID As Double = 0
        DBEngine.BeginTrans()
        DBBeginTrans = True
        Try
            Dim GLExpCode, GLBankCode As String
            ' The expense account defaults to the purchases control account and is replaced by the
            ' supplier's own GLCode when that is not blank.
            GLExpCode = SetGLDiv(GLCTRLInfoSet.Fields("PurchCtrl").Value & "")
            SuppSet.Seek("=", PbsSet.Fields("SuppCode").Value & "")
            GSTRate = Val(Pbsinfoset.Fields("TaxRateG").Value & "")
            If Not SuppSet.NoMatch Then
                If Trim(SuppSet.Fields("GLCode").Value & "") > "" Then GLExpCode = Trim(SuppSet.Fields("GLCode").Value & "")
                ' A supplier that is not GST eligible forces the rate to 0, so the whole amount
                ' received goes to the expense account.
                If SuppSet.Fields("GstEligible").Value = False Then GSTRate = 0
            End If
            GLBankCode = SetGLDiv(GLCTRLInfoSet.Fields("BankCtrl1").Value & "")
            ' The bank account defaults to BankCtrl1 and is replaced by the payment's GLCtrl only
            ' when that code exists in GLSet.
            If Trim(PbsSet.Fields("GLCtrl").Value & "") > "" Then
                GLSet.Seek("=", Trim(PbsSet.Fields("GLCtrl").Value & ""))
                If Not GLSet.NoMatch Then
                    GLBankCode = SetGLDiv(Trim(PbsSet.Fields("GLCtrl").Value & ""))
                End If
            End If
            ' Received is treated as GST-inclusive. For example, 115 received at a rate of 15
            ' gives 115*15/115 = 15 GST and a net debit of 100. A null or blank Received goes
            ' through Val as 0.
            GSTAmount = Val(PbsSet.Fields("Received").Value & "") * GSTRate / (100 + GSTRate)

            AddNewRec(GLTrnSet)
            GLTransID += 1
            EditRec(GLInfoSet)
            ' The batch number is read, incremented and saved inside the transaction, so a
            ' rollback also undoes the increment.
            GLBatchNo = Val(GLInfoSet.Fields("BatchNo").Value & "") + 1
            GLInfoSet.Fields("BatchNo").Value = GLBatchNo
            UpdateRec(GLInfoSet)

            ''Expenditure
            GLTrnSet.Fields("DueDate").Value = PbsSet.Fields("DueDate").Value
            GLTrnSet.Fields("FromArea").Value = PbsSet.Fields("Area").Value & ""
            GLTrnSet.Fields("EnteredFrom").Value = Trim(PbsSet.Fields("EnteredFrom").Value & "")
            GLTrnSet.Fields("Date").Value = PbsSet.Fields("Date").Value
            ' The ID is cut to 10 characters including the "CP" prefix. For example, cheque
            ' "123456789" gives "CP12345678".
            GLTrnSet.Fields("ID").Value = Left$("CP" & PbsSet.Fields("Chequeno").Value & "", 10)
            ' Text fields are cut to the column's defined Size so the update does not overflow the
            ' column.
            GLTrnSet.Fields("ChqNo").Value = Left$(PbsSet.Fields("Chequeno").Value & "", GLTrnSet.Fields("ChqNo").Size)
            GLTrnSet.Fields("TrnType").Value = "CP"
            GLTrnSet.Fields("GLCode").Value = GLExpCode
            GLTrnSet.Fields("CredCode").Value = PbsSet.Fields("Suppcode").Value & ""
            GLTrnSet.Fields("Reference").Value = Left$(PbsSet.Fields("Name").Value & "", GLTrnSet.Fields("Reference").Size)
            GLTrnSet.Fields("Debit").Value = Val(PbsSet.Fields("Received").Value & "") - GSTAmount
            GLTrnSet.Fields("GST").Value = CDbl(GSTAmount)
            GLTrnSet.Fields("Note").Value = Left$(PbsSet.Fields("Reference").Value & "", GLTrnSet.Fields("Note").Size)
            GLTrnSet.Fields("BankCtrl").Value = GLBankCode
            GLTrnSet.Fields("Presented").Value = PbsSet.Fields("GLPresented")
            GLTrnSet.Fields("GLStatus").Value = "GLC"
            GLTrnSet.Fields("ExchangeRate").Value = exrate
            GLTrnSet.Fields("Batch").Value = CDbl(GLBatchNo)
            GLTrnSet.Fields("TransID").Value = GLTransID
            GLTrnSet.Fields("GLFromCode").Value = ""
            GLTrnSet.Fields("Lne").Value = 1
            UpdateRec(GLTrnSet)
            ' The expense account is graphed with the net amount, matching the Debit written
            ' above.
            PostGraph(GLExpCode, PbsSet.Fields("DueDate").Value, "Pmt", Val(PbsSet.Fields("Received").Value & "") - GSTAmount, -1)
            TrnsPostList = AddGLPost(TrnsPostList, GLExpCode)

            ''Bank
            AddNewRec(GLTrnSet)
            GLTransID += 1
            GLTrnSet.Fields("DueDate").Value = PbsSet.Fields("DueDate").Value
            GLTrnSet.Fields("FromArea").Value = PbsSet.Fields("Area").Value & ""
            GLTrnSet.Fields("Date").Value = PbsSet.Fields("Date").Value
            GLTrnSet.Fields("ID").Value = Left$("CP" & PbsSet.Fields("Chequeno").Value & "", 10)
            GLTrnSet.Fields("ChqNo").Value = Left$(PbsSet.Fields("Chequeno").Value & "", GLTrnSet.Fields("ChqNo").Size)
            GLTrnSet.Fields("TrnType").Value = "CP"
            GLTrnSet.Fields("GLCode").Value = GLBankCode
            GLTrnSet.Fields("CredCode").Value = ""
            GLTrnSet.Fields("Reference").Value = Left$(PbsSet.Fields("Name").Value & "", GLTrnSet.Fields("Reference").Size)
            ' The bank credit is the full amount received, which equals the expense debit plus the
            ' GST debit.
            GLTrnSet.Fields("Credit").Value = Val(PbsSet.Fields("Received").Value & "")
            GLTrnSet.Fields("Note").Value = Left$(PbsSet.Fields("Reference").Value & "", GLTrnSet.Fields("Note").Size)
            GLTrnSet.Fields("BankCtrl").Value = ""
            GLTrnSet.Fields("Presented").Value = PbsSet.Fields("GLPresented")
            GLTrnSet.Fields("GLStatus").Value = "GLC"
            GLTrnSet.Fields("ExchangeRate").Value = exrate
            GLTrnSet.Fields("Batch").Value = CDbl(GLBatchNo)
            GLTrnSet.Fields("TransID").Value = GLTransID
            ' The bank and GST rows point back to the expense account through GLFromCode, while
            ' the expense row leaves it empty.
            GLTrnSet.Fields("GLFromCode").Value = GLExpCode
            GLTrnSet.Fields("Lne").Value = 1
            UpdateRec(GLTrnSet)
            PostGraph(GLBankCode, PbsSet.Fields("DueDate").Value, "Pmt", Val(PbsSet.Fields("Received").Value & ""), 0)
            TrnsPostList = AddGLPost(TrnsPostList, GLBankCode)

            'GST
            'Payment
            AddNewRec(GLTrnSet)
            GLTransID += 1
            GLTrnSet.Fields("Trntype").Value = "CP"
            GLTrnSet.Fields("ID").Value = Left$("CP" & PbsSet.Fields("Chequeno").Value & "", 10)
            GLTrnSet.Fields("ChqNo").Value = Left$(PbsSet.Fields("Chequeno").Value & "", GLTrnSet.Fields("ChqNo").Size)
            GLTrnSet.Fields("Reference").Value = Left$(PbsSet.Fields("Name").Value & "", GLTrnSet.Fields("Reference").Size)
            ' The GST control code goes through SetGLDiv here and again for PostGraph and
            ' AddGLPost, so all three use the same account.
            GLTrnSet.Fields("GLCode").Value = SetGLDiv(GLCTRLInfoSet.Fields("GSTinputCtrl").Value & "")
            GLTrnSet.Fields("DueDate").Value = PbsSet.Fields("DueDate").Value
            GLTrnSet.Fields("FromArea").Value = PbsSet.Fields("Area").Value & ""
            GLTrnSet.Fields("Date").Value = PbsSet.Fields("Date").Value
            GLTrnSet.Fields("DueDate").Value = PbsSet.Fields("DueDate").Value
            GLTrnSet.Fields("FromArea").Value = PbsSet.Fields("Area").Value & ""
            GLTrnSet.Fields("Debit").Value = GSTAmount
            GLTrnSet.Fields("GST").Value = 0
            GLTrnSet.Fields("GLStatus").Value = "GLC"
            GLTrnSet.Fields("ExchangeRate").Value = exrate
            GLTrnSet.Fields("Batch").Value = CDbl(GLBatchNo)
            GLTrnSet.Fields("TransID").Value = GLTransID
            GLTrnSet.Fields("GLFromCode").Value = GLExpCode
            GLTrnSet.Fields("Lne").Value = 1
            UpdateRec(GLTrnSet)
            PostGraph(SetGLDiv(GLCTRLInfoSet.Fields("GSTinputCtrl").Value & ""), PbsSet.Fields("DueDate").Value, "Pmt", GSTAmount, -1)
            TrnsPostList = AddGLPost(TrnsPostList, SetGLDiv(GLCTRLInfoSet.Fields("GSTinputCtrl").Value & ""))

            'Update the Pettycashset
            EditRec(PbsSet)
            ' The payment is stamped with the posting date, status and batch so the same record
            ' can be matched to its GL rows.
            PbsSet.Fields("GLPosted").Value = PBSDateDT
            PbsSet.Fields("GLStatus").Value = "GLC"
            PbsSet.Fields("GLBatch").Value = GLBatchNo
            UpdateRec(PbsSet)
            ' The flag is cleared once the commit succeeds so a later error in the catch block does not
            ' roll back a committed transaction.
            DBEngine.CommitTrans()
            DBBeginTrans = False

            If trnid > "" Then
                Dim GLTrnsPostListVar As Boolean = False
                ' Compares the months and the years of the posting date and the due date.
                If Month(PBSDateDT) <> Month(PbsSet.Fields("DueDate").Value) OrElse Year(PBSDateDT) <> Year(PbsSet.Fields("DueDate").Value) Then GLTrnsPostListVar = True
                ' TrnsPostList holds each account built up through AddGLPost. The flag is True
                ' when the posting and due dates fall in different months, for example posting in
                ' March for a February due date.
                GLBalance(dbLocation, TrnsPostList, GLTrnsPostListVar)
            End If
            CashBasisSPUpdate = "Success"
        Catch ex As Exception
            PBS.LogError(Me.GetType().Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message)
            If DBBeginTrans Then DBEngine.Rollback()
            ' The "!" prefix lets callers tell a failure from "Success". The message is also kept
            ' in errorMessage.
            errorMessage = ex.Message : CashBasisSPUpdate = "!" & errorMessage
        End Try
    End Function

End Class
