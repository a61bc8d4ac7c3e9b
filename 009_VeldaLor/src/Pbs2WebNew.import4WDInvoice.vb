' Turns an imported invoice, held as lines in the shared StktransDT and a header in PbstransDT,
' into a server-side IE transaction. It returns the server's reply text, or an error text that
' starts with "!". It first asks the server, through NetObj and fnKey, to look up each line's
' part. It uses the answer to fill line costs and the header weight, and to create any unknown
' parts as new products. It then flattens the lines and header into "~_"-separated fields and
' "~|"-separated records and posts them with updatetransactiondx. Option Compare Text makes every
' string = and <> here case-insensitive, including the part-number matches.
Option Compare Text

Imports System.Data.SqlClient
Imports System.Runtime.InteropServices
Imports VeldaLor.buttonActions
Imports VeldaLor.GlobalSettings
Imports VeldaLor.Pbs2WebNewRvw
Imports Microsoft.Reporting
Imports Microsoft.Reporting.WinForms
Imports PeachOnlineServer
Partial Public Class Pbs2WebNew
    Inherits System.Windows.Forms.UserControl

    Public Function import4WDInvoice() As String
        Try
            Dim invtableDT As DataTable
            invtableDT = New DataTable
            ' Works on a copy so that dropping columns below leaves StktransDT intact; the New
            ' DataTable on the line above is replaced at once.
            invtableDT = StktransDT.Copy

            Dim str As String = ""
            ' Iterates StktransDT's columns rather than the copy's, so removing columns from the
            ' copy does not disturb the loop; only part and uid survive, matched
            ' case-insensitively.
            For Each col As DataColumn In StktransDT.Columns
                str = LCase(invtableDT.Columns(col.ColumnName).ToString)
                If str <> "part" And str <> "uid" Then
                    invtableDT.Columns.Remove(col.ColumnName)
                End If
            Next

            Dim ds As DataSet
            ds = New DataSet
            invtableDT.TableName = "Product"
            ' Empty Avecost and Weight columns give the lookup the fields to fill in for each
            ' part.
            invtableDT.Columns.Add("Avecost")
            invtableDT.Columns.Add("Weight")
            Dim dxDate2 As String = ""
            dxDate2 = NetObj.CreateDXFromDataTable(invtableDT, 0)
            ' & and < are swapped for ^ and ` so the serialized table cannot break the query
            ' string; each later server call escapes its payload in a similar way.
            dxDate2 = dxDate2.Replace("&", "^")
            dxDate2 = dxDate2.Replace("<", "`")
            Dim Callfunction2 As String
            Dim CallName2 As String = "Part"
            Dim CallName3 As String = ""
            ' GetXDX is sent the Product-named table with Part as the key, against the pbsDB
            ' location; the loop below expects the reply to hold one row per sent row, in the same
            ' order.
            Callfunction2 = "f=GetXDX&dxData=" & dxDate2 & "&lcn=" & pbsDB & "&tablename=" & invtableDT.TableName & "&index1=" & CallName2 & "&index2=" & CallName3
            ds = NetObj.GetServerData(serverIP, GlobalSettings.fnKey(Callfunction2))

            Dim newpartsDT As DataTable
            newpartsDT = New DataTable
            newpartsDT.Columns.Add("UID")
            newpartsDT.Columns.Add("Part")
            newpartsDT.Columns.Add("Descr")
            newpartsDT.Columns.Add("Price1")
            newpartsDT.Columns.Add("CurrCost")
            newpartsDT.Columns.Add("LastCost")
            newpartsDT.Columns.Add("AveCost")
            newpartsDT.Columns.Add("Taxcode")
            newpartsDT.Columns.Add("GrpCode")
            newpartsDT.Columns.Add("Codefield")
            newpartsDT.Columns.Add("CreateDate")
            Dim addedUID As New List(Of String)
            Dim totalWeight As Double = 0
            Dim c As Integer = 0
            ' Pairs reply row c with StktransDT row c by position, so the reply must not have more
            ' rows than StktransDT; an extra row would index past the end and come back as "!"
            ' text from the catch. The Part check on each branch skips any pair whose parts
            ' differ.
            For c = 0 To ds.Tables(0).Rows.Count - 1
                ' Appending "" turns a DBNull UID into an empty string, which Val reads as 0, so a
                ' missing UID is treated as a part the server does not know.
                If Val(ds.Tables(0).Rows(c)("UID") & "") = 0 Then
                    If Trim(ds.Tables(0).Rows(c)("Part") & "") = StktransDT.Rows(c)("Part") Then
                        ' addedUID holds part numbers, not UIDs, so a part repeated on several
                        ' lines is created only once.
                        If addedUID.Contains(StktransDT.Rows(c)("Part")) = False Then
                            Dim newRow As DataRow
                            newRow = newpartsDT.NewRow()
                            newRow("UID") = 0
                            newRow("Part") = StktransDT.Rows(c)("Part")
                            newRow("Descr") = StktransDT.Rows(c)("Description")
                            newRow("Price1") = 0
                            newRow("CurrCost") = 0
                            newRow("LastCost") = 0
                            newRow("AveCost") = 0
                            ' New parts are created with zero prices and costs and fixed codes;
                            ' CreateDate is a day/abbreviated-month/year string.
                            newRow("Taxcode") = "G"
                            newRow("GrpCode") = "NEW"
                            newRow("Codefield") = "ADDWEB"
                            newRow("CreateDate") = Format(Now(), "dd/MMM/yyyy")
                            newpartsDT.Rows.Add(newRow)
                            ' addNewParts is a comma-separated list that is not cleared here, so
                            ' it keeps anything it held before this call; adding A1 then B2 to an
                            ' empty list gives "A1, B2".
                            If addNewParts > "" Then addNewParts = addNewParts & ", "
                            addNewParts = addNewParts & StktransDT.Rows(c)("Part")

                            addedUID.Add(StktransDT.Rows(c)("Part"))
                        End If
                    End If
                Else
                    If Trim(ds.Tables(0).Rows(c)("Part") & "") = StktransDT.Rows(c)("Part") Then
                        ' For known parts the line cost becomes the server's average cost, which
                        ' is later sent as UnitCost; weight is unit weight times ordered quantity,
                        ' so 2.5 x 4 adds 10.
                        StktransDT.Rows(c)("Cost") = Val(ds.Tables(0).Rows(c)("Avecost") & "")
                        totalWeight = totalWeight + (Val(ds.Tables(0).Rows(c)("Weight") & "") * Val(StktransDT.Rows(c)("Ord") & ""))
                    End If
                End If
            Next

            ' Only the first header row gets the total weight; an empty PbstransDT throws here and
            ' the catch turns that into "!" text.
            PbstransDT.Rows(0)("weight") = totalWeight

            If newpartsDT.Rows.Count > 0 Then
                Dim ds2 As DataSet
                ds2 = New DataSet
                newpartsDT.TableName = "Product"
                ds2.Tables.Add(newpartsDT.Copy())
                Dim return_dx As String = ""
                Dim dxDate As String = ""
                If Not ds2.Tables(0).Columns.Contains("UID") Then
                    ds2.Tables(0).Columns.Add("UID", Type.GetType("System.Double"))
                End If

                ' UID is moved to the first column before serializing; the Contains check above
                ' covers a table that lacks UID.
                ds2.Tables(0).Columns("UID").SetOrdinal(0)
                dxDate = NetObj.CreateDXFromDataSet(ds2)
                dxDate = dxDate.Replace("<", "`").Replace("&", "^")
                ' A reply starting with "!" means the product insert failed; the thrown message
                ' keeps that "!", so the catch returns it unchanged and no transaction is posted.
                return_dx = NetObj.UpdatePbsDataDX(dxDate, "Product", DBLcn, "pbs.mdb", serverIP, False, "")

                If Mid(return_dx, 1, 1) = "!" Then
                    Throw New System.ArgumentException("!Adding New Parts: " & return_dx)
                End If
            End If

            ' Index 15 gives 16 slots; the first record is the field-name header, and each stock
            ' line then fills the same 16 positions in the same order.
            Dim str2(15) As String
            Dim newtransactionDT As New List(Of String)
            str2(0) = "UID"
            str2(1) = "ApplyUID"
            str2(2) = "Lne"
            str2(3) = "Part"
            str2(4) = "Desc"
            str2(5) = "TaxCode"
            str2(6) = "Ord"
            str2(7) = "Supp"
            str2(8) = "BOrd"
            str2(9) = "RefPrice"
            str2(10) = "Disc"
            str2(11) = "Price"
            str2(12) = "Nett"
            str2(13) = "UnitCost"
            str2(14) = "SerialNo"
            str2(15) = "CustomerPart"
            newtransactionDT.Add(Join(str2, "~_"))

            Dim CntStk As Integer = 0
            Dim rowstkTrans As DataRow
            For CntStk = 0 To StktransDT.Rows.Count - 1
                rowstkTrans = StktransDT.Rows(CntStk)
                ' ReDim gives a fresh array so nothing from the previous line carries over.
                ReDim str2(15)
                str2(0) = Val(rowstkTrans("UID") & "")
                str2(1) = ""
                ' Line numbers are 1-based from the row position; tax code is fixed at G, and
                ' ApplyUID, Disc, SerialNo and CustomerPart are sent empty.
                str2(2) = CntStk + 1
                str2(3) = Trim(rowstkTrans("part") & "")
                str2(4) = Trim(rowstkTrans("description") & "")
                str2(5) = "G"
                str2(6) = Val(rowstkTrans("Ord") & "")
                str2(7) = Val(rowstkTrans("Supp") & "")
                str2(8) = Val(rowstkTrans("B/O") & "")
                str2(9) = Val(rowstkTrans("refprice") & "")

                str2(10) = ""
                str2(11) = Val(rowstkTrans("price") & "")
                str2(12) = Val(rowstkTrans("nett") & "")
                ' cost holds the average cost written in the lookup loop for known parts, and
                ' whatever StktransDT already held for new ones.
                str2(13) = Val(rowstkTrans("cost") & "")
                str2(14) = ""
                str2(15) = ""
                newtransactionDT.Add(Join(str2, "~_"))
            Next

            Dim strDX As String = ""
            ' Joins the header and line records with "~|"; because the header is never blank, the
            ' first branch runs only for it, so header, line1, line2 becomes
            ' "header~|line1~|line2".
            For c = 0 To newtransactionDT.Count - 1
                If Trim(strDX & "") = "" Then
                    strDX = newtransactionDT(c)
                Else
                    strDX = strDX & "~|" & newtransactionDT(c)
                End If
            Next

            ' Same layout as the lines, with 64 header fields; index 63 is the last.
            Dim str3(63) As String
            Dim newTrans As New List(Of String)
            str3(0) = "UID"
            str3(1) = "COQT"
            str3(2) = "ID"
            str3(3) = "CustCode"
            str3(4) = "Billto"
            str3(5) = "Name"
            str3(6) = "Address1"
            str3(7) = "Address2"
            str3(8) = "Address3"
            str3(9) = "DelNme"
            str3(10) = "DelAd1"
            str3(11) = "DelAd2"
            str3(12) = "DelAd3"
            str3(13) = "Orderno"
            str3(14) = "PackSlip"
            str3(15) = "TaxNumber"
            str3(16) = "Salesman"
            str3(17) = "DueDate"
            str3(18) = "Courier"
            str3(19) = "ConNote"
            str3(20) = "Cartons"
            str3(21) = "PackedBy"
            str3(22) = "Weight"
            str3(23) = "Labels"
            str3(24) = "SubTotal"
            str3(25) = "Freight"
            str3(26) = "Labour"
            str3(27) = "SalesTax"
            str3(28) = "Total"
            str3(29) = "Note"
            str3(30) = "Recall"
            str3(31) = "EntryDate"
            str3(32) = "Account"
            str3(33) = "Backorders"
            str3(34) = "Scan"
            str3(35) = "UserID"
            str3(36) = "CsgnFrom"
            str3(37) = "CsgnList"
            str3(38) = "CsgnIE"
            str3(39) = "COReference"
            str3(40) = "PBSUser"
            str3(41) = "CashDiscRate"
            str3(42) = "CashDiscAmount"
            str3(43) = "CommRate"
            str3(44) = "CommAmount"
            str3(45) = "PayDays"
            str3(46) = "PayDate"
            str3(47) = "PayMethod"
            str3(48) = "AllowCashDisc"
            str3(49) = "KitUpdating"
            str3(50) = "Tendered"
            str3(51) = "Change"
            str3(52) = "InvType"
            str3(53) = "CurrentDept"
            str3(54) = "AdjustStock"
            str3(55) = "GLCode"
            str3(56) = "Drawer"
            str3(57) = "Bank"
            str3(58) = "Branch"
            str3(59) = "BankReference"
            str3(60) = "InvoicedBy"
            str3(61) = "CheckedBy"
            str3(62) = "COUserID"
            str3(63) = "InvPaid"
            newTrans.Add(Join(str3, "~_"))
            CntStk = 0
            Dim rowYoB As DataRow
            For CntStk = 0 To PbstransDT.Rows.Count - 1
                rowYoB = PbstransDT.Rows(CntStk)
                ReDim str3(63)
                ' UID 0 and COQT IE mark a new IE document; EntryDate reuses DueDate, PBSUser is
                ' fixed to EBAY and GLCode comes from GLSalesCtrl.
                str3(0) = 0
                str3(1) = "IE"
                str3(2) = ""
                str3(3) = xtrim(rowYoB("CustCode"))
                str3(4) = xtrim(rowYoB("BillTo"))
                str3(5) = xtrim(rowYoB("Name"))
                str3(6) = xtrim(rowYoB("Address1"))
                str3(7) = xtrim(rowYoB("Address2"))
                str3(8) = xtrim(rowYoB("Address3"))
                str3(9) = xtrim(rowYoB("DelName"))
                str3(10) = xtrim(rowYoB("DelAd1"))
                str3(11) = xtrim(rowYoB("DelAd2"))
                str3(12) = xtrim(rowYoB("DelAd3"))
                str3(13) = xtrim(rowYoB("Orderno"))
                str3(14) = xtrim(rowYoB("PackSlip"))
                str3(15) = xtrim(rowYoB("TaxNumber"))
                str3(16) = xtrim(rowYoB("Salesman"))
                str3(17) = xtrim(rowYoB("DueDate"))
                str3(18) = xtrim(rowYoB("Courier"))
                str3(19) = xtrim(rowYoB("ConNote"))
                str3(20) = xtrim(rowYoB("Cartons"))
                str3(21) = xtrim(rowYoB("PackedBy"))
                str3(22) = xtrim(rowYoB("Weight"))
                str3(23) = ""
                str3(24) = Val(rowYoB("SubTotal") & "")
                str3(25) = Val(rowYoB("Freight") & "")
                str3(26) = ""
                str3(27) = Val(rowYoB("GST") & "")
                str3(28) = Val(rowYoB("Total") & "")
                str3(29) = xtrim(rowYoB("Message"))
                str3(30) = ""
                str3(31) = xtrim(rowYoB("DueDate"))
                str3(32) = "0"
                str3(33) = "0"
                str3(34) = "0"
                str3(35) = xtrim(rowYoB("UserID"))
                str3(36) = ""
                str3(37) = ""
                str3(38) = ""
                str3(39) = ""
                str3(40) = "EBAY"
                str3(41) = ""
                str3(42) = ""
                str3(43) = ""
                str3(44) = ""
                str3(45) = ""
                str3(46) = ""
                str3(47) = xtrim(rowYoB("PmtMethod"))
                str3(48) = ""
                str3(49) = "1"
                str3(50) = "0"
                ' Tendered equals the total only when PmtMethod is "1", and InvPaid equals the
                ' total unless PmtMethod is "9". For a total of 115, method 1 gives 115 and 115,
                ' method 9 gives 0 and 0, and any other method gives 0 and 115.
                If xtrim(rowYoB("PmtMethod")) = "1" Then str3(50) = Val(rowYoB("Total") & "")
                str3(51) = "0"
                str3(52) = "I"
                str3(53) = ""
                str3(54) = "1"
                str3(55) = GLSalesCtrl
                str3(56) = ""
                str3(57) = ""
                str3(58) = ""
                str3(59) = ""
                str3(60) = ""
                str3(61) = ""
                str3(62) = ""
                str3(63) = 0
                If xtrim(rowYoB("PmtMethod")) <> "9" Then str3(63) = Val(rowYoB("Total") & "")

                newTrans.Add(Join(str3, "~_"))
            Next

            ' Only the field-name record and the first header row are sent, so any further
            ' PbstransDT rows are left out; the header block and the line block are then separated
            ' by "~~".
            Dim strDSNew As String = newTrans(0) & "~|" & newTrans(1)
            Dim strDXNew As String = strDSNew & "~~" & strDX
            ' Here < and > become brackets and & becomes ^, unlike the ` used for the lookup call.
            strDXNew = strDXNew.Replace("<", "(").Replace(">", ")").Replace("&", "^")
            ' The transaction goes to DBLcn, while the part lookup used pbsDB.
            Dim CallFunction As String = "f=updatetransactiondx&ds=" & strDXNew & "&trntype=IE&lcn=" & DBLcn
            Dim ds3 As DataSet
            ds3 = New DataSet
            ds3 = NetObj.GetServerData(serverIP, GlobalSettings.fnKey(CallFunction))

            ' The server's reply comes back in DataSetName and is returned as is, so a leading "!"
            ' from the server passes straight to the caller as an error.
            If Mid(ds3.DataSetName, 1, 1) = "!" Then
                Return ds3.DataSetName
            Else
                Return ds3.DataSetName
            End If
        Catch ex As Exception
            ' Every failure comes back as text instead of an exception, and that text always
            ' starts with "!".
            If Mid(ex.Message, 1, 1) = "!" Then Return ex.Message
            Return "!" & ex.Message
        End Try
    End Function

End Class
