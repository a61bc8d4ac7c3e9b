' Imports an invoice into the server database as an IE transaction, taking its lines from
' StktransDT and its header from PbstransDT. It first sends only the part and UID columns to the
' server with GetXDX. For each part the server knows, it copies the average cost back into the
' line's Cost. Parts the server reports with UID 0 are inserted into Product through
' UpdatePbsDataDX. It then flattens header and lines into delimited text (fields joined by "~_",
' records by "~|", the header and line blocks by "~~") and posts it with updatetransactiondx. The
' result is returned as text, where a leading "!" marks failure from the server or from any
' exception; Option Compare Text makes the string =, <> and > comparisons here case-insensitive.
Option Compare Text
Partial Public Class Pbs2WebNew
    Inherits System.Windows.Forms.UserControl

    Public Function importISWInvoice() As String
        Dim StktransDTFiltered As DataTable

        Try
            ' 1. create a new data table to import into the stktrans tables
            'add a column called cost 
            'send this table to the server for updating  (only update)
            StktransDTFiltered = New DataTable
            StktransDTFiltered = StktransDT.Copy
            Dim ColLcase As String = ""
            'keep only the part and uid columns
            For Each column1 As DataColumn In StktransDT.Columns
                ' The loop enumerates the original StktransDT columns but removes columns from the
                ' copy, so the collection being changed is never the one being enumerated.
                ColLcase = LCase(StktransDTFiltered.Columns(column1.ColumnName).ToString)

                ' Every column other than part and uid is dropped from the lookup copy; StktransDT
                ' itself keeps all its columns for the line export further down.
                If ColLcase <> "part" And ColLcase <> "uid" Then
                    StktransDTFiltered.Columns.Remove(column1.ColumnName)
                End If
            Next
            Dim SODS As New DataSet

            ' make the dataTable into a dx to send
            Dim lclDX As String
            StktransDTFiltered.TableName = "Product"
            ' The returned table's "Avecost" field is what the loop below reads for parts that
            ' already exist.
            StktransDTFiltered.Columns.Add("Avecost")
            lclDX = ""

            lclDX = NetObj.CreateDXFromDataTable(StktransDTFiltered, 0)
            ' The & and < characters are swapped out because the DX is embedded in the &-separated
            ' request string built below.
            lclDX = lclDX.Replace("&", "^")
            lclDX = lclDX.Replace("<", "`")
            Dim index1 As String = "Part"
            Dim index2 As String = ""

            ' The lookup is keyed on Part through index1, and index2 is left empty.
            Dim lclf As String = "f=GetXDX" & "&dxData=" & lclDX & "&lcn=" & pbsDB & "&tablename=" & StktransDTFiltered.TableName & "&index1=" & index1 & "&index2=" & index2

            SODS = NetObj.GetServerData(serverIP, GlobalSettings.fnKey(lclf))

            Dim addPartTable As New DataTable
            addPartTable.Columns.Add("UID")
            addPartTable.Columns.Add("Part")
            addPartTable.Columns.Add("Descr")
            addPartTable.Columns.Add("Price1")
            addPartTable.Columns.Add("CurrCost")
            addPartTable.Columns.Add("LastCost")
            addPartTable.Columns.Add("AveCost")
            addPartTable.Columns.Add("Taxcode")
            addPartTable.Columns.Add("GrpCode")
            addPartTable.Columns.Add("Codefield")
            addPartTable.Columns.Add("CreateDate")
            Dim addedParts = New List(Of String)
            'compare the two tables
            Dim dr As DataRow
            Dim idx As Integer = 0
            idx = 0
            ' The same idx addresses both the server result and StktransDT, so the server rows
            ' must come back in the same order as the invoice lines. The Part equality check skips
            ' any position where they do not line up.
            For idx = 0 To SODS.Tables(0).Rows.Count - 1
                'check if parts exist and if not add them
                'NB check uid as if the part is deleted then the uid =0  then add it to the add parts table
                If Val(SODS.Tables(0).Rows(idx)("UID") & "") = 0 Then
                    '0 means uid does not exist
                    If Trim(SODS.Tables(0).Rows(idx)("Part") & "") = StktransDT.Rows(idx)("Part") Then
                        ' If a part appears on several invoice lines it is queued only once; the
                        ' List.Contains check is case-sensitive, unlike the = comparison above.
                        If Not addedParts.Contains(CStr(StktransDT.Rows(idx)("Part"))) Then
                            'add it to the table
                            dr = addPartTable.NewRow
                            ' New parts get zero prices and costs, tax code G and group NEW, and
                            ' are flagged with Codefield ADDWEB.
                            dr("UID") = 0
                            dr("Part") = StktransDT.Rows(idx)("Part")
                            dr("Descr") = StktransDT.Rows(idx)("Description")
                            dr("Price1") = 0
                            dr("CurrCost") = 0
                            dr("LastCost") = 0
                            dr("AveCost") = 0
                            dr("Taxcode") = "G"
                            dr("GrpCode") = "NEW"
                            dr("Codefield") = "ADDWEB"
                            ' The creation date is stored as text in day/abbreviated-month/year
                            ' form.
                            dr("CreateDate") = Format(Now(), "dd/MMM/yyyy")
                            addPartTable.Rows.Add(dr)
                            ' addNewParts builds a comma-separated list, so adding "A1" and then
                            ' "B2" gives "A1, B2". The list is only ever appended to in this
                            ' method and is never cleared here.
                            If addNewParts > "" Then
                                addNewParts = addNewParts & ", "
                            End If
                            addNewParts = addNewParts & StktransDT.Rows(idx)("Part")
                            addedParts.Add(CStr(StktransDT.Rows(idx)("Part")))
                        End If
                    End If
                Else
                    ' exists so take its average cost
                    If Trim(SODS.Tables(0).Rows(idx)("Part") & "") = StktransDT.Rows(idx)("Part") Then
                        ' The server's average cost goes into the line's Cost column and is sent
                        ' later as UnitCost. New parts keep whatever Cost the line already had.
                        StktransDT.Rows(idx)("Cost") = Val(SODS.Tables(0).Rows(idx)("Avecost") & "")
                    End If 'trim
                End If ' uid=0

            Next
            ' now add the new parts if there are any
            If addPartTable.Rows.Count > 0 Then
                Dim Addparts = New DataSet
                addPartTable.TableName = "Product"
                Addparts.Tables.Add(addPartTable.Copy)
                Dim Fsep As String = ""
                Fsep = "`"
                Dim lclDXi1, lclWds As String
                lclWds = ""
                lclDXi1 = ""
                ' UID was already added to addPartTable when it was built, so this branch only
                ' adds a Double column if that column is missing.
                If Addparts.Tables(0).Columns.Contains("UID") = False Then
                    Addparts.Tables(0).Columns.Add("UID", Type.GetType("System.Double"))
                End If
                ' UID is moved to position 0 before the dataset is serialised.
                Addparts.Tables(0).Columns("UID").SetOrdinal(0)
                lclDXi1 = NetObj.CreateDXFromDataSet(Addparts)

                ' The backtick replaces "<" in the same way as the lookup request, and "&" becomes
                ' "^".
                lclDXi1 = lclDXi1.Replace("<", Fsep).Replace("&", "^")
                lclWds = NetObj.UpdatePbsDataDX(lclDXi1, "Product", DBLcn, "pbs.mdb", serverIP, False, "")

                ' A leading "!" in the reply marks a failed insert. The exception's message
                ' already starts with "!", so the Catch block returns it unchanged and the
                ' transaction is never posted.
                If Mid(lclWds, 1, 1) = "!" Then
                    Throw New ArgumentException("!Adding New Parts: " & lclWds)
                End If
            End If 'insert new parts 

            ' and importing the stktrans table
            Dim STrnsRowArr(15) As String
            ' Each list entry is one record, with its fields joined by SepFst. Entry 0 is the
            ' column-name header, and the data rows follow in the same column order.
            Dim STrnsarrayList As New List(Of String)
            Dim SepFst = "~_"

            STrnsRowArr(0) = "UID"
            STrnsRowArr(1) = "ApplyUID"
            STrnsRowArr(2) = "Lne"
            STrnsRowArr(3) = "Part"
            STrnsRowArr(4) = "Desc"
            STrnsRowArr(5) = "TaxCode"
            STrnsRowArr(6) = "Ord"
            STrnsRowArr(7) = "Supp"
            STrnsRowArr(8) = "BOrd"
            STrnsRowArr(9) = "RefPrice"
            STrnsRowArr(10) = "Disc"
            STrnsRowArr(11) = "Price"
            STrnsRowArr(12) = "Nett"
            STrnsRowArr(13) = "UnitCost"
            STrnsRowArr(14) = "SerialNo" ' NB need serial number
            STrnsRowArr(15) = "CustomerPart"
            STrnsarrayList.Add(Join(STrnsRowArr, SepFst))

            idx = 0
            For idx = 0 To StktransDT.Rows.Count - 1
                dr = StktransDT.Rows(idx)
                STrnsRowArr(0) = Val(dr("UID") & "")
                STrnsRowArr(1) = ""
                ' Line numbers start at 1 and follow the DataTable row order.
                STrnsRowArr(2) = idx + 1
                STrnsRowArr(3) = Trim(dr("part") & "")
                STrnsRowArr(4) = Trim(dr("description") & "")
                STrnsRowArr(5) = "G" ' tax
                STrnsRowArr(6) = Val(dr("Ord") & "")
                STrnsRowArr(7) = Val(dr("Supp") & "")
                ' The "B/O" column feeds the BOrd field. Val turns blank or non-numeric text into
                ' 0, and text like "12abc" into 12.
                STrnsRowArr(8) = Val(dr("B/O") & "")
                STrnsRowArr(9) = Val(dr("refprice") & "")
                STrnsRowArr(10) = "" ' discount
                STrnsRowArr(11) = Val(dr("price") & "") ' price/each
                STrnsRowArr(12) = Val(dr("nett") & "")
                ' For parts that already exist, this is the average cost copied in by the lookup
                ' loop.
                STrnsRowArr(13) = Val(dr("cost") & "")
                STrnsRowArr(14) = ""
                STrnsRowArr(15) = "" ' don't save customer part
                STrnsarrayList.Add(Join(STrnsRowArr, SepFst))
            Next

            Dim SubStdxDX As String = ""

            idx = 0

            For idx = 0 To STrnsarrayList.Count - 1
                ' The header record is never blank, so the first pass seeds the string and each
                ' later record is prefixed with "~|". The result looks like
                ' "UID~_ApplyUID~_...~|<row1>~|<row2>".
                If Trim(SubStdxDX & "") = "" Then
                    SubStdxDX = STrnsarrayList(idx)
                Else
                    SubStdxDX = SubStdxDX & ("~|" & STrnsarrayList(idx))
                End If
            Next

            'the pbstrans table then put into the dxtable
            Dim PBTrnsRowArr(63) As String
            ' The header record uses the same scheme as the stock lines: a 64-name header first,
            ' then one record per PbstransDT row.
            Dim PBTrnsarrayList As New List(Of String)

            PBTrnsRowArr(0) = "UID"
            PBTrnsRowArr(1) = "COQT"
            PBTrnsRowArr(2) = "ID"
            PBTrnsRowArr(3) = "CustCode"
            PBTrnsRowArr(4) = "Billto"
            PBTrnsRowArr(5) = "Name"
            PBTrnsRowArr(6) = "Address1"
            PBTrnsRowArr(7) = "Address2"
            PBTrnsRowArr(8) = "Address3"
            PBTrnsRowArr(9) = "DelNme"
            PBTrnsRowArr(10) = "DelAd1"
            PBTrnsRowArr(11) = "DelAd2"
            PBTrnsRowArr(12) = "DelAd3"
            PBTrnsRowArr(13) = "Orderno"
            PBTrnsRowArr(14) = "PackSlip" ' customer PO
            PBTrnsRowArr(15) = "TaxNumber"
            PBTrnsRowArr(16) = "Salesman"
            PBTrnsRowArr(17) = "DueDate"
            PBTrnsRowArr(18) = "Courier"
            PBTrnsRowArr(19) = "ConNote"
            PBTrnsRowArr(20) = "Cartons"
            PBTrnsRowArr(21) = "PackedBy"

            PBTrnsRowArr(22) = "Weight"
            PBTrnsRowArr(23) = "Labels"
            PBTrnsRowArr(24) = "SubTotal"
            PBTrnsRowArr(25) = "Freight"
            PBTrnsRowArr(26) = "Labour"
            PBTrnsRowArr(27) = "SalesTax"
            PBTrnsRowArr(28) = "Total"
            PBTrnsRowArr(29) = "Note"
            PBTrnsRowArr(30) = "Recall"
            PBTrnsRowArr(31) = "EntryDate" ' order date/updated 
            PBTrnsRowArr(32) = "Account"
            PBTrnsRowArr(33) = "Backorders"
            PBTrnsRowArr(34) = "Scan"
            PBTrnsRowArr(35) = "UserID" 'OriginalUser 
            PBTrnsRowArr(36) = "CsgnFrom"
            PBTrnsRowArr(37) = "CsgnList"
            PBTrnsRowArr(38) = "CsgnIE"
            PBTrnsRowArr(39) = "COReference"
            PBTrnsRowArr(40) = "PBSUser"
            PBTrnsRowArr(41) = "CashDiscRate"
            PBTrnsRowArr(42) = "CashDiscAmount"
            PBTrnsRowArr(43) = "CommRate"
            PBTrnsRowArr(44) = "CommAmount"
            PBTrnsRowArr(45) = "PayDays"
            PBTrnsRowArr(46) = "PayDate"
            PBTrnsRowArr(47) = "PayMethod"
            PBTrnsRowArr(48) = "AllowCashDisc"
            PBTrnsRowArr(49) = "KitUpdating"
            PBTrnsRowArr(50) = "Tendered"
            PBTrnsRowArr(51) = "Change"
            PBTrnsRowArr(52) = "InvType"
            PBTrnsRowArr(53) = "CurrentDept"
            PBTrnsRowArr(54) = "AdjustStock"
            PBTrnsRowArr(55) = "GLCode"
            PBTrnsRowArr(56) = "Drawer"
            PBTrnsRowArr(57) = "Bank"
            PBTrnsRowArr(58) = "Branch"
            PBTrnsRowArr(59) = "BankReference"
            PBTrnsRowArr(60) = "InvoicedBy"
            PBTrnsRowArr(61) = "CheckedBy"
            PBTrnsRowArr(62) = "COUserID"
            PBTrnsRowArr(63) = "InvPaid"

            PBTrnsarrayList.Add(Join(PBTrnsRowArr, SepFst))


            idx = 0

            For idx = 0 To PbstransDT.Rows.Count - 1
                dr = PbstransDT.Rows(idx)

                ' UID 0 and an empty ID are sent with COQT "IE", the same type passed as trntype
                ' in the request.
                PBTrnsRowArr(0) = 0
                PBTrnsRowArr(1) = "IE"
                PBTrnsRowArr(2) = ""
                PBTrnsRowArr(3) = xtrim(dr("CustCode"))
                PBTrnsRowArr(4) = xtrim(dr("BillTo"))
                PBTrnsRowArr(5) = xtrim(dr("Name"))
                PBTrnsRowArr(6) = xtrim(dr("Address1"))
                PBTrnsRowArr(7) = xtrim(dr("Address2"))
                PBTrnsRowArr(8) = xtrim(dr("Address3"))
                PBTrnsRowArr(9) = xtrim(dr("DelName"))
                PBTrnsRowArr(10) = xtrim(dr("DelAd1"))
                PBTrnsRowArr(11) = xtrim(dr("DelAd2"))
                PBTrnsRowArr(12) = xtrim(dr("DelAd3"))
                PBTrnsRowArr(13) = xtrim(dr("Orderno"))
                PBTrnsRowArr(14) = xtrim(dr("PackSlip"))
                PBTrnsRowArr(15) = xtrim(dr("TaxNumber")) ' NB need to enter GST No
                PBTrnsRowArr(16) = xtrim(dr("Salesman"))
                PBTrnsRowArr(17) = xtrim(dr("DueDate"))
                PBTrnsRowArr(18) = xtrim(dr("Courier"))
                PBTrnsRowArr(19) = xtrim(dr("ConNote"))
                PBTrnsRowArr(20) = xtrim(dr("Cartons"))
                PBTrnsRowArr(21) = xtrim(dr("PackedBy"))

                PBTrnsRowArr(22) = xtrim(dr("Weight"))
                PBTrnsRowArr(23) = ""
                PBTrnsRowArr(24) = Val(dr("SubTotal") & "")
                PBTrnsRowArr(25) = Val(dr("Freight") & "")
                PBTrnsRowArr(26) = ""
                PBTrnsRowArr(27) = Val(dr("GST") & "")
                PBTrnsRowArr(28) = Val(dr("Total") & "")
                PBTrnsRowArr(29) = xtrim(dr("Message"))
                PBTrnsRowArr(30) = ""
                ' EntryDate is filled from the DueDate column, the same source used for DueDate.
                PBTrnsRowArr(31) = xtrim(dr("DueDate"))
                PBTrnsRowArr(32) = "0"
                PBTrnsRowArr(33) = "0"
                PBTrnsRowArr(34) = "0"
                PBTrnsRowArr(35) = xtrim(dr("UserID"))
                PBTrnsRowArr(36) = ""
                PBTrnsRowArr(37) = xtrim(dr("Area"))

                PBTrnsRowArr(38) = ""
                PBTrnsRowArr(39) = ""
                PBTrnsRowArr(40) = "OAPWEB"
                PBTrnsRowArr(41) = ""
                PBTrnsRowArr(42) = ""
                PBTrnsRowArr(43) = ""
                PBTrnsRowArr(44) = ""
                PBTrnsRowArr(45) = ""
                PBTrnsRowArr(46) = ""
                PBTrnsRowArr(47) = xtrim(dr("PmtMethod"))
                PBTrnsRowArr(48) = ""
                PBTrnsRowArr(49) = "1"
                ' KitUpdating (49) and AdjustStock (54) default to "1" and become "0" when
                ' DontAdjustStock reads "true", which matches in any letter case under Option
                ' Compare Text.
                If xtrim(dr("DontAdjustStock")) = "true" Then PBTrnsRowArr(49) = "0"
                PBTrnsRowArr(50) = "0"
                ' The Tendered field is set to the invoice total only when PmtMethod is "1";
                ' otherwise it stays "0".
                If xtrim(dr("PmtMethod")) = "1" Then
                    PBTrnsRowArr(50) = Val(dr("Total") & "")
                End If
                PBTrnsRowArr(51) = "0"
                PBTrnsRowArr(52) = "I"
                PBTrnsRowArr(53) = xtrim(dr("DeptCode"))
                PBTrnsRowArr(54) = "1"
                If xtrim(dr("DontAdjustStock")) = "true" Then PBTrnsRowArr(54) = "0"
                PBTrnsRowArr(55) = xtrim(dr("GLCode"))

                PBTrnsRowArr(56) = ""
                PBTrnsRowArr(57) = ""
                PBTrnsRowArr(58) = ""
                PBTrnsRowArr(59) = ""
                PBTrnsRowArr(60) = ""
                PBTrnsRowArr(61) = ""
                PBTrnsRowArr(62) = ""
                ' InvPaid stays 0 only for PmtMethod "9"; every other payment method records the
                ' full total as paid.
                PBTrnsRowArr(63) = 0
                '   Cash Sale Vs Credit Accounts NB
                If xtrim(dr("PmtMethod")) <> "9" Then
                    PBTrnsRowArr(63) = Val(dr("Total") & "")
                End If

                PBTrnsarrayList.Add(Join(PBTrnsRowArr, SepFst))

            Next


            ' now update the PbsTrans Table
            Dim xdoc As String
            ' Only the header record and the first PbstransDT row go into the document. With no
            ' PbstransDT rows, index 1 is out of range and the Catch block returns the
            ' "!"-prefixed message.
            xdoc = PBTrnsarrayList(0) & "~|" & PBTrnsarrayList(1)

            ' update the database 
            lclDX = xdoc & "~~" & SubStdxDX
            ' The angle brackets become parentheses and "&" becomes "^", so the payload cannot
            ' break the &-separated parameters of lclf.
            lclDX = lclDX.Replace("<", "(")
            lclDX = lclDX.Replace(">", ")")
            lclDX = lclDX.Replace("&", "^")

            ' now the list is done update the db
            lclf = "f=updatetransactiondx" & "&ds=" & lclDX & "&trntype=" & "IE" & "&lcn=" & DBLcn
            Dim dsu = New DataSet()
            dsu = NetObj.GetServerData(serverIP, GlobalSettings.fnKey(lclf))

            ' Both branches return the server's DataSetName, and the caller tells success from
            ' failure by a leading "!".
            If Mid(dsu.DataSetName, 1, 1) = "!" Then
                importISWInvoice = dsu.DataSetName
                Exit Function
            Else
                importISWInvoice = dsu.DataSetName
                Exit Function
            End If

        Catch ex As Exception
            ' Every failure, including the "!Adding New Parts" exception, is returned as text
            ' starting with "!" rather than raised to the caller.
            importISWInvoice = ex.Message
            ' Any exception message that does not already start with "!" gets one added, so every
            ' failure has the same prefix.
            If Mid(ex.Message, 1, 1) <> "!" Then importISWInvoice = "!" & ex.Message
            Exit Function
        End Try
    End Function 'importISWInvoice
End Class
