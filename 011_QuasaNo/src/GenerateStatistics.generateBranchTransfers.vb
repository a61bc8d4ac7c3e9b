' Rebuilds statistics tables in the Access file pbs.mdb through DAO. generateBranchTransfers adds
' branch-transfer quantities and average-cost values into per-part, per-area ProdCsgn rows.
' generateCustGrp rolls IE transactions from a two-year window into CustGrp totals per customer,
' group, year and month. SetNewPeriod moves the Info business date to the first of the next month
' and records the highest transaction uid in BUSInfo. Each public method opens its own database,
' picks the pbo or pbs transaction source by the Activated999 flag, and returns "Success" or "!"
' plus the error text. On error it logs and releases handles through CloseQuietly.
Imports System.Data
Imports System.IO
Imports Microsoft.Office.Interop
Imports Microsoft.VisualBasic
Imports System.Math

Partial Public Class GenerateStatistics

    ''' <summary>
    ''' Walks the BT transactions in part order. For each part found in Product, it updates two
    ''' ProdCsgn rows, one for the source area and one for the destination area, creating either row
    ''' when it is missing.
    ''' </summary>
    Public Function generateBranchTransfers(ByVal DBLocation As String) As String
        Dim msg As String = ""
        Dim cnt As Integer = 0
        Dim code As String = ""
        Dim sSQL As String = ""
        Dim objInfoRow As DataRow
        Dim is999, csgn, cons, da, cosoREQ As Boolean
        Dim pDate As Date
        Dim db As Access.Dao.Database
        Dim rs, rsProduct As Access.Dao.Recordset
        Dim tDate As Date

        Dim str As String = ""
        Dim tPart As String = ""
        Dim tFrom, tTo, tStatus As String
        Dim tRef As String = ""
        Dim tDueDate As String = ""
        Dim tVal As Double = 0
        Dim searchVal As String = ""
        Dim rsProdCsgn1 As Boolean = False
        Dim rsProdCsgn2 As Boolean = False
        Dim rsProdCust As Access.Dao.Recordset

        Dim cPart As Boolean = False
        Dim tBTQty As Double

        Try
            ' Of the returned columns, only PbsDate, Activated999 and CsgnYN are read into locals
            ' here.
            objInfoRow = GetPBSData("Select pbsdate, activated999,CsgnYN,ConsolidateMinMax,SalesIncludeUsage," &
                                    "BOMonths,COMonths,SOMonths from info,businfo", "Info", DBLocation, "", 0, False, "", "", False, "").Tables(0).Rows(0)
            pDate = objInfoRow("PbsDate")
            is999 = objInfoRow("Activated999")
            csgn = objInfoRow("CsgnYN")
            db = dbEngine.OpenDatabase(DBLocation & "\pbs.mdb", False, False, ";pwd=" & PBS.dbPwd)
            rsProduct = db.OpenRecordset("Product")
            ' Seek works only on a table-type recordset with an index chosen, so both indexes are
            ' set before the loop. ProdCsgn's Part index is sought with part and area together.
            rsProduct.Index = "Part"
            rs = db.OpenRecordset("ProdCsgn")
            rs.Index = "Part"
            If is999 Then
                sSQL = "Select Part,TrnType,Ord,Supp,Price,Nett,FromArea,ToArea,Status from pbo.Stktrans"
            Else
                sSQL = "Select Part,TrnType,Ord,Supp,Price,Nett,FromArea,ToArea,Status from pbs.Stktrans"
            End If
            ' Like 'BT*' uses the Access wildcard, so only transactions whose id starts with BT
            ' are read. Rows with a zero Supp quantity are left out.
            sSQL = sSQL & " where (id like 'BT*' and supp <> 0)"
            sSQL = sSQL & " order by part"
            sSQL = setDBOpenString(sSQL, DBLocation)
            rsProdCust = db.OpenRecordset(sSQL)
            If rsProdCust.RecordCount > 0 Then
                ' MoveLast then MoveFirst fills the recordset so the loop starts from the first
                ' row. The RecordCount test skips this on an empty result.
                rsProdCust.MoveLast()
                rsProdCust.MoveFirst()
                Do While Not rsProdCust.EOF
                    tPart = rsProdCust.Fields("Part").Value & ""
                    tFrom = Trim(rsProdCust.Fields("FromArea").Value & "")
                    tTo = Trim(rsProdCust.Fields("ToArea").Value & "")
                    ' Only the first letter of the status is kept, upper-cased, so "r" or
                    ' "Released" both compare as "R".
                    tStatus = Mid(UCase(Trim(rsProdCust.Fields("Status").Value & "")), 1, 1)
                    tBTQty = Val(rsProdCust.Fields("Supp").Value & "")

                    ' A transfer whose part is missing from Product is skipped completely and
                    ' neither area is touched.
                    rsProduct.Seek("=", tPart)
                    If Not rsProduct.NoMatch Then
                        ' The source-area row is found, or added with its Part and Area keys set.
                        ' UpdateRec runs even when no total changes, so a newly added row is still
                        ' saved with zero totals.
                        rs.Seek("=", tPart, tFrom)
                        If Not rs.NoMatch Then
                            If EditRec(rs) = False Then Throw New Exception("Error BT StkUpdate " & errorMessage)
                        Else
                            If AddNewRec(rs) = False Then Throw New Exception("Error BT StkUpdate " & errorMessage)
                            rs.Fields("Part").Value = tPart
                            rs.Fields("Area").Value = tFrom
                        End If
                        ' Only an issued transfer counts against the source area. For example,
                        ' Supp 5 with AveCost 12.5 adds 5 to JCOrdQty and 62.5 to JCOrdVal.
                        If tStatus = "R" Then 'transfer is issued
                            rs.Fields("JCOrdQty").Value = Val(rs.Fields("JCOrdQty").Value & "") + tBTQty
                            rs.Fields("JCOrdVal").Value = Val(rs.Fields("JCOrdVal").Value & "") + Val(rsProduct.Fields("AveCost").Value & "") * tBTQty
                        End If
                        If UpdateRec(rs) = False Then Throw New Exception("Error BT StkUpdate " & errorMessage)

                        ' The same seek-or-add step is then done for the destination area, reusing
                        ' the one ProdCsgn recordset.
                        rs.Seek("=", tPart, tTo)
                        If Not rs.NoMatch Then
                            If EditRec(rs) = False Then Throw New Exception("Error BT StkUpdate " & errorMessage)
                        Else
                            If AddNewRec(rs) = False Then Throw New Exception("Error BT StkUpdate " & errorMessage)
                            rs.Fields("Part").Value = tPart
                            rs.Fields("Area").Value = tTo
                        End If
                        ' At the destination, both issued (R) and received (T) transfers add the
                        ' same quantity and AveCost value to SuppOrdQty and SuppOrdVal. Any other
                        ' status leaves the totals alone.
                        If tStatus = "R" Then 'transfer is issued
                            rs.Fields("SuppOrdQty").Value = Val(rs.Fields("SuppOrdQty").Value & "") + tBTQty
                            rs.Fields("SuppOrdVal").Value = Val(rs.Fields("SuppOrdVal").Value & "") + Val(rsProduct.Fields("AveCost").Value & "") * tBTQty
                        End If
                        If tStatus = "T" Then 'transfer is RECEIVED
                            rs.Fields("SuppOrdQty").Value = Val(rs.Fields("SuppOrdQty").Value & "") + tBTQty
                            rs.Fields("SuppOrdVal").Value = Val(rs.Fields("SuppOrdVal").Value & "") + Val(rsProduct.Fields("AveCost").Value & "") * tBTQty
                        End If
                        If UpdateRec(rs) = False Then Throw New Exception("Error BT StkUpdate " & errorMessage)

                    End If

                    rsProdCust.MoveNext()
                Loop
            End If
            rsProduct.Close()
            rs.Close()
            rsProdCust.Close()
            db.Close()
            Return "Success"
        Catch ex As Exception
            ' The method name comes from reflection, so the log entry names whichever method
            ' failed.
            LogError("DataAccess : " & System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message)
            CloseQuietly(db, rsProdCust, rs, rsProduct)
            ' Callers tell failure from success by the leading "!".
            Return "!" & ex.Message
        End Try

    End Function

    ''' <summary>
    ''' Adds quantity, sales value and profit from IE transactions into CustGrp rows keyed by
    ''' customer reference, product group, and the year and month of the due date. Only parts from
    ''' fromItem to toItem are included.
    ''' </summary>
    Public Function generateCustGrp(ByVal DBLocation As String, ByVal fromItem As String, ByVal toItem As String, _
                                    Optional maxRecords As Integer = 0, Optional currDate As String = "") As String
        Dim msg As String = ""
        Dim cnt As Integer = 0
        Dim ProductCode As String = ""
        Dim sSQL As String = ""
        Dim objInfoRow As DataRow
        Dim is999, csgn, cons, da As Boolean
        Dim pDate As Date
        Dim db As Access.Dao.Database
        Dim rs As Access.Dao.Recordset
        Dim tDate As Date
        Dim str As String = ""
        Dim tPart As String = ""
        Dim tRef As String = ""
        Dim tGrpCode As String = ""
        Dim tQty As Double = 0
        Dim rsProdCust As Access.Dao.Recordset
        Dim tQtrSt As Date

        Try
            objInfoRow = GetPBSData("Select pbsdate, activated999 from info,businfo", "Info", DBLocation, "", 0, False, "", "", False, "").Tables(0).Rows(0)
            pDate = objInfoRow("PbsDate")
            is999 = objInfoRow("Activated999")
            db = dbEngine.OpenDatabase(DBLocation & "\pbs.mdb", False, False, ";pwd=" & PBS.dbPwd)
            rs = db.OpenRecordset("CustGrp")
            rs.Index = "CustCode"
            ' The window starts on the first day of the month 24 months before the business date.
            ' For example, 15 Mar 2024 gives 15 Mar 2022, and then the string "01/March/2022"
            ' becomes 1 Mar 2022.
            tQtrSt = DateAdd(DateInterval.Month, -24, pDate)
            tQtrSt = "01/" & MonthName(Month(tQtrSt)) & "/" & Year(tQtrSt)
            ' Only a full run (empty fromItem) deletes the rows of the business date's year and before;
            ' those in the window are built again. A ranged run adds onto whatever totals are already stored.
            If fromItem = "" Then 'only clear data when the whole file is run
                sSQL = "Delete * from CustGrp"
                sSQL &= " where year <= " & Year(pDate) & " Or (Year = " & Year(tQtrSt) & " and month < " & Month(tQtrSt) & ")"
                db.Execute(sSQL)
            End If

            If is999 Then
                sSQL = "Select Stktrans.Part,Product.GrpCode,Stktrans.Reference,Stktrans.DueDate,Stktrans.Profit,Supp,PreTaxPrice,Nett from pbo.Stktrans inner join product on product.part=stktrans.part"
                ' The # marks make Access read the window start as a date literal.
                sSQL &= " where Stktrans.ID Like 'IE*' and DueDate>=#" & tQtrSt & "#"
            Else
                sSQL = "Select Stktrans.Part,Product.GrpCode,Stktrans.Reference,Stktrans.DueDate,Stktrans.Profit,Supp,PreTaxPrice,Nett from pbs.Stktrans inner join product on product.part=stktrans.part"
                sSQL &= " where Stktrans.ID Like 'IE*' and DueDate>=#" & tQtrSt & "#"
            End If
            ' Single quotes in the range bounds are doubled so they stay inside the SQL string
            ' literals.
            sSQL = sSQL & " and  stktrans.part>='" & Replace(fromItem & "", "'", "''") & "' and stktrans.part <='" & Replace(toItem & "", "'", "''") & "'"
            sSQL = setDBOpenString(sSQL, DBLocation)
            rsProdCust = db.OpenRecordset(sSQL)
            If rsProdCust.RecordCount > 0 Then
                rsProdCust.MoveLast()
                rsProdCust.MoveFirst()
                Do While Not rsProdCust.EOF
                    tPart = rsProdCust.Fields("Part").Value & ""
                    tRef = Trim(rsProdCust.Fields("Reference").Value & "")
                    tGrpCode = Trim(rsProdCust.Fields("GrpCode").Value & "")
                    ' Any group code that compares below "0" is filed under the group "BLANK".
                    If tGrpCode < "0" Then tGrpCode = "BLANK"
                    'categorise into group
                    rs.Seek("=", tRef, tGrpCode, Year(rsProdCust.Fields("DueDate").Value), Month(rsProdCust.Fields("DueDate").Value))
                    If Not rs.NoMatch Then
                        If EditRec(rs) = False Then Throw New Exception("Error generateCustGrp " & errorMessage)
                    Else
                        If AddNewRec(rs) = False Then Throw New Exception("Error generateCustGrp " & errorMessage)
                        rs.Fields("CustCode").Value = tRef
                        rs.Fields("GrpCode").Value = tGrpCode
                        rs.Fields("Year").Value = Year(rsProdCust.Fields("DueDate").Value)
                        rs.Fields("Month").Value = Month(rsProdCust.Fields("DueDate").Value)
                    End If
                    ' Trans adds the quantity, SalesVal adds quantity times pre-tax price, and
                    ' ProfitVal adds the stored profit. For example, Supp 3 at PreTaxPrice 20 with
                    ' Profit 15 adds 3, 60 and 15.
                    rs.Fields("Trans").Value = Val(rs.Fields("Trans").Value & "") + Val(rsProdCust.Fields("Supp").Value & "")
                    rs.Fields("SalesVal").Value = Val(rs.Fields("SalesVal").Value & "") + Val(rsProdCust.Fields("PreTaxPrice").Value & "") * Val(rsProdCust.Fields("Supp").Value & "")
                    rs.Fields("ProfitVal").Value = Val(rs.Fields("ProfitVal").Value & "") + Val(rsProdCust.Fields("Profit").Value & "")
                    If UpdateRec(rs) = False Then Throw New Exception("Error BT StkUpdate " & errorMessage)
                    rsProdCust.MoveNext()
                Loop
            End If
            rsProdCust.Close()
            db.Close()
            Return "Success"
        Catch ex As Exception
            LogError("DataAccess : " & System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message)
            CloseQuietly(db, rsProdCust, rs)
            Return "!" & ex.Message
        End Try

    End Function

    ''' <summary>
    ''' Both pbs.mdb and pbo.mdb are opened on every call, whichever one holds the transactions.
    ''' </summary>
    Public Function SetNewPeriod(ByVal dblocation As String)
        Dim db As Access.Dao.Database
        Dim pDate As Date
        Dim db999 As Access.Dao.Database
        Dim pDate999 As Date
        Dim rs999 As Access.Dao.Recordset
        Dim rsInfo999 As Access.Dao.Recordset
        Dim rsB999 As Access.Dao.Recordset
        Dim is999 As Boolean

        Try
            db = dbEngine.OpenDatabase(dblocation & "\pbs.mdb", False, False, ";pwd=" & PBS.dbPwd)
            db999 = dbEngine.OpenDatabase(dblocation & "\pbo.mdb", False, False, ";pwd=" & PBS.dbPwd)
            rs999 = db.OpenRecordset("Info")
            rs999.MoveFirst()
            rsB999 = db.OpenRecordset("BUSInfo")
            is999 = rsB999.Fields("activated999").Value

            pDate = rs999.Fields("PbsDate").Value
            ' The date goes forward one month and is then forced to day 1 through the
            ' "01/MMM/yyyy" text. For example, 20 Jan 2024 becomes 1 Feb 2024.
            pDate999 = DateAdd(DateInterval.Month, 1, pDate).ToString("01/MMM/yyyy")
            If EditRec(rs999) = False Then Throw New Exception("Error EditRec Info - " & errorMessage)
            rs999.Fields("PbsDate").Value = pDate999
            ' PeriodNo and YearNo are taken from the new date, so they stay in step with PbsDate.
            rs999.Fields("PeriodNo").Value = Month(pDate999)
            rs999.Fields("YearNo").Value = Year(pDate999)
            If UpdateRec(rs999) = False Then Throw New Exception("Error UpdateRec Info - " & errorMessage)

            If is999 Then
                rsInfo999 = db999.OpenRecordset("Stktrans")
            Else
                rsInfo999 = db.OpenRecordset("Stktrans")
            End If

            ' With the UID index active, MoveLast lands on the highest uid. That value is stored
            ' as lastmthuid, marking the last transaction before the new period.
            rsInfo999.Index = "UID"
            ' With no transactions, BUSInfo is not edited and lastmthuid keeps its old value.
            If rsInfo999.RecordCount > 0 Then
                rsInfo999.MoveLast()
                If EditRec(rsB999) = False Then Throw New Exception("Error EditRec BUSInfo - " & errorMessage)
                rsB999.Fields("lastmthuid").Value = Val(rsInfo999.Fields("uid").Value & "")
                If UpdateRec(rsB999) = False Then Throw New Exception("Error UpdateRec BUSInfo - " & errorMessage)
            End If
            rsInfo999.Close()
            rs999.Close()
            rsB999.Close()
            db.Close()
            db999.Close()
            Return "Success"
        Catch ex As Exception
            LogError("DataAccess : " & System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message)
            ' CloseQuietly takes a single database, so pbo.mdb is released in a second call.
            CloseQuietly(db, rsInfo999, rs999, rsB999)
            CloseQuietly(db999)
            Return "!" & ex.Message
        End Try
    End Function

    ''' <summary>
    ''' Closes each given recordset and then the database, skipping Nothing and swallowing any
    ''' error. A failed close therefore does not stop the others or hide the error already being
    ''' reported. Recordsets are listed before the database so they close before it.
    ''' </summary>
    Private Sub CloseQuietly(ByVal dbObj As Access.Dao.Database, ByVal ParamArray rsList() As Access.Dao.Recordset)
        For Each r As Access.Dao.Recordset In rsList
            Try
                If r IsNot Nothing Then r.Close()
            Catch
            End Try
        Next
        Try
            If dbObj IsNot Nothing Then dbObj.Close()
        Catch
        End Try
    End Sub


End Class
