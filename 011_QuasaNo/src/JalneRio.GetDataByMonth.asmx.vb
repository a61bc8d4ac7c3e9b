' Builds a month-by-month comparison report from an Access query, and fetches data from a remote
' server as DX text. GetDataByMonth reads the column layout from a marked copy of the grouped
' query. It then reruns the query twice, for the twelve months ending at the report date and for
' the twelve months before, summing each key pair's totals into m1 to m24 and the year-to-date
' columns. GetDataByMonthDX only serialises that DataSet, and getRemotePbsDataDX posts an encoded
' request and returns the server's reply unchanged. Errors come back as a DataSetName or a reply
' starting with "!".
Imports System
Imports System.Web.Services
Imports System.Web
Imports System.Data.Odbc
Imports system.Security.Cryptography
Imports System.Text
Imports System.Math
Imports Microsoft.VisualBasic
Imports System.Data.OleDb
Imports System.Data
Imports System.Text.RegularExpressions
Imports System.Xml.Serialization
Imports System.Net
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.Security
Imports System.IO.Compression
Imports System.Web.Services.Protocols
Imports GemBox.Spreadsheet
Imports System.Web.HttpContext
Imports System.Web.Caching
Imports Microsoft.Office.Interop
Imports System.Net.Mail
Imports Microsoft.ApplicationBlocks.Data
Imports System.Data.SqlClient
Imports Microsoft.Win32


Partial Public Class JalneRio
    Inherits System.Web.Services.WebService

