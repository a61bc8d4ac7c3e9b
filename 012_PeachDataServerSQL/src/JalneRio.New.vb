' Builds month-by-month crosstab reports from an Access database through DAO, and fetches data
' from a remote web page. GetDataByMonth first opens a version of the report query only to read
' its field definitions, which gives the output column layout. It then runs the query twice with
' rewritten date ranges, once for the latest twelve months and once for the twelve before, and
' sums the values into month, year-to-date and financial-year columns of one DataTable.
' GetDataByMonthDX turns that DataSet into a string packet. Both the local and remote paths report
' failure with a leading "!" instead of throwing.
Imports System.Data
Imports System.Reflection
Imports GemBox.Spreadsheet
Imports GemBox.Spreadsheet.Charts
Imports System.IO.Compression
Imports System.Net
Imports System.Xml.Serialization
Imports System.Text

Imports Microsoft.ReportingServices.RdlExpressions.ExpressionHostObjectModel
Imports System.Web

Partial Public Class WelriNia

    ''' <summary>
    ''' Preconditions on strSQL: it must contain " group by" in lowercase, at least four '#'
    ''' characters with the date texts at split positions 1 and 3, and ",0 as" where the money
    ''' columns start. Its select list must also yield four leading group and name fields, because
    ''' the read loops index fields 0 to 5 by position. On any failure the returned DataSet has no
    ''' rows and its name starts with "!".
    ''' </summary>
    Friend Function GetDataByMonth(ByVal strSQL As String, ByVal DBLocation As String, ByVal RptDate As String, _
                                   ByVal SumField As String, ByVal GroupBy1 As String, ByVal GroupBy2 As String) As DataSet

        Dim dsData As New DataSet
        Dim db As Microsoft.Office.Interop.Access.Dao.Database
        Dim rs As Microsoft.Office.Interop.Access.Dao.Recordset
        Dim strDatabase As String = "pbs.mdb"
        Dim strPwd As String = ""
        RptDate = "17/08/2017"
        ' Every column index starts at 0, and the later checks test "> 0", so 0 also means "column
        ' not present". A money or total field therefore has no effect if it is the first field of
        ' the query.
        Dim Group1Col As Integer = 0
        Dim Group2Col As Integer = 0
        Dim Mtot1Col As Integer = 0
        Dim SumFieldCol As Integer = 0
        Dim NameCol As Integer = 0
        Dim Mtot2Col As Integer = 0
        Dim Mtot3Col As Integer = 0
        Dim Mtot4Col As Integer = 0
        Dim Mtot5Col As Integer = 0
        Dim Mtot6Col As Integer = 0
        Dim Mtot7Col As Integer = 0
        Dim Mtot8Col As Integer = 0
        Dim Mtot9Col As Integer = 0
        Dim Mtot10Col As Integer = 0
        Dim Mtot11Col As Integer = 0
        Dim Mtot12Col As Integer = 0
        Dim Mtot13Col As Integer = 0
        Dim Mtot14Col As Integer = 0
        Dim Mtot15Col As Integer = 0
        Dim Mtot16Col As Integer = 0
        Dim Mtot17Col As Integer = 0
        Dim Mtot18Col As Integer = 0
        Dim Mtot19Col As Integer = 0
        Dim Mtot20Col As Integer = 0
        Dim Mtot21Col As Integer = 0
        Dim Mtot22Col As Integer = 0
        Dim Mtot23Col As Integer = 0
        Dim Mtot24Col As Integer = 0
        Dim TotYTDCol As Integer = 0
        Dim TotLYCol As Integer = 0
        Dim FinYTDCol As Integer = 0
        Dim FinLYCol As Integer = 0

        Dim OldGroup1 As String = ""
        Dim OldGroup2 As String = ""
        Dim dr As DataRow
        Dim dtOutput As New DataTable
        Dim strSortField As String = ""
        Dim ResultCount As Integer = 0
        Dim ReadCount As Integer = 0
        Dim InsertCount As Integer = 0
        Dim UpdateCount As Integer = 0


        ' sw2 spans opening the database and the first query, sw3 the current-year pass and sw4
        ' the prior-year pass.
        Dim sw1, sw2, sw3, sw4 As Stopwatch
        sw1 = New Stopwatch
        sw2 = New Stopwatch
        sw3 = New Stopwatch
        sw4 = New Stopwatch
        sw1.Start()

        Try

            sw2.Start()
            ' DAO OpenDatabase arguments here are non-exclusive (False) and read-only (True).
            db = DBEngine.OpenDatabase(DBLocation & "\" & strDatabase, False, True, ";pwd=" & strPwd)

            'Special Code to re-write report SQL to refer to SOH999 and PUR999 if the 999 options are being used in PBS cashflow...
            If LCase(strDatabase) = "pbs.mdb" And (InStr(LCase(strSQL), "pbstrans") > 0 Or InStr(LCase(strSQL), "stktrans") > 0) Then
                ' Any error while reading the BusInfo flag is swallowed, and strSQL then stays as
                ' it was.
                Try
                    Dim TestRS As Microsoft.Office.Interop.Access.Dao.Recordset
                    TestRS = db.OpenRecordset("Select Activated999 from BusInfo", Missing.Value, Missing.Value, Missing.Value)
                    Dim Activated999 As Boolean = TestRS.Fields("Activated999").Value
                    TestRS.Close()
                    TestRS = Nothing
                    If Activated999 = True Then
                        strSQL = sql999(strSQL)
                    End If
                Catch ex As Exception
                End Try
            End If

            Dim intFieldCount As Integer
            Dim intDueCol As Integer
            Dim strLayoutSQL As String = ""
            ' The comparison is binary, so an uppercase " GROUP BY" is not found and the method
            ' fails. The extra condition is inserted just before the grouping, so the query must
            ' already have a WHERE clause. This layout query is opened only for its field list,
            ' and its rows are never read.
            intDueCol = InStr(strSQL, " group by", CompareMethod.Binary)
            If intDueCol > 0 Then
                strLayoutSQL = Mid(strSQL, 1, intDueCol - 1) + " and pbstrans.id = 'XTABLE'" + Mid(strSQL, intDueCol, Len(strSQL) - intDueCol + 1)
            Else
                Throw New Exception("Report must be grouped...")
            End If

            strSQL = setDBOpenString(strSQL, DBLocation)
            strLayoutSQL = setDBOpenString(strLayoutSQL, DBLocation)

            rs = db.OpenRecordset(strLayoutSQL, Missing.Value, Missing.Value, Missing.Value)

            intFieldCount = 0
            ' Indexes 1 to 12 hold the current-year month columns m1 to m12, and 13 to 24 hold the
            ' prior year. Index 0 is never used.
            Dim arrMoneyCols(24) As Integer
            For Each fld As Microsoft.Office.Interop.Access.Dao.Field In rs.Fields
                Dim fldtype As Integer = fld.Type
                Dim fldname As String = LCase(fld.Name)

                Dim col As New DataColumn(fldname)
                ' Columns default to String. DAO long, currency, single and double fields map to
                ' Double, dates to DateTime and booleans to Boolean.
                col.DataType = Type.GetType("System.String")
                If rs.Fields(fldname).Type = Microsoft.Office.Interop.Access.Dao.DataTypeEnum.dbDate Then
                    col.DataType = Type.GetType("System.DateTime")
                ElseIf rs.Fields(fldname).Type = Microsoft.Office.Interop.Access.Dao.DataTypeEnum.dbLong _
                    Or rs.Fields(fldname).Type = Microsoft.Office.Interop.Access.Dao.DataTypeEnum.dbCurrency _
                    Or rs.Fields(fldname).Type = Microsoft.Office.Interop.Access.Dao.DataTypeEnum.dbSingle _
                    Or rs.Fields(fldname).Type = Microsoft.Office.Interop.Access.Dao.DataTypeEnum.dbDouble Then
                    col.DataType = Type.GetType("System.Double")
                ElseIf rs.Fields(fldname).Type = Microsoft.Office.Interop.Access.Dao.DataTypeEnum.dbBoolean Then
                    col.DataType = Type.GetType("System.Boolean")
                End If
                col.ColumnName = fldname
                ' Field names are lowercased before comparison, so GroupBy1, GroupBy2 and SumField
                ' only match when passed in lowercase.
                If fldname = GroupBy1 Then Group1Col = intFieldCount
                If fldname = GroupBy2 Then Group2Col = intFieldCount
                If fldname = SumField Then SumFieldCol = intFieldCount
                If fldname = "name" Then NameCol = intFieldCount
                If fldname = "m1" Then arrMoneyCols(1) = intFieldCount
                If fldname = "m2" Then arrMoneyCols(2) = intFieldCount
                If fldname = "m3" Then arrMoneyCols(3) = intFieldCount
                If fldname = "m4" Then arrMoneyCols(4) = intFieldCount
                If fldname = "m5" Then arrMoneyCols(5) = intFieldCount
                If fldname = "m6" Then arrMoneyCols(6) = intFieldCount
                If fldname = "m7" Then arrMoneyCols(7) = intFieldCount
                If fldname = "m8" Then arrMoneyCols(8) = intFieldCount
                If fldname = "m9" Then arrMoneyCols(9) = intFieldCount
                If fldname = "m10" Then arrMoneyCols(10) = intFieldCount
                If fldname = "m11" Then arrMoneyCols(11) = intFieldCount
                If fldname = "m12" Then arrMoneyCols(12) = intFieldCount
                If fldname = "m13" Then arrMoneyCols(13) = intFieldCount
                If fldname = "m14" Then arrMoneyCols(14) = intFieldCount
                If fldname = "m15" Then arrMoneyCols(15) = intFieldCount
                If fldname = "m16" Then arrMoneyCols(16) = intFieldCount
                If fldname = "m17" Then arrMoneyCols(17) = intFieldCount
                If fldname = "m18" Then arrMoneyCols(18) = intFieldCount
                If fldname = "m19" Then arrMoneyCols(19) = intFieldCount
                If fldname = "m20" Then arrMoneyCols(20) = intFieldCount
                If fldname = "m21" Then arrMoneyCols(21) = intFieldCount
                If fldname = "m22" Then arrMoneyCols(22) = intFieldCount
                If fldname = "m23" Then arrMoneyCols(23) = intFieldCount
                If fldname = "m24" Then arrMoneyCols(24) = intFieldCount
                If fldname = "totytd" Then TotYTDCol = intFieldCount
                If fldname = "totly" Then TotLYCol = intFieldCount
                If fldname = "finytd" Then FinYTDCol = intFieldCount
                If fldname = "finly" Then FinLYCol = intFieldCount

                dtOutput.Columns.Add(col)
                intFieldCount += 1
            Next
            rs.Close()

            ' The table is attached now and filled by the two passes below, so the DataSet
            ' returned later holds the filled rows.
            dsData.Tables.Add(dtOutput)

            ' With a query containing "between #d1# and #d2#", splitting on '#' gives d1 at index
            ' 1 and d2 at index 3. Those exact texts are later swapped for new range bounds. CDate
            ' parses d2 using the current culture.
            Dim pos1 As String = strSQL.Split("#"c)(1)
            Dim pos2 As String = strSQL.Split("#"c)(3)
            Dim dte2 As Date = CDate(pos2)
            Dim dte1 As Date
            ' The current window runs from the first day of the month eleven months before dte2 up
            ' to dte2, which is twelve calendar months. The prior window runs from the first of
            ' the month 23 months back up to dte2 minus twelve months. In the format strings "01"
            ' is literal text, which forces day one.
            dte1 = DateAdd(DateInterval.Month, -11, dte2)
            Dim yr2 As Date = dte2
            Dim yr1 As Date
            yr1 = DateAdd(DateInterval.Month, -23, dte2)
            Dim lyr2 As Date
            lyr2 = DateAdd(DateInterval.Month, -12, dte2)
            Dim spos1 As String = dte1.ToString("01/MMM/yyyy")
            Dim spos2 As String = yr2.ToString("dd/MMM/yyyy")
            Dim spos3 As String = yr1.ToString("01/MMM/yyyy")
            Dim spos4 As String = lyr2.ToString("dd/MMM/yyyy")


            ' PBtest need to get the month columns...
            Dim frmPos As Integer
            ' tmpSQLa is everything from " from " to the end. tmpSQLb is everything before the
            ' first ",0 as", which drops the placeholder money columns. If ",0 as" is missing,
            ' MCols is 0 and Mid throws for a negative length, so the Catch returns the "!"
            ' result.
            frmPos = InStr(strSQL, " from ", CompareMethod.Binary)
            Dim tmpSQLa As String = Mid(strSQL, frmPos, Len(strSQL) - frmPos + 1)
            Dim MCols As Integer
            MCols = InStr(strSQL, ",0 as", CompareMethod.Binary)
            Dim tmpSQLb As String = Mid(strSQL, 1, MCols - 1)
            Dim SQLField As String
            ' need to work out the sql fields based on the field in SumField

            SQLField = "supp"
            ' SumField is compared case-insensitively. Any other value sums "supp". The alias
            ' drops the dot, for example stktrans.nett becomes stktransnett.
            If LCase(SumField) = "qty sold" Then SQLField = "stktrans.supp"
            If LCase(SumField) = "$ sold" Then SQLField = "stktrans.nett"
            If LCase(SumField) = "profit" Then SQLField = "stktrans.profit"

            ' Month(pbstrans.duedate) is appended to the end, which extends the existing group by
            ' list. Each record then carries the month at field 4 and the sum at field 5.
            strSQL = tmpSQLb + ",month(pbstrans.duedate) as trnmonth,sum(" + SQLField + ") as " + SQLField.Replace(".", "") + tmpSQLa + ", Month(pbstrans.duedate)"

            ' Replace changes every occurrence of each original date text, not only the first.
            Dim strSQL1 As String = strSQL.Replace(pos1, spos1).Replace(pos2, spos2)
            strSQL1 = setDBOpenString(strSQL1, DBLocation)
            rs = db.OpenRecordset(strSQL1, Missing.Value, Missing.Value, Missing.Value)
            sw2.Stop()
            Dim CurrentMonth As Integer = Month(yr2)
            Dim monthcol As Integer = 0
            Dim trnmonth As Integer = 0
            Dim fieldvalue As Double = 0
            sw3.Start()
            ' A DAO RecordCount is nonzero once any record exists, so this test only separates an
            ' empty result from a non-empty one.
            If rs.RecordCount > 0 Then
                rs.MoveFirst()

                While Not rs.EOF
                    ReadCount += 1
                    dr = dtOutput.NewRow
                    ' A new output row starts only when field 0 or field 2 differs from the
                    ' previous record. This relies on the records arriving ordered by those keys.
                    ' Otherwise a key repeats, and setting the primary key later fails.
                    If Not UCase(Trim(rs.Fields(0).Value & "")) = OldGroup1 Or _
                        Not UCase(Trim(rs.Fields(2).Value & "")) = OldGroup2 Then

                        dr(0) = UCase(Trim(rs.Fields(0).Value & ""))
                        dr(1) = UCase(Trim(rs.Fields(1).Value & ""))
                        dr(2) = UCase(Trim(rs.Fields(2).Value & ""))
                        dr(3) = UCase(Trim(rs.Fields(3).Value & ""))
                        dtOutput.Rows.Add(dr)
                        InsertCount += 1
                        OldGroup1 = dr(0)
                        OldGroup2 = dr(2)
                    End If

                    ' Only this loop has added rows so far, so InsertCount - 1 is the row of the
                    ' current group.
                    dr = dtOutput.Rows(InsertCount - 1)
                    trnmonth = Val(rs.Fields(4).Value & "")
                    fieldvalue = Val(rs.Fields(5).Value & "")
                    ' The month is mapped relative to the report month. With CurrentMonth 3,
                    ' trnmonth 3 gives m1, trnmonth 4 gives 0 and becomes m12, and trnmonth 12
                    ' gives -8 and becomes m4.
                    monthcol = CurrentMonth + 1 - trnmonth
                    If monthcol < 1 Then monthcol += 12

                    If arrMoneyCols(monthcol) > 0 Then
                        dr(arrMoneyCols(monthcol)) = Val(dr(arrMoneyCols(monthcol)) & "") + fieldvalue
                    End If
                    If TotYTDCol > 0 Then
                        dr(TotYTDCol) = Val(dr(TotYTDCol) & "") + fieldvalue
                    End If

                    If FinYTDCol > 0 Then
                        ' The financial year runs July to June. With CurrentMonth 9, months 7 to 9
                        ' count. With CurrentMonth 3, months 1 to 3 and 7 to 12 count. Only months
                        ' inside the twelve-month window are ever summed.
                        If CurrentMonth >= 7 And (trnmonth >= 7 And trnmonth <= CurrentMonth) Then
                            dr(FinYTDCol) = Val(dr(FinYTDCol) & "") + fieldvalue
                        End If
                        If CurrentMonth <= 6 And ((trnmonth >= 1 And trnmonth <= CurrentMonth) Or (trnmonth >= 7 And trnmonth <= 12)) Then
                            dr(FinYTDCol) = Val(dr(FinYTDCol) & "") + fieldvalue
                        End If
                    End If

                    rs.MoveNext()
                End While
            End If
            closeRS(rs)

            ' Keying on columns 0 and 2 lets the prior-year pass find existing groups. Setting the
            ' key throws if those columns hold duplicates or nulls.
            dtOutput.PrimaryKey = New DataColumn() {dtOutput.Columns(0), dtOutput.Columns(2)}
            sw3.Stop()
            ' PBtest - assuming there is data for both sets of dates... go and insert the data...
            Dim strSQL2 As String = strSQL.Replace(pos1, spos3).Replace(pos2, spos4)
            strSQL2 = setDBOpenString(strSQL2, DBLocation)
            rs = db.OpenRecordset(strSQL2, Missing.Value, Missing.Value, Missing.Value)

            OldGroup1 = ""
            OldGroup2 = ""
            Dim KeyString(1) As Object
            Dim row As DataRow
            sw4.Start()
            If rs.RecordCount > 0 Then
                rs.MoveFirst()

                While Not rs.EOF
                    ReadCount += 1
                    KeyString(0) = UCase(Trim(rs.Fields(0).Value & ""))
                    KeyString(1) = UCase(Trim(rs.Fields(2).Value & ""))
                    ' The key values are in the same order as the PrimaryKey columns, field 0 and
                    ' then field 2.
                    row = dtOutput.Rows.Find(KeyString)
                    If row Is Nothing Then
                        dr = dtOutput.NewRow
                        dr(0) = UCase(Trim(rs.Fields(0).Value & ""))
                        dr(1) = UCase(Trim(rs.Fields(1).Value & ""))
                        dr(2) = UCase(Trim(rs.Fields(2).Value & ""))
                        dr(3) = UCase(Trim(rs.Fields(3).Value & ""))
                        dtOutput.Rows.Add(dr)
                        ' A group that only has prior-year data gets a new row, and its
                        ' current-year columns stay empty.
                        UpdateCount += 1
                    Else
                        dr = row
                    End If

                    trnmonth = Val(rs.Fields(4).Value & "")
                    fieldvalue = Val(rs.Fields(5).Value & "")
                    monthcol = CurrentMonth + 1 - trnmonth
                    If monthcol < 1 Then monthcol += 12

                    ' The prior-year months shift into m13 to m24. For example, monthcol 1 becomes
                    ' m13.
                    monthcol += 12
                    If arrMoneyCols(monthcol) > 0 Then
                        dr(arrMoneyCols(monthcol)) = Val(dr(arrMoneyCols(monthcol)) & "") + fieldvalue
                    End If

                    If TotLYCol > 0 Then
                        dr(TotLYCol) = Val(dr(TotLYCol) & "") + fieldvalue
                    End If

                    If FinLYCol > 0 Then
                        If CurrentMonth >= 7 And (trnmonth >= 7 And trnmonth <= CurrentMonth) Then
                            dr(FinLYCol) = Val(dr(FinLYCol) & "") + fieldvalue
                        End If
                        If CurrentMonth <= 6 And ((trnmonth >= 1 And trnmonth <= CurrentMonth) Or (trnmonth >= 7 And trnmonth <= 12)) Then
                            dr(FinLYCol) = Val(dr(FinLYCol) & "") + fieldvalue
                        End If
                    End If

                    rs.MoveNext()
                End While
            End If
            sw4.Stop()
            closeRS(rs)

            closeDB(db)

            ' Setting a primary key forces AllowDBNull to False, and clearing the key does not
            ' undo that. So both key columns are reopened explicitly before the table is returned.
            dtOutput.PrimaryKey = Nothing
            dtOutput.Columns(0).AllowDBNull = True
            dtOutput.Columns(2).AllowDBNull = True
            sw1.Stop()

            Return dsData

        Catch ex As Exception
            ' The error is logged, and the message travels back in DataSetName, prefixed by "!"
            ' and cut to its first 250 characters.
            Dim strSub As String = ex.Message
            closeRS(rs)
            closeDB(db)
            LogError("DataAccess : " + MethodBase.GetCurrentMethod().Name, ex.Message)
            dsData.DataSetName = "!" + Mid(strSub, 1, 250)
            Return dsData
        End Try

    End Function

    ''' <summary>
    ''' Any error from GetDataByMonth reaches CreateDXFromDataSet only through the "!" DataSetName.
    ''' </summary>
    Friend Function GetDataByMonthDX(ByVal strSQL As String, ByVal DBLocation As String, ByVal RptDate As String, _
                                     ByVal SumField As String, ByVal GroupBy1 As String, ByVal GroupBy2 As String) As String

        Dim dsData As DataSet = GetDataByMonth(strSQL, DBLocation, RptDate, SumField, GroupBy1, GroupBy2)
        Dim strDataPacket As String = CreateDXFromDataSet(dsData)

        Return strDataPacket

    End Function

    ''' <summary>
    ''' Posts the query to a remote server page and returns the raw reply text. On any exception it
    ''' logs the message together with the SQL and returns "!" followed by the message.
    ''' </summary>
    Friend Function getRemotePbsDataDX(ByVal strSQL As String, ByVal DBLocation As String, _
                               ByVal db As String, ByVal ServerIP As String, _
                               Optional ByVal maxRecords As Integer = 0, Optional ByVal typedData As Boolean = False, Optional ByVal pageField As String = "", Optional ByVal ownerLock As Boolean = False, _
                               Optional ByVal key As String = "") As String
        Try
            Dim strResult As String
            ' A ServerIP that already contains "aspx" is taken as the full page address. Otherwise
            ' the default page path is appended.
            If InStr(LCase(ServerIP), "aspx") > 0 Then
                strResult = setProtocol(ServerIP)
            Else
                strResult = setProtocol(ServerIP) + "/peachonline/peachonlineserver.aspx"
            End If
            Dim myWebClient As WebClient
            Dim SendString As String
            Dim ReceiveString As String = ""

            'http://localhost/peachonline/aspx/peachonlineserver.aspx?
            SendString = "f=getpbsdatadx" & _
                "&sql=" & strSQL.Replace("&", "^").Replace("<", "`") & _
                "&lcn=" & DBLocation & _
                "&db=" & db & _
                "&maxrecs=" & Trim(Str(maxRecords)) & _
                "&typeData=" & CStr(typedData) & _
                "&serverip=" & "&pageField=" & pageField & _
                "&ownerlock=" & ownerLock.ToString & _
                If(key > "", "&key=" & key, "") 'Will be irrelevant after TLS
            ' In the form body only the SQL is altered: "&" becomes "^" and "<" becomes "`", so an
            ' ampersand in the query cannot split the form fields. The other values are sent
            ' unencoded. The whole string then passes through fnPOLKey before posting.
            SendString = fnPOLKey(SendString)
            myWebClient = New WebClient()
            ' A Nothing proxy makes WebClient connect directly instead of using the system proxy.
            myWebClient.Proxy = Nothing 'to avoid proxy issues
            myWebClient.Headers.Add("Content-Type", "application/x-www-form-urlencoded")
            Dim myPostData As Byte() = Encoding.UTF8.GetBytes(SendString)
            ' UploadData sends a POST and returns the response bytes, which are decoded as UTF-8.
            ' An HTTP failure raises an exception, and the Catch turns it into the "!" reply.
            Dim myResponse As Byte() = myWebClient.UploadData(New Uri(strResult), "POST", myPostData)
            ReceiveString = System.Text.Encoding.UTF8.GetString(myResponse)

            Return ReceiveString

        Catch ex As Exception
            LogError("DataAccess : " + MethodBase.GetCurrentMethod().Name, ex.Message & " " & strSQL)
            Return "!" & ex.Message
        End Try
    End Function

End Class
