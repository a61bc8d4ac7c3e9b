' Moves the system to a new period and rebuilds per-product order and stock totals from
' transaction lines, in batches of parts. SetNewPeriodSQL moves Info.PbsDate to the first of the
' next month and stores the newest stktrans uid in BusInfo. The three Generate methods share one
' paging scheme. Given fromItem, each picks the next maxRecords parts, zeroes the target columns
' for that part range, then overwrites them from a grouped derived table joined on part. Each
' returns the last part done so the caller can pass it back as fromItem, "" once the parts run
' out, or text starting with "!" on failure. All of them work through the instance's sqldb
' connection and the shared strUpdate, strDT and errorMessage fields, and GenerateProductOrdersSQL
' also purges old and orphaned order lines when fromItem is empty.
Imports System.Math
Imports System.Text.RegularExpressions

Partial Public Class GenerateStatistics

    ''' <summary>
    ''' Returns "Success", or "!" plus the error text, which is also logged and kept in
    ''' errorMessage.
    ''' </summary>
    Public Function SetNewPeriodSQL(dblocation As String)
        Try
            If sqldb.open(dblocation, "") = False Then Throw New System.Exception(sqldb.ErrorMessage)
            ' The three settings tables are cross-joined and only row 0 is read, so each is
            ' expected to hold one row; only PbsDate is used here.
            Dim bi As DataRow = sqldb.getData("Select pbsdate, activated999, CsgnYN, BOMonths, COMonths, SOMonths,IndustryStyle,YearEndMth from info,pbsinfo,businfo", "").Tables(0).Rows(0)
            Dim lcLastPeriodDate As Date = CType(bi("PbsDate"), Date)
            ' Adding a month, formatting with a literal "01" and parsing the text back gives the
            ' first day of the following month: 15 January becomes 1 February, and 20 December
            ' becomes 1 January of the next year. The parse back uses the current culture to read
            ' the dd/MMM/yyyy text.
            Dim lcCurrentDate As Date = CType(DateAdd(DateInterval.Month, 1, lcLastPeriodDate).ToString("01/MMM/yyyy"), Date)
            ' PeriodNo and YearNo come from the new date, so the December example stores PeriodNo
            ' 1 and a YearNo one higher than before.
            strUpdate = "Update Info set PbsDate = '" & lcCurrentDate.ToString("01/MMM/yyyy") & "', PeriodNo =" & Month(lcCurrentDate) & ",YearNo = " & Year(lcCurrentDate)
            If sqldb.UpdateData(strUpdate) = False Then Throw New System.Exception(sqldb.ErrorMessage)

            Dim sqlQuery As String = ""
            Dim tmp As DataSet
            sqlQuery = "select top 1 uid from stktrans order by uid desc"
            tmp = sqldb.getData(sqlQuery, "")
            ' A DataSetName beginning with "!" is treated as an error from getData and sent to the
            ' shared catch path.
            If Mid(tmp.DataSetName, 1, 1) = "!" Then Throw New System.Exception(tmp.DataSetName)
            ' An empty stktrans has no uid to record, so lastmthuid is left as it is.
            If tmp.Tables(0).Rows.Count > 0 Then
                ' Str puts a leading space before a positive number, so Trim is needed to write
                ' the highest uid as plain numeric SQL text.
                Dim currentID As Double = CType(tmp.Tables(0).Rows(0)("UID"), Double)
                strUpdate = "Update BusInfo set lastmthuid = " & Trim(Str(currentID))
                If sqldb.UpdateData(strUpdate) = False Then Throw New System.Exception(sqldb.ErrorMessage)
            End If
            sqldb.close()
            Return "Success"
        Catch ex As System.Exception
            LogError("DataAccess : " & System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message)
            errorMessage = "!" & ex.Message
            If sqldb.isOpen = True Then sqldb.close()
            Return "!" & ex.Message
        End Try
    End Function
    ''' <summary>
    ''' Recomputes per-product order totals for one batch of parts. fromItem is the last part of the
    ''' previous batch (empty on the first call), a non-empty toItem fixes the range directly,
    ''' maxRecords caps the batch (0 means no cap), and a non-empty currDate overrides the period
    ''' date. NewPeriodYN moves the period date to the first of the next month first.
    ''' </summary>
    Public Function GenerateProductOrdersSQL(ByVal dbLocation As String, ByVal NewPeriodYN As Boolean, Optional ByVal fromItem As String = "", Optional ByVal toItem As String = "", Optional ByVal maxRecords As Integer = 0, Optional ByVal currDate As String = "") As String
        Try
            Dim sqlQuery As String = ""
            Dim fItem As String = ""
            Dim tItem As String = ""
            Dim endofFile As Boolean = False
            Dim csgnYN As Boolean = False
            Dim BOmonths As Integer = 0
            Dim COmonths As Integer = 0
            Dim SOmonths As Integer = 0

            Dim stpwatch As New System.Diagnostics.Stopwatch
            stpwatch.Start()
            If sqldb.open(dbLocation, "") = False Then Throw New System.Exception(sqldb.ErrorMessage)
            'Get details from Pbsinfo
            Dim ci As DataRow = sqldb.getData("Select pbsdate, activated999, CsgnYN, BOMonths, COMonths, SOMonths,IndustryStyle,YearEndMth from info,pbsinfo,businfo", "").Tables(0).Rows(0)
            Dim PbsDate As Date = CType(ci("PbsDate"), Date)
            If NewPeriodYN Then
                PbsDate = CType(DateAdd(DateInterval.Month, 1, PbsDate).ToString("01/MMM/yyyy"), Date)
            End If
            ' A valid currDate replaces the date outright, so it wins over NewPeriodYN. An
            ' unparseable one closes the connection and returns an "!" message before anything is
            ' changed.
            If currDate > "" Then
                If IsDate(currDate) Then
                    PbsDate = CType(currDate, Date)
                Else
                    sqldb.close()
                    Return "! Incorrect date format: " & currDate
                End If
            End If
            Dim activated999 As Boolean = CType(ci("Activated999"), Boolean)
            csgnYN = CType(ci("CsgnYN"), Boolean)
            Dim IndustryStyle As String = Trim(ci("industryStyle") & "")

            ' Housekeeping runs only when fromItem is empty, which is the first batch of a paged
            ' run, so the purges happen once per run rather than once per batch.
            If fromItem = "" Then
                ' Val turns a blank or non-numeric setting into 0, and 0 switches that purge off.
                BOmonths = Val(ci("BOMonths") & "")
                COmonths = Val(ci("COMonths") & "")
                SOmonths = Val(ci("SOMonths") & "")
                Dim olddate As Date
                'Delete BO's up to xx months old if option selected
                If BOmonths > 0 Then
                    ' The cutoff sits one month further back than the setting. With BOmonths 3 and
                    ' a period date of 1 June, olddate is 1 February, and lines matched by 'BO*'
                    ' that are due on or before that day are deleted.
                    olddate = DateAdd(DateInterval.Month, (BOmonths + 1) * -1, PbsDate)
                    strUpdate = "Delete from stktrans where id like 'BO*' and stktrans.duedate <=#" & olddate.ToString("dd/MMM/yyyy") & "#"
                    If Not sqldb.UpdateData(strUpdate) Then Throw New System.Exception(sqldb.ErrorMessage)
                End If

                If COmonths > 0 Then
                    olddate = DateAdd(DateInterval.Month, (COmonths + 1) * -1, PbsDate)
                    ' Customer order lines are purged only when they are not suspended and were
                    ' not entered from 'POS'. Suspended lines feed the jcord totals below.
                    strUpdate = "Delete from stktrans where id like 'CO*' and stktrans.duedate <=#" & olddate.ToString("dd/MMM/yyyy") & "# and suspended=false and enteredfrom<>'POS'"
                    If Not sqldb.UpdateData(strUpdate) Then Throw New System.Exception(sqldb.ErrorMessage)
                End If

                If SOmonths > 0 Then
                    olddate = DateAdd(DateInterval.Month, (SOmonths + 1) * -1, PbsDate)
                    strUpdate = "Delete from stktrans where id like 'SO*' and stktrans.duedate <=#" & olddate.ToString("dd/MMM/yyyy") & "#"
                    If Not sqldb.UpdateData(strUpdate) Then Throw New System.Exception(sqldb.ErrorMessage)
                End If

                ' For CO and SO, lines with a part greater than '.' and an ord of 0 are removed.
                ' Rows with a null part are left alone.
                strUpdate = "DELETE FROM Stktrans WHERE stktrans.id like 'CO*' and stktrans.part is not null and stktrans.part>'.' and stktrans.ord=0"
                If Not sqldb.UpdateData(strUpdate) Then Throw New System.Exception(sqldb.ErrorMessage)
                strUpdate = "DELETE FROM Stktrans WHERE stktrans.id like 'SO*' and stktrans.part is not null and stktrans.part>'.' and stktrans.ord=0"
                If Not sqldb.UpdateData(strUpdate) Then Throw New System.Exception(sqldb.ErrorMessage)
                ' Orphans are removed in two steps. Rows whose id has no match in the other table
                ' are first tagged 'DELETE' in a text column, then deleted by that tag.
                strUpdate = "update stktrans set stktrans.reference ='DELETE' from stktrans left join pbstrans on pbstrans.id=stktrans.id where  stktrans.id like 'CO*' and pbstrans.id is NULL"
                If Not sqldb.UpdateData(strUpdate) Then Throw New System.Exception(sqldb.ErrorMessage)
                strUpdate = "Delete  from stktrans where stktrans.reference ='DELETE' and stktrans.id like 'CO*'"
                If Not sqldb.UpdateData(strUpdate) Then Throw New System.Exception(sqldb.ErrorMessage)
                strUpdate = "update stktrans set stktrans.reference ='DELETE' from  stktrans left join pbstrans on pbstrans.id=stktrans.id where  stktrans.id like 'SO*' and pbstrans.id is NULL"
                If Not sqldb.UpdateData(strUpdate) Then Throw New System.Exception(sqldb.ErrorMessage)
                strUpdate = "Delete  from stktrans where stktrans.reference ='DELETE' and stktrans.id like 'SO*'"
                If Not sqldb.UpdateData(strUpdate) Then Throw New System.Exception(sqldb.ErrorMessage)
                ' The header-side cleanup runs after the line-side deletes. A pbstrans CO header
                ' whose lines were all removed by the earlier steps in this block therefore has no
                ' match left and is deleted here.
                strUpdate = "update pbstrans set pbstrans.custcode ='DELETE' from pbstrans left join stktrans on stktrans.id=pbstrans.id where  pbstrans.id like 'CO*' and stktrans.id is NULL"
                If Not sqldb.UpdateData(strUpdate) Then Throw New System.Exception(sqldb.ErrorMessage)
                strUpdate = "Delete  from pbstrans where pbstrans.custcode ='DELETE' and pbstrans.id like 'CO*'"
                If Not sqldb.UpdateData(strUpdate) Then Throw New System.Exception(sqldb.ErrorMessage)
                ' SO headers are tagged through suppcode instead of custcode, then deleted by that
                ' tag.
                strUpdate = "update pbstrans set pbstrans.suppcode ='DELETE' from pbstrans left join stktrans on stktrans.id=pbstrans.id where  pbstrans.id like 'SO*'  and stktrans.id is NULL"
                If Not sqldb.UpdateData(strUpdate) Then Throw New System.Exception(sqldb.ErrorMessage)
                strUpdate = "Delete  from pbstrans where pbstrans.suppcode ='DELETE' and pbstrans.id like 'SO*'"
                If Not sqldb.UpdateData(strUpdate) Then Throw New System.Exception(sqldb.ErrorMessage)
            End If

            ' Paging asks for one row more than maxRecords. With maxRecords 100 and 101 rows back,
            ' tItem is the 100th part (index Count-2), and the 101st only shows that more remain.
            ' With 100 or fewer rows, tItem is the last part and endofFile is set. With no rows,
            ' tItem falls back to fromItem.
            If toItem = "" Then
                ' The batch is chosen with part > fromItem, but the range used below is inclusive,
                ' so the previous batch's last part is recomputed too. Quotes in part codes are
                ' doubled before the codes are embedded in SQL text.
                sqlQuery = "select " & If(maxRecords > 0, "top " & Str(maxRecords + 1), "") & " part from product where part > '" & Replace(fromItem, "'", "''") & "' order by part"
                Dim tb As DataTable
                tb = sqldb.getData(sqlQuery, "").Tables(0)
                fItem = fromItem
                If maxRecords > 0 AndAlso tb.Rows.Count > maxRecords Then
                    tItem = tb.Rows(tb.Rows.Count - 2)("Part")
                    endofFile = False '10JUL2013
                Else
                    If tb.Rows.Count > 0 Then tItem = tb.Rows(tb.Rows.Count - 1)("Part") Else tItem = fromItem
                    endofFile = True
                End If
            Else
                fItem = fromItem
                tItem = toItem
            End If
            Dim fItemSql As String = Replace(fItem, "'", "''")
            Dim tItemSql As String = Replace(tItem, "'", "''")

            ' Zeroing the whole range first is what clears products with no remaining order lines.
            ' The later UPDATE uses an inner join and only reaches parts that still appear in
            ' stktrans.
            strUpdate = "update product set custordqty=0,custordval=0,suppordqty=0,suppordval=0,bkordqty=0,bkordval=0,jcordqty=0,jcordval=0"
            strUpdate += " where part >='" & fItemSql & "' and part <='" & tItemSql & "'"
            If Not sqldb.UpdateData(strUpdate) Then Throw New System.Exception(sqldb.ErrorMessage)

            Dim yearEndMth As Integer = 6
            If Val(ci("YearEndMth") & "") > 0 Then yearEndMth = Val(ci("YearEndMth") & "")
            Dim CurrMth As Integer = Year(PbsDate) * 12 + Month(PbsDate)
            Dim YearEndMth12, YearStartMth, YearStartMth12 As Integer
            If Month(PbsDate) > yearEndMth Then
                YearEndMth12 = Year(PbsDate) * 12 + (yearEndMth + 1)
                YearStartMth = CurrMth
                YearStartMth12 = YearEndMth12 - 12
                YearEndMth12 = YearEndMth12 - 1
            Else
                YearEndMth12 = (Year(PbsDate) - 1) * 12 + (yearEndMth + 1)
                YearStartMth = CurrMth
                YearStartMth12 = YearEndMth12 - 12
                YearEndMth12 = YearEndMth12 - 1
            End If

            ' The derived table sums per part. Non-suspended CO lines give the custord quantity
            ' and nett value, suspended CO lines give jcord, and SO lines give suppord with a
            ' value of supp times product.lastcost. BO lines give bkord.
            strUpdate = "(SELECT stktrans.part"
            strUpdate += ", sum(iif(stktrans.trntype='CO' and suspended=false,stktrans.supp,0)) AS [custordqty]"
            strUpdate += ", sum(iif(stktrans.trntype='CO'  and suspended=false,stktrans.nett,0)) AS [custordval]"
            strUpdate += ", sum(iif(stktrans.trntype='CO' and suspended=true,stktrans.supp,0)) AS [jcordqty]"
            strUpdate += ", sum(iif(stktrans.trntype='CO' and suspended=true,stktrans.nett,0)) AS [jcordval]"
            strUpdate += ", sum(iif(stktrans.trntype='SO' ,stktrans.supp,0)) AS [suppordqty]"
            strUpdate += ", sum(iif(stktrans.trntype='SO' ,stktrans.supp*product.lastcost,0)) AS [suppordval]"
            strUpdate += ", sum(iif(stktrans.trntype='BO' ,stktrans.supp,0)) AS [bkordqty]"
            strUpdate += ", sum(iif(stktrans.trntype='BO' ,stktrans.nett,0)) AS [bkordval]"

            strUpdate += " from stktrans inner join product on stktrans.part=product.part"
            strUpdate += " where stktrans.part >='" & fItemSql & "' and stktrans.part <='" & tItemSql & "'"
            ' Lines are filtered by id pattern but placed in columns by trntype. A line whose
            ' trntype is not CO, SO or BO passes the filter but adds to no column.
            strUpdate += " and  (id  like 'BO*' or id  like 'CO*' or id like 'SO*')"
            strUpdate += " GROUP BY stktrans.part"
            strUpdate += ") as dvdt_stktrans"

            ' strDT and strUpdate are instance fields, reused here as scratch space for the
            ' derived-table text and the final statement.
            strDT = strUpdate
            strUpdate = "UPDATE product set"
            strUpdate += "  product.[custordqty]=isnull(dvdt_stktrans.[custordqty],0)"
            strUpdate += ", product.[custordval]=isnull(dvdt_stktrans.[custordval],0)"
            strUpdate += ", product.[suppordqty]=isnull(dvdt_stktrans.[suppordqty],0)"
            strUpdate += ", product.[suppordval]=isnull(dvdt_stktrans.[suppordval],0)"
            strUpdate += ", product.[bkordqty]=isnull(dvdt_stktrans.[bkordqty],0)"
            strUpdate += ", product.[bkordval]=isnull(dvdt_stktrans.[bkordval],0)"
            strUpdate += ", product.[jcordqty]=isnull(dvdt_stktrans.[jcordqty],0)"
            strUpdate += ", product.[jcordval]=isnull(dvdt_stktrans.[jcordval],0)"

            strUpdate += "  from product INNER JOIN " & strDT & " ON product.part=dvdt_stktrans.part"
            If Not sqldb.UpdateData(strUpdate) Then Throw New System.Exception(sqldb.ErrorMessage)

            stpwatch.Stop()
            ' A return of "" marks the last batch. Any other part code is meant to be passed back
            ' as fromItem, and text starting with "!" has to be checked for before the value is
            ' treated as a part.
            If endofFile = True Then tItem = ""
            sqldb.close()
            Return tItem
        Catch ex As System.Exception
            LogError("DataAccess : " & System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message)
            errorMessage = "!" & ex.Message
            If sqldb.isOpen = True Then sqldb.close()
            Return "!" & ex.Message
        End Try
    End Function

    ''' <summary>
    ''' Uses the same date handling and paging as GenerateProductOrdersSQL, but writes the totals to
    ''' prodcsgn rows keyed by part and area, and runs no purge of order lines.
    ''' </summary>
    Public Function GenerateProductAreaOrdersSQL(ByVal dbLocation As String, ByVal NewPeriodYN As Boolean, Optional ByVal fromItem As String = "", Optional ByVal toItem As String = "", Optional ByVal maxRecords As Integer = 0, Optional ByVal currDate As String = "") As String
        Try
            Dim sqlQuery As String = ""
            Dim fItem As String = ""
            Dim tItem As String = ""
            Dim endofFile As Boolean = False
            Dim stpwatch As New System.Diagnostics.Stopwatch
            stpwatch.Start()
            If sqldb.open(dbLocation, "") = False Then Throw New System.Exception(sqldb.ErrorMessage)
            ' This version reads only info and businfo.
            Dim di As DataRow = sqldb.getData("Select pbsdate, activated999,YearEndMth from info,businfo", "").Tables(0).Rows(0)
            Dim pbsdate As Date = CType(di("PbsDate"), Date)
            If NewPeriodYN Then
                pbsdate = CType(DateAdd(DateInterval.Month, 1, pbsdate).ToString("01/MMM/yyyy"), Date)
            End If
            If currDate > "" Then
                If IsDate(currDate) Then
                    pbsdate = CType(currDate, Date)
                Else
                    sqldb.close()
                    Return "! Incorrect date format: " & currDate
                End If
            End If
            Dim activated999 As Boolean = CType(di("Activated999"), Boolean)

            If toItem = "" Then
                sqlQuery = "select " & If(maxRecords > 0, "top " & Str(maxRecords + 1), "") & " part from product where part > '" & Replace(fromItem, "'", "''") & "' order by part"
                Dim tb As DataTable
                tb = sqldb.getData(sqlQuery, "").Tables(0)
                fItem = fromItem
                If maxRecords > 0 AndAlso tb.Rows.Count > maxRecords Then
                    tItem = tb.Rows(tb.Rows.Count - 2)("Part")
                    endofFile = False '10JUL2013
                Else
                    If tb.Rows.Count > 0 Then tItem = tb.Rows(tb.Rows.Count - 1)("Part") Else tItem = fromItem
                    endofFile = True
                End If
            Else
                fItem = fromItem
                tItem = toItem
            End If
            Dim fItemSql As String = Replace(fItem, "'", "''")
            Dim tItemSql As String = Replace(tItem, "'", "''")

            ' Zeroing prodcsgn over the range clears area rows that no longer have open orders,
            ' because the later update only reaches joined rows.
            strUpdate = "update prodcsgn set custordqty=0,custordval=0,suppordqty=0,suppordval=0,bkordqty=0,bkordval=0,jcordqty=0,jcordval=0"
            strUpdate += " where part >='" & fItemSql & "' and part <='" & tItemSql & "'"
            If Not sqldb.UpdateData(strUpdate) Then Throw New System.Exception(sqldb.ErrorMessage)

            Dim yearEndMth As Integer = 6
            If Val(di("YearEndMth") & "") > 0 Then yearEndMth = Val(di("YearEndMth") & "")
            Dim CurrMth As Integer = Year(pbsdate) * 12 + Month(pbsdate)
            Dim YearEndMth12, YearStartMth, YearStartMth12 As Integer
            If Month(pbsdate) > yearEndMth Then
                YearEndMth12 = Year(pbsdate) * 12 + (yearEndMth + 1)
                YearStartMth = CurrMth
                YearStartMth12 = YearEndMth12 - 12
                YearEndMth12 = YearEndMth12 - 1
            Else
                YearEndMth12 = (Year(pbsdate) - 1) * 12 + (yearEndMth + 1)
                YearStartMth = CurrMth
                YearStartMth12 = YearEndMth12 - 12
                YearEndMth12 = YearEndMth12 - 1
            End If

            ' Grouping by part and fromarea gives one total per part per area. The join below
            ' matches prodcsgn.area to stktrans.fromarea, so lines from an area that has no
            ' prodcsgn row for that part update nothing.
            strUpdate = "(SELECT stktrans.part,stktrans.fromarea"
            strUpdate += ", sum(iif(stktrans.trntype='CO' and suspended=false ,stktrans.supp,0)) AS [custordqty]"
            strUpdate += ", sum(iif(stktrans.trntype='CO' and suspended=false ,stktrans.nett,0)) AS [custordval]"
            strUpdate += ", sum(iif(stktrans.trntype='CO' and suspended=true ,stktrans.supp,0)) AS [jcordqty]"
            strUpdate += ", sum(iif(stktrans.trntype='CO' and suspended=true ,stktrans.nett,0)) AS [jcordval]"
            strUpdate += ", sum(iif(stktrans.trntype='SO' ,stktrans.supp,0)) AS [suppordqty]"
            strUpdate += ", sum(iif(stktrans.trntype='SO' ,stktrans.supp*product.lastcost,0)) AS [suppordval]"
            strUpdate += ", sum(iif(stktrans.trntype='BO' ,stktrans.supp,0)) AS [bkordqty]"
            strUpdate += ", sum(iif(stktrans.trntype='BO'  ,stktrans.nett,0)) AS [bkordval]"

            strUpdate += " from stktrans inner join product on stktrans.part=product.part"
            strUpdate += " where stktrans.part >='" & fItemSql & "' and stktrans.part <='" & tItemSql & "'"
            strUpdate += " and  (id  like 'BO*' or id  like 'CO*' or id like 'SO*')"
            strUpdate += " GROUP BY stktrans.part, stktrans.fromarea"
            strUpdate += ") as dvdt_stktrans"

            strDT = strUpdate
            strUpdate = "UPDATE prodcsgn set"
            strUpdate += "  prodcsgn.[custordqty]=isnull(dvdt_stktrans.[custordqty],0)"
            strUpdate += ", prodcsgn.[custordval]=isnull(dvdt_stktrans.[custordval],0)"
            strUpdate += ", prodcsgn.[suppordqty]=isnull(dvdt_stktrans.[suppordqty],0)"
            strUpdate += ", prodcsgn.[suppordval]=isnull(dvdt_stktrans.[suppordval],0)"
            strUpdate += ", prodcsgn.[bkordqty]=isnull(dvdt_stktrans.[bkordqty],0)"
            strUpdate += ", prodcsgn.[bkordval]=isnull(dvdt_stktrans.[bkordval],0)"
            strUpdate += ", prodcsgn.[jcordqty]=isnull(dvdt_stktrans.[jcordqty],0)"
            strUpdate += ", prodcsgn.[jcordval]=isnull(dvdt_stktrans.[jcordval],0)"

            strUpdate += "  from prodcsgn INNER JOIN " & strDT & " ON (prodcsgn.part=dvdt_stktrans.part and prodcsgn.area=dvdt_stktrans.fromarea)"
            If Not sqldb.UpdateData(strUpdate) Then Throw New System.Exception(sqldb.ErrorMessage)

            stpwatch.Stop()
            If endofFile = True Then tItem = ""
            sqldb.close()
            Return tItem
        Catch ex As System.Exception
            LogError("DataAccess : " & System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message)
            errorMessage = "!" & ex.Message
            If sqldb.isOpen = True Then sqldb.close()
            Return "!" & ex.Message
        End Try
    End Function
    ''' <summary>
    ''' Rolls area stock up to product level. product.instkqty becomes the sum of prodcsgn.instkqty
    ''' over included areas, using the same part batches, date handling and return values as the
    ''' other Generate methods.
    ''' </summary>
    Public Function GenerateProductAreaQtySQL(ByVal dbLocation As String, ByVal NewPeriodYN As Boolean, Optional ByVal fromItem As String = "", Optional ByVal toItem As String = "", Optional ByVal maxRecords As Integer = 0, Optional ByVal currDate As String = "") As String
        Try
            Dim sqlQuery As String = ""
            Dim fItem As String = ""
            Dim tItem As String = ""
            Dim endofFile As Boolean = False
            Dim stpwatch As New System.Diagnostics.Stopwatch
            Dim OneRecordYN As Boolean = False
            Dim ConsolidateMaxMins As Boolean = False

            stpwatch.Start()
            ' GenerateProductStatisticsSQL calls this on its own open connection; a call from the
            ' service opens one here and closes it at the end.
            Dim opened As Boolean = Not sqldb.isOpen
            If opened AndAlso sqldb.open(dbLocation, "") = False Then Throw New System.Exception(sqldb.ErrorMessage)
            Dim ci As DataRow = sqldb.getData("Select pbsdate, activated999,CsgnYN,ConsolidateMinMax from info,businfo", "").Tables(0).Rows(0)
            Dim PbsDate As Date = CType(ci("PbsDate"), Date)
            If NewPeriodYN Then
                PbsDate = CType(DateAdd(DateInterval.Month, 1, PbsDate).ToString("01/MMM/yyyy"), Date)
            End If
            If currDate > "" Then
                If IsDate(currDate) Then
                    PbsDate = CType(currDate, Date)
                Else
                    If opened Then sqldb.close()
                    Return "! Incorrect date format: " & currDate
                End If
            End If
            Dim activated999 As Boolean = CType(ci("Activated999"), Boolean)
            ConsolidateMaxMins = CType(ci("ConsolidateMinMax"), Boolean)

            If toItem = "" Then
                sqlQuery = "select " & If(maxRecords > 0, "top " & Str(maxRecords + 1), "") & " part from product where part > '" & Replace(fromItem, "'", "''") & "' order by part"
                Dim tb As DataTable
                tb = sqldb.getData(sqlQuery, "").Tables(0)
                fItem = fromItem
                If maxRecords > 0 AndAlso tb.Rows.Count > maxRecords Then
                    tItem = tb.Rows(tb.Rows.Count - 2)("Part")
                    endofFile = False '10JUL2013
                Else
                    If tb.Rows.Count > 0 Then tItem = tb.Rows(tb.Rows.Count - 1)("Part") Else tItem = fromItem
                    endofFile = True
                End If
            Else
                fItem = fromItem
                tItem = toItem
            End If
            Dim fItemSql As String = Replace(fItem, "'", "''")
            Dim tItemSql As String = Replace(tItem, "'", "''")
            stpwatch.Start()

            ' instkqty is zeroed across the range first, because the later join only updates
            ' products that have included area stock.
            strUpdate = "update product set instkqty = 0"
            If OneRecordYN And ConsolidateMaxMins Then
                strUpdate += ",minlvlqty=0, maxlvlqty=0,minlvlval=0,maxlvlval=0"
            End If

            strUpdate += " where part >='" & fItemSql & "' and part <='" & tItemSql & "'"
            If Not sqldb.UpdateData(strUpdate) Then Throw New System.Exception(sqldb.ErrorMessage)

            strUpdate = "(SELECT part"
            strUpdate += ",sum(prodcsgn.instkqty) As instkqty"
            If OneRecordYN And ConsolidateMaxMins Then
                strUpdate += ",sum(prodcsgn.minlvlqty) As minlvlqty,sum(prodcsgn.maxlvlqty) As maxlvlqty"
            End If

            ' An area counts only if it is greater than '.' and has a CsgnArea row with exclude
            ' false. Areas with no CsgnArea row drop out through the inner join.
            strUpdate += " FROM prodcsgn inner Join CsgnArea on ProdCsgn.Area = CsgnArea.Area"
            strUpdate += " where prodcsgn.part >='" & fItemSql & "' and prodcsgn.part <='" & tItemSql & "' and prodcsgn.area > '.' and csgnarea.exclude = false "
            strUpdate += " GROUP BY prodcsgn.part"

            strUpdate += ") as dvdt_prodcsgn"
            strDT = strUpdate
            strUpdate = "UPDATE product SET"
            strUpdate += " product.[instkqty]=isnull(dvdt_prodcsgn.[instkqty],0)"
            If OneRecordYN And ConsolidateMaxMins Then
                strUpdate += ", product.[minlvlqty]=isnull(dvdt_prodcsgn.[minlvlqty],0)"
                strUpdate += ", product.[maxlvlqty]=isnull(dvdt_prodcsgn.[maxlvlqty],0)"
                strUpdate += ", product.minlvlval = dvdt_prodcsgn.minlvlqty*isnull(product.avecost,0)"
                strUpdate += ", product.maxlvlval = dvdt_prodcsgn.maxlvlqty*isnull(product.avecost,0)"
            End If

            strUpdate += "  from product INNER JOIN " & strDT & " ON product.part=dvdt_prodcsgn.part"
            strUpdate += " where product.part >='" & fItemSql & "' and product.part <='" & tItemSql & "'"
            If OneRecordYN And ConsolidateMaxMins Then
                strUpdate += " and (dvdt_prodcsgn.instkqty<>0 or dvdt_prodcsgn.minlvlqty<>0 or  dvdt_prodcsgn.maxlvlqty<>0)"
            Else
                ' Only nonzero sums are written, so a product whose included areas total 0 keeps
                ' the zero set above.
                strUpdate += " and dvdt_prodcsgn.instkqty<>0"
            End If

            If Not sqldb.UpdateData(strUpdate) Then Throw New System.Exception(sqldb.ErrorMessage)

            stpwatch.Stop()
            ' Like the other Generate methods, this returns "" after the last batch and otherwise
            ' the last part processed.
            If endofFile = True Then tItem = ""
            If opened Then sqldb.close()
            Return tItem
        Catch ex As System.Exception
            LogError("DataAccess : " & System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message)
            errorMessage = "!" & ex.Message
            If sqldb.isOpen = True Then sqldb.close()
            Return "!" & ex.Message
        End Try
    End Function
End Class
