' Rebuilds per-batch summary data from an Access database: 24-month consignment statistics per
' part and area, and a month-end customer balance with its opening balance. GenerateCustomerEOM
' does the customer work row by row through DAO, and GenerateCustomerEOMSQL does it with set-based
' updates. Each entry point reads the single info/businfo row for the period date and settings,
' and lets currDate override that date. Each one pages through keys in order. A caller loops,
' passing each returned key back as fromItem, until an empty string comes back; a result starting
' with "!" or the errorMessage text means the batch failed.
Imports QuasaNo.PBS

Partial Public Class GenerateStatistics


    ''' <summary>
    ''' Returns the last part processed when more parts remain, an empty string when the last batch
    ''' is done, or an error text. The steps below zero the batch's statistic columns, delete
    ''' orphaned rows, insert missing ones, then refill the columns from csgngrph, so the order
    ''' matters.
    ''' </summary>
    Function GenerateCsgnStat24SQL(dbLocation As String, NewPeriodYN As Boolean, Optional fromItem As String = "", Optional toItem As String = "", Optional maxRecords As Integer = 0, Optional currDate As String = "") As String
        Try
            Dim InfoRow As DataRow
            Dim PbsDate As Date
            Dim Activated999 As Boolean
            Dim retStr As String, TableName As String
            Dim sqlstring As String
            Dim fltYN As Boolean
            Dim dt As DataTable
            Dim lastItemSelected As String, firstItemSelected As String
            Dim updstr As String
            Dim fin As Integer
            Dim sw As Stopwatch
            Dim ActivateCsgn As Boolean
            Dim consYN As Boolean
            Dim startYearMth As Integer, endYearMth As Integer
            Dim n1 As Integer
            Dim startmtdStr As Integer, endmtdStr As Integer
            Dim lastSalesYearMth As Integer
            Dim currYearMth As Integer
            Dim SalesIncludeUsage As Boolean

            TableName = ""
            sqlstring = ""
            retStr = ""
            lastItemSelected = ""
            firstItemSelected = ""
            fltYN = False
            ActivateCsgn = False
            consYN = False

            SalesIncludeUsage = False

            sw = New Stopwatch
            sw.Start()

            'delete existing temp file and copy blank table
            retStr = copytmpFile(dbLocation, "pbzsql.mdb", "pbssql.mdb")
            ' Every helper here reports "Success" or a failure. On failure the method returns the
            ' errorMessage member rather than retStr, and the remaining steps for the batch do not
            ' run.
            If retStr <> "Success" Then
                Return errorMessage
            End If
            ' This cross join assumes both tables hold one row. If either is empty, Rows(0) throws
            ' and the catch returns the message with a "!" prefix.
            InfoRow = GetPBSData("Select pbsdate, activated999,CsgnYN,ConsolidateMinMax,SalesIncludeUsage,YearEndMth from info,businfo", "Info", dbLocation, "", 0, False, "", "", False, "").Tables(0).Rows(0)
            PbsDate = InfoRow("PbsDate")
            '...advance 1 month if NEW PERIOD
            If NewPeriodYN Then
                ' For a new period the date moves one month on and is pinned to the first of that
                ' month. For example, 15 Mar 2024 becomes 15 Apr 2024, then the string
                ' "01/Apr/2024", which is converted back to a Date on assignment.
                PbsDate = DateAdd(DateInterval.Month, 1, PbsDate)
                PbsDate = PbsDate.ToString("01/MMM/yyyy")
            End If
            ' A valid currDate replaces the date entirely, including the new-period adjustment. An
            ' invalid one returns before csgnstat or csgngrph is touched.
            If currDate > "" Then
                If IsDate(currDate) Then
                    PbsDate = currDate
                Else
                    Return "! Incorrect date format: " & currDate
                End If
            End If
            Activated999 = InfoRow("Activated999")
            ActivateCsgn = InfoRow("CsgnYN")
            consYN = InfoRow("ConsolidateMinMax")
            SalesIncludeUsage = InfoRow("SalesIncludeUsage")

            ' Paging fetches one more part than maxRecords after fromItem. If that extra row
            ' exists, the batch ends at the row before it and more parts remain. Otherwise the
            ' batch ends at the last part and fltYN marks the end. maxRecords 0 takes every part;
            ' when no part follows fromItem, the batch ends at fromItem.
            If toItem = "" Then
                sqlstring = "select " & If(maxRecords > 0, "top " & Str(maxRecords + 1), "") & " part from product where part > '" & Replace(fromItem, "'", "''") & "' order by part"
                dt = GetPBSData(sqlstring, "Product", dbLocation, "", 0, False, "", "", False, "").Tables(0)
                firstItemSelected = fromItem
                If maxRecords > 0 AndAlso dt.Rows.Count > maxRecords Then
                    ' With maxRecords 100 and 101 rows returned, index 99 is the 100th part, so
                    ' the batch ends there and the 101st part starts the next call.
                    lastItemSelected = dt.Rows(dt.Rows.Count - 2)("Part")
                    fltYN = False
                Else
                    If dt.Rows.Count > 0 Then lastItemSelected = dt.Rows(dt.Rows.Count - 1)("Part") Else lastItemSelected = fromItem
                    fltYN = True
                End If
            Else
                ' With an explicit toItem there is no paging query and fltYN stays False, so the
                ' method hands toItem back as its result.
                firstItemSelected = fromItem
                lastItemSelected = toItem
            End If


            updstr = ""

            ' Builds the 96 assignments u1=0,s1=0,p1=0,x1=0 through x24=0. Clearing first matters
            ' because the refill below only writes a column when a graph row exists for its month,
            ' so months without data would otherwise keep old figures.
            For n1 = 1 To 24
                If updstr > "" Then updstr += ","
                updstr += "u" & Trim(Str(n1)) & "=0"
                updstr += ",s" & Trim(Str(n1)) & "=0"
                updstr += ",p" & Trim(Str(n1)) & "=0"
                updstr += ",x" & Trim(Str(n1)) & "=0"
            Next
            sqlstring = "update csgnstat set " & updstr
            ' The range is inclusive, so the key a previous batch returned is processed again as
            ' this batch's first part. Because every step rebuilds its values, repeating it yields
            ' the same figures.
            sqlstring += " where part >='" & Replace(firstItemSelected, "'", "''") & "' and part <='" & Replace(lastItemSelected, "'", "''") & "'"
            retStr = UpdateSQL(sqlstring, dbLocation, "pbs.mdb", "", True, "")
            If retStr <> "Success" Then
                Return errorMessage
            End If

            fin = 6
            ' The year-end month defaults to 6 when YearEndMth is missing, zero or non-numeric,
            ' since Val then gives 0.
            If Val(InfoRow("YearEndMth") & "") > 0 Then fin = Val(InfoRow("YearEndMth") & "")
            ' Months are counted as year*12+month, so consecutive months differ by one even across
            ' a year end. For example, Dec 2023 is 24288, Jan 2024 is 24289 and Mar 2024 is 24291.
            currYearMth = DatePart("yyyy", PbsDate) * 12 + DatePart("m", PbsDate)
            lastSalesYearMth = currYearMth

            If Month(PbsDate) > fin Then '...yes - is in first financial year
                endYearMth = DatePart("yyyy", PbsDate) * 12 + (fin + 1)
                ' In both branches startmtdStr is the current month index. buildstatsql and the
                ' where clause of the refill count the 24 statistic months back from it.
                startmtdStr = lastSalesYearMth
                startYearMth = endYearMth - 12

                endmtdStr = endYearMth - 1


            Else
                endYearMth = (DatePart("yyyy", PbsDate) - 1) * 12 + (fin + 1)
                startmtdStr = lastSalesYearMth
                startYearMth = endYearMth - 12
                endmtdStr = endYearMth - 1

            End If

            '...remove Csgn graph data for products that no longer exist
            sqlstring = "delete csgngrph.* from csgngrph left join product on product.part = csgngrph.part where isnull(product.part) "
            sqlstring += " and csgngrph.part >='" & Replace(firstItemSelected, "'", "''") & "' and csgngrph.part <='" & Replace(lastItemSelected, "'", "''") & "'"
            ' Graph orphans are removed first so that the insert of missing csgnstat rows below
            ' cannot recreate statistics for a part that no longer exists.
            retStr = UpdateSQL(sqlstring, dbLocation, "pbs.mdb", "", True, "")
            If retStr <> "Success" Then
                Return errorMessage
            End If
            '...remove Csgn statistics for products that no longer exist
            sqlstring = "delete csgnstat.* from csgnstat left join product on product.part = csgnstat.part where isnull(product.part) "
            sqlstring += " and csgnstat.part >='" & Replace(firstItemSelected, "'", "''") & "' and csgnstat.part <='" & Replace(lastItemSelected, "'", "''") & "'"
            retStr = UpdateSQL(sqlstring, dbLocation, "pbs.mdb", "", True, "")
            If retStr <> "Success" Then
                Return errorMessage
            End If
            '...insert missing Csgn statistics 
            sqlstring = "insert into csgnstat select distinct csgngrph.part,csgngrph.area from csgngrph left join csgnstat on csgnstat.part = csgngrph.part and csgnstat.area=csgngrph.area where isnull(csgnstat.part) "
            sqlstring += " and csgngrph.part >='" & Replace(firstItemSelected, "'", "''") & "' and csgngrph.part <='" & Replace(lastItemSelected, "'", "''") & "'"
            ' Distinct yields one csgnstat row per part and area pair, although csgngrph holds one
            ' row per month for each pair.
            retStr = UpdateSQL(sqlstring, dbLocation, "pbs.mdb", "", True, "")
            If retStr <> "Success" Then
                Return errorMessage
            End If

            updstr = ""
            ' Each pass appends the four assignments for column number n1. Each assignment copies
            ' one graph field into its column only when the graph row's month is the one that
            ' column stands for.
            For n1 = 1 To 24
                If updstr > "" Then updstr += ","
                updstr += buildstatsql(startmtdStr, n1, "csgnstat", "u", "csgngrph", "salesqty", SalesIncludeUsage)
                updstr += "," & buildstatsql(startmtdStr, n1, "csgnstat", "s", "csgngrph", "salesval", SalesIncludeUsage)
                updstr += "," & buildstatsql(startmtdStr, n1, "csgnstat", "p", "csgngrph", "profitval", SalesIncludeUsage)
                updstr += "," & buildstatsql(startmtdStr, n1, "csgnstat", "x", "csgngrph", "usageqty", SalesIncludeUsage)
            Next
            ' The join pairs a statistics row with every graph month of its part and area. Each
            ' pairing writes just the column whose month it matches and assigns the other columns
            ' back to themselves, so after all pairings each column holds its own month.
            sqlstring = "update csgnstat inner join csgngrph on csgnstat.part=csgngrph.part and csgngrph.area=csgnstat.area SET " & updstr
            ' With startmtd 24291 (Mar 2024) the bound is 24267. That makes column 1 Mar 2022 and
            ' column 24 Feb 2024. Older months match no column, and the current or later months
            ' pass the filter but also match none.
            sqlstring += " where( csgngrph.[month]+csgngrph.[year]*12)  >=" & startmtdStr - 24
            sqlstring += " and csgngrph.part >='" & Replace(firstItemSelected, "'", "''") & "' and csgngrph.part <='" & Replace(lastItemSelected, "'", "''") & "'"
            retStr = UpdateSQL(sqlstring, dbLocation, "pbs.mdb", "", True, "")
            If retStr <> "Success" Then
                Return errorMessage
            End If

            sw.Stop()


            ' An empty return tells the caller that no parts remain after this batch.
            If fltYN Then
                lastItemSelected = ""
            End If
            Return lastItemSelected

        Catch ex As Exception
            ' The "!" prefix keeps an error apart from a resume key or the empty end marker.
            LogError("DataAccess : " & System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message)
            Return "!" & ex.Message
        End Try

    End Function

    ''' <summary>
    ''' Returns one SET fragment of the form "stattbl.statfldN= IIF(...)". The target month index is
    ''' startmtd-25+monthno, so monthno 1 is 24 months before startmtd and monthno 24 is the month
    ''' just before it.
    ''' </summary>
    Friend Function buildstatsql(startmtd As Integer, monthno As Integer, stattbl As String, statfld As String, grphtbl As String, grphfld As String, SalesIncludeUsage As Boolean) As String
        Dim retStr As String

        retStr = " " & stattbl & "." & statfld & Trim(Str(monthno)) & "="
        ' When sales include usage, the x columns hold salesqty plus usageqty. Appending '' and
        ' taking val turns a null into 0, so salesqty 5 with a null usageqty stores 5, and this
        ' branch needs no null test.
        If statfld = "x" And SalesIncludeUsage Then
            ' For startmtd 24291 and monthno 3 the comparison reads "csgngrph.[month] +
            ' csgngrph.[year]*12 = 24269", which is May 2022.
            retStr += " IIF (" & grphtbl & ".[month] + " & grphtbl & ".[year]*12 = " & Trim(Str(startmtd - 24 - 1 + monthno))
            retStr += ",val(" & grphtbl & ".[salesqty] & '') + val(" & grphtbl & ".[usageqty] & ''), " & stattbl & "." & statfld & Trim(Str(monthno)) & ") "
        Else
            retStr += " IIF (" & grphtbl & ".[month] + " & grphtbl & ".[year]*12 = " & Trim(Str(startmtd - 24 - 1 + monthno))
            ' A null graph value keeps the column's current value rather than writing null.
            retStr += " and isnull(" & grphtbl & ".[" & grphfld & "]) = false"

            retStr += "," & grphtbl & ".[" & grphfld & "]," & stattbl & "." & statfld & Trim(Str(monthno)) & ")"
        End If
        Return retStr
    End Function


    ''' <summary>
    ''' Copies each customer's total into that customer's custgrph balance for the period month,
    ''' then rolls total into openbal, working record by record through DAO. Unlike the SQL variant
    ''' it ignores NewPeriodYN and toItem, makes no temp copy, and starts after fromItem rather than
    ''' at it.
    ''' </summary>
    Function GenerateCustomerEOM(dbLocation As String, NewPeriodYN As Boolean, Optional fromItem As String = "", Optional toItem As String = "", Optional maxRecords As Integer = 0, Optional currDate As String = "") As String
        '...update empty months customer grid from EOM
        Dim TableName As String = ""
        Dim sqlstring As String = ""
        Dim lastItemSelected As String = ""
        Dim firstItemSelected As String = ""
        Dim fltYN As Boolean = False
        Dim ActivateCsgn As Boolean = False
        Dim consYN As Boolean = False
        Dim SalesIncludeUsage As Boolean = False
        Dim CustCode As String = ""
        Dim fin As Integer = 0
        Dim dt As DataTable
        Dim currEomMonth As Integer
        Dim currEomYear As Integer
        Dim startYearMth As Integer
        Dim accessdb As Microsoft.Office.Interop.Access.Dao.Database
        Dim dtrec As Microsoft.Office.Interop.Access.Dao.Recordset
        Dim dtgrphrec As Microsoft.Office.Interop.Access.Dao.Recordset
        Dim InfoRow As DataRow
        Dim PbsDate As Date
        Dim Activated999 As Boolean
        Dim sw As Stopwatch
        Dim endYearMth As Integer
        Dim startmtdStr As Integer, endmtdStr As Integer
        Dim lastSalesYearMth As Integer
        Dim currYearMth As Integer

        sw = New Stopwatch
        sw.Start()

        Try


            InfoRow = GetPBSData("Select pbsdate, activated999,CsgnYN,ConsolidateMinMax,SalesIncludeUsage,YearEndMth from info,businfo", "Info", dbLocation, "", 0, False, "", "", False, "").Tables(0).Rows(0)
            PbsDate = InfoRow("PbsDate")
            If currDate > "" Then
                If IsDate(currDate) Then
                    PbsDate = currDate
                Else
                    Return "! Incorrect date format: " & currDate
                End If
            End If
            ' The month and year of the period date form, with custcode, the key of the custgrph
            ' row that gets the balance.
            currEomMonth = Month(PbsDate)
            currEomYear = DatePart("yyyy", PbsDate)
            Activated999 = InfoRow("Activated999")
            ActivateCsgn = InfoRow("CsgnYN")
            consYN = InfoRow("ConsolidateMinMax")
            SalesIncludeUsage = InfoRow("SalesIncludeUsage")


            ' Uses the same paging as the parts query: maxRecords+1 keys after fromItem, where an
            ' extra row means more customers remain.
            sqlstring = "select " & If(maxRecords > 0, "top " & Str(maxRecords + 1), "") & " custcode from customer where custcode > '" & Replace(fromItem, "'", "''") & "' order by custcode"
            dt = GetPBSData(sqlstring, "customer", dbLocation, "", 0, False, "", "", False, "").Tables(0)
            firstItemSelected = fromItem
            If maxRecords > 0 AndAlso dt.Rows.Count > maxRecords Then
                lastItemSelected = dt.Rows(dt.Rows.Count - 2)("custcode")
                fltYN = False
            Else
                If dt.Rows.Count > 0 Then lastItemSelected = dt.Rows(dt.Rows.Count - 1)("custcode") Else lastItemSelected = fromItem
                fltYN = True
            End If
            fin = 6
            If Val(InfoRow("YearEndMth") & "") > 0 Then fin = Val(InfoRow("YearEndMth") & "")
            currYearMth = DatePart("yyyy", PbsDate) * 12 + DatePart("m", PbsDate)
            lastSalesYearMth = currYearMth
            If Month(PbsDate) > fin Then '...yes - is in first financial year
                endYearMth = DatePart("yyyy", PbsDate) * 12 + (fin + 1)
                startmtdStr = lastSalesYearMth
                startYearMth = endYearMth - 12

                endmtdStr = endYearMth - 1


            Else
                endYearMth = (DatePart("yyyy", PbsDate) - 1) * 12 + (fin + 1)
                startmtdStr = lastSalesYearMth
                startYearMth = endYearMth - 12
                endmtdStr = endYearMth - 1

            End If


            '...get open balance of EOM
            accessdb = dbEngine.OpenDatabase(dbLocation & "\pbs.mdb", False, False, ";pwd=" & dbPwd)

            ' The lower bound is exclusive here, so fromItem itself, already handled by the
            ' previous batch, is skipped.
            sqlstring = "Select custcode,openbal,total from customer where custcode >'" & Replace(firstItemSelected, "'", "''") & "' and custcode <= '" & Replace(lastItemSelected, "'", "''") & "' order by custcode"
            dtrec = accessdb.OpenRecordset(sqlstring)

            ' Seek needs a table-type recordset with a current index. The Seek call passes
            ' custcode, year and month, so the "custcode" index must cover those fields in that
            ' order.
            dtgrphrec = accessdb.OpenRecordset("CustGrph")
            dtgrphrec.Index = "custcode"
            fin = 0
            ' RecordCount is nonzero whenever any row exists, so an empty batch skips the loop and
            ' goes straight to closing.
            If dtrec.RecordCount > 0 Then
                dtrec.MoveFirst()
                Do While Not dtrec.EOF
                    '...update opening balance into this month of customerGrph
                    If Val(dtrec.Fields("total").Value & "") <> 0 Then


                        ' Only customers with a nonzero total get a graph entry. A customer whose
                        ' total is zero or blank keeps whatever custgrph holds for that month.
                        dtgrphrec.Seek("=", dtrec.Fields("custcode").Value & "", currEomYear, currEomMonth)
                        ' A missing month row is created with its key fields filled in, while an
                        ' existing one is edited. Either way the balance is set before the update.
                        If dtgrphrec.NoMatch Then
                            AddNewRec(dtgrphrec)
                            dtgrphrec.Fields("custcode").Value = dtrec.Fields("custcode").Value & ""
                            dtgrphrec.Fields("month").Value = currEomMonth
                            dtgrphrec.Fields("year").Value = currEomYear
                        Else
                            EditRec(dtgrphrec)
                        End If
                        dtgrphrec.Fields("balance").Value = Val(dtrec.Fields("total").Value & "")
                        UpdateRec(dtgrphrec)
                    End If

                    ' OpenBal is reset for every customer in the batch, including those with no
                    ' total, where Val of an empty string stores 0.
                    EditRec(dtrec)

                    '...set OpenBal field back for next time
                    dtrec.Fields("OpenBal").Value = Val(dtrec.Fields("Total").Value & "")
                    UpdateRec(dtrec)
                    dtrec.MoveNext()
                    ' fin is reused here as a count of customers processed.
                    fin = fin + 1
                    If fin Mod 100 = 0 Then
                        fin = fin

                    End If


                Loop

            End If

            ' The recordsets are closed before the database that owns them.
            dtrec.Close()
            dtgrphrec.Close()
            accessdb.Close()
            sw.Stop()

            If fltYN Then
                lastItemSelected = ""
            End If
            Return lastItemSelected

        Catch ex As Exception
            LogError("DataAccess : " & System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message)
            ' The normal close calls above are skipped after a failure, so the DAO objects are
            ' released here before the error text is returned.
            CloseQuietly(accessdb, dtrec, dtgrphrec)
            Return "!" & ex.Message
        End Try

    End Function

    ''' <summary>
    ''' Does the same work as GenerateCustomerEOM with three set-based statements per batch over an
    ''' inclusive key range, and returns the same resume key, empty marker or error text.
    ''' </summary>
    Function GenerateCustomerEOMSQL(dbLocation As String, NewPeriodYN As Boolean, Optional fromItem As String = "", Optional toItem As String = "", Optional maxRecords As Integer = 0, Optional currDate As String = "") As String
        Dim InfoRow As DataRow
        Dim PbsDate As Date
        Dim Activated999 As Boolean
        Dim retStr As String, TableName As String
        Dim sqlstring As String
        Dim fltYN As Boolean
        Dim dt As DataTable
        Dim lastItemSelected As String, firstItemSelected As String
        Dim fin As Integer
        Dim sw As Stopwatch
        Dim ActivateCsgn As Boolean
        Dim consYN As Boolean
        Dim startYearMth As Integer, endYearMth As Integer
        Dim startmtdStr As Integer, endmtdStr As Integer
        Dim lastSalesYearMth As Integer
        Dim currYearMth As Integer
        Dim SalesIncludeUsage As Boolean

        TableName = ""
        sqlstring = ""
        retStr = ""
        lastItemSelected = ""
        firstItemSelected = ""
        fltYN = False
        ActivateCsgn = False
        consYN = False

        SalesIncludeUsage = False

        Try
            sw = New Stopwatch
            sw.Start()

            'delete existing temp file and copy blank table
            retStr = copytmpFile(dbLocation, "pbzsql.mdb", "pbssql.mdb")
            If retStr <> "Success" Then
                Return errorMessage
            End If

            InfoRow = GetPBSData("Select pbsdate, activated999,CsgnYN,ConsolidateMinMax,SalesIncludeUsage,YearEndMth from info,businfo", "Info", dbLocation, "", 0, False, "", "", False, "").Tables(0).Rows(0)
            PbsDate = InfoRow("PbsDate")
            If currDate > "" Then
                If IsDate(currDate) Then
                    PbsDate = currDate
                Else
                    Return "! Incorrect date format: " & currDate
                End If
            End If
            Activated999 = InfoRow("Activated999")
            ActivateCsgn = InfoRow("CsgnYN")
            consYN = InfoRow("ConsolidateMinMax")
            SalesIncludeUsage = InfoRow("SalesIncludeUsage")

            Dim sw2 As New Stopwatch
            sw2.Start()
            sqlstring = "select " & If(maxRecords > 0, "top " & Str(maxRecords + 1), "") & " custcode from customer where custcode > '" & Replace(fromItem, "'", "''") & "' order by custcode"
            dt = GetPBSData(sqlstring, "customer", dbLocation, "", 0, False, "", "", False, "").Tables(0)
            firstItemSelected = fromItem
            If maxRecords > 0 AndAlso dt.Rows.Count > maxRecords Then
                lastItemSelected = dt.Rows(dt.Rows.Count - 2)("custcode")
                fltYN = False
            Else
                If dt.Rows.Count > 0 Then lastItemSelected = dt.Rows(dt.Rows.Count - 1)("custcode") Else lastItemSelected = fromItem
                fltYN = True
            End If
            sw2.Stop()

            fin = 6
            If Val(InfoRow("YearEndMth") & "") > 0 Then fin = Val(InfoRow("YearEndMth") & "")
            currYearMth = DatePart("yyyy", PbsDate) * 12 + DatePart("m", PbsDate)
            lastSalesYearMth = currYearMth
            If Month(PbsDate) > fin Then '...yes - is in first financial year
                endYearMth = DatePart("yyyy", PbsDate) * 12 + (fin + 1)
                startmtdStr = lastSalesYearMth
                startYearMth = endYearMth - 12

                endmtdStr = endYearMth - 1


            Else
                endYearMth = (DatePart("yyyy", PbsDate) - 1) * 12 + (fin + 1)
                startmtdStr = lastSalesYearMth
                startYearMth = endYearMth - 12
                endmtdStr = endYearMth - 1

            End If


            '...update the open balance to the latest balance
            sqlstring = "update customer set openbal= iif(isnull(total),0,total)"
            ' A null total becomes an opening balance of 0, the same result Val gives in the DAO
            ' variant.
            sqlstring += " where custcode >='" & Replace(firstItemSelected, "'", "''") & "' and custcode <='" & Replace(lastItemSelected, "'", "''") & "'"
            retStr = UpdateSQL(sqlstring, dbLocation, "pbs.mdb", "", True, "")
            If retStr <> "Success" Then
                Return errorMessage
            End If

            '...update empty months customer grid from EOM
            sqlstring = "insert into custgrph select customer.custcode as custcode," & Month(PbsDate) & " as [month], " & DatePart("yyyy", PbsDate) & " as [year]"
            ' The left join, with the isnull test, finds the customers that have no custgrph row
            ' for the period month and year.
            sqlstring += " from customer left join custgrph on (customer.custcode = custgrph.custcode and custgrph.[month]=" & Month(PbsDate) & " and custgrph.[year] = " & DatePart("yyyy", PbsDate) & " )"
            sqlstring += " where isnull(custgrph.custcode) "
            sqlstring += " and customer.custcode >='" & Replace(firstItemSelected, "'", "''") & "' and customer.custcode <='" & Replace(lastItemSelected, "'", "''") & "'"
            ' This filter matches the balance update below, so each row that update can reach
            ' either already existed or was just inserted here.
            sqlstring += " and customer.total<>0 and not isnull(customer.total)"
            ' The insert must run before the balance update so that new rows receive a balance.
            ' The insert itself fills only custcode, month and year.
            retStr = UpdateSQL(sqlstring, dbLocation, "pbs.mdb", "", True, "")
            If retStr <> "Success" Then
                Return errorMessage
            End If

            '...update balance for the month from customer Eom
            sqlstring = "Update custgrph inner join customer on  (customer.custcode=custgrph.custcode and custgrph.[month]=" & Month(PbsDate) & " and custgrph.[year] = " & DatePart("yyyy", PbsDate) & ")"
            ' Existing month rows for customers whose total is zero or null keep their previous
            ' balance.
            sqlstring += " set custgrph.balance = customer.total where (not isnull(customer.total) and customer.total <>0)"
            sqlstring += " and customer.custcode >='" & Replace(firstItemSelected, "'", "''") & "' and customer.custcode <='" & Replace(lastItemSelected, "'", "''") & "'"
            retStr = UpdateSQL(sqlstring, dbLocation, "pbs.mdb", "", True, "")
            If retStr <> "Success" Then
                Return errorMessage
            End If


            sw.Stop()


            ' An empty return means every customer after the starting key has been handled.
            If fltYN Then
                lastItemSelected = ""
            End If
            Return lastItemSelected

        Catch ex As Exception
            LogError("DataAccess : " & System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message)
            Return "!" & ex.Message
        End Try

    End Function

End Class
