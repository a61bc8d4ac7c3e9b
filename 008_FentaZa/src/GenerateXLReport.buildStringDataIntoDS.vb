' Builds an Excel report from a request string whose fields are separated by "~|". Field 1 picks
' the routine and field 6 names the data server, optionally followed by a key and a pin after "@"
' signs. Both routines read the store's Name and pbsdate from the info table and check the key and
' pin against them. Each then fills a DataTable and passes it to exportDStoXLS. An empty server
' name selects local NetObj.GetPBSData calls; otherwise each query is sent as query-string text to
' GetServerData.
Option Compare Text

Imports System.Web
Imports System.Web.HttpContext
Imports System.Web.Mail
Imports System.Net.Mail
Imports System.Text
Imports GemBox.Spreadsheet
Imports System.Data.OleDb


Partial Public Class GenerateXLReport

    ''' <summary>
    ''' Returns the Xitem from exportDStoXLS; any exception, including the validation
    ''' ArgumentExceptions, is caught and returned as "!" followed by its message.
    ''' </summary>
    Public Function buildStringDataIntoDS(ByVal stringData As String) As Xitem
        Dim ret As New Xitem
        Try

            stringData = stringData.Replace("~|", vbCr)
            Dim headdata() = stringData.Split(vbCr)
            ' This result stays when the routine name matches neither branch, because ret is only
            ' replaced by exportDStoXLS.
            ret.xResult = "!No Routine detected"

            Dim rtnCmd As String = headdata(1)
            Dim ds As New DataSet
            Dim dsUL As New DataSet
            Dim dt As New DataTable
            Dim storeName As String = ""
            Dim reportDate As String = ""
            Dim dnr As String = ""
            Dim pcSQL As String
            Dim pcSvr As String = headdata(6)
            ' These are class fields, reset on every call so a key from an earlier request cannot
            ' carry over.
            validationKey = ""
            validationPinCode = ""
            Dim chkVal = pcSvr

            ' Expects "server@key@pin", e.g. "host@abc@1234" gives pcSvr "host", key "abc" and pin
            ' "1234"; a value with only one "@" makes the (2) index throw.
            If chkVal > "" AndAlso InStr(chkVal, "@") > 0 Then
                pcSvr = chkVal.Split("@")(0)
                Me.validationKey = chkVal.Split("@")(1)
                Me.validationPinCode = chkVal.Split("@")(2)
            End If

            ' Or evaluates both sides, so a missing key or a missing pin fails unless
            ' bypassKeyValidation is set.
            If (validationKey = "" Or validationPinCode = "") And Not bypassKeyValidation Then
                Throw New ArgumentException("Validation not provided")
            End If

            Dim rptTitle, lcn, sql As String

            '--------------------------------------------------------------
            '1. Min Max Profiles
            '--------------------------------------------------------------
            If rtnCmd = "Min / Max Profiles" Then
                '----------------------------------
                'Build DataSet to pass to Excel Export
                rptTitle = headdata(1)
                ' In this routine headdata(2) is the SQL that reads profile rows, and headdata(3)
                ' is the location passed as lcn.
                Dim profileSQL As String = headdata(2)
                lcn = headdata(3)


                '----------------------------------
                'Signal start of data prep
                Args.Data = ""
                Args.DataFunction = "Creating Report Rows..."
                Args.DataDuration = 0
                Args.DataSuccess = True
                Args.FormName = ""
                ' Raises the progress event before any data is read.
                RaiseEvent Report_Progress("FentaZa", Args)

                'Country Name
                pcSQL = "select Name, pbsdate from info"

                ' An empty server name reads the local database; otherwise the same SQL is wrapped
                ' in a getpbsdatadx request.
                If pcSvr = "" Then
                    ds = NetObj.GetPBSData(pcSQL, "info", lcn, "pbs.mdb", 0, False, "", "", False, "")
                Else
                    ' "&" would be read as a parameter separator in the request text, so it is
                    ' swapped for "^", and "<" is swapped for "`".
                    pcSQL = pcSQL.Replace("<", "`").Replace("&", "^")
                    sql = "f=getpbsdatadx&sql=" & pcSQL & "&lcn=" & lcn & "&db=pbs.mdb&maxrec=&typData=true&serverIP=&pagefield=&ownerlock=false"
                    ds = NetObj.GetServerData(pcSvr, sql)
                End If

                ' A DataSetName starting with "!" carries an error from the data call; rethrowing
                ' it puts that text into xResult.
                If Mid(ds.DataSetName, 1, 1) = "!" Then Throw New Exception(ds.DataSetName)

                'Validation Check
                If validationKey > "" And Not bypassKeyValidation Then
                    ' Both sides keep only letters, digits, "-", "/" and "." and are compared
                    ' case-insensitively, and only the first 20 characters of Name count, e.g. key
                    ' "store 1/a" matches Name "STORE 1/A".
                    Dim key As String = System.Text.RegularExpressions.Regex.Replace(validationKey, "[^A-Za-z0-9\-/.]", "")
                    Dim valKey As String = System.Text.RegularExpressions.Regex.Replace(Mid(ds.Tables(0).Rows(0)("Name"), 1, 20), "[^A-Za-z0-9\-/.]", "")
                    If LCase(key) <> LCase(valKey) Then
                        Throw New ArgumentException("Validation failed")
                    End If
                End If

                'Option Report Pin Code
                pcSQL = "Select value from userlist where field = 'option_reportpincode'"
                Dim dtPin As DataTable = Nothing
                If pcSvr = "" Then
                    dtPin = NetObj.GetPBSData(pcSQL, "userlist", lcn, "", 0, False, "", "", False, "").Tables(0)
                Else
                    sql = "f=getpbsdatadx&sql=" & pcSQL & "&lcn=" & lcn & "&db=pbs.mdb&maxrec=0&typData=true&serverIP=&pagefield=&ownerlock=false"
                    dtPin = NetObj.GetServerData(pcSvr, sql).Tables(0)
                End If

                ' A missing pin row fails even when bypassKeyValidation is set, because this check
                ' is not guarded.
                If dtPin.Rows.Count = 0 Then Throw New ArgumentException("Report Key not setup...")

                If validationPinCode > "" And Not bypassKeyValidation Then
                    ' The pin comparison ignores case.
                    If LCase(validationPinCode) <> LCase(dtPin.Rows(0)("Value")) Then
                        Throw New ArgumentException("Validation Pin failed")
                    End If
                End If

                If pcSvr = "" Then
                    dsUL = NetObj.GetPBSData(profileSQL, "userlist", lcn, "pbs.mdb", 0, False, "", "", False, "")
                Else
                    profileSQL = profileSQL.Replace("<", "`").Replace("&", "^")
                    sql = "f=getpbsdatadx&sql=" & profileSQL & "&lcn=" & lcn & "&db=pbs.mdb&maxrec=&typData=true&serverIP=&pagefield=&ownerlock=false"
                    dsUL = NetObj.GetServerData(pcSvr, sql)
                End If

                ' Profile query errors are reported the same way as the info query errors.
                If Mid(dsUL.DataSetName, 1, 1) = "!" Then Throw New Exception(dsUL.DataSetName)

                Dim dsField As String = ""
                Dim dsValue As String = ""
                Dim i As Integer = 0
                Dim dtRow As DataRow
                Dim dataSection() As String


                'Define DataTable Columns from Fields in Userlist... assumes First Row (profile1) is representative of all rows

                dt.Columns.Add("Profile", GetType(String))

                Dim j As Integer = 0
                Dim colName As String = ""

                ' Each userlist row becomes one report row, with its Field value in the Profile
                ' column.
                For i = 0 To dsUL.Tables(0).Rows.Count - 1

                    dsField = xTrim(dsUL.Tables(0).Rows(i)("Field"))
                    dsValue = xTrim(dsUL.Tables(0).Rows(i)("Value"))
                    ' Value holds name:value pairs joined by "_", e.g.
                    ' "txtMinStk:4_chkCalcDays:true" gives "Min Weeks" = "4" and "Use Days for
                    ' Calc" = "Yes".
                    dataSection = dsValue.Split("_")
                    dtRow = dt.NewRow()
                    dtRow("Profile") = dsField

                    For j = 0 To dataSection.Length - 1

                        ' A pair with no ":" makes SubLvlDetail(1) throw, unless its name maps to
                        ' "".
                        Dim SubLvlDetail() As String = dataSection(j).Split(":")
                        colName = SubLvlDetail(0)

                        colName = colName.Replace("LastRun", "Last Run   ")
                        colName = colName.Replace("txtCycle", "Cycle   ")
                        colName = colName.Replace("txtProfileKey", "Profile Key")
                        colName = colName.Replace("txtAvgPeriod", "Average Period")
                        colName = colName.Replace("txtMinStk", "Min Weeks")
                        colName = colName.Replace("txtMaxStk", "Max Weeks")
                        colName = colName.Replace("txtLowMin", "Lowest Min")
                        colName = colName.Replace("txtLowMax", "Lowest Max")
                        colName = colName.Replace("chkUsePrefSuppSettings", "Use PrefSupp " & vbCr & "Settings")
                        colName = colName.Replace("chkDefaultMin", "Enable Default Min")
                        colName = colName.Replace("txtDefaultMin", "Default Min Stk")
                        colName = colName.Replace("chkIncCO", "")
                        colName = colName.Replace("radSalesOnly", "Sales Only")
                        colName = colName.Replace("radSalesUsage", "Sales & Usage")
                        colName = colName.Replace("radUsageOnly", "Usage Only")
                        colName = colName.Replace("chkCalcDays", "Use Days for Calc")
                        colName = colName.Replace("cbo", "").Replace("txt", "").Replace("chk", "").Replace("rad", "")

                        If colName > "" Then
                            If i = 0 Then 'Only add column headers on first cycle
                                dt.Columns.Add(colName, GetType(String))
                            End If

                            ' "true" and "false" are replaced as lowercase substrings only.
                            dtRow.Item(colName) = SubLvlDetail(1).Replace("true", "Yes").Replace("false", "No")
                        End If

                    Next

                    dt.Rows.Add(dtRow)
                Next

                ' Both header values come from the first info row, so an empty info table throws
                ' here.
                storeName = xTrim(ds.Tables(0).Rows(0)("Name"))

                reportDate = xTrim(ds.Tables(0).Rows(0)("pbsdate"))
                ' dnr is passed as the filter text for the title rows.
                dnr = "as at: "

                '----------------------------------
                'Export DataSet in XL Format
                ret = exportDStoXLS(dt, rptTitle, storeName, reportDate, dnr, 2)

            End If


            '----------------------------------------------------------------------------
            'Main query related
            If (InStr(rtnCmd, "Bulk Email") > 0 Or InStr(rtnCmd, "SMS Delivery") > 0) Then
                '----------------------------------------------------------------------------

                rptTitle = headdata(1)
                ' In this branch headdata(2) is read into pcUID, and headdata(3) again gives the
                ' location.
                Dim pcUID = headdata(2)
                lcn = headdata(3)


                '----------------------------------
                '1. Get Report Text from peachrpt.mdb
                sql = "Select top 1 * from PeachRpt.Store "
                sql &= " order by uid desc"

                Dim dtRpt As DataTable

                If pcSvr = "" Then
                    ' The local call passes the reports path where other calls pass lcn.
                    dtRpt = NetObj.GetPBSData(sql, "RptDetail", "./reports/peachrpt.mdb", "", 0, False, "", "", False, "").Tables(0)
                Else
                    Dim pcData = "f=getpbsdatadx&sql=" & sql & "&lcn=./reports&db=peachrpt.mdb&maxrec=&typData=true&serverIP=&pagefield=&ownerlock=false"
                    dtRpt = NetObj.GetServerData(pcSvr, pcData).Tables(0)
                End If

                ' With no stored report there is nothing to decode, so the request ends here.
                If dtRpt.Rows.Count = 0 Then Throw New Exception("Cannot find all information to generate report...")


                '----------------------------------
                'Build DataSet to pass to Excel Export

                '----------------------------------
                'Signal start of data prep
                Args.Data = ""
                Args.DataFunction = "Creating Report Rows..."
                Args.DataDuration = 0
                Args.DataSuccess = True
                Args.FormName = ""
                RaiseEvent Report_Progress("FentaZa", Args)

                'Country Name
                pcSQL = "select Name, pbsdate from info"

                If pcSvr = "" Then
                    ds = NetObj.GetPBSData(pcSQL, "info", lcn, "pbs.mdb", 0, False, "", "", False, "")
                Else
                    pcSQL = pcSQL.Replace("<", "`").Replace("&", "^")
                    sql = "f=getpbsdatadx&sql=" & pcSQL & "&lcn=" & lcn & "&db=pbs.mdb&maxrec=&typData=true&serverIP=&pagefield=&ownerlock=false"
                    ds = NetObj.GetServerData(pcSvr, sql)
                End If

                If Mid(ds.DataSetName, 1, 1) = "!" Then Throw New Exception(ds.DataSetName)

                'Validation Check
                If validationKey > "" And Not bypassKeyValidation Then
                    Dim key As String = System.Text.RegularExpressions.Regex.Replace(validationKey, "[^A-Za-z0-9\-/.]", "")
                    Dim valKey As String = System.Text.RegularExpressions.Regex.Replace(Mid(ds.Tables(0).Rows(0)("Name"), 1, 20), "[^A-Za-z0-9\-/.]", "")
                    If LCase(key) <> LCase(valKey) Then
                        Throw New ArgumentException("Validation failed")
                    End If
                End If

                'Option Report Pin Code
                pcSQL = "Select value from userlist where field = 'option_reportpincode'"
                Dim dtPin As DataTable = Nothing
                If pcSvr = "" Then
                    dtPin = NetObj.GetPBSData(pcSQL, "userlist", lcn, "", 0, False, "", "", False, "").Tables(0)
                Else
                    sql = "f=getpbsdatadx&sql=" & pcSQL & "&lcn=" & lcn & "&db=pbs.mdb&maxrec=0&typData=true&serverIP=&pagefield=&ownerlock=false"
                    dtPin = NetObj.GetServerData(pcSvr, sql).Tables(0)
                End If

                ' As in the first routine, a missing pin row fails even with bypassKeyValidation
                ' set.
                If dtPin.Rows.Count = 0 Then Throw New ArgumentException("Report Key not setup...")

                If validationPinCode > "" And Not bypassKeyValidation Then
                    If LCase(validationPinCode) <> LCase(dtPin.Rows(0)("Value")) Then
                        Throw New ArgumentException("Validation Pin failed")
                    End If
                End If

                '1.1  clear the required buffer tables (clean up)
                If pcSvr = "" Then
                    ' Deletes the newest row and every older one, emptying the buffer; this runs
                    ' before decoding, so the stored text is gone even if the decode below fails.
                    NetObj.UpdateSQL("Delete * from PeachRpt.Store where uid <= " & dtRpt.Rows(0)("uid"), "./reports", "peachrpt.mdb", "", False, "")
                Else
                    Dim pcData = "f=updatesql&sql=Delete * from PeachRpt.Store where uid <= " & dtRpt.Rows(0)("uid") & "&lcn=./reports&db=peachrpt.mdb"
                    Dim resp = NetObj.GetServerDataDX(pcSvr, pcData)
                End If

                Dim rptTxt As String = dtRpt.Rows(0)("ReportText")

                '1.2 Convert Report Text from base64String to Binary
                Dim sBase64String = rptTxt

                ' ReportText holds base64 of UTF-8 text; invalid base64 throws a FormatException,
                ' which is returned through xResult.
                Dim bytes As Byte() = System.Convert.FromBase64String(sBase64String)
                Dim decodedString = System.Text.Encoding.UTF8.GetString(bytes)

                '1.4 Fill Dataset from Decoded Report Text
                Dim dsDx As New DataSet
                ' Only the first table of the rebuilt DataSet is exported.
                dsDx = NetObj.CreateDataSetFromDX(decodedString)

                storeName = xTrim(ds.Tables(0).Rows(0)("Name"))

                reportDate = xTrim(ds.Tables(0).Rows(0)("pbsdate"))
                ' No filter line is shown for this routine.
                dnr = ""

                '----------------------------------
                'Export DataSet in XL Format
                ret = exportDStoXLS(dsDx.Tables(0), rptTitle, storeName, reportDate, dnr, 2)


            End If
            '----------------------------------------------------------------------------


        Catch ex As Exception
            ' ret keeps whatever it held before the exception, so an early failure returns a new
            ' Xitem with only this message set.
            ret.xResult = "!" & ex.Message
        End Try
        Return ret
    End Function



End Class
