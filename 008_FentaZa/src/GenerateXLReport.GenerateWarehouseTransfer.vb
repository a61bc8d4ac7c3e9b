' Works out warehouse reorder/transfer figures and till payment totals on DataTables the caller
' has already loaded. Each function raises a Report_Progress event and reads the Info row, either
' from a local database through GetPBSData or from a server through GetServerData. It then writes
' derived values into the table's "formula_" columns. Neither function throws to its caller: on
' any exception, the table's TableName becomes "!" plus the message, so the caller must check for
' that prefix. Option Compare Text makes every VB string comparison below case-insensitive.
Option Compare Text

Imports GemBox.Spreadsheet


Partial Public Class GenerateXLReport





    ''' <summary>
    ''' Fills transit, weekly-average, cover, suggested-order and available-stock columns on each
    ''' dtProduct row and adds to the shared ColTotalsValue1/2 arrays. When positive-only is set, it
    ''' returns a filtered copy of the table instead of the table passed in.
    ''' </summary>
    Public Function GenerateWarehouseTransfer(ByVal dbLocation As String, ByVal dtProduct As DataTable, ByVal serverIP As String, ByVal rptextraOPtions As String) As DataTable
        Dim b4Part As String

        Dim H As Integer = 1000

        Try
            ' Reports the start of the run to listeners through the shared Args object before any
            ' data is read.
            Args.Data = ""
            Args.DataFunction = "Generating Warehouse Reorder/Transfer ..."
            Args.DataDuration = 0.0#
            Args.DataSuccess = True
            Args.FormName = ""
            RaiseEvent Report_Progress("FentaZa", Args)

            Dim strsql As String
            Dim LocInfo As DataTable
            Dim LocTransit As DataTable
            Dim I As Integer

            Dim pbsInfo As DataView


            Dim ROFactor As Single
            Dim AveragePeriod As Single
            Dim averageWeeks As Single
            Dim factorWeeks As Single
            Dim suggestedOrds As Single

            Dim availableStock As Single
            Dim MOQfactor As Single
            Dim prodTotalQty As Single
            Dim prodTotalTransitQty As Single
            Dim availStock As Single
            Dim prodTotalVol As Single
            Dim groupTotalQty As Single
            Dim groupTotalVol As Single
            Dim weeksCover As Single
            Dim sngWork As Single
            Dim strWork As String
            Dim K As Integer
            Dim DF As Boolean
            Dim iArray() As String
            Dim tArray() As String
            Dim iName As String
            Dim iValue As String
            Dim rowProd As DataRow
            Dim J As Integer
            Dim J1 As Integer
            Dim transitArea As String
            Dim productTransit() As DataRow
            Dim dvProduct As DataView


            Dim rowordered As DataRow

            ' Reads the reorder factor, averaging period and CategoryAve (used as the MOQ factor)
            ' from the joined tables; only the first row is used.
            strsql = "Select Name, PbsDate,ROFactor,AveragingPeriod,PbsInfo.CategoryAve as MOQFactor " &
                     "from Info,PbsInfo,Businfo"

            LocInfo = Nothing
            ' An empty serverIP means the database at dbLocation is read directly; otherwise the
            ' same SQL is sent to the server as a request string.
            If serverIP = "" Then
                LocInfo = NetObj.GetPBSData(strsql, "Info", dbLocation, "", 0, False, "", "", False, "").Tables(0)
            Else
                strWork = "f=getpbsdatadx&sql=" & strsql & "&lcn=" & dbLocation &
                          "&db=pbs.mdb&maxrec=0&typData=true&serverIP=&pagefield=&ownerlock=false"
                LocInfo = NetObj.GetServerData(serverIP, strWork).Tables(0)
            End If
            ' The ArgumentException goes to the Catch below, so the caller sees "!Info Data not
            ' found..." as the table name.
            If LocInfo.Rows.Count = 0 Then
                Throw New ArgumentException("Info Data not found...")
            End If

            ROFactor = LocInfo.Rows(0).Item("ROfactor")
            AveragePeriod = LocInfo.Rows(0).Item("AveragingPeriod")
            ' Appending "" lets Val turn a null into 0, and a zero factor falls back to 12.
            MOQfactor = Val(LocInfo.Rows(0).Item("MOQFactor") & "")
            If MOQfactor = 0.0# Then
                MOQfactor = 12.0#
            End If

            sngWork = 0.0#
            averageWeeks = 0.0#
            factorWeeks = 0.0#
            availableStock = 0.0#
            prodTotalVol = 0.0#
            suggestedOrds = 0.0#
            weeksCover = 0.0#
            prodTotalQty = 0.0#
            prodTotalTransitQty = 0.0#
            availStock = 0.0#
            DF = False
            transitArea = ""
            Dim outStockList As New List(Of String)


            ' The options arrive as comma-separated "name=value" pairs that override the stored
            ' settings, e.g. "cboRODisplayMths=6,txtROFactor=2" gives AveragePeriod 6 and ROFactor
            ' 2. Every item must contain "=", or reading iArray(1) throws into the Catch.
            tArray = rptextraOPtions.Split(",")
            For K = 0 To tArray.Length - 1
                iArray = tArray(K).Split("=")
                iName = iArray(0)
                iValue = iArray(1)

                If iName = "cboRODisplayMths" Then
                    AveragePeriod = Val(iValue)
                End If
                If iName = "txtROFactor" Then
                    ROFactor = Val(iValue)
                End If
                If iName = "chkROPosQtyOnly" Then
                    DF = CBool(iValue)
                End If
                If iName = "cboPosQtyArea" Then
                    transitArea = iValue
                End If
            Next

            ' Builds the settings caption, e.g. "Ave Months:6 RO Factor:2 Positive Only for Area
            ' N".
            rptTextOptions = ""
            rptTextOptions = rptTextOptions & "Ave Months:" & AveragePeriod
            rptTextOptions = rptTextOptions & " RO Factor:" & ROFactor
            If NetObj.fnTrue(DF) = True Then
                rptTextOptions = rptTextOptions & " Positive Only"
            End If
            If transitArea > "" Then
                rptTextOptions = rptTextOptions & " for Area " & transitArea
            End If

            ' Loads the in-transit transfers (IDs matching 'BT*', status 'T'), giving the quantity
            ' in Supp per part and destination area.
            strsql = "Select Part,ToArea, Supp from Stktrans where ID like 'BT*' and Status='T' order by Part,ToArea"

            If serverIP = "" Then
                LocTransit = NetObj.GetPBSData(strsql, "Info", dbLocation, "", 0, False, "", "", False, "").Tables(0)
            Else
                strWork = "f=getpbsdatadx&sql=" & strsql & "&lcn=" & dbLocation &
                          "&db=pbs.mdb&maxrec=0&typData=True&serverIP=&pagefield=&ownerlock=False"
                LocTransit = NetObj.GetServerData(serverIP, strWork).Tables(0)
            End If

            ' The transit rows are wrapped in one view that the product loop re-filters for each
            ' product.
            pbsInfo = New DataView
            pbsInfo.Table = LocTransit


            strWork = ""
            b4Part = ""

            averageWeeks = 0.0#
            factorWeeks = 0.0#
            availableStock = 0.0#
            prodTotalVol = 0.0#
            suggestedOrds = 0.0#
            weeksCover = 0.0#
            groupTotalQty = 0.0#
            groupTotalVol = 0.0#


            For I = 0 To dtProduct.Rows.Count - 1
                rowProd = dtProduct.Rows(I)

                ' dvProduct is the same view object as pbsInfo, so setting RowFilter replaces the
                ' previous product's filter. Quotes are doubled so that part or area text
                ' containing apostrophes stays a valid filter literal.
                dvProduct = pbsInfo
                dvProduct.RowFilter = "part = '" & xTrim((rowProd("productpart"))).Replace("'", "''") &
                                          "' and ToArea='" & xTrim((rowProd("prodcsgnarea"))).Replace("'", "''") & "'"
                If dvProduct.Count > 0 Then
                    ' Each matching transfer adds its Supp to the transit quantity and takes it
                    ' off the supplier-ordered quantity, floored at zero. For example, with
                    ' ordered 5 and transfers of 3 and 4, transit becomes 7 and ordered goes 5,
                    ' then 2, then -2, which is clamped to 0.
                    For J = 0 To dvProduct.Count - 1
                        rowProd("formula_transitqty") = Val(rowProd("formula_transitqty") & "") +
                                                        Val(dvProduct(J)("Supp") & "")
                        rowProd("prodcsgnsuppordqty") = Val(rowProd("prodcsgnsuppordqty") & "") -
                                                        Val(dvProduct(J)("Supp") & "")
                        If Val(rowProd("prodcsgnsuppordqty") & "") < 0.0# Then
                            rowProd("prodcsgnsuppordqty") = 0
                        End If
                    Next
                End If

                sngWork = 0.0#


                ' Only periods of 3, 6, 9 or 12 pick an average column; any other period leaves
                ' sngWork at 0, so every figure below is based on zero demand.
                If AveragePeriod = 3.0# Then
                    sngWork = Val(rowProd("ProdCsgnAve3Month") & "")
                End If
                If AveragePeriod = 6.0# Then
                    sngWork = Val(rowProd("ProdCsgnAve6Month") & "")
                End If
                If AveragePeriod = 9.0# Then
                    sngWork = Val(rowProd("ProdCsgnAve9Month") & "")
                End If
                If AveragePeriod = 12.0# Then
                    sngWork = Val(rowProd("ProdCsgnAve12Month") & "")
                End If


                ' Dividing by 4.33 weeks per month turns the monthly average into a weekly one.
                ' For example, 13 a month gives about 3 a week, and a factor of 4 gives a target
                ' of 12.
                averageWeeks = sngWork / 4.33
                rowProd("formula_aveweeks") = averageWeeks

                factorWeeks = averageWeeks * ROFactor
                rowProd("formula_factorweeks") = factorWeeks

                ' With no weekly demand, the code divides by 1 rather than zero, so weeks cover
                ' then equals the net stock itself.
                If averageWeeks = 0.0# Then
                    weeksCover = (Val(rowProd("ProdCsgnInStkQty") & "") + Val(rowProd("formula_transitqty") & "") -
                                  Val(rowProd("ProdCsgnCustOrdQty") & "") - Val(rowProd("ProdCsgnBkOrdQty") & "")) / 1
                Else
                    weeksCover = (Val(rowProd("ProdCsgnInStkQty") & "") + Val(rowProd("formula_transitqty") & "") -
                                  Val(rowProd("ProdCsgnCustOrdQty") & "") - Val(rowProd("ProdCsgnBkOrdQty") & "")) / averageWeeks
                End If
                rowProd("formula_weekscover") = weeksCover


                ' The suggestion is the target less net stock (in stock plus transit less customer
                ' and back orders). For example, target 12, stock 5, transit 2 and customer orders
                ' 1 give 12-5-2+1 = 6.
                suggestedOrds = factorWeeks - Val(rowProd("ProdCsgnInStkQty") & "") - Val(rowProd("formula_transitqty") & "") +
                                 Val(rowProd("ProdCsgnCustOrdQty") & "") + Val(rowProd("ProdCsgnBkOrdQty") & "")
                suggestedOrds = Math.Round(suggestedOrds, 0)

                ' Only positive suggestions are written; otherwise the column keeps whatever value
                ' it already held.
                If suggestedOrds > 0.0# Then
                    rowProd("formula_suggord") = suggestedOrds
                End If

                ' A per-area column named "formula_" plus the row's area receives the suggestion,
                ' and the matching entry of ColTotalsName locates the running total in
                ' ColTotalsValue1.
                If dtProduct.Columns.Contains("formula_" & rowProd("prodcsgnarea")) = True Then
                    If suggestedOrds > 0 Then
                        rowProd("formula_" & rowProd("prodcsgnarea")) = suggestedOrds
                        If Not (IsNothing(ColTotalsName)) Then
                            For J1 = 0 To ColTotalsName.Length - 1
                                If "formula_" & rowProd("prodcsgnarea") = ColTotalsName(J1) Then
                                    ColTotalsValue1(J1) += suggestedOrds
                                End If
                            Next
                        End If
                    End If
                End If

                ' Available stock is the negated suggestion before rounding, so it is written only
                ' when stock exceeds the target. In the example above it is 5+2-12-1 = -6, so
                ' nothing is written.
                availStock = (Val(rowProd("ProdCsgnInStkQty") & "") + Val(rowProd("formula_transitqty") & "") -
                              factorWeeks - Val(rowProd("ProdCsgnCustOrdQty") & "") -
                              Val(rowProd("ProdCsgnBkOrdQty") & ""))
                availStock = Math.Round(availStock, 0)
                If availStock > 0.0# Then rowProd("formula_availableStock") = availStock

                ' The order volume is the rounded suggestion times the unit volume, or 0 when no
                ' volume is set, and it is added to the area total in ColTotalsValue2.
                prodTotalQty = Math.Round(suggestedOrds, 0)
                If Val(rowProd("ProductVolume") & "") > 0 Then
                    prodTotalVol = prodTotalQty * Val(rowProd("ProductVolume") & "")
                Else
                    prodTotalVol = 0.0#
                End If

                If dtProduct.Columns.Contains("formula_" & rowProd("prodcsgnarea")) = True Then
                    If Not (IsNothing(ColTotalsName)) Then
                        For J1 = 0 To ColTotalsName.Length - 1
                            If "formula_" & rowProd("prodcsgnarea") = ColTotalsName(J1) Then
                                ColTotalsValue2(J1) += prodTotalVol
                            End If
                        Next
                    End If
                End If

                ' Grouping works on consecutive rows, so dtProduct must be ordered by productpart.
                ' The first row starts a group; the last part is judged after its last row.
                If (rowProd("productpart") = b4Part Or I = 0) Then
                    ' Rows of the same part add to the group totals. When an area is chosen, a row
                    ' in that area with a suggestion under 1 lists the part for removal.
                    groupTotalQty += suggestedOrds
                    groupTotalVol += (averageWeeks * MOQfactor)
                    If transitArea > "" And transitArea = rowProd("prodcsgnarea") Then
                        If suggestedOrds < 1.0# And DF = True Then
                            outStockList.Add(b4Part)
                        End If
                    End If
                Else
                    ' A change of part closes the previous group: with no area chosen, a group
                    ' total under 1 lists that part. The totals then restart from the current row.
                    If groupTotalQty < 1.0# And DF = True And transitArea = "" Then
                        outStockList.Add(b4Part)
                    End If
                    groupTotalQty = suggestedOrds
                    groupTotalVol = (averageWeeks * MOQfactor)
                End If
                ' The final group has no following row to close it, so the last row is checked
                ' here.
                If I = dtProduct.Rows.Count - 1 And groupTotalQty < 1.0# And DF = True And transitArea = "" Then
                    outStockList.Add(rowProd("productpart") & "")
                End If

                b4Part = rowProd("productpart") & ""
                strWork = rowProd("productGrpCode") & ""
                availStock = Val(rowProd("productcodefield") & "")
                availStock = Val(rowProd("ProductCurrCost") & "")
                sngWork = Val(rowProd("ProductVolume") & "")
            Next


            'Need to now add the names of those that are out of stock/reorder in destination
            If transitArea > "" And DF = True Then
                ' J1 is the ordinal of formula_suggord, which must exist. Each part whose row in
                ' the chosen area is missing, or whose suggestion there is under 1, is listed, so
                ' its rows in every area are dropped.
                J1 = dtProduct.Columns("formula_suggord").Ordinal
                For Each rowordered In dtProduct.Rows
                    strsql = "productpart = '" & CStr(rowordered("productpart") & "").Replace("'", "''") &
                             "' and prodcsgnarea = '" & transitArea.Replace("'", "''") & "'"

                    productTransit = dtProduct.Select(strsql)
                    If productTransit.Count = 0 Then
                        outStockList.Add(rowordered("productpart"))
                    Else
                        If productTransit(0)(J1) < 1 Then
                            outStockList.Add(rowordered("productpart"))

                        End If
                    End If

                Next

            End If

            ' Listed parts are blanked, and the filter "productpart > ' '" keeps only rows with a
            ' non-blank part. ToTable makes a new table, so the rows removed here are absent only
            ' from the returned table.
            If DF = True Then
                For Each rowordered In dtProduct.Rows
                    If outStockList.Contains(rowordered("productpart")) Then
                        rowordered("productpart") = ""
                    End If
                Next
                pbsInfo = New DataView
                pbsInfo.Table = dtProduct
                pbsInfo.RowFilter = "productpart > ' '"
                dtProduct = pbsInfo.ToTable

            End If
            Return dtProduct

        Catch ex As Exception
            ' Errors are returned in the table name rather than thrown, and the rows stay as far
            ' as they were filled.
            dtProduct.TableName = "!" & ex.Message
            Return dtProduct

        End Try
    End Function


    ''' <summary>
    ''' Inserts one Double column per listed payment type, then writes each transaction's cash,
    ''' other-payment amount, till total, cash sales and receipts into formula columns. The
    ''' formula_cash, formula_tilltotal, formula_cashsales and formula_receipts columns must already
    ''' exist, or the assignment throws into the Catch.
    ''' </summary>
    Public Function calculateTillTotals(ByVal dbLocation As String, ByVal dtPbstrans As DataTable, ByVal serverIP As String, ByVal rptextraOPtions As String) As DataTable


        Dim H As Integer = 1000

        ' PS1 converts payment codes into the names used for both column names and headers.
        Dim PS1 As New PaymentSourceListing

        Dim I As Integer
        Dim strSql As String
        Dim LocInfo As DataTable
        Dim LocPmts As DataTable
        Dim PmtTypes() As String
        Dim curPmt As Integer
        Dim colWidth As Integer
        Dim strWork As String
        Dim strPmts As String
        Dim strAuthority As String
        Dim pmtName As String
        Dim rowUse As DataRow
        Dim PmtType As String
        Dim dblTill, amtTendered, amtChange, amtPaid, dblCash As Double
        Dim dblNoChange As Double
        Dim dblTransTotal As Double
        Dim dblBalance As Double
        Dim dblReceipts As Double
        Dim dblCashSales As Double
        Dim dblRcptTotal As Double
        Dim cashTotal As Double = 0.0

        Try
            Args.Data = ""
            Args.DataFunction = "Calculating Till Totals ..."
            Args.DataDuration = 0.0#
            Args.DataSuccess = True
            Args.FormName = ""
            RaiseEvent Report_Progress("FentaZa", Args)


            ' Here the Info query serves only to confirm that a row exists.
            strSql = "Select Name, PbsDate,ROFactor,AveragingPeriod from Info,PbsInfo,Businfo"

            LocInfo = Nothing
            If serverIP = "" Then
                LocInfo = NetObj.GetPBSData(strSql, "Info", dbLocation, "", 0, False, "", "", False, "").Tables(0)
            Else
                strWork = "f=getpbsdatadx&sql=" & strSql & "&lcn=" & dbLocation &
                          "&db=pbs.mdb&maxrec=0&typData=true&serverIP=&pagefield=&ownerlock=false"
                LocInfo = NetObj.GetServerData(serverIP, strWork).Tables(0)
            End If
            If LocInfo.Rows.Count = 0 Then
                Throw New ArgumentException("Info Data not found...")
            End If

            'Get the list of payments, this is in the order until it is changed in Systems Options.

            'need to get a list of names from supporting table
            strSql = "Select top 1 value from userlist where field = 'option_paymentListing' "
            ' The stored payment order is read from the first matching userlist value; when it is
            ' missing or blank, codes 1 to 9 are used.
            LocPmts = Nothing
            If serverIP = "" Then
                LocPmts = NetObj.GetPBSData(strSql, "UserList", dbLocation, "", 0, False, "", "", False, "").Tables(0)
            Else
                strWork = "f=getpbsdatadx&sql=" & strSql & "&lcn=" & dbLocation &
                          "&db=pbs.mdb&maxrec=0&typData=true&serverIP=&pagefield=&ownerlock=false"
                LocPmts = NetObj.GetServerData(serverIP, strWork).Tables(0)
            End If

            strPmts = ""
            If LocPmts.Rows.Count > 0 Then
                strPmts = xTrim(LocPmts.Rows(0).Item("Value"))
            End If
            If strPmts = "" Then strPmts = "1,2,3,4,5,6,7,8,9"

            'get names for Cash,Cheques,EFT/Merchant,New Accounts and 4 other payment types -do here. Keep in order.
            PmtTypes = StrReverse(strPmts).Split(",")

            ' StrReverse reverses the characters of the whole string, so "1,2,3" becomes "3,2,1".
            ' Since each column is inserted at position 5, inserting in reverse leaves them in
            ' listed order. A multi-character code would also be reversed, e.g. "10" to "01".
            curPmt = 0
            strPmts = ""
            For I = 0 To PmtTypes.Count - 1
                ' An "S" entry, in either case, holds a place with no payment column.
                If PmtTypes(I) = "S" Then 'skip getting a name - No payment used against this column
                Else
                    strAuthority = PS1.getPaymentName(PmtTypes(I))
                    ' Shortened names are used only for headers, and a name over 8 characters gets
                    ' width 15 instead of 10.
                    pmtName = strAuthority.Replace("Mastercard", "M'Card").Replace("HummPay", "Humm") _
                        .Replace("LatitudePay", "Latitude")
                    ' Code 9 goes after all existing report columns; every other code goes at
                    ' position 5.
                    If PmtTypes(I) = "9" Then
                        curPmt = colArray.Count 'keep at end
                    Else
                        curPmt = 5 'account showing after position 5
                    End If
                    colWidth = 10
                    If Len(pmtName) > 8 Then
                        colWidth = 15
                    End If

                    ' The report column and the table column get the same ordinal so that they
                    ' line up. A repeated payment name makes Columns.Add throw into the Catch.
                    addToColArray(curPmt, "formula_" & strAuthority _
                                  , pmtName, "#,###,###.00", colWidth _
                                  , True, True, "", 0)
                    dtPbstrans.Columns.Add("formula_" & strAuthority, GetType(Double)).SetOrdinal(curPmt)


                End If

            Next


            For I = 0 To dtPbstrans.Rows.Count - 1
                rowUse = dtPbstrans.Rows(I)

                PmtType = xTrim(rowUse.Item("pbstranspmtmethod") & "")

                Dim tType As String = UCase(rowUse.Item("pbstranstrntype") & "")
                amtTendered = Val(rowUse.Item("pbstranstendered") & "")
                amtChange = Val(rowUse.Item("pbstranschange") & "")
                dblTill = Val(rowUse.Item("pbstranspaid") & "")
                ' Tendered less change is the amount actually kept from the customer.
                dblNoChange = amtTendered - amtChange

                dblTransTotal = Val(rowUse.Item("pbstranstotal") & "")
                dblBalance = Val(rowUse.Item("pbstranspriorpayments") & "")
                dblReceipts = Val(rowUse.Item("pbstransreceived") & "")

                'The total cash is dependent on the printcash value.
                cashTotal = 0.0#
                ' cashTotal was reset just above, so formula_tilltotal holds this row's figure
                ' alone.
                dblCash = 0.0#
                dblCashSales = 0.0#
                dblRcptTotal = 0.0#
                ' A non-cash IE or CR row counts its kept tender as cash. A cash row uses the
                ' receipt for CR; otherwise it uses the paid amount, or receipts less prior
                ' payments, e.g. 50 received with 20 prior gives 30.
                If (tType = "IE" Or tType = "CR") And (Not (PmtType = "1")) Then
                    dblCash = dblNoChange
                Else
                    If PmtType = "1" Then
                        If tType = "CR" Then
                            dblCash = dblReceipts
                        Else
                            If dblBalance = 0 Then
                                dblCash = dblTill
                            Else
                                dblCash = dblReceipts - dblBalance
                            End If
                        End If
                    End If
                End If
                cashTotal += dblCash
                rowUse("formula_cash") = dblCash

                ' The name looked up here is the same key used to build the payment column names.
                strAuthority = PS1.getPaymentName(PmtType)

                amtPaid = 0
                ' Non-cash payments take the receipt for CR. For IE they take the total less the
                ' kept tender, e.g. 100 with 40 tendered and no change gives 60, or receipts less
                ' prior payments and kept tender. Other transaction types stay 0.
                If Not (PmtType = "1") Then
                    If tType = "CR" Then
                        amtPaid = dblReceipts
                    End If
                    If tType = "IE" Then
                        If dblBalance = 0 Then
                            amtPaid = dblTransTotal - dblNoChange
                        Else
                            amtPaid = dblReceipts - dblBalance - dblNoChange
                        End If
                    End If

                    ' Code 9 amounts go into their own column but are left out of the till total.
                    If Val(PmtType) <> 9 Then
                        cashTotal += amtPaid
                    End If
                    ' Codes listed as "S" or absent from the listing have no column, so their
                    ' amount is not stored.
                    If dtPbstrans.Columns.Contains("formula_" & strAuthority) Then rowUse("formula_" & strAuthority) = amtPaid
                End If

                ' Cash sales take the full total of IE rows whose method is not code 9.
                If Not (PmtType = "9") And tType = "IE" Then
                    dblCashSales = dblTransTotal
                End If
                ' Receipts show the amount received for CR rows, and the prior payments as a
                ' negative figure for IE rows that had any.
                If tType = "CR" Then
                    dblRcptTotal = dblReceipts
                Else
                    If tType = "IE" And dblBalance > 0.0 Then
                        dblRcptTotal = dblBalance * -1
                    End If
                End If
                rowUse("formula_tilltotal") = cashTotal
                rowUse("formula_cashsales") = dblCashSales
                rowUse("formula_receipts") = dblRcptTotal

            Next

            Return dtPbstrans

        Catch ex As Exception
            ' As in the transfer report, failures come back as "!" plus the message in the table
            ' name.
            dtPbstrans.TableName = "!" & ex.Message
            Return dtPbstrans

        End Try
    End Function


End Class
