' Posts one online customer order into the Access databases PBS.Mdb and PBO.Mdb through DAO,
' either creating a new packing slip or rewriting an existing one. The order arrives as a DataSet
' whose Pbstrans table holds the header in row 0 and whose Stktrans table holds the lines. All
' record changes run inside one DBEngine transaction: the old lines of an existing slip are first
' backed out of product and area committed quantities and marked BatchNo 0, then each kept input
' line is written and added back, and old lines still at BatchNo 0 are deleted before the header
' totals are saved. The errYN flag holds -1 while the transaction is open, 1 after a lookup
' failure has already rolled back, and 0 after commit, and this decides which path rolls back and
' closes the recordsets. On success the packing slip number is returned; failures caught inside
' the Try return text starting with "!".
Imports System.Web.Services
Imports Microsoft.Office.Interop.Access.Dao
Imports QuasaNo.Support

Partial Public Class JalneRio
    Inherits System.Web.Services.WebService


    ''' <summary>
    ''' ds needs a "Pbstrans" table with the header in row 0 and a "Stktrans" table of lines; a
    ''' missing table or an empty header fails inside the Try and is rolled back. A non-zero header
    ''' PackSlip rewrites that slip, and zero allocates the next number. When suppressLogFile is
    ''' True, the post-log line is skipped and any existing line UID must also belong to this
    ''' customer and part. _postingUID and _transactionID let the caller supply the posting UID and
    ''' the slip number instead of having them incremented.
    ''' </summary>
    Friend Function UpdateCustomerOrder(ByVal ds As DataSet, ByVal DBLocation As String, ByVal dxTrn As String, Optional ByVal suppressLogFile As Boolean = False, Optional ByVal _postingUID As Double = 0, Optional ByVal _transactionID As String = "", Optional ByVal retryUpdate As Boolean = False) As String


        Dim dbsPBS As Database
        Dim dbsPBO As Database
        Dim rstPBSInfo As Recordset
        Dim rstPBSTrans As Recordset
        Dim rstCODetInfo As Recordset
        Dim rstCOInfo As Recordset
        Dim rstControlInfo As Recordset
        Dim rstDebtor As Recordset
        Dim rstProduct As Recordset
        Dim rstStkTrans As Recordset
        Dim rstProdGrph As Recordset

        Dim rstPbsGrph As Recordset
        Dim rstProdCSGN As Recordset
        Dim rstCOInv As Recordset
        Dim rstInvTrans As Recordset
        Dim result As String = ""
        Dim tempRefPrice As Single
        Dim tempArea As String
        Dim tempRef As String

        Dim tempPackSlip As String
        Dim tempID As String
        Dim tempBatchNo As String
        Dim tempDueDate As Date
        Dim tempNo As Long
        Dim BatchNo As Long
        Dim pbsDate As Date

        Dim count As Integer

        Dim TempRec As Long

        Dim LoanCSGN As String
        Dim tempText As String
        Dim Status As String
        Dim BackOrderQty As Single

        Dim PriceBaseA As Double
        Dim GSTAdj As Single
        Dim GSTCode As Short
        Dim rstPBOCheck As Recordset
        Dim i As Integer

        ' Running totals for the header record; all of them are reset to zero just before the line
        ' loop.
        Dim WeightTotal As Double
        Dim CurSubTotal As Double
        Dim CurFreight As Double
        Dim CurGST As Double
        Dim CurTotal As Double
        Dim CurPartsTotal As Double
        Dim CurPartsProfit As Double

        Dim ItemsTotal As Integer
        Dim SPItemPart As String
        Dim textStr As String
        Dim caption As String

        ' CurA to CurH accumulate the ex-tax nett of lines by tax code A to H and end up in the
        ' header fields TaxA to TaxH.
        Dim CurA As Double
        Dim CurB As Double
        Dim CurC As Double
        Dim CurD As Double
        Dim CurE As Double
        Dim CurF As Double
        Dim CurG As Double
        Dim CurH As Double

        Dim retryFlag As String
        Dim logText As String
        ' Holds 0 before the transaction starts, -1 while it is open, 1 after a lookup failure has
        ' rolled back, and 0 again after commit.
        Dim errYN As Integer = 0


        ' A "./" prefix is resolved against the application base directory, e.g. "./Data/Shop1"
        ' becomes BaseDirectory & "Data/Shop1", and then forward slashes are turned into
        ' backslashes.
        If Left(DBLocation, 2) = "./" Then
            DBLocation = AppDomain.CurrentDomain.BaseDirectory & Mid(DBLocation, 3, Len(DBLocation) - 2)
            DBLocation = DBLocation.Replace("/", "\")
        End If

        ' A non-empty location without any backslash is read as a dotted name: every "." becomes
        ' "\", so "server.shop" becomes "server\shop", while a name with no dot such as "shop"
        ' just gets a leading "\" and becomes "\shop".
        If DBLocation > "" And InStr(DBLocation, "\") = 0 Then
            If InStr(DBLocation, ".") = 0 Then DBLocation = "\" + DBLocation
            For i = 1 To Len(DBLocation)
                If Mid(DBLocation, i, 1) = "." Then Mid(DBLocation, i, 1) = "\"
            Next

        End If
        ' ---------------------------------------

        If DBLocation = "" Then DBLocation = "c:\pbsvb"

        ' Each New DataTable is replaced at once by the DataSet's own table, so later writes read
        ' the caller's data directly; "Pbstrans" supplies the header and "Stktrans" the lines.
        Dim dtProd As DataTable
        Dim dtCust As DataTable
        dtProd = New DataTable
        dtProd = ds.Tables("Stktrans")

        dtCust = New DataTable
        dtCust = ds.Tables("Pbstrans")

        DBEngine.Idle()
        ' Both files are opened shared and writable with the dbPwd password. These calls sit
        ' before the Try, so a failure here reaches the caller as an exception rather than as an
        ' "!" result.
        dbsPBS = DBEngine.OpenDatabase(DBLocation + "\PBS.Mdb", False, False, ";pwd=" & dbPwd)
        dbsPBO = DBEngine.OpenDatabase(DBLocation + "\PBO.Mdb", False, False, ";pwd=" & dbPwd)

        ' PbsTrans and StkTrans come from PBO.Mdb, and the customer, product, control and area
        ' tables come from PBS.Mdb.
        rstPBSInfo = dbsPBS.OpenRecordset("PBSInfo")
        rstCOInfo = dbsPBS.OpenRecordset("BusInfo")
        rstControlInfo = dbsPBS.OpenRecordset("Info")
        rstDebtor = dbsPBS.OpenRecordset("customer")
        rstProduct = dbsPBS.OpenRecordset("Product")
        rstPBSTrans = dbsPBO.OpenRecordset("PbsTrans")
        rstStkTrans = dbsPBO.OpenRecordset("StkTrans")
        rstPbsGrph = dbsPBS.OpenRecordset("CustGrph")
        rstProdGrph = dbsPBS.OpenRecordset("ProdGrph")
        rstProdCSGN = dbsPBS.OpenRecordset("ProdCsgn")
        rstCOInv = dbsPBS.OpenRecordset("COInv")
        ' StkTrans is opened a second time so that the UID lookup for the COInv step can Seek
        ' without moving the cursor of rstStkTrans, which is still positioned on the line just
        ' written.
        rstInvTrans = dbsPBO.OpenRecordset("StkTrans")
        ' Seek only works on a table recordset that has an Index set. ProdCsgn and COInv are later
        ' searched with compound keys: part plus area, and customer, slip and part.
        rstProdCSGN.Index = "Part"
        rstDebtor.Index = "CustCode"
        rstProduct.Index = "Part"
        rstPBSTrans.Index = "ID"
        rstStkTrans.Index = "UID"
        rstInvTrans.Index = "UID"
        rstCOInv.Index = "COPart"
        rstPbsGrph.Index = "CustCode"
        rstProdGrph.Index = "Part"
        ' The transaction is begun on DBEngine, so it covers the edits to both databases. errYN -1
        ' tells the Catch that a rollback is still owed.
        DBEngine.BeginTrans()
        errYN = -1
        Try

            rstPBSInfo.MoveFirst()
            ' TaxRateG is the standard percentage rate used for every line and for freight; a Null
            ' field becomes "" and Val gives 0.
            GSTAdj = Val(rstPBSInfo.Fields("TaxRateG").Value & "")
            ' A True GSTIncPrice converts to -1, so GSTCode is non-zero exactly when prices
            ' include tax, and it agrees with the direct GSTIncPrice tests further down.
            GSTCode = CShort(rstPBSInfo.Fields("GSTIncPrice").Value)

            ' The customer code from header row 0 is later used as the customer Seek key, the line
            ' Reference and the COInv key.
            tempRef = CStr(dtCust.Rows(0).Item("CustCode"))

            tempBatchNo = CStr(Val(dtCust.Rows(0).Item("OrderNo")))

            tempPackSlip = CStr(dtCust.Rows(0).Item("PackSlip"))
            Status = CStr(dtCust.Rows(0).Item("Status"))
            ' A DueDate that is not a valid date falls back to today's date; the due date also
            ' fills ShipDate on the header and lines and DateOrdered on COInv.
            If IsDate(dtCust.Rows(0).Item("DueDate")) Then
                tempDueDate = CDate(dtCust.Rows(0).Item("DueDate"))
            Else
                tempDueDate = Now().Date
            End If

            tempArea = CStr(dtCust.Rows(0).Item("Area"))

            ' Only the first Info record is used: it supplies the posting date, the consignment
            ' warehouse, the slip and batch counters, and the period and year.
            rstControlInfo.MoveFirst()
            pbsDate = CDate(rstControlInfo.Fields("Pbsdate").Value)
            LoanCSGN = Trim(rstControlInfo.Fields("CsgnWH").Value & "")
            ' When CsgnYN is False, LoanCSGN stays empty and every per-area ProdCsgn update below
            ' is skipped.
            If rstControlInfo.Fields("CsgnYN").Value = False Then LoanCSGN = ""


            ' -----------------------
            If Val(tempPackSlip) = 0 Then
                'lock the control and increment reference no
                If EditRec(rstControlInfo) = False Then
                    ' EditRec, UpdateRec and AddNewRec report failure by returning False. In this
                    ' method every such failure becomes an exception carrying the current
                    ' errorMessage text, so the Catch rolls back the whole order.
                    Throw New Exception("Error-Edit " + rstControlInfo.Name + "-" + errorMessage)
                End If
                ' The next slip number is the stored PackSlipNo plus one, e.g. stored "1041" gives
                ' 1042, and both counters are written back inside the transaction, so a rollback
                ' also undoes the increment.
                TempRec = CLng(Val(rstControlInfo.Fields("PackSlipNo").Value & "") + 1)
                ' With a caller-supplied posting UID and transaction ID, the slip number is taken
                ' from characters 3 to 12 of the ID, e.g. "CO0000001234" gives 1234, and
                ' PackSlipNo is then set to that value instead of stored+1.
                If (_postingUID > 0 And _transactionID <> "") Then
                    TempRec = CLng(Val(Mid(_transactionID, 3, 10)))   ' If we're using a TransactionID to confer UID then use it rather than doing a 'next' type increment
                End If
                ' Str puts a leading space before positive numbers, so Trim is needed to store
                ' "1042" rather than " 1042"; the same Trim(Str()) pattern is used wherever the
                ' slip or batch number becomes text.
                rstControlInfo.Fields("PackSlipNo").Value = Trim(Str(TempRec))
                ' A new slip also gets a new RecBatchNo; all its lines are stamped with this batch
                ' number.
                BatchNo = CLng(Val(rstControlInfo.Fields("RecBatchNo").Value & "") + 1)
                rstControlInfo.Fields("RecBatchNo").Value = Trim(Str(BatchNo))

                If UpdateRec(rstControlInfo) = False Then
                    Throw New Exception("Error-Update" + rstControlInfo.Name + "-" + errorMessage)
                End If

            Else

                ' An existing slip keeps its number, and its batch number is read from its header
                ' further down.
                TempRec = CLng(Val(tempPackSlip))

            End If

            Dim OrderString As String
            ' The whole incoming DataSet is passed as XML to StoreOrder under Store\<slip>.XCO
            ' before the customer is validated.
            OrderString = ds.GetXml
            StoreOrder(OrderString, DBLocation + "\Store\" + Trim(Str(TempRec)) + ".XCO")

            ' An unknown customer rolls back at once and sets errYN 1; Exit Try skips the Catch,
            ' and the block after the Try closes the recordsets.
            rstDebtor.Seek("=", tempRef)
            If rstDebtor.NoMatch Then
                DBEngine.Rollback()
                result = "!Error - No Matching Customer - " + tempRef
                errYN = 1
                Exit Try
            End If

            '***********************************************
            'Create Header Record
            '***********************************************
            tempID = ""
            ' A rewrite needs an existing header whose ID is "CO" plus the trimmed slip number; if
            ' none is found, the order is rolled back as an error.
            If Val(tempPackSlip) > 0 Then
                tempID = "CO" & Trim(tempPackSlip)

                rstPBSTrans.Seek("=", tempID)
                If rstPBSTrans.NoMatch Then
                    DBEngine.Rollback()
                    result = "!Error - No Matching Packing Slip - " + Trim(tempPackSlip)
                    errYN = 1
                    Exit Try
                End If

                ' The existing header's BatchNo is kept, so rewritten lines carry the same batch
                ' as before.
                BatchNo = CLng(Val(rstPBSTrans.Fields("BatchNo").Value & ""))
                If EditRec(rstPBSTrans) = False Then
                    Throw New Exception("Error-Edit " + rstPBSTrans.Name + "-" + errorMessage)
                End If
            Else
                ' A new slip starts a fresh header record; its fields are filled below and saved
                ' only after all lines are written.
                If AddNewRec(rstPBSTrans) = False Then
                    Throw New Exception("Error-AddNew " + rstPBSTrans.Name + "-" + errorMessage)
                End If
            End If
            ' ------------------------------
            If Val(tempPackSlip) > 0 Then

                ' -------------------------
                ' Update StkTrans for the old packing slip prior to overwrite
                ' -------------------------
                tempText = "Select * from Stktrans where  ID='CO" & Replace(Trim(tempPackSlip), "'", "''") & "'"

                ' The slip's current lines are read with a SQL query, with any quote in the slip
                ' number doubled. Each line's effect on committed stock is reversed here before
                ' the incoming lines add their own quantities back.
                rstCODetInfo = dbsPBO.OpenRecordset(tempText)
                If rstCODetInfo.RecordCount > 0 Then
                    rstCODetInfo.MoveFirst()

                    Do While Not rstCODetInfo.EOF
                        SPItemPart = Trim(rstCODetInfo.Fields("Part").Value & "")
                        ' The reversal uses the old line's supplied quantity (Supp) and its Price,
                        ' the same pair that is added when a line is written.
                        BackOrderQty = CSng(Val(rstCODetInfo.Fields("Supp").Value & ""))
                        If SPItemPart > "" Then
                            rstProduct.Seek("=", SPItemPart)
                            If rstProduct.NoMatch = False Then
                                If EditRec(rstProduct) = False Then
                                    Throw New Exception("Error-Edit " + rstProduct.Name + "-" + errorMessage)
                                End If
                                'Take the old quantity and value off the product
                                rstProduct.Fields("CustOrdQty").Value = Val(rstProduct.Fields("CustOrdQty").Value & "") - BackOrderQty
                                ' Example: a product with CustOrdQty 10 and an old line of Supp 4
                                ' at Price 2.5 drops to CustOrdQty 6, and its CustOrdVal falls by
                                ' 10.
                                rstProduct.Fields("CustOrdVal").Value = _
                                       Val(rstProduct.Fields("CustOrdVal").Value & "") - BackOrderQty * _
                                      Val(rstCODetInfo.Fields("Price").Value & "")

                                ' LocalQty is calcLocalQty minus the reduced committed quantity,
                                ' while LocalVal is valued on InStkQty times AveCost, not on
                                ' LocalQty.
                                rstProduct.Fields("LocalQty").Value = calcLocalQty(SPItemPart,
                                    rstProduct, rstControlInfo, rstProdCSGN) - Val(rstProduct.Fields("CustOrdQty").Value & "")
                                rstProduct.Fields("LocalVal").Value = Val(rstProduct.Fields("InStkQty").Value & "") * Val(rstProduct.Fields("AveCost").Value & "")
                                If UpdateRec(rstProduct) = False Then
                                    Throw New Exception("Error-Update " + rstProduct.Name + "-" + errorMessage)
                                End If
                                'Update Area Record
                                If LoanCSGN > "" Then
                                    ' A blank header area defaults to the consignment warehouse;
                                    ' tempArea keeps this value for the rest of the call,
                                    ' including the new lines.
                                    If Trim(tempArea) = "" Then tempArea = LoanCSGN
                                    rstProdCSGN.Seek("=", SPItemPart, tempArea)
                                    If Not rstProdCSGN.NoMatch Then
                                        If EditRec(rstProdCSGN) = False Then
                                            Throw New Exception("Error-Edit " + rstProdCSGN.Name + "-" + errorMessage)
                                        End If

                                    Else
                                        ' A missing area record for this part and area is created
                                        ' here, so the reversal can leave it with a negative
                                        ' committed quantity.
                                        If AddNewRec(rstProdCSGN) = False Then
                                            Throw New Exception("Error-AddNew " + rstProdCSGN.Name + "-" + errorMessage)
                                        End If
                                        rstProdCSGN.Fields("Part").Value = SPItemPart
                                        rstProdCSGN.Fields("Area").Value = tempArea
                                    End If

                                    ' Costs are copied from the product only when the area's own
                                    ' cost is zero and the product's cost is positive, so an
                                    ' existing area cost is never overwritten.
                                    If Val(rstProdCSGN.Fields("AveCost").Value & "") = 0 And Val(rstProduct.Fields("AveCost").Value & "") > 0 Then
                                        rstProdCSGN.Fields("AveCost").Value = Val(rstProduct.Fields("AveCost").Value & "")
                                    End If

                                    If Val(rstProdCSGN.Fields("LastCost").Value & "") = 0 And Val(rstProduct.Fields("LastCost").Value & "") > 0 Then
                                        rstProdCSGN.Fields("LastCost").Value = Val(rstProduct.Fields("LastCost").Value & "")
                                    End If

                                    rstProdCSGN.Fields("CustOrdQty").Value = Val(rstProdCSGN.Fields("CustOrdQty").Value & "") - BackOrderQty
                                    rstProdCSGN.Fields("CustOrdVal").Value = _
                                           Val(rstProdCSGN.Fields("CustOrdVal").Value & "") - BackOrderQty * _
                                           Val(rstCODetInfo.Fields("Price").Value & "")
                                    ' The area's LocalQty is just its InStkQty minus its committed
                                    ' quantity, without calcLocalQty.
                                    rstProdCSGN.Fields("LocalQty").Value = Val(rstProdCSGN.Fields("InStkQty").Value & "") - Val(rstProdCSGN.Fields("CustOrdQty").Value & "")
                                    rstProdCSGN.Fields("LocalVal").Value = Val(rstProdCSGN.Fields("InStkQty").Value & "") * Val(rstProdCSGN.Fields("AveCost").Value & "")
                                    If UpdateRec(rstProdCSGN) = False Then
                                        Throw New Exception("Error-Update " + rstProdCSGN.Name + "-" + errorMessage)
                                    End If
                                End If
                            End If

                        End If
                        ' BatchNo 0 marks the old line as pending. Lines that are sent again get
                        ' the current batch number when rewritten, and those left at 0 are deleted
                        ' after the line loop.
                        If EditRec(rstCODetInfo) = False Then Throw New Exception("Error-Edit " + rstCODetInfo.Name + "-" + errorMessage)
                        rstCODetInfo.Fields("BatchNo").Value = 0
                        If UpdateRec(rstCODetInfo) = False Then Throw New Exception("Error-Update " + rstCODetInfo.Name + "-" + errorMessage)
                        rstCODetInfo.MoveNext()
                    Loop

                End If
                ' The query recordset is closed and cleared here, so the Catch only closes it when
                ' an error happened during this loop.
                rstCODetInfo.Close()
                rstCODetInfo = Nothing
            End If

            '-----------------------------------------------------
            rstPBSTrans.Fields("CustCode").Value = tempRef
            '***********************************************
            If Trim(CStr(dtCust.Rows(0).Item("BillTo"))) > "" Then
                ' When a BillTo code is given and found, its name and non-blank address lines are
                ' copied, each cut to the header field size, and Address3 is joined with the
                ' postcode. An unknown BillTo falls back to the customer code.
                rstPBSTrans.Fields("Billto").Value = dtCust.Rows(0).Item("BillTo")
                rstDebtor.Seek("=", dtCust.Rows(0).Item("BillTo"))
                If rstDebtor.NoMatch = False Then
                    If Trim(CStr(rstDebtor.Fields("Name").Value & "")) > "" Then rstPBSTrans.Fields("Name").Value = Left(Trim(CStr(rstDebtor.Fields("Name").Value & "")), rstPBSTrans.Fields("Name").Size)
                    If Trim(CStr(rstDebtor.Fields("Address1").Value & "")) > "" Then rstPBSTrans.Fields("Address1").Value = Left(Trim(CStr(rstDebtor.Fields("Address1").Value & "")), rstPBSTrans.Fields("Address1").Size)
                    If Trim(CStr(rstDebtor.Fields("Address2").Value & "")) > "" Then rstPBSTrans.Fields("Address2").Value = Left(Trim(CStr(rstDebtor.Fields("Address2").Value & "")), rstPBSTrans.Fields("Address2").Size)
                    If Trim(CStr(rstDebtor.Fields("Address3").Value & "")) > "" Then rstPBSTrans.Fields("Address3").Value = Left(Trim(CStr(rstDebtor.Fields("Address3").Value & "")) + " " + Trim(CStr(rstDebtor.Fields("PCode").Value & "")), rstPBSTrans.Fields("Address3").Size)
                Else
                    rstPBSTrans.Fields("Billto").Value = dtCust.Rows(0).Item("CustCode")
                End If
            Else
                rstPBSTrans.Fields("Billto").Value = dtCust.Rows(0).Item("CustCode")
            End If
            ' The customer is sought again because the BillTo Seek may have moved the cursor. This
            ' code passed the earlier existence check, and delivery, ABN, MktCode and Terms all
            ' come from this record.
            rstDebtor.Seek("=", dtCust.Rows(0).Item("CustCode"))
            ' An input delivery name wins; otherwise the customer's name is used.
            If dtCust.Rows(0).Item("DelName") > "" Then
                rstPBSTrans.Fields("DelNme").Value = dtCust.Rows(0).Item("DelName")
            Else
                If Trim(CStr(rstDebtor.Fields("Name").Value & " ")) > "" Then rstPBSTrans.Fields("DelNme").Value = Left(Trim(CStr(rstDebtor.Fields("Name").Value & "")), rstPBSTrans.Fields("DelNme").Size)
            End If
            If dtCust.Rows(0).Item("DelAd1") > "" Then
                If dtCust.Rows(0).Item("DelAd1") > "" Then rstPBSTrans.Fields("DelAd1").Value = Left(CStr(dtCust.Rows(0).Item("DelAd1")), rstPBSTrans.Fields("DelAd1").Size)
                If dtCust.Rows(0).Item("DelAd2") > "" Then rstPBSTrans.Fields("DelAd2").Value = Left(CStr(dtCust.Rows(0).Item("DelAd2")), rstPBSTrans.Fields("DelAd2").Size)
                If dtCust.Rows(0).Item("DelAd3") > "" Then rstPBSTrans.Fields("DelAd3").Value = Left(CStr(dtCust.Rows(0).Item("DelAd3")), rstPBSTrans.Fields("DelAd3").Size)
            Else
                If Trim(CStr(rstDebtor.Fields("Address1").Value & "")) > "" Then rstPBSTrans.Fields("DelAd1").Value = Left(Trim(CStr(rstDebtor.Fields("Address1").Value & "")), rstPBSTrans.Fields("DelAd1").Size)
                If Trim(CStr(rstDebtor.Fields("Address2").Value & "")) > "" Then rstPBSTrans.Fields("DelAd2").Value = Left(Trim(CStr(rstDebtor.Fields("Address2").Value & "")), rstPBSTrans.Fields("DelAd2").Size)
                If Trim(CStr(rstDebtor.Fields("Address3").Value & "")) > "" Then rstPBSTrans.Fields("DelAd3").Value = Left(Trim(CStr(rstDebtor.Fields("Address3").Value & "")) + " " + Trim(CStr(rstDebtor.Fields("PCode").Value & " ")), rstPBSTrans.Fields("DelAd3").Size)
            End If

            If dtCust.Rows(0).Item("OrderNo") > "" Then rstPBSTrans.Fields("OrderNo").Value = Left(CStr(dtCust.Rows(0).Item("OrderNo")), rstPBSTrans.Fields("OrderNo").Size)
            If Trim(CStr(rstDebtor.Fields("ABN").Value & "")) > "" Then rstPBSTrans.Fields("ABN").Value = Left(Trim(CStr(rstDebtor.Fields("ABN").Value)), rstDebtor.Fields("ABN").Size)

            ' "CO" plus the number is the key format sought when a slip is rewritten and is
            ' stamped on every line too.
            rstPBSTrans.Fields("PackSlip").Value = Trim(Str(TempRec))
            rstPBSTrans.Fields("ID").Value = "CO" + Trim(Str(TempRec))
            rstPBSTrans.Fields("TrnType").Value = "CO"
            rstPBSTrans.Fields("InvNo").Value = Trim(Str(tempNo))

            ' This is a string comparison, so a blank or "0" sales code leaves EnterBy unset.
            If Trim(CStr(rstDebtor.Fields("MktCode").Value & "")) > "0" Then rstPBSTrans.Fields("EnterBy").Value = Left(Trim(CStr(rstDebtor.Fields("MktCode").Value)), rstPBSTrans.Fields("EnterBy").Size)

            ' Blank terms, or terms sorting at or below ".", are not copied.
            If Trim(CStr(rstDebtor.Fields("Terms").Value & "")) > "." Then rstPBSTrans.Fields("Terms").Value = Left(CStr(rstDebtor.Fields("Terms").Value & ""), rstPBSTrans.Fields("Terms").Size)

            If Trim(CStr(dtCust.Rows(0).Item("SalesMan"))) > "" Then rstPBSTrans.Fields("SalesMan").Value = Left(CStr(dtCust.Rows(0).Item("SalesMan")), rstPBSTrans.Fields("SalesMan").Size)
            rstPBSTrans.Fields("DueDate").Value = tempDueDate
            rstPBSTrans.Fields("Date").Value = pbsDate
            rstPBSTrans.Fields("ShipDate").Value = tempDueDate
            rstPBSTrans.Fields("Source").Value = "ONLINE"
            rstPBSTrans.Fields("BatchNo").Value = Trim(Str(BatchNo))
            rstPBSTrans.Fields("PbsTime").Value = Now()
            ' The input UserID, cut to 10 characters, fills both UserID and COReference.
            rstPBSTrans.Fields("UserID").Value = Left(CStr(dtCust.Rows(0).Item("UserID")), 10)
            rstPBSTrans.Fields("COReference").Value = Left(CStr(dtCust.Rows(0).Item("UserID")), 10)
            ' Header and lines store only the first character of the input status.
            rstPBSTrans.Fields("Status").Value = Left(CStr(dtCust.Rows(0).Item("Status")), 1)
            If dtCust.Rows(0).Item("Reference") > "" Then rstPBSTrans.Fields("Reference").Value = Left(CStr(dtCust.Rows(0).Item("Reference")), rstPBSTrans.Fields("Reference").Size)
            If Left(Status, 1) = "O" Then
            Else
            End If
            If dtCust.Rows(0).Item("Area") > "" Then rstPBSTrans.Fields("Area").Value = dtCust.Rows(0).Item("Area")
            If dtCust.Rows(0).Item("Courier") > "" Then rstPBSTrans.Fields("Courier").Value = Left(CStr(dtCust.Rows(0).Item("Courier")), rstPBSTrans.Fields("Courier").Size)
            If dtCust.Rows(0).Item("ConNote") > "" Then rstPBSTrans.Fields("ConNote").Value = Left(CStr(dtCust.Rows(0).Item("ConNote")), rstPBSTrans.Fields("ConNote").Size)
            If dtCust.Rows(0).Item("Cartons") > "" Then rstPBSTrans.Fields("Cartons").Value = Left(CStr(dtCust.Rows(0).Item("Cartons")), rstPBSTrans.Fields("Cartons").Size)
            If dtCust.Rows(0).Item("Weight") > "" Then rstPBSTrans.Fields("Weight").Value = Left(CStr(dtCust.Rows(0).Item("Weight")), rstPBSTrans.Fields("Weight").Size)
            If dtCust.Rows(0).Item("Message") > "" Then rstPBSTrans.Fields("Message").Value = Left(CStr(dtCust.Rows(0).Item("Message")), rstPBSTrans.Fields("Message").Size)
            ' ------------------------------------
            CurFreight = Val(dtCust.Rows(0).Item("Freight"))
            ' Every total starts at zero here, so the header figures reflect only the lines
            ' written on this call.
            CurA = 0
            CurB = 0
            CurC = 0
            CurD = 0
            CurE = 0
            CurF = 0
            CurG = 0
            CurH = 0
            CurSubTotal = 0
            CurPartsTotal = 0
            CurGST = 0
            CurTotal = 0
            CurPartsProfit = 0
            ItemsTotal = 0
            WeightTotal = 0
            ' count is the zero-based row index; it drives the one-based line number on StkTrans
            ' and the zero-based Lne on COInv.
            For count = 0 To dtProd.Rows.Count() - 1
                ' The part is trimmed, any "&nbsp;" is removed and the result is cut to 20
                ' characters, e.g. "AB-100&nbsp;" becomes "AB-100".
                SPItemPart = Mid(Trim(dtProd.Rows(count).Item("Part") & "").Replace("&nbsp;", ""), 1, 20)  'to limit changes for ln item set here
                ' ---------------------------------------------------
                If (Val(dtProd.Rows(count).Item("Ord")) <> 0 Or _
                    Val(dtProd.Rows(count).Item("Supp")) <> 0) _
                  And (dtProd.Rows(count).Item("Status") <> "DTS" And dtProd.Rows(count).Item("Status") <> "X") Then
                    ' A row counts only when Ord or Supp is non-zero and its status is neither DTS
                    ' nor X. Skipped rows are not written, and if they were on the old slip they
                    ' stay at BatchNo 0 and are deleted later.
                    ItemsTotal = ItemsTotal + 1
                    'Rem       ***********************************************
                    'Rem       * Add a new record                             *
                    'Rem       ***********************************************
                    If Val(dtProd.Rows(count).Item("UID")) = 0 Then
                        ' Zero line item UID adds a new line
                        If AddNewRec(rstStkTrans) = False Then
                            Throw New Exception("Error-AddNew " + rstStkTrans.Name + "-" + errorMessage)
                        End If
                    Else
                        ' A non-zero UID must match an existing line; otherwise the exception
                        ' rolls back the whole order, header included.
                        rstStkTrans.Seek("=", Val(dtProd.Rows(count).Item("UID")))
                        If rstStkTrans.NoMatch Then
                            Throw New Exception("Error - No Matching Packing Slip UID - " + Trim(CStr(Val(dtProd.Rows(count).Item("UID")))))
                        End If
                        ' With suppressLogFile set, the matched line must also be a CO line for
                        ' the same part and customer code, or the order is rejected.
                        If suppressLogFile Then
                            If Trim(CStr(rstStkTrans.Fields("TrnType").Value & "")) <> "CO" Or
                                Trim(CStr(rstStkTrans.Fields("Part").Value & "")) <> Trim(SPItemPart) Or
                                Trim(CStr(rstStkTrans.Fields("Reference").Value & "")) <> Trim(tempRef) Then
                                Throw New Exception("!Error - No Matching Packing Slip UID - " + Trim(CStr(Val(dtProd.Rows(count).Item("UID")))))
                            End If
                        End If

                        If EditRec(rstStkTrans) = False Then
                            Throw New Exception("Error-EditRec " + rstStkTrans.Name + "-" + errorMessage)
                        End If
                    End If
                    If dtCust.Rows(0).Item("OrderNo") > "" Then rstStkTrans.Fields("OrderNo").Value = dtCust.Rows(0).Item("OrderNo")
                    rstStkTrans.Fields("Reference").Value = tempRef
                    rstStkTrans.Fields("Source").Value = "ONLINE"
                    rstStkTrans.Fields("Status").Value = Left(Status, 1)
                    rstStkTrans.Fields("lne").Value = count + 1
                    rstStkTrans.Fields("Part").Value = SPItemPart

                    rstStkTrans.Fields("Ord").Value = Val(dtProd.Rows(count).Item("Ord"))
                    rstStkTrans.Fields("Supp").Value = Val(dtProd.Rows(count).Item("Supp"))
                    ' The "#" comparison skips blank values and a bare "#", so an existing
                    ' description or part reference is kept.
                    If dtProd.Rows(count).Item("Description") > "#" Then rstStkTrans.Fields("Desc").Value = Left(CStr(dtProd.Rows(count).Item("Description")), rstStkTrans.Fields("Desc").Size)
                    If dtProd.Rows(count).Item("RefPart") > "#" Then rstStkTrans.Fields("AltPart").Value = Left(CStr(dtProd.Rows(count).Item("RefPart")), rstStkTrans.Fields("AltPart").Size)
                    If dtProd.Rows(count).Item("RefPart") > "#" Then rstStkTrans.Fields("SuppPart").Value = Left(CStr(dtProd.Rows(count).Item("RefPart")), rstStkTrans.Fields("SuppPart").Size)

                    rstStkTrans.Fields("Price").Value = Val(dtProd.Rows(count).Item("Price"))
                    rstStkTrans.Fields("RefPrice").Value = Val(dtProd.Rows(count).Item("RefPrice"))
                    ' Nett is priced on the supplied quantity, not the ordered one; a line with
                    ' Ord 5 and Supp 0 has Nett 0.
                    rstStkTrans.Fields("Nett").Value = Val(dtProd.Rows(count).Item("Supp")) * _
                                                        Val(dtProd.Rows(count).Item("Price"))
                    If Trim(CStr(dtProd.Rows(count).Item("Disc") & "")) > "0" Then rstStkTrans.Fields("Disc").Value = Trim(CStr(dtProd.Rows(count).Item("Disc") & ""))

                    ' tempRefPrice is the tax rate for this line; it starts at the standard rate
                    ' and is switched to the freight rate for tax code F.
                    tempRefPrice = GSTAdj


                    ' Tax-exclusive prices: at 10% a Price of 20 gives TaxPrice 22 and PreTaxPrice
                    ' 20, and a Nett of 40 adds 40 to the subtotal and 4 to the tax.
                    If rstPBSInfo.Fields("GSTIncPrice").Value = False Then
                        rstStkTrans.Fields("TaxPrice").Value = Val(dtProd.Rows(count).Item("Price")) * ((100 + GSTAdj) / 100)
                        rstStkTrans.Fields("PreTaxPrice").Value = Val(dtProd.Rows(count).Item("Price"))
                        PriceBaseA = CDbl(rstStkTrans.Fields("Nett").Value)
                        ' ------------------------------'

                        CurSubTotal = CurSubTotal + Val(rstStkTrans.Fields("Nett").Value & "")
                        CurGST = CurGST + (rstStkTrans.Fields("Nett").Value * tempRefPrice) / 100
                    Else
                        ' Tax-inclusive prices: at 10% a Price of 22 gives PreTaxPrice 20, and a
                        ' Nett of 44 adds 40 to the subtotal and 4 to the tax. PriceBaseA is
                        ' always the ex-tax nett used for the tax-code buckets.
                        rstStkTrans.Fields("TaxPrice").Value = Val(dtProd.Rows(count).Item("Price"))
                        rstStkTrans.Fields("PreTaxPrice").Value = Val(dtProd.Rows(count).Item("Price")) / ((100 + GSTAdj) / 100)
                        PriceBaseA = rstStkTrans.Fields("Nett").Value / ((100 + GSTAdj) / 100)

                        CurSubTotal = CurSubTotal + rstStkTrans.Fields("Nett").Value / ((100 + GSTAdj) / 100)
                        CurGST = CurGST + ((rstStkTrans.Fields("Nett").Value / ((100 + tempRefPrice) / 100)) _
                            * tempRefPrice) / 100
                    End If
                    rstStkTrans.Fields("DueDate").Value = tempDueDate
                    rstStkTrans.Fields("ShipDate").Value = tempDueDate
                    rstStkTrans.Fields("BatchNo").Value = Trim(Str(BatchNo))
                    ' G is the default tax code, replaced by the product's own code when it has
                    ' one; the line keeps G when the product is not found.
                    rstStkTrans.Fields("TaxCode").Value = "G"
                    If SPItemPart > "" Then
                        rstProduct.Seek("=", SPItemPart)
                        If rstProduct.NoMatch = False Then
                            If Trim(CStr(rstProduct.Fields("TaxCode").Value & "")) > "" Then rstStkTrans.Fields("TaxCode").Value = Trim(CStr(rstProduct.Fields("TaxCode").Value & ""))
                            ' For code F the tax already added at the standard rate is swapped for
                            ' tax at TaxRateF. Example, exclusive: Nett 100, standard rate 10,
                            ' TaxRateF 0 adds 10 earlier and then 0 - 10, so the line adds no tax.
                            If Trim(CStr(rstStkTrans.Fields("TaxCode").Value & "")) = "F" Then
                                ' Freight tax code uses the freight tax rate
                                tempRefPrice = CSng(Val(rstPBSInfo.Fields("TaxRateF").Value & ""))
                                CurGST = CurGST + LineTaxAmount(Val(rstStkTrans.Fields("Nett").Value & ""), tempRefPrice, GSTCode <> 0) - LineTaxAmount(Val(rstStkTrans.Fields("Nett").Value & ""), GSTAdj, GSTCode <> 0)
                            End If
                            ' Cost is the product's average cost. Location starts from the product
                            ' and is replaced by a non-blank area location.
                            rstStkTrans.Fields("Cost").Value = Val(rstProduct.Fields("AveCost").Value & "")
                            If Trim(CStr(rstProduct.Fields("Location").Value & "")) > "" Then rstStkTrans.Fields("Location").Value = Left(Trim(CStr(rstProduct.Fields("Location").Value & "")), rstStkTrans.Fields("Location").Size)
                            If LoanCSGN > "" Then
                                If Trim(tempArea) = "" Then tempArea = LoanCSGN
                                rstProdCSGN.Seek("=", SPItemPart, tempArea)
                                If rstProdCSGN.NoMatch = False Then
                                    ' When the area is the consignment warehouse and its location
                                    ' is "TBA", the product's location replaces it again, so "TBA"
                                    ' never reaches the line while the product has a location.
                                    If Trim(CStr(rstProdCSGN.Fields("Location").Value & "")) > "" Then rstStkTrans.Fields("Location").Value = Left(Trim(CStr(rstProdCSGN.Fields("Location").Value & "")), rstStkTrans.Fields("Location").Size)
                                    ' Blank aisle defaults to the product database value
                                    If (tempArea = LoanCSGN) And
                                    (Trim(CStr(rstProdCSGN.Fields("Location").Value & "")) = "" Or
                                    Trim(CStr(rstProdCSGN.Fields("Location").Value & "")) = "TBA") Then
                                        If Trim(CStr(rstProduct.Fields("Location").Value & "")) > "" Then rstStkTrans.Fields("Location").Value = Left(Trim(CStr(rstProduct.Fields("Location").Value & "")), rstStkTrans.Fields("Location").Size)
                                    End If

                                End If
                            End If
                            ' Weight times supplied quantity is added to the order weight and also
                            ' stored on the line in DutyRate.
                            WeightTotal = WeightTotal + Val(rstProduct.Fields("Weight").Value & "") * Val(dtProd.Rows(count).Item("Supp"))
                            rstStkTrans.Fields("DutyRate").Value = Val(rstProduct.Fields("Weight").Value & "") * Val(dtProd.Rows(count).Item("Supp"))
                            If Trim(CStr(rstProduct.Fields("GrpCode").Value & "")) > "" Then rstStkTrans.Fields("GrpCode").Value = Left(CStr(rstProduct.Fields("GrpCode").Value & ""), rstStkTrans.Fields("GrpCode").Size)
                            If Trim(CStr(rstProduct.Fields("SubGroup").Value & "")) > "" Then rstStkTrans.Fields("SubGroup").Value = Left(CStr(rstProduct.Fields("SubGroup").Value & ""), rstStkTrans.Fields("SubGroup").Size)
                            ' Exclusive example: Supp 2, Price 20, Cost 15, rate 10 gives Nett 40,
                            ' SalesTax 4 and Profit 10.
                            If GSTCode = 0 Then
                                rstStkTrans.Fields("SalesTax").Value = (rstStkTrans.Fields("Nett").Value * tempRefPrice) / 100
                                rstStkTrans.Fields("Profit").Value = rstStkTrans.Fields("Supp").Value * (rstStkTrans.Fields("Price").Value - rstStkTrans.Fields("Cost").Value)
                            Else
                                ' Price including GST
                                rstStkTrans.Fields("SalesTax").Value = ((rstStkTrans.Fields("Nett").Value / ((100 + tempRefPrice) / 100)) _
                                    * tempRefPrice) / 100
                                ' Inclusive example: Supp 2, Price 22, Cost 15, rate 10 gives Nett
                                ' 44, SalesTax 4, and Profit 2 x 7 - 4 = 10.
                                rstStkTrans.Fields("Profit").Value = rstStkTrans.Fields("Supp").Value * (rstStkTrans.Fields("Price").Value - rstStkTrans.Fields("Cost").Value) - rstStkTrans.Fields("SalesTax").Value
                            End If
                            ' The line's supplied quantity and value are added back to the
                            ' product, mirroring the earlier reversal; continuing that example,
                            ' CustOrdQty 6 plus a new Supp of 5 gives 11.
                            If EditRec(rstProduct) = False Then
                                Throw New Exception("Error-Edi " + rstProduct.Name + "-" + errorMessage)
                            End If
                            rstProduct.Fields("CustOrdQty").Value = CDbl(Val(rstProduct.Fields("CustOrdQty").Value & "")) + CDbl(Val(rstStkTrans.Fields("supp").Value & ""))
                            rstProduct.Fields("CustOrdVal").Value = Val(rstProduct.Fields("CustOrdVal").Value & "") + _
                                        Val(rstStkTrans.Fields("Supp").Value & "") * _
                                        Val(rstStkTrans.Fields("Price").Value & "")
                            rstProduct.Fields("LocalQty").Value =
                                calcLocalQty(SPItemPart, rstProduct, rstControlInfo, rstProdCSGN) - Val(rstProduct.Fields("CustOrdQty").Value & "")
                            rstProduct.Fields("LocalVal").Value = Val(rstProduct.Fields("InStkQty").Value & "") _
                                                                    * Val(rstProduct.Fields("AveCost").Value & "")
                            ' The line records the product's available quantity after this line's
                            ' commitment has been taken off.
                            rstStkTrans.Fields("InStkQty").Value = Val(rstProduct.Fields("LocalQty").Value & "")

                            ' ----------------------------------------------------
                            If UpdateRec(rstProduct) = False Then
                                Throw New Exception("Error-Update " + rstProduct.Name + "-" + errorMessage)
                            End If
                            'Update Area Record
                            If LoanCSGN > "" Then
                                ' The area record gets the same addition as the product, and it is
                                ' created with costs seeded from the product if missing.
                                If Trim(tempArea) = "" Then tempArea = LoanCSGN
                                rstProdCSGN.Seek("=", SPItemPart, tempArea)
                                If Not rstProdCSGN.NoMatch Then
                                    If EditRec(rstProdCSGN) = False Then
                                        Throw New Exception("Error-Edit " + rstProdCSGN.Name + "-" + errorMessage)
                                    End If

                                Else
                                    If AddNewRec(rstProdCSGN) = False Then
                                        Throw New Exception("Error-AddNew " + rstProdCSGN.Name + "-" + errorMessage)
                                    End If
                                    rstProdCSGN.Fields("Part").Value = SPItemPart
                                    rstProdCSGN.Fields("Area").Value = tempArea
                                End If

                                If Val(rstProdCSGN.Fields("AveCost").Value & "") = 0 And Val(rstProduct.Fields("AveCost").Value & "") > 0 Then
                                    rstProdCSGN.Fields("AveCost").Value = Val(rstProduct.Fields("AveCost").Value & "")
                                End If

                                If Val(rstProdCSGN.Fields("LastCost").Value & "") = 0 And Val(rstProduct.Fields("LastCost").Value & "") > 0 Then
                                    rstProdCSGN.Fields("LastCost").Value = Val(rstProduct.Fields("LastCost").Value & "")
                                End If

                                rstProdCSGN.Fields("CustOrdQty").Value = CDbl(Val(rstProdCSGN.Fields("CustOrdQty").Value & "")) + CDbl(Val(rstStkTrans.Fields("supp").Value & ""))
                                rstProdCSGN.Fields("CustOrdVal").Value = Val(rstProdCSGN.Fields("CustOrdVal").Value & "") + _
                                           Val(rstStkTrans.Fields("Supp").Value & "") * _
                                           Val(rstStkTrans.Fields("Price").Value & "")
                                rstProdCSGN.Fields("LocalQty").Value = Val(rstProdCSGN.Fields("InStkQty").Value & "") - Val(rstProdCSGN.Fields("CustOrdQty").Value & "")
                                rstProdCSGN.Fields("LocalVal").Value = Val(rstProdCSGN.Fields("InStkQty").Value & "") * Val(rstProdCSGN.Fields("AveCost").Value & "")

                                If UpdateRec(rstProdCSGN) = False Then
                                    Throw New Exception("Error-Update" + rstProdCSGN.Name + "-" + errorMessage)
                                End If
                            End If
                        End If
                    End If
                    ' Switch added for FOC tracking
                    Dim ACode As String = Trim(CStr(rstStkTrans.Fields("TaxCode").Value))
                    ' Codes sorting outside "A" to "H" fall back to G, e.g. "Z" is counted under
                    ' TaxG.
                    If ACode < "A" Or ACode > "H" Then ACode = "G"
                    Select Case ACode
                        ' PriceBaseA is added even when the product was not found, so every kept
                        ' line lands in exactly one bucket and in the parts total.
                        Case "A" : CurA = CurA + PriceBaseA
                        Case "B" : CurB = CurB + PriceBaseA
                        Case "C" : CurC = CurC + PriceBaseA
                        Case "D" : CurD = CurD + PriceBaseA
                        Case "E" : CurE = CurE + PriceBaseA
                        Case "F" : CurF = CurF + PriceBaseA
                        Case "G" : CurG = CurG + PriceBaseA
                        Case "H" : CurH = CurH + PriceBaseA
                    End Select

                    CurPartsTotal = CurPartsTotal + PriceBaseA
                    rstStkTrans.Fields("PartsLabour").Value = "P"
                    CurPartsProfit = CurPartsProfit + Val(rstStkTrans.Fields("Profit").Value & "")

                    ' Setting the ID and slip on every line is what ties new and rewritten lines
                    ' to the header ID.
                    rstStkTrans.Fields("ID").Value = "CO" + Trim(Str(TempRec))
                    rstStkTrans.Fields("PackSlip").Value = Trim(Str(TempRec))
                    rstStkTrans.Fields("TrnType").Value = "CO"
                    ' Only the hour of posting is kept on the line; the header carries the full
                    ' timestamp in PbsTime.
                    rstStkTrans.Fields("Hour").Value = Hour(Now)

                    If Trim(CStr(dtCust.Rows(0).Item("UserID"))) > "" Then rstStkTrans.Fields("UserID").Value = Left(CStr(dtCust.Rows(0).Item("UserID")), rstStkTrans.Fields("UserID").Size)
                    If Trim(CStr(dtCust.Rows(0).Item("SalesMan"))) > "" Then rstStkTrans.Fields("Salesman").Value = Left(CStr(dtCust.Rows(0).Item("Salesman")), 10)
                    rstStkTrans.Fields("EnteredFrom").Value = "CO"
                    If dtCust.Rows(0).Item("Area") > "" Then rstStkTrans.Fields("FromArea").Value = Left(CStr(dtCust.Rows(0).Item("Area")), rstStkTrans.Fields("FromArea").Size)
                    ' ---------------- 
                    If UpdateRec(rstStkTrans) = False Then
                        Throw New Exception("Error-Update " + rstStkTrans.Name + "-" + errorMessage)
                    End If

                    ' An existing COInv record is edited only when the line UID and the header
                    ' slip are both non-zero and both the StkTrans line and the COInv record
                    ' (customer, slip, part) are found; in every other case a new record is added.
                    If Val(dtProd.Rows(count).Item("UID")) > 0 And Val(dtCust.Rows(0).Item("PackSlip")) > 0 Then
                        rstInvTrans.Seek("=", Val(dtProd.Rows(count).Item("UID")))
                        ' This Seek uses the raw trimmed part, which still holds any "&nbsp;" and
                        ' is not cut to 20 characters, unlike the part stored on StkTrans.
                        rstCOInv.Seek("=", tempRef, Trim(Str(TempRec)), Trim(dtProd.Rows(count).Item("Part") & ""))
                        If rstInvTrans.NoMatch Or rstCOInv.NoMatch Then
                            If AddNewRec(rstCOInv) = False Then Throw New Exception("Error-AddNew " + rstCOInv.Name + "-" + errorMessage)
                        Else
                            If EditRec(rstCOInv) = False Then Throw New Exception("Error-Edit " + rstCOInv.Name + "-" + errorMessage)
                        End If
                    Else
                        If AddNewRec(rstCOInv) = False Then Throw New Exception("Error-AddNew " + rstCOInv.Name + "-" + errorMessage)
                    End If

                    If dtCust.Rows(0).Item("CustCode") > "" Then rstCOInv.Fields("CustCode").Value = dtCust.Rows(0).Item("CustCode")
                    rstCOInv.Fields("PackSlip").Value = Trim(Str(TempRec))
                    If dtCust.Rows(0).Item("OrderNo") > "" Then rstCOInv.Fields("OrderNumber").Value = Left(CStr(dtCust.Rows(0).Item("OrderNo")), rstCOInv.Fields("OrderNumber").Size)
                    If dtProd.Rows(count).Item("Part") > "" Then rstCOInv.Fields("Part").Value = Trim(CStr(dtProd.Rows(count).Item("Part")))
                    ' "*" is appended before cutting to the field size, so a description that
                    ' fills the field loses the marker.
                    If dtProd.Rows(count).Item("Description") > "" Then rstCOInv.Fields("Description").Value = Left(Trim(CStr(dtProd.Rows(count).Item("Description"))) + "*", rstCOInv.Fields("Description").Size)
                    If Trim(CStr(dtProd.Rows(count).Item("RefPart"))) > "" Then rstCOInv.Fields("CustomerPart").Value = Left(Trim(CStr(dtProd.Rows(count).Item("RefPart"))), rstCOInv.Fields("CustomerPart").Size)
                    rstCOInv.Fields("DateOrdered").Value = tempDueDate
                    rstCOInv.Fields("QtyOrdered").Value = Val(dtProd.Rows(count).Item("Supp") & "")
                    rstCOInv.Fields("PriceOrdered").Value = Val(dtProd.Rows(count).Item("Price") & "")
                    ' COInv's Lne is the zero-based row index, one less than the lne stored on the
                    ' StkTrans line.
                    rstCOInv.Fields("Lne").Value = count
                    ' Status holds up to nine characters of the user ID followed by "*".
                    rstCOInv.Fields("Status").Value = Trim(Left(CStr(dtCust.Rows(0).Item("UserID")), 9)) + "*"
                    If UpdateRec(rstCOInv) = False Then Throw New Exception("Error-Update " + rstCOInv.Name + "-" + errorMessage)

                End If
            Next count

            ' Freight tax is added only when freight is positive, using the standard rate.
            Dim tempFreight As Double
            ' Work out GST on freight

            tempFreight = 0
            ' Exclusive example: freight 10 at 10% adds 1 to the tax and stays 10.
            If CurFreight > 0 Then
                If rstPBSInfo.Fields("GSTIncPrice").Value = False Then
                    tempFreight = CurFreight * GSTAdj / 100
                    CurGST = CurGST + tempFreight
                Else
                    ' Inclusive example: freight 11 at 10% adds 1 to the tax and is reduced to 10,
                    ' so the header always stores freight ex tax.
                    tempFreight = CurFreight / ((100 + GSTAdj) / 100) * GSTAdj / 100
                    CurFreight = CurFreight - tempFreight
                    CurGST = CurGST + tempFreight
                End If
            End If
            ' Example: subtotal 40, tax 4 on lines plus 1 on freight, freight 10 gives a Total of
            ' 55.
            CurTotal = CurSubTotal + CurGST + CurFreight

            If Val(tempPackSlip) > 0 Then

                ' After the loop, old lines still at BatchNo 0 are those not sent again and are
                ' deleted. This only separates them from rewritten lines while the slip's batch
                ' number is non-zero.
                logText = "Select * from Stktrans where  ID='CO" & Replace(Trim(tempPackSlip), "'", "''") & "' and BatchNo=0 "
                rstPBOCheck = dbsPBO.OpenRecordset(logText)
                If rstPBOCheck.RecordCount > 0 Then

                    rstPBOCheck.MoveFirst()

                    While Not rstPBOCheck.EOF
                        DeleteRec(rstPBOCheck)
                        rstPBOCheck.MoveNext()
                    End While

                End If
                rstPBOCheck.Close()
                rstPBOCheck = Nothing
            End If

            ' Period and year come from the control record at posting time, not from the order
            ' date.
            rstPBSTrans.Fields("Period").Value = Val(rstControlInfo.Fields("PeriodNo").Value & "")
            rstPBSTrans.Fields("Year").Value = Val(rstControlInfo.Fields("YearNo").Value & "")
            rstPBSTrans.Fields("EnteredFrom").Value = "CO"
            ' Each tax bucket holds the ex-tax nett of lines with that code; freight is not
            ' included in any bucket.
            rstPBSTrans.Fields("TaxA").Value = CurA
            rstPBSTrans.Fields("TaxB").Value = CurB
            rstPBSTrans.Fields("TaxC").Value = CurC
            rstPBSTrans.Fields("TaxD").Value = CurD
            rstPBSTrans.Fields("TaxE").Value = CurE
            rstPBSTrans.Fields("TaxF").Value = CurF
            rstPBSTrans.Fields("TaxG").Value = CurG
            rstPBSTrans.Fields("TaxH").Value = CurH
            rstPBSTrans.Fields("Parts").Value = CurPartsTotal
            rstPBSTrans.Fields("Items").Value = ItemsTotal
            rstPBSTrans.Fields("Profit").Value = CurPartsProfit
            rstPBSTrans.Fields("SubTotal").Value = CurSubTotal
            ' COGS is derived as subtotal minus profit, e.g. 40 - 10 = 30.
            rstPBSTrans.Fields("COGS").Value = CurSubTotal - CurPartsProfit

            rstPBSTrans.Fields("Freight").Value = CurFreight
            rstPBSTrans.Fields("Weight").Value = WeightTotal
            rstPBSTrans.Fields("GST").Value = CurGST
            rstPBSTrans.Fields("SalesTax").Value = CurGST
            rstPBSTrans.Fields("Total").Value = CurTotal
            rstPBSTrans.Fields("Paid").Value = Val(dtCust.Rows(0).Item("Paid"))
            rstPBSTrans.Fields("Tendered").Value = Val(dtCust.Rows(0).Item("Tendered"))
            rstPBSTrans.Fields("Change").Value = Val(dtCust.Rows(0).Item("Change"))
            ' Unpaid is the stored Total minus the input Paid amount, so an overpayment gives a
            ' negative value.
            rstPBSTrans.Fields("Unpaid").Value = rstPBSTrans.Fields("Total").Value - _
                                                rstPBSTrans.Fields("Paid").Value

            If dtCust.Rows(0).Item("InvoicedBy") > "" Then rstPBSTrans.Fields("InvoicedBy").Value = Left(CStr(dtCust.Rows(0).Item("InvoicedBy")), rstPBSTrans.Fields("InvoicedBy").Size)
            If dtCust.Rows(0).Item("PackedBy") > "" Then rstPBSTrans.Fields("PackedBy").Value = Left(CStr(dtCust.Rows(0).Item("PackedBy")), rstPBSTrans.Fields("PackedBy").Size)
            If dtCust.Rows(0).Item("CheckedBy") > "" Then rstPBSTrans.Fields("CheckedBy").Value = Left(CStr(dtCust.Rows(0).Item("CheckedBy")), rstPBSTrans.Fields("CheckedBy").Size)

            If dtCust.Rows(0).Item("GLCode") > "" Then rstPBSTrans.Fields("GLCode").Value = dtCust.Rows(0).Item("GLCode")
            If dtCust.Rows(0).Item("DeptCode") > "" Then rstPBSTrans.Fields("DeptCode").Value = dtCust.Rows(0).Item("DeptCode")
            If dtCust.Rows(0).Item("PayDays") > "" Then rstPBSTrans.Fields("PayDays").Value = dtCust.Rows(0).Item("PayDays")

            ' PayDate is set only when the input is a valid date.
            If IsDate(dtCust.Rows(0).Item("PayDate")) Then rstPBSTrans.Fields("PayDate").Value = dtCust.Rows(0).Item("PayDate")

            ' Commission and cash discount values are copied only when positive, so a zero input
            ' leaves the existing values on a rewritten slip.
            If Val(dtCust.Rows(0).Item("CommRate")) > 0 Then rstPBSTrans.Fields("CommRate").Value = dtCust.Rows(0).Item("CommRate")
            If Val(dtCust.Rows(0).Item("CommAmount")) > 0 Then rstPBSTrans.Fields("CommAmount").Value = dtCust.Rows(0).Item("CommAmount")
            If Val(dtCust.Rows(0).Item("CashDiscRate")) > 0 Then rstPBSTrans.Fields("CashDiscRate").Value = dtCust.Rows(0).Item("CashDiscRate")
            If Val(dtCust.Rows(0).Item("CashDiscAmount")) > 0 Then rstPBSTrans.Fields("CashDiscAmount").Value = dtCust.Rows(0).Item("CashDiscAmount")

            ' The header is saved only after all lines, so its totals cover every line written on
            ' this call.
            If UpdateRec(rstPBSTrans) = False Then
                Throw New Exception("Error-Update " + rstPBSTrans.Name + "-" + errorMessage)
            End If

            If EditRec(rstCOInfo) = False Then Throw New Exception("Error-Edit " + rstCOInfo.Name + "-" + errorMessage)
            ' With no UID supplied, the stored LastPostingUID is incremented and used. A supplied
            ' UID only raises the counter: stored 500 with 480 supplied stays 500, while 520 sets
            ' it to 520.
            If _postingUID = 0 Then
                ' need to treat as the WAN version used to (this applies to posting packingslip into PBS.pbstrid which is joined to PBO.PBSTRANS.UNIQUEID
                rstCOInfo.Fields("LastPostingUID").Value = Val(rstCOInfo.Fields("LastPostingUID").Value & "") + 1
                _postingUID = rstCOInfo.Fields("LastPostingUID").Value
            Else
                If _postingUID > Val(rstCOInfo.Fields("LastPostingUID").Value & "") Then rstCOInfo.Fields("LastPostingUID").Value = _postingUID
            End If
            If UpdateRec(rstCOInfo) = False Then Throw New Exception("Error-Update " + rstCOInfo.Name + "-" + errorMessage)

            ' After commit, errYN 0 means the Catch will not roll back, so an exception while
            ' closing or logging returns an "!" message even though the order is saved.
            DBEngine.CommitTrans()
            errYN = 0

            ' The recordsets and both databases are closed here on the success path; the two
            ' failure paths close them in their own blocks.
            rstPBSInfo.Close()
            rstCOInfo.Close()
            rstControlInfo.Close()
            rstDebtor.Close()
            rstProduct.Close()
            rstPBSTrans.Close()
            rstStkTrans.Close()
            rstPbsGrph.Close()
            rstProdGrph.Close()
            rstProdCSGN.Close()
            rstCOInv.Close()
            rstInvTrans.Close()
            dbsPBS.Close()
            dbsPBO.Close()

            ' The UID is right-aligned in 10 characters and the slip ID left-aligned in 11, e.g.
            ' 57 and 1042 give "        57" and "CO1042     ", so log columns line up.
            logText = RSet(CStr(_postingUID), 10)
            caption = LSet("CO" & CStr(TempRec), 11)

            ' A log line is written only when dxTrn is non-empty, suppressLogFile is off and
            ' processingPBSPostLog is not set.
            If dxTrn > "" And Not suppressLogFile And Not processingPBSPostLog Then

                retryFlag = " "
                ' A "*" after the timestamp marks posts made while retryPost is set; otherwise the
                ' column is a space.
                If retryPost Then retryFlag = "*"

                ' Removing carriage returns and line feeds keeps each post on one log line.
                textStr = Now.ToString("dd/MM/yyyy HH:mm") & retryFlag & "POL " & logText & " " & caption & dxTrn.Replace(vbCr, "").Replace(vbLf, "")

                updatePBSPostLog(DBLocation, textStr)

            End If
            ' The plain slip number, with no "!" prefix, signals success to the caller.
            result = Trim(Str(TempRec))

        Catch ex As Exception
            ' The error is logged under the class and method name before any cleanup.
            PBS.LogError(Me.GetType.Name + " : " + Reflection.MethodBase.GetCurrentMethod.Name, ex.Message)

            ' Only an open transaction (errYN -1) is rolled back and closed here; after a commit
            ' or an earlier rollback this block is skipped.
            If errYN = -1 Then
                DBEngine.Rollback()
                rstPBSInfo.Close()
                rstCOInfo.Close()
                rstControlInfo.Close()
                rstDebtor.Close()
                rstProduct.Close()
                rstPBSTrans.Close()
                rstStkTrans.Close()
                rstPbsGrph.Close()
                rstProdGrph.Close()
                rstProdCSGN.Close()
                rstCOInv.Close()
                rstInvTrans.Close()
                ' The query recordsets are closed only if the error happened while they were open;
                ' both are set to Nothing after normal use.
                If rstCODetInfo IsNot Nothing Then rstCODetInfo.Close()
                If rstPBOCheck IsNot Nothing Then rstPBOCheck.Close()
                dbsPBS.Close()
                dbsPBO.Close()
            End If
            ' The "!" prefix marks failure, and the resolved database folder is appended to the
            ' message.
            result = "!" + ex.Message + "dbLocation=" + DBLocation

        End Try

        ' This path follows a customer or slip lookup failure that already rolled back inside the
        ' Try, so only the cleanup is left.
        If errYN = 1 Then
            rstPBSInfo.Close()
            rstCOInfo.Close()
            rstControlInfo.Close()
            rstDebtor.Close()
            rstProduct.Close()
            rstPBSTrans.Close()
            rstStkTrans.Close()
            rstPbsGrph.Close()
            rstProdGrph.Close()
            rstProdCSGN.Close()
            rstCOInv.Close()
            rstInvTrans.Close()
            dbsPBS.Close()
            dbsPBO.Close()
        End If

        Return result

    End Function

    ''' <summary>
    ''' Returns the tax for one amount at a percentage rate. It is used here to swap a freight-coded
    ''' line's tax from the standard rate to the freight rate.
    ''' </summary>
    Private Function LineTaxAmount(ByVal nett As Double, ByVal rate As Double, ByVal incPrice As Boolean) As Double
        ' Inclusive amounts have the tax extracted: nett 110 at 10% gives 110 / 1.1 x 0.1 = 10.
        If incPrice Then Return (nett / ((100 + rate) / 100)) * rate / 100
        ' Exclusive amounts have the tax added on top: nett 100 at 10% gives 10.
        Return nett * rate / 100
    End Function

End Class
