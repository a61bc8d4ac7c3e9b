' Imports one web-shop invoice into the PBS server as an "IE" transaction, using the lines in
' StktransDT and the header in PbstransDT. First it sends the invoice's part codes to the server
' with GetXDX. Parts the server knows get their cost copied back into StktransDT. Parts it does
' not know are created as placeholder products through UpdatePbsDataDX. Only after that are the
' lines and header turned into "~_"-delimited text and posted with updatetransactiondx, so the
' cost lookup has to happen before the lines are built. The server's DataSetName is returned, and
' the code of each newly created part is also appended to the shared addNewParts string.
Option Compare Text
Imports VeldaLor.Pbs2.Forms
Imports Pbs2
Imports WnvPdfPrint
Imports PbsGlb.GlobalFuncs
Imports DotNetBrowser
Imports Microsoft.Reporting.WinForms
Imports System.Runtime.InteropServices
Imports Pbs2.Forms.frmReview
Imports Pbs2.Forms.frmMain
Imports Pbs2.frmMsg
Imports GemBox.Spreadsheet
Imports GemBox
Imports VeldaLor.Pbs2

Partial Public Class Pbs2WebNew
    Inherits System.Windows.Forms.UserControl

    ''' <summary>
    ''' StktransDT needs Part, UID, Description, Ord, Supp, B/O, refprice, price, nett and cost
    ''' columns, and PbstransDT needs at least one row; a missing column or an empty header table
    ''' raises an exception that comes back as a "!" message.
    ''' </summary>
    Public Function importToolBarnInvoice() As String
        Try
            Dim StktransCopy As DataTable
            Dim dsCheckWebPrice As DataSet
            Dim TableNameP As String
            Dim respnseMsgP As String
            Dim dxStktransCopy As String
            Dim dataResponse As String
            Dim dxStr As String
            Dim PBSDataToUpdateDT As DataTable
            Dim arFields() As String
            Dim arRowsDX As New List(Of String)
            Dim PBSDataTrnsDX As String
            Dim iTrns As Integer
            Dim rowInvoice As DataRow
            Dim mytype As String
            Dim rowT As DataRow
            Dim dxStr2 As String
            Dim dsAddNewParts As New DataSet
            Dim addedParts As List(Of String)
            StktransCopy = New DataTable
            ' Copy duplicates both schema and rows, so removing columns below leaves StktransDT
            ' whole for the later steps.
            StktransCopy = StktransDT.Copy
            mytype = ""
            ' The loop walks the original table's columns, because removing from the collection
            ' being enumerated would throw; DataColumn.ToString gives the column name when no
            ' Expression is set, so only part and uid survive.
            For Each col As DataColumn In StktransDT.Columns
                mytype = LCase(StktransCopy.Columns(col.ColumnName).ToString)
                If mytype <> "part" And mytype <> "uid" Then
                    StktransCopy.Columns.Remove(col.ColumnName)
                End If
            Next
            dsCheckWebPrice = New DataSet

            StktransCopy.TableName = "Product"
            StktransCopy.Columns.Add("Avecost")
            dxStktransCopy = ""
            dxStktransCopy = NetObj.CreateDXFromDataTable(StktransCopy, 0)
            ' An "&" left in the payload would end the dxData parameter early in the query string
            ' built below.
            dxStktransCopy = dxStktransCopy.Replace("&", "^")
            dxStktransCopy = dxStktransCopy.Replace("<", "`")
            TableNameP = "Part"
            respnseMsgP = ""
            dataResponse = "f=GetXDX&dxData=" + dxStktransCopy + "&lcn=" + pbsDB + "&tablename=" + StktransCopy.TableName + "&index1=" + TableNameP + "&index2=" + respnseMsgP
            ' The reply's first table is read by position: row iTrns is matched against StktransDT
            ' row iTrns.
            dsCheckWebPrice = NetObj.GetServerData(serverIP, GlobalSettings.fnKey(dataResponse))

            '*********************************************************************************************************
            'Create db to put exist part uid to retreive data from dxminicursor to compare with part from website
            PBSDataToUpdateDT = New DataTable
            'columns from STKtrans inserted into PBS
            PBSDataToUpdateDT.Columns.Add("UID")
            PBSDataToUpdateDT.Columns.Add("Part")
            PBSDataToUpdateDT.Columns.Add("Descr")
            PBSDataToUpdateDT.Columns.Add("Price1")
            PBSDataToUpdateDT.Columns.Add("CurrCost")
            PBSDataToUpdateDT.Columns.Add("LastCost")
            PBSDataToUpdateDT.Columns.Add("AveCost")
            PBSDataToUpdateDT.Columns.Add("Taxcode")
            PBSDataToUpdateDT.Columns.Add("GrpCode")
            PBSDataToUpdateDT.Columns.Add("Codefield")
            PBSDataToUpdateDT.Columns.Add("CreateDate")
            addedParts = New List(Of String)

            '*********************************************************************************************************
            For iTrns = 0 To dsCheckWebPrice.Tables(0).Rows.Count - 1
                ' Val of a blank or DBNull UID (concatenated with "" to avoid a null error) is 0,
                ' which is taken to mean the part does not exist yet.
                If Val(dsCheckWebPrice.Tables(0).Rows(iTrns)("UID") & "") = 0 Then
                    ' Under Option Compare Text this comparison ignores case, and only the reply
                    ' side is trimmed; when the parts at the same index differ, the row is skipped
                    ' without error.
                    If Trim(dsCheckWebPrice.Tables(0).Rows(iTrns)("Part") & "") = StktransDT.Rows(iTrns)("Part") Then
                        If Not addedParts.Contains(CStr(StktransDT.Rows(iTrns)("Part"))) Then
                            Dim NewRow As DataRow
                            NewRow = PBSDataToUpdateDT.NewRow
                            NewRow("UID") = 0
                            NewRow("Part") = StktransDT.Rows(iTrns)("Part")
                            NewRow("Descr") = StktransDT.Rows(iTrns)("Description")
                            NewRow("Price1") = 0
                            NewRow("CurrCost") = 0
                            NewRow("LastCost") = 0
                            NewRow("AveCost") = 0
                            NewRow("Taxcode") = "G"
                            NewRow("GrpCode") = "NEW"
                            NewRow("Codefield") = "ADDWEB"
                            ' The date is stored as text in day/abbreviated-month/four-digit-year
                            ' form, not as a Date value.
                            NewRow("CreateDate") = Format(Now(), "dd/MMM/yyyy")
                            PBSDataToUpdateDT.Rows.Add(NewRow)
                            ' The comma goes only between entries, so adding A and then B gives
                            ' "A, B"; addNewParts is not cleared here, so it keeps codes from
                            ' earlier calls.
                            If addNewParts > "" Then
                                addNewParts = addNewParts + ", "
                            End If
                            addNewParts = addNewParts & StktransDT.Rows(iTrns)("Part")
                            addedParts.Add(CStr(StktransDT.Rows(iTrns)("Part")))
                        End If
                    End If
                Else
                    If Trim(dsCheckWebPrice.Tables(0).Rows(iTrns)("Part") & "") = StktransDT.Rows(iTrns)("Part") Then
                        ' For known parts, the line cost is replaced by the server's Avecost, and
                        ' a blank value becomes 0; this is the cost later sent as UnitCost.
                        StktransDT.Rows(iTrns)("Cost") = Val(dsCheckWebPrice.Tables(0).Rows(iTrns)("Avecost") & "")
                    End If
                End If
            Next
            ' The product update runs only when at least one unknown part was found.
            If PBSDataToUpdateDT.Rows.Count > 0 Then
                dsAddNewParts = New DataSet
                PBSDataToUpdateDT.TableName = "Product"
                dsAddNewParts.Tables.Add(PBSDataToUpdateDT.Copy)
                dataResponse = ""
                dxStr = ""
                If Not dsAddNewParts.Tables(0).Columns.Contains("UID") Then
                    dsAddNewParts.Tables(0).Columns.Add("UID", System.Type.GetType("System.Double"))
                End If
                ' UID is moved to the first column position before serialising.
                dsAddNewParts.Tables(0).Columns("UID").SetOrdinal(0)
                dxStr = NetObj.CreateDXFromDataSet(dsAddNewParts)
                dxStr = dxStr.Replace("<", "`").Replace("&", "^")
                dataResponse = NetObj.UpdatePbsDataDX(dxStr, "Product", DBLcn, "pbs.mdb", serverIP, False, "")
                ' The error is rethrown with a "!" prefix so the catch block returns it unchanged
                ' and the invoice is never posted.
                If Mid(dataResponse, 1, 1) = "!" Then
                    Throw New ArgumentException("!Adding New Parts: " & dataResponse)
                End If
            End If

            arFields = New String(15) {}
            arRowsDX = New List(Of String)
            arFields(0) = "UID"
            arFields(1) = "ApplyUID"
            arFields(2) = "Lne"
            arFields(3) = "Part"
            arFields(4) = "Desc"
            arFields(5) = "TaxCode"
            arFields(6) = "Ord"
            arFields(7) = "Supp"
            arFields(8) = "BOrd"
            arFields(9) = "RefPrice"
            arFields(10) = "Disc"
            arFields(11) = "Price"
            arFields(12) = "Nett"
            arFields(13) = "UnitCost"
            arFields(14) = "SerialNo"
            arFields(15) = "CustomerPart"
            ' The first row holds the 16 field names; every data row after it has its values in
            ' the same order.
            arRowsDX.Add(Join(arFields, "~_"))

            For iTrns = 0 To StktransDT.Rows.Count - 1
                rowT = StktransDT.Rows(iTrns)
                arFields = New String(15) {}
                ' Assigning Val into a String array converts the number to text, so "12.50"
                ' becomes "12.5" and a blank becomes "0".
                arFields(0) = Val(rowT("UID") & "")
                arFields(1) = ""
                ' Line numbers are 1-based and follow the row order of StktransDT.
                arFields(2) = iTrns + 1
                arFields(3) = Trim(rowT("part") & "")
                arFields(4) = Trim(rowT("description") & "")
                arFields(5) = "G"
                arFields(6) = Val(rowT("Ord") & "")
                arFields(7) = Val(rowT("Supp") & "")
                arFields(8) = Val(rowT("B/O") & "")
                arFields(9) = Val(rowT("refprice") & "")
                arFields(10) = ""
                arFields(11) = Val(rowT("price") & "")
                arFields(12) = Val(rowT("nett") & "")
                arFields(13) = Val(rowT("cost") & "")
                arFields(14) = ""
                arFields(15) = ""
                arRowsDX.Add(Join(arFields, "~_"))

            Next
            PBSDataTrnsDX = ""
            For iTrns = 0 To arRowsDX.Count - 1
                ' The header row is never blank, so this builds header~|line1~|line2 and so on,
                ' with no leading separator.
                If Trim(PBSDataTrnsDX & "") = "" Then
                    PBSDataTrnsDX = arRowsDX(iTrns)
                Else
                    PBSDataTrnsDX = PBSDataTrnsDX + "~|" + arRowsDX(iTrns)
                End If
            Next

            ' The invoice header uses the same layout of field-name row plus value rows, but with
            ' 64 fields.
            arFields = New String(63) {}
            arRowsDX = New List(Of String)

            arFields(0) = "UID"
            arFields(1) = "COQT"
            arFields(2) = "ID"
            arFields(3) = "CustCode"
            arFields(4) = "Billto"
            arFields(5) = "Name"
            arFields(6) = "Address1"
            arFields(7) = "Address2"
            arFields(8) = "Address3"
            arFields(9) = "DelNme"
            arFields(10) = "DelAd1"
            arFields(11) = "DelAd2"
            arFields(12) = "DelAd3"
            arFields(13) = "Orderno"
            arFields(14) = "PackSlip"
            arFields(15) = "TaxNumber"
            arFields(16) = "Salesman"
            arFields(17) = "DueDate"
            arFields(18) = "Courier"
            arFields(19) = "ConNote"
            arFields(20) = "Cartons"
            arFields(21) = "PackedBy"
            arFields(22) = "Weight"
            arFields(23) = "Labels"
            arFields(24) = "SubTotal"
            arFields(25) = "Freight"
            arFields(26) = "Labour"
            arFields(27) = "SalesTax"
            arFields(28) = "Total"
            arFields(29) = "Note"
            arFields(30) = "Recall"
            arFields(31) = "EntryDate"
            arFields(32) = "Account"
            arFields(33) = "Backorders"
            arFields(34) = "Scan"
            arFields(35) = "UserID"
            arFields(36) = "CsgnFrom"
            arFields(37) = "CsgnList"
            arFields(38) = "CsgnIE"
            arFields(39) = "COReference"
            arFields(40) = "PBSUser"
            arFields(41) = "CashDiscRate"
            arFields(42) = "CashDiscAmount"
            arFields(43) = "CommRate"
            arFields(44) = "CommAmount"
            arFields(45) = "PayDays"
            arFields(46) = "PayDate"
            arFields(47) = "PayMethod"
            arFields(48) = "AllowCashDisc"
            arFields(49) = "KitUpdating"
            arFields(50) = "Tendered"
            arFields(51) = "Change"
            arFields(52) = "InvType"
            arFields(53) = "CurrentDept"
            arFields(54) = "AdjustStock"
            arFields(55) = "GLCode"
            arFields(56) = "Drawer"
            arFields(57) = "Bank"
            arFields(58) = "Branch"
            arFields(59) = "BankReference"
            arFields(60) = "InvoicedBy"
            arFields(61) = "CheckedBy"
            arFields(62) = "COUserID"
            arFields(63) = "InvPaid"

            arRowsDX.Add(Join(arFields, "~_"))

            For iTrns = 0 To PbstransDT.Rows.Count - 1
                rowInvoice = PbstransDT.Rows(iTrns)
                arFields = New String(63) {}

                arFields(0) = 0
                arFields(1) = "IE"
                arFields(2) = ""
                arFields(3) = xtrim(rowInvoice("CustCode"))
                arFields(4) = xtrim(rowInvoice("BillTo"))
                arFields(5) = xtrim(rowInvoice("Name"))
                arFields(6) = xtrim(rowInvoice("Address1"))
                arFields(7) = xtrim(rowInvoice("Address2"))
                arFields(8) = xtrim(rowInvoice("Address3"))
                arFields(9) = xtrim(rowInvoice("DelName"))
                arFields(10) = xtrim(rowInvoice("DelAd1"))
                arFields(11) = xtrim(rowInvoice("DelAd2"))
                arFields(12) = xtrim(rowInvoice("DelAd3"))
                arFields(13) = xtrim(rowInvoice("Orderno"))
                arFields(14) = xtrim(rowInvoice("PackSlip"))
                arFields(15) = xtrim(rowInvoice("TaxNumber"))
                arFields(16) = xtrim(rowInvoice("Salesman"))
                arFields(17) = xtrim(rowInvoice("DueDate"))
                arFields(18) = xtrim(rowInvoice("Courier"))
                arFields(19) = xtrim(rowInvoice("ConNote"))
                arFields(20) = xtrim(rowInvoice("Cartons"))
                arFields(21) = xtrim(rowInvoice("PackedBy"))
                arFields(22) = xtrim(rowInvoice("Weight"))
                arFields(23) = ""
                arFields(24) = Val(rowInvoice("SubTotal") & "")
                arFields(25) = Val(rowInvoice("Freight") & "")
                arFields(26) = ""
                arFields(27) = Val(rowInvoice("GST") & "")
                arFields(28) = Val(rowInvoice("Total") & "")
                arFields(29) = xtrim(rowInvoice("Message"))
                arFields(30) = ""
                ' EntryDate is filled from the invoice's DueDate, the same value as field 17.
                arFields(31) = xtrim(rowInvoice("DueDate"))
                arFields(32) = "0"
                arFields(33) = "0"
                arFields(34) = "0"
                arFields(35) = xtrim(rowInvoice("UserID"))
                arFields(36) = ""
                arFields(37) = xtrim(rowInvoice("Area"))
                arFields(38) = ""
                arFields(39) = ""
                arFields(40) = "TBWEB"
                arFields(41) = ""
                arFields(42) = ""
                arFields(43) = ""
                arFields(44) = ""
                arFields(45) = ""
                arFields(46) = ""
                arFields(47) = xtrim(rowInvoice("PmtMethod"))
                arFields(48) = ""
                arFields(49) = "1"
                arFields(50) = "0"
                ' Tendered is the full total only when PmtMethod is "1"; a total of 110 then gives
                ' "110", and any other method gives "0".
                If xtrim(rowInvoice("PmtMethod")) = "1" Then
                    arFields(50) = Val(rowInvoice("Total") & "")
                End If
                arFields(51) = "0"
                arFields(52) = "I"
                arFields(53) = ""
                arFields(54) = "1"
                ' GLSalesCtrl is read from the surrounding class state and is not set in this
                ' function.
                arFields(55) = GLSalesCtrl 'pbs GL for sales
                arFields(56) = ""
                arFields(57) = ""
                arFields(58) = ""
                arFields(59) = ""
                arFields(60) = ""
                arFields(61) = ""
                arFields(62) = ""
                arFields(63) = 0
                ' InvPaid is the total for every payment method except "9", which gets 0.
                If xtrim(rowInvoice("PmtMethod")) <> "9" Then
                    arFields(63) = Val(rowInvoice("Total") & "")
                End If
                arRowsDX.Add(Join(arFields, "~_"))
            Next

            ' Only the first invoice row is sent, even when PbstransDT holds more than one; with
            ' no rows, arRowsDX(1) throws and the caught message comes back with a "!" prefix.
            dxStr2 = arRowsDX(0) + "~|" + arRowsDX(1)
            ' "~~" separates the header block from the line block, and "~|" separates rows within
            ' each block.
            dataResponse = dxStr2 + "~~" + PBSDataTrnsDX
            ' This escaping differs from the earlier requests: "<" and ">" become parentheses, so
            ' any angle brackets in names or addresses arrive as "(" and ")".
            dataResponse = dataResponse.Replace("<", "(")
            dataResponse = dataResponse.Replace(">", ")")
            dataResponse = dataResponse.Replace("&", "^")
            dxStr = "f=updatetransactiondx&ds=" + dataResponse + "&trntype=IE&lcn=" + DBLcn
            Dim dsResponse As New DataSet
            dsResponse = NetObj.GetServerData(serverIP, GlobalSettings.fnKey(dxStr))
            ' Both branches return the same text, so the caller decides success or failure from a
            ' leading "!".
            If Mid(dsResponse.DataSetName, 1, 1) = "!" Then
                Return dsResponse.DataSetName
            End If
            Return dsResponse.DataSetName
        Catch ex As Exception
            ' Every failure comes back as plain text in the same return value as a success,
            ' always starting with "!".
            If Mid(ex.Message, 1, 1) = "!" Then Return ex.Message
            Return "!" & ex.Message
        End Try
    End Function

End Class
