' Records one invoice, credit or transfer line as a transaction row in an Access database through
' DAO, inside a partial class whose fields carry the current document's state. The caller must
' first fill the header array pbsO, the line array stkO, the invoice number, type, dates, user,
' batch and consignment settings, and open the DAO recordsets before calling TrnUpdateDAO.
' TrnUpdateDAO works out tax and profit for one line and writes the new row through the AddNewRec,
' Qtrn and UpdateRec helpers. For serialised lines it also updates the SerialNumbers table, and
' for product lines it copies product and stock details from Prodset.
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports Microsoft.Office.Interop.Access.Dao
Imports GemBox.Spreadsheet
Imports System.Data.Odbc
Imports System.Drawing
Imports System.Drawing.Printing
Imports System.Web
Imports System.Web.HttpServerUtility
Imports System.Windows.Forms
Imports System.ComponentModel
Imports System.Environment
Imports System.Web.UI
Imports System.IO.Compression

Partial Class UpdateWorkShop

    ''' <summary>
    ''' Header values are read from row 1 of pbsO and line values from row count of stkO, by field
    ''' name through PBS.getO.
    ''' </summary>
    Dim pbsO() As String
    Dim stkO() As String
    Dim PBSDateDT As Date
    Dim DueDateDT As Date
    Dim Pbsdb As Microsoft.Office.Interop.Access.Dao.Database
    Dim Infoset As Microsoft.Office.Interop.Access.Dao.Recordset
    Dim Prodset As Microsoft.Office.Interop.Access.Dao.Recordset
    Dim CsgnSet As Microsoft.Office.Interop.Access.Dao.Recordset
    Dim CsgnAreaSet As Microsoft.Office.Interop.Access.Dao.Recordset
    Dim CsgnWH As String
    Dim CsgnFrom As String
    Dim CsgnList As String
    Dim PBSUser As String
    Dim CsgnYN As Boolean
    Dim recBatchNo As Double
    Dim InvoiceNo As String
    Dim SalesTax As Double
    Dim RetailTax As Single
    Dim PromoLine As Integer
    ''' <summary>
    ''' Zero means line prices exclude tax; any other value means Price and Nett already include
    ''' tax.
    ''' </summary>
    Dim GSTInvPrice As Integer
    ''' <summary>
    ''' "C" negates quantities and money, "I" and "C" store InvNo and serial numbers, and "X" marks
    ''' a consignment transfer between areas.
    ''' </summary>
    Dim InvType As String
    Dim trnSource As String

    ''' <summary>
    ''' Adds and saves one transaction row for stock line Row, returning True on success; any
    ''' failure is logged, copied to PBS.errorMessage and returned as False.
    ''' </summary>
    Public Function TrnUpdateDAO(ByRef tbl As Recordset, ByVal Row As Integer, ByVal TransType As String, ByVal PartYN As Boolean) As Boolean
        '------------------------------------------------------
        'FUNCTION FOR UPDATING TRANSACTION RECORDS
        '------------------------------------------------------
        Try : Dim mult, count As Integer

            Dim TRNLocation As String = "" : Dim TransLocation As String = ""

            count = Row : mult = 1
            Dim PartsLabour As String = Trim(PBS.getO(stkO, count, "PartsLabour") & "")
            ' Credits write every signed quantity and amount as a negative, e.g. Supp 3 is stored
            ' as -3.
            If InvType = "C" Then mult = -1

            Dim Tx, nettD, LineTaxD, LineCostD, BasePriceD, PriceInlcTax As Double
            Dim qty, UntCostD, priceD As Double
            qty = Val(PBS.getO(stkO, count, "Supp"))
            UntCostD = Val(PBS.getO(stkO, count, "UnitCost"))
            priceD = Val(PBS.getO(stkO, count, "Price"))
            nettD = Val(PBS.getO(stkO, count, "Nett"))
            Dim revTaxpcT As Double = 0#
            ' Product lines use their own tax code, while every other line uses the rate for code
            ' "G".
            If PartsLabour = "P" Then
                revTaxpcT = TaxpcDAO(PBS.getO(stkO, count, "TaxCode"))
            Else
                revTaxpcT = TaxpcDAO("G")
            End If


            ' With a 15% rate and tax-exclusive prices, Nett 100 gives Tx 15, and Price 20 gives
            ' PriceInlcTax 23.
            If GSTInvPrice = 0 Then
                Tx = (nettD * revTaxpcT / 100)
                If Trim(PBS.getO(pbsO, 1, "TaxNumber")) = "EXEMPT" Then Tx = 0
                LineCostD = (qty * (priceD - UntCostD))
                LineTaxD = nettD
                BasePriceD = priceD
                PriceInlcTax = (priceD * (100 + revTaxpcT) / 100)
                If Trim(PBS.getO(pbsO, 1, "TaxNumber")) = "EXEMPT" Then PriceInlcTax = priceD
            Else
                ' With tax-inclusive prices, Nett 115 at 15% gives Tx = 115/1.15*0.15 = 15,
                ' BasePriceD is Price/1.15, and the tax is also taken off the profit.
                Tx = (nettD / ((100 + revTaxpcT) / 100)) * revTaxpcT / 100
                If Trim(PBS.getO(pbsO, 1, "TaxNumber")) = "EXEMPT" Then Tx = 0
                LineCostD = (qty * (priceD - UntCostD)) - Tx
                LineTaxD = nettD - Tx
                BasePriceD = priceD / ((100 + revTaxpcT) / 100)
                If Trim(PBS.getO(pbsO, 1, "TaxNumber")) = "EXEMPT" Then BasePriceD = priceD
                PriceInlcTax = priceD
            End If

            ' The new row must exist before any Qtrn call writes a field.
            If AddNewRec(tbl) = False Then Throw New Exception("Error TrnUpdate " & PBS.errorMessage)

            Qtrn(tbl, "PartsLabour", PartsLabour)
            Qtrn(tbl, "ID", TransType & Trim(InvoiceNo))

            Qtrn(tbl, "Reference", PBS.getO(pbsO, 1, "CustCode"))
            Qtrn(tbl, "OrderNo", PBS.getO(pbsO, 1, "OrderNo"))
            ' Marks rows that must not move stock; product lines may set this marker again later.
            If Val(PBS.getO(pbsO, 1, "AdjustStock")) = 0 Then
                Qtrn(tbl, "OrderNo", "No Stk Adj")
            End If

            ' Invoices and credits keep the invoice number in InvNo, while any other type uses it
            ' as the packing slip number.
            If InvType = "I" Or InvType = "C" Then
                Qtrn(tbl, "InvNo", InvoiceNo)
                If PBS.getO(pbsO, 1, "PackSlip") > "" Then
                    Qtrn(tbl, "PackSlip", PBS.getO(pbsO, 1, "PackSlip"))
                End If
            Else
                Qtrn(tbl, "PackSlip", InvoiceNo)
            End If

            Qtrn(tbl, "DueDate", DueDateDT.ToString("dd/MMM/yyyy"))

            Qtrn(tbl, "LastModified", PBSDateDT.ToString("dd/MMM/yyyy"))
            Qtrn(tbl, "TrnType", TransType)
            Qtrn(tbl, "UserID", PBSUser)
            Qtrn(tbl, "SalesMan", PBS.getO(pbsO, 1, "SalesMan"))
            TRNLocation = CsgnList
            TransLocation = CsgnList
            ' Consignment rows record areas, and TRNLocation is the area later used for location
            ' lookup and warehouse stock.
            If Infoset.Fields("CsgnYN").Value = True Then
                Qtrn(tbl, "FromArea", Trim(CsgnList))
                TRNLocation = CsgnList
                TransLocation = CsgnList
                ' A transfer runs from CsgnFrom to CsgnList, and it is routed to "TRNST" only when
                ' isTransitAreaDAO agrees and the destination's area record has UseTransitArea
                ' set.
                If InvType = "X" Then

                    Qtrn(tbl, "FromArea", CsgnFrom)
                    TRNLocation = CsgnFrom
                    Qtrn(tbl, "ToArea", Trim(CsgnList))
                    If isTransitAreaDAO(CsgnFrom, CsgnList) = True Then
                        ' DAO Seek needs CsgnAreaSet to be a table recordset with an index on area
                        ' already set.
                        CsgnAreaSet.Seek("=", CsgnList)
                        TransLocation = CsgnList
                        If Not CsgnAreaSet.NoMatch Then
                            If CsgnAreaSet.Fields("UseTransitArea").Value = True Then
                                Qtrn(tbl, "ToArea", Trim("TRNST"))
                                TransLocation = "TRNST"
                            End If
                        End If
                    End If
                End If
            End If
            Qtrn(tbl, "Part", PBS.getO(stkO, count, "Part"))
            Qtrn(tbl, "Desc", PBS.getO(stkO, count, "Desc"))
            Dim SerialNo As String = Trim(PBS.getO(stkO, count, "SerialNo"))
            Dim thePart As String = Trim(PBS.getO(stkO, count, "Part"))
            If SerialNo > "" And thePart > "" Then
                If InvType = "I" Or InvType = "C" Then
                    ' Several serials are shortened to the first one plus "+", so "A1,B2" is
                    ' stored as "A1+", and the full list goes to SerialNumbers, cut to field size.
                    Dim [cstr] As Integer = InStr(SerialNo, ",")
                    If [cstr] > 0 Then
                        Qtrn(tbl, "SerialNo", Left(Mid(SerialNo, 1, [cstr] - 1) & "+", tbl.Fields("SerialNo").Size))
                    Else
                        Qtrn(tbl, "SerialNo", Left(SerialNo, tbl.Fields("SerialNo").Size))
                    End If
                    Qtrn(tbl, "SerialNumbers", Left(SerialNo, tbl.Fields("SerialNumbers").Size))

                    Dim SerialTable As Recordset = Pbsdb.OpenRecordset("SerialNumbers")
                    SerialTable.Index = "PartSerialNumber"
                    ' Items are split on commas without trimming, so spaces after commas stay part
                    ' of the serial.
                    Dim SerialNumbers() As String = SerialNo.Split(","c)
                    Dim j As Integer = 0
                    For j = 0 To SerialNumbers.Length - 1
                        ' Each serial is found by part and serial number, then edited, or added
                        ' when it is not found.
                        SerialTable.Seek("=", thePart, SerialNumbers(j))
                        If SerialTable.NoMatch Then
                            AddNewRec(SerialTable)
                        Else
                            EditRec(SerialTable)
                        End If
                        SerialTable.Fields("SerialNumber").Value = SerialNumbers(j)
                        SerialTable.Fields("Part").Value = thePart
                        ' A sale, or a serial with no customer yet, is assigned to this customer;
                        ' a credit on an assigned serial clears the customer, sale date and
                        ' invoice.
                        If Trim(SerialTable.Fields("CustCode").Value & "") = "" Or (qty * mult >= 0) Then
                            SerialTable.Fields("CustCode").Value = PBS.getO(pbsO, 1, "CustCode")
                            SerialTable.Fields("SaleDate").Value = DueDateDT.ToString("dd/MMM/yyyy")
                            If PBS.getO(pbsO, 1, "OrderNo") > "" Then SerialTable.Fields("Reference").Value = PBS.getO(pbsO, 1, "OrderNo")
                            SerialTable.Fields("SaleInvoice").Value = Trim(InvoiceNo)
                        Else
                            SerialTable.Fields("CustCode").Value = DBNull.Value
                            SerialTable.Fields("SaleDate").Value = DBNull.Value
                            SerialTable.Fields("SaleInvoice").Value = DBNull.Value
                        End If
                        UpdateRec(SerialTable)
                    Next
                    SerialTable.Close()
                End If
            End If

            If Trim(PBS.getO(stkO, count, "TaxCode")) > "" Then
                Qtrn(tbl, "TaxCode", PBS.getO(stkO, count, "TaxCode"))
            End If
            Qtrn(tbl, "RetailTax", Val(PBS.getO(stkO, count, "RetailTax")) * mult)

            ' Ord and Supp both take the supplied quantity; a "BO" row keeps only the back order
            ' and zeroes both.
            Qtrn(tbl, "Ord", Val(PBS.getO(stkO, count, "Supp")) * mult)
            Qtrn(tbl, "Supp", Val(PBS.getO(stkO, count, "Supp")) * mult)
            Qtrn(tbl, "BkOrd", Val(PBS.getO(stkO, count, "BOrd")) * mult)
            If TransType = "BO" Then
                Qtrn(tbl, "BkOrd", Val(PBS.getO(stkO, count, "BOrd")) * mult)
                Qtrn(tbl, "Ord", 0)
                Qtrn(tbl, "Supp", 0)
            End If
            Qtrn(tbl, "RefPrice", Val(PBS.getO(stkO, count, "RefPrice")))
            ' When there is no reference price, the retail price is stored instead.
            If (Val(PBS.getO(stkO, count, "RefPrice")) = 0 And Val(PBS.getO(stkO, count, "Retail")) > 0) Then
                Qtrn(tbl, "RefPrice", Val(PBS.getO(stkO, count, "Retail")))
            End If
            Qtrn(tbl, "Disc", Trim(PBS.getO(stkO, count, "Disc")))
            Qtrn(tbl, "Price", Val(PBS.getO(stkO, count, "Price")))
            Qtrn(tbl, "InvPrice", Val(PBS.getO(stkO, count, "Price")))
            Qtrn(tbl, "Nett", (Val(PBS.getO(stkO, count, "Nett")) * mult))
            ' "IE" rows store a commit value of minus cost times quantity, e.g. cost 5, qty 2 on
            ' an invoice gives -10.
            If TransType = "IE" Then
                Qtrn(tbl, "CommitVal", UntCostD * qty * mult * -1)
                Qtrn(tbl, "ShipDate", PBSDateDT.ToString("dd/MMM/yyyy"))
            End If
            Qtrn(tbl, "TaxStatus", Left(PBS.getO(pbsO, 1, "TaxNumber"), 1))
            Qtrn(tbl, "SalesTax", Tx * mult)
            Qtrn(tbl, "Cost", Val(PBS.getO(stkO, count, "UnitCost")))
            Qtrn(tbl, "Profit", LineCostD * mult)
            Qtrn(tbl, "EnteredFrom", "WI")
            Qtrn(tbl, "Source", trnSource)
            Qtrn(tbl, "RefNote", Trim(PBS.getO(stkO, count, "CustomerPart")))
            Qtrn(tbl, "TaxPerc", TaxpcDAO(Trim(PBS.getO(stkO, count, "TaxCode"))))
            Qtrn(tbl, "PreTaxPrice", BasePriceD)
            Qtrn(tbl, "TaxPrice", PriceInlcTax)
            Qtrn(tbl, "GST", Tx * mult)

            ' Product fields are read from Prodset's current record, so the caller must position
            ' it on this part first.
            If PartYN = True Then
                Qtrn(tbl, "DutyRate", (Val(Prodset.Fields("Weight").Value & "") * (Val(PBS.getO(stkO, count, "Supp")))))

                ' Location takes the first matching source in this order: multiLocationLine if
                ' set, then the consignment record for part and TRNLocation, then the product
                ' record.
                Qtrn(tbl, "Location", Left(Trim(Prodset.Fields("Location").Value & ""), tbl.Fields("Location").Size))
                If CsgnYN = True Then
                    CsgnSet.Seek("=", PBS.getO(stkO, count, "Part"), TRNLocation)
                    If Not CsgnSet.NoMatch Then
                        Qtrn(tbl, "Location", Left(Trim(CsgnSet.Fields("Location").Value & ""), tbl.Fields("Location").Size))
                        ' At the CsgnWH area, a blank or "TBA" consignment location falls back to
                        ' the product location.
                        If TRNLocation = CsgnWH And (Trim(CsgnSet.Fields("Location").Value & "") = "" Or Trim(CsgnSet.Fields("Location").Value & "") = "TBA") Then
                            Qtrn(tbl, "Location", Left(Trim(Prodset.Fields("Location").Value & ""), tbl.Fields("Location").Size))
                        End If
                    End If
                End If
                If multiLocationLine > "" Then
                    Qtrn(tbl, "Location", Left(multiLocationLine, tbl.Fields("Location").Size))
                End If

                Qtrn(tbl, "AltPart", Left(Prodset.Fields("PackSize").Value & "", tbl.Fields("AltPart").Size))
                Qtrn(tbl, "GrpCode", Left(Prodset.Fields("GrpCode").Value & "", tbl.Fields("GrpCode").Size))
                Qtrn(tbl, "Category", Left(Prodset.Fields("Category").Value & "", tbl.Fields("Category").Size))
                ' Joins up to 6 characters of UnitSale and 3 of UnitQty with a space.
                Qtrn(tbl, "PackSize", Left(Prodset.Fields("UnitSale").Value & "", 6) & " " & Left(Prodset.Fields("UnitQty").Value & "", 3))
                Qtrn(tbl, "SubGroup", Left(Prodset.Fields("SubGroup").Value & "", tbl.Fields("SubGroup").Size))
                PromoLine = 0
                If IsDate(Prodset.Fields("Prostdate").Value) And IsDate(Prodset.Fields("ProFindate").Value) Then
                    If DueDateDT >= Prodset.Fields("Prostdate").Value And DueDateDT <= Prodset.Fields("ProFindate").Value Then
                        ' PromoLine is an Integer, so True is stored as -1 when DueDateDT falls
                        ' inside the promotion dates, ends included.
                        PromoLine = True
                    End If
                End If
                Qtrn(tbl, "Promoline", PromoLine)

                ' Stores stock on hand across all areas and in the line's own area.
                Qtrn(tbl, "Instkqty", getInStkQtyDAO(PBS.getO(stkO, count, "Part"), "ALL", CsgnYN))
                Qtrn(tbl, "WHQty", getInStkQtyDAO(PBS.getO(stkO, count, "Part"), TRNLocation, CsgnYN))

                If Prodset.Fields("ZeroStock").Value = True Or Val(PBS.getO(pbsO, 1, "AdjustStock")) = 0 Then
                    Qtrn(tbl, "OrderNo", "No Stk Adj")
                End If
            Else
                ' Lines that are not products are forced to tax code "L".
                Qtrn(tbl, "TaxCode", "L")
            End If

            ' Writes UserID again, cut to the field's size.
            Qtrn(tbl, "UserID", Left(PBSUser, tbl.Fields("Userid").Size))
            Qtrn(tbl, "Lne", count)
            Qtrn(tbl, "DeptCode", PBS.getO(pbsO, 1, "CurrentDept"))
            Qtrn(tbl, "Hour", DateAndTime.Hour(Now()))
            Qtrn(tbl, "KitUpdated", True)
            Qtrn(tbl, "BatchNo", recBatchNo)

            ' If saving fails, control goes to the Catch block.
            If UpdateRec(tbl) = False Then Throw New Exception("Error TrnUpdate " & PBS.errorMessage)
            Return True
        Catch ex As Exception
            PBS.LogError(Me.GetType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod.Name, ex.Message)
            PBS.errorMessage = ex.Message
            Return False
        End Try
    End Function
End Class
