' Posts one receipt, the current PbsSet row, to the general ledger inside a single DAO
' transaction. It resolves the bank, income and discount accounts from the control settings. It
' then writes a credit row to the income account and a matching debit row to the bank account,
' merging both into an unexported daily row keyed by date and payment method when consolidating. A
' non-zero discount adds three journal rows that balance discount plus GST against the customer
' control. The source row is then stamped as posted, any amount on account goes to CRSplitUpdate
' in the same transaction, and after commit GLBalance gets the accumulated account list when trnid
' is given.
Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports Microsoft.Office.Interop.Access.Dao
Imports PeachDataServerSQL.PBS

Partial Class UpdateGL


    ''' <summary>
    ''' Returns "Success" after a posting, "" when receipt integration is switched off, or "!"
    ''' followed by the error text after a rollback. exrate scales only the receipt amounts;
    ''' discount and GST journal amounts are posted unscaled. A non-empty trnid only controls
    ''' whether GLBalance runs after the commit.
    ''' </summary>
    Function CRUpdate(exrate As Single, Optional trnid As String = "") As String


        ' Collects, through AddGLPost, every account code this receipt touches, so GLBalance can
        ' be given the full list at the end.
        Dim GLNew As String = ""
        Dim IncomeCode As String
        Dim CROnAccount, CROnProds As Double
        Dim DCode, GSTCode As String
        ' Local counter that starts at 0 and goes up by one for each new GLTrnSet row; a reused
        ' row instead takes the stored TransID from GLInfoSet.
        Dim TranId As Double = 0


        ' The shared DBBeginTrans flag tells the Catch block whether a transaction is still open
        ' to roll back.
        DBEngine.BeginTrans()
        DBBeginTrans = True

        Try

            ' With integration off, no ledger rows are written: the receipt's GLStatus is blanked,
            ' the transaction commits, and GoTo skips the "Success" result, so the function
            ' returns "".
            If Pbsinfoset.Fields("NoReceiptIntegration").Value = True Then


                EditRec(PbsSet)
                'inhibit further QB txns
                PbsSet.Fields("GLStatus").Value = ""
                UpdateRec(PbsSet)
                CRUpdate = ""
                DBEngine.CommitTrans()
                DBBeginTrans = False
                GoTo doCommit
            End If

            ' GSTCode holds the bank account that gets the debit leg, despite its name. It
            ' defaults to the BankCtrl5 control and is replaced by the receipt's GLCtrl only when
            ' that code exists in GLSet.
            GSTCode = SetGLDiv(GLCTRLInfoSet.Fields("BankCtrl5").Value & "")

            'Set Account code
            If Trim(PbsSet.Fields("GLCtrl").Value & "") > "" Then
                GLSet.Seek("=", Trim(PbsSet.Fields("GLCtrl").Value & ""))
                If Not GLSet.NoMatch Then
                    'SET THE CODE
                    GSTCode = SetGLDiv(PbsSet.Fields("GLCtrl").Value & "")
                End If
            End If

            ' The discount account is only validated when a discount is present; a blank or
            ' unknown code throws, which rolls back and returns "!" plus the message.
            DCode = SetGLDiv(GLCTRLInfoSet.Fields("DiscAllCtrl").Value & "")

            ' default is discount
            If Val(PbsSet.Fields("Discount").Value & "") <> 0 Then

                ' need to distinguish between discount allow and rebate
                If Trim(PbsSet.Fields("OrderNo").Value & "") = "Rebate" Then
                    DCode = SetGLDiv(GLCTRLInfoSet.Fields("RebateAllCtrl").Value & "")
                End If

                If DCode = "" Then
                    Throw New Exception("GL Discount Allowed /Rebate Control Account not valid...")
                End If
                GLSet.Seek("=", DCode)
                If GLSet.NoMatch Then
                    Throw New Exception("GLCode:" & DCode & " for Discount Allowed /Rebate Control Not found...")
                End If
            End If

            ' The credit leg defaults to the customer control. A CR receipt with a Glcode found in
            ' GLSet overrides it, and a POS receipt with a DepositCtrl set overrides both because
            ' that check comes later.
            IncomeCode = SetGLDiv(Trim(GLCTRLInfoSet.Fields("CustCtrl").Value & ""))

            If Trim(PbsSet.Fields("Glcode").Value & "") > "" And PbsSet.Fields("Trntype").Value = "CR" Then
                GLSet.Seek("=", Trim(PbsSet.Fields("Glcode").Value & ""))
                If Not GLSet.NoMatch Then
                    IncomeCode = Trim(PbsSet.Fields("Glcode").Value & "")

                End If
            End If

            If (PbsSet.Fields("EnteredFrom").Value = "POS" And PbsSet.Fields("Trntype").Value = "CR") Or (PbsSet.Fields("EnteredFrom").Value = "POS" And PbsSet.Fields("Trntype").Value = "IE" And Val(PbsSet.Fields("PriorPayments").Value & "") > 0) Then
                If Trim(GLCTRLInfoSet.Fields("DepositCtrl").Value & "") > "" Then
                    IncomeCode = SetGLDiv(Trim(GLCTRLInfoSet.Fields("DepositCtrl").Value & ""))
                End If
            End If

            ' Payment method 1 or 8 maps to "-C", 2 to 6 to "-E", and 7 to "-D". Any other value
            ' leaves pmtMethod unassigned here. The suffix becomes part of the daily row ID, so
            ' each method gets its own consolidated row.
            pmtType = Val(PbsSet.Fields("pmtmethod").Value & "")
            If pmtType = 1 Or pmtType = 8 Then pmtMethod = "-C"
            If pmtType > 1 And pmtType < 7 Then pmtMethod = "-E"
            If pmtType = 7 Then pmtMethod = "-D"

            CROnAccount = 0


            ' For every method except 1, the net tendered amount is treated as paid on account.
            ' For example, Tendered 50 and Change 0 give CROnAccount 50.
            If pmtType > 1 Then CROnAccount = Val(PbsSet.Fields("Tendered").Value & "") - Val(PbsSet.Fields("Change").Value & "")

            ' And binds tighter than Or, so this reads (not individual integration and method not
            ' 7) or method 1. Method 1 therefore always consolidates, and method 7 consolidates
            ' only through the method-1 test, which never holds for it.
            If Pbsinfoset.Fields("IndividualReceiptIntegration").Value = False And pmtType <> 7 Or pmtType = 1 Then

                ' Looks for today's consolidated row by ID plus account, with the ID shaped as
                ' "CR" & ddMMyy & suffix, for example "CR" & "ddMMyy" & "-E".
                GLTrnSet.Seek("=", "CR" & Format(PbsSet.Fields("DueDate").Value, "ddMMyy") & pmtMethod, IncomeCode)
                If GLTrnSet.NoMatch Then
                    ' No row exists yet, so a new row starts and takes the next batch number from
                    ' GLInfoSet.
                    AddNewRec(GLTrnSet)
                    TranId = TranId + 1

                    EditRec(GLInfoSet)
                    GLBatchNo = Val(GLInfoSet.Fields("BatchNo").Value & "") + 1
                    GLInfoSet.Fields("BatchNo").Value = GLBatchNo
                    UpdateRec(GLInfoSet)

                Else
                    ' An exported row is never added to again; a fresh row and a new batch are
                    ' opened instead.
                    If GLTrnSet.Fields("Exported").Value = True Then


                        AddNewRec(GLTrnSet)
                        TranId = TranId + 1

                        EditRec(GLInfoSet)
                        GLBatchNo = Val(GLInfoSet.Fields("BatchNo").Value & "") + 1
                        GLInfoSet.Fields("BatchNo").Value = GLBatchNo
                        UpdateRec(GLInfoSet)

                    Else
                        ' Reused row: the amount is added to it, the batch is the row's own and
                        ' TransID comes from GLInfoSet.
                        EditRec(GLTrnSet)
                        GLBatchNo = Val(GLTrnSet.Fields("Batch").Value & "")
                        TranId = Val(GLInfoSet.Fields("TransID").Value & "")

                    End If

                End If

            Else
                ' Individual integration, or method 7 without it, always gives one new row and one
                ' new batch per receipt.
                AddNewRec(GLTrnSet)
                TranId = TranId + 1

                EditRec(GLInfoSet)
                GLBatchNo = Val(GLInfoSet.Fields("BatchNo").Value & "") + 1
                GLInfoSet.Fields("BatchNo").Value = GLBatchNo
                UpdateRec(GLInfoSet)
            End If


            GLTrnSet.Fields("GLCode").Value = IncomeCode
            GLTrnSet.Fields("DueDate").Value = PbsSet.Fields("DueDate").Value
            GLTrnSet.Fields("FromArea").Value = PbsSet.Fields("Area").Value & ""
            GLTrnSet.Fields("EnteredFrom").Value = Trim(PbsSet.Fields("EnteredFrom").Value & "")
            GLTrnSet.Fields("Date").Value = PbsSet.Fields("Date").Value


            If PbsSet.Fields("Trntype").Value = "CR" Then
                ' A CR receipt posts its Received amount. Other types post what is left after
                ' prior payments and the on-account part. For example, Total 100, PriorPayments 20
                ' and CROnAccount 50 give 30 × exrate.
                CROnProds = (Val(PbsSet.Fields("Received").Value & "")) * exrate
            Else

                CROnProds = ((Val(PbsSet.Fields("Total").Value & "") - Val(PbsSet.Fields("PriorPayments").Value & "") - CROnAccount)) * exrate
            End If
            GLTrnSet.Fields("TrnType").Value = "CR"
            If pmtMethod = "-C" Then
                GLTrnSet.Fields("Reference").Value = "Cash/Cheque"

                ' With individual integration the method 8 receipt is labelled "Cheque" and the
                ' other "-C" receipts "Cash", instead of the combined label.
                If Pbsinfoset.Fields("IndividualReceiptIntegration").Value = True Then

                    If pmtType = 8 Then
                        GLTrnSet.Fields("Reference").Value = "Cheque"
                    Else
                        GLTrnSet.Fields("Reference").Value = "Cash"
                    End If
                End If
            End If

            If pmtMethod = "-D" Then
                GLTrnSet.Fields("Reference").Value = "Direct" & Left(Trim(PbsSet.Fields("Name").Value & ""), 20)
            End If

            If pmtMethod = "-E" Then
                GLTrnSet.Fields("Reference").Value = "Eftpos/Card"
            End If
            If Pbsinfoset.Fields("IndividualReceiptIntegration").Value = True Then

                ' Appends "-", the cheque number and the customer code, then cuts the text to the
                ' Reference field's defined size so the assignment fits.
                GLTrnSet.Fields("Reference").Value = Left((GLTrnSet.Fields("Reference").Value & "-" & PbsSet.Fields("ChequeNo").Value & "") & PbsSet.Fields("CustCode").Value & "", GLTrnSet.Fields("Reference").Size)
            End If
            GLTrnSet.Fields("ID").Value = "CR" & Format(PbsSet.Fields("DueDate").Value, "ddMMyy") & pmtMethod

            ' Adding to the existing Credit is what merges this receipt into a reused daily row;
            ' on a new row it sets the amount.
            GLTrnSet.Fields("Credit").Value = Val(GLTrnSet.Fields("Credit").Value & "") + CROnProds
            GLTrnSet.Fields("BankCtrl").Value = GSTCode

            GLTrnSet.Fields("GLStatus").Value = "GLC"
            GLTrnSet.Fields("ExchangeRate").Value = exrate
            GLTrnSet.Fields("Batch").Value = GLBatchNo
            GLTrnSet.Fields("TransID").Value = TranId
            UpdateRec(GLTrnSet)

            ' The credit leg is booked with 0 as the last PostGraph argument, the debit legs below
            ' with -1.
            PostGraph(IncomeCode, PbsSet.Fields("DueDate").Value, "Rcpt", CROnProds, 0)
            GLNew = AddGLPost(GLNew, IncomeCode)

            ' The bank leg repeats the same consolidation test but searches for a row on the bank
            ' account. It never bumps BatchNo and reuses the batch number chosen for the credit
            ' leg.
            If Pbsinfoset.Fields("IndividualReceiptIntegration").Value = False And pmtType <> 7 Or pmtType = 1 Then

                GLTrnSet.Seek("=", "CR" & Format(PbsSet.Fields("DueDate").Value, "ddMMyy") & pmtMethod, GSTCode)
                If GLTrnSet.NoMatch Then
                    AddNewRec(GLTrnSet)
                    TranId = TranId + 1

                Else
                    If GLTrnSet.Fields("Exported").Value = True Then


                        AddNewRec(GLTrnSet)
                        TranId = TranId + 1


                    Else
                        EditRec(GLTrnSet)

                        TranId = Val(GLInfoSet.Fields("TransID").Value & "")

                    End If

                End If

            Else
                AddNewRec(GLTrnSet)
                TranId = TranId + 1
            End If

            GLTrnSet.Fields("Trntype").Value = "CR"
            GLTrnSet.Fields("ID").Value = "CR" & Format(PbsSet.Fields("DueDate").Value, "ddMMyy") & pmtMethod
            ' Unlike the credit leg, which copies the receipt's own Date, this leg is dated
            ' PBSDateDT.
            GLTrnSet.Fields("Date").Value = PBSDateDT
            GLTrnSet.Fields("DueDate").Value = PbsSet.Fields("DueDate").Value

            GLTrnSet.Fields("FromArea").Value = PbsSet.Fields("Area").Value & ""
            GLTrnSet.Fields("GLCode").Value = GSTCode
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

            If pmtMethod = "-D" Then
                GLTrnSet.Fields("Reference").Value = "Direct - " & Left(Trim(PbsSet.Fields("Name").Value & ""), 20)

            End If

            If pmtMethod = "-E" Then
                GLTrnSet.Fields("Reference").Value = "Eftpos/Card"
            End If
            If Pbsinfoset.Fields("IndividualReceiptIntegration").Value = True Then
                GLTrnSet.Fields("Reference").Value = Left((GLTrnSet.Fields("Reference").Value & "-" & PbsSet.Fields("ChequeNo").Value & "") & PbsSet.Fields("CustCode").Value & "", GLTrnSet.Fields("Reference").Size)

            End If

            ' Debits the bank with the same CROnProds credited above, so the two legs balance.
            GLTrnSet.Fields("Debit").Value = Val(GLTrnSet.Fields("Debit").Value & "") + CROnProds

            GLTrnSet.Fields("GLStatus").Value = "GLC"
            GLTrnSet.Fields("ExchangeRate").Value = exrate
            GLTrnSet.Fields("Batch").Value = GLBatchNo
            GLTrnSet.Fields("TransID").Value = TranId
            UpdateRec(GLTrnSet)

            PostGraph(GSTCode, PbsSet.Fields("DueDate").Value, "Rcpt", CROnProds, -1)
            GLNew = AddGLPost(GLNew, GSTCode)

            ' The discount journal writes three new rows under the "GJDA" & ddMMyy ID, never
            ' merged with existing ones. For example, Discount 10 and GST 1 give debits of 10 and
            ' 1 and a credit of 11 to the customer control.
            If Not Val(PbsSet.Fields("Discount").Value & "") = 0 Then

                AddNewRec(GLTrnSet)

                TranId = TranId + 1

                GLTrnSet.Fields("Trntype").Value = "GJ"
                GLTrnSet.Fields("ID").Value = "GJDA" & Format(PbsSet.Fields("DueDate").Value, "ddMMyy")
                GLTrnSet.Fields("Date").Value = PBSDateDT
                GLTrnSet.Fields("DueDate").Value = PbsSet.Fields("DueDate").Value

                GLTrnSet.Fields("FromArea").Value = PbsSet.Fields("Area").Value & ""
                GLTrnSet.Fields("GLCode").Value = DCode
                GLTrnSet.Fields("BankCtrl").Value = ""
                GLTrnSet.Fields("CredCtrl").Value = ""
                GLTrnSet.Fields("Reference").Value = Left("Disc Allowed:" & PbsSet.Fields("CustCode").Value & "", GLTrnSet.Fields("Reference").Size)
                GLTrnSet.Fields("Debit").Value = Val(GLTrnSet.Fields("Debit").Value & "") + Val(PbsSet.Fields("Discount").Value & "")
                ' The discount row also carries the receipt's GST in its GST field, alongside the
                ' separate GST input row below.
                GLTrnSet.Fields("GST").Value = Val(GLTrnSet.Fields("GST").Value & "") + Val(PbsSet.Fields("GST").Value & "")


                GLTrnSet.Fields("GLStatus").Value = "GLC"
                GLTrnSet.Fields("ExchangeRate").Value = exrate
                GLTrnSet.Fields("Batch").Value = GLBatchNo
                GLTrnSet.Fields("TransID").Value = TranId
                UpdateRec(GLTrnSet)

                PostGraph(DCode, PbsSet.Fields("DueDate").Value, "Jnl", Val(PbsSet.Fields("Discount").Value & ""), -1)
                GLNew = AddGLPost(GLNew, DCode)
                ' GSTCode is reused from here on for the GST input control; the bank leg that
                ' needed the old value has already been written.
                GSTCode = SetGLDiv(GLCTRLInfoSet.Fields("GSTInputCtrl").Value & "")

                'GST

                AddNewRec(GLTrnSet)

                TranId = TranId + 1

                GLTrnSet.Fields("Trntype").Value = "GJ"
                GLTrnSet.Fields("ID").Value = "GJDA" & Format(PbsSet.Fields("DueDate").Value, "ddMMyy")
                GLTrnSet.Fields("Date").Value = PBSDateDT
                GLTrnSet.Fields("DueDate").Value = PbsSet.Fields("DueDate").Value

                GLTrnSet.Fields("FromArea").Value = PbsSet.Fields("Area").Value & ""
                GLTrnSet.Fields("GLCode").Value = GSTCode
                GLTrnSet.Fields("BankCtrl").Value = ""
                GLTrnSet.Fields("CredCtrl").Value = ""
                GLTrnSet.Fields("Reference").Value = Left("Disc Allowed:" & PbsSet.Fields("CustCode").Value & "", GLTrnSet.Fields("Reference").Size)
                GLTrnSet.Fields("Debit").Value = Val(GLTrnSet.Fields("Debit").Value & "") + Val(PbsSet.Fields("GST").Value & "")


                GLTrnSet.Fields("GLStatus").Value = "GLC"
                GLTrnSet.Fields("ExchangeRate").Value = exrate
                GLTrnSet.Fields("Batch").Value = GLBatchNo
                GLTrnSet.Fields("TransID").Value = TranId
                UpdateRec(GLTrnSet)

                PostGraph(GSTCode, PbsSet.Fields("DueDate").Value, "Jnl", Val(PbsSet.Fields("GST").Value & ""), -1)
                GLNew = AddGLPost(GLNew, GSTCode)

                'CUSTOMER

                DCode = SetGLDiv(Trim(GLCTRLInfoSet.Fields("CustCtrl").Value & ""))

                AddNewRec(GLTrnSet)

                TranId = TranId + 1

                GLTrnSet.Fields("Trntype").Value = "GJ"
                GLTrnSet.Fields("ID").Value = "GJDA" & Format(PbsSet.Fields("DueDate").Value, "ddMMyy")
                GLTrnSet.Fields("Date").Value = PBSDateDT
                GLTrnSet.Fields("DueDate").Value = PbsSet.Fields("DueDate").Value

                GLTrnSet.Fields("FromArea").Value = PbsSet.Fields("Area").Value & ""
                GLTrnSet.Fields("GLCode").Value = DCode
                GLTrnSet.Fields("BankCtrl").Value = ""
                GLTrnSet.Fields("CredCtrl").Value = ""
                GLTrnSet.Fields("Reference").Value = Left("Disc Allowed:" & PbsSet.Fields("CustCode").Value & "", GLTrnSet.Fields("Reference").Size)
                GLTrnSet.Fields("Credit").Value = Val(GLTrnSet.Fields("Credit").Value & "") + (Val(PbsSet.Fields("Discount").Value & "") + Val(PbsSet.Fields("GST").Value & ""))

                GLTrnSet.Fields("GLStatus").Value = "GLC"
                GLTrnSet.Fields("ExchangeRate").Value = exrate
                GLTrnSet.Fields("Batch").Value = GLBatchNo
                GLTrnSet.Fields("TransID").Value = TranId
                UpdateRec(GLTrnSet)

                PostGraph(DCode, PbsSet.Fields("DueDate").Value, "Jnl", Val(PbsSet.Fields("Discount").Value & "") + Val(PbsSet.Fields("GST").Value & ""), 0)
                GLNew = AddGLPost(GLNew, DCode)
            End If

            ' Stamps the receipt with the posting date, status and batch so later runs can tell it
            ' has been posted.
            EditRec(PbsSet)
            PbsSet.Fields("GLPosted").Value = PBSDateDT
            PbsSet.Fields("GLStatus").Value = "GLC"
            PbsSet.Fields("GLBatch").Value = GLBatchNo

            UpdateRec(PbsSet)
            ' The on-account part is posted by CRSplitUpdate before the commit, so a "!" result
            ' thrown here rolls back this receipt's rows as well.
            If CROnAccount <> 0 Then
                'DO SECOND Payments
                GSTCode = CRSplitUpdate(CROnAccount, exrate, "")
                If Mid(GSTCode, 1, 1) = "!" Then
                    Throw New Exception(GSTCode)

                End If
            End If

            ' Clear the flag once the commit succeeds so a later failure does not call Rollback with no
            ' open transaction.
            DBEngine.CommitTrans()
            DBBeginTrans = False
            ' The rebalance runs only after a successful commit and only when trnid is given. It
            ' is flagged as a new month when PBSDateDT falls in a different month from the
            ' receipt's DueDate.
            If trnid > "" Then

                Dim NewMonth As Boolean = False
                ' Both the month and the year are compared.
                If Month(PBSDateDT) <> Month(PbsSet.Fields("DueDate").Value) Or Year(PBSDateDT) <> Year(PbsSet.Fields("DueDate").Value) Then NewMonth = True

                GLBalance(dbLocation, GLNew, NewMonth)
            End If
            CRUpdate = "Success"

' Reached directly by the integration-off path, which has already committed and set its result.
doCommit:


        Catch ex As Exception
            LogError(Me.GetType().Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message)
            ' Rolls back only if the flag is still set, so an error thrown after the commit does
            ' not roll back a finished transaction.
            If DBBeginTrans Then DBEngine.Rollback()
            errorMessage = ex.Message
            CRUpdate = "!" & errorMessage

        End Try
    End Function
End Class
