' Turns one stock-grid row (stkO, row Row) into a single transaction record in a DAO recordset,
' taking header values from row 1 of pbsO and product details from Prodset's current record.
' TrnUpdateDAO first works out the tax, pre-tax price, tax-inclusive price and gross profit, then
' adds a record, fills its fields through Qtrn and commits it with UpdateRec. Invoice and credit
' lines that carry serial numbers also insert or update each serial in the SerialNumbers table. It
' depends on shared members set by the caller, such as InvType, InvoiceNo, the consignment
' settings and recordsets, and recBatchNo.
Partial Friend Class UpdateWorkShop

    ''' <summary>
    ''' Returns True once the record is committed; on any exception it logs the error, stores the
    ''' message in PBS.errorMessage and returns False.
    ''' </summary>
    Public Function TrnUpdateDAO(ByRef tbl As Microsoft.Office.Interop.Access.Dao.Recordset, Row As Integer, TransType As String, PartYN As Boolean) As Boolean
        Try
            Dim Wareh As String = ""
            Dim MLwh As String = ""
            Dim Myrow As Integer = Row
            Dim tPL As String = Trim(PBS.getO(stkO, Myrow, "PartsLabour") & "")
            Dim saltotal As Double
            Dim GrossProfit As Double
            Dim inOut As Integer = 1              ' Make Invoices +ve or -ve
            ' Credits (InvType "C") flip the sign of every quantity, value, tax and profit written
            ' below, so a credit for 2 units stores -2.
            If InvType = "C" Then inOut = -1
            Dim supOrd As Double = Val(PBS.getO(stkO, Myrow, "Supp"))
            Dim NettCost As Double = Val(PBS.getO(stkO, Myrow, "UnitCost"))
            Dim UnitP As Double = Val(PBS.getO(stkO, Myrow, "Price"))
            Dim tNett As Double = Val(PBS.getO(stkO, Myrow, "Nett"))
            Dim rate_Renamed As Double
            ' Parts lines take the rate for their own tax code, and every other line takes the
            ' rate for code "G".
            If tPL = "P" Then rate_Renamed = TaxpcDAO(PBS.getO(stkO, Myrow, "TaxCode")) Else rate_Renamed = TaxpcDAO("G")
            Dim tGstax As Double
            Dim pretaxEx As Double
            Dim gstInc As Double
            ' When GSTInvPrice is zero, prices are exclusive of tax: with tNett 100 and rate 15,
            ' tax is 15, and a UnitP of 20 gives gstInc 23.
            If GSTInvPrice = 0 Then
                tGstax = tNett * rate_Renamed / 100       ' Work out Tax assuming ex Tax Price Line 
                ' Exempt customers ?? who can be charged Tax know who they are !
                If Trim(PBS.getO(pbsO, 1, "TaxNumber")) = "EXEMPT" Then tGstax = 0
                ' Profit is supplied quantity times margin, so 2 units at price 20 and cost 12
                ' give 16.
                GrossProfit = supOrd * (UnitP - NettCost)
                saltotal = tNett
                pretaxEx = UnitP
                gstInc = UnitP * (100 + rate_Renamed) / 100
                ' Exempt customers pay no tax, so the tax-inclusive price stays equal to the unit
                ' price.
                If Trim(PBS.getO(pbsO, 1, "TaxNumber")) = "EXEMPT" Then gstInc = UnitP
            Else                                      ' Work out Tax assuming inc Tax Price Line 
                ' Here prices include tax, so tax is taken back out: tNett 115 at rate 15 gives
                ' 115 / 1.15 * 0.15 = 15, and saltotal becomes 100.
                tGstax = tNett / ((100 + rate_Renamed) / 100) * rate_Renamed / 100
                If Trim(PBS.getO(pbsO, 1, "TaxNumber")) = "EXEMPT" Then tGstax = 0
                ' Under inclusive pricing the line's tax is taken off the margin-based profit.
                GrossProfit = supOrd * (UnitP - NettCost) - tGstax
                saltotal = tNett - tGstax
                ' A UnitP of 23 at rate 15 gives a pre-tax price of 20.
                pretaxEx = UnitP / ((100 + rate_Renamed) / 100)
                If Trim(PBS.getO(pbsO, 1, "TaxNumber")) = "EXEMPT" Then pretaxEx = UnitP
                gstInc = UnitP
            End If


            ' TFS Task 1280 : Add new line into transactions
            If AddNewRec(tbl) = False Then Throw New Exception("Error TrnUpdate " & PBS.errorMessage)

            ' Every Qtrn call below writes into the record just added, which is only saved when
            ' UpdateRec runs at the end.
            Qtrn(tbl, "PartsLabour", tPL)
            ' The ID joins the transaction type and the trimmed invoice number, so type "BO" with
            ' invoice " 501" gives "BO501".
            Qtrn(tbl, "ID", TransType & Trim(InvoiceNo))
            Qtrn(tbl, "Reference", PBS.getO(pbsO, 1, "CustCode"))
            Qtrn(tbl, "OrderNo", PBS.getO(pbsO, 1, "OrderNo"))
            If Val(PBS.getO(pbsO, 1, "AdjustStock")) = 0 Then Qtrn(tbl, "OrderNo", "No Stk Adj")

            ' Invoices and credits keep the document number in InvNo, and all other types keep it
            ' in PackSlip.
            If (InvType = "I" Or InvType = "C") Then
                Qtrn(tbl, "InvNo", InvoiceNo)
                If PBS.getO(pbsO, 1, "PackSlip") > "" Then Qtrn(tbl, "PackSlip", PBS.getO(pbsO, 1, "PackSlip"))
            Else
                Qtrn(tbl, "PackSlip", InvoiceNo)
            End If

            ' Dates are stored as text in the "dd/MMM/yyyy" form.
            Qtrn(tbl, "DueDate", DueDateDT.ToString("dd/MMM/yyyy"))
            Qtrn(tbl, "LastModified", PBSDateDT.ToString("dd/MMM/yyyy"))
            Qtrn(tbl, "TrnType", TransType)
            Qtrn(tbl, "UserID", PBSUser)
            Qtrn(tbl, "SalesMan", PBS.getO(pbsO, 1, "SalesMan"))
            ' Wareh is the warehouse the stock comes from, used later for the consignment location
            ' lookup and the WHQty figure.
            Wareh = CsgnList
            MLwh = CsgnList

            If Infoset.Fields("CsgnYN").Value = True Then           ' Consignment on so post location to area
                Qtrn(tbl, "FromArea", Trim(CsgnList))
                Wareh = CsgnList : MLwh = CsgnList
                ' For transfers ("X") the stock moves from CsgnFrom to CsgnList, and the
                ' destination becomes "TRNST" when the pair is a transit route and the destination
                ' area has UseTransitArea set.
                If InvType = "X" Then
                    Qtrn(tbl, "FromArea", CsgnFrom)
                    Wareh = CsgnFrom
                    Qtrn(tbl, "ToArea", Trim(CsgnList))
                    If isTransitAreaDAO(CsgnFrom, CsgnList) = True Then
                        ' This seek needs CsgnAreaSet's current index to be keyed on the area
                        ' code.
                        CsgnAreaSet.Seek("=", CsgnList)
                        MLwh = CsgnList
                        If Not CsgnAreaSet.NoMatch Then If CsgnAreaSet.Fields("UseTransitArea").Value = True Then Qtrn(tbl, "ToArea", Trim("TRNST")) : MLwh = "TRNST"
                    End If
                End If
            End If
            Qtrn(tbl, "Part", PBS.getO(stkO, Myrow, "Part"))
            Qtrn(tbl, "Desc", PBS.getO(stkO, Myrow, "Desc"))
            Dim tSn As String = Trim(PBS.getO(stkO, Myrow, "SerialNo"))
            Dim tPt As String = Trim(PBS.getO(stkO, Myrow, "Part"))
            ' Serial tracking runs only for invoices and credits that have both a serial list and
            ' a part number.
            If tSn > "" And tPt > "" And (InvType = "I" Or InvType = "C") Then
                Dim snarr() As String
                Dim r As Integer = InStr(tSn, ",")
                ' With several comma-separated serials, SerialNo holds the first one plus "+" (for
                ' example "A1,A2" gives "A1+"), cut to the field size.
                If r > 0 Then Qtrn(tbl, "SerialNo", Left(Mid(tSn, 1, r - 1) + "+", tbl.Fields("SerialNo").Size)) Else Qtrn(tbl, "SerialNo", Left(tSn, tbl.Fields("SerialNo").Size))
                Qtrn(tbl, "SerialNumbers", Left(tSn, tbl.Fields("SerialNumbers").Size))
                Dim SerialNumbersSet As Microsoft.Office.Interop.Access.Dao.Recordset = Pbsdb.OpenRecordset("SerialNumbers")
                SerialNumbersSet.Index = "PartSerialNumber"
                snarr = tSn.Split(","c)
                Dim snCount As Integer = 0
                For snCount = 0 To snarr.Length - 1
                    ' The lookup uses the part and serial pair; items from Split are not trimmed,
                    ' so "A1, A2" looks up " A2".
                    SerialNumbersSet.Seek("=", tPt, snarr(snCount))                   ' Search by Part Serial Number
                    If SerialNumbersSet.NoMatch Then AddNewRec(SerialNumbersSet) Else EditRec(SerialNumbersSet)
                    SerialNumbersSet.Fields("SerialNumber").Value = snarr(snCount)    ' Create an record Entry looped for  
                    SerialNumbersSet.Fields("Part").Value = tPt                       ' each part but may be  a single part    
                    ' A sale, or a serial with no customer yet, records the customer, date and
                    ' invoice; a credit of a serial already owned clears those fields and leaves
                    ' Reference as it is.
                    If Trim(SerialNumbersSet.Fields("CustCode").Value & "") = "" Or supOrd * inOut >= 0 Then
                        SerialNumbersSet.Fields("CustCode").Value = PBS.getO(pbsO, 1, "CustCode")
                        SerialNumbersSet.Fields("SaleDate").Value = DueDateDT.ToString("dd/MMM/yyyy")
                        If PBS.getO(pbsO, 1, "OrderNo") > "" Then SerialNumbersSet.Fields("Reference").Value = PBS.getO(pbsO, 1, "OrderNo")
                        SerialNumbersSet.Fields("SaleInvoice").Value = Trim(InvoiceNo)
                    Else
                        SerialNumbersSet.Fields("CustCode").Value = DBNull.Value
                        SerialNumbersSet.Fields("SaleDate").Value = DBNull.Value
                        SerialNumbersSet.Fields("SaleInvoice").Value = DBNull.Value
                    End If
                    UpdateRec(SerialNumbersSet)
                Next snCount
                ' The SerialNumbers recordset is opened anew on each call, so it is closed here.
                SerialNumbersSet.Close()
            End If

            If Trim(PBS.getO(stkO, Myrow, "TaxCode")) > "" Then Qtrn(tbl, "TaxCode", PBS.getO(stkO, Myrow, "TaxCode"))
            ' Quantities and values take the credit sign; Price, InvPrice, RefPrice and Cost are
            ' stored unsigned.
            Qtrn(tbl, "RetailTax", Val(PBS.getO(stkO, Myrow, "RetailTax")) * inOut)
            Qtrn(tbl, "Ord", Val(PBS.getO(stkO, Myrow, "Supp")) * inOut)
            Qtrn(tbl, "Supp", Val(PBS.getO(stkO, Myrow, "Supp")) * inOut)
            Qtrn(tbl, "BkOrd", Val(PBS.getO(stkO, Myrow, "BOrd")) * inOut)
            If TransType = "BO" Then                                       ' BO is invoiced as a PA/T/F and is based on Ordered Qty not Supp/Back Qty
                Qtrn(tbl, "BkOrd", Val(PBS.getO(stkO, Myrow, "BOrd")) * inOut)
                Qtrn(tbl, "Ord", 0)
                Qtrn(tbl, "Supp", 0)
            End If
            Qtrn(tbl, "RefPrice", Val(PBS.getO(stkO, Myrow, "RefPrice")))
            ' When no reference price is given, a positive retail price is used instead.
            If Val(PBS.getO(stkO, Myrow, "RefPrice")) = 0 And Val(PBS.getO(stkO, Myrow, "Retail")) > 0 Then
                Qtrn(tbl, "RefPrice", Val(PBS.getO(stkO, Myrow, "Retail")))
            End If
            Qtrn(tbl, "Disc", Trim(PBS.getO(stkO, Myrow, "Disc")))
            Qtrn(tbl, "Price", Val(PBS.getO(stkO, Myrow, "Price")))
            Qtrn(tbl, "InvPrice", Val(PBS.getO(stkO, Myrow, "Price")))
            Qtrn(tbl, "Nett", Val(PBS.getO(stkO, Myrow, "Nett")) * inOut)
            If TransType = "IE" Then                                      ' Exchange (Denotes its value - SUPP X UNITCOST)
                ' Loan  (Reverse value Qty - +ve new -ve from)
                Qtrn(tbl, "CommitVal", NettCost * supOrd * inOut * -1)
                Qtrn(tbl, "ShipDate", PBSDateDT.ToString("dd/MMM/yyyy"))
            End If

            ' Only the first character of the customer's tax number is kept, for example "E" for
            ' "EXEMPT".
            Qtrn(tbl, "TaxStatus", Left(PBS.getO(pbsO, 1, "TaxNumber"), 1))
            Qtrn(tbl, "SalesTax", tGstax * inOut)
            Qtrn(tbl, "Cost", Val(PBS.getO(stkO, Myrow, "UnitCost")))
            Qtrn(tbl, "Profit", GrossProfit * inOut)
            Qtrn(tbl, "EnteredFrom", "WI")
            Qtrn(tbl, "Source", trnSource)
            Qtrn(tbl, "RefNote", Trim(PBS.getO(stkO, Myrow, "CustomerPart")))
            Qtrn(tbl, "TaxPerc", TaxpcDAO(Trim(PBS.getO(stkO, Myrow, "TaxCode"))))
            Qtrn(tbl, "PreTaxPrice", pretaxEx)
            Qtrn(tbl, "TaxPrice", gstInc)
            Qtrn(tbl, "GST", tGstax * inOut)
            ' Product fields come from Prodset's current record, so it must already be on this
            ' line's part.
            If PartYN = True Then
                ' Product weight is multiplied by the unsigned supplied quantity.
                Qtrn(tbl, "DutyRate", Val(Prodset.Fields("Weight").Value & "") * Val(PBS.getO(stkO, Myrow, "Supp")))
                Qtrn(tbl, "Location", Left(Trim(Prodset.Fields("Location").Value & ""), tbl.Fields("Location").Size))
                ' The product location is replaced by the consignment location in Wareh if one
                ' exists.
                If CsgnYN = True Then
                    CsgnSet.Seek("=", PBS.getO(stkO, Myrow, "Part"), Wareh)
                    If CsgnSet.NoMatch = False Then             ' See if any consignment stk in warehouse
                        Qtrn(tbl, "Location", Left(Trim(CsgnSet.Fields("Location").Value & ""), tbl.Fields("Location").Size))
                        ' In the main consignment warehouse, a blank or "TBA" consignment location
                        ' falls back to the product location.
                        If Wareh = CsgnWH And (Trim(CsgnSet.Fields("Location").Value & "") = "" Or Trim(CsgnSet.Fields("Location").Value & "") = "TBA") Then
                            Qtrn(tbl, "Location", Left(Trim(Prodset.Fields("Location").Value & ""), tbl.Fields("Location").Size))
                        End If
                    End If
                End If
                ' A multi-location entry overrides every location chosen above.
                If multiLocationLine > "" Then Qtrn(tbl, "Location", Left(multiLocationLine, tbl.Fields("Location").Size))
                Qtrn(tbl, "AltPart", Left(Prodset.Fields("PackSize").Value & "", tbl.Fields("AltPart").Size))
                Qtrn(tbl, "GrpCode", Left(Prodset.Fields("GrpCode").Value & "", tbl.Fields("GrpCode").Size))
                Qtrn(tbl, "Category", Left(Prodset.Fields("Category").Value & "", tbl.Fields("Category").Size))
                ' Joins up to 6 characters of UnitSale and up to 3 of UnitQty with a space,
                ' without checking the field size.
                Qtrn(tbl, "PackSize", Left(Prodset.Fields("UnitSale").Value & "", 6) & " " & Left(Prodset.Fields("UnitQty").Value & "", 3))
                Qtrn(tbl, "SubGroup", Left(Prodset.Fields("SubGroup").Value & "", tbl.Fields("SubGroup").Size))

                PromoLine = 0
                If IsDate(Prodset.Fields("Prostdate").Value) = True And IsDate(Prodset.Fields("ProFindate").Value) = True Then
                    ' PromoLine becomes -1 (True) only when both promotion dates are valid and the
                    ' due date falls between them, ends included; otherwise it stays 0.
                    If CDate(DueDateDT) >= Prodset.Fields("Prostdate").Value And CDate(DueDateDT) <= Prodset.Fields("ProFindate").Value Then PromoLine = -1
                End If

                Qtrn(tbl, "Promoline", PromoLine)
                ' Writes the in-stock quantity across all warehouses, then in Wareh only.
                Qtrn(tbl, "Instkqty", getInStkQtyDAO(PBS.getO(stkO, Myrow, "Part"), "ALL", CsgnYN))
                Qtrn(tbl, "WHQty", getInStkQtyDAO(PBS.getO(stkO, Myrow, "Part"), Wareh, CsgnYN))
                If Prodset.Fields("ZeroStock").Value = True Or Val(PBS.getO(pbsO, 1, "AdjustStock")) = 0 Then Qtrn(tbl, "OrderNo", "No Stk Adj")
            Else
                Qtrn(tbl, "TaxCode", "L")                                    ' Where the line is not a product
            End If

            ' Rewrites UserID, cut to the field size this time.
            Qtrn(tbl, "UserID", Left(PBSUser, tbl.Fields("Userid").Size))
            Qtrn(tbl, "Lne", Myrow)
            Qtrn(tbl, "DeptCode", PBS.getO(pbsO, 1, "CurrentDept"))
            ' Stores the current hour of the day, 0 to 23.
            Qtrn(tbl, "Hour", Hour(Now))
            Qtrn(tbl, "KitUpdated", True)
            Qtrn(tbl, "BatchNo", recBatchNo)                                  ' Set the Batch Serial No
            ' A failed commit is raised as an exception so that it goes through the same logging
            ' path as every other error.
            If UpdateRec(tbl) = False Then Throw New Exception("Error TrnUpdate " & PBS.errorMessage)
            Return True
        Catch ex As Exception
            ' The log entry carries the class name and method name along with the error message.
            PBS.LogError([GetType].Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message)
            PBS.errorMessage = ex.Message
            Return False
        End Try
    End Function

End Class
