' Holds table and SQL utilities and the mobile report entry point. ChangeDataTableColumnDataType
' retypes a column in place, ucaseWhereSQL and sql999 rewrite SQL text, and generateMobileReport
' splits a "~"-delimited request and hands its fields to one of five report builders.
' mobile_report1 makes three server requests in turn: company info for the heading, an Access
' crosstab of quantities per part for each invoice in the date range, and the payment rows for
' those invoices. It then copies the crosstab, attaches each invoice's payment method and amount,
' appends a Grand Total row with Excel hints on the columns, and passes the table to
' exportDStoXLS.
Option Compare Text
Option Strict Off
Imports System.Data.SqlClient
Imports System.Data.OleDb
Imports System.Collections.Generic
Imports System.Math

Imports System.Drawing.Color
Imports GemBox.Spreadsheet

Partial Public Class GenerateXLReport
    ''' <summary>
    ''' Returns True when the column already has the requested type or the swap succeeds. It returns
    ''' False when the column is missing or a non-null value cannot be converted, leaving the table
    ''' as it was.
    ''' </summary>
    Public Function ChangeDataTableColumnDataType(i_dtTable As DataTable, i_sColumnName As String, i_oNewType As Type) As Boolean
        If Not i_dtTable.Columns.Contains(i_sColumnName) Then Return False
        Dim colOld As DataColumn = i_dtTable.Columns(i_sColumnName)
        If colOld.DataType Is i_oNewType Then Return True
        Try
            Dim colNew As New DataColumn("$temporary^", i_oNewType)
            i_dtTable.Columns.Add(colNew)
            ' The temporary column takes the old column's position, pushing the old one right, so
            ' after the swap the column keeps both its place and its name.
            colNew.SetOrdinal(i_dtTable.Columns.IndexOf(colOld))
            For Each dr As DataRow In i_dtTable.Rows
                Try
                    dr("$temporary^") = Convert.ChangeType(dr(i_sColumnName), i_oNewType)    'This will only work If type conversion is available
                Catch
                    If Not IsDBNull(dr(i_sColumnName)) Then
                        i_dtTable.Columns.Remove(colNew)
                        Return False
                    End If
                End Try
            Next
            i_dtTable.Columns.Remove(i_sColumnName)
            colNew.ColumnName = i_sColumnName
        Catch ex As Exception
            Return False
        End Try

        Return True
    End Function
    ''' <summary>
    ''' Upper-cases every character inside quoted literals from the first "where " onward, leaving
    ''' text before it untouched. Either quote character opens or closes a literal, so where a = 'x'
    ''' becomes where a = 'X'. Mid assignment replaces each character in place, keeping the length.
    ''' </summary>
    Public Function ucaseWhereSQL(ByVal sqlString As String) As String
        Dim inStringM As String = ""
        Dim i As Integer
        Dim inString As Boolean = False 'strings are bounded either in double quotes or single quotes

        i = InStr(LCase(sqlString), "where ", vbTextCompare)

        If i > 0 Then
            For i = i To Len(sqlString)
                inStringM = Mid(sqlString, i, 1)
                If inStringM = Chr(34) Or inStringM = "'" Then
                    If inString = False Then
                        inString = True
                    Else
                        inString = False 'end of string
                    End If
                Else
                    If inString = True Then
                        inStringM = UCase(inStringM)
                    End If
                End If
                Mid(sqlString, i, 1) = inStringM
            Next
        End If

        'change pbs important strings to their proper case
        'eg 'curr' to 'Curr'
        sqlString = sqlString.Replace(Chr(34), "'"c)
        ' Double quotes have just become single quotes, and known literals now get fixed casing.
        ' String.Replace compares case exactly regardless of Option Compare Text, so each pattern
        ' matches only this lowercase spelling.
        sqlString = sqlString.Replace("'curr'", "'Curr'").Replace("'prior'", "'Prior'")
        sqlString = sqlString.Replace("'sales'", "'Sales'").Replace("'profit'", "'Profit'").Replace("'gp%'", "'GP%'")
        sqlString = sqlString.Replace("'actual'", "'Actual'").Replace("'budget'", "'Budget'").Replace("'future'", "'Future'")
        sqlString = sqlString.Replace("'var ytd'", "'Var YTD'").Replace("'variance ytd'", "'Variance YTD'")
        sqlString = sqlString.Replace("'variance'", "'Variance'")
        sqlString = sqlString.Replace("'cash'", "'Cash'")
        sqlString = sqlString.Replace("'eftpos'", "'EftPos'")
        sqlString = sqlString.Replace("'paypal'", "'PayPal'")
        sqlString = sqlString.Replace("'mastercard'", "'Mastercard'")
        sqlString = sqlString.Replace("'master card'", "'Mastercard'")
        sqlString = sqlString.Replace("'visa'", "'Visa'")
        sqlString = sqlString.Replace("'amex/other'", "'Amex/Other'")
        sqlString = sqlString.Replace("'direct pmt'", "'Direct Pmt'")
        sqlString = sqlString.Replace("'cheque'", "'Cheque'")
        sqlString = sqlString.Replace("'account'", "'Account'")
        'boolean
        sqlString = sqlString.Replace("'y','n'", "'Y','N'")
        sqlString = sqlString.Replace("'n','y'", "'N','Y'")
        sqlString = sqlString.Replace("'true','false'", "'True','False'")
        sqlString = sqlString.Replace("'false','true'", "'False','True'")
        sqlString = sqlString.Replace("'yes','no'", "'Yes','No'")
        sqlString = sqlString.Replace("'no','yes'", "'No','Yes'")

        Return sqlString

    End Function
    ''' <summary>
    ''' Qualifies pbstrans and stktrans with the pbo schema wherever they follow "from", "join" or
    ''' an opening parenthesis, or carry a pbs. prefix. Replace with vbTextCompare ignores case, so
    ''' "from PbsTrans" becomes "from pbo.pbstrans". A name after a parenthesis needs a following
    ''' space to match, and an existing "pbo." prefix is not doubled.
    ''' </summary>
    Public Function sql999(sql As String) As String
        'mods to allow sql 999 to be used
        sql = Replace(sql, "pbs.pbstrans", "pbo.pbstrans", 1, -1, vbTextCompare)
        sql = Replace(sql, "from pbstrans", "from pbo.pbstrans", 1, -1, vbTextCompare)
        sql = Replace(sql, "join pbstrans", "join pbo.pbstrans", 1, -1, vbTextCompare)
        sql = Replace(sql, "(pbstrans ", "(pbo.pbstrans ", 1, -1, vbTextCompare)
        sql = Replace(sql, "( pbstrans ", "( pbo.pbstrans ", 1, -1, vbTextCompare)

        sql = Replace(sql, "pbs.stktrans", "pbo.stktrans", 1, -1, vbTextCompare)
        sql = Replace(sql, "from stktrans", "from pbo.stktrans", 1, -1, vbTextCompare)
        sql = Replace(sql, "join stktrans", "join pbo.stktrans", 1, -1, vbTextCompare)
        sql = Replace(sql, "(stktrans ", "(pbo.stktrans ", 1, -1, vbTextCompare)
        sql = Replace(sql, "( stktrans ", "( pbo.stktrans ", 1, -1, vbTextCompare)

        Return sql
    End Function
    ''' <summary>
    ''' Field 0 of params is ignored; fields 1 to 7 are the report id, start date, end date,
    ''' csgnArea, active flag, server and database location. Fewer than eight fields throws.
    ''' activeOnly must be text CBool accepts, such as "True" or "0". An id outside 1 to 5 returns
    ''' an empty Xitem.
    ''' </summary>
    Public Function generateMobileReport(params As String) As Xitem

        Dim reportId As Integer
        Dim dateFrom As String
        Dim dateTo As String
        Dim activeOnly As String 'boolean
        Dim serverIP As String
        Dim csgnArea As String
        Dim dbLcn As String
        Dim myItem As Xitem

        reportId = Val(params.Split("~")(1))
        dateFrom = params.Split("~")(2)
        dateTo = params.Split("~")(3)
        csgnArea = params.Split("~")(4)
        activeOnly = params.Split("~")(5)
        serverIP = params.Split("~")(6)
        dbLcn = params.Split("~")(7)

        myItem = New Xitem

        If reportId = 1 Then
            myItem = mobile_report1(dateFrom, dateTo, csgnArea, CBool(activeOnly), dbLcn, serverIP)
        ElseIf reportId = 2 Then
            myItem = mobile_report2(dateFrom, dateTo, csgnArea, CBool(activeOnly), dbLcn, serverIP)
        ElseIf reportId = 3 Then
            myItem = mobile_report3(dateFrom, dateTo, csgnArea, CBool(activeOnly), dbLcn, serverIP)
        ElseIf reportId = 4 Then
            myItem = mobile_report4(dateFrom, dateTo, csgnArea, CBool(activeOnly), dbLcn, serverIP)
        ElseIf reportId = 5 Then
            myItem = mobile_report5(dateFrom, dateTo, csgnArea, CBool(activeOnly), dbLcn, serverIP)
        End If

        Return myItem

    End Function
    'Mobile R1 Customer Invoices Parts Sold
    Public Function mobile_report1(dateFrom As String, dateTo As String, csgnArea As String _
                                     , activeOnly As Boolean _
                                     , dbLcn As String, serverIP As String) As Xitem

        ' Builds one spreadsheet row per invoice, with quantities per part, payment columns and a
        ' grand total. xResult carries "!" text when the crosstab is too wide or no rows come
        ' back.
        Dim reportName As String = "Customer Invoices Parts Sold"
        Dim version As String = ""
        Dim asAt As String = ""
        Dim selectionCriteria As String = ""
        Dim dFrom As String
        Dim dTo As String

        Dim csgnBranch As String


        Dim sSQL As String = ""
        Dim dsInvoice As DataSet
        Dim dtblInfo As DataTable
        Dim dtblPOS As DataTable
        Dim sDXstring As String = ""
        Dim item As Xitem

        ' Dates are reparsed with CDate and rewritten as dd/MMM/yyyy for Access # literals;
        ' unreadable dates throw.
        dFrom = Format(CDate(dateFrom), "dd/MMM/yyyy").ToString
        dTo = Format(CDate(dateTo), "dd/MMM/yyyy").ToString
        csgnBranch = csgnArea

        Dim sDXName As String = ""

        dsInvoice = New DataSet
        item = New Xitem

        sSQL = "Select Name, pbsdate from info"

        sDXstring = "f=getpbsdatadx&sql=" & sSQL & "&lcn=" & dbLcn & "&db=pbs.mdb&maxrec=&typData=true&serverIP=&pagefield=&ownerlock=false"

        sDXName = NetObj.GetServerDataDX(serverIP, sDXstring)
        dtblInfo = NetObj.CreateTypedDataTableFromDX(sDXName)
        If dtblInfo.Rows.Count > 0 Then
            ' The info table's Name becomes the version line of the heading.
            version = dtblInfo.Rows(0)("Name")
            asAt = ""
            selectionCriteria = "Date Range: " & dFrom & " - " & dTo
            If csgnBranch > "." Then selectionCriteria = selectionCriteria & "  Csgn: " & csgnBranch

        End If

        'first a sales report
        sSQL = "TRANSFORM Sum([Supp]) AS [The Value] "
        ' TRANSFORM with PIVOT Part is an Access crosstab. After the four fixed columns CustCode,
        ' CustomerName, Invoice and SalesRep, each part becomes a column holding the summed Supp
        ' for that invoice.
        sSQL += "SELECT stktrans.Reference as CustCode, pbstrans.name as CustomerName, stktrans.ID as Invoice, pbstrans.salesman as SalesRep "
        sSQL += "FROM STKTRANS inner join pbstrans on stktrans.id = pbstrans.id "
        sSQL += "where stktrans.trntype = 'ie' and (stktrans.duedate >=#" & dFrom & "# and stktrans.duedate <= #" & dTo & "#) "

        ' An empty csgnBranch is not greater than ".", so no filter is added. A comma list goes to
        ' extendCsgnArea, and a single value is quoted with embedded quotes doubled.
        If csgnBranch > "." Then
            If InStr(csgnBranch, ",") > 0 Then
                sSQL += " and " & extendCsgnArea(csgnBranch, "stktrans.fromarea") & ""
            Else
                sSQL += " and stktrans.fromarea = '" & csgnBranch.Replace("'", "''") & "' "
            End If
        End If

        sSQL += "GROUP BY stktrans.Reference, pbstrans.name, stktrans.ID, pbstrans.salesman "
        sSQL += "PIVOT Part"
        ' The query contains "<=", which fnWeb swaps out before the text enters the request
        ' string.
        sSQL = fnWeb(sSQL)

        dtblInfo.Reset()

        sDXstring = "f=getpbsdatadx&sql=" & sSQL & "&lcn=" & dbLcn & "&db=pbs.mdb&maxrec=&typData=true&serverIP=&pagefield=&ownerlock=false"

        sDXName = NetObj.GetServerDataDX(serverIP, sDXstring)
        ' Two Access errors caused by too many part columns both become the same readable message.
        If Mid(sDXName, 1, 1) = "!" Then
            If InStr(LCase(sDXName), "record is too large") > 0 Then
                item.xResult = "!Too Many Parts for this View, try a smaller Csgn/Branch..."
                Return item
            ElseIf InStr(LCase(sDXName), "too many crosstab column headers ") > 0 Then
                item.xResult = "!Too Many Parts for this View, try a smaller Csgn/Branch..."
                Return item
            End If
        End If

        dtblPOS = NetObj.CreateTypedDataTableFromDX(sDXName)

        dsInvoice.Tables.Add(dtblPOS.Copy)
        dsInvoice.Tables(0).TableName = "Sales"


        'second summary pmt breakdown
        sSQL = "Select id, total, pmtmethod, ChequeNo from pbstrans "
        ' Payment rows use the same type and dates but filter on pbstrans.area instead of
        ' stktrans.fromarea.
        sSQL += "where pbstrans.trntype = 'ie' and (pbstrans.duedate >=#" & dFrom & "# and pbstrans.duedate <= #" & dTo & "#) "

        If csgnBranch > "." Then
            If InStr(csgnBranch, ",") > 0 Then
                sSQL += " and " & extendCsgnArea(csgnBranch, "pbstrans.area") & ""
            Else
                sSQL += " and pbstrans.area = '" & csgnBranch.Replace("'", "''") & "' "
            End If
        End If

        sSQL += " order by id"

        dtblPOS.Reset()

        sDXstring = "f=getpbsdatadx&sql=" & sSQL & "&lcn=" & dbLcn & "&db=pbs.mdb&maxrec=&typData=true&serverIP=&pagefield=&ownerlock=false"

        sDXName = NetObj.GetServerDataDX(serverIP, sDXstring)
        dtblPOS = NetObj.CreateTypedDataTableFromDX(sDXName)
        Dim dtblPmts As DataTable = New DataTable

        dtblPmts = dtblPOS.Copy

        Dim dsInvcPmts As DataSet = New DataSet
        dsInvcPmts = dsInvoice.Copy
        ' Text columns for method, invoice and cheque number are added, plus one Double column per
        ' payment kind, so each invoice's total lands under exactly one kind.
        dsInvcPmts.Tables(0).Columns.Add("PmtMethod", Type.GetType("System.String"))
        dsInvcPmts.Tables(0).Columns.Add("PmtInvoice", Type.GetType("System.String"))
        dsInvcPmts.Tables(0).Columns.Add("PmtChequeNo", Type.GetType("System.String"))
        dsInvcPmts.Tables(0).Columns.Add("PmtCheque", Type.GetType("System.Double"))
        dsInvcPmts.Tables(0).Columns.Add("PmtEFTCards", Type.GetType("System.Double"))
        dsInvcPmts.Tables(0).Columns.Add("PmtCash", Type.GetType("System.Double"))
        dsInvcPmts.Tables(0).Columns.Add("PmtAccount", Type.GetType("System.Double"))

        Dim dvPmts As DataView = New DataView
        dvPmts.Table = dtblPmts


        Dim pmtRow As DataRow
        For i As Integer = 0 To dsInvcPmts.Tables(0).Rows.Count - 1
            ' The invoice ID is matched as a quoted string and only the first payment row found is
            ' used. Method code 1 is Cash, 8 Cheque, 9 Account and every other code EFT/Cards.
            dvPmts.RowFilter = "ID = '" & xTrim(dsInvcPmts.Tables(0).Rows(i)("Invoice")) & "'"
            If dvPmts.Count > 0 Then
                pmtRow = dsInvcPmts.Tables(0).Rows(i)
                pmtRow("PmtMethod") = xTrim(dvPmts(0)("PmtMethod"))
                pmtRow("PmtInvoice") = xTrim(dvPmts(0)("ID"))
                pmtRow("PmtChequeNo") = xTrim(dvPmts(0)("ChequeNo"))
                If xVal(pmtRow("PmtMethod")) = 1 Then
                    pmtRow("PmtMethod") = "Cash"
                    pmtRow("PmtCash") = xVal(dvPmts(0)("total"))
                ElseIf xVal(pmtRow("PmtMethod")) = 8 Then
                    pmtRow("PmtMethod") = "Cheque"
                    pmtRow("PmtCheque") = xVal(dvPmts(0)("total"))
                ElseIf xVal(pmtRow("PmtMethod")) = 9 Then
                    pmtRow("PmtMethod") = "Account"
                    pmtRow("PmtAccount") = xVal(dvPmts(0)("total"))
                Else
                    pmtRow("PmtMethod") = "EFT/Cards"
                    pmtRow("PmtEFTCards") = xVal(dvPmts(0)("total"))
                End If
            End If
        Next

        If dsInvcPmts.Tables.Count > 0 Then
            If dsInvcPmts.Tables(0).Rows.Count > 0 Then
                dsInvcPmts.Tables(0).Columns.Add("XLSDEF")

                ' A crosstab column named "<>" is dropped before totals are taken.
                If dsInvcPmts.Tables("Sales").Columns.Contains("<>") Then dsInvcPmts.Tables("Sales").Columns.Remove("<>")

                Dim nr As DataRow
                Dim tots As Double
                nr = dsInvcPmts.Tables("Sales").NewRow
                nr("CustCode") = "Grand Total"
                ' The XLSDEF value "G:" tags this row as the grand total for the export.
                nr("XLSDEF") = "G:"

                tots = 0
                dsInvcPmts.Tables("Sales").Columns(0).ExtendedProperties.Add("ExcelWidth", "4000")

                Dim s As String = ""
                ' From index 4 on are the part columns and the added payment columns; the first
                ' four are descriptive. Each numeric column is summed with Val, so values 2, 3 and
                ' 5 give 10. The three payment text columns get no total.
                For i As Integer = 4 To dsInvcPmts.Tables("Sales").Columns.Count - 1

                    If dsInvcPmts.Tables("Sales").Columns(i).ColumnName <> "XLSDEF" Then
                        ' ExtendedProperties carry Excel display hints: whole numbers for part
                        ' quantities and two decimals for payment amounts.
                        dsInvcPmts.Tables("Sales").Columns(i).ExtendedProperties.Add("ExcelFormat", "#")
                        dsInvcPmts.Tables("Sales").Columns(i).ExtendedProperties.Add("ExcelBorder", "BorderRight")
                        dsInvcPmts.Tables("Sales").Columns(i).ExtendedProperties.Add("ExcelAlignment", "Center")
                        s = LCase(dsInvcPmts.Tables("Sales").Columns(i).ColumnName)
                        If s = "pmtcheque" Or s = "pmteftcards" Or s = "pmtcash" Or s = "pmtaccount" Then
                            dsInvcPmts.Tables("Sales").Columns(i).ExtendedProperties("ExcelFormat") = "##0.00"
                        End If
                        If s <> "pmtmethod" And s <> "pmtinvoice" And s <> "pmtchequeno" Then
                            tots = 0
                            For j As Integer = 0 To dsInvcPmts.Tables("Sales").Rows.Count - 1
                                tots += Val(dsInvcPmts.Tables("Sales").Rows(j)(i) & "")
                            Next
                            nr(i) = tots
                        End If
                    End If

                Next

                dsInvcPmts.Tables("Sales").Rows.Add(nr)

                ' Headings gain spaces only after the totals row is built.
                dsInvcPmts.Tables(0).Columns("CustomerName").ColumnName = "Customer Name"
                dsInvcPmts.Tables(0).Columns("SalesRep").ColumnName = "Sales Rep"

                item = exportDStoXLS(dsInvcPmts.Tables("Sales"), reportName, version, asAt, selectionCriteria, 2)
            Else
                ' Reached when the crosstab returned no invoice rows.
                item.xResult = "!No Data to View..."
            End If
        End If

        Return item

    End Function


End Class
