' Builds one sales transaction row in the DAO recordset passed in, from one line of the stock grid
' (stkO) and the header values (pbsO). It first positions Custset on the header customer, then
' works out sales tax and profit depending on GSTIncPrice and writes the profit back to the grid
' line. Only after that does it add the record and fill fields according to QOIType ("I"/"C", "O",
' "Q" or "S"). For "I"/"C" lines with a part and serial numbers it also adds or updates rows in
' the SerialNumbers table. It relies on shared state set up elsewhere: Custset, Prodset positioned
' on the line's product, Infoset, the document numbers and dates. On any failure it logs the
' error, leaves the message in errorMessage and returns False.
Imports Microsoft.Office.Interop.Access
Imports System.Data.SqlClient
Imports PeachDataServerSQL.PBS

Partial Friend Class UpdatePOS

    ''' <summary>
    ''' Row is both the grid line read from stkO and the value stored in Lne. TransType is written
    ''' unchanged to TrnType. PartYN decides whether product group, stock and tax fields are copied
    ''' from Prodset.
    ''' </summary>
    Function TrnUpdate(ByVal stkset As Dao.Recordset, ByVal Row As Integer, ByVal TransType As String, ByVal PartYN As Boolean) As Boolean
        'Creates the transaction record in the PBS database.
        Try
            Dim sign As Integer
            Dim Line As Integer

            Dim PartNo As String
            Dim Desc As String
            Dim trnCode As String      'Tax Code Used
            Dim LineDisc As String
            Dim Ord As Single
            Dim Supp As Single
            Dim Bord As Single
            Dim TaxCodePC As Single    'Tax Code Rate
            Dim CostPrice As Double
            Dim LineDate As String
            Dim LineSalePrice As Double
            Dim LineRefPrice As Double
            Dim LineNett As Double
            Dim LineGSTExNett As Double
            Dim LineSalesTax As Double
            Dim Profit As Double

            ' Custset stays on this customer for the whole method, because GSTExempt is read from
            ' it several times below. A missing customer throws before any record is added.
            Custset.Seek("=", Trim(getO(pbsO, 1, "CustCode")))
            If Custset.NoMatch Then Throw New Exception("Customer Not Found.")

            ' sign becomes -1 when InvType is "C". It negates quantities, Nett, tax and profit in
            ' the branches that use it; the "O" and "S" quantity branches ignore it.
            sign = 1
            LineDate = getO(pbsO, 1, "ShipDate")
            If InvType = "C" Then sign = -1

            Line = Row
            PartNo = getO(stkO, Line, "Part")
            trnCode = getO(stkO, Line, "TaxCode")
            Desc = getO(stkO, Line, "Desc")
            LineDisc = getO(stkO, Line, "Disc")
            ' Val turns blank or non-numeric grid text into 0, so empty quantity cells count as
            ' zero.
            Ord = Val(getO(stkO, Line, "Ord"))
            Supp = Val(getO(stkO, Line, "Supp"))
            Bord = Val(getO(stkO, Line, "BOrd"))

            CostPrice = Val(getO(stkO, Line, "UnitCost"))
            LineSalePrice = Val(getO(stkO, Line, "Price"))
            LineRefPrice = Val(getO(stkO, Line, "RefPrice"))

            LineNett = Val(getO(stkO, Line, "Nett"))

            TaxCodePC = cSng(TaxpcDAO(getO(stkO, Line, "TaxCode")))
            If GSTIncPrice = False Then
                ' With exclusive prices the tax is added on top. For example, Nett 100 at rate 15
                ' gives tax 15, and profit is Supp times the margin with no tax deducted.
                LineSalesTax = LineNett * TaxCodePC / 100
                If Custset.Fields.Item("GSTExempt").Value = True Then LineSalesTax = 0
                Profit = Supp * (LineSalePrice - CostPrice)
                putO(stkO, Line, "Profit", CStr(Profit))
                LineGSTExNett = LineNett
            Else
                ' With inclusive prices the tax is taken out of Nett. For example, Nett 115 at
                ' rate 15 gives 115 / 1.15 * 0.15 = 15. Profit then deducts that tax.
                LineSalesTax = LineNett / ((100 + TaxCodePC) / 100) * TaxCodePC / 100
                If Custset.Fields.Item("GSTExempt").Value = True Then LineSalesTax = 0
                Profit = Supp * (LineSalePrice - CostPrice) - LineSalesTax
                putO(stkO, Line, "Profit", CStr(Profit))
                LineGSTExNett = LineNett - LineSalesTax
            End If

            Line = Row

            ' The new record must be open before any field is set. If AddNewRec fails, the
            ' exception carries its errorMessage into the catch block.
            If AddNewRec(stkset) = False Then Throw New Exception("Error TrnUpdate " & errorMessage)

            ' *************************************************************************************************
            ' Field Definitions

            If QOIType = "I" Or QOIType = "C" Then
                ' ID is a type prefix followed by the trimmed document number, so all lines of one
                ' document share an ID.
                stkset.Fields.Item("ID").Value = "IE" & Trim(InvoiceNo)
                stkset.Fields.Item("Invno").Value = InvoiceNo
            ElseIf QOIType = "O" Then
                ' This ShipDate may be replaced just below by the lay-by date.
                stkset.Fields.Item("ShipDate").Value = PbsDateDT.ToString("dd/MMM/yyyy")
                stkset.Fields.Item("ID").Value = "CO" & Trim(PackSlipNo)
                stkset.Fields.Item("Packslip").Value = PackSlipNo

                If Recall <> "R" Then ' Retrieved and not posted, already has correct values
                    ' A lay-by of more than 0.01 weeks moves ShipDate that many weeks past
                    ' DueDateDT. For example, LayByWks 4 gives a date 28 days after the due date.
                    If Val(Infoset.Fields.Item("LayByWks").Value & "") > 0.01 Then
                        Dim dateVar As Date = DueDateDT
                        If IsDate(dateVar) Then
                            dateVar = DateAdd("ww", Val(Infoset.Fields.Item("LayByWks").Value & ""), dateVar)
                            stkset.Fields.Item("ShipDate").Value = dateVar
                        End If
                    End If
                End If
                ' Status is a fixed-width packed string. Characters 1-2 go to status, 3-12 to
                ' LaybyRef and 13-22 to LaybyOrd, and each part is written only when it is not
                ' blank.
                If Trim(Mid$(getO(stkO, Line, "Status"), 1, 2)) > "" Then  'LayBy line
                    stkset.Fields.Item("status").Value = Mid$(getO(stkO, Line, "Status"), 1, 2)
                End If
                If Trim(Mid$(getO(stkO, Line, "Status"), 3, 10)) > "" Then  'LayBy line
                    stkset.Fields.Item("LaybyRef").Value = Mid$(getO(stkO, Line, "Status"), 3, 10)
                End If
                If Trim(Mid$(getO(stkO, Line, "Status"), 13, 10)) > "" Then  'LayBy line
                    stkset.Fields.Item("LaybyOrd").Value = Mid$(getO(stkO, Line, "Status"), 13, 10)
                End If
            ElseIf QOIType = "Q" Then
                stkset.Fields.Item("ID").Value = "QT" & Trim(QuoteNo)
                stkset.Fields.Item("Packslip").Value = PackSlipNo
            ElseIf QOIType = "S" Then
                stkset.Fields.Item("ID").Value = "CO" & Trim(PackSlipNo)
                stkset.Fields.Item("Packslip").Value = PackSlipNo
                stkset.Fields.Item("Suspended").Value = True
            End If
            stkset.Fields.Item("TrnType").Value = TransType
            stkset.Fields.Item("Lne").Value = Line

            stkset.Fields.Item("Reference").Value = getO(pbsO, 1, "CustCode")
            If Trim(getO(pbsO, 1, "OrderNo")) > "" Then
                stkset.Fields.Item("OrderNo").Value = getO(pbsO, 1, "OrderNo")
            End If
            stkset.Fields.Item("DueDate").Value = DueDateDT.ToString("dd/MMM/yyyy")
            stkset.Fields.Item("LastModified").Value = PbsDateDT.ToString("dd/MMM/yyyy")

            If TransType = "CO" Then 'Quote, Order
            End If

            If PartNo > "" Then stkset.Fields.Item("Part").Value = PartNo
            If Desc > "" Then
                ' Text is cut to the field's defined Size, so long grid text cannot exceed the
                ' column width.
                stkset.Fields.Item("Desc").Value = Trim(Left(Desc, stkset.Fields.Item("Desc").Size))
            End If
            If trnCode > "" Then stkset.Fields.Item("TaxCode").Value = Left(trnCode, stkset.Fields.Item("TaxCode").Size)

            ' Type "O" stores only the outstanding quantity, unsigned. For example, Ord 5 and Supp
            ' 2 store Ord 3 with Supp 0. Type "S" stores the raw values, and every other type
            ' applies sign.
            If QOIType = "O" Then
                stkset.Fields.Item("Ord").Value = Ord - Supp
                stkset.Fields.Item("Supp").Value = 0
                stkset.Fields.Item("BkOrd").Value = Bord
            ElseIf QOIType = "S" Then
                stkset.Fields.Item("Ord").Value = Ord
                stkset.Fields.Item("Supp").Value = Supp
                stkset.Fields.Item("BkOrd").Value = 0
            Else
                stkset.Fields.Item("Ord").Value = Ord * sign
                stkset.Fields.Item("Supp").Value = Supp * sign
                stkset.Fields.Item("BkOrd").Value = Bord * sign
            End If

            ' RefPrice keeps whichever is larger, the reference price or the sale price.
            If LineRefPrice > LineSalePrice Then
                stkset.Fields.Item("RefPrice").Value = LineRefPrice
            Else
                stkset.Fields.Item("RefPrice").Value = LineSalePrice
            End If

            If LineDisc > "" Then stkset.Fields.Item("Disc").Value = LineDisc
            stkset.Fields.Item("Price").Value = LineSalePrice
            stkset.Fields.Item("InvPrice").Value = LineSalePrice
            stkset.Fields.Item("TaxPrice").Value = LineSalePrice

            ' Nett is recomputed here from quantity times price and replaces the grid Nett used
            ' for the tax above. For example, type "O" with Ord 5, Supp 2 and Price 10 gives Nett
            ' 30.
            If QOIType = "O" Then
                LineNett = (Ord - Supp) * LineSalePrice
                stkset.Fields.Item("Nett").Value = LineNett
            Else
                LineNett = Supp * LineSalePrice
                stkset.Fields.Item("Nett").Value = LineNett * sign
            End If

            If QOIType = "I" Or QOIType = "C" Then
                ' Commitment runs opposite to the signed supplied quantity. An "I" line with Supp
                ' 2 and cost 4 gives CommitQty -2 and CommitVal -8; a credit gives +2 and +8.
                stkset.Fields.Item("CommitVal").Value = CostPrice * Supp * sign * -1
                stkset.Fields.Item("CommitQty").Value = Supp * sign * -1
                stkset.Fields.Item("ShipDate").Value = PbsDateDT.ToString("dd/MMM/yyyy")
            End If

            ' These tax values come from the grid-based calculation and may be overwritten by the
            ' inclusive-price branch below.
            stkset.Fields.Item("SalesTax").Value = LineSalesTax * sign
            stkset.Fields.Item("GST").Value = LineSalesTax * sign

            If GSTIncPrice = False Then    'Deduct Sales Tax
                If Supp <> 0 Then
                    TaxCodePC = cSng(Taxpc(trnCode))
                    ' PreTaxPrice is the per-unit price net of tax, using the recomputed Nett.
                    ' When Supp is zero it instead divides the sale price by PrimaryGSTRate, so it
                    ' never divides by zero.
                    stkset.Fields.Item("PreTaxPrice").Value = (LineNett - LineSalesTax) / Supp
                Else
                    stkset.Fields.Item("PreTaxPrice").Value = LineSalePrice / ((100 + PrimaryGSTRate) / 100)
                End If
            Else
                ' The sale price is the default PreTaxPrice and is kept for GST-exempt customers.
                ' For others, tax is recalculated from the recomputed Nett. For example, Nett 115
                ' at rate 15 gives tax 15 and PreTaxPrice (115 - 15) / Supp.
                stkset.Fields.Item("PreTaxPrice").Value = LineSalePrice
                If Custset.Fields.Item("GSTExempt").Value = False Then
                    If Supp <> 0 Then
                        TaxCodePC = cSng(Taxpc(trnCode))
                        LineSalesTax = LineNett - LineNett / ((100 + TaxCodePC) / 100)
                        stkset.Fields.Item("PreTaxPrice").Value = (LineNett - LineSalesTax) / Supp
                    Else
                        stkset.Fields.Item("PreTaxPrice").Value = LineSalePrice / ((100 + PrimaryGSTRate) / 100)

                    End If
                    stkset.Fields.Item("GST").Value = LineSalesTax * sign
                    stkset.Fields.Item("SalesTax").Value = LineSalesTax * sign
                End If
            End If
            ' Whatever branch ran above, an exempt customer ends with zero GST and SalesTax.
            If Custset.Fields.Item("GSTExempt").Value = True Then
                stkset.Fields.Item("GST").Value = 0
                stkset.Fields.Item("SalesTax").Value = 0
            End If

            stkset.Fields.Item("Cost").Value = CostPrice
            ' Profit comes from the earlier tax branch, so inclusive-price profit already excludes
            ' tax.
            stkset.Fields.Item("Profit").Value = Profit * sign
            ' *****************************************************************
            ' Headings

            If Trim(getO(pbsO, 1, "SalesMan")) > "" Then
                stkset.Fields.Item("SalesMan").Value = Left(Trim(getO(pbsO, 1, "SalesMan")), stkset.Fields.Item("SalesMan").Size)
            End If
            If Trim(getO(stkO, Line, "SerialNo")) > "" Then
                stkset.Fields.Item("SerialNo").Value = Left(getO(stkO, Line, "SerialNo"), stkset.Fields.Item("SerialNo").Size)
            End If

            ' Serials is a comma-separated list. For example, "A1,B2" stores SerialNo "A1+",
            ' meaning the first serial plus a marker for more, while SerialNumbers keeps the whole
            ' list, cut to the field size.
            Dim Serials As String = Trim(getO(stkO, Line, "SerialNo"))
            If (Serials > "" And PartNo > "" And (QOIType = "I" Or QOIType = "C")) Then
                Dim i As Integer = InStr(Serials, ",")
                If i > 0 Then
                    stkset.Fields.Item("SerialNo").Value = Left(Mid(Serials, 1, i - 1) & "+", stkset.Fields.Item("SerialNo").Size)
                Else
                    stkset.Fields.Item("SerialNo").Value = Left(Serials, stkset.Fields.Item("SerialNo").Size)
                End If
                stkset.Fields.Item("SerialNumbers").Value = Left(Serials, stkset.Fields.Item("SerialNumbers").Size)

                'Update Serial Numbers Database
                Dim rece As Dao.Recordset
                ' Each part and serial pair is looked up through the PartSerialNumber index. A new
                ' row is added if none exists; otherwise the existing row is edited.
                rece = Pbsdb.OpenRecordset("SerialNumbers")
                rece.Index = "PartSerialNumber"
                Dim vntSerialNumbers = Serials.Split(","c)
                Dim intLoop = 0
                For intLoop = 0 To vntSerialNumbers.Length - 1
                    rece.Seek("=", PartNo, vntSerialNumbers(intLoop))
                    If rece.NoMatch Then
                        AddNewRec(rece)
                    Else
                        EditRec(rece)
                    End If
                    rece.Fields("SerialNumber").Value = vntSerialNumbers(intLoop)
                    rece.Fields("Part").value = PartNo
                    ' Sale details are set when the serial has no customer yet or the signed
                    ' quantity is not negative. A credit (sign -1) on a serial that already has a
                    ' customer clears the customer, sale date and invoice instead.
                    If Trim(rece.Fields.Item("CustCode").Value & "") = "" Or Supp * sign >= 0 Then
                        rece.Fields.Item("CustCode").Value = getO(pbsO, 1, "CustCode")
                        rece.Fields.Item("SaleDate").Value = DueDateDT.ToString("dd/MMM/yyyy")
                        If getO(pbsO, 1, "OrderNo") > "" Then rece.Fields.Item("Reference").Value = getO(pbsO, 1, "OrderNo")
                        rece.Fields.Item("SaleInvoice").Value = Trim(InvoiceNo)
                    Else
                        rece.Fields.Item("CustCode").Value = DBNull.Value
                        rece.Fields.Item("SaleDate").Value = DBNull.Value
                        rece.Fields.Item("SaleInvoice").Value = DBNull.Value
                    End If
                    UpdateRec(rece)
                Next
                rece.Close()
            End If

            stkset.Fields.Item("FOB").Value = Val(getO(stkO, Line, "Fob"))

            ' Hour stores only the hour of the current clock time when the record is written.
            stkset.Fields.Item("Hour").Value = Hour(Now)
            PromoLine = 0
            ' PromoLine is -1 (True) only when both product promotion dates are valid and
            ' DueDateDT falls within them, ends included.
            If IsDate(Prodset("Prostdate").value) And IsDate(Prodset("ProFindate").value) Then
                If (DueDateDT >= Prodset("Prostdate").value) And (DueDateDT <= Prodset("ProFindate").value) Then PromoLine = -1
            End If
            stkset.Fields.Item("Promoline").Value = PromoLine

            If PBSUser > "" Then
                stkset.Fields.Item("UserID").Value = Left(CStr(PBSUser), stkset.Fields.Item("Userid").Size)
            End If

            If Trim(getO(stkO, Line, "CustomerPart")) > "" Then
                stkset.Fields.Item("RefNote").Value = Left(Trim(getO(stkO, Line, "CustomerPart")), stkset.Fields.Item("RefNote").Size)
            End If

            ' *****************************************************************
            ' *****************************************************************
            ' *****************************************************************
            ' Parts

            If PartYN Then
                ' Product values override line values here. TaxCode is replaced by the product's
                ' code cut to one character, and TaxPerc is looked up from that product code.
                If Trim(Prodset("GrpCode").Value & "") > "" Then stkset.Fields.Item("GrpCode").Value = Left(Trim(Prodset("GrpCode").Value & ""), stkset.Fields.Item("GrpCode").Size)
                If Trim(Prodset("SubGroup").Value & "") > "" Then stkset.Fields.Item("SubGroup").Value = Left(Trim(Prodset("SubGroup").Value & ""), stkset.Fields.Item("SubGroup").Size)
                stkset.Fields.Item("Instkqty").Value = Val(Prodset("Instkqty").Value & "")
                stkset.Fields.Item("WHQty").Value = CsgnQty
                If Trim(Prodset("TaxCode").Value & "") > "" Then stkset.Fields.Item("TaxCode").Value = Left(Prodset("TaxCode").Value & "", 1)
                If Trim(Prodset("Category").Value & "") > "" Then stkset.Fields.Item("Category").Value = Left(Prodset("Category").Value & "", stkset.Fields.Item("Category").Size)
                stkset.Fields.Item("TaxPerc").Value = Taxpc(Prodset("TaxCode").Value & "")
                If ProductLocation > "" Then stkset.Fields.Item("Location").Value = Left(ProductLocation, stkset.Fields.Item("Location").Size)
            End If

            ' *****************************************************************
            ' Entry Details

            stkset.Fields.Item("BatchNo").Value = recBatchNo   'Group POS Area Transactions
            ' BatchNo groups this row with the other rows from the same POS area, as the existing
            ' comment says. The remaining fields tag where the entry came from.
            If CsgnIE > "" Then stkset.Fields.Item("FromArea").Value = CStr(CsgnIE)
            If Trim(getO(pbsO, 1, "CurrentDept")) > "" Then stkset.Fields.Item("DeptCode").Value = Trim(getO(pbsO, 1, "CurrentDept"))
            stkset.Fields.Item("EnteredFrom").Value = "POS"
            stkset.Fields.Item("Source").Value = "v12"
            stkset.Fields.Item("PartsLabour").Value = "P"
            If Val(getO(pbsO, 1, "StockOrder")) = 1 Then
                stkset.Fields.Item("StockOrder").Value = True
            Else
                stkset.Fields.Item("StockOrder").Value = False
            End If

            ' Items is incremented before the record is saved, so it also counts a line whose
            ' UpdateRec then fails.
            Items += 1

            ' *****************************************************************
            ' Update Details

            If UpdateRec(stkset) = False Then Throw New Exception("Error TrnUpdate " & errorMessage)
            TrnUpdate = True

        Catch ex As Exception
            ' The log entry names the class and method. errorMessage is overwritten with the
            ' exception text so the caller can read it after a False result.
            LogError(Me.GetType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod.Name, ex.Message)
            errorMessage = ex.Message
            TrnUpdate = False
        End Try
    End Function

End Class
