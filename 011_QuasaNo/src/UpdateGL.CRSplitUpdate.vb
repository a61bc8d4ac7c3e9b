' Posts one split of a cash receipt to the general ledger as a balanced pair of daily summary
' rows: a credit to a cheque clearing or customer control account and a debit to a bank control
' account. Both rows are keyed by an ID built from "CR", the receipt's due date and the payment
' method, so repeated calls for the same due date add to existing rows instead of creating new
' ones. The method reads the current receipt from the shared PbsSet cursor and the control
' accounts from GLCTRLInfoSet, and takes batch and transaction numbers from GLInfoSet. It then
' stamps the receipt as posted. When a transaction ID is passed, it also rebalances every account
' collected in sRes.
Imports QuasaNo.DB
Imports QuasaNo.Utils
Imports System.Web.Script.Services
Imports System.Web.Services
Imports Microsoft.Office.Interop

Partial Class UpdateGL

    'Entities


    Function CRSplitUpdate(ByVal SplitCash As Double, ByVal exrate As Single, Optional trnID As String = "") As String

        ' Returns "Success" once both legs and the receipt update are written, "" when receipt
        ' integration is switched off, or "!" followed by the error text on any failure.
        Dim PBSBankCtrl, GLCtrl, GLCheckDiv, GLCode, retMsg, tempcode As String
        ' Starts at zero, so a leg added as a new row gets TransID 1, or one more than the
        ' previous leg; a matched row takes the TransID held in GLInfoSet instead.
        Dim stransID As Double = 0
        Dim splitamount As Double
        Dim bsamemonth As Boolean

        Dim ChequeCtrl As String


        Dim DateControl As String

        Dim sRes As String = ""

        ' This check runs before the Try, so switched-off integration writes nothing and returns
        ' an empty string rather than "Success".
        If Pbsinfoset.Fields("NoReceiptIntegration").Value = True Then
            Return ""
        End If

        Try


            ' The bank leg's account defaults to the BankCtrl5 control account. The receipt's own
            ' GLCtrl replaces it only when that code is found in GLSet, so an unknown code falls
            ' back to the default.
            PBSBankCtrl = SetGLDiv(GLCTRLInfoSet("BankCtrl5").Value & "")

            If Trim(PbsSet("GLCtrl").Value & "") > "" Then
                GLSet.Seek("=", Trim(PbsSet("GLCtrl").Value & ""))
                If Not GLSet.NoMatch Then
                    PBSBankCtrl = SetGLDiv(PbsSet("GLCtrl").Value & "")
                End If
            End If

            ' The credit leg normally goes to the customer control account; the POS branch below
            ' redirects it to the deposit control account.
            ChequeCtrl = SetGLDiv(Trim(GLCTRLInfoSet("CustCtrl").Value & ""))

            If (PbsSet("EnteredFrom").Value = "POS" And PbsSet("Trntype").Value = "CR") Or (PbsSet("EnteredFrom").Value = "POS" And PbsSet("Trntype").Value = "IE" And Val(PbsSet("PriorPayments").Value & "") > 0) Then 'Post POS Payments to the Cheque Clearing Account, So that we can JC to Deposit Account when the Bank Tran is matched

                ' An empty DepositCtrl leaves the customer control account in place, even for POS
                ' receipts.
                If Trim(GLCTRLInfoSet("DepositCtrl").Value & "") > "" Then
                    ChequeCtrl = SetGLDiv(Trim(GLCTRLInfoSet("DepositCtrl").Value & ""))
                End If

            End If

            ' These values are fixed here, so the tests below always pass through their pmtType =
            ' 1 clause and the call takes the seek-and-accumulate path. With pmtType 1, the
            ' individual-receipt reference is "Cash", never "Cheque".
            pmtType = 1
            pmtMethod = "-C"


            If (Pbsinfoset.Fields("IndividualReceiptIntegration").Value = False And Val(pmtType) <> 7) Or Val(pmtType) = 1 Then

                ' Looks for an existing summary row for this due date and method on the credit
                ' account; the ID is "CR", then the due date as ddMMyy, then "-C".
                GLTrnSet.Seek("=", "CR" & Format(PbsSet.Fields("DueDate").Value, "ddMMyy") & pmtMethod, ChequeCtrl)

                If GLTrnSet.NoMatch Then
                    ' Only a new summary row uses up a batch number: BatchNo in GLInfoSet is read,
                    ' incremented and written back, e.g. 41 becomes 42. Both legs of this receipt
                    ' then carry that batch.
                    If AddNewRec(GLTrnSet) = False Then
                        Throw New Exception(errorMessage)
                    End If

                    stransID += 1

                    If EditRec(GLInfoSet) = False Then

                        Throw New Exception(errorMessage)

                    End If


                    GLBatchNo = Val(GLInfoSet("BatchNo").Value & "") + 1
                    GLInfoSet("BatchNo").Value = GLBatchNo
                    If UpdateRec(GLInfoSet) = False Then

                        Throw New Exception(errorMessage)

                    End If

                Else

                    If EditRec(GLTrnSet) = False Then

                        Throw New Exception(errorMessage)


                    End If

                    ' A matched row keeps to its own batch and the current TransID, so no batch
                    ' number is used up.
                    GLBatchNo = Val(GLTrnSet("Batch").Value & "")

                    ' GLInfoSet's TransID is read here but not advanced by this method.
                    stransID = Val(GLInfoSet("TransID").Value & "")

                End If


            Else

                ' Reached only when the test above fails; each receipt then gets its own row and
                ' its own batch number instead of adding to a daily row.
                If AddNewRec(GLTrnSet) = False Then
                    Throw New Exception(errorMessage)

                End If

                stransID += 1

                If EditRec(GLInfoSet) = False Then
                    Throw New Exception(errorMessage)
                End If

                GLBatchNo = Val(GLInfoSet("BatchNo").Value & "") + 1
                GLInfoSet("BatchNo").Value = GLBatchNo

                If UpdateRec(GLInfoSet) = False Then
                    Throw New Exception(errorMessage)
                End If

            End If

            ' Fields are set after AddNewRec or EditRec and saved by UpdateRec below. On a matched
            ' row, these assignments overwrite what an earlier receipt wrote, except Credit, which
            ' is accumulated.
            GLTrnSet.Fields("GLCode").Value = ChequeCtrl

            GLTrnSet.Fields("DueDate").Value = PbsSet.Fields("DueDate").Value
            GLTrnSet.Fields("FromArea").Value = PbsSet.Fields("Area").Value & ""
            GLTrnSet.Fields("EnteredFrom").Value = Trim(PbsSet.Fields("EnteredFrom").Value & "")
            GLTrnSet.Fields("Date").Value = PbsSet.Fields("Date").Value


            ' Plain CR receipts post SplitCash unchanged; any other type is converted, e.g. 50 at
            ' an exrate of 1.2 posts 60.
            If PbsSet.Fields("Trntype").Value = "CR" Then
                splitamount = SplitCash
            Else
                splitamount = SplitCash * exrate
            End If

            GLTrnSet.Fields("TrnType").Value = "CR"
            If pmtMethod = "-C" Then
                GLTrnSet.Fields("Reference").Value = "Cash/Cheque"
                If Pbsinfoset.Fields("IndividualReceiptIntegration").Value = True Then
                    If Val(pmtType) = 8 Then
                        GLTrnSet.Fields("Reference").Value = "Cheque"
                    Else
                        GLTrnSet.Fields("Reference").Value = "Cash"
                    End If

                End If

            End If
            If Pbsinfoset.Fields("IndividualReceiptIntegration").Value = True Then
                ' Appends the cheque number and customer code after a dash, then cuts the result
                ' to the field's declared size so the text never exceeds it.
                GLTrnSet.Fields("Reference").Value = Left(GLTrnSet.Fields("Reference").Value & "-" & PbsSet.Fields("ChequeNo").Value & "" & PbsSet.Fields("CustCode").Value & "", GLTrnSet.Fields("Reference").Size)

            End If

            GLTrnSet.Fields("ID").Value = "CR" & Format(PbsSet.Fields("DueDate").Value, "ddMMyy") & pmtMethod


            ' Adds to what the row already holds, e.g. a credit of 100 from an earlier split plus
            ' 40 gives 140; a new row's empty field counts as 0 through Val.
            GLTrnSet.Fields("Credit").Value = Val(GLTrnSet.Fields("Credit").Value & "") + splitamount

            GLTrnSet.Fields("BankCtrl").Value = PBSBankCtrl   'set the Deposit Account as the contra so that when the JC is performed to Update the Deposit Account in GL is proper

            GLTrnSet.Fields("GLStatus").Value = "GLC"
            GLTrnSet.Fields("ExchangeRate").Value = exrate
            GLTrnSet.Fields("Batch").Value = GLBatchNo
            GLTrnSet.Fields("TransID").Value = stransID

            If UpdateRec(GLTrnSet) = False Then

                Throw New Exception(errorMessage)

            End If

            ' PostGraph and AddGLPost run only after the row is saved. AddGLPost adds the account
            ' to sRes, the list later handed to GLBalance.
            PostGraph(ChequeCtrl, CDate(PbsSet.Fields("DueDate").Value), "Rcpt", splitamount, 0)
            sRes = AddGLPost(sRes, ChequeCtrl)

            ' The debit leg repeats the lookup on the bank account with the same ID, so both legs
            ' for one day and method stay in the same pair of rows.
            If (Pbsinfoset.Fields("IndividualReceiptIntegration").Value = False And Val(pmtType) <> 7) Or Val(pmtType) = 1 Then

                GLTrnSet.Seek("=", "CR" & Format(PbsSet.Fields("DueDate").Value, "ddMMyy") & pmtMethod, PBSBankCtrl)

                If GLTrnSet.NoMatch Then
                    If AddNewRec(GLTrnSet) = False Then
                        Throw New Exception(errorMessage)
                    End If
                    ' No batch number is taken here; the debit leg reuses GLBatchNo from the
                    ' credit leg.
                    stransID += 1

                Else

                    If EditRec(GLTrnSet) = False Then
                        Throw New Exception(errorMessage)
                    End If
                    stransID = Val(GLInfoSet("TransID").Value & "")
                End If

            Else
                If AddNewRec(GLTrnSet) = False Then
                    Throw New Exception(errorMessage)
                End If

                stransID += 1

            End If

            GLTrnSet.Fields("Trntype").Value = "CR"

            GLTrnSet.Fields("ID").Value = "CR" & Format(PbsSet.Fields("DueDate").Value, "ddMMyy") & pmtMethod
            ' The debit leg is dated with PBSDateDT, while the credit leg used the receipt's own
            ' Date.
            GLTrnSet.Fields("Date").Value = PBSDateDT
            GLTrnSet.Fields("DueDate").Value = PbsSet.Fields("DueDate").Value
            GLTrnSet.Fields("FromArea").Value = PbsSet.Fields("Area").Value & ""

            GLTrnSet.Fields("GLCode").Value = PBSBankCtrl

            ' The bank leg names no contra account, unlike the credit leg, which points to the
            ' bank.
            GLTrnSet.Fields("BankCtrl").Value = ""

            GLTrnSet.Fields("CredCtrl").Value = ""   'and not ChequeCtrl for the same reason

            If pmtMethod = "-C" Then
                GLTrnSet.Fields("Reference").Value = "Cash/Cheque"
                If Pbsinfoset.Fields("IndividualReceiptIntegration").Value = True Then
                    If Val(pmtType) = 8 Then
                        GLTrnSet.Fields("Reference").Value = "Cheque"
                    Else
                        GLTrnSet.Fields("Reference").Value = "Cash"
                    End If

                End If

            End If
            If Pbsinfoset.Fields("IndividualReceiptIntegration").Value = True Then
                GLTrnSet.Fields("Reference").Value = Left(GLTrnSet.Fields("Reference").Value & "-" & PbsSet.Fields("ChequeNo").Value & "" & PbsSet.Fields("CustCode").Value & "", GLTrnSet.Fields("Reference").Size)

            End If


            ' Accumulates exactly like Credit on the credit leg, so the two rows for a day grow by
            ' the same splitamount.
            GLTrnSet.Fields("Debit").Value = (Val(GLTrnSet.Fields("Debit").Value & "")) + splitamount

            GLTrnSet.Fields("GLStatus").Value = "GLC"
            GLTrnSet.Fields("ExchangeRate").Value = exrate
            GLTrnSet.Fields("Batch").Value = GLBatchNo
            GLTrnSet.Fields("TransID").Value = stransID

            If UpdateRec(GLTrnSet) = False Then
                Throw New Exception(errorMessage)
            End If


            ' Mirrors the credit leg's posting, but passes -1 as the final PostGraph argument
            ' where the credit leg passed 0.
            PostGraph(PBSBankCtrl, CDate(PbsSet.Fields("DueDate").Value), "Rcpt", splitamount, -1)
            sRes = AddGLPost(sRes, PBSBankCtrl)
            ' A non-empty trnID runs GLBalance over every account gathered in sRes.
            If trnID > "" Then 'is so then this is called from the GL - hence, post journal to GL

                bsamemonth = False

                ' bsamemonth turns True when PBSDateDT and the due date differ in month or year,
                ' e.g. posting in one month for a receipt due in the month before.
                If Month(PBSDateDT) <> Month(PbsSet.Fields("DueDate").Value) Or Year(PBSDateDT) <> Year(PbsSet.Fields("DueDate").Value) Then bsamemonth = True ' Not the Same Month - do not delete Pending Records

                GLBalance(dbLocation, sRes, bsamemonth)
            End If

            ' The receipt is marked posted only after both legs are saved, recording the posting
            ' date, status "GLC" and the batch the legs used.
            If EditRec(PbsSet) = False Then Throw New Exception(errorMessage)

            PbsSet.Fields("GLPosted").Value = PBSDateDT
            PbsSet.Fields("GLStatus").Value = "GLC"
            PbsSet.Fields("GLBatch").Value = GLBatchNo

            If UpdateRec(PbsSet) = False Then Throw New Exception(errorMessage)

            Return "Success"

        Catch ex As Exception
            ' Any failure is logged under this class and method name and kept in errorMessage for
            ' callers that read it.
            PBS.LogError(Me.GetType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod.Name, ex.Message)
            errorMessage = ex.Message
            Return "!" & errorMessage
        End Try

    End Function


End Class