#Region "getData"
#Region "by m1 m2 ... m24"

    ''' <summary>
    ''' strSQL must contain a " group by" preceded by a WHERE clause, and four leading output
    ''' columns followed by ",0 as" placeholders. Its first two #-delimited literals are the start
    ''' and end dates, and rows must arrive with each key pair's records together.
    ''' </summary>
    Friend Function GetDataByMonth(strSQL As String, DBLocation As String, RptDate As String, SumField As String, GroupBy1 As String, GroupBy2 As String) As DataSet

        Dim ds As New DataSet

        Dim DB As String = "pbs.mdb"
        Dim pwd As String = ""


RptDate = "17/08/2017"

        Dim RS As Microsoft.Office.Interop.Access.Dao.Recordset = Nothing

        Dim DB_ As Microsoft.Office.Interop.Access.Dao.Database = Nothing

        Try

            '----------------------------------------------------------------------

            Dim DT As New DataTable

            Dim DR As DataRow

            Dim strKey As String = ""
            Dim strKey2 As String = ""
            Dim NewKey As Integer = 0
            Dim NewReps As Integer = 0
            Dim OldReps As Integer = 0


            Dim SWtot As New Stopwatch
            Dim SWcursor As New Stopwatch
            Dim SWmovefirst As New Stopwatch
            Dim SWmovenext As New Stopwatch


            SWtot.Start()

            '----------------------------------------------------------------------
            'establish data structure


            SWcursor.Start()


            DB_ = DBEngine.OpenDatabase(DBLocation & "\" & DB, False, True, ";pwd=" & pwd)

            '----------------------------------------------------

            If LCase(DB) = "pbs.mdb" And (InStr(LCase(strSQL), "pbstrans") > 0 Or InStr(LCase(strSQL), "stktrans") > 0) Then
                Try
                    Dim RRSS As Microsoft.Office.Interop.Access.Dao.Recordset

                    RRSS = DB_.OpenRecordset("Select Activated999 from BusInfo")
                    Dim Act999 As Boolean = CBool(RRSS.Fields("Activated999").Value)
                    RRSS.Close() : RRSS = Nothing


                    If Act999 Then strSQL = sql999(strSQL)
                Catch ex As Exception

                End Try


            End If


            ' The search is case-sensitive, so " GROUP BY" is not found and raises the "must be
            ' grouped" error.
            Dim gp As Integer = InStr(strSQL, " group by")
            Dim layoutSQL As String = ""


            If gp > 0 Then
                ' The extra condition is inserted before the grouping, and this query is used only
                ' to read the field list for DT's columns.
                layoutSQL = Mid(strSQL, 1, gp - 1) & " and pbstrans.id = 'XTABLE'" & Mid(strSQL, gp, Len(strSQL) - gp + 1)
            Else
                Throw New System.Exception("Report must be grouped...")
            End If

            strSQL = PBS.setDBOpenString(strSQL, DBLocation)

            RS = DB_.OpenRecordset(PBS.setDBOpenString(layoutSQL, DBLocation))

            '----------------------------------------------------
            'establish columns in DT from strSQL

            Dim i As Integer = 0
            Dim GB1 As Integer = 0
            Dim GB2 As Integer = 0
            Dim SF As Integer = 0

            Dim Name_ As Integer = 0

            Dim MArray(24) As Integer

            Dim totytd As Integer = 0
            Dim totly As Integer = 0
            Dim finytd As Integer = 0
            Dim finly As Integer = 0


            ' Field type code 8 becomes a DateTime column, codes 4 to 7 become Double and code 1
            ' becomes Boolean; any other code stays String. Column names are lower-cased.
            For Each FL As Microsoft.Office.Interop.Access.Dao.Field In RS.Fields

                Dim typ As Integer = FL.Type

                Dim nm As String = LCase(FL.Name)

                Dim DC As New DataColumn(nm)

                DC.DataType = Type.GetType("System.String")

                If RS.Fields(nm).Type = 8 Then
                    DC.DataType = Type.GetType("System.DateTime")
                ElseIf RS.Fields(nm).Type = 4 Or RS.Fields(nm).Type = 5 Or RS.Fields(nm).Type = 6 Or RS.Fields(nm).Type = 7 Then
                    DC.DataType = Type.GetType("System.Double")
                ElseIf RS.Fields(nm).Type = 1 Then
                    DC.DataType = Type.GetType("System.Boolean")
                End If

                DC.ColumnName = nm

                If nm = GroupBy1 Then GB1 = i
                If nm = GroupBy2 Then GB2 = i
                If nm = SumField Then SF = i

                If nm = "name" Then Name_ = i

                ' MArray(n) holds the ordinal of column "mn"; 0 means the column is absent, which
                ' is why the writes below test > 0.
                If nm = "m1" Then MArray(1) = i
                If nm = "m2" Then MArray(2) = i
                If nm = "m3" Then MArray(3) = i
                If nm = "m4" Then MArray(4) = i
                If nm = "m5" Then MArray(5) = i
                If nm = "m6" Then MArray(6) = i
                If nm = "m7" Then MArray(7) = i
                If nm = "m8" Then MArray(8) = i
                If nm = "m9" Then MArray(9) = i
                If nm = "m10" Then MArray(10) = i
                If nm = "m11" Then MArray(11) = i
                If nm = "m12" Then MArray(12) = i
                If nm = "m13" Then MArray(13) = i
                If nm = "m14" Then MArray(14) = i
                If nm = "m15" Then MArray(15) = i
                If nm = "m16" Then MArray(16) = i
                If nm = "m17" Then MArray(17) = i
                If nm = "m18" Then MArray(18) = i
                If nm = "m19" Then MArray(19) = i
                If nm = "m20" Then MArray(20) = i
                If nm = "m21" Then MArray(21) = i
                If nm = "m22" Then MArray(22) = i
                If nm = "m23" Then MArray(23) = i
                If nm = "m24" Then MArray(24) = i


                If nm = "totytd" Then totytd = i
                If nm = "totly" Then totly = i
                If nm = "finytd" Then finytd = i
                If nm = "finly" Then finly = i


                DT.Columns.Add(DC)

                i += 1
            Next

            RS.Close()


            ds.Tables.Add(DT)

            '----------------------------------------------------
            'get parameters from current strSQL

            Dim parms() As String = strSQL.Split(New Char() {"#"c})
            ' Splitting on # puts the first date literal at parms(1) and the second, the report
            ' end date, at parms(3).
            Dim field As String = parms(1)

            Dim date1 As String = ""
            Dim date2 As String = parms(3)

            Dim RptDate1 As Date = CDate(date2)

            ' The current window starts on the first of the month 11 months before the end date,
            ' and the prior window spans months 23 to 12 before it; the format strings write a
            ' literal 01 as the start day. For example, an end date in June gives a current window
            ' from the first of July of the previous year to the end date.
            Dim date3 As Date = DateAdd("m", -11, RptDate1)

            Dim date4 As Date = RptDate1

            Dim Date5 As Date = DateAdd("m", -23, RptDate1)
            Dim Date6 As Date = DateAdd("m", -12, RptDate1)


            Dim date12 As String = date3.ToString("01/MMM/yyyy")
            Dim date22 As String = date4.ToString("dd/MMM/yyyy")


            Dim date13 As String = Date5.ToString("01/MMM/yyyy")
            Dim date23 As String = Date6.ToString("dd/MMM/yyyy")

            'get field from current strSQL

            Dim X As Integer = InStr(strSQL, " from ")

            Dim strSQLfrom As String = Mid(strSQL, X, Len(strSQL) - X + 1)

            ' Everything before ",0 as" is kept as the select list. The new SQL appends the
            ' transaction month and the summed field, then the original from-clause with ",
            ' Month(pbstrans.duedate)" added at the end, which relies on the group by being the
            ' last clause. Result fields 4 and 5 are month and sum only when the select list has
            ' four columns.
            Dim pos1 As Integer = InStr(strSQL, ",0 as")

            Dim strSQLcolumns As String = Mid(strSQL, 1, pos1 - 1)

            Dim fld As String = "supp"

            ' SumField picks the summed column; any other value sums the unqualified "supp".
            If LCase(SumField) = "qty sold" Then fld = "stktrans.supp"
            If LCase(SumField) = "$ sold" Then fld = "stktrans.nett"
            If LCase(SumField) = "profit" Then fld = "stktrans.profit"

            strSQL = strSQLcolumns & ",month(pbstrans.duedate) as trnmonth,sum(" & fld & ") as " & fld.Replace(".", "") & strSQLfrom & ", Month(pbstrans.duedate)"


            ' Replaces the original start and end date text with the current window's dates.
            Dim strSQL1 As String = strSQL.Replace(field, date12).Replace(date2, date22)


            strSQL1 = PBS.setDBOpenString(strSQL1, DBLocation)

            RS = DB_.OpenRecordset(strSQL1)

            SWcursor.Stop()


            Dim mnth As Integer = Month(date4)

            Dim m1 As Integer = 0

            Dim jm As Integer = 0

            Dim mtotal As Double = 0

            SWmovefirst.Start()

            If RS.RecordCount > 0 Then

                RS.MoveFirst()
                Do While Not RS.EOF       'go get data ####################################

                    NewReps += 1

                    DR = DT.NewRow

                    ' A new output row starts only when field 0 or field 2 differs from the
                    ' previous record's key, so rows for one key pair must be consecutive;
                    ' otherwise the same pair is added twice.
                    If UCase(Trim(RS.Fields(0).Value & "")) <> strKey Or UCase(Trim(RS.Fields(2).Value & "")) <> strKey2 Then

                        DR(0) = UCase(Trim(RS.Fields(0).Value & ""))
                        DR(1) = UCase(Trim(RS.Fields(1).Value & ""))

                        DR(2) = UCase(Trim(RS.Fields(2).Value & ""))
                        DR(3) = UCase(Trim(RS.Fields(3).Value & ""))

                        DT.Rows.Add(DR)

                        NewKey += 1

                        strKey = DR(0)
                        strKey2 = DR(2)
                    End If

                    ' The row being filled is always the last one added.
                    DR = DT.Rows(NewKey - 1)


                    jm = Val(RS.Fields(4).Value & "")


                    mtotal = Val(RS.Fields(5).Value & "")

                    ' Slot 1 is the report month and the slots count back from it. With report
                    ' month 6, month 6 maps to m1, month 1 to m6, and month 7 gives 6+1-7=0, which
                    ' wraps to m12.
                    m1 = mnth + 1 - jm
                    If m1 < 1 Then m1 = m1 + 12

                    If MArray(m1) > 0 Then DR(MArray(m1)) = Val(DR(MArray(m1)) & "") + mtotal

                    If totytd > 0 Then DR(totytd) = Val(DR(totytd) & "") + mtotal


                    ' The financial year starts in month 7. With report month 9 only months 7 to 9
                    ' count; with report month 3, months 7 to 12 and 1 to 3 count.
                    If finytd > 0 Then
                        If mnth >= 7 And (jm >= 7 And jm <= mnth) Then
                            DR(finytd) = Val(DR(finytd) & "") + mtotal
                        End If

                        If mnth <= 6 And ((jm >= 1 And jm <= mnth) Or (jm >= 7 And jm <= 12)) Then
                            DR(finytd) = Val(DR(finytd) & "") + mtotal
                        End If

                    End If


                    RS.MoveNext()

                Loop

            End If


            closeRS(RS)

            ' The key on columns 0 and 2 lets the prior-year pass find existing rows with
            ' Rows.Find. It is set after the first pass, so a duplicate pair raises an error here.
            DT.PrimaryKey = New DataColumn() {DT.Columns(0), DT.Columns(2)}

            SWmovefirst.Stop()


            '############################################################################################################################################


            strSQL1 = strSQL.Replace(field, date13).Replace(date2, date23)

            ' Same rewrite, using the prior window's dates.
            strSQL1 = PBS.setDBOpenString(strSQL1, DBLocation)

            RS = DB_.OpenRecordset(strSQL1)

            strKey = "" : strKey2 = ""

            Dim oj(1) As Object


            SWmovenext.Start()

            If RS.RecordCount > 0 Then


                RS.MoveFirst()
                Do While Not RS.EOF       'go get data ####################################

                    OldReps += 1


                    oj(0) = UCase(Trim(RS.Fields(0).Value & ""))
                    oj(1) = UCase(Trim(RS.Fields(2).Value & ""))


                    ' Key pairs with sales only in the prior window get a new row with blank
                    ' current-year values.
                    Dim DR_ As DataRow = DT.Rows.Find(oj)

                    If DR_ Is Nothing Then
                        DR = DT.NewRow

                        DR(0) = UCase(Trim(RS.Fields(0).Value & ""))
                        DR(1) = UCase(Trim(RS.Fields(1).Value & ""))

                        DR(2) = UCase(Trim(RS.Fields(2).Value & ""))
                        DR(3) = UCase(Trim(RS.Fields(3).Value & ""))

                        DT.Rows.Add(DR)
                        NewKey += 1

                    Else
                        DR = DR_
                    End If

                    jm = Val(RS.Fields(4).Value & "")


                    mtotal = Val(RS.Fields(5).Value & "")

                    m1 = mnth + 1 - jm
                    If m1 < 1 Then m1 = m1 + 12

                    ' Adding 12 sends prior-year months to m13 to m24 in the same order, so the
                    ' report month a year earlier lands in m13.
                    m1 = m1 + 12

                    If MArray(m1) > 0 Then DR(MArray(m1)) = Val(DR(MArray(m1)) & "") + mtotal

                    If totly > 0 Then DR(totly) = Val(DR(totly) & "") + mtotal


                    If finly > 0 Then
                        If mnth >= 7 And (jm >= 7 And jm <= mnth) Then
                            DR(finly) = Val(DR(finly) & "") + mtotal
                        End If

                        If mnth <= 6 And ((jm >= 1 And jm <= mnth) Or (jm >= 7 And jm <= 12)) Then
                            DR(finly) = Val(DR(finly) & "") + mtotal
                        End If
                    End If


                    RS.MoveNext()

                Loop

            End If

            SWmovenext.Stop()


            closeRS(RS)

            closeDB(DB_)


            ' Removing the key does not reset AllowDBNull, so it is set back to True on both key
            ' columns to let callers edit or add rows.
            DT.PrimaryKey = Nothing
            DT.Columns(0).AllowDBNull = True

            DT.Columns(2).AllowDBNull = True


            SWtot.Stop()


            Return ds

        Catch ex As Exception

            closeRS(RS)
            closeDB(DB_)

            Dim msg As String = ex.Message
            PBS.LogError("DataAccess : " & System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message)
            ' The message is cut to 250 characters and stored with a "!" prefix in DataSetName;
            ' the DataSet is returned with any table already added.
            ds.DataSetName = "!" & Mid(msg, 1, 250)
            Return ds
        End Try

    End Function

    ''' <summary>
    ''' Serialises GetDataByMonth's DataSet unchanged, including one whose DataSetName carries an
    ''' error.
    ''' </summary>
    Friend Function GetDataByMonthDX(strSQL As String, DBLocation As String, RptDate As String, SumField As String, GroupBy1 As String, GroupBy2 As String) As String

        Dim ds As DataSet = GetDataByMonth(strSQL, DBLocation, RptDate, SumField, GroupBy1, GroupBy2)
        Dim strdx As String = CreateDXFromDataSet(ds)

        Return strdx

    End Function

#End Region

#Region "getPbsData as DX"
    Friend Function getRemotePbsDataDX(strSQL As String, DBLocation As String, db As String, ServerIP As String, Optional maxRecords As Integer = 0, Optional typedData As Boolean = False, Optional pageField As String = "", Optional ownerLock As Boolean = False, Optional key As String = "") As String

        Try
            Dim URL As String

            ' A ServerIP containing "aspx" is treated as the full endpoint; otherwise the fixed
            ' page path is appended to the protocol-adjusted host.
            If InStr(LCase(ServerIP), "aspx") > 0 Then
                URL = setProtocol(ServerIP)
            Else
                URL = setProtocol(ServerIP) & "/peachonline/peachonlineserver.aspx"
            End If

            Dim responseData As String = ""

            ' & and < in the SQL become ^ and ` so the form body keeps its separators, matching
            ' the decoding in GetFieldsDX and GetCustomerRefPricingDX. serverip is sent empty, and
            ' key is sent only when non-blank.
            Dim postData As String = "f=getpbsdatadx" & "&sql=" & strSQL.Replace("&", "^").Replace("<", "`") & "&lcn=" & DBLocation & "&db=" & db & "&maxrecs=" & Trim(Str(maxRecords)) & "&typeData=" & CStr(typedData) & "&serverip=" & "&pageField=" & pageField & "&ownerlock=" & ownerLock.ToString & If(key > "", "&key=" & key, "")

            ' The finished body passes through fnPOLKey before sending.
            postData = fnPOLKey(postData)

            Using webClient As New WebClient()
                ' Clearing Proxy sends the request straight to the server without proxy lookup.
                webClient.Proxy = Nothing
                webClient.Headers.Add("Content-Type", "application/x-www-form-urlencoded")
                Dim encoding As New UTF8Encoding()
                Dim postByts As Byte() = encoding.GetBytes(postData)
                Dim result As Byte() = webClient.UploadData(New Uri(URL), "POST", postByts)
                ' The reply is decoded as UTF-8 and returned as-is, so a server-side error text
                ' passes through unchanged.
                responseData = encoding.GetString(result)
                Return responseData
            End Using

        Catch ex As Exception
            ' The SQL is added to the logged message; the caller gets only "!" plus the message.
            PBS.LogError("DataAccess : " & System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message & " " & strSQL)
            Return "!" & ex.Message
        End Try

    End Function
#End Region

#End Region

End Class
