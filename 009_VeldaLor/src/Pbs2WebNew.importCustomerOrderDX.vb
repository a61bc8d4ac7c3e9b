' Takes an order already loaded into StktransDT (its lines) and PbstransDT (its header), turns it
' into server requests, and makes sure the order's customer exists first. importCustomerOrderDX
' asks the server for each part's stored record and fills in costs and descriptions from it. It
' then creates any missing parts, sums the order weight, and posts the header and lines as one
' delimited string with transaction type CO. CheckCustomerExists looks up a cleaned customer code;
' when the code is absent, it fills the first CustomerDT row from a split raw line and saves it.
' Both functions report failure as a string starting with "!" and otherwise return a result value.
' Option Compare Text makes the =, < and > string tests here case-insensitive.
Option Compare Text

Imports System.Web.HttpUtility
Imports System.Drawing.Imaging
Imports System.Net.Mail
Imports System
Imports System.Collections.Generic


Partial Public Class Pbs2WebNew
    Inherits System.Windows.Forms.UserControl

    ''' <summary>
    ''' Returns the server's result name on success, or a message starting with "!" on any failure;
    ''' the catch adds the "!" when an exception message lacks it. StktransDT, PbstransDT and
    ''' cboOrderDef must be filled beforehand, and PbstransDT needs at least one row, or the weight
    ''' and header steps throw and the message is returned.
    ''' </summary>
    Public Function importCustomerOrderDX() As String

        Try
            Dim outDt As New DataTable
            outDt = StktransDT.Copy
            Dim stType As String = ""
            ' Keeps only the Part and UID columns of the order lines (the name test ignores case),
            ' then adds empty Weight, AveCost and Descr columns for the server to fill.
            For Each dc As DataColumn In StktransDT.Columns
                stType = LCase(outDt.Columns(dc.ColumnName).ToString)
                If stType <> "part" And stType <> "uid" Then
                    outDt.Columns.Remove(dc.ColumnName)
                End If
            Next
            Dim CopyGetDT As New DataSet
            Dim lne As Integer
            outDt.Columns.Add("Weight")
            outDt.Columns.Add("AveCost")
            outDt.Columns.Add("Descr")
            outDt.TableName = "Product"
            Dim custDX As String = ""
            custDX = NetObj.CreateDXFromDataTable(outDt, 0)
            ' "&" would otherwise split the f=...& request parameters, so it and "<" are swapped
            ' for "^" and "`" before sending.
            custDX = custDX.Replace("&", "^")
            custDX = custDX.Replace("<", "`")
            Dim index1 As String = "Part"
            Dim index2 As String = ""
            ' Requests the Product records keyed on Part; the first table of the reply is read row
            ' by row against StktransDT below.
            Dim gettingProductDetails As String = "f=GetXDX&dxData=" & custDX & "&lcn=" & pbsDB & "&tablename=" & outDt.TableName & "&index1=" & index1 & "&index2=" & index2
            CopyGetDT = NetObj.GetServerData(serverIP, fnKey(gettingProductDetails))
            Dim cnt As Integer = 0
            ' Server rows are paired with order lines by position, and each update happens only
            ' when the trimmed Part values match.
            For cnt = 0 To CopyGetDT.Tables(0).Rows.Count - 1
                If Trim(CopyGetDT.Tables(0).Rows(cnt)("Part") & "") = Trim(StktransDT.Rows(cnt)("Part") & "") Then
                    ' Val turns a blank or non-numeric AveCost into 0, so only a positive stored
                    ' average cost overwrites the line's Cost.
                    If Val(CopyGetDT.Tables(0).Rows(cnt)("AveCost") & "") > 0 Then
                        StktransDT.Rows(cnt)("Cost") = Val(CopyGetDT.Tables(0).Rows(cnt)("AveCost") & "")
                    End If

                    ' Under text comparison, an empty description or "." is not greater than ".",
                    ' so only a real server description such as "Bolt" replaces the line's own,
                    ' and never for the 4WDWeb order definition.
                    If cboOrderDef.Text <> "4WDWeb" And Trim(CopyGetDT.Tables(0).Rows(cnt)("Descr") & "") > "." Then
                        StktransDT.Rows(cnt)("Description") = Trim(CopyGetDT.Tables(0).Rows(cnt)("Descr") & "")
                    End If
                End If
                ' Blank descriptions become "." so every line carries some text.
                If Trim(StktransDT.Rows(cnt)("Description") & "") = "" Then
                    StktransDT.Rows(cnt)("Description") = "."
                End If
            Next

            ' Holds the Product rows to create for parts the server has no record of.
            Dim newPartdt As New DataTable
            newPartdt.Columns.Add("UID")
            newPartdt.Columns.Add("Part")
            newPartdt.Columns.Add("Descr")
            newPartdt.Columns.Add("Price1")
            newPartdt.Columns.Add("CurrCost")
            newPartdt.Columns.Add("LastCost")
            newPartdt.Columns.Add("AveCost")
            newPartdt.Columns.Add("Taxcode")
            newPartdt.Columns.Add("GrpCode")
            newPartdt.Columns.Add("Codefield")
            newPartdt.Columns.Add("CreateDate")
            Dim wTot As Double = 0
            cnt = 0
            For cnt = 0 To CopyGetDT.Tables(0).Rows.Count - 1
                ' A UID of 0 (or blank) marks a part with no stored record. One with a non-empty
                ' matching Part is queued as a new product priced from the line, with the line's
                ' Cost used for current, last and average cost.
                If Val(CopyGetDT.Tables(0).Rows(cnt)("UID") & "") = 0 Then
                    If Trim(CopyGetDT.Tables(0).Rows(cnt)("Part") & "") > "" Then
                        If Trim(CopyGetDT.Tables(0).Rows(cnt)("Part") & "") = Trim(StktransDT.Rows(cnt)("Part") & "") Then
                            Dim nrow As DataRow = newPartdt.NewRow
                            nrow("UID") = 0
                            nrow("Part") = Trim(StktransDT.Rows(cnt)("Part") & "")
                            nrow("Descr") = Trim(StktransDT.Rows(cnt)("Description") & "")
                            nrow("Price1") = Val(StktransDT.Rows(cnt)("Price") & "")
                            nrow("CurrCost") = Val(StktransDT.Rows(cnt)("Cost") & "")
                            nrow("LastCost") = Val(StktransDT.Rows(cnt)("Cost") & "")
                            nrow("AveCost") = Val(StktransDT.Rows(cnt)("Cost") & "")
                            nrow("Taxcode") = "G"
                            nrow("GrpCode") = "NEW"
                            nrow("Codefield") = "WEBADD"
                            nrow("CreateDate") = Now.ToShortDateString
                            newPartdt.Rows.Add(nrow)
                        End If
                    End If
                Else
                    ' Known parts add stored unit weight times ordered quantity; for example,
                    ' weight 2.5 and Ord 4 add 10 to wTot. New parts add nothing.
                    If Trim(CopyGetDT.Tables(0).Rows(cnt)("Part") & "") = Trim(StktransDT.Rows(cnt)("Part") & "") Then
                        wTot = wTot + (Val(CopyGetDT.Tables(0).Rows(cnt)("Weight") & "") * Val(StktransDT.Rows(cnt)("Ord") & ""))
                    End If
                End If
            Next

            ' The total goes into the first header row, which is later sent as the Weight field.
            PbstransDT.Rows(0)("weight") = wTot
            If newPartdt.Rows.Count > 0 Then
                Dim newPartDs As New DataSet
                newPartdt.TableName = "Product"
                newPartDs.Tables.Add(newPartdt.Copy)

                Dim resss As String = ""
                Dim newCustomerDs As String = ""
                ' Makes sure UID is a column and puts it first before the set is serialised.
                If Not newPartDs.Tables(0).Columns.Contains("UID") Then newPartDs.Tables(0).Columns.Add("UID", System.Type.GetType("System.Double"))
                newPartDs.Tables(0).Columns("UID").SetOrdinal(0)
                newCustomerDs = NetObj.CreateDXFromDataSet(newPartDs)
                newCustomerDs = newCustomerDs.Replace("<", "`").Replace("&", "^")
                resss = NetObj.UpdatePbsDataDX(newCustomerDs, "Product", DBLcn, "pbs.mdb", serverIP, False, "")
                ' The update reply signals failure with a leading "!"; throwing sends it to the
                ' catch, so the order is not posted after a failed part insert.
                If Mid(resss, 1, 1) = "!" Then
                    Throw New ArgumentException("!" & "Adding New Parts: " & resss)
                End If
            End If

            ' The first entry of ldx is the 16 line-column names; each following entry is one
            ' order line in the same column order, with fields joined by "~_".
            Dim skipFields(15) As String
            Dim ldx As New List(Of String)
            skipFields(0) = "UID"
            skipFields(1) = "ID"
            skipFields(2) = "Lne"
            skipFields(3) = "Part"
            skipFields(4) = "Desc"
            skipFields(5) = "TaxCode"
            skipFields(6) = "Ord"
            skipFields(7) = "Supp"
            skipFields(8) = "BOrd"
            skipFields(9) = "RefPrice"
            skipFields(10) = "Disc"
            skipFields(11) = "Price"
            skipFields(12) = "Nett"
            skipFields(13) = "UnitCost"
            skipFields(14) = "SerialNo"
            skipFields(15) = "CustomerPart"
            ldx.Add(Join(skipFields, "~_"))
            lne = 0
            For lne = 0 To StktransDT.Rows.Count - 1
                Dim dr As DataRow = StktransDT.Rows(lne)
                ReDim skipFields(15)
                ' Line numbers are 1-based; ID, Disc, SerialNo and CustomerPart are sent blank and
                ' TaxCode is always "G".
                skipFields(0) = Val(dr("UID") & "")
                skipFields(1) = ""
                skipFields(2) = lne + 1
                skipFields(3) = Trim(dr("part") & "")
                skipFields(4) = Trim(dr("description") & "")
                skipFields(5) = "G"
                skipFields(6) = Val(dr("Ord") & "")
                skipFields(7) = Val(dr("Supp") & "")
                skipFields(8) = Val(dr("B/O") & "")
                skipFields(9) = Val(dr("refprice") & "")
                skipFields(10) = ""
                skipFields(11) = Val(dr("price") & "")
                skipFields(12) = Val(dr("nett") & "")
                skipFields(13) = Val(dr("cost") & "")
                skipFields(14) = ""
                skipFields(15) = ""
                ldx.Add(Join(skipFields, "~_"))
            Next

            ' Joins the names entry and the line entries with "~|", giving names~|line1~|line2 and
            ' so on.
            Dim dxStr As String = ""
            cnt = 0
            For cnt = 0 To ldx.Count - 1
                If Trim(dxStr & "") = "" Then
                    dxStr = ldx(cnt)
                Else
                    dxStr = dxStr & "~|" & ldx(cnt)
                End If
            Next

            ' Uses the same layout for the 40 transaction-header columns.
            Dim skipFields2(39) As String
            Dim dx As New List(Of String)
            skipFields2(0) = "UID"
            skipFields2(1) = "QOType"
            skipFields2(2) = "ID"
            skipFields2(3) = "CustCode" '(Only prob if no cust entered - not applicable to account cust)
            skipFields2(4) = "Billto"
            skipFields2(5) = "Name"
            skipFields2(6) = "Address1"
            skipFields2(7) = "Address2"
            skipFields2(8) = "Address3"
            skipFields2(9) = "DelNme"
            skipFields2(10) = "DelAd1"
            skipFields2(11) = "DelAd2"
            skipFields2(12) = "DelAd3"
            skipFields2(13) = "Orderno"
            skipFields2(14) = "RefNote"
            skipFields2(15) = "OrderStatus"
            skipFields2(16) = "Salesman"
            skipFields2(17) = "DueDate"
            skipFields2(18) = "Courier"
            skipFields2(19) = "ConNote"
            skipFields2(20) = "Cartons"
            skipFields2(21) = "PackedBy"
            skipFields2(22) = "Weight"
            skipFields2(23) = "Labels"
            skipFields2(24) = "SubTotal"
            skipFields2(25) = "Freight"
            skipFields2(26) = "Labour"
            skipFields2(27) = "SalesTax"
            skipFields2(28) = "Total"
            skipFields2(29) = "Note"
            skipFields2(30) = "Recall"
            skipFields2(31) = "PackSlipNo"
            skipFields2(32) = "Account"
            skipFields2(33) = "Backorders"
            skipFields2(34) = "UserID"
            skipFields2(35) = "CsgnFrom"
            skipFields2(36) = "CsgnList"
            skipFields2(37) = "RetrievedFromQuote"
            skipFields2(38) = "StockOrder"
            skipFields2(39) = "DeletedRows"
            dx.Add(Join(skipFields2, "~_"))
            lne = 0
            For lne = 0 To PbstransDT.Rows.Count - 1
                Dim dr As DataRow = PbstransDT.Rows(lne)
                ReDim skipFields2(39)
                ' UID is 0 and QOType is "O"; Account and Backorders are sent as "0" and the
                ' unused header fields as blank.
                skipFields2(0) = 0
                skipFields2(1) = "O"
                skipFields2(2) = ""
                skipFields2(3) = xtrim(dr("CustCode"))
                skipFields2(4) = xtrim(dr("BillTo"))
                skipFields2(5) = xtrim(dr("Name"))
                skipFields2(6) = xtrim(dr("Address1"))
                skipFields2(7) = xtrim(dr("Address2"))
                skipFields2(8) = xtrim(dr("Address3"))
                skipFields2(9) = xtrim(dr("DelName"))
                skipFields2(10) = xtrim(dr("DelAd1"))
                skipFields2(11) = xtrim(dr("DelAd2"))
                skipFields2(12) = xtrim(dr("DelAd3"))
                skipFields2(13) = xtrim(dr("Orderno"))
                skipFields2(14) = ""
                ' For the ebay order definition, the customer code is also copied into RefNote.
                If LCase(cboOrderDef.Text) = "ebay" Then
                    skipFields2(14) = xtrim(dr("CustCode"))
                End If
                skipFields2(15) = ""
                skipFields2(16) = xtrim(dr("Salesman"))
                skipFields2(17) = xtrim(dr("DueDate"))
                skipFields2(18) = xtrim(dr("Courier"))
                skipFields2(19) = xtrim(dr("ConNote"))
                skipFields2(20) = xtrim(dr("Cartons"))
                skipFields2(21) = xtrim(dr("PackedBy"))
                skipFields2(22) = xtrim(dr("Weight"))
                skipFields2(23) = ""
                skipFields2(24) = Val(dr("SubTotal") & "")
                skipFields2(25) = Val(dr("Freight") & "")
                skipFields2(26) = ""
                skipFields2(27) = Val(dr("GST") & "")
                skipFields2(28) = Val(dr("Total") & "")
                skipFields2(29) = xtrim(dr("Message"))

                skipFields2(30) = ""
                skipFields2(31) = ""
                skipFields2(32) = "0"
                skipFields2(33) = "0"
                skipFields2(34) = xtrim(dr("UserID"))
                skipFields2(35) = ""
                skipFields2(36) = ""
                skipFields2(37) = ""
                skipFields2(38) = ""
                skipFields2(39) = ""
                dx.Add(Join(skipFields2, "~_"))
            Next

            ' Only the names row and the first PbstransDT row are sent as the header; "~~"
            ' separates the header block from the lines block.
            Dim dtDX As String = dx(0) & "~|" & dx(1)
            Dim trndxString As String = dtDX & "~~" & dxStr
            ' Angle brackets become parentheses and "&" becomes "^", so the string cannot break
            ' the request's parameters.
            trndxString = trndxString.Replace("<", "(")
            trndxString = trndxString.Replace(">", ")")
            trndxString = trndxString.Replace("&", "^")

            Dim saveString As String = "f=updatetransactiondx&ds=" & trndxString & "&trntype=CO" & "&lcn=" & DBLcn
            Dim ckCustDs As New DataSet
            ckCustDs = NetObj.GetServerData(serverIP, fnKey(saveString))
            ' The result comes back as the DataSet's name; an error name starts with "!", and
            ' either kind of name is returned unchanged.
            If Mid(ckCustDs.DataSetName, 1, 1) = "!" Then
                importCustomerOrderDX = ckCustDs.DataSetName
                Exit Function
            End If
            importCustomerOrderDX = ckCustDs.DataSetName
            Exit Function
        Catch ex As Exception
            importCustomerOrderDX = ex.Message
            If Mid(ex.Message, 1, 1) <> "!" Then importCustomerOrderDX = "!" & ex.Message
            Exit Function
        End Try

    End Function

    ''' <summary>
    ''' Returns the customer code to use, or a message starting with "!". rawLne is a split import
    ''' line: index 7 holds the code, 8 the name and 1 to 6 the address parts, 14 the email address,
    ''' and 23 or 26 to 28 phone fields for some order definitions. Creating a customer writes into
    ''' the first row of CustomerDT, so that table must already hold a row.
    ''' </summary>
    Public Function CheckCustomerExists(rawLne() As String, ExGst As String) As String
        Dim ckCustDs As New DataSet
        Dim custcode As String = UCase(Trim(rawLne(7) & ""))
        ' When chkCustCode is ticked, the typed code overrides the one on the import line.
        If chkCustCode.Checked Then custcode = Trim(txtCustCode.Text & "")
        ' Removes -, *, #, spaces, &, ' and ! before the code is placed inside the quoted SQL
        ' literal.
        custcode = custcode.Replace("-", "").Replace("*", "").Replace("#", "").Replace(" ", "").Replace("&", "").Replace("'", "").Replace("!", "")
        Dim selectSql As String = "Select custcode from customer where custcode = '" & custcode & "'"
        ckCustDs = NetObj.GetPBSDataDS(selectSql, DBLcn, "Pbs.mdb", 0, False, serverIP, "", False, "")
        ' A reply with no table means the query did not reach the database.
        If ckCustDs.Tables.Count > 0 Then
            If ckCustDs.Tables(0).Rows.Count > 0 Then
                CheckCustomerExists = custcode
                Exit Function
            Else
                ' A typed code must already exist; it is never created here.
                If chkCustCode.Checked Then
                    CheckCustomerExists = "!" & "Customer " & custcode & " Not found - Add to " & "Peach" & " then restart pbs2web program"
                    Exit Function
                End If

                Dim lne As DataRow = CustomerDT.Rows(0)
                ' Codes over 10 characters are replaced by their string hash. The stripping is
                ' repeated because the hash text can start with "-"; for example, "-123456789"
                ' becomes "123456789".
                If custcode.Length > 10 Then custcode = custcode.GetHashCode
                custcode = custcode.Replace("-", "").Replace("*", "").Replace("#", "").Replace(" ", "").Replace("&", "").Replace("'", "").Replace("!", "")
                selectSql = "Select custcode from customer where custcode = '" & custcode & "'"
                ckCustDs = NetObj.GetPBSDataDS(selectSql, DBLcn, "Pbs.mdb", 0, False, serverIP, "", False, "")
                ' The shortened code may already exist from an earlier import, in which case it is
                ' reused.
                If ckCustDs.Tables.Count > 0 Then
                    If ckCustDs.Tables(0).Rows.Count > 0 Then
                        CheckCustomerExists = custcode
                        Exit Function
                    End If
                End If
                lne("CustCode") = UCase(custcode)
                ' Names and address lines are proper-cased; Address2 joins raw fields 2 and 3, and
                ' Address3 joins fields 4 and 6 after AbvCity.
                lne("Name") = StrConv(Trim(rawLne(8) & ""), VbStrConv.ProperCase)
                lne("Address1") = StrConv(Trim(rawLne(1) & ""), VbStrConv.ProperCase)
                lne("Address2") = StrConv(Trim(rawLne(2) & "") & " " & Trim(rawLne(3) & ""), VbStrConv.ProperCase)
                lne("Address3") = StrConv(AbvCity(Trim(rawLne(4) & "")) & " " & AbvCity(Trim(rawLne(6) & "")), VbStrConv.ProperCase)
                lne("PCode") = Trim(rawLne(5) & "")
                lne("Internet") = LCase(Trim(rawLne(14) & ""))
                lne("Drawer") = Trim(rawLne(7) & "")
                ' The report code defaults to the order definition in upper case. 4wdweb maps to
                ' "eBay" (stored as "EBAY" by the UCase below) and also takes Mobile from field
                ' 23, while foxweb maps to "WEB".
                Dim dlrCode As String = UCase(cboOrderDef.Text)
                If LCase(cboOrderDef.Text) = "4wdweb" Then
                    dlrCode = "eBay"
                    lne("Mobile") = LCase(Trim(rawLne(23) & ""))
                End If

                If LCase(cboOrderDef.Text) = "foxweb" Then dlrCode = "WEB"
                lne("RptCode") = UCase(dlrCode)
                lne("GSTExempt") = ExGst
                ' fsweb lines carry the phone in field 26, a mobile in 27 that is kept only when
                ' it differs from the phone, and an email in 28 that replaces the one taken from
                ' field 14.
                If LCase(cboOrderDef.Text) = "fsweb" Then
                    lne("Phone") = LCase(Trim(rawLne(26) & ""))
                    If LCase(Trim(rawLne(26) & "")) <> LCase(Trim(rawLne(27) & "")) Then
                        lne("Mobile") = LCase(Trim(rawLne(27) & ""))
                    End If
                    lne("Internet") = LCase(Trim(rawLne(28) & ""))
                End If

                ' Reset empties the set so that CustomerDT becomes its only table. A DataTable can
                ' belong to only one DataSet at a time, and this adds the table itself rather than
                ' a copy, so the UID change below also alters CustomerDT.
                ckCustDs.Reset()
                ckCustDs.Tables.Add(CustomerDT)
                Dim resss As String = ""
                Dim newCustomerDs As String = ""
                If Not ckCustDs.Tables(0).Columns.Contains("UID") Then ckCustDs.Tables(0).Columns.Add("UID", System.Type.GetType("System.Double"))
                ckCustDs.Tables(0).Columns("UID").SetOrdinal(0)
                newCustomerDs = NetObj.CreateDXFromDataSet(ckCustDs)
                newCustomerDs = newCustomerDs.Replace("<", "`").Replace("&", "^")
                ' The update reply starts with "!" on failure and is then returned as the error.
                resss = NetObj.UpdatePbsDataDX(newCustomerDs, "Customer", DBLcn, "pbs.mdb", serverIP, False, "")
                If Mid(resss, 1, 1) = "!" Then
                    CheckCustomerExists = resss
                    Exit Function
                End If

                ' Returns the code as saved, which may be the hashed form.
                CheckCustomerExists = custcode
            End If
        Else
            CheckCustomerExists = "!" & "Cannot connect to database"
            Exit Function
        End If
    End Function


End Class
