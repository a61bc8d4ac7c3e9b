' Adds any parts the server does not yet hold, then posts the rows of StktransDT and PbstransDT to
' the server as one IE transaction. First the Part and UID columns of the lines go to the server
' in a lookup. Any row the reply marks with UID 0 is sent as a new Product record, so the
' transaction that follows can refer to it. Both tables are then turned into one text payload:
' "~_" separates fields, "~|" separates records and "~~" separates the header block from the line
' block. Option Compare Text makes the string comparisons here ignore case.
Option Compare Text

Imports VeldaLor.API.Responses
Imports VeldaLor.API.Services
Imports System.Data.SqlClient
Imports WnvPdfPrint
Imports GemBox.Spreadsheet

Partial Public Class Pbs2WebNew
    Inherits System.Windows.Forms.UserControl

#Region "Import Neto Invoices"

    ''' <summary>
    ''' Adds any missing products, then posts the order as one IE transaction. It returns the server
    ''' reply, a reply starting with "!", or an exception message starting with "!"; it never throws to the caller.
    ''' </summary>
    Function importNetoInvoice() As String
        Dim retStr As String = ""

        Try

            'add new product first incase parts are added so that partsite can be validated
            Dim aSTKdt As New DataTable
            ' Works on a copy so that removing columns below leaves StktransDT whole for the
            ' product rows and the line items built later.
            aSTKdt = StktransDT.Copy()

            Dim col As DataColumn

            ' Loops over the source table's columns, not the copy's, so removing columns from the
            ' copy does not change the collection being walked; only the part and uid columns are
            ' kept.
            For Each col In StktransDT.Columns
                Dim str As String = LCase(aSTKdt.Columns.Item(col.ColumnName).ToString)
                If str <> "part" And str <> "uid" Then
                    aSTKdt.Columns.Remove(col.ColumnName)
                End If
            Next

            Dim ds As New DataSet
            aSTKdt.TableName = "Product"
            Dim dxData As String = ""
            dxData = NetObj.CreateDXFromDataTable(aSTKdt, 0)
            ' The payload is inserted into a string of name=value pairs joined by "&", so a raw
            ' "&" in a part code would be read as the start of the next parameter.
            dxData = dxData.Replace("&", "^")
            dxData = dxData.Replace("<", "`")

            Dim index1 As String = "Part"   'stock ParentLink index
            Dim index2 As String = "" 'Loc table index

            ' The request is passed through GlobalSettings.fnKey before it is sent; the lookup is
            ' keyed on Part and uses pbsDB as lcn, while the later updates use DBLcn.
            Dim strClnt As String = "f=GetXDX&dxData=" & dxData & "&lcn=" & pbsDB & "&tablename=" & aSTKdt.TableName & "&index1=" & index1 & "&index2=" & index2
            ds = NetObj.GetServerData(serverIP, GlobalSettings.fnKey(strClnt))
            Dim newpartDT As New DataTable
            newpartDT.Columns.Add("UID")
            newpartDT.Columns.Add("Part")
            newpartDT.Columns.Add("Descr")
            newpartDT.Columns.Add("Price1")
            newpartDT.Columns.Add("CurrCost")
            newpartDT.Columns.Add("LastCost")
            newpartDT.Columns.Add("AveCost")
            newpartDT.Columns.Add("Taxcode")
            newpartDT.Columns.Add("GrpCode")
            newpartDT.Columns.Add("Codefield")
            newpartDT.Columns.Add("CreateDate")

            Dim idx As Integer = 0
            ' The reply rows are matched by position against StktransDT. A row counts as a new
            ' part only when its UID is 0 and its Part equals the Part at the same index, so a row
            ' out of order is skipped rather than mistaken for another part.
            For idx = 0 To ds.Tables(0).Rows.Count - 1
                If Val(ds.Tables(0).Rows(idx).Item("UID") & "") = 0 AndAlso Trim(ds.Tables(0).Rows(idx).Item("Part") & "") = Trim(StktransDT.Rows(idx).Item("Part") & "") Then
                    Dim row As DataRow = newpartDT.NewRow()
                    ' Each new part gets UID 0, the same value the lookup reply gave it. Its price
                    ' and all three cost fields come from the line's Price and Cost, and it takes
                    ' fixed tax, group and code values.
                    row("UID") = 0
                    row("Part") = StktransDT.Rows(idx).Item("Part")
                    row("Descr") = StktransDT.Rows(idx).Item("Description")
                    row("Price1") = StktransDT.Rows(idx).Item("Price")
                    row("CurrCost") = StktransDT.Rows(idx).Item("Cost")
                    row("LastCost") = StktransDT.Rows(idx).Item("Cost")
                    row("AveCost") = StktransDT.Rows(idx).Item("Cost")
                    row("Taxcode") = "G"
                    row("GrpCode") = "NEW" 'Peach's group code
                    row("Codefield") = "ADDNETO" 'Peach's Codefield
                    ' The date is stored as text in the short date format of the machine's current
                    ' culture.
                    row("CreateDate") = Now().ToShortDateString()
                    newpartDT.Rows.Add(row)
                End If
            Next

            If newpartDT.Rows.Count > 0 Then
                Dim result As String = ""
                Dim updateDS As New DataSet
                Dim dxUpdate As String = ""
                newpartDT.TableName = "Product"
                updateDS.Tables.Add(newpartDT.Copy)

                result = ""
                dxUpdate = ""
                If Not updateDS.Tables(0).Columns.Contains("UID") Then
                    updateDS.Tables(0).Columns.Add("UID", System.Type.GetType("System.Double"))
                End If
                ' UID is placed first in the table handed to CreateDXFromDataSet.
                updateDS.Tables(0).Columns.Item("UID").SetOrdinal(0)

                dxUpdate = NetObj.CreateDXFromDataSet(updateDS)
                dxUpdate = dxUpdate.Replace("<", "`").Replace("&", "^")
                result = NetObj.UpdatePbsDataDX(dxUpdate, "Product", DBLcn, "pbs.mdb", serverIP, False, "")


                ' The update reports failure as a reply starting with "!". The throw sends control
                ' to the catch, which keeps the message unchanged because it already starts with
                ' "!", so no transaction is posted after a failed part insert.
                If Mid(result, 1, 1) = "!" Then
                    Throw New ArgumentException("!Adding New Parts: " & result)
                End If

            End If


            ' The first entry of strStkIE is a header row of 16 field names, and each data row
            ' below must fill the same 16 slots in the same order.
            Dim arStk As String()
            ReDim arStk(15)
            Dim strStkIE As New List(Of String)
            arStk(0) = "UID"
            arStk(1) = "ApplyUID"
            arStk(2) = "Lne"
            arStk(3) = "Part"
            arStk(4) = "Desc"
            arStk(5) = "TaxCode"
            arStk(6) = "Ord"
            arStk(7) = "Supp"
            arStk(8) = "BOrd"
            arStk(9) = "RefPrice"
            arStk(10) = "Disc"
            arStk(11) = "Price"
            arStk(12) = "Nett"
            arStk(13) = "UnitCost"
            arStk(14) = "SerialNo"
            arStk(15) = "CustomerPart"
            strStkIE.Add(Join(arStk, "~_"))

            Dim Idx1 As Integer = 0
            For Idx1 = 0 To StktransDT.Rows.Count - 1
                Dim Row As DataRow = StktransDT.Rows(Idx1)
                ReDim arStk(15)

                ' Val turns a blank or DBNull field into 0, so a line with Ord "2" and an empty
                ' B/O gives Ord 2 and BOrd 0. Lne is the 1-based row position, TaxCode is always
                ' "G", UnitCost is 0, and Disc, SerialNo and CustomerPart are left blank.
                arStk(0) = Val(Row("UID") & "")
                arStk(1) = ""
                arStk(2) = Idx1 + 1
                arStk(3) = Trim(Row("part") & "")
                arStk(4) = Trim(Row("description") & "")
                arStk(5) = "G"
                arStk(6) = Val(Row("Ord") & "")
                arStk(7) = Val(Row("Supp") & "")
                arStk(8) = Val(Row("B/O") & "")
                arStk(9) = Val(Row("refprice") & "")
                arStk(10) = ""
                arStk(11) = Val(Row("price") & "")
                arStk(12) = Val(Row("nett") & "")
                arStk(13) = 0
                arStk(14) = ""
                arStk(15) = ""

                strStkIE.Add(Join(arStk, "~_"))
            Next

            Dim strIE As String = ""
            Dim idx2 As Integer = 0

            ' Gives the same result as joining all entries with "~|", for example
            ' header~|line1~|line2. The header is always first and is never blank, so only the
            ' first entry goes in without a separator.
            For idx2 = 0 To strStkIE.Count - 1
                If Trim(strIE & "") = "" Then
                    strIE = strStkIE(idx2)
                Else
                    strIE = strIE & "~|" & strStkIE(idx2)
                End If
            Next

            ' This header names 65 fields, and each transaction record built below fills exactly
            ' the same 65 slots.
            Dim ar As String()
            ReDim ar(64)

            Dim strPbsIE As New List(Of String)
            ar(0) = "UID"
            ar(1) = "COQT"
            ar(2) = "ID"
            ar(3) = "CustCode"
            ar(4) = "Billto"
            ar(5) = "Name"
            ar(6) = "Address1"
            ar(7) = "Address2"
            ar(8) = "Address3"
            ar(9) = "DelNme"
            ar(10) = "DelAd1"
            ar(11) = "DelAd2"
            ar(12) = "DelAd3"
            ar(13) = "Orderno"
            ar(14) = "PackSlip"
            ar(15) = "TaxNumber"
            ar(16) = "Salesman"
            ar(17) = "DueDate"
            ar(18) = "Courier"
            ar(19) = "ConNote"
            ar(20) = "Cartons"
            ar(21) = "PackedBy"
            ar(22) = "Weight"
            ar(23) = "Labels"
            ar(24) = "SubTotal"
            ar(25) = "Freight"
            ar(26) = "Labour"
            ar(27) = "SalesTax"
            ar(28) = "Total"
            ar(29) = "Note"
            ar(30) = "Recall"
            ar(31) = "EntryDate"
            ar(32) = "Account"
            ar(33) = "Backorders"
            ar(34) = "Scan"
            ar(35) = "UserID"
            ar(36) = "CsgnFrom"
            ar(37) = "CsgnList"
            ar(38) = "CsgnIE"
            ar(39) = "COReference"
            ar(40) = "PBSUser"
            ar(41) = "CashDiscRate"
            ar(42) = "CashDiscAmount"
            ar(43) = "CommRate"
            ar(44) = "CommAmount"
            ar(45) = "PayDays"
            ar(46) = "PayDate"
            ar(47) = "PayMethod"
            ar(48) = "AllowCashDisc"
            ar(49) = "KitUpdating"
            ar(50) = "Tendered"
            ar(51) = "Change"
            ar(52) = "InvType"
            ar(53) = "CurrentDept"
            ar(54) = "AdjustStock"
            ar(55) = "GLCode"
            ar(56) = "Drawer"
            ar(57) = "Bank"
            ar(58) = "Branch"
            ar(59) = "BankReference"
            ar(60) = "InvoicedBy"
            ar(61) = "CheckedBy"
            ar(62) = "COUserID"
            ar(63) = "InvPaid"
            ar(64) = "ApplyInvoiceNo"

            strPbsIE.Add(Join(ar, "~_"))

            Idx1 = 0
            For Idx1 = 0 To PbstransDT.Rows.Count - 1

                Dim Row As DataRow = PbstransDT.Rows(Idx1)

                ReDim ar(64)
                ' UID 0 and COQT "IE" mark the record as a new IE transaction. EntryDate is filled
                ' from DueDate as well.
                ar(0) = 0
                ar(1) = "IE"
                ar(2) = ""
                ar(3) = (xtrim(Row("CustCode")))
                ar(4) = (xtrim(Row("BillTo")))
                ar(5) = (xtrim(Row("Name")))
                ar(6) = (xtrim(Row("Address1")))
                ar(7) = (xtrim(Row("Address2")))
                ar(8) = (xtrim(Row("Address3")))
                ar(9) = (xtrim(Row("DelName")))
                ar(10) = (xtrim(Row("DelAd1")))
                ar(11) = (xtrim(Row("DelAd2")))
                ar(12) = (xtrim(Row("DelAd3")))
                ar(13) = (xtrim(Row("Orderno")))
                ar(14) = (xtrim(Row("PackSlip")))
                ar(15) = "" 'TaxNumber
                ar(16) = (xtrim(Row("Salesman")))
                ar(17) = (xtrim(Row("DueDate")))
                ar(18) = (xtrim(Row("Courier")))
                ar(19) = (xtrim(Row("ConNote")))
                ar(20) = (xtrim(Row("Cartons")))
                ar(21) = (xtrim(Row("PackedBy")))
                ar(22) = (xtrim(Row("Weight")))
                ar(23) = "" 'Labels
                ar(24) = Val(Row("SubTotal") & "")
                ar(25) = Val(Row("Freight") & "")
                ar(26) = "" 'Labour
                ar(27) = Val(Row("GST") & "")
                ar(28) = Val(Row("Total") & "")
                ar(29) = (xtrim(Row("Message")))
                ar(30) = "" 'Recall
                ar(31) = (xtrim(Row("DueDate")))
                ar(32) = "0" 'Account
                ar(33) = "0" 'backorders
                ar(34) = "0" 'scan
                ar(35) = (xtrim(Row("UserID")))
                ar(36) = "" 'CsgnFrom
                ar(37) = "" 'CsgnList
                ar(38) = "" 'CsgnIE
                ar(39) = "" 'COReference
                ar(40) = "NETO" 'PBSUser
                ar(41) = "" 'CashDiscRate
                ar(42) = "" 'CashDiscAmount
                ar(43) = "" 'CommRate
                ar(44) = "" 'CommAmount
                ar(45) = "" 'PayDays
                ar(46) = "" 'PayDate
                ar(47) = (xtrim(Row("PmtMethod")))
                ar(48) = "" 'AllowCashDisc
                ar(49) = "1" 'KitUpdating
                ar(50) = "0" 'Tendered
                ' Tendered equals Total only when PmtMethod is "1". InvPaid equals Total unless
                ' PmtMethod is "9". So with Total 110, method "1" gives Tendered 110 and InvPaid
                ' 110, and method "9" gives 0 for both.
                If xtrim(Row("PmtMethod")) = "1" Then ar(50) = Val(Row("Total") & "")
                ar(51) = "0" 'Change
                ar(52) = "I" 'InvType
                ar(53) = "" 'CurrentDept
                ar(54) = "1" 'AdjustStock
                ' The GL code comes from the class field GLSalesCtrl rather than from the row.
                ar(55) = GLSalesCtrl  'GLCode
                ar(56) = "" 'Drawer
                ar(57) = "" 'Bank
                ar(58) = "" 'Branch
                ar(59) = "" 'BankReference
                ar(60) = "" 'InvoicedBy
                ar(61) = "" 'CheckedBy 
                ar(62) = "" 'COUserID
                ar(63) = 0 'InvPaid
                If xtrim(Row("PmtMethod")) <> "9" Then ar(63) = Val(Row("Total") & "") 'InvPaid
                ar(64) = "" 'ApplyInvoiceNo
                strPbsIE.Add(Join(ar, "~_"))

            Next

            ' Only the header row and the first PbstransDT record are sent. If PbstransDT has no
            ' rows, strPbsIE(1) throws and the catch returns that message with a "!" in front.
            Dim pbsTable As String = strPbsIE(0) & "~|" & strPbsIE(1)
            Dim recIE As String = pbsTable & "~~" & strIE
            ' Unlike the product payloads, "<" and ">" become parentheses here, while "&" still
            ' becomes "^" so it cannot split the request's parameters.
            recIE = recIE.Replace("<", "(")
            recIE = recIE.Replace(">", ")")
            recIE = recIE.Replace("&", "^") 'VA-73 &-issue-AddField handle '&' on saveCOIE method from peachapp

            Dim strClnt1 As String = "f=updatetransactiondx&ds=" & recIE & "&trntype=IE&lcn=" & DBLcn
            Dim resultDS As New DataSet
            resultDS = NetObj.GetServerData(serverIP, GlobalSettings.fnKey(strClnt1))


            ' The server's reply comes back as the DataSetName. A name starting with "!" is
            ' returned at once as an error, and any other name is returned as the result.
            If Mid(resultDS.DataSetName, 1, 1) = "!" Then
                retStr = resultDS.DataSetName
                Return retStr
            Else
                retStr = resultDS.DataSetName
            End If

        Catch ex As Exception
            ' Every error returned to the caller starts with exactly one "!": a message that
            ' already has one is left as it is, and others get one added.
            retStr = If(ex.Message.StartsWith("!"), ex.Message, "!" & ex.Message)
        End Try

        Return retStr

    End Function

#End Region
End Class
