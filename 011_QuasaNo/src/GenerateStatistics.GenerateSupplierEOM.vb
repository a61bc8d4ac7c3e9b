' Runs the end-of-month roll-over in batches of codes. For suppliers, each supplier's current
' Total is recorded as that month's SuppGrph balance and copied into OpenBal. For products,
' InStkQty is recorded in ProdGrph, and OpenQty and OpenVal are reset from stock and average cost.
' Each web method reads the system date and flags from info and businfo, lets a valid currDate
' replace that date, picks a range of codes and works through it. It returns the code to resume
' from, an empty string when the range reached the end, or text starting with "!" on failure.
' GenerateSupplierEOM and GenerateProductEOM walk DAO recordsets on pbs.mdb row by row, while
' GenerateSupplierEOMSQL does the supplier work as three set-based statements through UpdateSQL.
Imports Microsoft.Office.Interop
Imports System.Reflection
Imports System.Web.Services

Partial Public Class GenerateStatistics
    Inherits System.Web.Services.WebService

#Region " SupplierEOM "

    ''' <summary>
    ''' Supplier roll-over done with recordsets. A batch covers the codes strictly above fromItem up
    ''' to the returned code inclusive, so passing the result back as fromItem continues without
    ''' repeating a supplier.
    ''' </summary>
    <WebMethod()> _
    Public Function GenerateSupplierEOM(ByVal dbLocation As String, ByVal NewPeriodYN As Boolean, ByVal fromItem As String, ByVal toItem As String, ByVal maxRecords As Integer, ByVal currDate As String) As String

        Dim dbPBS As Access.Dao.Database
        Dim rsAccSuppHead, rsAccSuppGrph As Access.Dao.Recordset
        Dim quot As Boolean
        Dim InfoRow As DataRow
        Dim csgnYN As Boolean = False
        Dim module999 As Boolean = False
        Dim consolidateMM As Boolean = False
        Dim salesI As Boolean = False
        Dim fromVal As String = "", toVal As String, toValPrev As String = ""
        Dim tSql As String = ""
        Dim returnStr As String = "", nextItem As String = ""
        Dim lastRecord As Boolean = False
        Dim msgStr As String = "", returnMsg As String = ""
        Dim updActive As Boolean = False
        Dim currMonth, currYear As Integer
        Dim currDateVal As Date
        Dim ctr As Integer = 0

        Dim mytimer As New Stopwatch : mytimer.Start()
        ' Undoes the ^ and ` substitution for & and < so the codes compare correctly with stored
        ' SuppCode values.
        fromItem = fromItem.Replace("^", "&").Replace("`", "<") : toItem = toItem.Replace("^", "&").Replace("`", "<")

        Try
            ' The query joins info and businfo with no condition, so the first row supplies both
            ' the system date and the flags. An empty result raises here and ends in the "!"
            ' return.
            InfoRow = GetPBSData("Select pbsdate, activated999,CsgnYN,ConsolidateMinMax,SalesIncludeUsage,YearEndMth from info,businfo", "Info", dbLocation, "", 0, False, "", "", False, "").Tables(0).Rows(0)
            currDateVal = InfoRow.Item("PbsDate")
            ' currDate > "" holds for any non-empty string. A non-empty value that IsDate rejects
            ' stops the call before any database is touched.
            If currDate > "" Then
                If IsDate(currDate) Then
                    currDateVal = currDate
                Else
                    Return "! Incorrect date format: " & currDate
                End If
            End If
            ' The month and year of the effective date key the SuppGrph row written for each
            ' supplier below.
            currMonth = Month(currDateVal)
            currYear = Year(currDateVal)
            module999 = InfoRow.Item("Activated999")
            csgnYN = InfoRow.Item("CsgnYN")
            consolidateMM = InfoRow.Item("ConsolidateMinMax")
            salesI = InfoRow.Item("SalesIncludeUsage")

            Dim mytimer2 As New Stopwatch : mytimer2.Start()
            ' Asks for one more code than maxRecords so the caller can tell whether suppliers
            ' remain after this batch. With maxRecords 0 there is no TOP and every later code
            ' comes back.
            tSql = "select " & If(maxRecords > 0, "top " & Str(maxRecords + 1), "") & " suppcode from supplier where suppcode > '" & Replace(fromItem, "'", "''") & "' order by suppcode"
            Dim supptable As DataTable = GetPBSData(tSql, "supplier", dbLocation, "", 0, False, "", "", False, "").Tables(0)
            fromVal = fromItem
            ' No supplier after fromItem means nothing is left, and the empty return reads as
            ' finished.
            If supptable.Rows.Count = 0 Then Return ""
            ' With maxRecords 100 and 101 rows back, the batch ends at the 100th code (index 99)
            ' and more remain. With 100 rows or fewer, it ends at the last code and the run is
            ' complete.
            If maxRecords > 0 AndAlso supptable.Rows.Count > maxRecords Then
                toValPrev = supptable.Rows(supptable.Rows.Count - 2).Item("suppcode")
                lastRecord = False
            Else
                toValPrev = supptable.Rows(supptable.Rows.Count - 1).Item("suppcode")
                lastRecord = True
            End If
            mytimer2.Stop()

            Dim FiscalStartMonth As Integer = 6, FiscalEndMonth As Integer = 0
            Dim CurrFirst As Integer = 0, CurrLast As Integer = 0, PrevFirst As Integer = 0, PrevLast As Integer = 0
            If Val(InfoRow.Item("YearEndMth") & "") > 0 Then
                FiscalStartMonth = Val(InfoRow.Item("YearEndMth") & "")
            End If
            ' SET CurrFirst AND CurrLast TO FIRST AND LAST MONTH OF FISCAL YEAR
            CurrFirst = (Year(currDateVal) * 12) + Month(currDateVal)
            PrevLast = CurrFirst
            If Month(currDateVal) > FiscalStartMonth Then
                FiscalEndMonth = (Year(currDateVal) * 12) + (FiscalStartMonth + 1)
                PrevFirst = PrevLast
                CurrFirst = FiscalEndMonth - 12
                CurrLast = FiscalEndMonth - 1
            Else ' CurrFirst & CurrLast not AS ABOVE 
                FiscalEndMonth = ((Year(currDateVal) - 1) * 12) + (FiscalStartMonth + 1)
                PrevFirst = PrevLast
                CurrFirst = FiscalEndMonth - 12
                CurrLast = FiscalEndMonth - 1
            End If

            'RUN ACCUREV COMPANY / SUPPLIER
            dbPBS = dbEngine.OpenDatabase(dbLocation & "\pbs.mdb", False, False, ";pwd=" & PBS.dbPwd)
            ' Reopens the batch as an updatable recordset, using the same exclusive lower bound
            ' and inclusive upper bound that chose toValPrev.
            tSql = "Select suppcode,openbal,total from supplier where suppcode >'" & Replace(fromVal, "'", "''") & "' and suppcode <= '" & Replace(toValPrev, "'", "''") & "' order by suppcode"
            rsAccSuppHead = dbPBS.OpenRecordset(tSql)
            rsAccSuppGrph = dbPBS.OpenRecordset("SuppGrph")
            ' The seek below passes code, year and month in that order, so this index on SuppGrph
            ' is keyed on all three.
            rsAccSuppGrph.Index = "suppcode"

            ctr = 0
            If rsAccSuppHead.RecordCount > 0 Then
                rsAccSuppHead.MoveFirst()

                While Not rsAccSuppHead.EOF
                    ' Only a non-zero Total gets a balance row for the month. A zero or empty
                    ' Total leaves any existing SuppGrph row as it was, but OpenBal is still reset
                    ' below for every supplier in the batch.
                    If Val(rsAccSuppHead.Fields("total").Value & "") <> 0 Then
                        rsAccSuppGrph.Seek("=", rsAccSuppHead.Fields("suppcode").Value & "", currYear, currMonth)
                        ' A missing row for this supplier, year and month is created with its key
                        ' fields. Otherwise the existing row is edited, so a rerun overwrites the
                        ' balance instead of adding a second row.
                        If rsAccSuppGrph.NoMatch Then
                            AddNewRec(rsAccSuppGrph)
                            rsAccSuppGrph.Fields("suppcode").Value = rsAccSuppHead.Fields("suppcode").Value & ""
                            rsAccSuppGrph.Fields("month").Value = currMonth
                            rsAccSuppGrph.Fields("year").Value = currYear
                        Else : EditRec(rsAccSuppGrph)
                        End If
                        rsAccSuppGrph.Fields("balance").Value = Val(rsAccSuppHead.Fields("total").Value & "")
                        UpdateRec(rsAccSuppGrph)
                    End If
                    EditRec(rsAccSuppHead)
                    ' Total becomes the opening balance. Val turns an empty or null Total into 0.
                    rsAccSuppHead.Fields("OpenBal").Value = Val(rsAccSuppHead.Fields("Total").Value & "")
                    UpdateRec(rsAccSuppHead)
                    rsAccSuppHead.MoveNext()
                    ctr += 1
                    If ctr Mod 100 = 0 Then ctr = ctr
                End While
            End If
            rsAccSuppHead.Close()
            rsAccSuppGrph.Close()
            dbPBS.Close()

            mytimer.Stop()
            ' An empty return tells the caller every supplier up to the end is done. Otherwise it
            ' is the resume key.
            If lastRecord Then toValPrev = ""
            Return toValPrev
        Catch ex As Exception
            ' Closes whichever DAO objects were opened before the failure.
            CloseQuietly(dbPBS, rsAccSuppHead, rsAccSuppGrph)
            PBS.LogError("DataAccess : " & MethodInfo.GetCurrentMethod.Name, ex.Message)
            Return "!" & ex.Message
        End Try
    End Function

    ''' <summary>
    ''' Same batching and return contract as GenerateSupplierEOM, but the work is three SQL
    ''' statements on pbs.mdb. Each must return "Success" or the call stops with PBS.errorMessage,
    ''' leaving any earlier statement's changes in place.
    ''' </summary>
    <WebMethod()> _
    Public Function GenerateSupplierEOMSQL(ByVal dbLocation As String, ByVal NewPeriodYN As Boolean, ByVal fromItem As String, ByVal toItem As String, ByVal maxRecords As Integer, ByVal currDate As String) As String

        Dim quot As Boolean
        Dim InfoRow As DataRow
        Dim csgnYN As Boolean = False
        Dim module999 As Boolean = False
        Dim consolidateMM As Boolean = False
        Dim salesI As Boolean = False
        Dim toVal As String = "", toValPrev As String
        Dim tSql As String = ""
        Dim returnStr As String = "", nextItem As String = ""
        Dim lastRecord As Boolean = False
        Dim msgStr As String = "", returnMsg As String = ""
        Dim updActive As Boolean = False
        Dim currDateVal As Date
        Dim ctr As Integer = 0

        Try

            Dim mytimer As New Stopwatch : mytimer.Start()
            tSql = "" : returnStr = "" : nextItem = "" : toValPrev = ""
            Dim retStr As String = "", lastItem As String = ""

            ' FIRST COPY pbzsql.mdb to pbssql.mdb to insert data into
            If copytmpFile(dbLocation, "pbzsql.mdb", "pbssql.mdb") <> "Success" Then Return PBS.errorMessage

            InfoRow = GetPBSData("Select pbsdate, activated999,CsgnYN,ConsolidateMinMax,SalesIncludeUsage,YearEndMth from info,businfo", "Info", dbLocation, "", 0, False, "", "", False, "").Tables(0).Rows(0)
            currDateVal = InfoRow.Item("PbsDate")
            If currDate > "" Then
                If IsDate(currDate) Then
                    currDateVal = currDate
                Else
                    Return "! Incorrect date format: " & currDate
                End If
            End If

            module999 = InfoRow.Item("Activated999")
            csgnYN = InfoRow.Item("CsgnYN")
            consolidateMM = InfoRow.Item("ConsolidateMinMax")
            salesI = InfoRow.Item("SalesIncludeUsage")

            Dim mytimer2 As New Stopwatch : mytimer2.Start()

            tSql = "select " & If(maxRecords > 0, "top " & Str(maxRecords + 1), "") & " suppcode from supplier where suppcode > '" & Replace(fromItem, "'", "''") & "' order by suppcode"
            Dim supptable As DataTable = GetPBSData(tSql, "supplier", dbLocation, "", 0, False, "", "", False, "").Tables(0)
            retStr = fromItem
            If maxRecords > 0 AndAlso supptable.Rows.Count > maxRecords Then
                lastItem = supptable.Rows(supptable.Rows.Count - 2).Item("suppcode")
                lastRecord = False
            Else
                ' With no supplier after fromItem, lastItem falls back to fromItem and lastRecord
                ' is set. The statements below then run on that single-code range and the call
                ' still returns an empty string.
                If supptable.Rows.Count > 0 Then lastItem = supptable.Rows(supptable.Rows.Count - 1).Item("suppcode") Else lastItem = fromItem
                lastRecord = True
            End If

            mytimer2.Stop()

            Dim FiscalStartMonth As Integer = 6, FiscalEndMonth As Integer = 0
            Dim CurrFirst As Integer = 0, CurrLast As Integer = 0, PrevFirst As Integer = 0, PrevLast As Integer = 0

            If Val(InfoRow.Item("YearEndMth") & "") > 0 Then FiscalStartMonth = Val(InfoRow.Item("YearEndMth") & "")
            ' SET CurrFirst AND CurrLast TO FIRST AND LAST MONTH OF FISCAL YEAR
            CurrFirst = (Year(currDateVal) * 12) + Month(currDateVal)
            PrevLast = CurrFirst
            If Month(currDateVal) > FiscalStartMonth Then
                FiscalEndMonth = (Year(currDateVal) * 12) + (FiscalStartMonth + 1)
                PrevFirst = PrevLast
                CurrFirst = FiscalEndMonth - 12 : CurrLast = FiscalEndMonth - 1
            Else ' CurrFirst & CurrLast not AS ABOVE 
                FiscalEndMonth = ((Year(currDateVal) - 1) * 12) + (FiscalStartMonth + 1)
                PrevFirst = PrevLast
                CurrFirst = FiscalEndMonth - 12 : CurrLast = FiscalEndMonth - 1
            End If

            ' Both bounds are inclusive in these statements, so the range starts at fromItem
            ' itself. iif turns a null Total into an OpenBal of 0.
            tSql = "update supplier set openbal= iif(isnull(total),0,total)"
            tSql = tSql & " where suppcode >='" & Replace(retStr, "'", "''") & "' and suppcode <='" & Replace(lastItem, "'", "''") & "'"

            If UpdateSQL(tSql, dbLocation, "pbs.mdb", "", True, "") <> "Success" Then Return PBS.errorMessage

            ' The left join with isnull picks suppliers in the range that have a non-null,
            ' non-zero Total but no SuppGrph row yet for this month and year, and inserts one
            ' key-only row for each. This must run before the update below, which can only reach
            ' rows that already exist.
            tSql = "insert into suppgrph select supplier.suppcode as suppcode," & Month(currDateVal) & " as [month], " & Year(currDateVal) & " as [year]"
            tSql = tSql & " from supplier left join suppgrph on (supplier.suppcode = suppgrph.suppcode"
            tSql = tSql & " and suppgrph.[month]=" & Month(currDateVal) & " and suppgrph.[year] = " & Year(currDateVal) & " )"
            tSql = tSql & " where isnull(suppgrph.suppcode) "
            tSql = tSql & " and supplier.suppcode >='" & Replace(retStr, "'", "''") & "' and supplier.suppcode <='" & Replace(lastItem, "'", "''") & "'"
            tSql = tSql & " and supplier.total<>0 and not isnull(supplier.total)"
            If UpdateSQL(tSql, dbLocation, "pbs.mdb", "", True, "") <> "Success" Then Return PBS.errorMessage

            ' Writes Total into balance for the same suppliers, each of which now has a row for
            ' the month.
            tSql = "Update suppgrph inner join supplier on  (supplier.suppcode=suppgrph.suppcode"
            tSql = tSql & " and suppgrph.[month]=" & Month(currDateVal) & " and suppgrph.[year] = " & Year(currDateVal) & ")"
            tSql = tSql & " set suppgrph.balance = supplier.total where (not isnull(supplier.total) and supplier.total <>0)"
            tSql = tSql & " and supplier.suppcode >='" & Replace(retStr, "'", "''") & "' and supplier.suppcode <='" & Replace(lastItem, "'", "''") & "'"
            If UpdateSQL(tSql, dbLocation, "pbs.mdb", "", True, "") <> "Success" Then Return PBS.errorMessage
            mytimer.Stop()
            ' Empty means the range reached the last supplier, matching the recordset version's
            ' contract.
            If lastRecord Then lastItem = ""
            Return lastItem

        Catch ex As Exception
            PBS.LogError("DataAccess : " & MethodInfo.GetCurrentMethod.Name, ex.Message)
            Return "!" & ex.Message
        End Try

    End Function
