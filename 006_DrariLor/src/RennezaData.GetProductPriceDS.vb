' Builds a DataSet of priced products for one customer. It runs the caller's query against
' PBS.Mdb, copies up to SearchRecords rows into a table named SrchTbl, and adds a computed
' CustomerPrice and a per-area stock string AreaQty to each row. The customer is located by Seek
' on Customer and each result row's part by Seek on Product; the price then comes either from
' CalcCustomerPrice_MethB or from a legacy path that queries CustPrce and applies Price6, rebate,
' markup and tax steps. Class fields CustomerDisc, promoLine, specialPrice and CRefPrice are reset
' or read around the CalcPrice and SpecPrice calls. The outcome is carried in DataSetName:
' "Success", "!" plus the error text, or dsPBS plus the record count when the customer code is not
' found and no table was added.
Partial Class RennezaData

    Friend Function GetProductPriceDS(ByVal SrchSQL As String, ByVal SrchTbl As String, ByVal DBLocation As String, ByVal CustCode As String, ByVal SearchRecords As Int32) As DataSet
        Dim DB As DAO.Database
        Dim RS As DAO.Recordset
        Dim CustomerRS As DAO.Recordset
        Dim InfoRS As DAO.Recordset
        Dim PbsInfoRS As DAO.Recordset
        Dim ProductRS As DAO.Recordset
        Dim CustPrceRS As DAO.Recordset
        Dim tmpSQL As String
        Dim DataS As New DataSet
        Dim DBW As New DAO.DBEngine
        Dim dstName As String
        Dim ReturnDS As DataSet
        Dim rCnt As Integer = 0
        Dim dT As DataTable
        Dim uType As String = ""
        Dim Fld As DAO.Field
        Dim fN As String
        Dim fT As Integer
        Dim dC As DataColumn
        Dim DR As DataRow
        Dim i As Int32
        Dim LogSQL As String
        Dim SortStr As String
        Dim PartPrice As Double
        Dim AreaStr As String
        Dim AreaRS As DAO.Recordset
        Dim useStock As Boolean
        Dim TaxRate As Double

        Dim SchemaDT As New DataTable("ServerMessage")
        Dim DTCol As New DataColumn("Success", GetType(Boolean))
        Dim NoteCol As New DataColumn("Note", GetType(String))
        Dim SQLCol As New DataColumn("SQL", GetType(String))
        Dim RecCol As New DataColumn("Records", GetType(Integer))
        Dim ErrMsg As String

        Try
            ' A path starting with "./" is taken relative to the application's base directory, so
            ' "./pbsvb" becomes BaseDirectory plus "pbsvb" with forward slashes turned into
            ' backslashes. The result then contains a backslash, so the dotted-name rewrite below
            ' is skipped.
            If Left(DBLocation, 2) = "./" Then
                DBLocation = AppDomain.CurrentDomain.BaseDirectory & Mid(DBLocation, 3, Len(DBLocation) - 2)
                DBLocation = DBLocation.Replace("/", "\")
            End If

            '"If DBLocation (from config file) = "" then assign default of c:\pbsvb
            If DBLocation > "" And InStr(DBLocation, "\") = 0 Then
                ' A location with no backslash is read as dotted folder notation. Without any dot
                ' it gets a leading backslash, and every dot becomes a backslash, so "c:.pbsvb"
                ' becomes "c:\pbsvb" and "data.pbsvb" becomes "data\pbsvb".
                If InStr(DBLocation, ".") = 0 Then
                    DBLocation = "\" & DBLocation
                End If
                For i = 1 To Len(DBLocation)
                    If Mid(DBLocation, i, 1) = "." Then Mid(DBLocation, i, 1) = "\"
                Next
            End If
            If DBLocation = "" Then
                DBLocation = "c:\pbsvb"
            End If

            uType = ""

            ' The database is opened shared and read-only (the second and third arguments), with
            ' the password taken from the class field dbPwd.
            DB = DBW.OpenDatabase(DBLocation & "\PBS.Mdb", False, True, (";pwd=" & dbPwd))
            InfoRS = DB.OpenRecordset("Info")
            PbsInfoRS = DB.OpenRecordset("PbsInfo")

            CustomerRS = DB.OpenRecordset("Customer")
            ' Setting Index is what makes Seek usable on these table recordsets; CustomerRS is
            ' sought once by customer code, and ProductRS once per result row by part.
            CustomerRS.Index = "CustCode"

            ProductRS = DB.OpenRecordset("Product")
            ProductRS.Index = "Part"

            RS = DB.OpenRecordset(SrchSQL)
            ' Moving to the last record and back makes RecordCount the full count, which names the
            ' DataSet and gates the row loop; on an empty result the moves are skipped.
            If RS.RecordCount > 0 Then
                RS.MoveLast()
                RS.MoveFirst()
            End If

            dstName = "dsPBS" & RS.RecordCount.ToString

            'DataSET
            DataS = New DataSet(dstName)
            'srch criteria
            CustomerRS.Seek("=", CustCode)
            ' For an unknown customer everything is closed and the DataSet is returned with no
            ' tables and its name still dsPBS plus the count, not "Success". That is how this case
            ' differs from a normal empty result, which has one empty table.
            If CustomerRS.NoMatch Then
                RS.Close()
                InfoRS.Close()
                PbsInfoRS.Close()
                CustomerRS.Close()
                ProductRS.Close()
                DB.Close()
                ReturnDS = DataS
                Exit Try
            End If


            'Begin here by working out a datatable to hold the results
            dT = New DataTable(SrchTbl)
            ' Column types follow the DAO field type code: 8 becomes DateTime, 4 to 7 become
            ' Double, 1 becomes Boolean, and any other code stays String.
            For Each Fld In RS.Fields
                fT = Fld.Type
                fN = Fld.Name
                dC = New DataColumn(fN)
                dC.DataType = Type.GetType("System.String")
                If RS.Fields.Item(fN).Type = 8 Then
                    dC.DataType = Type.GetType("System.DateTime")
                ElseIf RS.Fields.Item(fN).Type = 4 Or RS.Fields.Item(fN).Type = 5 Or RS.Fields.Item(fN).Type = 6 Or RS.Fields.Item(fN).Type = 7 Then
                    dC.DataType = Type.GetType("System.Double")
                ElseIf RS.Fields.Item(fN).Type = 1 Then
                    dC.DataType = Type.GetType("System.Boolean")
                End If
                dC.ColumnName = fN
                dT.Columns.Add(dC)
            Next
            'Add customerPrice
            dT.Columns.Add("CustomerPrice", Type.GetType("System.Double"))

            'Add stock quantities and areas
            dT.Columns.Add("AreaQty", Type.GetType("System.String"))

            DataS.Tables.Add(dT)

            rCnt = 0

            If RS.RecordCount > 0 Then
                RS.MoveFirst()
                Do Until RS.EOF
                    rCnt = rCnt + 1  'To limit records returned
                    ' rCnt is raised before the check, so exactly SearchRecords rows are kept: 120
                    ' matches with SearchRecords 50 give 50 rows, and a zero or negative limit
                    ' gives an empty table.
                    If rCnt > SearchRecords Then Exit Do
                    DR = dT.NewRow  ' a new data row 
                    For Each Fld In RS.Fields
                        fN = Fld.Name
                        ' Values are copied by field name into the columns built above. The query
                        ' must also return Part and Price1, which are read and written by name
                        ' further down.
                        DR.Item(fN) = RS.Fields.Item(fN).Value
                    Next

                    'find prices for product
                    ProductRS.Seek("=", RS.Fields.Item("Part").Value)
                    ' When UseV12PricingMethod returns True the whole price comes from
                    ' CalcCustomerPrice_MethB, and every legacy step below (CustPrce query,
                    ' Price6, rebate, markup, tax) is skipped.
                    If UseV12PricingMethod() = True Then
                        'code based on VB6 routine
                        PartPrice = CalcCustomerPrice_MethB(DBLocation, Trim(CustomerRS.Fields.Item("PriceLvl").Value & ""), PartPrice, InfoRS, ProductRS, CustomerRS, PbsInfoRS)
                    Else
                        'code based on pre-6 function
                        'which order result
                        If InfoRS.Fields.Item("PriceLvl").Value = True Then
                            ' SortStr is the key matched against CustPrce.[Group]. It is the
                            ' product's PriceLvl when Info.PriceLvl is set, otherwise its PrefSupp
                            ' when pricing by supplier, otherwise its GrpCode.
                            SortStr = Trim(ProductRS.Fields.Item("PriceLvl").Value & "")
                        ElseIf PbsInfoRS.Fields.Item("PriceBySupplier").Value = True Then
                            SortStr = Trim(ProductRS.Fields.Item("PrefSupp").Value & "")
                        Else
                            SortStr = Trim(ProductRS.Fields.Item("GrpCode").Value & "")
                        End If
                        LogSQL = "ASC"
                        ' With a PriceAs code the query fetches rows for both codes, and the
                        ' CustCode sort direction puts the PriceAs rows first either way. CustCode
                        ' "ABC" with PriceAs "XYZ" compares greater and sorts DESC; PriceAs "AAA"
                        ' sorts ASC; both orders start with the PriceAs code.
                        If Trim(CustomerRS.Fields.Item("PriceAs").Value & "") > "" Then
                            If Trim(CustomerRS.Fields.Item("PriceAs").Value & "") > Trim(CustomerRS.Fields.Item("Custcode").Value & "") Then
                                LogSQL = "DESC"
                            Else
                                LogSQL = "ASC"
                            End If
                            ' Single quotes in the codes are doubled so each value stays inside
                            ' its SQL string literal.
                            tmpSQL = "SELECT * FROM CustPrce WHERE (CustCode = '" & Replace(Trim(CustomerRS.Fields.Item("Custcode").Value & ""), "'", "''") & "'"
                            tmpSQL = tmpSQL & " or CustCode = '" & Replace(CustomerRS.Fields.Item("PriceAs").Value & "", "'", "''") & "')"
                        Else
                            tmpSQL = "SELECT * FROM CustPrce WHERE CustCode = '" & Replace(Trim(CustomerRS.Fields.Item("Custcode").Value & ""), "'", "''") & "'"
                        End If
                        ' A CustPrce row applies when it matches either the product's group key or
                        ' the exact part. Within each customer code, rows then sort by group,
                        ' subgroup and QtyPrice.
                        tmpSQL = tmpSQL & " and ([Group]='" & Replace(SortStr, "'", "''") & "' or Part = '" & Replace(RS.Fields.Item("Part").Value & "", "'", "''") & "')"
                        tmpSQL = tmpSQL & " ORDER BY CustCode " & LogSQL & " , [Group] ASC, [SubGroup] ASC, QtyPrice ASC"

                        'Open Discount Recordset starting with Customer code
                        CustPrceRS = DB.OpenRecordset(tmpSQL)

                        'find prices for product
                        PartPrice = Val(ProductRS.Fields.Item("Price1").Value & "")
                        ' These class fields are cleared for each product before CalcPrice and
                        ' SpecPrice run, so the Price6 test below sees promoLine and specialPrice
                        ' only as left by those two calls for this product.
                        CustomerDisc = ""
                        promoLine = False
                        specialPrice = False

                        ' The start price is Price1, and CalcPrice then SpecPrice each take the
                        ' previous result plus the open CustPrce rows. CustPrceRS is closed right
                        ' after, so it is reopened for every product.
                        PartPrice = CalcPrice(CustomerRS.Fields.Item("PriceLvl").Value & "", PartPrice, InfoRS, ProductRS, CustomerRS, PbsInfoRS, CustPrceRS)
                        PartPrice = SpecPrice(CustomerRS.Fields.Item("PriceLvl").Value & "", PartPrice, InfoRS, ProductRS, CustomerRS, PbsInfoRS, CustPrceRS, 0)
                        CustPrceRS.Close()

                        ' CRefPrice is the reference price later stored in the row's Price1
                        ' column; it defaults to Price1 and may become Price6 below.
                        CRefPrice = Val(ProductRS.Fields.Item("Price1").Value & "")
                        ' Price6 is considered only for a customer flagged PrimarySupplierPriceF
                        ' and a product flagged PriceFRetail with a positive Price6. The reference
                        ' price switches to it when Info.PrntRetail is set.
                        If CustomerRS.Fields.Item("PrimarySupplierPriceF").Value = True And Val(ProductRS.Fields.Item("Price6").Value & "") > 0 And ProductRS.Fields.Item("PriceFRetail").Value = True Then
                            If InfoRS.Fields.Item("PrntRetail").Value = True Then
                                CRefPrice = Val(ProductRS.Fields.Item("Price6").Value & "")
                            End If
                            ' The selling price becomes Price6, and the discount text is cleared,
                            ' in two cases. Either no promotion or special price was found and the
                            ' customer's level is blank or "A", or the customer enforces Price6
                            ' and either there is no promotion or Price6 is lower than the price
                            ' found, e.g. promo 12 with Price6 10 gives 10.
                            If (Not promoLine And Not specialPrice And (Trim(CustomerRS.Fields.Item("PriceLvl").Value & "") = "" Or Trim(CustomerRS.Fields.Item("PriceLvl").Value & "") = "A")) Or (CustomerRS.Fields.Item("EnforcePriceF").Value = True And (Not promoLine Or Val(ProductRS.Fields.Item("Price6").Value & "") < PartPrice)) Then
                                CRefPrice = Val(ProductRS.Fields.Item("Price6").Value & "")
                                PartPrice = Val(ProductRS.Fields.Item("Price6").Value & "")
                                CustomerDisc = ""
                            End If
                        End If

                        ' The presence of Rebate.txt in the database folder switches the rebate
                        ' on, and products with PriceLvl "N" are exempt. For example, 100.00 with
                        ' Rebate 5 gives 95.00, rounded to cents.
                        If IO.File.Exists(DBLocation & "\Rebate.txt") AndAlso Val(CustomerRS.Fields.Item("Rebate").Value & "") <> 0 And Trim(ProductRS.Fields.Item("PriceLvl").Value & "") <> "N" Then
                            PartPrice = PartPrice * (100 - Val(CustomerRS.Fields.Item("Rebate").Value & "")) / 100
                            PartPrice = Rounding(PartPrice, 0.01)
                        End If

                        ' Markup.txt likewise switches markup on, only for products with PriceLvl
                        ' "N" or "Y", so 50.00 with Markup 20 gives 60.00. The rebate runs first,
                        ' so a "Y" product can receive both.
                        If IO.File.Exists(DBLocation & "\Markup.txt") AndAlso Val(ProductRS.Fields.Item("Markup").Value & "") <> 0 And (Trim(ProductRS.Fields.Item("PriceLvl").Value & "") = "N" Or Trim(ProductRS.Fields.Item("PriceLvl").Value & "") = "Y") Then
                            PartPrice = PartPrice * (100 + Val(ProductRS.Fields.Item("Markup").Value & "")) / 100
                            PartPrice = Rounding(PartPrice, 0.01)
                        End If

                        ' When stored prices include GST, the tax is divided back out using the
                        ' product's tax code: 110.00 at rate 10 gives 110 / 1.10 = 100.00.
                        If PbsInfoRS.Fields.Item("GSTIncPrice").Value = True Then
                            TaxRate = TaxPC(ProductRS.Fields.Item("TaxCode").Value & "", PbsInfoRS)
                            PartPrice /= (100 + TaxRate) / 100
                            PartPrice = Rounding(PartPrice, 0.01)
                        End If
                    End If

                    'finally after we determine the price, move value to customerprice field
                    DR.Item("CustomerPrice") = PartPrice

                    'retrieve price 1 value stored in temporary value
                    DR.Item("Price1") = CRefPrice

                    'Calculate stock quantities and areas
                    AreaStr = ""
                    ' With consignment enabled, AreaQty lists every ProdCsgn area for the part,
                    ' ordered by area, as "area qty" pairs joined by commas. When GetStockOption
                    ' returns True the quantity is InStkQty minus CustOrdQty minus JCOrdQty, so
                    ' 10, 3 and 2 give "MAIN 5"; otherwise it is InStkQty alone.
                    If InfoRS.Fields.Item("CsgnYN").Value = True Then
                        useStock = GetStockOption()
                        AreaRS = DB.OpenRecordset("select Area,InStkQty,CustOrdQty,JCOrdQty from ProdCsgn where Part = '" & Replace(RS.Fields.Item("Part").Value & "", "'", "''") & "' Order By Area")
                        If AreaRS.RecordCount > 0 Then
                            AreaRS.MoveFirst()
                            Do Until AreaRS.EOF
                                If AreaStr > "" Then AreaStr = AreaStr & ","
                                If useStock Then
                                    AreaStr = AreaStr & Trim(AreaRS.Fields.Item("Area").Value & "") & " " & (Val(AreaRS.Fields.Item("InStkQty").Value & "") - Val(AreaRS.Fields.Item("CustOrdQty").Value & "") - Val(AreaRS.Fields.Item("JCOrdQty").Value & ""))
                                Else
                                    AreaStr = AreaStr & Trim(AreaRS.Fields.Item("Area").Value & "") & " " & Val(AreaRS.Fields.Item("InStkQty").Value & "")
                                End If
                                AreaRS.MoveNext()
                            Loop
                        End If
                        ' AreaRS is opened and closed once per result row. If an error leaves it
                        ' or CustPrceRS open, the catch block closes them through CloseQuietly,
                        ' which also tolerates Nothing.
                        AreaRS.Close()
                    End If
                    DR.Item("AreaQty") = AreaStr

                    dT.Rows.Add(DR)
                    RS.MoveNext()
                Loop
            End If

            'Close returnset and databases
            RS.Close()
            InfoRS.Close()
            PbsInfoRS.Close()
            CustomerRS.Close()
            ProductRS.Close()
            DB.Close()

            'complete dataset
            DataS.DataSetName = "Success"
            ' The name, not the presence of a table, is the success signal, since the
            ' unknown-customer case also returns without an error.
            ReturnDS = DataS
        Catch failure As Exception
            LogError(Me.GetType().Name & " : " & Reflection.MethodBase.GetCurrentMethod().Name, failure.Message)
            ErrMsg = failure.Message
            ' Every object is passed whatever its state; CloseQuietly skips Nothing and swallows
            ' failures from objects already closed.
            CloseQuietly(AreaRS, CustPrceRS, RS, InfoRS, PbsInfoRS, CustomerRS, ProductRS, DB)
            ' A failure is reported as a DataSetName of "!" plus the message, and any table
            ' already added is still returned.
            DataS.DataSetName = "!" & failure.Message
            ReturnDS = DataS
        End Try

        Return ReturnDS

    End Function


End Class
