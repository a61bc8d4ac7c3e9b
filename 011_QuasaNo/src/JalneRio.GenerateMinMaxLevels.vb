' Recalculates minimum and maximum stock levels for products from their monthly sales or usage
' history in an Access database. The levels are written to the Product row or, when a consignment
' area option is set, to that part and area's row in ProdCsgn. The options arrive as one escaped
' string, which is split on a separator and read through getO. Those options drive both the
' product query and the averaging. Products are handled in Part order, and a positive MaxRecords
' stops the run early and hands back the next part, so a caller can resume by passing it as
' FromPart. After the loop the posting UID in BusInfo is incremented, and the call is appended to
' the post log unless processingPBSPostLog is set.
Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports GemBox.Spreadsheet
Imports System.Web
Imports System.Xml.Serialization
Imports Microsoft.Reporting.WebForms

Partial Public Class JalneRio

    ''' <summary>
    ''' When MaxRecords is 0 the function returns "Success". With a positive MaxRecords it returns
    ''' the Part of the first product left unprocessed, or an empty string when every selected
    ''' product fit in the batch. Lock errors and runtime errors come back as text starting with
    ''' "!".
    ''' </summary>
    Private Function GenerateMinMaxLevels(ByVal strOptions As String, ByVal WHArea As String, ByVal DBLocation As String, Optional MaxRecords As Integer = 0, Optional FromPart As String = "") As String

        Dim Area As String
        GenerateMinMaxLevels = ""
        Dim Retval As String
        Dim dbs As Microsoft.Office.Interop.Access.Dao.Database = Nothing
        Dim rs, rs1, rs2, rs3, rs4 As Microsoft.Office.Interop.Access.Dao.Recordset
        Dim SqlString As String
        ' SOHQty holds the current product's monthly quantities, indexed from 1 by ValCnt. At most
        ' 24 months are read, so 25 slots are enough. AveSOH is the resulting quantity per day.
        Dim SOHQty(25) As Double, AveSOH As Double
        Dim x As Double, DaysInMonth As Double

        Retval = ""

        Try

            ' A lock status starting with "!" is an error message and is returned unchanged,
            ' before the database is opened.
            Dim checkDBStatus As String = Me.getLockStatus(DBLocation, "READ", "")

            If Mid(checkDBStatus, 1, 1) = "!" Then

                Return checkDBStatus

            End If

            ' The three escape pairs become single characters so that the options can be split on
            ' vSep. The log entry written at the end carries strOptions in this converted form.
            Dim pSep As String = Chr(149)
            Dim fSep As String = Chr(151)
            Dim vSep As String = Chr(155)

            strOptions = strOptions.Replace("~~", pSep)
            strOptions = strOptions.Replace("~_", fSep)
            strOptions = strOptions.Replace("~|", vSep)

            Dim Options As String() = strOptions.Split(vSep)

            ' Path normalisation. "." becomes the application base directory. "./data/shop"
            ' becomes the base directory followed by "data\shop".
            If DBLocation = "." Then DBLocation = System.AppDomain.CurrentDomain.BaseDirectory
            If Left(DBLocation, 2) = "./" Then
                DBLocation = System.AppDomain.CurrentDomain.BaseDirectory & Mid(DBLocation, 3, Len(DBLocation) - 2)
                DBLocation = DBLocation.Replace("/", "\")
            End If

            ' A location with no backslash is read as dotted segments: "data.shop" becomes
            ' "data\shop", and "shop" (no dot) becomes "\shop". An empty value falls back to the
            ' default folder, and a trailing backslash is then ensured.
            If DBLocation > "" And InStr(DBLocation, "\") = 0 Then
                If InStr(DBLocation, ".") = 0 Then
                    DBLocation = "\" & DBLocation
                End If
                DBLocation = DBLocation.Replace(".", "\")
            End If

            If DBLocation = "" Then DBLocation = "c:\pbsvb"
            If Not Right(DBLocation, 1) = "\" Then DBLocation = DBLocation & "\"
            ' The database is opened neither exclusive nor read-only, because levels and the
            ' posting UID are written back.
            dbs = DBEngine.OpenDatabase(DBLocation & "\PBS.Mdb", False, False, ";pwd=" & dbPwd)

            ' Info supplies PbsDate and the AirSea switch. ProdCsgn and Supplier get an index
            ' before use because DAO Seek needs an indexed table-type recordset.
            rs1 = dbs.OpenRecordset("Info")
            rs3 = dbs.OpenRecordset("ProdCsgn")
            rs3.Index = "Part"
            rs4 = dbs.OpenRecordset("Supplier")
            rs4.Index = "SuppCode"

            ' With no CsgnArea the history comes from Prodgrph, sought by part, year and month.
            ' With an area it comes from Csgngrph, sought by part, area, year and month, which
            ' matches the two Seek forms in the month loop.
            Area = Trim(getO(Options, 1, "CsgnArea"))
            If Area = "" Then
                rs2 = dbs.OpenRecordset("Prodgrph")
            Else
                rs2 = dbs.OpenRecordset("Csgngrph")
            End If
            rs2.Index = "Part"


            ' Every user value has its single quotes doubled before it is spliced into the SQL.
            ' FromPart is inclusive (>=), which lets the part returned by a batched run start the
            ' next run without skipping it.
            SqlString = "Select * from Product where "
            If FromPart > "" Then
                SqlString = SqlString & "Part >='" & FromPart.Replace("'", "''") & "'"
            Else
                SqlString = SqlString & "Part >= '.'"
            End If
            If Trim(getO(Options, 1, "PrefSupp")) > "" Then SqlString = SqlString & " and PrefSupp = '" & Trim(getO(Options, 1, "PrefSupp")).Replace("'", "''") & "'"
            If Trim(getO(Options, 1, "PrefSupp2")) > "" Then SqlString = SqlString & " and PrefSupp2 = '" & Trim(getO(Options, 1, "PrefSupp2")).Replace("'", "''") & "'"
            If Trim(getO(Options, 1, "GrpCode")) > "" Then SqlString = SqlString & " and GrpCode = '" & Trim(getO(Options, 1, "GrpCode")).Replace("'", "''") & "'"
            If Trim(getO(Options, 1, "SubGroup")) > "" Then
                If Not fnTrue(getO(Options, 1, "ExcludeSubGroup")) Then
                    SqlString = SqlString & " and SubGroup = '" & Trim(getO(Options, 1, "SubGroup")).Replace("'", "''") & "'"
                Else
                    SqlString = SqlString & " and SubGroup <> '" & Trim(getO(Options, 1, "SubGroup")).Replace("'", "''") & "'"
                End If
            End If
            If Trim(getO(Options, 1, "Brand")) > "" Then SqlString = SqlString & " and Brand = '" & Trim(getO(Options, 1, "Brand")).Replace("'", "''") & "'"
            If Trim(getO(Options, 1, "Location")) > "" Then SqlString = SqlString & " and Location = '" & Trim(getO(Options, 1, "Location")).Replace("'", "''") & "'"
            If Trim(getO(Options, 1, "Category")) > "" Then SqlString = SqlString & " and Category = '" & Trim(getO(Options, 1, "Category")).Replace("'", "''") & "'"

            SqlString = SqlString & " Order by Part"
            SqlString = setDBOpenString(SqlString, DBLocation)
            rs = dbs.OpenRecordset(SqlString)

            Dim IncMTDSales As Boolean = fnTrue(getO(Options, 1, "IncMTDSales"))
            Dim ProfileKey As String = Trim(getO(Options, 1, "ProfileKey"))
            Dim RoundLevels As Boolean = fnTrue(getO(Options, 1, "RoundUp"))
            Dim cntProdCount As Integer = 0


            x = 0
            ' DaysInMonth turns months of history into days. With the default of 28, twelve months
            ' count as 336 days.
            DaysInMonth = 28
            Dim UseExact As Boolean = fnTrue(getO(Options, 1, "ExactDaysInMonth"))
            If UseExact Then
                DaysInMonth = 30.416
            End If

            ' DAO reports an exact RecordCount only after MoveLast, so the recordset is fully
            ' populated before returning to the first row.
            If rs.RecordCount > 0 Then
                rs.MoveLast()
                rs.MoveFirst()

                Do Until rs.EOF

                    x = x + 1

                    cntProdCount = cntProdCount + 1
                    ' Example: with MaxRecords 50 the 51st product is not processed. Its Part
                    ' becomes the return value, so the next call starts there.
                    If MaxRecords > 0 And cntProdCount > MaxRecords Then
                        Retval = Trim(rs.Fields("Part").Value & "")
                        Exit Do
                    End If

                    ' Products flagged ROManual keep their existing levels and are only stepped
                    ' past.
                    If rs.Fields("ROManual").Value = False Then

                        Dim AveMonths As Double = Val(getO(Options, 1, "AvePeriod")) 'AveMonths is the average sales period from settings
                        Dim MinWeeks As String = Trim(getO(Options, 1, "MinWeeks") & "")  'Min/Max weeks in settings
                        Dim MaxWeeks As String = Trim(getO(Options, 1, "MaxWeeks") & "")
                        Dim MinDays As Double
                        Dim MaxDays As Double

                        ' A "D" anywhere in MinWeeks means both settings are in days, and the last
                        ' character of each is dropped: "10D" and "20D" give 10 and 20 days.
                        ' Otherwise "2" and "4" are weeks, giving 14 and 28 days. MaxWeeks follows
                        ' MinWeeks' format whatever its own suffix.
                        If InStr(MinWeeks, "D") > 0 Then
                            MinDays = Val(Mid(MinWeeks, 1, Len(MinWeeks) - 1))
                            MaxDays = Val(Mid(MaxWeeks, 1, Len(MaxWeeks) - 1))
                        Else
                            MinDays = Val(MinWeeks) * 7
                            MaxDays = Val(MaxWeeks) * 7
                        End If

                        ' The supplier is found by PrefSupp2 when that filter was given, otherwise
                        ' by PrefSupp. Positive MinStk and MaxStk (in weeks) replace the settings.
                        ' Positive MinSea and MaxSea take over for sea products when Info has
                        ' AirSea set. A positive Averaging replaces the averaging months.
                        If fnTrue(getO(Options, 1, "UsePrefSuppSettings")) Then
                            If Trim(getO(Options, 1, "PrefSupp2")) > "" _
                                    Then rs4.Seek("=", rs.Fields("PrefSupp2").Value & "") _
                            Else rs4.Seek("=", rs.Fields("PrefSupp").Value & "")

                            If Not rs4.NoMatch Then
                                If Val(rs4.Fields("MinStk").Value & "") > 0 Then MinDays = (Val(rs4.Fields("MinStk").Value & "")) * 7
                                If Val(rs4.Fields("MaxStk").Value & "") > 0 Then MaxDays = (Val(rs4.Fields("MaxStk").Value & "")) * 7
                                If rs1.Fields("AirSea").Value = True And rs.Fields("Sea").Value = True Then
                                    If Val(rs4.Fields("MinSea").Value & "") > 0 Then MinDays = (Val(rs4.Fields("MinSea").Value & "")) * 7
                                    If Val(rs4.Fields("MaxSea").Value & "") > 0 Then MaxDays = (Val(rs4.Fields("MaxSea").Value & "")) * 7
                                End If
                                If Val(rs4.Fields("Averaging").Value & "") > 0 Then AveMonths = Val(rs4.Fields("Averaging").Value & "")
                            End If
                        End If

                        ' A zero averaging period becomes 24, and anything above 24 is capped,
                        ' because the loop reads at most 24 months. Zero day counts default to 28.
                        ' IncMTDSales removes one month because the current month-to-date sales
                        ' stand in for it.
                        If AveMonths = 0 Then AveMonths = 24
                        If AveMonths > 24 Then AveMonths = 24
                        If MinDays = 0 Then MinDays = 28
                        If MaxDays = 0 Then MaxDays = 28
                        If IncMTDSales Then AveMonths = AveMonths - 1


                        'Now work out the MTD values
                        Dim CurrentDate As Date = rs1.Fields("PbsDate").Value
                        Dim i As Integer
                        ' The window ends at the month before PbsDate. For a PbsDate in March
                        ' 2024, SOHMonth is 2 and SOHYear 2024, and Eodm/EodY start at 2/2022. The
                        ' first increment gives 3/2022, so the 24 passes cover March 2022 to
                        ' February 2024. A January date wraps to December of the previous year.
                        Dim SOHMonth As Integer = Month(CurrentDate) - 1
                        Dim SOHYear As Integer = Year(CurrentDate)
                        If SOHMonth = 0 Then SOHMonth = 12 : SOHYear = SOHYear - 1
                        Dim EodY, Eodm As Integer
                        Eodm = SOHMonth  'start 24 months before this date
                        EodY = SOHYear - 2
                        Dim totSOH As Double = 0
                        Dim ValCnt As Integer = 0
                        Dim MaxSOHVal As Double = 0
                        Dim MinSOHVal As Double = 0

                        'Start At Current Month and Count Up to Current Month
                        'but not so that calculated months are greater than averaging months
                        For i = 1 To 24
                            Eodm = Eodm + 1
                            If Eodm > 12 Then Eodm = 1 : EodY = EodY + 1
                            ' This counts how many months the examined month lies before the last
                            ' full month: 0 for February 2024 and 23 for March 2022 in that
                            ' example. With AveMonths 12, only 0 to 11 qualify, which is March
                            ' 2023 to February 2024.
                            If ((CInt(SOHYear) * 12 + CInt(SOHMonth)) - ((EodY * 12) + Eodm)) < AveMonths Then
                                If Trim(Area) = "" Then
                                    rs2.Seek("=", rs.Fields("Part").Value, EodY, Eodm)
                                Else
                                    rs2.Seek("=", rs.Fields("Part").Value, Area, EodY, Eodm)
                                End If
                                ' Months with no history row add nothing to ValCnt or the total,
                                ' but the divisor below still uses AveMonths, so such months count
                                ' as zero.
                                If Not rs2.NoMatch Then
                                    ValCnt = ValCnt + 1
                                    ' Which quantities are stored and totalled depends on the
                                    ' SalesUsage, SalesOnly and UsageOnly options, each tested
                                    ' independently.
                                    If fnTrue(getO(Options, 1, "SalesUsage")) Then
                                        SOHQty(ValCnt) = Val(rs2.Fields("SalesQty").Value & "") + Val(rs2.Fields("UsageQty").Value & "")
                                        totSOH = totSOH + Val(rs2.Fields("SalesQty").Value & "") + Val(rs2.Fields("UsageQty").Value & "")
                                    End If
                                    If fnTrue(getO(Options, 1, "SalesOnly")) Then
                                        SOHQty(ValCnt) = Val(rs2.Fields("SalesQty").Value & "")
                                        totSOH = totSOH + Val(rs2.Fields("SalesQty").Value & "")
                                    End If
                                    If fnTrue(getO(Options, 1, "UsageOnly")) Then
                                        SOHQty(ValCnt) = Val(rs2.Fields("UsageQty").Value & "")
                                        totSOH = totSOH + Val(rs2.Fields("UsageQty").Value & "")
                                    End If
                                    ' ValCnt = 1 seeds both the running maximum and the running
                                    ' minimum with the first month found.
                                    If SOHQty(ValCnt) > MaxSOHVal Or ValCnt = 1 Then MaxSOHVal = SOHQty(ValCnt)
                                    If SOHQty(ValCnt) < MinSOHVal Or ValCnt = 1 Then MinSOHVal = SOHQty(ValCnt)
                                End If
                            End If
                        Next


                        ' Smoothing removes the highest and lowest months and two months from the
                        ' divisor. For example, months 10, 2, 5 and 7 with AveMonths 4 give (24 -
                        ' 10 - 2) spread over 2 months.
                        If fnTrue(getO(Options, 1, "SmoothAverage")) And AveMonths > 3 Then
                            totSOH = totSOH - MaxSOHVal - MinSOHVal
                            AveMonths = AveMonths - 2
                        End If

                        If Area = "" Then
                            EditRec(rs)

                            ' With MTD sales the days elapsed this month join the divisor, capped
                            ' at DaysInMonth. For example, 11 months, day 10 and 28-day months
                            ' give 11*28+10 = 318 days. Then 318 units over 318 days with MinDays
                            ' 14 give a minimum of 14.
                            If IncMTDSales Then
                                Dim SOHDay = Day(CurrentDate)
                                If SOHDay > DaysInMonth Then SOHDay = CInt(DaysInMonth)
                                totSOH = totSOH + Val(rs.Fields("SalQtyMtd").Value & "")
                                AveSOH = totSOH / ((AveMonths * DaysInMonth) + SOHDay)
                            Else
                                AveSOH = totSOH / ((AveMonths * DaysInMonth))
                            End If
                            ' Ceiling always rounds up (2.1 gives 3). Math.Round uses .NET's
                            ' default round-half-to-even, so 2.5 gives 2 and 3.5 gives 4.
                            If RoundLevels Then
                                rs.Fields("MinLvlQty").Value = Math.Ceiling(AveSOH * MinDays)
                                rs.Fields("MaxLvlQty").Value = Math.Ceiling(AveSOH * MaxDays)
                            Else
                                rs.Fields("MinLvlQty").Value = Math.Round(AveSOH * MinDays)
                                rs.Fields("MaxLvlQty").Value = Math.Round(AveSOH * MaxDays)
                            End If

                            ' LowestMin and LowestMax act as floors applied after rounding.
                            If rs.Fields("MinlvlQty").Value < Val(getO(Options, 1, "LowestMin")) Then
                                rs.Fields("MinlvlQty").Value = Val(getO(Options, 1, "LowestMin"))
                            End If
                            If rs.Fields("MaxlvlQty").Value < Val(getO(Options, 1, "LowestMax")) Then
                                rs.Fields("MaxlvlQty").Value = Val(getO(Options, 1, "LowestMax"))
                            End If
                            ' A level that came out below 1 is raised to 1 when DefaultMinSalesQty
                            ' is positive and the highest month in the window exceeded it.
                            If rs.Fields("MinLvlQty").Value < 1 And Val(getO(Options, 1, "DefaultMinSalesQty")) > 0 And MaxSOHVal > Val(getO(Options, 1, "DefaultMinSalesQty")) Then rs.Fields("MinLvlQty").Value = 1
                            If rs.Fields("MaxLvlQty").Value < 1 And Val(getO(Options, 1, "DefaultMinSalesQty")) > 0 And MaxSOHVal > Val(getO(Options, 1, "DefaultMinSalesQty")) Then rs.Fields("MaxlvlQty").Value = 1

                            ' ProfileKey is cut to the CodeField column size before it is stored.
                            If ProfileKey > "" Then rs.Fields("CodeField").Value = Mid$(ProfileKey, 1, rs.Fields("CodeField").Size)

                            UpdateRec(rs)
                        Else
                            ' If the part has no row for this area, one is added with Part and
                            ' Area filled in before its levels are set.
                            rs3.Seek("=", rs.Fields("Part").Value & "", Area)
                            If Not rs3.NoMatch Then
                                EditRec(rs3)
                            Else
                                AddNewRec(rs3)
                                rs3.Fields("Part").Value = rs.Fields("Part").Value & ""
                                rs3.Fields("Area").Value = Area
                            End If

                            'Add the MTD sales here
                            If IncMTDSales Then
                                Dim SOHDay = Day(CurrentDate)
                                If SOHDay > DaysInMonth Then SOHDay = CInt(DaysInMonth)
                                totSOH = totSOH + Val(rs3.Fields("SalQtyMtd").Value & "")
                                AveSOH = totSOH / ((AveMonths * DaysInMonth) + SOHDay)
                            Else
                                AveSOH = totSOH / ((AveMonths * DaysInMonth))
                            End If
                            If RoundLevels Then
                                rs3.Fields("MinLvlQty").Value = Math.Ceiling(AveSOH * MinDays)
                                rs3.Fields("MaxLvlQty").Value = Math.Ceiling(AveSOH * MaxDays)
                            Else
                                rs3.Fields("MinLvlQty").Value = Math.Round(AveSOH * MinDays)
                                rs3.Fields("MaxLvlQty").Value = Math.Round(AveSOH * MaxDays)
                            End If
                            If rs3.Fields("MinlvlQty").Value < Val(getO(Options, 1, "LowestMin")) Then
                                rs3.Fields("MinlvlQty").Value = Val(getO(Options, 1, "LowestMin"))
                            End If
                            If rs3.Fields("MaxlvlQty").Value < Val(getO(Options, 1, "LowestMax")) Then
                                rs3.Fields("MaxlvlQty").Value = Val(getO(Options, 1, "LowestMax"))
                            End If
                            If rs3.Fields("MinLvlQty").Value < 1 And Val(getO(Options, 1, "DefaultMinSalesQty")) > 0 And MaxSOHVal > Val(getO(Options, 1, "DefaultMinSalesQty")) Then rs3.Fields("MinLvlQty").Value = 1
                            If rs3.Fields("MaxLvlQty").Value < 1 And Val(getO(Options, 1, "DefaultMinSalesQty")) > 0 And MaxSOHVal > Val(getO(Options, 1, "DefaultMinSalesQty")) Then rs3.Fields("MaxlvlQty").Value = 1
                            UpdateRec(rs3)

                            ' In the area branch the Product row is edited only to stamp
                            ' ProfileKey.
                            If ProfileKey > "" Then
                                EditRec(rs)
                                rs.Fields("CodeField").Value = Mid$(ProfileKey, 1, rs.Fields("CodeField").Size)
                                UpdateRec(rs)
                            End If

                        End If

                    End If
                    rs.MoveNext()

                Loop
            End If
            rs1.Close()
            rs3.Close()
            rs4.Close()
            rs2.Close()
            rs.Close()

            ' The posting UID in BusInfo is incremented once per completed run and becomes the
            ' unique id of the log entry.
            Dim nextUID As Double = 0
            Dim rsUID As Microsoft.Office.Interop.Access.Dao.Recordset = dbs.OpenRecordset("Select LastPostingUID from BusInfo")
            EditRec(rsUID)
            rsUID.Fields("LastPostingUID").Value = Val(rsUID.Fields("LastPostingUID").Value & "") + 1
            nextUID = rsUID.Fields("LastPostingUID").Value
            UpdateRec(rsUID)
            rsUID.Close()

            dbs.Close()

            If Not processingPBSPostLog Then
                ' The entry holds a timestamp, then "FNX", then the UID right-aligned in 10
                ' characters, then "FX" padded to 10, then the call's parameters as a query
                ' string. CR and LF are stripped so the entry stays on one line.
                Dim stringUniqueID As String = RSet(Str(nextUID), 10)
                Dim stringFunction As String = LSet("FX", 10)
                Dim stringData As String = "f=generateminmaxlevelsdx&strOptions=" & strOptions & "&wharea=" & WHArea & "&dblocation=" & DBLocation & "&maxrecords=" & CStr(MaxRecords) & "&frompart=" & FromPart
                Dim stringSavedValues As String = DateTime.Now.ToString("dd/MM/yyyy HH:mm") & " FNX " & stringUniqueID & " " & stringFunction & " " & stringData.Replace(vbCr, "").Replace(vbLf, "")
                updatePBSPostLog(DBLocation, stringSavedValues)

            End If

            If MaxRecords = 0 Then Retval = "Success"
            Return Retval

        Catch ex As Exception

            ' The error is logged and the database closed. The message is returned with the same
            ' "!" prefix that callers test for lock errors.
            PBS.LogError(Me.GetType().Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message)
            closeDB(dbs)
            Return "!" & ex.Message

        End Try

    End Function

End Class
