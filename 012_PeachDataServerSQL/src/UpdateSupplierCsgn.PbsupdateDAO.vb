' Writes one "SC" transaction row to PbsSet from the first row of pbsO and the supplier row found
' in Suppset, then, when DelDocket is 0, adds a matching row to InvPmtSet. It first finds the
' supplier. For Recall "E" with no back orders it deletes a related PboSet row. It then edits the
' PbsSet row named by a positive UID when Recall is "R", or otherwise adds a new row. The inputs
' come from class fields, and errorMessage is shared with the DeleteRec, EditRec, AddNewRec and
' UpdateRec helpers.
Imports Microsoft.Office.Interop.Access.Dao

Partial Class UpdateSupplierCsgn
    'file
    'dsets

    'sets

    'args

    Private Function PbsupdateDAO() As Boolean

        ' Any thrown error goes to the Catch and the function returns False. A PbsSet row already
        ' saved by UpdateRec stays saved if the later InvPmtSet step fails.
        Try

            ' Seek uses whatever Index Suppset already has. On a match the supplier becomes the
            ' current record, and its BillTo, Phone, Fax, Account, nogl and KitMfg fields are read
            ' below.
            Suppset.Seek("=", SupplierCode)

            If Suppset.NoMatch Then
                Throw New Exception("Error PbsUpdate Supplier: " & SupplierCode & " not Found")
            End If

            'If Recall like a del dkt - delete previous related docket invoices
            If Recall = "E" And BackOrders = 0 Then
                ' Trim(x) > "" is the non-blank test used throughout: any non-empty string
                ' compares greater than "".
                If Trim(getO(pbsO, 1, "OrderNo")) > "" Then
                    PboSet.Index = "ID"
                    ' The key is "SO" plus the trimmed order number, so OrderNo " 123 " seeks
                    ' "SO123" on PboSet's ID index.
                    PboSet.Seek("=", "SO" & Trim(getO(pbsO, 1, "OrderNo")))
                    If PboSet.NoMatch = False Then
                        If DeleteRec(PboSet) = False Then Throw New Exception("Error PbsUpdate " & errorMessage)
                    End If
                End If
            End If

            'If Recall like updating a deldkt, get ID of exisiting deldkt
            If Recall = "R" And Val(getO(pbsO, 1, "UID")) > 0 Then
                ' Val gives 0 for a blank or non-numeric UID, so such input falls through to the
                ' insert branch.
                PbsSet.Index = "UID"
                PbsSet.Seek("=", Trim(getO(pbsO, 1, "UID")))
                If PbsSet.NoMatch = False Then
                    If EditRec(PbsSet) = False Then Throw New Exception("!Error PbsUpdate " & errorMessage)

                    If _PostingUID > 0 Then
                    End If

                Else
                    ' A positive UID with no matching row is treated as an error rather than
                    ' turned into a new row.
                    Throw New Exception("Error PbsUpdate - Del Dkt with UID " & Trim(getO(pbsO, 1, "UID")) & " not found...")
                End If
            Else
                ' Every case other than Recall "R" with a positive UID inserts, including Recall
                ' "E".
                If AddNewRec(PbsSet) = False Then Throw New Exception("!Error PbsUpdate " & errorMessage)
            End If

            ' BillTo is set three times and the last non-blank value wins. The order is supplier
            ' code, then the supplier's BillTo, then the input BillTo.
            PbsSet.Fields("SuppCode").Value = SupplierCode
            PbsSet.Fields("BillTo").Value = SupplierCode


            'Update record
            If Trim(Suppset.Fields("BillTo").Value & "") > "" Then PbsSet.Fields("Billto").Value = Trim(Suppset.Fields("BillTo").Value & "")

            ' Mid(s, 1, Size) cuts text to the column size, so a 40-character name in a
            ' 30-character field keeps its first 30. Blank inputs skip the write, so an edited row
            ' keeps its old value there.
            If Trim(getO(pbsO, 1, "BillTo")) > "" Then PbsSet.Fields("BillTo").Value = Mid((Trim(getO(pbsO, 1, "BillTo"))), 1, PbsSet.Fields("BillTo").Size)
            If Trim(getO(pbsO, 1, "Name")) > "" Then PbsSet.Fields("Name").Value = Mid((Trim(getO(pbsO, 1, "Name"))), 1, PbsSet.Fields("Name").Size)
            If Trim(getO(pbsO, 1, "Address1")) > "" Then PbsSet.Fields("Address1").Value = Mid((Trim(getO(pbsO, 1, "Address1"))), 1, PbsSet.Fields("Address1").Size)
            If Trim(getO(pbsO, 1, "Address2")) > "" Then PbsSet.Fields("Address2").Value = Mid((Trim(getO(pbsO, 1, "Address2"))), 1, PbsSet.Fields("Address2").Size)
            If Trim(getO(pbsO, 1, "Address3")) > "" Then PbsSet.Fields("Address3").Value = Mid((Trim(getO(pbsO, 1, "Address3"))), 1, PbsSet.Fields("Address3").Size)
            If Trim(getO(pbsO, 1, "OrderNo")) > "" Then PbsSet.Fields("OrderNo").Value = Mid((Trim(getO(pbsO, 1, "OrderNo"))), 1, PbsSet.Fields("OrderNo").Size)
            If Trim(getO(pbsO, 1, "InvNo")) > "" Then PbsSet.Fields("InvNo").Value = Mid((Trim(getO(pbsO, 1, "InvNo"))), 1, PbsSet.Fields("InvNo").Size)
            If Trim(getO(pbsO, 1, "EnterBy")) > "" Then PbsSet.Fields("EnterBy").Value = Mid((Trim(getO(pbsO, 1, "EnterBy"))), 1, PbsSet.Fields("EnterBy").Size)
            If Trim(getO(pbsO, 1, "GLCode")) > "" Then PbsSet.Fields("GLCode").Value = Mid((Trim(getO(pbsO, 1, "GLCode"))), 1, PbsSet.Fields("GLCode").Size)
            If Trim(getO(pbsO, 1, "SOReference")) > "" Then PbsSet.Fields("Reference").Value = Mid((Trim(getO(pbsO, 1, "SOReference"))), 1, PbsSet.Fields("Reference").Size)
            ' Left(s, Size) truncates the same way as Mid(s, 1, Size) above.
            If Trim(getO(pbsO, 1, "BatchID")) > "" Then PbsSet.Fields("BatchID").Value = Left(Trim(getO(pbsO, 1, "BatchID")), PbsSet.Fields("BatchID").Size)
            If Trim(getO(pbsO, 1, "Courier")) > "" Then PbsSet.Fields("Courier").Value = Left(Trim(getO(pbsO, 1, "Courier")), PbsSet.Fields("Courier").Size)
            If Trim(getO(pbsO, 1, "ConNote")) > "" Then PbsSet.Fields("ConNote").Value = Left(Trim(getO(pbsO, 1, "ConNote")), PbsSet.Fields("ConNote").Size)
            If Trim(getO(pbsO, 1, "Cartons")) > "" Then PbsSet.Fields("Cartons").Value = Left(Trim(getO(pbsO, 1, "Cartons")), PbsSet.Fields("Cartons").Size)
            If Trim(getO(pbsO, 1, "Weight")) > "" Then PbsSet.Fields("Weight").Value = Left(Trim(getO(pbsO, 1, "Weight")), PbsSet.Fields("Weight").Size)
            If Trim(getO(pbsO, 1, "InvoicedBy")) > "" Then PbsSet.Fields("InvoicedBy").Value = Left(Trim(getO(pbsO, 1, "InvoicedBy")), PbsSet.Fields("InvoicedBy").Size)
            If Trim(getO(pbsO, 1, "PackedBy")) > "" Then PbsSet.Fields("PackedBy").Value = Left(Trim(getO(pbsO, 1, "PackedBy")), PbsSet.Fields("PackedBy").Size)
            If Trim(getO(pbsO, 1, "CheckedBy")) > "" Then PbsSet.Fields("CheckedBy").Value = Left(Trim(getO(pbsO, 1, "CheckedBy")), PbsSet.Fields("CheckedBy").Size)

            PbsSet.Fields("DueDate").Value = DueDateDT.ToString("dd/MMM/yyyy")

            'Standard Supplier Invoice type set fields
            PbsSet.Fields("ID").Value = "SC" & Trim(Str(recBatchNo))
            PostingID = PbsSet.Fields("Id").Value
            _TransactionID = PbsSet.Fields("Id").Value
            PbsSet.Fields("Trntype").Value = "SC"

            ' Val turns a blank or non-numeric amount into 0.
            PbsSet.Fields("SubTotal").Value = Val(getO(pbsO, 1, "SubTotal"))
            PbsSet.Fields("NSCOGS").Value = NSCogs

            PbsSet.Fields("Freight").Value = Val(getO(pbsO, 1, "Freight"))
            PbsSet.Fields("SalesTax").Value = Val(getO(pbsO, 1, "SalesTax"))
            PbsSet.Fields("GST").Value = 0
            ' GST ends equal to SalesTax; the 0 written just before is always replaced.
            PbsSet.Fields("GST").Value = Val(getO(pbsO, 1, "SalesTax"))
            PbsSet.Fields("Total").Value = Val(getO(pbsO, 1, "Total"))

            'Default Creditor is No GL Account
            PbsSet.Fields("NoGL").Value = False
            ' Unpaid 0 and Paid equal to Total store the row as fully paid. NoGL ends True
            ' whatever the earlier write.
            PbsSet.Fields("Unpaid").Value = 0
            PbsSet.Fields("Paid").Value = Val(getO(pbsO, 1, "Total"))
            PbsSet.Fields("NoGL").Value = True

            ' Internal is only ever set to True here. When DontUpdateSupplier is False, an edited
            ' row keeps its previous Internal value.
            If DontUpdateSupplier Then PbsSet.Fields("Internal").Value = True

            PbsSet.Fields("date").Value = PBSDateDT.ToString("dd/MMM/yyyy")
            PbsSet.Fields("Pbstime").Value = Now
            ' DueDate gets the same value written earlier.
            PbsSet.Fields("DueDate").Value = DueDateDT.ToString("dd/MMM/yyyy")


            ' Supplier Phone, Fax and Account go to DelAd1 to DelAd3 untrimmed, cut only to the
            ' column size.
            If Trim(Suppset.Fields("Phone").Value & "") > "" Then PbsSet.Fields("DelAd1").Value = Mid((Suppset.Fields("Phone").Value & ""), 1, PbsSet.Fields("DelAd1").Size)
            If Trim(Suppset.Fields("Fax").Value & "") > "" Then PbsSet.Fields("DelAd2").Value = Mid((Suppset.Fields("Fax").Value & ""), 1, PbsSet.Fields("DelAd2").Size)
            If Trim(Suppset.Fields("Account").Value & "") > "" Then PbsSet.Fields("DelAd3").Value = Mid((Suppset.Fields("Account").Value & ""), 1, PbsSet.Fields("DelAd3").Size)

            'Standard Supplier Docket type set fields
            PbsSet.Fields("BatchNo").Value = recBatchNo
            ' This rewrites GLCode without trimming, so surrounding spaces from the input replace
            ' the trimmed value written earlier.
            If Trim(getO(pbsO, 1, "GLCode")) > "" Then PbsSet.Fields("GLCode").Value = Mid(getO(pbsO, 1, "GLCode"), 1, PbsSet.Fields("GLCode").Size)
            If Trim(PBSUser) > "" Then PbsSet.Fields("UserID").Value = Mid(PBSUser, 1, PbsSet.Fields("UserID").Size)
            PbsSet.Fields("DontPost").Value = False
            PbsSet.Fields("Suspended").Value = False
            PbsSet.Fields("OtherCost").Value = NegVariance

            ' The InvNo test is an exact match on "DEL DKT", with no trimming or case folding.
            If Suppset.Fields("nogl").Value = True Or Suppset.Fields("KitMfg").Value = True Or getO(pbsO, 1, "InvNo") = "DEL DKT" Then
                PbsSet.Fields("DontPost").Value = True
                PbsSet.Fields("filestatus").Value = "Y"
                PbsSet.Fields("Suspended").Value = True
            End If

            ' filestatus is "Y" on every path, not only the suspended one.
            PbsSet.Fields("filestatus").Value = "Y"


            PbsSet.Fields("EnteredFrom").Value = "SC"
            PbsSet.Fields("Source").Value = "v12"
            ' A non-blank Reference replaces the SOReference value written earlier, and it is not
            ' truncated.
            If getO(pbsO, 1, "Reference") > "" Then PbsSet.Fields("Reference").Value = getO(pbsO, 1, "Reference")

            ' With CsgnYN, Area takes CsgnList and Arrival takes CsgnWH. Otherwise CsgnWH goes to
            ' Area. Blank values leave the fields untouched.
            If CsgnYN Then
                If CsgnList > "" Then PbsSet.Fields("Area").Value = CsgnList
                If CsgnWH > "" Then PbsSet.Fields("Arrival").Value = CsgnWH
            Else
                If CsgnWH > "" Then PbsSet.Fields("Area").Value = CsgnWH
            End If

            PbsSet.Fields("GLUpdateStock").Value = True

            'if Priorperiodgi then add to reason field so as not to be posted
            If fnTrue(getO(pbsO, 1, "PriorPeriodGI")) Then PbsSet.Fields("Reason").Value = "PriorPeriodGI"

            ' The PbsSet row is committed here, before any payment row is created.
            If UpdateRec(PbsSet) = False Then Throw New Exception("Error PbsUpdate " & errorMessage)


            'Only create and apply payment if delivery docket is NOT ticked off
            If DelDocket = 0 Then

                If AddNewRec(InvPmtSet) = False Then Throw New Exception("Error PbsUpdate " & errorMessage)
                InvPmtSet.Fields("TrnDate").Value = DueDateDT.ToString("dd/MMM/yyyy")
                InvPmtSet.Fields("ApplyDate").Value = DueDateDT.ToString("dd/MMM/yyyy")
                InvPmtSet.Fields("CustSupp").Value = Trim(Suppset.Fields("SuppCode").Value & "")
                ' CustSupp follows the same last-non-blank-wins order as BillTo above, except that
                ' the input BillTo is stored untrimmed.
                If Trim(Suppset.Fields("BillTo").Value & "") > "" Then InvPmtSet.Fields("CustSupp").Value = Trim(Suppset.Fields("BillTo").Value & "")

                If Trim(getO(pbsO, 1, "BillTo")) > "" Then InvPmtSet.Fields("CustSupp").Value = getO(pbsO, 1, "BillTo")
                ' With SupplierCode "ABC" and InvNo "991", Reference becomes "SCABC-991", cut to
                ' the column size. A blank InvNo leaves Reference unset.
                If Trim(getO(pbsO, 1, "InvNo")) > "" Then InvPmtSet.Fields("Reference").Value = Mid("SC" & SupplierCode & "-" & Trim(getO(pbsO, 1, "InvNo")), 1, InvPmtSet.Fields("Reference").Size)
                InvPmtSet.Fields("Amount").Value = Val(getO(pbsO, 1, "Total"))

                If Trim(getO(pbsO, 1, "InvNo")) > "" Then InvPmtSet.Fields("Invno").Value = Mid(Trim(getO(pbsO, 1, "InvNo")), 1, InvPmtSet.Fields("Invno").Size)

                InvPmtSet.Fields("GST").Value = Val(getO(pbsO, 1, "SalesTax"))
                InvPmtSet.Fields("Batch").Value = recBatchNo

                If Trim(getO(pbsO, 1, "GLCode")) > "" Then InvPmtSet.Fields("GLCode").Value = getO(pbsO, 1, "GLCode")

                If UpdateRec(InvPmtSet) = False Then Throw New Exception("Error PbsUpdate " & errorMessage)
            End If


            Return True

        Catch ex As Exception
            ' The log entry names the runtime class and this method. errorMessage carries the
            ' message back to the caller alongside the False result.
            LogError(Me.GetType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod.Name, ex.Message)
            errorMessage = ex.Message
            Return False
        End Try

    End Function

End Class
