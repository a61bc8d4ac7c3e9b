' Prepares date-based report data. infoMonthHeaders labels twelve month columns that end at the
' report date. calcSpecificDateRange reads the report date and year-end month from the info table,
' then adds each row's source value into its calc_ columns when the row's duedate falls in this or
' last year's day, week, month or financial-year window. isFYMth, isFinYear and isPriorFinYear
' test whether a month lies in a financial-year span, and the last two read the year-end month
' from the class-level dsRpt. Option Compare Text makes the file's string comparisons, such as
' "ty" and "wtd", case-insensitive.
Option Compare Text
Imports System.Net.Http
Imports System.Web.HttpContext
Imports PeachOnline, PeachOnlineServer
Imports GemBox.Spreadsheet
Imports System.Data.SqlClient
Partial Public Class GenerateReport

    ''' <summary>
    ''' Blanks the twelve headings in the first info row, then writes abbreviated month names
    ''' oldest-first, so m(12) is the report month and m(1) is eleven months earlier. With pbsdate
    ''' in March, m(12) is "Mar" and m(1) is "Apr". The date comes from row 0 only, so every row
    ''' gets the same headings, and an empty info table throws.
    ''' </summary>
    Function infoMonthHeaders(ByVal dsRpt As DataSet) As DataSet
        dsRpt.Tables("info").Rows(0)("m(1)") = ""
        dsRpt.Tables("info").Rows(0)("m(2)") = ""
        dsRpt.Tables("info").Rows(0)("m(3)") = ""
        dsRpt.Tables("info").Rows(0)("m(4)") = ""
        dsRpt.Tables("info").Rows(0)("m(5)") = ""
        dsRpt.Tables("info").Rows(0)("m(6)") = ""
        dsRpt.Tables("info").Rows(0)("m(7)") = ""
        dsRpt.Tables("info").Rows(0)("m(8)") = ""
        dsRpt.Tables("info").Rows(0)("m(9)") = ""
        dsRpt.Tables("info").Rows(0)("m(10)") = ""
        dsRpt.Tables("info").Rows(0)("m(11)") = ""
        dsRpt.Tables("info").Rows(0)("m(12)") = ""
        ' pbsdate is formatted to text and converted back to a Date, so the conversion depends on
        ' the current culture reading that text.
        Dim dFrom As Date = Format(dsRpt.Tables("info").Rows(0)("pbsdate"), "dd/MMM/yyyy")
        For Each r As DataRow In dsRpt.Tables("info").Rows
            r("m(12)") = MonthName(Month(dFrom), True)
            r("m(11)") = MonthName(Month(DateAdd(DateInterval.Month, -1, dFrom)), True)
            r("m(10)") = MonthName(Month(DateAdd(DateInterval.Month, -2, dFrom)), True)
            r("m(9)") = MonthName(Month(DateAdd(DateInterval.Month, -3, dFrom)), True)
            r("m(8)") = MonthName(Month(DateAdd(DateInterval.Month, -4, dFrom)), True)
            r("m(7)") = MonthName(Month(DateAdd(DateInterval.Month, -5, dFrom)), True)
            r("m(6)") = MonthName(Month(DateAdd(DateInterval.Month, -6, dFrom)), True)
            r("m(5)") = MonthName(Month(DateAdd(DateInterval.Month, -7, dFrom)), True)
            r("m(4)") = MonthName(Month(DateAdd(DateInterval.Month, -8, dFrom)), True)
            r("m(3)") = MonthName(Month(DateAdd(DateInterval.Month, -9, dFrom)), True)
            r("m(2)") = MonthName(Month(DateAdd(DateInterval.Month, -10, dFrom)), True)
            r("m(1)") = MonthName(Month(DateAdd(DateInterval.Month, -11, dFrom)), True)
        Next
        Return dsRpt
    End Function
    ''' <summary>
    ''' Each qualifying row adds its own source value to its calc column, so any total across rows
    ''' is not formed here. Columns without a matching source column, and tables without duedate,
    ''' are left untouched.
    ''' </summary>
    Function calcSpecificDateRange(ByVal dt As DataTable, ByVal DBLocation As String) As DataTable
        Try
            Dim dInfo As DataTable = NetObj.GetPBSData("select pbsdate, YearEndMth from info", "info", DBLocation, "", 0, False, "", "", False, "").Tables(0)
            ' check various periods for today's date in financial year, init variabes for various date ranget
            ' today, week to date, month to date, year to date, full year to date and also last years td, mtd, wtd, ytd etc
            ' get current financial year first month - say Jul
            Dim dThisDueDate As Date = Trim(dInfo.Rows(0)("Pbsdate") & "")
            ' Val of an empty value gives 0, which makes the financial year start in January.
            Dim intFYTMth As Integer = Val(dInfo.Rows(0)("YearEndMth") & "")
            Dim intFYFMth As Integer = intFYTMth + 1
            If intFYFMth = 13 Then intFYFMth = 1
            Dim wtdFD, wtdLD, mtdFD, mtdLD, ytdFD, ytdLD As Date
            ' DayOfWeek counts Sunday as 0, so (day + 6) Mod 7 is the number of days since Monday.
            ' A Wednesday steps back 2 days and a Sunday steps back 6, so the week runs Monday to
            ' Sunday.
            wtdFD = DateAdd(DateInterval.Day, -((Val(dThisDueDate.DayOfWeek) + 6) Mod 7), dThisDueDate)
            wtdLD = DateAdd(DateInterval.Day, 6, wtdFD)
            ' The month start is built as day-first text "01/m/yyyy" and depends on the culture
            ' parsing it that way.
            mtdFD = "01/" & Month(dThisDueDate) & "/" & Year(dThisDueDate)
            mtdLD = DateAdd(DateInterval.Month, 1, mtdFD)
            mtdLD = DateAdd(DateInterval.Day, -1, mtdLD)
            ' The financial year starts the month after YearEndMth, in the prior calendar year when
            ' the report month is before that month.
            ' With YearEndMth 6 and a date in March 2024, it runs from 01/07/2023 to 30/06/2024.
            ytdFD = "01/" & intFYFMth & "/" & (Year(dThisDueDate) - If(Month(dThisDueDate) >= intFYFMth, 0, 1))
            ' Adding a year and then taking a day off makes this the last day of the whole
            ' financial year, not the report date.
            ytdLD = DateAdd(DateInterval.Year, 1, ytdFD)
            ytdLD = DateAdd(DateInterval.Day, -1, ytdLD)

            ' ytd last year
            Dim dLastDueDate As Date = DateAdd(DateInterval.Year, -1, dThisDueDate)
            Dim lwtdFD, lwtdLD, lmtdFD, lmtdLD, lytdFD, lytdLD As Date
            ' These keep the same calendar dates a year back, so last year's week need not start
            ' on a Monday.
            lwtdFD = DateAdd(DateInterval.Year, -1, wtdFD)
            lwtdLD = DateAdd(DateInterval.Year, -1, wtdLD)
            lmtdFD = DateAdd(DateInterval.Year, -1, mtdFD)
            ' The month end is recomputed from last year's first day instead of shifting mtdLD.
            ' This way February 2024 gives 28/02/2023 rather than a shifted 29th.
            lmtdLD = DateAdd(DateInterval.Day, -1, DateAdd(DateInterval.Month, 1, lmtdFD))
            lytdFD = DateAdd(DateInterval.Year, -1, ytdFD)
            ' Last year's financial year ends the day before this one starts, so the two windows
            ' meet without overlap.
            lytdLD = DateAdd(DateInterval.Day, -1, ytdFD)

            For Each r As DataRow In dt.Rows
                For Each c As DataColumn In dt.Columns
                    ' Column names follow calc_<source>_<today|wtd|mtd|ytd>_<ty|ly>. A name with
                    ' fewer parts throws, and the catch passes the error on to the caller.
                    If Mid(LCase(c.ColumnName), 1, 5) = "calc_" Then
                        Dim sCols As String() = c.ColumnName.Split("_")
                        Dim sSrcCol = sCols(1), sRangeSel = sCols(2) ' eg, usage_sumwtd
                        Dim sRangeType As String = sCols(3)
                        If dt.Columns.Contains(sSrcCol) And dt.Columns.Contains("duedate") Then
                            If sRangeType = "ty" Then
                                ' Equality on duedate matches only when its time part equals
                                ' pbsdate's as well.
                                If sRangeSel = "today" AndAlso r("duedate") = dThisDueDate Then
                                    r(c) = Val(r(c)) + Val(r(sSrcCol))
                                End If
                                If sRangeSel = "wtd" AndAlso (r("duedate") >= wtdFD And r("duedate") <= wtdLD) Then
                                    r(c) = Val(r(c)) + Val(r(sSrcCol))
                                End If
                                If sRangeSel = "mtd" AndAlso (r("duedate") >= mtdFD And r("duedate") <= mtdLD) Then
                                    r(c) = Val(r(c)) + Val(r(sSrcCol))
                                End If
                                If sRangeSel = "ytd" Then
                                    If r("duedate") >= ytdFD And r("duedate") <= ytdLD Then
                                        r(c) = Val(r(c)) + Val(r(sSrcCol))
                                    End If
                                End If
                            ElseIf sRangeType = "ly" Then
                                ' last year
                                If sRangeSel = "today" AndAlso r("duedate") = dLastDueDate Then
                                    r(c) = Val(r(c)) + Val(r(sSrcCol))
                                End If
                                If sRangeSel = "wtd" AndAlso (r("duedate") >= lwtdFD And r("duedate") <= lwtdLD) Then
                                    r(c) = Val(r(c)) + Val(r(sSrcCol))
                                End If
                                If sRangeSel = "mtd" AndAlso (r("duedate") >= lmtdFD And r("duedate") <= lmtdLD) Then
                                    r(c) = Val(r(c)) + Val(r(sSrcCol))
                                End If
                                If sRangeSel = "ytd" AndAlso (r("duedate") >= lytdFD And r("duedate") <= lytdLD) Then
                                    r(c) = Val(r(c)) + Val(r(sSrcCol))
                                End If
                            End If
                        End If
                    End If
                Next

            Next
            Return dt
        Catch ex As Exception
            Throw
        End Try

    End Function

    ''' <summary>
    ''' And binds tighter than Or, so the second test reads (TM 7 to 12) Or (TM 1 to CM). Months 7
    ''' onward count as the start of the span. With CM 3, months 7 to 12 and 1 to 3 are true. With
    ''' CM 9, only 7 to 9 are true.
    ''' </summary>
    Function isFYMth(ByVal CM As Integer, ByVal TM As Integer) As Boolean
        If CM > 6 Then
            If TM > 6 And TM <= CM Then Return True
        Else
            If TM > 6 And TM <= 12 Or TM >= 1 And TM <= CM Then Return True
        End If
        Return False
    End Function

    Function isFinYear(ByVal mth As Integer, ByVal yr As Integer, ByVal rptdate As Date) As Boolean
        Dim intFYEndMth As Integer = 7
        ' Despite its name, intFYEndMth holds the first month of the financial year. It defaults
        ' to July when the info table is absent, and YearEndMth 12 gives 13, which the month
        ' arithmetic below treats as January of the next year.
        If dsRpt.Tables.Contains("info") Then intFYEndMth = Val(dsRpt.Tables("info").Rows(0)("YearEndMth") & "") + 1
        If intFYEndMth = 0 Then intFYEndMth = 7
        Dim EndFYMth As Integer = intFYEndMth - 1
        If EndFYMth = 0 Then EndFYMth = 12
        Dim tmpYr As Integer
        Dim yrmth As Integer = Month(rptdate)
        Dim teryr As Integer = Year(rptdate)
        If yrmth > EndFYMth Then
            tmpYr = teryr
        Else
            tmpYr = teryr - 1
        End If

        ' Months are flattened to year*12+month so spans across a year end compare as integers.
        ' With YearEndMth 6 and a report date of March 2024, StartAY is 2023*12+7 and AY is
        ' 2024*12+3, so July 2023 to March 2024 is true.
        Dim AY As Integer = (teryr * 12) + yrmth
        Dim StartAY As Integer = (tmpYr * 12) + intFYEndMth
        Dim termAY As Integer = (yr * 12) + mth
        If termAY >= StartAY And termAY <= AY Then Return True

        Return False
    End Function

    Function isPriorFinYear(ByVal mth As Integer, ByVal yr As Integer, ByVal rptdate As Date) As Boolean
        Dim intFYEndMth As Integer = 7
        If dsRpt.Tables.Contains("info") Then intFYEndMth = Val(dsRpt.Tables("info").Rows(0)("YearEndMth") & "") + 1
        If intFYEndMth = 0 Then intFYEndMth = 7
        Dim EndFYMth As Integer = intFYEndMth - 1
        If EndFYMth = 0 Then EndFYMth = 12
        Dim tmpYr As Integer
        Dim yrmth As Integer = Month(rptdate)
        Dim teryr As Integer = Year(rptdate)
        ' Same window as isFinYear, moved back one year. The start goes a year earlier and the end
        ' is AY-12, so March 2024 tests July 2022 to March 2023.
        If yrmth > EndFYMth Then
            tmpYr = teryr - 1
        Else
            tmpYr = teryr - 2
        End If

        Dim AY As Integer = (teryr * 12) + yrmth
        Dim StartAY As Integer = (tmpYr * 12) + intFYEndMth
        Dim termAY As Integer = (yr * 12) + mth
        If termAY >= StartAY And termAY <= (AY - 12) Then Return True

        Return False
    End Function

    Function alphaX(ByVal s As String) As String
        Dim str As String = ""
        For i As Integer = 1 To Len(s) Step 2
            ' Each two-character group, with "1" prefixed, is read as a number less 70, so "05"
            ' gives 105 - 70 = 35 before Chr. A trailing single character forms its own group.
            Dim ch As Integer = Val("1" & Mid(s, i, 2)) - 70
            str &= Chr(ch)
        Next
        Return str
    End Function

End Class
