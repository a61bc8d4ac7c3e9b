' Handles one report request by selecting and shaping its rows, then exporting them, with a single
' entry point and no state of its own beyond the class fields it sets. Control runs in a fixed
' order: an SQL-only check, the company name and date lookup, a route chosen from the normalized
' report name, optional post-processing of the rows, and finally the export. Every failure is
' caught and comes back as text starting with "!" in the returned Xitem, never as an exception.
Option Compare Text

Partial Public Class GenerateXLReport

    ''' <summary>
    ''' Runs an Excel/PDF report: reads the rows of the report's SQL (WhereSQL, then OrderBySQL),
    ''' hands them to the report routine the report name names (the routine's name without spaces,
    ''' e.g. "Customer Reconciliation" runs CustomerReconciliation) and writes the result with
    ''' exportDStoXLS. A name no routine answers to lists the rows as they are. SQLOnly returns
    ''' the SQL in xResult. Errors come back as "!" in xResult.
    ''' </summary>
    Public Function GenerateXLData(ByVal SQLOnly As Boolean, ByVal RptName As String, ByVal WhereSQL As String, ByVal DBLocation As String,
                                   ByVal RptFormat As Integer, ByVal GrpByFld As String, ByVal GrpFld2 As String, ByVal summ1 As Boolean,
                                   ByVal summ2 As Boolean, ByVal rptExtraOptions As String, ByVal Outline As Boolean, ByVal showAverages As Boolean,
                                   ByVal showPercOfTotal As Boolean, ByVal PrintPreview As Boolean, ByVal isIE As Boolean, ByVal FormName As String,
                                   ByVal serverIP As String, ByVal OrderBySQL As String) As Xitem
        Dim xi As New Xitem
        Try
            ' Trim drops the joining space when OrderBySQL is empty, so SQLOnly returns just the
            ' WHERE text.
            Dim sql As String = Trim(WhereSQL & " " & OrderBySQL)
            ' This returns before any database call, so it needs neither DBLocation nor serverIP
            ' to be valid.
            If SQLOnly Then
                xi.xResult = sql
                Return xi
            End If
            ' This is set on the class before any routine runs, so code that reads summaryOnly
            ' later sees this request's value.
            summaryOnly = summ1
            Dim dtInfo As DataTable = NetObj.GetPBSDataDS("Select Name, PbsDate from Info", DBLocation, "pbs.mdb", 0, True, serverIP).Tables(0)
            Dim company As String = "", pbsDate As String = ""
            ' With no Info row, company and pbsDate stay empty rather than failing.
            If dtInfo.Rows.Count > 0 Then
                company = xTrim(dtInfo.Rows(0)("Name"))
                pbsDate = xTrim(dtInfo.Rows(0)("PbsDate"))
            End If
            ' Lowercasing and removing spaces means "Till Totals" and "tilltotals" both give the
            ' key "tilltotals"; matching below uses Contains, not equality.
            Dim key As String = Replace(LCase(RptName), " ", "")
            ' This returns its own result, skipping the main query and exportDStoXLS.
            If key.Contains("dangerousgoods") Then Return exportDGReport(WhereSQL, dtInfo, DBLocation, serverIP, RptName, RptFormat)

            Dim dt As DataTable
            ' These two routines build their data from WhereSQL alone, so OrderBySQL has no effect
            ' on them.
            If key.Contains("dailydoc") Then
                dt = GetDailyDocReport(WhereSQL, pbsDate, DBLocation, GrpByFld, GrpFld2, serverIP).Tables(0)
            ElseIf key.Contains("bymonth") Then
                dt = GetDataByMonth(WhereSQL, DBLocation, rptExtraOptions, GrpByFld, GrpFld2, serverIP).Tables(0)
            Else
                Dim ds As DataSet = NetObj.GetPBSDataDS(sql, DBLocation, "pbs.mdb", 0, True, serverIP)
                ' The data call signals failure through a DataSetName starting with "!";
                ' rethrowing it keeps that text intact for the Catch.
                If ds.DataSetName.StartsWith("!") Then Throw New Exception(ds.DataSetName)
                dt = ds.Tables(0)
                ' Select Case True runs only the first case that holds, so order matters. For "GL
                ' Product Reconciliation" the key "glproductreconciliation" also contains
                ' "productreconciliation", but it matches the GL case first.
                Select Case True
                    Case key.Contains("glproductreconciliation") : dt = GLProductReconciliation(summ1, GrpByFld, DBLocation, dt, FormName, serverIP, "", "")
                    Case key.Contains("glcustomerreconciliation") : dt = GLCustomerReconciliation(summ1, GrpByFld, DBLocation, dt, FormName, serverIP, "", "")
                    Case key.Contains("glsupplierreconciliation") : dt = GLSupplierReconciliation(summ1, GrpByFld, DBLocation, dt, FormName, serverIP)
                    Case key.Contains("productreconciliation") : dt = ProductReconciliation(summ1, GrpByFld, GrpFld2, RptName, DBLocation, dt, FormName, serverIP)
                    Case key.Contains("customerreconciliation") : dt = CustomerReconciliation(summ1, GrpByFld, DBLocation, dt, FormName, serverIP)
                    Case key.Contains("supplierreconciliation") : dt = SupplierReconciliation(summ1, GrpByFld, DBLocation, dt, FormName, serverIP)
                    Case key.Contains("customerbudget") : dt = GenerateCustomerBudget(summ1, GrpByFld, GrpFld2, WhereSQL, DBLocation, dt, FormName, serverIP, summ2)
                    Case key.Contains("rebalancecustomers") : dt = RebalanceCustomers(pbsDate, DBLocation, dt, FormName, serverIP)
                    Case key.Contains("rebalancesuppliers") : dt = RebalanceSuppliers(pbsDate, DBLocation, dt, FormName, serverIP)
                    Case key.Contains("rebalanceproducts") : dt = RebalanceProducts(pbsDate, DBLocation, dt, WhereSQL, FormName, serverIP)
                    Case key.Contains("warehousereorder") : dt = GenerateWarehouseReorder(DBLocation, dt, serverIP, rptExtraOptions)
                    Case key.Contains("warehousetransfer") : dt = GenerateWarehouseTransfer(DBLocation, dt, serverIP, rptExtraOptions)
                    Case key.Contains("customerpricing") : dt = GenerateCustomerPricing(DBLocation, GrpFld2, dt, FormName, summ1, summ2, Outline, serverIP)
                    Case key.Contains("tilltotals") : dt = calculateTillTotals(DBLocation, dt, serverIP, rptExtraOptions)
                    Case key.Contains("prodgrph") : dt = GenerateProdGrphStats(DBLocation, dt, WhereSQL, GrpByFld, GrpFld2, RptName, rptExtraOptions, FormName, serverIP)
                    Case key.Contains("custgrph") : dt = GenerateCustGrphStats(DBLocation, dt, WhereSQL, GrpByFld, GrpFld2, RptName, rptExtraOptions, FormName, serverIP)
                    Case key.Contains("ranking") : dt = generateRankingAUReport(dt, WhereSQL, pbsDate, DBLocation, GrpByFld, GrpFld2, serverIP)
                    Case key.Contains("salesbyitem") : dt = generateSalesByItem(dt, WhereSQL, pbsDate, DBLocation, GrpByFld, GrpFld2, serverIP)
                    Case key.Contains("profitloss") : dt = calcProfitLossPerc(dt, rptExtraOptions)
                    ' Its result is not assigned, so dt stays the same table object that was read
                    ' above.
                    Case key.Contains("bankdeposit") : AddBankDepositSummary(dt, WhereSQL, rptExtraOptions, DBLocation, "pbstrans", serverIP)
                End Select
            End If
            ' Any key that matches no case, such as "stocklist", reaches this line with the rows
            ' exactly as queried.
            Return exportDStoXLS(dt, RptName, company, pbsDate, cleanReportText(WhereSQL), RptFormat)
        Catch ex As Exception
            ' Messages already starting with "!" pass through unchanged; others get the method
            ' name prefix, for example "!GenerateXLData : Info Data not found...".
            xi.xResult = If(ex.Message.StartsWith("!"), ex.Message, "!GenerateXLData : " & ex.Message)
            Return xi
        End Try
    End Function

End Class
