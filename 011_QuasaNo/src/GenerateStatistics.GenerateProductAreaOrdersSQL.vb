' These routines bring summary columns in an Access product database into line with their detail
' data, running SQL through the shared helpers GetPBSData and UpdateSQL or working through DAO
' recordsets. GenerateProductAreaOrdersSQL totals open customer, supplier and back orders from
' stock transactions per part and area, stages the totals in a temporary table and writes them
' onto ProdCsgn rows. It can work in pages and returns where the next call should resume.
' GenerateProductLcn and GenerateProductAreaLcn compare stock and order quantities held per
' product, or per product area, with the sum of that part's ProdLcn location rows. They add any
' difference to a single location row, creating it when needed. Each method catches its own
' exceptions, logs them and returns the message prefixed with "!".
Imports System.Data.OleDb
Imports System.Web
Imports Microsoft.ReportingServices.RdlExpressions.ExpressionHostObjectModel
Imports System.Data.SqlClient
Imports System.Math
Imports Microsoft.Office.Interop
Imports System.Linq


Partial Public Class GenerateStatistics

    ''' <summary>
    ''' Returns the last part it processed so the caller can pass it back as fromItem for the next
    ''' page, an empty string when no parts remain, toItem as given when an explicit range is used,
    ''' or an error text (errorMessage or "!" plus a message). With toItem empty and maxRecords 0,
    ''' all parts after fromItem are processed in one call.
    ''' </summary>
    Function GenerateProductAreaOrdersSQL(ByVal dbLocation As String, ByVal NewPeriodYN As Boolean, Optional ByVal fromItem As String = "", Optional ByVal toItem As String = "", Optional ByVal maxRecords As Integer = 0, Optional ByVal currDate As String = "") As String
        Dim myDate As Date, Upto999YN As Boolean, ProdRow As DataRow, sqlSting As String, NoMore As Boolean, DelCurrMonth As Integer, DelNextMonth As Integer
        Dim currMonth As Integer, currYear As Integer, CurrPeriod As Integer, prodDV As DataTable, lastItem As String, firstItem As String, yearEndMonth As Integer, MonthPeriod As Integer, pastYearPeriod As Integer
        Dim TrnDateString As String
        Try
            sqlSting = "" : firstItem = ""
            lastItem = "" : NoMore = False
            Dim swl As New Stopwatch
            swl.Start()
            ' The temporary pbssql database must be in place before the INSERT below, which writes
            ' into [pbssql].tmpProduct. Any result other than "Success" ends the run with the
            ' shared errorMessage.
            If copytmpFile(dbLocation, "pbzsql.mdb", "pbssql.mdb") <> "Success" Then
                Return errorMessage
            End If

            'get year end month
            ProdRow = GetPBSData("Select pbsdate, activated999,YearEndMth from info,businfo", "Info", dbLocation).Tables(0).Rows(0)
            myDate = CDate(ProdRow.Item("PbsDate"))

            If NewPeriodYN Then
                Dim tmpDate As String = DateAdd(DateInterval.Month, 1, myDate).ToString("01/MMM/yyyy")
                myDate = CDate(tmpDate)
            End If
            ' A non-empty currDate that IsDate rejects stops the run before any table is changed,
            ' returning a "!"-prefixed message.
            If currDate > "" Then
                If IsDate(currDate) Then
                    myDate = CDate(currDate)
                Else
                    Return "! Incorrect date format: " & currDate
                End If
            End If

            Upto999YN = CBool(ProdRow.Item("Activated999"))

            ' With no explicit upper bound the range is found by paging: one extra row beyond
            ' maxRecords is fetched only to learn whether more parts follow.
            If toItem = "" Then
                ' Quotes in fromItem are doubled so the part value stays inside its SQL string
                ' literal; the strict ">" skips the part that ended the previous page.
                sqlSting = "select " & If(maxRecords > 0, "top " & Str(maxRecords + 1), "") & " part from product where part > '" & Replace(fromItem, "'", "''") & "' order by part"
                prodDV = GetPBSData(sqlSting, "Product", dbLocation).Tables(0)
                firstItem = fromItem
                If prodDV.Rows.Count = 0 Then
                    lastItem = ""
                    NoMore = True
                ElseIf maxRecords > 0 And prodDV.Rows.Count > maxRecords Then
                    lastItem = prodDV.Rows(prodDV.Rows.Count - 2).Item("Part")
                    NoMore = False
                Else
                    lastItem = prodDV.Rows(prodDV.Rows.Count - 1).Item("Part")
                    NoMore = True
                End If
            Else
                ' An explicit range is used as given, so NoMore stays False and toItem itself is
                ' returned.
                firstItem = fromItem
                lastItem = toItem
            End If

            ' All eight order columns in the range are zeroed first because the later UPDATE is an
            ' inner join that touches only rows with transactions; without this reset, a part or
            ' area with no open orders would keep its old totals.
            sqlSting = "update prodcsgn set custordqty=0,custordval=0,suppordqty=0,suppordval=0,bkordqty=0,bkordval=0,jcordqty=0,jcordval=0"
            sqlSting = sqlSting & " where part >='" & Replace(firstItem, "'", "''") & "' and part <='" & Replace(lastItem, "'", "''") & "'"
            If UpdateSQL(sqlSting, dbLocation, "pbs.mdb", "", True, "") <> "Success" Then
                Return errorMessage
            End If

            yearEndMonth = 6
            If Val(ProdRow.Item("YearEndMth") & "") > 0 Then
                yearEndMonth = CInt(Val(ProdRow.Item("YearEndMth") & ""))
            End If

            MonthPeriod = CInt(Year(myDate) * 12 + Month(myDate))
            CurrPeriod = MonthPeriod
            If Month(myDate) > yearEndMonth Then
                pastYearPeriod = CInt((Year(myDate) * 12) + (yearEndMonth + 1))
                DelCurrMonth = CurrPeriod
                DelNextMonth = pastYearPeriod - 12
                currYear = pastYearPeriod - 1
            Else
                pastYearPeriod = CInt(((Year(myDate) - 1) * 12) + (yearEndMonth + 1))
                DelCurrMonth = CurrPeriod
                DelNextMonth = pastYearPeriod - 12
                currYear = pastYearPeriod - 1
            End If

            ' Builds one row per part and fromarea, split by transaction type: CO rows go to
            ' customer-order columns or, when suspended, to the jc columns; SO to supplier orders;
            ' BO to back orders. A Null supp or nett counts as 0 in every sum.
            sqlSting = " INSERT INTO [pbssql].tmpProduct SELECT stktrans.part AS part,stktrans.fromarea as area"
            sqlSting = sqlSting & ", sum(iif(stktrans.trntype='CO' and suspended=false and isnull(stktrans.supp)=false,stktrans.supp,0)) AS [custordqty]"
            sqlSting = sqlSting & ", sum(iif(stktrans.trntype='CO' and suspended=false and isnull(stktrans.nett)=false,stktrans.nett,0)) AS [custordval]"
            sqlSting = sqlSting & ", sum(iif(stktrans.trntype='CO' and suspended=true and isnull(stktrans.supp)=false,stktrans.supp,0)) AS [jcordqty]"
            sqlSting = sqlSting & ", sum(iif(stktrans.trntype='CO' and suspended=true and isnull(stktrans.nett)=false,stktrans.nett,0)) AS [jcordval]"
            sqlSting = sqlSting & ", sum(iif(stktrans.trntype='SO' and isnull(stktrans.supp)=false ,stktrans.supp,0)) AS [suppordqty]"
            ' Supplier order value is not taken from the transaction; it is quantity times the
            ' product's lastcost, e.g. supp 5 at lastcost 12.50 gives 62.50.
            sqlSting = sqlSting & ", sum(iif(stktrans.trntype='SO' and isnull(stktrans.supp)=false,stktrans.supp*product.lastcost,0)) AS [suppordval]"
            sqlSting = sqlSting & ", sum(iif(stktrans.trntype='BO' and isnull(stktrans.supp)=false ,stktrans.supp,0)) AS [bkordqty]"
            sqlSting = sqlSting & ", sum(iif(stktrans.trntype='BO' and isnull(stktrans.nett)=false ,stktrans.nett,0)) AS [bkordval]"

            ' Activated999 decides whether transactions come from the pbo database or from pbs;
            ' product always comes from pbs.
            If Upto999YN Then
                sqlSting = sqlSting & " from pbo.stktrans inner join pbs.product on stktrans.part=product.part"
            Else
                sqlSting = sqlSting & " from pbs.stktrans inner join pbs.product on stktrans.part=product.part"
            End If

            sqlSting = sqlSting & " where stktrans.part >='" & Replace(firstItem, "'", "''") & "' and stktrans.part <='" & Replace(lastItem, "'", "''") & "'"
            ' In Access SQL "*" is the LIKE wildcard, so only transactions whose id starts with
            ' BO, CO or SO are totalled.
            sqlSting = sqlSting & " and  (id  like 'BO*' or id  like 'CO*' or id like 'SO*')"

            sqlSting = sqlSting & " GROUP BY stktrans.part, stktrans.fromarea"

            If UpdateSQL(sqlSting, dbLocation, "pbs.mdb", "", True, "") <> "Success" Then
                Return errorMessage
            End If
            ' Copies the staged totals onto ProdCsgn rows matching on both part and area; iif
            ' turns any Null total into 0, and the part-range filter keeps the write inside the
            ' current page.
            sqlSting = "UPDATE prodcsgn INNER JOIN [pbssql].tmpProduct ON prodcsgn.part=tmpProduct.part and prodcsgn.area= tmpProduct.area set"
            sqlSting = sqlSting & "  prodcsgn.[custordqty]=iif(isnull(tmpProduct.[custordqty]),0,tmpProduct.[custordqty])"
            sqlSting = sqlSting & ", prodcsgn.[custordval]=iif(isnull(tmpProduct.[custordval]),0,tmpProduct.[custordval])"
            sqlSting = sqlSting & ", prodcsgn.[suppordqty]=iif(isnull(tmpProduct.[suppordqty]),0,tmpProduct.[suppordqty])"
            sqlSting = sqlSting & ", prodcsgn.[suppordval]=iif(isnull(tmpProduct.[suppordval]),0,tmpProduct.[suppordval])"
            sqlSting = sqlSting & ", prodcsgn.[bkordqty]=iif(isnull(tmpProduct.[bkordqty]),0,tmpProduct.[bkordqty])"
            sqlSting = sqlSting & ", prodcsgn.[bkordval]=iif(isnull(tmpProduct.[bkordval]),0,tmpProduct.[bkordval])"
            sqlSting = sqlSting & ", prodcsgn.[jcordqty]=iif(isnull(tmpProduct.[jcordqty]),0,tmpProduct.[jcordqty])"
            sqlSting = sqlSting & ", prodcsgn.[jcordval]=iif(isnull(tmpProduct.[jcordval]),0,tmpProduct.[jcordval])"
            sqlSting = sqlSting & " where prodcsgn.part >='" & Replace(firstItem, "'", "''") & "' and prodcsgn.part <='" & Replace(lastItem, "'", "''") & "'"

            If UpdateSQL(sqlSting, dbLocation, "pbs.mdb", "", True, "") <> "Success" Then
                Return errorMessage
            End If

            swl.Stop()
            ' Ending the page loop is signalled by an empty return, so the caller must treat "" as
            ' done and any other non-"!" value as the next fromItem.
            If NoMore Then lastItem = ""
            Return lastItem
        Catch ex As Exception
            LogError("DataAccess : " & System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message)
            Return "!" & ex.Message
        End Try
    End Function
    ''' <summary>
    ''' Returns "Success" or a "!"-prefixed message. For each Product row in the fromItem..toItem
    ''' range that has a location, any gap between the product's InStkQty/CustOrdQty and the sum
    ''' over all that part's ProdLcn rows is added to the ProdLcn row keyed by the part, a blank
    ''' consignment area and the product's location.
    ''' </summary>
    Function GenerateProductLcn(ByVal dbLocation As String, ByVal NewPeriodYN As Boolean, Optional ByVal fromItem As String = "", Optional ByVal toItem As String = "", Optional ByVal maxRecords As Integer = 0, Optional ByVal currDate As String = "") As String
        Dim myDate As Date, Upto999YN As Boolean, ProdRow As DataRow, sqlSting As String, NoMore As Boolean, CsgnYN As Boolean
        Dim CurrPeriod As Integer = 0, prodDV As DataTable, lastItem As String, firstItem As String = "", PastYearPeriod As String = "", TrnDateString As String
        Dim Usagedv As DataView, UniqueDv As DataView, TrnDv As DataView, Yr1UnitsSold As Double, YrMinus1UnitsSold As Double, TrnRec As Integer
        Dim db As Microsoft.Office.Interop.Access.Dao.Database, ProdcsgnTbl As Microsoft.Office.Interop.Access.Dao.Recordset, TrnTbl As Microsoft.Office.Interop.Access.Dao.Recordset
        Dim ProdRec As Integer, IndexParts As Integer, IndexCsgn As Integer, tmprecs As Integer, IndexTrn As Integer, Part As String = "", Csgn As String = "", Cls As String = ""
        Dim InstkQty As Double, ProdusageTbl As System.Data.DataTable, IndexUsage As Integer, yr1UsageQty As Double, DelCurrMonth As String = "", DelNextMonth As String = ""
        Dim AzPeriodCheck As Integer, yr2UsageQty As Double, yr3UsagQty As Double, yr4UsageQty As Double, yr5UsageQty As Double, currMonth As Integer, currYear As Integer, ClickCode As String = ""
        Dim location As String = "", LocnProd As System.Data.DataTable, IndexLocn As Integer, LocnString As String = "", LocnView As System.Data.DataView
        Dim ProdLocns As Microsoft.Office.Interop.Access.Dao.Recordset, prodtbl As Microsoft.Office.Interop.Access.Dao.Recordset, TotalInStkQty As Double, TotalCoQty As Double, TotalSoQty As Double
        Try

            ' Only PbsDate, Activated999 and CsgnYN are read from this row here.
            ProdRow = GetPBSData("Select pbsdate, activated999,CsgnYN,ConsolidateMinMax,SalesIncludeUsage,YearEndMth from info,businfo", "Info", dbLocation).Tables(0).Rows(0)
            myDate = CDate(ProdRow.Item("PbsDate"))


            Upto999YN = CBool(ProdRow.Item("Activated999"))

            CsgnYN = CBool(ProdRow.Item("CsgnYN"))

            ' A DAO connection is opened on pbs.mdb with the shared password so ProdLcn can be
            ' searched with Seek and edited record by record.
            db = dbEngine.OpenDatabase(dbLocation & "\pbs.mdb", False, False, ";pwd=" & dbPwd)

            ProdRec = 0 : IndexParts = 0 : Part = "" : Cls = "" : IndexUsage = 0 : InstkQty = 0 : Yr1UnitsSold = 0 : IndexLocn = 0

            ' A snapshot of the part's location rows is used for summing, separate from the
            ' ProdLcn table recordset that is edited below.
            sqlSting = "Select Part,CsgnArea,Location,InStkQty,CustOrdQty from ProdLcn where part >='" & Replace(fromItem, "'", "''") & "' and part <= '" & Replace(toItem, "'", "''") & "' order by part,csgnarea"
            LocnProd = GetPBSData(sqlSting, "prodlcn", dbLocation, "pbs.mdb").Tables(0)

            sqlSting = "Select Part,Location,InStkQty,CustOrdQty from Product where part >='" & Replace(fromItem, "'", "''") & "' and part <= '" & Replace(toItem, "'", "''") & "' order by part"
            prodtbl = db.OpenRecordset(sqlSting)
            ' Opening the table itself (not a query) is needed for Seek; the "Part" index is
            ' sought with part, consignment area and location, in that order.
            ProdLocns = db.OpenRecordset("ProdLcn")
            ProdLocns.Index = "Part"

            ' Sorting the view by Part makes Find usable and keeps each part's rows together, so
            ' the loop below can stop at the first row with a different part.
            LocnView = New DataView(LocnProd)
            LocnView.Sort = "Part"
            IndexParts = 0 : location = ""
            If prodtbl.RecordCount > 0 Then
                prodtbl.MoveFirst()
                While Not prodtbl.EOF
                    TotalInStkQty = 0 : TotalCoQty = 0 : TotalSoQty = 0
                    Part = Trim("" & prodtbl.Fields!Part.Value) : Csgn = "" : location = Trim("" & prodtbl.Fields!Location.Value)
                    ' Products with a blank location are left unchanged, since no ProdLcn row
                    ' could be keyed to them.
                    If location > "" Then

                        ' Totals are taken over every ProdLcn row of the part, across all
                        ' consignment areas, and compared with the product totals.
                        IndexLocn = LocnView.Find(Part)
                        If IndexLocn >= 0 Then
                            For IndexTrn = IndexLocn To LocnView.Count - 1
                                If Not Trim("" & LocnView(IndexTrn).Item("Part")) = Part Then Exit For
                                TotalInStkQty += Val("" & LocnView(IndexTrn).Item("InStkqty"))
                                TotalCoQty += Val("" & LocnView(IndexTrn).Item("CustOrdQty"))
                            Next
                        End If

                        ' Example: product InStkQty 50, location rows totalling 42 and a default
                        ' row holding 10; the default row becomes 10 + (50 - 42) = 18, so the rows
                        ' now add up to 50. CustOrdQty is adjusted the same way.
                        If Val("" & prodtbl.Fields!InStkQty.Value) <> TotalInStkQty Or Val("" & prodtbl.Fields!CustOrdQty.Value) <> TotalCoQty Then
                            ' Csgn is empty for every product here, so the area key is first tried
                            ' as an empty string and then as Null, because the stored area may be
                            ' either; only when both fail is a new row added.
                            ProdLocns.Seek("=", Part, Csgn, location)
                            If ProdLocns.NoMatch And Trim(Csgn) = "" Then
                                ProdLocns.Seek("=", Part, System.DBNull.Value, location)
                                If ProdLocns.NoMatch Then
                                    AddNewRec(ProdLocns)
                                    ProdLocns.Fields("Part").Value = Part
                                    ProdLocns.Fields("CsgnArea").Value = Csgn
                                    ProdLocns.Fields("Location").Value = location
                                    UpdateRec(ProdLocns)
                                End If
                            End If
                            ' Seeks again so the edit below lands on the row just found or added,
                            ' trying the Null area key as before.
                            ProdLocns.Seek("=", Part, Csgn, location)
                            If ProdLocns.NoMatch And Trim(Csgn) = "" Then ProdLocns.Seek("=", Part, System.DBNull.Value, location)
                            EditRec(ProdLocns)
                            ' Adds only the difference rather than overwriting, so quantities
                            ' already spread over other location rows are kept.
                            ProdLocns.Fields!InStkQty.Value = Val("" & ProdLocns.Fields!InStkQty.Value) + (Val("" & prodtbl.Fields!InStkQty.Value) - TotalInStkQty)
                            ProdLocns.Fields!CustOrdQty.Value = Val("" & ProdLocns.Fields!CustOrdQty.Value) + (Val("" & prodtbl.Fields!CustOrdQty.Value) - TotalCoQty)
                            UpdateRec(ProdLocns)
                        End If

                    End If
                    prodtbl.MoveNext()
                End While
            End If

            ' Recordsets are closed before the database; on failure CloseQuietly releases the same
            ' three objects.
            ProdLocns.Close() : prodtbl.Close() : db.Close()

            Return "Success"
        Catch ex As Exception
            LogError("DataAccess : " & System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message)
            CloseQuietly(db, ProdLocns, prodtbl)
            Return "!" & ex.Message
        End Try
    End Function
    ''' <summary>
    ''' Works like GenerateProductLcn but per ProdCsgn row: each part and area with both an area and
    ''' a location is compared only with the ProdLcn rows of the same part and consignment area, and
    ''' the gap goes to the row keyed by that part, area and location. Returns "Success" or a
    ''' "!"-prefixed message.
    ''' </summary>
    Function GenerateProductAreaLcn(ByVal dbLocation As String, ByVal NewPeriodYN As Boolean, Optional ByVal fromItem As String = "", Optional ByVal toItem As String = "", Optional ByVal maxRecords As Integer = 0, Optional ByVal currDate As String = "") As String
        Dim myDate As Date, Upto999YN As Boolean, ProdRow As DataRow, sqlSting As String, NoMore As Boolean, CsgnYN As Boolean
        Dim CurrPeriod As Integer = 0, prodDV As DataTable, lastItem As String, firstItem As String = "", PastYearPeriod As String = "", TrnDateString As String
        Dim Usagedv As DataView, UniqueDv As DataView, TrnDv As DataView, Yr1UnitsSold As Double, YrMinus1UnitsSold As Double, TrnRec As Integer
        Dim db As Microsoft.Office.Interop.Access.Dao.Database, ProdcsgnTbl As Microsoft.Office.Interop.Access.Dao.Recordset, TrnTbl As Microsoft.Office.Interop.Access.Dao.Recordset
        Dim ProdRec As Integer, IndexParts As Integer, IndexCsgn As Integer, tmprecs As Integer, IndexTrn As Integer, Part As String = "", Csgn As String = "", Cls As String = ""
        Dim InstkQty As Double, ProdusageTbl As System.Data.DataTable, IndexUsage As Integer, yr1UsageQty As Double, DelCurrMonth As String = "", DelNextMonth As String = ""
        Dim AzPeriodCheck As Integer, yr2UsageQty As Double, yr3UsagQty As Double, yr4UsageQty As Double, yr5UsageQty As Double, currMonth As Integer, currYear As Integer, ClickCode As String = ""
        Dim location As String = "", LocnProd As System.Data.DataTable, IndexLocn As Integer, LocnString As String = "", LocnView As System.Data.DataView
        Dim ProdLocns As Microsoft.Office.Interop.Access.Dao.Recordset, prodtbl As Microsoft.Office.Interop.Access.Dao.Recordset, TotalInStkQty As Double, TotalCoQty As Double, TotalSoQty As Double
        Try

            ProdRow = GetPBSData("Select pbsdate, activated999,CsgnYN,ConsolidateMinMax,SalesIncludeUsage,YearEndMth from info,businfo", "Info", dbLocation).Tables(0).Rows(0)
            myDate = CDate(ProdRow.Item("PbsDate"))


            Upto999YN = CBool(ProdRow.Item("Activated999"))

            CsgnYN = CBool(ProdRow.Item("CsgnYN"))

            db = dbEngine.OpenDatabase(dbLocation & "\pbs.mdb", False, False, ";pwd=" & dbPwd)

            ProdRec = 0 : IndexParts = 0 : Part = "" : Cls = "" : IndexUsage = 0 : InstkQty = 0 : Yr1UnitsSold = 0 : IndexLocn = 0

            sqlSting = "Select Part,CsgnArea,Location,InStkQty,CustOrdQty from ProdLcn where part >='" & Replace(fromItem, "'", "''") & "' and part <= '" & Replace(toItem, "'", "''") & "' order by part,csgnarea"
            LocnProd = GetPBSData(sqlSting, "prodlcn", dbLocation, "pbs.mdb").Tables(0)

            ' The reference totals here come from ProdCsgn, ordered by part and area, rather than
            ' from Product.
            sqlSting = "Select Part,Area,Location,InStkQty,CustOrdQty from ProdCsgn where part >='" & Replace(fromItem, "'", "''") & "' and part <= '" & Replace(toItem, "'", "''") & "' order by part,area"
            prodtbl = db.OpenRecordset(sqlSting)
            ProdLocns = db.OpenRecordset("ProdLcn")
            ProdLocns.Index = "Part"

            LocnView = New DataView(LocnProd)
            LocnView.Sort = "Part"
            IndexParts = 0 : location = ""
            If prodtbl.RecordCount > 0 Then
                prodtbl.MoveFirst()
                While Not prodtbl.EOF
                    TotalInStkQty = 0 : TotalCoQty = 0 : TotalSoQty = 0
                    Part = Trim("" & prodtbl.Fields!Part.Value) : Csgn = Trim("" & prodtbl.Fields!Area.Value) : location = Trim("" & prodtbl.Fields!Location.Value)
                    ' Rows with a blank area or blank location are skipped, so the Seek key below
                    ' always has a non-empty area and needs no Null fallback.
                    If Csgn > "" And location > "" Then
                        IndexLocn = LocnView.Find(Part)
                        If IndexLocn >= 0 Then
                            For IndexTrn = IndexLocn To LocnView.Count - 1
                                If Not Trim("" & LocnView(IndexTrn).Item("Part")) = Part Then Exit For
                                ' Only location rows whose CsgnArea matches this ProdCsgn area
                                ' count, e.g. a part with areas A and B is reconciled twice
                                ' against separate subtotals.
                                If Trim("" & LocnView(IndexTrn).Item("CsgnArea")) = Trim("" & prodtbl.Fields!Area.Value) Then
                                    TotalInStkQty += Val("" & LocnView(IndexTrn).Item("InStkqty"))
                                    TotalCoQty += Val("" & LocnView(IndexTrn).Item("CustOrdQty"))
                                End If
                            Next
                        End If

                        If Val("" & prodtbl.Fields!InStkQty.Value) <> TotalInStkQty Or Val("" & prodtbl.Fields!CustOrdQty.Value) <> TotalCoQty Then
                            ' A missing ProdLcn row for this part, area and location is created
                            ' with only its key fields set before the quantity gap is applied.
                            ProdLocns.Seek("=", Part, Csgn, location)
                            If ProdLocns.NoMatch Then
                                AddNewRec(ProdLocns)
                                ProdLocns.Fields("Part").Value = Part
                                ProdLocns.Fields("CsgnArea").Value = Csgn
                                ProdLocns.Fields("Location").Value = location
                                UpdateRec(ProdLocns)
                            End If
                            ' Seeks again so EditRec works on the matched or newly added row.
                            ProdLocns.Seek("=", Part, Csgn, location)
                            EditRec(ProdLocns)
                            ' As in GenerateProductLcn, only the difference is added, e.g.
                            ' ProdCsgn CustOrdQty 7 against area rows totalling 4 adds 3 to this
                            ' row.
                            ProdLocns.Fields!InStkQty.Value = Val("" & ProdLocns.Fields!InStkQty.Value) + (Val("" & prodtbl.Fields!InStkQty.Value) - TotalInStkQty)
                            ProdLocns.Fields!CustOrdQty.Value = Val("" & ProdLocns.Fields!CustOrdQty.Value) + (Val("" & prodtbl.Fields!CustOrdQty.Value) - TotalCoQty)
                            UpdateRec(ProdLocns)
                        End If

                    End If
                    prodtbl.MoveNext()
                End While
            End If

            ProdLocns.Close() : prodtbl.Close() : db.Close()

            Return "Success"
        Catch ex As Exception
            LogError("DataAccess : " & System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message)
            ' Closes the database and both recordsets without raising further errors, then returns
            ' the logged message.
            CloseQuietly(db, ProdLocns, prodtbl)
            Return "!" & ex.Message
        End Try
    End Function

End Class
