' Sends product data from a local product database to a Neto store and returns a status string.
' updateNetoProducts decodes its parameter string, builds one SQL filter from a filter table, and
' selects the mapped fields. It can swap part numbers for an alternate supplier's part numbers. It
' then asks Neto which SKUs already exist with GetItem, and builds UpdateItem JSON only for rows
' that match. Stock is net of customer orders and never below zero, taken either overall or per
' consignment area, and posted in batches of 100. Option Compare Text makes the file's `=`, `<>`
' and `>` string tests case-insensitive, so `xTrim(...) > ""` simply means "not blank".
Option Compare Text

Imports System.Text
Imports System.Timers


Partial Public Class PeachReportService
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Expects the decoded params to hold at least seven "~"-separated parts: report program,
    ''' server URL, API key, store name, database, field map and filter. A shorter string fails on
    ''' the array reads before the Try, so that exception reaches the caller instead of becoming a
    ''' "!" message.
    ''' </summary>
    Private Function updateNetoProducts(ByVal params As String) As String
        ' One stopwatch is started, stopped and reset around each phase, and a tab-separated label
        ' with the elapsed seconds is added to swXtraTime.
        Dim swStopTime As New Stopwatch
        Dim swXtraTime As New List(Of String)
        Dim strOutput As String = ""

        ' Index 2 is the API key and index 3 is the store name, in that order.
        Dim pArray() As String = GenRpt.alphaX(params).Split("~")
        Dim curRptProg As String = pArray(0)
        Dim webServerURL As String = pArray(1)
        Dim StoreName As String = pArray(3)
        Dim NetoAPI As String = pArray(2)
        Dim PDDB As String = pArray(4)
        Dim FieldsXML As String = pArray(5)
        Dim FilterXML As String = pArray(6)
        Dim locWhse As String = ""
        Dim dtFields As New DataTable
        Dim dtFilters As New DataTable
        Dim altSuppCode As String = ""
        Dim DoNotUpdateStockFlag As String = ""
        ' A one-element key array, reused for every Rows.Find against tables keyed on Part.
        Dim parArray(0) As Object
        Dim ExcludeArray As New List(Of String)
        Dim CheckExclList As Boolean = False

        Dim PBSArea As String = ""
        Dim pbsFld As String = ""
        Dim netoFld As String = ""
        Dim netoTyp As String = ""

        Dim dtNetoWH As DataTable

        Dim WhseCode As String = ""
        Dim strXtraMsg As String = ""
        Dim priceArray As List(Of String)
        Dim gpArray As List(Of String)
        Dim whseStockQty As List(Of String)
        Dim errMsg As String = ""
        Dim prodCount As Integer = 0

        ' Both tables arrive with "^" in place of "~" and are restored before parsing. CsgnArea is
        ' added so each field-map row can record the consignment area that the loop below
        ' extracts.
        dtFields = NetObj.CreateDataTableFromDX(FieldsXML.Replace("^", "~"))
        dtFilters = NetObj.CreateDataTableFromDX(FilterXML.Replace("^", "~"))
        dtFields.Columns.Add("CsgnArea")

        Try
            ' Only the first filter row is read. With no rows, the outer Catch returns "!No
            ' Product Filters found".
            If dtFilters.Rows.Count = 0 Then Throw New Exception("No Product Filters found")

            With dtFilters.Rows(0)
                Dim andList As New List(Of String)
                ' Each filled filter adds one AND term. Text values double their single quotes so
                ' they stay inside the SQL literal.
                If IsDate(.Item("LastModified")) Then andList.Add("product.lastmodified >= #" & xTrim(.Item("LastModified")) & "#")
                If xTrim(.Item("GrpCode")) > "" Then andList.Add("product.GrpCode = '" & xTrim(.Item("GrpCode")).Replace("'", "''") & "'")
                If xTrim(.Item("SubGroup")) > "" Then andList.Add("product.SubGroup = '" & xTrim(.Item("SubGroup")).Replace("'", "''") & "'")
                If xTrim(.Item("PrefSupp")) > "" Then andList.Add("product.PrefSupp = '" & xTrim(.Item("PrefSupp")).Replace("'", "''") & "'")
                If xTrim(.Item("PrefSupp2")) > "" Then andList.Add("product.PrefSupp2 = '" & xTrim(.Item("PrefSupp2")).Replace("'", "''") & "'")
                If xTrim(.Item("Brand")) > "" Then andList.Add("product.Brand = '" & xTrim(.Item("Brand")).Replace("'", "''") & "'")
                If xTrim(.Item("Category")) > "" Then andList.Add("product.Category = '" & xTrim(.Item("Category")).Replace("'", "''") & "'")
                ' Active and PriceList only ever restrict the result to true. A false or blank
                ' value adds no condition at all.
                If xTrue(xTrim(.Item("Active"))) Then andList.Add("product.Active = true")
                If xTrue(xTrim(.Item("PriceList"))) Then andList.Add("product.PriceList = true")
                If xTrim(.Item("CodeField")) > "" Then andList.Add("product.CodeField = '" & xTrim(.Item("CodeField")).Replace("'", "''") & "'")

                ' A range "beg_end" gives an exclusive lower and inclusive upper bound on uid. For
                ' example, "100_250" becomes uid >100 and uid <=250, and "100_" becomes uid >100.
                ' Text without "_" adds nothing, and Val turns a non-numeric bound into 0.
                If xTrim(.Item("UIDRange")) > "" Then
                    Dim UIDRange As String = UCase(xTrim(.Item("UIDRange")))
                    Dim beg_uid As String
                    Dim end_uid As String
                    If InStr(UIDRange, "_") > 0 Then
                        beg_uid = Trim(UIDRange.Split("_")(0))
                        end_uid = Trim(UIDRange.Split("_")(1))


                        If end_uid = "" Then
                            andList.Add("product.uid >" & Val(beg_uid))
                        Else
                            andList.Add("(product.uid >" & Val(beg_uid) & " and product.uid <=" & Val(end_uid) & ")")
                        End If
                    End If
                End If

                If xTrim(.Item("AltSuppCode")) > "" Then altSuppCode = xTrim(.Item("AltSuppCode"))
                ' The flag is uppercased so it can be matched against the uppercased
                ' prodalt.Active value later.
                If xTrim(.Item("DontUpdateStockFlag")) > "" Then DoNotUpdateStockFlag = UCase(xTrim(.Item("DontUpdateStockFlag")))
                If xTrim(.Item("CheckExclList")) > "" Then CheckExclList = NetObj.fnTrue(xTrim(.Item("CheckExclList")))


                '--If the fields contain a csgn area then ensure this is populated in the datatable
                Dim CsgnInstkQtyArea As New List(Of String)
                Dim SearchFldList As New List(Of String)
                Dim strField As String = ""
                ' Part is always selected first, because it becomes the primary key and the SKU
                ' sent to Neto.
                SearchFldList.Add("Product.Part")

                For ii = 0 To dtFields.Rows.Count - 1
                    Dim dr As DataRow = dtFields.Rows(ii)
                    strField = xTrim(dr("pbsfld"))
                    ' A mapped field "InStkQty (North)" stores area "North" on its field row and
                    ' adds North to the list of areas to query. "Consolidated", or a plain
                    ' "InStkQty" with no space, records no area to query. Every variant is reduced
                    ' to InStkQty, and CustOrdQty is selected too so net stock can be worked out.
                    If InStr(strField, "InStkQty", CompareMethod.Text) > 0 Then
                        If InStr(strField, " ", CompareMethod.Text) > 0 Then
                            Dim csgnarea As String = strField.Replace("InStkQty (", "").Replace(")", "")
                            dr("CsgnArea") = csgnarea
                            If UCase(csgnarea) <> "CONSOLIDATED" Then
                                If Not CsgnInstkQtyArea.Contains(csgnarea) Then
                                    CsgnInstkQtyArea.Add(csgnarea)
                                End If
                            End If
                        End If
                        strField = "InStkQty"
                        dr("pbsfld") = "InStkQty"
                        If Not SearchFldList.Contains("product.CustOrdQty") Then
                            SearchFldList.Add("product.CustOrdQty")
                        End If
                    End If

                    If strField > "" Then
                        ' Field names are joined straight into the SELECT text, so only letters,
                        ' digits and underscores are let through. The InStkQty variants were
                        ' already reduced above, so they pass.
                        If Not isPlainFieldName(strField) Then Throw New Exception("Invalid product field: " & strField)
                        If Not SearchFldList.Contains("product." & strField) Then SearchFldList.Add("product." & strField)
                    End If
                Next

                ' The same WHERE text is reused by the alternate-supplier query and by each area
                ' query, so all three read the same product set.
                Dim finalWhereClause As String = String.Join(" and ", andList)
                Dim selList As String = String.Join(",", SearchFldList)
                Dim sqlStr As String = "Select " & selList & " from product"


                If finalWhereClause > "" Then
                    sqlStr = sqlStr & " where " & finalWhereClause
                End If

                Dim sqlsrc As String = ""

                ' This join is built now but only run further down, when an alternate supplier
                ' code was given.
                If altSuppCode > "" Then
                    sqlsrc = "Select prodalt.SuppProd, prodalt.SuppPart, prodalt.Active from product inner join prodalt "
                    sqlsrc += " on product.part = prodalt.suppprod "
                    sqlsrc += " where prodalt.suppcode = '" & altSuppCode.Replace("'", "''") & "' "


                    If finalWhereClause > "" Then
                        sqlsrc = sqlsrc & " and " & finalWhereClause & " "
                    End If

                End If

                swStopTime.Start()
                Dim dtMain As New DataTable
                dtMain = NetObj.GetPBSDataDS(sqlStr, PDDB, "pbs.mdb", 0, True, StoreName, "", False, "").Tables(0)
                ' Net stock is InStkQty minus CustOrdQty, raised to 0 if negative. For example, 5
                ' in stock with 8 on order gives -3, which is stored as 0.
                If dtMain.Columns.Contains("InStkQty") And dtMain.Columns.Contains("CustOrdQty") Then
                    For ii = 0 To dtMain.Rows.Count - 1
                        dtMain.Rows(ii)("InStkQty") = xVal(dtMain.Rows(ii)("InStkQty")) - xVal(dtMain.Rows(ii)("CustOrdQty"))
                        If xVal(dtMain.Rows(ii)("InStkQty")) < 0 Then
                            dtMain.Rows(ii)("InStkQty") = 0
                        End If
                    Next
                End If

                dtMain.Columns.Add("DontUpdateStock", GetType(Boolean))

                ' Exclusions come from the first userlist row whose field is neto_excludechars,
                ' split on commas. The list is later passed to cleanNetoValue for every plain
                ' field value.
                If CheckExclList Then
                    Dim dtGetExcl As New DataTable
                    Dim sqlGet As String = "select value from userlist where field = 'neto_excludechars'"
                    dtGetExcl = NetObj.GetPBSDataDS(sqlGet, PDDB, "pbs.mdb", 0, True, StoreName, "", False, "").Tables(0)

                    'If get excludeChars returns data from USERLIST then 
                    'populate the value field into the string
                    'then splits it by "," and adds each element to the exclusion list
                    If dtGetExcl.Rows.Count > 0 Then
                        Dim exclChars As String = xTrim(dtGetExcl.Rows(0)("value"))
                        Dim exclCharArray() As String = exclChars.Split(",")

                        If exclCharArray.Length > 0 Then
                            ExcludeArray.AddRange(exclCharArray)
                        End If
                    End If
                End If

                ' Keying dtMain on Part is what lets Rows.Find work below. Repeated part numbers
                ' raise a clear duplicate error, and any other failure here is passed over.
                Try
                    Dim PKEY(0) As DataColumn

                    PKEY(0) = dtMain.Columns("Part")
                    dtMain.PrimaryKey = PKEY

                Catch ex As Exception
                    Dim strError As String = LCase(ex.Message.ToString)
                    If InStr(strError, "contain duplicate") > 0 Then Throw New Exception("Duplicate Product Numbers found")

                End Try

                'Now check if the altSuppCode field is populated
                'If it is, then conduct a join without extracting Part Numbers table
                'As normally the Supplier Code Table does not have a Part Prefix
                'This is then added to a new column in the dataTable called SuppPart
                'Then the part Field in the table is replaced to represent the assigned Supplier Part Number.
                If altSuppCode > "" Then
                    ' For each prodalt row whose SuppProd matches a Part, the original number is
                    ' kept in OrgPart and Part is overwritten with the supplier part. From then
                    ' on, SKU matching and output use the supplier number. Rows with no prodalt
                    ' match keep their own Part, and their OrgPart stays empty.
                    Dim sqlAlt1 As DataTable = New DataTable
                    sqlAlt1 = NetObj.GetPBSDataDS(sqlsrc, PDDB, "pbs.mdb", 0, True, StoreName, "", False, "").Tables(0)
                    Dim sqlRow As DataRow

                    dtMain.Columns.Add("SuppPart", GetType(String))
                    dtMain.Columns.Add("OrgPart", GetType(String))

                    For iii = 0 To sqlAlt1.Rows.Count - 1
                        parArray(0) = xTrim(sqlAlt1.Rows(iii)("SuppProd"))
                        sqlRow = dtMain.Rows.Find(parArray)


                        If Not sqlRow Is Nothing Then
                            sqlRow("OrgPart") = sqlRow("Part")
                            sqlRow("SuppPart") = xTrim(sqlAlt1.Rows(iii)("SuppPart"))
                            ' Matched rows default to updating stock. If the prodalt Active value,
                            ' uppercased, equals the flag (for example "n" against "N"), the row
                            ' is marked so no warehouse quantity is sent for it.
                            sqlRow("DontUpdateStock") = False

                            If DoNotUpdateStockFlag > "" Then

                                'If the Active field holds the DontUpdateStockFlag
                                'then set the DontUpdateStock field
                                If UCase(xTrim(sqlAlt1.Rows(iii)("Active"))) = DoNotUpdateStockFlag Then
                                    sqlRow("DontUpdateStock") = True
                                End If
                            End If

                            'THEN all parts in dtMain are replaced by the field content in supplier part (sqlalt1)
                            sqlRow("part") = xTrim(sqlAlt1.Rows(iii)("SuppPart"))

                        End If
                    Next
                End If
                swStopTime.Stop()
                swXtraTime.Add("Get PBS Products: " & vbTab & Format(swStopTime.Elapsed.TotalSeconds, "0.000"))
                swStopTime.Reset()

                swStopTime.Start()
                Dim dtCount As Integer = 0
                dtCount = dtMain.Rows.Count
                ' An empty selection ends here without contacting Neto, and the message has no "!"
                ' prefix.
                If dtCount = 0 Then
                    strOutput = "0 Products found with selected filters..."
                    Return strOutput
                End If

                Dim dtList As New List(Of String)
                Dim singlePart As String = ""

                For iii = 0 To dtMain.Rows.Count - 1
                    singlePart = ""
                    ' Apostrophes inside a part are parked as Chr(160), and blank parts are left
                    ' out of the SKU list.
                    If xTrim(dtMain.Rows(iii)("Part")) > "" Then singlePart = "'" & xTrim(dtMain.Rows(iii)("Part")).Replace("'", Chr(160)) & "'"
                    If singlePart > "" Then dtList.Add(singlePart)
                Next

                Dim netoParts As String = String.Join(",", dtList)
                netoParts = netoParts.Replace(vbCrLf, "")
                Dim sb As New StringBuilder("")

                sb = New StringBuilder("")

                ' For parts A1 and B'2, the request becomes {"Filter": {"SKU":
                ' ["A1","B'2"],"OutputSelector":["SKU"]}} once the quotes are swapped below.
                sb.Append("{")
                sb.Append("'Filter': {")
                sb.Append("'SKU': [")
                sb.Append(netoParts)
                sb.Append("],")
                sb.Append("'OutputSelector':['SKU']")
                sb.Append("}")
                sb.Append("}")

                Dim NETOfunction As String = "GetItem"
                ' The JSON is built with single quotes and converted to double quotes in one step.
                ' An apostrophe in a SKU waits as Chr(160) and is put back after the swap.
                Dim jsParamsx As String = sb.ToString.Replace("'", Chr(34)).Replace(Chr(160), "'")

                strOutput = postNetoWebClientCall(webServerURL, NETOfunction, NetoAPI, jsParamsx)

                Dim dtInStk As New DataTable

                swStopTime.Stop()
                swXtraTime.Add("Get Neto Products: " & vbTab & Format(swStopTime.Elapsed.TotalSeconds, "0.000"))
                swStopTime.Reset()


                swStopTime.Start()

                ' Failures are found by searching the raw response text. Each one is thrown so the
                ' outer Catch returns it as a "!" message.
                If InStr(strOutput, "'Ack':'Error'".Replace("'", Chr(34)), CompareMethod.Text) > 0 Then
                    errMsg = translateNetoErrorMessage(strOutput, "Error Getting list of SKUs from NETO")
                    Throw New Exception(errMsg)
                End If

                If InStr(strOutput, "Invalid API Key", CompareMethod.Text) > 0 Then
                    Throw New Exception("Invalid API Key")
                End If
                If InStr(strOutput, "The remote name could not be resolved", CompareMethod.Text) > 0 Then
                    Throw New Exception("The remote name could not be resolved")
                End If

                dtInStk = createDataTableFromJSON(strOutput)

                ' When Neto knows none of the SKUs, a count message is returned instead of an
                ' error, and nothing is updated.
                If dtInStk.Rows.Count = 0 Or Not dtInStk.Columns.Contains("SKU") Then
                    strOutput = "0 of " & dtCount & " Products found on NETO..."
                    Return strOutput
                End If


                swStopTime.Stop()
                swXtraTime.Add("Convert Neto JSON: " & vbTab & Format(swStopTime.Elapsed.TotalSeconds, "0.000"))
                swStopTime.Reset()

                swStopTime.Start()

                ' A warehouse result that starts with "!" is an error text. It is only stored as
                ' the table name, which leaves WhseCode empty. Otherwise the primary warehouse's
                ' reference is used, falling back to the first warehouse listed.
                locWhse = getNetoWareHouses("~" & webServerURL & "~" & NetoAPI)

                dtNetoWH = New DataTable

                If Mid(locWhse, 1, 1) = "!" Then
                    dtNetoWH.TableName = locWhse
                Else
                    dtNetoWH = NetObj.CreateDataTableFromDX(locWhse.Replace("^", "~"))

                    For iii = 0 To dtNetoWH.Rows.Count - 1
                        If xTrue(dtNetoWH.Rows(iii)("IsPrimary")) Then
                            WhseCode = xTrim(dtNetoWH.Rows(iii)("WarehouseReference"))
                            Exit For
                        End If
                    Next

                    If WhseCode = "" Then

                        If dtNetoWH.Rows.Count > 0 Then
                            WhseCode = xTrim(dtNetoWH.Rows(0)("WarehouseReference"))
                        End If
                    End If
                End If

                Dim clWarehouse As Func(Of String, String) = AddressOf cleanWarehouse
                Dim dsBrWh As New DataSet

                'Read the stock of each consignment area into its own table of dsBrWh,
                'named after the area and keyed on the part number

                If CsgnInstkQtyArea.Count > 0 Then

                    Dim singleBranch As String = ""
                    Dim singleSql As String = ""
                    Dim dsTableList As New List(Of DataTable)
                    Dim dtTable As New DataTable

                    For iii = 0 To CsgnInstkQtyArea.Count - 1
                        singleBranch = CsgnInstkQtyArea(iii)
                        singleSql = "Select product.part, pc.instkqty, pc.custordqty from product inner join prodcsgn as pc on product.part = pc.part "
                        singleSql += " where pc.area = '" & singleBranch.Replace("'", "''") & "' "
                        If finalWhereClause > "" Then singleSql += " and (" & finalWhereClause & ") "
                        dtTable = NetObj.GetPBSDataDS(singleSql, PDDB, "pbs.mdb", 0, True, StoreName, "", False, "").Tables(0)
                        For jjj = 0 To dtTable.Rows.Count - 1
                            dtTable.Rows(jjj)("InStkQty") = xVal(dtTable.Rows(jjj)("InStkQty")) - xVal(dtTable.Rows(jjj)("CustOrdQty"))
                            If xVal(dtTable.Rows(jjj)("InStkQty")) < 0 Then
                                dtTable.Rows(jjj)("InStkQty") = 0
                            End If
                        Next

                        dtTable.TableName = singleBranch

                        Try
                            Dim PKEY(0) As DataColumn

                            PKEY(0) = dtTable.Columns("Part")
                            dtTable.PrimaryKey = PKEY

                        Catch ex As Exception
                            Dim strError As String = LCase(ex.Message.ToString)
                            If InStr(strError, "contain duplicate") > 0 Then Throw New Exception("Duplicate Product Numbers found in Branch: " & singleBranch)
                        End Try

                        dsBrWh.Tables.Add(dtTable.Copy)
                    Next

                End If

                ' Only rows whose Part (after any supplier swap) appears among the SKUs returned
                ' by Neto are marked valid. Unmarked rows are skipped when the update JSON is
                ' built.
                dtMain.Columns.Add("valid", GetType(Boolean))

                ReDim parArray(0)

                For iii = 0 To dtInStk.Rows.Count - 1
                    Dim drV As DataRow = dtInStk.Rows(iii)

                    parArray(0) = xTrim(drV("SKU"))
                    Dim drRow As DataRow = dtMain.Rows.Find(parArray)

                    If Not drRow Is Nothing Then
                        drRow("Valid") = True
                    End If

                Next

                swStopTime.Stop()
                swXtraTime.Add("Scan Valid Products: " & vbTab & Format(swStopTime.Elapsed.TotalSeconds, "0.000"))
                swStopTime.Reset()

                swStopTime.Start()

                Dim jsArrayData As New List(Of String)
                Dim jsArrayOuter As New List(Of String)
                Dim jsParts As String = ""

                ' Builds one JSON object per valid row. Stock and price entries are gathered
                ' separately and attached after the plain fields.
                For iii = 0 To dtMain.Rows.Count - 1

                    Dim dr As DataRow = dtMain.Rows(iii)
                    whseStockQty = New List(Of String)
                    gpArray = New List(Of String)
                    priceArray = New List(Of String)

                    If xTrue(dr("valid")) Then

                        jsArrayData.Clear()
                        jsArrayData.Add("{")

                        ' SKU always comes first and carries its own comma.
                        jsArrayData.Add("'SKU': '" & xTrim(dr("Part")).Replace("'", Chr(160)) & "',")

                        For rr = 0 To dtFields.Rows.Count - 1

                            Dim drrow As DataRow = dtFields.Rows(rr)
                            pbsFld = xTrim(drrow("PbsFld"))
                            netoFld = xTrim(drrow("NetoFld"))
                            PBSArea = xTrim(drrow("csgnArea"))
                            netoTyp = xVal(drrow("NetoType"))

                            Dim InstockOveride As Boolean = False
                            Dim updateNow As Boolean = False
                            Dim WhseRef As String = ""

                            ' Stock fields take their value from the consolidated net stock, or
                            ' from the area table when an area is named. Area tables hold original
                            ' part numbers, so OrgPart is used when a supplier swap happened. If
                            ' the area row is missing, InstockOveride stays False.
                            If Mid(pbsFld, 1, 8) = "InStkQty" Then
                                If PBSArea = "" Or PBSArea = "Consolidated" Then

                                    jsParts = xVal(dr("InStkQty"))
                                    InstockOveride = True

                                Else

                                    ReDim parArray(0)

                                    If dsBrWh.Tables.Contains(PBSArea) Then

                                        singlePart = xTrim(dr("Part"))
                                        If altSuppCode > "" Then
                                            If xTrim(dr("OrgPart")) > "" Then singlePart = xTrim(dr("OrgPart"))
                                        End If
                                        parArray(0) = singlePart
                                        Dim drBranch As DataRow = dsBrWh.Tables(PBSArea).Rows.Find(parArray)

                                        If Not drBranch Is Nothing Then

                                            jsParts = xVal(drBranch("InStkQty"))
                                            InstockOveride = True

                                        End If
                                    End If
                                End If

                                ' "StockOnHand (WH2)" targets warehouse WH2. A plain "StockOnHand"
                                ' strips to itself, uppercases to STOCKONHAND, and so falls back
                                ' to the primary WhseCode. Only StockOnHand targets switch to the
                                ' warehouse path; any other Neto field fed from stock goes through
                                ' the plain-field branch with the stock figure.
                                If InStr(netoFld, "StockOnHand", CompareMethod.Text) > 0 Then
                                    WhseRef = UCase(netoFld.Replace("StockOnHand (", "").Replace(")", ""))
                                    If WhseRef = "STOCKONHAND" Then WhseRef = WhseCode
                                    WhseRef = clWarehouse(WhseRef)
                                    updateNow = True
                                End If
                            End If

                            If updateNow Then
                                ' A warehouse entry is written only when there is a reference, a
                                ' stock figure was found, and the row is not marked
                                ' DontUpdateStock. Entries are separated with commas as they are
                                ' added.
                                If WhseRef > "" And InstockOveride And Not xTrue(dr("DontUpdateStock")) Then
                                    If whseStockQty.Count > 0 Then
                                        whseStockQty.Add(",")
                                    End If
                                    whseStockQty.Add("{'WarehouseID': '" & WhseRef & "',")
                                    whseStockQty.Add("'Quantity': '" & jsParts & "',")
                                    whseStockQty.Add("'Action': 'set'}")

                                End If
                            Else

                                ' The column value is cleaned with the exclusion list first. Types
                                ' 1 (boolean) and 4 or 5 (numeric) then read the raw column again
                                ' and replace the cleaned text, while type 8 reformats any
                                ' parsable date as yyyy-MM-dd HH:mm:ss.
                                If Not InstockOveride Then
                                    '--THE FIELD WAS NOT AN INSTKQTY THAT REFERENCES MORE THAN ONE FIELD IN THE DTMAIN TABLE
                                    '--THEREFORE PROCESS AS NORMAL.
                                    jsParts = xTrim(dr(pbsFld))
                                    jsParts = cleanNetoValue(jsParts, ExcludeArray)

                                    If netoTyp = 1 Then
                                        jsParts = xTrue(dr(pbsFld))
                                    ElseIf netoTyp = 4 Or netoTyp = 5 Then
                                        jsParts = xVal(dr(pbsFld))
                                    ElseIf netoTyp = 8 Then ' NETO DATE FIELD

                                        If IsDate(jsParts) Then
                                            jsParts = Format(CDate(jsParts), "yyyy-MM-dd HH:mm:ss")
                                        End If
                                    End If
                                End If

                                ' PriceA to PriceF map to price groups 1 to 6. They go into
                                ' PriceGroups instead of being written as fields of their own.
                                If netoFld = "PriceA" Or netoFld = "PriceB" Or netoFld = "PriceC" Or netoFld = "PriceD" Or netoFld = "PriceE" Or netoFld = "PriceF" Then

                                    Dim PriceGroup2 = "1"

                                    If netoFld = "PriceA" Then PriceGroup2 = "1"
                                    If netoFld = "PriceB" Then PriceGroup2 = "2"
                                    If netoFld = "PriceC" Then PriceGroup2 = "3"
                                    If netoFld = "PriceD" Then PriceGroup2 = "4"
                                    If netoFld = "PriceE" Then PriceGroup2 = "5"
                                    If netoFld = "PriceF" Then PriceGroup2 = "6"

                                    priceArray.Clear()
                                    priceArray.Add("{")
                                    priceArray.Add("'Group':'" & PriceGroup2 & "',")
                                    priceArray.Add("'Price':'" & jsParts & "'")
                                    priceArray.Add("}")

                                    gpArray.Add(String.Join("", priceArray))
                                Else

                                    ' A comma follows every plain field except one from the last
                                    ' field-map row. When later rows are price or stock fields, a
                                    ' trailing comma is left behind; the checks below reuse it or
                                    ' trim it.
                                    jsArrayData.Add("'" & netoFld & "': '" & jsParts & "'")

                                    If rr < dtFields.Rows.Count - 1 Then jsArrayData.Add(",")

                                End If

                            End If
                        Next

                        ' Separators are added only if the last piece does not already end in a
                        ' comma.
                        If whseStockQty.Count > 0 Then
                            If Not Right(jsArrayData(jsArrayData.Count - 1), 1) = "," Then jsArrayData.Add(",")
                            jsArrayData.Add("'WarehouseQuantity':[" & String.Join("", whseStockQty) & "]")
                        End If

                        If gpArray.Count > 0 Then
                            If Not Right(jsArrayData(jsArrayData.Count - 1), 1) = "," Then jsArrayData.Add(",")
                            jsArrayData.Add("'PriceGroups':{'PriceGroup': [" & String.Join(",", gpArray) & "]}")
                        End If

                        ' Any comma left dangling before the closing brace is trimmed. For
                        ' example, fields Name then PriceA leave "…'Name': 'x'," followed by the
                        ' PriceGroups piece, with no comma to trim.
                        If Right(jsArrayData(jsArrayData.Count - 1), 1) = "," Then jsArrayData(jsArrayData.Count - 1) = jsArrayData(jsArrayData.Count - 1).TrimEnd(","c)
                        jsArrayData.Add("}")

                        jsArrayOuter.Add(String.Join("", jsArrayData)) 'writes jsArrayData to jsArrayOuter for every Part

                    End If

                Next

                swStopTime.Stop()
                swXtraTime.Add("Create JSON Array: " & vbTab & Format(swStopTime.Elapsed.TotalSeconds, "0.000"))
                swStopTime.Reset()

                swStopTime.Start()

                ' Objects are sent in batches of 100. For example, 250 objects give Ceiling(2.5) =
                ' 3 batches of 100, 100 and 50. pc carries the position across batches.
                Dim recProc As Integer = 100
                Dim iterateMe As Integer = 0
                Dim pc As Integer = 0
                Dim prodList As New List(Of String)

                iterateMe = CInt(Math.Ceiling(jsArrayOuter.Count / recProc))

                For iii = 0 To iterateMe - 1
                    prodList.Clear()

                    For zz = pc To jsArrayOuter.Count - 1
                        prodList.Add(jsArrayOuter(zz))
                        pc += 1

                        If pc >= ((iii + 1) * recProc) Then
                            Exit For
                        End If
                    Next

                    Dim jstakeParts = String.Join(",", prodList)

                    sb = New StringBuilder("")
                    sb.Append("{")
                    sb.Append("'Item': [")
                    sb.Append(jstakeParts)
                    sb.Append("]")
                    sb.Append("}")

                    ' The quote swap must come before Chr(160) is turned back into apostrophes, or
                    ' the parts' own apostrophes would become JSON quotes.
                    jsParamsx = sb.ToString.Replace("'", Chr(34))
                    jsParamsx = jsParamsx.Replace(Chr(160), "'")

                    NETOfunction = "UpdateItem"

                    strOutput = postNetoWebClientCall(webServerURL, NETOfunction, NetoAPI, jsParamsx)

                    ' The message gives the size of the failing batch and the total, such as
                    ' "(During 100 of 250)". Batches already posted are not undone by this method.
                    If InStr(strOutput, "'Ack':'Error'".Replace("'", Chr(34)), CompareMethod.Text) > 0 Then
                        strXtraMsg = "(During " & prodList.Count & " of " & jsArrayOuter.Count & ") "
                        strXtraMsg += translateNetoErrorMessage(strOutput, "Error Updating NETO")
                        Throw New Exception(strXtraMsg)
                    End If

                    If InStr(strOutput, "Invalid API Key", CompareMethod.Text) > 0 Then
                        Throw New Exception("Invalid API Key")
                    End If
                    If InStr(strOutput, "The remote name could not be resolved", CompareMethod.Text) > 0 Then
                        Throw New Exception("The remote name could not be resolved")
                    End If
                    ' A reply starting with "!" is treated as an error text.
                    If Mid(strOutput, 1, 1) = "!" Then Throw New Exception(strOutput)

                    Dim resultJSON As New DataTable

                    ' prodCount adds up the rows read from each batch's reply and becomes the
                    ' number in "Success~count".
                    resultJSON = createDataTableFromJSON(strOutput)
                    prodCount = prodCount + resultJSON.Rows.Count

                    swStopTime.Stop()

                    Dim strVal As String = "Update " & prodList.Count & " Records: "
                    swXtraTime.Add(strVal & vbTab & Format(swStopTime.Elapsed.TotalSeconds, "0.000"))
                    swStopTime.Reset()

                    swStopTime.Start()


                Next

                swStopTime.Stop()
                strOutput = "Success~" & prodCount

            End With

        Catch ex As Exception
            ' Any "!" inside the message is removed before one is put in front. Callers can then
            ' rely on the first character alone to spot a failure.
            strOutput = "!" & ex.Message.Replace("!", "")
        End Try

        Return strOutput

    End Function

    ''' <summary>
    ''' Accepts only non-empty names made of letters, digits and underscores. For example, "Desc_2"
    ''' passes, while "Desc 2", "a.b" and "" fail. Char.IsLetterOrDigit also accepts non-ASCII
    ''' letters.
    ''' </summary>
    Private Shared Function isPlainFieldName(ByVal name As String) As Boolean
        If String.IsNullOrEmpty(name) Then Return False
        For Each c As Char In name
            If Not (Char.IsLetterOrDigit(c) OrElse c = "_"c) Then Return False
        Next
        Return True
    End Function

End Class