#End Region

#Region " ProductEOM "
    ''' <summary>
    ''' Product roll-over. With toItem empty, the batch is found by walking the Product table. With
    ''' toItem given, fromItem to toItem inclusive is used as it stands, and lastRecord stays False,
    ''' so toItem itself is returned.
    ''' </summary>
    <WebMethod()> _
    Public Function GenerateProductEOM(ByVal dbLocation As String, ByVal NewPeriodYN As Boolean, ByVal fromItem As String, ByVal toItem As String, ByVal maxRecords As Integer, ByVal currDate As String) As String

        Dim dbPBS As Access.Dao.Database
        Dim rsAccProdHead, rsAccProdGrph As Access.Dao.Recordset
        Dim quot As Boolean
        Dim InfoRow As DataRow
        Dim csgnYN As Boolean = False
        Dim module999 As Boolean = False
        Dim consolidateMM As Boolean = False
        Dim salesI As Boolean = False
        Dim fromVal As String = "", toVal As String, toValPrev As String = ""
        Dim tSql As String = ""
        Dim returnStr As String = "", nextItem As String = ""
        Dim lastRecord As Boolean = False
        Dim msgStr As String = "", returnMsg As String = ""
        Dim updActive As Boolean = False
        Dim currMonth, currYear As Integer
        Dim currDateVal As Date
        Dim ctr As Integer = 0
        Dim mytimer As New Stopwatch : mytimer.Start()

        Try
            InfoRow = GetPBSData("Select pbsdate, activated999,CsgnYN,ConsolidateMinMax,SalesIncludeUsage,YearEndMth from info,businfo", "Info", dbLocation, "", 0, False, "", "", False, "").Tables(0).Rows(0)
            currDateVal = InfoRow.Item("PbsDate")
            If currDate > "" Then
                If IsDate(currDate) Then
                    currDateVal = currDate
                Else
                    Return "! Incorrect date format: " & currDate
                End If
            End If
            currMonth = Month(currDateVal)
            currYear = Year(currDateVal)
            module999 = InfoRow.Item("Activated999")
            csgnYN = InfoRow.Item("CsgnYN")
            consolidateMM = InfoRow.Item("ConsolidateMinMax")
            salesI = InfoRow.Item("SalesIncludeUsage")
            If toItem = "" Then
                'RUN ACCUREV COMPANY / PRODUCTS
                Dim dbProduct As Access.Dao.Database = dbEngine.OpenDatabase(dbLocation & "\pbs.mdb", False, False, ";pwd=" & PBS.dbPwd)
                Dim ctr2 As Integer = 0
                Dim rsProd As Access.Dao.Recordset = Nothing
                ' The inner handler closes the table and database, then rethrows so the outer
                ' handler logs the error and returns the "!" text.
                Try
                rsProd = dbProduct.OpenTable("Product")
                rsProd.Index = "Part"
                If fromItem > "" Then
                    ' Seek >= lands on fromItem or the next code. An exact match means fromItem is
                    ' the previous batch's returned end code, already processed, so the cursor
                    ' steps past it. If it was the last part, MoveLast returns to it and that part
                    ' is processed again.
                    rsProd.Seek(">=", fromItem)
                    If fromItem = rsProd.Fields("Part").Value & "" Then
                        If Not rsProd.EOF Then rsProd.MoveNext()
                        If rsProd.EOF Then rsProd.MoveLast()
                    End If
                    fromVal = rsProd.Fields("Part").Value & ""
                Else
                    rsProd.MoveFirst()
                    fromVal = rsProd.Fields("Part").Value & ""
                End If
                ' Reads until ctr2 exceeds maxRecords, so a batch spans maxRecords+1 parts. With
                ' maxRecords 100, toValPrev is the 101st part from fromVal. With maxRecords 0,
                ' only one part is read.
                While Not rsProd.EOF
                    toValPrev = rsProd.Fields("Part").Value & ""
                    ctr2 += 1
                    rsProd.MoveNext()
                    If ctr2 > maxRecords Then Exit While
                End While
                lastRecord = rsProd.EOF
                Catch
                    CloseQuietly(dbProduct, rsProd)
                    Throw
                End Try
                rsProd.Close()
                dbProduct.Close()
                ' The batch counts as final when the walk reached the end of the table or read
                ' fewer than maxRecords parts.
                If lastRecord Or ctr2 < maxRecords Then lastRecord = True Else lastRecord = False
            Else
                fromVal = fromItem
                toValPrev = toItem
            End If

            Dim FiscalStartMonth As Integer = 6, FiscalEndMonth As Integer = 0
            Dim CurrFirst As Integer = 0, CurrLast As Integer = 0, PrevFirst As Integer = 0, PrevLast As Integer = 0
            If Val(InfoRow.Item("YearEndMth") & "") > 0 Then FiscalStartMonth = Val(InfoRow.Item("YearEndMth") & "")

            ' SET CurrFirst AND CurrLast TO FIRST AND LAST MONTH OF FISCAL YEAR
            CurrFirst = (Year(currDateVal) * 12) + Month(currDateVal)
            PrevLast = CurrFirst
            If Month(currDateVal) > FiscalStartMonth Then
                FiscalEndMonth = (Year(currDateVal) * 12) + (FiscalStartMonth + 1)
                PrevFirst = PrevLast
                CurrFirst = FiscalEndMonth - 12
                CurrLast = FiscalEndMonth - 1
            Else ' CurrFirst & CurrLast not AS ABOVE 
                FiscalEndMonth = ((Year(currDateVal) - 1) * 12) + (FiscalStartMonth + 1)
                PrevFirst = PrevLast
                CurrFirst = FiscalEndMonth - 12
                CurrLast = FiscalEndMonth - 1
            End If

            'RUN ACCUREV COMPANY / PRODUCTS
            dbPBS = dbEngine.OpenDatabase(dbLocation & "\pbs.mdb", False, False, ";pwd=" & PBS.dbPwd)
            ' Both ends are inclusive. Skipping a resumed fromItem was already handled by stepping
            ' past it during the walk.
            tSql = "Select Part,instkqty,instkval,openqty,openval,avecost from Product where part >='" & Replace(fromVal, "'", "''") & "' and part <= '" & Replace(toValPrev, "'", "''") & "' order by part"
            rsAccProdHead = dbPBS.OpenRecordset(tSql)
            ' Opened by table name so the Part index can drive the three-part seek on part, year
            ' and month.
            rsAccProdGrph = dbPBS.OpenRecordset("ProdGrph")
            rsAccProdGrph.Index = "Part"

            Dim Override As String
            ctr = 0
            If rsAccProdHead.RecordCount > 0 Then
                rsAccProdHead.MoveFirst()
                While Not rsAccProdHead.EOF
                    If Trim(rsAccProdHead.Fields("Part").Value & "") = "97209" Then
                        Override = ""
                    End If
                    ' Only parts with non-zero stock get a ProdGrph stock figure for the month.
                    If Val(rsAccProdHead.Fields("InStkQty").Value & "") <> 0 Then
                        rsAccProdGrph.Seek("=", rsAccProdHead.Fields("Part").Value & "", currYear, currMonth)
                        ' New rows start with zero sales, profit, purchase and usage figures, and
                        ' only InStkQty comes from the product. Existing rows keep their other
                        ' figures.
                        If rsAccProdGrph.NoMatch Then
                            AddNewRec(rsAccProdGrph)
                            rsAccProdGrph.Fields("Part").Value = rsAccProdHead.Fields("Part").Value & ""
                            rsAccProdGrph.Fields("month").Value = currMonth
                            rsAccProdGrph.Fields("year").Value = currYear
                            rsAccProdGrph.Fields("salesqty").Value = 0
                            rsAccProdGrph.Fields("salesval").Value = 0
                            rsAccProdGrph.Fields("profitval").Value = 0
                            rsAccProdGrph.Fields("purchqty").Value = 0
                            rsAccProdGrph.Fields("purchval").Value = 0
                            rsAccProdGrph.Fields("usageqty").Value = 0
                        Else
                            EditRec(rsAccProdGrph)
                        End If
                        rsAccProdGrph.Fields("InStkQty").Value = Val(rsAccProdHead.Fields("InStkQty").Value & "")
                        UpdateRec(rsAccProdGrph)
                    End If
                    ' Every part in the range gets its opening figures reset: OpenQty = InStkQty
                    ' and OpenVal = InStkQty × AveCost. For example, 4 units at 2.50 gives 10.
                    ' Empty fields count as 0.
                    EditRec(rsAccProdHead)
                    rsAccProdHead.Fields("OpenQty").Value = Val(rsAccProdHead.Fields("InStkQty").Value & "")
                    rsAccProdHead.Fields("OpenVal").Value = Val(rsAccProdHead.Fields("InStkQty").Value & "") * Val(rsAccProdHead.Fields("AveCost").Value & "")
                    UpdateRec(rsAccProdHead)
                    rsAccProdHead.MoveNext()
                    ctr += 1
                    If ctr Mod 100 = 0 Then ctr = ctr
                End While
            End If
            rsAccProdHead.Close()
            rsAccProdGrph.Close()
            dbPBS.Close()

            mytimer.Stop()
            ' An empty return means the walk reached the end of Product. Otherwise the caller
            ' passes this part back as fromItem.
            If lastRecord Then toValPrev = ""
            Return toValPrev

        Catch ex As Exception
            ' Closes whichever DAO objects were opened before the failure, then logs it and
            ' returns the "!" text.
            CloseQuietly(dbPBS, rsAccProdHead, rsAccProdGrph)
            PBS.LogError("DataAccess : " & MethodInfo.GetCurrentMethod.Name, ex.Message)
            Return "!" & ex.Message
        End Try

    End Function
#End Region

End Class
