' Recomputes per-customer ageing balances and rebuilds the 24-month sales and profit columns of
' CustStat, handling one chunk of customers per call. Both functions read the period date and
' flags from the info and businfo tables and pick a customer-code range that starts just after
' fromItem. They write their results back through DAO recordsets opened on pbs.mdb. Each returns
' one of three things: the last customer code in its range, for the caller to pass as the next
' fromItem; an empty string once every customer is done; or a message starting with "!" on
' failure. When NewPeriodYN is set, GenerateCustomerBalances first runs GenerateCustomerEOM over
' the same range and only then ages the balances.
Imports System.Data.OleDb
Imports System.IO
Imports System.Security.Cryptography
Imports System.IO.Compression
Imports GemBox.Spreadsheet
Imports Microsoft.Office.Interop

Partial Public Class GenerateStatistics


    ''' <summary>
    ''' Ages each customer's unpaid IE, TI and JN transactions by due month against the period date
    ''' and stores the buckets on that customer's row. fromItem is exclusive, maxRecords sets the
    ''' chunk size, and a valid currDate replaces the period date.
    ''' </summary>
    Function GenerateCustomerBalances(ByVal dbLocation As String, ByVal NewPeriodYN As Boolean, Optional ByVal fromItem As String = "", Optional ByVal toItem As String = "", Optional ByVal maxRecords As Integer = 0, Optional ByVal currDate As String = "") As String
        'This Function generates the customer balance report
        Dim CustomerSQL As String = ""
        Dim BalanceRS As Access.Dao.Recordset
        Dim custrow As DataRow
        Dim SIn999 As Boolean
        Dim CsgnYN As Boolean
        Dim consolidateMinMax As Boolean
        Dim salesIncludeUSage As Boolean
        Dim allCustomersDone As Boolean
        Dim fromCustCode As String
        Dim ToItemCustCode As String
        Dim LastCustCode As String
        Dim AllCustCode As String
        Dim LastMonth As Integer
        Dim LastYear As Integer
        Dim SQL As String
        Dim pbsDate As Date
        Dim DB1 As Access.Dao.Database
        Dim EOM As String
        Dim Yr As Integer
        Dim custStatYear As Integer
        Dim j As Integer
        Dim recordCount As Integer
        Dim index As Integer
        Dim yrm, lastyrm, yr9s, yr9e As Integer
        Dim sw As Stopwatch
        Dim dbCust As DataTable
        Dim txDate As Date
        Dim trans9e As Double
        Dim trans9s As Double
        Dim trans99e As Double
        Dim trans99s As Double
        Dim transPh As Double
        Dim transFuture As Double

        SQL = ""
        fromCustCode = ""
        ToItemCustCode = ""
        allCustomersDone = False
        CsgnYN = False
        consolidateMinMax = False
        salesIncludeUSage = False
        LastCustCode = ""
        EOM = ""
        sw = New Stopwatch()
        sw.Start()
        ' Callers send & as ^ and < as `, so the real characters are put back before the code
        ' reaches SQL, where single quotes are then doubled.
        fromItem = fromItem.Replace("^", "&").Replace("`", "<")
        toItem = toItem.Replace("^", "&").Replace("`", "<")

        Try
            SQL = "Select pbsdate, activated999,CsgnYN,ConsolidateMinMax,SalesIncludeUsage,YearEndMth from info,businfo"
            ' Only the first row of the info and businfo query is read; its period date and flags
            ' drive the date arithmetic and the choice of transaction source.
            custrow = GetPBSData(SQL, "Info", dbLocation, "", 0, False, "", "", False, "").Tables(0).Rows(0)
            pbsDate = custrow("PbsDate")
            ' A new period moves the date to the first day of the next month, so 15 Mar 2024
            ' becomes 01 Apr 2024; the formatted string is converted back to a Date on assignment.
            If NewPeriodYN = True Then
                Dim s = DateAdd(DateInterval.Month, 1, pbsDate)
                pbsDate = s.ToString("01/MMM/yyyy")
            End If
            ' An explicit currDate overrides both the stored date and the advanced date; an
            ' unparseable one returns a "!" message before any data is touched.
            If currDate > "" Then
                If IsDate(currDate) Then
                    pbsDate = CDate(currDate)
                Else
                    GenerateCustomerBalances = "! Incorrect date format: " + currDate
                    GoTo endproc
                End If
            End If
            LastMonth = Month(pbsDate)
            LastYear = Year(pbsDate)
            SIn999 = custrow("Activated999")
            CsgnYN = custrow("CsgnYN")
            consolidateMinMax = custrow("ConsolidateMinMax")
            salesIncludeUSage = custrow("SalesIncludeUsage")

            ' One row more than maxRecords is fetched only to tell whether customers remain beyond
            ' this chunk.
            SQL = "select top " & Str(maxRecords + 1) & " custcode from customer where custcode > '" & fromItem.Replace("'", "''") & "' order by custcode"
            dbCust = GetPBSData(SQL, "customer", dbLocation, "", 0, False, "", "", False, "").Tables(0)
            fromCustCode = fromItem
            ' With maxRecords 100, 101 rows means the chunk ends at row 100 and more remain, 60
            ' rows means it ends at row 60 and all are done, and no rows leaves an empty range
            ' marked done. With maxRecords 0 a single row comes back and is handled as a
            ' one-customer chunk that is not marked done.
            If dbCust.Rows.Count > maxRecords And dbCust.Rows.Count > 1 Then
                ToItemCustCode = dbCust.Rows(dbCust.Rows.Count - 2).Item("custcode")
                allCustomersDone = False
            ElseIf dbCust.Rows.Count > 0 Then
                ToItemCustCode = dbCust.Rows(dbCust.Rows.Count - 1).Item("custcode")
                allCustomersDone = (dbCust.Rows.Count <= maxRecords)
            Else
                ToItemCustCode = fromItem
                allCustomersDone = True
            End If

            Dim yearEndMth = 6
            If Val(custrow("YearEndMth") & "") > 0 Then yearEndMth = Val(custrow("YearEndMth") & "")
            ' Months are compared as a count of year*12+month, so March 2024 is 24291 and each
            ' earlier month is one less.
            custStatYear = (Year(pbsDate) * 12) + Month(pbsDate)
            '== Find out what the year to be stored will be.
            Yr = custStatYear
            If Month(pbsDate) > yearEndMth Then
                yrm = (Year(pbsDate) * 12) + (yearEndMth + 1)
                lastyrm = Yr
                yr9s = yrm - 12
                yr9e = yrm - 1
            Else
                yrm = ((Year(pbsDate) - 1) * 12) + (yearEndMth + 1)
                lastyrm = Yr
                yr9s = yrm - 12
                yr9e = yrm - 1
            End If
            If NewPeriodYN = True Then
                ' A "!" result from the end-of-month step is thrown, so the catch below returns it
                ' with a second "!" in front and no balances are written.
                EOM = GenerateCustomerEOM(dbLocation, NewPeriodYN, fromCustCode, ToItemCustCode, maxRecords, currDate)
                If Mid(EOM, 1, 1) = "!" Then
                    Throw New Exception(EOM)
                End If
            End If
            DB1 = (dbEngine.OpenDatabase(dbLocation & "\pbs.mdb", False, False, ";pwd=" & dbPwd))
            AllCustCode = ""
            index = 0
            trans9e = 0
            trans9s = 0
            trans99e = 0
            trans99s = 0
            transFuture = 0
            transPh = 0
            recordCount = 0
            sw.Start()
            SQL = "Select custcode,billto,openbal,current,thirtydays,sixtydays,ninetydays,[120days],actualninetydays,future,total from customer"
            ' The range excludes fromCustCode and includes ToItemCustCode, matching the chunk
            ' chosen above and the transaction query below.
            SQL = SQL & " where custcode >'" & fromCustCode.Replace("'", "''") & "' and custcode <= '" & ToItemCustCode.Replace("'", "''") & "'"
            SQL = SQL & " order by custcode"
            BalanceRS = DB1.OpenRecordset(SQL)

            Dim dbTrans As DataTable
            ' Activated999 switches the transaction source from pbs.pbstrans to pbo.pbstrans.
            If SIn999 = True Then
                SQL = "Select custcode,billto,duedate,total,unpaid from pbo.pbstrans "
            Else
                SQL = "Select custcode,billto,duedate,total,unpaid from pbs.pbstrans "
            End If
            SQL = SQL & " where billto >'" & fromCustCode.Replace("'", "''") & "' and billto <= '" & ToItemCustCode.Replace("'", "''") & "'"
            ' Only rows with an open amount count, and only IDs beginning with IE, TI or JN; * is
            ' the Access wildcard.
            SQL = SQL & " and unpaid <>0 and (ID like 'IE*' or id like 'TI*' or id like 'JN*')"
            SQL = SQL & " order by billto"
            dbTrans = GetPBSData(SQL, "Pbstrans", dbLocation, "pbs.mdb", 0, False, "", "", False, "").Tables(0)
            If BalanceRS.RecordCount > 0 Then
                BalanceRS.MoveFirst()
                Dim dvBillto As DataView
                dvBillto = New DataView(dbTrans)

                ' Sorting the view on BillTo lets Find jump to a customer's transactions, and the
                ' loop then walks forward from that row until BillTo changes.
                dvBillto.Sort = "BillTo"
                j = 0
                Do Until BalanceRS.EOF
                    AllCustCode = Trim(BalanceRS.Fields("CustCode").Value & "")
                    ' Buckets are reset for each customer, so a customer with no qualifying
                    ' transaction gets zeros written instead of keeping old balances.
                    trans9e = 0
                    trans9s = 0
                    trans99e = 0
                    trans99s = 0
                    transPh = 0
                    transFuture = 0
                    ' Find returns -1 when the customer has no open transactions in the loaded
                    ' set.
                    j = dvBillto.Find(AllCustCode)
                    If j >= 0 Then
                        For index = j To dvBillto.Count - 1
                            If Trim(dvBillto.Item(index)("BillTo") & "") <> AllCustCode Then
                                Exit For
                            End If
                            txDate = dvBillto.Item(index)("DueDate")
                            If (Year(txDate) * 12) + Month(txDate) = custStatYear Then
                                trans9e += Val(dvBillto.Item(index)("UnPaid") & "")
                            End If
                            If ((Year(txDate) * 12) + Month(txDate)) = custStatYear - 1 Then
                                trans9s += Val(dvBillto.Item(index)("UnPaid") & "")
                            End If
                            If ((Year(txDate) * 12) + Month(txDate)) = custStatYear - 2 Then
                                trans99e += Val(dvBillto.Item(index)("UnPaid") & "")
                            End If
                            ' With the period at March 2024, a due date in Dec 2023 is exactly
                            ' three months back and counts only towards NinetyDays. Nov 2023 or
                            ' earlier counts towards both NinetyDays and 120Days.
                            If ((Year(txDate) * 12) + Month(txDate)) <= custStatYear - 3 Then
                                trans99s += Val(dvBillto.Item(index)("UnPaid") & "")
                            End If
                            If ((Year(txDate) * 12) + Month(txDate)) <= custStatYear - 4 Then
                                transPh += Val(dvBillto.Item(index)("UnPaid") & "")
                            End If
                            ' Due months after the period month go only to Future.
                            If ((Year(txDate) * 12) + Month(txDate)) > custStatYear Then
                                transFuture += Val(dvBillto.Item(index)("UnPaid") & "")
                            End If
                        Next
                    End If
                    'save s++ to BalanceRS
                    EditRec(BalanceRS)
                    BalanceRS.Fields("Current").Value = trans9e
                    BalanceRS.Fields("ThirtyDays").Value = trans9s
                    BalanceRS.Fields("SixtyDays").Value = trans99e
                    BalanceRS.Fields("NinetyDays").Value = trans99s
                    BalanceRS.Fields("120Days").Value = transPh
                    ' NinetyDays holds everything three or more months old, so subtracting the
                    ' 120Days part leaves only the third month back.
                    BalanceRS.Fields("ActualNinetyDays").Value = trans99s - transPh
                    BalanceRS.Fields("Future").Value = transFuture
                    ' Total adds the current, 30, 60 and 90 buckets; 120Days is already inside
                    ' NinetyDays and Future is left out.
                    BalanceRS.Fields("Total").Value = trans9e + trans9s + trans99e + trans99s
                    UpdateRec(BalanceRS)
                    BalanceRS.MoveNext()
                    recordCount += 1
                Loop
            End If
            BalanceRS.Close()
            DB1.Close()
            sw.Stop()
            sw.Stop()
            ' The chunk end is handed back as the caller's next fromItem, and an empty string
            ' tells the caller that this was the last chunk.
            If allCustomersDone = True Then
                ToItemCustCode = ""
            End If
            GenerateCustomerBalances = ToItemCustCode
            Exit Function
        Catch ex As Exception
            LogError("DataAccess : " & System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message)
            GenerateCustomerBalances = "!" & ex.Message
            ' On any failure the database and recordset are closed before the "!" message is
            ' returned.
            CloseQuietly(DB1, BalanceRS)
            Exit Function
        End Try
endproc:
    End Function

    ''' <summary>
    ''' Fills CustStat's s1 to s24 sales columns and p1 to p24 profit columns from monthly custgrph
    ''' figures for the 24 months ending in the period month, one chunk of customers at a time.
    ''' Chunking and the return value follow GenerateCustomerBalances, except that a non-empty
    ''' toItem fixes the range directly.
    ''' </summary>
    Public Function GenerateCustStat24(ByVal dbLocation As String, ByVal NewPeriodYN As Boolean, Optional ByVal fromItem As String = "", Optional ByVal toItem As String = "", Optional ByVal maxRecords As Integer = 0, Optional ByVal currDate As String = "") As String

        Dim BalanceRS As Access.Dao.Recordset
        Dim salesRS As Access.Dao.Recordset
        Dim custrow As DataRow
        Dim startYearMonth As Integer = 0
        Dim ErrText As String = ""
        Dim allCustomersDone As Boolean
        Dim SIn999, CsgnYN, consolidateMinMax, salesIncludeUSage As Boolean
        Dim yti As Integer
        Dim pbsDate, periodStart As Date
        Dim fromCustCode As String
        Dim ToItemCustCode As String
        Dim lastMonth As Integer
        Dim DB1 As Access.Dao.Database
        Dim lastYear As Integer
        Dim SQL As String
        Dim sqlIns As String = ""
        Dim dbCust As DataTable

        SQL = ""
        fromCustCode = ""
        ToItemCustCode = ""
        allCustomersDone = False
        CsgnYN = False
        consolidateMinMax = False
        salesIncludeUSage = False

        fromItem = fromItem.Replace("^", "&").Replace("`", "<")
        toItem = toItem.Replace("^", "&").Replace("`", "<")

        Try
            Dim sw As Stopwatch
            sw = New Stopwatch()
            sw.Start()

            custrow = GetPBSData("Select pbsdate, activated999, csgnYN, ConsolidateMinMax, SalesIncludeUsage from info, businfo", "Info", dbLocation, "", 0, False, "", "", False, "").Tables(0).Rows(0)
            pbsDate = custrow("PbsDate")
            If NewPeriodYN = True Then
                Dim s = DateAdd(DateInterval.Month, 1, pbsDate)
                pbsDate = s.ToString("01/MMM/yyyy")
            End If

            SIn999 = custrow("Activated999")
            CsgnYN = custrow("CsgnYN")
            consolidateMinMax = custrow("ConsolidateMinMax")
            salesIncludeUSage = custrow("SalesIncludeUsage")

            DB1 = (dbEngine.OpenDatabase(dbLocation & "\pbs.mdb", False, False, ";pwd=" & dbPwd))

            'if from item is not specified then clear the custstat file
            BalanceRS = DB1.OpenRecordset("CustStat")
            ' The CustCode index is needed for the Seek calls below, which find or add each
            ' customer's CustStat row.
            BalanceRS.Index = "CustCode"

            ' An empty fromItem marks the first chunk, so rows in both tables whose CustCode
            ' matches the pattern '\*' are deleted before any chunk is written.
            If fromItem = "" Then
                sqlIns = "Delete * from CustStat where CustCode like '\*'"
                ' On failure the errorMessage text becomes the result, and the jump closes the
                ' open database and recordset.
                If UpdateSQL(sqlIns, dbLocation, "pbs.mdb", "", True, "") <> "Success" Then
                    GenerateCustStat24 = errorMessage
                    GoTo endofGenerateCust
                End If
                sqlIns = "Delete * from custgrph where CustCode like '\*'"
                If UpdateSQL(sqlIns, dbLocation, "pbs.mdb", "", True, "") <> "Success" Then
                    GenerateCustStat24 = errorMessage
                    GoTo endofGenerateCust
                End If
            End If

            ' With an explicit toItem, allCustomersDone stays False, so toItem itself is returned.
            If toItem = "" Then
                '30 Nov 2010 => Check the next group of customers
                'Group the data in chunks of maxRecords
                'If number of customers > maxRecords chunck, repeat the upper loop again
                SQL = "select top " & Str(maxRecords + 1) & " CustCode from Customer where CustCode > '" & fromItem.Replace("'", "''") & "'order by CustCode"
                dbCust = GetPBSData(SQL, "Customer", dbLocation, "", 0, False, "", "", False, "").Tables(0)
                fromCustCode = fromItem
                If dbCust.Rows.Count > maxRecords And dbCust.Rows.Count > 1 Then
                    ToItemCustCode = dbCust.Rows(dbCust.Rows.Count - 2).Item("CustCode")
                    allCustomersDone = False
                ElseIf dbCust.Rows.Count > 0 Then
                    ToItemCustCode = dbCust.Rows(dbCust.Rows.Count - 1).Item("CustCode")
                    allCustomersDone = (dbCust.Rows.Count <= maxRecords)
                Else
                    ToItemCustCode = fromItem
                    allCustomersDone = True
                End If
            Else
                fromCustCode = fromItem
                ToItemCustCode = toItem
            End If

            ' Zeroing all 48 columns in the range first means a month with no custgrph row ends up
            ' as 0 instead of keeping a previous run's figure.
            sqlIns = "update CustStat set "
            sqlIns = sqlIns & "s1=0,s2=0,s3=0,s4=0,s5=0,s6=0,s7=0,s8=0,s9=0,s10=0,s11=0,s12=0"
            sqlIns = sqlIns & ",s13=0,s14=0,s15=0,s16=0,s17=0,s18=0,s19=0,s20=0,s21=0,s22=0,s23=0,s24=0"
            sqlIns = sqlIns & ",p1=0,p2=0,p3=0,p4=0,p5=0,p6=0,p7=0,p8=0,p9=0,p10=0,p11=0,p12=0"
            sqlIns = sqlIns & ",p13=0,p14=0,p15=0,p16=0,p17=0,p18=0,p19=0,p20=0,p21=0,p22=0,p23=0,p24=0"
            sqlIns = sqlIns & " where  CustStat.CustCode >'" & fromCustCode.Replace("'", "''") & "' and CustStat.CustCode <='" & ToItemCustCode.Replace("'", "''") & "'"
            If UpdateSQL(sqlIns, dbLocation, "pbs.mdb", "", True, "") <> "Success" Then
                GenerateCustStat24 = errorMessage
                GoTo endofGenerateCust
            End If


            'Prepare year and month
            periodStart = DateAdd(DateInterval.Month, -24, pbsDate)
            ' The month is advanced before it is used, so slot 1 is 23 months before the period
            ' month and slot 24 is the period month itself: for March 2024, s1 is April 2022 and
            ' s24 is March 2024.
            lastMonth = Month(periodStart)
            lastYear = Year(periodStart)

            Dim sqlLines As String = ""
            For yti = 1 To 24
                lastMonth = lastMonth + 1
                If lastMonth > 12 Then
                    lastMonth = 1
                    lastYear = lastYear + 1
                End If
                sqlLines = "select  Customer.CustCode,custgrph.salesval,custgrph.profitval "
                sqlLines = sqlLines & " from Customer inner Join custgrph On Customer.CustCode = custgrph.CustCode"
                sqlLines = sqlLines & " where Customer.CustCode >'" & fromCustCode.Replace("'", "''") & "' and Customer.CustCode <= '" & ToItemCustCode.Replace("'", "''") & "'"
                sqlLines = sqlLines & " and  custgrph.year=" & lastYear & " and custgrph.month = " & lastMonth
                sqlLines = sqlLines & " order by Customer.CustCode "

                salesRS = DB1.OpenRecordset(sqlLines)
                If salesRS.RecordCount > 0 Then
                    salesRS.MoveFirst()
                    Do Until salesRS.EOF
                        ' Seek finds the customer's existing row; a customer without one gets a
                        ' new CustStat row holding its code and the figures written so far.
                        BalanceRS.Seek("=", salesRS.Fields("CustCode").Value & "")
                        If BalanceRS.NoMatch = False Then
                            EditRec(BalanceRS)
                        Else
                            AddNewRec(BalanceRS)
                            BalanceRS.Fields("CustCode").Value = salesRS.Fields("CustCode").Value & ""
                        End If
                        ' Trim removes the leading space that Str gives positive numbers, giving
                        ' field names like s1. Val reads only the leading number, so the appended
                        ' quote leaves the value unchanged and a null becomes 0. If a customer has
                        ' several custgrph rows for one month, the last one read is kept.
                        BalanceRS.Fields("s" & Trim(Str(yti))).Value = Val(salesRS.Fields("SalesVal").Value & "'")
                        BalanceRS.Fields("p" & Trim(Str(yti))).Value = Val(salesRS.Fields("ProfitVal").Value & "'")
                        UpdateRec(BalanceRS)
                        salesRS.MoveNext()
                    Loop
                End If
                ' Each month's recordset is closed before the next month's query opens another.
                salesRS.Close()
            Next
            BalanceRS.Close()
            DB1.Close()
            sw.Stop()

            If allCustomersDone = True Then
                ToItemCustCode = ""
            End If
            GenerateCustStat24 = ToItemCustCode
            Exit Function
        Catch ex As Exception
            LogError("DataAccess : " & System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message)
            GenerateCustStat24 = "!" & ex.Message
            CloseQuietly(DB1, BalanceRS)
            Exit Function
        End Try
endofGenerateCust:
        ' Reached only from the UpdateSQL failure paths, after errorMessage has already been set
        ' as the return value.
        CloseQuietly(DB1, BalanceRS)
    End Function

End Class
