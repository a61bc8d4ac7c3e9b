' Builds per-customer sales statistics in an Access database through DAO, in two stages.
' GenerateCustomerGraphs totals posted transactions into one CustGrph row per customer, year and
' month for the 24 months ending at the stored PbsDate. GenerateCustomerStatistics then reads
' those monthly rows to fill each Customer record's month, financial-year-to-date, last-year,
' average and profit-percent fields, and can run the graph rebuild first. Both work through
' customer codes in batches of maxRecords and return the code to resume from, an empty string when
' done, or a message starting with "!" on error.
Imports System.IO
Imports Microsoft.Office.Interop.Access
Imports Microsoft.Office.Interop.Access.Dao
Imports System.Data.OleDb
Imports System.Data.SqlClient


Partial Public Class GenerateStatistics
    ''' <summary>
    ''' One DAO engine per instance, used by both Generate methods to open pbs.mdb with the shared
    ''' password.
    ''' </summary>
    Dim dbEngine As Dao.DBEngine = New Dao.DBEngine
    Dim strSQL As String = ""

    ''' <summary>
    ''' Caches the Access version for strCompare; 0 means not yet checked, and accessVersion never
    ''' returns 0, so the check runs once per instance.
    ''' </summary>
    Dim AccessDB As Integer = 0

    ''' <summary>
    ''' Chooses version 12 only when DBVersion12.ini sits in the application's base directory, and 2
    ''' otherwise.
    ''' </summary>
    Private Function accessVersion() As Integer
        If File.Exists(AppDomain.CurrentDomain.BaseDirectory & "DBVersion12.ini") Then
            Return 12
        Else
            Return 2
        End If

    End Function

    ''' <summary>
    ''' Under version 12 the value has hyphens turned into underscores and is trimmed; under any
    ''' other version it is returned unchanged and untrimmed.
    ''' </summary>
    Public Function strCompare(ByVal strValue As String) As String
        Dim rtnStr As String = strValue
        If AccessDB = 0 Then AccessDB = accessVersion()
        If AccessDB = 12 Then
            rtnStr = Trim(strValue.Replace("-", "_"))
        End If
        Return rtnStr

    End Function
    ''' <summary>
    ''' Returns the last customer code processed when the batch stopped at maxRecords, an empty
    ''' string when every customer from fromItem onward was done, or "!" plus a message on failure.
    ''' </summary>
    Public Function GenerateCustomerStatistics(ByVal dbLocation As String, ByVal NewPeriodYN As Boolean, Optional ByVal fromItem As String = "", Optional ByVal toItem As String = "", Optional ByVal maxRecords As Integer = 0, Optional currDate As String = "", Optional stat24 As Boolean = False, Optional rebuildGraphs As Boolean = False) As String
        Dim rtnStr As String
        ' Only an error from the graph rebuild stops the run; its resume code is discarded, and
        ' the rebuild uses the stored PbsDate rather than currDate or NewPeriodYN.
        If rebuildGraphs Then
            Dim tmp As String = GenerateCustomerGraphs(dbLocation, fromItem, toItem, maxRecords)
            If Mid(tmp, 1, 1) = "!" Then
                Return tmp
            End If
        End If
        Dim db As Dao.Database
        Dim Cust As Dao.Recordset
        Dim CustGrph As Dao.Recordset
        Dim Info As Dao.Recordset
        Dim Businfo As Dao.Recordset
        Dim recCnt As Integer = 0
        Dim lastCode As String = ""
        Dim activated999 As Boolean
        Dim aveSales As Double
        Dim currMth As Integer
        Dim currYr As Integer
        Dim sttMth As Integer
        Dim endYr As Integer
        Dim p As Integer
        Dim q As Integer
        Dim lastPeriod As Integer
        Dim curYearPeriod As Integer
        Dim lastYearPeriod As Integer

        Dim salesval As Double
        Dim profitval As Double
        Dim profitPercent As Double
        Dim currDateF As Date

        ' Turns "^" back into "&" and "`" into "<" in the customer codes.
        fromItem = fromItem.Replace("^", "&").Replace("`", "<")
        toItem = toItem.Replace("^", "&").Replace("`", "<")

        Try
            db = dbEngine.OpenDatabase(dbLocation & "\pbs.mdb", False, False, ";pwd=" & PBS.dbPwd)

            Businfo = db.OpenRecordset("Select Activated999 from Businfo")
            Info = db.OpenRecordset("Select PbsDate,YearEndMth from Info")
            currDateF = Info.Fields("PbsDate").Value
            ' Moves to the first day of the following month, for example 15 Mar 2024 becomes 01
            ' Apr 2024.
            If NewPeriodYN Then
                Dim dt2 As Date = DateAdd(DateInterval.Month, 1, currDateF)
                currDateF = CDate(dt2.ToString("01/MMM/yyyy"))
            End If
            ' A valid currDate overrides both PbsDate and the NewPeriodYN shift; an invalid one
            ' closes everything and returns an error.
            If currDate > "" Then
                If IsDate(currDate) Then
                    currDateF = CDate(currDate)
                Else
                    Businfo.Close()
                    Info.Close()
                    db.Close()
                    Return "! Incorrect date format: " & currDate
                End If
            End If
            activated999 = Businfo.Fields("Activated999").Value
            currMth = Month(currDateF)
            currYr = Year(currDateF)
            sttMth = 6
            ' YearEndMth defaults to 6 when missing or zero.
            If Val(Info.Fields("YearEndMth").Value & "") > 0 Then sttMth = Val(Info.Fields("YearEndMth").Value & "")
            ' endYr is the year-end month as year*12+month. With a June year end, March 2024 gives
            ' 2024*12+6 and August 2024 gives 2025*12+6, since the year end has then passed.
            If currMth > sttMth Then
                endYr = (currYr + 1) * 12 + sttMth
            Else
                endYr = (currYr + 0) * 12 + sttMth
            End If
            Businfo.Close()
            Info.Close()

            Cust = db.OpenRecordset("Customer")
            Cust.Index = "CustCode"
            CustGrph = db.OpenRecordset("CustGrph")
            CustGrph.Index = "CustCode"
            ' Seek needs an exact match, so an unknown fromItem is reported instead of starting at
            ' the nearest code.
            If fromItem > "" Then
                Cust.Seek("=", fromItem)
                If Cust.NoMatch Then
                    CustGrph.Close()
                    Cust.Close()
                    db.Close()
                    Return "! CustCode:" & fromItem & "Not found."

                End If
            Else
                Cust.MoveFirst()
            End If

            ' Totals are zeroed and rebuilt for each customer, so rerunning gives the same result
            ' instead of adding to old values.
            While Not Cust.EOF
                EditRec(Cust)
                Cust.Fields("SalValMtd").Value = 0
                Cust.Fields("PftValMtd").Value = 0
                Cust.Fields("SalValYtd").Value = 0
                Cust.Fields("PftValYtd").Value = 0
                Cust.Fields("SalValLy").Value = 0
                Cust.Fields("PftValLy").Value = 0

                Cust.Fields("RecMtd").Value = 0
                Cust.Fields("RecYtd").Value = 0
                Cust.Fields("RecLy").Value = 0
                Cust.Fields("TransMtd").Value = 0
                Cust.Fields("TransYtd").Value = 0
                Cust.Fields("TransLy").Value = 0
                p = currMth
                q = currYr
                aveSales = 0
                ' Walks 24 months back from the current month, p being the month and q the year,
                ' wrapping January to December of the year before.
                For c = 1 To 24
                    lastYearPeriod = 0
                    curYearPeriod = 0
                    lastPeriod = 0
                    If p = currMth And q = currYr Then
                        lastPeriod = 1
                    End If
                    ' The difference is the number of months before the year end. With a June 2024
                    ' year end, July 2023 gives 11 (this year), June 2023 gives 12 (last year),
                    ' and 24 or more counts in neither.
                    If endYr - (q * 12 + p) < 12 Then
                        curYearPeriod = 1
                    End If
                    If endYr - (q * 12 + p) < 24 And endYr - (q * 12 + p) >= 12 Then
                        lastYearPeriod = 1    'Last year Period
                    End If
                    ' A month with no CustGrph row adds nothing to any total.
                    CustGrph.Seek("=", Cust.Fields("CustCode"), q, p)
                    If Not CustGrph.NoMatch Then
                        If lastYearPeriod = 1 Then
                            Cust.Fields("SalValLy").Value = Val(Cust.Fields("SalValLy").Value & "") + Val(CustGrph.Fields("SalesVal").Value & "")
                            Cust.Fields("PftValLy").Value = Val(Cust.Fields("PftValLy").Value & "") + Val(CustGrph.Fields("ProfitVal").Value & "")
                            Cust.Fields("RecLy").Value = Val(Cust.Fields("RecLy").Value & "") + Val(CustGrph.Fields("RcptVal").Value & "")
                            Cust.Fields("TransLy").Value = Val(Cust.Fields("TransLy").Value & "") + Val(CustGrph.Fields("Trans").Value & "")
                        End If
                        If curYearPeriod = 1 Then
                            Cust.Fields("SalValYtd").Value = Val(Cust.Fields("SalValYtd").Value & "") + Val(CustGrph.Fields("SalesVal").Value & "")
                            Cust.Fields("PftValYtd").Value = Val(Cust.Fields("PftValYtd").Value & "") + Val(CustGrph.Fields("ProfitVal").Value & "")
                            Cust.Fields("RecYtd").Value = Val(Cust.Fields("RecYtd").Value & "") + Val(CustGrph.Fields("RcptVal").Value & "")
                            Cust.Fields("TransYtd").Value = Val(Cust.Fields("TransYtd").Value & "") + Val(CustGrph.Fields("Trans").Value & "")
                        End If
                        If lastPeriod = 1 Then
                            Cust.Fields("SalValMtd").Value = Val(Cust.Fields("SalValMtd").Value & "") + Val(CustGrph.Fields("SalesVal").Value & "")
                            Cust.Fields("PftValMtd").Value = Val(Cust.Fields("PftValMtd").Value & "") + Val(CustGrph.Fields("ProfitVal").Value & "")
                            Cust.Fields("RecMtd").Value = Val(Cust.Fields("RecMtd").Value & "") + Val(CustGrph.Fields("RcptVal").Value & "")
                            Cust.Fields("TransMtd").Value = Val(Cust.Fields("TransMtd").Value & "") + Val(CustGrph.Fields("Trans").Value & "")
                        End If
                        ' Only the 12 most recent months, c from 1 to 12, feed AveSale; the sum is
                        ' always divided by 12, even when some months have no row.
                        If c < 13 Then aveSales = aveSales + Val(CustGrph.Fields("SalesVal").Value & "")
                    End If
                    p -= 1
                    If p < 1 Then
                        p = 12
                        q -= 1
                    End If
                Next
                Cust.Fields("AveSale").Value = aveSales / 12
                salesval = Val(Cust.Fields("SalValMtd").Value & "")
                profitval = Val(Cust.Fields("PftValMtd").Value & "")
                profitPercent = 0
                ' With zero sales the percent stays 0 rather than dividing; otherwise profit 25 on
                ' sales 200 gives 12.5.
                If salesval = 0 Then 'Avoid overflow error
                Else
                    profitPercent = (profitval * 100) / salesval
                End If
                Cust.Fields("PftPcMtd").Value = profitPercent
                salesval = Val(Cust.Fields("SalValYtd").Value & "")
                profitval = Val(Cust.Fields("PftValYtd").Value & "")
                profitPercent = 0
                If salesval = 0 Then
                Else
                    profitPercent = (profitval * 100) / salesval
                End If
                Cust.Fields("PftPcYTD").Value = profitPercent
                UpdateRec(Cust)
                lastCode = Cust.Fields("CustCode").Value & ""
                recCnt += 1
                ' Stops after maxRecords customers and leaves lastCode on the last one written; a
                ' call passing it back as fromItem seeks that same customer first.
                If maxRecords > 0 And recCnt >= maxRecords Then Exit While
                Cust.MoveNext()
            End While
            ' Clears the resume code when the table ran out before the batch limit, so the caller
            ' sees the end of the run.
            If (Cust.EOF And maxRecords = 0) Or (maxRecords > 0 And recCnt < maxRecords) Then
                lastCode = ""
            End If
            Cust.Close()
            CustGrph.Close()
            db.Close()
            rtnStr = lastCode
        Catch ex As Exception
            ' On any failure the open objects are closed, the error is logged, and the caller gets
            ' "!" plus the message.
            CloseQuietly(db, Cust, CustGrph)
            PBS.LogError("DataAccess : " & System.Reflection.MethodInfo.GetCurrentMethod.Name, ex.Message)
            Return "!" & ex.Message
        End Try
        Return rtnStr

    End Function

    ''' <summary>
    ''' Customers are taken strictly after fromItem, unlike the exact Seek in
    ''' GenerateCustomerStatistics; returns the last code of this batch, an empty string when no
    ''' customers remain, or "!" plus a message.
    ''' </summary>
    Public Function GenerateCustomerGraphs(ByVal dbLocation As String, Optional ByVal fromItem As String = "", Optional ByVal toItem As String = "", Optional ByVal maxRecords As Integer = 0, Optional ByVal fromDate As String = "") As String
        Dim lastCode As String = ""
        Dim PBSTrn As DataTable
        Dim activated999 As Boolean
        Dim lastRecord As Boolean = False
        Dim more As Boolean = False
        Dim c As Integer = 0
        Dim sql As String = "", pbsc As String = ""
        Dim Cust As DataTable
        Dim PBSTran As DataView
        Dim CustGrph As Dao.Recordset
        Dim db As Dao.Database
        Dim dr As DataRow
        Dim tmp As String = ""
        Dim Info As System.Diagnostics.Stopwatch = New System.Diagnostics.Stopwatch()
        Info.Start()
        fromItem = fromItem.Replace("^", "&")
        fromItem = fromItem.Replace("`", "<")
        toItem = toItem.Replace("^", "&")
        toItem = toItem.Replace("`", "<")

        Dim nextCode As String = ""
        Dim tstr As String = ""
        Dim custCode As String
        Dim LrgCnt1 As Integer
        Dim LrgCnt2 As Integer
        Dim LrgCnt3 As Integer

        Dim fidx As Integer
        Dim idx As Object
        Dim p As Integer
        Dim q As Integer
        Dim r As Integer
        Dim sales As Double
        Dim profit As Double
        Dim rcpts As Double
        Dim trans As Double
        Dim m As Integer

        Dim yr As Integer
        Dim mth As Integer
        Dim d1 As Date
        Dim d2 As Date
        Dim sdt As String
        Dim edt As String
        Dim d3 As Date
        Try

            ' One row from Info joined with Businfo supplies the base date and which transaction
            ' table to read.
            dr = GetPBSData("Select pbsdate, activated999,CsgnYN from info,businfo", "Info", dbLocation, "", 0, False, "", "", False, "").Tables(0).Rows(0)

            d1 = dr("PbsDate")


            activated999 = dr("Activated999")

            ' Asks for one more row than maxRecords, so a full batch can be told apart from the
            ' final one.
            tstr = "select " & If(maxRecords > 0, "top " & Str(maxRecords + 1), "") & " custcode from customer where custcode > '" & fromItem.Replace("'", "''") & "' order by custcode"
            Cust = GetPBSData(tstr, "customer", dbLocation, "", 0, False, "", "", False, "").Tables(0)


            lastCode = fromItem

            ' With maxRecords 50 and 51 rows, the batch ends at the 50th code and that code is
            ' returned. With 50 or fewer, it ends at the last code and an empty string is
            ' returned.
            If maxRecords > 0 And Cust.Rows.Count > maxRecords Then
                nextCode = Cust.Rows(Cust.Rows.Count - 2)("custcode")
                lastRecord = False
            Else
                If Cust.Rows.Count = 0 Then Return ""
                nextCode = Cust.Rows(Cust.Rows.Count - 1)("custcode")
                lastRecord = True
            End If
            db = dbEngine.OpenDatabase(dbLocation & "\pbs.mdb", False, False, ";pwd=" & PBS.dbPwd)

            idx = New Object
            LrgCnt1 = 0
            LrgCnt2 = 0
            custCode = ""
            r = 0
            sales = 0
            profit = 0
            rcpts = 0
            trans = 0
            LrgCnt3 = 0
            fidx = 0
            Info.Start()

            CustGrph = db.OpenRecordset("CustGrph")
            CustGrph.Index = "CustCode"

            ' The batch is every customer code after lastCode up to and including nextCode, the
            ' same range used for transactions and for zeroing.
            tstr = "Select customer.custcode from Customer"
            tstr = tstr & " where customer.custcode > '" & lastCode.Replace("'", "''") & "' and customer.custcode <= '" & nextCode.Replace("'", "''") & "'"
            tstr = tstr & " order by customer.custcode"
            Cust = GetPBSData(tstr, "Pbstrans", dbLocation, "pbs.mdb", 0, False, "", "", False, "").Tables(0)
            ' m = 24 gives the PbsDate month itself and m = 1 the month 23 months earlier.
            For m = 1 To 24
                d2 = DateAdd(DateInterval.Month, -24 + m, d1)
                ' Spelling out the month name keeps Access from swapping day and month in the #
                ' date literal; edt is the last day of the same month.
                sdt = "01" & "/" & MonthName(Month(d2)) & "/" & Year(d2)
                d2 = CDate(sdt)
                d3 = DateAdd(DateInterval.Month, 1, d2)
                d3 = DateAdd(DateInterval.Day, -1, d3)

                edt = d3.ToString("dd/MMM/yyyy")
                mth = Month(d2)
                yr = Year(d2)
                ' Activated999 decides whether transactions come from the pbo or the pbs table.
                If activated999 Then
                    tstr = "Select custcode,billto,duedate,trntype,subtotal,profit,received,enteredfrom  from pbo.pbstrans "
                Else
                    tstr = "Select custcode,billto,duedate,trntype,subtotal,profit,received,enteredfrom from pbs.pbstrans "
                End If

                tstr = tstr & " where custcode >'" & lastCode.Replace("'", "''") & "' and custcode <= '" & nextCode.Replace("'", "''") & "'"
                tstr = tstr & " and duedate>=#" & sdt & "# and duedate <=#" & edt & "#"
                tstr = tstr & " and suspended=false and dontpost=false"
                PBSTrn = GetPBSData(tstr, "Pbstrans", dbLocation, "pbs.mdb", 0, False, "", "", False, "").Tables(0)
                ' Zeroes this month's existing rows for the whole batch first, so a customer with
                ' no transactions this month keeps a zero row instead of an old total.
                pbsc = "Update CustGrph set SalesVal=0,ProfitVal=0,RcptVal=0,Trans=0"
                pbsc = pbsc & " where custgrph.year=" & yr & " And custgrph.month=" & mth
                pbsc = pbsc & " and custcode >'" & lastCode.Replace("'", "''") & "' and custcode <= '" & nextCode.Replace("'", "''") & "'"
                db.Execute(pbsc)
                PBSTran = New DataView(PBSTrn)

                PBSTran.Sort = "CustCode"
                q = 0
                For p = 0 To Cust.Rows.Count - 1
                    custCode = Trim(Cust.Rows(p).Item("CustCode") & "")
                    sales = 0
                    profit = 0
                    rcpts = 0
                    trans = 0
                    ' The view is sorted by CustCode, so Find locates a matching row and the loop
                    ' below reads forward until the code changes; -1 means no transactions this
                    ' month.
                    q = PBSTran.Find(custCode)
                    If q >= 0 Then
                        For r = q To PBSTran.Count - 1
                            If Trim(PBSTran.Item(r)("CustCode") & "") <> custCode Then Exit For

                            ' Each IE transaction counts toward Trans, but those entered from CR
                            ' add nothing to sales or profit.
                            If Trim(PBSTran.Item(r)("TrnType") & "") = "IE" Then
                                If Trim(PBSTran.Item(r)("EnteredFrom") & "") <> "CR" Then 'ignore Cash Receipts from customers
                                    sales = sales + Val(PBSTran.Item(r)("SubTotal") & "")
                                    profit = profit + Val(PBSTran.Item(r)("Profit") & "")
                                End If
                                trans += 1
                            End If

                            ' CR transactions add only their Received amount, to the receipts
                            ' total.
                            If Trim(PBSTran.Item(r)("TrnType") & "") = "CR" Then
                                rcpts = rcpts + Val(PBSTran.Item(r)("Received") & "")

                            End If

                        Next
                    End If
                    ' A row is inserted or updated only for customers with transactions this
                    ' month; the others rely on the zeroing above.
                    If q >= 0 Then
                        CustGrph.Seek("=", custCode, yr, mth)
                        If CustGrph.NoMatch Then
                            AddNewRec(CustGrph)
                            CustGrph.Fields("CustCode").Value = custCode
                            CustGrph.Fields("Year").Value = yr
                            CustGrph.Fields("Month").Value = mth
                        Else
                            EditRec(CustGrph)
                        End If
                        CustGrph.Fields("SalesVal").Value = sales
                        CustGrph.Fields("RcptVal").Value = rcpts
                        CustGrph.Fields("ProfitVal").Value = profit
                        CustGrph.Fields("Trans").Value = trans
                        UpdateRec(CustGrph)
                    End If
                Next

            Next
            CustGrph.Close()
            db.Close()
            Info.Stop()

            Info.Stop()
            ' After the final batch the caller gets an empty string, not the last code.
            If lastRecord Then nextCode = ""
            Return nextCode

        Catch ex As Exception
            CloseQuietly(db, CustGrph)
            PBS.LogError("DataAccess : " & System.Reflection.MethodInfo.GetCurrentMethod.Name, ex.Message)
            Return "!" & ex.Message
        End Try

    End Function

End Class
