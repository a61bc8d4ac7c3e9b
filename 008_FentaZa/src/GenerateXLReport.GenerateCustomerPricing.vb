' Builds a customer-specific pricing table for a spreadsheet report by adding prices fetched for
' one customer to a product table. GST settings are read first. Part numbers are then sent in
' batches to a pricing routine, either locally or through a server request, and each result row is
' written back onto its product row. Optional steps keep only rows with a positive F8 price and
' spread quantity-break levels into extra columns or extra rows, appending matching entries to
' colArray so the report layout follows the table. Text comparison mode makes string tests such as
' the tax code check against "G" case-insensitive.
Option Compare Text
Imports System.Web
Imports GemBox.Spreadsheet
Imports Microsoft.Reporting.WebForms
Partial Public Class GenerateXLReport


    ' Column Details


    Public Function GenerateCustomerPricing(ByVal dbLocation As String, ByVal CustCode As String, _
                                            ByVal dtProduct As DataTable, ByVal formName As String, ByVal F8Only As Boolean, _
                                            ByVal showQtyBreaks As Boolean, ByVal qtyBreaksMultiRow As Boolean, ByVal serverIP As String, _
                                            Optional ByVal PricingDate As String = "", Optional ByVal FuturePricing As Boolean = False, _
                                            Optional ByVal toggleGST As Boolean = False) As DataTable
        Dim sql As String, dbinfo As DataTable

        'get GST Info from pbsinfo table
        sql = "Select GSTincPrice,TaxRateG from pbsinfo"
        dbinfo = Nothing
        ' An empty serverIP reads the database directly; otherwise the same query goes to the
        ' server as a query string. A missing info row throws before the Try block, so the caller
        ' receives an exception here rather than a "!"-named table.
        If serverIP = "" Then
            dbinfo = NetObj.GetPBSData(sql, "Info", dbLocation, "", 0, False, "", "", False, "").Tables(0)
        Else
            Dim urlStr As String = "f=getpbsdatadx&sql=" + sql + "&lcn=" + dbLocation
            urlStr += "&db=pbs.mdb&maxrec=0&typData=true&serverIP=&pagefield=&ownerlock=false"
            dbinfo = NetObj.GetServerData(serverIP, urlStr).Tables(0)
        End If
        If dbinfo.Rows.Count = 0 Then Throw New ArgumentException("Info Data not found...")
        Dim GSTincPrice As Boolean = NetObj.fnTrue(dbinfo.Rows(0).Item("GSTincPrice"))
        Dim TaxRateG As Integer = NetObj.fnVal(dbinfo.Rows(0).Item("TaxRateG"))
        ' Turns the whole-number tax rate into a multiplier, e.g. TaxRateG 10 gives 1.1, which is
        ' later used to add or remove GST from prices.
        Dim taxMulti As Double = (100 + TaxRateG) / 100

        Dim dtCustPricing As New DataTable
        Dim dtPricing As New DataTable

        Dim i, ii, iii As Integer, objRow As DataRow
        ' Batch size: the pricing routine is called once per 1000 parts rather than once per part.
        Dim noOfRows As Integer = 1000

        Try
            Args.Data = ""
            Args.DataFunction = "Generating Customer Pricing..."
            Args.DataDuration = 0
            Args.DataSuccess = True
            Args.FormName = formName
            RaiseEvent Report_Progress("FentaZa", Args)

            ' These working columns must exist before the pricing loop writes to them. They are
            ' added to the caller's own table, so the caller sees them too.
            If Not dtProduct.Columns.Contains("formula_custspecialprice") Then
                dtProduct.Columns.Add("formula_custspecialprice", Type.GetType("System.Double"))
            End If
            If Not dtProduct.Columns.Contains("F8Price") Then
                dtProduct.Columns.Add("F8Price", Type.GetType("System.Double"))
            End If
            If Not dtProduct.Columns.Contains("pricinglevels") Then
                dtProduct.Columns.Add("pricinglevels", Type.GetType("System.String"))
            End If
            If Not dtProduct.Columns.Contains("formula_custpartno") Then
                dtProduct.Columns.Add("formula_custpartno", Type.GetType("System.String"))
            End If
            If Not dtProduct.Columns.Contains("prod_tax") Then
                dtProduct.Columns.Add("prod_tax", Type.GetType("System.String"))
            End If

            i = 0

            dtPricing.Columns.Add("Part", Type.GetType("System.String"))
            Dim getretailprice As Boolean = False
            ' Retail price checks happen only when the product table already carries a
            ' formula_retail column.
            If dtProduct.Columns.Contains("formula_retail") Then getretailprice = True

            For iii = 0 To dtProduct.Rows.Count - 1

                objRow = dtPricing.NewRow


                objRow("Part") = dtProduct.Rows(iii).Item("ProductPart")
                dtPricing.Rows.Add(objRow)

                ' i counts the rows already waiting in the batch, so a flush happens on the 1000th
                ' queued part or on the last product. For 2500 products, flushes occur at iii =
                ' 999, 1999 and 2499, the last one with 500 rows.
                If i = noOfRows - 1 Or iii = dtProduct.Rows.Count - 1 Then
                    Args.Data = dtProduct.Rows.Count
                    Args.DataFunction = "Generating Customer Pricing :  " + Str(iii + 1)
                    Args.DataDuration = 0
                    Args.DataSuccess = True
                    Args.FormName = formName
                    RaiseEvent Report_Progress("FentaZa", Args)

                    If serverIP = "" Then
                        dtPricing = NetObj.GetCustomerPricingDT(dtPricing, dbLocation, CustCode, False, False, True, "", False, PricingDate, FuturePricing)
                    Else
                        Dim dxStr As String = NetObj.CreateDXFromDataTable(dtPricing, 0)
                        ' The serialized table is sent inside a URL, so "<" and "&" are swapped
                        ' for other characters before it is appended.
                        dxStr = dxStr.Replace("<", "`").Replace("&", "^")

                        Dim urlStr As String = "f=getcustomerpricingdx&dxproduct=" + dxStr + "&lcn=" + dbLocation
                        urlStr += "&custcode=" + CustCode + "&rebate=false&promoyn=false&F8Only=false&ServerIP="
                        urlStr += "&showQtyPriceYN=false&PricingDate=" + PricingDate + "&FuturePricing=" & FuturePricing
                        Dim ds As DataSet = NetObj.GetServerData(serverIP, urlStr)
                        ' The server reports failure through a DataSetName starting with "!",
                        ' which is raised here as an exception and reaches the Catch block.
                        If Mid(ds.DataSetName, 1, 1) = "!" Then Throw New Exception(ds.DataSetName)
                        dtPricing = ds.Tables(0)
                    End If

                    Dim j As Integer = 0
                    For ii = 0 To dtPricing.Rows.Count - 1
                        ' At flush time iii - i is the product index of the first part in this
                        ' batch. For example, iii = 1999 and i = 999 give an offset of 1000, so
                        ' pricing row 0 maps to product row 1000. This relies on the pricing
                        ' result keeping the order and count of the parts sent.
                        j = ii + (iii - i)
                        Dim custSpclPrice As Double
                        dtProduct.Rows(j).Item("prod_tax") = UCase(Trim(dtPricing.Rows(ii).Item("Taxcode") & ""))
                        custSpclPrice = Val(dtPricing.Rows(ii).Item("CustomerPrice") & "")

                        ' When toggling is on, a positive price with tax code G is flipped between
                        ' GST-inclusive and exclusive form. If stored prices include GST it is
                        ' divided out, so 110 with rate 10 becomes 100.00; otherwise it is added,
                        ' so 100 becomes 110.00. Format returns two-decimal text, which converts
                        ' back to Double.
                        If toggleGST = True And custSpclPrice > 0 And Trim(dtProduct.Rows(j).Item("prod_tax") & "") = "G" Then

                            If GSTincPrice Then
                                custSpclPrice = Format(custSpclPrice / taxMulti, "#.00")
                            Else
                                custSpclPrice = Format(custSpclPrice * taxMulti, "#.00")
                            End If

                        End If

                        dtProduct.Rows(j).Item("formula_custspecialprice") = custSpclPrice

                        Dim cf8Price As String = dtPricing.Rows(ii).Item("F8Price") & ""
                        dtProduct.Rows(j).Item("F8Price") = Val(cf8Price)

                        Dim pricinglevels As String = dtPricing.Rows(ii).Item("pricinglevels") & ""
                        dtProduct.Rows(j).Item("pricinglevels") = Trim(pricinglevels)

                        Dim custPartNo As String = dtPricing.Rows(ii).Item("customerpart") & ""
                        dtProduct.Rows(j).Item("formula_custpartno") = Trim(custPartNo)

                        If getretailprice Then
                            ' A retail price lower than the customer's special price is zeroed. A
                            ' zero or missing retail price is left alone.
                            If Val(dtProduct.Rows(j).Item("formula_retail") & "") > 0 AndAlso Val(dtProduct.Rows(j).Item("formula_custspecialprice") & "") > Val(dtProduct.Rows(j).Item("formula_retail") & "") Then
                                dtProduct.Rows(j).Item("formula_retail") = 0
                            End If
                        End If
                    Next

                    ' Emptying the batch table lets the next batch reuse the schema returned by
                    ' the pricing call, which still holds the Part column. Resetting i restarts
                    ' the batch count.
                    dtPricing.Rows.Clear()

                    i = 0
                Else
                    i = i + 1
                End If
            Next


            If F8Only Then
                ' F8Only keeps only rows whose fetched F8 price is positive. ToTable produces a
                ' new table, so later changes no longer touch the caller's table.
                Dim dv As New DataView(dtProduct, "f8price > 0", "", DataViewRowState.CurrentRows)
                dtProduct = dv.ToTable
            End If

            ' very first check if there are any custSpecialPrices with atleast more than 2 price Levels
            ' multi row for each part breaks is always an option
            i = 0

            ' Quantity breaks come in two layouts: extra column pairs on each product row, or one
            ' extra row per break under each product.
            If showQtyBreaks Then
                If qtyBreaksMultiRow = False Then

                    Dim qtyBreaksFound As Boolean = False
                    Dim colNames As New List(Of String)
                    ' New break columns are inserted at the position equal to the number of report
                    ' columns already in colArray. Each insert moves the position on, so every
                    ' QtyBreak/QtyPrice pair stays in order.
                    Dim insertColsAfter As Int32 = colArray.Count
                    Dim j As Integer = 0

                    For Each dr As DataRow In dtProduct.Rows
                        j += 1
                        If Trim(dr.Item("PricingLevels") & "") > "" Then
                            Dim k As Integer = 0
                            ' PricingLevels holds comma-separated "qty:price" pairs, with spaces
                            ' removed before splitting. Levels for a quantity of 1 or less are
                            ' skipped. For example, with "1:10.00,5:9.50", level 1 is ignored and
                            ' level 2 yields QtyBreak2 = 5 and QtyPrice2 = 9.5.
                            Dim pLevels() As String = Replace(dr.Item("PricingLevels"), " ", "").Split(",")
                            Dim cbName As String = "", ctName As String = ""
                            Dim custSpclPricePLevel As Double
                            For k = 0 To pLevels.Length - 1
                                If Val(pLevels(k).Split(":")(0)) > 1 Then
                                    ' Columns are numbered by a level's position in the list, not
                                    ' by how many breaks were found, so QtyBreak1 only appears
                                    ' when a first-listed level has a quantity above 1.
                                    cbName = "QtyBreak" & (k + 1) ' k starts with 0 so add 1
                                    ctName = "QtyPrice" & (k + 1)
                                    If Not dtProduct.Columns.Contains(cbName) Then
                                        dtProduct.Columns.Add(cbName, Type.GetType("System.Double")).SetOrdinal(insertColsAfter)
                                        insertColsAfter += 1
                                        colNames.Add(cbName)
                                    End If
                                    If Not dtProduct.Columns.Contains(ctName) Then
                                        dtProduct.Columns.Add(ctName, Type.GetType("System.Double")).SetOrdinal(insertColsAfter)
                                        insertColsAfter += 1
                                        colNames.Add(ctName)
                                    End If

                                    dr(cbName) = Val(pLevels(k).Split(":")(0))
                                    custSpclPricePLevel = Val(pLevels(k).Split(":")(1))


                                    If toggleGST = True And custSpclPricePLevel > 0 And Trim(dr.Item("prod_tax")) = "G" Then

                                        If GSTincPrice Then
                                            custSpclPricePLevel = Format(custSpclPricePLevel / taxMulti, "#.00")
                                        Else
                                            custSpclPricePLevel = Format(custSpclPricePLevel * taxMulti, "#.00")
                                        End If

                                    End If

                                    dr(ctName) = custSpclPricePLevel
                                    qtyBreaksFound = True
                                End If
                            Next
                        End If

                    Next
                    ' Each new column gets a report definition appended to colArray. Break columns
                    ' use a whole-number format and price columns a two-decimal format.
                    If qtyBreaksFound Then
                        If colNames.Count > 0 Then
                            For Each str As String In colNames
                                Dim oDetails As colDetails
                                oDetails.Field = str
                                If InStr(LCase(str), "break") > 0 Then
                                    oDetails.Text = str.Replace("QtyBreak", "Qty Break")
                                Else
                                    oDetails.Text = str.Replace("QtyPrice", "Qty Price")
                                End If
                                oDetails.Width = 0
                                oDetails.Total = False
                                If InStr(LCase(str), "break") > 0 Then
                                    oDetails.Format = "#,###,###"
                                Else
                                    oDetails.Format = "#,###,###.00"
                                End If
                                oDetails.Border = True
                                oDetails.Formula = ""
                                oDetails.RowNumber = 0
                                oDetails.OrgFormula = ""
                                colArray.Insert(colArray.Count, oDetails)

                            Next
                        End If
                        dtProduct.Columns.Remove("F8Price")
                        dtProduct.Columns.Remove("PricingLevels")
                    End If
                Else
                    ' In the multi-row layout a single QtyPrice column holds the break quantity,
                    ' placed at the colArray count position.
                    If Not dtProduct.Columns.Contains("QtyPrice") Then
                        Dim insertColsAfter As Integer = colArray.Count
                        dtProduct.Columns.Add("QtyPrice", Type.GetType("System.Double")).SetOrdinal(insertColsAfter)

                    End If
                    Dim qtyBreaksFound As Boolean = False
                    ' Clone copies only the schema. Each original row is imported first, then
                    ' followed by one row per qualifying break level.
                    dtCustPricing = dtProduct.Clone
                    For Each dr As DataRow In dtProduct.Rows
                        ' now if multirow requsted for qty breaks then add another row under this row
                        dtCustPricing.ImportRow(dr)

                        If Trim(dr.Item("PricingLevels") & "") > "" Then
                            Dim k As Integer = 0
                            Dim pLevels() As String = Replace(dr.Item("PricingLevels"), " ", "").Split(",")
                            Dim custSpclPricePLevel As Double
                            Dim drBreak As DataRow
                            For k = 0 To pLevels.Length - 1
                                If Val(pLevels(k).Split(":")(0)) > 1 Then
                                    drBreak = dtCustPricing.NewRow
                                    drBreak = dtCustPricing.NewRow
                                    ' The break row copies every value of its product row, then
                                    ' overwrites the quantity and the special price with that
                                    ' level's values.
                                    drBreak.ItemArray = dr.ItemArray

                                    drBreak("QtyPrice") = Val(pLevels(k).Split(":")(0))
                                    custSpclPricePLevel = Val(pLevels(k).Split(":")(1))

                                    If toggleGST = True And custSpclPricePLevel > 0 And Trim(dr.Item("prod_tax")) = "G" Then

                                        If GSTincPrice Then
                                            custSpclPricePLevel = Format(custSpclPricePLevel / taxMulti, "#.00")
                                        Else
                                            custSpclPricePLevel = Format(custSpclPricePLevel * taxMulti, "#.00")
                                        End If

                                    End If
                                    drBreak.Item("formula_custspecialprice") = custSpclPricePLevel

                                    dtCustPricing.Rows.Add(drBreak)
                                    qtyBreaksFound = True
                                End If
                            Next
                        End If
                    Next
                    ' A single "Qty Break" report column is added, and only when at least one
                    ' break row was produced.
                    If qtyBreaksFound Then
                        Dim oDetails As colDetails
                        oDetails.Field = "QtyPrice"
                        oDetails.Text = "Qty Break"
                        oDetails.Width = 0
                        oDetails.Total = False
                        oDetails.Format = "#,###,###"
                        oDetails.Border = True
                        oDetails.Formula = ""
                        oDetails.RowNumber = 0
                        oDetails.OrgFormula = ""
                        colArray.Insert(colArray.Count, oDetails)
                        dtCustPricing.Columns.Remove("F8Price")
                        dtCustPricing.Columns.Remove("PricingLevels")

                    End If
                    ' The expanded table, originals plus break rows, replaces the product table
                    ' that is returned.
                    dtProduct = dtCustPricing.Copy

                End If

            End If

            ' Helper columns are dropped in every path. prod_tax is removed only now because the
            ' GST checks above read it.
            If dtProduct.Columns.Contains("F8Price") Then dtProduct.Columns.Remove("F8Price")
            If dtProduct.Columns.Contains("PricingLevels") Then dtProduct.Columns.Remove("PricingLevels")
            If dtProduct.Columns.Contains("prod_tax") Then dtProduct.Columns.Remove("prod_tax")

            Return dtProduct

        Catch ex As Exception
            ' Errors inside the Try block return the still-empty dtCustPricing with its TableName
            ' set to "!" followed by the message, the same "!" prefix convention used for server
            ' errors, so callers must check the name rather than catch an exception.
            dtCustPricing.TableName = "!" & ex.Message
            Return dtCustPricing
        End Try


    End Function


End Class
