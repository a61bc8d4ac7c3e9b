' Posts an internal workshop issue, held in the current PbsSet row, to the general ledger as one
' balanced journal batch. IEInternalUpdate opens a database transaction and claims the next batch
' number from GLInfoSet. It then appends one GLTrnSet row per leg, choosing each account from
' control codes in GLCTRLInfoSet; for each leg it also calls PostGraph and folds the account into
' a running list through AddGLPost. After stamping the source row as posted it commits, and it
' runs GLBalance on the collected accounts only when a nonblank transaction id is passed. Any
' failed step throws, rolls the transaction back and returns "!" followed by the message.
Imports System.Math
Imports System.Data.SqlClient

Imports Microsoft.Office.Interop
Imports Microsoft.Office.Interop.Excel


Partial Class UpdateGL
    ''This is to update intenal workshop issues 
    ''the exchange rate on this entry will only be the exchange rate on the transaction not the PO

	Function IEInternalUpdate(ByVal exrate As Single, Optional ByVal trnid As String = "") As String
		' ID holds the division suffix taken from the purchase control code. It stays empty unless
		' that code contains a dot and GLDivision is blank, and it is passed to genDivision for
		' the labour, freight, stock variance and internal workshop legs.
		Dim ID As String
		Dim pglcode As String = ""
		Dim divcode As String
		Dim amt As Double
		Dim pos As Integer
		' scost counts the rows written in this batch and becomes each row's TransID, so a posting
		' with every leg present numbers its rows 1 to 9.
		Dim scost As Double = 0
		Dim incompleteGL As Boolean
		' DBBeginTrans is raised right after the transaction starts so the catch block knows a
		' rollback is due; it is lowered only after the commit.
		DBEngine.BeginTrans()
		DBBeginTrans = True


		Try
			divCode = SetGLDiv(Trim(GLCTRLInfoSet.Fields("PurchCtrl").Value & ""))
			ID = ""
			' Mid starts at the dot itself, so for a code such as "4000.12" pos is 5 and ID
			' becomes ".12", dot included.
			If InStr(divCode, ".") > 0 And GLDivision = "" Then 'get division from ID in 2nd part of JournalExtract
				pos = InStr(divCode, ".")
				ID = Trim(Mid(divCode, pos, 3))
			End If
			If AddNewRec(GLTrnSet) = False Then Throw New Exception(errorMessage)


			scost += 1
			' The batch number is claimed inside the transaction by reading BatchNo, adding one
			' and writing it back, so a later failure rolls the counter back too. Val of a blank
			' field gives 0, so the first batch is 1. Every row of this posting and the source
			' record share this value.
			If EditRec(GLInfoSet) = False Then Throw New Exception(errorMessage)
			GLBatchNo = Val(GLInfoSet.Fields("BatchNo").Value & "") + 1
			GLInfoSet.Fields("BatchNo").Value = GLBatchNo
			If UpdateRec(GLInfoSet) = False Then Throw New Exception(errorMessage)

			' Each row repeats the same header: ID "GJW" plus the due date as two-digit day, month
			' and year, type "GJ", status "GLC", the rate and the batch. All rows of one posting
			' therefore share one journal ID and differ by account and TransID.
			GLTrnSet.Fields("GLCode").Value = divCode
			GLTrnSet.Fields("DueDate").Value = PbsSet.Fields("DueDate").Value
			GLTrnSet.Fields("FromArea").Value = PbsSet.Fields("Area").Value & ""
			GLTrnSet.Fields("Date").Value = PbsSet.Fields("Date").Value
			GLTrnSet.Fields("EnteredFrom").Value = Trim(PbsSet.Fields("EnteredFrom").Value & "")
			GLTrnSet.Fields("ID").Value = "GJW" & Format(GLTrnSet.Fields("DueDate").Value, "ddMMyy")
			GLTrnSet.Fields("TrnType").Value = "GJ"
			GLTrnSet.Fields("Reference").Value = "Internal Workshop " & Trim(PbsSet.Fields("StockID").Value & "")
			' First credit leg: the goods value net of freight, labour and GST, converted with the
			' rate passed in. With Total 115, Freight 10, Labour 20, GST 15 and a rate of 1 this
			' is 70; the later labour, GST and freight legs add 20, 15 and 10, matching the 115
			' debited to the customer account.
			GLTrnSet.Fields("Credit").Value = Val(GLTrnSet.Fields("Credit").Value & "") _
			  + (Val(PbsSet.Fields("Total").Value & "") _
			- Val(PbsSet.Fields("Freight").Value & "") _
			- Val(PbsSet.Fields("Labour").Value & "") _
			- Val(PbsSet.Fields("GST").Value & "")) * exrate
			GLTrnSet.Fields("GLStatus").Value = "GLC"
			GLTrnSet.Fields("ExchangeRate").Value = exrate
			GLTrnSet.Fields("Batch").Value = GLBatchNo
			GLTrnSet.Fields("TransID").Value = scost

			amt = (Val(PbsSet.Fields("Total").Value & "") _
			- Val(PbsSet.Fields("Freight").Value & "") _
			- Val(PbsSet.Fields("Labour").Value & "") _
			- Val(PbsSet.Fields("GST").Value & "")) * exrate
			If UpdateRec(GLTrnSet) = False Then Throw New Exception(errorMessage)
			' In this method PostGraph receives 0 as its last argument on credit legs and -1 on
			' debit legs.
			PostGraph(divCode, PbsSet.Fields("DueDate").Value, "Jnl", amt, 0)
			' AddGLPost returns the updated account list, which is threaded through every leg and
			' later handed to GLBalance.
			pglcode = AddGLPost(pglcode, divCode)


			' Labour, GST and freight legs are written only when their amount is non-zero, while
			' the net goods leg above is written even when it comes to zero.
			If Val(PbsSet.Fields("labour").Value & "") <> 0 Then
				divCode = SetGLDiv(Trim(GLCTRLInfoSet.Fields("LabourCtrl").Value & ""))
				' A nonblank WILabourCtrl overrides the labour account only for rows entered from
				' "WI"; a blank one leaves LabourCtrl in use.
				If Trim(PbsSet.Fields("EnteredFrom").Value & "") = "WI" Then
					If Trim(GLCTRLInfoSet.Fields("WILabourCtrl").Value & "") > "" Then
						divCode = SetGLDiv(Trim(GLCTRLInfoSet.Fields("WILabourCtrl").Value & ""))
					End If
				End If

				divCode = genDivision(divCode, ID)


				If AddNewRec(GLTrnSet) = False Then Throw New Exception(errorMessage)
				scost += 1
				GLTrnSet.Fields("GLCode").Value = divCode
				GLTrnSet.Fields("DueDate").Value = PbsSet.Fields("DueDate").Value
				GLTrnSet.Fields("FromArea").Value = PbsSet.Fields("Area").Value & ""
				GLTrnSet.Fields("Date").Value = PbsSet.Fields("Date").Value
				GLTrnSet.Fields("ID").Value = "GJW" & Format(GLTrnSet.Fields("DueDate").Value, "ddMMyy")
				GLTrnSet.Fields("TrnType").Value = "GJ"
				GLTrnSet.Fields("Reference").Value = "Internal Workshop " & Trim(PbsSet.Fields("StockID").Value & "")
				GLTrnSet.Fields("Credit").Value = Val(GLTrnSet.Fields("Credit").Value & "") _
				  + Val(PbsSet.Fields("Labour").Value & "") * exrate
				GLTrnSet.Fields("GLStatus").Value = "GLC"
				GLTrnSet.Fields("ExchangeRate").Value = exrate
				GLTrnSet.Fields("Batch").Value = GLBatchNo
				GLTrnSet.Fields("TransID").Value = scost

				If UpdateRec(GLTrnSet) = False Then Throw New Exception(errorMessage)
				PostGraph(divCode, PbsSet.Fields("DueDate").Value, "Jnl", Val(PbsSet.Fields("Labour").Value & "") * exrate, 0)
				pglcode = AddGLPost(pglcode, divCode)
			End If

			' GST goes to the GST payable account without passing through genDivision, unlike the
			' labour and freight legs.
			If Val(PbsSet.Fields("GST").Value & "") <> 0 Then
				divCode = SetGLDiv(Trim(GLCTRLInfoSet.Fields("GSTPayableCtrl").Value & ""))


				GLTrnSet.Seek("=", "GJW" & Format(PbsSet.Fields("DueDate").Value, "ddMMyy"), divCode)
				If AddNewRec(GLTrnSet) = False Then Throw New Exception(errorMessage)
				scost += 1
				GLTrnSet.Fields("GLCode").Value = divCode
				GLTrnSet.Fields("DueDate").Value = PbsSet.Fields("DueDate").Value
				GLTrnSet.Fields("FromArea").Value = PbsSet.Fields("Area").Value & ""
				GLTrnSet.Fields("Date").Value = PbsSet.Fields("Date").Value
				GLTrnSet.Fields("ID").Value = "GJW" & Format(GLTrnSet.Fields("DueDate").Value, "ddMMyy")
				GLTrnSet.Fields("TrnType").Value = "GJ"
				GLTrnSet.Fields("Reference").Value = "Internal Workshop " & Trim(PbsSet.Fields("StockID").Value & "")
				GLTrnSet.Fields("Credit").Value = Val(GLTrnSet.Fields("Credit").Value & "") _
				  + Val(PbsSet.Fields("GST").Value & "") * exrate
				GLTrnSet.Fields("GLStatus").Value = "GLC"
				GLTrnSet.Fields("ExchangeRate").Value = exrate
				GLTrnSet.Fields("Batch").Value = GLBatchNo
				GLTrnSet.Fields("TransID").Value = scost
				If UpdateRec(GLTrnSet) = False Then Throw New Exception(errorMessage)
				PostGraph(divCode, PbsSet.Fields("DueDate").Value, "Jnl", Val(PbsSet.Fields("GST").Value & "") * exrate, 0)
				pglcode = AddGLPost(pglcode, divCode)
			End If


			If Val(PbsSet.Fields("Freight").Value & "") <> 0 Then
				divCode = SetGLDiv(Trim(GLCTRLInfoSet.Fields("FreightCtrl").Value & ""))
				divCode = genDivision(divCode, ID)
				GLTrnSet.Seek("=", "GJW" & Format(PbsSet.Fields("DueDate").Value, "ddMMyy"), divCode)
				If AddNewRec(GLTrnSet) = False Then Throw New Exception(errorMessage)
				scost += 1
				GLTrnSet.Fields("GLCode").Value = divCode
				GLTrnSet.Fields("DueDate").Value = PbsSet.Fields("DueDate").Value
				GLTrnSet.Fields("FromArea").Value = PbsSet.Fields("Area").Value & ""
				GLTrnSet.Fields("Date").Value = PbsSet.Fields("Date").Value
				GLTrnSet.Fields("ID").Value = "GJW" & Format(GLTrnSet.Fields("DueDate").Value, "ddMMyy")
				GLTrnSet.Fields("TrnType").Value = "GJ"
				GLTrnSet.Fields("Reference").Value = "Internal Workshop " & Trim(PbsSet.Fields("StockID").Value & "")
				GLTrnSet.Fields("Credit").Value = Val(GLTrnSet.Fields("Credit").Value & "") _
				  + Val(PbsSet.Fields("Freight").Value & "") * exrate
				GLTrnSet.Fields("GLStatus").Value = "GLC"
				GLTrnSet.Fields("ExchangeRate").Value = exrate
				GLTrnSet.Fields("Batch").Value = GLBatchNo
				GLTrnSet.Fields("TransID").Value = scost
				If UpdateRec(GLTrnSet) = False Then Throw New Exception(errorMessage)
				PostGraph(divCode, PbsSet.Fields("DueDate").Value, "Jnl", Val(PbsSet.Fields("Freight").Value & "") * exrate, 0)
				pglcode = AddGLPost(pglcode, divCode)
			End If

			' Debit leg for the full Total. The account is the customer control code unless the
			' source row names a GL code that GLSet finds, in which case that code is used as it
			' stands.
			divCode = SetGLDiv(Trim(GLCTRLInfoSet.Fields("CustCtrl").Value & ""))
			If Trim(PbsSet.Fields("Glcode").Value & "") > "" Then
				GLSet.Seek("=", Trim(PbsSet.Fields("Glcode").Value & ""))
				If GLSet.NoMatch = False Then
					divCode = Trim(PbsSet.Fields("Glcode").Value & "")
				End If
			End If

			GLTrnSet.Seek("=", "GJW" & Format(PbsSet.Fields("DueDate").Value, "ddMMyy"), divCode)
			If AddNewRec(GLTrnSet) = False Then Throw New Exception(errorMessage)
			scost += 1
			GLTrnSet.Fields("GLCode").Value = divCode
			GLTrnSet.Fields("DueDate").Value = PbsSet.Fields("DueDate").Value
			GLTrnSet.Fields("FromArea").Value = PbsSet.Fields("Area").Value & ""
			GLTrnSet.Fields("Date").Value = PbsSet.Fields("Date").Value
			GLTrnSet.Fields("ID").Value = "GJW" & Format(GLTrnSet.Fields("DueDate").Value, "ddMMyy")
			GLTrnSet.Fields("TrnType").Value = "GJ"
			GLTrnSet.Fields("Reference").Value = "Internal Workshop " & Trim(PbsSet.Fields("StockID").Value & "")
			GLTrnSet.Fields("Debit").Value = Val(GLTrnSet.Fields("Debit").Value & "") _
			  + Val(PbsSet.Fields("Total").Value & "") * exrate
			GLTrnSet.Fields("GLStatus").Value = "GLC"
			GLTrnSet.Fields("ExchangeRate").Value = exrate
			GLTrnSet.Fields("Batch").Value = GLBatchNo
			GLTrnSet.Fields("TransID").Value = scost
			If UpdateRec(GLTrnSet) = False Then Throw New Exception(errorMessage)
			PostGraph(divCode, PbsSet.Fields("DueDate").Value, "Jnl", Val(PbsSet.Fields("Total").Value & "") * exrate, -1)
			pglcode = AddGLPost(pglcode, divCode)

			' Stock movement pair: COGS less NSCOGS is credited to the stock control account and
			' debited to the stock variance account, so the pair nets to zero. With COGS 80 and
			' NSCOGS 30 both rows carry 50 times the rate; equal values skip the pair.
			If Val(PbsSet.Fields("COGS").Value & "") - Val(PbsSet.Fields("NSCOGS").Value & "") <> 0 Then
				divCode = SetGLDiv(Trim(GLCTRLInfoSet.Fields("StockCtrl").Value & ""))
				If AddNewRec(GLTrnSet) = False Then Throw New Exception(errorMessage)
				scost += 1
				GLTrnSet.Fields("GLCode").Value = divCode
				GLTrnSet.Fields("DueDate").Value = PbsSet.Fields("DueDate").Value
				GLTrnSet.Fields("FromArea").Value = PbsSet.Fields("Area").Value & ""
				GLTrnSet.Fields("Date").Value = PbsSet.Fields("Date").Value
				GLTrnSet.Fields("ID").Value = "GJW" & Format(GLTrnSet.Fields("DueDate").Value, "ddMMyy")
				GLTrnSet.Fields("TrnType").Value = "GJ"
				GLTrnSet.Fields("Reference").Value = "Internal Workshop " & Trim(PbsSet.Fields("StockID").Value & "")
				GLTrnSet.Fields("Credit").Value = Val(GLTrnSet.Fields("Credit").Value & "") _
				  + (Val(PbsSet.Fields("COGS").Value & "") - Val(PbsSet.Fields("NSCOGS").Value & "")) * exrate
				GLTrnSet.Fields("GLStatus").Value = "GLC"
				GLTrnSet.Fields("ExchangeRate").Value = exrate
				GLTrnSet.Fields("Batch").Value = GLBatchNo
				GLTrnSet.Fields("TransID").Value = scost
				If UpdateRec(GLTrnSet) = False Then Throw New Exception(errorMessage)
				PostGraph(divCode, PbsSet.Fields("DueDate").Value, "Jnl", (Val(PbsSet.Fields("COGS").Value & "") - Val(PbsSet.Fields("NSCOGS").Value & "")) * exrate, 0)
				pglcode = AddGLPost(pglcode, divCode)


				' The stock variance account passes through genDivision with ID, while the stock
				' control account on the credit side does not.
				divCode = genDivision(SetGLDiv(Trim(GLCTRLInfoSet.Fields("StockVarCtrl").Value & "")), ID)


				GLTrnSet.Seek("=", "GJW" & Format(PbsSet.Fields("DueDate").Value, "ddMMyy"), divCode)
				If AddNewRec(GLTrnSet) = False Then Throw New Exception(errorMessage)
				scost += 1
				GLTrnSet.Fields("GLCode").Value = divCode
				GLTrnSet.Fields("DueDate").Value = PbsSet.Fields("DueDate").Value
				GLTrnSet.Fields("FromArea").Value = PbsSet.Fields("Area").Value & ""
				GLTrnSet.Fields("Date").Value = PbsSet.Fields("Date").Value
				GLTrnSet.Fields("ID").Value = "GJW" & Format(GLTrnSet.Fields("DueDate").Value, "ddMMyy")
				GLTrnSet.Fields("TrnType").Value = "GJ"
				GLTrnSet.Fields("Reference").Value = "Internal Workshop " & Trim(PbsSet.Fields("StockID").Value & "")
				GLTrnSet.Fields("Debit").Value = Val(GLTrnSet.Fields("Debit").Value & "") _
				  + (Val(PbsSet.Fields("COGS").Value & "") - Val(PbsSet.Fields("NSCOGS").Value & "")) * exrate
				GLTrnSet.Fields("GLStatus").Value = "GLC"
				GLTrnSet.Fields("ExchangeRate").Value = exrate
				GLTrnSet.Fields("Batch").Value = GLBatchNo
				GLTrnSet.Fields("TransID").Value = scost
				If UpdateRec(GLTrnSet) = False Then Throw New Exception(errorMessage)
				PostGraph(divCode, PbsSet.Fields("DueDate").Value, "Jnl", (Val(PbsSet.Fields("COGS").Value & "") - Val(PbsSet.Fields("NSCOGS").Value & "")) * exrate, -1)
				pglcode = AddGLPost(pglcode, divCode)

			End If

			' Runs only when the source row has a stock ID. The full Total is credited to stock
			' variance and debited to the internal workshop account, another pair that nets to
			' zero.
			If Trim(PbsSet.Fields("StockID").Value & "") > "" Then
				divCode = genDivision(SetGLDiv(Trim(GLCTRLInfoSet.Fields("StockVarCtrl").Value & "")), ID)

				If AddNewRec(GLTrnSet) = False Then Throw New Exception(errorMessage)
				scost += 1
				GLTrnSet.Fields("GLCode").Value = divCode
				GLTrnSet.Fields("DueDate").Value = PbsSet.Fields("DueDate").Value
				GLTrnSet.Fields("FromArea").Value = PbsSet.Fields("Area").Value & ""
				GLTrnSet.Fields("Date").Value = PbsSet.Fields("Date").Value
				GLTrnSet.Fields("ID").Value = "GJW" & Format(GLTrnSet.Fields("DueDate").Value, "ddMMyy")
				GLTrnSet.Fields("TrnType").Value = "GJ"
				GLTrnSet.Fields("Reference").Value = "Internal Workshop " & Trim(PbsSet.Fields("StockID").Value & "")
				GLTrnSet.Fields("Credit").Value = Val(GLTrnSet.Fields("Credit").Value & "") _
					+ Val(PbsSet.Fields("Total").Value & "") * exrate
				GLTrnSet.Fields("GLStatus").Value = "GLC"
				GLTrnSet.Fields("ExchangeRate").Value = exrate
				GLTrnSet.Fields("Batch").Value = GLBatchNo
				GLTrnSet.Fields("TransID").Value = scost
				If UpdateRec(GLTrnSet) = False Then Throw New Exception(errorMessage)
				PostGraph(divCode, PbsSet.Fields("DueDate").Value, "Jnl", Val(PbsSet.Fields("Total").Value & "") * exrate, 0)
				pglcode = AddGLPost(pglcode, divCode)

				divCode = SetGLDiv(Trim(GLCTRLInfoSet.Fields("WInternalCtrl").Value & ""))
				' An empty result for WInternalCtrl falls back to the labour control account
				' before the division is applied.
				If divCode = "" Then divCode = SetGLDiv(Trim(GLCTRLInfoSet.Fields("LabourCtrl").Value & ""))
				divCode = genDivision(divCode, ID)
				GLTrnSet.Seek("=", "GJW" & Format(PbsSet.Fields("DueDate").Value, "ddMMyy"), divCode)
				If AddNewRec(GLTrnSet) = False Then Throw New Exception(errorMessage)
				scost += 1
				GLTrnSet.Fields("GLCode").Value = divCode
				GLTrnSet.Fields("DueDate").Value = PbsSet.Fields("DueDate").Value
				GLTrnSet.Fields("FromArea").Value = PbsSet.Fields("Area").Value & ""
				GLTrnSet.Fields("Date").Value = PbsSet.Fields("Date").Value
				GLTrnSet.Fields("ID").Value = "GJW" & Format(GLTrnSet.Fields("DueDate").Value, "ddMMyy")
				GLTrnSet.Fields("TrnType").Value = "GJ"
				GLTrnSet.Fields("Reference").Value = "Internal Workshop " & Trim(PbsSet.Fields("StockID").Value & "")
				GLTrnSet.Fields("Debit").Value = Val(GLTrnSet.Fields("Debit").Value & "") _
				  + Val(PbsSet.Fields("Total").Value & "") * exrate
				GLTrnSet.Fields("GLStatus").Value = "GLC"
				GLTrnSet.Fields("ExchangeRate").Value = exrate
				GLTrnSet.Fields("Batch").Value = GLBatchNo
				GLTrnSet.Fields("TransID").Value = scost
				If UpdateRec(GLTrnSet) = False Then Throw New Exception(errorMessage)
				PostGraph(divCode, PbsSet.Fields("DueDate").Value, "Jnl", Val(PbsSet.Fields("Total").Value & "") * exrate, -1)
				pglcode = AddGLPost(pglcode, divCode)
			End If
			' The source row is stamped with the posting date, status and batch inside the same
			' transaction, so it shows as posted only if all GL rows commit with it.
			If EditRec(PbsSet) = False Then Throw New Exception(errorMessage)
			PbsSet.Fields("GLPosted").Value = PBSDateDT
			PbsSet.Fields("GLStatus").Value = "GLC"
			PbsSet.Fields("GLBatch").Value = GLBatchNo
			If UpdateRec(PbsSet) = False Then Throw New Exception(errorMessage)

			' The flag is cleared once the commit succeeds. If GLBalance throws after this, the catch
			' block logs the error and returns "!" without a rollback, and the committed posting
			' stays in place.
			DBEngine.CommitTrans()
			DBBeginTrans = False
			' GLBalance runs after the commit, so the account list built by AddGLPost reaches it
			' only for a posting already saved, and only when a transaction id was passed.
			If trnid > "" Then
				incompleteGL = False
				' The posting is flagged as incomplete when the month or year of the posting date
				' differs from that of the due date.
				If Month(PBSDateDT) <> Month(PbsSet.Fields("DueDate").Value) Or Year(PBSDateDT) <> Year(PbsSet.Fields("DueDate").Value) Then incompleteGL = True
				GLBalance(dbLocation, pglcode, incompleteGL)
			End If
			IEInternalUpdate = "Success"

		Catch ex As Exception
			' Errors are logged with the class and method name. The rollback runs only while the
			' transaction flag is still raised, and the caller receives "!" followed by the
			' message instead of "Success".
			PBS.LogError(Me.GetType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod.Name, ex.Message)
			If DBBeginTrans = True Then DBEngine.Rollback()
			errorMessage = ex.Message
			Return "!" & errorMessage
		End Try

	End Function


End Class
