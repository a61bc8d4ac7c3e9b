' Builds the report data set for one RDL layout. It reads the layout, takes each CommandText
' query, rebuilds it from the caller's where clause, grouping options and layout-specific extra
' options, runs it, and appends one table per query to the class field dsRpt in node order. A
' second pass compiles the layout's Code block and runs each of its functions once per row of
' every non-info table. Month headings and 24-month figures are filled in between the two passes.
' Failures are not thrown to the caller; instead they come back as a DataSetName starting with
' "!".
Option Compare Text

Imports Microsoft.Reporting.WebForms
Imports System.Xml

Partial Public Class GenerateReport
    ''' <summary>
    ''' WhereSQL is expected to begin with "where " and may be empty; grp1 and grp2 are field names
    ''' such as "product.grpcode". The layout decides how rptExtraOptions is read: a date,
    ''' "date%areas", or "account@price@instock".
    ''' </summary>
    Function qryDataset(ByVal sqlOnly As Boolean, ByVal rptFile As String, ByVal WhereSQL As String, ByVal DBLocation As String, ByVal RptFormat As Integer, ByVal grp1 As String, ByVal grp2 As String, ByVal summ1 As Boolean, summ2 As Boolean, ByVal rptExtraOptions As String, ByVal wizardSQL As String) As DataSet
        Try
            Dim CommandText As String = ""
            Dim sql As String = ""
            Dim CmdOrig As String = ""
            Dim CmdGroup As String = ""
            Dim cmdWhere As String = ""
            Dim cmdOrder As String = ""
            Dim yrcaption As String = ""
            Dim areaCriteria As Boolean = False
            Dim ReportHeaderSQL As String = ""
            Dim warnings As Warning() = Nothing
            Dim rptParams As String() = Nothing
            Dim lclcommand As String = Nothing
            Dim mSubReportFile As String = Nothing
            Dim mSubRptItem As String = Nothing
            Dim reportSql As String = Nothing
            Dim tmpsql As String = ""
            Dim ReplicateData As Boolean = False
            Dim summaryTable As New DataTable
            Dim binData As Byte()
            Dim basedir As String = AppDomain.CurrentDomain.BaseDirectory
            Dim xmldoc As New XmlDocument
            ' With no resolver, the layout's XML loads without fetching any external DTD or
            ' entity.
            xmldoc.XmlResolver = Nothing
            Dim rpt As New Microsoft.Reporting.WebForms.LocalReport
            Dim sw As New Stopwatch
            sw.Start()
            ' A layout named with its folder (the desktop's store folder) is read from there.
            Dim rptFolder As String = basedir + "Reports/"
            ' A path keeps its folder and the file name is split off, so "C:\store\p_x.rdl" reads
            ' from "C:\store\" with file "p_x.rdl"; a bare name reads from the Reports folder
            ' under the application base.
            If InStr(rptFile, "\") > 0 Then rptFolder = Mid(rptFile, 1, InStrRev(rptFile, "\")) : rptFile = Mid(rptFile, InStrRev(rptFile, "\") + 1)
            rptFile = LCase(rptFile)
            ' The file may be named with or without ".rdl"; the lowercased name is also used by
            ' every later layout test.
            If InStr(rptFile, ".rdl", CompareMethod.Text) > 0 Then
                xmldoc.LoadXml(IO.File.ReadAllText(rptFolder & rptFile))
            Else
                xmldoc.LoadXml(IO.File.ReadAllText(rptFolder & rptFile & ".rdl"))
            End If
            ' Area filtering on any of the three tables keeps consignment joins and columns;
            ' without it, later steps fold them back into product and prodstat.
            If InStr(WhereSQL, "prodcsgn.area", CompareMethod.Text) > 0 Or InStr(WhereSQL, "pbstrans.area", CompareMethod.Text) > 0 Or InStr(WhereSQL, "stktrans.area", CompareMethod.Text) > 0 Then
                areaCriteria = True
            Else
                areaCriteria = False
            End If
            Dim nodes As XmlNodeList = xmldoc.GetElementsByTagName("CommandText")
            Dim startPos As Integer = 0
            Dim dr As Integer = 0
            Dim tableSelected As String = ""
            ' Each CommandText is one query. Any tables already in dsRpt must be built from
            ' earlier nodes, such as "info", which later steps read.
            For Each node As Object In nodes
                sql = node.innerText
                sql = sql.Replace(Chr(10), " ").Replace(Chr(13), " ")
                ' The "wizardds" placeholder takes its query and header text from wizardSQL, split
                ' on "%". A wizardSQL with no "%" fails at index 1 and ends in the catch.
                If LCase(sql) = "wizardds" Then
                    ReplicateData = True
                    sql = wizardSQL.Split("%")(0)
                    ReportHeaderSQL = wizardSQL.Split("%")(1)
                Else
                    ReplicateData = False
                End If

                ' The table name is the word after the first " from ", with brackets, commas and
                ' the "pbo."/"pbs." prefixes stripped. For example, " from (product left join ..."
                ' gives "product". A query with no " from " adds no table.
                If InStr(LCase(sql), " from ") > 0 Then
                    startPos = InStr(LCase(sql), " from ") + 6
                    tableSelected = ""
                    For dr = startPos To Len(sql)
                        If Mid(sql, dr, 1) = " " Then Exit For
                        tableSelected = tableSelected & Mid(sql, dr, 1)
                    Next
                    tableSelected = tableSelected.Replace(Chr(10), "")
                    tableSelected = tableSelected.Replace(Chr(13), "")
                    tableSelected = tableSelected.Replace("(", "")
                    tableSelected = tableSelected.Replace(")", "")
                    tableSelected = tableSelected.Replace(",", "")
                    tableSelected = tableSelected.Replace("pbo.", "")
                    tableSelected = tableSelected.Replace("pbs.", "")
                    tableSelected = Trim(tableSelected)
                    ' An empty table name ends the build early: dsRpt is returned as it is, with
                    ' no month headings, caption or function columns.
                    If Trim(tableSelected) = "" Then
                        Return dsRpt
                    End If
                    ' Info queries run unchanged so their single row can hold report settings and
                    ' headings.
                    If InStr(LCase(tableSelected), "info") > 0 Then
                        CommandText = sql
                    ElseIf LCase(rptFile) = "t_trdsum.rdl" Then
                        Dim areaList As String = ""
                        Dim finishDate As Date
                        If tableSelected = "pbstrans" Then
                            ' rptExtraOptions is "finishdate%areas" or just a finish date; CDate
                            ' throws on anything else.
                            If InStr(rptExtraOptions, "%", CompareMethod.Text) > 0 Then
                                finishDate = CDate(rptExtraOptions.Split("%")(0))
                            Else
                                finishDate = CDate(rptExtraOptions)
                            End If
                            ' The window is 24 calendar months ending in the finish month. For a
                            ' finish of 15/Mar/2024, the start is 15/Apr/2022, which is moved to
                            ' 01/Apr/2022.
                            Dim startYield As Date = DateAdd(DateInterval.Month, -23, finishDate)
                            startYield = CDate("01/" & Month(startYield) & "/" & Year(startYield))
                            Dim startMonth As String = startYield.ToString("dd/MMM/yyyy")
                            Dim endMonth As String = finishDate.ToString("dd/MMM/yyyy")
                            ' The year-end month comes from an info table loaded by an earlier
                            ' node, with 7 used when it is absent or zero.
                            Dim mMonth As Integer = 7
                            Dim mMonthName As String = "jul"

                            If dsRpt.Tables.Contains("info") Then
                                mMonth = Val(dsRpt.Tables("info").Rows(0)("YearEndMth") & "")
                            End If
                            If mMonth = 0 Then
                                mMonth = 7
                            End If
                            mMonthName = MonthName(mMonth, True)
                            Dim mGroupBy As String = ""
                            ' The date conditions go between the where clause and "group by ". The
                            ' query must therefore contain "group by " and already have a where
                            ' clause, since " and " is appended.
                            mGroupBy = Mid(sql, InStr(sql, "group by ", CompareMethod.Text), sql.Length)
                            sql = Mid(sql, 1, InStr(sql, "group by ", CompareMethod.Text) - 1)
                            sql += " and pbstrans.duedate >= datevalue(#" & startMonth & "#)  "
                            sql += " and pbstrans.duedate <= datevalue(#" & endMonth & "#)  "

                            ' This second lower bound also applies, so the later of the two dates
                            ' wins. With YearEndMth 6 and a start in 2022, rows begin at
                            ' 01/Jun/2022.
                            sql += " and pbstrans.duedate >= datevalue(#01/" & mMonthName & "/" & Year(startYield) & "#)  "

                            sql += mGroupBy
                        End If

                        ' Given an area list, the consignment query is replaced by one stock-value
                        ' total that excludes that area. Doubling quotes keeps the SQL literal
                        ' closed.
                        If tableSelected = "prodcsgn" AndAlso InStr(rptExtraOptions, "%", CompareMethod.Text) > 0 Then
                            areaList = rptExtraOptions.Split("%")(1)
                            If areaList > "" Then
                                sql = "select sum(prodcsgn.instkval) as instkvalue from prodcsgn where prodcsgn.area <> '" & areaList.Replace("'", "''") & "'"
                            End If
                        End If

                        ' The query (either the original or the one rewritten above) runs against
                        ' the selected table. Its result is the input handed to
                        ' CalcTradingSummary.
                        summaryTable = NetObj.GetPBSData(sql, tableSelected, DBLocation, "", 0, False, "", "", False, "").Tables(0)

                        ' finishDate is parsed again here so it is set for every table, including
                        ' product and stktrans, and not only pbstrans.
                        If InStr(rptExtraOptions, "%", CompareMethod.Text) > 0 Then
                            finishDate = CDate(rptExtraOptions.Split("%")(0))
                            areaList = rptExtraOptions.Split("%")(1)
                        Else
                            finishDate = CDate(rptExtraOptions)
                        End If


                        If tableSelected = "pbstrans" And LCase(rptFile) = "t_trdsum.rdl" Then
                            yrcaption = "24 Month Business Analysis"
                            ' The helper signals failure with a table name starting "!". That text
                            ' is stored and thrown so the catch below returns it.
                            summaryTable = CalcTradingSummary(DBLocation, summaryTable, finishDate, "pbstrans", "")
                            If Mid(summaryTable.TableName, 1, 1) = "!" Then
                                dsRpt.DataSetName = summaryTable.TableName
                                Throw New Exception(summaryTable.TableName)
                            End If
                        End If
                        If tableSelected = "stktrans" And LCase(rptFile) = "t_trdsum.rdl" Then
                            summaryTable = CalcTradingSummary(DBLocation, summaryTable, finishDate, "stktrans", "")
                            If Mid(summaryTable.TableName, 1, 1) = "!" Then
                                dsRpt.DataSetName = summaryTable.TableName
                                Throw New Exception(summaryTable.TableName)
                            End If
                        End If
                        ' The product summary receives the area list only when rptExtraOptions
                        ' holds a "%" part; otherwise it gets an empty list.
                        If tableSelected = "product" Then
                            areaList = ""
                            If InStr(rptExtraOptions, "%", CompareMethod.Text) > 0 Then
                                areaList = rptExtraOptions.Split("%")(1)
                            End If

                            summaryTable = CalcTradingSummary(DBLocation, summaryTable, finishDate, "product", areaList)
                        End If
                    Else
                        ' General path: CmdOrig is the select list, meaning everything before "
                        ' from ".
                        CmdOrig = Mid(sql, 1, InStr(sql, " from ", CompareMethod.Text) - 1)
                        If Not areaCriteria Then
                            'if selecting values for csgnstat do not remove the instructions below
                            CmdOrig = CmdOrig.Replace("and csgnstat.area = prodstat.area", "")
                            CmdOrig = CmdOrig.Replace("and prodstat.area = csgnstat.area", "")
                            CmdOrig = CmdOrig.Replace("prodcsgn.area,", "")
                            CmdOrig = CmdOrig.Replace("prodcsgn.", "product.")
                            CmdOrig = CmdOrig.Replace("csgnstat.", "prodstat.")
                            CmdOrig = CmdOrig.Replace("prodstat.area,", "")

                        End If

                        ' The select list is passed through checkGrouping together with the
                        ' grouping options and the full query.
                        CmdOrig = checkGrouping(grp1, grp2, summ1, summ2, CmdOrig, sql, rptFile)
                        ' CmdGroup becomes the from clause alone: from " from " up to "where ",
                        ' then cut again at "group by " or, failing that, "order by ".
                        CmdGroup = Mid(sql, InStr(sql, " from ", CompareMethod.Text), sql.Length)
                        If InStr(CmdGroup, "where ", CompareMethod.Text) > 0 Then
                            CmdGroup = Mid(CmdGroup, 1, InStr(CmdGroup, "where ", CompareMethod.Text) - 1)
                        End If
                        If InStr(CmdGroup, "group by ", CompareMethod.Text) > 0 Then
                            CmdGroup = Mid(CmdGroup, 1, InStr(CmdGroup, "group by ", CompareMethod.Text) - 1)
                        ElseIf InStr(CmdGroup, "order by ", CompareMethod.Text) > 0 Then
                            CmdGroup = Mid(CmdGroup, 1, InStr(CmdGroup, "order by ", CompareMethod.Text) - 1)
                        End If
                        ' Fields from salesman or areas in the select list need their join. The
                        ' from clause is wrapped in brackets as "from (... left join ...)" so a
                        ' further join can nest around it.
                        If InStr(CmdOrig, "salesman.", CompareMethod.Text) > 0 Then
                            If InStr(CmdGroup, "left join salesman", CompareMethod.Text) = 0 Then
                                CmdGroup = CmdGroup.Replace(" from ", " from (")
                                CmdGroup = CmdGroup & " left join salesman on customer.salesman = salesman.code)"
                            End If
                        End If
                        If InStr(CmdOrig, "areas.", CompareMethod.Text) > 0 Then
                            If InStr(CmdGroup, "left join areas", CompareMethod.Text) = 0 Then
                                CmdGroup = CmdGroup.Replace(" from ", " from (")
                                CmdGroup = CmdGroup & " left join areas on customer.area = areas.code)"
                            End If
                        End If
                        ' For product layouts (names starting "p") without area filtering,
                        ' consignment joins become product/prodstat joins. The longer nested
                        ' patterns are replaced first so the shorter inner pattern cannot break
                        ' them.
                        If Not areaCriteria = True And LCase(Mid(rptFile, 1, 1)) = "p" Then
                            CmdGroup = CmdGroup.Replace("((product left join prodcsgn on product.part = prodcsgn.part) left join csgnstat on prodcsgn.part = csgnstat.part and prodcsgn.area = csgnstat.area)", "(product left join prodstat on product.part = prodstat.part)")
                            CmdGroup = CmdGroup.Replace("((product left join prodcsgn on product.part = prodcsgn.part) left join csgnstat on prodcsgn.part = csgnstat.part)", "(product left join prodstat on product.part = prodstat.part)")
                            CmdGroup = CmdGroup.Replace("(product left join prodcsgn on product.part = prodcsgn.part)", "product")
                            CmdGroup = CmdGroup.Replace("(product left join csgnstat on product.part = csgnstat.part)", "(product left join prodstat on product.part = prodstat.part)")
                        End If
                        ' Each grouping field gets its lookup join only when the join text is not
                        ' already in the from clause; addJoin checks again case-insensitively.
                        If (grp1 = "product.grpcode" Or grp2 = "product.grpcode") AndAlso InStr(CmdGroup, "left join [group]", CompareMethod.Text) = 0 Then
                            CmdGroup = addJoin(CmdGroup, "left join [group] on product.grpcode = [group].code")
                        End If
                        If (grp1 = "product.subgroup" Or grp2 = "product.subgroup") AndAlso InStr(CmdGroup, "left join subgroup", CompareMethod.Text) = 0 Then
                            CmdGroup = addJoin(CmdGroup, "left join subgroup on product.subgroup = subgroup.code")
                        End If
                        If (grp1 = "product.prefsupp" Or grp2 = "product.prefsupp") AndAlso InStr(CmdGroup, "left join supplier", CompareMethod.Text) = 0 Then
                            CmdGroup = addJoin(CmdGroup, "left join supplier on product.prefsupp = supplier.suppcode")
                        End If
                        If (grp1 = "customer.salesman" Or grp2 = "customer.salesman") AndAlso InStr(CmdGroup, "left join salesman", CompareMethod.Text) = 0 Then
                            CmdGroup = addJoin(CmdGroup, "left join salesman on customer.salesman = salesman.code")
                        End If
                        If (grp1 = "customer.area" Or grp2 = "customer.area") AndAlso InStr(CmdGroup, "left join areas", CompareMethod.Text) = 0 Then
                            CmdGroup = addJoin(CmdGroup, "left join areas on customer.area = areas.code")
                        End If
                        ' The layout's where clause and the caller's are combined. For example,
                        ' "where a=1" plus "where b=2" gives "where a=1  and b=2". With no layout
                        ' where clause, the caller's clause is used as it is.
                        If InStr(sql, "where ", CompareMethod.Text) > 0 Then
                            cmdWhere = Mid(sql, InStr(sql, "where ", CompareMethod.Text), sql.Length)
                            If InStr(cmdWhere, "group by ", CompareMethod.Text) > 0 Then
                                cmdWhere = Mid(cmdWhere, 1, InStr(cmdWhere, "group by ", CompareMethod.Text) - 1)
                            ElseIf InStr(cmdWhere, "order by ", CompareMethod.Text) > 0 Then
                                cmdWhere = Mid(cmdWhere, 1, InStr(cmdWhere, "order by ", CompareMethod.Text) - 1)
                            End If
                            cmdWhere = cmdWhere & " " & WhereSQL.Replace("where ", " and ")
                        Else
                            cmdWhere = WhereSQL
                        End If

                        ' When csgnstat is selected, the first prodcsgn.area condition is copied
                        ' for csgnstat.area. The loop finds its two quotes after the 13-character
                        ' field name, so "prodcsgn.area = 'N'" becomes "prodcsgn.area = 'N' and
                        ' csgnstat.area = 'N'".
                        If InStr(CmdOrig, "csgnstat", CompareMethod.Text) > 0 Then
                            Dim locStart As Integer
                            Dim whereArea As Integer
                            Dim whereValue As Integer
                            locStart = InStr(cmdWhere, "prodcsgn.area", CompareMethod.Text)
                            whereArea = 0
                            whereValue = 0
                            If locStart > 0 Then
                            For dr = locStart + 13 To Len(cmdWhere)
                                If Mid(cmdWhere, dr, 1) = "'" Then
                                    If whereArea = 0 Then
                                        whereArea = dr
                                    Else
                                        whereValue = dr
                                        Exit For
                                    End If
                                End If
                            Next
                            Dim locS1 As String
                            locS1 = Mid(cmdWhere, locStart, whereValue + 1 - locStart)
                            Dim locS2 As String
                            locS2 = locS1.Replace("prodcsgn.area", "csgnstat.area")
                            cmdWhere = cmdWhere.Replace(locS1, locS1 & " and " & locS2)
                            End If
                        End If
                        ' The tail keeps the layout's "group by" (and any order by after it), or
                        ' just its "order by".
                        If InStr(sql, "group by ", CompareMethod.Text) > 0 Then
                            cmdOrder = Mid(sql, InStr(sql, "group by ", CompareMethod.Text), sql.Length)
                        ElseIf InStr(sql, "order by ", CompareMethod.Text) > 0 Then
                            cmdOrder = Mid(sql, InStr(sql, "order by ", CompareMethod.Text), sql.Length)
                        End If
                        If areaCriteria = False And LCase(Mid(rptFile, 1, 1)) = "p" Then
                            cmdOrder = cmdOrder.Replace("prodcsgn.area,", "")
                        End If

                        ' A select that uses stktrans but not pbstrans gets its pbstrans where
                        ' fields mapped to stktrans ones. The specific renames come before the
                        ' general prefix swap.
                        If InStr(LCase(CmdOrig), "pbstrans") = 0 And InStr(LCase(CmdGroup), "pbstrans") = 0 And InStr(LCase(CmdOrig), "stktrans") > 0 Then
                            'change database selection as pbstrans does not exist but stktrans does.
                            cmdWhere = cmdWhere.Replace("pbstrans.duedate", "stktrans.duedate")
                            cmdWhere = cmdWhere.Replace("pbstrans.custcode", "stktrans.reference")
                            cmdWhere = cmdWhere.Replace("pbstrans.suppcode", "stktrans.reference")
                            cmdWhere = cmdWhere.Replace("pbstrans.area", "stktrans.fromarea")
                            cmdWhere = cmdWhere.Replace("pbstrans.", "stktrans.")
                        End If
                        ' The rebuilt query is select list, from clause and where clause, each
                        ' trimmed.
                        CommandText = Trim(CmdOrig) & " " & Trim(CmdGroup) & " " & Trim(cmdWhere)

                        ' The layout's group/order tail is dropped when "order by " already
                        ' appears, such as one carried in the caller's where clause.
                        If InStr(CommandText, "order by ", CompareMethod.Text) = 0 Then
                            CommandText = CommandText & " " & Trim(cmdOrder)
                        End If
                        ' The caption is the caller's where clause plus the grouping choices,
                        ' later reduced to readable text.
                        yrcaption = Trim(WhereSQL).Replace(Chr(10), "").Replace(Chr(13), "")
                        If Trim(grp1) > "." Then
                            yrcaption = yrcaption & " Group By: " & UCase(grp1)
                        End If
                        If Trim(grp2) > "." Then
                            yrcaption = yrcaption & " / " & UCase(grp2)
                        End If
                        If summ1 = True Or summ2 = True Then
                            yrcaption = yrcaption & " / [Summary Only]"
                        End If
                        ' Order matters. Replacing "=" with ": " turns ">=" into ">: ", which the
                        ' next two lines restore. "duedate >=" is handled before "date >=", so a
                        ' due-date range reads "Date From ... To ...".
                        If Trim(yrcaption) > "" Then
                            yrcaption = yrcaption.Replace("where ", "")
                            yrcaption = yrcaption.Replace("'", "")
                            yrcaption = yrcaption.Replace(" and ", " ")
                            yrcaption = yrcaption.Replace("order by ", "")
                            yrcaption = yrcaption.Replace("customer.", "")
                            yrcaption = yrcaption.Replace("product.", "")
                            yrcaption = yrcaption.Replace("pbstrans.", "")
                            yrcaption = yrcaption.Replace("lostsales.", "")
                            yrcaption = yrcaption.Replace("supplier.", "")
                            yrcaption = yrcaption.Replace("stktrans.", "")
                            yrcaption = yrcaption.Replace("csgnstat.", "")
                            yrcaption = yrcaption.Replace("prodcsgn.", "")
                            yrcaption = yrcaption.Replace(Chr(34), "")
                            yrcaption = yrcaption.Replace("(", "")
                            yrcaption = yrcaption.Replace(")", "")
                            yrcaption = yrcaption.Replace("=", ": ")
                            yrcaption = yrcaption.Replace(">:", ">=")
                            yrcaption = yrcaption.Replace("<:", "<=")
                            yrcaption = yrcaption.Replace("datevalue", "")
                            yrcaption = yrcaption.Replace("duedate >=", "Date From ")
                            yrcaption = yrcaption.Replace("duedate <=", " To ")
                            yrcaption = yrcaption.Replace("date >=", "Date From ")
                            yrcaption = yrcaption.Replace("date <=", " To ")
                        End If
                    End If
                    yrcaption = Trim(yrcaption)

                    Dim newdt As New DataTable
                    ' With sqlOnly, the query text alone is returned in a new DataSet's name. Info
                    ' queries still run, and wizard queries keep their text in dsRpt's name and
                    ' run with "top 1" on each "select " so headings can still be built.
                    If sqlOnly = True And InStr(tableSelected, "info") = 0 Then
                        If ReplicateData Then
                            dsRpt.DataSetName = CommandText
                            CommandText = CommandText.Replace("select ", "select top 1 ")
                        Else
                            Dim newds1 As New DataSet
                            newds1.DataSetName = CommandText
                            Return newds1
                        End If
                    End If
                    ' This layout reads rptExtraOptions as "account@pricenumber@instock". A price
                    ' number of "n" gives a blank price, "2" picks product.price2, and a false
                    ' third part drops the stock columns.
                    If tableSelected = "product" And InStr(LCase(rptFile), "p_splist.rdl") > 0 Then
                        'special case as using composite report (on the fly)
                        Dim rrDacc As String = rptExtraOptions.Split("@")(0)
                        Dim rrPnum As String = rptExtraOptions.Split("@")(1)
                        Dim rrInstk As String = rptExtraOptions.Split("@")(2)
                        If LCase(rrPnum) = "n" Then
                            CommandText = CommandText.Replace("product.price1 as rrprice,", "'' as rrprice,")
                        Else
                            CommandText = CommandText.Replace("product.price1 as rrprice,", "product.price" & rrPnum & " as rrprice,")
                        End If
                        If Not CBool(rrInstk) Then
                            CommandText = CommandText.Replace("prodcsgn.instkqty,", "").Replace("product.instkqty,", "")
                        End If
                        ' The account part is passed into this price query, unlike the general
                        ' data call below.
                        newdt = NetObj.GetProductPriceDS(CommandText, tableSelected, DBLocation, rrDacc, 0).Tables(0)
                    Else
                        sql = sql.Replace("prodcsgn.avecost", "product.avecost")
                        newdt = NetObj.GetPBSData(CommandText, tableSelected, DBLocation, "", 0, False, "", "", False, "").Tables(0)
                        ' Date-range totals are added only for transaction tables whose query
                        ' names calc_ columns ending in a _ty or _ly part.
                        If tableSelected = "pbstrans" Or tableSelected = "stktrans" Then
                            If InStr(CommandText, "calc_", CompareMethod.Text) > 0 And (InStr(CommandText, "_ty", CompareMethod.Text) > 0 Or InStr(CommandText, "_ly", CompareMethod.Text) > 0) Then
                                newdt = calcSpecificDateRange(newdt, DBLocation)
                            End If
                        End If
                    End If
                    ' A table named "[group]" is renamed "group" with the brackets removed.
                    If LCase(newdt.TableName) = "[group]" Then
                        newdt.TableName = newdt.TableName.Replace("[", "").Replace("]", "")
                    End If
                    ' GST layouts copy tax rates a to g from the first pbsinfo row onto every row
                    ' as Single columns. A pbsinfo error is thrown so the catch returns it.
                    If tableSelected = "pbstrans" And LCase(Mid(rptFile, 1, 5)) = "t_gst" Then
                        Dim pbsinfo As New DataSet
                        pbsinfo = NetObj.GetPBSData("select taxratea, taxrateb, taxratec, taxrated, taxratee, taxratef, taxrateg from pbsinfo", "pbsinfo", DBLocation, "", 0, False, "", "", False, "")
                        If Mid(pbsinfo.DataSetName, 1, 1) = "!" Then Throw New Exception(pbsinfo.DataSetName)
                        If pbsinfo.Tables.Count > 0 Then
                            newdt.Columns.Add("taxratea", Type.GetType("System.Single"))
                            newdt.Columns.Add("taxrateb", Type.GetType("System.Single"))
                            newdt.Columns.Add("taxratec", Type.GetType("System.Single"))
                            newdt.Columns.Add("taxrated", Type.GetType("System.Single"))
                            newdt.Columns.Add("taxratee", Type.GetType("System.Single"))
                            newdt.Columns.Add("taxratef", Type.GetType("System.Single"))
                            newdt.Columns.Add("taxrateg", Type.GetType("System.Single"))
                            If pbsinfo.Tables(0).Rows.Count > 0 Then
                                For dr = 0 To newdt.Rows.Count - 1
                                    Dim prevRow As DataRow = pbsinfo.Tables(0).Rows(0)
                                    Dim newRow As DataRow = newdt.Rows(dr)
                                    newRow("taxratea") = prevRow("taxratea")
                                    newRow("taxrateb") = prevRow("taxrateb")
                                    newRow("taxratec") = prevRow("taxratec")
                                    newRow("taxrated") = prevRow("taxrated")
                                    newRow("taxratee") = prevRow("taxratee")
                                    newRow("taxratef") = prevRow("taxratef")
                                    newRow("taxrateg") = prevRow("taxrateg")
                                Next
                            End If
                        End If
                    End If
                    ' Balance-forward layouts treat rptExtraOptions as the as-at date. They show
                    ' it in the caption and replace the table with the rebalanced one, with a "!"
                    ' name treated as an error.
                    If tableSelected = "product" And LCase(rptFile) = "p_stkfwd.rdl" Then
                        yrcaption = "Dated as at: " & rptExtraOptions & " " & yrcaption
                        newdt = RebalanceProducts(rptExtraOptions, DBLocation, newdt)
                        If Mid(newdt.TableName, 1, 1) = "!" Then
                            dsRpt.DataSetName = newdt.TableName
                            Throw New Exception(newdt.TableName)
                        End If
                    End If
                    If tableSelected = "customer" And LCase(rptFile) = "c_balfwd.rdl" Then
                        yrcaption = "Dated as at: " & rptExtraOptions & " " & yrcaption
                        newdt = RebalanceCustomers(rptExtraOptions, DBLocation, newdt)
                        If Mid(newdt.TableName, 1, 1) = "!" Then
                            dsRpt.DataSetName = newdt.TableName
                            Throw New Exception(newdt.TableName)
                        End If
                    End If
                    If tableSelected = "supplier" And LCase(rptFile) = "s_balfwd.rdl" Then
                        yrcaption = "Dated as at: " & rptExtraOptions & " " & yrcaption
                        newdt = RebalanceSuppliers(rptExtraOptions, DBLocation, newdt)
                        If Mid(newdt.TableName, 1, 1) = "!" Then
                            dsRpt.DataSetName = newdt.TableName
                            Throw New Exception(newdt.TableName)
                        End If
                    End If
                    ' Wizard tables get head1 to head30, and the first row is filled from the
                    ' select list up to the first "as grp" item. For example, "select code, name,
                    ' area as grp1 from ..." gives "code" and "name". The table needs at least one
                    ' row.
                    If ReplicateData Then
                        newdt.TableName = "wizardds"
                        Dim headerText As String = ""

                        Dim dr1 As DataRow = Nothing
                        Dim x As String = ""

                        Dim head() As String = Trim(Mid(CommandText, 7, InStr(CommandText, LCase("from"), CompareMethod.Text) - 7)).Split(",")
                        Dim i As Integer
                        For i = 1 To 30
                            newdt.Columns.Add("head" & i, Type.GetType("System.String"))
                        Next
                        For i = 0 To head.Length - 1
                            x = head(i)
                            If InStr(x, "as grp", CompareMethod.Text) <> 0 Then Exit For
                            newdt.Rows(0)("head" & i + 1) = ulCase(Trim(x).Split(" ")(0))
                        Next
                        ' The wizard header text goes to the info row, so an info table must have
                        ' been loaded already.
                        dsRpt.Tables("info").Rows(0)("reportheader") = ReportHeaderSQL
                    End If

                    ' Every table gets the row-format columns the layouts bind to, added only if
                    ' the query did not return them.
                    If Not newdt.Columns.Contains("rw_shade") Then newdt.Columns.Add("rw_shade", Type.GetType("System.String"))
                    If Not newdt.Columns.Contains("rw_grp1") Then newdt.Columns.Add("rw_grp1", Type.GetType("System.Boolean"))
                    If Not newdt.Columns.Contains("rw_grp2") Then newdt.Columns.Add("rw_grp2", Type.GetType("System.Boolean"))
                    If Not newdt.Columns.Contains("rw_details") Then newdt.Columns.Add("rw_details", Type.GetType("System.Boolean"))
                    If Not newdt.Columns.Contains("rw_summ1") Then newdt.Columns.Add("rw_summ1", Type.GetType("System.Boolean"))
                    If Not newdt.Columns.Contains("rw_summ2") Then newdt.Columns.Add("rw_summ2", Type.GetType("System.Boolean"))
                    For dr = 0 To newdt.Rows.Count - 1
                        ' Row 0 and other even rows are Whitesmoke and odd rows White. The group
                        ' and summary flags are copied from the class fields onto every row.
                        If dr Mod 2 <> 0 Then
                            newdt.Rows(dr)("rw_shade") = "White"
                        Else
                            newdt.Rows(dr)("rw_shade") = "Whitesmoke"
                        End If
                        newdt.Rows(dr)("rw_grp1") = rw_grp1
                        newdt.Rows(dr)("rw_grp2") = rw_grp2
                        newdt.Rows(dr)("rw_details") = rw_details
                        newdt.Rows(dr)("rw_summ1") = rw_summ1
                        newdt.Rows(dr)("rw_summ2") = rw_summ2
                    Next
                    ' For the trading summary, its built table replaces the raw query result. A
                    ' copy is added because a DataTable can belong to only one DataSet.
                    If LCase(rptFile) = "t_trdsum.rdl" And InStr(LCase(tableSelected), "info") = 0 Then
                        dsRpt.Tables.Add(summaryTable.Copy())
                    Else
                        dsRpt.Tables.Add(newdt.Copy())
                    End If
                End If
            Next
            ' Month headings are filled only when the info table has both m(1) and m(12).
            If dsRpt.Tables("Info").Columns.Contains("m(1)") And dsRpt.Tables("Info").Columns.Contains("m(12)") Then
                dsRpt = infoMonthHeaders(dsRpt)
            End If

            If InStr(LCase(rptFile), "t_custprod12") > 0 Or InStr(LCase(rptFile), "t_prodcust12") > 0 Then
                dsRpt = calc24mthReport(dsRpt, LCase(rptFile))
            End If

            ' rptTable pairs each node with the dsRpt table at the same index. This relies on
            ' dsRpt starting with no tables and gaining exactly one per node, in order.
            Dim rptTable As Integer = -1
            For Each rptNode As Object In nodes
                rptTable = rptTable + 1
                Dim newdt As DataTable = dsRpt.Tables(rptTable)
                If InStr(LCase(newdt.TableName), "info") = 0 Then
                    ' The Code text is lowercased, flattened to one line and split after each "end
                    ' function", so each item holds one function. With several Code elements, only
                    ' the last one is kept.
                    Dim revCodeNode As XmlNodeList = xmldoc.GetElementsByTagName("Code")
                    Dim revCode As String = ""
                    Dim revFn As String() = Nothing
                    For Each codeNode As Object In revCodeNode
                        revCode = LCase(codeNode.innerText)
                        Dim revCodeText As String = LCase(codeNode.innerText)
                        revCodeText = Trim(revCodeText.Replace(Chr(10), " ").Replace(Chr(13), " ") & "")
                        Dim newRevFn As String = revCodeText.Replace("end function", "end function @")

                        revFn = newRevFn.Split("@")

                    Next
                    ' A layout with no Code element ends this whole pass, not just the current
                    ' table.
                    If revFn Is Nothing Then Exit For

                    ' The full lowercased code block is wrapped into ReportFunctions.EvalRunTime
                    ' and compiled in memory. This happens once for each non-info table.
                    Dim MyCodeCompiler As CodeDom.Compiler.CodeDomProvider = _
                                          CodeDom.Compiler.CodeDomProvider.CreateProvider("VB")

                    ' Create a CompilerParameters object to specify compiler parameters.
                    Dim MyCompilerParameters As New CodeDom.Compiler.CompilerParameters()

                    ' Specify parameters for the compiler.
                    MyCompilerParameters.GenerateInMemory = True
                    MyCompilerParameters.GenerateExecutable = False

                    ' Add the required assemblies to the CompilerParameters object.
                    MyCompilerParameters.ReferencedAssemblies.Add("System.dll")
                    MyCompilerParameters.ReferencedAssemblies.Add("System.Data.dll")
                    MyCompilerParameters.ReferencedAssemblies.Add("System.Xml.dll")
                    MyCompilerParameters.ReferencedAssemblies.Add("Microsoft.VisualBasic.dll")

                    Dim revFnFull As String = buildFunctionWrapper(revCode)
                    Dim MyCompilerResults As CodeDom.Compiler.CompilerResults = _
                            MyCodeCompiler.CompileAssemblyFromSource(MyCompilerParameters, revFnFull)
                    Dim MyRevInstance As Object = Nothing
                    Dim MyRevType As Object = Nothing
                    Dim MyRevFunction As System.Reflection.MethodInfo = Nothing
                    ' When compilation fails, the table is left without function columns and the
                    ' build carries on.
                    If MyCompilerResults.Errors.Count > 0 Then
                    Else
                        Dim MyAssembly As Reflection.Assembly = MyCompilerResults.CompiledAssembly
                        MyRevInstance = MyAssembly.CreateInstance("ReportFunctions.EvalRunTime")

                        Dim MyRevClass As Type = MyRevInstance.GetType()
                        If revFn.Length <> 0 Then
                            If revFn.Length > 0 Then
                                For j = 0 To revFn.Length - 1
                                    ' The function name is the text between "function " and the
                                    ' first "(". For example, "function fndmargin(r as datarow) as
                                    ' double" gives "fndmargin". The empty item after the last "@"
                                    ' is skipped.
                                    Dim fnLine As String = LCase(revFn(j))
                                    If fnLine > "" Then
                                        Dim detValue As String = ""

                                        Dim fnStart As Integer = InStr(fnLine, "(", vbTextCompare)
                                        Dim fnEnd As Integer = InStr(fnLine, ")", vbTextCompare) + 1
                                        detValue = Mid(fnLine, fnStart, fnEnd - fnStart)
                                        fnLine = fnLine.Replace("function ", "")
                                        fnLine = Trim(Mid(fnLine, 1, InStr(fnLine, "(", vbTextCompare) - 1))
                                        If Not newdt.Columns.Contains(fnLine) Then
                                            ' The prefix sets the column type: fnd for Double, fns
                                            ' for String, fnb for Boolean, fnt for DateTime. Other
                                            ' prefixes add no column.
                                            If Mid(fnLine, 1, 3) = "fnd" Then
                                                newdt.Columns.Add(fnLine, Type.GetType("System.Double"))
                                            ElseIf Mid(fnLine, 1, 3) = "fns" Then
                                                newdt.Columns.Add(fnLine, Type.GetType("System.String"))
                                            ElseIf Mid(fnLine, 1, 3) = "fnb" Then
                                                newdt.Columns.Add(fnLine, Type.GetType("System.Boolean"))
                                            ElseIf Mid(fnLine, 1, 3) = "fnt" Then
                                                newdt.Columns.Add(fnLine, Type.GetType("System.DateTime"))
                                            End If
                                        End If
                                        ' Names are lowercase both here and in the compiled
                                        ' source, so the case-sensitive GetMethod lookup finds the
                                        ' method.
                                        MyRevFunction = MyRevClass.GetMethod(fnLine)

                                        ' Each row is passed as the only argument. The function
                                        ' must write its own column in that row, because the
                                        ' return value is not stored in the table.
                                        For dr = 0 To newdt.Rows.Count - 1
                                            Dim dr1 As DataRow = newdt.Rows(dr)
                                            Dim dr2() As DataRow = {dr1}
                                            dr1 = MyRevFunction.Invoke(MyRevInstance, dr2)
                                        Next
                                    End If
                                Next
                            End If
                        End If


                    End If
                End If
            Next

            ' The cleaned caption goes into the info row's reporttxt, so an info table is required
            ' here.
            dsRpt.Tables("info").Rows(0)("reporttxt") = ulCase(yrcaption)
            sw.Stop()
            Dim isec As Integer
            isec = sw.ElapsedMilliseconds
            Return dsRpt
        Catch err As Exception
            ' Callers detect failure by a DataSetName starting with "!", the same convention this
            ' method checks on its helpers.
            dsRpt.DataSetName = "!" & err.Message
            Return dsRpt
        End Try
    End Function
End Class
