' Rewrites a report's SQL template so that its placeholder columns carry the chosen grouping
' fields, their header expressions, a summary label and a numeric grouping status. It also sets
' the class's rw_ flags to match those choices. The single function first flattens the SQL to one
' lowercase, trimmed line. It then fills each placeholder with ordinal String.Replace calls, so
' the template must spell every placeholder in lowercase exactly as searched for. Once a
' placeholder has been replaced it no longer exists, so the order of the blocks decides which
' value wins. Option Compare Text makes the = and > tests on group names case-insensitive, but it
' does not affect Replace.
Option Compare Text

Imports System.Web
Imports System.Data.SqlClient
Imports System.Web.UI
Imports System.Net.Mail
Imports GemBox.Spreadsheet

Partial Public Class GenerateReport
    ''' <summary>
    ''' Takes two grouping field names written as table.column, two summary switches and the SQL
    ''' template, and returns the rewritten SQL. Along the way it sets rw_grp1, rw_grp2, rw_details,
    ''' rw_summ1 and rw_summ2, which are declared elsewhere in the class. A caller should read those
    ''' flags only after this call.
    ''' </summary>
    Function checkGrouping(ByVal grp1 As String, ByVal grp2 As String, ByVal summ1 As Boolean, ByVal summ2 As Boolean, ByVal sql As String, ByVal fullSql As String, ByVal rpt As String)

        ' A lone CR or LF between words becomes one space, so a placeholder split by it still
        ' matches the single-space patterns below. A CRLF pair becomes two spaces, and a
        ' placeholder split by one would no longer match.
        sql = sql.Replace(vbLf, " ")
        sql = sql.Replace(vbCr, " ")
        ' Lowercasing is what lets the lowercase patterns below match, because String.Replace
        ' compares ordinally. Any literal text already in the template is lowercased as well, but
        ' text inserted later keeps its case.
        sql = LCase(sql)
        sql = Trim(sql)
        ' Keeps only the first character of rpt, lowercased, and an empty rpt stays empty.
        rpt = LCase(Mid(rpt, 1, 1))

        ' Stripping parentheses lets a name such as "(Product.Area)" become "Product.Area". That
        ' equals "product.area" under Option Compare Text and splits cleanly on the dot.
        grp1 = grp1.Replace("(", "").Replace(")", "")
        grp2 = grp2.Replace("(", "").Replace(")", "")

        Dim summHead As String = ""

        ' Defaults are every group and summary flag True and rw_details False. With grp1 set and
        ' no summaries, rw_grp1 ends False. With summ1, rw_grp1 stays True, rw_summ1 becomes False
        ' and rw_details becomes True.
        rw_grp1 = True
        rw_grp2 = True
        rw_details = False
        rw_summ1 = True
        rw_summ2 = True

        ' summ2 is handled before summ1 on purpose. Its Replace calls use up "0 as grpstatus," and
        ' "'' as grpsumm,", so when both switches are set the status stays 4 and the two-level
        ' label wins, and the summ1 replacements find nothing.
        If summ2 = True Then
            rw_summ2 = False
            rw_details = True
            sql = sql.Replace("0 as grpstatus,", "4 as grpstatus,")
            ' GetValue(1) takes the text after the first dot, so grp1 and grp2 must both contain a
            ' dot here or Array.GetValue throws IndexOutOfRangeException. For example,
            ' "product.grpcode" and "customer.area" give "grpcode / area" before ulCase is
            ' applied.
            summHead = grp1.Split("."c).GetValue(1)
            summHead = ulCase(summHead & " / " & grp2.Split("."c).GetValue(1)).Replace("(", "").Replace(")", "")
            ' Single quotes in the label are doubled so it stays one SQL string literal. A label
            ' containing o'x is inserted as 'o''x'.
            sql = sql.Replace("'' as grpsumm,", "'" & summHead.Replace("'", "''") & "' as grpsumm,")
        End If

        ' A level-1 summary alone gives grpstatus 3 and a label built only from the part of grp1
        ' after its dot. It too needs a dot in grp1.
        If summ1 = True Then
            rw_summ1 = False
            rw_details = True
            sql = sql.Replace("0 as grpstatus,", "3 as grpstatus,")
            summHead = ulCase(grp1.Split("."c).GetValue(1)).Replace("(", "").Replace(")", "")
            sql = sql.Replace("'' as grpsumm,", "'" & summHead.Replace("'", "''") & "' as grpsumm,")
        End If

        ' grp1 > "" is True for any non-empty name. Only a status still at 0 becomes 1, so a
        ' summary status of 3 or 4 set above is kept. rw_grp1 is cleared only when no level-1
        ' summary was requested.
        If grp1 > "" Then
            If rw_summ1 Then rw_grp1 = False
            sql = sql.Replace("0 as grpstatus,", "1 as grpstatus,")
        End If

        ' The status goes from 1 to 2 only if the grp1 step produced 1. The resulting codes are 0
        ' for no grouping, 1 for grp1, 2 for grp1 and grp2, 3 for summ1 and 4 for summ2. A grp2
        ' without a grp1 and without summaries leaves the status at 0.
        If grp2 > "" Then
            If rw_summ2 Then rw_grp2 = False
            sql = sql.Replace("1 as grpstatus,", "2 as grpstatus,")
        End If

        ' Each test compares the whole name. A name not listed here leaves both placeholders as
        ' '', so every row gets an empty group value while grpstatus still reports grouping. The
        ' trailing comma in "'' as grp1," keeps that pattern from matching "'' as grp1header,".
        If grp1 > "" Then

            ' The header here is taken from a table that is not the grouped one, so the template
            ' must already bring that table into the query, since only the select list is
            ' rewritten. The name group is bracketed because it is an SQL reserved word.
            If grp1 = "product.grpcode" Then
                sql = sql.Replace("'' as grp1,", "product.grpcode as grp1,")
                sql = sql.Replace("'' as grp1header,", "[group].name as grp1header,")
            End If

            If grp1 = "product.subgroup" Then
                sql = sql.Replace("'' as grp1,", "product.subgroup as grp1,")
                sql = sql.Replace("'' as grp1header,", "subgroup.name as grp1header,")
            End If

            If grp1 = "product.prefsupp" Then
                sql = sql.Replace("'' as grp1,", "product.prefsupp as grp1,")
                sql = sql.Replace("'' as grp1header,", "supplier.name as grp1header,")
            End If

            If grp1 = "product.prefsupp2" Then
                sql = sql.Replace("'' as grp1,", "product.prefsupp2 as grp1,")
                sql = sql.Replace("'' as grp1header,", "supplier.name as grp1header,")
            End If

            ' When no name column is used, a bracketed literal label becomes the header. It is
            ' inserted after lowercasing, so '[Markup]' keeps its capitals.
            If grp1 = "product.markup" Then
                sql = sql.Replace("'' as grp1,", "product.markup as grp1,")
                sql = sql.Replace("'' as grp1header,", "'[Markup]' as grp1header,")
            End If

            If grp1 = "product.pricelvl" Then
                sql = sql.Replace("'' as grp1,", "product.pricelvl as grp1,")
                sql = sql.Replace("'' as grp1header,", "'[PriceLvl]' as grp1header,")
            End If

            If grp1 = "product.location" Then
                sql = sql.Replace("'' as grp1,", "product.location as grp1,")
                sql = sql.Replace("'' as grp1header,", "'[Location]' as grp1header,")
            End If

            If grp1 = "product.codefield" Then
                sql = sql.Replace("'' as grp1,", "product.codefield as grp1,")
                sql = sql.Replace("'' as grp1header,", "'[Codefield]' as grp1header,")
            End If

            If grp1 = "product.category" Then
                sql = sql.Replace("'' as grp1,", "product.category as grp1,")
                sql = sql.Replace("'' as grp1header,", "'[Category]' as grp1header,")
            End If

            If grp1 = "product.active" Then
                sql = sql.Replace("'' as grp1,", "product.active as grp1,")
                sql = sql.Replace("'' as grp1header,", "'[Active]' as grp1header,")
            End If

            ' Grouping by part uses the product description as its header instead of a fixed
            ' label.
            If grp1 = "product.part" Then
                sql = sql.Replace("'' as grp1,", "product.part as grp1,")
                sql = sql.Replace("'' as grp1header,", "[product].descr as grp1header,")
            End If

            ' These three customer groupings take their header from a name column: customer,
            ' salesman or areas. The remaining customer groupings use fixed labels.
            If grp1 = "customer.custcode" Then
                sql = sql.Replace("'' as grp1,", "customer.custcode as grp1,")
                sql = sql.Replace("'' as grp1header,", "customer.name as grp1header,")
            End If

            If grp1 = "customer.salesman" Then
                sql = sql.Replace("'' as grp1,", "customer.salesman as grp1,")
                sql = sql.Replace("'' as grp1header,", "salesman.name as grp1header,")
            End If

            If grp1 = "customer.area" Then
                sql = sql.Replace("'' as grp1,", "customer.area as grp1,")
                sql = sql.Replace("'' as grp1header,", "areas.name as grp1header,")
            End If

            If grp1 = "customer.courier" Then
                sql = sql.Replace("'' as grp1,", "customer.courier as grp1,")
                sql = sql.Replace("'' as grp1header,", "'[Courier]' as grp1header,")
            End If

            If grp1 = "customer.billto" Then
                sql = sql.Replace("'' as grp1,", "customer.billto as grp1,")
                sql = sql.Replace("'' as grp1header,", "'[BillTo]' as grp1header,")
            End If

            If grp1 = "customer.rptcode" Then
                sql = sql.Replace("'' as grp1,", "customer.rptcode as grp1,")
                sql = sql.Replace("'' as grp1header,", "'[RptCode]' as grp1header,")
            End If

            If grp1 = "customer.mktcode" Then
                sql = sql.Replace("'' as grp1,", "customer.mktcode as grp1,")
                sql = sql.Replace("'' as grp1header,", "'[MktCode]' as grp1header,")
            End If

            If grp1 = "customer.cycle" Then
                sql = sql.Replace("'' as grp1,", "customer.cycle as grp1,")
                sql = sql.Replace("'' as grp1header,", "'[Cycle]' as grp1header,")
            End If

            If grp1 = "customer.pcode" Then
                sql = sql.Replace("'' as grp1,", "customer.pcode as grp1,")
                sql = sql.Replace("'' as grp1header,", "'[PCode]' as grp1header,")
            End If

            If grp1 = "customer.delpcode" Then
                sql = sql.Replace("'' as grp1,", "customer.delpcode as grp1,")
                sql = sql.Replace("'' as grp1header,", "'[DelPCode]' as grp1header,")
            End If

            If grp1 = "customer.priceas" Then
                sql = sql.Replace("'' as grp1,", "customer.priceas as grp1,")
                sql = sql.Replace("'' as grp1header,", "'[PriceAs]' as grp1header,")
            End If

            If grp1 = "customer.pricelvl" Then
                sql = sql.Replace("'' as grp1,", "customer.pricelvl as grp1,")
                sql = sql.Replace("'' as grp1header,", "'[PriceLvl]' as grp1header,")
            End If

            'Supplier
            If grp1 = "supplier.rptcode" Then
                sql = sql.Replace("'' as grp1,", "supplier.rptcode as grp1,")
                sql = sql.Replace("'' as grp1header,", "'[RptCode]' as grp1header,")
            End If

            If grp1 = "supplier.billto" Then
                sql = sql.Replace("'' as grp1,", "supplier.billto as grp1,")
                sql = sql.Replace("'' as grp1header,", "'[BillTo]' as grp1header,")
            End If

            If grp1 = "supplier.cycle" Then
                sql = sql.Replace("'' as grp1,", "supplier.cycle as grp1,")
                sql = sql.Replace("'' as grp1header,", "'[Cycle]' as grp1header,")
            End If

            If grp1 = "supplier.method" Then
                sql = sql.Replace("'' as grp1,", "supplier.method as grp1,")
                sql = sql.Replace("'' as grp1header,", "'[Method]' as grp1header,")
            End If

            If grp1 = "supplier.pcode" Then
                sql = sql.Replace("'' as grp1,", "supplier.pcode as grp1,")
                sql = sql.Replace("'' as grp1header,", "'[PCode]' as grp1header,")
            End If

            If grp1 = "supplier.delpcode" Then
                sql = sql.Replace("'' as grp1,", "supplier.delpcode as grp1,")
                sql = sql.Replace("'' as grp1header,", "'[DelPCode]' as grp1header,")
            End If

            If grp1 = "supplier.glcode" Then
                sql = sql.Replace("'' as grp1,", "supplier.glcode as grp1,")
                sql = sql.Replace("'' as grp1header,", "'[GLCode]' as grp1header,")
            End If

            ' Grouping by supplier code shows supplier.name as its header. The other supplier
            ' groupings use fixed labels.
            If grp1 = "supplier.suppcode" Then
                sql = sql.Replace("'' as grp1,", "supplier.suppcode as grp1,")
                sql = sql.Replace("'' as grp1header,", "supplier.name as grp1header,")
            End If

            'PBSTrans
            If grp1 = "pbstrans.billto" Then
                ' For billto, suppcode and custcode, the header comes from pbstrans.name, so the
                ' name is read from the transaction row itself.
                sql = sql.Replace("'' as grp1,", "pbstrans.billto as grp1,")
                sql = sql.Replace("'' as grp1header,", "pbstrans.name as grp1header,")
            End If

            If grp1 = "pbstrans.suppcode" Then
                sql = sql.Replace("'' as grp1,", "pbstrans.suppcode as grp1,")
                sql = sql.Replace("'' as grp1header,", "pbstrans.name as grp1header,")
            End If

            If grp1 = "pbstrans.custcode" Then
                sql = sql.Replace("'' as grp1,", "pbstrans.custcode as grp1,")
                sql = sql.Replace("'' as grp1header,", "pbstrans.name as grp1header,")
            End If

            If grp1 = "pbstrans.courier" Then
                sql = sql.Replace("'' as grp1,", "pbstrans.courier as grp1,")
                sql = sql.Replace("'' as grp1header,", "'[Courier]' as grp1header,")
            End If

            If grp1 = "pbstrans.area" Then
                sql = sql.Replace("'' as grp1,", "pbstrans.area as grp1,")
                sql = sql.Replace("'' as grp1header,", "'[Area/Branch]' as grp1header,")
            End If

            If grp1 = "pbstrans.salesman" Then
                sql = sql.Replace("'' as grp1,", "pbstrans.salesman as grp1,")
                sql = sql.Replace("'' as grp1header,", "'[Salesman]' as grp1header,")
            End If

            If grp1 = "pbstrans.id" Then
                ' The source table is chosen by searching the whole SQL text, and pbstrans wins
                ' when both table names appear. If neither appears, the grp1 placeholder is left
                ' as '' but the header is still set to '[TransID]'.
                If InStr(sql, "pbstrans", vbTextCompare) > 0 Then
                    sql = sql.Replace("'' as grp1,", "pbstrans.id as grp1,")
                ElseIf InStr(sql, "stktrans", vbTextCompare) > 0 Then
                    sql = sql.Replace("'' as grp1,", "stktrans.id as grp1,")
                    ' grp1 is passed ByVal, so this new name is seen only by the tests that follow
                    ' inside this function.
                    grp1 = "stktrans.id"
                End If
                sql = sql.Replace("'' as grp1header,", "'[TransID]' as grp1header,")
            End If

            ' The match is on a substring, so any grp1 containing "duedate" lands here, and
            ' "month" anywhere in it selects monthly grouping. The table comes from the SQL text
            ' rather than from grp1's prefix, so "stktrans.duedate" still uses pbstrans.duedate
            ' whenever the SQL mentions pbstrans.
            If InStr(grp1, "duedate", vbTextCompare) > 0 Then
                If InStr(sql, "pbstrans", vbTextCompare) > 0 Then
                    If InStr(grp1, "month", vbTextCompare) > 0 Then
                        ' The monthly group value is text: the month name, then chr(47) between
                        ' single spaces, then the year. Rows in the same month of the same year
                        ' therefore share one value.
                        sql = sql.Replace("'' as grp1,", "Format(pbstrans.duedate, 'mmmm') & space(1) & chr(47) & space(1) & year(pbstrans.duedate)  as grp1,")
                        sql = sql.Replace("'' as grp1header,", "'[Monthly]' as grp1header,")
                    Else
                        ' The daily group value is the due date formatted as 'dd/mm/yyyy' text, so
                        ' rows on the same calendar day share one value.
                        sql = sql.Replace("'' as grp1,", "Format(pbstrans.duedate, 'dd/mm/yyyy') as grp1,")
                        sql = sql.Replace("'' as grp1header,", "'[Daily]' as grp1header,")
                    End If
                ElseIf InStr(sql, "stktrans", vbTextCompare) > 0 Then
                    If InStr(grp1, "month", vbTextCompare) > 0 Then
                        sql = sql.Replace("'' as grp1,", "Format(stktrans.duedate, 'mmmm') & space(1) & chr(47) & space(1) & year(stktrans.duedate)  as grp1,")
                        sql = sql.Replace("'' as grp1header,", "'[Monthly]' as grp1header,")
                    Else
                        sql = sql.Replace("'' as grp1,", "Format(stktrans.duedate, 'dd/mm/yyyy') as grp1,")
                        sql = sql.Replace("'' as grp1header,", "'[Daily]' as grp1header,")
                    End If
                End If
            End If

            ' This works like the id case, except that when neither table name appears in the SQL
            ' both the value and the header placeholders stay untouched.
            If grp1 = "pbstrans.glcode" Then
                If InStr(sql, "pbstrans", vbTextCompare) > 0 Then
                    sql = sql.Replace("'' as grp1,", "pbstrans.glcode as grp1,")
                    sql = sql.Replace("'' as grp1header,", "'[GLCode]' as grp1header,")
                ElseIf InStr(sql, "stktrans", vbTextCompare) > 0 Then
                    sql = sql.Replace("'' as grp1,", "stktrans.glcode as grp1,")
                    sql = sql.Replace("'' as grp1header,", "'[GLCode]' as grp1header,")
                End If
            End If

            'StkTrans
            If grp1 = "stktrans.part" Then
                ' Stock-transaction part grouping takes its header from stktrans.desc.
                sql = sql.Replace("'' as grp1,", "stktrans.part as grp1,")
                sql = sql.Replace("'' as grp1header,", "stktrans.desc as grp1header,")
            End If

        End If

        ' This mirrors the grp1 block. The header pattern "'' as grp2header" has no trailing
        ' comma, so it matches whether or not a comma follows the alias. The product.part branch
        ' searches with the comma, so it matches only if the template has one.
        If grp2 > "" Then

            ' As with grp1, a name that matches no test leaves '' in both grp2 placeholders, while
            ' grpstatus can already read 2.
            If grp2 = "product.grpcode" Then
                sql = sql.Replace("'' as grp2,", "product.grpcode as grp2,")
                sql = sql.Replace("'' as grp2header", "[group].name as grp2header")
            End If

            If grp2 = "product.subgroup" Then
                sql = sql.Replace("'' as grp2,", "product.subgroup as grp2,")
                sql = sql.Replace("'' as grp2header", "subgroup.name as grp2header")
            End If

            If grp2 = "product.prefsupp" Then
                sql = sql.Replace("'' as grp2,", "product.prefsupp as grp2,")
                sql = sql.Replace("'' as grp2header", "supplier.name as grp2header")
            End If

            If grp2 = "product.prefsupp2" Then
                sql = sql.Replace("'' as grp2,", "product.prefsupp2 as grp2,")
                sql = sql.Replace("'' as grp2header", "supplier.name as grp2header")
            End If

            If grp2 = "product.markup" Then
                sql = sql.Replace("'' as grp2,", "product.markup as grp2,")
                sql = sql.Replace("'' as grp2header", "'[Markup]' as grp2header")
            End If

            If grp2 = "product.pricelvl" Then
                sql = sql.Replace("'' as grp2,", "product.pricelvl as grp2,")
                sql = sql.Replace("'' as grp2header", "'[PriceLvl]' as grp2header")
            End If

            If grp2 = "product.location" Then
                sql = sql.Replace("'' as grp2,", "product.location as grp2,")
                sql = sql.Replace("'' as grp2header", "'[Location]' as grp2header")
            End If

            If grp2 = "product.codefield" Then
                sql = sql.Replace("'' as grp2,", "product.codefield as grp2,")
                sql = sql.Replace("'' as grp2header", "'[Codefield]' as grp2header")
            End If

            If grp2 = "product.category" Then
                sql = sql.Replace("'' as grp2,", "product.category as grp2,")
                sql = sql.Replace("'' as grp2header", "'[Category]' as grp2header")
            End If

            If grp2 = "product.active" Then
                sql = sql.Replace("'' as grp2,", "product.active as grp2,")
                sql = sql.Replace("'' as grp2header", "'[Active]' as grp2header")
            End If

            If grp2 = "product.part" Then
                sql = sql.Replace("'' as grp2,", "product.part as grp2,")
                sql = sql.Replace("'' as grp2header,", "[product].descr as grp2header,")
            End If

            If grp2 = "customer.custcode" Then
                sql = sql.Replace("'' as grp2,", "customer.custcode as grp2,")
                sql = sql.Replace("'' as grp2header", "customer.name as grp2header")
            End If

            If grp2 = "customer.salesman" Then
                sql = sql.Replace("'' as grp2,", "customer.salesman as grp2,")
                sql = sql.Replace("'' as grp2header", "salesman.name as grp2header")
            End If

            If grp2 = "customer.area" Then
                sql = sql.Replace("'' as grp2,", "customer.area as grp2,")
                sql = sql.Replace("'' as grp2header", "areas.name as grp2header")
            End If

            If grp2 = "customer.courier" Then
                sql = sql.Replace("'' as grp2,", "customer.courier as grp2,")
                sql = sql.Replace("'' as grp2header", "'[Courier]' as grp2header")
            End If

            If grp2 = "customer.billto" Then
                sql = sql.Replace("'' as grp2,", "customer.billto as grp2,")
                sql = sql.Replace("'' as grp2header", "'[BillTo]' as grp2header")
            End If

            If grp2 = "customer.rptcode" Then
                sql = sql.Replace("'' as grp2,", "customer.rptcode as grp2,")
                sql = sql.Replace("'' as grp2header", "'[RptCode]' as grp2header")
            End If

            If grp2 = "customer.mktcode" Then
                sql = sql.Replace("'' as grp2,", "customer.mktcode as grp2,")
                sql = sql.Replace("'' as grp2header", "'[MktCode]' as grp2header")
            End If

            If grp2 = "customer.cycle" Then
                sql = sql.Replace("'' as grp2,", "customer.cycle as grp2,")
                sql = sql.Replace("'' as grp2header", "'[Cycle]' as grp2header")
            End If

            If grp2 = "customer.pcode" Then
                sql = sql.Replace("'' as grp2,", "customer.pcode as grp2,")
                sql = sql.Replace("'' as grp2header", "'[PCode]' as grp2header")
            End If

            If grp2 = "customer.delpcode" Then
                sql = sql.Replace("'' as grp2,", "customer.delpcode as grp2,")
                sql = sql.Replace("'' as grp2header", "'[DelPCode]' as grp2header")
            End If

            If grp2 = "customer.priceas" Then
                sql = sql.Replace("'' as grp2,", "customer.priceas as grp2,")
                sql = sql.Replace("'' as grp2header", "'[PriceAs]' as grp2header")
            End If

            If grp2 = "customer.pricelvl" Then
                sql = sql.Replace("'' as grp2,", "customer.pricelvl as grp2,")
                sql = sql.Replace("'' as grp2header", "'[PriceLvl]' as grp2header")
            End If

            'Supplier
            If grp2 = "supplier.rptcode" Then
                sql = sql.Replace("'' as grp2,", "supplier.rptcode as grp2,")
                sql = sql.Replace("'' as grp2header", "'[RptCode]' as grp2header")
            End If

            If grp2 = "supplier.billto" Then
                sql = sql.Replace("'' as grp2,", "supplier.billto as grp2,")
                sql = sql.Replace("'' as grp2header", "'[BillTo]' as grp2header")
            End If

            If grp2 = "supplier.cycle" Then
                sql = sql.Replace("'' as grp2,", "supplier.cycle as grp2,")
                sql = sql.Replace("'' as grp2header", "'[Cycle]' as grp2header")
            End If

            If grp2 = "supplier.method" Then
                sql = sql.Replace("'' as grp2,", "supplier.method as grp2,")
                sql = sql.Replace("'' as grp2header", "'[Method]' as grp2header")
            End If

            If grp2 = "supplier.pcode" Then
                sql = sql.Replace("'' as grp2,", "supplier.pcode as grp2,")
                sql = sql.Replace("'' as grp2header", "'[PCode]' as grp2header")
            End If

            If grp2 = "supplier.delpcode" Then
                sql = sql.Replace("'' as grp2,", "supplier.delpcode as grp2,")
                sql = sql.Replace("'' as grp2header", "'[DelPCode]' as grp2header")
            End If

            If grp2 = "supplier.glcode" Then
                sql = sql.Replace("'' as grp2,", "supplier.glcode as grp2,")
                sql = sql.Replace("'' as grp2header", "'[GLCode]' as grp2header")
            End If

            If grp2 = "supplier.suppcode" Then
                sql = sql.Replace("'' as grp2,", "supplier.suppcode as grp2,")
                sql = sql.Replace("'' as grp2header", "supplier.name as grp2header")
            End If

            'PBSTrans
            If grp2 = "pbstrans.billto" Then
                sql = sql.Replace("'' as grp2,", "pbstrans.billto as grp2,")
                sql = sql.Replace("'' as grp2header", "pbstrans.name as grp2header")
            End If

            If grp2 = "pbstrans.suppcode" Then
                sql = sql.Replace("'' as grp2,", "pbstrans.suppcode as grp2,")
                sql = sql.Replace("'' as grp2header", "pbstrans.name as grp2header")
            End If

            If grp2 = "pbstrans.custcode" Then
                sql = sql.Replace("'' as grp2,", "pbstrans.custcode as grp2,")
                sql = sql.Replace("'' as grp2header", "pbstrans.name as grp2header")
            End If

            If grp2 = "pbstrans.courier" Then
                sql = sql.Replace("'' as grp2,", "pbstrans.courier as grp2,")
                sql = sql.Replace("'' as grp2header", "'[Courier]' as grp2header")
            End If

            If grp2 = "pbstrans.area" Then
                sql = sql.Replace("'' as grp2,", "pbstrans.area as grp2,")
                sql = sql.Replace("'' as grp2header", "'[Area/Branch]' as grp2header")
            End If

            If grp2 = "pbstrans.salesman" Then
                sql = sql.Replace("'' as grp2,", "pbstrans.salesman as grp2,")
                sql = sql.Replace("'' as grp2header", "'[salesman]' as grp2header")
            End If

            If grp2 = "pbstrans.id" Then
                ' The table choice follows the same rule as grp1: pbstrans is preferred, and with
                ' neither table named only the header is filled.
                If InStr(sql, "pbstrans", vbTextCompare) > 0 Then
                    sql = sql.Replace("'' as grp2,", "pbstrans.id as grp2,")
                ElseIf InStr(sql, "stktrans", vbTextCompare) > 0 Then
                    sql = sql.Replace("'' as grp2,", "stktrans.id as grp2,")
                    grp2 = "stktrans.id"
                End If
                sql = sql.Replace("'' as grp2header", "'[TransID]' as grp2header")
            End If

            ' The same substring rules as grp1 apply. "duedate" selects this block and "month"
            ' selects the month and year text over 'dd/mm/yyyy'.
            If InStr(grp2, "duedate", vbTextCompare) > 0 Then
                If InStr(sql, "pbstrans", vbTextCompare) > 0 Then
                    If InStr(grp2, "month", vbTextCompare) > 0 Then
                        sql = sql.Replace("'' as grp2,", "Format(pbstrans.duedate, 'mmmm') & space(1) & chr(47) & space(1) & year(pbstrans.duedate)  as grp2,")
                        sql = sql.Replace("'' as grp2header", "'[Monthly]' as grp2header")
                    Else
                        sql = sql.Replace("'' as grp2,", "Format(pbstrans.duedate, 'dd/mm/yyyy') as grp2,")
                        sql = sql.Replace("'' as grp2header", "'[Daily]' as grp2header")
                    End If
                ElseIf InStr(sql, "stktrans", vbTextCompare) > 0 Then
                    If InStr(grp2, "month", vbTextCompare) > 0 Then
                        sql = sql.Replace("'' as grp2,", "Format(stktrans.duedate, 'mmmm') & space(1) & chr(47) & space(1) & year(stktrans.duedate)  as grp2,")
                        sql = sql.Replace("'' as grp2header", "'[Monthly]' as grp2header")
                    Else
                        sql = sql.Replace("'' as grp2,", "Format(stktrans.duedate, 'dd/mm/yyyy') as grp2,")
                        sql = sql.Replace("'' as grp2header", "'[Daily]' as grp2header")
                    End If
                End If
            End If

            ' When neither pbstrans nor stktrans appears in the SQL, both grp2 placeholders stay
            ' as ''.
            If grp2 = "pbstrans.glcode" Then
                If InStr(sql, "pbstrans", vbTextCompare) > 0 Then
                    sql = sql.Replace("'' as grp2,", "pbstrans.glcode as grp2,")
                    sql = sql.Replace("'' as grp2header", "'[GLCode]' as grp2header")
                ElseIf InStr(sql, "stktrans", vbTextCompare) > 0 Then
                    sql = sql.Replace("'' as grp2,", "stktrans.glcode as grp2,")
                    sql = sql.Replace("'' as grp2header", "'[GLCode]' as grp2header")
                End If
            End If

        End If

        ' The function has no As clause, so the rewritten SQL string is returned typed as Object.
        ' The rw_ flags set above stay on the instance as a side effect of this call.
        checkGrouping = sql

    End Function

End Class
