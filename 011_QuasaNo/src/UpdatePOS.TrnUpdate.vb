' Builds one stock transaction row for a point-of-sale document and writes it through a DAO
' recordset. The values come from one row of the stock line grid plus header values, and GST,
' profit and pretax price are worked out along the way. The current customer is looked up first,
' since its GSTExempt flag drives every tax figure. The row is then created with AddNewRec, filled
' according to QOIType, and saved with UpdateRec. For invoices and credits, each comma-separated
' serial number on the line is marked sold or returned in the SerialNumbers table. Any failure is
' logged, copied to PBS.errorMessage and reported as False.
Imports System.Linq
Imports System.Windows
Imports System.Data.OleDb
Imports Microsoft.Office.Interop.Access
Imports Microsoft.Office.Interop.Access.Dao
Imports System.IO
Imports System.Data.SqlClient
Partial Class UpdatePOS

    Public Function TrnUpdate(ByVal stkset As Recordset, ByVal Row As Integer _
                                , ByVal TransType As String, ByVal PartYN As Boolean) As Boolean
        Try
            Dim Part As String, Desc As String, Disc As String, BOrd As Single
            Dim TaxCode As String, SerialNo As String, SerialNumbers As String, CustomerPart As String
            Dim SaleInvoice As String, OrderNo As String, CustCode As String
            Dim TaxPercent As Single, Ord As Single, Supp As Single
            Dim nett As Double
            Dim LineProfit As Double, LineGST As Double, LineNett As Double, NewNett As Double
            Dim UnitCost As Double, PreTaxPrice As Double, RefPrice As Double, GrpCode As String, SubGroup As String, Location As String
            Dim overloadCheck As Single, Category As String
            Dim SerHoldArray() As String, SerialHoldNo As String, SalesMan As String
            Dim J As Integer
            Dim MatchItem As Boolean, qty As Single
            Dim price As Double
            ' Custset must already have an index on customer code. A missing customer throws
            ' before AddNewRec, so nothing is written for this line.
            Custset.Seek("=", Trim(PBS.getO(pbsO, 1, ("CustCode"))))
            If Custset.NoMatch Then
                Throw New Exception("Customer Not Found.")
            End If
            Dim t As Integer = 1

            Dim csgnDT As String = PBS.getO(pbsO, 1, "ShipDate")

            ' t is the sign multiplier: 1 normally and -1 when InvType is "C". It flips
            ' quantities, values, GST and profit on invoice and credit rows.
            If InvType = "C" Then t = -1
            Row = Row
            Part = PBS.getO(stkO, Row, "Part")
            TaxCode = PBS.getO(stkO, Row, "TaxCode")
            Desc = PBS.getO(stkO, Row, "Desc")
            Disc = PBS.getO(stkO, Row, "Disc")
            Ord = Val(PBS.getO(stkO, Row, "Ord"))
            Supp = Val(PBS.getO(stkO, Row, "Supp"))
            BOrd = Val(PBS.getO(stkO, Row, "BOrd"))
            UnitCost = Val(PBS.getO(stkO, Row, "UnitCost"))
            price = Val(PBS.getO(stkO, Row, "Price"))
            RefPrice = Val(PBS.getO(stkO, Row, "RefPrice"))
            nett = Val(PBS.getO(stkO, Row, "Nett"))
            ' Grid-level GST uses TaxpcDAO, while the GST-inclusive branch further down uses Taxpc
            ' for the same tax code.
            TaxPercent = TaxpcDAO(PBS.getO(stkO, Row, "TaxCode"))
            If GSTIncPrice = False Then
                ' GST-exclusive prices: tax is added on top of the grid nett. For example, nett
                ' 100 at 15% gives LineGST 15 and LineNett 100.
                LineGST = nett * TaxPercent / 100
                If Custset.Fields("GSTExempt").Value = True Then
                    LineGST = 0
                End If
                LineProfit = Supp * (price - UnitCost)
                PBS.putO(stkO, Row, "Profit", LineProfit)
                LineNett = nett
            Else
                ' GST-inclusive prices: the tax is extracted from nett. For example, nett 115 at
                ' 15% gives 115 / 1.15 * 0.15 = 15 and LineNett 100. The profit 2 * (57.5 - 40) =
                ' 35 then has the 15 GST removed, leaving 20.
                LineGST = nett / ((100 + TaxPercent) / 100) * TaxPercent / 100
                If Custset.Fields("GSTExempt").Value = True Then
                    LineGST = 0
                End If
                LineProfit = Supp * (price - UnitCost) - LineGST
                PBS.putO(stkO, Row, "Profit", LineProfit)
                LineNett = nett - LineGST
            End If
            Row = Row
            ' The new record must exist before any field is assigned. A failed add becomes an
            ' exception carrying the shared error message.
            If AddNewRec(stkset) = False Then Throw New Exception("Error TrnUpdate " + PBS.errorMessage)
            If QOIType = "I" Or QOIType = "C" Then '7/10/2013
                ' ID is built as a two-letter prefix plus the document number: "IE" for invoices
                ' and credits, "CO" for orders and suspended sales, "QT" for quotes.
                stkset.Fields("ID").Value = "IE" & Trim(InvoiceNo)
                stkset.Fields("Invno").Value = InvoiceNo
            ElseIf QOIType = "O" Then
                stkset.Fields("ShipDate").Value = PbsDateDT.ToString("dd/MMM/yyyy")
                stkset.Fields("ID").Value = "CO" & Trim(PackSlipNo)
                stkset.Fields("Packslip").Value = PackSlipNo
                If Recall <> "R" Then
                    ' Outside a recall, a lay-by week count above 0.01 replaces ShipDate with
                    ' DueDate plus that many weeks. For example, 4 weeks moves it 28 days past the
                    ' due date.
                    If Val(Infoset.Fields("LayByWks").Value & "") > 0.01 Then
                        Dim laydate As DateTime = DueDateDT
                        If IsDate(laydate) Then
                            laydate = DateAdd("ww", Val(Infoset.Fields("LayByWks").Value & ""), laydate)
                            stkset.Fields("ShipDate").Value = laydate
                        End If
                    End If
                End If
                '9/7/2014 Added and statement to show blank for status
                If Trim(Mid(PBS.getO(stkO, Row, "Status"), 1, 2)) > "" Then
                    stkset.Fields("status").Value = Mid(PBS.getO(stkO, Row, "Status"), 1, 2)
                End If
                If Trim(Mid(PBS.getO(stkO, Row, "Status"), 3, 10)) > "" Then
                    stkset.Fields("LaybyRef").Value = Mid(PBS.getO(stkO, Row, "Status"), 3, 10)
                End If
                If Trim(Mid(PBS.getO(stkO, Row, "Status"), 13, 10)) > "" Then
                    stkset.Fields("LaybyOrd").Value = Mid(PBS.getO(stkO, Row, "Status"), 13, 10)
                End If
            ElseIf QOIType = "Q" Then  'New stuff here 7/2/2013
                stkset.Fields("ID").Value = "QT" & Trim(QuoteNo)
                If PackSlipNo > "" Then
                    stkset.Fields("Packslip").Value = PackSlipNo
                End If
            ElseIf QOIType = "S" Then
                stkset.Fields("ID").Value = "CO" & Trim(PackSlipNo)
                stkset.Fields("Packslip").Value = PackSlipNo
                stkset.Fields("Suspended").Value = True
            End If
            stkset.Fields("TrnType").Value = TransType
            stkset.Fields("Lne").Value = Row
            stkset.Fields("Reference").Value = PBS.getO(pbsO, 1, "CustCode")
            If Trim(PBS.getO(pbsO, 1, "OrderNo")) > "" Then
                stkset.Fields("OrderNo").Value = PBS.getO(pbsO, 1, "OrderNo")
            End If
            stkset.Fields("DueDate").Value = DueDateDT.ToString("dd/MMM/yyyy")
            stkset.Fields("LastModified").Value = PbsDateDT.ToString("dd/MMM/yyyy")
            If TransType = "CO" Then
            End If
            If Part > "" Then stkset.Fields("Part").Value = Part
            If Desc > "" Then stkset.Fields("Desc").Value = Trim(Left(Desc, stkset.Fields("Desc").Size))
            If TaxCode > "" Then stkset.Fields("TaxCode").Value = Left(TaxCode, stkset.Fields("TaxCode").Size)

            'OK do the order figures.  Assign them to the correct fields
            If QOIType = "O" Then 'A Sales Order
                ' An order stores only the unsupplied quantity, Ord - Supp, with Supp zero. A
                ' suspended sale keeps the quantities as entered with no back order. Invoices and
                ' credits store all three quantities multiplied by t.
                stkset.Fields("Ord").Value = Ord - Supp
                stkset.Fields("Supp").Value = 0
                stkset.Fields("BkOrd").Value = BOrd
            ElseIf QOIType = "S" Then 'A Suspended Sale
                stkset.Fields("Ord").Value = Ord
                stkset.Fields("Supp").Value = Supp
                stkset.Fields("BkOrd").Value = 0
            Else  'An invoice or credit
                stkset.Fields("Ord").Value = Ord * t
                stkset.Fields("Supp").Value = Supp * t
                stkset.Fields("BkOrd").Value = BOrd * t
            End If
            ' RefPrice stores whichever is higher, the grid reference price or the selling price.
            If RefPrice > price Then
                stkset.Fields("RefPrice").Value = RefPrice
            Else
                stkset.Fields("RefPrice").Value = price
            End If
            If Disc > "" Then stkset.Fields("Disc").Value = Disc

            stkset.Fields("Price").Value = price
            stkset.Fields("InvPrice").Value = price
            stkset.Fields("TaxPrice").Value = price


            ' nett is recomputed here as quantity times price, replacing the grid Nett. Orders use
            ' the outstanding quantity (Ord - Supp) and everything else uses Supp. LineGST was
            ' already derived from the grid Nett above.
            If QOIType = "O" Then nett = (Ord - Supp) * price Else nett = Supp * price
            If QOIType = "O" Then
                stkset.Fields("Nett").Value = nett
            Else
                stkset.Fields("Nett").Value = nett * t
            End If
            If QOIType = "I" Or QOIType = "C" Then
                ' Commit quantity and value take the opposite sign of the supplied quantity. An
                ' invoice of 2 at cost 40 commits -2 and -80, while a credit (t = -1) commits +2
                ' and +80.
                stkset.Fields("CommitVal").Value = UnitCost * Supp * t * -1
                stkset.Fields("CommitQty").Value = Supp * t * -1
                stkset.Fields("ShipDate").Value = PbsDateDT.ToString("dd/MMM/yyyy")
            End If
            stkset.Fields("SalesTax").Value = LineGST * t
            stkset.Fields("GST").Value = LineGST * t

            'GST calculations
            'At tgis point in time, the nett variable contains the line values less disc
            'but including gst if gst is included in price

            'Calculate the pretax price
            If GSTIncPrice = False Then
                ' A zero supplied quantity cannot divide, so the pretax price falls back to
                ' removing PrimaryGSTRate from the unit price.
                If Supp <> 0 Then
                    TaxPercent = Taxpc(TaxCode)
                    stkset.Fields("PreTaxPrice").Value = (nett - LineGST) / Supp
                Else
                    stkset.Fields("PreTaxPrice").Value = price / ((100 + PrimaryGSTRate) / 100)
                End If
            Else 'GST included in price
                stkset.Fields("PreTaxPrice").Value = price
                ' For non-exempt customers with inclusive pricing, LineGST is recalculated from
                ' the recomputed nett and overwrites GST and SalesTax. For example, nett 230 at
                ' 15% with Supp 2 gives LineGST 30 and PreTaxPrice 100. Exempt customers keep
                ' PreTaxPrice equal to the price.
                If Custset.Fields("GSTExempt").Value = False Then
                    If Supp <> 0 Then
                        TaxPercent = Taxpc(TaxCode)
                        LineGST = nett - nett / ((100 + TaxPercent) / 100)
                        stkset.Fields("PreTaxPrice").Value = (nett - LineGST) / Supp
                    Else
                        stkset.Fields("PreTaxPrice").Value = price / ((100 + PrimaryGSTRate) / 100)
                    End If
                    stkset.Fields("GST").Value = LineGST * t
                    stkset.Fields("SalesTax").Value = LineGST * t
                End If
            End If
            ' Exemption is applied last, so GST and SalesTax end at zero whichever branch ran
            ' above.
            If Custset.Fields("GSTExempt").Value = True Then
                stkset.Fields("GST").Value = 0
                stkset.Fields("SalesTax").Value = 0
            End If

            stkset.Fields("Cost").Value = UnitCost
            ' Profit is the value computed from the grid figures at the start, signed by t.
            stkset.Fields("Profit").Value = LineProfit * t

            'Write the Salemans name to each of the stock lines if we have one

            If Trim(PBS.getO(pbsO, 1, "SalesMan")) > "" Then
                stkset.Fields("SalesMan").Value = Left(Trim(PBS.getO(pbsO, 1, "SalesMan")), stkset.Fields("SalesMan").Size)
            End If

            '######### SERIAL NUMBERS ##################################################
            If Trim(PBS.getO(stkO, Row, "SerialNo")) > "" Then
                stkset.Fields("SerialNo").Value = Left(PBS.getO(stkO, Row, "SerialNo"), stkset.Fields("SerialNo").Size)
            End If
            Dim SerialData As String
            SerialData = Trim(PBS.getO(stkO, Row, "SerialNo"))


            ' Serial tracking runs only when a part is present and the document is an invoice or
            ' credit. Other document types keep just the truncated SerialNo text.
            If SerialData > "" And Part > "" And (QOIType = "I" Or QOIType = "C") Then

                ' With several serials, SerialNo holds the first one plus "+", so "A1,A2" becomes
                ' "A1+". SerialNumbers holds the whole list, cut to the field size.
                Dim SerStart As Integer = InStr(SerialData, ",")

                If SerStart > 0 Then
                    stkset.Fields("SerialNo").Value = Left(Mid(SerialData, 1, SerStart - 1) + "+", stkset.Fields("SerialNo").Size)
                Else
                    stkset.Fields("SerialNo").Value = Left(SerialData, stkset.Fields("SerialNo").Size)
                End If
                stkset.Fields("SerialNumbers").Value = Left(SerialData, stkset.Fields("SerialNumbers").Size)
                'Manage the serial numbers file.  We may be selling a serial numbered item.
                'It was originally written to the serial numbers file (seems to be the new 
                'VB6 version that stores serial numbers one at a time.  This keeps track of 
                'what is in stock and allows for multiple serial numbered items.  We need to 
                'go and find it and update the info in the serial numbers field to identify
                'that it has been sold.  Similarly, a customer may be returning a serial
                'numbered item and it will need to be taken off sold status.  Here, we 
                'will set the customer code

                Dim Sernos As Recordset
                Sernos = Pbsdb.OpenRecordset("SerialNumbers")
                Sernos.Index = "PartSerialNumber"

                'Handle multiple serial numbers being sold through comma delimited string 
                SerHoldArray = SerialData.Split(",")
                J = 0
                'Create a new serial number entry for each comma delimted serial number entered in the Stock line Serial Number
                For J = 0 To SerHoldArray.Length - 1 Step 1
                    ' The lookup uses the PartSerialNumber index with part and serial as the key.
                    ' An unknown serial gets a new record and a known one is edited, so each
                    ' serial has at most one row per part.
                    Sernos.Seek("=", Part, SerHoldArray(J))
                    If Sernos.NoMatch Then
                        AddNewRec(Sernos)
                    Else
                        EditRec(Sernos)
                    End If
                    Sernos.Fields("SerialNumber").Value = SerHoldArray(J)
                    Sernos.Fields("Part").Value = Part

                    ' A serial is assigned to this customer when it has no customer yet or when
                    ' Supp * t is zero or positive (a sale). A credit of 1 gives -1, so a serial
                    ' already held by a customer has its customer, sale date and invoice cleared.
                    If Trim(Sernos.Fields("CustCode").Value & "") = "" Or (Supp * t >= 0) Then

                        'OK We are making a sale (or perhaps returning an NLA'ed unit
                        'Update the serial data by putting the customer code in.  
                        Sernos.Fields("CustCode").Value = PBS.getO(pbsO, 1, "CustCode")
                        Sernos.Fields("SaleDate").Value = DueDateDT.ToString("dd/MMM/yyyy")
                        If PBS.getO(pbsO, 1, "OrderNo") > "" Then
                            Sernos.Fields("Reference").Value = PBS.getO(pbsO, 1, "OrderNo")
                        End If
                        Sernos.Fields("SaleInvoice").Value = Trim(InvoiceNo)
                    Else
                        Sernos.Fields("CustCode").Value = System.DBNull.Value
                        Sernos.Fields("SaleDate").Value = System.DBNull.Value
                        Sernos.Fields("SaleInvoice").Value = System.DBNull.Value
                    End If
                    UpdateRec(Sernos)
                Next            'End of serial number for each comma delimted serial number entered in the Stock line Serial Number
                Sernos.Close()
            End If
            '############### END OF SERIAL NUMBERS ####################################

            stkset.Fields("FOB").Value = Val(PBS.getO(stkO, Row, "Fob"))
            ' Hour stores only the hour of the current clock time, from 0 to 23.
            stkset.Fields("Hour").Value = Hour(Now)

            'Promotional Pricing
            PromoLine = 0
            ' Prodset must already be positioned on this line's product. The line is flagged as
            ' promotional only when both promotion dates are valid and DueDate lies between them,
            ' inclusive.
            If IsDate(Prodset("Prostdate").value) And IsDate(Prodset("ProFindate").value) Then
                If DueDateDT >= Prodset("Prostdate").value And DueDateDT <= Prodset("ProFindate").value Then
                    PromoLine = True
                End If
            End If
            stkset.Fields("Promoline").Value = PromoLine

            If PBSUser > "" Then
                stkset.Fields("UserID").Value = Left(PBSUser, stkset.Fields("Userid").Size)
            End If
            'Custom fields here
            If Trim(PBS.getO(stkO, Row, "CustomerPart")) > "" Then
                stkset.Fields("RefNote").Value = Left(Trim(PBS.getO(stkO, Row, "CustomerPart")), stkset.Fields("RefNote").Size)
            End If
            ' With a product record in use, group, stock quantity, tax code, category and location
            ' come from Prodset. TaxCode is cut to one character, TaxPerc is looked up from the
            ' product's tax code, and WHQty is taken from CsgnQty.
            If PartYN Then ' If we are using a product line see if we need to update the product record
                If Trim(Prodset("GrpCode").Value & "") > "" Then stkset.Fields("GrpCode").Value = Left(Trim(Prodset("GrpCode").Value & ""), stkset.Fields("GrpCode").Size)
                If Trim(Prodset("SubGroup").Value & "") > "" Then stkset.Fields("SubGroup").Value = Left(Trim(Prodset("SubGroup").Value & ""), stkset.Fields("SubGroup").Size)
                stkset.Fields("Instkqty").Value = Val(Prodset("Instkqty").Value & "")
                stkset.Fields("WHQty").Value = CsgnQty
                If Trim(Prodset("TaxCode").Value & "") > "" Then stkset.Fields("TaxCode").Value = Left(Prodset("TaxCode").Value & "", 1)
                If Trim(Prodset("Category").Value & "") > "" Then stkset.Fields("Category").Value = Left(Prodset("Category").Value & "", stkset.Fields("Category").Size)
                stkset.Fields("TaxPerc").Value = Taxpc(Prodset("TaxCode").Value & "")
                '20/10/09 69.63 temp code
                If ProductLocation > "" Then
                    stkset.Fields("Location").Value = Left(ProductLocation, stkset.Fields("Location").Size)
                End If
            End If

            stkset.Fields("BatchNo").Value = recBatchNo
            'Notes below are recorded against ei's 
            If CsgnIE > "" Then stkset.Fields("FromArea").Value = CsgnIE

            If Trim(PBS.getO(pbsO, 1, "CurrentDept")) > "" Then stkset.Fields("DeptCode").Value = Trim(PBS.getO(pbsO, 1, "CurrentDept"))

            stkset.Fields("EnteredFrom").Value = "POS" '6715
            stkset.Fields("Source").Value = "v12"  '6715 Added 4/3/2011
            stkset.Fields("PartsLabour").Value = "P"
            ' Only a header StockOrder value of exactly 1 marks the row as a stock order; anything
            ' else, including blank, stores False.
            If Val(PBS.getO(pbsO, 1, "StockOrder")) = 1 Then
                stkset.Fields("StockOrder").Value = True
            Else
                stkset.Fields("StockOrder").Value = False
            End If
            ' Items is incremented before the save, so it also counts a line whose UpdateRec then
            ' fails.
            Items = Items + 1
            If UpdateRec(stkset) = False Then Throw New Exception("Error TrnUpdate " + PBS.errorMessage)
            Return True
        Catch ex As Exception
            ' Errors are logged under the class and method name and kept in PBS.errorMessage for
            ' the caller. The return value is the only signal of failure.
            PBS.LogError(Me.GetType().Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message)
            PBS.errorMessage = ex.Message
            Return False
        End Try
    End Function

End Class
