' Builds a Product Movement spreadsheet for a date range. It reads each product's current stock
' quantity, either overall or for one or more consignment areas, then reads every stock
' transaction dated from the start date onward. Each transaction is added to its product's row,
' into a type bucket when it falls on or before the end date or into a forward bucket when it is
' later. Opening and closing figures are worked back from the current quantity using those
' buckets, then one row per product plus a Total row goes to exportDStoXLS with Excel column
' hints. Option Compare Text makes the string = and > tests below case-insensitive, so a trntype
' of "ie" still counts as "IE".
Option Compare Text

Imports System.Data.SqlClient
Imports System.Web

Partial Public Class GenerateXLReport

    Public Function mobile_report2(ByVal dateFrom As String, ByVal dateTo As String, ByVal csgnArea As String, ByVal activeOnly As Boolean, ByVal dbLcn As String, ByVal serverIP As String) As Xitem

        Dim sReportName As String = "Product Movement"

        Dim sCompany As String = ""
        Dim sSearchKey As String = ""
        Dim sDate As String = ""
        Dim rSdo1 As System.Data.DataRow
        Dim dstemp As System.Data.DataSet
        Dim dstemp2 As System.Data.DataSet
        Dim sDate1 As String
        Dim sDate2 As String
        Dim nDate1 As Date
        Dim sArea As String
        Dim dta As System.Data.DataTable

        Dim sSQL As String = ""
        Dim gTransType As String
        Dim nDueDate As Date

        Dim reportDTL As System.Data.DataTable
        Dim drSent As System.Data.DataRow
        Dim bNonBlank As Boolean

        Dim txtTotInitial As Double
        Dim txtTotFinal As Double
        Dim txtTotBal As Double
        Dim txtTotIE As Double
        Dim txtTotGI As Double
        Dim txtTotST As Double
        Dim txtTotBalance As Double

        Dim bActiveOnly As Boolean

        ' The dd/MMM/yyyy form is what gets embedded between # signs in the transaction query's
        ' date literal.
        sDate1 = Format(CDate(dateFrom), "dd/MMM/yyyy").ToString
        sDate2 = Format(CDate(dateTo), "dd/MMM/yyyy").ToString

        ' Formatting and then reparsing drops any time of day, so the end date compares at
        ' whole-day level with the trimmed due dates in the loop.
        nDate1 = CDate(Format(CDate(dateTo), "dd/MMM/yyyy").ToString)

        sArea = csgnArea

        Dim sServer As String = ""
        Dim sid As String
        Dim serverString As String = ""
        sid = ""

        Dim sTemp As String = ""

        Dim sInfo As String = ""

        Dim Xitem1 As New Xitem

        dta = New Data.DataTable
        bActiveOnly = False

        ' The Boolean becomes "True" or "False" as text, so bActiveOnly ends up equal to
        ' activeOnly.
        If LCase(Trim("" & activeOnly & "")) = "true" Then bActiveOnly = True


        sInfo = "Select Name, pbsdate from info"
        Dim getData As String = "f=getpbsdatadx&sql=" + sInfo + "&lcn=" + dbLcn + "&db=pbs.mdb&maxrec=&typData=true&serverIP=&pagefield=&ownerlock=false"
        ' This lookup returns a string that is turned into a typed table. The later queries use
        ' GetServerData, which hands back a DataSet directly.
        serverString = NetObj.GetServerDataDX(serverIP, getData)
        dta = NetObj.CreateTypedDataTableFromDX(serverString)

        ' If info returns no rows, sCompany and sDate stay empty and the sheet header has no
        ' company name or date range.
        If dta.Rows.Count > 0 Then
            sCompany = dta.Rows(0)("Name")
            sSearchKey = ""
            sDate = "Date Range: " + sDate1 + " - " + sDate2

            ' An empty area sorts below "." and leaves the header unchanged. Any real area code,
            ' including a comma-separated list, is appended.
            If sArea > "." Then sDate = sDate + "  Csgn: " + sArea

        End If

        dstemp = New Data.DataSet
        'Get the stock quantities for the products
        If sArea > "." Then
            ' A comma means several areas. The area clause is then built by extendCsgnArea, while
            ' a single area is matched directly with its quotes doubled.
            If InStr(sArea, ",") > 0 Then
                sSQL = "Select distinct Part, InStkQty from ProdCsgn where part > '.' "
                sSQL = sSQL + " and " + extendCsgnArea(sArea, "area")
                sSQL = sSQL + " order by part"
            Else
                sSQL = "Select distinct Part, InStkQty from ProdCsgn where part > '.' and area = '" + Replace(sArea, "'", "''") + "' order by part"
            End If
        Else
            ' With no area, quantities come from Product rather than ProdCsgn.
            sSQL = "Select distinct Part, InStkQty from Product where part > '.' order by part"
        End If
        ' Unlike the info query, the SQL here goes through fnWeb before it is placed in the
        ' request string.
        getData = "f=getpbsdatadx&sql=" + fnWeb(sSQL) + "&lcn=" + dbLcn + "&db=pbs.mdb&maxrec=0&typData=true&serverIP=&pagefield=&ownerlock=false"
        dstemp = NetObj.GetServerData(serverIP, getData)

        dstemp2 = New Data.DataSet

        'Get the transactions for all products ready for date comparison
        sSQL = "Select Part, trntype, Duedate, Supp from stktrans where part > '.' and duedate >=#" + sDate1 + "# "
        ' Only a lower date bound is applied. Transactions after dateTo are still fetched so they
        ' can fill the FWD columns used to reverse out later movements.
        If sArea > "." Then
            If InStr(sArea, ",") > 0 Then
                sSQL = sSQL + " and " + extendCsgnArea(sArea, "fromarea")
            Else
                sSQL = sSQL + "and fromarea = '" + Replace(sArea, "'", "''") + "' "
            End If
        End If
        sSQL = sSQL + " order by part, duedate "
        getData = "f=getpbsdatadx&sql=" + fnWeb(sSQL) + "&lcn=" + dbLcn + "&db=pbs.mdb&maxrec=0&typData=true&serverIP=&pagefield=&ownerlock=false"
        dstemp2 = NetObj.GetServerData(serverIP, getData)

        ' Columns needed in main table
        dstemp.Tables(0).Columns.Add("Initial", Type.GetType("System.Double"))
        dstemp.Tables(0).Columns.Add("Final", Type.GetType("System.Double"))
        dstemp.Tables(0).Columns.Add("Balance", Type.GetType("System.Double"))
        dstemp.Tables(0).Columns.Add("Changes", Type.GetType("System.Double"))
        dstemp.Tables(0).Columns.Add("IE", Type.GetType("System.Double"))
        dstemp.Tables(0).Columns.Add("GI", Type.GetType("System.Double"))
        dstemp.Tables(0).Columns.Add("ST", Type.GetType("System.Double"))
        dstemp.Tables(0).Columns.Add("BT", Type.GetType("System.Double"))
        dstemp.Tables(0).Columns.Add("BF", Type.GetType("System.Double"))
        dstemp.Tables(0).Columns.Add("FWDIE", Type.GetType("System.Double"))
        dstemp.Tables(0).Columns.Add("FWDGI", Type.GetType("System.Double"))
        dstemp.Tables(0).Columns.Add("FWDST", Type.GetType("System.Double"))
        dstemp.Tables(0).Columns.Add("FWDBT", Type.GetType("System.Double"))
        dstemp.Tables(0).Columns.Add("FWDBF", Type.GetType("System.Double"))


        ' The view is re-filtered for each transaction to find that transaction's product row.
        Dim drv As DataView = New DataView
        drv.Table = dstemp.Tables(0)

        gTransType = ""
        nDueDate = Nothing

        'dstemp2 is the main table that includes all the transactions for the prod in question 
        'if there are any, add it to or take away from the initial InStkQty value to get the final
        If dstemp2.Tables.Count > 0 Then
            For iTrans As Integer = 0 To dstemp2.Tables(0).Rows.Count - 1
                rSdo1 = dstemp2.Tables(0).Rows(iTrans)
                gTransType = rSdo1("trntype")
                ' The due date is cut to the day before being stored in a Date, matching the
                ' trimmed end date in nDate1.
                nDueDate = Format(CDate(rSdo1("DueDate")), "dd/MMM/yyyy").ToString

                drv.RowFilter = "Part = '" + Replace(xTrim(rSdo1("Part")), "'", "''") + "'"


                ' Transactions whose part is not in the stock list are skipped. If a part has
                ' several rows, only the first matching row, drv(0), receives the amounts.
                If drv.Count > 0 Then
                    If nDueDate <= nDate1 Then
                        ' TI is counted together with IE. Any trntype other than IE, TI, GI, ST,
                        ' BT or BF is ignored.
                        If gTransType = "IE" Or gTransType = "TI" Then
                            drv(0)("IE") = (xVal(drv(0)("IE")) + xVal(rSdo1("Supp")))
                        ElseIf gTransType = "GI" Then
                            drv(0)("GI") = (xVal(drv(0)("GI")) + xVal(rSdo1("Supp")))
                        ElseIf gTransType = "ST" Then
                            drv(0)("ST") = (xVal(drv(0)("ST")) + xVal(rSdo1("Supp")))
                        ElseIf gTransType = "BT" Then
                            drv(0)("BT") = (xVal(drv(0)("BT")) + xVal(rSdo1("Supp")))
                        ElseIf gTransType = "BF" Then
                            drv(0)("BF") = (xVal(drv(0)("BF")) + xVal(rSdo1("Supp")))
                        End If
                    Else
                        If gTransType = "IE" Or gTransType = "TI" Then
                            drv(0)("FWDIE") = (xVal(drv(0)("FWDIE")) + xVal(rSdo1("Supp")))
                        ElseIf gTransType = "GI" Then
                            drv(0)("FWDGI") = (xVal(drv(0)("FWDGI")) + xVal(rSdo1("Supp")))
                        ElseIf gTransType = "ST" Then
                            drv(0)("FWDST") = (xVal(drv(0)("FWDST")) + xVal(rSdo1("Supp")))
                        ElseIf gTransType = "BT" Then
                            drv(0)("FWDBT") = (xVal(drv(0)("FWDBT")) + xVal(rSdo1("Supp")))
                        ElseIf gTransType = "BF" Then
                            drv(0)("FWDBF") = (xVal(drv(0)("FWDBF")) + xVal(rSdo1("Supp")))
                        End If
                    End If

                End If

            Next
        End If

        drv.RowFilter = ""
        'assign the 'old' inv movements to the allocated columns then loop round again
        'and calc the initial final balance
        For iProd As Integer = 0 To dstemp.Tables(0).Rows.Count - 1
            rSdo1 = dstemp.Tables(0).Rows(iProd)
            ' Example with InStkQty 100, FWDIE 5, IE 10, GI 4 and all else zero. The first line
            ' gives 105, then +10 and -4 give an Initial of 111.
            rSdo1("Initial") = xVal(rSdo1("InStkQty")) + xVal(rSdo1("FWDIE")) - xVal(rSdo1("FWDGI")) + xVal(rSdo1("FWDBT")) - xVal(rSdo1("FWDBF")) - xVal(rSdo1("FWDST"))
            rSdo1("Initial") = xVal(rSdo1("Initial")) + xVal(rSdo1("IE"))
            rSdo1("Initial") = xVal(rSdo1("Initial")) - xVal(rSdo1("GI"))
            rSdo1("Initial") = xVal(rSdo1("Initial")) + xVal(rSdo1("BT"))
            rSdo1("Initial") = xVal(rSdo1("Initial")) - xVal(rSdo1("BF"))
            rSdo1("Initial") = xVal(rSdo1("Initial")) - xVal(rSdo1("ST"))

            ' Final reverses only the movements after the end date. With stock 100 and FWDIE 5,
            ' Final is 105, Initial is 85 and the Balance column is 105 - 85 = 20.
            rSdo1("Final") = xVal(rSdo1("InStkQty"))
            rSdo1("Final") = xVal(rSdo1("Final")) + xVal(rSdo1("FWDIE"))
            rSdo1("Final") = xVal(rSdo1("Final")) - xVal(rSdo1("FWDGI"))
            rSdo1("Final") = xVal(rSdo1("Final")) + xVal(rSdo1("FWDBT"))
            rSdo1("Final") = xVal(rSdo1("Final")) - xVal(rSdo1("FWDBF"))
            rSdo1("Final") = xVal(rSdo1("Final")) - xVal(rSdo1("FWDST"))

        Next


        reportDTL = New System.Data.DataTable

        reportDTL.Columns.Add("Part", Type.GetType("System.String"))
        reportDTL.Columns.Add("Opening", Type.GetType("System.Double"))
        reportDTL.Columns.Add("Invoices", Type.GetType("System.Double"))
        reportDTL.Columns.Add("Transfers", Type.GetType("System.Double"))
        reportDTL.Columns.Add("GoodsIn", Type.GetType("System.Double"))
        reportDTL.Columns.Add("Stocktake", Type.GetType("System.Double"))
        reportDTL.Columns.Add("Closing", Type.GetType("System.Double"))
        reportDTL.Columns.Add("Balance", Type.GetType("System.Double"))
        reportDTL.Columns.Add("XLSDEF", Type.GetType("System.String"))


        txtTotInitial = 0 : txtTotIE = 0 : txtTotBal = 0 : txtTotGI = 0 : txtTotST = 0 : txtTotFinal = 0 : txtTotBalance = 0
        bNonBlank = False

        'This builds the table used to create the report
        For i As Integer = 0 To dstemp.Tables(0).Rows.Count - 1

            drSent = reportDTL.NewRow

            drSent("Part") = dstemp.Tables(0).Rows(i)("Part") & ""
            ' Appending "" before Val turns an empty value into 0 instead of raising an error.
            drSent("Opening") = Val(dstemp.Tables(0).Rows(i)("Initial") & "")

            drSent("Invoices") = Val(dstemp.Tables(0).Rows(i)("IE") & "")
            ' Transfers is BF minus BT. With BF 7 and BT 3, the column shows 4.
            drSent("Transfers") = Val(dstemp.Tables(0).Rows(i)("BF") & "") - Val(dstemp.Tables(0).Rows(i)("BT") & "")

            drSent("GoodsIn") = Val(dstemp.Tables(0).Rows(i)("GI") & "")
            drSent("Stocktake") = Val(dstemp.Tables(0).Rows(i)("ST") & "")

            drSent("Closing") = Val(dstemp.Tables(0).Rows(i)("Final") & "")
            ' Subtracting Initial from Final leaves GI + ST + BF - IE - BT. With the earlier
            ' example, this is 4 - 10 = -6.
            drSent("Balance") = Val(dstemp.Tables(0).Rows(i)("Final") & "") - Val(dstemp.Tables(0).Rows(i)("Initial") & "")

            'Running totals for the TOTAL row
            txtTotInitial = txtTotInitial + Val(drSent("Opening") & "")
            txtTotIE = txtTotIE + Val(drSent("Invoices") & "")
            txtTotBal = txtTotBal + Val(drSent("Transfers") & "")
            txtTotGI = txtTotGI + Val(drSent("GoodsIn") & "")
            txtTotST = txtTotST + Val(drSent("Stocktake") & "")
            txtTotFinal = txtTotFinal + Val(drSent("Closing") & "")
            txtTotBalance = txtTotBalance + Val(drSent("Balance") & "")

            bNonBlank = False

            If Val(drSent("Opening") & "") <> 0 Or Val(drSent("Invoices") & "") <> 0 Or Val(drSent("Transfers") & "") <> 0 Then bNonBlank = True
            If Val(drSent("GoodsIn") & "") <> 0 Or Val(drSent("Stocktake") & "") <> 0 Or Val(drSent("Closing") & "") <> 0 Or Val(drSent("Balance") & "") <> 0 Then bNonBlank = True

            ' A row is dropped only when activeOnly is set and all seven figures are zero.
            If bNonBlank Or Not bActiveOnly Then
                reportDTL.Rows.Add(drSent)
            End If

        Next

        ' Row for column totals
        drSent = reportDTL.NewRow

        drSent("Part") = "Total"
        drSent("Opening") = txtTotInitial
        drSent("Invoices") = txtTotIE
        drSent("Transfers") = txtTotBal
        drSent("GoodsIn") = txtTotGI
        drSent("Stocktake") = txtTotST
        drSent("Closing") = txtTotFinal
        drSent("Balance") = txtTotBalance

        ' The Total row is the only row that sets XLSDEF. All product rows leave it empty.
        drSent("XLSDEF") = "G:"

        reportDTL.Rows.Add(drSent)

        ' These extended properties travel on the columns into exportDStoXLS.
        reportDTL.Columns(0).ExtendedProperties.Add("ExcelBorder", "BorderRight")
        reportDTL.Columns(0).ExtendedProperties.Add("ExcelWidth", "5000")

        ' The loop runs through the last column, so XLSDEF also gets the number format, width,
        ' border and alignment.
        For i As Integer = 1 To reportDTL.Columns.Count - 1
            reportDTL.Columns(i).ExtendedProperties.Add("ExcelWidth", "2500")
            reportDTL.Columns(i).ExtendedProperties.Add("ExcelFormat", "#")
            reportDTL.Columns(i).ExtendedProperties.Add("ExcelBorder", "BorderRight")
            reportDTL.Columns(i).ExtendedProperties.Add("ExcelAlignment", "Center")
        Next

        Xitem1 = exportDStoXLS(reportDTL, sReportName, sCompany, sSearchKey, sDate, 2)

        Return Xitem1

    End Function


End Class
