' Recalculates the stored month-to-date, year-to-date, last-year, opening and running monthly
' balance fields of general ledger accounts in an Access database, and hands SQL connections to
' GLBalanceSQL instead. GLBalance reads the ledger settings from the shared GLInfoSet recordset
' and picks the accounts from GLedger. For each account it adds up the GLGrph monthly rows,
' optionally reduced by GLTRN transactions dated after the ledger date, and writes the totals
' back. While looping it builds profit and balance sheet totals, which an "ALL" run posts to the
' account named in ProfitCtrl before calling CreateGLOBalances. Errors are logged and returned as
' text starting with "!", and success returns "Success".
Option Explicit On

Imports Microsoft.Office.Interop.Access

Partial Class UpdateGL

    ''' <summary>
    ''' GLCode is "ALL" or one or more account codes separated by commas. With "ALL", globyn also
    ''' resets the GLType sort orders and the Infoset month headings. With specific codes, globyn
    ''' still takes the prior-year start from GLFileDate and still calls CreateGLOBalances. Callers
    ''' must check the result for a leading "!", because exceptions do not escape.
    ''' </summary>
    Friend Function GLBalance(ByVal DBLocation As String, ByVal GLCode As String, Optional ByVal globyn As Boolean = False) As String
        If PBS.isSQLConnection(DBLocation, "") Then Return GLBalanceSQL(DBLocation, GLCode)
        ' These are declared outside the Try so the Catch can close whichever recordsets are open
        ' when an error occurs.
        Dim ThisAccSet As DAO.Recordset = Nothing
        Dim tmpSet As DAO.Recordset = Nothing
        Dim tmpTrnSet As DAO.Recordset = Nothing
        Try
            ' Codes is used only to count the codes and to build the IN list; "ALL" is tested on
            ' the whole GLCode string.
            Dim Codes = GLCode.Split(","c)
            Dim OPos As Integer = 0
            Dim ExcludeLY As Double = 0
            Dim ExcludeYTD As Double = 0
            Dim StartDateYear, CurNYear, CurNPeriod, CurNYearPeriod, SetNYearPeriod As Integer
            Dim tStr As String
            Dim TotalBMtd As Double = 0
            Dim TotalBLy As Double = 0
            Dim OperatingBal As Double = 0
            Dim SortBalLY As Double = 0
            Dim OBal As Double = 0
            Dim BalSheet, BDaily As Boolean
            Dim FieldN, FieldA, FieldB As String
            Dim SetNo As Integer = 0
            ' GLDate is the ledger date. With daily balancing, transactions dated after it in its
            ' own month are taken out of the totals below.
            Dim StartDate As Date = GLInfoSet.Fields("GLDate").Value
            ' A Date left as Nothing holds 1 January of year 1, so every later "Year(PStartDate) <
            ' 2000" test means no prior-year start is in use and all GLGrph history is read.
            Dim PStartDate As Date = Nothing
            '
            'Decide what, if any, Prior year to Import
            'this is set to the year earlier than the ledger's Current Start year
            If (Not globyn And GLCode <> "ALL") Then
                ' For a run on specific codes without globyn, the prior-year start is one year
                ' before the ledger's YearStartDate; for example, a year starting 1 March 2024
                ' gives 1 March 2023.
                Dim SYeardate As Date = GLInfoSet.Fields("YearStartDate").Value

                PStartDate = DateAdd(DateInterval.Year, -1, SYeardate)
            Else
                ' Otherwise the start comes from GLFileDate. It is kept only if the field exists,
                ' the date is in 2000 or later, and it falls in the same month as the year end; in
                ' any other case the start stays empty.
                If FieldExists("GLFileDate", GLInfoSet) Then
                    PStartDate = GLInfoSet.Fields("GLFileDate").Value
                    If Year(PStartDate) < 2000 Then PStartDate = Nothing
                    If Month(GLInfoSet.Fields("Yearenddate").Value) <> Month(PStartDate) Then PStartDate = Nothing
                End If
            End If

            ' BalanceDaily decides whether GLTRN transactions are read for each account below.
            BDaily = GLInfoSet.Fields("BalanceDaily").Value

            Dim LockedDate As Date = GLInfoSet.Fields("DateLocked").Value
            '
            'get GLType Info for ordering BalSheet etc
            If GLCode = "ALL" And globyn Then
                ' Sort orders 01 to 08 are written by lower-cased type name, with income first and
                ' non current liabilities last. Types with any other name keep their existing
                ' SortOrder.
                With GLTypeSet
                    .MoveFirst()

                    Do While Not .EOF
                        EditRec(GLTypeSet)
                        If LCase(.Fields("GLType").Value & "") = "income" Then .Fields("SortOrder").Value = "01"
                        If LCase(.Fields("GLType").Value & "") = "direct expenses" Then .Fields("SortOrder").Value = "02"
                        If LCase(.Fields("GLType").Value & "") = "overhead expenses" Then .Fields("SortOrder").Value = "03"
                        If LCase(.Fields("GLType").Value & "") = "capital & reserves" Then .Fields("SortOrder").Value = "04"
                        If LCase(.Fields("GLType").Value & "") = "current assets" Then .Fields("SortOrder").Value = "05"
                        If LCase(.Fields("GLType").Value & "") = "current liabilities" Then .Fields("SortOrder").Value = "06"
                        If LCase(.Fields("GLType").Value & "") = "non current assets" Then .Fields("SortOrder").Value = "07"
                        If LCase(.Fields("GLType").Value & "") = "non current liabilities" Then .Fields("SortOrder").Value = "08"

                        UpdateRec(GLTypeSet)
                        .MoveNext()
                    Loop
                End With
                '
                'Update SetRecieved Field
                With Infoset
                    ' The first Infoset record holds the twelve heading fields M(1) to M(12).
                    .MoveFirst()
                    EditRec(Infoset)
                End With
                Dim StartMonth As Integer = Month(GLInfoSet.Fields("Yearenddate").Value & "")
                Dim CurPer As Integer
                ' Headings start at the month after the year end and wrap past December. Example:
                ' a February year end passes month 3 to getShortMonthName for M(1), month 12 for
                ' M(10), month 1 for M(11) and month 2 for M(12).
                For CurPer = 1 To 12
                    StartMonth = StartMonth + 1
                    If StartMonth > 12 Then StartMonth = 1
                    Dim tstr1 = "M(" & Trim(Str(CurPer)) & ")"
                    Infoset.Fields(tstr1).Value = getShortMonthName(StartMonth)
                Next
                '
                If UpdateRec(Infoset) = False Then Throw New Exception("Error UpdateRec Info - " & errorMessage)
            End If

            ExcludeYTD = 0
            '
            StartDateYear = (Year(GLInfoSet.Fields("YearendDate").Value) - 1) * 12 + Month(GLInfoSet.Fields("YearendDate").Value) + 1
            ' Periods are numbered as year times 12 plus month. StartDateYear, set just above, is
            ' the number of the first month of the financial year: a February 2024 year end gives
            ' 2023*12+3, which is March 2023. CurNYearPeriod is built the same way from YearNo and
            ' PeriodNo, so YearNo 2024 with PeriodNo 5 gives 2024*12+5.
            CurNPeriod = Val(GLInfoSet.Fields("PeriodNo").Value & "")
            CurNYear = Val(GLInfoSet.Fields("YearNo").Value & "")
            CurNYearPeriod = (CurNYear * 12 + CurNPeriod)
            '
            If GLCode = "ALL" Or Codes.Length > 20 Then
                tStr = "Select * from GLedger Order By GLCode"
            ElseIf Codes.Length = 1 Then
                tStr = "Select * from GLedger where GLCode ='" & Replace(GLCode, "'", "''") & "'"
            Else
                Dim ndx As Integer
                Dim cList = ""
                For ndx = 0 To Codes.Length - 1
                    If cList > "" Then cList += ","
                    cList += "'" & Replace(Codes(ndx), "'", "''") & "'"
                Next
                cList = "(" & cList & ")"
                tStr = "Select * from GLedger where GLCode IN " & cList
            End If
            ThisAccSet = Pbsdb.OpenRecordset(tStr)
            TotalBMtd = 0
            TotalBLy = 0
            OperatingBal = 0
            SortBalLY = 0
            ' If no account matches, MoveFirst raises an error, and the run ends in the Catch and
            ' returns "!" with the message.
            ThisAccSet.MoveFirst()

            Do While Not ThisAccSet.EOF

                ' OPos is compared only with -1 below. A Debit value of True converts to -1, and a
                ' type that is not found also leaves -1. An unknown type therefore counts as a
                ' debit-side balance sheet account.
                GLTypeSet.Seek("=", ThisAccSet.Fields("Type").Value & "")

                OPos = -1
                BalSheet = True
                If Not GLTypeSet.NoMatch Then
                    OPos = GLTypeSet.Fields("Debit").Value
                    BalSheet = GLTypeSet.Fields("BS").Value
                End If

                ' Every total, AY and CAY field is zeroed before accumulating, so the values
                ' written back depend only on the transactions and GLGrph rows read in this pass.
                EditRec(ThisAccSet)

                ExcludeLY = 0

                ThisAccSet.Fields("PmtMtd").Value = 0
                ThisAccSet.Fields("PmtYtd").Value = 0
                ThisAccSet.Fields("PmtLY").Value = 0
                ThisAccSet.Fields("JnlMtd").Value = 0
                ThisAccSet.Fields("JnlYtd").Value = 0
                ThisAccSet.Fields("JnlLY").Value = 0
                ThisAccSet.Fields("RecMtd").Value = 0
                ThisAccSet.Fields("RecYtd").Value = 0
                ThisAccSet.Fields("RecLY").Value = 0
                ThisAccSet.Fields("InvMtd").Value = 0
                ThisAccSet.Fields("InvYtd").Value = 0
                ThisAccSet.Fields("InvLY").Value = 0
                ThisAccSet.Fields("RecMtd").Value = 0
                ThisAccSet.Fields("RecYtd").Value = 0
                ThisAccSet.Fields("RecLY").Value = 0
                ThisAccSet.Fields("NetMtd").Value = 0
                ThisAccSet.Fields("NetYtd").Value = 0
                ThisAccSet.Fields("NetLY").Value = 0
                ThisAccSet.Fields("OBalMtd").Value = 0
                ThisAccSet.Fields("OBalYtd").Value = 0
                ThisAccSet.Fields("OBalLY").Value = 0
                ThisAccSet.Fields("BalMtd").Value = 0
                ThisAccSet.Fields("BalYtd").Value = 0
                ThisAccSet.Fields("BalLY").Value = 0
                ThisAccSet.Fields("BudgetMtd").Value = 0
                ThisAccSet.Fields("BudgetYtd").Value = 0
                ThisAccSet.Fields("ProfitYtd").Value = 0
                ThisAccSet.Fields("ProfitLY").Value = 0
                ThisAccSet.Fields("ANetLY").Value = 0

                Dim xx As Integer
                For xx = 1 To 12
                    FieldN = "AY(" & Trim(xx) & ")"
                    ThisAccSet.Fields(FieldN).Value = 0
                    FieldN = "CAY(" & Trim(xx) & ")"
                    ThisAccSet.Fields(FieldN).Value = 0
                Next
                '
                'Get the Daily Transactions information 
                If BDaily Then
                    ' Transactions dated after GLDate in the same month and year are subtracted
                    ' before the GLGrph amounts are added. Each goes against its type total (CP
                    ' payments, CR receipts, GJ journals, CI invoices) and against the net and
                    ' balance fields. Receipts use credit minus debit; the others use debit minus
                    ' credit.
                    tStr = "Select * from GLTRN where DueDate >#" & Format(StartDate, "dd/MMM/yyyy") & "# "
                    tStr += " and Month(DueDate)= " & Month(StartDate)
                    tStr += " and Year(DueDate)= " & Year(StartDate)
                    tStr = tStr & " and GLCode ='" & Replace(ThisAccSet.Fields("GLCode").Value & "", "'", "''") & "'"
                    tmpTrnSet = Pbsdb.OpenRecordset(tStr)
                    If tmpTrnSet.RecordCount > 0 Then
                        tmpTrnSet.MoveFirst()

                        Do While Not tmpTrnSet.EOF
                            If tmpTrnSet.Fields("Trntype").Value & "" = "CP" Then
                                ThisAccSet.Fields("PmtMtd").Value = ThisAccSet.Fields("PmtMtd").Value - (Val(tmpTrnSet.Fields("Debit").Value & "") - Val(tmpTrnSet.Fields("Credit").Value & ""))
                                ThisAccSet.Fields("PmtYtd").Value = ThisAccSet.Fields("PmtYtd").Value - (Val(tmpTrnSet.Fields("Debit").Value & "") - Val(tmpTrnSet.Fields("Credit").Value & ""))
                            ElseIf tmpTrnSet.Fields("Trntype").Value & "" = "CR" Then
                                ThisAccSet.Fields("RecMtd").Value = ThisAccSet.Fields("RecMtd").Value - (Val(tmpTrnSet.Fields("Credit").Value & "") - Val(tmpTrnSet.Fields("Debit").Value & ""))
                                ThisAccSet.Fields("RecYtd").Value = ThisAccSet.Fields("RecYtd").Value - (Val(tmpTrnSet.Fields("Credit").Value & "") - Val(tmpTrnSet.Fields("Debit").Value & ""))
                            ElseIf tmpTrnSet.Fields("Trntype").Value & "" = "GJ" Then
                                ThisAccSet.Fields("JnlMtd").Value = ThisAccSet.Fields("JnlMtd").Value - (Val(tmpTrnSet.Fields("Debit").Value & "") - Val(tmpTrnSet.Fields("Credit").Value & ""))
                                ThisAccSet.Fields("JnlYtd").Value = ThisAccSet.Fields("JnlYtd").Value - (Val(tmpTrnSet.Fields("Debit").Value & "") - Val(tmpTrnSet.Fields("Credit").Value & ""))
                            ElseIf tmpTrnSet.Fields("Trntype").Value & "" = "CI" Then
                                ThisAccSet.Fields("InvMtd").Value = ThisAccSet.Fields("InvMtd").Value - (Val(tmpTrnSet.Fields("Debit").Value & "") - Val(tmpTrnSet.Fields("Credit").Value & ""))
                                ThisAccSet.Fields("InvYtd").Value = ThisAccSet.Fields("InvYtd").Value - (Val(tmpTrnSet.Fields("Debit").Value & "") - Val(tmpTrnSet.Fields("Credit").Value & ""))
                            End If

                            ' The sign of the net and balance adjustment follows OPos. Debit-side
                            ' accounts subtract debit minus credit, and others subtract credit
                            ' minus debit. Example: a 100 debit lowers NetMtd by 100 on a
                            ' debit-side account and raises it by 100 on any other. ExcludeLY
                            ' keeps the same amount for this account, and it later feeds
                            ' ExcludeYTD.
                            If OPos = -1 Then
                                ThisAccSet.Fields("NetMtd").Value = ThisAccSet.Fields("NetMtd").Value - (Val(tmpTrnSet.Fields("Debit").Value & "") - Val(tmpTrnSet.Fields("Credit").Value & ""))
                                ThisAccSet.Fields("NetYtd").Value = ThisAccSet.Fields("NetYtd").Value - (Val(tmpTrnSet.Fields("Debit").Value & "") - Val(tmpTrnSet.Fields("Credit").Value & ""))
                                ThisAccSet.Fields("BalMtd").Value = ThisAccSet.Fields("BalMtd").Value - (Val(tmpTrnSet.Fields("Debit").Value & "") - Val(tmpTrnSet.Fields("Credit").Value & ""))
                                ThisAccSet.Fields("BalYtd").Value = ThisAccSet.Fields("BalYtd").Value - (Val(tmpTrnSet.Fields("Debit").Value & "") - Val(tmpTrnSet.Fields("Credit").Value & ""))
                                ExcludeLY = ExcludeLY - (Val(tmpTrnSet.Fields("Debit").Value & "") - Val(tmpTrnSet.Fields("Credit").Value & ""))
                            Else
                                ThisAccSet.Fields("NetMtd").Value = ThisAccSet.Fields("NetMtd").Value - (Val(tmpTrnSet.Fields("Credit").Value & "") - Val(tmpTrnSet.Fields("Debit").Value & ""))
                                ThisAccSet.Fields("NetYtd").Value = ThisAccSet.Fields("NetYtd").Value - (Val(tmpTrnSet.Fields("Credit").Value & "") - Val(tmpTrnSet.Fields("Debit").Value & ""))
                                ThisAccSet.Fields("BalMtd").Value = ThisAccSet.Fields("BalMtd").Value - (Val(tmpTrnSet.Fields("Credit").Value & "") - Val(tmpTrnSet.Fields("Debit").Value & ""))
                                ThisAccSet.Fields("BalYtd").Value = ThisAccSet.Fields("BalYtd").Value - (Val(tmpTrnSet.Fields("Credit").Value & "") - Val(tmpTrnSet.Fields("Debit").Value & ""))
                                ExcludeLY = ExcludeLY - (Val(tmpTrnSet.Fields("Credit").Value & "") - Val(tmpTrnSet.Fields("Debit").Value & ""))
                            End If
                            tmpTrnSet.MoveNext()
                        Loop
                    End If
                    ' tmpTrnSet is closed inside the If, so it is only opened and closed when
                    ' daily balancing is on.
                    tmpTrnSet.Close()
                End If
                'cycle thru Trans adding To BalLY and BalYtd
                If Year(PStartDate) < 2000 Then
                    ' Without a prior-year start, all monthly rows for the account are read;
                    ' otherwise only rows from PStartDate's month onward. Ordering by year and
                    ' month matters because the balance fields below are rewritten from the
                    ' running totals after each row.
                    tmpSet = Pbsdb.OpenRecordset("Select * from GLGrph where GLCode = '" & Replace(ThisAccSet.Fields("GLCode").Value & "", "'", "''") & "' order By Year , Month ")
                Else
                    tmpSet = Pbsdb.OpenRecordset("Select * from GLGrph where GLCode = '" & Replace(ThisAccSet.Fields("GLCode").Value & "", "'", "''") & "' and (Year >" & Year(PStartDate) & " or (year=" & Year(PStartDate) & " and month >= " & Month(PStartDate) & ")) order By Year , Month ")
                End If
                If tmpSet.RecordCount > 0 Then
                    tmpSet.MoveFirst()

                    Do While Not tmpSet.EOF
                        'first Calculate the Monthly Values for the current Year Period
                        SetNYearPeriod = (Val(tmpSet.Fields("Year").Value & "") * 12 + Val(tmpSet.Fields("Month").Value & ""))
                        ' SetNYearPeriod uses the same numbering as CurNYearPeriod. Equality picks
                        ' the current month, and minus 12 picks the same month a year earlier for
                        ' ANetLY.
                        If SetNYearPeriod = CurNYearPeriod Then
                            ThisAccSet.Fields("PmtMtd").Value = Val(ThisAccSet.Fields("PmtMtd").Value & "") + Val(tmpSet.Fields("Pmt").Value & "")
                            ThisAccSet.Fields("RecMtd").Value = Val(ThisAccSet.Fields("RecMtd").Value & "") + Val(tmpSet.Fields("Rcpt").Value & "")
                            ThisAccSet.Fields("InvMtd").Value = Val(ThisAccSet.Fields("InvMtd").Value & "") + Val(tmpSet.Fields("Inv").Value & "")
                            ThisAccSet.Fields("JnlMtd").Value = Val(ThisAccSet.Fields("JnlMtd").Value & "") + Val(tmpSet.Fields("Jnl").Value & "")
                            ThisAccSet.Fields("NetMtd").Value = Val(ThisAccSet.Fields("NetMtd").Value & "") + Val(tmpSet.Fields("Nett").Value & "")
                        End If
                        If SetNYearPeriod = CurNYearPeriod - 12 Then
                            ThisAccSet.Fields("ANetLY").Value = Val(ThisAccSet.Fields("ANetLY").Value & "") + Val(tmpSet.Fields("Nett").Value & "")
                        End If

                        'now Calculate the YTD Columns
                        If SetNYearPeriod >= StartDateYear And SetNYearPeriod <= CurNYearPeriod Then
                            ' The year-to-date window runs from the first month of the financial
                            ' year to the current period, so rows after the current period add
                            ' nothing here.
                            ThisAccSet.Fields("PmtYtd").Value = Val(ThisAccSet.Fields("PmtYtd").Value & "") + Val(tmpSet.Fields("Pmt").Value & "")
                            ThisAccSet.Fields("RecYtd").Value = Val(ThisAccSet.Fields("RecYtd").Value & "") + Val(tmpSet.Fields("Rcpt").Value & "")
                            ThisAccSet.Fields("InvYtd").Value = Val(ThisAccSet.Fields("InvYtd").Value & "") + Val(tmpSet.Fields("Inv").Value & "")
                            ThisAccSet.Fields("JnlYtd").Value = Val(ThisAccSet.Fields("JnlYtd").Value & "") + Val(tmpSet.Fields("Jnl").Value & "")
                            ThisAccSet.Fields("NetYtd").Value = Val(ThisAccSet.Fields("NetYtd").Value & "") + Val(tmpSet.Fields("Nett").Value & "")

                            xx = Val(tmpSet.Fields("Month").Value & "")
                            Dim FinMonthNo As Integer = Month(GLInfoSet.Fields("YearEndDate").Value & "")
                            If Year(GLInfoSet.Fields("YearEndDate").Value & "") = Val(tmpSet.Fields("Year").Value & "") Then
                                xx = xx + FinMonthNo
                            Else
                                xx = xx - FinMonthNo
                            End If
                            If xx < 1 Then xx += 12
                            If xx > 12 Then xx -= 12
                            ' The AY position is the number of months since the start of the
                            ' financial year, plus one. Example: a February 2024 year end gives
                            ' StartDateYear 2023*12+3, and a May 2023 row gives 2023*12+5 -
                            ' (2023*12+3) + 1 = 3, so AY(3). Months after the year end, before the
                            ' year is rolled over, give 13 or more and have no AY field.
                            xx = Val(tmpSet.Fields("Year").Value & "") * 12 + Val(tmpSet.Fields("Month").Value & "") - StartDateYear + 1
                            FieldN = "AY(" & Trim(xx) & ")"
                            If xx <= 12 Then ThisAccSet.Fields(FieldN).Value = Val(tmpSet.Fields("Nett").Value & "")

                        End If
                        ' Last year is the twelve periods before StartDateYear. Example: when
                        ' StartDateYear is March 2023, rows from March 2022 to February 2023 are
                        ' added to the LY fields.
                        If SetNYearPeriod >= (StartDateYear) - 12 And SetNYearPeriod <= (StartDateYear) - 1 Then
                            ThisAccSet.Fields("PmtLY").Value = Val(ThisAccSet.Fields("PmtLY").Value & "") + Val(tmpSet.Fields("Pmt").Value & "")
                            ThisAccSet.Fields("RecLY").Value = Val(ThisAccSet.Fields("RecLY").Value & "") + Val(tmpSet.Fields("Rcpt").Value & "")
                            ThisAccSet.Fields("InvLY").Value = Val(ThisAccSet.Fields("InvLY").Value & "") + Val(tmpSet.Fields("Inv").Value & "")
                            ThisAccSet.Fields("JnlLY").Value = Val(ThisAccSet.Fields("JnlLY").Value & "") + Val(tmpSet.Fields("Jnl").Value & "")
                            ThisAccSet.Fields("NetLY").Value = Val(ThisAccSet.Fields("NetLY").Value & "") + Val(tmpSet.Fields("Nett").Value & "")
                        End If
                        'remember to add YTD values except For EndOfyear ones which is just balance at 31/12
                        If BalSheet And SetNYearPeriod <= CurNYearPeriod Then
                            ' Balance sheet accounts carry their balance forward from earlier
                            ' years. With a PStartDate, the row for that month adds its stored
                            ' Balance as the opening figure and later rows add Nett. Without one,
                            ' the Nett of every row up to the current period is summed.
                            If Year(PStartDate) < 2000 Then
                                ThisAccSet.Fields("BalYtd").Value = Val(ThisAccSet.Fields("BalYtd").Value & "") + Val(tmpSet.Fields("Nett").Value & "")
                            ElseIf Val(tmpSet.Fields("Year").Value & "") = Year(PStartDate) And Val(tmpSet.Fields("Month").Value & "") = Month(PStartDate) Then
                                ThisAccSet.Fields("BalYtd").Value = Val(ThisAccSet.Fields("BalYtd").Value & "") + Val(tmpSet.Fields("Balance").Value & "")
                            Else
                                ThisAccSet.Fields("BalYtd").Value = Val(ThisAccSet.Fields("BalYtd").Value & "") + Val(tmpSet.Fields("Nett").Value & "")
                            End If
                        End If
                        ' Profit and loss accounts start again each year, so only rows inside the
                        ' current financial year count towards BalYtd.
                        If Not BalSheet And SetNYearPeriod >= StartDateYear And SetNYearPeriod <= CurNYearPeriod Then
                            ThisAccSet.Fields("BalYtd").Value = Val(ThisAccSet.Fields("BalYtd").Value & "") + Val(tmpSet.Fields("Nett").Value & "")
                        End If
                        ' BalLY follows the same rule as BalYtd for balance sheet accounts, but
                        ' stops at the month before the financial year starts.
                        If BalSheet And SetNYearPeriod <= (StartDateYear) - 1 Then
                            If Year(PStartDate) < 2000 Then
                                ThisAccSet.Fields("BalLY").Value = Val(ThisAccSet.Fields("BalLY").Value & "") + Val(tmpSet.Fields("Nett").Value & "")
                            ElseIf Val(tmpSet.Fields("Year").Value & "") = Year(PStartDate) And Val(tmpSet.Fields("Month").Value & "") = Month(PStartDate) Then
                                ThisAccSet.Fields("BalLY").Value = Val(ThisAccSet.Fields("BalLY").Value & "") + Val(tmpSet.Fields("Balance").Value & "")
                            Else
                                ThisAccSet.Fields("BalLY").Value = Val(ThisAccSet.Fields("BalLY").Value & "") + Val(tmpSet.Fields("Nett").Value & "")
                            End If
                        End If
                        ' For profit and loss accounts, BalLY is only last year's twelve months.
                        If Not BalSheet And SetNYearPeriod >= StartDateYear - 12 And SetNYearPeriod <= (StartDateYear) - 1 Then
                            ThisAccSet.Fields("BalLY").Value = Val(ThisAccSet.Fields("BalLY").Value & "") + Val(tmpSet.Fields("Nett").Value & "")
                        End If
                        'Note that the month of actual Balances we need to reset Net and Balance to the actuals
                        If Not BalSheet Then
                            ' These fields are recomputed from the running totals after every row,
                            ' so the values kept are those from the last row. An account with no
                            ' GLGrph rows keeps what the daily step left. Example for a balance
                            ' sheet account with BalYtd 1000, NetMtd 50, NetYtd 300 and NetLY 200:
                            ' OBalMtd is 950, OBalYtd 700 and OBalLY 500.
                            ThisAccSet.Fields("BalMtd").Value = Val(ThisAccSet.Fields("NetMtd").Value & "")
                            ThisAccSet.Fields("OBalMtd").Value = 0
                            ThisAccSet.Fields("OBalYtd").Value = 0
                            ThisAccSet.Fields("OBalLY").Value = 0
                        Else
                            ThisAccSet.Fields("BalMtd").Value = Val(ThisAccSet.Fields("BalYtd").Value & "")
                            ThisAccSet.Fields("OBalMtd").Value = Val(ThisAccSet.Fields("BalYtd").Value & "") - Val(ThisAccSet.Fields("NetMtd").Value & "")
                            ThisAccSet.Fields("OBalYtd").Value = Val(ThisAccSet.Fields("BalYtd").Value & "") - Val(ThisAccSet.Fields("NetYtd").Value & "")
                            ThisAccSet.Fields("OBalLY").Value = Val(ThisAccSet.Fields("BalYtd").Value & "") - Val(ThisAccSet.Fields("NetYtd").Value & "") - Val(ThisAccSet.Fields("NetLY").Value & "")
                        End If
                        ' These totals feed the profit control account. With a PStartDate, the row
                        ' for that month adds its Balance to SortBalLY for balance sheet accounts,
                        ' with assets added and liabilities and capital subtracted. Profit and
                        ' loss rows in any other month up to the current period add Nett to
                        ' OperatingBal, with income added and expenses subtracted. Profit and loss
                        ' rows in the PStartDate month itself are left out.
                        If Not (SetNYearPeriod > CurNYearPeriod) And Year(PStartDate) >= 2000 Then
                            If Val(tmpSet.Fields("Year").Value & "") = Year(PStartDate) And Val(tmpSet.Fields("Month").Value & "") = Month(PStartDate) Then
                                If BalSheet Then
                                    If ThisAccSet.Fields("Type").Value = "Current Assets" Or ThisAccSet.Fields("Type").Value = "Non Current Assets" Then SortBalLY += Val(tmpSet.Fields("Balance").Value & "")
                                    If ThisAccSet.Fields("Type").Value = "Current Liabilities" Or ThisAccSet.Fields("Type").Value = "Non Current Liabilities" Then SortBalLY -= Val(tmpSet.Fields("Balance").Value & "")
                                    If ThisAccSet.Fields("Type").Value = "Capital & Reserves" Then SortBalLY -= Val(tmpSet.Fields("Balance").Value & "")
                                End If
                            Else
                                If Not BalSheet Then
                                    If ThisAccSet.Fields("Type").Value = "Income" Then OperatingBal += Val(tmpSet.Fields("Nett").Value & "")
                                    If ThisAccSet.Fields("Type").Value = "Direct Expenses" Then OperatingBal -= Val(tmpSet.Fields("Nett").Value & "")
                                    If ThisAccSet.Fields("Type").Value = "Overhead Expenses" Then OperatingBal -= Val(tmpSet.Fields("Nett").Value & "")
                                End If
                            End If
                        ElseIf Not (SetNYearPeriod > CurNYearPeriod) Then
                            ' Without a PStartDate, no SortBalLY is built, and every profit and
                            ' loss row up to the current period goes into OperatingBal.
                            If Not BalSheet Then
                                If ThisAccSet.Fields("Type").Value = "Income" Then OperatingBal += Val(tmpSet.Fields("Nett").Value & "")
                                If ThisAccSet.Fields("Type").Value = "Direct Expenses" Then OperatingBal -= Val(tmpSet.Fields("Nett").Value & "")
                                If ThisAccSet.Fields("Type").Value = "Overhead Expenses" Then OperatingBal -= Val(tmpSet.Fields("Nett").Value & "")
                            End If
                        End If
                        tmpSet.MoveNext()
                    Loop
                End If
                ' tmpSet is closed outside the RecordCount check because it is opened in both
                ' branches above.
                tmpSet.Close()

                ' Across the accounts, TotalBMtd and TotalBLy become income minus direct and
                ' overhead expenses, for this year and last year. ExcludeYTD collects each
                ' account's daily amounts with the opposite sign to its contribution to those
                ' totals.
                If ThisAccSet.Fields("Type").Value = "Income" Then
                    ExcludeYTD = ExcludeYTD - ExcludeLY
                    TotalBMtd += Val(ThisAccSet.Fields("BalYtd").Value & "")
                    TotalBLy += Val(ThisAccSet.Fields("BalLY").Value & "")
                End If
                If ThisAccSet.Fields("Type").Value = "Direct Expenses" Then
                    ExcludeYTD = ExcludeYTD + ExcludeLY
                    TotalBMtd -= Val(ThisAccSet.Fields("BalYtd").Value & "")
                    TotalBLy -= Val(ThisAccSet.Fields("BalLY").Value & "")
                End If
                If ThisAccSet.Fields("Type").Value = "Overhead Expenses" Then
                    ExcludeYTD = ExcludeYTD + ExcludeLY
                    TotalBMtd -= Val(ThisAccSet.Fields("BalYtd").Value & "")
                    TotalBLy -= Val(ThisAccSet.Fields("BalLY").Value & "")
                End If
                ' Source is set only for balance sheet accounts. Assets get "S" when the balance
                ' fell since last year and "A" when it rose, and other balance sheet types the
                ' reverse. No change leaves Source empty. Example: an asset going from 500 to 300
                ' gets "S", and so does a liability going from 500 to 700.
                ThisAccSet.Fields("Source").Value = ""
                If BalSheet Then
                    If ThisAccSet.Fields("Type").Value = "Current Assets" Or ThisAccSet.Fields("Type").Value = "Non Current Assets" Then
                        If Val(ThisAccSet.Fields("BalYtd").Value & "") - Val(ThisAccSet.Fields("BalLY").Value & "") < 0 Then
                            ThisAccSet.Fields("Source").Value = "S"
                        Else
                            ThisAccSet.Fields("Source").Value = "A"
                        End If
                    Else
                        If Val(ThisAccSet.Fields("BalYtd").Value & "") - Val(ThisAccSet.Fields("BalLY").Value & "") > 0 Then
                            ThisAccSet.Fields("Source").Value = "S"
                        Else
                            ThisAccSet.Fields("Source").Value = "A"
                        End If
                    End If
                    If Val(ThisAccSet.Fields("BalYtd").Value & "") - Val(ThisAccSet.Fields("BalLY").Value & "") = 0 Then ThisAccSet.Fields("Source").Value = ""
                End If
                '
                'OK MTD values in place so develop the OpeningBalance and accumulated YTD balances
                'And References. get the CY Balance
                OBal = Val(ThisAccSet.Fields("OBalYtd").Value & "")
                ' CAY(n) is the running balance after month n: OBalYtd plus AY(1) through AY(n).
                ' Example: OBalYtd 700, AY(1) 100 and AY(2) -50 give CAY(1) 800 and CAY(2) 750,
                ' and later months with AY 0 stay at 750. AY fields not set from GLGrph stay 0
                ' from the reset above.
                For xx = 1 To 12
                    FieldB = "CAY(" & Trim(xx) & ")"
                    FieldA = "AY(" & Trim(xx) & ")"
                    OBal += ThisAccSet.Fields(FieldA).Value
                    ThisAccSet.Fields(FieldB).Value = OBal

                Next
                '
                'write the Account Recordset
                If UpdateRec(ThisAccSet) = False Then Throw New Exception("Error UpdateRec GLedger - " & errorMessage)
                ThisAccSet.MoveNext()
            Loop

            ThisAccSet.Close()

            ' This block runs only when GLCode is "ALL", in which case the totals cover every
            ' ledger account. The control account already holds the figures written by the loop
            ' above, and its BalYtd and BalLY are adjusted rather than replaced.
            If GLCode = "ALL" And Trim(GLInfoSet.Fields("ProfitCtrl").Value & "") > "" Then
                'read the profit and lost code
                tStr = "Select * from GLedger where GLCode ='" & Replace(Trim(GLInfoSet.Fields("ProfitCtrl").Value & ""), "'", "''") & "'"

                ' A missing control account throws, so the run returns "!" with that message after
                ' every other account has already been written.
                ThisAccSet = Pbsdb.OpenRecordset(tStr)
                If ThisAccSet.RecordCount > 0 Then
                    EditRec(ThisAccSet)

                    ThisAccSet.Fields("ProfitYtd").Value = TotalBMtd
                    ThisAccSet.Fields("ProfitLY").Value = TotalBLy
                    ' Source compares this year's balance plus profit with last year's: a rise
                    ' gives "S", and no change or a fall gives "A".
                    If ThisAccSet.Fields("BalYtd").Value + ThisAccSet.Fields("ProfitYtd").Value - (ThisAccSet.Fields("BalLY").Value + ThisAccSet.Fields("ProfitLY").Value) > 0 Then
                        ThisAccSet.Fields("Source").Value = "S"
                    Else
                        ThisAccSet.Fields("Source").Value = "A"
                    End If
                    ' Example: BalYtd 0, SortBalLY 0, OperatingBal 5000, TotalBMtd 1200, TotalBLy
                    ' 800 and ExcludeYTD 0 give BalYtd 3800 and BalLY 3000.
                    ThisAccSet.Fields("BalYtd").Value = Val(ThisAccSet.Fields("BalYtd").Value & "") + SortBalLY + OperatingBal - TotalBMtd - ExcludeYTD
                    ThisAccSet.Fields("BalLY").Value = Val(ThisAccSet.Fields("BalLY").Value & "") + SortBalLY + OperatingBal - TotalBMtd - TotalBLy - ExcludeYTD
                    UpdateRec(ThisAccSet)

                Else
                    Throw New Exception("The Profit & Loss G/L Control Account is not valid. ")
                End If
                ThisAccSet.Close()
            End If

            If GLCode = "ALL" Or globyn Then
                'OK update the global balance fields
                Dim CreateResult = CreateGLOBalances(DBLocation, "", GLCode)
                ' CreateGLOBalances reports failure the same way as this function, with a leading
                ' "!". Turning that into an exception means its message is logged and returned
                ' here with the prefix.
                If Mid(CreateResult, 1, 1) = "!" Then Throw New Exception("CreateGLOBalances:" & CreateResult)
            End If

            Return "Success"

        Catch ex As Exception
            ' closeRS receives every recordset variable, including ones never opened or already
            ' closed, because the failure can happen at any step.
            closeRS(tmpTrnSet)
            closeRS(tmpSet)
            closeRS(ThisAccSet)
            PBS.LogError(Me.GetType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message)
            Return "!" & ex.Message

        End Try


    End Function


End Class
