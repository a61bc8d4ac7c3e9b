' Rebuilds two sets of rolling 24-month statistics in the Access database pbs.mdb, working through
' ranges of item codes in batches. GenerateProductAreaGraphs totals each consignment part's stock
' transactions by area and month into CsgnGrph. GenerateCustStat24 copies each customer's monthly
' sales and profit from custgrph into the columns s1 to s24 and p1 to p24 of CustStat. Both read
' settings through sqldb and open pbs.mdb through dbEngine. Each returns the last code it handled,
' an empty string in the cases noted below, or text starting with "!" on error. Each range
' excludes its start and includes its end, so a returned code passed back as fromItem resumes
' after that code.
Imports Microsoft.Office.Interop
Imports System.Data.SqlClient
Partial Public Class GenerateStatistics

    ''' <summary>
    ''' Returns "" at once when consignment is turned off. With no toItem, it picks its own batch
    ''' from ProdCsgn, starting after fromItem; with a toItem it uses the given bounds. For each of
    ''' the 24 months ending in pbsDate's month, it zeroes the range's CsgnGrph totals and rewrites
    ''' them from that month's unsuspended stktrans rows.
    ''' </summary>
    Public Function GenerateProductAreaGraphs(ByVal dbLocation As String, Optional ByVal fromItem As String = "", Optional ByVal toItem As String = "", Optional ByVal maxRecords As Integer = 0, Optional ByVal fromDate As String = "") As String
        Dim db As Access.Dao.Database
        Dim rs As Access.Dao.Recordset
        Dim rsGraph As Access.Dao.Recordset
        Dim sql As String = ""
        Dim actualFrom As String = ""
        Dim actualTo As String = ""
        Dim moreRecsAvail As Boolean = False
        Dim csgnYN As Boolean = False
        Dim PeriodStart As Integer = 0
        Dim tfriItem As String = ""
        Dim sw As Stopwatch
        sw = New Stopwatch
        sw.Start()
        ' Maps ^ back to & and ` back to < in both bounds before they are used in seeks and SQL.
        fromItem = fromItem.Replace("^", "&").Replace("`", "<")
        toItem = toItem.Replace("^", "&").Replace("`", "<")
        Try
            Dim row As DataRow
            Dim pbsDate As Date
            Dim activated999 As Boolean
            ' Only the first row of the cross join is used, and an empty result raises an error
            ' that the Catch turns into a "!" reply.
            row = sqldb.getData("Select pbsdate, activated999,CsgnYN,IndustryStyle ,TIUsage from info,pbsinfo,businfo", "").Tables(0).Rows(0)
            pbsDate = row("PbsDate")
            activated999 = row("Activated999")
            Dim tradeType As String = Trim(row("IndustryStyle") & "")
            Dim includeTIUsage As Boolean = row("TIUsage")
            csgnYN = row("CsgnYN")
            If csgnYN = False Then
                Return ""
            End If

            db = dbEngine.OpenDatabase(dbLocation & "\pbs.mdb", False, False, ";pwd=" & PBS.dbPwd)

            If toItem = "" Then
                rs = db.OpenTable("ProdCsgn")
                rs.Index = "Part"

                ' Seek positions on the first part not less than fromItem. An exact match is
                ' stepped past so the batch starts after fromItem, and running off the end falls
                ' back to the last part.
                If fromItem > "" Then
                    rs.Seek(">=", fromItem)
                    If fromItem = rs.Fields("Part").Value & "" Then
                        If rs.EOF = False Then
                            rs.MoveNext()
                        End If
                    End If
                    If rs.EOF = True Then
                        rs.MoveLast()
                    End If
                    actualFrom = rs.Fields("Part").Value & ""
                Else
                    rs.MoveFirst()
                    actualFrom = rs.Fields("Part").Value & ""
                End If

                ' Counts parts until the count passes maxRecords, and actualTo stops on the last
                ' part counted. For example, with maxRecords = 50 and 60 parts left, the loop
                ' stops at count 51, actualTo is the 51st part and moreRecsAvail stays False. With
                ' the default maxRecords = 0, only one part is counted.
                Dim NoOfItems As Integer = 0
                Do While rs.EOF = False
                    actualTo = rs.Fields("Part").Value & ""
                    NoOfItems = NoOfItems + 1
                    If NoOfItems > maxRecords Then
                        Exit Do
                    End If
                    rs.MoveNext()
                Loop
                rs.Close()
                ' A count below maxRecords means the table ran out, and this flag makes the method
                ' return "" instead of a part code.
                If NoOfItems < maxRecords Then
                    moreRecsAvail = True
                Else
                    moreRecsAvail = False
                End If
            Else
                actualFrom = fromItem
                actualTo = toItem
            End If

            Dim graphCust As New Object
            Dim custNo As Integer = 0
            Dim mm As Integer = 0
            Dim prodType As String = ""
            Dim area As String = ""
            Dim tfriLoc As String = ""
            Dim p1 As Integer = 0
            Dim monthSales As Double = 0
            Dim monthUsage As Double = 0
            Dim monthPurch As Double = 0
            Dim monthSalesP As Double = 0
            Dim monthPurchP As Double = 0
            Dim monthProfit As Double = 0
            Dim yearUsage As Double = 0
            Dim yr As Integer = 0
            Dim p As Integer = 0
            Dim custIndx As Integer = 0

            sw.Start()

            'Open the consignment graph
            rsGraph = db.OpenRecordset("CsgnGrph")
            rsGraph.Index = "part"

            'fetch the consignment parts from main database
            sql = "Select ProdCsgn.part,ProdCsgn.Area from ProdCsgn"
            ' The range is part > actualFrom and part <= actualTo, so the start part itself is
            ' left out of this query and of every query below.
            sql = sql & " where ProdCsgn.part > '" & actualFrom.Replace("'", "''") & "' and ProdCsgn.part <= '" & actualTo.Replace("'", "''") & "'"
            sql = sql & " order by ProdCsgn.part"
            Dim tblProdCsgn As DataTable = sqldb.getData(sql, "").Tables(0)
            Dim mth As Integer = 0
            For mth = 1 To 24
                Dim monFrom As String
                ' mth = 24 gives pbsDate's month and mth = 1 the month 23 months earlier. dt is
                ' reset to that month's first day and dtT to its last day, so a February in a
                ' non-leap year runs from 01 to 28.
                Dim dt As DateTime = DateAdd(DateInterval.Month, -24 + mth, pbsDate)
                monFrom = "01/" & MonthName(Month(dt)) & "/" & Year(dt)
                dt = CDate(monFrom)
                Dim monTo As String
                Dim dtT As DateTime = DateAdd(DateInterval.Month, 1, dt)
                dtT = DateAdd(DateInterval.Day, -1, dtT)
                monTo = dtT.ToString("dd/MMM/yyyy")
                Dim rMonth As Integer = Month(dt)
                Dim rYear As Integer = Year(dt)
                'fetch the transactions from month database
                If activated999 = True Then
                    ' With activated999 set, transactions come from the pbo schema's stktrans,
                    ' otherwise from the unqualified one. Both queries select the same columns.
                    sql = "Select part,fromarea,reference,duedate,trntype,ord,supp,price,pretaxprice,nett,profit,cost,enteredfrom from pbo.stktrans "
                Else
                    sql = "Select part,fromarea,reference,duedate,trntype,ord,supp,price,pretaxprice,nett,profit,cost,enteredfrom from stktrans "
                End If
                sql = sql & " where part >'" & actualFrom.Replace("'", "''") & "' and part <= '" & actualTo.Replace("'", "''") & "'"
                sql = sql & " and duedate>=#" & monFrom & "# and duedate <=#" & monTo & "#"
                sql = sql & " and suspended=false"
                Dim tblStkTran As DataTable = sqldb.getData(sql, "").Tables(0)
                ' Zeroes sales, profit and purchase figures for this month across the range before
                ' rewriting. UsageQty is not in this list, and parts with no transactions this
                ' month are not written below.
                Dim sql3 As String = "Update CsgnGrph set SalesQty=0,SalesVal=0,ProfitVal=0,PurchQty=0,PurchVal=0"
                sql3 = sql3 & " where CsgnGrph.year=" & rYear & " And CsgnGrph.month=" & rMonth
                sql3 = sql3 & " and part >'" & actualFrom.Replace("'", "''") & "' and part <= '" & actualTo.Replace("'", "''") & "'"
                db.Execute(sql3)
                ' Sorting on Part lets Find locate a row for a part, and the loop below then scans
                ' forward until the part changes.
                Dim dv As DataView = New DataView(tblStkTran)
                dv.Sort = "Part"
                Dim indx As Integer = 0

                Dim partk As Integer = 0
                For partk = 0 To tblProdCsgn.Rows.Count - 1
                    prodType = Trim(tblProdCsgn.Rows(partk)("part") & "")
                    area = Trim(tblProdCsgn.Rows(partk)("area") & "")
                    ' Totals restart for every part and area pair, so each CsgnGrph row holds one
                    ' month of one part in one area.
                    monthSalesP = 0
                    monthProfit = 0
                    monthSales = 0
                    monthPurch = 0
                    monthPurchP = 0
                    monthUsage = 0

                    indx = dv.Find(prodType)
                    If indx >= 0 Then
                        ' get first part
                        For p1 = indx To dv.Count - 1
                            If Trim(dv(p1)("Part") & "") <> prodType Then
                                Exit For
                            End If

                            ' Only rows whose FromArea equals the consignment area count. IE adds
                            ' to sales quantity, sales value (PreTaxPrice times Supp) and profit,
                            ' and GI adds to purchases. For example, an IE row with Supp 3 and
                            ' PreTaxPrice 2.50 adds 3 to monthSales and 7.50 to monthSalesP.
                            If Trim(dv(p1)("FromArea") & "") = area Then
                                If Trim(dv(p1)("TrnType") & "") = "IE" Then
                                    monthSales += Val(dv(p1)("Supp") & "")
                                    monthSalesP += Val(dv(p1)("PreTaxPrice") & "") * Val(dv(p1)("Supp") & "")
                                    monthProfit += Val(dv(p1)("Profit") & "")
                                End If
                                If Trim(dv(p1)("TrnType") & "") = "GI" Then
                                    monthPurch += Val(dv(p1)("Supp") & "")
                                    monthPurchP += Val(dv(p1)("PreTaxPrice") & "") * Val(dv(p1)("Supp") & "")
                                End If
                                ' KM rows add Supp to usage when entered from KM or GI and
                                ' subtract it otherwise. JC rows add Ord only for the MECH trade
                                ' type and entries from KMF.
                                If Trim(dv(p1)("TrnType") & "") = "KM" Then
                                    If Trim(dv(p1)("EnteredFrom") & "") = "KM" Or Trim(dv(p1)("EnteredFrom") & "") = "GI" Then
                                        monthUsage += Val(dv(p1)("Supp") & "")
                                    Else
                                        monthUsage += Val(dv(p1)("Supp") & "") * -1
                                    End If
                                End If
                                If Trim(dv(p1)("TrnType") & "") = "JC" Then
                                    If UCase(tradeType) = "MECH" And Trim(dv(p1)("EnteredFrom") & "") = "KMF" Then
                                        monthUsage += Val(dv(p1)("Ord") & "")
                                    End If
                                End If
                                ' TI rows reduce purchase quantity and value when TIUsage is off,
                                ' and reduce usage instead when it is on.
                                If Trim(dv(p1)("TrnType") & "") = "TI" Then
                                    If includeTIUsage = False Then
                                        monthPurch += Val(dv(p1)("Supp") & "") * -1
                                        monthPurchP += Val(dv(p1)("PreTaxPrice") & "") * Val(dv(p1)("Supp") & "") * -1
                                    Else
                                        monthUsage += Val(dv(p1)("Supp") & "") * -1
                                    End If
                                End If
                            End If
                        Next
                    End If
                    ' A part with no stktrans row this month gets no CsgnGrph write. A part that
                    ' is found but has no rows for its area is written with zeros.
                    If indx >= 0 Then
                        ' Seeks on part, area, year and month. When nothing matches, AddNewRec is
                        ' called and the four key fields are filled; otherwise EditRec is called
                        ' on the found row. UpdateRec follows the six total assignments.
                        rsGraph.Seek("=", prodType, area, rYear, rMonth)
                        If rsGraph.NoMatch Then
                            AddNewRec(rsGraph)
                            rsGraph.Fields("part").Value = prodType
                            rsGraph.Fields("area").Value = area
                            rsGraph.Fields("Year").Value = rYear
                            rsGraph.Fields("Month").Value = rMonth
                        Else
                            EditRec(rsGraph)
                        End If
                        rsGraph.Fields("SalesQty").Value = monthSales
                        rsGraph.Fields("UsageQty").Value = monthUsage
                        rsGraph.Fields("SalesVal").Value = monthSalesP
                        rsGraph.Fields("ProfitVal").Value = monthProfit
                        rsGraph.Fields("PurchQty").Value = monthPurch
                        rsGraph.Fields("PurchVal").Value = monthPurchP
                        UpdateRec(rsGraph)
                    End If
                Next
            Next
            rsGraph.Close()
            db.Close()
            sw.Stop()

            sw.Stop()
            ' Returns the batch's last part, or "" when the table ran out as flagged above.
            If moreRecsAvail = True Then
                actualTo = ""
            End If
            Return actualTo
        Catch ex As Exception
            PBS.LogError("DataAccess : " & Reflection.MethodBase.GetCurrentMethod().Name, ex.Message)
            PBS.errorMessage = "!" & ex.Message
            Return "!" & ex.Message
        End Try
    End Function

    ''' <summary>
    ''' Rewrites the 24 monthly sales and profit columns of CustStat for one batch of customers. The
    ''' window covers the 24 months ending in pbsDate's month, or in the next month when NewPeriodYN
    ''' is set. Returns the batch's last code, "" when the customer list ran out, or "!" plus the
    ''' message on error.
    ''' </summary>
    Public Function GenerateCustStat24(ByVal dbLocation As String, ByVal NewPeriodYN As Boolean, Optional ByVal fromItem As String = "", Optional ByVal toItem As String = "", Optional ByVal maxRecords As Integer = 0, Optional ByVal currDate As String = "") As String
        Dim db As Access.Dao.Database
        Dim rsM As Access.Dao.Recordset
        Dim rs As Access.Dao.Recordset
        Dim pbsDate As Date
        Dim dtPrev As DateTime
        Dim PeriodStart As Integer = 0
        Dim retBuf As String = ""
        Dim sql As String = ""
        Dim actualFrom As String = ""
        Dim actualTo As String = ""
        Dim moreCustsAvail As Boolean = False
        Dim CsgnYN As Boolean = False
        Dim ConsolidateMinMax As Boolean = False
        Dim includeUsageInSales As Boolean = False
        fromItem = fromItem.Replace("^", "&").Replace("`", "<")
        toItem = toItem.Replace("^", "&").Replace("`", "<")

        Try
            Dim activated999 As Boolean
            Dim rowInfo As DataRow
            Dim sw As Stopwatch
            sw = New Stopwatch
            sw.Start()
            rowInfo = sqldb.getData("Select pbsdate, activated999, csgnYN, ConsolidateMinMax, SalesIncludeUsage from info, businfo", "").Tables(0).Rows(0)
            pbsDate = rowInfo("PbsDate")
            If NewPeriodYN = True Then
                ' Moves to the first day of the following month, so the 24-month window shifts
                ' forward by one month.
                pbsDate = CDate(DateAdd(DateInterval.Month, 1, pbsDate).ToString("01/MMM/yyyy"))
            End If
            activated999 = rowInfo("Activated999")
            CsgnYN = rowInfo("CsgnYN")
            ConsolidateMinMax = rowInfo("ConsolidateMinMax")
            includeUsageInSales = rowInfo("SalesIncludeUsage")

            db = dbEngine.OpenDatabase(dbLocation & "\pbs.mdb", False, False, ";pwd=" & PBS.dbPwd)
            rs = db.OpenRecordset("CustStat")
            rs.Index = "CustCode"

            ' Only the first batch, with no fromItem, runs these deletes on CustStat and custgrph.
            ' A failed update raises an exception carrying sqldb's message.
            If fromItem = "" Then
                strUpdate = "Delete * from CustStat where CustCode like '\*'"
                If sqldb.UpdateData(strUpdate) = False Then
                    Throw New Exception(sqldb.ErrorMessage)
                End If
                strUpdate = "Delete * from custgrph where CustCode like '\*'"
                If sqldb.UpdateData(strUpdate) = False Then
                    Throw New Exception(sqldb.ErrorMessage)
                End If
            End If

            Dim rMonth As Integer
            Dim rYear As Integer
            Dim sqlCust As String
            Dim tblCust As DataTable
            If toItem = "" Then
                ' Fetches one row more than maxRecords, so the extra row shows whether customers
                ' remain after this batch.
                sql = "select top " & Str(maxRecords + 1) & " CustCode from Customer where CustCode > '" & fromItem.Replace("'", "''") & "'order by CustCode"
                tblCust = sqldb.getData(sql, "Customer").Tables(0)
                actualFrom = fromItem
                ' With more than maxRecords rows, the last row belongs to the next batch, so the
                ' row before it ends this one. For example, 51 rows with maxRecords = 50 ends at
                ' row 50.
                If tblCust.Rows.Count > maxRecords And tblCust.Rows.Count > 1 Then
                    actualTo = tblCust.Rows(tblCust.Rows.Count - 2)("CustCode")
                    moreCustsAvail = False
                ElseIf tblCust.Rows.Count > 0 Then
                    actualTo = tblCust.Rows(tblCust.Rows.Count - 1)("CustCode")
                    moreCustsAvail = (tblCust.Rows.Count <= maxRecords)
                Else
                    ' No customers follow fromItem, so the range is empty and "" is returned.
                    actualTo = fromItem
                    moreCustsAvail = True
                End If
            Else
                actualFrom = fromItem
                actualTo = toItem
            End If

            ' Clears all 48 columns for the range first, so months with no custgrph row end up as
            ' zero.
            strUpdate = "update CustStat set "
            strUpdate = strUpdate & "s1=0,s2=0,s3=0,s4=0,s5=0,s6=0,s7=0,s8=0,s9=0,s10=0,s11=0,s12=0"
            strUpdate = strUpdate & ",s13=0,s14=0,s15=0,s16=0,s17=0,s18=0,s19=0,s20=0,s21=0,s22=0,s23=0,s24=0"
            strUpdate = strUpdate & ",p1=0,p2=0,p3=0,p4=0,p5=0,p6=0,p7=0,p8=0,p9=0,p10=0,p11=0,p12=0"
            strUpdate = strUpdate & ",p13=0,p14=0,p15=0,p16=0,p17=0,p18=0,p19=0,p20=0,p21=0,p22=0,p23=0,p24=0"
            strUpdate = strUpdate & " where  CustStat.CustCode >'" & actualFrom.Replace("'", "''") & "' and CustStat.CustCode <='" & actualTo.Replace("'", "''") & "'"
            If sqldb.UpdateData(strUpdate) = False Then
                Throw New Exception(sqldb.ErrorMessage)
            End If

            ' Starts 24 months back, and rMonth is incremented before use. So custX = 1 is 23
            ' months before pbsDate's month, and custX = 24 is that month. Month 12 plus one wraps
            ' to month 1 of the next year.
            dtPrev = DateAdd(DateInterval.Month, -24, pbsDate)
            rMonth = Month(dtPrev)
            rYear = Year(dtPrev)

            sqlCust = ""
            Dim custX As Integer = 1
            For custX = 1 To 24
                rMonth = rMonth + 1
                If rMonth > 12 Then rMonth = 1 : rYear = rYear + 1
                sqlCust = "select  Customer.CustCode,custgrph.salesval,custgrph.profitval "
                sqlCust = sqlCust & " from Customer inner Join custgrph On Customer.CustCode = custgrph.CustCode"
                sqlCust = sqlCust & " where Customer.CustCode >'" & actualFrom.Replace("'", "''") & "' and Customer.CustCode <= '" & actualTo.Replace("'", "''") & "'"
                sqlCust = sqlCust & " and  custgrph.year=" & rYear & " and custgrph.month = " & rMonth
                sqlCust = sqlCust & " order by Customer.CustCode "
                rsM = db.OpenRecordset(sqlCust)

                ' RecordCount is only tested for an empty result, because MoveFirst on an empty
                ' recordset raises an error.
                If rsM.RecordCount > 0 Then
                    rsM.MoveFirst()
                    While rsM.EOF = False
                        ' Customers missing from CustStat are added with their code, and existing
                        ' ones are edited.
                        rs.Seek("=", rsM.Fields("CustCode").Value & "")
                        If rs.NoMatch = False Then
                            EditRec(rs)
                        Else
                            AddNewRec(rs)
                            rs.Fields("CustCode").Value = rsM.Fields("CustCode").Value & ""
                        End If
                        ' custX picks the column, so custX = 7 writes s7 and p7. Values are
                        ' assigned, not added, so if the join yields several custgrph rows for one
                        ' customer in a month, the last one read is kept. Val stops at the
                        ' appended apostrophe, so a null field gives 0.
                        rs.Fields("s" & Trim(Str(custX))).Value = Val(rsM.Fields("SalesVal").Value & "'")
                        rs.Fields("p" & Trim(Str(custX))).Value = Val(rsM.Fields("ProfitVal").Value & "'")
                        UpdateRec(rs)
                        rsM.MoveNext()
                    End While
                End If
                rsM.Close()
            Next

            rs.Close()
            sw.Stop()
            If moreCustsAvail = True Then
                actualTo = ""
            End If
            Return actualTo
        Catch ex As Exception
            PBS.LogError("DataAccess : " & Reflection.MethodBase.GetCurrentMethod().Name, ex.Message)
            ' On error, db and rs are passed to CloseQuietly, and the message is returned with a
            ' leading "!".
            CloseQuietly(db, rs)
            Return ("!" & ex.Message)
        End Try
    End Function

End Class
