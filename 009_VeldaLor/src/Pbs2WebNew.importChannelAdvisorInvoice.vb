' Imports one marketplace invoice into the accounting database through a remote server. The import
' looks up each stock line's part, creates any parts the product table lacks, and copies the
' stored average cost into the line's Cost. It then serialises the stock lines and the invoice
' header into one delimited string and posts them as a single transaction. CalcPbstransTotals
' recomputes line Nett and the header's Subtotal, GST, Freight and Total in place, folding any
' rounding gap into tax. Option Compare Text makes every string comparison here case-insensitive,
' including the part matches and the "!" checks.
Option Compare Text
Imports System.Data.OleDb
Imports WnvPdfPrint
Imports System.Drawing.Printing
Imports DotNetBrowser
Imports System.Runtime.InteropServices
Partial Public Class Pbs2WebNew
    Inherits System.Windows.Forms.UserControl


    ''' <summary>
    ''' Reads the class-level tables StktransDT (stock lines) and PbstransDT (header). Returns the
    ''' server's dataset name on success or a message starting with "!" on failure, because every
    ''' exception is caught and turned into text.
    ''' </summary>
    Function importChannelAdvisorInvoice() As String
        Try
            'This function updates the ARtrans and StkTrans table in pbs. 
            Dim stockdt As New DataTable
            ' Columns are removed from the copy while the loop walks StktransDT's columns, so the
            ' collection being enumerated never changes and StktransDT keeps all its columns.
            stockdt = StktransDT.Copy
            Dim lcode As String = ""

            For Each coll As DataColumn In StktransDT.Columns
                lcode = LCase(stockdt.Columns(coll.ColumnName).ToString)
                ' Only Part and UID are kept, so the lookup sends just the part keys plus the
                ' empty Avecost column added below for the server to fill.
                If Not lcode = "part" And Not lcode = "uid" Then
                    stockdt.Columns.Remove(coll.ColumnName)
                End If
            Next
            Dim retds As New DataSet
            stockdt.TableName = "Product"
            stockdt.Columns.Add("Avecost")
            Dim dxData As String = ""
            dxData = NetObj.CreateDXFromDataTable(stockdt, 0)
            ' A raw "&" would end the dxData value early in the query string built below, so it
            ' and "<" are swapped for characters the server side expects.
            dxData = dxData.Replace("&", "^")
            dxData = dxData.Replace("<", "`")
            Dim index1, index2 As String
            index1 = "Part"
            index2 = ""
            Dim url As String = "f=GetXDX&dxData=" & dxData & _
                                       "&lcn=" & pbsDB & _
                                       "&tablename=" & stockdt.TableName & _
                                       "&index1=" & index1 & _
                                       "&index2=" & index2
            ' The returned table is read by row position against StktransDT, so its rows must line
            ' up one-for-one with the stock lines.
            retds = NetObj.GetServerData(serverIP, GlobalSettings.fnKey(url))
            Dim NewProduct As New DataTable
            NewProduct.Columns.Add("UID")
            NewProduct.Columns.Add("Part")
            NewProduct.Columns.Add("Descr")
            NewProduct.Columns.Add("Price1")
            NewProduct.Columns.Add("CurrCost")
            NewProduct.Columns.Add("LastCost")
            NewProduct.Columns.Add("AveCost")
            NewProduct.Columns.Add("Taxcode")
            NewProduct.Columns.Add("GrpCode")
            NewProduct.Columns.Add("Codefield")
            NewProduct.Columns.Add("CreateDate")
            Dim newList As New List(Of String)
            Dim retvalue As Integer = 0
            For retvalue = 0 To retds.Tables(0).Rows.Count - 1
                ' A blank or zero UID means the part was not found in the product table; Val of an
                ' empty string gives 0.
                If Val(retds.Tables(0).Rows(retvalue)("UID") & "") = 0 Then
                    ' Only the returned part is trimmed, and the match ignores case, so "abc "
                    ' returned for line part "ABC" still counts as the same part.
                    If Trim(retds.Tables(0).Rows(retvalue)("Part") & "") = StktransDT.Rows(retvalue)("Part") Then
                        ' newList ensures a part that appears on several invoice lines is created
                        ' once; lines A, B, A add two product rows and extend addNewParts with "A,
                        ' B".
                        If Not newList.Contains(StktransDT.Rows(retvalue)("Part")) Then
                            Dim newRow As DataRow = NewProduct.NewRow
                            newRow("UID") = 0
                            newRow("Part") = StktransDT.Rows(retvalue)("Part")
                            newRow("Descr") = StktransDT.Rows(retvalue)("Description")
                            newRow("Price1") = 0
                            newRow("CurrCost") = 0
                            newRow("LastCost") = 0
                            newRow("AveCost") = 0
                            newRow("Taxcode") = "G"
                            newRow("GrpCode") = "NEW"
                            newRow("Codefield") = "ADDWEB"
                            newRow("CreateDate") = Format(Now, "dd/MMM/yyyy")
                            NewProduct.Rows.Add(newRow)
                            ' addNewParts is class-level and is only appended to here, so the
                            ' comma-separated list carries over from earlier calls.
                            If addNewParts > "" Then
                                addNewParts = addNewParts & ", "
                            End If
                            addNewParts = addNewParts & StktransDT.Rows(retvalue)("Part")
                            newList.Add(StktransDT.Rows(retvalue)("Part"))
                        End If
                    End If
                Else
                    If Trim(retds.Tables(0).Rows(retvalue)("Part") & "") = StktransDT.Rows(retvalue)("Part") Then
                        ' Known parts take the server's average cost, which later becomes each
                        ' line's UnitCost.
                        StktransDT.Rows(retvalue)("Cost") = Val(retds.Tables(0).Rows(retvalue)("Avecost") & "")
                    End If
                End If
            Next

            If NewProduct.Rows.Count > 0 Then
                Dim newTransds As New DataSet
                NewProduct.TableName = "Product"
                newTransds.Tables.Add(NewProduct.Copy)

                Dim newTransDXData As String = ""
                Dim updateret As String = ""
                If Not newTransds.Tables(0).Columns.Contains("UID") Then
                    newTransds.Tables(0).Columns.Add("UID", Type.GetType("System.Double"))
                End If
                newTransds.Tables(0).Columns("UID").SetOrdinal(0)
                newTransDXData = NetObj.CreateDXFromDataSet(newTransds)
                newTransDXData = newTransDXData.Replace("<", "`").Replace("&", "^")
                ' The server signals failure with a leading "!". Throwing it keeps that prefix, so
                ' the Catch returns the message unchanged.
                updateret = NetObj.UpdatePbsDataDX(newTransDXData, "Product", DBLcn, "pbs.mdb", serverIP, False, "")
                If Mid(updateret, 1, 1) = "!" Then
                    Throw New ArgumentException("!Adding New Parts: " & updateret)
                End If
            End If

            ' The first entry of each list holds the field names, and every data row fills the
            ' same 16 slots in the same order, joined by "~_".
            Dim serlst(15) As String
            Dim ARList As New List(Of String)
            serlst(0) = "UID"
            serlst(1) = "ApplyUID"
            serlst(2) = "Lne"
            serlst(3) = "Part"
            serlst(4) = "Desc"
            serlst(5) = "TaxCode"
            serlst(6) = "Ord"
            serlst(7) = "Supp"
            serlst(8) = "BOrd"
            serlst(9) = "RefPrice"
            serlst(10) = "Disc"
            serlst(11) = "Price"
            serlst(12) = "Nett"
            serlst(13) = "UnitCost"
            serlst(14) = "SerialNo"
            serlst(15) = "CustomerPart"
            ARList.Add(Join(serlst, "~_"))
            Dim counter As Integer = 0
            For counter = 0 To StktransDT.Rows.Count - 1
                Dim row As DataRow = StktransDT.Rows(counter)
                ReDim serlst(15)
                serlst(0) = Val(row("UID") & "")
                serlst(1) = ""
                ' Line numbers are 1-based in table order, so the third stock row gets Lne 3.
                serlst(2) = counter + 1
                serlst(3) = Trim(row("part") & "")
                serlst(4) = Trim(row("description") & "")

                ' Every line is posted with tax code "G", whatever the source row holds.
                serlst(5) = "G"
                serlst(6) = Val(row("Ord") & "")
                serlst(7) = Val(row("Supp") & "")
                ' BOrd is read from the column literally named "B/O".
                serlst(8) = Val(row("B/O") & "")
                serlst(9) = Val(row("refprice") & "")
                serlst(10) = ""
                serlst(11) = Val(row("price") & "")
                serlst(12) = Val(row("nett") & "")
                serlst(13) = Val(row("cost") & "")
                serlst(14) = ""
                serlst(15) = ""

                ARList.Add(Join(serlst, "~_"))
            Next

            Dim arDXData As String = ""
            retvalue = 0
            ' Rows are joined with "~|". The field-name row is first, so arDXData is never empty
            ' after the first pass.
            For retvalue = 0 To ARList.Count - 1
                If Trim(arDXData & "") = "" Then
                    arDXData = ARList(retvalue)
                Else
                    arDXData = arDXData & "~|" & ARList(retvalue)
                End If
            Next

            ' The header uses the same layout with 64 field slots.
            Dim stlst(63) As String
            Dim ARHdrList As New List(Of String)
            stlst(0) = "UID"
            stlst(1) = "IE"
            stlst(2) = "ID"
            stlst(3) = "CustCode"
            stlst(4) = "Billto"
            stlst(5) = "Name"
            stlst(6) = "Address1"
            stlst(7) = "Address2"
            stlst(8) = "Address3"
            stlst(9) = "DelNme"
            stlst(10) = "DelAd1"
            stlst(11) = "DelAd2"
            stlst(12) = "DelAd3"
            stlst(13) = "Orderno"
            stlst(14) = "PackSlip"
            stlst(15) = "TaxNumber"
            stlst(16) = "Salesman"
            stlst(17) = "DueDate"
            stlst(18) = "Courier"
            stlst(19) = "ConNote"
            stlst(20) = "Cartons"
            stlst(21) = "PackedBy"
            stlst(22) = "Weight"
            stlst(23) = "Labels"
            stlst(24) = "SubTotal"
            stlst(25) = "Freight"
            stlst(26) = "Labour"
            stlst(27) = "SalesTax"
            stlst(28) = "Total"
            stlst(29) = "Note"
            stlst(30) = "Recall"
            stlst(31) = "EntryDate"
            stlst(32) = "Account"
            stlst(33) = "Backorders"
            stlst(34) = "Scan"
            stlst(35) = "UserID"
            stlst(36) = "CsgnFrom"
            stlst(37) = "CsgnList"
            stlst(38) = "CsgnIE"
            stlst(39) = "COReference"
            stlst(40) = "PBSUser"
            stlst(41) = "CashDiscRate"
            stlst(42) = "CashDiscAmount"
            stlst(43) = "CommRate"
            stlst(44) = "CommAmount"
            stlst(45) = "PayDays"
            stlst(46) = "PayDate"
            stlst(47) = "PayMethod"
            stlst(48) = "AllowCashDisc"
            stlst(49) = "KitUpdating"
            stlst(50) = "Tendered"
            stlst(51) = "Change"
            stlst(52) = "InvType"
            stlst(53) = "CurrentDept"
            stlst(54) = "AdjustStock"
            stlst(55) = "GLCode"
            stlst(56) = "Drawer"
            stlst(57) = "Bank"
            stlst(58) = "Branch"
            stlst(59) = "BankReference"
            stlst(60) = "InvoicedBy"
            stlst(61) = "CheckedBy"
            stlst(62) = "COUserID"
            stlst(63) = "InvPaid"

            ARHdrList.Add(Join(stlst, "~_"))
            counter = 0
            For counter = 0 To PbstransDT.Rows.Count - 1
                Dim rowT As DataRow = PbstransDT.Rows(counter)
                ReDim stlst(63)
                ' UID 0 and type "IE" mark a new invoice rather than an update.
                stlst(0) = 0
                stlst(1) = "IE"
                stlst(2) = ""
                stlst(3) = xtrim(rowT("CustCode"))
                stlst(4) = xtrim(rowT("BillTo"))
                stlst(5) = xtrim(rowT("Name"))
                stlst(6) = xtrim(rowT("Address1"))
                stlst(7) = xtrim(rowT("Address2"))
                stlst(8) = xtrim(rowT("Address3"))
                stlst(9) = xtrim(rowT("DelName"))
                stlst(10) = xtrim(rowT("DelAd1"))
                stlst(11) = xtrim(rowT("DelAd2"))
                stlst(12) = xtrim(rowT("DelAd3"))
                stlst(13) = xtrim(rowT("Orderno"))
                stlst(14) = xtrim(rowT("PackSlip"))
                stlst(15) = xtrim(rowT("TaxNumber"))
                stlst(16) = xtrim(rowT("Salesman"))
                stlst(17) = xtrim(rowT("DueDate"))
                stlst(18) = xtrim(rowT("Courier"))
                stlst(19) = xtrim(rowT("ConNote"))
                stlst(20) = xtrim(rowT("Cartons"))
                stlst(21) = xtrim(rowT("PackedBy"))
                stlst(22) = xtrim(rowT("Weight"))
                stlst(23) = ""
                stlst(24) = Val(rowT("SubTotal") & "")
                stlst(25) = Val(rowT("Freight") & "")
                stlst(26) = ""
                stlst(27) = Val(rowT("GST") & "")
                stlst(28) = Val(rowT("Total") & "")
                stlst(29) = xtrim(rowT("Message"))
                stlst(30) = ""
                ' EntryDate is filled from the header's DueDate value.
                stlst(31) = xtrim(rowT("DueDate"))
                stlst(32) = "0"
                stlst(33) = "0"
                stlst(34) = "0"
                stlst(35) = xtrim(rowT("UserID"))
                stlst(36) = ""
                stlst(37) = xtrim(rowT("Area"))
                stlst(38) = ""
                stlst(39) = ""
                stlst(40) = "CHLWEB"
                stlst(41) = ""
                stlst(42) = ""
                stlst(43) = ""
                stlst(44) = ""
                stlst(45) = ""
                stlst(46) = ""
                stlst(47) = xtrim(rowT("PmtMethod"))
                stlst(48) = ""
                stlst(49) = "1"
                stlst(50) = "0"
                ' PmtMethod "1" records the whole Total as tendered; any other method leaves
                ' Tendered at "0".
                If xtrim(rowT("PmtMethod")) = "1" Then
                    stlst(50) = Val(rowT("Total") & "")
                End If
                stlst(51) = "0"
                stlst(52) = "I"
                stlst(53) = ""
                stlst(54) = "1"
                stlst(55) = GLSalesCtrl
                stlst(56) = ""
                stlst(57) = ""
                stlst(58) = ""
                stlst(59) = ""
                stlst(60) = ""
                stlst(61) = ""
                stlst(62) = ""
                stlst(63) = 0
                ' InvPaid equals Total for every payment method except "9", which leaves it at 0.
                If xtrim(rowT("PmtMethod")) <> "9" Then
                    stlst(63) = Val(rowT("Total") & "")

                End If

                ARHdrList.Add(Join(stlst, "~_"))
            Next
            ' Only the first PbstransDT row is posted. Any further rows are ignored, and an empty
            ' table throws here, which the Catch reports.
            Dim ArDataDXHdr = ARHdrList.Item(0) & "~|" & ARHdrList.Item(1)

            ' "~~" separates the header section from the line section in the posted payload.
            Dim ARHdrTransDXData = ArDataDXHdr & "~~" & arDXData

            ' Unlike the product payloads, angle brackets here become parentheses rather than a
            ' backtick.
            ARHdrTransDXData = ARHdrTransDXData.Replace("<", "(")
            ARHdrTransDXData = ARHdrTransDXData.Replace(">", ")")
            ARHdrTransDXData = ARHdrTransDXData.Replace("&", "^")
            url = "f=updatetransactiondx" & "&ds=" & ARHdrTransDXData & _
            "&trntype=" & "IE" & "&lcn=" & DBLcn
            Dim retds2 As New DataSet
            retds2 = NetObj.GetServerData(serverIP, GlobalSettings.fnKey(url))
            ' Both branches return the dataset name, because the server puts its status there with
            ' a leading "!" on error.
            If Mid(retds2.DataSetName, 1, 1) = "!" Then
                importChannelAdvisorInvoice = retds2.DataSetName
            Else
                importChannelAdvisorInvoice = retds2.DataSetName
            End If
        Catch ex As Exception
            importChannelAdvisorInvoice = ex.Message
            ' Messages that already begin with "!" pass through unchanged. A message "Index out of
            ' range" comes back as "!Index out of range".
            If Mid(ex.Message, 1, 1) <> "!" Then importChannelAdvisorInvoice = "!" & ex.Message
        End Try

    End Function
    ''' <summary>
    ''' Works on row 0 of dsPBST and every row of dsStkT, using the class-level gstInc and GSTRate.
    ''' OrdExGST is lowercased, so "True" and "TRUE" both select the ex-GST branch.
    ''' </summary>
    Sub CalcPbstransTotals(ByVal dsPBST As DataTable, _
                            ByVal dsStkT As DataTable, ByVal OrdExGST As String)
        OrdExGST = LCase(OrdExGST)
        Dim ArSubtotal, frg, grandtotal As Double

        Dim iCount As Integer = 0
        Dim lineTotalNoTax As Double = 0
        Dim lineTaxAmt As Double = 0

        Dim DrCrStr As String = "SUB:" & Val(dsPBST.Rows(0)("SubTotal") & "") & _
                                "  Total:" & Val(dsPBST.Rows(0)("Total") & "") & _
                                "  GST:" & Val(dsPBST.Rows(0)("GST") & "") & _
                                "  Frg:" & Val(dsPBST.Rows(0)("Freight") & "")

        For iCount = 0 To dsStkT.Rows.Count - 1
            If gstInc = False Then
                ' When prices are not GST-inclusive, Price and RefPrice are divided by a fixed
                ' 1.1, not by GSTRate; 11 becomes 10.
                dsStkT.Rows(iCount)("Price") = Val(dsStkT.Rows(iCount)("Price") & "") / 1.1
                dsStkT.Rows(iCount)("RefPrice") = Val(dsStkT.Rows(iCount)("RefPrice") & "") / 1.1
            End If
            ' Nett is price times supplied quantity; Price 10 and Supp 3 give Nett 30.
            dsStkT.Rows(iCount)("Nett") = Val(dsStkT.Rows(iCount)("Price") & "") * Val(dsStkT.Rows(iCount)("Supp") & "")

            If gstInc = True Then
                ' Inclusive lines are grossed down; with GSTRate 10, a Nett of 33 adds 33 / 1.1 =
                ' 30.
                lineTotalNoTax = lineTotalNoTax + (Val(dsStkT.Rows(iCount)("Nett") & "") / ((100 + GSTRate) / 100))
            Else
                lineTotalNoTax = lineTotalNoTax + (Val(dsStkT.Rows(iCount)("Nett") & ""))
            End If

            If gstInc = True Then
                ' Inclusive tax is Nett / ((100 + rate) / rate); 33 / 11 = 3. The exclusive branch
                ' gives the same 3 from 30 * 0.1.
                lineTaxAmt = lineTaxAmt + (Val(dsStkT.Rows(iCount)("Nett") & "") / ((100 + GSTRate) / GSTRate))
            Else
                lineTaxAmt = lineTaxAmt + (Val(dsStkT.Rows(iCount)("Nett") & "") * (GSTRate / 100))
            End If
        Next

        ' Freight is always treated as tax-inclusive for the tax figure; freight 11 adds 1 to tax.
        lineTaxAmt = lineTaxAmt + (Val(dsPBST.Rows(0)("Freight") & "") / ((100 + GSTRate) / GSTRate))

        ' Freight is also stored ex-tax when prices are not inclusive, so 11 becomes 10.
        If gstInc = False Then
            'freight will be treated as price if gst-inc
            dsPBST.Rows(0)("Freight") = Math.Round(Val(dsPBST.Rows(0)("Freight") & "") / ((100 + GSTRate) / 100), 2)
        End If

        frg = Val(dsPBST.Rows(0)("Freight") & "")
        dsPBST.Rows(0)("Subtotal") = Math.Round(lineTotalNoTax, 2)

        ' For an ex-GST order, tax is zeroed and freight and the line total are raised by a fixed
        ' 10%, so Subtotal is rewritten.
        If OrdExGST = "true" Then
            lineTaxAmt = 0
            frg = frg * 1.1
            lineTotalNoTax = lineTotalNoTax * 1.1
            dsPBST.Rows(0)("Subtotal") = Math.Round(lineTotalNoTax, 2)
        End If

        dsPBST.Rows(0)("GST") = Math.Round(lineTaxAmt, 2)
        If gstInc = False Then
            ' Formatting with "0.00#" keeps up to three decimals before the string converts back
            ' to Double; the truncation below then cuts to cents, so 32.999 becomes 32.99.
            ArSubtotal = Format(lineTotalNoTax + frg + lineTaxAmt, "0.00#")
        Else
            ArSubtotal = Format(lineTotalNoTax + (frg / 1.1) + lineTaxAmt, "0.00#")
        End If
        ArSubtotal = Math.Truncate(ArSubtotal * 100) / 100
        ' When a positive Total was supplied, the gap between it and the computed figure is added
        ' to tax, so the final Total matches it. Supplied 44.00 against a computed 43.99 adds
        ' 0.01. GST was already written above, so only Total absorbs this gap.
        If Val(dsPBST.Rows(0)("Total") & "") > 0 Then
            grandtotal = Val(dsPBST.Rows(0)("Total") & "") - ArSubtotal
            Dim roundedNum As Double
            roundedNum = Math.Round(grandtotal, 4)
            If roundedNum <> 0 Then
                lineTaxAmt = lineTaxAmt + roundedNum
            End If
        End If

        If gstInc = False Then
            dsPBST.Rows(0)("Total") = lineTotalNoTax + frg + lineTaxAmt
        Else
            ' In the inclusive case freight is divided by 1.1 again, the same as in the check
            ' figure above.
            dsPBST.Rows(0)("Total") = lineTotalNoTax + (frg / 1.1) + lineTaxAmt
        End If

        ' All four header amounts are rounded to two decimals as the last step, after every
        ' adjustment.
        dsPBST.Rows(0)("Total") = Math.Round(dsPBST.Rows(0)("Total"), 2)
        dsPBST.Rows(0)("Subtotal") = Math.Round(dsPBST.Rows(0)("Subtotal"), 2)
        dsPBST.Rows(0)("GST") = Math.Round(dsPBST.Rows(0)("GST"), 2)
        dsPBST.Rows(0)("Freight") = Math.Round(dsPBST.Rows(0)("Freight"), 2)
    End Sub


End Class
