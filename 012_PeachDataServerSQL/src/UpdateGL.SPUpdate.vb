' Posts one supplier payment, the row PbsSet is on, into the general ledger inside a single
' DBEngine transaction. It takes the next batch number from GLInfoSet, then writes a debit to the
' creditors control account and a matching credit to the bank account. When a discount is present,
' it adds journal legs that move the discount (and any GST) back against creditors control. It
' then stamps the payment row as posted and commits. After the commit it may rebalance the GL
' codes collected in posArr. Callers must position PbsSet, and GLSet and SuppSet must have
' seekable indexes. The result is "Success", or "!" followed by the error text.
Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports Microsoft.Office.Interop.Access

Partial Class UpdateGL
    ''' <summary>
    ''' exrate converts the payment's amounts into ledger currency by multiplying every amount
    ''' written. trnid is read only as an empty or non-empty switch for rebalancing.
    ''' </summary>
    Public Function SPUpdate(ByVal exrate As Single, Optional ByVal trnid As String = "") As String
        Dim posArr As String = ""
        ' transID numbers the rows written by this call only, starting at 1. A call with a
        ' discount and GST gives rows 1 to 5.
        Dim transID As Double = 0
        Dim USecurCode As String = ""

        ' Every write below, including the batch-number bump, happens after BeginTrans.
        ' DBBeginTrans tells the Catch block whether a rollback is still due.
        DBEngine.BeginTrans()
        DBBeginTrans = True
        Try


            AddNewRec(GLTrnSet) : transID += 1
            EditRec(GLInfoSet)
            ' Val of an empty BatchNo is 0, so the first batch ever issued is 1. The new number is
            ' saved before any GL row is written, so all rows of this payment share it.
            GLBatchNo = Val(GLInfoSet.Fields("BatchNo").Value & "") + 1
            GLInfoSet.Fields("BatchNo").Value = GLBatchNo
            UpdateRec(GLInfoSet)

            GLTrnSet.Fields("DueDate").Value = PbsSet.Fields("DueDate").Value
            GLTrnSet.Fields("FromArea").Value = PbsSet.Fields("Area").Value & ""
            GLTrnSet.Fields("EnteredFrom").Value = Trim(PbsSet.Fields("EnteredFrom").Value & "")
            GLTrnSet.Fields("Date").Value = PbsSet.Fields("Date").Value
            ' The ID is capped at 10 characters. Cheque "123456789" gives "CP12345678".
            GLTrnSet.Fields("ID").Value = Left("CP" & PbsSet.Fields("Chequeno").Value & "", 10)
            GLTrnSet.Fields("ChqNo").Value = Left(PbsSet.Fields("Chequeno").Value & "", GLTrnSet.Fields("ChqNo").Size)
            GLTrnSet.Fields("TrnType").Value = "CP"
            GLTrnSet.Fields("GLCode").Value = SetGLDiv(GLCTRLInfoSet.Fields("CredCtrl").Value & "")

            GLTrnSet.Fields("CredCode").Value = Left(PbsSet.Fields("SuppCode").Value & "", GLTrnSet.Fields("CredCode").Size)
            GLTrnSet.Fields("Reference").Value = Left(PbsSet.Fields("Name").Value & "", GLTrnSet.Fields("Reference").Size)
            ' With Received 100 and exrate 1.5, the creditors control debit is 150. The bank
            ' credit on the second row uses the same product, so the pair balances.
            GLTrnSet.Fields("Debit").Value = Val(PbsSet.Fields("Received").Value & "") * exrate
            GLTrnSet.Fields("Note").Value = Left(PbsSet.Fields("Reference").Value & "", GLTrnSet.Fields("Note").Size)
            Dim auCode As String = SetGLDiv(GLCTRLInfoSet.Fields("BankCtrl1").Value & "")
            ' A non-empty GLCtrl on the payment overrides BankCtrl1 as the bank account, but only
            ' when that code exists in GLSet. Otherwise the default stays.
            If Trim(PbsSet.Fields("GLCtrl").Value & "") > "" Then
                GLSet.Seek("=", Trim(PbsSet.Fields("GLCtrl").Value & ""))
                If Not GLSet.NoMatch Then auCode = SetGLDiv(PbsSet.Fields("GLCtrl").Value & "")
            End If
            GLTrnSet.Fields("BankCtrl").Value = auCode
            GLTrnSet.Fields("Presented").Value = PbsSet.Fields("GLPresented")
            GLTrnSet.Fields("GLStatus").Value = "GLC"
            GLTrnSet.Fields("ExchangeRate").Value = exrate
            GLTrnSet.Fields("Batch").Value = GLBatchNo
            GLTrnSet.Fields("TransID").Value = transID
            GLTrnSet.Fields("GLFromCode").Value = ""
            GLTrnSet.Fields("Lne").Value = 1
            UpdateRec(GLTrnSet)
            ' The creditors leg and every discount leg pass -1 as the last PostGraph argument,
            ' while the bank credit leg passes 0.
            PostGraph(SetGLDiv(GLCTRLInfoSet.Fields("CredCtrl").Value & ""), PbsSet.Fields("DueDate").Value, "Pmt", Val(PbsSet.Fields("Received").Value & "") * exrate, -1)
            ' posArr accumulates each GL code touched, and it is later handed to GLBalance.
            posArr = AddGLPost(posArr, SetGLDiv(GLCTRLInfoSet.Fields("CredCtrl").Value & ""))

            ' The second row is the bank side of the payment. It reuses auCode as its GLCode and
            ' leaves BankCtrl empty.
            AddNewRec(GLTrnSet) : transID += 1
            GLTrnSet.Fields("DueDate").Value = PbsSet.Fields("DueDate").Value
            GLTrnSet.Fields("FromArea").Value = PbsSet.Fields("Area").Value & ""
            GLTrnSet.Fields("Date").Value = PbsSet.Fields("Date").Value
            GLTrnSet.Fields("ID").Value = Left("CP" & PbsSet.Fields("Chequeno").Value & "", 10)
            GLTrnSet.Fields("ChqNo").Value = Left(PbsSet.Fields("Chequeno").Value & "", GLTrnSet.Fields("ChqNo").Size)
            GLTrnSet.Fields("TrnType").Value = "CP"
            GLTrnSet.Fields("GLCode").Value = auCode
            GLTrnSet.Fields("CredCode").Value = Left(PbsSet.Fields("SuppCode").Value & "", GLTrnSet.Fields("CredCode").Size)
            GLTrnSet.Fields("Reference").Value = Left(PbsSet.Fields("Name").Value & "", GLTrnSet.Fields("Reference").Size)
            GLTrnSet.Fields("Credit").Value = Val(PbsSet.Fields("Received").Value & "") * exrate
            GLTrnSet.Fields("Note").Value = Left(PbsSet.Fields("Reference").Value & "", GLTrnSet.Fields("Note").Size)
            GLTrnSet.Fields("BankCtrl").Value = ""
            GLTrnSet.Fields("Presented").Value = PbsSet.Fields("GLPresented")
            GLTrnSet.Fields("GLStatus").Value = "GLC"
            GLTrnSet.Fields("ExchangeRate").Value = exrate
            GLTrnSet.Fields("Batch").Value = GLBatchNo
            GLTrnSet.Fields("TransID").Value = transID
            GLTrnSet.Fields("GLFromCode").Value = ""
            GLTrnSet.Fields("Lne").Value = 1
            UpdateRec(GLTrnSet)
            PostGraph(auCode, PbsSet.Fields("DueDate").Value, "Pmt", Val(PbsSet.Fields("Received").Value & "") * exrate, 0)
            posArr = AddGLPost(posArr, auCode)

            ' The discount legs are written only for a non-zero discount. Their IDs use "GJDR"
            ' plus the due date as ddMMyy, so journals from one day share an ID.
            If Val(PbsSet.Fields("Discount").Value & "") <> 0 Then

                Dim auGLCode As String = SetGLDiv(Trim(GLCTRLInfoSet.Fields("ExchangeCtrl").Value & ""))
                ' Imported suppliers book the discount to the exchange variance control, and
                ' others book it to discount received. A blank or unknown account throws, which
                ' rolls back everything including the batch bump. If the supplier is not found,
                ' auGLCode keeps the exchange control code and is not checked against GLSet.
                SuppSet.Seek("=", PbsSet.Fields("SuppCode").Value & "")
                If Not SuppSet.NoMatch Then
                    If SuppSet.Fields("Import").Value = True Then
                        auGLCode = SetGLDiv(Trim(GLCTRLInfoSet.Fields("ExchangeCtrl").Value & ""))
                        If auGLCode = "" Then Throw New Exception("No GLCode for Exchange Rate Variance Control")
                    Else
                        auGLCode = SetGLDiv(Trim(GLCTRLInfoSet.Fields("DiscRecCtrl").Value & ""))
                        If auGLCode = "" Then Throw New Exception("No GLCode for Discount Received Control")
                    End If
                    GLSet.Seek("=", auGLCode)
                    If GLSet.NoMatch Then Throw New Exception("GLCode:" & auGLCode & " for Discount Received or Exvchange Rate Variance Control Not found...")
                End If
                'debit discount received
                AddNewRec(GLTrnSet) : transID += 1
                GLTrnSet.Fields("DueDate").Value = PbsSet.Fields("DueDate").Value
                GLTrnSet.Fields("FromArea").Value = PbsSet.Fields("Area").Value & ""
                GLTrnSet.Fields("Date").Value = PbsSet.Fields("Date").Value
                GLTrnSet.Fields("Trntype").Value = "GJ"
                GLTrnSet.Fields("ID").Value = "GJDR" & Format(PbsSet.Fields("DueDate").Value, "ddMMyy")
                GLTrnSet.Fields("TrnType").Value = "GJ"
                GLTrnSet.Fields("GLCode").Value = auGLCode
                GLTrnSet.Fields("Reference").Value = Left("Disc Received:" & PbsSet.Fields("SuppCode").Value & "", GLTrnSet.Fields("Reference").Size)
                ' The discount goes in as a negative debit. With Discount 10, GST 1 and exrate 1,
                ' the rows are -10 here, -1 to GST input and +11 to creditors control, which nets
                ' to zero.
                GLTrnSet.Fields("Debit").Value = Val(PbsSet.Fields("Discount").Value & "") * (-1) * exrate
                GLTrnSet.Fields("Note").Value = Left(PbsSet.Fields("Reference").Value & "", GLTrnSet.Fields("Note").Size)
                GLTrnSet.Fields("BankCtrl").Value = ""
                GLTrnSet.Fields("GST").Value = Val(PbsSet.Fields("GST").Value & "") * (-1) * exrate
                GLTrnSet.Fields("GLStatus").Value = "GLC"
                GLTrnSet.Fields("ExchangeRate").Value = exrate
                GLTrnSet.Fields("Batch").Value = GLBatchNo
                GLTrnSet.Fields("TransID").Value = transID
                GLTrnSet.Fields("Lne").Value = 1
                UpdateRec(GLTrnSet)
                PostGraph(auGLCode, PbsSet.Fields("DueDate").Value, "Jnl", Val(PbsSet.Fields("Discount").Value & "") * (-1) * exrate, -1)
                posArr = AddGLPost(posArr, auGLCode)

                ' The GST leg exists only when GST is non-zero. Without it, the creditors row
                ' still adds GST, which is then 0, so the journal stays balanced.
                If Val(PbsSet.Fields("GST").Value & "") <> 0 Then
                    Dim auGSTGLCode As String = SetGLDiv(GLCTRLInfoSet.Fields("GSTInputCtrl").Value & "")

                    AddNewRec(GLTrnSet) : transID += 1
                    GLTrnSet.Fields("DueDate").Value = PbsSet.Fields("DueDate").Value
                    GLTrnSet.Fields("FromArea").Value = PbsSet.Fields("Area").Value & ""
                    GLTrnSet.Fields("Date").Value = PbsSet.Fields("Date").Value
                    GLTrnSet.Fields("ID").Value = "GJDR" & Format(PbsSet.Fields("DueDate").Value, "ddMMyy")
                    GLTrnSet.Fields("TrnType").Value = "GJ"
                    GLTrnSet.Fields("GLCode").Value = auGSTGLCode
                    GLTrnSet.Fields("Reference").Value = Left("Disc Received:" & PbsSet.Fields("SuppCode").Value & "", GLTrnSet.Fields("Reference").Size)
                    GLTrnSet.Fields("Debit").Value = Val(PbsSet.Fields("GST").Value & "") * (-1) * exrate
                    GLTrnSet.Fields("Note").Value = Left(PbsSet.Fields("Reference").Value & "", GLTrnSet.Fields("Note").Size)
                    GLTrnSet.Fields("BankCtrl").Value = ""

                    GLTrnSet.Fields("GLStatus").Value = "GLC"
                    GLTrnSet.Fields("ExchangeRate").Value = exrate
                    GLTrnSet.Fields("Batch").Value = GLBatchNo
                    GLTrnSet.Fields("TransID").Value = transID
                    GLTrnSet.Fields("GLFromCode").Value = USecurCode
                    GLTrnSet.Fields("Lne").Value = 1
                    UpdateRec(GLTrnSet)
                    PostGraph(auGSTGLCode, PbsSet.Fields("DueDate").Value, "Jnl", Val(PbsSet.Fields("GST").Value & "") * (-1) * exrate, -1)
                    posArr = AddGLPost(posArr, auGSTGLCode)
                End If

                'CREDIT DISCOUNT RECEIVED
                AddNewRec(GLTrnSet) : transID += 1
                GLTrnSet.Fields("DueDate").Value = PbsSet.Fields("DueDate").Value
                GLTrnSet.Fields("FromArea").Value = PbsSet.Fields("Area").Value & ""
                GLTrnSet.Fields("EnteredFrom").Value = Trim(PbsSet.Fields("EnteredFrom").Value & "")
                GLTrnSet.Fields("Date").Value = PbsSet.Fields("Date").Value
                GLTrnSet.Fields("ID").Value = "GJDR" & Format(PbsSet.Fields("DueDate").Value, "ddMMyy")
                GLTrnSet.Fields("TrnType").Value = "GJ"
                GLTrnSet.Fields("GLCode").Value = SetGLDiv(GLCTRLInfoSet.Fields("CredCtrl").Value & "")
                GLTrnSet.Fields("Reference").Value = Left("Disc Received:" & PbsSet.Fields("SuppCode").Value & "", GLTrnSet.Fields("Reference").Size)
                ' Discount and GST are summed before the rate is applied, so this debit equals the
                ' negated total of the two rows above.
                GLTrnSet.Fields("Debit").Value = (Val(PbsSet.Fields("Discount").Value & "") + Val(PbsSet.Fields("GST").Value & "")) * exrate
                GLTrnSet.Fields("Note").Value = Left(PbsSet.Fields("Reference").Value & "", GLTrnSet.Fields("Note").Size)
                auCode = SetGLDiv(GLCTRLInfoSet.Fields("BankCtrl1").Value & "")
                GLTrnSet.Fields("BankCtrl").Value = ""
                GLTrnSet.Fields("GLStatus").Value = "GLC"
                GLTrnSet.Fields("ExchangeRate").Value = exrate
                GLTrnSet.Fields("Batch").Value = GLBatchNo
                GLTrnSet.Fields("TransID").Value = transID
                GLTrnSet.Fields("GLFromCode").Value = ""
                GLTrnSet.Fields("Lne").Value = 1
                UpdateRec(GLTrnSet)
                PostGraph(SetGLDiv(GLCTRLInfoSet.Fields("CredCtrl").Value & ""), PbsSet.Fields("DueDate").Value, "Jnl", (Val(PbsSet.Fields("Discount").Value & "") + Val(PbsSet.Fields("GST").Value & "")) * exrate, -1)
                posArr = AddGLPost(posArr, SetGLDiv(GLCTRLInfoSet.Fields("CredCtrl").Value & ""))

            End If

            ' The posting date, status and batch on the payment row are written inside the same
            ' transaction as the GL rows, so they are rolled back together on failure.
            EditRec(PbsSet)
            PbsSet.Fields("GLPosted").Value = PBSDateDT
            PbsSet.Fields("GLStatus").Value = "GLC"
            PbsSet.Fields("GLBatch").Value = GLBatchNo
            UpdateRec(PbsSet)

            ' The flag is cleared once the commit succeeds. Any failure after that, including in
            ' GLBalance, is not rolled back, yet the call still returns "!" while the entries stay
            ' committed.
            DBEngine.CommitTrans(0)
            DBBeginTrans = False

            ' Rebalancing runs only when trnid is given. A different month or year triggers a
            ' full balance.
            If trnid > "" Then
                Dim doBlanaceAll As Boolean = False
                ' PBSDateDT in March with a due date in February, or the same month in another
                ' year, forces a full balance instead of only the codes in posArr.
                If Month(PBSDateDT) <> Month(PbsSet.Fields("DueDate").Value) OrElse Year(PBSDateDT) <> Year(PbsSet.Fields("DueDate").Value) Then doBlanaceAll = True
                GLBalance(dbLocation, posArr, doBlanaceAll)
            End If

            SPUpdate = "Success"

        Catch ex As Exception
            ' The error is logged and kept in errorMessage. Rollback happens only while the
            ' transaction is still open.
            PBS.LogError(Me.GetType().Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message)
            If DBBeginTrans Then DBEngine.Rollback()
            Me.errorMessage = ex.Message
            SPUpdate = "!" & errorMessage
        End Try

    End Function

End Class
