' Writes one transaction record for a single stkO grid row, taking header values from pbsO. It
' computes sales tax, pre-tax and tax-inclusive prices and profit, then signs quantities and
' values by invoice type. It also upserts one SerialNumbers row per comma-separated serial on the
' line, and for BO transactions it can upsert a DelvLab record under the same ID. When PartYN is
' true, Prodset must already sit on the line's product, and CsgnSet and CsgnAreaSet need indexes
' because they are searched with Seek. Any exception is logged, copied into errorMessage and
' reported as a False return.
Imports System.Reflection
Imports Microsoft.Office.Interop.Access.Dao

Partial Class UpdateInvoice

    ' ******************************************************************************
    ' Update transactions files here
    ' ******************************************************************************
    Function TrnUpdateDAO(ByRef tbl As Recordset, Row As Integer,
                       TransType As String, PartYN As Boolean) As Boolean
        ' update trn file commercial entry
        Try

            ' Wh is the warehouse whose consignment location and stock quantity are read later,
            ' while WhCheck can differ only when a transfer is routed through the transit area.
            Dim Wh As String = ""
            Dim WhCheck As String = ""
            Dim LineOn As Integer = Row

            Dim Multiply As Integer = 1

            ' Multiply is -1 only for InvType "C", which flips the sign of every quantity and
            ' value written below, and it decides whether serials are assigned or released.
            If InvType = "C" Then Multiply = -1

            Dim SupplyN As Double = Val(getO(stkO, LineOn, "Supp"))
            Dim UnitCostN As Double = Val(getO(stkO, LineOn, "UnitCost"))
            Dim PriceN As Double = Val(getO(stkO, LineOn, "Price"))
            Dim FOBN As Double = Val(getO(stkO, LineOn, "Nett"))
            Dim ProfitN As Double
            Dim SalesTaxN As Double
            Dim TaxPerc As Double = TaxpcDAO(getO(stkO, LineOn, "TaxCode"))

            Dim PreTaxPrice As Double
            Dim TaxPrice As Double

            ' With GSTInvPrice zero, prices exclude tax; for example Nett 100 at 15% gives
            ' SalesTax 15, and Price 50 gives TaxPrice 57.5, unless the customer's TaxNumber is
            ' EXEMPT.
            If GSTInvPrice = 0 Then
                SalesTaxN = FOBN * TaxPerc / 100
                If Trim(getO(pbsO, 1, "TaxNumber")) = "EXEMPT" Then SalesTaxN = 0
                ProfitN = SupplyN * (PriceN - UnitCostN)
                FOBN = FOBN
                PreTaxPrice = PriceN
                TaxPrice = PriceN * (100 + TaxPerc) / 100
                If Trim(getO(pbsO, 1, "TaxNumber")) = "EXEMPT" Then TaxPrice = PriceN

            Else
                ' Here prices already include tax, so the tax is backed out; for example Nett 115
                ' at 15% gives SalesTax 115 / 1.15 * 0.15 = 15, FOBN becomes 100, and Price 57.5
                ' gives PreTaxPrice 50.
                SalesTaxN = FOBN / ((100 + TaxPerc) / 100) * TaxPerc / 100
                If Trim(getO(pbsO, 1, "TaxNumber")) = "EXEMPT" Then SalesTaxN = 0
                ProfitN = SupplyN * (PriceN - UnitCostN) - SalesTaxN
                FOBN = FOBN - SalesTaxN
                PreTaxPrice = PriceN / ((100 + TaxPerc) / 100)
                If Trim(getO(pbsO, 1, "TaxNumber")) = "EXEMPT" Then PreTaxPrice = PriceN
                TaxPrice = PriceN
            End If


            ' CG and CT transactions carry no profit whichever pricing branch ran above.
            If TransType = "CG" Or TransType = "CT" Then ProfitN = 0
            If AddNewRec(tbl) = False Then Throw New Exception("Error TrnUpdate " & errorMessage)
            Qtrn(tbl, "PartsLabour", "P")
            ' The ID is the transaction type followed by the trimmed invoice number, and the
            ' DelvLab block below reuses this same key.
            Qtrn(tbl, "ID", TransType & Trim(InvoiceNo))
            Qtrn(tbl, "Reference", getO(pbsO, 1, "CustCode"))
            Qtrn(tbl, "OrderNo", getO(pbsO, 1, "OrderNo"))
            ' 08/06/2023 11:44 - added check for exclude stock adjustment 
            If Val(getO(pbsO, 1, "AdjustStock")) = 0 Then Qtrn(tbl, "OrderNo", "No Stk Adj")
            Qtrn(tbl, "PackSlip", getO(pbsO, 1, "PackSlip"))
            Qtrn(tbl, "InvNo", InvoiceNo)
            Qtrn(tbl, "DueDate", DueDateDT.ToString("dd/MMM/yyyy"))
            Qtrn(tbl, "ShipDate", PBSDateDT.ToString("dd/MMM/yyyy"))
            Qtrn(tbl, "LastModified", PBSDateDT.ToString("dd/MMM/yyyy"))

            Qtrn(tbl, "TrnType", TransType)
            Qtrn(tbl, "UserID", PBSUser)
            Qtrn(tbl, "SalesMan", getO(pbsO, 1, "SalesMan"))

            Wh = CsgnList
            WhCheck = CsgnList
            ' When the consignment flag is off, FromArea and ToArea are not written, and Wh stays
            ' at CsgnList.
            If Infoset.Fields("CsgnYN").Value = True Then
                Qtrn(tbl, "FromArea", Trim(CsgnList))
                Wh = CsgnList
                WhCheck = CsgnList
                If InvType = "X" Then
                    Qtrn(tbl, "FromArea", CsgnFrom)
                    Wh = CsgnFrom
                    Qtrn(tbl, "ToArea", Trim(CsgnList))

                    ' For an X transfer into an area flagged UseTransitArea, ToArea and WhCheck
                    ' become TRNST, while Wh stays at the source area CsgnFrom.
                    If isTransitAreaDAO(CsgnFrom, CsgnList) = -1 Then
                        CsgnAreaSet.Seek("=", CsgnList)
                        WhCheck = CsgnList
                        If CsgnAreaSet.NoMatch = False Then
                            If CsgnAreaSet.Fields("UseTransitArea").Value = True Then
                                Qtrn(tbl, "ToArea", Trim("TRNST"))
                                WhCheck = "TRNST"
                            End If
                        End If
                    End If
                End If
            End If

            Qtrn(tbl, "Part", getO(stkO, LineOn, "Part"))
            Qtrn(tbl, "Desc", getO(stkO, LineOn, "Desc"))

            ' Build SerialNumber table with part,serial,cust,invoicedate,invoiceno 
            Dim SerialS As String = Trim(getO(stkO, LineOn, "SerialNo"))
            Dim PartS As String = Trim(getO(stkO, LineOn, "Part"))
            If SerialS > "" And PartS > "" And (InvType = "I" Or InvType = "C") Then
                Dim MyPos As Integer = InStr(SerialS, ",")
                ' A multi-serial line stores its first serial plus a marker, so "A1,A2" gives
                ' SerialNo "A1+" and keeps the full list in SerialNumbers; both are cut to the
                ' field size.
                If MyPos > 0 Then
                    Qtrn(tbl, "SerialNo", Left(Mid(SerialS, 1, MyPos - 1) & "+", tbl.Fields("SerialNo").Size))
                Else
                    Qtrn(tbl, "SerialNo", Left(SerialS, tbl.Fields("SerialNo").Size))
                End If
                Qtrn(tbl, "SerialNumbers", Left(SerialS, tbl.Fields("SerialNumbers").Size))

                Dim SerialSet As Recordset = Pbsdb.OpenRecordset("SerialNumbers")
                SerialSet.Index = "PartSerialNumber"

                ' Each piece of the split is looked up by part and serial, and a new row is added
                ' when no match is found, so repeating a serial updates the existing row.
                Dim ss = SerialS.Split(",")
                Dim s As Integer = 0

                For s = 0 To ss.Length - 1
                    SerialSet.Seek("=", PartS, ss(s))
                    If SerialSet.NoMatch = True Then
                        AddNewRec(SerialSet)
                    Else
                        EditRec(SerialSet)
                    End If
                    SerialSet.Fields("SerialNumber").Value = ss(s)
                    SerialSet.Fields("Part").Value = PartS

                    ' A serial is assigned to this customer when it has no customer yet or the
                    ' signed supply is zero or positive; a credit of 2 gives -2, which clears the
                    ' sale details.
                    If Trim(SerialSet.Fields("CustCode").Value & "") = "" Or SupplyN * Multiply >= 0 Then
                        SerialSet.Fields("CustCode").Value = getO(pbsO, 1, "CustCode")
                        SerialSet.Fields("SaleDate").Value = DueDateDT.ToString("dd/MMM/yyyy")
                        If getO(pbsO, 1, "OrderNo") > "" Then SerialSet.Fields("Reference").Value = getO(pbsO, 1, "OrderNo")
                        SerialSet.Fields("SaleInvoice").Value = Trim(InvoiceNo)
                    Else
                        SerialSet.Fields("CustCode").Value = System.DBNull.Value
                        SerialSet.Fields("SaleDate").Value = System.DBNull.Value
                        SerialSet.Fields("SaleInvoice").Value = System.DBNull.Value
                    End If
                    UpdateRec(SerialSet)
                Next

                SerialSet.Close()
            End If

            ' TaxCode is copied only when the line has one, but TaxPerc below is always looked up
            ' from it.
            If Trim(getO(stkO, LineOn, "TaxCode")) > "" Then Qtrn(tbl, "TaxCode", getO(stkO, LineOn, "TaxCode"))
            Qtrn(tbl, "RetailTax", Val(getO(stkO, LineOn, "RetailTax")) * Multiply)

            ' For a credit, Ord 5 and Supp 3 are stored as -5 and -3.
            Qtrn(tbl, "Ord", Val(getO(stkO, LineOn, "Ord")) * Multiply)
            Qtrn(tbl, "Supp", Val(getO(stkO, LineOn, "Supp")) * Multiply)
            Qtrn(tbl, "BkOrd", Val(getO(stkO, LineOn, "BOrd")) * Multiply)
            ' recommitting when revision occurs on partially processed orders where you 
            ' FORCE CLOSE or revise a backorder intake
            If TransType = "BO" Then
                ' A BO transaction records only the back-order quantity, so ordered and supplied
                ' quantities are forced to zero.
                Qtrn(tbl, "BkOrd", Val(getO(stkO, LineOn, "BOrd")) * Multiply)
                Qtrn(tbl, "Ord", 0)
                Qtrn(tbl, "Supp", 0)
            End If
            Qtrn(tbl, "RefPrice", Val(getO(stkO, LineOn, "RefPrice")))
            ' RefPrice falls back to Retail when RefPrice is zero and Retail is positive.
            If Val(getO(stkO, LineOn, "RefPrice")) = 0 And Val(getO(stkO, LineOn, "Retail")) > 0 Then
                Qtrn(tbl, "RefPrice", Val(getO(stkO, LineOn, "Retail")))
            End If
            Qtrn(tbl, "Disc", Trim(getO(stkO, LineOn, "Disc")))
            Qtrn(tbl, "Price", Val(getO(stkO, LineOn, "Price")))
            Qtrn(tbl, "InvPrice", Val(getO(stkO, LineOn, "Price")))
            ' FOB falls back to the line price when the line's FOB is zero.
            If Val(getO(stkO, LineOn, "FOB")) <> 0 Then
                Qtrn(tbl, "FOB", Val(getO(stkO, LineOn, "FOB")))
            Else
                Qtrn(tbl, "FOB", Val(getO(stkO, LineOn, "Price")))
            End If

            Qtrn(tbl, "Nett", Val(getO(stkO, LineOn, "Nett")) * Multiply)
            ' Commitments take the opposite sign to supply, so an invoice supplying 3 gives
            ' CommitQty -3, and a credit gives +3.
            Qtrn(tbl, "CommitVal", Val(getO(stkO, LineOn, "UnitCost")) * Multiply * -1)
            Qtrn(tbl, "CommitQty", Val(getO(stkO, LineOn, "Supp")) * Multiply * -1)
            ' TaxStatus keeps just the first character of the customer's TaxNumber.
            Qtrn(tbl, "TaxStatus", Left(getO(pbsO, 1, "TaxNumber"), 1))

            Qtrn(tbl, "SalesTax", SalesTaxN * Multiply)
            ' Profit and loss
            Qtrn(tbl, "Cost", Val(getO(stkO, LineOn, "UnitCost")))
            Qtrn(tbl, "Profit", ProfitN * Multiply)
            Qtrn(tbl, "EnteredFrom", "IE")
            Qtrn(tbl, "Source", trnSource)
            Qtrn(tbl, "RefNote", Trim(getO(stkO, LineOn, "CustomerPart")))

            Qtrn(tbl, "TaxPerc", TaxpcDAO(Trim(getO(stkO, LineOn, "TaxCode"))))

            Qtrn(tbl, "PreTaxPrice", PreTaxPrice)
            Qtrn(tbl, "TaxPrice", TaxPrice)


            Qtrn(tbl, "GST", SalesTaxN * Multiply)

            ' Product-derived fields are filled only for part lines and read from Prodset's
            ' current record.
            If PartYN Then
                Qtrn(tbl, "DutyRate", Val(Prodset.Fields("Weight").Value & "") * Val(getO(stkO, LineOn, "Supp")))
                Qtrn(tbl, "Location", Left(Trim(Prodset.Fields("Location").Value & ""), tbl.Fields("Location").Size))
                If CsgnYN Then
                    ' The consignment location for this part and warehouse overrides the product
                    ' location, except in CsgnWH when that location is blank or TBA; a non-blank
                    ' multiLocationLine then overrides both.
                    CsgnSet.Seek("=", getO(stkO, LineOn, "Part"), Wh)
                    If CsgnSet.NoMatch = False Then
                        Qtrn(tbl, "Location", Left(Trim(CsgnSet.Fields("Location").Value & ""), tbl.Fields("Location").Size))
                        If Wh = CsgnWH And (Trim(CsgnSet.Fields("Location").Value & "") = "" Or Trim(CsgnSet.Fields("Location").Value & "") = "TBA") Then
                            Qtrn(tbl, "Location", Left(Trim(Prodset.Fields("Location").Value & ""), tbl.Fields("Location").Size))
                        End If
                    End If
                End If
                ' 10/19/2006 12:30 p..m.
                If multiLocationLine > "" Then
                    Qtrn(tbl, "Location", Left(multiLocationLine, tbl.Fields("Location").Size))
                End If
                Qtrn(tbl, "AltPart", Left(Prodset.Fields("PackSize").Value & "", tbl.Fields("AltPart").Size))
                Qtrn(tbl, "GrpCode", Left(Prodset.Fields("GrpCode").Value & "", tbl.Fields("GrpCode").Size))
                Qtrn(tbl, "Category", Left(Prodset.Fields("Category").Value & "", tbl.Fields("Category").Size))
                ' PackSize joins up to 6 characters of UnitSale and 3 of UnitQty with a space.
                Qtrn(tbl, "PackSize", Left(Prodset.Fields("UnitSale").Value & "", 6) & " " & Left(Prodset.Fields("UnitQty").Value & "", 3))
                Qtrn(tbl, "SubGroup", Left(Prodset.Fields("SubGroup").Value & "", tbl.Fields("SubGroup").Size))
                Qtrn(tbl, "PalletQty", Val(getO(stkO, LineOn, "PalletQty")))
                Qtrn(tbl, "BoxQty", Val(getO(stkO, LineOn, "BoxQty")))
                Qtrn(tbl, "PieceQty", Val(getO(stkO, LineOn, "PieceQty")))
                PromoLine = 0
                ' PromoLine, which is not local, is set to -1 only when both promotion dates are
                ' valid and the due date falls inclusively between them.
                If IsDate(Prodset.Fields("Prostdate").Value) And IsDate(Prodset.Fields("ProFindate").Value) Then
                    If DueDateDT >= Prodset.Fields("Prostdate").Value And DueDateDT <= Prodset.Fields("ProFindate").Value Then PromoLine = -1
                End If
                Qtrn(tbl, "Promoline", PromoLine)

                ' Instkqty covers all areas, while WHQty uses WhCheck for CT and Wh otherwise, so
                ' a CT routed through transit reads TRNST stock.
                Qtrn(tbl, "Instkqty", getInStkQtyDAO(getO(stkO, LineOn, "Part"), "ALL", CsgnYN))
                If TransType = "CT" Then
                    Qtrn(tbl, "WHQty", getInStkQtyDAO(getO(stkO, LineOn, "Part"), WhCheck, CsgnYN))
                Else
                    Qtrn(tbl, "WHQty", getInStkQtyDAO(getO(stkO, LineOn, "Part"), Wh, CsgnYN))
                End If
                ' 01/07/2013 11:36 four KEEP_ZERO stock items always set to not adjust stock

                If Prodset.Fields("ZeroStock").Value = True Or Val(getO(pbsO, 1, "AdjustStock")) = 0 Then Qtrn(tbl, "OrderNo", "No Stk Adj")

            End If
            ' UserID is written again here, this time cut to the field size.
            Qtrn(tbl, "UserID", Left(PBSUser, tbl.Fields("Userid").Size))
            Qtrn(tbl, "Lne", LineOn)
            Qtrn(tbl, "DeptCode", getO(pbsO, 1, "CurrentDept"))
            Qtrn(tbl, "Hour", Hour(Now))
            Qtrn(tbl, "BatchNo", recBatchNo)
            ' Once this update succeeds, the transaction row stays saved even if the DelvLab step
            ' later fails and returns False.
            If UpdateRec(tbl) = False Then Throw New Exception("Error TrnUpdate " & errorMessage)

            '/  10/04/07 1.30pm update delvlab file 
            If TransType = "BO" And fnTrue(getO(pbsO, 1, "UpdateDelvLab")) Then
                Dim MyId = TransType & Trim(InvoiceNo)
                Dim DelvSet As Recordset = Pbsdb.OpenRecordset("DelvLab")
                DelvSet.Index = "ID"
                ' The DelvLab row is found or created under the same ID as the transaction, so
                ' each invoice keeps a single delivery record.
                DelvSet.Seek("=", MyId)
                If DelvSet.NoMatch = True Then
                    AddNewRec(DelvSet)
                    DelvSet.Fields("ID").Value = MyId
                Else
                    EditRec(DelvSet)
                End If
                DelvSet.Fields("CustCode").Value = getO(pbsO, 1, "CustCode")
                ' Each delivery field is overwritten only when its source value is non-empty,
                ' which preserves earlier values on an edit.
                If getO(pbsO, 1, "OrderNo") > "" Then DelvSet.Fields("OrderNo").Value = Mid(getO(pbsO, 1, "OrderNo"), 1, DelvSet.Fields("OrderNo").Size)
                If getO(pbsO, 1, "PackSlipNo") > "" Then DelvSet.Fields("PackSlip").Value = Mid(getO(pbsO, 1, "PackSlipNo"), 1, DelvSet.Fields("PackSlip").Size)
                If Trim(InvoiceNo) > "" Then DelvSet.Fields("InvoiceNo").Value = Mid(Trim(InvoiceNo), 1, DelvSet.Fields("InvoiceNo").Size)
                If getO(pbsO, 1, "Courier") > "" Then DelvSet.Fields("Courier").Value = Mid(getO(pbsO, 1, "Courier"), 1, DelvSet.Fields("Courier").Size)
                If getO(pbsO, 1, "DelNme") > "" Then DelvSet.Fields("DelName").Value = Mid(getO(pbsO, 1, "DelNme"), 1, DelvSet.Fields("DelName").Size)
                If getO(pbsO, 1, "DelAd1") > "" Then DelvSet.Fields("DelAd1").Value = Mid(getO(pbsO, 1, "DelAd1"), 1, DelvSet.Fields("DelAd1").Size)
                If getO(pbsO, 1, "DelAd2") > "" Then DelvSet.Fields("DelAd2").Value = Mid(getO(pbsO, 1, "DelAd2"), 1, DelvSet.Fields("DelAd2").Size)
                If getO(pbsO, 1, "DelAd3") > "" Then DelvSet.Fields("DelAd3").Value = Mid(getO(pbsO, 1, "DelAd3"), 1, DelvSet.Fields("DelAd3").Size)
                If Trim(getO(pbsO, 1, "Note")) > "" Then DelvSet.Fields("Message").Value = Mid(getO(pbsO, 1, "Note"), 1, DelvSet.Fields("Message").Size)
                ' The Note variable takes precedence over the header Note because it is written
                ' last.
                If Trim(Note) > "" Then DelvSet.Fields("Message").Value = Mid(Note, 1, DelvSet.Fields("Message").Size)
                DelvSet.Fields("DueDate").Value = DueDateDT.ToString("dd/MMM/yyyy")

                UpdateRec(DelvSet)
                DelvSet.Close()
            End If

            Return True
        Catch ex As Exception
            ' The error is logged with the class and method names, and the caller reads
            ' errorMessage after a False return.
            LogError(Me.GetType.Name + " : " + MethodBase.GetCurrentMethod.Name, ex.Message)
            errorMessage = ex.Message
            Return False
        End Try
    End Function

End Class
