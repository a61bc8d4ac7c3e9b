' Fills the product statistics table passed in as dtProduct with up to 24 months of usage, sales,
' profit and margin figures, plus weeks and suggested-order values. It reads the period date and
' settings, collapses adjacent duplicate keys, and keys the table by part (and area) or by one or
' two group fields. It then runs an Access-style query over ProdGrph or CsgnGrph, restricted by
' the caller's where clause. Each returned month maps to a column 1 to 24, counted back from the
' period date, and feeds running totals and averages. Optional filtering and sorting follow, and
' failures come back as a "!"-prefixed TableName.
Option Compare Text
Imports System.Data
Imports System.Data.OleDb
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.Text.RegularExpressions
Imports System.IO
Imports System.Security.Cryptography
Imports GemBox.Spreadsheet
Imports System.Web
Partial Public Class GenerateXLReport
    ''' <summary>
    ''' strSQL is the caller's product query, and only its where clause and any "(prodcsgn.area"
    ''' condition are reused. dtProduct decides what is computed: each figure is filled only when
    ''' its column exists, plain or "formula_" prefixed. Its rows must arrive sorted by key for the
    ''' duplicate pass. rptextraOptions carries the re-order settings read through getReportParam.
    ''' </summary>
    Public Function GenerateProdGrphStats(ByVal dbLocation As String, ByVal dtProduct As DataTable, ByVal strSQL As String, ByVal grpByFld As String, ByVal grpByFld2 As String, ByVal rptName As String, ByVal rptextraOptions As String, ByVal formName As String, ByVal ServerIP As String) As DataTable
        ''Main File for product stattable 
        Dim sqlfld As Integer
        Dim sqlfld2 As Integer
        Dim s As String

        Dim strSQLFld As String
        Dim sSQL As String = strSQL ''grpByFld is sent in the dtProduct with space as first character, so no need to test for blank fields
        strSQLFld = ""
        Dim strAreaFld As String
        strAreaFld = ""
        ' An area condition such as "(prodcsgn.area='X')" is cut from the caller's SQL, from its
        ' "(" up to the first ")" within the next 100 characters. It is then retargeted at
        ' csgngrph so CsgnGrph rows can be joined by area. If no ")" appears in that span, Mid
        ' gets a length of 0 and strAreaFld stays empty.
        If InStr(LCase(strSQL), "(prodcsgn.area", CompareMethod.Text) > 0 Then
            sqlfld = InStr(strSQL, "(prodcsgn.area", CompareMethod.Text)
            s = Mid(strSQL, sqlfld, 100)
            sqlfld2 = InStr(s, ")", CompareMethod.Text)
            strAreaFld = Mid(strSQL, sqlfld, sqlfld2)
            strAreaFld = strAreaFld.Replace("prodcsgn.", "csgngrph.")
        End If

        Try
            Dim sqlInfo As String = ""
            sqlInfo = "Select pbsdate, activated999,CsgnYN,ConsolidateMinMax,SalesIncludeUsage,LastGenerated,ActivePartsOnly from info,pbsinfo,businfo"

            Dim tblInfo As DataTable = Nothing
            ' With no ServerIP the query runs directly through NetObj.GetPBSData. Otherwise it is
            ' sent as a request string through NetObj.GetServerData.
            If ServerIP = "" Then

                tblInfo = NetObj.GetPBSData(sqlInfo, "Info", dbLocation, "", 0, False, "", "", False, "").Tables(0)

            Else
                Dim sURL As String = "f=getpbsdatadx&sql=" + sqlInfo + "&lcn=" + dbLocation + "&db=pbs.mdb&maxrec=0&typData=true&serverIP=&pagefield=&ownerlock=false"
                tblInfo = NetObj.GetServerData(ServerIP, sURL).Tables(0)
            End If
            ' An empty Info result raises an exception, which the Catch returns as the "!" table
            ' name.
            If tblInfo.Rows.Count = 0 Then Throw New ArgumentException("Info Data not found...")
            ' LogDate anchors both the query window and the column numbering, and only the first
            ' Info row is read.
            Dim LogDate As Date = tblInfo.Rows(0)("PbsDate")
            Dim fromMonth As Integer = Month(LogDate)
            Dim fromYear As Integer = Year(LogDate)
            Dim SalesIncludeUsage As Boolean

            ' SalesIncludeUsage shapes both the query filter and whether usage quantity is added
            ' into the u columns.
            SalesIncludeUsage = NetObj.fnTrue(tblInfo.Rows(0)("SalesIncludeUsage"))

            Dim consolidated As Boolean
            consolidated = NetObj.fnTrue(tblInfo.Rows(0)("CsgnYN"))

            Dim grpBy As String = ""
            Dim grpBy2 As String = ""
            ' summaryOnly is a class member here, not a parameter. Without it, both group fields
            ' are ignored and the table is keyed by part.
            If summaryOnly Then
                ' Both statements after Then belong to the single-line If, so the second field is
                ' promoted to first only when the first is empty.
                If grpByFld = "" Then grpByFld = grpByFld2 : grpByFld2 = ""
                If grpByFld > "" Then
                    grpBy = grpByFld
                End If
                If grpByFld2 > "" Then
                    grpBy2 = grpByFld2
                End If
            End If
            Args.Data = ""
            Args.DataFunction = "Generating Product Statistics..."
            Args.DataDuration = 0
            Args.DataSuccess = True
            Args.FormName = formName
            RaiseEvent Report_Progress("FentaZa", Args)
            Dim recCount As Integer = 0
            recCount = dtProduct.Rows.Count
            'Set the blanks to chr(31) or (32)
            For i As Integer = 0 To recCount - 1
                ' Blank key values become Chr(31), so every row has a usable key for Rows.Find.
                ' Trim strips spaces only, so a Chr(31) just written is left alone by the
                ' following Trim check. A part number whose first character is a space is replaced
                ' by a single space.
                If grpBy = "" Then
                    If xTrim(dtProduct.Rows(i)("productpart")) = "" Then dtProduct.Rows(i)("productpart") = Chr(31)
                    If Asc(dtProduct.Rows(i)("productpart") & "") = 32 Then dtProduct.Rows(i)("productpart") = Chr(32)
                End If
                If grpBy > "" Then
                    If xTrim(dtProduct.Rows(i)(grpBy.Replace(".", ""))) = "" Then dtProduct.Rows(i)(grpBy.Replace(".", "")) = Chr(31)
                    If Trim(dtProduct.Rows(i)(grpBy.Replace(".", "")) & "") = "" Then dtProduct.Rows(i)(grpBy.Replace(".", "")) = Chr(32)
                End If
                If grpBy2 > "" Then
                    If xTrim(dtProduct.Rows(i)(grpBy2.Replace(".", ""))) = "" Then dtProduct.Rows(i)(grpBy2.Replace(".", "")) = Chr(31)
                    If Trim(dtProduct.Rows(i)(grpBy2.Replace(".", "")) & "") = "" Then dtProduct.Rows(i)(grpBy2.Replace(".", "")) = Chr(32)
                End If
            Next
            'DELETE THE GROUPBY REC
            Dim bHasProdArea As Boolean = False
            ' An area column switches the no-group path to a part-plus-area key and to CsgnGrph
            ' history.
            If dtProduct.Columns.Contains("prodcsgnarea") Then
                bHasProdArea = True
            End If
            ' Each row whose key equals the row before it is marked "DELETE" in its key column.
            ' Only adjacent duplicates are caught, so the caller must sort by key. With Option
            ' Compare Text the test ignores case. Example: parts P1, P1, P2 mark the second row.
            For i As Integer = 1 To dtProduct.Rows.Count - 1
                If grpBy = "" Then
                    If Not bHasProdArea Then
                        ' With an area column, a row counts as a duplicate only when both part and
                        ' area match the previous row, so one part can keep a row per area.
                        If dtProduct.Rows(i).Item(0) = dtProduct.Rows(i - 1).Item(0) Then
                            dtProduct.Rows(i).Item(0) = "DELETE"
                        End If
                    Else
                        If dtProduct.Rows(i).Item(0) = dtProduct.Rows(i - 1).Item(0) And dtProduct.Rows(i).Item("prodcsgnarea") = dtProduct.Rows(i - 1).Item("prodcsgnarea") Then
                            dtProduct.Rows(i).Item(0) = "DELETE"
                        End If
                    End If
                End If
                ' With group fields, rows matching the previous row on the first group field, and
                ' on the second when it is set, are marked in the first group column.
                If grpBy > "" And grpBy2 = "" Then
                    If dtProduct.Rows(i).Item(grpBy.Replace(".", "")) = dtProduct.Rows(i - 1).Item(grpBy.Replace(".", "")) Then
                        dtProduct.Rows(i).Item(grpBy.Replace(".", "")) = "DELETE"
                    End If
                End If
                If grpBy > "" And grpBy2 > "" Then
                    If dtProduct.Rows(i).Item(grpBy.Replace(".", "")) = dtProduct.Rows(i - 1).Item(grpBy.Replace(".", "")) And dtProduct.Rows(i).Item(grpBy2.Replace(".", "")) = dtProduct.Rows(i - 1).Item(grpBy2.Replace(".", "")) Then
                        dtProduct.Rows(i).Item(grpBy.Replace(".", "")) = "DELETE"
                    End If
                End If
            Next
            ' The filter tests column 0 only. ToTable returns a new table, so from here dtProduct
            ' refers to a copy, and that copy is what gets filled and returned.
            Dim dv As DataView = New DataView(dtProduct)
            dv.RowFilter = dtProduct.Columns(0).ColumnName & "<> 'DELETE'"
            dtProduct = dv.ToTable
            ' Rows.Find needs one search value per key column, so pKey is grown to two elements
            ' for part-plus-area keys and for two group fields.
            Dim pKey(0) As Object
            If grpBy = "" And grpBy2 = "" Then
                If Not bHasProdArea Then
                    dtProduct.PrimaryKey = New DataColumn() {dtProduct.Columns("ProductPart")}
                Else
                    'has prodcsgnarea
                    ReDim pKey(1)
                    dtProduct.PrimaryKey = New DataColumn() {dtProduct.Columns("ProductPart"), dtProduct.Columns("ProdcsgnArea")}
                End If
            End If
            If grpBy > "" And grpBy2 = "" Then dtProduct.PrimaryKey = New DataColumn() {dtProduct.Columns(grpBy.Replace(".", ""))}
            If grpBy > "" And grpBy2 > "" Then
                ReDim pKey(1)
                dtProduct.PrimaryKey = New DataColumn() {dtProduct.Columns(grpBy.Replace(".", "")), dtProduct.Columns(grpBy2.Replace(".", ""))}
            End If
            Dim sortFld As String = ""
            Dim p4 As Integer
            Dim maxPeriod As Integer
            ''Generate the count and add field
            Dim wks_uTotal, wks_uAve, wks_uTotalCurr, wks_uAveCurr, wks_uTotalPrior, wks_uAvePrior As String
            Dim wks_sTotal, wks_sAve, wks_sTotalCurr, wks_sAveCurr, wks_sTotalPrior, wks_sAvePrior As String
            Dim wks_pTotal, wks_pAve, wks_pTotalCurr, wks_pAveCurr, wks_pTotalPrior, wks_pAvePrior As String
            Dim wks_gTotal, wks_gTotalCurr, wks_gTotalPrior As String
            Dim wks_WksCover, wks_WksFactor, wks_WksSuggOrd, wks_SuggOrd As String
            Dim sql As String

            wks_uTotal = ""
            wks_uTotalCurr = ""
            wks_uTotalPrior = ""
            wks_uAve = ""
            wks_uAveCurr = ""
            wks_uAvePrior = ""
            wks_sTotal = ""
            wks_sTotalCurr = ""
            wks_sTotalPrior = ""
            wks_sAve = ""
            wks_sAveCurr = ""
            wks_sAvePrior = ""
            wks_pTotal = ""
            wks_pTotalCurr = ""
            wks_pTotalPrior = ""
            wks_pAve = ""
            wks_pAveCurr = ""
            wks_pAvePrior = ""
            wks_gTotal = ""
            wks_gTotalCurr = ""
            wks_gTotalPrior = ""
            wks_WksCover = ""
            wks_WksFactor = ""
            wks_WksSuggOrd = ""
            wks_SuggOrd = ""


            ' Each wks_ variable holds the name of its target column, preferring the "formula_"
            ' form. An empty string means the column is absent, and every later update to it is
            ' skipped by its > "" test.
            If dtProduct.Columns.Contains("formula_uTotal") Then
                wks_uTotal = "formula_uTotal"
            ElseIf dtProduct.Columns.Contains("uTotal") Then
                wks_uTotal = "uTotal"
            End If
            If dtProduct.Columns.Contains("formula_uTotalCurr") Then
                wks_uTotalCurr = "formula_uTotalCurr"
            ElseIf dtProduct.Columns.Contains("uTotalCurr") Then
                wks_uTotalCurr = "uTotalCurr"
            End If
            If dtProduct.Columns.Contains("formula_uTotalPrior") Then
                wks_uTotalPrior = "formula_uTotalPrior"
            ElseIf dtProduct.Columns.Contains("uTotalPrior") Then
                wks_uTotalPrior = "uTotalPrior"
            End If

            If dtProduct.Columns.Contains("formula_uAve") Then
                wks_uAve = "formula_uAve"
            ElseIf dtProduct.Columns.Contains("uAve") Then
                wks_uAve = "uAve"
            End If
            If dtProduct.Columns.Contains("formula_uAveCurr") Then
                wks_uAveCurr = "formula_uAveCurr"
            ElseIf dtProduct.Columns.Contains("uAveCurr") Then
                wks_uAveCurr = "uAveCurr"
            End If
            If dtProduct.Columns.Contains("formula_uAvePrior") Then
                wks_uAvePrior = "formula_uAvePrior"
            ElseIf dtProduct.Columns.Contains("uAvePrior") Then
                wks_uAvePrior = "uAvePrior"
            End If


            If dtProduct.Columns.Contains("formula_sTotal") Then
                wks_sTotal = "formula_sTotal"
            ElseIf dtProduct.Columns.Contains("sTotal") Then
                wks_sTotal = "sTotal"
            End If
            If dtProduct.Columns.Contains("formula_sTotalCurr") Then
                wks_sTotalCurr = "formula_sTotalCurr"
            ElseIf dtProduct.Columns.Contains("sTotalCurr") Then
                wks_sTotalCurr = "sTotalCurr"
            End If
            If dtProduct.Columns.Contains("formula_sTotalPrior") Then
                wks_sTotalPrior = "formula_sTotalPrior"
            ElseIf dtProduct.Columns.Contains("sTotalPrior") Then
                wks_sTotalPrior = "sTotalPrior"
            End If

            If dtProduct.Columns.Contains("formula_sAve") Then
                wks_sAve = "formula_sAve"
            ElseIf dtProduct.Columns.Contains("sAve") Then
                wks_sAve = "sAve"
            End If
            If dtProduct.Columns.Contains("formula_sAveCurr") Then
                wks_sAveCurr = "formula_sAveCurr"
            ElseIf dtProduct.Columns.Contains("sAveCurr") Then
                wks_sAveCurr = "sAveCurr"
            End If
            If dtProduct.Columns.Contains("formula_sAvePrior") Then
                wks_sAvePrior = "formula_sAvePrior"
            ElseIf dtProduct.Columns.Contains("sAvePrior") Then
                wks_sAvePrior = "sAvePrior"
            End If


            If dtProduct.Columns.Contains("formula_pTotal") Then
                wks_pTotal = "formula_pTotal"
            ElseIf dtProduct.Columns.Contains("pTotal") Then
                wks_pTotal = "pTotal"
            End If
            If dtProduct.Columns.Contains("formula_pTotalCurr") Then
                wks_pTotalCurr = "formula_pTotalCurr"
            ElseIf dtProduct.Columns.Contains("pTotalCurr") Then
                wks_pTotalCurr = "pTotalCurr"
            End If
            If dtProduct.Columns.Contains("formula_pTotalPrior") Then
                wks_pTotalPrior = "formula_pTotalPrior"
            ElseIf dtProduct.Columns.Contains("pTotalPrior") Then
                wks_pTotalPrior = "pTotalPrior"
            End If

            If dtProduct.Columns.Contains("formula_pAve") Then
                wks_pAve = "formula_pAve"
            ElseIf dtProduct.Columns.Contains("pAve") Then
                wks_pAve = "pAve"
            End If
            If dtProduct.Columns.Contains("formula_pAveCurr") Then
                wks_pAveCurr = "formula_pAveCurr"
            ElseIf dtProduct.Columns.Contains("pAveCurr") Then
                wks_pAveCurr = "pAveCurr"
            End If
            If dtProduct.Columns.Contains("formula_pAvePrior") Then
                wks_pAvePrior = "formula_pAvePrior"
            ElseIf dtProduct.Columns.Contains("pAvePrior") Then
                wks_pAvePrior = "pAvePrior"
            End If


            If dtProduct.Columns.Contains("formula_gTotal") Then
                wks_gTotal = "formula_gTotal"
            ElseIf dtProduct.Columns.Contains("gTotal") Then
                wks_gTotal = "gTotal"
            End If
            If dtProduct.Columns.Contains("formula_gTotalCurr") Then
                wks_gTotalCurr = "formula_gTotalCurr"
            ElseIf dtProduct.Columns.Contains("gTotalCurr") Then
                wks_gTotalCurr = "gTotalCurr"
            End If
            If dtProduct.Columns.Contains("formula_gTotalPrior") Then
                wks_gTotalPrior = "formula_gTotalPrior"
            ElseIf dtProduct.Columns.Contains("gTotalPrior") Then
                wks_gTotalPrior = "gTotalPrior"
            End If

            ' WksFactor and WksCover are resolved the same way. Either one, or a suggested-order
            ' column, turns on the stats pass at the end.
            If dtProduct.Columns.Contains("formula_WksFactor") Then
                wks_WksFactor = "formula_WksFactor"
            ElseIf dtProduct.Columns.Contains("WksFactor") Then
                wks_WksFactor = "WksFactor"
            End If
            If dtProduct.Columns.Contains("formula_WksCover") Then
                wks_WksCover = "formula_WksCover"
            ElseIf dtProduct.Columns.Contains("WksCover") Then
                wks_WksCover = "WksCover"
            End If

            ' A WksSuggOrd column also becomes the suggested-order target, but a SuggOrd column
            ' found next takes over that role. wks_WksSuggOrd itself only decides whether the
            ' stats pass runs.
            If dtProduct.Columns.Contains("formula_WksSuggOrd") Then
                wks_WksSuggOrd = "formula_WksSuggOrd"
                wks_SuggOrd = "formula_WksSuggOrd"
            ElseIf dtProduct.Columns.Contains("WksSuggOrd") Then
                wks_WksSuggOrd = "WksSuggOrd"
                wks_SuggOrd = "WksSuggOrd"
            End If

            If dtProduct.Columns.Contains("formula_SuggOrd") Then
                wks_SuggOrd = "formula_SuggOrd"
            ElseIf dtProduct.Columns.Contains("SuggOrd") Then
                wks_SuggOrd = "SuggOrd"
            End If
            Dim salesfld As Integer
            Dim profitfld As Integer
            Dim usagefld As Integer
            salesfld = 0
            profitfld = 0
            usagefld = 0
            ' Counts the monthly usage, sales and profit columns at positions 1 to 24, plain or
            ' prefixed, without checking for gaps. The counts are the divisors for the all-period
            ' averages, decide which measures the detail query selects, and size the query window.
            ' Example: u1 to u12 present gives usagefld 12.
            maxPeriod = 1
            Do While maxPeriod <= 24
                If dtProduct.Columns.Contains("u" & Trim(Str(maxPeriod))) Or dtProduct.Columns.Contains("formula_u" & Trim(Str(maxPeriod))) Then
                    usagefld = usagefld + 1
                End If
                If dtProduct.Columns.Contains("s" & Trim(Str(maxPeriod))) Or dtProduct.Columns.Contains("formula_s" & Trim(Str(maxPeriod))) Then
                    salesfld = salesfld + 1
                End If
                If dtProduct.Columns.Contains("p" & Trim(Str(maxPeriod))) Or dtProduct.Columns.Contains("formula_p" & Trim(Str(maxPeriod))) Then
                    profitfld = profitfld + 1
                End If
                maxPeriod = maxPeriod + 1
            Loop
            Dim ROWeeksMax As Double
            Dim ROMonthsMax As Integer
            Dim SuggOrdFactor As Integer
            Dim ROPosQtyOnly As Boolean
            ' Val gives 0 for an empty or non-numeric option. A missing weeks setting therefore
            ' zeroes the weeks factor and the weeks part of the suggested order.
            ROWeeksMax = Val(getReportParam(rptextraOptions, "txtReOrderWeeks"))
            ROMonthsMax = Val(getReportParam(rptextraOptions, "cboRODisplayMths"))
            SuggOrdFactor = Val(getReportParam(rptextraOptions, "txtROFactor"))
            ROPosQtyOnly = NetObj.fnTrue(getReportParam(rptextraOptions, "chkROPosQtyOnly"))
            ''Using the qty fields reset the number used to calc Suggested order, by the sales avg (months only and no curr or prior year)
            If ROMonthsMax > 0 Then
                ' A positive display-months setting replaces all three counts. Averages then
                ' divide by it, and the query window spans that many months.
                salesfld = ROMonthsMax
                usagefld = ROMonthsMax
                profitfld = ROMonthsMax

            End If
            Dim sMax As Integer
            sMax = salesfld
            If usagefld > sMax Then sMax = usagefld
            If profitfld > sMax Then sMax = profitfld
            Dim sDate As Date
            ' sDate is the first month of the window, sMax - 1 months before LogDate. Example: a
            ' LogDate in month 5 with sMax 12 gives month 6 of the previous year, twelve months
            ' inclusive. With no monthly columns sMax is 0, and sDate falls one month after
            ' LogDate.
            sDate = DateAdd(DateInterval.Month, (sMax - 1) * -1, LogDate)
            Dim whereFld As Integer
            ''Use a where clause in the strSql sent, for the prodcsgnarea field link to the csgngrph

            whereFld = InStr(strSQL, " where ", CompareMethod.Text)
            Dim sWhere As String
            sWhere = ""
            ' The caller's where clause is copied from " where " up to any " group by " or " order
            ' by ". It keeps the leading " where " so it can follow the new FROM part directly.
            ' Example: " where product.grp='A' order by part" keeps " where product.grp='A'".
            If whereFld > 0 Then
                sWhere = Mid(strSQL, whereFld, Len(strSQL) - whereFld + 1)
                Dim grpPos As Integer
                grpPos = InStr(sWhere, " group by ", CompareMethod.Text)
                If grpPos > 0 Then sWhere = Mid(sWhere, 1, grpPos - 1)
                Dim ordPos As Integer
                ordPos = InStr(sWhere, " order by ", CompareMethod.Text)
                If ordPos > 0 Then sWhere = Mid(sWhere, 1, ordPos - 1)
            End If
            ' With two group fields, month rows are grouped by both fields plus year and month.
            ' first() takes each group's field values and sum() adds the measures, so each result
            ' row holds the combined figures of all its parts for one month. The aliases are the
            ' dotless field names, matching dtProduct's key columns.
            If grpBy > "" And grpBy2 > "" Then
                If strAreaFld = "" Then
                    sql = "Select first(" & grpBy & ") as " & grpBy.Replace(".", "")
                    sql = sql & ",first(" & grpBy2 & ") as " & grpBy2.Replace(".", "")
                    sql = sql & ",first(ProdGrph.Year) as gYear,first(Prodgrph.Month) as gMonth"

                    sql = sql & ",sum(salesqty) as gsalesqty,sum(usageqty) as gusageqty,sum(salesval) as gsalesval,sum(profitval) as gprofitval"

                    sql = sql & " from product inner join prodgrph on prodgrph.part = product.part"
                    sql = sql & " " & sWhere
                    ' Only months with a nonzero sales quantity are read, or, with
                    ' SalesIncludeUsage, also months with nonzero usage. The condition opens with
                    ' where or with and, depending on whether a caller where clause was kept.
                    If SalesIncludeUsage = False Then
                        If sWhere = "" Then
                            sql = sql & " where ProdGrph.SalesQty <> null and prodgrph.salesqty<>0 "
                        Else
                            sql = sql & " and ProdGrph.SalesQty <> null and prodgrph.salesqty<>0 "
                        End If
                    Else
                        If sWhere = "" Then
                            sql = sql & " where ((ProdGrph.SalesQty <> null and prodgrph.salesqty<>0) "
                        Else
                            sql = sql & " and ((ProdGrph.SalesQty <> null and prodgrph.salesqty<>0) "
                        End If
                        sql = sql & "or (ProdGrph.UsageQty <> null And ProdGrph.UsageQty<>0)) "
                    End If

                    ' The window opens at sDate's month with no upper bound. Months after LogDate
                    ' get column numbers above 24 and are skipped when the table is filled.
                    sql = sql & " and (ProdGrph.Year > " & Str(Year(sDate))
                    sql = sql & " or (ProdGrph.Year = " & Str(Year(sDate)) & " and ProdGrph.Month >= " & Str(Month(sDate)) & ") )"
                    sql = sql & " group by " & grpBy & "," & grpBy2 & ",Prodgrph.Year,ProdGrph.Month"
                Else
                    ' With an area condition, the same totals come from CsgnGrph. ProdCsgn is
                    ' joined as well, so the copied where clause can still name its fields.
                    sql = "Select first(" & grpBy & ") as " & grpBy.Replace(".", "")
                    sql = sql & ",first(" & grpBy2 & ") as " & grpBy2.Replace(".", "")
                    sql = sql & ",first(CsgnGrph.Year) as gYear,first(CsgnGrph.Month) as gMonth"

                    sql = sql & ",sum(salesqty) as gsalesqty,sum(usageqty) as gusageqty,sum(salesval) as gsalesval,sum(profitval) as gprofitval"
                    ' The area condition, rewritten to csgngrph, sits inside the join, so only
                    ' CsgnGrph rows for the selected area reach the sums.
                    sql = sql & " from (product inner join CsgnGrph on (CsgnGrph.part = product.part and " & strAreaFld & "))"
                    sql = sql & " inner Join ProdCsgn on Product.part=ProdCsgn.Part"
                    sql = sql & " " & sWhere
                    If SalesIncludeUsage = False Then
                        If sWhere = "" Then
                            sql = sql & " where CsgnGrph.SalesQty <> null and CsgnGrph.salesqty<>0 "
                        Else
                            sql = sql & " and CsgnGrph.SalesQty <> null and CsgnGrph.salesqty<>0 "
                        End If
                    Else
                        If sWhere = "" Then
                            sql = sql & " where ((CsgnGrph.SalesQty <> null and CsgnGrph.salesqty<>0) "
                        Else
                            sql = sql & " and ((CsgnGrph.SalesQty <> null and CsgnGrph.salesqty<>0) "
                        End If
                        sql = sql & "or (CsgnGrph.UsageQty <> null And CsgnGrph.UsageQty<>0)) "
                    End If

                    sql = sql & " And (CsgnGrph.Year > " & Str(Year(sDate))
                    sql = sql & " Or (CsgnGrph.Year = " & Str(Year(sDate)) & " And CsgnGrph.Month >= " & Str(Month(sDate)) & ") )"
                    sql = sql & " group by " & grpBy & "," & grpBy2 & ",Csgngrph.Year,Csgngrph.Month"
                End If
            ElseIf grpBy > "" And grpBy2 = "" Then
                If strAreaFld = "" Then
                    ' With one group field, the same pattern is grouped by that field plus year
                    ' and month.
                    sql = "Select first(" & grpBy & ") as " & grpBy.Replace(".", "")
                    sql = sql & ",first(ProdGrph.Year) as gYear,first(Prodgrph.Month) as gMonth"
                    sql = sql & ",sum(salesqty) as gsalesqty,sum(usageqty) as gusageqty,sum(salesval) as gsalesval,sum(profitval) as gprofitval"
                    sql = sql & " from product inner join prodgrph on prodgrph.part = product.part"
                    sql = sql & " " & sWhere
                    If SalesIncludeUsage = False Then
                        If sWhere = "" Then
                            sql = sql & " where ProdGrph.SalesQty <> null and prodgrph.salesqty<>0 "
                        Else
                            sql = sql & " and ProdGrph.SalesQty <> null and prodgrph.salesqty<>0 "
                        End If
                    Else
                        If sWhere = "" Then
                            sql = sql & " where ((ProdGrph.SalesQty <> null and prodgrph.salesqty<>0) "
                        Else
                            sql = sql & " and ((ProdGrph.SalesQty <> null and prodgrph.salesqty<>0) "
                        End If
                        sql = sql & " or (ProdGrph.UsageQty <> null And ProdGrph.UsageQty<>0)) "
                    End If

                    sql = sql & " and (ProdGrph.Year > " & Str(Year(sDate))
                    sql = sql & " or (ProdGrph.Year = " & Str(Year(sDate)) & " and ProdGrph.Month >= " & Str(Month(sDate)) & ") )"
                    sql = sql & " group by " & grpBy & ", Prodgrph.Year,ProdGrph.Month"
                Else
                    sql = "Select first(" & grpBy & ") as " & grpBy.Replace(".", "")
                    sql = sql & ",first(CsgnGrph.Year) as gYear,first(CsgnGrph.Month) as gMonth"
                    sql = sql & ",sum(salesqty) as gsalesqty,sum(usageqty) as gusageqty,sum(salesval) as gsalesval,sum(profitval) as gprofitval"
                    sql = sql & " from (product inner join CsgnGrph on (CsgnGrph.part = product.part and " & strAreaFld & "))"
                    sql = sql & " inner Join ProdCsgn on Product.part=ProdCsgn.Part"
                    sql = sql & " " & sWhere
                    If SalesIncludeUsage = False Then
                        If sWhere = "" Then
                            sql = sql & " where CsgnGrph.SalesQty <> null and CsgnGrph.salesqty<>0 "
                        Else
                            sql = sql & " and CsgnGrph.SalesQty <> null and CsgnGrph.salesqty<>0 "
                        End If
                    Else
                        If sWhere = "" Then
                            sql = sql & " where ((CsgnGrph.SalesQty <> null and CsgnGrph.salesqty<>0) "
                        Else
                            sql = sql & " and ((CsgnGrph.SalesQty <> null and CsgnGrph.salesqty<>0) "
                        End If
                        sql = sql & "or (CsgnGrph.UsageQty <> null And CsgnGrph.UsageQty<>0)) "
                    End If

                    sql = sql & " And (CsgnGrph.Year > " & Str(Year(sDate))
                    sql = sql & " Or (CsgnGrph.Year = " & Str(Year(sDate)) & " And CsgnGrph.Month >= " & Str(Month(sDate)) & ") )"
                    sql = sql & " group by " & grpBy & ", CsgnGrph.Year,CsgnGrph.Month"
                End If
            Else
                Dim sqlMeasures As String


                sqlMeasures = ""
                ''Need to get the last 24 months number
                If strAreaFld = "" And Not bHasProdArea Then
                    ' Without group fields, each part-month row is read as is, ordered by part,
                    ' year and month. A measure is selected only when its monthly columns exist.
                    ' The usage branch selects both quantities, because the u columns may add
                    ' usage to sales.
                    If usagefld > 0 Then sqlMeasures = sqlMeasures & ",ProdGrph.SalesQty as gsalesqty, ProdGrph.UsageQty as gusageqty"
                    If salesfld > 0 Then sqlMeasures = sqlMeasures & ",ProdGrph.SalesVal as gsalesval"
                    If profitfld > 0 Then sqlMeasures = sqlMeasures & ",ProdGrph.ProfitVal as gprofitval"

                    ' The gYear, gMonth and g-measure aliases are shared by every branch, so the
                    ' fill loop reads them the same way whichever query ran.
                    sql = "Select Prodgrph.Part,ProdGrph.Year as gYear,ProdGrph.Month as gMonth" & sqlMeasures
                    sql = sql & " from product inner join prodgrph on prodgrph.part = product.part"
                    sql = sql & " " & sWhere
                    If SalesIncludeUsage = False Then
                        If sWhere = "" Then
                            sql = sql & " where ProdGrph.SalesQty <> null and prodgrph.salesqty<>0 "
                        Else
                            sql = sql & " and ProdGrph.SalesQty <> null and prodgrph.salesqty<>0 "
                        End If
                    Else
                        If sWhere = "" Then
                            sql = sql & " where ((ProdGrph.SalesQty <> null and prodgrph.salesqty<>0) "
                        Else
                            sql = sql & " and ((ProdGrph.SalesQty <> null and prodgrph.salesqty<>0) "
                        End If
                        sql = sql & "or (ProdGrph.UsageQty <> null And ProdGrph.UsageQty<>0)) "
                    End If

                    sql = sql & " And (ProdGrph.Year > " & Str(Year(sDate))
                    sql = sql & " Or (ProdGrph.Year = " & Str(Year(sDate)) & " And ProdGrph.Month >= " & Str(Month(sDate)) & ") )"
                    sql = sql & " order by ProdGrph.Part,ProdGrph.Year,ProdGrph.Month"
                Else

                    If usagefld > 0 Then sqlMeasures = sqlMeasures & ",CsgnGrph.SalesQty as gsalesqty, CsgnGrph.UsageQty as gusageqty"
                    If salesfld > 0 Then sqlMeasures = sqlMeasures & ",CsgnGrph.SalesVal as gsalesval"
                    If profitfld > 0 Then sqlMeasures = sqlMeasures & ",CsgnGrph.ProfitVal as gprofitval"

                    ' For part-plus-area keys, Area is selected to build the second key value. The
                    ' ProdCsgn join repeats a CsgnGrph row for each matching ProdCsgn row, and
                    ' Distinct collapses those identical copies. The area condition joins in only
                    ' when one was extracted.
                    sql = "Select Distinct CsgnGrph.Part,CsgnGrph.Area,CsgnGrph.Year as gYear,CsgnGrph.Month as gMonth" & sqlMeasures
                    sql = sql & " from (product inner join CsgnGrph on (CsgnGrph.part = product.part" & If(strAreaFld > "", " and " & strAreaFld, "") & "))"
                    sql = sql & " inner Join ProdCsgn on Product.part=ProdCsgn.Part"
                    sql = sql & " " & sWhere
                    If SalesIncludeUsage = False Then
                        If sWhere = "" Then
                            sql = sql & " where CsgnGrph.SalesQty <> null and CsgnGrph.salesqty<>0 "
                        Else
                            sql = sql & " and CsgnGrph.SalesQty <> null and CsgnGrph.salesqty<>0 "
                        End If
                    Else
                        If sWhere = "" Then
                            sql = sql & " where ((CsgnGrph.SalesQty <> null and CsgnGrph.salesqty<>0) "
                        Else
                            sql = sql & " and ((CsgnGrph.SalesQty <> null and CsgnGrph.salesqty<>0) "
                        End If
                        sql = sql & "or (CsgnGrph.UsageQty <> null And CsgnGrph.UsageQty<>0)) "
                    End If

                    sql = sql & " And (CsgnGrph.Year > " & Str(Year(sDate))
                    sql = sql & " Or (CsgnGrph.Year = " & Str(Year(sDate)) & " And CsgnGrph.Month >= " & Str(Month(sDate)) & ") )"
                    sql = sql & " order by CsgnGrph.Part,CsgnGrph.Year,CsgnGrph.Month"
                End If
            End If
            Dim dsprodgrph As DataSet
            If ServerIP = "" Then
                dsprodgrph = NetObj.GetPBSData(sql, "ProdGrph", dbLocation, "", 0, False, "", "", False, "")
            Else
                ' < and & become ` and ^ before the SQL goes into the request string, where a raw
                ' & would split it into separate parameters.
                sql = sql.Replace("<", "`")
                sql = sql.Replace("&", "^")
                Dim sURL As String = "f=getpbsdatadx&sql=" + sql + "&lcn=" + dbLocation + "&db=pbs.mdb&maxrec=0&typData=True&serverIP=&pagefield=&ownerlock=False"
                dsprodgrph = NetObj.GetServerData(ServerIP, sURL)
            End If

            If Mid(dsprodgrph.DataSetName, 1, 1) = "!" Then Throw New Exception(dsprodgrph.DataSetName) 'If first char of the DataSetName is ! then there is an error

            Dim rProd As DataTable = dsprodgrph.Tables(0)
            'for each of these find the row and assign the value
            For i As Integer = 0 To rProd.Rows.Count - 1
                'Not all last 24 months have all the sale qty, val, profit
                Dim prodRec As DataRow
                prodRec = rProd.Rows(i)
                ' Key values are concatenated with "" so nulls become empty strings. For
                ' part-plus-area keys, the result's Area column supplies the second value.
                If grpBy = "" And grpBy2 = "" Then
                    pKey(0) = prodRec("Part") & ""      'gives a key array of the Part
                    If bHasProdArea AndAlso rProd.Columns.Contains("Area") Then
                        'Make the key - part and area
                        pKey(1) = prodRec("Area") & ""
                    End If

                End If
                If grpBy > "" And grpBy2 = "" Then
                    pKey(0) = prodRec(grpBy.Replace(".", "")) & ""
                End If
                If grpBy > "" And grpBy2 > "" Then
                    pKey(0) = prodRec(grpBy.Replace(".", "")) & ""
                    pKey(1) = prodRec(grpBy2.Replace(".", "")) & ""
                End If
                Dim r As DataRow
                ' Month rows whose key matches no dtProduct row are ignored.
                r = dtProduct.Rows.Find(pKey)
                If Not IsNothing(r) Then
                    'PRODUCT RECORD IS FOUND
                    Dim p5 As Integer
                    Dim p6 As Integer
                    p5 = prodRec("gMonth")  '           'field from prodgrph
                    p6 = prodRec("gYear")

                    'offset is the column
                    p4 = (p5 + (p6 * 12)) - (fromMonth + (fromYear * 12)) + 24
                    ' p4 numbers each month back from LogDate, with LogDate's own month as 24.
                    ' Example, for a LogDate in month 5 of year Y: month 5 of Y gives 24, month 6
                    ' of Y-1 gives 13, month 5 of Y-1 gives 12, and month 6 of Y-2 gives 1.
                    ' Columns 13 to 24 feed the Curr totals and 1 to 12 the Prior totals. Anything
                    ' outside 1 to 24 is dropped.
                    If p4 >= 1 And p4 <= 24 Then
                        Dim wks_uNo As String
                        Dim wks_sNo As String
                        Dim wks_pNo As String
                        Dim wks_gNo As String
                        sortFld = ""
                        wks_uNo = ""
                        wks_sNo = ""
                        wks_pNo = ""
                        wks_gNo = ""


                        ''Get the usage field name and use for discontinued checking recent items
                        wks_uNo = ""
                        ' Per-month column names follow the same rule as the totals: the
                        ' "formula_" form wins, and an empty name skips that measure for this
                        ' month.
                        If dtProduct.Columns.Contains("formula_u" & Trim(Str(p4))) Then
                            wks_uNo = "formula_u" & Trim(Str(p4))
                        ElseIf dtProduct.Columns.Contains("u" & Trim(Str(p4))) Then
                            wks_uNo = "u" & Trim(Str(p4))
                        End If

                        wks_sNo = ""
                        If dtProduct.Columns.Contains("formula_s" & Trim(Str(p4))) Then
                            wks_sNo = "formula_s" & Trim(Str(p4))
                        ElseIf dtProduct.Columns.Contains("s" & Trim(Str(p4))) Then
                            wks_sNo = "s" & Trim(Str(p4))
                        End If
                        wks_pNo = ""
                        If dtProduct.Columns.Contains("formula_p" & Trim(Str(p4))) Then
                            wks_pNo = "formula_p" & Trim(Str(p4))
                        ElseIf dtProduct.Columns.Contains("p" & Trim(Str(p4))) Then
                            wks_pNo = "p" & Trim(Str(p4))
                        End If
                        wks_gNo = ""
                        If dtProduct.Columns.Contains("formula_g" & Trim(Str(p4))) Then
                            wks_gNo = "formula_g" & Trim(Str(p4))
                        ElseIf dtProduct.Columns.Contains("g" & Trim(Str(p4))) Then
                            wks_gNo = "g" & Trim(Str(p4))
                        End If
                        ' Without SalesIncludeUsage the u columns take sales quantity only. With
                        ' it they take sales plus usage quantity. Every addition also updates the
                        ' total and the Curr or Prior total for that month's half.
                        If wks_uNo > "" Then
                            If SalesIncludeUsage = False Then
                                ' New figures are added onto the value already in each cell, so
                                ' the monthly and total columns need numeric starting values such
                                ' as 0.
                                r.Item(wks_uNo) = r.Item(wks_uNo) + Val(prodRec("gSalesQty") & "")
                                If wks_uTotal > "" Then
                                    r.Item(wks_uTotal) = r.Item(wks_uTotal) + Val(prodRec("gSalesQty") & "")
                                    ' Averages are recomputed from the running total on every
                                    ' addition. The final value is therefore the total over
                                    ' usagefld months, whether or not each month had data.
                                    ' Example: a total of 120 with usagefld 12 gives 10.
                                    If wks_uAve > "" And usagefld > 0 Then r.Item(wks_uAve) = r.Item(wks_uTotal) / usagefld   'Divide by tot of the ave by tot
                                End If
                                If wks_uTotalCurr > "" Then
                                    ' Columns 13 to 24 are the latest twelve months and 1 to 12
                                    ' the twelve before, so each month lands in exactly one half.
                                    ' Curr and Prior averages always divide by 12.
                                    If p4 >= 13 And p4 <= 24 Then
                                        r.Item(wks_uTotalCurr) = r.Item(wks_uTotalCurr) + Val(prodRec("gSalesQty") & "")
                                        If wks_uAveCurr > "" Then r.Item(wks_uAveCurr) = r.Item(wks_uTotalCurr) / 12   'Divide by tot of the ave Curr by tot
                                    End If
                                End If
                                If wks_uTotalPrior > "" Then
                                    If p4 >= 1 And p4 <= 12 Then
                                        r.Item(wks_uTotalPrior) = r.Item(wks_uTotalPrior) + Val(prodRec("gSalesQty") & "")
                                        If wks_uAvePrior > "" Then r.Item(wks_uAvePrior) = r.Item(wks_uTotalPrior) / 12   'Divide by tot of the ave Prior by tot
                                    End If
                                End If
                            Else
                                ' These are the same updates, with usage quantity added to sales
                                ' quantity.
                                r.Item(wks_uNo) = r.Item(wks_uNo) + Val(prodRec("gSalesQty") & "") + Val(prodRec("gUsageQty") & "")
                                If wks_uTotal > "" Then
                                    r.Item(wks_uTotal) = r.Item(wks_uTotal) + Val(prodRec("gSalesQty") & "") + Val(prodRec("gUsageQty") & "")
                                    If wks_uAve > "" And usagefld > 0 Then r.Item(wks_uAve) = r.Item(wks_uTotal) / usagefld   'Divide by tot of the ave by tot
                                End If
                                If wks_uTotalCurr > "" Then

                                    If p4 >= 13 And p4 <= 24 Then
                                        r.Item(wks_uTotalCurr) = r.Item(wks_uTotalCurr) + Val(prodRec("gSalesQty") & "") + Val(prodRec("gUsageQty") & "")
                                        If wks_uAveCurr > "" Then r.Item(wks_uAveCurr) = r.Item(wks_uTotalCurr) / 12   'Divide by tot of the ave Curr by tot
                                    End If
                                End If
                                If wks_uTotalPrior > "" Then
                                    If p4 >= 1 And p4 <= 12 Then
                                        r.Item(wks_uTotalPrior) = r.Item(wks_uTotalPrior) + Val(prodRec("gSalesQty") & "") + Val(prodRec("gUsageQty") & "")
                                        If wks_uAvePrior > "" Then r.Item(wks_uAvePrior) = r.Item(wks_uTotalPrior) / 12   'Divide by tot of the ave Prior by tot
                                    End If
                                End If
                            End If
                        End If

                        ' Sales value follows the same pattern: the monthly cell, the total with
                        ' its average over salesfld months, and the Curr or Prior totals averaged
                        ' over 12.
                        If wks_sNo > "" Then
                            r.Item(wks_sNo) = r.Item(wks_sNo) + Val(prodRec("gSalesVal") & "")
                            If wks_sTotal > "" Then
                                r.Item(wks_sTotal) = r.Item(wks_sTotal) + Val(prodRec("gSalesVal") & "")
                                If wks_sAve > "" And salesfld > 0 Then r.Item(wks_sAve) = r.Item(wks_sTotal) / salesfld  'Divide by tot of the ave by tot
                            End If
                            If wks_sTotalCurr > "" Then
                                If p4 >= 13 And p4 <= 24 Then
                                    r.Item(wks_sTotalCurr) = r.Item(wks_sTotalCurr) + Val(prodRec("gSalesVal") & "")
                                    If wks_sAveCurr > "" Then r.Item(wks_sAveCurr) = r.Item(wks_sTotalCurr) / 12   'Divide by tot of the ave Curr by tot
                                End If
                            End If
                            If wks_sTotalPrior > "" Then
                                If p4 >= 1 And p4 <= 12 Then
                                    r.Item(wks_sTotalPrior) = r.Item(wks_sTotalPrior) + Val(prodRec("gSalesVal") & "")
                                    If wks_sAvePrior > "" Then r.Item(wks_sAvePrior) = r.Item(wks_sTotalPrior) / 12   'Divide by tot of the ave Prior by tot
                                End If
                            End If
                        End If
                        ' Profit value uses the same pattern, averaging its total over profitfld
                        ' months.
                        If wks_pNo > "" Then
                            r.Item(wks_pNo) = r.Item(wks_pNo) + Val(prodRec("gProfitVal") & "")
                            If wks_pTotal > "" Then
                                r.Item(wks_pTotal) = r.Item(wks_pTotal) + Val(prodRec("gProfitVal") & "")
                                If wks_pAve > "" And profitfld > 0 Then r.Item(wks_pAve) = r.Item(wks_pTotal) / profitfld  'Divide by tot of the ave by tot
                            End If
                            If wks_pTotalCurr > "" Then
                                If p4 >= 13 And p4 <= 24 Then
                                    r.Item(wks_pTotalCurr) = r.Item(wks_pTotalCurr) + Val(prodRec("gProfitVal") & "")
                                    If wks_pAveCurr > "" Then r.Item(wks_pAveCurr) = r.Item(wks_pTotalCurr) / 12   'Divide by tot of the ave Curr by tot
                                End If
                            End If
                            If wks_pTotalPrior > "" Then
                                If p4 >= 1 And p4 <= 12 Then
                                    r.Item(wks_pTotalPrior) = r.Item(wks_pTotalPrior) + Val(prodRec("gProfitVal") & "")
                                    If wks_pAvePrior > "" Then r.Item(wks_pAvePrior) = r.Item(wks_pTotalPrior) / 12   'Divide by tot of the ave Prior by tot
                                End If
                            End If
                        End If

                        ' The monthly margin is profit divided by sales for that column, taken
                        ' after both were updated, and 0 when sales is 0. Example: a profit of 25
                        ' on sales of 100 gives 0.25. It is written only when the margin, sales
                        ' and profit columns all exist.
                        If wks_gNo > "" And wks_sNo > "" And wks_pNo > "" Then
                            If Val(r.Item(wks_sNo) & "") <> 0 Then
                                r.Item(wks_gNo) = Val(r.Item(wks_pNo) & "") / Val(r.Item(wks_sNo) & "")
                            Else
                                r.Item(wks_gNo) = 0
                            End If
                            ' gTotal is recomputed from the running totals in the same way.
                            ' gTotalCurr and gTotalPrior are not filled here and appear only in
                            ' the sort fallback.
                            If wks_sTotal > "" And wks_pTotal > "" And wks_gTotal > "" Then
                                If Val(r.Item(wks_sTotal) & "") <> 0 Then
                                    r.Item(wks_gTotal) = Val(r.Item(wks_pTotal) & "") / Val(r.Item(wks_sTotal) & "")
                                Else
                                    r.Item(wks_gTotal) = 0
                                End If
                            End If
                        End If

                    End If


                End If
                ' Progress fires on row 0 and then on every 1000th row.
                If i Mod 1000 = 0 Then
                    ''REPORT PROGRESS
                    Args.Data = i
                    Args.DataFunction = "Generating Reorder Stats :    " & Str(i)
                    Args.DataDuration = 0
                    Args.DataSuccess = True
                    Args.FormName = formName
                    RaiseEvent Report_Progress("FentaZa", Args)
                End If
            Next
            ' The weeks and suggested-order pass runs only when at least one of those columns
            ' exists. Per row, it runs only when a usage total and a nonzero usage count are
            ' available.
            If wks_WksFactor > "" Or wks_WksCover > "" Or wks_WksSuggOrd > "" Or wks_SuggOrd > "" Then

                For i As Integer = 0 To dtProduct.Rows.Count - 1
                    Dim r As DataRow = dtProduct.Rows(i)
                    ''DO THE CALC OF STATS
                    'Do the wks suggested ord
                    If wks_uTotal > "" And usagefld > 0 Then
                        Dim p1 As Double
                        Dim backOrdQty As Double
                        Dim instk As Double
                        Dim stkOrdQty As Double
                        p1 = 0
                        backOrdQty = 0 'backorders
                        stkOrdQty = 0 'stk on order
                        instk = 0  'stk in stk
                        ' Order and stock quantities come from the product columns when present,
                        ' otherwise from the prodcsgn columns. They count as 0 when neither
                        ' exists.
                        If dtProduct.Columns.Contains("productcustordqty") Then
                            p1 = Val(r.Item("productcustordqty") & "")
                        ElseIf dtProduct.Columns.Contains("prodcsgncustordqty") Then
                            p1 = Val(r.Item("prodcsgncustordqty") & "")
                        End If
                        If dtProduct.Columns.Contains("productbkordqty") Then
                            backOrdQty = Val(r.Item("productbkordqty") & "")
                        ElseIf dtProduct.Columns.Contains("prodcsgnbkordqty") Then
                            backOrdQty = Val(r.Item("prodcsgnbkordqty") & "")
                        End If
                        If dtProduct.Columns.Contains("productsuppordqty") Then
                            stkOrdQty = Val(r.Item("productsuppordqty") & "")
                        ElseIf dtProduct.Columns.Contains("prodcsgnsuppordqty") Then
                            stkOrdQty = Val(r.Item("prodcsgnsuppordqty") & "")
                        End If
                        If dtProduct.Columns.Contains("productinstkqty") Then
                            instk = Val(r.Item("productinstkqty") & "")
                        ElseIf dtProduct.Columns.Contains("prodcsgninstkqty") Then
                            instk = Val(r.Item("prodcsgninstkqty") & "")
                        End If
                        If wks_WksFactor > "" And usagefld > 0 Then
                            ' Worked example with a usage total of 260 and usagefld 12: 260 / 12 =
                            ' 21.67, which divided by 4.33 gives about 5.00 for WksCover. With 4
                            ' re-order weeks, WksFactor is about 20.02.
                            r.Item(wks_WksFactor) = Val(r.Item(wks_uTotal)) / usagefld / 4.33 * ROWeeksMax
                        End If
                        If wks_WksCover > "" And usagefld > 0 Then
                            r.Item(wks_WksCover) = Val(r.Item(wks_uTotal)) / usagefld / 4.33
                        End If
                        Dim sugg As Double
                        ' The suggested order is the weeks figure plus customer orders and
                        ' backorders, less stock on order and stock in hand. Continuing the
                        ' example with 2 on customer order, 3 on backorder, 5 on supplier order
                        ' and 10 in stock: 20.02 + 2 + 3 - 5 - 10 = 10.02. It is computed for
                        ' every qualifying row but written only when a target column exists.
                        sugg = Val(r.Item(wks_uTotal)) / usagefld / 4.33 * ROWeeksMax + p1 + backOrdQty - stkOrdQty - instk
                        If wks_SuggOrd > "" Then r.Item(wks_SuggOrd) = sugg
                    End If
                Next
                If ROPosQtyOnly = True And wks_SuggOrd > "" Then
                    ' With the positive-only option, rows whose suggested order is not above 0.5
                    ' are dropped: 0.4 goes and 0.6 stays. ToTable again replaces dtProduct with a
                    ' filtered copy.
                    Dim dvSugg As DataView = New DataView(dtProduct)
                    dvSugg.RowFilter = wks_SuggOrd & ">.5"
                    dtProduct = dvSugg.ToTable
                End If

            End If
            ' The key and the non-null rules needed for Rows.Find are lifted before return.
            ' Columns 0 to 2 are treated as the key columns by position.
            dtProduct.PrimaryKey = Nothing
            dtProduct.Columns(0).AllowDBNull = True
            If grpBy > "" Then dtProduct.Columns(1).AllowDBNull = True
            If grpBy2 > "" Then dtProduct.Columns(2).AllowDBNull = True
            If bHasProdArea Then
                If dtProduct.Columns.Contains("prodcsgnarea") Then 'If prodcsgnarea is in the dataset (not known earlier because user optional )
                    dtProduct.Columns("prodcsgnarea").AllowDBNull = True
                End If

            End If

            ' orderByPerformance is a class member, not a parameter, and the sort only happens
            ' when it is set.
            If orderByPerformance = True Then
                Dim dvSort As DataView = dtProduct.DefaultView
                Dim stSortFld As String
                ' The sort column is the first non-empty name in this chain, starting with the
                ' current-year sales total. Example: a table with no sTotalCurr but with
                ' pTotalCurr sorts by pTotalCurr.
                stSortFld = wks_sTotalCurr

                If stSortFld = "" Then stSortFld = wks_pTotalCurr
                If stSortFld = "" Then stSortFld = wks_gTotalCurr
                If stSortFld = "" Then stSortFld = wks_sTotalCurr
                If stSortFld = "" Then stSortFld = wks_pTotal
                If stSortFld = "" Then stSortFld = wks_gTotal
                If stSortFld = "" Then stSortFld = wks_sTotal
                If stSortFld = "" Then stSortFld = wks_uTotal
                If stSortFld = "" Then stSortFld = wks_uTotalCurr

                If stSortFld > "" Then
                    ' Rows sort by that column descending, with ties broken by column 0 ascending.
                    ' ToTable turns the sorted view into a new table.
                    dvSort.Sort = stSortFld & " Desc," & dtProduct.Columns(0).ColumnName
                    dtProduct = dvSort.ToTable
                End If
            End If
            Return dtProduct
        Catch ex As Exception
            ' Errors reach the caller as a TableName starting with "!", matching the DataSetName
            ' convention checked above.
            dtProduct.TableName = "!" & ex.Message
            Return dtProduct
        End Try

    End Function

End Class
