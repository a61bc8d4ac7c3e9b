' Copies one year of records out of an old company database into a per-year history file. Every
' step goes through a data service, reached either in process with NetObj.GetSTAFunction or
' remotely with getAsyncDXData at _uploadURL. DoOptimise first asks the service to initialise the
' history databases and flag unpaid stock transactions. For each transaction table it then fetches
' a sorted list of dates and copies rows in date-bounded batches with INSERT ... IN statements,
' and it copies each graph table in a single statement. A service reply that begins with "!"
' becomes an exception, which skips all remaining steps and is reported through errorMessage and a
' False return, while OptimiseDBEvent reports progress along the way.
Option Compare Text
Option Strict Off
Option Explicit On

Imports System.Convert
Imports PeachOnlineServer
Partial Public Class OptimiseDatabase
    ''' <summary>
    ''' n is the history year to extract, and dbversion is passed unchanged to the service's
    ''' initialise call. Returns True only when every request in the sequence succeeded. On the
    ''' first failure it returns False with errorMessage set, and no statement here removes rows
    ''' already inserted into the new file.
    ''' </summary>
    Public Async Function DoOptimise(ByVal n As Integer, ByVal dbversion As Integer) As Task(Of Boolean)
        Dim ok As Boolean
        Dim updateSql As String = ""
        Dim i As Integer = 0
        Dim newDBPath As String
        Dim startDate As String
        Dim endDate As String
        Dim dbname As String
        ' Holds the boundary dates for the current table's batches and is overwritten for each
        ' table in turn.
        Dim dates() As String
        Dim sql As String
        Try
            ' All work happens in the optimise subfolder of DBLocation, where both the source
            ' database named by dbname and the target Pbst<n>.new file live.
            newDBPath = DBLocation & "\optimise"
            ' When n is five years before the year of _dbdate, it is treated as the oldest history
            ' year and its range starts in 1980, so earlier rows are included too. For example,
            ' with _dbdate in 2024, n = 2019 starts at 01/Jan/1980 while n = 2020 starts at
            ' 01/Jan/2020.
            If n = Year(_dbdate) - 5 Then
                startDate = "01/Jan/1980"
            Else
                ' Str gives positive numbers a leading space (Str(2020) is " 2020"), which is why
                ' Trim wraps Str wherever the year is joined into dates, paths or parameters.
                startDate = "01/Jan/" & Trim(Str(n))
            End If
            ' In the year that contains _FileHistoryDate, the range stops at that date instead of
            ' at year end. The graph tables near the end apply the same cutoff by month.
            If Year(_FileHistoryDate) = n Then
                endDate = _FileHistoryDate
            Else
                endDate = "31/Dec/" & Trim(Str(n))
            End If
            ' Activated999 picks which old database supplies the Stktrans and Pbstrans rows. It
            ' also switches on the Trntype exclusions in those two copies.
            If Activated999 Then
                dbname = "pboold.mdb"
            Else
                dbname = "pbsold.mdb"
            End If
            RaiseEvent OptimiseDBEvent("Preparing History " & Str(n))
            ' A request is one string of name=value pairs joined by "&", with f naming the service
            ' function. The same local-or-remote dispatch and "!" check follow every request
            ' below.
            param = "f=initialiseHistoryDatabases&lcn=" & DBLocation & "&historyyear=" & Trim(Str(n)) & "&dbversion=" & Trim(Str(dbversion))
            If localServer Then
                dxResult = NetObj.GetSTAFunction(param)
            Else
                dxResult = Await getAsyncDXData(param, _uploadURL)
            End If

            ' A reply whose first character is "!" is an error text from the service. Throwing it
            ' jumps to the Catch, so none of the later tables are processed.
            If Mid(dxResult, 1, 1) = "!" Then
                Throw New Exception(dxResult)
            End If
            ' Runs over the same start and end dates before any copying. Any FileStatus flags it
            ' sets on Stktrans are therefore in place when the date list and batches below filter
            ' on FileStatus 'U'.
            param = "f=flagunpaidstktrans&db=" & newDBPath & "\" & dbname & "&fromdate = " & startDate & "&todate = " & endDate
            If localServer Then
                dxResult = NetObj.GetSTAFunction(param)
            Else
                dxResult = Await getAsyncDXData(param, _uploadURL)
            End If
            If Mid(dxResult, 1, 1) = "!" Then
                Throw New Exception(dxResult)
            End If

            'if the Stktrans table is not empty
            sql = "Select Stktrans.duedate FROM [Stktrans]"

            ' The date-list query carries the same filters as the copy batches, so batch
            ' boundaries come only from rows that will be copied.
            sql = sql & " where Stktrans.duedate>= #" & startDate & "#  and Stktrans.duedate <= #" & endDate & "#"
            If Activated999 Then
                ' With Activated999 set, rows of Trntype CO, SO, QT and BO are left out of both
                ' the date list and the copies.
                sql = sql & " and (Stktrans.Trntype<>'CO' and Stktrans.Trntype<>'SO' and " _
                & "Stktrans.Trntype<>'QT' and Stktrans.Trntype<>'BO') "
            End If
            ' The isnull test is needed because a null FileStatus makes <>'U' evaluate to unknown
            ' in SQL. Without it, rows with no status would be dropped.
            sql = sql & " and (Stktrans.FileStatus<>'U' or isnull(Stktrans.FileStatus))"

            sql = sql & " order by Stktrans.duedate"
            ' "&" would split the SQL across request parameters, so it is swapped for "^", and "<"
            ' is swapped for a backtick. This lets the whole query travel as the single selectsql
            ' value.
            sql = sql.Replace("&", "^")
            sql = sql.Replace("<", "`")
            ' maxItems goes along as maxrecords. The reply is split on commas and read as dates in
            ' duedate order.
            param = "f=getdatelist&db=" & newDBPath & "\" & dbname & "&selectsql = " & sql & "&maxrecords=" & Trim(Str(maxItems))
            If localServer Then
                dxResult = NetObj.GetSTAFunction(param)
            Else
                dxResult = Await getAsyncDXData(param, _uploadURL)
            End If
            If Mid(dxResult, 1, 1) = "!" Then
                Throw New Exception(dxResult)
            End If
            ' An empty reply leaves dates unset and skips the Stktrans batches entirely.
            If dxResult > "" Then


                dates = dxResult.Split(",")
                ' Each pair of neighbouring dates bounds one batch, so k dates give k-1 batches
                ' and a single date gives none. For example, "01/Jan/2020,15/Mar/2020,30/Jun/2020"
                ' yields a batch up to 15/Mar and a second one from after 15/Mar to 30/Jun.
                For i = 0 To dates.Length - 2
                    ' Pauses 100 ms before each batch request, giving up the thread between
                    ' successive service calls.
                    Await Task.Delay(100)
                    ' Progress reports the upper date of the batch about to be copied.
                    RaiseEvent OptimiseDBEvent("Stktrans #1 Pbst" & Trim(Str(n)) & " :" & dates(i + 1))
                    ' INSERT ... IN names the external target file. Matching rows from the source
                    ' database given by lcn and db are appended to Pbst<n>.New in the same folder.
                    updateSql = "INSERT INTO [Stktrans] In '" & newDBPath & "\Pbst" & Trim(Str(n)) & ".New'" _
                    & " SELECT Stktrans.* FROM [Stktrans]"
                    ' Only the first batch has an inclusive lower bound. Later batches start
                    ' strictly after the previous upper bound, so a row dated exactly on a shared
                    ' boundary is copied once, by the earlier batch.
                    If i = 0 Then
                        updateSql = updateSql & " where Stktrans.duedate>= #" & dates(i) _
                        & "# and Stktrans.duedate <=#" & dates(i + 1) & "#"
                    Else
                        updateSql = updateSql & " where Stktrans.duedate> #" & dates(i) _
                        & "# and Stktrans.duedate <=#" & dates(i + 1) & "#"
                    End If
                    If Activated999 Then
                        updateSql = updateSql & " and (Stktrans.Trntype<>'CO' and Stktrans.Trntype<>'SO' and " _
                       & "Stktrans.Trntype<>'QT' and Stktrans.Trntype<>'BO') "
                    End If
                    updateSql = updateSql & " and (Stktrans.FileStatus<>'U' or isnull(Stktrans.FileStatus))"
                    ' This unescaped form is what the local call receives. The remote branch
                    ' rebuilds param from escaped SQL.
                    param = "f=updatesql&sql=" & updateSql & "&lcn=" & newDBPath & "&db=" & dbname & "&serverip=&ownerlock=true"

                    If localServer Then
                        dxResult = NetObj.GetSTAFunction(param)
                    Else
                        ' Only the remote request swaps "&" and "<" in the update SQL. param is
                        ' then rebuilt so it carries the swapped text.
                        updateSql = updateSql.Replace("&", "^")
                        updateSql = updateSql.Replace("<", "`")
                        param = "f=updatesql&sql=" & updateSql & "&lcn=" & newDBPath & "&db=" & dbname & "&serverip=&ownerlock=true"
                        dxResult = Await getAsyncDXData(param, _uploadURL)
                    End If

                    If Mid(dxResult, 1, 1) = "!" Then
                        Throw New Exception(dxResult)
                    End If
                Next
            End If


            ' Pbstrans repeats the Stktrans pattern (date list, then bounded batches) with its own
            ' filter.
            sql = "Select duedate FROM [Pbstrans]"

            sql = sql & " where pbstrans.duedate>= #" & startDate & "#  and pbstrans.duedate <=#" & endDate & "#"
            If Activated999 Then
                ' Unlike Stktrans, the Activated999 exclusion here covers CO, SO and QT but not
                ' BO.
                sql = sql & " and (Pbstrans.Trntype<>'CO' and Pbstrans.Trntype<>'SO' and Pbstrans.Trntype<>'QT') "
            End If
            ' Keeps rows whose Unpaid is 0 or null, plus every CR or SP row whatever its Unpaid
            ' value. Rows of other types with a nonzero Unpaid are not copied.
            sql = sql & " and ((Unpaid=0 or isnull(PbsTrans.unpaid)) or Trntype='CR' or Trntype='SP')"
            sql = sql & " order by duedate"
            sql = sql.Replace("&", "^")
            sql = sql.Replace("<", "`")
            param = "f=getdatelist&db=" & newDBPath & "\" & dbname & "&selectsql = " & sql & "&maxrecords=" & Trim(Str(maxItems))
            If localServer Then
                dxResult = NetObj.GetSTAFunction(param)
            Else
                dxResult = Await getAsyncDXData(param, _uploadURL)
            End If
            If Mid(dxResult, 1, 1) = "!" Then
                Throw New Exception(dxResult)
            End If
            If dxResult > "" Then


                ' Each reply date becomes a batch boundary, exactly as in the Stktrans loop.
                dates = dxResult.Split(",")
                For i = 0 To dates.Length - 2
                    Await Task.Delay(100)
                    RaiseEvent OptimiseDBEvent("Pbstrans Pbst" & Trim(Str(n)) & " :" & dates(i + 1))
                    updateSql = "INSERT INTO [Pbstrans] IN '" & newDBPath & "\Pbst" & Trim(Str(n)) & ".new'" _
                    & " SELECT * FROM [Pbstrans]"
                    ' Same bounds as the Stktrans batches: inclusive start for the first batch,
                    ' exclusive start after that.
                    If i = 0 Then
                        updateSql = updateSql & " where duedate>= #" & dates(i) _
                        & "# and duedate <=#" & dates(i + 1) & "#"
                    Else
                        updateSql = updateSql & " where duedate> #" & dates(i) _
                        & "# and duedate <=#" & dates(i + 1) & "#"
                    End If
                    If Activated999 Then
                        updateSql = updateSql & " and (Pbstrans.Trntype<>'CO' and Pbstrans.Trntype<>'SO' and Pbstrans.Trntype<>'QT') "
                    End If
                    updateSql = updateSql & " and ((Unpaid=0 or isnull(PbsTrans.unpaid)) or Trntype='CR' or Trntype='SP')"
                    param = "f=updatesql&sql=" & updateSql & "&lcn=" & newDBPath & "&db=" & dbname & "&serverip=&ownerlock=true"
                    If localServer Then
                        dxResult = NetObj.GetSTAFunction(param)
                    Else
                        updateSql = updateSql.Replace("&", "^")
                        updateSql = updateSql.Replace("<", "`")
                        param = "f=updatesql&sql=" & updateSql & "&lcn=" & newDBPath & "&db=" & dbname & "&serverip=&ownerlock=true"
                        dxResult = Await getAsyncDXData(param, _uploadURL)
                    End If

                    If Mid(dxResult, 1, 1) = "!" Then
                        Throw New Exception(dxResult)
                    End If
                Next
            End If

            'clean up transactions
            dbname = "pbsold.mdb"

            ' From here on the source is pbsold.mdb whatever Activated999 chose above. These
            ' tables have no Trntype or status filter, so every row in the date range is copied.
            sql = "Select InvPmt.TrnDate FROM [InvPmt]"
            ' InvPmt is bounded on TrnDate rather than a due date.
            sql = sql & " where InvPmt.TrnDate >= #" & startDate & "#  and InvPmt.TrnDate <=#" & endDate & "#"
            sql = sql & " order by TrnDate"
            sql = sql.Replace("&", "^")
            sql = sql.Replace("<", "`")
            param = "f=getdatelist&db=" & newDBPath & "\" & dbname & "&selectsql = " & sql & "&maxrecords=" & Trim(Str(maxItems))
            If localServer Then
                dxResult = NetObj.GetSTAFunction(param)
            Else
                dxResult = Await getAsyncDXData(param, _uploadURL)
            End If
            If Mid(dxResult, 1, 1) = "!" Then
                Throw New Exception(dxResult)
            End If
            If dxResult > "" Then
                dates = dxResult.Split(",")
                ' Batches over consecutive TrnDate boundaries, first lower bound inclusive and
                ' later ones exclusive.
                For i = 0 To dates.Length - 2
                    Await Task.Delay(100)
                    RaiseEvent OptimiseDBEvent("InvPmt Pbst" & Trim(Str(n)) & " :" & dates(i + 1))
                    ' Appends into the same Pbst<n>.new file as the earlier tables.
                    updateSql = "INSERT INTO [InvPmt] IN '" & newDBPath & "\Pbst" & Trim(Str(n)) & ".new'" _
                    & " SELECT * FROM [InvPmt]"
                    If i = 0 Then
                        updateSql = updateSql & " where TrnDate>= #" & dates(i) _
                        & "# and TrnDate <=#" & dates(i + 1) & "#"
                    Else
                        updateSql = updateSql & " where TrnDate> #" & dates(i) _
                            & "# and TrnDate <=#" & dates(i + 1) & "#"
                    End If
                    param = "f=updatesql&sql=" & updateSql & "&lcn=" & newDBPath & "&db=" & dbname & "&serverip=&ownerlock=true"
                    If localServer Then
                        dxResult = NetObj.GetSTAFunction(param)
                    Else
                        updateSql = updateSql.Replace("&", "^")
                        updateSql = updateSql.Replace("<", "`")
                        param = "f=updatesql&sql=" & updateSql & "&lcn=" & newDBPath & "&db=" & dbname & "&serverip=&ownerlock=true"
                        dxResult = Await getAsyncDXData(param, _uploadURL)
                    End If

                    If Mid(dxResult, 1, 1) = "!" Then
                        Throw New Exception(dxResult)
                    End If
                Next

            End If

            ' COInv and SOInv are both batched on DateOrdered in the same way.
            sql = "Select COInv.DateOrdered FROM [COInv]"
            sql = sql & " where COInv.DateOrdered >= #" & startDate & "#  and COInv.DateOrdered <=#" & endDate & "#"
            sql = sql & " order by DateOrdered"
            sql = sql.Replace("&", "^")
            sql = sql.Replace("<", "`")
            param = "f=getdatelist&db=" & newDBPath & "\" & dbname & "&selectsql = " & sql & "&maxrecords=" & Trim(Str(maxItems))
            If localServer Then
                dxResult = NetObj.GetSTAFunction(param)
            Else
                dxResult = Await getAsyncDXData(param, _uploadURL)
            End If
            If Mid(dxResult, 1, 1) = "!" Then
                Throw New Exception(dxResult)
            End If
            If dxResult > "" Then
                ' Batch pairs come from consecutive DateOrdered values in the reply.
                dates = dxResult.Split(",")
                For i = 0 To dates.Length - 2
                    Await Task.Delay(100)
                    RaiseEvent OptimiseDBEvent("COInv Pbst" & Trim(Str(n)) & " :" & dates(i + 1))
                    updateSql = "INSERT INTO [COInv] IN '" & newDBPath & "\Pbst" & Trim(Str(n)) & ".new'" _
                    & " SELECT * FROM [COInv]"
                    If i = 0 Then
                        updateSql = updateSql & " where DateOrdered>= #" & dates(i) _
                        & "# and DateOrdered <=#" & dates(i + 1) & "#"
                    Else
                        updateSql = updateSql & " where DateOrdered> #" & dates(i) _
                            & "# and DateOrdered <=#" & dates(i + 1) & "#"
                    End If
                    param = "f=updatesql&sql=" & updateSql & "&lcn=" & newDBPath & "&db=" & dbname & "&serverip=&ownerlock=true"
                    If localServer Then
                        dxResult = NetObj.GetSTAFunction(param)
                    Else
                        updateSql = updateSql.Replace("&", "^")
                        updateSql = updateSql.Replace("<", "`")
                        param = "f=updatesql&sql=" & updateSql & "&lcn=" & newDBPath & "&db=" & dbname & "&serverip=&ownerlock=true"
                        dxResult = Await getAsyncDXData(param, _uploadURL)
                    End If

                    If Mid(dxResult, 1, 1) = "!" Then
                        Throw New Exception(dxResult)
                    End If
                Next
            End If

            ' SOInv repeats the COInv steps against its own table.
            sql = "Select SOInv.DateOrdered FROM [SOInv]"
            sql = sql & " where SOInv.DateOrdered >= #" & startDate & "#  and SOInv.DateOrdered <=#" & endDate & "#"
            sql = sql & " order by DateOrdered"
            sql = sql.Replace("&", "^")
            sql = sql.Replace("<", "`")
            param = "f=getdatelist&db=" & newDBPath & "\" & dbname & "&selectsql = " & sql & "&maxrecords=" & Trim(Str(maxItems))
            If localServer Then
                dxResult = NetObj.GetSTAFunction(param)
            Else
                dxResult = Await getAsyncDXData(param, _uploadURL)
            End If
            If Mid(dxResult, 1, 1) = "!" Then
                Throw New Exception(dxResult)
            End If
            If dxResult > "" Then
                ' With no reply dates, this loop is skipped and SOInv contributes no rows.
                dates = dxResult.Split(",")
                For i = 0 To dates.Length - 2
                    Await Task.Delay(100)
                    RaiseEvent OptimiseDBEvent("SOInv Pbst" & Trim(Str(n)) & " :" & dates(i + 1))
                    updateSql = "INSERT INTO [SOInv] IN '" & newDBPath & "\Pbst" & Trim(Str(n)) & ".new'" _
                    & " SELECT * FROM [SOInv]"
                    If i = 0 Then
                        updateSql = updateSql & " where DateOrdered>= #" & dates(i) _
                        & "# and DateOrdered <=#" & dates(i + 1) & "#"
                    Else
                        updateSql = updateSql & " where DateOrdered> #" & dates(i) _
                            & "# and DateOrdered <=#" & dates(i + 1) & "#"
                    End If
                    param = "f=updatesql&sql=" & updateSql & "&lcn=" & newDBPath & "&db=" & dbname & "&serverip=&ownerlock=true"
                    If localServer Then
                        dxResult = NetObj.GetSTAFunction(param)
                    Else
                        updateSql = updateSql.Replace("&", "^")
                        updateSql = updateSql.Replace("<", "`")
                        param = "f=updatesql&sql=" & updateSql & "&lcn=" & newDBPath & "&db=" & dbname & "&serverip=&ownerlock=true"
                        dxResult = Await getAsyncDXData(param, _uploadURL)
                    End If

                    If Mid(dxResult, 1, 1) = "!" Then
                        Throw New Exception(dxResult)
                    End If
                Next
            End If

            ' GLTrn is batched on DueDate over the same start and end dates.
            sql = "Select GLTrn.DueDate FROM [GLTrn]"
            sql = sql & " where GLTrn.DueDate >= #" & startDate & "#  and GLTrn.DueDate <=#" & endDate & "#"
            sql = sql & " order by DueDate"
            sql = sql.Replace("&", "^")
            sql = sql.Replace("<", "`")
            param = "f=getdatelist&db=" & newDBPath & "\" & dbname & "&selectsql = " & sql & "&maxrecords=" & Trim(Str(maxItems))
            If localServer Then
                dxResult = NetObj.GetSTAFunction(param)
            Else
                dxResult = Await getAsyncDXData(param, _uploadURL)
            End If
            If Mid(dxResult, 1, 1) = "!" Then
                Throw New Exception(dxResult)
            End If
            If dxResult > "" Then

                ' Same k-1 batches for k reply dates as the tables above.
                dates = dxResult.Split(",")
                For i = 0 To dates.Length - 2
                    Await Task.Delay(100)
                    RaiseEvent OptimiseDBEvent("GLTrn Pbst" & Trim(Str(n)) & " :" & dates(i + 1))
                    updateSql = "INSERT INTO [GLTrn] IN '" & newDBPath & "\Pbst" & Trim(Str(n)) & ".new'" _
                    & " SELECT * FROM [GLTrn]"
                    If i = 0 Then
                        updateSql = updateSql & " where DueDate >= #" & dates(i) _
                        & "# and DueDate <=#" & dates(i + 1) & "#"
                    Else
                        updateSql = updateSql & " where DueDate> #" & dates(i) _
                            & "# and DueDate <=#" & dates(i + 1) & "#"
                    End If
                    param = "f=updatesql&sql=" & updateSql & "&lcn=" & newDBPath & "&db=" & dbname & "&serverip=&ownerlock=true"
                    If localServer Then
                        dxResult = NetObj.GetSTAFunction(param)
                    Else
                        updateSql = updateSql.Replace("&", "^")
                        updateSql = updateSql.Replace("<", "`")
                        param = "f=updatesql&sql=" & updateSql & "&lcn=" & newDBPath & "&db=" & dbname & "&serverip=&ownerlock=true"
                        dxResult = Await getAsyncDXData(param, _uploadURL)
                    End If
                    If Mid(dxResult, 1, 1) = "!" Then
                        Throw New Exception(dxResult)
                    End If
                Next

            End If

            ' The graph tables are selected by Year and Month columns rather than dates. Each is
            ' copied in one statement, without a date list or batching.
            RaiseEvent OptimiseDBEvent("ProdGrph Pbst" & Trim(Str(n)))
            updateSql = "INSERT INTO [ProdGrph] IN '" & newDBPath & "\Pbst" & Trim(Str(n)) & ".new'" _
            & " SELECT * FROM [ProdGrph]"
            ' In the cutoff year, only months before the month of _FileHistoryDate are copied. For
            ' example, a cutoff of 15/Apr/2020 with n = 2020 copies months 1 to 3, so April graph
            ' rows are not copied although transactions up to 15 April were.
            If n = Year(_FileHistoryDate) Then
                updateSql = updateSql & " where ProdGrph.Year = " & n _
                & " and Month <" & Month(_FileHistoryDate)
            Else
                updateSql = updateSql & " where ProdGrph.Year = " & n
            End If
            param = "f=updatesql&sql=" & updateSql & "&lcn=" & newDBPath & "&db=" & dbname & "&serverip=&ownerlock=true"
            If localServer Then
                dxResult = NetObj.GetSTAFunction(param)
            Else
                ' Here the swap turns the "<" in "Month <" into a backtick for the remote request.
                updateSql = updateSql.Replace("&", "^")
                updateSql = updateSql.Replace("<", "`")
                param = "f=updatesql&sql=" & updateSql & "&lcn=" & newDBPath & "&db=" & dbname & "&serverip=&ownerlock=true"
                dxResult = Await getAsyncDXData(param, _uploadURL)
            End If
            If Mid(dxResult, 1, 1) = "!" Then
                Throw New Exception(dxResult)
            End If

            ' CsgnGrph uses the same year and month rule as ProdGrph.
            RaiseEvent OptimiseDBEvent("CsgnGrph Pbst" & Trim(Str(n)))
            updateSql = "INSERT INTO [CsgnGrph] IN '" & newDBPath & "\Pbst" & Trim(Str(n)) & ".new'" _
            & " SELECT * FROM [CsgnGrph]"
            If n = Year(_FileHistoryDate) Then
                updateSql = updateSql & " where CsgnGrph.Year = " & n _
                    & " and Month <" & Month(_FileHistoryDate)
            Else
                updateSql = updateSql & " where CsgnGrph.Year = " & n
            End If
            param = "f=updatesql&sql=" & updateSql & "&lcn=" & newDBPath & "&db=" & dbname & "&serverip=&ownerlock=true"
            If localServer Then
                dxResult = NetObj.GetSTAFunction(param)
            Else
                updateSql = updateSql.Replace("&", "^")
                updateSql = updateSql.Replace("<", "`")
                param = "f=updatesql&sql=" & updateSql & "&lcn=" & newDBPath & "&db=" & dbname & "&serverip=&ownerlock=true"
                dxResult = Await getAsyncDXData(param, _uploadURL)
            End If

            If Mid(dxResult, 1, 1) = "!" Then
                Throw New Exception(dxResult)
            End If

            ' CustGrph is copied with the same year and month rule.
            RaiseEvent OptimiseDBEvent("CustGrph Pbst" & Trim(Str(n)))
            updateSql = "INSERT INTO [CustGrph] IN '" & newDBPath & "\Pbst" & Trim(Str(n)) & ".new'" _
            & " SELECT * FROM [CustGrph]"
            If n = Year(_FileHistoryDate) Then
                updateSql = updateSql & " where CustGrph.Year = " & n _
                    & " and Month <" & Month(_FileHistoryDate)
            Else
                updateSql = updateSql & " where CustGrph.Year = " & n
            End If
            param = "f=updatesql&sql=" & updateSql & "&lcn=" & newDBPath & "&db=" & dbname & "&serverip=&ownerlock=true"
            If localServer Then
                dxResult = NetObj.GetSTAFunction(param)
            Else
                updateSql = updateSql.Replace("&", "^")
                updateSql = updateSql.Replace("<", "`")
                param = "f=updatesql&sql=" & updateSql & "&lcn=" & newDBPath & "&db=" & dbname & "&serverip=&ownerlock=true"
                dxResult = Await getAsyncDXData(param, _uploadURL)
            End If

            If Mid(dxResult, 1, 1) = "!" Then
                Throw New Exception(dxResult)
            End If

            ' SuppGrph is the last table copied; its success lets the method report True.
            RaiseEvent OptimiseDBEvent("SuppGrph Pbst" & Trim(Str(n)))
            updateSql = "INSERT INTO [SuppGrph] IN '" & newDBPath & "\Pbst" & Trim(Str(n)) & ".new'" _
            & " SELECT * FROM [SuppGrph]"
            If n = Year(_FileHistoryDate) Then
                updateSql = updateSql & " where SuppGrph.Year = " & n _
                    & " and Month <" & Month(_FileHistoryDate)
            Else
                updateSql = updateSql & " where SuppGrph.Year = " & n
            End If
            param = "f=updatesql&sql=" & updateSql & "&lcn=" & newDBPath & "&db=" & dbname & "&serverip=&ownerlock=true"
            If localServer Then
                dxResult = NetObj.GetSTAFunction(param)
            Else
                updateSql = updateSql.Replace("&", "^")
                updateSql = updateSql.Replace("<", "`")
                param = "f=updatesql&sql=" & updateSql & "&lcn=" & newDBPath & "&db=" & dbname & "&serverip=&ownerlock=true"
                dxResult = Await getAsyncDXData(param, _uploadURL)
            End If

            If Mid(dxResult, 1, 1) = "!" Then
                Throw New Exception(dxResult)
            End If

            ' Reached only when no request above returned a "!" reply.
            ok = True
        Catch ex As Exception
            ' The failure goes into errorMessage with a leading "!", the same error form the
            ' service replies use, and is not rethrown. Callers must test the Boolean result and
            ' read errorMessage for the reason.
            errorMessage = "!" & ex.Message
            ok = False
        End Try

        Return ok

    End Function

End Class
