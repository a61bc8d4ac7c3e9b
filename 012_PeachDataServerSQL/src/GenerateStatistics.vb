' Rebuilds 24 months of per-customer and per-supplier totals in the CustGrph and suppgrph tables
' of an Access database, one batch of codes at a time. Each batch method reads the code list,
' business date and transaction rows through the shared sqldb connection. It then opens pbs.mdb
' through the shared DAO engine and, for each month, zeroes the stored figures for the batch
' before seeking and upserting one row per code that has transactions. The returned string drives
' paging: the last code processed is fed back as fromItem on the next call, "" means finished, and
' a leading "!" marks an error.
Imports System.IO
Partial Public Class GenerateStatistics
    ''' <summary>
    ''' A single DAO engine per instance, used by both graph methods to open pbs.mdb.
    ''' </summary>
    Dim dbEngine As New Microsoft.Office.Interop.Access.Dao.DBEngine
    Dim strSQL As String = ""
    ''' <summary>
    ''' Caches the result of accessVersion; 0 means the ini file has not been checked yet, so the
    ''' file lookup runs once per instance.
    ''' </summary>
    Private AccessDB As Integer = 0
    Dim strUpdate As String = ""
    Dim strDT As String = ""
    ''' <summary>
    ''' Source of the code lists, business date and transaction rows; the Access file is only
    ''' written through DAO.
    ''' </summary>
    Dim sqldb As New SQLDBConn
    ''' <summary>
    ''' Returns 12 when DBVersion12.ini sits in the application's base directory, otherwise 2;
    ''' strCompare uses the value to choose its formatting.
    ''' </summary>
    Private Function accessVersion() As Integer
        If File.Exists(AppDomain.CurrentDomain.BaseDirectory & "DBVersion12.ini") Then
            Return 12
        Else
            Return 2
        End If
    End Function
    ''' <summary>
    ''' With version 12 the value comes back trimmed with every hyphen turned into an underscore, so
    ''' "A-1 " becomes "A_1"; with version 2 it comes back unchanged.
    ''' </summary>
    Public Function strCompare(ByVal strValue As String) As String
        If AccessDB = 0 Then AccessDB = accessVersion()
        If AccessDB = 12 Then
            Return Trim(strValue.Replace("-", "_"))
        Else
            Return strValue
        End If
    End Function
    ''' <summary>
    ''' Doubles single quotes so a code such as O'Neil can sit inside a quoted SQL literal; Nothing
    ''' passes through unchanged.
    ''' </summary>
    Private Shared Function EscapeSqlLiteral(ByVal value As String) As String
        If value Is Nothing Then Return value
        Return value.Replace("'", "''")
    End Function
    ''' <summary>
    ''' Processes customers with codes after fromItem, at most maxRecords of them (0 means no
    ''' limit), and returns the last code handled, "" after the final batch, or "!" plus the error
    ''' text.
    ''' </summary>
    Public Function GenerateCustomerGraphs(ByVal dbLocation As String, Optional fromItem As String = "", Optional toItem As String = "", Optional maxRecords As Integer = 0, Optional fromDate As String = "") As String
        Dim sqlText As String = ""
        Dim oDB As Microsoft.Office.Interop.Access.Dao.Database
        Dim rs As Microsoft.Office.Interop.Access.Dao.Recordset
        Dim fromVal As String = ""
        Dim toVal As String = ""
        Dim lastRecord As Boolean = False
        Dim returnResult As Boolean = False
        Dim intN As Integer
        Dim strMsg As String = ""

        Dim sw As System.Diagnostics.Stopwatch = New System.Diagnostics.Stopwatch()
        sw.Start()
        fromItem = fromItem.Replace("^", "&").Replace("`", "<")
        toItem = toItem.Replace("^", "&").Replace("`", "<")
        Try
            ' Only the first row of the info/businfo cross join is read: pbsdate anchors the
            ' 24-month window and activated999 picks the schema-qualified transaction table.
            Dim drInfo As DataRow = sqldb.getData("Select pbsdate, activated999,CsgnYN from info,businfo", "").Tables(0).Rows(0)
            Dim pbsdate As Date = CDate(drInfo("PbsDate"))
            Dim activated999 As Boolean = CBool(drInfo("Activated999"))

            ' One row more than maxRecords is requested so that the extra row shows whether
            ' another batch remains.
            sqlText = "select " & If(maxRecords > 0, "top " & Str(maxRecords + 1), "") & " custcode from customer" &
                           " where custcode > '" & EscapeSqlLiteral(fromItem) & "' order by custcode"
            Dim drC As DataTable = sqldb.getData(sqlText, "").Tables(0)
            fromVal = fromItem
            ' With maxRecords 50 and 51 rows back, toVal is the 50th code (index 49) and the 51st
            ' is left for the next call. With fewer rows this is the final batch. maxRecords 0
            ' takes every code; with no rows the batch ends at fromItem.
            If maxRecords > 0 AndAlso drC.Rows.Count > maxRecords Then
                toVal = CStr(drC.Rows(drC.Rows.Count - 2)("custcode"))
                lastRecord = False
            Else
                If drC.Rows.Count > 0 Then toVal = CStr(drC.Rows(drC.Rows.Count - 1)("custcode")) Else toVal = fromItem
                lastRecord = True
            End If

            ' Opens the database non-exclusive and read-write, using the password held in
            ' PBS.dbPwd.
            oDB = dbEngine.OpenDatabase(dbLocation & "\pbs.mdb", False, False, ";pwd=" & PBS.dbPwd)
            Dim fldValues As New Object
            Dim recordIndex As Integer = 0
            Dim fieldIndex As Integer = 0
            Dim criteria As String = ""
            Dim updString As String = ""
            Dim i As Integer = 0
            Dim intSales As Double = 0
            Dim dblPurchFOB As Double = 0
            Dim dblRcptVal As Double = 0
            Dim dblCount As Double = 0
            Dim intCount As Integer = 0
            Dim intYear As Integer = 0
            Dim intMonth As Integer = 0

            sw.Start()

            rs = oDB.OpenRecordset("CustGrph")
            rs.Index = "CustCode"
            ' The batch is the half-open range above fromVal up to and including toVal, so
            ' consecutive calls neither skip nor repeat a code.
            sqlText = "Select customer.custcode from Customer"
            sqlText = sqlText + " where customer.custcode > '" & EscapeSqlLiteral(fromVal) & "' and customer.custcode <= '" & EscapeSqlLiteral(toVal) & "'"
            sqlText = sqlText + " order by customer.custcode"
            drC = sqldb.getData(sqlText, "").Tables(0)

            ' Pass 1 covers the month 23 months before pbsdate's month and pass 24 covers
            ' pbsdate's own month, so a pbsdate in March starts with April two years earlier.
            For monthYTD = 1 To 24
                Dim startDate As String
                Dim tmpDate As Date = DateAdd(DateInterval.Month, -24 + monthYTD, pbsdate)
                ' Rebuilds the date as the first of that month, written with the full month name
                ' so the text does not depend on day/month order.
                startDate = "01/" & MonthName(Month(tmpDate), False) & "/" & Year(tmpDate)
                tmpDate = CDate(startDate)
                Dim endDate As String
                Dim tmpDate2 As Date = DateAdd(DateInterval.Month, 1, tmpDate)
                ' Adding one month and taking away a day gives the month's last day, such as the
                ' 28th or 29th for February.
                tmpDate2 = DateAdd(DateInterval.Day, -1, tmpDate2)
                endDate = tmpDate2.ToString("dd/MMM/yyyy")
                Dim currMonth As Integer = Month(tmpDate)
                Dim currYr As Integer = Year(tmpDate)
                If (activated999) Then
                    sqlText = "Select custcode,billto,duedate,trntype,subtotal,profit,received,enteredfrom  from pbo.pbstrans "
                Else
                    sqlText = "Select custcode,billto,duedate,trntype,subtotal,profit,received,enteredfrom from pbstrans "
                End If
                sqlText = sqlText + " where custcode >'" & EscapeSqlLiteral(fromVal) & "' and custcode <= '" & EscapeSqlLiteral(toVal) & "'"
                ' The dates go in # delimiters, so the filter covers the whole month from the
                ' first day through the last day.
                sqlText = sqlText + " and duedate>=#" & startDate & "# and duedate <=#" & endDate & "#"
                sqlText += " and suspended=false and dontpost=false"
                Dim drTD As DataTable = sqldb.getData(sqlText, "").Tables(0)

                ' Every stored row in the batch for this month is zeroed first, because the upsert
                ' below only touches codes that have transactions this month; other codes would
                ' otherwise keep old figures.
                Dim upd As String = "Update CustGrph set SalesVal=0,ProfitVal=0,RcptVal=0,Trans=0"
                upd = upd + " where custgrph.year=" & currYr & " And custgrph.month=" & currMonth
                upd = upd + " and custcode >'" & EscapeSqlLiteral(fromVal) & "' and custcode <= '" & EscapeSqlLiteral(toVal) & "'"
                oDB.Execute(upd)
                Dim dv As New DataView(drTD)
                ' Sorting the view by CustCode lets Find do a keyed lookup, and all rows for one
                ' code sit next to each other.
                dv.Sort = "CustCode"

                Dim k As Integer = 0
                Dim j As Integer = 0

                For j = 0 To drC.Rows.Count - 1
                    criteria = Trim(drC.Rows(j)("CustCode") & "")
                    intSales = 0
                    dblPurchFOB = 0
                    dblRcptVal = 0
                    dblCount = 0
                    ' Find returns -1 when the code has no transactions this month; otherwise the
                    ' inner loop walks forward from k until the code changes.
                    k = dv.Find(criteria)
                    If k >= 0 Then
                        For i = k To dv.Count - 1
                            If Trim(dv(i)("CustCode") & "") <> criteria Then Exit For
                            ' Every "IE" row adds to the transaction count, but its SubTotal and
                            ' Profit are only added when EnteredFrom is not "CR"; Val turns blank
                            ' or non-numeric text into 0.
                            If Trim(dv(i)("TrnType") & "") = "IE" Then
                                If Trim(dv(i)("EnteredFrom") & "") <> "CR" Then
                                    intSales += Val(dv(i)("SubTotal") & "")
                                    dblPurchFOB += Val(dv(i)("Profit") & "")
                                End If
                                dblCount += 1
                            End If
                            ' "CR" rows add their Received amount to the receipts total.
                            If Trim(dv(i)("TrnType") & "") = "CR" Then dblRcptVal += Val(dv(i)("Received") & "")
                        Next
                    End If
                    If k >= 0 Then
                        ' The seek uses code, year and month as the index keys; with no match a
                        ' new row is created and those three key fields are filled, otherwise the
                        ' existing row is edited.
                        rs.Seek("=", criteria, currYr, currMonth)
                        If rs.NoMatch Then
                            AddNewRec(rs)
                            rs.Fields("CustCode").Value = criteria
                            rs.Fields("Year").Value = currYr
                            rs.Fields("Month").Value = currMonth
                        Else
                            EditRec(rs)
                        End If
                        ' The four totals overwrite the row's values rather than adding to them,
                        ' so running a batch again gives the same result.
                        rs.Fields("SalesVal").Value = intSales
                        rs.Fields("RcptVal").Value = dblRcptVal
                        rs.Fields("ProfitVal").Value = dblPurchFOB
                        rs.Fields("Trans").Value = dblCount
                        UpdateRec(rs)
                    End If
                Next

            Next

            rs.Close()
            oDB.Close()


            sw.Stop()
            sw.Stop()
            ' After the final batch "" is returned so the caller stops; otherwise toVal becomes
            ' the next call's fromItem.
            If lastRecord = True Then toVal = ""
            Return toVal
        Catch ex As Exception
            PBS.LogError("DataAccess : " & System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message)
            ' Closes whatever DAO objects were opened before the failure, so the error return does
            ' not leave pbs.mdb open.
            CloseQuietly(oDB, rs)
            PBS.errorMessage = "!" & ex.Message
            ' The "!" prefix marks the result as an error, so it is not mistaken for a supplier or
            ' customer code; the same text is kept in PBS.errorMessage.
            Return "!" & ex.Message
        End Try
    End Function
    ''' <summary>
    ''' Processes suppliers in the same batches and with the same return rules as the customer
    ''' method, writing to suppgrph.
    ''' </summary>
    Public Function GenerateSupplierGraphs(ByVal dbLocation As String, Optional fromItem As String = "", Optional toItem As String = "", Optional maxRecords As Integer = 0, Optional fromDate As String = "") As String
        Dim sqlText As String = ""
        Dim oDB As Microsoft.Office.Interop.Access.Dao.Database
        Dim rs As Microsoft.Office.Interop.Access.Dao.Recordset
        Dim fromVal As String = ""
        Dim toVal As String = ""
        Dim lastRecord As Boolean = False
        Dim returnResult As Boolean = False
        Dim intN As Integer
        Dim strMsg As String = ""

        Dim sw As System.Diagnostics.Stopwatch = New System.Diagnostics.Stopwatch()
        sw.Start()
        fromItem = fromItem.Replace("^", "&").Replace("`", "<")
        toItem = toItem.Replace("^", "&").Replace("`", "<")
        Try
            Dim drInfo As DataRow = sqldb.getData("Select pbsdate, activated999,CsgnYN from info,businfo", "").Tables(0).Rows(0)
            Dim pbsdate As Date = CDate(drInfo("PbsDate"))
            Dim activated999 As Boolean = CBool(drInfo("Activated999"))

            sqlText = "select " & If(maxRecords > 0, "top " & Str(maxRecords + 1) & " ", "") & "SuppCode from Supplier" &
                           " where SuppCode > '" & EscapeSqlLiteral(fromItem) & "' order by SuppCode"
            Dim drC As DataTable = sqldb.getData(sqlText, "").Tables(0)
            fromVal = fromItem
            ' With no suppliers after fromItem the method returns "" at once and never opens the
            ' Access file.
            If drC.Rows.Count = 0 Then
                Return ""
            ElseIf maxRecords > 0 And drC.Rows.Count > maxRecords Then
                ' With maxRecords 20 and 21 rows returned, the batch ends at index 19 and the 21st
                ' code starts the next call.
                toVal = CStr(drC.Rows(drC.Rows.Count - 2)("SuppCode"))
                lastRecord = False
            Else
                toVal = CStr(drC.Rows(drC.Rows.Count - 1)("SuppCode"))
                lastRecord = True
            End If

            oDB = dbEngine.OpenDatabase(dbLocation & "\pbs.mdb", False, False, ";pwd=" & PBS.dbPwd)

            Dim fldValues As New Object
            Dim recordIndex As Integer = 0
            Dim fieldIndex As Integer = 0
            Dim criteria As String = ""
            Dim updString As String = ""
            Dim i As Integer = 0
            Dim intSales As Double = 0
            Dim dblPurchFOB As Double = 0
            Dim dblPaidVal As Double = 0
            Dim dblCount As Double = 0
            Dim intCount As Integer = 0
            Dim intYear As Integer = 0
            Dim intMonth As Integer = 0

            sw.Start()

            rs = oDB.OpenRecordset("suppgrph")
            rs.Index = "SuppCode"
            sqlText = "Select Supplier.SuppCode from Supplier"
            sqlText = sqlText + " where Supplier.SuppCode > '" & EscapeSqlLiteral(fromVal) & "' and Supplier.SuppCode <= '" & EscapeSqlLiteral(toVal) & "'"
            sqlText = sqlText + " order by Supplier.SuppCode"
            drC = sqldb.getData(sqlText, "").Tables(0)

            For monthYTD = 1 To 24
                Dim startDate As String
                Dim tmpDate As Date = DateAdd(DateInterval.Month, -24 + monthYTD, pbsdate)
                startDate = "01/" & MonthName(Month(tmpDate), False) & "/" & Year(tmpDate)
                tmpDate = CDate(startDate)
                Dim endDate As String
                Dim tmpDate2 As Date = DateAdd(DateInterval.Month, 1, tmpDate)
                tmpDate2 = DateAdd(DateInterval.Day, -1, tmpDate2)
                endDate = tmpDate2.ToString("dd/MMM/yyyy")
                Dim currMonth As Integer = Month(tmpDate)
                Dim currYr As Integer = Year(tmpDate)
                If (activated999) Then
                    sqlText = "Select SuppCode,billto,duedate,trntype,subtotal,profit,received from pbo.pbstrans "
                Else
                    sqlText = "Select SuppCode,billto,duedate,trntype,subtotal,profit,received from pbstrans "
                End If
                sqlText = sqlText + " where suppcode >'" & EscapeSqlLiteral(fromVal) & "' and suppcode <= '" & EscapeSqlLiteral(toVal) & "'"
                sqlText = sqlText + " and duedate>=#" & startDate & "# and duedate <=#" & endDate & "#"
                Dim drTD As DataTable = sqldb.getData(sqlText, "").Tables(0)

                ' Zeroes PurchVal, PurchFOB and PaidVal for the batch and month before the upsert,
                ' for the same reason as in the customer method.
                Dim upd As String = "Update suppgrph set PurchVal=0,PurchFOB=0,PaidVal=0"
                upd = upd + " where suppgrph.year=" & currYr & " And suppgrph.month=" & currMonth
                upd = upd + " and SuppCode >'" & EscapeSqlLiteral(fromVal) & "' and SuppCode <= '" & EscapeSqlLiteral(toVal) & "'"
                oDB.Execute(upd)
                Dim dv As New DataView(drTD)
                dv.Sort = "SuppCode"

                Dim k As Integer = 0
                Dim j As Integer = 0

                For j = 0 To drC.Rows.Count - 1
                    criteria = Trim(drC.Rows(j)("SuppCode") & "")
                    intSales = 0
                    dblPurchFOB = 0
                    dblPaidVal = 0
                    dblCount = 0
                    k = dv.Find(criteria)
                    If k >= 0 Then
                        For i = k To dv.Count - 1
                            If Trim(dv(i)("SuppCode") & "") <> criteria Then Exit For
                            ' "GI" rows add SubTotal to the purchase value and count one
                            ' transaction; "SP" rows add Received to the paid value.
                            If Trim(dv(i)("TrnType") & "") = "GI" Then
                                intSales += Val(dv(i)("SubTotal") & "")
                                dblCount += 1
                            End If
                            If Trim(dv(i)("TrnType") & "") = "SP" Then dblPaidVal += Val(dv(i)("Received") & "")
                        Next
                    End If
                    If k >= 0 Then
                        ' The seek and upsert follow the customer method, keyed on supplier code,
                        ' year and month.
                        rs.Seek("=", criteria, currYr, currMonth)
                        If rs.NoMatch Then
                            AddNewRec(rs)
                            rs.Fields("SuppCode").Value = criteria
                            rs.Fields("Year").Value = currYr
                            rs.Fields("Month").Value = currMonth
                        Else
                            EditRec(rs)
                        End If
                        rs.Fields("PurchVal").Value = intSales
                        rs.Fields("PaidVal").Value = dblPaidVal
                        rs.Fields("PurchFOB").Value = dblPurchFOB
                        UpdateRec(rs)
                    End If
                Next
            Next

            rs.Close()
            oDB.Close()


            sw.Stop()
            sw.Stop()
            ' Returns "" after the final batch, otherwise the last supplier code handled, for use
            ' as the next fromItem.
            If lastRecord = True Then toVal = ""
            Return toVal
        Catch ex As Exception
            PBS.LogError("DataAccess : " & System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message)
            CloseQuietly(oDB, rs)
            PBS.errorMessage = "!" & ex.Message
            Return "!" & ex.Message
        End Try
    End Function
End Class
