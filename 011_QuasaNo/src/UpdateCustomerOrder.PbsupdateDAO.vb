' Builds one customer order or quotation record from the header row of pbsO and the line rows of
' stkO. First it totals each line's net amount into one of eight tax-code buckets. Then it
' positions PboSet, either on an existing record for a recall or on a new one, and makes sure
' Custset is on the customer's record. It then copies header values, the computed tax split,
' class-level totals and customer details into PboSet and saves it with UpdateRec. EditRec or
' AddNewRec must run before any field is assigned and UpdateRec after all of them; failures return
' False with errorMessage set.
Imports System.Reflection

Partial Friend Class UpdateCustomerOrder


    ''' <summary>
    ''' Returns True only after UpdateRec succeeds. A missing recalled ID or customer returns False
    ''' directly without logging, while every thrown error is logged by the Catch block.
    ''' </summary>
    Private Function PbsupdateDAO() As Boolean

        Try

            Dim Sg As Integer

            ' One running net total per tax code A to H, filled by the loop below and written to
            ' TaxA..TaxH near the end.
            Dim TotalTaxA As Double = 0
            Dim TotalTaxB As Double = 0
            Dim TotalTaxC As Double = 0
            Dim TotalTaxD As Double = 0
            Dim TotalTaxE As Double = 0
            Dim TotalTaxF As Double = 0
            Dim TotalTaxG As Double = 0
            Dim TotalTaxH As Double = 0

            Dim TaxType As String
            ' Starts at index 1, so stkO(0) is never totalled; with a length of 0 or 1 the loop
            ' body does not run and all eight totals stay 0.
            For Sg = 1 To stkO.Length - 1
                ' calculate Goods and time specific tax 
                TaxType = Trim(getO(stkO, Sg, "TaxCode"))
                ' Val reads the leading number and ignores the rest, so "12.50x" gives 12.5 and
                ' non-numeric or blank text gives 0.
                Dim Lineamount As Double = Val(getO(Me.stkO, Sg, "Nett"))
                ' Codes sorting outside "A".."H" go to bucket G; for example a blank code ("" <
                ' "A") or "Z" is added to TotalTaxG.
                If TaxType < "A" Or TaxType > "H" Then
                    TaxType = "G"
                End If

                If TaxType = "A" Then
                    TotalTaxA = TotalTaxA + Lineamount
                End If
                If TaxType = "B" Then
                    TotalTaxB = TotalTaxB + Lineamount
                End If
                If TaxType = "C" Then
                    TotalTaxC = TotalTaxC + Lineamount
                End If
                If TaxType = "D" Then
                    TotalTaxD = TotalTaxD + Lineamount
                End If
                If TaxType = "E" Then
                    TotalTaxE = TotalTaxE + Lineamount
                End If
                If TaxType = "F" Then
                    TotalTaxF = TotalTaxF + Lineamount
                End If
                If TaxType = "G" Then
                    TotalTaxG = TotalTaxG + Lineamount
                End If
                If TaxType = "H" Then
                    TotalTaxH = TotalTaxH + Lineamount
                End If
            Next Sg


            ' Editing needs both a non-blank Recall and a non-blank header ID; otherwise a new
            ' order record is always added, even when an ID is supplied.
            If Recall > "" And Trim(getO(Me.pbsO, 1, "ID")) > "" Then
                PboSet.Seek("=", Trim(getO(Me.pbsO, 1, "ID")))
                ' A missing recalled ID ends the update here with no record changed and no log
                ' entry.
                If PboSet.NoMatch Then
                    errorMessage = "ID: " & Trim(getO(Me.pbsO, 1, "ID")) & " not found..."
                    Return False
                End If
                ' Edit existing Customer Order.            
                If EditRec(PboSet) = False Then Throw New Exception("Error PbsUpdate " & errorMessage)
            Else
                ' Add new Customer Order
                If AddNewRec(PboSet) = False Then Throw New Exception("Error PbsUpdate " & errorMessage)
            End If
            ' Add / Update Record for customers
            Custset.Seek("=", CustomerCode)
            ' A missing customer is created only when _PostingUID is positive; otherwise the
            ' NoMatch check below rejects the order.
            If _PostingUID > 0 Then

                If Custset.NoMatch Then
                    ' add a record to the customer table
                    Custset.AddNew()
                    ' The new customer bills to itself, and only non-empty name and address values
                    ' from the header are copied over.
                    Custset.Fields("CustCode").Value = CustomerCode
                    Custset.Fields("BillTo").Value = CustomerCode
                    If getO(pbsO, 1, "Name") > "" Then
                        Custset.Fields("Name").Value = getO(pbsO, 1, "Name")
                    End If
                    If getO(pbsO, 1, "Address1") > "" Then
                        Custset.Fields("Address1").Value = getO(pbsO, 1, "Address1")
                    End If
                    If getO(pbsO, 1, "Address2") > "" Then
                        Custset.Fields("Address2").Value = getO(pbsO, 1, "Address2")
                    End If
                    If getO(pbsO, 1, "Address3") > "" Then
                        Custset.Fields("Address3").Value = getO(pbsO, 1, "Address3")
                    End If

                    Custset.Fields("RptCode").Value = "X"
                    Custset.Update()
                    ' Re-seeking positions Custset on the record just added, so the NoMatch test
                    ' below and the later reads of Phone, Fax, ID, Terms, ABN and GSTExempt use
                    ' it.
                    Custset.Seek("=", CustomerCode)
                End If
            End If
            ' Reached with NoMatch true when _PostingUID is not positive and the code is unknown,
            ' or when the re-seek after adding fails.
            If Custset.NoMatch Then
                errorMessage = "Customer " & CustomerCode & " not found..."
                Return False
            End If


            ' Now update the combined table
            PboSet.Fields("CustCode").Value = Left(CustomerCode, PboSet.Fields("CustCode").Size)
            ' Debtors Account fields
            If Trim(getO(Me.pbsO, 1, "BillTo")) > "" Then
                ' Each header value is written only when it is non-blank after trimming, so an
                ' edited record keeps its old value for blank inputs. Left clips the value to the
                ' column Size; a 40-character value for a 30-wide column keeps its first 30
                ' characters.
                PboSet.Fields("BillTo").Value = Left(Trim(getO(Me.pbsO, 1, "BillTo")), PboSet.Fields("BillTo").Size)
            End If
            If Trim(getO(Me.pbsO, 1, "Name")) > "" Then
                PboSet.Fields("Name").Value = Left(Trim(getO(Me.pbsO, 1, "Name")), PboSet.Fields("Name").Size)
            End If
            If Trim(getO(Me.pbsO, 1, "Address1")) > "" Then
                PboSet.Fields("Address1").Value = Left(Trim(getO(Me.pbsO, 1, "Address1")), PboSet.Fields("Address1").Size)
            End If
            If Trim(getO(Me.pbsO, 1, "Address2")) > "" Then
                PboSet.Fields("Address2").Value = Left(Trim(getO(Me.pbsO, 1, "Address2")), PboSet.Fields("Address2").Size)
            End If
            If Trim(getO(Me.pbsO, 1, "Address3")) > "" Then
                PboSet.Fields("Address3").Value = Left(Trim(getO(Me.pbsO, 1, "Address3")), PboSet.Fields("Address3").Size)
            End If
            If Trim(getO(Me.pbsO, 1, "DelNme")) > "" Then
                PboSet.Fields("DelNme").Value = Left(Trim(getO(Me.pbsO, 1, "DelNme")), PboSet.Fields("DelNme").Size)
            End If
            If Trim(getO(Me.pbsO, 1, "DelAd1")) > "" Then
                PboSet.Fields("DelAd1").Value = Left(Trim(getO(Me.pbsO, 1, "DelAd1")), PboSet.Fields("DelAd1").Size)
            End If
            If Trim(getO(Me.pbsO, 1, "DelAd2")) > "" Then
                PboSet.Fields("DelAd2").Value = Left(Trim(getO(Me.pbsO, 1, "DelAd2")), PboSet.Fields("DelAd2").Size)
            End If
            If Trim(getO(Me.pbsO, 1, "DelAd3")) > "" Then
                PboSet.Fields("DelAd3").Value = Left(Trim(getO(Me.pbsO, 1, "DelAd3")), PboSet.Fields("DelAd3").Size)
            End If
            If Trim(getO(Me.pbsO, 1, "Courier")) > "" Then
                PboSet.Fields("Courier").Value = Left(Trim(getO(Me.pbsO, 1, "Courier")), PboSet.Fields("Courier").Size)
            End If
            If Trim(getO(Me.pbsO, 1, "Weight")) > "" Then
                PboSet.Fields("Weight").Value = Left(Trim(getO(Me.pbsO, 1, "Weight")), PboSet.Fields("Weight").Size)
            End If
            If Trim(getO(Me.pbsO, 1, "ConNote")) > "" Then
                PboSet.Fields("ConNote").Value = Left(Trim(getO(Me.pbsO, 1, "ConNote")), PboSet.Fields("ConNote").Size)
            End If
            If Trim(getO(Me.pbsO, 1, "Cartons")) > "" Then
                PboSet.Fields("Cartons").Value = Left(Trim(getO(Me.pbsO, 1, "Cartons")), PboSet.Fields("Cartons").Size)
            End If
            If Trim(getO(Me.pbsO, 1, "PackedBy")) > "" Then
                PboSet.Fields("PackedBy").Value = Left(Trim(getO(Me.pbsO, 1, "PackedBy")), PboSet.Fields("PackedBy").Size)
            End If
            If Trim(getO(Me.pbsO, 1, "BatchID")) > "" Then
                PboSet.Fields("BatchID").Value = Left(Trim(getO(Me.pbsO, 1, "BatchID")), PboSet.Fields("BatchID").Size)
            End If
            If Trim(getO(Me.pbsO, 1, "OrderNo")) > "" Then
                PboSet.Fields("OrderNo").Value = Left(Trim(getO(Me.pbsO, 1, "OrderNo")), PboSet.Fields("OrderNo").Size)
            End If
            If Trim(getO(Me.pbsO, 1, "RefNote")) > "" Then
                PboSet.Fields("RefNote").Value = Left(Trim(getO(Me.pbsO, 1, "RefNote")), PboSet.Fields("RefNote").Size)
            End If
            If Trim(OrderStatus) > "" Then
                PboSet.Fields("OrderStatus").Value = Left(OrderStatus, PboSet.Fields("OrderStatus").Size)
            End If
            If Trim(getO(Me.pbsO, 1, "SalesMan")) > "" Then
                PboSet.Fields("SalesMan").Value = Left(Trim(getO(Me.pbsO, 1, "SalesMan")), PboSet.Fields("SalesMan").Size)
            End If
            ' Dates are stored as text in day/abbreviated-month/year form; the month abbreviation
            ' follows the current culture. DueDate, UserID and LastModified are written again
            ' further down, and those later writes are the ones saved.
            PboSet.Fields("DueDate").Value = DueDateDT.ToString("dd/MMM/yyyy")
            If Trim(getO(Me.pbsO, 1, "UserID")) > "" Then
                PboSet.Fields("UserID").Value = Left(PBSUser, PboSet.Fields("UserID").Size)
            End If
            PboSet.Fields("LastModified").Value = PBSDateDT.ToString("dd/MMM/yyyy")
            If Trim(getO(Me.pbsO, 1, "Message")) > "" Then
                PboSet.Fields("Message").Value = Left(Note & "", PboSet.Fields("Message").Size)
            End If
            If Trim(Custset.Fields("Phone").Value & "") > "" Then
                PboSet.Fields("Ship").Value = Left(Custset.Fields("Phone").Value & "", PboSet.Fields("Ship").Size)
            End If
            ' Packing Slip No relates to Order No
            If Trim(Me.PackSlipNo) > "" Then
                PboSet.Fields("PackSlip").Value = Me.PackSlipNo
            End If
            ' Only a value of exactly 1 sets Cut; blank, 0 or 2 all clear it.
            If Val(getO(Me.pbsO, 1, "Cut")) = 1 Then
                PboSet.Fields("Cut").Value = True
            Else
                PboSet.Fields("Cut").Value = False
            End If
            ' The ID is rebuilt on every save from PackSlipNo. QOType "O" with PackSlipNo " 123"
            ' gives "CO123"; any other QOType gives "QT123" and TrnType "QT".
            If QOType = "O" Then
                PboSet.Fields("ID").Value = "CO" & Trim(PackSlipNo)
                PboSet.Fields("TrnType").Value = "CO"
            Else
                PboSet.Fields("ID").Value = "QT" & Trim(Me.PackSlipNo)
                PboSet.Fields("TrnType").Value = "QT"
            End If
            ' PostingID and _TransactionID take the ID just assigned, so callers see the CO/QT
            ' form.
            PostingID = PboSet.Fields("Id").Value
            _TransactionID = PboSet.Fields("Id").Value
            If Me.RefNote > "" Then
                PboSet.Fields("Reference").Value = Left(RefNote, PboSet.Fields("Reference").Size)
            End If
            If GSTIncPrice = False Then
                ' With exclusive prices, tax is added on top: Labour 100 at a rate of 10 gives 10.
                ' Inclusive prices extract it instead: Labour 110 gives 110 / 1.1 * 0.1 = 10.
                LabourSalesTax = Val(Labour) * (PrimaryGSTRate / 100)
                FreightSalesTax = Val(Freight) * (PrimaryGSTRate / 100)
            Else
                LabourSalesTax = Val(Labour) / ((100 + PrimaryGSTRate) / 100) * (PrimaryGSTRate / 100)
                FreightSalesTax = Val(Freight) / ((100 + PrimaryGSTRate) / 100) * (PrimaryGSTRate / 100)
            End If
            ' Part tax is what remains of SalesTax after freight and labour tax: 25 - 5 - 10 gives
            ' 10.
            PartSalesTax = SalesTax - FreightSalesTax - LabourSalesTax
            ' GST export override on labour,freight and sales tax
            If Custset.Fields("GSTExempt").Value = True Then ' set GST fields to zero if GST exempt
                SalesTax = 0
                FreightSalesTax = 0
                LabourSalesTax = 0
                PartSalesTax = 0
            End If
            If GSTIncPrice = True Then
                ' With inclusive prices, Subtotal and Parts strip the tax-free freight and labour
                ' and the sales tax from Total. Total 330, Freight 55 (tax 5), Labour 110 (tax 10)
                ' and SalesTax 30 give 330 - 50 - 100 - 30 = 150. For an exempt customer both
                ' taxes are 0, so the full Freight and Labour are removed.
                PboSet.Fields("Subtotal").Value = Total - (Freight - FreightSalesTax) - (Labour - LabourSalesTax) - SalesTax
                PboSet.Fields("SalesTax").Value = Val(SalesTax)
                PboSet.Fields("GST").Value = Val(SalesTax)
                PboSet.Fields("Freight").Value = Val(Freight) - FreightSalesTax
                ' Invlabour is added to the stored labour in both branches but is not part of the
                ' tax calculation above.
                PboSet.Fields("Labour").Value = Val(Labour) + Invlabour - LabourSalesTax
                PboSet.Fields("Parts").Value = Total - (Freight - FreightSalesTax) - (Labour - LabourSalesTax) - SalesTax
            Else
                PboSet.Fields("Subtotal").Value = Val(SubTotal)
                PboSet.Fields("SalesTax").Value = Val(SalesTax)
                PboSet.Fields("GST").Value = Val(SalesTax)
                PboSet.Fields("Freight").Value = Val(Freight)
                PboSet.Fields("Labour").Value = Val(Labour) + Invlabour
                PboSet.Fields("Parts").Value = Val(SubTotal)
            End If
            PboSet.Fields("Total").Value = Total
            ' Unpaid is set to the full Total on every save, including edits of an existing order.
            PboSet.Fields("Unpaid").Value = Total
            PboSet.Fields("Date").Value = PBSDateDT.ToString("dd/MMM/yyyy")
            PboSet.Fields("Pbstime").Value = Now()
            If PBSUser > "" Then
                PboSet.Fields("UserID").Value = Left(PBSUser, PboSet.Fields("UserID").Size)
            End If
            PboSet.Fields("DueDate").Value = DueDateDT.ToString("dd/MMM/yyyy")
            PboSet.Fields("LastModified").Value = PBSDateDT.ToString("dd/MMM/yyyy")
            ' The entry stamp is set only while EntryDate is null, so the first save's date and
            ' time survive later edits.
            If IsDBNull(PboSet.Fields("EntryDate").Value) = True Then
                PboSet.Fields("EntryDate").Value = PBSDateDT.ToString("dd/MMM/yyyy")
                PboSet.Fields("EntryTime").Value = Now
            End If
            PboSet.Fields("Profit").Value = InvProfit
            PboSet.Fields("COGS").Value = COGS
            ' NSCOGS receives the same COGS value.
            PboSet.Fields("NSCOGS").Value = COGS
            PboSet.Fields("RetailTax").Value = RetailTax
            ' Bucket totals from the line loop; they hold net line amounts per tax code.
            PboSet.Fields("TaxA").Value = TotalTaxA
            PboSet.Fields("TaxB").Value = TotalTaxB
            PboSet.Fields("TaxC").Value = TotalTaxC
            PboSet.Fields("TaxD").Value = TotalTaxD
            PboSet.Fields("TaxE").Value = TotalTaxE
            PboSet.Fields("TaxF").Value = TotalTaxF
            PboSet.Fields("TaxG").Value = TotalTaxG
            PboSet.Fields("TaxH").Value = TotalTaxH
            ' end of tax
            PboSet.Fields("Items").Value = Items
            ' Repeats the earlier Ship assignment from the customer's phone; the customer's Fax
            ' and ID follow in the same way into Arrival and JobStatus.
            If Trim(Custset.Fields("Phone").Value & "") > "" Then
                PboSet.Fields("Ship").Value = Left(Custset.Fields("Phone").Value & "", PboSet.Fields("Ship").Size)
            End If
            If Trim(Custset.Fields("Fax").Value & "") > "" Then
                PboSet.Fields("Arrival").Value = Left(Custset.Fields("Fax").Value & "", PboSet.Fields("Arrival").Size)
            End If
            If Trim(Custset.Fields("ID").Value & "") > "" Then
                PboSet.Fields("JobStatus").Value = Left(Custset.Fields("ID").Value & "", PboSet.Fields("JobStatus").Size)
            End If
            PboSet.Fields("Pbstime").Value = Now
            ' With only CsgnList set, Area = CsgnList. When CsgnFrom is also set, Area becomes
            ' CsgnFrom and ToArea takes CsgnList.
            If CsgnList > "" Then PboSet.Fields("Area").Value = CsgnList
            If CsgnFrom > "" Then
                PboSet.Fields("Area").Value = CsgnFrom
                PboSet.Fields("ToArea").Value = CsgnList
            End If
            ' Packed is cleared on every save, including re-saves of an existing order.
            PboSet.Fields("Packed").Value = False
            ' This write wins over the earlier Message assignment and also applies when the header
            ' row has no Message value.
            If Note > "" Then
                PboSet.Fields("Message").Value = RTrim(Left(Note & "", PboSet.Fields("Message").Size))
            End If
            If Trim(getO(Me.pbsO, 1, "HoldReason")) > "" Then
                PboSet.Fields("Reason").Value = RTrim(Left(Trim(getO(Me.pbsO, 1, "HoldReason")), PboSet.Fields("Reason").Size))
            End If
            ' As with Cut, only a value of exactly 1 marks the order on hold.
            If Val(getO(Me.pbsO, 1, "Hold")) = 1 Then
                PboSet.Fields("Hold").Value = True
            Else
                PboSet.Fields("Hold").Value = False
            End If
            If Trim(getO(Me.pbsO, 1, "Note1")) > "" Then
                PboSet.Fields("Note1").Value = Left(Trim(getO(Me.pbsO, 1, "Note1")), PboSet.Fields("Note1").Size)
            End If
            If Trim(getO(Me.pbsO, 1, "Note2")) > "" Then
                PboSet.Fields("Note2").Value = Left(Trim(getO(Me.pbsO, 1, "Note2")), PboSet.Fields("Note2").Size)
            End If
            If Trim(getO(Me.pbsO, 1, "Note3")) > "" Then
                PboSet.Fields("Note3").Value = Left(Trim(getO(Me.pbsO, 1, "Note3")), PboSet.Fields("Note3").Size)
            End If
            If Trim(getO(Me.pbsO, 1, "Note4")) > "" Then
                PboSet.Fields("Note4").Value = Left(Trim(getO(Me.pbsO, 1, "Note4")), PboSet.Fields("Note4").Size)
            End If
            If Trim(Custset.Fields("Terms").Value & "") > "" Then
                PboSet.Fields("Terms").Value = Left(Custset.Fields("Terms").Value & "", PboSet.Fields("Terms").Size)
            End If
            ' Counts one more printed copy per save that requests copies. A null count reads as
            ' Val("") = 0, so the first such save stores 1.
            If Val(getO(Me.pbsO, 1, "POSCopies")) > 0 And Pbsinfoset.Fields("DisableCOPricing").Value = False Then
                PboSet.Fields("PrintedCopies").Value = 1 + Val(PboSet.Fields("PrintedCopies").Value & "")
            End If
            If Trim(Custset.Fields("ABN").Value & "") > "" Then
                PboSet.Fields("ABN").Value = Trim(Left(Custset.Fields("ABN").Value & "", PboSet.Fields("ABN").Size))
            End If
            ' A non-blank AuthCode replaces the SalesMan value copied from the header.
            If AuthCode > "" Then
                PboSet.Fields("SalesMan").Value = AuthCode
            End If

            ' EnteredFrom is set only when blank, so an existing origin is kept.
            If Trim(PboSet.Fields("EnteredFrom").Value & "") = "" Then PboSet.Fields("EnteredFrom").Value = "CO"
            If trnSource > "" Then PboSet.Fields("Source").Value = trnSource
            ' The header's Source is written after trnSource, so it wins when both are present.
            If Trim(getO(Me.pbsO, 1, "Source")) > "" Then PboSet.Fields("Source").Value = Trim(getO(Me.pbsO, 1, "Source"))
            If Trim(getO(Me.pbsO, 1, "Status")) > "" Then PboSet.Fields("Status").Value = Trim(getO(Me.pbsO, 1, "Status"))
            If Trim$(getO(pbsO, 1, "EDIPartnerAdd")) > "" Then PboSet.Fields("EDIPartnerAdd").Value = Left(Trim$(getO(pbsO, 1, "EDIPartnerAdd")), PboSet.Fields("EDIPartnerAdd").Size)


            ' Throwing rather than returning routes a failed save through the Catch block, which
            ' logs it.
            If UpdateRec(PboSet) = False Then Throw New Exception("Error PbsUpdate " & errorMessage)


            Return True
        Catch generatedExceptionName As Exception
            ' The log is keyed by class and method name. errorMessage then takes the exception
            ' text, which for the throws above already carries the "Error PbsUpdate" prefix and
            ' the earlier errorMessage.
            LogError(Me.GetType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod.Name, generatedExceptionName.Message)
            errorMessage = generatedExceptionName.Message
            Return False
        End Try

    End Function

End Class
