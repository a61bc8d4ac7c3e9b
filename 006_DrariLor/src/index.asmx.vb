' Answers part-number and SKU searches and forwards three pricing or reference calls to
' PeachOnlineServer, each packing its arguments by position into one Object array. Both search
' methods check the access code and build a DataSet with a "ResponseTable" status table and a
' "PartsResponseTable" line table. After ServerLogin they reload the shared dbLcn field from the
' first line of renneza.ini and query through GetProductPriceDS, retrying once after Delay when
' the returned DataSetName starts with "!". Each result row is mapped into the fixed response
' columns, and the timing is appended to PbsPerf.Log when that file exists.
Imports System.IO
Imports ACCESS = Microsoft.Office.Interop.Access.Dao

Partial Friend Class RennezaData12
    ''' <summary>
    ''' Declares an 11-slot array (upper bound 10) and fills slots 0 to 9 in parameter order;
    ''' GetCustomerPricingDTObj receives them only by position, so reordering slots here changes
    ''' their meaning there.
    ''' </summary>
    Private Function GetCustomerPricingDT(ByVal dtProduct As DataTable, ByVal DBLocation As String, ByVal CustCode As String, ByVal RebateYN As Boolean, ByVal PromoYN As Boolean, Optional ByVal F8Only As Boolean = False, Optional ByVal ServerIP As String = "", Optional ByVal showqtypriceYN As Boolean = False, Optional ByVal PricingDate As String = "", Optional ByVal FuturePricing As Boolean = False) As System.Data.DataTable
        Dim source As PeachOnlineServer.PeachOnlineServer
        Dim args(10) As Object
        args(0) = dtProduct
        args(1) = DBLocation
        args(2) = CustCode
        args(3) = RebateYN
        args(4) = PromoYN
        args(5) = F8Only
        args(6) = ServerIP
        args(7) = showqtypriceYN
        args(8) = PricingDate
        args(9) = FuturePricing
        source = New PeachOnlineServer.PeachOnlineServer
        Return source.GetCustomerPricingDTObj(args)
    End Function

    ''' <summary>
    ''' Same by-position forwarding as GetCustomerPricingDT: a 4-slot array with slots 0 to 2
    ''' filled, sent to GetCustomerRefPricingDT on a new PeachOnlineServer instance.
    ''' </summary>
    Friend Function GetCustomerRefPricingDT(ByVal dtRefPart As DataTable, ByVal DBLocation As String, ByVal CustCode As String) As System.Data.DataTable
        Dim source As PeachOnlineServer.PeachOnlineServer
        Dim args(3) As Object
        args(0) = dtRefPart
        args(1) = DBLocation
        args(2) = CustCode
        source = New PeachOnlineServer.PeachOnlineServer
        Return source.GetCustomerRefPricingDTObj(args)
    End Function

    ''' <summary>
    ''' Forwards the reference SKU string and database folder in a 3-slot array and returns whatever
    ''' string AddProductsFromRefFileObj produces.
    ''' </summary>
    Friend Function AddProductsFromRefFile(ByVal refSKUs As String, ByVal DBLocation As String) As String
        Dim source As PeachOnlineServer.PeachOnlineServer
        Dim args(2) As Object
        args(0) = refSKUs
        args(1) = DBLocation
        source = New PeachOnlineServer.PeachOnlineServer
        Return source.AddProductsFromRefFileObj(args)
    End Function

    ''' <summary>
    ''' Returns Nothing on a bad access code; otherwise returns the two-table DataSet. ResponseTable
    ''' gets responsestatus 1 when rows are found, and 0 when login or the query fails.
    ''' </summary>
    Friend Function PartnoSearch(ByVal AccessCode As String, ByVal CustomerID As String, ByVal PartNoStr As String, ByVal PartNoPartial As Boolean, ByVal DescriptionStr As String, ByVal DescriptionPartial As Boolean) As DataSet
        Dim ID As Integer
        Dim dtrowNew As DataRow
        Dim dttblPartsResponseTable As DataTable
        Dim dttblResponseTable As DataTable
        Dim dtsReturn As New DataSet
        dttblResponseTable = dtsReturn.Tables.Add("ResponseTable")
        dttblPartsResponseTable = dtsReturn.Tables.Add("PartsResponseTable")

        ' The two tables are already added but have no columns yet; callers must test for Nothing
        ' rather than an empty DataSet.
        If Not (ValidatePwd(AccessCode)) Then
            Return Nothing
        End If
        dttblResponseTable.Columns.Add("responseID", Type.GetType("System.String"))
        dttblResponseTable.Columns.Add("responsestatus", Type.GetType("System.Int64"))
        dttblResponseTable.Columns.Add("Acct status", Type.GetType("System.Int64"))
        dttblResponseTable.Columns.Add("QohType", Type.GetType("System.Int64"))
        dttblPartsResponseTable.Columns.Add("Id", Type.GetType("System.Int64"))
        dttblPartsResponseTable.Columns.Add("Lineitemreturncode", Type.GetType("System.Int64"))
        dttblPartsResponseTable.Columns.Add("SKU", Type.GetType("System.String"))
        dttblPartsResponseTable.Columns.Add("PartNo", Type.GetType("System.String"))
        dttblPartsResponseTable.Columns.Add("Description", Type.GetType("System.String"))
        dttblPartsResponseTable.Columns.Add("List", Type.GetType("System.Double"))
        dttblPartsResponseTable.Columns.Add("Nett", Type.GetType("System.Double"))
        dttblPartsResponseTable.Columns.Add("minsell", Type.GetType("System.Double"))
        dttblPartsResponseTable.Columns.Add("qohtype", Type.GetType("System.Int64"))
        dttblPartsResponseTable.Columns.Add("QohLocal", Type.GetType("System.Int64"))
        dttblPartsResponseTable.Columns.Add("QohTotal", Type.GetType("System.Int64"))
        dttblPartsResponseTable.Columns.Add("VirtInv", Type.GetType("System.Int64"))
        dttblPartsResponseTable.Columns.Add("AreaQty", Type.GetType("System.String"))

        If ServerLogin() Then
            ID = dttblResponseTable.Rows.Count
            Dim dtsProduct As New DataSet
            Dim wc As String = ""
            ' A string compared with "" using > is True for any non-empty text, so a blank or
            ' all-space PartNoStr adds no part filter. Single quotes are doubled, so partial
            ' "O'Ne" becomes Part like  'O''Ne*', a prefix match using the * wildcard.
            If Trim(PartNoStr) > "" Then
                If PartNoPartial Then
                    wc += "Part like  '" & Replace(PartNoStr, "'", "''") & "*'"
                Else
                    wc += "Part = '" & Replace(PartNoStr, "'", "''") & "'"
                End If
            End If
            If Trim(DescriptionStr) > "" Then
                ' When both filters are given they are joined with "and", so a row must satisfy
                ' both.
                If wc > "" Then wc += " and "
                If DescriptionPartial Then
                    ' Partial puts * on both sides (contains). Non-partial still uses like with a
                    ' trailing * (starts with), so neither branch is an exact description match.
                    wc += "Descr like  '*" & Replace(DescriptionStr, "'", "''") & "*'"
                Else
                    wc += "Descr like '" & Replace(DescriptionStr, "'", "''") & "*'"
                End If
            End If

            ' The database folder is re-read from the first line of renneza.ini on every call. If
            ' the file is missing, dbLcn keeps whatever value it last held.
            If System.IO.File.Exists(System.AppDomain.CurrentDomain.BaseDirectory + "renneza.ini") Then
                Dim sr As StreamReader = File.OpenText(System.AppDomain.CurrentDomain.BaseDirectory + "renneza.ini")
                dbLcn = sr.ReadLine
                sr.Close()
            End If
            ' stkopt decides how LocalQty is derived per row. RRPopt is used below as a column
            ' name to pick the list price.
            Dim stkopt As Boolean = GetStockOption()
            Dim RRPopt As String = GetRRPOption()
            ' LocalQty is selected as a constant 0 placeholder and overwritten per row in the
            ' loop. CustomerPrice and AreaQty, read below, are not in this select list.
            Dim sql As String = "Select UID,Part,Barcode,Descr,Price1,Price2,Price3,Price4,Price5,Price6,InStkQty,CustOrdQty,JCOrdQty, 0 as LocalQty from Product where " & wc & " Order By Part"
            Dim sw As New Stopwatch
            sw.Start()
            ' A DataSetName beginning with "!" marks a failed fetch; the query is retried exactly
            ' once after Delay, and the second result is used either way.
            dtsProduct = GetProductPriceDS(sql, "Product", dbLcn, CustomerID, 10)
            If Mid(dtsProduct.DataSetName, 1, 1) = "!" Then
                Delay()
                dtsProduct = GetProductPriceDS(sql, "Product", dbLcn, CustomerID, 10)
            End If
            sw.Stop()
            Try
                ' Timing is logged only if PbsPerf.Log already exists, and any logging error is
                ' swallowed so it cannot change the search result.
                If System.IO.File.Exists(System.AppDomain.CurrentDomain.BaseDirectory & "PbsPerf.Log") Then
                    Dim L As String
                    Dim c As String
                    Dim fn As String = ""
                    Dim fnin As String = ""
                    ' Search inputs and the "!" DataSetName are written only for failed fetches;
                    ' successful lines leave both fields empty.
                    If Mid(dtsProduct.DataSetName, 1, 1) = "!" Then
                        fn = dtsProduct.DataSetName
                        fnin = CustomerID & " " & PartNoStr & " " & Str(PartNoPartial) & " " & DescriptionStr & " " & Str(DescriptionPartial)
                    End If
                    ' Elapsed milliseconds become seconds with three decimals, e.g. 1500 ms gives
                    ' "1.500" because the final 0 forces all three places.
                    c = (sw.ElapsedMilliseconds / 1000).ToString("0.##0")
                    L = Now.ToString("dd/MMM/yy HH:mm:ss") + ", " + c + ", OWS, partnosearch, " + fnin + ", " + fn
                    updatePBSPerfLog(System.AppDomain.CurrentDomain.BaseDirectory & "PbsPerf.Log", L)
                End If
            Catch ex As Exception
            End Try
            If Mid(dtsProduct.DataSetName, 1, 1) <> "!" Then
                If dtsProduct.Tables(0).Rows.Count > 0 Then
                    ' Header row: responseID "1" (a string column), responsestatus 1, Acct status
                    ' 0; QohType stays DBNull.
                    dtrowNew = dttblResponseTable.NewRow
                    dtrowNew(0) = 1
                    dtrowNew(1) = 1
                    dtrowNew(2) = 0
                    dtsReturn.Tables("ResponseTable").Rows.Add(dtrowNew)
                    ' ID is reused here as the row index into the fetched product table.
                    For ID = 0 To dtsProduct.Tables(0).Rows.Count - 1
                        dtrowNew = dtsReturn.Tables("PartsResponseTable").NewRow
                        Dim dr As DataRow = dtsProduct.Tables(0).Rows(ID)
                        ' An exception anywhere in this block leaves the rest of this row's fields
                        ' as DBNull, and the row is added below with Lineitemreturncode 1 and
                        ' minsell = 1.
                        Try
                            If stkopt Then
                                ' Example: InStkQty 10, CustOrdQty 3, JCOrdQty 2 gives LocalQty 5;
                                ' without the stock option it would be 10.
                                dr("LocalQty") = fnVal(dr("InStkQty")) - fnVal(dr("CustOrdQty")) - fnVal(dr("JCOrdQty"))
                            Else
                                dr("LocalQty") = fnVal(dr("InStkQty"))
                            End If
                            dtrowNew("Id") = dr("UID")
                            dtrowNew("PartNo") = Trim(dr("Part") & "")
                            dtrowNew("Description") = Trim(dr("Descr") & "")
                            dtrowNew("lineitemreturncode") = 0
                            ' SKU carries the same UID as Id, stored as text because the SKU
                            ' column is a String.
                            dtrowNew("sku") = dr("UID")
                            dtrowNew("qohtype") = 1
                            ' qohlocal and qohtotal both receive the same LocalQty value; no wider
                            ' stock total is computed here.
                            dtrowNew("qohlocal") = Val(dr("LocalQty"))
                            dtrowNew("qohtotal") = Val(dr("LocalQty"))
                            ' The list price comes from whichever column GetRRPOption names, and
                            ' nett from CustomerPrice, each passed through Rounding with a 0.01
                            ' step.
                            dtrowNew("list") = Rounding(Val(dr(RRPopt)), 0.01)
                            dtrowNew("nett") = Rounding(Val(dr("CustomerPrice")), 0.01)
                            dtrowNew("AreaQty") = Trim(dr("AreaQty") & "")
                        Catch ex As Exception
                            dtrowNew("lineitemreturncode") = 1
                        End Try
                        ' Set outside the Try, so even rows that failed mapping carry minsell 1.
                        dtrowNew("minsell") = 1
                        dtsReturn.Tables("PartsResponseTable").Rows.Add(dtrowNew)
                    Next
                Else
                    ' No matching products: only a PartsResponseTable row with Lineitemreturncode
                    ' (column 1) = 1 is added, and ResponseTable gets no row.
                    dtrowNew = dtsReturn.Tables("PartsResponseTable").NewRow
                    dtrowNew(1) = 1
                    dtsReturn.Tables("PartsResponseTable").Rows.Add(dtrowNew)
                End If
                If dtsProduct.Tables.Count > 0 Then
                    ' Clears the fetched rows once they have been copied into the response.
                    dtsProduct.Tables(0).Rows.Clear()
                End If
            Else
                ' Fetch still failed after the retry: the header row has responsestatus 0 and no
                ' part lines.
                dtrowNew = dttblResponseTable.NewRow
                dtrowNew(0) = 1
                dtrowNew(1) = 0
                dtsReturn.Tables("ResponseTable").Rows.Add(dtrowNew)
            End If
        Else
            ' ServerLogin failed: same header shape as a failed fetch, responseID "1" with status
            ' 0.
            dtrowNew = dttblResponseTable.NewRow
            dtrowNew(0) = 1
            dtrowNew(1) = 0
            dtsReturn.Tables("ResponseTable").Rows.Add(dtrowNew)
        End If

        Return dtsReturn
    End Function

    ''' <summary>
    ''' Looks SKUStr up as an OEM code in the reference database, then tries to find the local
    ''' product by barcode or OEM. If a priced product row is found it is returned; otherwise the
    ''' reference part's own prices are returned with zero stock.
    ''' </summary>
    Friend Function SKUSearch(ByVal AccessCode As String, ByVal CustomerID As String, ByVal SKUStr As String) As DataSet
        Dim ID As Integer
        Dim dtrowNew As DataRow
        Dim dttblPartsResponseTable As DataTable
        Dim dttblResponseTable As DataTable
        Dim dtsReturn As New DataSet
        dttblResponseTable = dtsReturn.Tables.Add("ResponseTable")
        dttblPartsResponseTable = dtsReturn.Tables.Add("PartsResponseTable")

        If Not (ValidatePwd(AccessCode)) Then
            Return Nothing
        End If
        dttblResponseTable.Columns.Add("responseID", Type.GetType("System.String"))
        dttblResponseTable.Columns.Add("responsestatus", Type.GetType("System.Int64"))
        dttblResponseTable.Columns.Add("Acct status", Type.GetType("System.Int64"))
        dttblResponseTable.Columns.Add("QohType", Type.GetType("System.Int64"))
        dttblPartsResponseTable.Columns.Add("Id", Type.GetType("System.Int64"))
        dttblPartsResponseTable.Columns.Add("Lineitemreturncode", Type.GetType("System.Int64"))
        dttblPartsResponseTable.Columns.Add("SKU", Type.GetType("System.String"))
        dttblPartsResponseTable.Columns.Add("PartNo", Type.GetType("System.String"))
        dttblPartsResponseTable.Columns.Add("Description", Type.GetType("System.String"))
        dttblPartsResponseTable.Columns.Add("List", Type.GetType("System.Double"))
        dttblPartsResponseTable.Columns.Add("Nett", Type.GetType("System.Double"))
        dttblPartsResponseTable.Columns.Add("minsell", Type.GetType("System.Double"))
        dttblPartsResponseTable.Columns.Add("qohtype", Type.GetType("System.Int64"))
        dttblPartsResponseTable.Columns.Add("QohLocal", Type.GetType("System.Int64"))
        dttblPartsResponseTable.Columns.Add("QohTotal", Type.GetType("System.Int64"))
        dttblPartsResponseTable.Columns.Add("VirtInv", Type.GetType("System.Int64"))
        dttblPartsResponseTable.Columns.Add("AreaQty", Type.GetType("System.String"))

        If ServerLogin() Then
            ID = dttblResponseTable.Rows.Count
            ' DAO objects start as Nothing so the Finally block closes only what was actually
            ' opened.
            Dim dtb As ACCESS.Database = Nothing
            Dim dtb2 As ACCESS.Database = Nothing
            Dim rstRefPart As ACCESS.Recordset = Nothing
            Dim rstProduct As ACCESS.Recordset = Nothing
            Dim rstPAlt As ACCESS.Recordset = Nothing
            Dim RRPopt As String
            Dim dtsProduct As New DataSet
            If System.IO.File.Exists(System.AppDomain.CurrentDomain.BaseDirectory + "renneza.ini") Then
                Dim sr As StreamReader = File.OpenText(System.AppDomain.CurrentDomain.BaseDirectory + "renneza.ini")
                dbLcn = sr.ReadLine
                sr.Close()
            End If
            Dim stkopt As Boolean = GetStockOption()
            RRPopt = GetRRPOption()
            Dim dao As New ACCESS.DBEngine
            Try

            ' Both databases are opened non-exclusive and read-only with the dbPwd password.
            ' PBS.Mdb holds products and PBSRef.Mdb holds reference parts.
            dtb = dao.OpenDatabase(dbLcn & "\PBS.Mdb", False, True, ";pwd=" & dbPwd)
            dtb2 = dao.OpenDatabase(dbLcn & "\PBSRef.Mdb", False, True, ";pwd=" & dbPwd)
            ' Opening by table name gives a table-type recordset, which is what allows Index and
            ' Seek to be used.
            rstProduct = dtb.OpenRecordset("Product")
            rstProduct.Index = "BarCode"
            rstPAlt = dtb.OpenRecordset("ProdAlt")
            rstPAlt.Index = "SuppBCode"
            rstRefPart = dtb2.OpenRecordset("RefPart")
            rstRefPart.Index = "OEM"
            ' Exact match of SKUStr against the RefPart OEM index; NoMatch reports whether a
            ' reference part was found.
            rstRefPart.Seek("=", SKUStr)

            If rstRefPart.NoMatch = False Then
                dtrowNew = dttblResponseTable.NewRow
                dtrowNew(0) = 1
                dtrowNew(1) = 1
                dtrowNew(2) = 0
                dtsReturn.Tables("ResponseTable").Rows.Add(dtrowNew)
                Dim UID As Integer
                UID = 0
                ' Only a trimmed barcode longer than 7 characters is tried, e.g. "12345678" (8) is
                ' used, while a shorter one goes straight to the OEM lookup. A barcode miss also
                ' falls back to OEM.
                If Len(Trim(rstRefPart.Fields("BarCode").Value & "")) > 7 Then
                    rstProduct.Index = "BarCode"
                    rstProduct.Seek("=", Trim(rstRefPart.Fields("BarCode").Value & ""))
                    If rstProduct.NoMatch = False Then
                        UID = Val(rstProduct.Fields("UID").Value & "")
                    Else
                        If Len(Trim(rstRefPart.Fields("OEM").Value & "")) > 0 Then
                            rstProduct.Index = "OEM"
                            rstProduct.Seek("=", Trim(rstRefPart.Fields("OEM").Value & ""))
                            If rstProduct.NoMatch = False Then
                                UID = Val(rstProduct.Fields("UID").Value & "")
                            End If
                        End If
                    End If
                Else
                    If Len(Trim(rstRefPart.Fields("OEM").Value & "")) > 0 Then
                        rstProduct.Index = "OEM"
                        rstProduct.Seek("=", Trim(rstRefPart.Fields("OEM").Value & ""))
                        If rstProduct.NoMatch = False Then
                            UID = Val(rstProduct.Fields("UID").Value & "")
                        End If
                    End If
                End If
                ' UID stays 0 unless a product matched and its UID field was a positive number.
                If UID > 0 Then
                    ' Str puts a leading space before positive numbers (Str(42) is " 42"), hence
                    ' the Trim.
                    Dim sql As String = "Select UID,Part,Barcode,Descr,Price1,Price2,Price3,Price4,Price5,Price6,InStkQty,CustOrdQty,JCOrdQty, 0 as LocalQty from Product where uid=" & Trim(Str(UID))
                    Dim sw As New Stopwatch
                    sw.Start()
                    dtsProduct = GetProductPriceDS(sql, "Product", dbLcn, CustomerID, 10)
                    If Mid(dtsProduct.DataSetName, 1, 1) = "!" Then
                        Delay()
                        dtsProduct = GetProductPriceDS(sql, "Product", dbLcn, CustomerID, 10)
                    End If
                    sw.Stop()
                    ' A failed or empty fetch resets UID to 0, so the reference-part fallback
                    ' below is used instead of reading a missing row.
                    If Mid(dtsProduct.DataSetName, 1, 1) = "!" Then
                        UID = 0
                    Else
                        If dtsProduct.Tables(0).Rows.Count = 0 Then UID = 0
                    End If
                    Try
                        If System.IO.File.Exists(System.AppDomain.CurrentDomain.BaseDirectory & "PbsPerf.Log") Then
                            Dim L As String
                            Dim c As String
                            Dim fn As String = ""
                            Dim fnin As String = ""
                            If Mid(dtsProduct.DataSetName, 1, 1) = "!" Then
                                fn = dtsProduct.DataSetName
                                fnin = CustomerID & " " & SKUStr
                            End If
                            c = (sw.ElapsedMilliseconds / 1000).ToString("0.##0")
                            L = Now.ToString("dd/MMM/yy HH:mm:ss") + ", " + c + ", OWS, skusearch, " + fnin + ", " + fn
                            updatePBSPerfLog(System.AppDomain.CurrentDomain.BaseDirectory & "PbsPerf.Log", L)
                        End If
                    Catch ex As Exception
                    End Try
                End If
                If UID > 0 Then
                    dtrowNew = dtsReturn.Tables("PartsResponseTable").NewRow
                    ID = 0
                    ' Only the first returned row is used; the uid filter is expected to give at
                    ' most one.
                    Dim dr As DataRow = dtsProduct.Tables(0).Rows(0)
                    If stkopt Then
                        dr("LocalQty") = fnVal(dr("InStkQty")) - fnVal(dr("CustOrdQty")) - fnVal(dr("JCOrdQty"))
                    Else
                        dr("LocalQty") = fnVal(dr("InStkQty"))
                    End If
                    dtrowNew("Id") = dr("UID")
                    dtrowNew("PartNo") = Trim(dr("Part") & "")
                    dtrowNew("Description") = Trim(dr("Descr") & "")
                    dtrowNew("lineitemreturncode") = 0
                    dtrowNew("sku") = dr("UID")
                    dtrowNew("qohtype") = 1
                    dtrowNew("qohlocal") = Val(dr("LocalQty") & "")
                    dtrowNew("qohtotal") = Val(dr("LocalQty") & "")
                    dtrowNew("list") = Rounding(Val(dr(RRPopt)), 0.01)
                    ' Here the values are concatenated with "" before Val, so a DBNull
                    ' CustomerPrice or LocalQty becomes 0 instead of raising. Unlike PartnoSearch,
                    ' this block has no Try, so any other error goes to the caller.
                    dtrowNew("nett") = Rounding(Val(dr("CustomerPrice") & ""), 0.01)
                    dtrowNew("AreaQty") = Trim(dr("AreaQty") & "")
                    dtrowNew("minsell") = 1
                    dtsReturn.Tables("PartsResponseTable").Rows.Add(dtrowNew)
                Else
                    ' Fallback line: Id is the RefPart UID, sku 0, stock 0, list from PriceA and
                    ' nett from PriceB; AreaQty stays DBNull.
                    dtrowNew = dtsReturn.Tables("PartsResponseTable").NewRow
                    dtrowNew("Id") = rstRefPart.Fields("UID").Value
                    dtrowNew("PartNo") = Trim(rstRefPart.Fields("Part").Value & "")
                    dtrowNew("Description") = Trim(rstRefPart.Fields("Desc").Value & "")
                    dtrowNew("lineitemreturncode") = 0
                    dtrowNew("sku") = 0
                    dtrowNew("qohtype") = 1
                    dtrowNew("qohlocal") = 0
                    dtrowNew("qohtotal") = 0
                    dtrowNew("list") = Rounding(Val(rstRefPart.Fields("PriceA").Value & ""), 0.01)
                    dtrowNew("nett") = Rounding(Val(rstRefPart.Fields("PriceB").Value & ""), 0.01)
                    dtrowNew("minsell") = 1
                    dtsReturn.Tables("PartsResponseTable").Rows.Add(dtrowNew)
                End If
            Else
                ' No reference part matched: the header has responsestatus 0 and
                ' PartsResponseTable stays empty.
                dtrowNew = dttblResponseTable.NewRow
                dtrowNew(0) = 1
                dtrowNew(1) = 0
                dtsReturn.Tables("ResponseTable").Rows.Add(dtrowNew)
            End If
            Finally
            ' There is no Catch, so any DAO error propagates to the caller after these closes run.
            ' Recordsets are closed before the databases that own them.
            If rstProduct IsNot Nothing Then rstProduct.Close()
            If rstPAlt IsNot Nothing Then rstPAlt.Close()
            If rstRefPart IsNot Nothing Then rstRefPart.Close()
            If dtb2 IsNot Nothing Then dtb2.Close()
            If dtb IsNot Nothing Then dtb.Close()
            End Try
        End If
        Return dtsReturn
    End Function

End Class
