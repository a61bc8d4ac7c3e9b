Imports Microsoft.Office.Interop

Partial Friend Class UpdateGL


#Region "  Cash Basis Posting  "

  Public Function CashBasisCRUpdate(ByVal exrate As Single, Optional ByVal trnid As String = "") As String

    ' this routine post new cash customer payments (Mode 1) and Deposits
    '   These entries relate to GL Codes
    Dim myPayTot As Double

    Dim myGLCode As String
    Dim myBankGLCode As String

    Dim navlink As String = ""

    Dim myTransID As Double = 0
    Dim MonthEnd As Boolean = False


    DBEngine.BeginTrans()
    ' The catch block rolls back only while this flag is True.
    DBBeginTrans = True

    Try

      ' Set bank GL code

      myBankGLCode = SetGLDiv(GLCTRLInfoSet.Fields("BankCtrl5").Value & "")

      ' The payment's own GLCtrl replaces the control bank account only when that code exists in
      ' GLSet.
      If Trim(PbsSet.Fields("GLCtrl").Value & "") > "" Then
        GLSet.Seek("=", Trim(PbsSet.Fields("GLCtrl").Value & ""))
        If Not GLSet.NoMatch Then
          myBankGLCode = SetGLDiv(Trim(PbsSet.Fields("GLCtrl").Value & ""))
        End If
      End If

      ' Set Cash Basis (Cash Sales) code
      myGLCode = SetGLDiv(GLCTRLInfoSet.Fields("SalesCtrl").Value & "")

      ' POS receipts go to DepositCtrl when it is set. A customer GLCode, checked further down,
      ' overrides both accounts.
      If PbsSet.Fields("EnteredFrom").Value = "POS" And PbsSet.Fields("Trntype").Value = "CR" Then
        If Trim(GLCTRLInfoSet.Fields("DepositCtrl").Value & "") > "" Then
          myGLCode = SetGLDiv(GLCTRLInfoSet.Fields("DepositCtrl").Value & "")
        End If
      End If

      ' check for Special GSt%
      CustSet.Seek("=", PbsSet.Fields("CustCode").Value & "")

      GSTRate = Val(Pbsinfoset.Fields("TaxRateG").Value & "")

      If Not CustSet.NoMatch Then
        If Trim(CustSet.Fields("GLCode").Value & "") > "" Then
          myGLCode = Trim(CustSet.Fields("GLCode").Value & "")
        End If

        If CustSet.Fields("GstExempt").Value = True Then
          GSTRate = 0
        End If
      End If

      ' set payment type
      pmtType = Val(PbsSet.Fields("pmtmethod").Value & "")
      pmtMethod = getPaymentSuffix(xTrim(PbsSet.Fields("pmtmethod").Value))


      ' Set Income to correct cash basis account code
      ' set Income Account
      GLTrnSet.Seek("=", "CR" & Format(PbsSet.Fields("DueDate").Value, "ddMMyy") & pmtMethod, myGLCode)


      ' Rows are keyed by "CR", the due date as ddMMyy, the payment suffix and the GL code, giving
      ' one row per day, method and account.
      If GLTrnSet.NoMatch Then

        ' new gl entry required
        If AddNewRec(GLTrnSet) = False Then Throw New Exception(errorMessage)

        ' add new Gl Trns info record
        myTransID += 1
        If EditRec(GLInfoSet) = False Then Throw New Exception(errorMessage)

        ' Takes the next batch number from the shared counter, for example 41 becomes 42, and
        ' saves it straight back.
        GLBatchNo = Val(GLInfoSet.Fields("BatchNo").Value & "") + 1
        GLInfoSet.Fields("BatchNo").Value = GLBatchNo

        If UpdateRec(GLInfoSet) = False Then Throw New Exception(errorMessage)


      Else
        ' A row that has already been exported is never added to. A fresh row and a new batch
        ' number are used instead.
        If GLTrnSet.Fields("Exported").Value = True Then

          ' new gl entry required
          If AddNewRec(GLTrnSet) = False Then Throw New Exception(errorMessage)

          myTransID += 1
          If EditRec(GLInfoSet) = False Then Throw New Exception(errorMessage)

          GLBatchNo = Val(GLInfoSet.Fields("BatchNo").Value & "") + 1
          GLInfoSet.Fields("BatchNo").Value = GLBatchNo

          If UpdateRec(GLInfoSet) = False Then Throw New Exception(errorMessage)

        Else
          ' existing

          If EditRec(GLTrnSet) = False Then Throw New Exception(errorMessage)

          ' When an open row is reused, it keeps its own batch, and TransID from GLInfoSet,
          ' rather than starting new ones.
          GLBatchNo = Val(GLTrnSet.Fields("Batch").Value & "")

          myTransID = Val(GLInfoSet.Fields("TransID").Value & "")

        End If
      End If

      GLTrnSet.Fields("GLCode").Value = myGLCode
      GLTrnSet.Fields("DueDate").Value = PbsSet.Fields("DueDate").Value
      GLTrnSet.Fields("FromArea").Value = PbsSet.Fields("Area").Value & ""
      GLTrnSet.Fields("EnteredFrom").Value = Trim(PbsSet.Fields("EnteredFrom").Value & "")
      GLTrnSet.Fields("Date").Value = PbsSet.Fields("Date").Value
      ' CR receipts derive their total and GST from Received. Other types take the Total and GST
      ' fields directly.
      If PbsSet.Fields("Trntype").Value = "CR" Then
        myPayTot = Val(PbsSet.Fields("Received").Value & "")

        ' Backs the tax out of a tax-inclusive receipt: Received × rate / (100 + rate). At 15%,
        ' 115 received gives 115 × 15 / 115 = 15 GST. The rate comes from GSTRate, so a customer
        ' flagged GstExempt gives zero GST on this figure.
        GST = Val(PbsSet.Fields("Received").Value & "") *
            GSTRate /
            (100 + GSTRate)
      Else
        myPayTot = Val(PbsSet.Fields("Total").Value & "")
        GST = Val(PbsSet.Fields("GST").Value & "")

      End If

      GLTrnSet.Fields("TrnType").Value = "CR"
      GLTrnSet.Fields("Reference").Value = getPaymentReference(xTrim(PbsSet.Fields("pmtmethod").Value))
      GLTrnSet.Fields("ID").Value = "CR" & Format(PbsSet.Fields("DueDate").Value, "ddMMyy") & pmtMethod
      ' Income is credited net of GST and added to any amount already on the row, so all receipts
      ' for one due date and payment method accumulate on one line. With the example above: income
      ' credit 100, bank debit 115, GST credit 15, which balances.
      GLTrnSet.Fields("Credit").Value = Val(GLTrnSet.Fields("Credit").Value & "") + (myPayTot - GST)


      GLTrnSet.Fields("GST").Value = Val(GLTrnSet.Fields("GST").Value & "") + GST

      ' add bank acct
      GLTrnSet.Fields("BankCtrl").Value = myBankGLCode
      GLTrnSet.Fields("GLStatus").Value = "GLC"
      GLTrnSet.Fields("ExchangeRate").Value = exrate
      ' cash basis
      GLTrnSet.Fields("Batch").Value = GLBatchNo
      GLTrnSet.Fields("TransID").Value = myTransID    ' cash basis Contra

      If UpdateRec(GLTrnSet) = False Then Throw New Exception(errorMessage)

      PostGraph(myGLCode, PbsSet.Fields("DueDate").Value, "Rcpt", myPayTot - GST, 0)

      navlink = AddGLPost(navlink, myGLCode)

      ' Cash Basis - bank account entry as debit
      GLTrnSet.Seek("=", "CR" & Format(PbsSet.Fields("DueDate").Value, "ddMMyy") & pmtMethod, myBankGLCode)

      If GLTrnSet.NoMatch Then

        ' new gl entry required
        If AddNewRec(GLTrnSet) = False Then Throw New Exception(errorMessage)

        myTransID += 1

      Else

        ' Payment type 7 always gets its own bank row, even when a matching row already exists.
        If Val(pmtType) = 7 Then

          ' new gl entry required
          If AddNewRec(GLTrnSet) = False Then Throw New Exception(errorMessage)

          myTransID += 1

        Else

          If EditRec(GLTrnSet) = False Then Throw New Exception(errorMessage)

          myTransID = Val(GLInfoSet.Fields("TransID").Value & "")

        End If
      End If

      GLTrnSet.Fields("Trntype").Value = "CR"

      GLTrnSet.Fields("ID").Value = "CR" & Format(PbsSet.Fields("DueDate").Value, "ddMMyy") & pmtMethod
      ' Only the bank row is dated with PBSDateDT. The income and GST rows take the payment's own
      ' Date.
      GLTrnSet.Fields("Date").Value = PBSDateDT
      GLTrnSet.Fields("DueDate").Value = PbsSet.Fields("DueDate").Value
      GLTrnSet.Fields("FromArea").Value = PbsSet.Fields("Area").Value & ""
      GLTrnSet.Fields("GLCode").Value = myBankGLCode

      ' Cleared so that a row added or reused for the bank does not carry a control account.
      GLTrnSet.Fields("BankCtrl").Value = ""
      GLTrnSet.Fields("CredCtrl").Value = ""

      If pmtMethod = "-D" Then
        ' Direct payments show the payer's name, cut to 20 characters.
        GLTrnSet.Fields("Reference").Value = "Direct - " & Left(Trim(PbsSet.Fields("Name").Value & ""), 20)
      Else
        GLTrnSet.Fields("Reference").Value = getPaymentReference(xTrim(PbsSet.Fields("pmtmethod").Value))
      End If
      ' add total sum Received As Debit
      GLTrnSet.Fields("Debit").Value = Val(GLTrnSet.Fields("Debit").Value & "") + myPayTot
      GLTrnSet.Fields("GLStatus").Value = "GLC"
      GLTrnSet.Fields("ExchangeRate").Value = exrate
      ' cash basis
      GLTrnSet.Fields("Batch").Value = GLBatchNo
      GLTrnSet.Fields("TransID").Value = myTransID    ' cash basis Contra

      If UpdateRec(GLTrnSet) = False Then Throw New Exception(errorMessage)

      PostGraph(myBankGLCode, PbsSet.Fields("DueDate").Value,
                "Rcpt", myPayTot, -1)

      navlink = AddGLPost(navlink, myBankGLCode)
      '       entry with GST Credit

      GLTrnSet.Seek("=", "CR" & Format(PbsSet.Fields("DueDate").Value, "ddMMyy") & pmtMethod, SetGLDiv(GLCTRLInfoSet.Fields("GSTPayableCtrl").Value & ""))

      If GLTrnSet.NoMatch Then

        ' new gl entry required
        If AddNewRec(GLTrnSet) = False Then Throw New Exception(errorMessage)

        myTransID += 1
        ' cash basis - needed
      Else

        If EditRec(GLTrnSet) = False Then Throw New Exception(errorMessage)

        myTransID = Val(GLInfoSet.Fields("TransID").Value & "")

      End If

      GLTrnSet.Fields("Trntype").Value = "CR"
      GLTrnSet.Fields("ID").Value = "CR" & Format(PbsSet.Fields("DueDate").Value, "ddMMyy") & pmtMethod
      GLTrnSet.Fields("GLCode").Value = SetGLDiv(GLCTRLInfoSet.Fields("GSTPayableCtrl").Value & "")
      GLTrnSet.Fields("DueDate").Value = PbsSet.Fields("DueDate").Value
      GLTrnSet.Fields("FromArea").Value = PbsSet.Fields("Area").Value & ""
      GLTrnSet.Fields("Date").Value = PbsSet.Fields("Date").Value
      GLTrnSet.Fields("DueDate").Value = PbsSet.Fields("DueDate").Value
      GLTrnSet.Fields("FromArea").Value = PbsSet.Fields("Area").Value & ""
      GLTrnSet.Fields("Reference").Value = getPaymentReference(xTrim(PbsSet.Fields("pmtmethod").Value))
      GLTrnSet.Fields("Credit").Value = Val(GLTrnSet.Fields("Credit").Value & "") + GST
      ' The tax is booked here as a Credit, so the GST column stays zero. GLFromCode ties this row
      ' back to the income account.
      GLTrnSet.Fields("GST").Value = 0
      GLTrnSet.Fields("GLStatus").Value = "GLC"
      GLTrnSet.Fields("ExchangeRate").Value = exrate
      ' cash basis
      GLTrnSet.Fields("Batch").Value = GLBatchNo
      GLTrnSet.Fields("TransID").Value = myTransID    ' cash basis Contra

      GLTrnSet.Fields("GLFromCode").Value = myGLCode

      GLTrnSet.Fields("Lne").Value = 1

      If UpdateRec(GLTrnSet) = False Then Throw New Exception(errorMessage)

      PostGraph(SetGLDiv(GLCTRLInfoSet.Fields("GSTPayableCtrl").Value & ""),
                PbsSet.Fields("DueDate").Value, "Rcpt", GST, 0)

      navlink = AddGLPost(navlink, SetGLDiv(GLCTRLInfoSet.Fields("GSTPayableCtrl").Value & ""))

      ' mark payment as TransPosted
      If EditRec(PbsSet) = False Then Throw New Exception(errorMessage)

      PbsSet.Fields("GLPosted").Value = PBSDateDT

      PbsSet.Fields("GLStatus").Value = "GLC"
      PbsSet.Fields("GLBatch").Value = GLBatchNo

      If UpdateRec(PbsSet) = False Then Throw New Exception(errorMessage)


      ' ---------------------------------
      ' finished
      '       finished updating GL Database

      ' The flag is cleared after the commit, so a failed commit is rolled back, and any failure
      ' after it returns an error without a rollback. The posting stays committed.
      DBEngine.CommitTrans()
      DBBeginTrans = False

      ' call routine to update GL balances/values
      If trnid > "" Then

        ' Balances are recalculated only when a trnid is supplied.
        MonthEnd = False

        ' Compares the month and the year, so the same month in different years also sets
        ' MonthEnd.
        If Month(PBSDateDT) <> Month(PbsSet.Fields("DueDate").Value) OrElse Year(PBSDateDT) <> Year(PbsSet.Fields("DueDate").Value) Then
          MonthEnd = True
        End If

        GLBalance(dbLocation, navlink, MonthEnd)

      End If

      Return "Success"

    Catch ex As Exception

      LogError(Me.GetType().Name + " : " + System.Reflection.MethodInfo.GetCurrentMethod().Name, ex.Message)
      If DBBeginTrans = True Then
        DBEngine.Rollback()
      End If
      errorMessage = ex.Message
      ' Callers detect failure by the leading "!". Success returns "Success".
      Return "!" & errorMessage
    End Try

  End Function

#End Region

End Class
