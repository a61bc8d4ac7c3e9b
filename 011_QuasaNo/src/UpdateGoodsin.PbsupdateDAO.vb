' Records one goods-in purchase for a supplier in PbsSet and, unless it is a delivery docket, a
' matching payment row in InvPmtSet. The supplier is looked up first and a delivered back order is
' deleted if needed. The method then either edits the record named by UID or adds a new one, and
' fills its fields from row 1 of pbsO and the supplier, business and info recordsets. Items,
' NSCogs, NegVariance and TotalFloorPlanCost are only read here, so they hold whatever the class
' set before the call. Any failure is thrown, logged and reported by returning False with
' errorMessage set.
Option Strict Off
Imports Microsoft.Office.Core
Imports System.Reflection

Partial Friend Class UpdateGoodsin
	
	'-----------------------------------------------------------------------------
	' Variables for keeping information between invocations of individual methods.
	Private Items As Integer
	''' <summary>
	''' Non-stock cost of goods, copied into the record's NSCOGS field.
	''' </summary>
	Private NSCogs As Double
	''' <summary>
	''' Set to the new record's Id once that Id has been built.
	''' </summary>
	Private PostingID As String
	''' <summary>
	''' Written to OtherCost, but only when the business does not re-cost items.
	''' </summary>
	Private NegVariance As Double
	''' <summary>
	''' Copied unchanged into the record's FloorPlanCost field.
	''' </summary>
	Private TotalFloorPlanCost As Double
	'-----------------------------------------------------------------------------
	' Update Purchases
	'-----------------------------------------------------------------------------
	Private Function PbsupdateDAO() As Boolean
		
		Try
			' Seek uses whatever index Suppset already has, and an unknown supplier ends the whole
			' update with an error.
			Suppset.Seek("=", SupplierCode)
			If Suppset.NoMatch Then
				Throw New Exception("Error PbsUpdate Supplier: " & SupplierCode & " not Found")
			End If
			' A supplier whose non-blank GL code equals the floor-plan stock control account is
			' treated as internal, and this decides Internal, Paid and Unpaid later on.
			If Trim(Suppset.Fields("GLCode").Value & "") > "" And Trim(Suppset.Fields("GLCode").Value & "") = Trim(GLInfoset.Fields("FloorPlanStockCtrl").Value & "") Then
				DontUpdateSupplier = True
			End If
			
			' ****** del rec if on PBO ******
			If Recall = "E" And BackOrders = 0 Then
				' On recall "E" with no back orders left, the back-order row keyed "SO" plus the
				' trimmed order number is removed; order " 1234 " seeks "SO1234", and no match is
				' ignored.
				If Trim(PBS.getO(pbsO, 1, "OrderNo")) > "" Then ' del pbo delivered
					PboSet.Index = "ID"
					PboSet.Seek("=", "SO" & Trim(PBS.getO(pbsO, 1, "OrderNo")))
					If Not PboSet.NoMatch Then
						If DeleteRec(PboSet) = False Then
							Throw New Exception("Error PbsUpdate " & PBS.errorMessage)
						End If
					End If
				End If
			End If
			
			' ******  get rec ******
			If Recall = "R" And Val(PBS.getO(pbsO, 1, "UID")) > 0 Then 
				' Recall "R" with a UID whose Val is above 0 edits that record, and a missing one
				' is an error; a blank or zero UID always adds a new record.
				PbsSet.Index = "UID"
				PbsSet.Seek("=", Trim(PBS.getO(pbsO, 1, "UID")))
				If Not PbsSet.NoMatch Then 
					If EditRec(PbsSet) = False Then
						Throw New Exception("!Error PbsUpdate " & PBS.errorMessage)
					End If
					If _PostingUID > 0 Then
						
					End If
				Else 
					Throw New Exception("Error PbsUpdate - Del Dkt with UID " & Trim(PBS.getO(pbsO, 1, "UID")) & " not found...")
				End If
			Else
				If AddNewRec(PbsSet) = False Then
					Throw New Exception("!Error PbsUpdate " & PBS.errorMessage)
				End If
			End If
			
			' **** update record ****
			PbsSet.Fields("SuppCode").Value = SupplierCode
			' BillTo takes the last non-blank of three sources: the supplier code, then the
			' supplier's BillTo, then the order's BillTo.
			PbsSet.Fields("BillTo").Value = SupplierCode
			If Trim((Suppset.Fields("BillTo").Value & "")) > "" Then
				PbsSet.Fields("Billto").Value = Trim(Suppset.Fields("BillTo").Value & "")
			End If
			If Trim(PBS.getO(pbsO, 1, "BillTo")) > "" Then
				' Mid from 1 to the field's Size cuts input to the column width, so a 40-character
				' value in a 30-character field keeps its first 30.
				PbsSet.Fields("BillTo").Value = Mid(Trim(PBS.getO(pbsO, 1, "BillTo")), 1, PbsSet.Fields("BillTo").Size)
			End If
			If Trim(PBS.getO(pbsO, 1, "Name")) > "" Then
				PbsSet.Fields("Name").Value = Mid(Trim(PBS.getO(pbsO, 1, "Name")), 1, PbsSet.Fields("Name").Size)
			End If
			If Trim(PBS.getO(pbsO, 1, "Address1")) > "" Then
				PbsSet.Fields("Address1").Value = Mid(Trim(PBS.getO(pbsO, 1, "Address1")), 1, PbsSet.Fields("Address1").Size)
			End If
			If Trim(PBS.getO(pbsO, 1, "Address2")) > "" Then
				PbsSet.Fields("Address2").Value = Mid(Trim(PBS.getO(pbsO, 1, "Address2")), 1, PbsSet.Fields("Address2").Size)
			End If
			If Trim(PBS.getO(pbsO, 1, "Address3")) > "" Then
				PbsSet.Fields("Address3").Value = Mid(Trim(PBS.getO(pbsO, 1, "Address3")), 1, PbsSet.Fields("Address3").Size)
			End If
			If Trim(PBS.getO(pbsO, 1, "OrderNo")) > "" Then 
				PbsSet.Fields("OrderNo").Value = Mid(Trim(PBS.getO(pbsO, 1, "OrderNo")), 1, PbsSet.Fields("OrderNo").Size)
			End If
			If Trim(PBS.getO(pbsO, 1, "InvNo")) > "" Then 
				PbsSet.Fields("InvNo").Value = Mid(Trim(PBS.getO(pbsO, 1, "InvNo")), 1, PbsSet.Fields("InvNo").Size)
			End If
			If Trim(PBS.getO(pbsO, 1, "EnterBy")) > "" Then 
				PbsSet.Fields("EnterBy").Value = Mid(Trim(PBS.getO(pbsO, 1, "EnterBy")), 1, PbsSet.Fields("EnterBy").Size)
			End If
			If Trim(PBS.getO(pbsO, 1, "GLCode")) > "" Then 
				PbsSet.Fields("GLCode").Value = Mid(Trim(PBS.getO(pbsO, 1, "GLCode")), 1, PbsSet.Fields("GLCode").Size)
			End If
			If Trim(PBS.getO(pbsO, 1, "SOReference")) > "" Then 
				PbsSet.Fields("Reference").Value = Mid(Trim(PBS.getO(pbsO, 1, "SOReference")), 1, PbsSet.Fields("Reference").Size)
			End If
			If Trim(PBS.getO(pbsO, 1, "BatchID")) > "" Then
				PbsSet.Fields("BatchID").Value = Left(Trim(PBS.getO(pbsO, 1, "BatchID")), PbsSet.Fields("BatchID").Size)
			End If
			
			PbsSet.Fields("DueDate").Value = DueDateDT.ToString("dd/MMM/yyyy")
			' Str puts a leading space before a positive number, which Trim removes, so batch 57
			' gives "GI57".
			PbsSet.Fields("ID").Value = "GI" & Trim(Str(recBatchNo))
			
			PostingID = PbsSet.Fields("Id").Value
			_TransactionID = PbsSet.Fields("Id").Value
			PbsSet.Fields("Trntype").Value = "GI"
			PbsSet.Fields("SubTotal").Value = Val(PBS.getO(pbsO, 1, "SubTotal"))
			PbsSet.Fields("NSCOGS").Value = NSCogs
			PbsSet.Fields("Freight").Value = Val(PBS.getO(pbsO, 1, "Freight"))
			PbsSet.Fields("SalesTax").Value = Val(PBS.getO(pbsO, 1, "SalesTax"))
			PbsSet.Fields("GST").Value = 0
			PbsSet.Fields("GST").Value = Val(PBS.getO(pbsO, 1, "SalesTax"))
			PbsSet.Fields("Total").Value = Val(PBS.getO(pbsO, 1, "Total"))
			
			PbsSet.Fields("NoGL").Value = False
			' A supplier with GL that is not internal owes the full total as Unpaid; otherwise the
			' total is booked as Paid and the record is marked NoGL.
			If Suppset.Fields("NoGL").Value = False And Not DontUpdateSupplier Then 'Stock
				PbsSet.Fields("Unpaid").Value = Val(PBS.getO(pbsO, 1, "Total"))
				PbsSet.Fields("Paid").Value = 0
				PbsSet.Fields("Internal").Value = False
			Else
				PbsSet.Fields("Unpaid").Value = 0
				PbsSet.Fields("Paid").Value = Val(PBS.getO(pbsO, 1, "Total"))
				PbsSet.Fields("NoGL").Value = True
			End If
			
			' Kit manufacturing and delivery dockets zero the money fields, but SalesTax and GST
			' keep the values set above.
			If KitMfg = 1 Or DelDocket = 1 Then 'KitMfg or Del Dkt
				PbsSet.Fields("SubTotal").Value = 0
				PbsSet.Fields("Freight").Value = 0
				PbsSet.Fields("Total").Value = 0
				
				PbsSet.Fields("Paid").Value = 0
				PbsSet.Fields("Unpaid").Value = 0
			End If
			If DontUpdateSupplier Then 
				PbsSet.Fields("Internal").Value = True
			End If
			PbsSet.Fields("FloorPlanCost").Value = TotalFloorPlanCost
			
			PbsSet.Fields("date").Value = PBSDateDT.ToString("dd/MMM/yyyy")
			PbsSet.Fields("Items").Value = Items
			PbsSet.Fields("Pbstime").Value = Now()
			PbsSet.Fields("DueDate").Value = DueDateDT.ToString("dd/MMM/yyyy")
			If Trim((Suppset.Fields("Phone").Value & "")) > "" Then 
				' Supplier phone, fax and account go into DelAd1 to DelAd3, cut to the field width
				' but not trimmed first.
				PbsSet.Fields("DelAd1").Value = Mid(Suppset.Fields("Phone").Value & "", 1, PbsSet.Fields("DelAd1").Size)
			End If
			If Trim((Suppset.Fields("Fax").Value & "")) > "" Then 
				PbsSet.Fields("DelAd2").Value = Mid(Suppset.Fields("Fax").Value & "", 1, PbsSet.Fields("DelAd2").Size)
			End If
			If Trim((Suppset.Fields("Account").Value & "")) > "" Then 
				PbsSet.Fields("DelAd3").Value = Mid(Suppset.Fields("Account").Value & "", 1, PbsSet.Fields("DelAd3").Size)
			End If
			PbsSet.Fields("BatchNo").Value = recBatchNo
			If Trim(PBS.getO(pbsO, 1, "GLCode")) > "" Then 
				PbsSet.Fields("GLCode").Value = Mid(PBS.getO(pbsO, 1, "GLCode"), 1, PbsSet.Fields("GLCode").Size)
			End If
			If Trim(PBSUser) > "" Then 
				PbsSet.Fields("UserID").Value = Mid(PBSUser, 1, PbsSet.Fields("UserID").Size)
			End If
			PbsSet.Fields("DontPost").Value = False
			PbsSet.Fields("Suspended").Value = False
			If Businfoset.Fields("ReCostItem").Value = False Then
				PbsSet.Fields("OtherCost").Value = NegVariance
			End If
			
			' The "DEL DKT" test is an exact, untrimmed match, so " DEL DKT" would not suspend the
			' record.
			If Suppset.Fields("nogl").Value = True Or Suppset.Fields("KitMfg").Value = True Or PBS.getO(pbsO, 1, "InvNo") = "DEL DKT" Then
				PbsSet.Fields("DontPost").Value = True
				PbsSet.Fields("filestatus").Value = "Y"
				PbsSet.Fields("Suspended").Value = True
				
			End If
			
			
			' For a kit-manufacturing supplier that has GL, both this block and the one above
			' apply, giving a suspended record that is still marked GLStatus "PBS".
			If Infoset.Fields("GLYN").Value = True And Suppset.Fields("NoGL").Value = False And Not (PBS.getO(pbsO, 1, "InvNo") = "DEL DKT") Then
				PbsSet.Fields("GLStatus").Value = "PBS"
				PbsSet.Fields("filestatus").Value = "Y"
			End If
			PbsSet.Fields("EnteredFrom").Value = "GI"
			PbsSet.Fields("Source").Value = "v12"
			' A non-empty Reference from the order replaces the SOReference value written earlier.
			If PBS.getO(pbsO, 1, "Reference") > "" Then PbsSet.Fields("Reference").Value = PBS.getO(pbsO, 1, "Reference")
			
			' A consignment puts the list in Area and the warehouse in Arrival; otherwise the
			' warehouse goes in Area.
			If CsgnYN Then
				If CsgnList > "" Then PbsSet.Fields("Area").Value = CsgnList
				If CsgnWH > "" Then PbsSet.Fields("Arrival").Value = CsgnWH
			Else 
				If CsgnWH > "" Then PbsSet.Fields("Area").Value = CsgnWH
			End If
			
			PbsSet.Fields("GLUpdateStock").Value = True
			
			If PBS.fnTrue(PBS.getO(pbsO, 1, "PriorPeriodGI")) Then
				PbsSet.Fields("Reason").Value = "PriorPeriodGI"
			End If
			
			' The purchase record is saved before the payment row is started, so a failure here
			' means no payment row is written.
			If UpdateRec(PbsSet) = False Then 
				Throw New Exception("Error PbsUpdate " & PBS.errorMessage)
			End If
			
			' The payment row picks CustSupp in the same order as BillTo above, and its Reference
			' joins "GI", the supplier code, "-" and the invoice number, so supplier ABC with
			' invoice 991 gives "GIABC-991".
			If DelDocket = 0 Then 
				' inv payment set
				If AddNewRec(InvPmtSet) = False Then
					Throw New Exception("Error PbsUpdate " & PBS.errorMessage)
				End If
				InvPmtSet.Fields("TrnDate").Value = DueDateDT.ToString("dd/MMM/yyyy")
				InvPmtSet.Fields("ApplyDate").Value = DueDateDT.ToString("dd/MMM/yyyy")
				InvPmtSet.Fields("CustSupp").Value = Trim(Suppset.Fields("SuppCode").Value & "")
				If Trim((Suppset.Fields("BillTo").Value & "")) > "" Then
					InvPmtSet.Fields("CustSupp").Value = Trim(Suppset.Fields("BillTo").Value & "")
				End If
				If Trim(PBS.getO(pbsO, 1, "BillTo")) > "" Then InvPmtSet.Fields("CustSupp").Value = PBS.getO(pbsO, 1, "BillTo")
				If Trim(PBS.getO(pbsO, 1, "InvNo")) > "" Then 
					InvPmtSet.Fields("Reference").Value = Mid("GI" & SupplierCode & "-" & Trim(PBS.getO(pbsO, 1, "InvNo")), 1, InvPmtSet.Fields("Reference").Size)
				End If
				InvPmtSet.Fields("Amount").Value = Val(PBS.getO(pbsO, 1, "Total"))
				If Trim(PBS.getO(pbsO, 1, "InvNo")) > "" Then 
					InvPmtSet.Fields("Invno").Value = Mid(Trim(PBS.getO(pbsO, 1, "InvNo")), 1, InvPmtSet.Fields("Invno").Size)
				End If
				InvPmtSet.Fields("GST").Value = Val(PBS.getO(pbsO, 1, "SalesTax"))
				InvPmtSet.Fields("Batch").Value = recBatchNo
				If Trim(PBS.getO(pbsO, 1, "GLCode")) > "" Then InvPmtSet.Fields("GLCode").Value = PBS.getO(pbsO, 1, "GLCode")
				
				' end inv payment set
				If UpdateRec(InvPmtSet) = False Then 
					Throw New Exception("Error PbsUpdate " & PBS.errorMessage)
				End If
			End If ' end if no delivery docket
			
			Return True
		Catch ex As Exception
			' Every error thrown above ends here and is logged with the class and method name; the
			' caller only sees False and errorMessage.
			LogError(Me.GetType.Name & " : " & MethodBase.GetCurrentMethod.Name, ex.Message)
			errorMessage = ex.Message
			Return False
		End Try
		
	End Function
	
End Class
