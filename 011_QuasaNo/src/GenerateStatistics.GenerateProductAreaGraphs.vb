' Rebuilds the monthly consignment graph totals (sales, usage, purchases and profit) that are kept
' per part and area in the CsgnGrph table of pbs.mdb, covering the 24 months that end with the
' system's PBS date. System flags are read through GetPBSData. Through DAO, the code then either
' pages through ProdCsgn from fromItem to pick a batch of parts or uses the explicit
' fromItem..toItem range. For each month it loads the stock transactions for that range, resets
' that month's graph rows, and writes one summed CsgnGrph row for each part/area pair that has
' transactions. The returned part lets a caller ask for the next batch; an empty string ends the
' paging, and a leading "!" carries an error message.
Imports GemBox.Spreadsheet
Imports System.Web.UI.WebControls
Imports System.Data.SqlClient
Imports System.IO.Compression
Imports System.Web.Services
Imports System.Web.Script.Services
Imports Microsoft.Reporting.WebForms
Imports System.Reflection


Imports Microsoft.Office
Imports Microsoft.Office.Interop.Access.Dao
Imports System.Runtime.InteropServices

Partial Public Class GenerateStatistics


    ''' <summary>
    ''' Returns the last part processed so the caller can resume from it. Returns "" when paging has
    ''' finished or consignment is switched off, and "!" plus the exception message on failure. With
    ''' maxRecords at its default of 0, each paging call covers a single part.
    ''' </summary>
    Public Function GenerateProductAreaGraphs(ByVal dbLocation As String, Optional ByVal fromItem As String = "", Optional ByVal toItem As String = "", Optional ByVal maxRecords As Integer = 0, Optional ByVal fromDate As String = "") As String
        Dim dt As DataTable
        Dim productdb As Microsoft.Office.Interop.Access.Dao.Database
        Dim csgnBrowseDs As DataSet
        Dim sql As String = ""
        Dim sql2 As String
        Dim sql3 As String
        Dim toAnal As Boolean
        Dim fromAnal As Boolean
        Dim toPart As String = ""
        Dim fromPart As String = ""
        Dim cnt As Integer
        Dim infoDs As DataSet
        Dim pbsDate As Date
        Dim product As Microsoft.Office.Interop.Access.Dao.Recordset
        Dim productView As DataView
        Dim pbsDb As DataTable
        Dim csgnGrph As Microsoft.Office.Interop.Access.Dao.Recordset
        Dim auds As DataTable
        Dim audsView As DataView
        Dim AsInfo As DataRow
        Dim onlinePbs As Boolean
        Dim csgnYesNo As Boolean = False
        Dim fromMonth As Date
        Dim toMonth As Date
        Dim fromMth As Date
        Dim iCtr As Integer
        Dim obj As Object
        Dim part, area As String
        Dim lr As Integer
        Dim cr As Integer
        Dim salesQty As Double
        Dim purchQty As Double
        Dim USageQty As Double
        Dim Errors As Integer = 0
        Dim salesVal As Double
        Dim purchVal As Double
        Dim profitVal As Double
        Dim inAreas As String
        Dim industryStyle As String
        Dim err As Boolean
        Dim enteredFrom As String = ""
        Dim msg As String = ""
        Dim b As Integer
        Dim c As Integer
        Dim grphFound As Boolean
        Dim f As Integer
        Dim fromYr As Integer
        Dim toYr As Integer
        Dim bValue As Double
        Dim fValue As Double
        Dim usageValue As Double
        Dim opMthFound As Boolean
        Dim storesDs As DataTable
        Dim sr As Integer
        Dim storesView As DataView
        Dim mthName As String
        Dim mDate As Date
        Dim mth As Integer
        Dim yr As Integer
        Dim dateTo As String
        Dim dateFrom As String
        Dim pDate As Date
        Dim pDateTo As Date
        Dim sw As New Stopwatch
        Dim creditValue As Boolean
        Dim activated999 As Boolean
        Dim sr1 As Integer
        Dim toPartExists As Boolean

        toPartExists = False
        sw.Start()
        ' Callers pass "&" as "^" and "<" as "`", so these replacements restore the real part
        ' codes before they are used in seeks and SQL.
        fromItem = fromItem.Replace("^", "&").Replace("`", "<")
        toItem = toItem.Replace("^", "&").Replace("`", "<")
        Try


            'get from info table
            AsInfo = GetPBSData("Select pbsdate, activated999,CsgnYN,IndustryStyle ,TIUsage from info,pbsinfo,businfo", "Info", dbLocation, "", 0, False, "", "", False, "").Tables(0).Rows(0)
            ' Only the first row of the info/pbsinfo/businfo query is used. pbsDate anchors the
            ' 24-month window, activated999 chooses the stktrans source, IndustryStyle and TIUsage
            ' steer how usage is summed, and CsgnYN gates the whole run.
            pbsDate = AsInfo("PbsDate")
            activated999 = AsInfo("Activated999")
            industryStyle = Trim(AsInfo("IndustryStyle") & "")
            creditValue = AsInfo("TIUsage")
            csgnYesNo = AsInfo("CsgnYN")
            ' With consignment switched off, nothing is touched and "" is returned, which a paging
            ' caller reads as finished.
            If Not csgnYesNo Then
                Return ""
            End If


            ' The DAO handle stays open until the end of the month loop because both the CsgnGrph
            ' recordset and the reset UPDATE statements use it.
            productdb = dbEngine.OpenDatabase(dbLocation & "\pbs.mdb", False, False, ";pwd=" & PBS.dbPwd)


            ' With no toItem, the batch is chosen by walking ProdCsgn in Part index order,
            ' starting after fromItem.
            If toItem = "" Then

                product = productdb.OpenTable("ProdCsgn")
                product.Index = "Part"
                If fromItem > "" Then
                    product.Seek(">=", fromItem)
                    ' An exact match means fromItem was the last part of the previous batch, so
                    ' the cursor moves one step further to avoid doing that part twice.
                    If fromItem = product.Fields("Part").Value & "" Then
                        If Not product.EOF Then
                            product.MoveNext()
                        End If
                    End If
                    ' If fromItem is beyond the last part, the cursor falls back to the last
                    ' record so that fromPart still holds a real part.
                    If product.EOF Then
                        product.MoveLast()
                    End If
                    fromPart = product.Fields("Part").Value & ""

                Else
                    product.MoveFirst()
                    fromPart = product.Fields("Part").Value & ""
                End If

                sr1 = 0
                While Not product.EOF
                    toPart = product.Fields("Part").Value & ""   'last part start
                    sr1 = sr1 + 1
                    ' toPart is assigned before the count is checked, so it ends on the
                    ' (maxRecords+1)th part. For example, with maxRecords = 2 the parts p1, p2 and
                    ' p3 are read, the loop exits at p3 with sr1 = 3, and the range becomes
                    ' p1..p3.
                    If sr1 > maxRecords Then Exit While
                    product.MoveNext()
                End While
                product.Close()
                ' sr1 stays below maxRecords only when the table ran out first; that case sets the
                ' flag that makes the function return "" at the end.
                If sr1 < maxRecords Then
                    toPartExists = True
                Else
                    toPartExists = False
                End If

            Else
                ' With an explicit range, toPartExists stays False, so toItem is returned
                ' unchanged.
                fromPart = fromItem
                toPart = toItem
            End If
            obj = New Object
            lr = 0
            cr = 0
            part = ""
            area = ""
            inAreas = ""
            f = 0
            salesQty = 0
            USageQty = 0
            purchQty = 0
            salesVal = 0
            purchVal = 0
            profitVal = 0
            usageValue = 0
            cnt = 0
            b = 0
            c = 0
            sw.Start()
            csgnGrph = productdb.OpenRecordset("CsgnGrph")
            csgnGrph.Index = "part"

            sql = "Select ProdCsgn.part,ProdCsgn.Area from ProdCsgn"
            ' Quotes are doubled so that part codes containing apostrophes still form valid SQL
            ' literals.
            sql = sql & " where ProdCsgn.part >= '" & fromPart.Replace("'", "''") & "' and ProdCsgn.part <= '" & toPart.Replace("'", "''") & "'"

            sql = sql & " order by ProdCsgn.part"
            ' auds lists every ProdCsgn part/area pair in the range. It drives the per-month
            ' writes, so only pairs present in ProdCsgn get CsgnGrph rows.
            auds = GetPBSData(sql, "ProdCsgn", dbLocation, "pbs.mdb", 0, False, "", "", False, "").Tables(0)

            iCtr = 0
            For iCtr = 1 To 24

                ' iCtr = 1 gives the month 23 months before pbsDate, and iCtr = 24 gives pbsDate's
                ' own month, so the window is 24 whole months.
                fromMth = DateAdd(DateInterval.Month, -24 + iCtr, pbsDate)

                dateFrom = "01/" & MonthName(Month(fromMth), False) & "/" & Year(fromMth)
                fromMth = CDate(dateFrom)
                ' Adding one month to the first of the month and then subtracting one day gives
                ' the month's last day, which is the inclusive upper bound for duedate.
                toMonth = DateAdd(DateInterval.Month, 1, fromMth)
                toMonth = DateAdd(DateInterval.Day, -1, toMonth)
                dateTo = toMonth.ToString("dd/MMM/yyyy")
                mth = Month(fromMth)
                yr = Year(fromMth)
                ' activated999 only switches the table source between pbo.stktrans and
                ' pbs.stktrans; the selected columns are the same in both branches.
                If activated999 Then
                    sql = "Select part,fromarea,reference,duedate,trntype,ord,supp,price,pretaxprice,nett,profit,cost,enteredfrom from pbo.stktrans "
                Else
                    sql = "Select part,fromarea,reference,duedate,trntype,ord,supp,price,pretaxprice,nett,profit,cost,enteredfrom from pbs.stktrans "
                End If

                sql = sql & " where part >='" & fromPart.Replace("'", "''") & "' and part <= '" & toPart.Replace("'", "''") & "'"
                ' The # delimiters are Access date literals; suspended transactions are left out
                ' of every total.
                sql = sql & " and duedate>=#" & dateFrom & "# and duedate <=#" & dateTo & "#"
                sql = sql & " and suspended=false"

                '2) generate stocktran data for that month 
                'first create dataview of stocktrans
                pbsDb = GetPBSData(sql, "Stktrans", dbLocation, "pbs.mdb", 0, False, "", "", False, "").Tables(0)
                ' The month's rows for the whole part range are zeroed first, so a part/area with
                ' no transactions this month keeps zero sales, profit and purchases instead of
                ' stale figures.
                sql2 = "Update CsgnGrph set SalesQty=0,SalesVal=0,ProfitVal=0,PurchQty=0,PurchVal=0"
                sql2 = sql2 & " where CsgnGrph.year=" & yr & " And CsgnGrph.month=" & mth
                '3) update relevant csgngrph with sales and purch data on a part basis by deleting  month and restoring data
                sql2 = sql2 & " and part >='" & fromPart.Replace("'", "''") & "' and part <= '" & toPart.Replace("'", "''") & "'"
                productdb.Execute(sql2)
                ' Sorting by Part lets Find return the first row for a part, and the inner loop
                ' then reads the following rows until the part changes.
                productView = New DataView(pbsDb)
                productView.Sort = "Part"
                ' find record in csgngrph , add totals to that, based on part,area.year,mth
                sr = 0
                sr1 = 0
                For sr1 = 0 To auds.Rows.Count - 1
                    part = Trim("" & auds.Rows(sr1)("part"))
                    area = Trim("" & auds.Rows(sr1)("area"))

                    salesVal = 0
                    purchVal = 0
                    salesQty = 0
                    purchQty = 0
                    profitVal = 0
                    USageQty = 0
                    sr = productView.Find(part)   'find first instance of part in product profile 
                    'get the relevant extra part information i.e. profit
                    If sr >= 0 Then
                        For f = sr To productView.Count - 1
                            If Trim("" & productView.Item(f)("Part")) <> part Then Exit For
                            ' Only transactions whose FromArea matches the ProdCsgn area count
                            ' towards that part/area row.
                            If Trim("" & productView.Item(f)("FromArea")) = area Then   'we need part area For 
                                ' For IE rows, value is PreTaxPrice times Supp; for example, Supp
                                ' 3 at PreTaxPrice 10 adds 3 to salesQty and 30 to salesVal, and
                                ' the row's Profit is added as-is.
                                If Trim("" & productView.Item(f)("TrnType")) = "IE" Then
                                    salesQty = salesQty + Val("" & productView.Item(f)("Supp"))
                                    salesVal = salesVal + (Val("" & productView.Item(f)("PreTaxPrice")) * Val("" & productView.Item(f)("Supp")))
                                    profitVal = profitVal + Val("" & productView.Item(f)("Profit"))
                                End If
                                If Trim("" & productView.Item(f)("TrnType")) = "GI" Then
                                    purchQty = purchQty + Val("" & productView.Item(f)("Supp"))
                                    purchVal = purchVal + (Val("" & productView.Item(f)("PreTaxPrice")) * Val("" & productView.Item(f)("Supp")))

                                End If
                                ' KM rows add to usage when entered from KM or GI, and subtract
                                ' from usage otherwise.
                                If Trim("" & productView.Item(f)("TrnType")) = "KM" Then
                                    If Trim("" & productView.Item(f)("EnteredFrom")) = "KM" Or Trim("" & productView.Item(f)("EnteredFrom")) = "GI" Then
                                        USageQty = USageQty + Val("" & productView.Item(f)("Supp"))
                                    Else
                                        USageQty = USageQty + (Val("" & productView.Item(f)("Supp")) * -1)
                                    End If
                                End If
                                If Trim("" & productView.Item(f)("TrnType")) = "JC" Then
                                    ' JC rows count only for the MECH industry style when entered
                                    ' from KMF, and they use the Ord column rather than Supp.
                                    If UCase(industryStyle) = "MECH" And Trim("" & productView.Item(f)("EnteredFrom")) = "KMF" Then
                                        USageQty = USageQty + Val("" & productView.Item(f)("Ord"))
                                    End If
                                End If
                                If Trim("" & productView.Item(f)("TrnType")) = "TI" Then
                                    ' TIUsage decides where TI rows go: when it is False they
                                    ' reduce purchase quantity and value, and when it is True they
                                    ' reduce usage instead.
                                    If creditValue = False Then
                                        purchQty = purchQty + (Val("" & productView.Item(f)("Supp")) * -1)
                                        purchVal = purchVal + (Val("" & productView.Item(f)("PreTaxPrice")) * Val("" & productView.Item(f)("Supp")) * -1)
                                    Else
                                        USageQty = USageQty + (Val("" & productView.Item(f)("Supp")) * -1)

                                    End If
                                End If
                            End If
                        Next
                    End If

                    ' When the part has no transactions this month, the write is skipped and the
                    ' row keeps the zeroes set by the reset UPDATE.
                    If sr >= 0 Then
                        ' The seek key is part, area, year and month, so there is at most one row
                        ' per pair per month; a missing row is created with those four key fields.
                        csgnGrph.Seek("=", part, area, yr, mth)
                        'saleQty, usageqty,salesVal,profitVal,purchQty,purchVal
                        If csgnGrph.NoMatch Then
                            AddNewRec(csgnGrph)
                            csgnGrph.Fields("part").Value = part
                            csgnGrph.Fields("area").Value = area
                            csgnGrph.Fields("Year").Value = yr
                            csgnGrph.Fields("Month").Value = mth
                        Else
                            EditRec(csgnGrph)
                        End If
                        ' All six totals overwrite the row's values rather than adding to them, so
                        ' running the same month again gives the same figures.
                        csgnGrph.Fields("SalesQty").Value = salesQty
                        csgnGrph.Fields("UsageQty").Value = USageQty
                        csgnGrph.Fields("SalesVal").Value = salesVal
                        csgnGrph.Fields("ProfitVal").Value = profitVal
                        csgnGrph.Fields("PurchQty").Value = purchQty
                        csgnGrph.Fields("PurchVal").Value = purchVal
                        UpdateRec(csgnGrph)
                    End If
                Next
            Next iCtr


            csgnGrph.Close()
            productdb.Close()


            sw.Stop()

            sw.Stop()
            ' When paging reached the end of ProdCsgn, "" is returned so that the caller stops
            ' asking for further batches.
            If toPartExists Then toPart = ""

            Return toPart
        Catch ex As Exception
            PBS.LogError("DataAccess : " & System.Reflection.MethodInfo.GetCurrentMethod.Name, ex.Message)
            Return "!" & ex.Message
        End Try


    End Function

End Class
