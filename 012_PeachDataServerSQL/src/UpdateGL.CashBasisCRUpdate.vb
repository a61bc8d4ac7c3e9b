Imports Microsoft.Office.Interop

Partial Class UpdateGL

	Public Function CashBasisCRUpdate(ByVal exrate As Single, Optional ByVal trnid As String = "") As String
		Dim TransID As Double

		TransID = 0

		'Physically Make the update entry

		DBEngine.BeginTrans()
		DBBeginTrans = True

		Try

			Dim GLAcCode As String
			Dim Amount As Double
			Dim bSQL As String = ""

			Dim strGLDivision As String = SetGLDiv(GLCTRLInfoSet.Fields("BankCtrl5").Value & "")

			' The receipt's GLCtrl replaces the bank account only when GLSet holds that code.
			If Trim(PbsSet.Fields("GLCtrl").value & "") > "" Then
				GLSet.Seek("=", Trim(PbsSet.Fields("GLCtrl").value & ""))
				If GLSet.NoMatch = False Then
					strGLDivision = SetGLDiv(Trim(PbsSet.Fields("GLCtrl").value & ""))
				End If
			End If

			GLAcCode = SetGLDiv(GLCTRLInfoSet.Fields("SalesCtrl").Value & "")

			'Patch for POS
			If (PbsSet.Fields("EnteredFrom").Value = "POS") And (PbsSet.Fields("Trntype").Value = "CR") Then
				If Trim(GLCTRLInfoSet.Fields("DepositCtrl").Value & "") > "" Then
					GLAcCode = SetGLDiv(GLCTRLInfoSet.Fields("DepositCtrl").Value & "")
				End If
			End If

			CustSet.Seek("=", PbsSet.Fields("CustCode").Value & "")
			GSTRate = Val(Pbsinfoset.Fields("TaxRateG").Value & "")
			If CustSet.NoMatch = False Then
				If Trim(CustSet.Fields("GLCode").Value & "") > "" Then
					' The customer's own GLCode overrides both the sales and deposit accounts, and
					' it is used without SetGLDiv.
					GLAcCode = Trim(CustSet.Fields("GLCode").Value & "")
				End If
				If CustSet.Fields("GstExempt").Value = True Then GSTRate = 0
			End If

			'------ Find if Cheque, Eftpos/credit Card etc 

			'NB:> If you change the D/S to more than 6 type then you must change this bit
			'Note 7 is directLOAD .. as is d/s 
			'This is entered as type 7 and user selects direct

			pmtType = Val(PbsSet.Fields("pmtmethod").Value & "")
			' Values outside 1 to 8 match none of these tests, so pmtMethod stays empty.
			pmtMethod = ""
			If pmtType = 1 Or pmtType = 8 Then pmtMethod = "-C"
			If pmtType > 1 And pmtType < 7 Then pmtMethod = "-E"
			If pmtType = 7 Then pmtMethod = "-D"

			'----- Credit GL First (The 'Sales' A/c)

			GLTrnSet.Seek("=", "CR" & Format(PbsSet.Fields("DueDate").Value, "ddMMyy") & pmtMethod, GLAcCode)
			If GLTrnSet.NoMatch = True Then
				AddNewRec(GLTrnSet)
				TransID = TransID + 1
				'----
				EditRec(GLInfoSet)
				GLBatchNo = Val(GLInfoSet.Fields("BatchNo").Value & "") + 1
				GLInfoSet.Fields("BatchNo").Value = GLBatchNo
				UpdateRec(GLInfoSet)
			Else
				' An exported row is never added to. A fresh row and the next batch number are
				' taken instead.
				If GLTrnSet.Fields("Exported").Value = True Then
					AddNewRec(GLTrnSet)
					TransID = TransID + 1
					'----
					EditRec(GLInfoSet)
					GLBatchNo = Val(GLInfoSet.Fields("BatchNo").Value & "") + 1
					GLInfoSet.Fields("BatchNo").Value = GLBatchNo
					UpdateRec(GLInfoSet)

				Else
					' An unexported row is reopened and keeps the current batch and TransID from
					' GLInfoSet, so no batch number is consumed.
					EditRec(GLTrnSet)
					GLBatchNo = Val(GLInfoSet.Fields("BatchNo").Value & "")
					TransID = Val(GLInfoSet.Fields("TransID").Value & "")
				End If
			End If

			GLTrnSet.Fields("GLCode").Value = GLAcCode
			GLTrnSet.Fields("DueDate").Value = PbsSet.Fields("DueDate").Value
			GLTrnSet.Fields("FromArea").Value = PbsSet.Fields("Area").Value & ""
			GLTrnSet.Fields("EnteredFrom").Value = Trim(PbsSet.Fields("EnteredFrom").Value & "")
			GLTrnSet.Fields("Date").Value = PbsSet.Fields("Date").Value

			If PbsSet.Fields("Trntype").Value = "CR" Then
				Amount = Val(PbsSet.Fields("Received").Value & "")
				' Receipts are GST-inclusive, so GST is the tax fraction of the total. For
				' example, 115 received at 15% gives 115*15/115 = 15 GST and a 100 sales credit.
				' This uses GSTRate, so a GstExempt customer gives no GST.
				GST = Val(PbsSet.Fields("Received").Value & "") * GSTRate / (100 + GSTRate)
			Else
				Amount = Val(PbsSet.Fields("Total").Value & "")
				GST = Val(PbsSet.Fields("GST").Value & "")
			End If
			GLTrnSet.Fields("TrnType").Value = "CR"
			If pmtMethod = "-C" Then GLTrnSet.Fields("Reference").Value = "Cash/Cheque"
			If pmtMethod = "-D" Then GLTrnSet.Fields("Reference").Value = "Direct"
			If pmtMethod = "-E" Then GLTrnSet.Fields("Reference").Value = "Eftpos/Card"

			GLTrnSet.Fields("ID").Value = "CR" & Format(PbsSet.Fields("DueDate").Value, "ddMMyy") & pmtMethod
			' Sales gets Amount less GST and GST payable gets GST, which together equal the bank
			' debit of Amount, so the three rows balance.
			GLTrnSet.Fields("Credit").Value = Val(GLTrnSet.Fields("Credit").Value & "") + (Amount - GST)
			GLTrnSet.Fields("GST").Value = Val(GLTrnSet.Fields("GST").Value & "") + GST
			GLTrnSet.Fields("BankCtrl").Value = strGLDivision
			GLTrnSet.Fields("GLStatus").Value = "GLC"
			GLTrnSet.Fields("ExchangeRate").Value = exrate
			GLTrnSet.Fields("Batch").Value = GLBatchNo
			GLTrnSet.Fields("TransID").Value = TransID
			UpdateRec(GLTrnSet)

			PostGraph(GLAcCode, PbsSet.Fields("DueDate").Value, "Rcpt", (Amount - GST), 0)
			bSQL = AddGLPost(bSQL, GLAcCode)

			'----- Debit GL Next (The 'Bank' A/c)

			GLTrnSet.Seek("=", "CR" & Format(PbsSet.Fields("DueDate").Value, "ddMMyy") & pmtMethod, strGLDivision)
			If GLTrnSet.NoMatch = True Then
				AddNewRec(GLTrnSet)
				TransID = TransID + 1
			Else
				Select Case pmtType
					' Direct receipts always get a new bank row, even when one already exists for
					' that key.
					Case 7 'If Funds available is on then need to automistically add a batch
						AddNewRec(GLTrnSet)
						TransID = TransID + 1
					Case Else
						EditRec(GLTrnSet)
						TransID = Val(GLInfoSet.Fields("TransID").Value & "")
				End Select
			End If
			GLTrnSet.Fields("Trntype").Value = "CR"
			GLTrnSet.Fields("ID").Value = "CR" & Format(PbsSet.Fields("DueDate").Value, "ddMMyy") & pmtMethod
			GLTrnSet.Fields("Date").Value = PBSDateDT
			GLTrnSet.Fields("DueDate").Value = PbsSet.Fields("DueDate").Value
			GLTrnSet.Fields("FromArea").Value = PbsSet.Fields("Area").Value & ""
			GLTrnSet.Fields("GLCode").Value = strGLDivision
			GLTrnSet.Fields("BankCtrl").Value = ""
			GLTrnSet.Fields("CredCtrl").Value = ""
			If pmtMethod = "-C" Then GLTrnSet.Fields("Reference").Value = "Cash/Cheque"
			If pmtMethod = "-D" Then GLTrnSet.Fields("Reference").Value = "Direct - " & Left(Trim(PbsSet.Fields("Name").Value & ""), 20)
			If pmtMethod = "-E" Then GLTrnSet.Fields("Reference").Value = "Eftpos/Card"

			GLTrnSet.Fields("Debit").Value = Val(GLTrnSet.Fields("Debit").Value & "") + Amount
			GLTrnSet.Fields("GLStatus").Value = "GLC"
			GLTrnSet.Fields("ExchangeRate").Value = exrate
			GLTrnSet.Fields("Batch").Value = GLBatchNo
			GLTrnSet.Fields("TransID").Value = TransID
			UpdateRec(GLTrnSet)

			' This is the only PostGraph call passing -1, which marks the debit side. The credit
			' sides pass 0.
			PostGraph(strGLDivision, PbsSet.Fields("DueDate").Value, "Rcpt", Amount, -1)
			bSQL = AddGLPost(bSQL, strGLDivision)


			'----- Credit GST Next

			GLTrnSet.Seek("=", "CR" & Format(PbsSet.Fields("DueDate").Value, "ddMMyy") & pmtMethod, SetGLDiv(GLCTRLInfoSet.Fields("GSTPayableCtrl").Value & ""))
			If GLTrnSet.NoMatch = True Then
				AddNewRec(GLTrnSet)
				TransID = TransID + 1
			Else
				EditRec(GLTrnSet)
				TransID = Val(GLInfoSet.Fields("TransID").Value & "")
			End If
			GLTrnSet.Fields("Trntype").Value = "CR"
			GLTrnSet.Fields("ID").Value = "CR" & Format(PbsSet.Fields("DueDate").Value, "ddMMyy") & pmtMethod
			GLTrnSet.Fields("GLCode").Value = SetGLDiv(GLCTRLInfoSet.Fields("GSTPayableCtrl").Value & "")
			GLTrnSet.Fields("DueDate").Value = PbsSet.Fields("DueDate").Value
			GLTrnSet.Fields("FromArea").Value = PbsSet.Fields("Area").Value & ""
			GLTrnSet.Fields("Date").Value = PbsSet.Fields("Date").Value
			GLTrnSet.Fields("DueDate").Value = PbsSet.Fields("DueDate").Value
			GLTrnSet.Fields("FromArea").Value = PbsSet.Fields("Area").Value & ""

			If pmtMethod = "-C" Then GLTrnSet.Fields("Reference").Value = "Cash/Cheque"
			If pmtMethod = "-D" Then GLTrnSet.Fields("Reference").Value = "Direct"
			If pmtMethod = "-E" Then GLTrnSet.Fields("Reference").Value = "Eftpos/Card"
			GLTrnSet.Fields("Credit").Value = Val(GLTrnSet.Fields("Credit").Value & "") + GST
			' The GST row carries the tax in Credit, so its GST column is zeroed to keep it from
			' being counted twice.
			GLTrnSet.Fields("GST").Value = 0
			GLTrnSet.Fields("GLStatus").Value = "GLC"
			GLTrnSet.Fields("ExchangeRate").Value = exrate
			GLTrnSet.Fields("Batch").Value = GLBatchNo
			GLTrnSet.Fields("TransID").Value = TransID
			GLTrnSet.Fields("GLFromCode").Value = GLAcCode
			GLTrnSet.Fields("Lne").Value = 1 'Because we caNNOT GET THE LINE NO IN IN FOR IN NEXT LOOP
			UpdateRec(GLTrnSet)

			PostGraph(SetGLDiv(GLCTRLInfoSet.Fields("GSTPayableCtrl").Value & ""), PbsSet.Fields("DueDate").Value, "Rcpt", GST, 0)
			bSQL = AddGLPost(bSQL, SetGLDiv(GLCTRLInfoSet.Fields("GSTPayableCtrl").Value & ""))

			'Mark PBS as GL updated

			EditRec(PbsSet)
			PbsSet.Fields("GLPosted").Value = PBSDateDT
			PbsSet.Fields("GLStatus").Value = "GLC"
			PbsSet.Fields("GLBatch").Value = GLBatchNo
			UpdateRec(PbsSet)

			' The flag is cleared once the commit succeeds, so a failure in GLBalance is not rolled back.
			' The posting stays, yet the method returns the "!" error.
			DBEngine.CommitTrans()
			DBBeginTrans = False

			If trnid > "" Then
				Dim grpByMonth As Boolean = False
				' Both the month and the year are compared, so the same month in different years
				' sets grouping.
				If Month(PBSDateDT) <> Month(PbsSet.Fields("DueDate").Value) Or Year(PBSDateDT) <> Year(PbsSet.Fields("DueDate").Value) Then grpByMonth = True
				GLBalance(dbLocation, bSQL, grpByMonth)
			End If

			Return "Success"

		Catch ex As Exception
			PBS.LogError(Me.GetType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod.Name, ex.Message)
			If DBBeginTrans = True Then DBEngine.Rollback()
			errorMessage = ex.Message
			' Callers tell failure from success by the leading "!".
			Return "!" & errorMessage
		End Try

	End Function

End Class
