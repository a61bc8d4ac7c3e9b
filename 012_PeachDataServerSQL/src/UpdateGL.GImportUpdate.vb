' Posts one imported inventory purchase invoice (trans type CI) from the current PbsSet row to the
' general ledger as a single DAO transaction. It converts the invoice total and its landed costs
' with the given exchange rate, then writes three balancing GLTrnSet rows. When the stock flags
' allow, it adds a balancing stock/variance pair. It then stamps the invoice as posted and
' commits. After commit it can run GLBalance over the accounts gathered by AddGLPost. Callers read
' the string result: "Success", or "!" followed by the error message.
Imports Microsoft.Office.Interop.Access.Dao

Partial Friend Class UpdateGL

    ''' <summary>
    ''' exrate multiplies every foreign amount. A non-empty trnid is only used to decide whether
    ''' GLBalance runs after commit.
    ''' </summary>
    Public Function GImportUpdate(ByVal exrate As Single, Optional ByVal trnid As String = "") As String
        '----INFO: ENTRIES FOR A INVENTORY PURCHASE INVOICE (CI)
        Dim InputTransID As String = ""
        ' Local counter, so TransID restarts at 1 for every invoice and numbers the rows 1, 2, 3
        ' and optionally 4, 5 within the batch.
        Dim TransID As Double = 0
        Dim FreightExpense As Double
        Dim NetInclusiveAmount As Double
        Dim PostingAcCode As String
        Dim NetInclusiveGain As Double

        Dim Success As String = ""

        ' DBBeginTrans is set right after BeginTrans so the Catch block knows a transaction is
        ' open and may be rolled back.
        DBEngine.BeginTrans()
        DBBeginTrans = True

        Try
            ' Each field is concatenated with "" so a null field becomes an empty string, which
            ' Val reads as 0. For example, Freight 50, Duty 30, Insurance 10 and AgentCost 10 at
            ' exrate 1.5 give 150.
            FreightExpense = (Val(PbsSet.Fields("Freight").Value & "") + Val(PbsSet.Fields("Duty").Value & "") + Val(PbsSet.Fields("Insurance").Value & "") + Val(PbsSet.Fields("AgentCost").Value & "")) * exrate

            ' With Total 1000 and the figures above, this is 1000 * 1.5 + 150 = 1650, the amount
            ' debited on the first row.
            NetInclusiveAmount = Val(PbsSet.Fields("Total").Value & "") * exrate + FreightExpense
            '---GL IMPORT PURCHASE ENTRIES INVENTORY EXPENSE DOWNGRADE
            '---DR PBS
            '---CR GL
            '---DR SALES CODE EXP
            '------CONTROL GL CREDCTRL, PBS DUEDATE
            AddNewRec(GLTrnSet)
            TransID = TransID + 1
            EditRec(GLInfoSet)
            ' The batch number is read, incremented and written back once per call, and every GL
            ' row here plus the invoice's GLBatch field share it.
            GLBatchNo = Val(GLInfoSet.Fields("BatchNo").Value & "") + 1
            GLInfoSet.Fields("BatchNo").Value = GLBatchNo
            UpdateRec(GLInfoSet)

            GLTrnSet.Fields("DueDate").Value = PbsSet.Fields("DueDate").Value
            GLTrnSet.Fields("FromArea").Value = PbsSet.Fields("Area").Value & ""
            GLTrnSet.Fields("EnteredFrom").Value = Trim(PbsSet.Fields("EnteredFrom").Value & "")
            GLTrnSet.Fields("Date").Value = PbsSet.Fields("Date").Value
            ' The ID is "CI" plus at most the first 8 characters of the invoice number; later rows
            ' use Left(..., 8), which gives the same text.
            GLTrnSet.Fields("ID").Value = "CI" & Mid(PbsSet.Fields("InvNo").Value & "", 1, 8)
            ' Text copied into GL fields is cut to the target field's Size so the assignment fits
            ' the column.
            GLTrnSet.Fields("InvNo").Value = Mid(PbsSet.Fields("Invno").Value & "", 1, GLTrnSet.Fields("InvNo").Size)
            GLTrnSet.Fields("TrnType").Value = "CI"
            ' The purchase control account is the default debit account.
            GLTrnSet.Fields("GLCode").Value = SetGLDiv(GLCTRLInfoSet.Fields("PurchCtrl").Value & "")
            ' An invoice-level GL code replaces that default only when Seek finds it in GLSet. An
            ' unknown code silently leaves the control account in place.
            If Trim(PbsSet.Fields("Glcode").Value & "") > "" Then
                GLSet.Seek("=", Trim(PbsSet.Fields("Glcode").Value & ""))
                If GLSet.NoMatch = False Then GLTrnSet.Fields("GLCode").Value = Trim(PbsSet.Fields("Glcode").Value & "")
            End If

            ' Captured after the override so the later rows can carry it in GLFromCode and point
            ' back to the debit row.
            PostingAcCode = Trim(GLTrnSet.Fields("GLCode").Value & "")
            ' GLUpdateStock is not local to this method, so it is reset here before any of the
            ' three conditions can set it.
            GLUpdateStock = False
            If (PbsSet.Fields("GLUpdateStock").Value = True) Or (PostingAcCode = Trim(GLCTRLInfoSet.Fields("PurchCtrl").Value & "")) Or (Trim(PbsSet.Fields("EnteredFrom").Value & "") = "GIM") Then GLUpdateStock = True

            GLTrnSet.Fields("CredCode").Value = PbsSet.Fields("SuppCode").Value & ""
            GLTrnSet.Fields("Reference").Value = Mid(PbsSet.Fields("Name").Value & "", 1, GLTrnSet.Fields("Reference").Size)
            GLTrnSet.Fields("Debit").Value = NetInclusiveAmount
            ' GST is recorded only on this first row; every other row writes 0.
            GLTrnSet.Fields("GST").Value = Val(PbsSet.Fields("GST").Value & "")
            GLTrnSet.Fields("Note").Value = Mid(PbsSet.Fields("Message").Value & "", 1, GLTrnSet.Fields("Note").Size)
            ' The creditor and GST input control accounts are stored only on the originating row;
            ' the other rows blank them.
            GLTrnSet.Fields("CredCtrl").Value = SetGLDiv(Trim(GLCTRLInfoSet.Fields("CredCtrl").Value & ""))
            GLTrnSet.Fields("GSTInputCtrl").Value = SetGLDiv(GLCTRLInfoSet.Fields("GSTInputCtrl").Value & "")

            '' added for reset receipt Reversal
            GLTrnSet.Fields("GLStatus").Value = "GLC"
            GLTrnSet.Fields("ExchangeRate").Value = exrate
            GLTrnSet.Fields("Batch").Value = GLBatchNo
            GLTrnSet.Fields("TransID").Value = TransID
            ' An empty GLFromCode marks this as the originating row of the posting.
            GLTrnSet.Fields("GLFromCode").Value = ""
            GLTrnSet.Fields("Lne").Value = 1
            UpdateRec(GLTrnSet)

            ' PostGraph gets -1 on the debit rows and 0 on the credit rows.
            Call PostGraph(PostingAcCode, PbsSet.Fields("DueDate").Value, "Inv", NetInclusiveAmount, -1)

            ' Each posted account is passed through AddGLPost, and its return replaces Success.
            ' That accumulated value is what GLBalance later receives.
            Success = AddGLPost(Success, PostingAcCode)

            AddNewRec(GLTrnSet)
            TransID = TransID + 1
            GLTrnSet.Fields("DueDate").Value = PbsSet.Fields("DueDate").Value
            GLTrnSet.Fields("FromArea").Value = PbsSet.Fields("Area").Value & ""
            GLTrnSet.Fields("Date").Value = PbsSet.Fields("Date").Value
            GLTrnSet.Fields("ID").Value = "CI" & Left(PbsSet.Fields("InvNo").Value & "", 8)
            GLTrnSet.Fields("InvNo").Value = Mid(PbsSet.Fields("Invno").Value & "", 1, GLTrnSet.Fields("InvNo").Size)
            GLTrnSet.Fields("TrnType").Value = "CI"
            GLTrnSet.Fields("GLCode").Value = SetGLDiv(Trim(GLCTRLInfoSet.Fields("CredCtrl").Value & ""))
            GLTrnSet.Fields("CredCode").Value = PbsSet.Fields("SuppCode").Value & ""
            GLTrnSet.Fields("Reference").Value = Mid(PbsSet.Fields("Name").Value & "", 1, GLTrnSet.Fields("Reference").Size)
            ' Net of freight this is just Total * exrate, 1500 in the example, owed to the
            ' supplier through the creditor control account.
            GLTrnSet.Fields("Credit").Value = NetInclusiveAmount - FreightExpense
            GLTrnSet.Fields("GST").Value = 0
            GLTrnSet.Fields("Note").Value = Mid(PbsSet.Fields("Message").Value & "", 1, GLTrnSet.Fields("Note").Size)
            GLTrnSet.Fields("CredCtrl").Value = ""
            GLTrnSet.Fields("GSTInputCtrl").Value = ""
            '' added for reset receipt Reversal
            GLTrnSet.Fields("GLStatus").Value = "GLC"
            GLTrnSet.Fields("ExchangeRate").Value = exrate
            GLTrnSet.Fields("ExchangeRate").Value = exrate
            GLTrnSet.Fields("Batch").Value = GLBatchNo
            GLTrnSet.Fields("TransID").Value = TransID
            GLTrnSet.Fields("GLFromCode").Value = PostingAcCode
            GLTrnSet.Fields("GLStatus").Value = "GLC"
            GLTrnSet.Fields("ExchangeRate").Value = exrate
            GLTrnSet.Fields("Lne").Value = 1
            UpdateRec(GLTrnSet)
            Call PostGraph(SetGLDiv(Trim(GLCTRLInfoSet.Fields("CredCtrl").Value & "")), PbsSet.Fields("DueDate").Value, "Inv", NetInclusiveAmount - FreightExpense, 0)

            Success = AddGLPost(Success, SetGLDiv(Trim(GLCTRLInfoSet.Fields("CredCtrl").Value & "")))

            AddNewRec(GLTrnSet)
            TransID = TransID + 1
            GLTrnSet.Fields("DueDate").Value = PbsSet.Fields("DueDate").Value
            GLTrnSet.Fields("FromArea").Value = PbsSet.Fields("Area").Value & ""
            GLTrnSet.Fields("Date").Value = PbsSet.Fields("Date").Value
            GLTrnSet.Fields("ID").Value = "CI" & Mid(PbsSet.Fields("InvNo").Value & "", 1, 8)
            GLTrnSet.Fields("InvNo").Value = Mid(PbsSet.Fields("Invno").Value & "", 1, GLTrnSet.Fields("InvNo").Size)
            GLTrnSet.Fields("TrnType").Value = "CI"
            GLTrnSet.Fields("GLCode").Value = SetGLDiv(Trim(GLCTRLInfoSet.Fields("ImportClearingCtrl").Value & ""))
            GLTrnSet.Fields("CredCode").Value = PbsSet.Fields("SuppCode").Value & ""
            GLTrnSet.Fields("Reference").Value = Left(PbsSet.Fields("Name").Value & "", GLTrnSet.Fields("Reference").Size)
            ' The landed costs, 150 in the example, go to the import clearing account, so 1500 +
            ' 150 credits match the 1650 debit.
            GLTrnSet.Fields("Credit").Value = FreightExpense
            GLTrnSet.Fields("GST").Value = 0
            GLTrnSet.Fields("Note").Value = Left(PbsSet.Fields("Message").Value & "", GLTrnSet.Fields("Note").Size)
            GLTrnSet.Fields("CredCtrl").Value = ""
            GLTrnSet.Fields("GSTInputCtrl").Value = ""
            '' added for reset receipt Reversal
            GLTrnSet.Fields("GLStatus").Value = "GLC"
            GLTrnSet.Fields("ExchangeRate").Value = exrate
            GLTrnSet.Fields("ExchangeRate").Value = exrate
            GLTrnSet.Fields("Batch").Value = GLBatchNo
            GLTrnSet.Fields("TransID").Value = TransID
            GLTrnSet.Fields("GLFromCode").Value = PostingAcCode
            GLTrnSet.Fields("GLStatus").Value = "GLC"
            GLTrnSet.Fields("ExchangeRate").Value = exrate
            GLTrnSet.Fields("Lne").Value = 1
            UpdateRec(GLTrnSet)
            Call PostGraph(SetGLDiv(Trim(GLCTRLInfoSet.Fields("ImportClearingCtrl").Value & "")), PbsSet.Fields("DueDate").Value, "Inv", FreightExpense, 0)

            Success = AddGLPost(Success, SetGLDiv(Trim(GLCTRLInfoSet.Fields("ImportClearingCtrl").Value & "")))

            ' The stock pair needs all three conditions: the stock flag, GLSalesYN on Pbsinfoset,
            ' and purchase and stock control accounts that differ. Without them only the three
            ' rows above are written.
            If GLUpdateStock = True And Pbsinfoset.Fields("GLSalesYN").Value = True And Trim(GLCTRLInfoSet.Fields("PurchCtrl").Value & "") <> Trim(GLCTRLInfoSet.Fields("StockCtrl").Value & "") Then
                ' The whole freight-inclusive amount is moved, so in the example 1650 is debited
                ' to stock and 1650 credited to stock variance.
                NetInclusiveGain = NetInclusiveAmount

                AddNewRec(GLTrnSet)
                TransID = TransID + 1
                GLTrnSet.Fields("DueDate").Value = PbsSet.Fields("DueDate").Value
                GLTrnSet.Fields("FromArea").Value = PbsSet.Fields("Area").Value & ""
                GLTrnSet.Fields("Date").Value = PbsSet.Fields("Date").Value
                GLTrnSet.Fields("ID").Value = "CI" & Mid(PbsSet.Fields("InvNo").Value & "", 1, 8)
                GLTrnSet.Fields("InvNo").Value = Mid(PbsSet.Fields("Invno").Value & "", 1, GLTrnSet.Fields("InvNo").Size)
                GLTrnSet.Fields("TrnType").Value = "CI"
                GLTrnSet.Fields("GLCode").Value = SetGLDiv(Trim(GLCTRLInfoSet.Fields("StockCtrl").Value & ""))
                GLTrnSet.Fields("CredCode").Value = PbsSet.Fields("SuppCode").Value & ""
                GLTrnSet.Fields("Reference").Value = Mid(PbsSet.Fields("Name").Value & "", 1, GLTrnSet.Fields("Reference").Size)
                ' This debit and the credit on the next row are equal, so the extra pair leaves
                ' the batch balanced on its own.
                GLTrnSet.Fields("Debit").Value = NetInclusiveGain
                GLTrnSet.Fields("GST").Value = 0
                GLTrnSet.Fields("Note").Value = Mid(PbsSet.Fields("Message").Value & "", 1, GLTrnSet.Fields("Note").Size)
                GLTrnSet.Fields("CredCtrl").Value = ""
                GLTrnSet.Fields("GSTInputCtrl").Value = ""
                '' added for reset receipt Reversal
                GLTrnSet.Fields("GLStatus").Value = "GLC"
                GLTrnSet.Fields("ExchangeRate").Value = exrate
                GLTrnSet.Fields("Batch").Value = GLBatchNo
                GLTrnSet.Fields("TransID").Value = TransID
                GLTrnSet.Fields("GLFromCode").Value = PostingAcCode
                GLTrnSet.Fields("Lne").Value = 1
                UpdateRec(GLTrnSet)

                Call PostGraph(SetGLDiv(Trim(GLCTRLInfoSet.Fields("StockCtrl").Value & "")), PbsSet.Fields("DueDate").Value, "Inv", NetInclusiveGain, -1)

                Success = AddGLPost(Success, SetGLDiv(Trim(GLCTRLInfoSet.Fields("StockCtrl").Value & "")))

                AddNewRec(GLTrnSet)
                TransID = TransID + 1
                GLTrnSet.Fields("DueDate").Value = PbsSet.Fields("DueDate").Value
                GLTrnSet.Fields("FromArea").Value = PbsSet.Fields("Area").Value & ""
                GLTrnSet.Fields("Date").Value = PbsSet.Fields("Date").Value
                GLTrnSet.Fields("ID").Value = "CI" & Left(PbsSet.Fields("InvNo").Value & "", 8)
                GLTrnSet.Fields("InvNo").Value = Left(PbsSet.Fields("Invno").Value & "", GLTrnSet.Fields("InvNo").Size)
                GLTrnSet.Fields("TrnType").Value = "CI"
                ' The credit side of the stock pair is the stock variance control account.
                GLTrnSet.Fields("GLCode").Value = SetGLDiv(Trim(GLCTRLInfoSet.Fields("StockVarCtrl").Value & ""))
                GLTrnSet.Fields("CredCode").Value = PbsSet.Fields("SuppCode").Value & ""
                GLTrnSet.Fields("Reference").Value = Left(PbsSet.Fields("Name").Value & "", GLTrnSet.Fields("Reference").Size)
                GLTrnSet.Fields("Credit").Value = NetInclusiveGain
                GLTrnSet.Fields("GST").Value = 0
                GLTrnSet.Fields("Note").Value = Left(PbsSet.Fields("Message").Value & "", GLTrnSet.Fields("Note").Size)
                GLTrnSet.Fields("CredCtrl").Value = ""
                GLTrnSet.Fields("GSTInputCtrl").Value = ""
                '' added for reset receipt Reversal
                GLTrnSet.Fields("GLStatus").Value = "GLC"
                GLTrnSet.Fields("ExchangeRate").Value = exrate
                GLTrnSet.Fields("Batch").Value = GLBatchNo
                GLTrnSet.Fields("TransID").Value = TransID
                GLTrnSet.Fields("GLFromCode").Value = PostingAcCode
                GLTrnSet.Fields("Lne").Value = 1
                UpdateRec(GLTrnSet)

                Call PostGraph(SetGLDiv(Trim(GLCTRLInfoSet.Fields("StockVarCtrl").Value & "")), PbsSet.Fields("DueDate").Value, "Inv", NetInclusiveGain, 0)
                Success = AddGLPost(Success, SetGLDiv(Trim(GLCTRLInfoSet.Fields("StockVarCtrl").Value & "")))

            End If

            EditRec(PbsSet)
            ' The invoice is stamped with PBSDateDT, status GLC and the batch number before the
            ' commit, so these changes commit or roll back together with the GL rows.
            PbsSet.Fields("GLPosted").Value = PBSDateDT
            PbsSet.Fields("GLStatus").Value = "GLC"
            PbsSet.Fields("GLBatch").Value = GLBatchNo
            UpdateRec(PbsSet)

            ' The flag is cleared once the commit succeeds, so the Catch block never rolls back
            ' committed work.
            DBEngine.CommitTrans()
            DBBeginTrans = False

            ' GLBalance runs only when trnid is non-empty and only after the commit. If it throws,
            ' the Catch block skips the rollback, yet the call still returns "!" with the message.
            If trnid > "" Then

                Dim monthcheck As Boolean = False
                ' Both month and year are compared, so a posting dated in one month with a due
                ' date in the next, or in the same month of another year, sets monthcheck.
                If Month(PBSDateDT) <> Month(PbsSet.Fields("DueDate").Value) OrElse Year(PBSDateDT) <> Year(PbsSet.Fields("DueDate").Value) Then
                    monthcheck = True
                End If

                GLBalance(dbLocation, Success, monthcheck)

            End If

            Return "Success"

        Catch ex As Exception
            ' The log entry names the class and this method before the exception message.
            PBS.LogError(Me.GetType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod.Name, ex.Message)
            If DBBeginTrans = True Then
                DBEngine.Rollback()
            End If
            ' The message is also kept in errorMessage, and the "!" prefix lets callers tell a
            ' failure apart from "Success".
            errorMessage = ex.Message
            Return "!" & errorMessage
        End Try
        '----END INFO

    End Function

End Class
