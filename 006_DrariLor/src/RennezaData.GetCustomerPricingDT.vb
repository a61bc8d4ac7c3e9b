' Looks up customer pricing and product stock, and returns the results as DataTables or as a
' two-table DataSet. The three wrapper functions pack their arguments into an Object array and
' pass it to the matching PeachOnlineServer method, whose result they return. PartnoSearch and
' SKUSearch follow one flow: check the access code, build ResponseTable and PartsResponseTable
' with identical schemas, log in, and read the database folder from renneza.ini into the class
' field dbLcn. They then fetch product rows through GetProductPriceDS, retrying once on failure
' and timing the call into PbsPerf.Log when that file exists.
Imports PeachOnlineServer
Imports System.Web
Imports System.Security.Cryptography
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.IO
Imports System.Data.Sql
Imports System.Data.SqlClient
Imports System.Data.OleDb
Imports Microsoft
Imports System.Math


Partial Class RennezaData

    ''' <summary>
    ''' Pricing goes through the server object's array-based method, so each argument is identified
    ''' only by its slot; index 9 carries FuturePricing, and the optional arguments are sent even
    ''' when left at their defaults ("" or False).
    ''' </summary>
    Private Function GetCustomerPricingDT(ByVal dtProduct As DataTable, _
                                       ByVal DBLocation As String, _
                                       ByVal CustCode As String, _
                                       ByVal RebateYN As Boolean, _
                                       ByVal PromoYN As Boolean, _
                                       Optional ByVal F8Only As Boolean = False, _
                                       Optional ByVal ServerIP As String = "", _
                                       Optional ByVal showqtypriceYN As Boolean = False, _
                                       Optional ByVal PricingDate As String = "", _
                                       Optional ByVal FuturePricing As Boolean = False) As DataTable

        Dim cPrice As New PeachOnlineServer.PeachOnlineServer
        Dim arrPara(10) As Object  'Add one more parameter for futurepricing
        Dim dtResult As DataTable
        ' Slot order is the whole contract with GetCustomerPricingDTObj: inserting a parameter in
        ' the middle shifts every later index.
        arrPara(0) = dtProduct
        arrPara(1) = DBLocation
        arrPara(2) = CustCode
        arrPara(3) = RebateYN
        arrPara(4) = PromoYN
        arrPara(5) = F8Only
        arrPara(6) = ServerIP
        arrPara(7) = showqtypriceYN
        arrPara(8) = PricingDate
        arrPara(9) = FuturePricing
        dtResult = cPrice.GetCustomerPricingDTObj(arrPara)

        Return dtResult

    End Function
    ''' <summary>
    ''' Same positional-array pattern as GetCustomerPricingDT, with the reference-part table,
    ''' database location and customer code in slots 0 to 2.
    ''' </summary>
    Friend Function GetCustomerRefPricingDT(ByVal dtRefPart As DataTable, _
                                       ByVal DBLocation As String, _
                                       ByVal CustCode As String) As DataTable

        Dim cPrice As New PeachOnlineServer.PeachOnlineServer
        Dim arrPara(3) As Object
        Dim dtResult As DataTable
        arrPara(0) = dtRefPart
        arrPara(1) = DBLocation
        arrPara(2) = CustCode
        dtResult = cPrice.GetCustomerRefPricingDTObj(arrPara)

        Return dtResult

    End Function

    ''' <summary>
    ''' The result is returned by assigning to the function name; the string comes straight from
    ''' AddProductsFromRefFileObj.
    ''' </summary>
    Friend Function AddProductsFromRefFile(ByVal refSKUs As String, ByVal DBLocation As String) As String
        Dim cPrice As New PeachOnlineServer.PeachOnlineServer
        Dim arrPara(2) As Object

        arrPara(0) = refSKUs
        arrPara(1) = DBLocation
        AddProductsFromRefFile = cPrice.AddProductsFromRefFileObj(arrPara)

    End Function

    ''' <summary>
    ''' Searches Product by part number and/or description and returns ResponseTable (overall
    ''' status) plus PartsResponseTable (one row per match, or one row with Lineitemreturncode 1
    ''' when nothing matched).
    ''' </summary>
    Friend Function PartnoSearch(ByVal AccessCode As String, ByVal CustomerID As String, ByVal PartNoStr As String, _
                                ByVal PartNoPartial As Boolean, ByVal DescriptionStr As String, _
                                ByVal DescriptionPartial As Boolean) As DataSet
        Dim row As DataRow
        Dim PartResponseTable As DataTable
        Dim dtResponse As DataTable
        Dim MyDataSet As New DataSet

        dtResponse = MyDataSet.Tables.Add("ResponseTable")
        PartResponseTable = MyDataSet.Tables.Add("PartsResponseTable")

        ' Fails with Nothing, not an empty DataSet, so callers must test for Nothing before
        ' reading the tables.
        If ValidatePwd(AccessCode) = False Then Return Nothing

        ' Build ResponseTable and its schema.
        dtResponse.Columns.Add("responseID", Type.GetType("System.String"))
        dtResponse.Columns.Add("responsestatus", Type.GetType("System.Int64"))
        dtResponse.Columns.Add("Acct status", Type.GetType("System.Int64"))
        dtResponse.Columns.Add("QohType", Type.GetType("System.Int64"))

        ' Build PartsResponseTable and it schema.
        PartResponseTable.Columns.Add("Id", Type.GetType("System.Int64"))
        PartResponseTable.Columns.Add("Lineitemreturncode", Type.GetType("System.Int64"))
        PartResponseTable.Columns.Add("SKU", Type.GetType("System.String"))
        PartResponseTable.Columns.Add("PartNo", Type.GetType("System.String"))
        PartResponseTable.Columns.Add("Description", Type.GetType("System.String"))
        PartResponseTable.Columns.Add("List", Type.GetType("System.Double"))
        PartResponseTable.Columns.Add("Nett", Type.GetType("System.Double"))
        PartResponseTable.Columns.Add("minsell", Type.GetType("System.Double"))
        PartResponseTable.Columns.Add("qohtype", Type.GetType("System.Int64"))
        PartResponseTable.Columns.Add("QohLocal", Type.GetType("System.Int64"))
        PartResponseTable.Columns.Add("QohTotal", Type.GetType("System.Int64"))
        PartResponseTable.Columns.Add("VirtInv", Type.GetType("System.Int64"))
        PartResponseTable.Columns.Add("AreaQty", Type.GetType("System.String"))

        If ServerLogin() Then
            Dim iMaxPartsInGridTemp As Integer
            Dim rows As Integer
            Dim mySearchDR As DataRow
            Dim strSQL As String
            Dim mysearchDs As DataSet
            Dim sr As StreamReader
            Dim RRPName As String
            Dim StockOption As Boolean

            iMaxPartsInGridTemp = dtResponse.Rows.Count
            mysearchDs = New DataSet

            Dim strWhere As String = ""

            ' Trim(x) > "" is true for any non-blank text. In the partial case the part number is
            ' a prefix match: "AB'1" becomes Part like  'AB''1*', with single quotes doubled so
            ' they stay inside the literal.
            If Trim(PartNoStr) > "" Then
                If PartNoPartial Then
                    strWhere = strWhere & "Part like  '" & Replace(PartNoStr, "'", "''") & "" & "*'"
                Else
                    strWhere = strWhere & "Part = '" & Replace(PartNoStr, "'", "''") & "" & "'"
                End If
            End If

            ' Both filters apply together when both are given, joined with " and ".
            If Trim(DescriptionStr) > "" Then
                If strWhere > "" Then
                    strWhere = strWhere & " and "
                End If
                If DescriptionPartial Then
                    ' Partial description matches anywhere in the text: "BRAKE" gives Descr like
                    ' '*BRAKE*'.
                    strWhere = strWhere & "Descr like  '" & "*" & Replace(DescriptionStr, "'", "''") & "*'"
                Else
                    ' The non-partial description still ends in a wildcard, so it is a prefix
                    ' match: "BRAKE" gives Descr like 'BRAKE*'.
                    strWhere = strWhere & "Descr like '" & Replace(DescriptionStr, "'", "''") & "" & "*'"
                End If
            End If

            ' dbLcn is a class field. When renneza.ini is missing it keeps whatever value it already
            ' held.
            If System.IO.File.Exists(AppDomain.CurrentDomain.BaseDirectory & "renneza.ini") Then
                sr = File.OpenText(AppDomain.CurrentDomain.BaseDirectory & "renneza.ini")
                dbLcn = sr.ReadLine()
                sr.Close()
            End If

            ' StockOption decides how LocalQty is computed below, and RRPName is the column name
            ' read for the List price of each row.
            StockOption = GetStockOption()
            RRPName = GetRRPOption()

            ' LocalQty is selected as a constant 0 so that the column exists to be overwritten for
            ' each row in the loop.
            strSQL = "Select UID,Part,Barcode,Descr,Price1,Price2,Price3,Price4,Price5,Price6,InStkQty,CustOrdQty,JCOrdQty, 0 as LocalQty from Product where " & strWhere & " Order By Part"

            Dim sw As New Stopwatch
            sw.Start()

            ' GetProductPriceDS reports failure by starting DataSetName with "!". The query is
            ' retried once after Delay(), and whatever the second call returns is used.
            mysearchDs = GetProductPriceDS(strSQL, "Product", dbLcn, CustomerID, 10)

            If Mid(mysearchDs.DataSetName, 1, 1) = "!" Then
                Delay()
                mysearchDs = GetProductPriceDS(strSQL, "Product", dbLcn, CustomerID, 10)
            End If
            sw.Stop()
            ' Timing is logged only when PbsPerf.Log already exists, and any logging exception is
            ' swallowed so it cannot change the search result.
            Try
                If File.Exists(AppDomain.CurrentDomain.BaseDirectory & "PbsPerf.Log") Then
                    Dim ss As String
                    Dim repss As String = ""
                    Dim tot As String = ""
                    If Mid(mysearchDs.DataSetName, 1, 1) = "!" Then
                        repss = mysearchDs.DataSetName
                        ' The search arguments and the failure text are written only for failed
                        ' lookups. Successful calls log empty fields for them.
                        tot = CustomerID & " " & PartNoStr & " " & Str(PartNoPartial) & " " & DescriptionStr & " " & Str(DescriptionPartial)
                    End If
                    ' Milliseconds are turned into seconds with three decimals, for example 1234
                    ' ms gives "1.234".
                    Dim elapsed As String = (sw.ElapsedMilliseconds / 1000).ToString("0.##0")
                    ss = Now.ToString("dd/MMM/yy HH:mm:ss") & ", " & elapsed & ", OWS, partnosearch, " & tot & ", " & repss
                    updatePBSPerfLog(AppDomain.CurrentDomain.BaseDirectory & "PbsPerf.Log", ss)
                End If
            Catch ex As Exception

            End Try

            If Mid(mysearchDs.DataSetName, 1, 1) <> "!" Then
                ' On an empty result no ResponseTable row is added; only the single
                ' PartsResponseTable row with Lineitemreturncode 1 tells the caller nothing
                ' matched.
                If mysearchDs.Tables(0).Rows.Count > 0 Then
                    row = dtResponse.NewRow
                    row.Item("responseid") = 1
                    row.Item("responsestatus") = 1
                    row.Item("Acct status") = 0
                    MyDataSet.Tables("ResponseTable").Rows.Add(row)
                    For rows = 0 To mysearchDs.Tables(0).Rows.Count - 1
                        row = MyDataSet.Tables("PartsResponseTable").NewRow
                        mySearchDR = mysearchDs.Tables(0).Rows(rows)
                        ' A failure on any field here leaves the remaining columns of this row
                        ' DBNull, and the row is added below with Lineitemreturncode 1 and minsell 1.
                        Try
                            If (StockOption = True) Then
                                ' Available stock nets out committed quantities, for example
                                ' InStkQty 10, CustOrdQty 3 and JCOrdQty 2 give LocalQty 5.
                                ' Without StockOption it is just 10.
                                mySearchDR.Item("LocalQty") = fnVal(mySearchDR.Item("InStkQty")) - fnVal(mySearchDR.Item("CustOrdQty")) - _
                                    fnVal(mySearchDR.Item("JCOrdQty"))
                            Else
                                mySearchDR.Item("LocalQty") = fnVal(mySearchDR.Item("InStkQty"))
                            End If
                            row.Item("Id") = mySearchDR.Item("UID")
                            row.Item("PartNo") = Trim(mySearchDR.Item("Part") & "")
                            row.Item("Description") = Trim(mySearchDR.Item("Descr") & "")

                            row.Item("lineitemreturncode") = 0
                            row.Item("sku") = mySearchDR.Item("UID")
                            row.Item("qohtype") = 1
                            ' Local and total on-hand quantities are both set to the same LocalQty
                            ' value.
                            row.Item("qohlocal") = Val(mySearchDR.Item("LocalQty"))
                            row.Item("qohtotal") = Val(mySearchDR.Item("LocalQty"))
                            ' The list price comes from whichever column GetRRPOption named and is
                            ' passed through Rounding with 0.01. If that name is not a column of
                            ' the result, the Catch marks the row.
                            row.Item("list") = Rounding(Val(mySearchDR.Item(RRPName)), 0.01)
                            ' CustomerPrice and AreaQty are not in the select list, so these lines
                            ' depend on the dataset returned by GetProductPriceDS carrying those
                            ' columns.
                            row.Item("nett") = Rounding(Val(mySearchDR.Item("CustomerPrice")), 0.01)
                            row.Item("AreaQty") = Trim(mySearchDR.Item("AreaQty") & "")
                        Catch ex As Exception
                            row.Item("lineitemreturncode") = 1
                        End Try
                        ' minsell is set outside the Try, so even failed rows carry it before
                        ' being added.
                        row.Item("minsell") = 1
                        MyDataSet.Tables("PartsResponseTable").Rows.Add(row)
                    Next

                Else
                    row = MyDataSet.Tables("PartsResponseTable").NewRow
                    row.Item("lineitemreturncode") = 1
                    MyDataSet.Tables("PartsResponseTable").Rows.Add(row)
                End If

                If mysearchDs.Tables.Count > 0 Then
                    ' Empties the search table once its rows have been copied into the response.
                    mysearchDs.Tables(0).Rows.Clear()
                End If
            Else
                ' Both attempts at GetProductPriceDS failed: the response is a status-0 row with
                ' no part rows.
                row = dtResponse.NewRow
                row.Item("responseid") = 1
                row.Item("responsestatus") = 0
                MyDataSet.Tables("ResponseTable").Rows.Add(row)
            End If

        Else
            ' Login failure gives the same status-0 response as a failed lookup, with an empty
            ' PartsResponseTable.
            row = dtResponse.NewRow
            row.Item("responseid") = 1
            row.Item("responsestatus") = 0
            MyDataSet.Tables("ResponseTable").Rows.Add(row)
        End If

        Return MyDataSet

    End Function


    ''' <summary>
    ''' Resolves one reference SKU through the RefPart table to at most one Product row and returns
    ''' the same two-table shape as PartnoSearch. When no Product row can be priced, it falls back
    ''' to RefPart's own description and prices.
    ''' </summary>
    Friend Function SKUSearch(ByVal AccessCode As String, ByVal CustomerID As String, ByVal SKUStr As String) As DataSet
        Dim row As DataRow
        Dim PartResponseTable As DataTable
        Dim dtResponse As DataTable
        Dim MyDataSet As New DataSet

        dtResponse = MyDataSet.Tables.Add("ResponseTable")
        PartResponseTable = MyDataSet.Tables.Add("PartsResponseTable")

        ' As in PartnoSearch, an invalid access code yields Nothing.
        If ValidatePwd(AccessCode) = False Then Return Nothing

        ' Build ResponseTable and its schema.
        dtResponse.Columns.Add("responseID", Type.GetType("System.String"))
        dtResponse.Columns.Add("responsestatus", Type.GetType("System.Int64"))
        dtResponse.Columns.Add("Acct status", Type.GetType("System.Int64"))
        dtResponse.Columns.Add("QohType", Type.GetType("System.Int64"))

        ' Build PartsResponseTable and it schema.
        PartResponseTable.Columns.Add("Id", Type.GetType("System.Int64"))
        PartResponseTable.Columns.Add("Lineitemreturncode", Type.GetType("System.Int64"))
        PartResponseTable.Columns.Add("SKU", Type.GetType("System.String"))
        PartResponseTable.Columns.Add("PartNo", Type.GetType("System.String"))
        PartResponseTable.Columns.Add("Description", Type.GetType("System.String"))
        PartResponseTable.Columns.Add("List", Type.GetType("System.Double"))
        PartResponseTable.Columns.Add("Nett", Type.GetType("System.Double"))
        PartResponseTable.Columns.Add("minsell", Type.GetType("System.Double"))
        PartResponseTable.Columns.Add("qohtype", Type.GetType("System.Int64"))
        PartResponseTable.Columns.Add("QohLocal", Type.GetType("System.Int64"))
        PartResponseTable.Columns.Add("QohTotal", Type.GetType("System.Int64"))
        PartResponseTable.Columns.Add("VirtInv", Type.GetType("System.Int64"))
        PartResponseTable.Columns.Add("AreaQty", Type.GetType("System.String"))

        If ServerLogin() Then
            Dim iMaxPartsInGridTemp As Integer
            Dim mySearchDR As DataRow
            Dim dbengine As DAO.DBEngine
            Dim mysearchDs As DataSet
            Dim db1 As DAO.Database
            Dim db2 As DAO.Database
            Dim recSet As DAO.Recordset
            Dim recSet2 As DAO.Recordset
            Dim recSet3 As DAO.Recordset
            Dim sr As StreamReader
            Dim RRPName As String
            Dim StockOption As Boolean

            iMaxPartsInGridTemp = dtResponse.Rows.Count
            mysearchDs = New DataSet

            If System.IO.File.Exists(AppDomain.CurrentDomain.BaseDirectory & "renneza.ini") Then
                sr = File.OpenText(AppDomain.CurrentDomain.BaseDirectory & "renneza.ini")
                dbLcn = sr.ReadLine()
                sr.Close()
            End If

            StockOption = GetStockOption()
            RRPName = GetRRPOption()

            ' The lookup uses DAO indexed Seek on the Access files instead of SQL, so each table
            ' must have an index selected before Seek is called.
            dbengine = New DAO.DBEngine
            Try
            ' Both databases are opened non-exclusive and read-only with the configured password.
            ' The Try has no Catch, so any error here propagates to the caller after Finally
            ' closes what was opened.
            db1 = dbengine.OpenDatabase(dbLcn & "\" & "PBS.Mdb", False, True, ";pwd=" & dbPwd)
            db2 = dbengine.OpenDatabase(dbLcn & "\" & "PBSRef.Mdb", False, True, ";pwd=" & dbPwd)
            recSet = db1.OpenRecordset("Product")
            recSet.Index = "BarCode"
            recSet2 = db1.OpenRecordset("ProdAlt")
            recSet2.Index = "SuppBCode"
            recSet3 = db2.OpenRecordset("RefPart")
            recSet3.Index = "OEM"
            ' Exact match of the requested SKU against RefPart's OEM index. NoMatch then tells
            ' whether the reference part exists at all.
            recSet3.Seek("=", SKUStr)

            If recSet3.NoMatch = False Then

                row = dtResponse.NewRow
                row.Item("responseid") = 1
                row.Item("responsestatus") = 1
                row.Item("Acct status") = 0
                MyDataSet.Tables("ResponseTable").Rows.Add(row)
                Dim itotcount As Integer = 0
                Dim PPart As Integer

                PPart = 0
                ' Barcodes longer than 7 characters are tried first against Product's BarCode
                ' index, falling back to the OEM code. An 8-character barcode is tried, but a
                ' 7-character one goes straight to OEM.
                If Len(Trim(recSet3.Fields("BarCode").Value & "")) > 7 Then
                    recSet.Index = "BarCode"
                    recSet.Seek("=", Trim(recSet3.Fields("BarCode").Value & ""))
                    If recSet.NoMatch = False Then
                        PPart = Val(recSet.Fields("UID").Value & "")
                    Else
                        If Len(Trim(recSet3.Fields("OEM").Value & "")) > 0 Then
                            recSet.Index = "OEM"
                            recSet.Seek("=", Trim(recSet3.Fields("OEM").Value & ""))
                            If recSet.NoMatch = False Then
                                PPart = Val(recSet.Fields("UID").Value & "")
                            End If
                        End If
                    End If
                Else
                    ' With no usable barcode, only the OEM code can link the reference part to a
                    ' Product row. If it is blank, PPart stays 0.
                    If Len(Trim(recSet3.Fields("OEM").Value & "")) > 0 Then
                        recSet.Index = "OEM"
                        recSet.Seek("=", Trim(recSet3.Fields("OEM").Value & ""))
                        If recSet.NoMatch = False Then
                            PPart = Val(recSet.Fields("UID").Value & "")
                        End If
                    End If
                End If

                ' PPart is the matched Product UID, and 0 means no link was found.
                If PPart > 0 Then
                    Dim strProd As String
                    strProd = "Select UID,Part,Barcode,Descr,Price1,Price2,Price3,Price4,Price5,Price6,InStkQty,CustOrdQty,JCOrdQty, 0 as LocalQty from Product where uid=" & Trim(Str(PPart))

                    Dim sw As New Stopwatch
                    sw.Start()

                    mysearchDs = GetProductPriceDS(strProd, "Product", dbLcn, CustomerID, 10)
                    If Mid(mysearchDs.DataSetName, 1, 1) = "!" Then
                        Delay()
                        mysearchDs = GetProductPriceDS(strProd, "Product", dbLcn, CustomerID, 10)
                    End If
                    sw.Stop()

                    ' A failed retry or an empty result resets PPart to 0, which sends control to
                    ' the RefPart fallback row below instead of reading a missing row.
                    If Mid(mysearchDs.DataSetName, 1, 1) = "!" Then
                        PPart = 0
                    ElseIf mysearchDs.Tables(0).Rows.Count = 0 Then
                        PPart = 0
                    End If

                    Try
                        If File.Exists(AppDomain.CurrentDomain.BaseDirectory & "PbsPerf.Log") Then
                            Dim ss As String
                            Dim repss As String = ""
                            Dim tot As String = ""
                            If Mid(mysearchDs.DataSetName, 1, 1) = "!" Then
                                repss = mysearchDs.DataSetName
                                tot = CustomerID & " " & SKUStr
                            End If
                            Dim elapsed As String = (sw.ElapsedMilliseconds / 1000).ToString("0.##0")
                            ss = Now.ToString("dd/MMM/yy HH:mm:ss") & ", " & elapsed & ", OWS, skusearch, " & tot & ", " & repss
                            updatePBSPerfLog(AppDomain.CurrentDomain.BaseDirectory & "PbsPerf.Log", ss)
                        End If
                    Catch ex As Exception

                    End Try

                End If

                ' Only the first returned row is used, since the query selects by a single UID.
                If PPart > 0 Then
                    row = MyDataSet.Tables("PartsResponseTable").NewRow
                    itotcount = 0
                    mySearchDR = mysearchDs.Tables(0).Rows(0)
                    If (StockOption = True) Then

                        ' Same stock netting as PartnoSearch, for example 10 - 3 - 2 = 5 when
                        ' StockOption is on.
                        mySearchDR.Item("LocalQty") = fnVal(mySearchDR.Item("InStkQty")) - fnVal(mySearchDR.Item("CustOrdQty")) - _
                              fnVal(mySearchDR.Item("JCOrdQty"))

                    Else
                        mySearchDR.Item("LocalQty") = fnVal(mySearchDR.Item("InStkQty"))
                    End If
                    row.Item("Id") = mySearchDR.Item("UID")
                    row.Item("PartNo") = Trim(mySearchDR.Item("Part") & "")
                    row.Item("Description") = Trim(mySearchDR.Item("Descr") & "")
                    row.Item("lineitemreturncode") = 0
                    row.Item("sku") = mySearchDR.Item("UID")
                    row.Item("qohtype") = 1
                    row.Item("qohlocal") = Val(mySearchDR.Item("LocalQty") & "")
                    row.Item("qohtotal") = Val(mySearchDR.Item("LocalQty") & "")
                    row.Item("list") = Rounding(Val(mySearchDR.Item(RRPName)), 0.01)
                    row.Item("nett") = Rounding(Val(mySearchDR.Item("CustomerPrice") & ""), 0.01)
                    row.Item("AreaQty") = Trim(mySearchDR.Item("AreaQty") & "")
                    row.Item("minsell") = 1

                    MyDataSet.Tables("PartsResponseTable").Rows.Add(row)
                Else
                    ' Fallback row built from RefPart alone: SKU 0 and zero quantities mark it as
                    ' having no stocked product, with List and Nett taken from PriceA and PriceB.
                    row = MyDataSet.Tables("PartsResponseTable").NewRow
                    row.Item("Id") = recSet3.Fields("UID").Value
                    row.Item("PartNo") = Trim(recSet3.Fields("Part").Value & "")
                    row.Item("Description") = Trim(recSet3.Fields("Desc").Value & "")
                    row.Item("lineitemreturncode") = 0
                    row.Item("sku") = 0
                    row.Item("qohtype") = 1
                    row.Item("qohlocal") = 0
                    row.Item("qohtotal") = 0
                    row.Item("list") = Rounding(Val(recSet3.Fields("PriceA").Value & ""), 0.01)
                    row.Item("nett") = Rounding(Val(recSet3.Fields("PriceB").Value & ""), 0.01)
                    row.Item("minsell") = 1

                    MyDataSet.Tables("PartsResponseTable").Rows.Add(row)

                End If
            Else
                ' The SKU was not found in RefPart: status 0 and no part rows.
                row = dtResponse.NewRow
                row.Item("responseid") = 1
                row.Item("responsestatus") = 0
                MyDataSet.Tables("ResponseTable").Rows.Add(row)
            End If
            Finally
            ' Recordsets are closed before their databases, and each close is guarded because an
            ' earlier failure may have left some of them unopened.
            If recSet IsNot Nothing Then recSet.Close()
            If recSet2 IsNot Nothing Then recSet2.Close()
            If recSet3 IsNot Nothing Then recSet3.Close()
            If db2 IsNot Nothing Then db2.Close()
            If db1 IsNot Nothing Then db1.Close()
            End Try
        End If

        Return MyDataSet

    End Function

End Class
