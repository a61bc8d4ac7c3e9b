' Provides general-ledger operations and two utility jobs on the shared WelriNia class. Each
' ledger method builds a new UpdateGL instance and returns its result unchanged. saveExcelFileDX
' turns a DX string into a one-sheet spreadsheet with GemBox. updatev12Licence and
' updatev12LicenceSQL renew the software licence: they read local company details, check them
' against a customer record on a remote licence server through getRemotePbsDataDX, derive a new
' end date and code, store these locally and, through updateRemoteSQL, remotely, and record the
' outcome in Licence.PBS. The two differ only in how local data is read and written.
Imports System.IO
Imports System.Web
Imports GemBox.Spreadsheet

Partial Public Class WelriNia


    ''' <summary>
    ''' The fixed False third argument is passed unchanged to UpdateGL.
    ''' </summary>
    Friend Function UpdateGLBalance(ByVal DBLocation As String, ByVal GLCode As String) As String
        Dim ugl As New UpdateGL
        Return ugl.UpdateGLBalance(DBLocation, GLCode, False)
    End Function
    Friend Function UpdateGLPost(ByVal DBLocation As String, Optional ByVal trnID As String = "", Optional ByVal maxRecords As Integer = 0) As String
        Dim ugl As New UpdateGL
        Return ugl.GLPost(DBLocation, trnID, maxRecords, False)
    End Function
    ''' <summary>
    ''' GLRebuild and GLRePostTrading also set the instance's dbLocation field before the call; the
    ''' other wrappers only pass the location as an argument.
    ''' </summary>
    Friend Function GLRebuild(ByVal DBLocation As String, ByVal GLFromDate As String, Optional ByVal repostTrading As Boolean = False, Optional ByVal GLToDate As String = "", Optional ByVal SalesOnly As Boolean = False) As String
        Dim ugl As New UpdateGL
        ugl.dbLocation = DBLocation
        Return ugl.GLReBuild(DBLocation, GLFromDate, repostTrading, GLToDate, SalesOnly)
    End Function
    Friend Function GLRePostTrading(ByVal DBLocation As String, ByVal GLFromDate As String, ByVal GLToDate As String) As String
        Dim ugl As New UpdateGL
        ugl.dbLocation = DBLocation
        Return ugl.GLRepostTrading(DBLocation, GLFromDate, GLToDate)
    End Function
    ''' <summary>
    ''' Always requests the "ALL" scope from CreateGLOB.
    ''' </summary>
    Friend Function CreateGLOB(ByVal DBLocation As String, ByVal FromDate As String) As String
        Dim ugl As New UpdateGL
        Return ugl.CreateGLOB(DBLocation, FromDate, "ALL")
    End Function
    Friend Function calcGLBalance(ByVal DBLocation As String, ByVal GLCode As String, ByVal GlDte As String, ByVal IncludeDay As Boolean) As Double
        Dim ugl As New UpdateGL
        Return ugl.calcGLBalance(DBLocation, GLCode, GlDte, IncludeDay)
    End Function
    Friend Function saveExcelFileDX(ByVal dx As String, ByVal fileName As String, Optional sheetName As String = "") As String
        ' GemBox requires a licence to be registered before any ExcelFile is created.
        SpreadsheetInfo.SetLicense("YOUR-GEMBOX-LICENSE-KEY")
        'generates an excel file xlsx format from supplied dx data string.
        Dim estr As String
        Dim xlFile As ExcelFile = Nothing
        Dim dxAsArray() As String
        Dim dxFields() As String
        Dim f, t As Integer
        Dim xfd As String = Chr(151)
        Dim xTD As String = Chr(155)
        ' Table breaks become splitTables; rows are split only on '~|' and fields only on '~_', so
        ' every row goes onto the one sheet. Unlike order decoding, '^' and '`' are not unescaped.
        dx = dx.Replace("~~", splitTables)
        dx = dx.Replace("~_", xfd)
        dx = dx.Replace("~|", xTD)
        ' Row t of the string becomes zero-based worksheet row t and field f becomes column f, all
        ' stored as text. Example: "A~_B~|1~_2" puts "A" and "B" in the first row and "1" and "2"
        ' in the second.
        dxAsArray = dx.Split(xTD)
        Try
            xlFile = New GemBox.Spreadsheet.ExcelFile
            If sheetName = "" Then
                sheetName = "Sheet1"
            End If
            Dim worksheet As ExcelWorksheet = xlFile.Worksheets.Add(sheetName)
            For t = 0 To dxAsArray.Length - 1
                dxFields = dxAsArray(t).Split(xfd)
                For f = 0 To dxFields.Length - 1
                    Dim cell As ExcelCell = worksheet.Cells(t, f)
                    cell.Value = dxFields(f)
                Next
            Next
            ' GemBox picks the file format from the file name's extension.
            xlFile.Save(fileName)
            ' The result is "Success", or '!' plus the message after the error is logged.
            estr = "Success"
        Catch ex As Exception
            LogError(Me.GetType().Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message)
            estr = "!" & ex.Message
        End Try
        Return estr
    End Function
    ''' <summary>
    ''' A non-empty pin code is handled by updatePinCode alone, and no licence request is made.
    ''' </summary>
    Friend Function updatev12Licence(ByVal DBlocation As String, ByVal strPinCode As String) As String
        Dim estr As String
        Dim strRemoteConn As String
        Dim defaultDir As String
        Dim s As String
        Dim newExpDate As Date
        s = ""
        If strPinCode > "" Then
            estr = updatePinCode(DBlocation, strPinCode)
            Return estr
        End If
        Try
            ' The server comes from the LicenceServer app setting, with a built-in fallback when
            ' the setting is missing.
            strRemoteConn = If(System.Configuration.ConfigurationManager.AppSettings("LicenceServer"), "licence-server.example:82")
            defaultDir = "p:\PeachAcc"

            ' Opens the local Access file through DAO with a password, and only the first record
            ' of Info, PBSInfo and BusInfo is used; an empty table makes MoveFirst throw into the
            ' catch block.
            Dim db As Microsoft.Office.Interop.Access.Dao.Database = DBEngine.OpenDatabase(DBlocation & "\pbs.mdb", False, False, ";pwd=" & dbPwd)
            Dim rsInfo As Microsoft.Office.Interop.Access.Dao.Recordset = db.OpenRecordset("Info")
            Dim rsPbsInfo As Microsoft.Office.Interop.Access.Dao.Recordset = db.OpenRecordset("PBSInfo")
            Dim rsBusInfo As Microsoft.Office.Interop.Access.Dao.Recordset = db.OpenRecordset("BusInfo")
            rsInfo.MoveFirst()
            rsPbsInfo.MoveFirst()
            rsBusInfo.MoveFirst()
            Dim updSuccess As Boolean = False

            ' A "Requesting Licence" marker is written before the server is contacted; the final
            ' message overwrites it, so the marker stays if an exception interrupts the run.
            Dim fs As New FileStream(DBlocation & "\Licence.PBS", FileMode.OpenOrCreate, FileAccess.Write, FileShare.None)
            Dim w As New StreamWriter(fs)
            w.WriteLine("Requesting Licence")
            w.Flush()
            w.Close()
            fs.Close()

            ' Without PBSCustCode nothing is requested, updSuccess stays False and the generic
            ' "Not Updated" message results.
            If Trim(rsBusInfo.Fields("PBSCustCode").Value & "") > "" Then
                Dim rvalues As String
                Dim sql As String = ""
                Dim databasefilter = "pbs.mdb"
                Dim currPbsDate As Date = Date.MinValue
                Dim maxUsers As Integer

                'get currPbsDate on remote LU
                sql = "Select PbsDate from Info"
                ' Gets the server's current PbsDate; if the call fails or the value is not a date,
                ' currPbsDate stays Date.MinValue.
                rvalues = getRemotePbsDataDX(sql, defaultDir, databasefilter, strRemoteConn, 0, False, "", False, "")

                If Mid(rvalues, 1, 1) <> "!" Then
                    Dim odt As DataTable = CreateDataTableFromDX(rvalues)
                    If IsDate(odt.Rows(0).Item("PbsDate")) Then
                        currPbsDate = odt.Rows(0).Item("PbsDate")
                    End If
                End If


                ' Single quotes are doubled for SQL, and '&' and '<' are mapped to '^' and '`' as
                ' the DX transport expects.
                sql = "Select FrtRate,CarModel,DelAd1,CrdLmt,Total from Customer where CustCode ='" & Trim(rsBusInfo.Fields("PBSCustCode").Value & "").Replace("'", "''").Replace("&", "^").Replace("<", "`") & "'"
                rvalues = getRemotePbsDataDX(sql, defaultDir, databasefilter, strRemoteConn, 0, False, "", False, "")
                maxUsers = Val(rsPbsInfo.Fields("MaxUsers").Value & "")
                If Mid(rvalues, 1, 1) <> "!" Then
                    Dim ODT As DataTable = CreateDataTableFromDX(rvalues)
                    ' Checks run in order and the first failure sets s. FrtRate must be positive,
                    ' or nothing is set and the generic message results. CarModel must equal local
                    ' MaxUsers. The first ten lowercased characters of DelAd1 must match the local
                    ' Name's. When a credit limit is set, Total must not exceed it.
                    If Val(ODT.Rows(0).Item("FrtRate")) > 0 Then
                        If Val(ODT.Rows(0).Item("CarModel")) <> Val(maxUsers) Then
                            s = "!Maximum Users does not match ..."
                        ElseIf Trim(Mid(LCase(ODT.Rows(0).Item("DelAd1")), 1, 10)) <> Trim(Mid(LCase(rsInfo.Fields("Name").Value & ""), 1, 10)) Then
                            s = "!Name does not match ..."
                        ElseIf Val(ODT.Rows(0).Item("CrdLmt") & "") > 0 And Val(ODT.Rows(0).Item("Total") & "") > Val(ODT.Rows(0).Item("CrdLmt") & "") Then
                            s = "!Please contact Contoso Systems ..."
                        Else
                            'check currPbsDate to see if local date< currpbsdate and update according to latest
                            newExpDate = CDate(rsInfo.Fields("PbsDate").Value)
                            If newExpDate > currPbsDate Then newExpDate = currPbsDate

                            ' d2 becomes the last day of a later month. With FrtRate 12 and a
                            ' start on the 15th of month M, adding 13 months gives the 15th of
                            ' M+13. Setting the day to 01 and stepping back one day gives the last
                            ' day of month M+12.
                            Dim monthsToAdd As Integer = Val(ODT.Rows(0).Item("FrtRate")) + 1
                            Dim d2 As Date = DateAdd(DateInterval.Month, monthsToAdd, newExpDate)
                            Dim dw As String = Format(d2, "dd/MMM/yyyy")
                            ' Overwrites the two day digits of "dd/MMM/yyyy"; CDate must then
                            ' parse the month abbreviation in the current culture.
                            Mid(dw, 1, 2) = "01"
                            Dim firstOfMonth As Date = CDate(dw)

                            d2 = DateAdd(DateInterval.Day, -1, firstOfMonth)
                            Dim cs As String
                            Dim loggedUsers As Integer = Val(rsPbsInfo.Fields("LoggedUsers").Value & "")
                            Dim yr, mth As Integer, sm As String, dy As Integer, rn As Double, sc As String
                            sm = Trim(rsInfo.Fields("Name").Value & "")
                            ' A code is produced only for 1 to 100 users; otherwise nothing is set
                            ' and the generic message results.
                            If Val(maxUsers) >= 1 And Val(maxUsers) <= 100 Then
                                ' yr is the two-digit year, with 80 added below 80 (25 becomes
                                ' 105, 95 stays 95). rn adds the character codes of Name's first
                                ' three characters, weighted by yr cubed, month squared and day,
                                ' plus 77 per user; sc is the first eight characters. A Name
                                ' shorter than three characters makes Asc throw into the catch
                                ' block.
                                yr = Year(d2) Mod 100
                                If yr < 80 Then yr = yr + 80
                                mth = Month(d2) : dy = Microsoft.VisualBasic.DateAndTime.Day(d2)
                                rn = 30000000!
                                rn = rn + (Asc(Mid$(sm, 1, 1)) * yr * yr * yr)
                                rn = rn + (Asc(Mid$(sm, 2, 1)) * mth * mth)
                                rn = rn + (Asc(Mid$(sm, 3, 1)) * dy)
                                rn = rn + (Val(maxUsers) * 77)
                                sc = Mid(Trim(Str(rn)), 1, 8)
                                cs = Format(d2, "MMyy") & "-" & sc
                                ' The local Info record is updated before the remote call, so it
                                ' keeps the new code even if the remote update fails.
                                rsInfo.Edit()
                                rsInfo.Fields("Licence").Value = sc
                                rsInfo.Fields("LicDate").Value = d2
                                rsInfo.Update()

                                ' The remote customer record receives the code with the
                                ' logged-user count, the user limit, d2 and the starting date.
                                ' Success requires updateRemoteSQL to return "success" in any
                                ' case; any other text becomes the reason.
                                sql = "Update Customer Set "
                                sql &= "CarMake = '" & cs & " LU:" & Trim(Str(loggedUsers)) & "'"
                                sql &= ",CarModel = '" & Trim(Str(maxUsers)) & "'"
                                sql &= ",CarYear = '" & Format(d2, "dd/MMM/yyyy") & "'"
                                sql &= ",DOB = '" & Format(newExpDate, "dd/MM/yyyy") & "'"
                                sql &= ",LoyaltyPoints = '" & Trim(Str(loggedUsers)) & "'"
                                sql &= " where CustCode ='" & Trim(rsBusInfo.Fields("PBSCustCode").Value & "").Replace("'", "''").Replace("&", "^").Replace("<", "`") & "'"

                                rvalues = updateRemoteSQL(sql, defaultDir, databasefilter, strRemoteConn, False, "")
                                If LCase(rvalues) = "success" Then
                                    updSuccess = True
                                Else
                                    updSuccess = False
                                    s = rvalues
                                End If
                            End If
                        End If
                    End If

                End If

            End If

            rsInfo.Close()
            rsPbsInfo.Close()
            rsBusInfo.Close()
            db.Close()
            ' Success text begins "Success:"; failures begin with '!', and a specific reason
            ' follows "Licence could not be updated online:".
            If updSuccess Then
                s = "Success:The software licence has been successfully updated:" & Format(newExpDate, "dd/MM/yyyy")
            Else
                If s = "" Then 'generic error message
                    s = "!Not Updated: Please contact Contoso Systems to enable automatic licence renewals in future."
                Else
                    s = "!Licence could not be updated online:" & s
                End If
            End If

            ' The outcome written to Licence.PBS is the same text that is returned.
            Dim fs1 As New FileStream(DBlocation & "\Licence.PBS", FileMode.OpenOrCreate, FileAccess.Write, FileShare.None)
            Dim ws As New StreamWriter(fs1)
            ws.WriteLine(s)
            ws.Flush()
            ws.Close()
            fs1.Close()

            estr = s

        Catch ex As Exception
            ' On an exception the error is logged and '!' plus the message is returned;
            ' Licence.PBS keeps its marker.
            LogError(Me.GetType().Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message)
            estr = "!" & ex.Message
        End Try
        Return estr

    End Function

    ''' <summary>
    ''' Follows the same flow as updatev12Licence, but local data comes from one query across Info,
    ''' PBSInfo and BusInfo through sqldb, and only row 0 of that result is used.
    ''' </summary>
    Friend Function updatev12LicenceSQL(ByVal DBlocation As String, ByVal strPinCode As String) As String
        Dim estr As String
        Dim strRemoteConn As String
        Dim defaultDir As String
        Dim s As String
        Dim newExpDate As Date
        s = ""
        If strPinCode > "" Then
            estr = updatePinCode(DBlocation, strPinCode)
            Return estr
        End If
        Try
            strRemoteConn = If(System.Configuration.ConfigurationManager.AppSettings("LicenceServer"), "licence-server.example:82")
            defaultDir = "p:\PeachAcc"

            Dim updSuccess As Boolean = False

            Dim fs As New FileStream(DBlocation & "\Licence.PBS", FileMode.OpenOrCreate, FileAccess.Write, FileShare.None)
            Dim w As New StreamWriter(fs)
            w.WriteLine("Requesting Licence")
            w.Flush()
            w.Close()
            fs.Close()
            ' sqldb is opened and closed around each local access, so no connection is held during
            ' the remote calls.
            sqldb.open(DBlocation, "")
            Dim dt As DataTable = sqldb.getData("Select Name,PbsDate,PBSCustCode,LoggedUsers,MaxUsers from Info,PBSInfo,BusInfo", "").Tables(0)
            sqldb.close()
            If Trim(dt.Rows(0).Item("PBSCustCode") & "") > "" Then
                Dim rvalues As String
                Dim sql As String = ""
                Dim databasefilter = "pbs.mdb"
                Dim currPbsDate As Date = Date.MinValue
                Dim maxUsers As Integer

                'get currPbsDate on remote LU
                sql = "Select PbsDate from Info"
                rvalues = getRemotePbsDataDX(sql, defaultDir, databasefilter, strRemoteConn, 0, False, "", False, "")

                If Mid(rvalues, 1, 1) <> "!" Then
                    Dim odt As DataTable = CreateDataTableFromDX(rvalues)
                    If IsDate(odt.Rows(0).Item("PbsDate")) Then
                        currPbsDate = odt.Rows(0).Item("PbsDate")
                    End If
                End If


                sql = "Select FrtRate,CarModel,DelAd1,CrdLmt,Total from Customer where CustCode ='" & Trim(dt.Rows(0).Item("PBSCustCode") & "").Replace("'", "''").Replace("&", "^").Replace("<", "`") & "'"
                rvalues = getRemotePbsDataDX(sql, defaultDir, databasefilter, strRemoteConn, 0, False, "", False, "")
                maxUsers = Val(dt.Rows(0).Item("MaxUsers") & "")
                If Mid(rvalues, 1, 1) <> "!" Then
                    Dim ODT As DataTable = CreateDataTableFromDX(rvalues)
                    If Val(ODT.Rows(0).Item("FrtRate")) > 0 Then
                        If Val(ODT.Rows(0).Item("CarModel")) <> Val(maxUsers) Then
                            s = "!Maximum Users does not match ..."
                        ElseIf Trim(Mid(LCase(ODT.Rows(0).Item("DelAd1")), 1, 10)) <> Trim(Mid(LCase(dt.Rows(0).Item("Name") & ""), 1, 10)) Then
                            s = "!Name does not match ..."
                        ElseIf Val(ODT.Rows(0).Item("CrdLmt") & "") > 0 And Val(ODT.Rows(0).Item("Total") & "") > Val(ODT.Rows(0).Item("CrdLmt") & "") Then
                            s = "!Please contact Contoso Systems ..."
                        Else
                            'check currPbsDate to see if local date< currpbsdate and update according to latest
                            newExpDate = CDate(dt.Rows(0).Item("PbsDate"))
                            If newExpDate > currPbsDate Then newExpDate = currPbsDate

                            Dim monthsToAdd As Integer = Val(ODT.Rows(0).Item("FrtRate")) + 1
                            Dim d2 As Date = DateAdd(DateInterval.Month, monthsToAdd, newExpDate)
                            Dim dw As String = Format(d2, "dd/MMM/yyyy")
                            Mid(dw, 1, 2) = "01"
                            Dim firstOfMonth As Date = CDate(dw)

                            d2 = DateAdd(DateInterval.Day, -1, firstOfMonth)
                            Dim cs As String
                            Dim loggedUsers As Integer = Val(dt.Rows(0).Item("LoggedUsers") & "")
                            Dim yr, mth As Integer, sm As String, dy As Integer, rn As Double, sc As String
                            sm = Trim(dt.Rows(0).Item("Name") & "")
                            If Val(maxUsers) >= 1 And Val(maxUsers) <= 100 Then
                                yr = Year(d2) Mod 100
                                If yr < 80 Then yr = yr + 80
                                mth = Month(d2) : dy = Microsoft.VisualBasic.DateAndTime.Day(d2)
                                rn = 30000000!
                                rn = rn + (Asc(Mid$(sm, 1, 1)) * yr * yr * yr)
                                rn = rn + (Asc(Mid$(sm, 2, 1)) * mth * mth)
                                rn = rn + (Asc(Mid$(sm, 3, 1)) * dy)
                                rn = rn + (Val(maxUsers) * 77)
                                sc = Mid(Trim(Str(rn)), 1, 8)
                                cs = Format(d2, "MMyy") & "-" & sc
                                sqldb.open(DBlocation, "")
                                ' The update has no WHERE, so every Info row receives the code;
                                ' LicDate is written as a '#'-delimited date literal.
                                sqldb.UpdateData("Update Info set Licence = '" & sc & "', LicDate=#" & d2.ToString("dd/MMM/yyyy") & "#")
                                sqldb.close()
                                sql = "Update Customer Set "
                                sql &= "CarMake = '" & cs & " LU:" & Trim(Str(loggedUsers)) & "'"
                                sql &= ",CarModel = '" & Trim(Str(maxUsers)) & "'"
                                sql &= ",CarYear = '" & Format(d2, "dd/MMM/yyyy") & "'"
                                sql &= ",DOB = '" & Format(newExpDate, "dd/MM/yyyy") & "'"
                                sql &= ",LoyaltyPoints = '" & Trim(Str(loggedUsers)) & "'"
                                sql &= " where CustCode ='" & Trim(dt.Rows(0).Item("PBSCustCode") & "").Replace("'", "''").Replace("&", "^").Replace("<", "`") & "'"

                                rvalues = updateRemoteSQL(sql, defaultDir, databasefilter, strRemoteConn, False, "")
                                If LCase(rvalues) = "success" Then
                                    updSuccess = True
                                Else
                                    updSuccess = False
                                    s = rvalues
                                End If
                            End If
                        End If
                    End If

                End If

            End If


            ' Messages follow the same rules as updatev12Licence and are written to Licence.PBS
            ' before being returned.
            If updSuccess Then
                s = "Success:The software licence has been successfully updated:" & Format(newExpDate, "dd/MM/yyyy")
            Else
                If s = "" Then 'generic error message
                    s = "!Not Updated: Please contact Contoso Systems to enable automatic licence renewals in future."
                Else
                    s = "!Licence could not be updated online:" & s
                End If
            End If

            Dim fs1 As New FileStream(DBlocation & "\Licence.PBS", FileMode.OpenOrCreate, FileAccess.Write, FileShare.None)
            Dim ws As New StreamWriter(fs1)
            ws.WriteLine(s)
            ws.Flush()
            ws.Close()
            fs1.Close()

            estr = s

        Catch ex As Exception
            LogError(Me.GetType().Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message)
            estr = "!" & ex.Message
        End Try
        Return estr

    End Function



End Class
