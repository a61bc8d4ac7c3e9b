Imports System.Data.SqlClient
Imports Microsoft.Office.Interop
Imports Microsoft.VisualBasic.FileIO.FileSystem

Partial Class UpdateGL

    Public Function CRSplitUpdate(SplitCash As Double, exrate As Single, Optional trnID As String = "") As String
        Dim CustCtrl As String, strGLstring As String = ""
        Dim TransID As Double = 0, CreditAmount As Double, FinDebitCredit As String
        ' When receipt integration is switched off this returns an empty string rather than
        ' "Success", and the source record is left unposted.
        If Pbsinfoset.Fields("NoReceiptIntegration").Value = True Then Return ""
        Try
            ' The bank account's division is the default. It is replaced below only when the
            ' customer's own GLCtrl code exists in the GL file.
            FinDebitCredit = SetGLDiv(GLCTRLInfoSet.Fields("BankCtrl5").Value & "")  ' Default the Division Code from the Bank Account for CR transactions unless the Control GL is compulsory
            ' CHECK WHETHER GL CODE ALLOCATED TO CUSTOMER CODE - OTHERWISE MUST USE CONTROL ACCOUNTS

            If Trim(PbsSet.Fields("GLCtrl").Value & "") > "" Then
                GLSet.Seek("=", Trim(PbsSet.Fields("GLCtrl").Value & ""))                ' Set Pointer to specified Customer code 
                If Not GLSet.NoMatch Then FinDebitCredit = SetGLDiv(PbsSet.Fields("GLCtrl").Value & "") ' Default the Division Code from the GL Information if not compulsory

            End If
            CustCtrl = SetGLDiv(Trim(GLCTRLInfoSet.Fields("CustCtrl").Value & "")) ' Start off with the Customer Control Loaded
            ' POS receipts, and POS invoices with prior payments, credit the deposit control
            ' account instead. This happens only when a deposit control code is set up; otherwise
            ' the customer control stays.
            If (PbsSet.Fields("EnteredFrom").Value = "POS" And PbsSet.Fields("Trntype").Value = "CR") Or (PbsSet.Fields("EnteredFrom").Value = "POS" And PbsSet.Fields("Trntype").Value = "IE" And Val(PbsSet.Fields("PriorPayments").Value & "") > 0) Then
                If Trim(GLCTRLInfoSet.Fields("DepositCtrl").Value & "") > "" Then CustCtrl = SetGLDiv(Trim(GLCTRLInfoSet.Fields("DepositCtrl").Value & ""))
            End If
            pmtType = 1
            pmtMethod = "-C"
            ' ENSURE BATCH GROUPINGS BY CONTROL ACCOUNTS - SO CREATE NEW BATCH NO
            If (Pbsinfoset.Fields("IndividualReceiptIntegration").Value = False And pmtType <> 7) Or pmtType = 1 Then ' Individual Receipts cannot be merged into one 
                ' The key is the day's batch ID plus the GL code, so each control account keeps
                ' one running row per due date. The ID is "CR", the two-digit day, month and year,
                ' then the payment method suffix.
                GLTrnSet.Seek("=", "CR" & Format(PbsSet.Fields("DueDate").Value, "ddMMyy") & pmtMethod, CustCtrl)      ' Set pointer to the customer control account 
                If GLTrnSet.NoMatch Then
                    AddNewRec(GLTrnSet)
                    TransID += 1
                    EditRec(GLInfoSet)
                    ' A new batch number is taken only when a new daily row is started. A matched
                    ' row keeps its own batch, so later receipts for that day join the same
                    ' batch.
                    GLBatchNo = Val(GLInfoSet.Fields("BatchNo").Value & "") + 1
                    GLInfoSet.Fields("BatchNo").Value = GLBatchNo
                    UpdateRec(GLInfoSet)
                Else                     ' TRANSACTIONS ALREADY EXIST ON THE SAME DATE
                    EditRec(GLTrnSet)
                    GLBatchNo = Val(GLTrnSet.Fields("Batch").Value & "")
                    TransID = Val(GLInfoSet.Fields("TransID").Value & "")
                End If
            Else
                AddNewRec(GLTrnSet)
                TransID += 1
                EditRec(GLInfoSet)
                GLBatchNo = Val(GLInfoSet.Fields("BatchNo").Value & "") + 1
                GLInfoSet.Fields("BatchNo").Value = GLBatchNo
                UpdateRec(GLInfoSet)
            End If
            GLTrnSet.Fields("GLCode").Value = CustCtrl
            GLTrnSet.Fields("DueDate").Value = PbsSet.Fields("DueDate").Value
            GLTrnSet.Fields("FromArea").Value = PbsSet.Fields("Area").Value & ""
            GLTrnSet.Fields("EnteredFrom").Value = Trim(PbsSet.Fields("EnteredFrom").Value & "")
            GLTrnSet.Fields("Date").Value = PbsSet.Fields("Date").Value
            ' CR amounts are already in base currency. Others are converted, so 100 at a rate of
            ' 0.5 posts 50.
            If PbsSet.Fields("Trntype").Value = "CR" Then CreditAmount = SplitCash Else CreditAmount = SplitCash * exrate ' Convert Credits to Base
            GLTrnSet.Fields("TrnType").Value = "CR"        ' Change to CR to avoid posting confusion - this will be used to distinguish between IE and CR transactions
            If pmtMethod = "-C" Then
                GLTrnSet.Fields("Reference").Value = "Cash/Cheque"
                If Pbsinfoset.Fields("IndividualReceiptIntegration").Value = True Then
                    If pmtType = 8 Then
                        GLTrnSet.Fields("Reference").Value = "Cheque"
                    Else
                        GLTrnSet.Fields("Reference").Value = "Cash"
                    End If
                End If
            End If
            ' The reference is cut to the column size so a long cheque number plus customer code
            ' cannot overflow the field.
            If Pbsinfoset.Fields("IndividualReceiptIntegration").Value = True Then GLTrnSet.Fields("Reference").Value = Left(GLTrnSet.Fields("Reference").Value & "-" & PbsSet.Fields("ChequeNo").Value & "" & PbsSet.Fields("CustCode").Value & "", GLTrnSet.Fields("Reference").Size)
            GLTrnSet.Fields("ID").Value = "CR" & Format(PbsSet.Fields("DueDate").Value, "ddMMyy") & pmtMethod
            ' The credit is added to any amount already on a matched daily row. A new row starts
            ' from 0 because Val of an empty string is 0.
            GLTrnSet.Fields("Credit").Value = Val(GLTrnSet.Fields("Credit").Value & "") + CreditAmount
            GLTrnSet.Fields("BankCtrl").Value = FinDebitCredit
            GLTrnSet.Fields("GLStatus").Value = "GLC"
            GLTrnSet.Fields("ExchangeRate").Value = exrate
            GLTrnSet.Fields("Batch").Value = GLBatchNo
            GLTrnSet.Fields("TransID").Value = TransID
            UpdateRec(GLTrnSet)
            PostGraph(CustCtrl, PbsSet.Fields("DueDate").Value, "Rcpt", CreditAmount, 0)
            strGLstring = AddGLPost(strGLstring, CustCtrl)
            If (Pbsinfoset.Fields("IndividualReceiptIntegration").Value = False And pmtType <> 7) Or pmtType = 1 Then       ' Individual Receipts cannot be merged into one 
                ' The bank leg is looked up with the same ID so both sides of the receipt share
                ' the day's batch.
                GLTrnSet.Seek("=", "CR" & Format(PbsSet.Fields("DueDate").Value, "ddMMyy") & pmtMethod, FinDebitCredit)      ' Set pointer to the bank account for the same Batch Number 
                If GLTrnSet.NoMatch Then
                    AddNewRec(GLTrnSet)
                    TransID += 1
                Else
                    EditRec(GLTrnSet)
                    TransID = Val(GLInfoSet.Fields("TransID").Value & "")
                End If
            Else
                AddNewRec(GLTrnSet)
                TransID += 1
            End If
            GLTrnSet.Fields("Trntype").Value = "CR"
            GLTrnSet.Fields("ID").Value = "CR" & Format(PbsSet.Fields("DueDate").Value, "ddMMyy") & pmtMethod
            ' The bank leg is dated with PBSDateDT, while the control leg keeps the source
            ' transaction's date.
            GLTrnSet.Fields("Date").Value = PBSDateDT
            GLTrnSet.Fields("DueDate").Value = PbsSet.Fields("DueDate").Value
            GLTrnSet.Fields("FromArea").Value = PbsSet.Fields("Area").Value & ""
            GLTrnSet.Fields("GLCode").Value = FinDebitCredit
            ' The bank leg carries no contra account.
            GLTrnSet.Fields("BankCtrl").Value = ""
            GLTrnSet.Fields("CredCtrl").Value = ""
            If pmtMethod = "-C" Then
                GLTrnSet.Fields("Reference").Value = "Cash/Cheque"
                If Pbsinfoset.Fields("IndividualReceiptIntegration").Value = True Then
                    If pmtType = 8 Then
                        GLTrnSet.Fields("Reference").Value = "Cheque"
                    Else
                        GLTrnSet.Fields("Reference").Value = "Cash"
                    End If
                End If
            End If
            If Pbsinfoset.Fields("IndividualReceiptIntegration").Value = True Then GLTrnSet.Fields("Reference").Value = Left(GLTrnSet.Fields("Reference").Value & "-" & PbsSet.Fields("ChequeNo").Value & "" & PbsSet.Fields("CustCode").Value & "", GLTrnSet.Fields("Reference").Size)
            GLTrnSet.Fields("Debit").Value = Val(GLTrnSet.Fields("Debit").Value & "") + CreditAmount
            GLTrnSet.Fields("GLStatus").Value = "GLC"
            GLTrnSet.Fields("ExchangeRate").Value = exrate
            GLTrnSet.Fields("Batch").Value = GLBatchNo
            GLTrnSet.Fields("TransID").Value = TransID
            UpdateRec(GLTrnSet)
            PostGraph(FinDebitCredit, PbsSet.Fields("DueDate").Value, "Rcpt", CreditAmount, -1)
            strGLstring = AddGLPost(strGLstring, FinDebitCredit)
            ' Balances are recalculated only when a transaction ID is passed. The month and
            ' year are compared when deciding whether the posting and due dates fall in
            ' different months.
            If trnID > "" Then
                Dim isDifferentMonth As Boolean = False
                If Month(PBSDateDT) <> Month(PbsSet.Fields("DueDate").Value) OrElse Year(PBSDateDT) <> Year(PbsSet.Fields("DueDate").Value) Then
                    isDifferentMonth = True
                End If
                GLBalance(dbLocation, strGLstring, isDifferentMonth)
            End If
            ' The source is marked as posted last, so any earlier failure leaves it unposted.
            EditRec(PbsSet)
            PbsSet.Fields("GLPosted").Value = PBSDateDT
            PbsSet.Fields("GLStatus").Value = "GLC"
            PbsSet.Fields("GLBatch").Value = GLBatchNo
            UpdateRec(PbsSet)
            CRSplitUpdate = "Success"
        Catch ex As Exception
            LogError(Me.GetType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod.Name, ex.Message)
            errorMessage = ex.Message
            ' Failures are returned as the error text prefixed with "!" instead of being thrown.
            CRSplitUpdate = "!" & errorMessage
        End Try
    End Function

End Class
