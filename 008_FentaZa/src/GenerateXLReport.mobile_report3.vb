' Builds three spreadsheet reports for a date range: sales split by payment method, daily sales
' totals with gross-profit percentage, and branch stock transfers grouped by area pair. Each
' method follows the same path. It reads the company name from the info table for the sheet title,
' then sends an Access-style SQL query through NetObj. It adds marker rows tagged in an XLSDEF
' column (S: subtotal, G: grand total, H: header), renames or decorates columns, and passes the
' table to exportDStoXLS. Option Compare Text makes string comparisons such as areaFilter > "."
' case-insensitive.
Option Compare Text

Imports System.Web.HttpContext
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.Text.RegularExpressions
Imports GemBox.Spreadsheet

Partial Public Class GenerateXLReport

    Public Function mobile_report3(dateFrom As String, dateTo As String, csgnArea As String, activeOnly As Boolean, dbLcn As String, serverIP As String) As Xitem
        Dim reportName As String = "Sales By Payment Method"
        Dim sheetName As String = ""
        Dim addSheet As String = ""
        Dim reportTo As String = ""
        ' CDate parses the incoming text with the current culture and throws if it cannot. The
        ' dd/MMM/yyyy format writes the month as text, so the #...# date literals below do not
        ' depend on day/month order.
        Dim reportFrom As String = Format(CDate(dateFrom), "dd/MMM/yyyy").ToString
        Dim reportUntil As String = Format(CDate(dateTo), "dd/MMM/yyyy").ToString
        Dim areaFilter As String = csgnArea
        Dim sql As String = ""
        Dim xSource As New Xitem
        Dim ms As String = ""
        Dim objds As New DataTable
        Dim fdb As String = "Select Name, pbsdate from info"
        ' This lookup query is put into the request without fnWeb, unlike the main query further
        ' down.
        sql = "f=getpbsdatadx&sql=" & fdb & "&lcn=" & dbLcn & "&db=pbs.mdb&maxrec=&typData=true&serverIP=&pagefield=&ownerlock=false"
        ms = NetObj.GetServerDataDX(serverIP, sql)
        objds = NetObj.CreateTypedDataTableFromDX(ms)
        ' If info returns no rows, sheetName and reportTo stay empty and the report is still
        ' produced.
        If objds.Rows.Count > 0 Then
            sheetName = objds.Rows(0).Item("Name")
            addSheet = ""
            reportTo = "Date Range: " & reportFrom & " - " & reportUntil
            ' An empty filter sorts below "." and so adds neither the Csgn caption nor any area
            ' condition.
            If areaFilter > "." Then reportTo &= "  Csgn: " & areaFilter
        End If

        ' Each invoice's Total is copied into exactly one payment column chosen by pmtmethod, and
        ' every other payment column gets 0. COD takes Total for every code except '9', and
        ' Account takes it only for '9', so COD + Account always equals Total. For example,
        ' pmtmethod '2' with total 50 gives EftPos 50, COD 50 and Account 0.
        fdb = "Select 'Daily Summary' as Type, CustCode, Name, ID as Invoice, DueDate, Total, "
        fdb &= "iif(pmtmethod = '1', total, 0) as Cash, "
        fdb &= "iif(pmtmethod = '2', total, 0) as EftPos, "
        fdb &= "iif(pmtmethod = '3', total, 0) as PayPal, "
        fdb &= "iif(pmtmethod = '4', total, 0) as Mastcard, "
        fdb &= "iif(pmtmethod = '5', total, 0) as Visa, "
        fdb &= "iif(pmtmethod = '6', total, 0) as Amex, "
        fdb &= "iif(pmtmethod = '7', total, 0) as Direct, "
        fdb &= "iif(pmtmethod = '8', total, 0) as Cheque, "
        fdb &= "iif(pmtmethod <> '9', total, 0) as COD, "
        fdb &= "iif(pmtmethod = '9', total, 0) as Account "
        fdb &= "FROM Pbstrans "
        ' Only trntype 'ie' rows are included, and both ends of the due-date range are inclusive.
        fdb &= "where Pbstrans.trntype = 'ie' and (Pbstrans.duedate >=#" & reportFrom & "# and Pbstrans.duedate <= #" & reportUntil & "#) "
        If areaFilter > "." Then
            ' A comma-separated list is turned into a condition by extendCsgnArea. A single area
            ' is matched exactly, with embedded quotes doubled so the SQL literal stays intact.
            If InStr(areaFilter, ",", CompareMethod.Text) > 0 Then
                fdb &= " and " & extendCsgnArea(areaFilter, "pbstrans.area")
            Else
                fdb &= " and Pbstrans.area = '" & areaFilter.Replace("'", "''") & "' "
            End If
        End If
        fdb &= " Order by duedate ASC"

        Dim dsExcel As New DataSet
        ' The main query goes through fnWeb before being embedded in the request string, and
        ' maxrec=0 is sent.
        sql = "f=getpbsdatadx&sql=" & fnWeb(fdb) & "&lcn=" & dbLcn & "&db=pbs.mdb&maxrec=0&typData=true&serverIP=&pagefield=&ownerlock=false"
        dsExcel = NetObj.GetServerData(serverIP, sql)

        If dsExcel.Tables.Count > 0 Then
            ' XLSDEF is empty on data rows and carries the row-type tag on rows added below.
            dsExcel.Tables(0).Columns.Add("XLSDEF")

            ' The SUBTOTAL row is created with NewRow but only joins the table at Rows.Add after
            ' the loop, so the loop never counts it. Val(x & "") turns DBNull into 0, because
            ' DBNull concatenated with "" is an empty string.
            Dim newrow As DataRow = dsExcel.Tables(0).NewRow : newrow.Item("Type") = "SUBTOTAL" : newrow.Item("XLSDEF") = "S:"
            For x As Integer = 0 To dsExcel.Tables(0).Rows.Count - 1
                newrow("total") = Val(newrow("total") & "") + Val(dsExcel.Tables(0).Rows(x).Item("total") & "")
                newrow("cash") = Val(newrow("cash") & "") + Val(dsExcel.Tables(0).Rows(x).Item("cash") & "")
                newrow("eftpos") = Val(newrow("eftpos") & "") + Val(dsExcel.Tables(0).Rows(x).Item("eftpos") & "")
                newrow("paypal") = Val(newrow("paypal") & "") + Val(dsExcel.Tables(0).Rows(x).Item("paypal") & "")
                newrow("mastcard") = Val(newrow("mastcard") & "") + Val(dsExcel.Tables(0).Rows(x).Item("mastcard") & "")
                newrow("visa") = Val(newrow("visa") & "") + Val(dsExcel.Tables(0).Rows(x).Item("visa") & "")
                newrow("amex") = Val(newrow("amex") & "") + Val(dsExcel.Tables(0).Rows(x).Item("amex") & "")
                newrow("direct") = Val(newrow("direct") & "") + Val(dsExcel.Tables(0).Rows(x).Item("direct") & "")
                newrow("cheque") = Val(newrow("cheque") & "") + Val(dsExcel.Tables(0).Rows(x).Item("cheque") & "")
                newrow("cod") = Val(newrow("cod") & "") + Val(dsExcel.Tables(0).Rows(x).Item("cod") & "")
                newrow("account") = Val(newrow("account") & "") + Val(dsExcel.Tables(0).Rows(x).Item("account") & "")
            Next
            dsExcel.Tables(0).Rows.Add(newrow)
        End If

        Dim dsexcel2 As New DataSet
        ' The grand total is added to a copy, so dsExcel keeps only the data rows plus the
        ' subtotal.
        dsexcel2 = dsExcel.Copy
        If dsexcel2.Tables.Count > 0 Then
            Dim newrow2 As DataRow = dsexcel2.Tables(0).NewRow : newrow2.Item("Type") = "GRAND TOTAL" : newrow2.Item("XLSDEF") = "G:"
            For x As Integer = 0 To dsexcel2.Tables(0).Rows.Count - 1
                ' Only S: rows are summed, so data rows are never counted twice. With the single
                ' subtotal row, the grand total equals that subtotal.
                If Trim(dsexcel2.Tables(0).Rows(x).Item("XLSDEF") & "") = "S:" Then
                    newrow2("total") = Val(newrow2("total") & "") + Val(dsexcel2.Tables(0).Rows(x).Item("total") & "")
                    newrow2("cash") = Val(newrow2("cash") & "") + Val(dsexcel2.Tables(0).Rows(x).Item("cash") & "")
                    newrow2("eftpos") = Val(newrow2("eftpos") & "") + Val(dsexcel2.Tables(0).Rows(x).Item("eftpos") & "")
                    newrow2("paypal") = Val(newrow2("paypal") & "") + Val(dsexcel2.Tables(0).Rows(x).Item("paypal") & "")
                    newrow2("mastcard") = Val(newrow2("mastcard") & "") + Val(dsexcel2.Tables(0).Rows(x).Item("mastcard") & "")
                    newrow2("visa") = Val(newrow2("visa") & "") + Val(dsexcel2.Tables(0).Rows(x).Item("visa") & "")
                    newrow2("amex") = Val(newrow2("amex") & "") + Val(dsexcel2.Tables(0).Rows(x).Item("amex") & "")
                    newrow2("direct") = Val(newrow2("direct") & "") + Val(dsexcel2.Tables(0).Rows(x).Item("direct") & "")
                    newrow2("cheque") = Val(newrow2("cheque") & "") + Val(dsexcel2.Tables(0).Rows(x).Item("cheque") & "")
                    newrow2("cod") = Val(newrow2("cod") & "") + Val(dsexcel2.Tables(0).Rows(x).Item("cod") & "")
                    newrow2("account") = Val(newrow2("account") & "") + Val(dsexcel2.Tables(0).Rows(x).Item("account") & "")
                End If
            Next
            dsexcel2.Tables(0).Rows.Add(newrow2)
        End If

        ' These are named hints carried on the columns into exportDStoXLS. They must be added
        ' while the columns still have their original names, because the lookups below use those
        ' names.
        dsexcel2.Tables(0).Columns("cheque").ExtendedProperties.Add("ExcelBorder", "BorderRight")
        dsexcel2.Tables(0).Columns("COD").ExtendedProperties.Add("ExcelBorder", "BorderRight")
        dsexcel2.Tables(0).Columns("DueDate").ExtendedProperties.Add("ExcelBorder", "BorderRight")
        dsexcel2.Tables(0).Columns("Total").ExtendedProperties.Add("ExcelBorder", "BorderRight")

        ' Renaming comes after all totals and property lookups, since those index columns by their
        ' original names. Moving this step earlier would make those lookups fail.
        dsexcel2.Tables(0).Columns("Name").ColumnName = "Customer Name"
        dsexcel2.Tables(0).Columns("DueDate").ColumnName = "Inv Date"
        dsexcel2.Tables(0).Columns("Total").ColumnName = "Inv Total"
        dsexcel2.Tables(0).Columns("COD").ColumnName = "Total Rec."

        xSource = exportDStoXLS(dsexcel2.Tables(0), reportName, sheetName, addSheet, reportTo, 2)
        Return xSource
    End Function

    ''' <summary>
    ''' Produces one row per due date with total sales, cost of goods, profit and GP%, followed by
    ''' subtotal and grand-total rows built the same way as in mobile_report3.
    ''' </summary>
    Public Function mobile_report4(dateFrom As String, dateTo As String, csgnArea As String, activeOnly As Boolean, dbLcn As String, serverIP As String) As Xitem
        Dim reportName As String = "Total Sales Summary"
        Dim sheetName As String = ""
        Dim addSheet As String = ""
        Dim reportTo As String = ""
        Dim reportFrom As String = Format(CDate(dateFrom), "dd/MMM/yyyy").ToString
        Dim reportUntil As String = Format(CDate(dateTo), "dd/MMM/yyyy").ToString
        Dim areaFilter As String = csgnArea
        Dim sql As String = ""
        Dim xSource As New Xitem
        Dim ms As String = ""
        Dim objds As New DataTable
        Dim fdb As String = "Select Name, pbsdate from info"
        sql = "f=getpbsdatadx&sql=" & fdb & "&lcn=" & dbLcn & "&db=pbs.mdb&maxrec=&typData=true&serverIP=&pagefield=&ownerlock=false"
        ms = NetObj.GetServerDataDX(serverIP, sql)
        objds = NetObj.CreateTypedDataTableFromDX(ms)
        If objds.Rows.Count > 0 Then
            sheetName = objds.Rows(0).Item("Name")
            addSheet = ""
            reportTo = "Date Range: " & reportFrom & " - " & reportUntil
            If areaFilter > "." Then reportTo &= "  Csgn: " & areaFilter
        End If

        ' GP is computed per day in SQL from the aggregated aliases. The iif guard yields 0 when
        ' sales or profit is zero instead of dividing by zero.
        fdb = "Select 'Daily Summary' as Type, duedate, Sum(subtotal) as TotalSales, Sum(COGS) as TotalCOGS, sum(Profit) as TotalProfit, "
        fdb &= " iif(TotalProfit <> 0 and TotalSales <> 0, (TotalProfit/TotalSales)*100, 0) as GP "
        fdb &= "FROM Pbstrans "
        fdb &= "where Pbstrans.trntype = 'ie' and (Pbstrans.duedate >=#" & reportFrom & "# and Pbstrans.duedate <= #" & reportUntil & "#) "
        If areaFilter > "." Then
            If InStr(areaFilter, ",", CompareMethod.Text) > 0 Then
                fdb &= " and " & extendCsgnArea(areaFilter, "pbstrans.area")
            Else
                fdb &= " and Pbstrans.area = '" & areaFilter.Replace("'", "''") & "' "
            End If
        End If
        ' There is no ORDER BY, so rows come back in whatever order the server returns them.
        fdb &= " GROUP BY duedate"

        Dim dsExcel As New DataSet
        sql = "f=getpbsdatadx&sql=" & fnWeb(fdb) & "&lcn=" & dbLcn & "&db=pbs.mdb&maxrec=0&typData=true&serverIP=&pagefield=&ownerlock=false"
        dsExcel = NetObj.GetServerData(serverIP, sql)

        If dsExcel.Tables.Count > 0 Then
            dsExcel.Tables(0).Columns.Add("XLSDEF")

            Dim newrow As DataRow = dsExcel.Tables(0).NewRow : newrow.Item("Type") = "SUBTOTAL" : newrow.Item("XLSDEF") = "S:"
            For x As Integer = 0 To dsExcel.Tables(0).Rows.Count - 1
                newrow("TotalSales") = Val(newrow("TotalSales") & "") + Val(dsExcel.Tables(0).Rows(x).Item("TotalSales") & "")
                newrow("TotalCOGS") = Val(newrow("TotalCOGS") & "") + Val(dsExcel.Tables(0).Rows(x).Item("TotalCOGS") & "")
                newrow("TotalProfit") = Val(newrow("TotalProfit") & "") + Val(dsExcel.Tables(0).Rows(x).Item("TotalProfit") & "")
            Next
            ' The subtotal GP is recomputed from the summed profit and sales, not by adding the
            ' daily percentages. For example, day 1 with sales 100 and profit 20 and day 2 with
            ' sales 300 and profit 30 give 50/400*100 = 12.5, not 20 + 10 = 30.
            newrow("GP") = If(Val(newrow("TotalSales") & "") <> 0, Val(newrow("TotalProfit") & "") / Val(newrow("TotalSales") & "") * 100, 0)
            dsExcel.Tables(0).Rows.Add(newrow)
        End If

        Dim dsexcel2 As New DataSet
        dsexcel2 = dsExcel.Copy
        If dsexcel2.Tables.Count > 0 Then
            Dim newrow2 As DataRow = dsexcel2.Tables(0).NewRow : newrow2.Item("Type") = "GRAND TOTAL" : newrow2.Item("XLSDEF") = "G:"
            For x As Integer = 0 To dsexcel2.Tables(0).Rows.Count - 1
                If Trim(dsexcel2.Tables(0).Rows(x).Item("XLSDEF") & "") = "S:" Then
                    newrow2("TotalSales") = Val(newrow2("TotalSales") & "") + Val(dsexcel2.Tables(0).Rows(x).Item("TotalSales") & "")
                    newrow2("TotalCOGS") = Val(newrow2("TotalCOGS") & "") + Val(dsexcel2.Tables(0).Rows(x).Item("TotalCOGS") & "")
                    newrow2("TotalProfit") = Val(newrow2("TotalProfit") & "") + Val(dsexcel2.Tables(0).Rows(x).Item("TotalProfit") & "")
                End If
            Next
            ' The grand-total GP uses the same ratio on the summed S: figures, with 0 when sales
            ' is zero.
            newrow2("GP") = If(Val(newrow2("TotalSales") & "") <> 0, Val(newrow2("TotalProfit") & "") / Val(newrow2("TotalSales") & "") * 100, 0)
            dsexcel2.Tables(0).Rows.Add(newrow2)
        End If

        dsexcel2.Tables(0).Columns("DueDate").ColumnName = "Inv Date"
        dsexcel2.Tables(0).Columns("TotalSales").ColumnName = "Sales (Ex GST)"
        ' The leading spaces are part of the column names, so any later lookup must include them
        ' exactly.
        dsexcel2.Tables(0).Columns("TotalCOGS").ColumnName = "    COGS"
        dsexcel2.Tables(0).Columns("TotalProfit").ColumnName = "    Profit"
        dsexcel2.Tables(0).Columns("GP").ColumnName = "      GP%"

        xSource = exportDStoXLS(dsexcel2.Tables(0), reportName, sheetName, addSheet, reportTo, 2)
        Return xSource
    End Function

    ''' <summary>
    ''' Lists finished branch-transfer quantities per part, grouped by from/to area pair, with a
    ''' header row inserted before each pair. No subtotal or grand total is added.
    ''' </summary>
    Public Function mobile_report5(dateFrom As String, dateTo As String, csgnArea As String, activeOnly As Boolean, dbLcn As String, serverIP As String) As Xitem
        Dim reportName As String = "Branch Transfers"
        Dim sheetName As String = ""
        Dim addSheet As String = ""
        Dim reportTo As String = ""
        Dim reportFrom As String = Format(CDate(dateFrom), "dd/MMM/yyyy").ToString
        Dim reportUntil As String = Format(CDate(dateTo), "dd/MMM/yyyy").ToString
        Dim sql As String = ""
        Dim ms As String = ""
        Dim fdb As String = ""
        Dim xSource As New Xitem
        Dim objds As New DataTable

        fdb = "Select Name, pbsdate from info"
        sql = "f=getpbsdatadx&sql=" & fdb & "&lcn=" & dbLcn & "&db=pbs.mdb&maxrec=&typData=true&serverIP=&pagefield=&ownerlock=false"
        ms = NetObj.GetServerDataDX(serverIP, sql)
        objds = NetObj.CreateTypedDataTableFromDX(ms)
        If objds.Rows.Count > 0 Then
            sheetName = objds.Rows(0).Item("Name")
            addSheet = ""
            reportTo = "Date Range: " & reportFrom & " - " & reportUntil
        End If

        ' AreaGrp joins FromArea and ToArea with " : ". It drives the header rows and is removed
        ' before export.
        fdb = "SELECT Part, [Desc], sum(Supp) as Qty, FromArea, ToArea, FromArea &' : '& ToArea as AreaGrp "
        ' In Jet SQL, * is the LIKE wildcard, so this keeps ids starting with BT. Only status 'F'
        ' rows are kept.
        fdb &= "FROM stktrans where id like 'BT*' and (duedate >=#" & reportFrom & "# and duedate <= #" & reportUntil & "#) "
        fdb &= " and status = 'F' "
        ' When activeOnly is set, transfers whose from and to areas share their first two
        ' characters are dropped. For example, AB1 to AB2 is excluded, while AB1 to CD1 stays.
        If activeOnly Then fdb &= " and mid(fromarea, 1, 2) <> mid(toarea, 1, 2) "
        ' The GROUP BY repeats the AreaGrp expression so it can be selected, and the ORDER BY
        ' keeps each pair contiguous. The header loop depends on that contiguity to produce one
        ' header per pair.
        fdb &= "group by FromArea &' : '& ToArea, fromarea, toarea, Part, [Desc] "
        fdb &= "order by FromArea &' : '& ToArea"

        Dim dsExcel As New DataSet
        sql = "f=getpbsdatadx&sql=" & fnWeb(fdb) & "&lcn=" & dbLcn & "&db=pbs.mdb&maxrec=0&typData=true&serverIP=&pagefield=&ownerlock=false"
        dsExcel = NetObj.GetServerData(serverIP, sql)

        If dsExcel.Tables.Count > 0 Then
            dsExcel.Tables(0).Columns.Add("XLSDEF")
            If dsExcel.Tables(0).Rows.Count > 0 Then
                Dim sprev As String = ""
                Dim max As Integer = dsExcel.Tables(0).Rows.Count
                Dim row As DataRow
                Dim newrow As DataRow
                Dim z As Integer = 0
                ' When AreaGrp changes, a header row is inserted at position z, pushing the
                ' current row down by one. max grows by one so the loop still reaches the last
                ' row. The next pass lands on the pushed-down row, which matches sprev, so no
                ' second header is inserted for it.
                Do While z < max
                    row = dsExcel.Tables(0).Rows(z)
                    If xTrim(row.Item("AreaGrp")) <> sprev Then
                        sprev = xTrim(row.Item("AreaGrp"))
                        newrow = dsExcel.Tables(0).NewRow
                        ' Splitting on ":" leaves the spaces around the separator, so "A : B"
                        ' becomes "From: A  To:  B". Only the first two pieces are used.
                        newrow.Item("Part") = "From: " & sprev.Split(":")(0) & " To: " & sprev.Split(":")(1)
                        newrow.Item("XLSDEF") = "H:"
                        dsExcel.Tables(0).Rows.InsertAt(newrow, z)
                        max += 1
                    End If
                    z += 1
                Loop
            End If
        End If

        Dim dsexcel2 As New DataSet
        ' " (All Areas)" is appended even when the info lookup returned no rows, in which case it
        ' is the whole caption.
        reportTo &= " (All Areas)"
        dsexcel2 = dsExcel.Copy
        ' AreaGrp is removed only from the copy, after the header rows have used it.
        dsexcel2.Tables(0).Columns.Remove("AreaGrp")

        ' Width, alignment and border hints are stored on the renamed copy's columns for
        ' exportDStoXLS to read.
        dsexcel2.Tables(0).Columns("Qty").ExtendedProperties.Add("ExcelWidth", "2500")
        dsexcel2.Tables(0).Columns("Qty").ExtendedProperties.Add("ExcelAlignment", "Center")
        dsexcel2.Tables(0).Columns("Qty").ExtendedProperties.Add("ExcelBorder", "BorderRight")
        dsexcel2.Tables(0).Columns("FromArea").ExtendedProperties.Add("ExcelBorder", "BorderRight")

        xSource = exportDStoXLS(dsexcel2.Tables(0), reportName, sheetName, addSheet, reportTo, 2)
        Return xSource
    End Function

End Class
