' Recomputes the outstanding order totals held on product rows (customer, supplier, back and
' suspended-customer orders, as quantity and value) for one batch of part codes. On the first
' batch it also purges old and orphaned order rows. Control runs from the settings row, through
' that cleanup, to choosing the part range, zeroing those products, summing order lines into
' tmpProduct and copying the sums back onto product. When CsgnYN is set, GenerateProductAreaOrders
' then runs over the same range. The result is "" when the last part was reached, the batch's last
' part code otherwise, and error text on failure.
Partial Public Class GenerateStatistics
    ''' <summary>
    ''' A maxRecords of zero or less removes the batch limit. When toItem is given the range is used
    ''' as is, runToEnd stays False, and toItem itself is returned on success.
    ''' </summary>
    Public Function GenerateProductOrdersSQL(ByVal dbLocation As String, ByVal NewPeriodYN As Boolean, Optional ByVal fromItem As String = "", Optional ByVal toItem As String = "", Optional ByVal maxRecords As Integer = 0, Optional ByVal currDate As String = "") As String
        Try
            Dim SQL As String = ""
            Dim fromPart As String = ""
            Dim ToPart As String = ""
            Dim runToEnd As Boolean = False, e As Boolean = False, CsgnYN As Boolean = False
            Dim datefrom As DateTime, dateto As DateTime

            Dim BO As Integer = 0, CO As Integer = 0, SO As Integer = 0

            Dim sw As New Stopwatch()
            sw.Start()

            ' Any result other than "Success" ends the call before the database is changed.
            Dim ok As String = copytmpFile(dbLocation, "pbzsql.mdb", "pbssql.mdb")
            If (ok <> "Success") Then Return PBS.errorMessage

            ' The three settings tables are queried together and only the first row is read. An
            ' empty result raises, which the catch returns as "!" plus the message.
            Dim InfoRow As DataRow = GetPBSData("Select pbsdate, activated999, CsgnYN, BOMonths, COMonths, SOMonths,IndustryStyle,YearEndMth from info,pbsinfo,businfo", "Info", dbLocation, "", 0, False, "", "", False, "").Tables(0).Rows(0)
            dateto = InfoRow("PbsDate")

            ' The date moves one month on and is then forced to day 01 by formatting it and
            ' converting the string back. A mid-month period date therefore becomes the first of
            ' the following month.
            If NewPeriodYN Then
                dateto = DateAdd(DateInterval.Month, 1, dateto)
                dateto = dateto.ToString("01/MMM/yyyy")
            End If

            ' A non-empty currDate overrides both the stored and the new-period date. Text that
            ' IsDate rejects ends the call with an error string, not an exception.
            If currDate > "" Then
                If IsDate(currDate) Then
                    dateto = CDate(currDate)
                Else
                    Return "! Incorrect date format: " & currDate
                End If
            End If

            e = InfoRow("Activated999")
            CsgnYN = InfoRow("CsgnYN")
            Dim industryStyle As String = Trim(InfoRow("industryStyle") & "")

            ' Purging and orphan cleanup run only when no start part is given, so later batches do
            ' not repeat them.
            If fromItem = "" Then
                BO = Val(InfoRow("BOMonths") & "")
                CO = Val(InfoRow("COMonths") & "")
                SO = Val(InfoRow("SOMonths") & "")
                If BO > 0 Then
                    ' The cutoff keeps one month more than the setting. With BOMonths 3, BO rows
                    ' due on or before four months before dateto are deleted. A zero or unreadable
                    ' setting skips that order type.
                    datefrom = DateAdd(DateInterval.Month, (BO + 1) * -1, dateto)
                    SQL = "Delete * from pbo.stktrans where id like 'BO*' and stktrans.duedate <=#" & datefrom.ToString("dd/MMM/yyyy") & "#"
                    ok = UpdateSQL(SQL, dbLocation, "pbs.mdb", "", True, "")
                    If (ok <> "Success") Then Return PBS.errorMessage
                End If
                If CO > 0 Then
                    datefrom = DateAdd(DateInterval.Month, (CO + 1) * -1, dateto)
                    SQL = "Delete * from pbo.stktrans where id like 'CO*' and stktrans.duedate <=#" & datefrom.ToString("dd/MMM/yyyy") & "# and suspended=false and enteredfrom<>'POS'"
                    ok = UpdateSQL(SQL, dbLocation, "pbs.mdb", "", True, "")
                    If (ok <> "Success") Then Return PBS.errorMessage
                End If
                If SO > 0 Then
                    datefrom = DateAdd(DateInterval.Month, (SO + 1) * -1, dateto)
                    SQL = "Delete * from pbo.stktrans where id like 'SO*' and stktrans.duedate <=#" & datefrom.ToString("dd/MMM/yyyy") & "#"
                    ok = UpdateSQL(SQL, dbLocation, "pbs.mdb", "", True, "")
                    If (ok <> "Success") Then Return PBS.errorMessage
                End If


                ' Orphans are removed by marking through a left join and then deleting the marked
                ' rows. Here, CO stock lines with no pbstrans row of the same id get reference
                ' 'DELETE'.
                SQL = "update pbo.stktrans left join pbo.pbstrans on pbstrans.id=stktrans.id set stktrans.reference ='DELETE' where  stktrans.id like 'CO*' and isnull(pbstrans.id)"
                ok = UpdateSQL(SQL, dbLocation, "pbs.mdb", "", True, "")
                If (ok <> "Success") Then Return PBS.errorMessage

                SQL = "Delete * from stktrans where stktrans.reference ='DELETE' and stktrans.id like 'CO*'"
                ok = UpdateSQL(SQL, dbLocation, "pbs.mdb", "", True, "")
                If (ok <> "Success") Then Return PBS.errorMessage

                SQL = "update pbo.stktrans left join pbo.pbstrans on pbstrans.id=stktrans.id set stktrans.reference ='DELETE' where  stktrans.id like 'SO*' and isnull(pbstrans.id)"
                ok = UpdateSQL(SQL, dbLocation, "pbs.mdb", "", True, "")
                If (ok <> "Success") Then Return PBS.errorMessage

                SQL = "Delete * from stktrans where stktrans.reference ='DELETE' and stktrans.id like 'SO*'"
                ok = UpdateSQL(SQL, dbLocation, "pbs.mdb", "", True, "")
                If (ok <> "Success") Then Return PBS.errorMessage


                ' This is the reverse pass. CO and SO rows in pbstrans with no stock lines left
                ' are marked in custcode or suppcode and then deleted.
                SQL = "update pbo.pbstrans left join pbo.stktrans on stktrans.id=pbstrans.id set pbstrans.custcode ='DELETE' where  pbstrans.id like 'CO*' and isnull(stktrans.id)"
                ok = UpdateSQL(SQL, dbLocation, "pbs.mdb", "", True, "")
                If (ok <> "Success") Then Return PBS.errorMessage

                SQL = "Delete * from pbstrans where pbstrans.custcode ='DELETE' and pbstrans.id like 'CO*'"
                ok = UpdateSQL(SQL, dbLocation, "pbs.mdb", "", True, "")
                If (ok <> "Success") Then Return PBS.errorMessage

                SQL = "update pbo.pbstrans left join pbo.stktrans on stktrans.id=pbstrans.id set pbstrans.suppcode ='DELETE' where  pbstrans.id like 'SO*' and isnull(stktrans.id)"
                ok = UpdateSQL(SQL, dbLocation, "pbs.mdb", "", True, "")
                If (ok <> "Success") Then Return PBS.errorMessage

                SQL = "Delete * from pbstrans where pbstrans.suppcode ='DELETE' and pbstrans.id like 'SO*'"
                ok = UpdateSQL(SQL, dbLocation, "pbs.mdb", "", True, "")
                If (ok <> "Success") Then Return PBS.errorMessage

            End If


            If toItem = "" Then
                'calculate To Product
                Dim sql1 As String = "select " & If(maxRecords > 0, "top " & Str(maxRecords + 1), "") & " part from product where part > '" & Replace(fromItem, "'", "''") & "' order by part"
                Dim ProductLine As DataTable = GetPBSData(sql1, "Product", dbLocation, "", 0, False, "", "", False, "").Tables(0)

                fromPart = fromItem
                ' Example with maxRecords 100: if 101 parts come back, ToPart is the 100th (index
                ' 99) and more remain. With 100 or fewer, the last one returned ends the range and
                ' runToEnd is set.
                If maxRecords > 0 AndAlso ProductLine.Rows.Count > maxRecords Then
                    ToPart = ProductLine.Rows(ProductLine.Rows.Count - 2).Item("Part")
                    runToEnd = False
                Else
                    ' When no part lies beyond fromItem, the range collapses to fromItem alone.
                    If ProductLine.Rows.Count > 0 Then ToPart = ProductLine.Rows(ProductLine.Rows.Count - 1).Item("Part") Else ToPart = fromItem
                    runToEnd = True
                End If
            Else
                fromPart = fromItem
                ToPart = toItem
            End If

            ' Quotes are doubled once here so every later statement can embed the bounds as string
            ' literals. Both bounds are inclusive, so fromPart itself is processed again.
            Dim fromPartSql As String = Replace(fromPart, "'", "''")
            Dim toPartSql As String = Replace(ToPart, "'", "''")

            'currord
            SQL = "update product set custordqty=0,custordval=0,suppordqty=0,suppordval=0,bkordqty=0,bkordval=0,jcordqty=0,jcordval=0"
            SQL = SQL & " where part >='" & fromPartSql & "' and part <='" & toPartSql & "'"

            ' Zeroing comes first because the later update only reaches parts that have a
            ' tmpProduct row. Without it, a product whose orders were all removed would keep its
            ' old totals.
            ok = UpdateSQL(SQL, dbLocation, "pbs.mdb", "", True, "")
            If (ok <> "Success") Then Return PBS.errorMessage

            Dim startMonth As Integer = 6
            If Val(InfoRow("YearEndMth") & "") > 0 Then startMonth = Val(InfoRow("YearEndMth") & "")

            Dim thisYear As Integer = Year(dateto) * 12 + Month(dateto)
            Dim tyStart As Integer = thisYear

            Dim finYearStart As Integer
            Dim finYearEnd As Integer
            Dim finYearEndMth As Integer
            Dim finYearNext As Integer
            If Month(dateto) > startMonth Then
                finYearNext = Year(dateto) * 12 + (startMonth + 1)
                finYearEndMth = tyStart
                finYearStart = finYearNext - 12
                finYearEnd = finYearNext - 1
            Else
                finYearNext = (Year(dateto) - 1) * 12 + (startMonth + 1)
                finYearEndMth = tyStart
                finYearStart = finYearNext - 12
                finYearEnd = finYearNext - 1
            End If

            ' Lines are grouped per part and split by type. CO lines feed the customer totals when
            ' not suspended and the jc totals when suspended. SO lines feed the supplier totals
            ' and BO lines the back-order totals. Null quantities or values count as zero.
            SQL = " INSERT INTO [pbssql].tmpProduct SELECT stktrans.part AS part,"

            SQL = SQL & "  sum(iif(stktrans.trntype='CO'  and isnull(stktrans.supp)=false and suspended=false,stktrans.supp,0)) AS [custordqty]"
            SQL = SQL & ", sum(iif(stktrans.trntype='CO'  and isnull(stktrans.nett)=false and suspended=false,stktrans.nett,0)) AS [custordval]"
            SQL = SQL & ", sum(iif(stktrans.trntype='CO'  and isnull(stktrans.supp)=false and suspended=true,stktrans.supp,0)) AS [jcordqty]"
            SQL = SQL & ", sum(iif(stktrans.trntype='CO' and isnull(stktrans.nett)=false and suspended=true,stktrans.nett,0)) AS [jcordval]"

            SQL = SQL & ", sum(iif(stktrans.trntype='SO' and isnull(stktrans.supp)=false ,stktrans.supp,0)) AS [suppordqty]"
            ' Supplier order value is priced at the product's lastcost rather than read from the
            ' line. For example, 5 units at a lastcost of 2 add 10.
            SQL = SQL & ", sum(iif(stktrans.trntype='SO' and isnull(stktrans.supp)=false ,stktrans.supp*product.lastcost,0)) AS [suppordval]"
            SQL = SQL & ", sum(iif(stktrans.trntype='BO'  and isnull(stktrans.supp)=false,stktrans.supp,0)) AS [bkordqty]"
            SQL = SQL & ", sum(iif(stktrans.trntype='BO'  and isnull(stktrans.nett)=false,stktrans.nett,0)) AS [bkordval]"


            ' Activated999 chooses which stktrans is summed. The join always uses pbs.product, so
            ' lines whose part is missing there are left out.
            If e Then SQL = SQL & " from pbo.stktrans" Else SQL = SQL & " from pbs.stktrans"
            SQL = SQL & " inner join pbs.product on stktrans.part=product.part"
            SQL = SQL + " where stktrans.part >='" & fromPartSql & "' and stktrans.part <='" & toPartSql & "'"
            ' The * is the Access LIKE wildcard, so only ids beginning BO, CO or SO are read.
            SQL = SQL & " and  (id  like 'BO*' or id  like 'CO*' or id like 'SO*')"
            SQL = SQL & " GROUP BY stktrans.part"
            ok = UpdateSQL(SQL, dbLocation, "pbs.mdb", "", True, "")
            If (ok <> "Success") Then Return PBS.errorMessage

            ' Null sums become zero as they are copied onto product. The copy is limited to the
            ' batch range again.
            SQL = "UPDATE product INNER JOIN [pbssql].tmpProduct ON product.part=tmpProduct.part set"
            SQL = SQL & "  product.[custordqty]=iif(isnull(tmpProduct.[custordqty]),0,tmpProduct.[custordqty])"
            SQL = SQL & ", product.[custordval]=iif(isnull(tmpProduct.[custordval]),0,tmpProduct.[custordval])"

            SQL = SQL & ", product.[suppordqty]=iif(isnull(tmpProduct.[suppordqty]),0,tmpProduct.[suppordqty])"
            SQL = SQL & ", product.[suppordval]=iif(isnull(tmpProduct.[suppordval]),0,tmpProduct.[suppordval])"
            SQL = SQL & ", product.[bkordqty]=iif(isnull(tmpProduct.[bkordqty]),0,tmpProduct.[bkordqty])"
            SQL = SQL & ", product.[bkordval]=iif(isnull(tmpProduct.[bkordval]),0,tmpProduct.[bkordval])"
            SQL = SQL & ", product.[jcordqty]=iif(isnull(tmpProduct.[jcordqty]),0,tmpProduct.[jcordqty])"
            SQL = SQL & ", product.[jcordval]=iif(isnull(tmpProduct.[jcordval]),0,tmpProduct.[jcordval])"

            SQL = SQL + " where product.part >='" & fromPartSql & "' and product.part <='" & toPartSql & "'"
            ok = UpdateSQL(SQL, dbLocation, "pbs.mdb", "", True, "")
            If (ok <> "Success") Then Return PBS.errorMessage

            sw.Stop()

            ' Area totals are built over the same range. An error text from that call is rethrown,
            ' so the caller receives a result starting with "!".
            If CsgnYN Then
                Dim retStr As String = GenerateProductAreaOrders(dbLocation, NewPeriodYN, fromPart, ToPart, maxRecords, currDate)
                If Mid(retStr, 1, 1) = "!" Then Throw New Exception(retStr)
            End If

            ' An empty return signals that no parts remain after this batch.
            If runToEnd Then ToPart = ""

            GenerateProductOrdersSQL = ToPart

        Catch ex As Exception
            ' Exceptions are logged under this method's name and returned as text, so callers must
            ' test for a leading "!" rather than catch.
            PBS.LogError("DataAccess : " & System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message)
            GenerateProductOrdersSQL = "!" & ex.Message
        End Try

    End Function

End Class
