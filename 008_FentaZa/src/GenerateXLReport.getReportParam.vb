Option Compare Text

Imports System.Data.OleDb
Imports GemBox.Spreadsheet
Imports Microsoft.Reporting.WebForms
Imports System.Math

Partial Public Class GenerateXLReport


    Function getReportParam(ByVal rptExtraOptions As String, ByVal fldKey As String) As String
        If rptExtraOptions = "" Then Return ""
        ' rptExtraoptions like: startdate=1-jan-12,enddate=1-feb-12
        Dim nInt As Integer
        Dim tAry() As String
        Dim etAry() As String
        Dim optB4 As String
        Dim optAfter As String
        tAry = rptExtraOptions.Split(",")
        For nInt = 0 To tAry.Length - 1
            etAry = tAry(nInt).Split("=")
            optB4 = etAry(0)
            optAfter = etAry(1)
            If LCase(optB4) = LCase(fldKey) Then
                Return optAfter
            End If
        Next nInt
        Return ""
    End Function

    ''' <summary>
    ''' Add Deposit Summary
    ''' </summary>
    ''' <param name="dt">Table</param>
    ''' <param name="WhereSQL">Where Clause for the transactions</param>
    ''' <param name="rptOptions">Optional cash amount</param>
    ''' <param name="DBLocation">Database location</param>
    ''' <param name="FromTable">Table to use in FROM statement</param>
    ''' <returns>Table</returns>
    ''' <remarks></remarks>
    Function AddBankDepositSummary(ByVal dt As DataTable, ByVal WhereSQL As String, ByVal rptOptions As String, ByVal DBLocation As String, ByVal FromTable As String, ByVal serverIP As String)
        Dim qdr, rdr As DataRow, rds As DataSet
        Dim sSQL, enteredfrom As String
        Dim pmtm As Object
        Dim rowIDX, colOffset As Integer
        Dim chqT, EFTT, visaT, mastT, totC, totO, ecrT, dpst, ausc As Double
        Dim totCards As Double
        Dim AdjusterTLC As Double
        Dim otherPmts As Double
        Dim showBankingOnly As Boolean

        sSQL = ""
        sSQL = "select pbstrans.status, pbstrans.enteredfrom, pbstrans.trntype,"
        sSQL &= "pbstrans.pmtmethod, sum(pbstrans.total) as tot, sum(pbstrans.received) as rec, sum(pbstrans.priorpayments) as pri, "
        sSQL &= "count(pbstrans.uid) as cnt, sum(pbstrans.tendered) - sum(pbstrans.change) as ten "
        sSQL &= "from pbstrans "
        ' next change changes the WHERE structure within this function if there is a customer involved
        ' basically it changes the SQL so the customer table is linked
        If InStr(LCase(WhereSQL), "customer") > 0 Then
            sSQL &= "inner join customer on pbstrans.custcode = customer.custcode "
        End If
        sSQL &= "where " & WhereSQL & " and "
        sSQL &= "(pbstrans.trntype = 'IE' or pbstrans.trntype= 'CR') "
        sSQL &= "group by  pbstrans.status, pbstrans.enteredfrom, pbstrans.trntype, pbstrans.pmtmethod "
        sSQL &= "order by  pbstrans.enteredfrom, pbstrans.trntype, pbstrans.pmtmethod "
        If serverIP = "" Then
            rds = NetObj.GetPBSData(sSQL, FromTable, DBLocation, "", 0, False, "", "", False, "")
        Else
            ' serverIP set, Ask the peached server to perform the query
            sSQL = sSQL.Replace("<", "`").Replace("&", "^")
            Dim postString As String
            postString = "f=getpbsdatadx&sql=" & sSQL & "&lcn=" & DBLocation & "&db=pbs.mdb&maxrec=0&typData=true&serverIP=&pagefield=&ownerlock=false"
            rds = NetObj.GetServerData(serverIP, postString)
        End If
        If Mid(rds.DataSetName, 1, 1) = "!" Then
            Throw New Exception(rds.DataSetName)
        End If
        chqT = 0.0
        EFTT = 0.0
        visaT = 0.0
        mastT = 0.0
        ecrT = 0.0
        totO = 0.0
        totC = 0.0
        ausc = 0.0
        dpst = 0.0
        otherPmts = 0.0
        ' Parse DataSet and count $ values of:
        If rds.Tables.Count > 0 Then
            If rds.Tables(0).Rows.Count > 0 Then
                For rowIDX = 0 To rds.Tables(0).Rows.Count - 1
                    qdr = rds.Tables(0).Rows(rowIDX)
                    enteredfrom = xTrim(qdr("enteredfrom"))
                    ' force the capturing in the front/warehouse reconciled tills
                    ' de-reconcile these to have the cash from their tills CHQ #bug 5224
                    If enteredfrom = "WI" Then
                        If xVal(qdr("pmtmethod")) < 9 Then
                            If xTrim(qdr("rec")) = "" Then
                                qdr("rec") = xVal(qdr("tot"))
                            End If
                        End If
                    End If
                    pmtm = qdr("pmtmethod")
                    ' capture other totals not in cash register till etc.. (properties etc.)
                    If Val(pmtm & "") = 0 AndAlso xTrim(pmtm & "") >= "A" And xTrim(pmtm & "") <= "Z" Then
                        ' expect customer codes in payments
                        otherPmts += Val(qdr("rec") & "") - Val(qdr("ten") & "") - Val(qdr("pri") & "")
                    End If

                    If xTrim(qdr("trntype")) = "IE" And Val(pmtm & "") <> 1 Then
                        totC += Val(qdr("ten") & "")
                    ElseIf xTrim(qdr("trntype")) = "CR" And Val(pmtm & "") = 1 Then
                        totC += Val(qdr("rec") & "")
                    Else
                        If Val(qdr("pri") & "") = 0 Then
                            totC += Val(qdr("ten") & "")
                        Else
                            totC = totC + Val(qdr("rec") & "") - Val(qdr("pri") & "")
                        End If
                    End If
                    If Val(pmtm & "") = 2 Then ' 10 EFTPOS ' total minus change
                        EFTT += Val(qdr("rec") & "") - Val(qdr("ten") & "") - Val(qdr("pri") & "")
                    End If
                    If Val(pmtm & "") = 3 Then ' 11 VISA
                        visaT += Val(qdr("rec") & "") - Val(qdr("ten") & "") - Val(qdr("pri") & "")
                    End If
                    If Val(pmtm & "") = 4 Then ' 12 MASTER
                        mastT += Val(qdr("rec") & "") - Val(qdr("ten") & "") - Val(qdr("pri") & "")
                    End If
                    If Val(pmtm & "") = 5 Then ' 13 amex
                        ausc += Val(qdr("rec") & "") - Val(qdr("ten") & "") - Val(qdr("pri") & "")
                    End If
                    If Val(pmtm & "") = 6 Then ' 14 ecr
                        ecrT += Val(qdr("rec") & "") - Val(qdr("ten") & "") - Val(qdr("pri") & "")
                    End If
                    If Val(pmtm & "") = 7 Then ' 15 other
                        totO += Val(qdr("rec") & "") - Val(qdr("ten") & "") - Val(qdr("pri") & "")
                    End If
                    If Val(pmtm & "") = 8 Then ' cheques
                        chqT += Val(qdr("rec") & "") - Val(qdr("ten") & "") - Val(qdr("pri") & "")
                    End If
                    If Val(pmtm & "") = 9 Then ' deposits listed under minspay column 1=deposits 0 = deoisits paid 2= deposits swapped out
                        dpst += Val(qdr("tot") & "")
                    End If
                Next
            End If
        End If
        rowIDX = 1
        colOffset = 3
        dt.Columns.Add("Comments", Type.GetType("System.String"))
        showBankingOnly = True
        If showBankingOnly Then
            rdr = dt.NewRow()
            rdr(rowIDX) = "" ' blank line
            dt.Rows.Add(rdr)

            rdr = dt.NewRow()
            rdr(colOffset) = "Total Cheques "
            rdr(colOffset + 1) = Format(chqT, "c2")
            rdr("Comments") = "B:"
            dt.Rows.Add(rdr)
            rdr = dt.NewRow()
            AdjusterTLC = Val(rptOptions)
            If AdjusterTLC <> 0 Then
                totC = AdjusterTLC
            End If
            rdr(colOffset) = "Total Cash "
            rdr(colOffset + 1) = Format(totC, "c2")
            rdr("Comments") = "B:"
            dt.Rows.Add(rdr)
            rdr = dt.NewRow()
            rdr(colOffset) = "Total Banking "
            rdr(colOffset + 1) = Format(totC + chqT, "c2")
            rdr("Comments") = "B:"
            dt.Rows.Add(rdr)
        Else
            rdr = dt.NewRow()
            rdr(rowIDX) = "" ' blank line
            dt.Rows.Add(rdr)

            totCards = visaT + mastT + ausc + ecrT
            rdr = dt.NewRow()
            rdr(rowIDX) = "Total Cards "
            rdr(rowIDX + 1) = Format(totCards, "c2")
            rdr(colOffset) = "Total Cheques "
            rdr(colOffset + 1) = Format(chqT, "c2")
            rdr("Comments") = "B:"
            dt.Rows.Add(rdr)
            rdr = dt.NewRow()
            rdr(rowIDX) = "Total EFTPos "
            rdr(rowIDX + 1) = Format(EFTT, "c2")
            AdjusterTLC = Val(rptOptions)
            If AdjusterTLC <> 0 Then
                totC = AdjusterTLC
            End If
            rdr(colOffset) = "Total Cash "
            rdr(colOffset + 1) = Format(totC, "c2")
            rdr("Comments") = "B:"
            dt.Rows.Add(rdr)
            rdr = dt.NewRow()
            rdr(rowIDX) = "Total Direct Payments "
            rdr(rowIDX + 1) = Format(totO, "c2")
            rdr(colOffset) = "Total Banking "
            rdr(colOffset + 1) = Format(totC + chqT, "c2")
            rdr("Comments") = "B:"
            dt.Rows.Add(rdr)

            rdr = dt.NewRow()
            rdr(rowIDX) = "Total Other Payments "
            rdr(rowIDX + 1) = Format(otherPmts, "c2")
            rdr("Comments") = "B:"
            dt.Rows.Add(rdr)
        End If
        Return dt
    End Function
    ''' <summary>
    ''' General ledger listing - add running total of g:Report Total row
    ''' </summary>
    ''' <param name="dt"></param>
    ''' <returns></returns>
    ''' <remarks>
    ''' The sub-total-per-general-code-change has it's own balance total.
    ''' If you suppress the subtotal summary row, then this function adds the sub-total-per-general-code change
    ''' 
    ''' Brings the running total in from the A:
    ''' <GroupFooter, adds running total for each row B:
    ''' Groupheader A: show's the running total of the next line of G:
    ''' At the end replace the Comments, leave the running total column</remarks>
    Private Function GLDetailedListing(ByVal dt As DataTable) As DataTable
        If summaryOnly = True Then Return dt

        Dim counter As Integer = 0
        Dim comments As String = ""
        Dim GLedgerGLCode As String = ""
        Dim dr As DataRow ' Reusable variables
        Dim GLPeriod As String = ""
        Dim BalYTD As Double = 0 ' Reusable variables
        Dim BalMTD As Double = 0 ' Reusable variables
        Dim CurrentDebit As Boolean = False
        Dim CurrentValue As Double = 0
        ChangeDataTableColumnDataType(dt, "gltypedebit", GetType(String))
        For counter = 0 To dt.Rows.Count - 1
            dr = dt.Rows(counter)
            GLPeriod = xTrim(dr("GLedgerGLCode"))
            If GLPeriod <> "" Then
                If GLPeriod <> GLedgerGLCode Then
                    BalMTD = 0
                End If
                If Mid(xTrim(dr("GLTrnID")), 1, 6) = "BTOpen" Then
                    BalYTD = Format(xVal(xTrim(dr("GLTrnReference")).Replace("Opening Balance:", "").Replace("$", "").Replace(",", "")), "#.00")
                    BalMTD = BalYTD
                    dr("formula_Balance") = BalYTD
                    dr("GLTrnReference") = "Opening Balance"
                End If
                CurrentDebit = xTrue(dr("GLTypeDebit"))
                If CurrentDebit = True Then
                    CurrentValue = xVal(dr("GLTrnDebit")) - xVal(dr("GLTrnCredit"))
                    dr("GLTypeDebit") = " DR"
                Else
                    CurrentValue = xVal(dr("GLTrnCredit")) - xVal(dr("GLTrnDebit"))
                    dr("GLTypeDebit") = " CR"
                End If
                dr("formula_Balance") = Format(BalMTD + CurrentValue, "#.00")
                BalMTD = xVal(dr("formula_Balance"))
                GLedgerGLCode = GLPeriod
            End If
            comments = LCase(xTrim(dr("Comments")))
            If InStr(comments, "s:glcode") > 0 Or InStr(comments, "t:glcode") > 0 Then
                If CurrentDebit Then
                    dr("Formula_Nett") = xVal(dr("GLTrnDebit")) - xVal(dr("GLTrnCredit"))
                Else
                    dr("Formula_Nett") = xVal(dr("GLTrnCredit")) - xVal(dr("GLTrnDebit"))
                End If
                dr("formula_Balance") = Format(BalMTD, "#.00")
            End If

            If comments = "g:report total" Then
                dr("GLTrnDebit") = 0
                dr("GLTrnCredit") = 0
                dr("Formula_Nett") = 0
                dr("formula_Balance") = 0
            End If
        Next
        Return dt
    End Function

    ''' <summary>
    ''' GL Bank Rec'n B format logic for the changed text
    ''' </summary>
    ''' <param name="dt"></param>
    ''' <param name="GrpByFld"></param>
    ''' <param name="rptExtraOptions"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function GLBankRecView(ByVal dt As DataTable, ByVal GrpByFld As String, ByVal rptExtraOptions As String) As DataTable
        'Standalone GL (Bank Rec) Option Format (incl sub-total)
        'Firstly it takes existing report and adjusts/plugs values 
        '-- Only applied to STANDARD Classic GL modules all other modules remain untouched.
        '        Method
        '          a) pick up SG1 (glcode being pivot point of changing GL code(s))

        'Secondly it adds 6 lines in the Comment Line column as below:

        '          a) (next line after SG1 
        '                B: THISDATE         GL balance dated:   THISDATE (as opening Bal)
        '          b)    B: .                Unpresented Cheques +  (total of all lines 
        '                                    statement date <= end of month)
        '          c)    B                   Unpresented deposits -  (total of all lines 
        '                                    statement date < = end of month)
        '          d)    B:                      Bank statement (end of month)       Entered from Live system
        '          e) Calculated balance     as above
        '          f) Variance              as above
        ' Next line is SG1 next Gl.  Begin again etc. until end at T: total - nothing there as of now.
        Dim i As Integer = 0
        If Not summaryOnly = True And LCase(GrpByFld) = "glcode" And rptExtraOptions = "true" Then

            Dim GLbyGlCodeBalance As Double = 0
            Dim unpresentedChqs As Double = 0
            Dim unpresentedDepo As Double = 0
            Dim statementBalance As Double = 0
            Dim calculatedBalance As Double = 0
            Dim varianceBalance As Double = 0
            Dim dr, dt2 As DataRow
            Dim expectedDebit As Boolean = False
            Dim stmtDate As String = ""
            'Find Data and plug
            While i < dt.Rows.Count - 1

                dr = dt.Rows(i)

                If i > 0 Then
                    If Mid(xTrim(dt.Rows(i - 1)("Comments")), 1, 2) = "H:" Then
                        dt2 = dt.Rows(i)
                        GLbyGlCodeBalance = xVal(dt2("formula_balytd"))
                        statementBalance = xVal(dt2("formula_stmtbalance"))
                        stmtDate = xTrim(dt2("formula_stmtdate"))
                        If xTrim(dt2("formula_gltype")) > "" Then
                            expectedDebit = dt2("formula_gltype")
                        End If
                    End If
                End If
                If xTrim(dr("Comments")) = "T:" Then
                    Dim gltotaldr = dt.Rows(i - 1) ' get previous row - 1
                    unpresentedChqs = xVal(gltotaldr("formula_credit"))
                    unpresentedDepo = xVal(gltotaldr("formula_debit"))

                    If expectedDebit = False Then
                        calculatedBalance = GLbyGlCodeBalance - unpresentedChqs + unpresentedDepo
                    Else
                        calculatedBalance = GLbyGlCodeBalance + unpresentedChqs - unpresentedDepo
                    End If

                    varianceBalance = statementBalance - calculatedBalance

                    'Add 6 Lines
                    Dim dr1 As DataRow
                    dr1 = dt.NewRow()
                    dr1("formula_glname") = "GL Balance: "
                    dr1("Formula_Credit") = Format(GLbyGlCodeBalance, "#.00")
                    dr1("Comments") = "B:"
                    dr1("formula_reference") = "Statement Date: "
                    dr1("Formula_glcode") = stmtDate
                    dt.Rows.InsertAt(dr1, i)

                    i = i + 1
                    dr1 = dt.NewRow()
                    dr1("formula_glname") = "Unpresented Cheques: "
                    dr1("Formula_Credit") = Format(unpresentedChqs, "#.00")
                    dr1("Comments") = "B:"
                    dt.Rows.InsertAt(dr1, i)
                    i = i + 1

                    dr1 = dt.NewRow()
                    dr1("formula_glname") = "Unpresented Deposits: "
                    dr1("Formula_Credit") = Format(unpresentedDepo, "#.00")
                    dr1("Comments") = "B:"
                    dt.Rows.InsertAt(dr1, i)
                    i = i + 1

                    dr1 = dt.NewRow()
                    dr1("formula_glname") = "Bank Statement Balance: "
                    dr1("Formula_Credit") = Format(statementBalance, "#.00")
                    dr1("Comments") = "B:"
                    dt.Rows.InsertAt(dr1, i)
                    i = i + 1

                    dr1 = dt.NewRow()
                    dr1("formula_glname") = "Calculated Balance: "
                    dr1("Formula_Credit") = Format(calculatedBalance, "#.00")
                    dr1("Comments") = "B:"
                    dt.Rows.InsertAt(dr1, i)
                    i = i + 1

                    dr1 = dt.NewRow()
                    dr1("formula_glname") = "Variance: "
                    dr1("Formula_Credit") = Format(varianceBalance, "#.00")
                    dr1("Comments") = "B:"
                    dt.Rows.InsertAt(dr1, i)
                    i = i + 1

                End If
                i = i + 1
            End While
        End If
        If dt.Columns.Contains("formula_stmtdate") Then
            dt.Columns.Remove("formula_stmtdate")
        End If
        If dt.Columns.Contains("formula_stmtbalance") Then
            dt.Columns.Remove("formula_stmtbalance")
        End If
        If dt.Columns.Contains("formula_BalYTD") Then
            dt.Columns.Remove("formula_BalYTD")
        End If

        ' Get rid of columns that are not on header or has a caption
        Dim rmvCol As New List(Of Integer)
        i = 0
        For i = 0 To colArray.Count - 1
            If Mid(colArray(i).field, 1, 1) = "@" Then
                If colArray(i).text = "N/A" Then
                    rmvCol.Add(i)
                End If
            End If
        Next
        rmvCol.Reverse()
        i = 0
        For i = 0 To rmvCol.Count - 1
            colArray.RemoveAt(rmvCol.Item(i))
        Next

        colCount = colArray.Count
        ReDim TotalValue(colCount)
        ReDim SubTotalValue(colCount)
        ReDim SubGroupTotalValue(colCount)
        ReDim colText(colCount)
        ReDim colField(colCount)
        ReDim colTotal(colCount)
        ReDim colFormat(colCount)
        ReDim colWidth(colCount)
        ReDim colBorder(colCount)
        ReDim colFormula(colCount)
        ReDim colRowNumber(colCount)
        ReDim colOrgFormula(colCount)
        For i = 0 To colArray.Count - 1 ' loop thru the columns & insert the correct values to all columns
            colText(i) = colArray.Item(i).Text
            colField(i) = colArray.Item(i).field
            colTotal(i) = colArray.Item(i).total
            colFormat(i) = colArray.Item(i).format
            colWidth(i) = colArray.Item(i).width
            colBorder(i) = colArray.Item(i).border
            colFormula(i) = colArray.Item(i).formula
            colRowNumber(i) = colArray.Item(i).rownumber
            colOrgFormula(i) = colArray.Item(i).orgformula
            TotalValue(i) = 0
            SubTotalValue(i) = 0
            SubGroupTotalValue(i) = 0
        Next
        'Clears the totalled columns in the final report total row
        If dt.Rows(dt.Rows.Count - 1)("Comments") = "G:Report Total" Then
            For i = 0 To colTotal.Count - 1
                If colTotal(i) = True Then
                    dt.Rows(dt.Rows.Count - 1)(i) = 0
                End If
            Next
        End If


        Return dt
    End Function
End Class
