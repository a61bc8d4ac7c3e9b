' Writes a customer order's backorder lines into the stock database through DAO recordsets.
' CreateBODAO draws one number from the "O" series, then walks the line rows held in stkO. For
' each non-blank part found in Prodset, it adds the backorder quantity and value to the product
' and, when CsgnYN is set, to the matching consignment-area row. It then appends a BO transaction
' row to StkOrderSet carrying prices, tax, location and stock figures. Every line row gets the
' same ID, "BO" plus the pack slip number, and Lne tells them apart. If header row 1 of pbsO asks
' for it, a delivery label record keyed on that ID is added or refreshed, and any failure stops
' the work, logs it, leaves the message in PBS.errorMessage and returns False.
Imports Microsoft.Office.Interop

Partial Class UpdateCustomerOrder

    Private Function CreateBODAO() As Boolean

        Dim rsLL As Access.Dao.Recordset
        Dim Backorder As Single
        Dim ilne As Integer

        ' InvProfit is rebuilt from zero and summed line by line below; COGS and NSCOGS are only
        ' cleared here.
        InvProfit = 0
        COGS = 0 : NSCOGS = 0

        Try
            ' One number is drawn before the loop, so every backorder row and the label share it.
            PackSlipNo = NextNumberSeriesDAO("O", -1)

            Dim tmpCsgnFromA As String
            ' Both branches assign CsgnList, so the consignment area read and updated below is the
            ' list area whatever CsgnFrom holds; CsgnFrom only changes FromArea and ToArea on the
            ' row.
            If CsgnFrom = "" Then
                tmpCsgnFromA = CsgnList
            Else
                tmpCsgnFromA = CsgnList
            End If
            InvProfit = 0

            Dim sw As New System.Diagnostics.Stopwatch
            sw.Start()

            ' The loop starts at 1, so element 0 of stkO is never read; with a single element no
            ' lines are written and only the label step can run.
            For l = 1 To stkO.Length - 1

                Dim tmpPart As String = Trim(PBS.getO(stkO, l, "Part"))
                Dim tmpOrd As Single = Val(PBS.getO(stkO, l, "Ord"))
                Dim tmpSupp As Single = Val(PBS.getO(stkO, l, "Supp"))
                Backorder = Val(PBS.getO(stkO, l, "BOrd"))
                Dim tmpRefPrice As Double = Val(PBS.getO(stkO, l, "RefPrice"))
                Dim tmpPrice As Double = Val(PBS.getO(stkO, l, "Price"))
                Dim TmpUnitCost As Double = Val(PBS.getO(stkO, l, "UnitCost"))
                Dim tmpNett As Double = Val(PBS.getO(stkO, l, "Nett"))

                ' Profit is per line on the supplied quantity, e.g. price 10, unit cost 6, Supp 3
                ' gives 12.
                Dim Profit As Double = (tmpPrice - TmpUnitCost) * tmpSupp
                ilne = CInt(Val(PBS.getO(stkO, l, "Lne")))

                ' The trimmed part passes only when its first character sorts above a space, so an
                ' empty part skips the whole line.
                If tmpPart > Space(20) Then

                    Items = Items + 1
                    tmpCsgnFromA = CsgnList

                    ' Seek needs Prodset open as an indexed table keyed on part; a part with no
                    ' match is skipped silently, with no totals, no transaction row and no error,
                    ' though Items was already counted.
                    Prodset.Seek("=", tmpPart)
                    If Not Prodset.NoMatch Then

                        Dim foundbin As Boolean = True
                        ' Appending "" to a field value turns Null into an empty string, so Val
                        ' yields 0 instead of failing; the same pattern guards every numeric read
                        ' below.
                        Dim Instkqty As Single = Val(Prodset.Fields("InStkQty").Value & "")

                        'See if CSGN has stock
                        If CsgnYN Then
                            CsgnSet.Seek("=", tmpPart, tmpCsgnFromA)
                            If Not CsgnSet.NoMatch Then
                                Instkqty = Val(CsgnSet.Fields("InStkqty").Value & "")
                            Else
                                Instkqty = 0
                            End If

                        End If

                        If EditRec(Prodset) = False Then
                            Throw New Exception("Error StkUpdate " & PBS.errorMessage)
                        Else
                            ' Backorder value is quantity times line price, e.g. BOrd 4 at 2.50
                            ' raises BkOrdVal by 10.
                            Prodset.Fields("BkOrdQty").Value = Val(Prodset.Fields("BkOrdQty").Value & "") + Backorder
                            Prodset.Fields("BkOrdVal").Value = Val(Prodset.Fields("BkOrdVal").Value & "") + (Backorder * tmpPrice)
                            If Pbsinfoset.Fields("ActivePartsOnly").Value = True Then
                                Prodset.Fields("Active").Value = True
                            End If
                            If UpdateRec(Prodset) = False Then Throw New Exception("Error StkUpdate " & PBS.errorMessage)
                        End If

                        If CsgnYN Then
                            ' The area row is keyed on part plus area; when none exists a new one
                            ' is created with zero totals, so a first backorder of 4 at 2.50
                            ' leaves BkOrdQty 4 and BkOrdVal 10.
                            CsgnSet.Seek("=", tmpPart, tmpCsgnFromA)
                            If Not CsgnSet.NoMatch Then
                                If EditRec(CsgnSet) = False Then Throw New Exception("Error StkUpdate " & PBS.errorMessage)
                            Else
                                If AddNewRec(CsgnSet) = False Then Throw New Exception("Error StkUpdate " & PBS.errorMessage)
                                CsgnSet.Fields("Part").Value = Trim(Prodset.Fields("Part").Value & "")
                                CsgnSet.Fields("Area").Value = tmpCsgnFromA
                            End If
                            CsgnSet.Fields("BkOrdQty").Value = Val(CsgnSet.Fields("BkOrdQty").Value & "") + Backorder
                            CsgnSet.Fields("BkOrdVal").Value = Val(CsgnSet.Fields("BkOrdVal").Value & "") + (tmpPrice * Backorder)
                            If UpdateRec(CsgnSet) = False Then Throw New Exception("Error StkUpdate " & PBS.errorMessage)
                        End If

                        ' Each line gets its own new transaction row; they are told apart by Lne,
                        ' set further down.
                        If AddNewRec(StkOrderSet) = False Then Throw New Exception("Error StkUpdate " & PBS.errorMessage)

                        StkOrderSet.Fields("ID").Value = "BO" & Trim(PackSlipNo)
                        ' Reassigned on each written line with the same value; if no line is
                        ' written, _TransactionID keeps whatever it held before.
                        _TransactionID = "BO" & Trim(PackSlipNo)
                        StkOrderSet.Fields("TrnType").Value = "BO"
                        StkOrderSet.Fields("SelectYN").Value = False
                        StkOrderSet.Fields("Reference").Value = CustomerCode
                        ' Text values are cut with Left to the column's Size so they never exceed
                        ' the field width.
                        If OrderNo > "" Then StkOrderSet.Fields("OrderNo").Value = Microsoft.VisualBasic.Left(OrderNo, StkOrderSet.Fields("OrderNo").Size)
                        StkOrderSet.Fields("PackSlip").Value = Microsoft.VisualBasic.Left(PackSlipNo & "", StkOrderSet.Fields("PackSlip").Size)

                        ' DueDate is filled only when the new row has no value; ShipDate always
                        ' takes DueDateDT, and dates are stored as dd/MMM/yyyy text.
                        If IsDBNull(StkOrderSet.Fields("DueDate").Value) Then StkOrderSet.Fields("DueDate").Value = PBSDateDT.ToString("dd/MMM/yyyy")
                        StkOrderSet.Fields("ShipDate").Value = DueDateDT.ToString("dd/MMM/yyyy")
                        If PBSUser > "" Then StkOrderSet.Fields("UserID").Value = Microsoft.VisualBasic.Left(PBSUser, StkOrderSet.Fields("UserID").Size)
                        StkOrderSet.Fields("LastModified").Value = PBSDateDT.ToString("dd/MMM/yyyy")
                        ' SalesMan comes from header row 1 of pbsO, so it is the same on every
                        ' line.
                        If Trim(PBS.getO(pbsO, 1, "SalesMan")) > "" Then StkOrderSet.Fields("SalesMan").Value = Microsoft.VisualBasic.Left(Trim(PBS.getO(pbsO, 1, "SalesMan")), StkOrderSet.Fields("SalesMan").Size)
                        If tmpPart > "" Then StkOrderSet.Fields("Part").Value = Microsoft.VisualBasic.Left(tmpPart, StkOrderSet.Fields("Part").Size)
                        If Trim(PBS.getO(stkO, l, "Desc")) > "" Then StkOrderSet.Fields("Desc").Value = Microsoft.VisualBasic.Left(Trim(PBS.getO(stkO, l, "Desc")), StkOrderSet.Fields("Desc").Size)
                        If Trim(PBS.getO(stkO, l, "TaxCode")) > "" Then StkOrderSet.Fields("TaxCode").Value = Microsoft.VisualBasic.Left(Trim(PBS.getO(stkO, l, "TaxCode")) & "", StkOrderSet.Fields("TaxCode").Size)
                        StkOrderSet.Fields("Ord").Value = tmpOrd
                        StkOrderSet.Fields("Supp").Value = tmpSupp
                        StkOrderSet.Fields("BkOrd").Value = Backorder
                        StkOrderSet.Fields("BatchNo").Value = recBatchNo

                        StkOrderSet.Fields("RefPrice").Value = tmpRefPrice
                        If Trim(PBS.getO(stkO, l, "Disc")) > "" Then StkOrderSet.Fields("Disc").Value = Microsoft.VisualBasic.Left(Trim(PBS.getO(stkO, l, "Disc")), StkOrderSet.Fields("Disc").Size)
                        StkOrderSet.Fields("Price").Value = tmpPrice
                        StkOrderSet.Fields("InvPrice").Value = tmpPrice
                        StkOrderSet.Fields("Nett").Value = tmpNett
                        StkOrderSet.Fields("PartsLabour").Value = "P"
                        ' A non-blank customerPart further down replaces this RefNote value.
                        If RefNote > "" Then StkOrderSet.Fields("RefNote").Value = Microsoft.VisualBasic.Left(RefNote, StkOrderSet.Fields("RefNote").Size)
                        ' FOB is the net line value plus its sales tax, e.g. Nett 20 and SalesTax
                        ' 3 give 23.
                        StkOrderSet.Fields("FOB").Value = tmpNett + Val(PBS.getO(stkO, l, "SalesTax"))
                        StkOrderSet.Fields("Status").Value = "O"

                        StkOrderSet.Fields("Cost").Value = Val(PBS.getO(stkO, l, "UnitCost"))

                        If Trim(PBS.getO(stkO, l, "PromoNote")) > "" Then
                            StkOrderSet.Fields("PromoLine").Value = True
                            StkOrderSet.Fields("PromoNote").Value = Microsoft.VisualBasic.Left(Trim(PBS.getO(stkO, l, "PromoNote")), StkOrderSet.Fields("PromoNote").Size)
                        End If
                        StkOrderSet.Fields("RetailTax").Value = Val(PBS.getO(stkO, l, "RetailTax"))

                        StkOrderSet.Fields("Profit").Value = Profit
                        InvProfit = InvProfit + Profit

                        If Trim(PBS.getO(stkO, l, "customerPart")) > "" Then StkOrderSet.Fields("RefNote").Value = Microsoft.VisualBasic.Left(Trim(PBS.getO(stkO, l, "customerPart")), StkOrderSet.Fields("RefNote").Size)
                        StkOrderSet.Fields("DutyRate").Value = Val(PBS.getO(stkO, l, "Weight"))
                        If CsgnList > "" Then StkOrderSet.Fields("FromArea").Value = Microsoft.VisualBasic.Left(CsgnList, StkOrderSet.Fields("FromArea").Size)
                        If CsgnFrom > "" Then
                            StkOrderSet.Fields("FromArea").Value = Microsoft.VisualBasic.Left(CsgnFrom, StkOrderSet.Fields("FromArea").Size)
                            StkOrderSet.Fields("ToArea").Value = Microsoft.VisualBasic.Left(CsgnList, StkOrderSet.Fields("ToArea").Size)
                        End If
                        StkOrderSet.Fields("EnteredFrom").Value = "CO"
                        If trnSource > "" Then StkOrderSet.Fields("Source").Value = trnSource
                        StkOrderSet.Fields("Lne").Value = ilne

                        ' With tax-inclusive prices and a non-exempt customer, tax per ordered
                        ' unit is taken off, e.g. price 11.5 with SalesTax 3 on Ord 2 gives
                        ' PreTaxPrice 10; with Ord 0 the price is kept unchanged.
                        If GSTIncPrice = False Then
                            StkOrderSet.Fields("PreTaxPrice").Value = tmpPrice
                        Else
                            StkOrderSet.Fields("PreTaxPrice").Value = tmpPrice
                            If tmpOrd <> 0 Then
                                If Custset.Fields("GSTExempt").Value = False Then
                                    StkOrderSet.Fields("PreTaxPrice").Value = tmpPrice - (Val(PBS.getO(stkO, l, "SalesTax")) / tmpOrd)
                                    StkOrderSet.Fields("GST").Value = Val(PBS.getO(stkO, l, "SalesTax"))
                                End If
                            End If

                        End If

                        ' With tax-exclusive prices, tax per ordered unit is added, e.g. 10 plus
                        ' 3/2 gives 11.5; when Ord is 0 TaxPrice is left unwritten to avoid
                        ' dividing by zero.
                        If GSTIncPrice = False Then
                            If tmpOrd <> 0 Then
                                StkOrderSet.Fields("TaxPrice").Value = tmpPrice + (Val(PBS.getO(stkO, l, "SalesTax")) / tmpOrd)
                            End If
                        Else
                            StkOrderSet.Fields("TaxPrice").Value = tmpPrice
                        End If

                        ' TaxPerc is looked up from the line's tax code through TaxpcDAO and cut
                        ' to the column width.
                        StkOrderSet.Fields("TaxPerc").Value = Microsoft.VisualBasic.Left(TaxpcDAO(Trim(PBS.getO(stkO, l, "TaxCode"))), StkOrderSet.Fields("TaxPerc").Size)

                        ' The Status value packs three fields: characters 1-2 replace the default
                        ' "O", 3-12 go to LaybyRef and 13-22 to LaybyOrd. Each is written only
                        ' when that slice sorts above a single space, and a slice past the end of
                        ' the text is empty and skipped.
                        If Mid(Trim(PBS.getO(stkO, l, "Status")), 1, 2) > " " Then StkOrderSet.Fields("Status").Value = Mid(Trim(PBS.getO(stkO, l, "Status")), 1, 2)
                        If Mid(Trim(PBS.getO(stkO, l, "Status")), 3, 10) > " " Then StkOrderSet.Fields("LaybyRef").Value = Mid(Trim(PBS.getO(stkO, l, "Status")), 3, 10)
                        If Mid(Trim(PBS.getO(stkO, l, "Status")), 13, 10) > " " Then StkOrderSet.Fields("LaybyOrd").Value = Mid(Trim(PBS.getO(stkO, l, "Status")), 13, 10)

                        ' Location is first taken from the product and may be replaced by the
                        ' consignment area's bin below.
                        If Trim(Prodset.Fields("Location").Value & "") > "" Then StkOrderSet.Fields("Location").Value = Microsoft.VisualBasic.Left(Prodset.Fields("Location").Value & "", StkOrderSet.Fields("Location").Size)

                        ' AltPart receives the product's PackSize, while the row's PackSize is
                        ' built from up to 6 characters of UnitSale, a space and up to 3 of
                        ' UnitQty, e.g. "Carton 24"; the trimmed test skips it when both are
                        ' blank.
                        If Trim(Prodset.Fields("PackSize").Value & "") > "" Then StkOrderSet.Fields("AltPart").Value = Microsoft.VisualBasic.Left(Prodset.Fields("PackSize").Value & "", StkOrderSet.Fields("AltPart").Size)
                        If Trim(Prodset.Fields("GrpCode").Value & "") > "" Then StkOrderSet.Fields("GrpCode").Value = Microsoft.VisualBasic.Left(Prodset.Fields("GrpCode").Value & "", StkOrderSet.Fields("GrpCode").Size)
                        If Trim(Prodset.Fields("SubGroup").Value & "") > "" Then StkOrderSet.Fields("SubGroup").Value = Microsoft.VisualBasic.Left(Prodset.Fields("SubGroup").Value & "", StkOrderSet.Fields("SubGroup").Size)

                        If Trim(Microsoft.VisualBasic.Left(Prodset.Fields("UnitSale").Value & "", 6) + " " + Microsoft.VisualBasic.Left(Prodset.Fields("UnitQty").Value & "", 3)) > "" Then StkOrderSet.Fields("PackSize").Value = Microsoft.VisualBasic.Left(Microsoft.VisualBasic.Left(Prodset.Fields("UnitSale").Value & "", 6) + " " + Microsoft.VisualBasic.Left(Prodset.Fields("UnitQty").Value & "", 3), StkOrderSet.Fields("PackSize").Size)

                        If Trim(Prodset.Fields("Location").Value & "") > "" Then StkOrderSet.Fields("Location").Value = Microsoft.VisualBasic.Left(Trim(Prodset.Fields("Location").Value & ""), StkOrderSet.Fields("Location").Size)

                        'Find Location for Renamed Bin
                        If CsgnYN Then
                            ' An area-specific bin overrides the product location, except in the
                            ' warehouse area, where a blank or "TBA" bin falls back to the
                            ' product's own location.
                            CsgnSet.Seek("=", tmpPart, tmpCsgnFromA)
                            If Not CsgnSet.NoMatch Then
                                If Trim(CsgnSet.Fields("Location").Value & "") > "" Then StkOrderSet.Fields("Location").Value = Microsoft.VisualBasic.Left(Trim(CsgnSet.Fields("Location").Value & ""), StkOrderSet.Fields("Location").Size)
                                'If this is the warehouse then use the default bin
                                If tmpCsgnFromA = CsgnWH And (Trim(CsgnSet.Fields("Location").Value & "") = "" Or Trim(CsgnSet.Fields("Location").Value & "") = "TBA") Then
                                    If Trim(Prodset.Fields("Location").Value & "") > "" Then StkOrderSet.Fields("Location").Value = Microsoft.VisualBasic.Left(Trim(Prodset.Fields("Location").Value & ""), StkOrderSet.Fields("Location").Size)
                                End If
                            End If
                        End If

                        ' InStkQty holds stock across all areas and WHQty the stock in the area
                        ' used for this line.
                        StkOrderSet.Fields("InStkQty").Value = getInStkQtyDAO(tmpPart, "ALL", CsgnYN)
                        StkOrderSet.Fields("WHQty").Value = getInStkQtyDAO(tmpPart, tmpCsgnFromA, CsgnYN)

                        ' The row is written only here, so a failure anywhere above leaves this
                        ' line's row unsaved, while the product and area totals already updated
                        ' stay as written.
                        If UpdateRec(StkOrderSet) = False Then Throw New Exception("Error StkUpdate " & PBS.errorMessage)

                    End If

                End If

            Next l

            ' The label step runs once, after all lines, and only when the header flag is true
            ' according to PBS.fnTrue.
            If PBS.fnTrue(PBS.getO(pbsO, 1, "UpdateDelvLab")) Then

                Dim lid As String = "BO" & PackSlipNo
                rsLL = Pbsdb.OpenRecordset("DelvLab")
                rsLL.Index = "ID"

                ' Seeking the ID first means a repeat run edits the existing label instead of
                ' adding a second one.
                rsLL.Seek("=", lid)

                If rsLL.NoMatch Then
                    If AddNewRec(rsLL) = False Then Throw New Exception("Error StkUpdate " & PBS.errorMessage)
                    rsLL.Fields("ID").Value = lid
                Else
                    If EditRec(rsLL) = False Then Throw New Exception("Error StkUpdate " & PBS.errorMessage)
                End If

                ' Label fields come from header row 1 of pbsO; PackSlip uses the header's
                ' PackSlipNo value, not the number drawn at the start.
                rsLL.Fields("CustCode").Value = PBS.getO(pbsO, 1, "CustCode")

                ' Mid from position 1 for the column's Size truncates text exactly as Left does on
                ' the transaction row.
                If PBS.getO(pbsO, 1, "OrderNo") > "" Then rsLL.Fields("OrderNo").Value = Mid(PBS.getO(pbsO, 1, "OrderNo"), 1, rsLL.Fields("OrderNo").Size)
                If PBS.getO(pbsO, 1, "PackSlipNo") > "" Then rsLL.Fields("PackSlip").Value = Mid(PBS.getO(pbsO, 1, "PackSlipNo"), 1, rsLL.Fields("PackSlip").Size)
                If PBS.getO(pbsO, 1, "Courier") > "" Then rsLL.Fields("Courier").Value = Mid(PBS.getO(pbsO, 1, "Courier"), 1, rsLL.Fields("Courier").Size)
                If PBS.getO(pbsO, 1, "DelNme") > "" Then rsLL.Fields("DelName").Value = Mid(PBS.getO(pbsO, 1, "DelNme"), 1, rsLL.Fields("DelName").Size)
                If PBS.getO(pbsO, 1, "DelAd1") > "" Then rsLL.Fields("DelAd1").Value = Mid(PBS.getO(pbsO, 1, "DelAd1"), 1, rsLL.Fields("DelAd1").Size)
                If PBS.getO(pbsO, 1, "DelAd2") > "" Then rsLL.Fields("DelAd2").Value = Mid(PBS.getO(pbsO, 1, "DelAd2"), 1, rsLL.Fields("DelAd2").Size)
                If PBS.getO(pbsO, 1, "DelAd3") > "" Then rsLL.Fields("DelAd3").Value = Mid(PBS.getO(pbsO, 1, "DelAd3"), 1, rsLL.Fields("DelAd3").Size)

                If PBS.getO(pbsO, 1, "ConNote") > "" Then rsLL.Fields("CsgnNo").Value = Mid(PBS.getO(pbsO, 1, "ConNote"), 1, rsLL.Fields("CsgnNo").Size)
                If Trim(PBS.getO(pbsO, 1, "Note")) > "" Then rsLL.Fields("Message").Value = Mid(PBS.getO(pbsO, 1, "Note"), 1, rsLL.Fields("Message").Size)

                ' DueDate on the label is overwritten on every run, unlike the transaction row,
                ' where it is set only when empty.
                rsLL.Fields("DueDate").Value = DueDateDT.ToString("dd/MMM/yyyy")

                If UpdateRec(rsLL) = False Then Throw New Exception("Error StkUpdate " & PBS.errorMessage)

                rsLL.Close()
            End If

            sw.Stop()

            Return True
        Catch ex As Exception
            ' The log entry names the class and method, and the message is kept in
            ' PBS.errorMessage so the caller can read why False was returned.
            PBS.LogError(Me.GetType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message)
            PBS.errorMessage = ex.Message
            Return False
        End Try

    End Function

End Class
