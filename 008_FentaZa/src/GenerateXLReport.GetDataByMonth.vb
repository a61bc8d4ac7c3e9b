' Builds a month-by-month cross table from a grouped sales query. The caller's query is first run
' with an extra pbstrans.id = 'XTABLE' filter to get the report's column layout, and the positions
' of columns m1 to m24 and the total columns are found by name. The query is then rebuilt to
' return one value per key and calendar month for the current period, and those rows are folded
' into the layout table, with m1 as the report end month counting backwards. For "24 Month" and
' "Fin Ytd" the year before is queried too, filling m13 to m24 and the last-year totals, with rows
' matched by a temporary primary key. Progress events are raised throughout, and errors return as
' a "!" DataSetName.
Option Compare Text

Partial Public Class GenerateXLReport

    ''' <summary>
    ''' reportOptions is "value,range,type", for example "$ sales,24 Month,performance". SrchSQL
    ''' must contain " group by" after a where clause, " from ", a ",0 as" placeholder list, and the
    ''' start and end dates as the first two #-delimited values. The select list before ",0 as" must
    ''' hold exactly four fields, because the month and the sum then land in result columns 4 and 5.
    ''' </summary>
    Friend Function GetDataByMonth(ByVal SrchSQL As String, ByVal DBLocation As String, ByVal reportOptions As String, ByVal GroupBy1 As String, ByVal GroupBy2 As String, ByVal serverIP As String, Optional ByVal reportDate As String = "") As DataSet

        'GetDataByMonth
        Dim ValueToGet As String = reportOptions.Split(",")(0) 'Qty Sold, $ Sales or $ Profit
        ' With fewer than three comma parts, the index throws and the Catch returns the message.
        Dim DateRange As String = reportOptions.Split(",")(1)
        Dim ReportType As String = reportOptions.Split(",")(2)
        Dim dsGroup As New DataSet 'store data tables here
        Dim dsGroupMYC As New DataSet
        Dim dsGroupLY As New DataSet

        Dim GroupKey1 As Integer = 0 'col in the dt of GroupBy1
        Dim GroupKey2 As Integer = 0 'col in the dt of GroupBy2
        Dim ActionCode As Integer = 0 'hold col numb of code or actioncode
        Dim ColNumbData As Integer = 0 'hold col numb for qtysold or $sales 
        Dim CName As Integer = 0 'col in the dt 
        Dim CCode As Integer = 0 'col in the dt 
        Dim PName As Integer = 0 'col in the dt 
        Dim Mth1 As Integer = 0 'mth 1
        Dim Mth2 As Integer = 0 'mth 2
        Dim Mth3 As Integer = 0 'mth 3
        Dim Mth4 As Integer = 0 'mth 4
        Dim Mth5 As Integer = 0 'mth 5
        Dim Mth6 As Integer = 0 'mth 6
        Dim Mth7 As Integer = 0 'mth 7
        Dim Mth8 As Integer = 0 'mth 8
        Dim Mth9 As Integer = 0 'mth 9
        Dim Mth10 As Integer = 0 'mth 10
        Dim Mth11 As Integer = 0 'mth 11
        Dim Mth12 As Integer = 0 'mth 12
        Dim Mth13 As Integer = 0 'mth 13
        Dim Mth14 As Integer = 0 'mth 14
        Dim Mth15 As Integer = 0 'mth 15
        Dim Mth16 As Integer = 0 'mth 16
        Dim Mth17 As Integer = 0 'mth 17
        Dim Mth18 As Integer = 0 'mth 18
        Dim Mth19 As Integer = 0 'mth 19
        Dim Mth20 As Integer = 0 'mth 20
        Dim Mth21 As Integer = 0 'mth 21
        Dim Mth22 As Integer = 0 'mth 22
        Dim Mth23 As Integer = 0 'mth 23
        Dim Mth24 As Integer = 0 'mth 24
        ' For these total columns and for MthCol, index 0 means "not in the layout". Column 0
        ' holds a key field, so every check below uses > 0.
        Dim TotYtd As Integer = 0 'TotYtd
        Dim TotLy As Integer = 0 'TotLy
        Dim FinYtd As Integer = 0 'FinYtd
        Dim FinLy As Integer = 0 'FinLy
        Dim MTD As Integer = 0 'MTD
        Dim MTDLy As Integer = 0 'MTDLy
        Dim YTD As Integer = 0 'YTD
        Dim YTDLy As Integer = 0 'YTDLy

        Dim dx As String = ""
        Dim id As String = ""
        Dim dr As String = ""

        Dim RowCt As Integer = 0
        Dim counterrows As Integer = 0
        Dim counterNewinLY As Integer = 0
        Dim counterNewInYr As Integer = 0
        Dim RowCount As Integer = 0
        Dim ColNumb As Integer = 0
        Dim sqlTriangle As String = ""

        Dim sw, sw0, sw1, sw4 As Stopwatch
        sw = New Stopwatch()
        sw0 = New Stopwatch()
        sw1 = New Stopwatch()
        sw4 = New Stopwatch()

        ' sw measures the whole run, and its elapsed time goes into each progress event.
        sw.Start()

        Try
            Args.Data = ""
            Args.DataFunction = "Creating Report Rows..."
            Args.DataDuration = sw.ElapsedMilliseconds
            Args.DataSuccess = True
            Args.FormName = ""
            RaiseEvent Report_Progress("FentaZa", Args)

            Dim IndxGroupBy As Integer = InStr(SrchSQL, " group by", CompareMethod.Text)
            If IndxGroupBy > 0 Then
                ' Inserts the filter just before " group by". For example, "... where X group by
                ' a" becomes "... where X and pbstrans.id = 'XTABLE' group by a".
                sqlTriangle = Mid(SrchSQL, 1, IndxGroupBy - 1) & " and pbstrans.id = 'XTABLE'" & Mid(SrchSQL, IndxGroupBy, Len(SrchSQL) - IndxGroupBy + 1)
            Else
                Throw New Exception("Report must be grouped...")
            End If

            If serverIP = "" Then 'running locally
                dsGroup = NetObj.GetPBSData(sqlTriangle, "stktrans", DBLocation, "pbs.mdb", 0, False, "", "", False, "")
            Else 'running on the server
                sqlTriangle = sqlTriangle.Replace("<", "`").Replace("&", "^") 'KEEP!: have to convert since < & mess up sql syntax while transfering to the server

                Dim stSQL As String = "f=getpbsdatadx&sql=" & sqlTriangle & "&lcn=" & DBLocation & "&db=pbs.mdb&maxrec=&typData=true&serverIP=&pagefield=&ownerlock=false"
                dsGroup = NetObj.GetServerData(serverIP, stSQL)
            End If
            If Mid(dsGroup.DataSetName, 1, 1) = "!" Then
                Throw New Exception(dsGroup.DataSetName)
            End If

            'Break out the Datatable out from the DataSet
            Dim triangleHdrs As DataTable = dsGroup.Tables(0)

            'Get the column index for n values to locate.
            Dim ColIndx As Integer = 0
            ' Holds the positions of m1 to m24 at indexes 1 to 24. Index 0 is never set.
            Dim MthCol(24) As Integer 'col in the dt for each month

            For ColNumb = 0 To triangleHdrs.Columns.Count - 1
                ' Column names are lowercased before matching. Under Option Compare Text the tests
                ' against GroupBy1, GroupBy2 and ValueToGet ignore case.
                Dim ColName As String = LCase(triangleHdrs.Columns(ColNumb).ColumnName)
                If ColName = GroupBy1 Then GroupKey1 = ColIndx
                If ColName = GroupBy2 Then GroupKey2 = ColIndx
                If ColName = ValueToGet Then ColNumbData = ColIndx
                If ColName = "name" Then CName = ColIndx

                If ColName = "m1" Then MthCol(1) = ColIndx
                If ColName = "m2" Then MthCol(2) = ColIndx
                If ColName = "m3" Then MthCol(3) = ColIndx
                If ColName = "m4" Then MthCol(4) = ColIndx
                If ColName = "m5" Then MthCol(5) = ColIndx
                If ColName = "m6" Then MthCol(6) = ColIndx
                If ColName = "m7" Then MthCol(7) = ColIndx
                If ColName = "m8" Then MthCol(8) = ColIndx
                If ColName = "m9" Then MthCol(9) = ColIndx
                If ColName = "m10" Then MthCol(10) = ColIndx
                If ColName = "m11" Then MthCol(11) = ColIndx
                If ColName = "m12" Then MthCol(12) = ColIndx
                If ColName = "m13" Then MthCol(13) = ColIndx
                If ColName = "m14" Then MthCol(14) = ColIndx
                If ColName = "m15" Then MthCol(15) = ColIndx
                If ColName = "m16" Then MthCol(16) = ColIndx
                If ColName = "m17" Then MthCol(17) = ColIndx
                If ColName = "m18" Then MthCol(18) = ColIndx
                If ColName = "m19" Then MthCol(19) = ColIndx
                If ColName = "m20" Then MthCol(20) = ColIndx
                If ColName = "m21" Then MthCol(21) = ColIndx
                If ColName = "m22" Then MthCol(22) = ColIndx
                If ColName = "m23" Then MthCol(23) = ColIndx
                If ColName = "m24" Then MthCol(24) = ColIndx
                If ColName = "totytd" Then TotYtd = ColIndx
                If ColName = "totly" Then TotLy = ColIndx
                If ColName = "finytd" Then FinYtd = ColIndx
                If ColName = "finly" Then FinLy = ColIndx
                If ColName = "mtd" Then MTD = ColIndx
                If ColName = "mtdly" Then MTDLy = ColIndx
                If ColName = "ytd" Then YTD = ColIndx
                If ColName = "ytdly" Then YTDLy = ColIndx

                ColIndx = ColIndx + 1

            Next

            'Get the dates from the sql 
            Dim dt As String = SrchSQL.Split("#")(1)
            ' For "... >= #A# and ... <= #B# ...", Split("#") puts A at index 1 and B at index 3.
            ' The original texts dt and dd are kept so they can be replaced in the rebuilt query.
            Dim dm As Date = CDate(dt)

            Dim dd As String = SrchSQL.Split("#")(3)
            Dim de As Date = CDate(dd)
            ' A parseable reportDate overrides the query's end date.
            If IsDate(reportDate) Then de = CDate(reportDate)

            'for 24 months the current year starts 11 months before the end date
            If DateRange = "24 Month" Then
                ' Starts 11 months before the end, so the current period covers 12 months
                ' including the end month. An end in month 5 starts in month 6 of the year before.
                dm = DateAdd(DateInterval.Month, -11, de)
            End If

            If DateRange = "Fin Ytd" Then
                dm = DateAdd(DateInterval.Year, 1, dm)
            End If

            ' The "01" is copied literally, so the start is always the first of its month.
            Dim dsDate As String = dm.ToString("01/MMM/yyyy")
            Dim deDate As String = de.ToString("dd/MMM/yyyy")

            'Get the sql fm clause
            Dim Indx As Integer = InStr(SrchSQL, " from ", CompareMethod.Text)
            ' sqlFrom runs from " from " to the end, keeping the where, group by and any order by
            ' clauses.
            Dim sqlFrom As String = Mid(SrchSQL, Indx, Len(SrchSQL) - Indx + 1)

            'Get the select part up to the placeholder columns
            Dim IndxZero As Integer = InStr(SrchSQL, ",0 as", CompareMethod.Text)
            ' If ",0 as" is missing, IndxZero is 0, Mid receives a negative length and throws.
            Dim sqlSelect As String = Mid(SrchSQL, 1, IndxZero - 1)

            Dim sqlSum As String = ",sum(stktrans.supp) as stktranssupp "
            If LCase(ValueToGet) = "qty sold" Then sqlSum = ",sum(stktrans.supp) as stktranssupp "
            If LCase(ValueToGet) = "$ sales" Then sqlSum = ",sum(stktrans.pretaxprice * stktrans.supp) as stktransnett "
            If LCase(ValueToGet) = "$ profit" Then sqlSum = ",sum(stktrans.profit) as stktransprofit "

            ' Appends the month to the group by, placing it before any order by. For example,
            ' "group by a,b order by c" becomes "group by a,b, Month(pbstrans.duedate) order by c,
            ' Month(pbstrans.duedate)".
            sqlTriangle = sqlSelect & ",month(pbstrans.duedate) as trnmonth" & sqlSum & sqlFrom
            If InStr(LCase(sqlTriangle), "order by", CompareMethod.Text) > 0 Then
                sqlTriangle = Microsoft.VisualBasic.Strings.Replace(sqlTriangle, "order by", ", Month(pbstrans.duedate) order by", 1, -1, CompareMethod.Text) & ", Month(pbstrans.duedate)"
            Else
                sqlTriangle = sqlTriangle & ", Month(pbstrans.duedate)"
            End If

            Args.Data = ""
            Args.DataFunction = "Generating YTD Months ..."
            Args.DataDuration = sw.ElapsedMilliseconds
            Args.DataSuccess = True
            Args.FormName = ""
            RaiseEvent Report_Progress("FentaZa", Args)

            '***** HERE gets the data from DB for the Months from startdate to enddate ******
            Dim sqlMYC As String = sqlTriangle.Replace(dt, dsDate).Replace(dd, deDate)
            If serverIP = "" Then 'running locally
                dsGroupMYC = NetObj.GetPBSData(sqlMYC, "stktrans", DBLocation, "pbs.mdb", 0, False, "", "", False, "")
            Else 'running on the server
                sqlMYC = sqlMYC.Replace("<", "`").Replace("&", "^") 'KEEP!: have to convert since < & mess up sql syntax while transfering to the server

                Dim stSQLMYC As String = "f=getpbsdatadx&sql=" & sqlMYC & "&lcn=" & DBLocation & "&db=pbs.mdb&maxrec=&typData=true&serverIP=&pagefield=&ownerlock=false"
                dsGroupMYC = NetObj.GetServerData(serverIP, stSQLMYC)
            End If
            If Mid(dsGroupMYC.DataSetName, 1, 1) = "!" Then
                Throw New Exception(dsGroupMYC.DataSetName)
            End If

            Dim dtGroupMYC As DataTable = dsGroupMYC.Tables(0)
            sw0.Stop()

            Dim MonthEnd As Integer = Month(de) 'month of the report end date
            Dim colnumber As Integer = 0
            Dim MonthNo As Integer = 0
            Dim ColValue As Double = 0

            sw1.Start()

            For RowCount = 0 To dtGroupMYC.Rows.Count - 1

                ' Row 0 also triggers an update, so the first progress event comes at once.
                If RowCount Mod 1000 = 0 Then 'update every nth rec
                    Args.Data = ""
                    Args.DataFunction = "Generating YTD Months:" & Str(RowCount)
                    Args.DataDuration = sw.ElapsedMilliseconds
                    Args.DataSuccess = True
                    Args.FormName = ""
                    RaiseEvent Report_Progress("FentaZa", Args)
                End If

                Dim rowMYC As DataRow = dtGroupMYC.Rows(RowCount)

                counterrows += 1

                Dim clonerow As DataRow = triangleHdrs.NewRow
                'add a new row when the code changes, else just update the last row
                If UCase(Trim(rowMYC(0) & "")) <> dx Or UCase(Trim(rowMYC(2) & "")) <> id Then
                    clonerow(0) = UCase(Trim(rowMYC(0) & ""))
                    clonerow(1) = UCase(Trim(rowMYC(1) & ""))
                    clonerow(2) = UCase(Trim(rowMYC(2) & ""))
                    clonerow(3) = UCase(Trim(rowMYC(3) & ""))

                    triangleHdrs.Rows.Add(clonerow)
                    RowCt += 1

                    dx = CStr(clonerow(0))
                    id = CStr(clonerow(2))
                End If

                ' RowCt - 1 points at the last added row, which holds only while the layout query
                ' added no rows of its own.
                clonerow = triangleHdrs.Rows(RowCt - 1)

                MonthNo = CInt(Val(rowMYC(4) & ""))
                ColValue = Val(rowMYC(5) & "")

                'Update "months": the report end month is column 1
                colnumber = MonthEnd + 1 - MonthNo
                ' Counts back from the end month. With end month 3, month 3 goes to column 1,
                ' month 1 to column 3, and month 12 gives -8, so column 4.
                If colnumber < 1 Then colnumber = colnumber + 12 'for mths billed in prev yr

                ' Val of the empty text of a null cell is 0, so each cell starts from zero.
                If MthCol(colnumber) > 0 Then clonerow(MthCol(colnumber)) = Val(clonerow(MthCol(colnumber)) & "") + ColValue

                If TotYtd > 0 Then clonerow(TotYtd) = Val(clonerow(TotYtd) & "") + ColValue

                'financial year starts in July
                If FinYtd > 0 Then
                    ' The financial year runs July to June. With end month 9, months 7 to 9 count.
                    ' With end month 3, months 1 to 3 and 7 to 12 count.
                    If MonthEnd >= 7 And (MonthNo >= 7 And MonthNo <= MonthEnd) Then clonerow(FinYtd) = Val(clonerow(FinYtd) & "") + ColValue
                    If MonthEnd <= 6 And ((MonthNo >= 1 And MonthNo <= MonthEnd) Or (MonthNo >= 7 And MonthNo <= 12)) Then clonerow(FinYtd) = Val(clonerow(FinYtd) & "") + ColValue
                End If

                ' Only the month number is compared with the end date's month.
                If MTD > 0 AndAlso Val(rowMYC(4) & "") = Month(de) Then clonerow(MTD) = Val(clonerow(MTD) & "") + ColValue

                If YTD > 0 Then clonerow(YTD) = Val(clonerow(YTD) & "") + ColValue

            Next

            ' The key on columns 0 and 2 lets the last-year loop find rows with Rows.Find.
            ' Duplicate keys make this line throw, and it also marks both columns as not null.
            triangleHdrs.PrimaryKey = {triangleHdrs.Columns(0), triangleHdrs.Columns(2)}

            sw1.Stop()

            '----------------------------------------------------------------------
            'Next code gets the totals for the LY based on the sql for this yr results
            '----------------------------------------------------------------------
            If DateRange = "24 Month" Or DateRange = "Fin Ytd" Then
                Dim setStartDateMYC As Date = Nothing
                Dim setEndDateMYC As Date = Nothing
                If DateRange = "24 Month" Then
                    ' With an end in month 5 of year Y, the range runs from the first of month 6
                    ' of year Y-2 to month 5 of year Y-1.
                    setStartDateMYC = DateAdd(DateInterval.Month, -23, de)
                    setEndDateMYC = DateAdd(DateInterval.Month, -12, de)
                End If
                If DateRange = "Fin Ytd" Then
                    ' The same financial range, one year earlier.
                    setStartDateMYC = DateAdd(DateInterval.Month, -12, dm)
                    setEndDateMYC = DateAdd(DateInterval.Month, -12, de)
                End If
                Dim dsDateLYS As String = setStartDateMYC.ToString("01/MMM/yyyy")
                Dim deDateLYS As String = setEndDateMYC.ToString("dd/MMM/yyyy")

                'Loop the LY dataset table, get each of the codes & amount and add to the main dataset ty codes

                Args.Data = ""
                Args.DataFunction = "Generating LY Months ..."
                Args.DataDuration = sw.ElapsedMilliseconds
                Args.DataSuccess = True
                Args.FormName = ""
                RaiseEvent Report_Progress("FentaZa", Args)

                Dim sqlSearchMCY_LY As String = sqlTriangle.Replace(dt, dsDateLYS).Replace(dd, deDateLYS)
                If serverIP = "" Then 'running locally
                    dsGroupLY = NetObj.GetPBSData(sqlSearchMCY_LY, "stktrans", DBLocation, "pbs.mdb", 0, False, "", "", False, "")
                Else 'running on the server
                    sqlSearchMCY_LY = sqlSearchMCY_LY.Replace("<", "`").Replace("&", "^") 'KEEP!: have to convert since < & mess up sql syntax while transfering to the server
                    Dim stSQL_LY As String = "f=getpbsdatadx&sql=" & sqlSearchMCY_LY & "&lcn=" & DBLocation & "&db=pbs.mdb&maxrec=&typData=true&serverIP=&pagefield=&ownerlock=false"
                    dsGroupLY = NetObj.GetServerData(serverIP, stSQL_LY)
                End If
                If Mid(dsGroupLY.DataSetName, 1, 1) = "!" Then
                    Throw New Exception(dsGroupLY.DataSetName)
                End If

                Dim dtGroupLY As DataTable = dsGroupLY.Tables(0)

                dx = ""
                id = ""
                ' Key values in the same order as the primary key columns: column 0, then column
                ' 2.
                Dim initval As Object() = New Object(1) {}

                sw4.Start()

                For RowCount = 0 To dtGroupLY.Rows.Count - 1

                    If RowCount Mod 1000 = 0 Then 'update every nth rec
                        Args.Data = ""
                        Args.DataFunction = "Generating LY Months:" & Str(RowCount)
                        Args.DataDuration = sw.ElapsedMilliseconds
                        Args.DataSuccess = True
                        Args.FormName = ""
                        RaiseEvent Report_Progress("FentaZa", Args)
                    End If

                    Dim rowLY As DataRow = dtGroupLY.Rows(RowCount)

                    counterNewinLY = counterNewinLY + 1

                    initval(0) = UCase(Trim(rowLY(0) & ""))
                    initval(1) = UCase(Trim(rowLY(2) & ""))

                    Dim clonerow As DataRow
                    ' Keys found only last year get a new row, with only last-year figures.
                    Dim findPK As DataRow = triangleHdrs.Rows.Find(initval)

                    If findPK Is Nothing Then 'key not found
                        clonerow = triangleHdrs.NewRow()

                        clonerow(0) = UCase(Trim(rowLY(0) & ""))
                        clonerow(1) = UCase(Trim(rowLY(1) & ""))
                        clonerow(2) = UCase(Trim(rowLY(2) & ""))
                        clonerow(3) = UCase(Trim(rowLY(3) & ""))

                        triangleHdrs.Rows.Add(clonerow)
                        counterNewInYr = counterNewInYr + 1
                    Else
                        clonerow = findPK
                    End If

                    MonthNo = CInt(Val(rowLY(4) & ""))
                    ColValue = Val(rowLY(5) & "")

                    colnumber = MonthEnd + 1 - MonthNo
                    If colnumber < 1 Then colnumber = colnumber + 12 'for mths billed in prev yr

                    ' With end month 3, a last-year month 1 maps to column 3 and then to 15, so it
                    ' goes to m15.
                    colnumber = colnumber + 12 'prev year figures go after the columns of this year

                    If MthCol(colnumber) > 0 Then clonerow(MthCol(colnumber)) = Val(clonerow(MthCol(colnumber)) & "") + ColValue

                    If TotLy > 0 Then clonerow(TotLy) = Val(clonerow(TotLy) & "") + ColValue

                    If FinLy > 0 Then
                        If MonthEnd >= 7 And (MonthNo >= 7 And MonthNo <= MonthEnd) Then clonerow(FinLy) = Val(clonerow(FinLy) & "") + ColValue
                        If MonthEnd <= 6 And ((MonthNo >= 1 And MonthNo <= MonthEnd) Or (MonthNo >= 7 And MonthNo <= 12)) Then clonerow(FinLy) = Val(clonerow(FinLy) & "") + ColValue
                    End If

                    If MTDLy > 0 AndAlso Val(rowLY(4) & "") = Month(de) Then clonerow(MTDLy) = Val(clonerow(MTDLy) & "") + ColValue

                    If YTDLy > 0 Then clonerow(YTDLy) = Val(clonerow(YTDLy) & "") + ColValue

                Next
            End If

            sw4.Stop()

            ' Removing the key does not restore AllowDBNull, so both columns are reset by hand.
            triangleHdrs.PrimaryKey = Nothing
            triangleHdrs.Columns(0).AllowDBNull = True
            triangleHdrs.Columns(2).AllowDBNull = True

            sw.Stop()

            Dim dsAllData As New DataSet
            ' The "performance" type sorts by customercustcode, then totytd descending. The Sort
            ' throws if either column is absent. Every other type returns an unsorted copy.
            If LCase(ReportType) = "performance" Then
                Dim dv As New DataView
                dv = triangleHdrs.DefaultView
                dv.Sort = "customercustcode, totytd desc"
                dsAllData.Tables.Add(dv.ToTable())
            Else
                dsAllData.Tables.Add(triangleHdrs.Copy())
            End If

            Return dsAllData

        Catch ex As Exception
            Dim msg As String = ex.Message
            ' The message is cut to 250 characters and returned on dsGroup behind a "!".
            dsGroup.DataSetName = "!" & Mid(msg, 1, 250)
            Return dsGroup
        End Try

    End Function
End Class
