' Recalculates the stored totals of general ledger accounts in the GLedger table from the monthly
' GLGrph rows, can first take off GLTRN transactions dated after the ledger date, and returns
' "Success" or "!" followed by an error message. GLBalance reads its settings from the current
' record of the class-level GLInfoSet, looks up each account's type in GLTypeSet and opens its
' queries on Pbsdb, so these must be open and positioned before the call. For each selected
' account it zeroes the totals, subtracts the late daily transactions and adds the monthly rows
' into month, year-to-date and last-year fields. It then derives opening balances, a change flag
' and cumulative month columns, and saves the record. Running sums carried across accounts then
' feed the profit control account when GLCode is "ALL", and CreateGLOBalances runs last for a full
' or global run.
Imports Microsoft.Office.Interop.Access.Dao

Partial Friend Class UpdateGL

    ''' <summary>
    ''' GLCode is one code, a comma-separated list or "ALL", and globyn marks a global run. "ALL"
    ''' with globyn also rewrites the type sort orders and month labels, and DBLocation is only
    ''' passed on to CreateGLOBalances.
    ''' </summary>
    Friend Function GLBalance(ByVal DBLocation As String,
                              ByVal GLCode As String,
                              Optional ByVal globyn As Boolean = False) As String
        ' Declared outside the Try so the Catch block can close whichever of them is still open
        ' when an error is thrown.
        Dim Glinfo As Recordset = Nothing
        Dim dailyinfo As Recordset = Nothing
        Dim GraphInfo As Recordset = Nothing
        Try


            Dim Sinfoi As Integer
            Dim Sql As String = ""
            Dim Debitinfo As Integer = 0
            Dim bsinfo As Boolean
            Dim ColName As String
            Dim CAName As String
            Dim YEMonth As Integer

            ' The split does not trim, so "A, B" yields " B" with its leading space, which is then
            ' matched literally.
            Dim GLCodes() As String = GLCode.Split(CChar(","))
            Dim Debitmtd As Double = 0.0
            Dim GLBal As Double = 0.0
            Dim TProfitYtd As Double = 0.0
            Dim TProfitLY As Double = 0.0
            Dim BalYtd As Double = 0.0
            Dim BalLY As Double = 0.0
            Dim MonthNo As Integer = 0
            ' Every setting comes from whichever GLInfoSet record is current. GLDate is the
            ' cut-off for the daily adjustment below.
            Dim GLDate As Date = CDate(GLInfoSet.Fields("GLDate").Value)
            ' A default Date has year 1, so when neither branch below sets it, each later
            ' Year(GLFileDate) < 2000 test treats the file date as absent.
            Dim GLFileDate As Date = New Date
            Dim BalanceDaily As Boolean
            Dim YTDate As Date
            ' A single account or list outside a global run uses a file date one year before the
            ' year start. With YearStartDate 1 Apr 2023 it is 1 Apr 2022, so monthly rows start
            ' there and that month's Balance seeds the balances. Otherwise the stored GLFileDate
            ' is used only if the field exists, the date is from 2000 on and it falls in the year
            ' end's month.
            If Not globyn And Not GLCode = "ALL" Then
                YTDate = CDate(GLInfoSet.Fields("YearStartDate").Value)
                GLFileDate = DateAdd(DateInterval.Year, -1.0, YTDate)
            ElseIf fieldExists("GLFileDate", GLInfoSet) Then
                GLFileDate = CDate(GLInfoSet.Fields("GLFileDate").Value)
                If Year(GLFileDate) < 2000 Then
                    GLFileDate = Nothing
                End If
                If Month(CDate(GLInfoSet.Fields("Yearenddate").Value)) <> Month(GLFileDate) Then
                    GLFileDate = Nothing
                End If

            End If
            BalanceDaily = CBool(GLInfoSet.Fields("BalanceDaily").Value)
            Dim DateLocked As Date = CDate(GLInfoSet.Fields("DateLocked").Value)

            ' Only a global run for all accounts rewrites the type sort keys. Type names are
            ' compared in lower case, and a type not listed keeps its existing SortOrder.
            If GLCode = "ALL" And globyn Then
                GLTypeSet.MoveFirst()
                Do While Not GLTypeSet.EOF
                    If EditRec(GLTypeSet) = False Then
                        Throw New Exception(errorMessage)
                    End If

                    If LCase(GLTypeSet.Fields("GLType").Value & "") = "income" Then GLTypeSet.Fields("SortOrder").Value = "01"
                    If LCase(GLTypeSet.Fields("GLType").Value & "") = "direct expenses" Then GLTypeSet.Fields("SortOrder").Value = "02"
                    If LCase(GLTypeSet.Fields("GLType").Value & "") = "overhead expenses" Then GLTypeSet.Fields("SortOrder").Value = "03"
                    If LCase(GLTypeSet.Fields("GLType").Value & "") = "capital & reserves" Then GLTypeSet.Fields("SortOrder").Value = "04"
                    If LCase(GLTypeSet.Fields("GLType").Value & "") = "current assets" Then GLTypeSet.Fields("SortOrder").Value = "05"
                    If LCase(GLTypeSet.Fields("GLType").Value & "") = "current liabilities" Then GLTypeSet.Fields("SortOrder").Value = "06"
                    If LCase(GLTypeSet.Fields("GLType").Value & "") = "non current assets" Then GLTypeSet.Fields("SortOrder").Value = "07"
                    If LCase(GLTypeSet.Fields("GLType").Value & "") = "non current liabilities" Then GLTypeSet.Fields("SortOrder").Value = "08"


                    If UpdateRec(GLTypeSet) = False Then
                        Throw New Exception(errorMessage)
                    End If

                    GLTypeSet.MoveNext()
                Loop
                ' Month labels M(1) to M(12) start with the month after the year end: a year
                ' ending in March gives April as M(1) and March as M(12), the wrap past 12 going
                ' back to January.
                Infoset.MoveFirst()
                EditRec(Infoset)

                MonthNo = Month(CDate(GLInfoSet.Fields("Yearenddate").Value & ""))
                For Index As Integer = 1 To 12
                    MonthNo = MonthNo + 1
                    If MonthNo > 12 Then MonthNo = 1
                    ColName = "M(" & Trim(Str(Index)) & ")"
                    Infoset.Fields(ColName).Value = getShortMonthName(MonthNo)
                Next
                If UpdateRec(Infoset) = False Then
                    Throw New Exception("Error UpdateRec Info - " & errorMessage)
                End If
            End If

            TProfitYtd = 0
            ' Months are numbered as year*12+month throughout. With YearendDate 31 Mar 2024,
            ' Y1start is 2023*12+4, April 2023, the first month of the current year. MthEnd is the
            ' current period on the same scale, so YearNo 2023 with PeriodNo 6 gives June 2023.
            Dim Y1start As Integer = (Year(CDate(GLInfoSet.Fields("YearendDate").Value)) - 1) * 12 + Month(CDate(GLInfoSet.Fields("YearendDate").Value)) + 1
            Dim MthNo As Integer = Val(GLInfoSet.Fields("PeriodNo").Value & "")
            Dim YearNo As Integer = Val(GLInfoSet.Fields("YearNo").Value & "")
            Dim MthEnd As Integer = YearNo * 12 + MthNo
            ' "ALL", or a list of more than 20 codes, recalculates every account in GLedger. A
            ' single code is matched exactly and a shorter list becomes an IN clause, with quotes
            ' doubled for the SQL string.
            If GLCode = "ALL" Or GLCodes.Length > 20 Then
                Sql = "Select * from GLedger Order By GLCode"
            Else
                If GLCodes.Length = 1 Then
                    Sql = "Select * from GLedger where GLCode ='" & Replace(GLCode, "'", "''") & "'"
                Else
                    Dim inSql As String = ""
                    For index As Integer = 0 To GLCodes.Length - 1
                        If inSql > "" Then
                            inSql = inSql & ","
                        End If
                        inSql = inSql & "'" & Replace(GLCodes(index), "'", "''") & "'"
                    Next
                    inSql = "(" & inSql & ")"
                    Sql = "Select * from GLedger where GLCode IN " & inSql
                End If
            End If
            Glinfo = Pbsdb.OpenRecordset(Sql)
            Dim BSDebit As Double = 0.0
            Dim ANLY As Double = 0.0
            Dim Amt As Double = 0.0
            Dim PandLDebit As Double = 0.0
            ' An empty result leaves the recordset at EOF, so the loop is skipped and no account
            ' is touched.
            If Glinfo.RecordCount > 0 Then Glinfo.MoveFirst()
            Do While Not Glinfo.EOF
                ' Seek needs GLTypeSet to be a table-type recordset with its index on the type
                ' already set. An account whose type is not found is treated as debit-natured (-1)
                ' and as a balance-sheet account.
                GLTypeSet.Seek("=", Glinfo.Fields("Type").Value & "")
                Debitinfo = -1
                bsinfo = True
                If Not GLTypeSet.NoMatch Then
                    Debitinfo = CInt(GLTypeSet.Fields("Debit").Value)
                    bsinfo = CBool(GLTypeSet.Fields("BS").Value)
                End If


                ' Every total is zeroed first because the steps below accumulate into these fields
                ' rather than assign them.
                If EditRec(Glinfo) = False Then
                    Throw New Exception(errorMessage)
                End If

                Debitmtd = 0
                Glinfo.Fields("PmtMtd").Value = 0
                Glinfo.Fields("PmtYtd").Value = 0
                Glinfo.Fields("PmtLY").Value = 0

                Glinfo.Fields("JnlMtd").Value = 0
                Glinfo.Fields("JnlYtd").Value = 0
                Glinfo.Fields("JnlLY").Value = 0

                Glinfo.Fields("RecMtd").Value = 0
                Glinfo.Fields("RecYtd").Value = 0
                Glinfo.Fields("RecLY").Value = 0

                Glinfo.Fields("InvMtd").Value = 0
                Glinfo.Fields("InvYtd").Value = 0
                Glinfo.Fields("InvLY").Value = 0

                Glinfo.Fields("RecMtd").Value = 0
                Glinfo.Fields("RecYtd").Value = 0
                Glinfo.Fields("RecLY").Value = 0

                Glinfo.Fields("NetMtd").Value = 0
                Glinfo.Fields("NetYtd").Value = 0
                Glinfo.Fields("NetLY").Value = 0

                Glinfo.Fields("OBalMtd").Value = 0
                Glinfo.Fields("OBalYtd").Value = 0
                Glinfo.Fields("OBalLY").Value = 0
                Glinfo.Fields("BalMtd").Value = 0
                Glinfo.Fields("BalYtd").Value = 0
                Glinfo.Fields("BalLY").Value = 0

                Glinfo.Fields("BudgetMtd").Value = 0
                Glinfo.Fields("BudgetYtd").Value = 0

                Glinfo.Fields("ProfitYtd").Value = 0
                Glinfo.Fields("ProfitLY").Value = 0
                Glinfo.Fields("ANetLY").Value = 0
                For Sinfoi = 1 To 12
                    ColName = "AY(" & Trim(CStr(Sinfoi)) & ")"
                    Glinfo.Fields(ColName).Value = 0
                    CAName = "CAY(" & Trim(CStr(Sinfoi)) & ")" 'Cumulative Amount for Year
                    Glinfo.Fields(CAName).Value = 0
                Next
                ' With daily balancing, transactions in GLDate's month dated after GLDate are
                ' subtracted, so these amounts come off the month and year totals that the GLGrph
                ' rows add afterwards. For example, a payment with debit 100 on a debit-natured
                ' account lowers PmtMtd, PmtYtd, NetMtd, BalMtd, BalYtd and Debitmtd by 100 each.
                If BalanceDaily Then

                    Sql = "Select * from GLTRN where DueDate >#" & Format(GLDate, "dd/MMM/yyyy") & "# "
                    Sql = Sql & " and Month(DueDate)= " & CStr(Month(GLDate))
                    Sql = Sql & " and Year(DueDate)= " & CStr(Year(GLDate))
                    Sql = Sql & " and GLCode ='" & Replace(Glinfo.Fields("GLCode").Value & "", "'", "''") & "'"
                    dailyinfo = Pbsdb.OpenRecordset(Sql)
                    If dailyinfo.RecordCount > 0 Then
                        dailyinfo.MoveFirst()


                        Do While Not dailyinfo.EOF
                            ' Only CP, CR, GJ and CI touch the per-type fields. Receipts are
                            ' signed credit minus debit and the others debit minus credit, and any
                            ' type still changes the net and balance fields below.
                            If dailyinfo.Fields("Trntype").Value & "" = "CP" Then
                                Glinfo.Fields("PmtMtd").Value = Glinfo.Fields("PmtMtd").Value - (Val(dailyinfo.Fields("Debit").Value & "") - Val(dailyinfo.Fields("Credit").Value & ""))
                                Glinfo.Fields("PmtYtd").Value = Glinfo.Fields("PmtYtd").Value - (Val(dailyinfo.Fields("Debit").Value & "") - Val(dailyinfo.Fields("Credit").Value & ""))
                            ElseIf dailyinfo.Fields("Trntype").Value & "" = "CR" Then
                                Glinfo.Fields("RecMtd").Value = Glinfo.Fields("RecMtd").Value - (Val(dailyinfo.Fields("Credit").Value & "") - Val(dailyinfo.Fields("Debit").Value & ""))
                                Glinfo.Fields("RecYtd").Value = Glinfo.Fields("RecYtd").Value - (Val(dailyinfo.Fields("Credit").Value & "") - Val(dailyinfo.Fields("Debit").Value & ""))
                            ElseIf dailyinfo.Fields("Trntype").Value & "" = "GJ" Then
                                Glinfo.Fields("JnlMtd").Value = Glinfo.Fields("JnlMtd").Value - (Val(dailyinfo.Fields("Debit").Value & "") - Val(dailyinfo.Fields("Credit").Value & ""))
                                Glinfo.Fields("JnlYtd").Value = Glinfo.Fields("JnlYtd").Value - (Val(dailyinfo.Fields("Debit").Value & "") - Val(dailyinfo.Fields("Credit").Value & ""))
                            ElseIf dailyinfo.Fields("Trntype").Value & "" = "CI" Then
                                Glinfo.Fields("InvMtd").Value = Glinfo.Fields("InvMtd").Value - (Val(dailyinfo.Fields("Debit").Value & "") - Val(dailyinfo.Fields("Credit").Value & ""))
                                Glinfo.Fields("InvYtd").Value = Glinfo.Fields("InvYtd").Value - (Val(dailyinfo.Fields("Debit").Value & "") - Val(dailyinfo.Fields("Credit").Value & ""))
                            End If
                            ' Debitinfo -1 signs net and balance as debit minus credit, and any
                            ' other value from the type table uses credit minus debit. Debitmtd
                            ' keeps this account's total adjustment for the profit sums after the
                            ' monthly loop.
                            If Debitinfo = -1 Then

                                Glinfo.Fields("NetMtd").Value = Glinfo.Fields("NetMtd").Value - (Val(dailyinfo.Fields("Debit").Value & "") - Val(dailyinfo.Fields("Credit").Value & ""))
                                Glinfo.Fields("NetYtd").Value = Glinfo.Fields("NetYtd").Value - (Val(dailyinfo.Fields("Debit").Value & "") - Val(dailyinfo.Fields("Credit").Value & ""))
                                Glinfo.Fields("BalMtd").Value = Glinfo.Fields("BalMtd").Value - (Val(dailyinfo.Fields("Debit").Value & "") - Val(dailyinfo.Fields("Credit").Value & ""))
                                Glinfo.Fields("BalYtd").Value = Glinfo.Fields("BalYtd").Value - (Val(dailyinfo.Fields("Debit").Value & "") - Val(dailyinfo.Fields("Credit").Value & ""))
                                Debitmtd = Debitmtd - (Val(dailyinfo.Fields("Debit").Value & "") - Val(dailyinfo.Fields("Credit").Value & ""))

                            Else
                                Glinfo.Fields("NetMtd").Value = Glinfo.Fields("NetMtd").Value - (Val(dailyinfo.Fields("Credit").Value & "") - Val(dailyinfo.Fields("Debit").Value & ""))
                                Glinfo.Fields("NetYtd").Value = Glinfo.Fields("NetYtd").Value - (Val(dailyinfo.Fields("Credit").Value & "") - Val(dailyinfo.Fields("Debit").Value & ""))
                                Glinfo.Fields("BalMtd").Value = Glinfo.Fields("BalMtd").Value - (Val(dailyinfo.Fields("Credit").Value & "") - Val(dailyinfo.Fields("Debit").Value & ""))
                                Glinfo.Fields("BalYtd").Value = Glinfo.Fields("BalYtd").Value - (Val(dailyinfo.Fields("Credit").Value & "") - Val(dailyinfo.Fields("Debit").Value & ""))
                                Debitmtd = Debitmtd - (Val(dailyinfo.Fields("Credit").Value & "") - Val(dailyinfo.Fields("Debit").Value & ""))
                            End If


                            dailyinfo.MoveNext()
                        Loop
                    End If
                    dailyinfo.Close()
                    dailyinfo = Nothing
                End If


                ' A year before 2000, which includes the default date, reads every monthly row of
                ' the account. Otherwise rows start at the file date's year and month.
                If Year(GLFileDate) < 2000 Then
                    GraphInfo = Pbsdb.OpenRecordset("Select * from GLGrph where GLCode = '" & Replace(Glinfo.Fields("GLCode").Value & "", "'", "''") & "' order By Year , Month ")
                Else
                    GraphInfo = Pbsdb.OpenRecordset("Select * from GLGrph where GLCode = '" & Replace(Glinfo.Fields("GLCode").Value & "", "'", "''") & "' and (Year >" & Year(GLFileDate) & " or (year=" & Year(GLFileDate) & " and month >= " & Month(GLFileDate) & ")) order By Year , Month ")
                End If

                If GraphInfo.RecordCount > 0 Then
                    GraphInfo.MoveFirst()

                    Do While Not GraphInfo.EOF
                        ' A June 2023 row gives 2023*12+6, which compares directly with MthEnd and
                        ' Y1start.
                        Dim YearMonth As Integer = CInt(Val(GraphInfo.Fields("Year").Value & "") * 12 + Val(GraphInfo.Fields("Month").Value & ""))
                        ' The row for the current period feeds the month-to-date fields, and the
                        ' row twelve months earlier feeds ANetLY.
                        If YearMonth = MthEnd Then
                            Glinfo.Fields("PmtMtd").Value = Val(Glinfo.Fields("PmtMtd").Value & "") + Val(GraphInfo.Fields("Pmt").Value & "")
                            Glinfo.Fields("RecMtd").Value = Val(Glinfo.Fields("RecMtd").Value & "") + Val(GraphInfo.Fields("Rcpt").Value & "")
                            Glinfo.Fields("InvMtd").Value = Val(Glinfo.Fields("InvMtd").Value & "") + Val(GraphInfo.Fields("Inv").Value & "")
                            Glinfo.Fields("JnlMtd").Value = Val(Glinfo.Fields("JnlMtd").Value & "") + Val(GraphInfo.Fields("Jnl").Value & "")
                            Glinfo.Fields("NetMtd").Value = Val(Glinfo.Fields("NetMtd").Value & "") + Val(GraphInfo.Fields("Nett").Value & "")
                        End If
                        If YearMonth = MthEnd - 12 Then
                            Glinfo.Fields("ANetLY").Value = Val(Glinfo.Fields("ANetLY").Value & "") + Val(GraphInfo.Fields("Nett").Value & "")

                        End If

                        ' Rows from the year start up to the current period feed the year-to-date
                        ' fields and their AY column. Later rows are left out here.
                        If YearMonth >= Y1start And YearMonth <= MthEnd Then
                            Glinfo.Fields("PmtYtd").Value = Val(Glinfo.Fields("PmtYtd").Value & "") + Val(GraphInfo.Fields("Pmt").Value & "")
                            Glinfo.Fields("RecYtd").Value = Val(Glinfo.Fields("RecYtd").Value & "") + Val(GraphInfo.Fields("Rcpt").Value & "")
                            Glinfo.Fields("InvYtd").Value = Val(Glinfo.Fields("InvYtd").Value & "") + Val(GraphInfo.Fields("Inv").Value & "")
                            Glinfo.Fields("JnlYtd").Value = Val(Glinfo.Fields("JnlYtd").Value & "") + Val(GraphInfo.Fields("Jnl").Value & "")
                            Glinfo.Fields("NetYtd").Value = Val(Glinfo.Fields("NetYtd").Value & "") + Val(GraphInfo.Fields("Nett").Value & "")
                            MonthNo = CInt(Val(GraphInfo.Fields("Month").Value & ""))
                            YEMonth = Month(CDate(GLInfoSet.Fields("YearEndDate").Value & ""))
                            If Year(CDate(GLInfoSet.Fields("YearEndDate").Value & "")) = Val(GraphInfo.Fields("Year").Value & "") Then
                                MonthNo = MonthNo + YEMonth
                            Else
                                MonthNo = MonthNo - YEMonth
                            End If

                            If MonthNo < 1 Then
                                MonthNo = MonthNo + 12
                            End If
                            If MonthNo > 12 Then MonthNo = MonthNo - 12

                            ' The column is counted from the year start. For example, with Y1start
                            ' April 2023, a June 2023 row gives 6-4+1=3, so AY(3). Months after the
                            ' year end, before the year is rolled over, give 13 or more and have no
                            ' column.
                            MonthNo = CInt(((Val(GraphInfo.Fields("Year").Value & "") * 12) + Val(GraphInfo.Fields("Month").Value & "")) - Y1start + 1)
                            ColName = "AY(" & Trim(CStr(MonthNo)) & ")"
                            ' The column is assigned, not added, so if two rows share a month the
                            ' later one wins.
                            If MonthNo <= 12 Then Glinfo.Fields(ColName).Value = Val(GraphInfo.Fields("Nett").Value & "")

                        End If

                        ' The twelve months before Y1start, April 2022 to March 2023 in the
                        ' example above, make up the last-year fields.
                        If YearMonth >= Y1start - 12 And YearMonth <= Y1start - 1 Then
                            Glinfo.Fields("PmtLY").Value = Val(Glinfo.Fields("PmtLY").Value & "") + Val(GraphInfo.Fields("Pmt").Value & "")
                            Glinfo.Fields("RecLY").Value = Val(Glinfo.Fields("RecLY").Value & "") + Val(GraphInfo.Fields("Rcpt").Value & "")
                            Glinfo.Fields("InvLY").Value = Val(Glinfo.Fields("InvLY").Value & "") + Val(GraphInfo.Fields("Inv").Value & "")
                            Glinfo.Fields("JnlLY").Value = Val(Glinfo.Fields("JnlLY").Value & "") + Val(GraphInfo.Fields("Jnl").Value & "")
                            Glinfo.Fields("NetLY").Value = Val(Glinfo.Fields("NetLY").Value & "") + Val(GraphInfo.Fields("Nett").Value & "")

                        End If


                        ' A balance-sheet account sums its balance over every row up to the
                        ' current period, not just this year. At the file-date month the row's
                        ' Balance is taken instead of its Nett, so Balance 5000 there and Nett 200
                        ' the next month give 5200.
                        If bsinfo = True And YearMonth <= MthEnd Then
                            If Year(GLFileDate) >= 2000 Then
                                If Val(GraphInfo.Fields("Year").Value & "") = Year(GLFileDate) And Val(GraphInfo.Fields("Month").Value & "") = Month(GLFileDate) Then
                                    Glinfo.Fields("BalYtd").Value = Val(Glinfo.Fields("BalYtd").Value & "") + Val(GraphInfo.Fields("Balance").Value & "")
                                Else
                                    Glinfo.Fields("BalYtd").Value = Val(Glinfo.Fields("BalYtd").Value & "") + Val(GraphInfo.Fields("Nett").Value & "")
                                End If
                            Else
                                Glinfo.Fields("BalYtd").Value = Val(Glinfo.Fields("BalYtd").Value & "") + Val(GraphInfo.Fields("Nett").Value & "")
                            End If

                        End If
                        ' An income or expense account sums only this year's movements, so its
                        ' balance restarts each year.
                        If bsinfo = False And YearMonth >= Y1start And YearMonth <= MthEnd Then
                            Glinfo.Fields("BalYtd").Value = Val(Glinfo.Fields("BalYtd").Value & "") + Val(GraphInfo.Fields("Nett").Value & "")
                        End If

                        ' Last year's balance follows the same rules but stops at the month before
                        ' Y1start.
                        If bsinfo = True And YearMonth <= Y1start - 1 Then
                            If Year(GLFileDate) >= 2000 Then
                                If Val(GraphInfo.Fields("Year").Value & "") = Year(GLFileDate) And Val(GraphInfo.Fields("Month").Value & "") = Month(GLFileDate) Then
                                    Glinfo.Fields("BalLY").Value = Val(Glinfo.Fields("BalLY").Value & "") + Val(GraphInfo.Fields("Balance").Value & "")
                                Else
                                    Glinfo.Fields("BalLY").Value = Val(Glinfo.Fields("BalLY").Value & "") + Val(GraphInfo.Fields("Nett").Value & "")
                                End If
                            Else
                                Glinfo.Fields("BalLY").Value = Val(Glinfo.Fields("BalLY").Value & "") + Val(GraphInfo.Fields("Nett").Value & "")
                            End If
                        End If
                        If bsinfo = False And YearMonth >= Y1start - 12 And YearMonth <= Y1start - 1 Then
                            Glinfo.Fields("BalLY").Value = Val(Glinfo.Fields("BalLY").Value & "") + Val(GraphInfo.Fields("Nett").Value & "")
                        End If

                        ' These are recalculated on every row, so only the values after the last
                        ' row stand. For a balance-sheet account with BalYtd 5200, NetYtd 700 and
                        ' NetLY 300, OBalYtd is 4500 and OBalLY 4200. With no monthly rows this
                        ' block never runs, and the balances keep their daily-adjusted values.
                        If bsinfo = False Then
                            Glinfo.Fields("BalMtd").Value = Val(Glinfo.Fields("NetMtd").Value & "")
                            Glinfo.Fields("OBalMtd").Value = 0
                            Glinfo.Fields("OBalYtd").Value = 0
                            Glinfo.Fields("OBalLY").Value = 0
                        Else
                            Glinfo.Fields("BalMtd").Value = Val(Glinfo.Fields("BalYtd").Value & "")
                            Glinfo.Fields("OBalMtd").Value = Val(Glinfo.Fields("BalYtd").Value & "") - Val(Glinfo.Fields("NetMtd").Value & "")
                            Glinfo.Fields("OBalYtd").Value = Val(Glinfo.Fields("BalYtd").Value & "") - Val(Glinfo.Fields("NetYtd").Value & "")
                            Glinfo.Fields("OBalLY").Value = Val(Glinfo.Fields("BalYtd").Value & "") - Val(Glinfo.Fields("NetYtd").Value & "") - Val(Glinfo.Fields("NetLY").Value & "")
                        End If

                        ' GLBal and PandLDebit run across all accounts processed. GLBal takes the
                        ' file-month Balance of balance-sheet accounts, adding assets and
                        ' subtracting liabilities and capital. PandLDebit takes Nett from every
                        ' other month up to the current period, adding income and subtracting
                        ' expenses. Type names here must match exactly, case included.
                        If YearMonth <= MthEnd Then
                            If Year(GLFileDate) >= 2000 Then
                                If Val(GraphInfo.Fields("Year").Value & "") = Year(GLFileDate) And Val(GraphInfo.Fields("Month").Value & "") = Month(GLFileDate) Then
                                    If bsinfo = True Then
                                        If Glinfo.Fields("Type").Value = "Current Assets" Or Glinfo.Fields("Type").Value = "Non Current Assets" Then
                                            GLBal = GLBal + Val(GraphInfo.Fields("Balance").Value & "")
                                        End If
                                        If Glinfo.Fields("Type").Value = "Current Liabilities" Or Glinfo.Fields("Type").Value = "Non Current Liabilities" Then
                                            GLBal = GLBal - Val(GraphInfo.Fields("Balance").Value & "")
                                        End If
                                        If Glinfo.Fields("Type").Value = "Capital & Reserves" Then
                                            GLBal = GLBal - Val(GraphInfo.Fields("Balance").Value & "")
                                        End If
                                    End If
                                Else
                                    If bsinfo = False Then
                                        If Glinfo.Fields("Type").Value = "Income" Then
                                            PandLDebit = PandLDebit + Val(GraphInfo.Fields("Nett").Value & "")
                                        End If
                                        If Glinfo.Fields("Type").Value = "Direct Expenses" Then
                                            PandLDebit = PandLDebit - Val(GraphInfo.Fields("Nett").Value & "")
                                        End If
                                        If Glinfo.Fields("Type").Value = "Overhead Expenses" Then
                                            PandLDebit = PandLDebit - Val(GraphInfo.Fields("Nett").Value & "")
                                        End If
                                    End If

                                End If

                            Else
                                ' Without a file date, every month up to the current period counts
                                ' towards PandLDebit.
                                If bsinfo = False Then
                                    If Glinfo.Fields("Type").Value = "Income" Then
                                        PandLDebit = PandLDebit + Val(GraphInfo.Fields("Nett").Value & "")
                                    End If
                                    If Glinfo.Fields("Type").Value = "Direct Expenses" Then
                                        PandLDebit = PandLDebit - Val(GraphInfo.Fields("Nett").Value & "")
                                    End If
                                    If Glinfo.Fields("Type").Value = "Overhead Expenses" Then
                                        PandLDebit = PandLDebit - Val(GraphInfo.Fields("Nett").Value & "")
                                    End If
                                End If

                            End If
                        End If


                        GraphInfo.MoveNext()
                    Loop
                End If
                GraphInfo.Close()
                GraphInfo = Nothing


                ' Amt gathers the daily adjustments with income reversed and expenses kept. The
                ' local BalYtd and BalLY gather income minus expenses, giving this year's and last
                ' year's profit for the control account.
                If Glinfo.Fields("Type").Value = "Income" Then
                    Amt = Amt - Debitmtd
                    BalYtd = BalYtd + Val(Glinfo.Fields("BalYtd").Value & "")
                    BalLY = BalLY + Val(Glinfo.Fields("BalLY").Value & "")
                End If
                If Glinfo.Fields("Type").Value = "Direct Expenses" Then
                    Amt = Amt + Debitmtd
                    BalYtd = BalYtd - Val(Glinfo.Fields("BalYtd").Value & "")
                    BalLY = BalLY - Val(Glinfo.Fields("BalLY").Value & "")
                End If
                If Glinfo.Fields("Type").Value = "Overhead Expenses" Then
                    Amt = Amt + Debitmtd
                    BalYtd = BalYtd - Val(Glinfo.Fields("BalYtd").Value & "")
                    BalLY = BalLY - Val(Glinfo.Fields("BalLY").Value & "")
                End If
                ' Only balance-sheet accounts get a flag. An asset is marked "S" when its balance
                ' fell against last year and "A" otherwise, while other balance-sheet types get
                ' "S" when it rose. BalYtd 800 against BalLY 1000 gives "S" for an asset and "A"
                ' for a liability, and no change gives an empty flag.
                Glinfo.Fields("Source").Value = ""
                If bsinfo = True Then
                    If Glinfo.Fields("Type").Value = "Current Assets" Or Glinfo.Fields("Type").Value = "Non Current Assets" Then
                        If Val(Glinfo.Fields("BalYtd").Value & "") - Val(Glinfo.Fields("BalLY").Value & "") < 0.0 Then
                            Glinfo.Fields("Source").Value = "S"
                        Else
                            Glinfo.Fields("Source").Value = "A"
                        End If
                    Else
                        If Val(Glinfo.Fields("BalYtd").Value & "") - Val(Glinfo.Fields("BalLY").Value & "") > 0.0 Then
                            Glinfo.Fields("Source").Value = "S"
                        Else
                            Glinfo.Fields("Source").Value = "A"
                        End If
                    End If
                    If Val(Glinfo.Fields("BalYtd").Value & "") - Val(Glinfo.Fields("BalLY").Value & "") = 0.0 Then
                        Glinfo.Fields("Source").Value = ""
                    End If
                End If

                ' CAY(i) runs from the opening year balance through AY(i): OBalYtd 4500 with AY(1)
                ' 100 and AY(2) 200 gives CAY(1) 4600 and CAY(2) 4800. Income and expense accounts
                ' have OBalYtd 0, so their CAY starts from zero.
                Dim CumYear As Double = Val(Glinfo.Fields("OBalYtd").Value & "")
                For Index As Integer = 1 To 12
                    CAName = "CAY(" & Trim(CStr(Index)) & ")" 'Cumulative Amount for Year
                    ColName = "AY(" & Trim(CStr(Index)) & ")"
                    CumYear = CumYear + Glinfo.Fields(ColName).Value
                    Glinfo.Fields(CAName).Value = CumYear
                Next
                ' Each account is saved before moving on. A failure throws and ends the run, and
                ' accounts saved earlier keep their new values.
                If UpdateRec(Glinfo) = False Then
                    Throw New Exception(errorMessage)
                End If


                Glinfo.MoveNext()
            Loop
            Glinfo.Close()
            Glinfo = Nothing

            ' Only a run for "ALL" with a ProfitCtrl code set updates the profit control account,
            ' since only then do the cross-account sums cover every account. A control code with
            ' no matching account throws.
            If GLCode = "ALL" And Trim(CStr(GLInfoSet.Fields("ProfitCtrl").Value & "")) > "" Then
                Sql = "Select * from GLedger where GLCode ='" & Replace(Trim(CStr(GLInfoSet.Fields("ProfitCtrl").Value & "")), "'", "''") & "'"
                Glinfo = Pbsdb.OpenRecordset(Sql)
                If Glinfo.RecordCount > 0 Then

                    If EditRec(Glinfo) = False Then
                        Throw New Exception(errorMessage)
                    End If

                    Glinfo.Fields("ProfitYtd").Value = BalYtd
                    Glinfo.Fields("ProfitLY").Value = BalLY

                    ' The flag uses the values the main loop stored for this account, before its
                    ' balances are overwritten below: "S" when balance plus profit grew over last
                    ' year, otherwise "A".
                    If Glinfo.Fields("BalYtd").Value + Glinfo.Fields("ProfitYtd").Value - (Glinfo.Fields("BalLY").Value + Glinfo.Fields("ProfitLY").Value) > 0 Then
                        Glinfo.Fields("Source").Value = "S"
                    Else
                        Glinfo.Fields("Source").Value = "A"
                    End If

                    ' A stored BalYtd of 0, with GLBal 1000, PandLDebit 3000, this year's profit
                    ' 500 and Amt 0, becomes 3500. BalLY also takes away last year's profit.
                    Glinfo.Fields("BalYtd").Value = Val(Glinfo.Fields("BalYtd").Value & "") + GLBal + PandLDebit - BalYtd - Amt
                    Glinfo.Fields("BalLY").Value = Val(Glinfo.Fields("BalLY").Value & "") + GLBal + PandLDebit - BalYtd - BalLY - Amt

                    If UpdateRec(Glinfo) = False Then
                        Throw New Exception(errorMessage)
                    End If
                Else
                    Throw New Exception("The Profit & Loss G/L Control Account is not valid. ")
                End If
                Glinfo.Close()
                Glinfo = Nothing
            End If

            ' CreateGLOBalances reports failure with the same leading "!" this method uses. It is
            ' turned into an exception so the caller gets the single error path below.
            If GLCode = "ALL" Or globyn Then
                Dim errtest As String = CreateGLOBalances(DBLocation, "", GLCode)
                If Mid(errtest, 1, 1) = "!" Then
                    Throw New Exception("CreateGLOBalances:" & errtest)
                End If
            End If
            Return "Success"
        Catch ex As Exception
            ' Errors are logged with the class and method name, open recordsets are closed, and
            ' the message is returned with a leading "!" rather than rethrown. Nothing here rolls
            ' back records already saved.
            PBS.LogError(Me.GetType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod.Name, ex.Message)
            closeRS(GraphInfo)
            closeRS(dailyinfo)
            closeRS(Glinfo)
            Return "!" & ex.Message
        End Try

    End Function


End Class
