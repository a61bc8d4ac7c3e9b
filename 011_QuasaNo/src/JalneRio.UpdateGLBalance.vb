' Thin wrappers create a new UpdateGL for each call and pass their arguments straight through,
' setting its dbLocation first for the rebuild and repost calls. saveExcelFileDX turns a
' marker-delimited text payload into a one-sheet workbook. The licence routines work on pbs.mdb in
' the given folder. updatev12Licence asks a remote server whether the customer is paid up, derives
' a month-end expiry and an eight-digit key, stores both in Info, sends the resulting PIN back to
' the server and writes the outcome to Licence.PBS. When a PIN is supplied, the work goes instead
' to updatePinCode, which checks it against the same key formula.
Imports System.IO
Imports Microsoft.Office.Interop
Partial Public Class JalneRio
    Friend Function UpdateGLBalance(ByVal DBLocation As String, ByVal GLCode As String) As String
        Dim c As New UpdateGL

        Return c.UpdateGLBalance(DBLocation, GLCode, False)
    End Function
    Friend Function UpdateGLPost(ByVal DBLocation As String, Optional ByVal trnID As String = "", Optional ByVal maxRecords As Integer = 0) As String
        Dim c As New UpdateGL

        Return c.GLPost(DBLocation, trnID, maxRecords, False)
    End Function
    Friend Function GLRebuild(ByVal DBLocation As String, ByVal GLFromDate As String, Optional ByVal repostTrading As Boolean = False, Optional ByVal GLToDate As String = "", Optional ByVal SalesOnly As Boolean = False) As String

        Dim c As New UpdateGL
        ' The folder is set on the instance as well as passed as an argument, so UpdateGL code
        ' that reads the field sees the same location as the call.
        c.dbLocation = DBLocation

        Return c.GLReBuild(DBLocation, GLFromDate, repostTrading, GLToDate, SalesOnly)
    End Function
    Friend Function GLRePostTrading(ByVal DBLocation As String, ByVal GLFromDate As String, ByVal GLToDate As String) As String

        Dim c As New UpdateGL
        c.dbLocation = DBLocation

        Return c.GLRepostTrading(DBLocation, GLFromDate, GLToDate)
    End Function
    Friend Function CreateGLOB(ByVal DBLocation As String, ByVal FromDate As String) As String

        Dim c As New UpdateGL

        ' The scope argument is always "ALL" here, so callers cannot narrow it through this
        ' wrapper.
        Return c.CreateGLOB(DBLocation, FromDate, "ALL")
    End Function
    Friend Function calcGLBalance(ByVal DBLocation As String, ByVal GLCode As String, ByVal GlDte As String, ByVal IncludeDay As Boolean) As Double
        Dim c As New UpdateGL

        Return c.calcGLBalance(DBLocation, GLCode, GlDte, IncludeDay)
    End Function
    ''' <summary>
    ''' Builds the workbook from dx, where "~|" ends a row and "~_" ends a cell, then saves it to
    ''' fileName. For example "a~_b~|c" puts a and b in the first row's first two cells and c in the
    ''' second row. The result is "Success" or "!" plus the exception message.
    ''' </summary>
    Friend Function saveExcelFileDX(ByVal dx As String, ByVal fileName As String, Optional ByVal sheetName As String = "") As String
        GemBox.Spreadsheet.SpreadsheetInfo.SetLicense("YOUR-GEMBOX-LICENSE-KEY")
        Dim ws As GemBox.Spreadsheet.ExcelWorksheet
        Dim cl As GemBox.Spreadsheet.ExcelCell
        Dim xlFile As GemBox.Spreadsheet.ExcelFile = Nothing
        Dim TabSep As String = Chr(151)
        Dim colDelim As String = Chr(155)
        ' "~~" is replaced first, so a run such as "~~_" is read as the "~~" marker followed by
        ' "_" rather than as "~" plus a cell break.
        dx = dx.Replace("~~", PBS.splitTables)
        dx = dx.Replace("~_", TabSep)
        dx = dx.Replace("~|", colDelim)

        Dim RowData As String()
        Dim RowItems As String()
        Dim rowIndex As Integer
        Dim cellIndex As Integer
        ' Row and cell indices start at 0. An empty dx still yields one row holding one empty
        ' cell.
        RowItems = dx.Split(colDelim)

        Try

            xlFile = New GemBox.Spreadsheet.ExcelFile
            ' Without a sheet name the single worksheet is called Sheet1.
            If sheetName = "" Then sheetName = "Sheet1"
            ws = xlFile.Worksheets.Add(sheetName)

            For rowIndex = 0 To RowItems.Length - 1
                RowData = RowItems(rowIndex).Split(TabSep)
                For cellIndex = 0 To RowData.Length - 1
                    cl = ws.Cells(rowIndex, cellIndex)
                    ' Every cell receives the text as it stands; no value is converted to a number
                    ' or date.
                    cl.Value = RowData(cellIndex)
                Next
            Next
            xlFile.Save(fileName)
            Return "Success"

        Catch ex As Exception
            PBS.LogError(Me.GetType().Name & " : " & Reflection.MethodBase.GetCurrentMethod().Name, ex.Message)
            Return "!" & ex.Message
        End Try

    End Function
    ''' <summary>
    ''' Returns "Success:..." with the licence start date when both the local and remote updates
    ''' succeed, and "!"-prefixed text otherwise. Every outcome, failures included, is also written
    ''' to Licence.PBS, except when a PIN is passed or an exception occurs.
    ''' </summary>
    Friend Function updatev12Licence(ByVal DBlocation As String, ByVal strPinCode As String) As String
        Dim rs, rsPBS, rsCust As Microsoft.Office.Interop.Access.Dao.Recordset
        Dim ldte As Date = Nothing
        Dim retMess As String = ""
        ' The string comparison is true for any non-empty PIN, and a PIN skips the online path
        ' entirely.
        If strPinCode > "" Then
            'Update licence using pincode supplied by the vendor
            Return updatePinCode(DBlocation, strPinCode)
        End If
        Try

            Dim serverlocation As String
            Dim serverRoot As String
            Dim xdt As DataTable
            Dim dx As String
            Dim rTbl, dbname As String
            Dim nUsers As Integer
            Dim pbsDate As Date
            Dim CustCode As String
            Dim lusr As Integer
            Dim gotDx As Boolean = False
            ' The server address comes from the LicenceServer app setting, with a built-in
            ' fallback when the setting is absent.
            serverlocation = If(System.Configuration.ConfigurationManager.AppSettings("LicenceServer"), "licensing.example:82")
            serverRoot = "p:\PeachAcc"

            Dim ws As Microsoft.Office.Interop.Access.Dao.Database = Me.DBEngine.OpenDatabase(DBlocation & "\pbs.mdb", False, False, ";pwd=" & dbPwd)

            rs = ws.OpenRecordset("Info")
            rsPBS = ws.OpenRecordset("PBSInfo")
            rsCust = ws.OpenRecordset("BusInfo")
            ' The first row of each of Info, PBSInfo and BusInfo is taken as the single settings
            ' record. An empty table makes MoveFirst raise, and the catch returns the error.
            rs.MoveFirst()
            rsPBS.MoveFirst()
            rsCust.MoveFirst()
            Dim gotLicence As Boolean = False

            ' A progress marker is written before any server call; the final message is written to
            ' the same file at the end.
            Dim fs As New FileStream(DBlocation & "\Licence.PBS", FileMode.OpenOrCreate, FileAccess.Write, FileShare.None)
            Dim sw As New StreamWriter(fs)
            sw.WriteLine("Requesting Licence")
            sw.Flush()
            sw.Close()
            fs.Close()


            ' With no PBSCustCode the server is never contacted, retMess stays empty, and the
            ' generic not-updated message is returned.
            If Trim(rsCust.Fields("PBSCustCode").Value & "") > "" Then

                Dim lmtInQry As String = ""

                rTbl = "pbs.mdb"

                'Get the pbsdate from the web
                dbname = "pbs.mdb"


                dx = "Select PbsDate from Info"
                lmtInQry = "Select PbsDate from Info"
                gotDx = False

                ' This starting value stays in place when the server reply is an error or its
                ' PbsDate is not a date.
                pbsDate = #12:00:00 AM#

                dx = getRemotePbsDataDX(dx, serverRoot, dbname, serverlocation, 0, False, "", False, "")

                ' A reply beginning with "!" is an error; every remote call in this method uses
                ' that convention.
                If Mid(dx, 1, 1) <> "!" Then
                    Dim dt As DataTable = CreateDataTableFromDX(dx)
                    If IsDate(dt.Rows(0).Item("PbsDate")) Then pbsDate = dt.Rows(0).Item("PbsDate")
                End If


                'Check that CrCode and check if licence expires
                dx = "Select FrtRate,CarModel,DelAd1,CrdLmt,Total from Customer where CustCode ='" & Trim(rsCust.Fields("PBSCustCode").Value & "").Replace("&", "^").Replace("<", "`").Replace("'", "''") & "'"
                ' Below, FrtRate is treated as the paid month count, CarModel as the user count,
                ' DelAd1 as the registered name, and CrdLmt and Total as credit limit and balance.
                dx = getRemotePbsDataDX(dx, serverRoot, dbname, serverlocation, 0, False, "", False, "")

                ' The local user count comes from PBSInfo.MaxUsers and is what gets compared and
                ' baked into the key.
                nUsers = Val(rsPBS.Fields("MaxUsers").Value & "")

                ' Checks run in order and the first failure sets the message. FrtRate must be
                ' above zero, CarModel must equal the local user count, and the first ten
                ' characters of the names must match (lowercased, trimmed). Finally, when a credit
                ' limit is set, the balance must not exceed it.
                If Mid(dx, 1, 1) <> "!" Then
                    'Check that the record has been retrieved from the web
                    xdt = CreateDataTableFromDX(dx)
                    'Check if the system is paid up
                    If Val(xdt.Rows(0).Item("FrtRate")) > 0 Then
                        'Check if the maximum users are correct

                        If Val(xdt.Rows(0).Item("CarModel")) <> Val(nUsers) Then
                            retMess = "!Maximum Users does not match ..."
                        ElseIf Trim(Mid(LCase(xdt.Rows(0).Item("DelAd1")), 1, 10)) <> Trim(Mid(LCase(rs.Fields("Name").Value & ""), 1, 10)) Then
                            retMess = "!Name does not match ..."
                        ElseIf Val(xdt.Rows(0).Item("CrdLmt") & "") > 0 And Val(xdt.Rows(0).Item("Total") & "") > Val(xdt.Rows(0).Item("CrdLmt") & "") Then
                            'check that their credit limit has not been exceeded
                            retMess = "!Please contact Contoso Ltd ..."
                        Else
                            ' The licence counts from the earlier of the local Info date and the
                            ' server date.
                            ldte = rs.Fields("PbsDate").Value
                            If ldte > pbsDate Then
                                ldte = pbsDate
                            End If
                            ' Expiry is the last day of the month FrtRate months after the start
                            ' month. For example, a start on the 15th of March with FrtRate 2 adds
                            ' 3 months to reach the 15th of June; setting the day to 01 gives the
                            ' 1st of June, and stepping back a day gives the 31st of May.
                            Dim thisMon As Integer = Val(xdt.Rows(0).Item("FrtRate")) + 1
                            Dim nMon As Date = DateAdd(DateInterval.Month, thisMon, ldte)

                            Dim newdte As String = Format(nMon, "dd/MMM/yyyy")
                            ' The Mid statement overwrites the day digits in place; "dd" always
                            ' gives two characters, so exactly the day is replaced.
                            Mid(newdte, 1, 2) = "01"

                            Dim newLdte As Date = CDate(newdte)
                            nMon = DateAdd(DateInterval.Day, -1, newLdte)

                            lusr = Val(rsPBS.Fields("LoggedUsers").Value & "")

                            CustCode = Trim(rs.Fields("Name").Value & "")
                            ' Keys are only produced for 1 to 100 users. Outside that range
                            ' nothing is written, and the generic not-updated message results.
                            If Val(nUsers) >= 1 And Val(nUsers) <= 100 Then


                                'Use current date of licence  format the month of current date of the licence
                                Dim encKey As Double
                                Dim z1 As Integer
                                Dim z2 As Integer
                                Dim z3 As Integer

                                ' Key formula: 30000000, plus the code of Name's 1st character
                                ' times the two-digit year cubed (raised by 80 when below 80),
                                ' plus the 2nd character times the month squared, plus the 3rd
                                ' character times the day, plus 77 per user. updatePinCode
                                ' recomputes this, so both must change together. A name shorter
                                ' than three characters makes Asc raise.
                                z3 = Year(nMon) Mod 100
                                If z3 < 80 Then z3 = z3 + 80
                                z2 = Month(nMon)
                                z1 = Microsoft.VisualBasic.Day(nMon)

                                encKey = 30000000
                                encKey = encKey + Asc(Mid(CustCode, 1, 1)) * z3 * z3 * z3
                                encKey = encKey + Asc(Mid(CustCode, 2, 1)) * z2 * z2
                                encKey = encKey + Asc(Mid(CustCode, 3, 1)) * z1
                                encKey = encKey + Val(nUsers) * 77


                                ' Str puts a leading space before positive numbers; Trim removes
                                ' it before the first eight characters are kept. The PIN is the
                                ' expiry as MMyy, a dash, then that key, which is the layout
                                ' updatePinCode parses.
                                Dim newKey As String = Mid(Trim(Str(encKey)), 1, 8)
                                Dim newPin As String = Format(nMon, "MMyy") & "-" & newKey
                                ' The local key and expiry are saved before the server update, so
                                ' a failed server update still leaves the new licence stored
                                ' locally.
                                rs.Edit()
                                rs.Fields("Licence").Value = newKey
                                rs.Fields("LicDate").Value = nMon
                                rs.Update()

                                ' The server record receives the PIN and logged-user count in
                                ' CarMake, users in CarModel, expiry in CarYear, start date in DOB
                                ' and logged users in LoyaltyPoints.
                                dx = "Update Customer Set "
                                dx &= "CarMake = '" & newPin & " LU:" & Trim(Str(lusr)) & "'"
                                dx &= ",CarModel = '" & Trim(Str(nUsers)) & "'"
                                dx &= ",CarYear = '" & Format(nMon, "dd/MMM/yyyy") & "'"
                                dx &= ",DOB = '" & Format(ldte, "dd/MM/yyyy") & "'"
                                dx &= ",LoyaltyPoints = '" & Trim(Str(lusr)) & "'"
                                'update the system customer record
                                dx &= " where CustCode ='" & Trim(rsCust.Fields("PBSCustCode").Value & "").Replace("&", "^").Replace("<", "`").Replace("'", "''") & "'"
                                retMess = updateRemoteSQL(dx, serverRoot, dbname, serverlocation, False, "")
                                ' Only a reply of "success", in any case, counts as done; any
                                ' other reply is passed on inside the failure message.
                                If LCase(retMess) = "success" Then
                                    'System updated
                                    gotLicence = True
                                Else
                                    gotLicence = False
                                    retMess = retMess
                                End If

                            End If
                        End If
                    End If
                End If
            End If

            rs.Close()
            rsPBS.Close()
            rsCust.Close()
            ws.Close()

            If gotLicence Then
                ' The date reported is the licence start date ldte, not the new expiry.
                retMess = "Success:The software licence has been successfully updated:" & Format(ldte, "dd/MM/yyyy")
            Else
                If retMess = "" Then
                    retMess = "!Not Updated: Please contact Contoso Ltd to enable automatic licence renewals in future."
                Else
                    retMess = "!Licence could not be updated online:" & retMess
                End If
            End If


            ' The final message is written to the same file as the progress marker.
            fs = New FileStream(DBlocation & "\Licence.PBS", FileMode.OpenOrCreate, FileAccess.Write, FileShare.None)
            sw = New StreamWriter(fs)
            sw.WriteLine(retMess)
            sw.Flush()
            sw.Close()
            fs.Close()

            Return retMess

        Catch ex As Exception
            PBS.LogError(Me.GetType().Name & " : " & Reflection.MethodBase.GetCurrentMethod().Name, ex.Message)
            Return "!" & ex.Message
        End Try
    End Function

    ''' <summary>
    ''' Checks a PIN laid out as MMYY-key, with the key in characters 6 to 13. It recomputes the key
    ''' from Info.Name, the month-end date the PIN implies and PBSInfo.MaxUsers; on a match it
    ''' stores the key and that date in Info. Results are "Success", "!"-prefixed text, or "Invalid
    ''' Pin Code..." without a "!".
    ''' </summary>
    Friend Function updatePinCode(ByVal DBLocation As String, ByVal pinCode As String)
        Dim retMess As String = "Success"
        Try
            Dim ws As Microsoft.Office.Interop.Access.Dao.Database = Me.DBEngine.OpenDatabase(DBLocation & "\pbs.mdb", False, False, ";pwd=" & dbPwd)

            Dim rs As Microsoft.Office.Interop.Access.Dao.Recordset = ws.OpenRecordset("select name,pbsdate,licdate,licence from info")
            Dim rsPBS As Microsoft.Office.Interop.Access.Dao.Recordset = ws.OpenRecordset("select maxusers from pbsinfo")

            Dim passwd = rs.Fields("Name").Value & ""
            Dim encDate As Date = rs.Fields("LicDate").Value
            Dim pdate As Date = rs.Fields("PbsDate").Value

            Dim encKey As Double = Val(rs.Fields("Licence").Value & "")
            Dim nUsers As Integer = Val(rsPBS.Fields("MaxUsers").Value & "")

            Dim newMon As Integer = 0
            Dim gotLicence As Boolean = True
            Dim claimedKey As String = ""
            Dim monthvar As String

            ' The same 1 to 100 user range used when keys are generated.
            If nUsers < 1 Or nUsers > 100 Then
                retMess = "!Please enter your maximum number of concurrent users ..."
            ElseIf Mid(pinCode, 5, 1) <> "-" Then
                retMess = "!Incorrect PIN Code format"

            Else
                ' Month length comes from a fixed table that always gives February 28 days. A PIN
                ' starting "04" yields day 30; the text is built as day/month/20 plus characters 3
                ' and 4.
                Dim nMon As Integer = Val(Mid(pinCode, 1, 2))
                If nMon = 9 Or nMon = 4 Or nMon = 6 Or nMon = 11 Then
                    monthvar = "30"
                ElseIf nMon = 2 Then
                    monthvar = "28"
                Else
                    monthvar = "31"
                End If

                encDate = CDate(monthvar & "/" & Mid(pinCode, 1, 2) & "/20" & Mid(pinCode, 3, 2))
                ' The day count from the local PbsDate to the PIN's expiry is negative when the
                ' PIN ends before that date, which rejects it.
                newMon = DateDiff("d", pdate, encDate)

                If newMon < 0 Then
                    'Licence has expired 
                    retMess = "!Licence has expired. Please contact Contoso Ltd"
                    Return retMess
                End If


                claimedKey = Mid(pinCode, 6, 8)

                'Use current month of licence
                Dim z1, z2, z3 As Integer
                z3 = Year(encDate) Mod 100
                If z3 < 80 Then z3 = z3 + 80
                z2 = Month(encDate)
                z1 = Microsoft.VisualBasic.Day(encDate)


                'use the users for the calculation

                Dim calcKey As Double = 30000000
                calcKey = calcKey + Asc(Mid(passwd, 1, 1)) * z3 * z3 * z3
                calcKey = calcKey + Asc(Mid(passwd, 2, 1)) * z2 * z2
                calcKey = calcKey + Asc(Mid(passwd, 3, 1)) * z1
                calcKey = calcKey + nUsers * 77
                ' The key is cut to eight characters and held back in the Double; both sides are
                ' trimmed before comparing.
                calcKey = Mid(Trim(calcKey), 1, 8)

                If Trim(claimedKey) = Trim(Str(calcKey)) Then
                    ' A False from EditRec or UpdateRec becomes an exception carrying
                    ' errorMessage, which the catch returns with "!".
                    If EditRec(rs) = False Then Throw New Exception("Error EditRec Info - " & errorMessage)
                    rs.Fields("Licence").Value = claimedKey
                    rs.Fields("LicDate").Value = encDate
                    If UpdateRec(rs) = False Then Throw New Exception("Error UpdateRec Info - " & errorMessage)
                    retMess = "Success"

                Else
                    retMess = "Invalid Pin Code..."
                End If
            End If
            rs.Close()
            rsPBS.Close()
            ws.Close()
            Return retMess
        Catch ex As Exception
            PBS.LogError(Me.GetType().Name & " : " & Reflection.MethodBase.GetCurrentMethod().Name, ex.Message)
            Return "!" & ex.Message
        End Try
    End Function

End Class
