' Looks up prices for the products returned by a caller's query and returns them as a DataSet. One
' PBS.Mdb connection serves the Info, PbsInfo, Customer, Product and query recordsets. The
' customer is found once, before any row is read. Each query row is then copied into a DataTable
' with the matching Product row. The customer's price, a reference price and, with consignment on,
' per-area stock are added. The DataSet's name reports the outcome: "Success", "!" followed by the
' error text, or "dsPBS" plus the row count when the customer is not found.
Imports System.IO
Imports DAO = Microsoft.Office.Interop.Access.Dao

Friend Partial Class RennezaData12

    ''' <summary>
    ''' SrchSQL must return a Part column, used to seek the product, and a Price1 column, which each
    ''' row overwrites with the reference price. SearchRecords caps how many rows are priced, and
    ''' zero or less gives an empty table.
    ''' </summary>
    Friend Function GetProductPriceDS(SrchSQL As String, SrchTbl As String, DBLocation As String, CustCode As String, SearchRecords As Integer) As DataSet
        '------------------------------------------------------
        'get a products price from the orders database (PBS.mdb)
        '------------------------------------------------------
        Dim dbXlate As DAO.DBEngine = New DAO.DBEngine
        Dim dt As DataTable
        Dim fldCol, noteCol, sqlCol, RecordsCol As DataColumn
        Dim Fld As DAO.Field

        Dim Xlator As DAO.Database = Nothing
        Dim CustomerPrice As Double
        Dim Custcode2 As DAO.Recordset
        Dim pbspricing As DAO.Recordset
        Dim dtrow As DataRow

        Dim PriceLine As DAO.Recordset
        Dim infoRs As DAO.Recordset
        Dim pbsInfoRs As DAO.Recordset
        Dim fldNm As String
        Dim fldType As Integer
        Dim Product As DAO.Recordset
        Dim qtyAreaCol As String
        Dim ascdesc As String
        Dim pricegroup As String
        Dim QtySQL As String
        Dim tk As Double
        Dim CsgnAreaQty As DAO.Recordset
        Dim Stkoption As Boolean

        ' A dataset is created here so the error handler always has something to return, even when
        ' the failure comes before the named dataset below replaces it.
        Dim ServerMessageDS As DataSet = New DataSet
        'setup return datatable
        dt = New DataTable("ServerMessage")
        sqlCol = New DataColumn("Success", GetType(Boolean))
        noteCol = New DataColumn("Note", GetType(String))
        fldCol = New DataColumn("SQL", GetType(String))
        RecordsCol = New DataColumn("Records", GetType(Integer))
        Try
            'check for ./ for relative path defined in db location
            If Left(DBLocation, 2) = "./" Then
                ' For example, "./data/biz" becomes the application base folder followed by
                ' "data\biz". The slashes are turned around so the path can be joined to
                ' "\PBS.Mdb".
                DBLocation = System.AppDomain.CurrentDomain.BaseDirectory & Mid(DBLocation, 3, Len(DBLocation) - 2)
                DBLocation = DBLocation.Replace("/", "\")
            End If
            'check for relative path
            If DBLocation > "" And InStr(DBLocation, "\") = 0 Then
                'if an extension is defined as part of the path then leave it as a filename else make it a folder
                If InStr(DBLocation, ".") = 0 Then
                    ' A location with no backslash is read as dotted. "biz" becomes "\biz", and in
                    ' the loop below "pbs.biz" becomes "pbs\biz". A name with a dot gets no
                    ' leading backslash.
                    DBLocation = "\" & DBLocation
                End If
                ' Every dot is replaced, so "a.b.c" becomes "a\b\c". The Mid statement writes into
                ' DBLocation in place.
                For intI As Integer = 1 To Len(DBLocation)
                    If Mid(DBLocation, intI, 1) = "." Then
                        Mid(DBLocation, intI, 1) = "\"
                    End If
                Next
            End If
            'but default to c: drive folder for database
            If DBLocation = "" Then DBLocation = "c:\pbsvb"

            'the data server selects the database to use and permissions
            'logging onto the database is determined by the data server, not the workstation
            'the workstation doesn't need to know about logging onto a database
            'note - only one database for each package in a business folder of the web
            'only the business folder, database path and database name can change
            'storeroom does not need to be a separate database 
            Dim owner As String = ""
            ' The database is opened read-only and non-exclusive with the password held in dbPwd.
            ' It stays open until every row is priced.
            Xlator = dbXlate.OpenDatabase(DBLocation & "\PBS.Mdb", False, True, ";pwd=" & dbPwd)
            infoRs = Xlator.OpenRecordset("Info")
            pbsInfoRs = Xlator.OpenRecordset("PbsInfo")
            Custcode2 = Xlator.OpenRecordset("Customer")
            ' Seek only works on a table-type recordset with an index set, so both lookup tables
            ' set their index before any Seek.
            Custcode2.Index = "CustCode"
            Product = Xlator.OpenRecordset("Product")
            Product.Index = "Part"
            pbspricing = Xlator.OpenRecordset(SrchSQL)
            ' DAO counts only the rows it has visited. MoveLast makes RecordCount the full total,
            ' which the dataset name below then uses.
            If pbspricing.RecordCount > 0 Then
                pbspricing.MoveLast()
                pbspricing.MoveFirst()
            End If

            'resultset has to be named
            Dim dsName As String = "dsPBS" & pbspricing.RecordCount.ToString
            'setup return dataset
            ServerMessageDS = New DataSet(dsName)
            ' An unknown customer closes everything and returns a dataset with no table, named
            ' "dsPBS" plus the row count. It is not marked "Success".
            Custcode2.Seek("=", CustCode)
            If Custcode2.NoMatch = True Then
                pbspricing.Close()
                infoRs.Close()
                pbsInfoRs.Close()
                Custcode2.Close()
                Product.Close()
                Xlator.Close()
                GetProductPriceDS = ServerMessageDS
                Exit Function
            End If
            'setup construction of datatable from pbsdb recordset
            Dim searchTable As DataTable = New DataTable(SrchTbl)
            'fields in result dataset should be all fields returned from query
            For Each Fld In pbspricing.Fields()
                fldType = Fld.Type
                fldNm = Fld.Name
                'model column specs from underlying recordset   
                Dim dtCol As DataColumn = New DataColumn(fldNm)
                ' Each column's type follows the DAO field type. Dates become DateTime, and long,
                ' currency, single and double become Double. Booleans stay Boolean, and every
                ' other type becomes String.
                dtCol.DataType = System.Type.GetType("System.String")
                If pbspricing.Fields(fldNm).Type = DAO.DataTypeEnum.dbDate Then
                    dtCol.DataType = System.Type.GetType("System.DateTime")
                ElseIf pbspricing.Fields(fldNm).Type = DAO.DataTypeEnum.dbLong Or pbspricing.Fields(fldNm).Type = DAO.DataTypeEnum.dbCurrency Or pbspricing.Fields(fldNm).Type = DAO.DataTypeEnum.dbSingle Or pbspricing.Fields(fldNm).Type = DAO.DataTypeEnum.dbDouble Then
                    dtCol.DataType = System.Type.GetType("System.Double")
                ElseIf pbspricing.Fields(fldNm).Type = DAO.DataTypeEnum.dbBoolean Then
                    dtCol.DataType = System.Type.GetType("System.Boolean")
                End If
                dtCol.ColumnName = fldNm
                searchTable.Columns.Add(dtCol)
            Next

            'customer price column to be added to datatable
            searchTable.Columns.Add("CustomerPrice", System.Type.GetType("System.Double"))
            ' Both added columns are filled for every row, so the query itself must not return
            ' fields with these names.
            searchTable.Columns.Add("AreaQty", System.Type.GetType("System.String"))
            'add table to resultset
            ServerMessageDS.Tables.Add(searchTable)
            Dim Xrowcnt As Integer = 0
            'process recordset
            If pbspricing.RecordCount > 0 Then
                pbspricing.MoveFirst()
                Do While Not pbspricing.EOF
                    Xrowcnt = Xrowcnt + 1
                    ' The count is raised before the test, so a SearchRecords of 5 adds rows 1 to
                    ' 5 and stops before the sixth.
                    If Xrowcnt > SearchRecords Then
                        Exit Do
                    End If
                    'create new row and read each field into column value
                    dtrow = searchTable.NewRow
                    For Each Fld In pbspricing.Fields()
                        fldNm = Fld.Name
                        dtrow.Item(fldNm) = pbspricing.Fields(fldNm).Value
                    Next
                    ' This positions Product on the row's part. Every pricing step below reads the
                    ' current Product and Custcode2 rows.
                    Product.Seek("=", pbspricing.Fields("Part").Value)

                    ' Method B
                    If UseV12PricingMethod() = True Then
                        ' Method B opens its own connection to the same PBS.Mdb for each row. It
                        ' also sets CRefPrice and CustomerDisc, which the row and later callers
                        ' use.
                        CustomerPrice = CalcCustomerPrice_MethB(DBLocation, Trim(Custcode2.Fields("PriceLvl").Value & ""),
                                                                CustomerPrice, infoRs, Product, Custcode2, pbsInfoRs)
                    Else
                        If infoRs.Fields("PriceLvl").Value = True Then
                            pricegroup = Trim(Product.Fields("PriceLvl").Value & "")
                        Else
                            If pbsInfoRs.Fields("PriceBySupplier").Value = True Then
                                pricegroup = Trim(Product.Fields("PrefSupp").Value & "")
                            Else
                                pricegroup = Trim(Product.Fields("GrpCode").Value & "")
                            End If
                        End If
                        'get quantity price 

                        ascdesc = "ASC"
                        ' This chooses the CustCode sort so that the PriceAs code's rows always
                        ' come first. For example, customer "B100" with PriceAs "C200" sorts DESC,
                        ' and with PriceAs "A050" it sorts ASC.
                        If Trim(Custcode2.Fields("PriceAs").Value & "") > "" Then
                            If Trim(Custcode2.Fields("PriceAs").Value & "") > Trim(Custcode2.Fields("Custcode").Value & "") Then
                                ascdesc = "DESC"
                            Else
                                ascdesc = "ASC"
                            End If
                            QtySQL = "SELECT * FROM CustPrce WHERE (CustCode = '" & Replace(Trim(Custcode2.Fields("Custcode").Value & ""), "'", "''") & "'"
                            QtySQL = QtySQL & " or CustCode = '" & Replace(Custcode2.Fields("PriceAs").Value & "", "'", "''") & "')"
                        Else
                            QtySQL = "SELECT * FROM CustPrce WHERE CustCode = '" & Replace(Trim(Custcode2.Fields("Custcode").Value & ""), "'", "''") & "'"
                        End If
                        QtySQL = QtySQL & " and ([Group]='" & Replace(pricegroup, "'", "''") & "' or Part = '" & Replace(pbspricing.Fields("Part").Value & "", "'", "''") & "')"
                        QtySQL = QtySQL & " ORDER BY CustCode " & ascdesc & " , [Group] ASC, [SubGroup] ASC, QtyPrice ASC"

                        PriceLine = Xlator.OpenRecordset(QtySQL)

                        'Calculate current customer price
                        CustomerPrice = Val("" & Product.Fields("Price1").Value)
                        CustomerDisc = ""
                        promoLine = False
                        specialPrice = False
                        CustomerPrice = CalcPrice(Custcode2.Fields("PriceLvl").Value & "", CustomerPrice, infoRs, Product, Custcode2, pbsInfoRs, PriceLine)
                        CustomerPrice = SpecPrice(Custcode2.Fields("PriceLvl").Value & "", CustomerPrice, infoRs, Product, Custcode2, pbsInfoRs, PriceLine, 0)
                        PriceLine.Close()
                        'calculate comparative priceA
                        CRefPrice = Val("" & Product.Fields("Price1").Value)
                        ' Price6 becomes the price when no promotion and no special price applied
                        ' and the level is blank or A. It also does when the customer enforces
                        ' price F and either no promotion applied or Price6 is lower.
                        If Custcode2.Fields("PrimarySupplierPriceF").Value = True And Val("" & Product.Fields("Price6").Value) > 0 And Product.Fields("PriceFRetail").Value = True Then
                            If infoRs.Fields("PrntRetail").Value = True Then CRefPrice = Val("" & Product.Fields("Price6").Value)
                            '   if previous best price is a price from a special condition
                            If (promoLine = False And specialPrice = False And ((Trim(Custcode2.Fields("PriceLvl").Value & "") = "") Or (Trim(Custcode2.Fields("PriceLvl").Value & "") = "A"))) Or
                            (Custcode2.Fields("EnforcePriceF").Value = True And (promoLine = False Or Val("" & Product.Fields("Price6").Value) < CustomerPrice)) Then
                                CRefPrice = Val("" & Product.Fields("Price6").Value)
                                CustomerPrice = Val("" & Product.Fields("Price6").Value)
                                CustomerDisc = ""
                            End If
                        End If
                        ' Rebate 5 on 20.00 gives 19.00. Products at level N are left out.
                        If File.Exists(DBLocation & "\Rebate.txt") = True Then
                            If Not Val("" & Custcode2.Fields("Rebate").Value & "") = 0 And Not Trim(Product.Fields("PriceLvl").Value & "") = "N" Then
                                CustomerPrice = CustomerPrice * (100 - Val(Custcode2.Fields("Rebate").Value & "")) / 100
                                CustomerPrice = Rounding(CustomerPrice, 0.01)
                            End If
                        End If
                        'markup price - added 18.2.15
                        If File.Exists(DBLocation & "\Markup.txt") = True Then
                            ' Markup applies only when Markup.txt exists and the product level is
                            ' N or Y. Markup 10 on 20.00 gives 22.00.
                            If Not Val("" & Product.Fields("Markup").Value & "") = 0 And (Trim(Product.Fields("PriceLvl").Value & "") = "N" Or Trim(Product.Fields("PriceLvl").Value & "") = "Y") Then
                                CustomerPrice = CustomerPrice * (100 + Val(Product.Fields("Markup").Value & "")) / 100
                                CustomerPrice = Rounding(CustomerPrice, 0.01)
                            End If
                        End If
                        If pbsInfoRs.Fields("GSTIncPrice").Value = True Then
                            tk = TaxPC("" & Product.Fields("TaxCode").Value, pbsInfoRs)
                            ' Tax is taken out of the price here rather than added. For example,
                            ' 115.00 at 15 percent gives 115 / 1.15 = 100.00.
                            CustomerPrice = CustomerPrice / ((100 + tk) / 100)
                            CustomerPrice = Rounding(CustomerPrice, 0.01)
                        End If
                    End If
                    dtrow("CustomerPrice") = CustomerPrice
                    ' Price1 holds the reference price rather than the product's stored Price1.
                    ' For example, with PrntRetail set and the Price6 conditions met, it shows
                    ' Price6.
                    dtrow("Price1") = CRefPrice

                    'check for Consignment == true, if so Get Area Qty
                    qtyAreaCol = ""
                    If infoRs.Fields("CsgnYN").Value = True Then
                        Stkoption = GetStockOption()
                        ' The areas are listed in name order, one query per product, and are only
                        ' read when consignment is switched on in Info.
                        CsgnAreaQty = Xlator.OpenRecordset("select Area,InStkQty,CustOrdQty,JCOrdQty from ProdCsgn where Part = '" & Replace(pbspricing.Fields("Part").Value & "", "'", "''") & "' Order By Area")
                        If CsgnAreaQty.RecordCount > 0 Then
                            CsgnAreaQty.MoveFirst()
                            Do While Not CsgnAreaQty.EOF
                                If qtyAreaCol > "" Then qtyAreaCol = qtyAreaCol & ","
                                'if InStkQty is openning stock Area only else use openning + movements
                                If Stkoption = True Then
                                    ' For example, area "A1" with 10 in stock, 3 on customer
                                    ' orders and 2 on job orders gives "A1 5". Entries are joined
                                    ' by commas, as in "A1 5,B2 0".
                                    qtyAreaCol = qtyAreaCol & Trim(CsgnAreaQty.Fields("Area").Value & "") & " " & Val(CsgnAreaQty.Fields("InStkQty").Value & "") - Val(CsgnAreaQty.Fields("CustOrdQty").Value & "") - Val(CsgnAreaQty.Fields("JCOrdQty").Value & "")
                                Else
                                    qtyAreaCol = qtyAreaCol & Trim(CsgnAreaQty.Fields("Area").Value & "") & " " & Val(CsgnAreaQty.Fields("InStkQty").Value & "")
                                End If
                                CsgnAreaQty.MoveNext()
                            Loop
                        End If
                        CsgnAreaQty.Close()
                    End If
                    ' When consignment is off or the part has no areas, the column holds an empty
                    ' string.
                    dtrow("AreaQty") = qtyAreaCol

                    searchTable.Rows.Add(dtrow)
                    pbspricing.MoveNext()
                Loop
            End If
            pbspricing.Close()
            infoRs.Close()
            pbsInfoRs.Close()
            Custcode2.Close()
            Product.Close()
            Xlator.Close()
            ' Callers can tell success from failure by the name alone. Failure names always start
            ' with "!".
            ServerMessageDS.DataSetName = "Success"
            GetProductPriceDS = ServerMessageDS

        Catch exc As Exception
            LogError(Me.GetType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod.Name, exc.Message)
            'closing the database also closes any recordsets still open on it
            RennezaData.CloseQuietly(Xlator)
            Dim ErrorMessage As String = exc.Message
            ' Any rows added before the error stay in the returned table, so a "!" name can come
            ' with partial results.
            ServerMessageDS.DataSetName = "!" & exc.Message
            GetProductPriceDS = ServerMessageDS
        End Try
    End Function
End Class
