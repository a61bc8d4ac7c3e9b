' Posts an online customer order into the two Access databases under DBLocation inside a single
' DAO transaction; the order arrives as a DataSet with a "Pbstrans" header table and a "Stktrans"
' line table. A new order draws the next packing slip and batch numbers from the Info table. An
' order that carries an existing packing slip reopens its "CO" header, reverses the product
' commitments of its earlier lines and marks those lines for removal. Each active line is then
' written to StkTrans, committed against the product (and the warehouse row when consignment is
' on) and recorded in COInv, while tax subtotals build up for the header. After the header totals
' and posting counter are saved, the transaction commits and the result is the packing slip number
' as text, or a message starting with "!" on failure.
Imports System.IO
Imports System.Web
Imports GemBox.Spreadsheet
Imports Microsoft.Office.Interop.Access.Dao
Imports Microsoft.Reporting.WebForms
Imports System.IO.Compression
Imports Microsoft.SqlServer.Server
Imports System.Data.SqlClient
Imports System.Data.SqlTypes
Imports System.Security.Cryptography
Imports System.Reflection
Imports System.Text.RegularExpressions
Partial Public Class WelriNia
    'V411x
    Friend Function UpdateCustomerOrder(ds As DataSet, DBLocation As String, dxTrn As String, Optional suppressLogFile As Boolean = False, Optional _postingUID As Double = 0,
                                    Optional _transactionID As String = "", Optional retryUpdate As Boolean = False) As String
        'similar to customerorder in pbs but doesnt handle warehouse transfer and customer address edits
        Dim freight, Drate#, DutyRate#, cnt%, custOrdQty#, custOrdVal#, LocalQty#, locVal#, orderQty#, OrderVal#, lastcost#, AveCost#,
                    GStAmount#, newlastcost#, NewaveCost#, splitqty#, profitamt#, CostAmt#, salestax#, newTotCost#, pProfitAmt#
        Dim batchNo&, RecInvNo&, PackSlip&, BatchNo1&, PackSlip1&, SOPackSlip&, a&, c&, lne&, equipAddNew&, WHLne&, WHpackSlip&
        Dim series$, Cat$, SubCat$, SubGroup$, orderNo$, addition$, servCode$, msg$, GLCode$, Err$, state$, delNote$
        Dim Part$, Part1$, note$, essay$, User$, Terms$, ixn$, termsType$, area$, itm$, status$, Supp$, Barcode$, cost$, loc$, Ord$, MdTime$     '311
        Dim Parts As String, TrnDate As Date, TrnDue, Month1, ans, n, p, X, Y, Z As Integer,
            Validations As String, inPart As String, Curr As Date
        Dim Asubtotal#, Acogs#, Atax#, Bsubtotal#, Bcogs#, Btax#, Csubtotal#, Ccogs#, Ctax#, Dsubtotal#, Dcogs#, Dtax#,
            Esubtotal#, Ecogs#, Etax#, Fsubtotal#, Fcogs#, Ftax#, Gsubtotal#, Gcogs#, Gtax#, Hcogs#, Hsubtotal#, Htax#, Labour#, Lsubtotal#, Lcogs#, Ltax#, profit#,
            Freight2#, FrtTax#, GSTTot#, Total#, subtot#, partsAmt#, TotalAmt#, prevPBSTotalAmt#, NettAmt#, GstRate!, Weight#
        Dim GSTIncprice As Short, DuePay As Date, Rs, RS1, RS2, RS3, RS4, RS5, RS6, RS7, RS8, RS9, RS10, RS11, rsProdCsgn, rsCOInv, rsStkTrans As Recordset,
            profCenter$, DeptCd$, LblPrint$, SPrint$, area1$, prdgrp$, rate#, temp!, temp2#, Prevfreight#, prevSalesTax#, prevCost#, loadBal#, prevTotal#, prevSubTot#
        Dim stockOnHand#
        ' e is -1 only while the DAO transaction is open. The Catch block reads it to decide
        ' whether a rollback and close are needed, so it must go back to 0 straight after
        ' CommitTrans.
        Dim e%
        Dim az$ = ""
        e = 0

        ' A location starting with "./" is taken relative to the application base folder. For
        ' example, "./data/shop" becomes the base directory followed by "data\shop", with forward
        ' slashes turned into backslashes.
        If Left(DBLocation, 2) = "./" Then
            DBLocation = AppDomain.CurrentDomain.BaseDirectory + Mid(DBLocation, 3, Len(DBLocation) - 2)
            DBLocation = DBLocation.Replace("/", "\")
        End If

        ' A location with no backslash is treated as a dotted path, so "acme.sales" becomes
        ' "acme\sales". A bare name with no dot, such as "acme", gets a leading backslash and
        ' becomes "\acme". Mid$ on the left of the assignment replaces one character in place, so
        ' the length never changes.
        If DBLocation > "" And InStr(DBLocation, "\") = 0 Then
            If InStr(DBLocation, ".") = 0 Then DBLocation = "\" & DBLocation
            For X = 1 To Len(DBLocation)
                If Mid(DBLocation, X, 1) = "." Then Mid$(DBLocation, X, 1) = "\"
            Next
        End If

        ' An empty location falls back to the fixed default folder, so the databases below are
        ' always opened from some path.
        If DBLocation = "" Then DBLocation = "c:\pbsvb"

        ' Only row 0 of the Pbstrans table is read, as the order header; every row of Stktrans is
        ' treated as an order line. The New DataTable instances are replaced at once by the
        ' DataSet's own tables.
        Dim dtTrans As New DataTable
        dtTrans = ds.Tables("Stktrans")
        Dim dtPbs As New DataTable
        dtPbs = ds.Tables("Pbstrans")

        DBEngine.Idle()

        ' PBS.Mdb holds the reference tables: settings, customers, products, consignment stock and
        ' COInv. PBO.Mdb holds the posted transactions: PbsTrans headers and StkTrans lines. Both
        ' are opened before BeginTrans, so the one DBEngine transaction spans writes to both
        ' files.
        Dim db As Database = DBEngine.OpenDatabase(DBLocation & "\PBS.Mdb", False, False, ";pwd=" & dbPwd)
        Dim db1 As Database = DBEngine.OpenDatabase(DBLocation & "\PBO.Mdb", False, False, ";pwd=" & dbPwd)

        'open the recordsets used for the posting
        RS = db.OpenRecordset("PBSInfo")
        RS1 = db.OpenRecordset("BusInfo")
        RS2 = db.OpenRecordset("Info")
        RS3 = db.OpenRecordset("customer")
        RS4 = db.OpenRecordset("Product")
        RS5 = db1.OpenRecordset("PbsTrans")
        RS6 = db1.OpenRecordset("StkTrans")
        RS8 = db.OpenRecordset("CustGrph")
        RS9 = db.OpenRecordset("ProdGrph")
        rsProdCsgn = db.OpenRecordset("ProdCsgn")
        rsCOInv = db.OpenRecordset("COInv") '311
        rsStkTrans = db1.OpenRecordset("StkTrans") '49h
        ' Seek on a DAO table recordset needs a current index, so each index is set here before
        ' any lookup. ProdCsgn is sought by part and area, COInv by customer, packing slip and
        ' part, and both StkTrans recordsets by UID. RS6 is the one written to; rsStkTrans is only
        ' used to test that a line's UID exists.
        rsProdCsgn.Index = "Part"
        RS3.Index = "CustCode"
        RS4.Index = "Part"
        RS5.Index = "ID"
        RS6.Index = "UID"
        rsStkTrans.Index = "UID"
        rsCOInv.Index = "COPart"
        RS8.Index = "CustCode"
        RS9.Index = "Part"

        ' From here on, every change to either database belongs to this transaction. The packing
        ' slip and batch counters drawn below are therefore undone along with everything else on
        ' rollback.
        DBEngine.BeginTrans() : e = -1

        Try

            ' The standard tax rate, and the flag saying whether prices include tax, come from the
            ' first PBSInfo row and drive every tax split below.
            RS.MoveFirst() : GstRate = Val(RS.Fields("TaxRateG").Value & "") : GSTIncprice = RS.Fields("GSTIncPrice").Value

            Dim strCustCode As String = dtPbs.Rows(0).Item("CustCode")
            Dim strOrderNo As String = Val(dtPbs.Rows(0).Item("OrderNo"))
            Dim strPackSlip As String = dtPbs.Rows(0).Item("PackSlip")
            Dim strStatus As String = dtPbs.Rows(0).Item("Status")

            ' A missing or unparseable due date defaults to today. The same DuePay value becomes
            ' the header due and ship dates and each line's due date, ship date and COInv order
            ' date.
            If IsDate(dtPbs.Rows(0).Item("DueDate")) Then
                DuePay = dtPbs.Rows(0).Item("DueDate")
            Else
                DuePay = Now.Date
            End If

            ' area1 is the warehouse area from the order header. When it is blank and consignment
            ' is on, it is replaced by the consignment warehouse code on first use below.
            area1 = dtPbs.Rows(0).Item("Area")

            ' The transaction date is the system posting date stored in Info, not the clock. When
            ' consignment is switched off csgnWH is cleared, and an empty csgnWH skips every
            ' ProdCsgn update in this method.
            RS2.MoveFirst() : TrnDate = RS2.Fields("Pbsdate").Value
            Dim csgnWH As String = Trim(RS2.Fields("CsgnWH").Value & "")
            If RS2.Fields("CsgnYN").Value = False Then csgnWH = ""

            ' A zero or blank packing slip means a new order. PackSlipNo and RecBatchNo in Info
            ' are each incremented by one and written back, so consecutive new orders get
            ' consecutive numbers.
            If Val(strPackSlip) = 0 Then

                If EditRec(RS2) = False Then Throw New Exception("Error-Edit " & RS2.Name & "-" & errorMessage)
                PackSlip = Val(RS2.Fields("PackSlipNo").Value & "") + 1
                ' When both a posting UID and a transaction ID are supplied, the packing slip
                ' comes from the ten characters after the two-letter prefix. For example, "CO1234"
                ' gives 1234, and that value is also stored as the PackSlipNo counter.
                If _postingUID > 0 And _transactionID > "" Then PackSlip = Val(Mid(_transactionID, 3, 10))
                RS2.Fields("PackSlipNo").Value = Trim(Str(PackSlip))

                RecInvNo = Val(RS2.Fields("RecBatchNo").Value & "") + 1
                RS2.Fields("RecBatchNo").Value = Trim(Str(RecInvNo))
                If UpdateRec(RS2) = False Then Throw New Exception("Error-Update" & RS2.Name & "-" & errorMessage)

            Else

                ' A non-zero packing slip reuses that number, so the order is posted as an update
                ' of the existing "CO" transaction.
                PackSlip = Val(strPackSlip) '&  IF LABEL IS TO BE PRINTED

            End If

            ' STORE COMPLETE XCO
            Dim strXCO = ds.GetXml
            ' The whole incoming DataSet is serialised to XML and handed to StoreOrder under the
            ' Store folder, named by packing slip. This happens before the customer check, so it
            ' also happens for an order that is rejected next.
            StoreOrder(strXCO, DBLocation & "\Store\" & Trim(Str(PackSlip)) & ".XCO")

            ' The customer must exist in the customer table. If it does not, the transaction is
            ' rolled back, every recordset and both databases are closed, and an error string is
            ' returned without passing through the Catch block.
            RS3.Seek("=", strCustCode)

            If RS3.NoMatch = True Then
                DBEngine.Rollback() : RS.Close() : RS1.Close() : RS2.Close() : RS3.Close() : RS4.Close() : RS5.Close() : RS6.Close() : RS8.Close() : RS9.Close()
                rsProdCsgn.Close() : rsCOInv.Close() : rsStkTrans.Close() : db.Close() : db1.Close()
                UpdateCustomerOrder = "!Error - No Matching Customer - " & strCustCode : Exit Function
            End If

            Dim backorderTransID$ = ""

            ' For an update, the header keyed "CO" plus the packing slip must exist in PbsTrans.
            ' Its batch number is kept so the reposted lines share the original batch, and the
            ' header is opened for edit rather than added.
            If Val(strPackSlip) > 0 Then
                backorderTransID$ = "CO" & Trim(strPackSlip)

                'search for original CO0
                RS5.Seek("=", backorderTransID)

                ' A missing header is handled like a missing customer: full rollback, everything
                ' closed, and an "!" message returned.
                If RS5.NoMatch = True Then
                    DBEngine.Rollback() : RS.Close() : RS1.Close() : RS2.Close() : RS3.Close() : RS4.Close() : RS5.Close() : RS6.Close() : RS8.Close() : RS9.Close()
                    rsProdCsgn.Close() : rsCOInv.Close() : rsStkTrans.Close() : db.Close() : db1.Close()
                    UpdateCustomerOrder = "!Error - No Matching Packing Slip - " & Trim(strPackSlip) : Exit Function
                End If

                RecInvNo = Val(RS5.Fields("BatchNo").Value & "") 'set batch number same as original CO0

                If EditRec(RS5) = False Then Throw New Exception("Error-Edit " & RS5.Name & "-" & errorMessage)
            Else
                'create CO0 header record in pbstrans
                If AddNewRec(RS5) = False Then Throw New Exception("Error-AddNew " & RS5.Name & "-" & errorMessage)
            End If

            Dim LocalQty2#, lastCost2#, orderQty2#

            If Val(strPackSlip) > 0 Then
                'update stktrans quantities to zero for the backorder record
                Dim rsPbo As Recordset
                ' Single quotes in the packing slip are doubled so the value stays inside the SQL
                ' string literal.
                Dim strSQL As String = "Select * from Stktrans where  ID='CO" & Replace(Trim(strPackSlip), "'", "''") & "'"
                rsPbo = db1.OpenRecordset(strSQL)

                ' Every line previously posted under this "CO" ID is reversed first. Its supplied
                ' quantity and value come off the product's committed totals, then off the
                ' warehouse row. The new lines can then be added back below without being counted
                ' twice.
                If rsPbo.RecordCount > 0 Then
                    rsPbo.MoveFirst()
                    Do While Not rsPbo.EOF
                        Part1 = Trim(rsPbo.Fields("Part").Value & "")
                        Dim supp1 As Single = Val(rsPbo.Fields("Supp").Value & "")

                        If Part1 > "" Then
                            RS4.Seek("=", Part1)

                            If RS4.NoMatch = False Then

                                If EditRec(RS4) = False Then Throw New Exception("Error-Edit " & RS4.Name & "-" & errorMessage)

                                ' Example: CustOrdQty 10 and an old line of Supp 3 at Price 5 give
                                ' CustOrdQty 7, with CustOrdVal reduced by 15. LocalQty is then
                                ' recalculated as calcLocalQty less the new committed quantity,
                                ' and LocalVal is revalued as InStkQty times AveCost.
                                RS4.Fields("CustOrdQty").Value = Val(RS4.Fields("CustOrdQty").Value & "") - supp1
                                RS4.Fields("CustOrdVal").Value = Val(RS4.Fields("CustOrdVal").Value & "") - (supp1 * Val(rsPbo.Fields("Price").Value & ""))
                                RS4.Fields("LocalQty").Value = (calcLocalQty(Part1, RS4, RS2, rsProdCsgn) - Val(RS4.Fields("CustOrdQty").Value & ""))
                                RS4.Fields("LocalVal").Value = (Val(RS4.Fields("InStkQty").Value & "") * Val(RS4.Fields("AveCost").Value & "")) '49d1
                                If UpdateRec(RS4) = False Then Throw New Exception("Error-Update " & RS4.Name & "-" & errorMessage)
                                If csgnWH > "" Then
                                    If Trim(area1) = "" Then area1 = csgnWH
                                    ' The warehouse row for this part and area is edited if it
                                    ' exists, or added with its part and area keys if not. In both
                                    ' cases the updates below apply.
                                    rsProdCsgn.Seek("=", Part1, area1)
                                    If rsProdCsgn.NoMatch = False Then
                                        If EditRec(rsProdCsgn) = False Then Throw New Exception("Error-Edit " & rsProdCsgn.Name & "-" & errorMessage)
                                    Else
                                        If AddNewRec(rsProdCsgn) = False Then Throw New Exception("Error-AddNew " & rsProdCsgn.Name & "-" & errorMessage)
                                        rsProdCsgn.Fields("Part").Value = Part1
                                        rsProdCsgn.Fields("Area").Value = area1
                                    End If

                                    ' A warehouse row with no average or last cost takes the
                                    ' product's cost. A row created here is therefore valued at
                                    ' the product cost rather than zero.
                                    If Val(rsProdCsgn.Fields("AveCost").Value & "") = 0 And Val(RS4.Fields("AveCost").Value & "") > 0 Then rsProdCsgn.Fields("AveCost").Value = Val(RS4.Fields("AveCost").Value & "")
                                    If Val(rsProdCsgn.Fields("LastCost").Value & "") = 0 And Val(RS4.Fields("LastCost").Value & "") > 0 Then rsProdCsgn.Fields("LastCost").Value = Val(RS4.Fields("LastCost").Value & "")
                                    rsProdCsgn.Fields("CustOrdQty").Value = Val(rsProdCsgn.Fields("CustOrdQty").Value & "") - supp1
                                    rsProdCsgn.Fields("CustOrdVal").Value = Val(rsProdCsgn.Fields("CustOrdVal").Value & "") - (supp1 * Val(rsPbo.Fields("Price").Value & ""))
                                    ' Unlike the product, the warehouse available quantity is
                                    ' simply in-stock less committed. For example, InStkQty 20 and
                                    ' CustOrdQty 7 give LocalQty 13.
                                    rsProdCsgn.Fields("LocalQty").Value = Val(rsProdCsgn.Fields("InStkQty").Value & "") - Val(rsProdCsgn.Fields("CustOrdQty").Value & "")
                                    rsProdCsgn.Fields("LocalVal").Value = Val(rsProdCsgn.Fields("InStkQty").Value & "") * Val(rsProdCsgn.Fields("AveCost").Value & "")

                                    If UpdateRec(rsProdCsgn) = False Then Throw New Exception("Error-Update " & rsProdCsgn.Name & "-" & errorMessage)
                                End If
                            End If
                        End If
                        ' Each old line is marked with batch number 0. Lines that come back in
                        ' this order are rewritten with the real batch number below. Any still at
                        ' 0 afterwards are deleted, which removes lines dropped from the order.
                        If EditRec(rsPbo) = False Then Throw New Exception("Error-Edit " & rsPbo.Name & "-" & errorMessage)
                        rsPbo.Fields("BatchNo").Value = 0
                        If UpdateRec(rsPbo) = False Then Throw New Exception("Error-Update " & rsPbo.Name & "-" & errorMessage)
                        rsPbo.MoveNext()
                    Loop
                End If
                rsPbo.Close()
            End If

            ' Header fields are written into RS5, which is either the new record from AddNewRec or
            ' the existing header opened by EditRec. Nothing is saved until UpdateRec near the
            ' end.
            RS5.Fields("CustCode").Value = strCustCode

            'use billto address from online order
            If Trim(dtPbs.Rows(0).Item("BillTo")) > "" Then
                'use special billto address
                RS5.Fields("Billto").Value = dtPbs.Rows(0).Item("BillTo") '39i
                ' RS3 is moved to the bill-to customer, and that customer's non-blank name and
                ' address lines overwrite the header, with the postcode appended to the third
                ' line. An unknown bill-to code falls back to the ordering customer.
                RS3.Seek("=", dtPbs.Rows(0).Item("BillTo"))
                If RS3.NoMatch = False Then
                    If Trim(RS3.Fields("Name").Value & "") > "" Then RS5.Fields("Name").Value = Trim(RS3.Fields("Name").Value & "")
                    If Trim(RS3.Fields("Address1").Value & "") > "" Then RS5.Fields("Address1").Value = Trim(RS3.Fields("Address1").Value & "")
                    If Trim(RS3.Fields("Address2").Value & "") > "" Then RS5.Fields("Address2").Value = Trim(RS3.Fields("Address2").Value & "")
                    If Trim(RS3.Fields("Address3").Value & "") > "" Then RS5.Fields("Address3").Value = Trim(RS3.Fields("Address3").Value & "") & " " & Trim(RS3.Fields("PCode").Value & "")
                Else
                    RS5.Fields("Billto").Value = dtPbs.Rows(0).Item("CustCode")
                End If
            Else
                RS5.Fields("Billto").Value = dtPbs.Rows(0).Item("CustCode")
            End If

            ' RS3 may have been moved to the bill-to customer above, so it is sought again on the
            ' ordering customer before its address, terms and tax number are read.
            RS3.Seek("=", dtPbs.Rows(0).Item("CustCode"))

            ' Delivery address comes from online order
            'use delivery address from online order if present
            If dtPbs.Rows(0).Item("DelName") > "" Then
                RS5.Fields("DelNme").Value = dtPbs.Rows(0).Item("DelName")
            Else
                ' The delivery name falls back to the customer's name only when the order gives
                ' none.
                If Trim(RS3.Fields("Name").Value & " ") > "" Then RS5.Fields("DelNme").Value = Trim(RS3.Fields("Name").Value & "")
            End If

            ' Delivery address lines from the order are used whenever the first one is filled.
            ' Otherwise the customer's non-blank address lines are used, again with the postcode
            ' appended to the third.
            If dtPbs.Rows(0).Item("DelAd1") > "" Then 'use delevery address entry from online order form if present
                If dtPbs.Rows(0).Item("DelAd1") > "" Then RS5.Fields("DelAd1").Value = dtPbs.Rows(0).Item("DelAd1")
                If dtPbs.Rows(0).Item("DelAd2") > "" Then RS5.Fields("DelAd2").Value = dtPbs.Rows(0).Item("DelAd2")
                If dtPbs.Rows(0).Item("DelAd3") > "" Then RS5.Fields("DelAd3").Value = dtPbs.Rows(0).Item("DelAd3")
            Else
                If Trim(RS3.Fields("Address1").Value & "") > "" Then RS5.Fields("DelAd1").Value = Trim(RS3.Fields("Address1").Value & "")
                If Trim(RS3.Fields("Address2").Value & "") > "" Then RS5.Fields("DelAd2").Value = Trim(RS3.Fields("Address2").Value & "")
                If Trim(RS3.Fields("Address3").Value & "") > "" Then RS5.Fields("DelAd3").Value = Trim(RS3.Fields("Address3").Value & "") & " " & Trim(RS3.Fields("PCode").Value & " ")
            End If

            ' Text copied from the order is cut to the target field's Size, so an overlong value
            ' cannot make the update fail.
            If dtPbs.Rows(0).Item("OrderNo") > "" Then RS5.Fields("OrderNo").Value = Left(dtPbs.Rows(0).Item("OrderNo"), RS5.Fields("OrderNo").Size)
            If Trim(RS3.Fields("ABN").Value & "") > "" Then RS5.Fields("ABN").Value = Left(Trim(RS3.Fields("ABN").Value), RS3.Fields("ABN").Size)

            ' The header ID is "CO" followed by the packing slip. That is the key sought in the
            ' update path above, and all of this order's StkTrans lines share it.
            RS5.Fields("PackSlip").Value = Trim(Str(PackSlip)) '& (38a)
            RS5.Fields("ID").Value = "CO" & Trim(Str(PackSlip)) '& (38a)
            RS5.Fields("TrnType").Value = "CO"
            RS5.Fields("InvNo").Value = Trim(Str(batchNo))
            If Trim(RS3.Fields("MktCode").Value & "") > "0" Then RS5.Fields("EnterBy").Value = Left(Trim(RS3.Fields("MktCode").Value), RS5.Fields("EnterBy").Size)
            If Trim(RS3.Fields("Terms").Value & "") > "." Then RS5.Fields("Terms").Value = Left(RS3.Fields("Terms").Value & "", RS5.Fields("Terms").Size)
            If Trim(dtPbs.Rows(0).Item("SalesMan")) > "" Then RS5.Fields("SalesMan").Value = Left(dtPbs.Rows(0).Item("SalesMan"), RS5.Fields("SalesMan").Size)

            RS5.Fields("DueDate").Value = DuePay '& (39d)
            RS5.Fields("Date").Value = TrnDate
            RS5.Fields("ShipDate").Value = DuePay '(39i)
            RS5.Fields("Source").Value = "ONLINE"

            ' BatchNo is the freshly drawn RecBatchNo for a new order, or the original header's
            ' batch for an update.
            RS5.Fields("BatchNo").Value = Trim(Str(RecInvNo))
            RS5.Fields("PbsTime").Value = Now
            ' UserID is cut to ten characters and Status to its first letter.
            RS5.Fields("UserID").Value = Left(dtPbs.Rows(0).Item("UserID"), 10)
            RS5.Fields("Status").Value = Left(dtPbs.Rows(0).Item("Status"), 1)

            If dtPbs.Rows(0).Item("Reference") > "" Then RS5.Fields("Reference").Value = Left(dtPbs.Rows(0).Item("Reference"), RS5.Fields("Reference").Size)
            If Left(strStatus, 1) = "O" Then '310d
                'The Stkref used to return the total value of the COI entries at the original invoice price (like its counterpart "SO", instead of the cost)
                'so that the invoice total balances with the COI. But the CO backorders are costed at COST so should make no attempt to match.
            Else

            End If

            If dtPbs.Rows(0).Item("Area") > "" Then RS5.Fields("Area").Value = dtPbs.Rows(0).Item("Area")
            If dtPbs.Rows(0).Item("Courier") > "" Then RS5.Fields("Courier").Value = Left(dtPbs.Rows(0).Item("Courier"), RS5.Fields("Courier").Size) '(39i)
            If dtPbs.Rows(0).Item("ConNote") > "" Then RS5.Fields("ConNote").Value = Left(dtPbs.Rows(0).Item("ConNote"), RS5.Fields("ConNote").Size) '(39i)
            If dtPbs.Rows(0).Item("Cartons") > "" Then RS5.Fields("Cartons").Value = Left(dtPbs.Rows(0).Item("Cartons"), RS5.Fields("Cartons").Size) '(39i)
            If dtPbs.Rows(0).Item("Weight") > "" Then RS5.Fields("Weight").Value = Left(dtPbs.Rows(0).Item("Weight"), RS5.Fields("Weight").Size)
            If dtPbs.Rows(0).Item("Message") > "" Then RS5.Fields("Message").Value = Left(dtPbs.Rows(0).Item("Message"), RS5.Fields("Message").Size)

            ' UPDATE TOTALS(39i)
            Freight2 = Val(dtPbs.Rows(0).Item("Freight")) : Asubtotal = 0 : Bsubtotal = 0 : Csubtotal = 0 : Dsubtotal = 0 : Esubtotal = 0
            Fsubtotal = 0 : Gsubtotal = 0 : Hsubtotal = 0

            NettAmt = 0 : subtot = 0 : FrtTax = 0 : Total = 0 : CostAmt = 0

            n = 0 : TotalAmt = 0
            ' Rows are indexed from 0, so X+1 is the one-based line number written to StkTrans.
            For X = 0 To dtTrans.Rows.Count - 1

                Part = Mid(Trim(dtTrans.Rows(X).Item("Part") & "").Replace("&nbsp;", ""), 1, 20) '49i
                ' A row is posted only when it has a non-zero ordered or supplied quantity and its
                ' status is neither "DTS" nor "X". Skipped rows still use up an index, so stored
                ' line numbers can have gaps. n counts the posted rows for the header's Items.
                If (Val(dtTrans.Rows(X).Item("Ord")) <> 0 Or Val(dtTrans.Rows(X).Item("Supp")) <> 0) _
                    And dtTrans.Rows(X).Item("Status") <> "DTS" And dtTrans.Rows(X).Item("Status") <> "X" Then

                    n = n + 1

                    ' A UID of 0 means a new line and a new StkTrans record. Any other UID must
                    ' match an existing record, or the whole post fails and rolls back.
                    If Val(dtTrans.Rows(X).Item("UID")) = 0 Then

                        If AddNewRec(RS6) = False Then Throw New Exception("Error-AddNew " & RS6.Name & "-" & errorMessage)

                    Else
                        RS6.Seek("=", Val(dtTrans.Rows(X).Item("UID")))

                        If RS6.NoMatch = True Then Throw New Exception("Error - No Matching Packing Slip UID - " & Trim(Val(dtTrans.Rows(X).Item("UID"))))

                        ' Use this to suppress editreqd for CG screen
                        If suppressLogFile = True Then
                            ' When suppressLogFile is set, the existing record must also be a "CO"
                            ' line for the same part and the same customer reference; otherwise
                            ' the post is refused.
                            If Trim(RS6.Fields("TrnType").Value & "") <> "CO" Or
                               Trim(RS6.Fields("Part").Value & "") <> Trim(Part) Or
                               Trim(RS6.Fields("Reference").Value & "") <> Trim(strCustCode) Then
                                Throw New Exception("!Error - No Matching Packing Slip UID - " & Trim(Val(dtTrans.Rows(X).Item("UID"))))
                            End If
                        End If

                        If EditRec(RS6) = False Then Throw New Exception("Error-EditRec " & RS6.Name & "-" & errorMessage)
                    End If

                    ' The customer code goes into each line's Reference, which is the value
                    ' checked by the test above on a later repost.
                    If dtPbs.Rows(0).Item("OrderNo") > "" Then RS6.Fields("OrderNo").Value = dtPbs.Rows(0).Item("OrderNo") '(39i)
                    RS6.Fields("Reference").Value = strCustCode '& (39i)
                    RS6.Fields("Source").Value = "ONLINE" '& (39i)
                    RS6.Fields("Status").Value = Left(strStatus, 1) 'Status$ '& (39i)
                    RS6.Fields("lne").Value = X + 1 '& '(39i)
                    RS6.Fields("Part").Value = Part '& (39i)
                    RS6.Fields("Ord").Value = Val(dtTrans.Rows(X).Item("Ord")) '& (39i)(49h)
                    RS6.Fields("Supp").Value = Val(dtTrans.Rows(X).Item("Supp")) '& (39i)(49h)
                    ' Description and reference part are copied only when they sort after "#" in
                    ' string order, so a blank value leaves the stored field unchanged.
                    If dtTrans.Rows(X).Item("Description") > "#" Then RS6.Fields("Desc").Value = Left(dtTrans.Rows(X).Item("Description"), RS6.Fields("Desc").Size) '(39i)
                    If dtTrans.Rows(X).Item("RefPart") > "#" Then RS6.Fields("AltPart").Value = Left(dtTrans.Rows(X).Item("RefPart"), RS6.Fields("AltPart").Size) '(39i)
                    If dtTrans.Rows(X).Item("RefPart") > "#" Then RS6.Fields("SuppPart").Value = Left(dtTrans.Rows(X).Item("RefPart"), RS6.Fields("SuppPart").Size) '(39i)
                    ' Nett is supplied quantity times unit price; for example, Supp 2 at 50 gives
                    ' 100. Ord is stored but takes no part in any amount.
                    RS6.Fields("Price").Value = Val(dtTrans.Rows(X).Item("Price")) '& (39i)
                    RS6.Fields("RefPrice").Value = Val(dtTrans.Rows(X).Item("RefPrice")) '& (39i)
                    RS6.Fields("Nett").Value = Val(dtTrans.Rows(X).Item("Supp")) * Val(dtTrans.Rows(X).Item("Price")) '& (39i)(49h)

                    If Trim(dtTrans.Rows(X).Item("Disc") & "") > "0" Then RS6.Fields("Disc").Value = Trim(dtTrans.Rows(X).Item("Disc") & "") '(v3105)
                    ' temp starts each line at the standard rate and changes only for tax code F
                    ' below, so one line's rate never carries into the next.
                    temp = GstRate
                    If RS.Fields("GSTIncPrice").Value = False Then
                        ' When prices exclude tax, a rate of 10 and price 50 give TaxPrice 55 and
                        ' PreTaxPrice 50. With Supp 2, the pre-tax amount temp2 is 100 and 10 is
                        ' added to the tax total FrtTax.
                        RS6.Fields("TaxPrice").Value = Val(dtTrans.Rows(X).Item("Price")) * ((100 + GstRate) / 100) '#46d '39i, 49h#15a
                        RS6.Fields("PreTaxPrice").Value = (Val(dtTrans.Rows(X).Item("Price"))) '#46d '39i, 49h#15a
                        temp2 = (RS6.Fields("Nett").Value)
                        NettAmt = NettAmt + Val(RS6.Fields("Nett").Value & "")
                        FrtTax = FrtTax + (RS6.Fields("Nett").Value * temp / 100) '#28g
                    Else
                        ' When prices include tax, price 55 at rate 10 gives PreTaxPrice 50. Nett
                        ' 110 then yields temp2 100 and tax 10, so both branches split the same
                        ' real price the same way.
                        RS6.Fields("TaxPrice").Value = Val(dtTrans.Rows(X).Item("Price")) '& (39i)'49h#15a
                        RS6.Fields("PreTaxPrice").Value = Val(dtTrans.Rows(X).Item("Price")) / ((100 + GstRate) / 100) '#46d '39i, 49h#15a
                        temp2 = RS6.Fields("Nett").Value / ((100 + GstRate) / 100) '#46
                        NettAmt = NettAmt + (RS6.Fields("Nett").Value / ((100 + GstRate) / 100))
                        FrtTax = FrtTax + (RS6.Fields("Nett").Value / ((100 + temp) / 100) * temp / 100) '#28g
                    End If
                    RS6.Fields("DueDate").Value = DuePay '(39i)
                    RS6.Fields("ShipDate").Value = DuePay '(39i)
                    ' Writing the current batch number keeps a reposted line out of the batch-0
                    ' deletion below. The tax code starts as "G" and is replaced by the product's
                    ' own code when it has one.
                    RS6.Fields("BatchNo").Value = Trim(Str(RecInvNo))
                    RS6.Fields("TaxCode").Value = "G"

                    ' A line with no part code skips the product lookup and stock updates, but
                    ' still counts in the subtotals under code G.
                    If Part$ = "" Then GoTo skip1

                    RS4.Seek("=", Part)
                    If RS4.NoMatch = False Then
                        If Trim(RS4.Fields("TaxCode").Value & "") > "" Then RS6.Fields("TaxCode").Value = Trim(RS4.Fields("TaxCode").Value & "")
                        ' For tax code F the line is taxed at TaxRateF. Standard tax was already
                        ' added above, so only the difference is added now. Excluding tax, Nett
                        ' 100 with a standard rate of 10 and an F rate of 0 adds 100*(0-10)/100 =
                        ' -10, leaving no tax on the line.
                        If Trim(RS6.Fields("TaxCode").Value & "") = "F" Then temp = Val(RS.Fields("TaxRateF").Value & "")
                        If RS.Fields("GSTIncPrice").Value = False Then FrtTax = FrtTax + RS6.Fields("Nett").Value * (temp - GstRate) / 100 Else FrtTax = FrtTax + RS6.Fields("Nett").Value / ((100 + temp) / 100) * temp / 100 - RS6.Fields("Nett").Value / ((100 + GstRate) / 100) * GstRate / 100
                        ' Line cost is the product's current average cost, which feeds the line
                        ' profit below.
                        RS6.Fields("Cost").Value = Val(RS4.Fields("AveCost").Value & "")

                        If Trim(RS4.Fields("Location").Value & "") > "" Then RS6.Fields("Location").Value = Left(Trim(RS4.Fields("Location").Value & ""), RS6.Fields("Location").Size)
                        ' With consignment on, a location held on the warehouse row overrides the
                        ' product location. For the default consignment warehouse, a blank or
                        ' "TBA" warehouse location falls back to the product location.
                        If csgnWH > "" Then
                            If Trim(area1) = "" Then area1 = csgnWH
                            rsProdCsgn.Seek("=", Part, area1)
                            If rsProdCsgn.NoMatch = False Then
                                If Trim(rsProdCsgn.Fields("Location").Value & "") > "" Then RS6.Fields("Location").Value = Left(Trim(rsProdCsgn.Fields("Location").Value & ""), RS6.Fields("Location").Size)
                                If area1 = csgnWH And (Trim(rsProdCsgn.Fields("Location").Value & "") = "" Or Trim(rsProdCsgn.Fields("Location").Value & "") = "TBA") Then If Trim(RS4.Fields("Location").Value & "") > "" Then RS6.Fields("Location").Value = Left(Trim(RS4.Fields("Location").Value & ""), RS6.Fields("Location").Size)
                            End If
                        End If
                        ' TotalAmt adds product weight times supplied quantity; for example, 0.5
                        ' per unit with Supp 4 adds 2. The total ends up in the header Weight
                        ' field, and the same per-line figure goes into DutyRate.
                        TotalAmt = TotalAmt + (Val(RS4.Fields("Weight").Value & "") * Val(dtTrans.Rows(X).Item("Supp"))) '#88,306avj#

                        RS6.Fields("DutyRate").Value = Val(RS4.Fields("Weight").Value & "") * Val(dtTrans.Rows(X).Item("Supp")) '303 used for fauna levy solution, for export order, include weight per qty

                        If Trim(RS4.Fields("GrpCode").Value & "") > "" Then RS6.Fields("GrpCode").Value = Left(RS4.Fields("GrpCode").Value & "", RS6.Fields("GrpCode").Size) '(39i)
                        If Trim(RS4.Fields("SubGroup").Value & "") > "" Then RS6.Fields("SubGroup").Value = Left(RS4.Fields("SubGroup").Value & "", RS6.Fields("SubGroup").Size) '(39i)
                        ' Profit is quantity times price less cost, and when prices include tax
                        ' the line's tax is also taken off. Example with inclusive price 11, cost
                        ' 6, Supp 2 and rate 10: SalesTax is 22/1.1*10/100 = 2, and Profit is
                        ' 2*(11-6)-2 = 8.
                        If GSTIncprice = 0 Then
                            RS6.Fields("SalesTax").Value = (RS6.Fields("Nett").Value * temp / 100) '#28g '39i
                            RS6.Fields("Profit").Value = (RS6.Fields("Supp").Value * (RS6.Fields("Price").Value - RS6.Fields("Cost").Value))
                        Else
                            RS6.Fields("SalesTax").Value = (RS6.Fields("Nett").Value / ((100 + temp) / 100) * temp / 100)
                            RS6.Fields("Profit").Value = (RS6.Fields("Supp").Value * (RS6.Fields("Price").Value - RS6.Fields("Cost").Value)) - RS6.Fields("SalesTax").Value
                        End If
                        ' The product row is opened for edit only after its fields have been read
                        ' for the line.
                        If EditRec(RS4) = False Then Throw New Exception("Error-Edi " & RS4.Name & "-" & errorMessage)

                        ' The supplied quantity and its value are added to the product's committed
                        ' totals, mirroring the reversal done for an update. LocalQty is then
                        ' recomputed as calcLocalQty less the new committed total.
                        RS4.Fields("CustOrdQty").Value = Val(RS4.Fields("CustOrdQty").Value & "") + Val(RS6.Fields("supp").Value & "") '(39i)
                        RS4.Fields("CustOrdVal").Value = Val(RS4.Fields("CustOrdVal").Value & "") + (Val(RS6.Fields("Supp").Value & "") * Val(RS6.Fields("Price").Value & ""))
                        RS4.Fields("LocalQty").Value = (calcLocalQty(Part, RS4, RS2, rsProdCsgn) - Val(RS4.Fields("CustOrdQty").Value & "")) '(38i)
                        RS4.Fields("LocalVal").Value = (Val(RS4.Fields("InStkQty").Value & "") * Val(RS4.Fields("AveCost").Value & ""))
                        ' The line keeps the product's available quantity as it stands after this
                        ' commitment.
                        RS6.Fields("InStkQty").Value = Val(RS4.Fields("LocalQty").Value & "") '#97 so sum of shortages doesn't overstate value of parts ordered
                        If UpdateRec(RS4) = False Then Throw New Exception("Error-Update " & RS4.Name & "-" & errorMessage)

                        ' The same commitment is made on the warehouse row for this part and area.
                        ' The row is created when missing and its costs are seeded from the
                        ' product.
                        If csgnWH > "" Then
                            If Trim(area1) = "" Then area1 = csgnWH
                            rsProdCsgn.Seek("=", Part, area1)
                            If rsProdCsgn.NoMatch = False Then
                                If EditRec(rsProdCsgn) = False Then Throw New Exception("Error-Edit " & rsProdCsgn.Name & "-" & errorMessage)
                            Else
                                If AddNewRec(rsProdCsgn) = False Then Throw New Exception("Error-AddNew " & rsProdCsgn.Name & "-" & errorMessage)
                                rsProdCsgn.Fields("Part").Value = Part
                                rsProdCsgn.Fields("Area").Value = area1
                            End If

                            If Val(rsProdCsgn.Fields("AveCost").Value & "") = 0 And Val(RS4.Fields("AveCost").Value & "") > 0 Then rsProdCsgn.Fields("AveCost").Value = Val(RS4.Fields("AveCost").Value & "")
                            If Val(rsProdCsgn.Fields("LastCost").Value & "") = 0 And Val(RS4.Fields("LastCost").Value & "") > 0 Then rsProdCsgn.Fields("LastCost").Value = Val(RS4.Fields("LastCost").Value & "")
                            rsProdCsgn.Fields("CustOrdQty").Value = Val(rsProdCsgn.Fields("CustOrdQty").Value & "") + Val(RS6.Fields("supp").Value & "")
                            rsProdCsgn.Fields("CustOrdVal").Value = Val(rsProdCsgn.Fields("CustOrdVal").Value & "") + (Val(RS6.Fields("Supp").Value & "") * Val(RS6.Fields("Price").Value & ""))
                            rsProdCsgn.Fields("LocalQty").Value = Val(rsProdCsgn.Fields("InStkQty").Value & "") - Val(rsProdCsgn.Fields("CustOrdQty").Value & "")
                            rsProdCsgn.Fields("LocalVal").Value = Val(rsProdCsgn.Fields("InStkQty").Value & "") * Val(rsProdCsgn.Fields("AveCost").Value & "") '49d1

                            If UpdateRec(rsProdCsgn) = False Then Throw New Exception("Error-Update" & rsProdCsgn.Name & "-" & errorMessage)
                        End If
                    End If
skip1:
                    ' Lines with a product and lines with no part both reach this point. Any tax
                    ' code outside "A" to "H", including blank, is counted under "G". temp2 is the
                    ' line's pre-tax amount worked out above.
                    Dim taxCode$ = Trim(RS6.Fields("TaxCode").Value) '(39i)
                    If taxCode < "A" Or taxCode > "H" Then taxCode = "G"
                    If taxCode = "A" Then Asubtotal = Asubtotal + temp2
                    If taxCode = "B" Then Bsubtotal = Bsubtotal + temp2
                    If taxCode = "C" Then Csubtotal = Csubtotal + temp2
                    If taxCode = "D" Then Dsubtotal = Dsubtotal + temp2
                    If taxCode = "E" Then Esubtotal = Esubtotal + temp2
                    If taxCode = "F" Then Fsubtotal = Fsubtotal + temp2
                    If taxCode = "G" Then Gsubtotal = Gsubtotal + temp2
                    If taxCode = "H" Then Hsubtotal = Hsubtotal + temp2
                    ' subtot is the sum across all tax codes. CostAmt, despite its name, sums line
                    ' profit.
                    subtot = subtot + temp2
                    RS6.Fields("PartsLabour").Value = "P" '(39i)
                    CostAmt = CostAmt + Val(RS6.Fields("Profit").Value & "")
                    ' ID, packing slip and type are written on every line, new or existing, so all
                    ' lines of this order share the header's "CO" key.
                    RS6.Fields("ID").Value = "CO" & Trim(Str(PackSlip))
                    RS6.Fields("PackSlip").Value = Trim(Str(PackSlip))
                    RS6.Fields("TrnType").Value = "CO"
                    RS6.Fields("Hour").Value = Hour(Now) '#1g
                    If Trim(dtPbs.Rows(0).Item("UserID")) > "" Then RS6.Fields("UserID").Value = Left(dtPbs.Rows(0).Item("UserID"), RS6.Fields("UserID").Size) '(39i)
                    If Trim(dtPbs.Rows(0).Item("SalesMan")) > "" Then RS6.Fields("Salesman").Value = Left(dtPbs.Rows(0).Item("Salesman"), 10)
                    RS6.Fields("EnteredFrom").Value = "CO"
                    If dtPbs.Rows(0).Item("Area") > "" Then RS6.Fields("FromArea").Value = Left(dtPbs.Rows(0).Item("Area"), RS6.Fields("FromArea").Size)

                    If UpdateRec(RS6) = False Then Throw New Exception("Error-Update " & RS6.Name & "-" & errorMessage)

                    ' A COInv row is edited only when three things hold: the line has a UID, the
                    ' order has an existing packing slip, and both the StkTrans record and a COInv
                    ' row for this customer, slip and part are found. Otherwise a new COInv row is
                    ' added.
                    If Val(dtTrans.Rows(X).Item("UID")) > 0 And Val(dtPbs.Rows(0).Item("PackSlip")) > 0 Then
                        rsStkTrans.Seek("=", Val(dtTrans.Rows(X).Item("UID")))
                        rsCOInv.Seek("=", strCustCode, Trim(Str(PackSlip)), Trim(dtTrans.Rows(X).Item("Part") & ""))

                        If rsStkTrans.NoMatch = True Or rsCOInv.NoMatch = True Then
                            If AddNewRec(rsCOInv) = False Then Throw New Exception("Error-AddNew " & rsCOInv.Name & "-" & errorMessage)
                        Else
                            If EditRec(rsCOInv) = False Then Throw New Exception("Error-Edit " & rsCOInv.Name & "-" & errorMessage)
                        End If
                    Else
                        If AddNewRec(rsCOInv) = False Then Throw New Exception("Error-AddNew " & rsCOInv.Name & "-" & errorMessage)
                    End If
                    If dtPbs.Rows(0).Item("CustCode") > "" Then rsCOInv.Fields("CustCode").Value = dtPbs.Rows(0).Item("CustCode") '#42,#43
                    rsCOInv.Fields("PackSlip").Value = Trim(Str(PackSlip))
                    If dtPbs.Rows(0).Item("OrderNo") > "" Then rsCOInv.Fields("OrderNumber").Value = dtPbs.Rows(0).Item("OrderNo")
                    If dtTrans.Rows(X).Item("Part") > "" Then rsCOInv.Fields("Part").Value = Trim(dtTrans.Rows(X).Item("Part"))
                    ' An asterisk is appended to the description before it is cut to the field
                    ' size, so a long description loses the asterisk.
                    If dtTrans.Rows(X).Item("Description") > "" Then rsCOInv.Fields("Description").Value = Left(Trim(dtTrans.Rows(X).Item("Description")) & "*", rsCOInv.Fields("Description").Size) '49h#13c
                    If Trim(dtTrans.Rows(X).Item("RefPart")) > "" Then rsCOInv.Fields("CustomerPart").Value = Left(Trim(dtTrans.Rows(X).Item("RefPart")), rsCOInv.Fields("CustomerPart").Size) '49h#13c
                    rsCOInv.Fields("DateOrdered").Value = DuePay
                    ' COInv records the supplied quantity and unit price as ordered. Its Lne is
                    ' the zero-based row index, one less than the StkTrans lne.
                    rsCOInv.Fields("QtyOrdered").Value = Val(dtTrans.Rows(X).Item("Supp") & "") '49h
                    rsCOInv.Fields("PriceOrdered").Value = Val(dtTrans.Rows(X).Item("Price") & "") '49h
                    rsCOInv.Fields("Lne").Value = X
                    ' mark as ordered by 
                    rsCOInv.Fields("Status").Value = Trim(Left(dtPbs.Rows(0).Item("UserID"), 9)) & "*" '311c
                    If UpdateRec(rsCOInv) = False Then Throw New Exception("Error-Update " & rsCOInv.Name & "-" & errorMessage)
                End If
            Next

            GStAmount = 0
            ' Freight is taxed at the standard rate. Excluding tax, freight 100 at rate 10 adds 10
            ' tax. Including tax, freight 110 splits into tax 10 and freight 100, and the reduced
            ' freight is what the header stores.
            If Freight2 > 0 Then
                If RS.Fields("GSTIncPrice").Value = False Then
                    GStAmount = Freight2 * GstRate / 100
                    FrtTax = FrtTax + GStAmount
                Else
                    GStAmount = Freight2 / ((100 + GstRate) / 100) * GstRate / 100
                    Freight2 = Freight2 - GStAmount
                    FrtTax = FrtTax + GStAmount
                End If
            End If

            ' Example: pre-tax lines of 100 with tax 10, plus freight 20 with tax 2, give FrtTax
            ' 12 and Total 100+12+20 = 132.
            Total = NettAmt + FrtTax + Freight2

            If Val(strPackSlip) > 0 Then
                'search for original CO0 in pbo stktrans
                Dim rsPbo As Recordset
                ' Lines from the earlier post still at batch 0 are the ones this order did not
                ' rewrite, and they are deleted here.
                Dim strSQL As String = "Select * from Stktrans where  ID='CO" & Replace(Trim(strPackSlip), "'", "''") & "' and BatchNo=0 " '311h delete all backorder stktrans records from previous post so they don't clutter catalogue look up file
                rsPbo = db1.OpenRecordset(strSQL)

                If rsPbo.RecordCount > 0 Then
                    rsPbo.MoveFirst()
                    Do While Not rsPbo.EOF
                        DeleteRec(rsPbo)
                        rsPbo.MoveNext()
                    Loop
                End If
                rsPbo.Close()
            End If

            ' Period and year come from Info, so the header is filed under the system's current
            ' period rather than by the order date.
            RS5.Fields("Period").Value = Val(RS2.Fields("PeriodNo").Value & "")
            RS5.Fields("Year").Value = Val(RS2.Fields("YearNo").Value & "")
            RS5.Fields("EnteredFrom").Value = "CO" '& (38a)

            RS5.Fields("TaxA").Value = Asubtotal '& (39i) sort for reporting rates if fake GST added
            RS5.Fields("TaxB").Value = Bsubtotal '& (39i) mixed
            RS5.Fields("TaxC").Value = Csubtotal '& (39i) mixed
            RS5.Fields("TaxD").Value = Dsubtotal '& (39i) mixed
            RS5.Fields("TaxE").Value = Esubtotal '& (39i) mixed
            RS5.Fields("TaxF").Value = Fsubtotal '& (39i) mixed
            RS5.Fields("TaxG").Value = Gsubtotal '& (39i) mixed
            RS5.Fields("TaxH").Value = Hsubtotal '& (39i) mixed

            ' Parts and SubTotal both hold the pre-tax sum. COGS is pre-tax sales less profit; for
            ' example, 100 less 40 gives 60.
            RS5.Fields("Parts").Value = subtot '& (39i)
            RS5.Fields("Items").Value = n '& (39i)
            RS5.Fields("Profit").Value = CostAmt '& (39i)
            RS5.Fields("SubTotal").Value = NettAmt '& (39i)
            RS5.Fields("COGS").Value = NettAmt - CostAmt '& (39i)
            RS5.Fields("Freight").Value = Freight2 '& (39i)
            RS5.Fields("Weight").Value = TotalAmt
            ' GST and SalesTax both receive the same total tax, freight tax included.
            RS5.Fields("GST").Value = FrtTax '& (39i)ST
            RS5.Fields("SalesTax").Value = FrtTax '& (39i)
            RS5.Fields("Total").Value = Total '& (39i)
            RS5.Fields("Paid").Value = Val((dtPbs.Rows(0).Item("Paid"))) '& (39i)
            RS5.Fields("Tendered").Value = Val(dtPbs.Rows(0).Item("Tendered")) '& (39i)
            RS5.Fields("Change").Value = Val(dtPbs.Rows(0).Item("Change")) '& (39i)
            ' Unpaid is Total less the Paid amount from the order header.
            RS5.Fields("Unpaid").Value = RS5.Fields("Total").Value - RS5.Fields("Paid").Value '& (39i)

            ' Optional header fields are copied only when the order supplies them, so on an update
            ' the stored values stay otherwise.
            If dtPbs.Rows(0).Item("InvoicedBy") > "" Then RS5.Fields("InvoicedBy").Value = Left(dtPbs.Rows(0).Item("InvoicedBy"), RS5.Fields("InvoicedBy").Size) '& (39i)
            If dtPbs.Rows(0).Item("PackedBy") > "" Then RS5.Fields("PackedBy").Value = Left(dtPbs.Rows(0).Item("PackedBy"), RS5.Fields("PackedBy").Size) '& (39i)
            If dtPbs.Rows(0).Item("CheckedBy") > "" Then RS5.Fields("CheckedBy").Value = Left(dtPbs.Rows(0).Item("CheckedBy"), RS5.Fields("CheckedBy").Size) '& (39i)
            If dtPbs.Rows(0).Item("GLCode") > "" Then RS5.Fields("GLCode").Value = dtPbs.Rows(0).Item("GLCode") '& (39i)
            If dtPbs.Rows(0).Item("DeptCode") > "" Then RS5.Fields("DeptCode").Value = dtPbs.Rows(0).Item("DeptCode") '& (39i)
            If dtPbs.Rows(0).Item("PayDays") > "" Then RS5.Fields("PayDays").Value = dtPbs.Rows(0).Item("PayDays") '& (39i)
            If IsDate(dtPbs.Rows(0).Item("PayDate")) Then RS5.Fields("PayDate").Value = dtPbs.Rows(0).Item("PayDate") '& (39i)
            If Val(dtPbs.Rows(0).Item("CommRate")) > 0 Then RS5.Fields("CommRate").Value = dtPbs.Rows(0).Item("CommRate") '& (39i)
            If Val(dtPbs.Rows(0).Item("CommAmount")) > 0 Then RS5.Fields("CommAmount").Value = dtPbs.Rows(0).Item("CommAmount") '& (39i)
            If Val(dtPbs.Rows(0).Item("CashDiscRate")) > 0 Then RS5.Fields("CashDiscRate").Value = dtPbs.Rows(0).Item("CashDiscRate") '& (39i)
            If Val(dtPbs.Rows(0).Item("CashDiscAmount")) > 0 Then RS5.Fields("CashDiscAmount").Value = dtPbs.Rows(0).Item("CashDiscAmount") '& (39i)

            If UpdateRec(RS5) = False Then Throw New Exception("Error-Update " & RS5.Name & "-" & errorMessage)
            ' With no posting UID supplied, the BusInfo counter is incremented and its new value
            ' is used. A supplied UID is kept and raises the stored counter only when it is
            ' higher, so the counter never goes down.
            If EditRec(RS1) = False Then Throw New Exception("Error-Edit " & RS1.Name & "-" & errorMessage) '49h#10
            If _postingUID = 0 Then '49h
                RS1.Fields("LastPostingUID").Value = Val(RS1.Fields("LastPostingUID").Value & "") + 1 '49h
                _postingUID = RS1.Fields("LastPostingUID").Value '49h
            Else
                If _postingUID > Val(RS1.Fields("LastPostingUID").Value & "") Then RS1.Fields("LastPostingUID").Value = _postingUID '49h
            End If
            If UpdateRec(RS1) = False Then Throw New Exception("Error-Update " & RS1.Name & "-" & errorMessage) '49h#10
            ' Everything above commits together. e is cleared, so a failure while closing or
            ' logging after this point returns an error without attempting a rollback.
            DBEngine.CommitTrans() : e = 0

            RS.Close() : RS1.Close() : RS2.Close() : RS3.Close() : RS4.Close() : RS5.Close() : RS6.Close() : RS8.Close() : RS9.Close()
            rsProdCsgn.Close() : rsCOInv.Close() : rsStkTrans.Close() : db.Close() : db1.Close() '49h

            ' The posting UID is right-aligned in 10 characters, and "CO" plus the packing slip is
            ' left-aligned in 11, giving fixed-width columns in the log line.
            Dim strPst As String = RSet(_postingUID, 10)
            Dim strTrn = LSet("CO" & PackSlip, 11)

            ' SAVE THE ORDER FILE
            If dxTrn > "" And suppressLogFile = False Then
                Dim tmpStr = " "
                If retryPost = True Then tmpStr = "*"
                Dim tmpStr2 As String = Now.ToString("dd/MM/yyyy HH:mm") & tmpStr & "POL " & strPst & " " & strTrn & dxTrn.Replace(vbCr, "").Replace(vbLf, "")  'REMOVE LINE FEEDS
                updatePBSPostLog(DBLocation, tmpStr2)
            End If

            ' Success returns only the packing slip number, such as "1234"; callers tell it apart
            ' from failures by the missing leading "!".
            UpdateCustomerOrder = Trim(Str(PackSlip))

        Catch ex As Exception

            LogError(Me.GetType().Name & " : " & MethodBase.GetCurrentMethod().Name, ex.Message)

            ' Rollback and closing happen only when the failure came while the transaction was
            ' still open.
            If e = -1 Then '#83m6
                DBEngine.Rollback() : RS.Close() : RS1.Close() : RS2.Close() : RS3.Close() : RS4.Close() : RS5.Close() : RS6.Close() : RS8.Close() : RS9.Close()
                rsProdCsgn.Close() : rsCOInv.Close() : rsStkTrans.Close() : db.Close() : db1.Close() '49h#14
            End If
            ' The failure message is prefixed with "!" and followed by the database location that
            ' was used.
            Dim tmp = "!" & ex.Message & "dbLocation=" & DBLocation
            UpdateCustomerOrder = tmp
        End Try

        Exit Function

    End Function

End Class
