' Posts the receipt held in the current PbsSet record to the general ledger inside one DBEngine
' transaction. It credits a customer, deposit or Glcode account and debits a bank account. When a
' discount is present it adds three journal lines: discount, GST input and customer control. It
' then stamps PbsSet as posted and can split the tendered amount through CRSplitUpdate before
' committing. The code relies on shared recordsets, GLBatchNo, pmtType, pmtMethod, errorMessage
' and DBBeginTrans, and PbsSet must already sit on the record. Each touched account is gathered
' into outstr, which is handed to GLBalance after commit when trnid is given.
Imports Microsoft.Office.Interop
Imports GemBox.Spreadsheet
Imports System.Data.OleDb

Partial Friend Class UpdateGL

    ''' <summary>
    ''' exrate scales only the receipt amount, not the discount or GST. trnid is tested only for
    ''' being non-empty, which turns on rebalancing. The result is "Success" or "!" followed by the
    ''' error text.
    ''' </summary>
    Public Function CRUpdate(exrate As Single, Optional trnid As String = "") As String
        Dim ICtrl, DicCtrl, CusCtrl, GLDiv, Allocstr As String
        Dim CrSale As Double
        Dim outstr As String = ""
        Dim pmtamount As Double
        Dim trnno As Double = 0

        ' The flag tells the catch block whether a Rollback is still owed.
        DBEngine.BeginTrans()
        DBBeginTrans = True

        Try
            ' The bank account defaults to the BankCtrl5 setting. The record's GLCtrl replaces it
            ' only when that code is found in GLSet.
            GLDiv = SetGLDiv(GLCTRLInfoSet.Fields("BankCtrl5").Value & "")
            If Trim(PbsSet.Fields("GLCtrl").Value & "") > "" Then
                GLSet.Seek("=", Trim(PbsSet.Fields("GLCtrl").Value & ""))
                If Not GLSet.NoMatch Then
                    GLDiv = SetGLDiv((PbsSet.Fields("GLCtrl").Value & ""))
                End If
            End If
            DicCtrl = SetGLDiv(GLCTRLInfoSet.Fields("DiscAllCtrl").Value & "")
            ' The discount account is resolved and checked only for a non-zero Discount. A missing
            ' or unknown code throws, which rolls back the whole posting.
            If Not (Val(PbsSet.Fields("Discount").Value & "") = 0) Then
                If Trim(PbsSet.Fields("OrderNo").Value & "") = "Rebate" Then
                    DicCtrl = SetGLDiv(GLCTRLInfoSet.Fields("RebateAllCtrl").Value & "")
                End If
                If DicCtrl = "" Then
                    Throw New Exception("GL Discount Allowed /Rebate Control Account not valid...")
                End If
                GLSet.Seek("=", DicCtrl)
                If GLSet.NoMatch Then
                    Throw New Exception("GLCode:" & DicCtrl & " for Discount Allowed /Rebate Control Not found...")
                End If
            End If
            CusCtrl = SetGLDiv(Trim(GLCTRLInfoSet.Fields("CustCtrl").Value & ""))
            ' The record's Glcode replaces the customer control only for CR records and only when
            ' GLSet finds it.
            If Trim(PbsSet.Fields("Glcode").Value & "") > "" And PbsSet.Fields("Trntype").Value = "CR" Then
                GLSet.Seek("=", Trim(PbsSet.Fields("Glcode").Value & ""))
                If Not GLSet.NoMatch Then
                    CusCtrl = Trim(PbsSet.Fields("Glcode").Value & "")
                End If
            End If
            ' In VB, And binds tighter than Or, so this reads (POS and CR) or (POS and IE with
            ' PriorPayments above 0). A non-empty DepositCtrl then wins over CustCtrl and Glcode
            ' alike.
            If PbsSet.Fields("EnteredFrom").Value = "POS" And PbsSet.Fields("Trntype").Value = "CR" _
            Or PbsSet.Fields("EnteredFrom").Value = "POS" And PbsSet.Fields("Trntype").Value = "IE" And Val(PbsSet.Fields("PriorPayments").Value & "") > 0 Then
                If Trim(GLCTRLInfoSet.Fields("DepositCtrl").Value & "") > "" Then
                    CusCtrl = SetGLDiv(Trim(GLCTRLInfoSet.Fields("DepositCtrl").Value & ""))
                End If
            End If

            ' pmtamount stays 0 unless pmtType exceeds 1. Tendered 120 and Change 20 give 100, and
            ' a non-zero amount later triggers CRSplitUpdate.
            pmtType = Val(PbsSet.Fields("pmtmethod").Value & "")
            pmtMethod = getPaymentSuffix(xTrim(PbsSet.Fields("pmtmethod").Value))
            pmtamount = 0
            If Val(pmtType) > 1 Then
                pmtamount = Val(PbsSet.Fields("Tendered").Value & "") - Val(PbsSet.Fields("Change").Value & "")
            End If

            ' Grouping is (integration off and pmtType not 7) or pmtType 1. In that case receipts
            ' pile onto one daily line found by the ID "CR" + ddMMyy due date + payment suffix,
            ' together with the account. Otherwise each receipt gets its own line.
            If Pbsinfoset.Fields("IndividualReceiptIntegration").Value = False And Val(pmtType) <> 7 Or Val(pmtType) = 1 Then
                GLTrnSet.Seek("=", "CR" & Format(PbsSet.Fields("DueDate").Value, "ddMMyy") & pmtMethod, CusCtrl)
                ' A fresh line draws the next batch number, BatchNo + 1. That number is written
                ' back to GLInfoSet so later postings continue from it.
                If GLTrnSet.NoMatch Then
                    If AddNewRec(GLTrnSet) = False Then Throw New Exception(errorMessage)
                    trnno += 1
                    If EditRec(GLInfoSet) = False Then Throw New Exception(errorMessage)
                    GLBatchNo = Val(GLInfoSet.Fields("BatchNo").Value & "") + 1
                    GLInfoSet.Fields("BatchNo").Value = GLBatchNo
                    If UpdateRec(GLInfoSet) = False Then Throw New Exception(errorMessage)
                Else
                    ' An open line that is already flagged Exported is not added to. A new line
                    ' with a new batch number is started instead.
                    If GLTrnSet.Fields("Exported").Value = True Then
                        If AddNewRec(GLTrnSet) = False Then Throw New Exception(errorMessage)
                        trnno += 1
                        If EditRec(GLInfoSet) = False Then Throw New Exception(errorMessage)
                        GLBatchNo = Val(GLInfoSet.Fields("BatchNo").Value & "") + 1
                        GLInfoSet.Fields("BatchNo").Value = GLBatchNo
                        If UpdateRec(GLInfoSet) = False Then Throw New Exception(errorMessage)
                    Else
                        ' Appending to an open daily line keeps the line's own batch number, and
                        ' TransID is read from GLInfoSet instead of incremented.
                        If EditRec(GLTrnSet) = False Then Throw New Exception(errorMessage)
                        GLBatchNo = Val(GLTrnSet.Fields("Batch").Value & "")
                        trnno = Val(GLInfoSet.Fields("TransID").Value & "")
                    End If
                End If
            Else
                ' Without grouping, every receipt opens a new line and a new batch.
                If AddNewRec(GLTrnSet) = False Then Throw New Exception(errorMessage)
                trnno += 1
                If EditRec(GLInfoSet) = False Then Throw New Exception(errorMessage)
                GLBatchNo = Val(GLInfoSet.Fields("BatchNo").Value & "") + 1
                GLInfoSet.Fields("BatchNo").Value = GLBatchNo
                If UpdateRec(GLInfoSet) = False Then Throw New Exception(errorMessage)
            End If

            GLTrnSet.Fields("GLCode").Value = CusCtrl
            GLTrnSet.Fields("DueDate").Value = PbsSet.Fields("DueDate").Value
            GLTrnSet.Fields("FromArea").Value = PbsSet.Fields("Area").Value & ""
            GLTrnSet.Fields("EnteredFrom").Value = Trim(PbsSet.Fields("EnteredFrom").Value & "")
            GLTrnSet.Fields("Date").Value = PbsSet.Fields("Date").Value
            ' For CR records, the amount is Received × exrate, so 100 at a rate of 1.5 gives 150.
            ' For other records, it is (Total − PriorPayments − pmtamount) × exrate, so 500, 200
            ' and 100 at a rate of 1 give 200.
            If (PbsSet.Fields("Trntype").Value = "CR") Then
                CrSale = Val(PbsSet.Fields("Received").Value & "") * exrate
            Else
                CrSale = ((Val(PbsSet.Fields("Total").Value & "") - Val(PbsSet.Fields("PriorPayments").Value & "")) - pmtamount) * exrate
            End If
            GLTrnSet.Fields("TrnType").Value = "CR"
            ' A "-C" suffix reads "Cash/Cheque". With individual integration it is split into
            ' "Cheque" for pmtType 8 and "Cash" otherwise. A "-D" suffix joins "Direct" with the
            ' first 20 characters of Name.
            If pmtMethod = "-C" Then
                GLTrnSet.Fields("Reference").Value = "Cash/Cheque"
                If Pbsinfoset.Fields("IndividualReceiptIntegration").Value = True Then
                    If Val(pmtType) = 8 Then
                        GLTrnSet.Fields("Reference").Value = "Cheque"
                    Else
                        GLTrnSet.Fields("Reference").Value = "Cash"
                    End If
                End If
            ElseIf pmtMethod = "-D" Then
                GLTrnSet.Fields("Reference").Value = "Direct" & Left(Trim(PbsSet.Fields("Name").Value & ""), 20)
            Else
                GLTrnSet.Fields("Reference").Value = getPaymentReference(xTrim(PbsSet.Fields("pmtmethod").Value))
            End If
            ' Under individual integration the reference gains "-", the cheque number and the
            ' customer code. The result is then cut to the Reference field's Size.
            If Pbsinfoset.Fields("IndividualReceiptIntegration").Value = True Then
                GLTrnSet.Fields("Reference").Value = Left(GLTrnSet.Fields("Reference").Value & "-" & PbsSet.Fields("ChequeNo").Value & "" & PbsSet.Fields("CustCode").Value & "", GLTrnSet.Fields("Reference").Size)
            End If
            GLTrnSet.Fields("ID").Value = "CR" & Format(PbsSet.Fields("DueDate").Value, "ddMMyy") & pmtMethod
            ' Credit is added to, not replaced. An open line holding 300 that takes a CrSale of
            ' 150 becomes 450, while on a new line Val of the empty field gives 0.
            GLTrnSet.Fields("Credit").Value = Val(GLTrnSet.Fields("Credit").Value & "") + CrSale
            GLTrnSet.Fields("BankCtrl").Value = GLDiv
            GLTrnSet.Fields("GLStatus").Value = "GLC"
            GLTrnSet.Fields("ExchangeRate").Value = exrate
            GLTrnSet.Fields("Batch").Value = GLBatchNo
            GLTrnSet.Fields("TransID").Value = trnno
            If UpdateRec(GLTrnSet) = False Then Throw New Exception(errorMessage)
            ' The customer side passes 0 as PostGraph's last argument, and the debit lines below
            ' pass -1.
            PostGraph(CusCtrl, PbsSet.Fields("DueDate").Value, "Rcpt", CrSale, 0)
            ' Each posted account is appended to outstr, which later becomes the account list for
            ' GLBalance.
            outstr = AddGLPost(outstr, CusCtrl)

            ' The bank line repeats the same grouping test, keyed on GLDiv. No new batch number is
            ' drawn, so it shares GLBatchNo with the customer line.
            If Pbsinfoset.Fields("IndividualReceiptIntegration").Value = False And Val(pmtType) <> 7 Or Val(pmtType) = 1 Then
                GLTrnSet.Seek("=", "CR" & Format(PbsSet.Fields("DueDate").Value, "ddMMyy") & pmtMethod, GLDiv)
                If GLTrnSet.NoMatch Then
                    If AddNewRec(GLTrnSet) = False Then Throw New Exception(errorMessage)
                    trnno += 1
                Else
                    If GLTrnSet.Fields("Exported").Value = True Then
                        If AddNewRec(GLTrnSet) = False Then Throw New Exception(errorMessage)
                        trnno += 1
                    Else
                        If EditRec(GLTrnSet) = False Then Throw New Exception(errorMessage)
                        ' Appending to an open bank line takes TransID from GLInfoSet, as on the
                        ' customer side.
                        trnno = Val(GLInfoSet.Fields("TransID").Value & "")
                    End If
                End If
            Else
                If AddNewRec(GLTrnSet) = False Then Throw New Exception(errorMessage)
                trnno += 1
            End If
            GLTrnSet.Fields("Trntype").Value = "CR"
            GLTrnSet.Fields("ID").Value = "CR" & Format(PbsSet.Fields("DueDate").Value, "ddMMyy") & pmtMethod
            ' This line is dated with PBSDateDT, whereas the customer line uses the record's own
            ' Date.
            GLTrnSet.Fields("Date").Value = PBSDateDT
            GLTrnSet.Fields("DueDate").Value = PbsSet.Fields("DueDate").Value
            GLTrnSet.Fields("FromArea").Value = PbsSet.Fields("Area").Value & ""
            GLTrnSet.Fields("GLCode").Value = GLDiv
            ' Both control columns are cleared, so a reused or new bank line carries neither
            ' value.
            GLTrnSet.Fields("BankCtrl").Value = ""
            GLTrnSet.Fields("CredCtrl").Value = ""
            If pmtMethod = "-C" Then
                GLTrnSet.Fields("Reference").Value = "Cash/Cheque"
                If Pbsinfoset.Fields("IndividualReceiptIntegration").Value = True Then
                    If Val(pmtType) = 8 Then
                        GLTrnSet.Fields("Reference").Value = "Cheque"
                    Else
                        GLTrnSet.Fields("Reference").Value = "Cash"
                    End If
                End If
            ElseIf pmtMethod = "-D" Then
                ' Unlike the customer line, the bank reference separates "Direct" from the name
                ' with " - ".
                GLTrnSet.Fields("Reference").Value = "Direct - " & Left(Trim(PbsSet.Fields("Name").Value & ""), 20)
            Else
                GLTrnSet.Fields("Reference").Value = getPaymentReference(xTrim(PbsSet.Fields("pmtmethod").Value))
            End If
            If Pbsinfoset.Fields("IndividualReceiptIntegration").Value = True Then
                GLTrnSet.Fields("Reference").Value = Left(GLTrnSet.Fields("Reference").Value & "-" & PbsSet.Fields("ChequeNo").Value & "" & PbsSet.Fields("CustCode").Value & "", GLTrnSet.Fields("Reference").Size)
            End If
            ' Debit grows by the same CrSale that was credited above, keeping the pair balanced.
            GLTrnSet.Fields("Debit").Value = Val(GLTrnSet.Fields("Debit").Value & "") + CrSale
            GLTrnSet.Fields("GLStatus").Value = "GLC"
            GLTrnSet.Fields("ExchangeRate").Value = exrate
            GLTrnSet.Fields("Batch").Value = GLBatchNo
            GLTrnSet.Fields("TransID").Value = trnno
            If UpdateRec(GLTrnSet) = False Then Throw New Exception(errorMessage)
            PostGraph(GLDiv, PbsSet.Fields("DueDate").Value, "Rcpt", CrSale, -1)
            outstr = AddGLPost(outstr, GLDiv)

            ' Discount postings always open three new "GJDA" + ddMMyy journal lines and never
            ' append to existing ones. Discount 10 with GST 1 debits 10 to the discount account
            ' and 1 to GST input, then credits 11 to the customer control. These amounts are
            ' posted as stored, without exrate.
            If Not (Val(PbsSet.Fields("Discount").Value & "") = 0) Then
                If AddNewRec(GLTrnSet) = False Then Throw New Exception(errorMessage)
                trnno += 1
                GLTrnSet.Fields("Trntype").Value = "GJ"
                GLTrnSet.Fields("ID").Value = "GJDA" & Format(PbsSet.Fields("DueDate").Value, "ddMMyy")
                GLTrnSet.Fields("Date").Value = PBSDateDT
                GLTrnSet.Fields("DueDate").Value = PbsSet.Fields("DueDate").Value
                GLTrnSet.Fields("FromArea").Value = PbsSet.Fields("Area").Value & ""
                GLTrnSet.Fields("GLCode").Value = DicCtrl
                GLTrnSet.Fields("BankCtrl").Value = ""
                GLTrnSet.Fields("CredCtrl").Value = ""
                GLTrnSet.Fields("Reference").Value = Left("Disc Allowed:" & PbsSet.Fields("CustCode").Value & "", GLTrnSet.Fields("Reference").Size)
                GLTrnSet.Fields("Debit").Value = Val(GLTrnSet.Fields("Debit").Value & "") + Val(PbsSet.Fields("Discount").Value & "")
                ' The discount line also carries the record's GST in its GST column, besides the
                ' debit.
                GLTrnSet.Fields("GST").Value = Val(GLTrnSet.Fields("GST").Value & "") + Val(PbsSet.Fields("GST").Value & "")
                GLTrnSet.Fields("GLStatus").Value = "GLC"
                GLTrnSet.Fields("ExchangeRate").Value = exrate
                GLTrnSet.Fields("Batch").Value = GLBatchNo
                GLTrnSet.Fields("TransID").Value = trnno
                If UpdateRec(GLTrnSet) = False Then Throw New Exception(errorMessage)
                PostGraph(DicCtrl, PbsSet.Fields("DueDate").Value, "Jnl", Val(PbsSet.Fields("Discount").Value & ""), -1)
                outstr = AddGLPost(outstr, DicCtrl)

                ICtrl = SetGLDiv(GLCTRLInfoSet.Fields("GSTInputCtrl").Value & "")
                If AddNewRec(GLTrnSet) = False Then Throw New Exception(errorMessage)
                trnno += 1
                GLTrnSet.Fields("Trntype").Value = "GJ"
                GLTrnSet.Fields("ID").Value = "GJDA" & Format(PbsSet.Fields("DueDate").Value, "ddMMyy")
                GLTrnSet.Fields("Date").Value = PBSDateDT
                GLTrnSet.Fields("DueDate").Value = PbsSet.Fields("DueDate").Value
                GLTrnSet.Fields("FromArea").Value = PbsSet.Fields("Area").Value & ""
                GLTrnSet.Fields("GLCode").Value = ICtrl
                GLTrnSet.Fields("BankCtrl").Value = ""
                GLTrnSet.Fields("CredCtrl").Value = ""
                GLTrnSet.Fields("Reference").Value = Left("Disc Allowed:" & PbsSet.Fields("CustCode").Value & "", GLTrnSet.Fields("Reference").Size)
                GLTrnSet.Fields("Debit").Value = Val(GLTrnSet.Fields("Debit").Value & "") + Val(PbsSet.Fields("GST").Value & "")
                GLTrnSet.Fields("GLStatus").Value = "GLC"
                GLTrnSet.Fields("ExchangeRate").Value = exrate
                GLTrnSet.Fields("Batch").Value = GLBatchNo
                GLTrnSet.Fields("TransID").Value = trnno
                If UpdateRec(GLTrnSet) = False Then Throw New Exception(errorMessage)
                PostGraph(ICtrl, PbsSet.Fields("DueDate").Value, "Jnl", Val(PbsSet.Fields("GST").Value & ""), -1)
                outstr = AddGLPost(outstr, ICtrl)

                ' The credit goes to the plain CustCtrl account even when DepositCtrl or Glcode
                ' served above.
                CusCtrl = SetGLDiv(Trim(GLCTRLInfoSet.Fields("CustCtrl").Value & ""))
                If AddNewRec(GLTrnSet) = False Then Throw New Exception(errorMessage)
                trnno += 1
                GLTrnSet.Fields("Trntype").Value = "GJ"
                GLTrnSet.Fields("ID").Value = "GJDA" & Format(PbsSet.Fields("DueDate").Value, "ddMMyy")
                GLTrnSet.Fields("Date").Value = PBSDateDT
                GLTrnSet.Fields("DueDate").Value = PbsSet.Fields("DueDate").Value
                GLTrnSet.Fields("FromArea").Value = PbsSet.Fields("Area").Value & ""
                GLTrnSet.Fields("GLCode").Value = CusCtrl
                GLTrnSet.Fields("BankCtrl").Value = ""
                GLTrnSet.Fields("CredCtrl").Value = ""
                GLTrnSet.Fields("Reference").Value = Left("Disc Allowed:" & PbsSet.Fields("CustCode").Value & "", GLTrnSet.Fields("Reference").Size)
                GLTrnSet.Fields("Credit").Value = Val(GLTrnSet.Fields("Credit").Value & "") + (Val(PbsSet.Fields("Discount").Value & "") + Val(PbsSet.Fields("GST").Value & ""))
                GLTrnSet.Fields("GLStatus").Value = "GLC"
                GLTrnSet.Fields("ExchangeRate").Value = exrate
                GLTrnSet.Fields("Batch").Value = GLBatchNo
                GLTrnSet.Fields("TransID").Value = trnno
                If UpdateRec(GLTrnSet) = False Then Throw New Exception(errorMessage)
                ' The graph amount matches the credit just posted, Discount + GST.
                PostGraph(CusCtrl, PbsSet.Fields("DueDate").Value, "Jnl", Val(PbsSet.Fields("Discount").Value & "") + Val(PbsSet.Fields("GST").Value & ""), 0)
                outstr = AddGLPost(outstr, CusCtrl)

            End If
            ' The source record is stamped with the posting date, status "GLC" and the batch in
            ' use. On an appended line, that batch is the line's existing one.
            If EditRec(PbsSet) = False Then Throw New Exception(errorMessage)
            PbsSet.Fields("GLPosted").Value = PBSDateDT
            PbsSet.Fields("GLStatus").Value = "GLC"
            PbsSet.Fields("GLBatch").Value = GLBatchNo
            If UpdateRec(PbsSet) = False Then Throw New Exception(errorMessage)

            ' CRSplitUpdate follows the same result convention, where a leading "!" means failure.
            ' Rethrowing it rolls back every GL line written above.
            If pmtamount <> 0 Then
                Allocstr = CRSplitUpdate(pmtamount, exrate, "")
                If Mid(Allocstr, 1, 1) = "!" Then Throw New Exception(Allocstr)
            End If

            ' The flag is cleared once the commit succeeds, so a failure in GLBalance after it reaches
            ' the catch without calling Rollback on committed work.
            DBEngine.CommitTrans(0)
            DBBeginTrans = False

            ' Rebalancing runs only when trnid is given, and only after commit. Month and year are
            ' both compared, so the same month in another year is flagged.
            If trnid > "" Then
                Dim monposted As Boolean = False
                If Month(PBSDateDT) <> Month(PbsSet.Fields("DueDate").Value) Or Year(PBSDateDT) <> Year(PbsSet.Fields("DueDate").Value) Then monposted = True
                ' Every account gathered in outstr is rebalanced. Because DBBeginTrans is already
                ' False, an error here returns "!" while the posting stays committed.
                GLBalance(dbLocation, outstr, monposted)
            End If

            CRUpdate = "Success"
        Catch ex As Exception
            ' The log entry names the class and this method, so failures can be traced to this
            ' posting.
            Call LogError(Me.[GetType]().Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message)
            If DBBeginTrans = True Then
                DBEngine.Rollback()
            End If
            ' errorMessage keeps the text for callers, and the "!" prefix is what callers such as
            ' the CRSplitUpdate check test for.
            errorMessage = ex.Message
            CRUpdate = "!" & errorMessage
        End Try

    End Function

End Class
