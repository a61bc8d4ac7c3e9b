' Runs two batch jobs against the PBS.Mdb Access database through DAO: one sets each product's
' movement category from its monthly history, the other adds loyalty points to customers for sales
' in a date range. Both first check the lock status and stop on a "!" result. They then decode the
' escaped option string into myOpts, normalise DBLocation into a folder ending in "\", open the
' database and walk the selected records. Afterwards each increments BusInfo.LastPostingUID and,
' unless processingPBSPostLog is set, writes a log line with the call's parameters through
' updatePBSPostLog. When MaxRecords is reached, the key where work stopped is returned so a later
' call can resume from it through FromPart or FromUID. Otherwise the result is "Success"
' (MaxRecords 0), and errors return "!" and the message.
Option Compare Binary
Option Explicit On
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.ComponentModel
Imports GemBox.Spreadsheet
Imports System.Math
Imports System.Reflection


Partial Public Class JalneRio
    Inherits System.Web.Services.WebService

    ''' <summary>
    ''' Gives every selected product the category E, D, C, B or A by comparing its average monthly
    ''' movement over the last AvePeriod months with the CatD..CatA thresholds. With ActiveMonths
    ''' set, the category is instead the count of months that had any movement.
    ''' </summary>
    Private Function generateproductcategoriesdx(ByVal strOptions As String,
                                                ByVal WHArea As String,
                                                ByVal DBLocation As String,
                                                Optional ByVal MaxRecords As Integer = 0,
                                                Optional ByVal FromPart As String = "") As String
        '**********************************************************************
        '* Name: generateproductcategoriesdx
        '*
        '* Description: Updates the product categories (A..E) from the
        '*              average monthly movement
        '*
        '* Options:
        '*    CatA..D
        '* In    : Strings
        '* Out   : String
        '*
        '**********************************************************************

        generateproductcategoriesdx = ""
        Dim rsInfo As Microsoft.Office.Interop.Access.Dao.Recordset
        Dim rsTrans As Microsoft.Office.Interop.Access.Dao.Recordset
        Dim rsProduct As Microsoft.Office.Interop.Access.Dao.Recordset
        ' Holds one value per month found for the current part. At most 24 months are read per
        ' part, so indexes 1 to 24 fit.
        Dim Average(25) As Double
        Dim PBSDB As Microsoft.Office.Interop.Access.Dao.Database = Nothing

        Try


            Dim u, w, Period As Integer
            Dim AveTotUnits As Double
            Dim rsStockTrans As Microsoft.Office.Interop.Access.Dao.Recordset
            Dim AveRev, AveCost, AveUnits As Double
            Dim TotUnits, TotCatA As Integer
            Dim MinCustSold, TotCatB, TotCatC, TotCatD As Double
            Dim ActiveCusts As Integer
            Dim Parts As Integer
            Dim FromDate, CsgnArea As String
            Dim ActiveMonths, ConsidePotential, SalesOnly, UsageOnly, SalesUsage, GenUsingQty, GenUsingValue, SmoothAverage As Boolean
            Dim x, m, y, MaxVal, MinVal As Integer
            Dim myOpts() As String
            Dim toDate As DateTime
            Dim packingFactor As Double
            Dim DX, Processed, SalesChanged, UsageChanged As Boolean
            Dim FileName, FileRef, DxContent, SuppCode, chrSom As String
            Dim ln, SOH, OnOrder, strLockStatus As String
            Dim gotLock As Boolean
            Dim chrFF, chrSs, chrRS As String

            ' A lock status starting with "!" is returned unchanged before anything is opened.
            strLockStatus = getLockStatus(DBLocation, "READ", "")
            If Mid(strLockStatus, 1, 1) = "!" Then
                generateproductcategoriesdx = strLockStatus
                Exit Function
            End If

            chrSs = Chr(149)
            chrFF = Chr(151)
            chrRS = Chr(155)
            ' Replaces the three escape pairs with single characters, and the character from "~|"
            ' then separates the options, so "a~|b" splits into "a" and "b".
            strOptions = strOptions.Replace("~~", chrSs)
            strOptions = strOptions.Replace("~_", chrFF)
            strOptions = strOptions.Replace("~|", chrRS)
            myOpts = strOptions.Split(CChar(chrRS))

            ' Normalises the database folder: "." becomes the application base directory, and
            ' "./data/x" becomes that directory plus "data\x". A bare name without "\" or "." gets
            ' a leading "\" (so "abc" becomes "\abc\"), a dotted name has its dots turned into
            ' "\", and an empty value falls back to c:\pbsvb. A trailing "\" is always ensured.
            If DBLocation = "." Then
                DBLocation = AppDomain.CurrentDomain.BaseDirectory
            End If
            If Left(DBLocation, 2) = "./" Then
                DBLocation = AppDomain.CurrentDomain.BaseDirectory + Mid(DBLocation, 3, Len(DBLocation) - 2)
                DBLocation = DBLocation.Replace("/", "\")
            End If

            If DBLocation <> "" And InStr(DBLocation, "\") = 0 Then
                If InStr(DBLocation, ".") = 0 Then DBLocation = "\" & DBLocation
                DBLocation = DBLocation.Replace(".", "\")
            End If
            If DBLocation = "" Then DBLocation = "c:\pbsvb"

            If Right(DBLocation, 1) <> "\" Then DBLocation = DBLocation & "\"

            Dim CatA, CatB, CatC, CatD As Double
            Dim SmoothPeriods, SmoothAvePeriod As Integer

            ' Each threshold text is converted to Double on assignment, so an empty or non-numeric
            ' CatA..CatD option throws, and the Catch turns that into a "!" result.
            CatA = Trim(PBS.getO(myOpts, 1, "CatA"))
            CatB = Trim(PBS.getO(myOpts, 1, "CatB"))
            CatC = Trim(PBS.getO(myOpts, 1, "CatC"))
            CatD = Trim(PBS.getO(myOpts, 1, "CatD"))
            SmoothAverage = PBS.fnTrue(PBS.getO(myOpts, 1, "SmoothAverage"))
            ActiveMonths = PBS.fnTrue(PBS.getO(myOpts, 1, "ActiveMonths"))
            SalesOnly = PBS.fnTrue(PBS.getO(myOpts, 1, "SalesOnly"))
            UsageOnly = PBS.fnTrue(PBS.getO(myOpts, 1, "UsageOnly"))
            SalesUsage = PBS.fnTrue(PBS.getO(myOpts, 1, "SalesUsage"))
            GenUsingQty = PBS.fnTrue(PBS.getO(myOpts, 1, "GenUsingQty"))
            GenUsingValue = PBS.fnTrue(PBS.getO(myOpts, 1, "GenUsingValue"))
            SmoothAvePeriod = Val(PBS.getO(myOpts, 1, "AvePeriod"))
            ' A missing, zero or negative AvePeriod falls back to 6 months.
            If SmoothAvePeriod < 1 Then SmoothAvePeriod = 6

            CsgnArea = Trim(PBS.getO(myOpts, 1, "CsgnArea"))
            PBSDB = DBEngine.OpenDatabase(DBLocation & "\PBS.Mdb", False, False, ";pwd=" & dbPwd)
            rsInfo = PBSDB.OpenRecordset("Info")
            ' The consignment area falls back to WHArea. With no area, history comes from
            ' Prodgrph, sought by part, year and month. Otherwise it comes from Csgngrph, sought
            ' by part, area, year and month, so the index named Part must have its key columns in
            ' those orders.
            If CsgnArea = "" Then CsgnArea = WHArea
            If CsgnArea = "" Then
                rsProduct = PBSDB.OpenRecordset("Prodgrph")
            Else
                rsProduct = PBSDB.OpenRecordset("Csgngrph")
            End If

            rsProduct.Index = "Part"

            ' PbsDate in Info fixes the end of the history window for every part.
            toDate = rsInfo.Fields("PbsDate").Value
            Dim selstr As String = ""
            ' Optional filters are ANDed on with single quotes doubled. Ordering by Part lets a
            ' call resume from the part returned by an earlier, limited run.
            selstr = "Select * from Product where "
            If FromPart > "" Then
                selstr &= "Part >='" & FromPart.Replace("'", "''") & "'"
            Else
                selstr &= "Part >= '.'"
            End If
            If Trim(PBS.getO(myOpts, 1, "GrpCode")) > "" Then
                selstr &= " and GrpCode = '" & Trim(PBS.getO(myOpts, 1, "GrpCode")).Replace("'", "''") & "'"
            End If
            If Trim(PBS.getO(myOpts, 1, "SubGroup")) > "" Then
                selstr &= " and SubGroup = '" & Trim(PBS.getO(myOpts, 1, "SubGroup")).Replace("'", "''") & "'"
            End If
            If Trim(PBS.getO(myOpts, 1, "PrefSupp")) > "" Then
                selstr &= " and PrefSupp = '" & Trim(PBS.getO(myOpts, 1, "PrefSupp")).Replace("'", "''") & "'"
            End If
            If Trim(PBS.getO(myOpts, 1, "Location")) > "" Then
                selstr &= " and Location = '" & Trim(PBS.getO(myOpts, 1, "Location")).Replace("'", "''") & "'"
            End If
            selstr &= " Order by Part"
            selstr = PBS.setDBOpenString(selstr, DBLocation)
            rsTrans = PBSDB.OpenRecordset(selstr)
            AveTotUnits = 0
            m = 0
            Dim errMess As String
            errMess = ""

            If rsTrans.RecordCount > 0 Then
                ' Moving to the last record and back fully populates the DAO recordset before the
                ' walk.
                rsTrans.MoveLast()
                rsTrans.MoveFirst()
                Do While rsTrans.EOF = False
                    m = m + 1
                    ' Stops before touching the part that exceeds MaxRecords and returns its code.
                    ' Because the FromPart filter uses ">=", passing that code back restarts with
                    ' this unprocessed part. For example, MaxRecords 100 updates 100 parts and
                    ' returns the 101st.
                    If MaxRecords > 0 And m > MaxRecords Then
                        errMess = Trim(rsTrans.Fields("Part").Value & "")
                        Exit Do
                    End If
                    If Trim(rsTrans.Fields("Part").Value & "") = "GD207-C" Then
                        SuppCode = ""
                    End If

                    ' Walks 24 months ending in the month after PbsDate and looks up only those
                    ' within AvePeriod months of it. For PbsDate in June 2024 with AvePeriod 6,
                    ' the months run from August 2022 to July 2024, and the index difference test
                    ' keeps January to July 2024 (differences 6 down to 0).
                    y = Month(toDate) + 1
                    x = Year(toDate)
                    Period = y
                    SmoothPeriods = x - 2
                    Parts = 0

                    TotUnits = 0

                    MinVal = 0
                    MaxVal = 0
                    TotCatA = 0

                    For u = 1 To 24
                        Period = Period + 1
                        If Period > 12 Then
                            Period = 1
                            SmoothPeriods = SmoothPeriods + 1
                        End If
                        If ((x * 12 + y) - (SmoothPeriods * 12 + Period)) <= SmoothAvePeriod Then
                            If CsgnArea = "" Then
                                rsProduct.Seek("=", rsTrans.Fields("Part").Value, SmoothPeriods, Period)
                            Else
                                rsProduct.Seek("=", rsTrans.Fields("Part").Value, CsgnArea, SmoothPeriods, Period)
                            End If

                            ' Each month found adds its quantity or value, per the SalesUsage,
                            ' SalesOnly and UsageOnly flags, to TotUnits and stores it in Average.
                            ' Because TotUnits is an Integer, each running sum is rounded on
                            ' assignment, so 2 plus 1.5 stores 4.
                            If rsProduct.NoMatch = False Then
                                Parts = Parts + 1
                                If GenUsingQty Then
                                    If SalesUsage = True Then
                                        Average(Parts) = Val(rsProduct.Fields("SalesQty").Value & "") + Val(rsProduct.Fields("UsageQty").Value & "")
                                        TotUnits = TotUnits + Val(rsProduct.Fields("SalesQty").Value & "") + Val(rsProduct.Fields("UsageQty").Value & "")
                                    End If
                                    If SalesOnly = True Then
                                        Average(Parts) = Val(rsProduct.Fields("SalesQty").Value & "")
                                        TotUnits += Val(rsProduct.Fields("SalesQty").Value & "")
                                    End If
                                    If UsageOnly = True Then
                                        Average(Parts) = Val(rsProduct.Fields("UsageQty").Value & "")
                                        TotUnits += Val(rsProduct.Fields("UsageQty").Value & "")
                                    End If
                                    'See if we need to calc number of months movement
                                    If Val(rsProduct.Fields("SalesQty").Value & "") + Val(rsProduct.Fields("UsageQty").Value & "") > 0 Then
                                        TotCatA = TotCatA + 1
                                    End If

                                    ' The first month found seeds both the highest and the lowest
                                    ' monthly value, and later months widen them.
                                    If Average(Parts) > MaxVal Or Parts = 1 Then MaxVal = CInt(Average(Parts))
                                    If Average(Parts) < MinVal Or Parts = 1 Then MinVal = CInt(Average(Parts))
                                End If
                                If GenUsingValue Then
                                    If SalesUsage = True Then
                                        Average(Parts) = Val(rsProduct.Fields("SalesVal").Value & "") + Val(rsProduct.Fields("UsageVal").Value & "")
                                        TotUnits = TotUnits + Val(rsProduct.Fields("SalesVal").Value & "") + Val(rsProduct.Fields("UsageVal").Value & "")
                                    End If
                                    If SalesOnly = True Then
                                        Average(Parts) = Val(rsProduct.Fields("SalesVal").Value & "")
                                        TotUnits += Val(rsProduct.Fields("SalesVal").Value & "")
                                    End If
                                    If UsageOnly = True Then
                                        Average(Parts) = Val(rsProduct.Fields("UsageVal").Value & "")
                                        TotUnits += Val(rsProduct.Fields("UsageVal").Value & "")
                                    End If
                                    If Val(rsProduct.Fields("SalesVal").Value & "") + Val(rsProduct.Fields("UsageVal").Value & "") > 0 Then
                                        TotCatA = TotCatA + 1
                                    End If
                                    If Average(Parts) > MaxVal Or Parts = 1 Then MaxVal = CInt(Average(Parts))
                                    If Average(Parts) < MinVal Or Parts = 1 Then MinVal = CInt(Average(Parts))
                                End If


                            End If
                        End If
                    Next
                    ' The total is divided by AvePeriod, not by the number of months found, so
                    ' missing months count as zero; 60 units over 6 months gives 10.
                    AveTotUnits = (TotUnits / SmoothAvePeriod)
                    ' Smoothing drops the highest and lowest month: 60 units with a high of 20 and
                    ' a low of 2 gives 38 over 4 months, or 9.5.
                    If SmoothAverage = True And SmoothAvePeriod > 3 Then
                        TotUnits = TotUnits - MaxVal - MinVal
                        AveTotUnits = TotUnits / (SmoothAvePeriod - 2)
                    End If
                    EditRec(rsTrans)
                    ' The thresholds are tested from D up to A, so the highest one met wins. With
                    ' CatA 50, CatB 20, CatC 10 and CatD 5, an average of 9.5 gives "D".
                    rsTrans.Fields("Category").Value = "E"
                    If AveTotUnits >= Val(CatD) Then rsTrans.Fields("Category").Value = "D"
                    If AveTotUnits >= Val(CatC) Then rsTrans.Fields("Category").Value = "C"
                    If AveTotUnits >= Val(CatB) Then rsTrans.Fields("Category").Value = "B"
                    If AveTotUnits >= Val(CatA) Then rsTrans.Fields("Category").Value = "A"
                    If ActiveMonths = True Then rsTrans.Fields("Category").Value = TotCatA
                    UpdateRec(rsTrans)
                    rsTrans.MoveNext()
                Loop
            End If
            rsInfo.Close()
            rsProduct.Close()
            rsTrans.Close()
            Dim LastPostingUID As Double = 0
            ' Increments BusInfo.LastPostingUID once per run, and the new value becomes the
            ' sequence number in the post log line.
            rsInfo = PBSDB.OpenRecordset("Select LastPostingUID from BusInfo")
            EditRec(rsInfo)
            rsInfo.Fields("LastPostingUID").Value = Val(rsInfo.Fields("LastPostingUID").Value & "") + 1
            LastPostingUID = rsInfo.Fields("LastPostingUID").Value
            UpdateRec(rsInfo)

            rsInfo.Close()
            PBSDB.Close()
            If processingPBSPostLog = False Then
                Dim pblFileRef As String
                Dim pblFileName As String
                Dim pblContent As String
                Dim lBaseVal As String
                Dim sQty As Double
                Dim sVal As Double
                Dim gpVal As Double
                Dim cost As Double
                Dim tStarted As Double
                Dim tn As Double
                Dim ud As String
                Dim uc As String
                Dim PBSPostSeq As String
                PBSPostSeq = RSet(Str(LastPostingUID), 10)

                ud = LSet("FX", 10)

                ' The logged options are the decoded form, with the escape pairs already replaced,
                ' and DBLocation is the normalised path.
                pblContent = "f=generateproductcategoriesdx&" &
                        "strOptions=" & strOptions & "&" &
                        "wharea=" & WHArea & "&" &
                        "dblocation=" & DBLocation & "&" &
                        "maxrecords=" & MaxRecords & "&" &
                        "frompart=" & FromPart

                ' The line holds the current time, " FNX ", the sequence right-aligned in 10
                ' characters, "FX" padded to 10, and the parameters with CR and LF removed.
                uc = Now.ToString("dd/MM/yyyy HH:mm") & " FNX " & PBSPostSeq & " " & ud & " " & pblContent.Replace(vbCr, "").Replace(vbLf, "")
                updatePBSPostLog(DBLocation, uc)

            End If

            ' When MaxRecords is set but never reached, the result stays an empty string.
            If MaxRecords = 0 Then errMess = "Success"
            generateproductcategoriesdx = errMess


        Catch ex As Exception
            PBS.LogError(Me.GetType().Name & " : " & MethodBase.GetCurrentMethod().Name, ex.Message)
            generateproductcategoriesdx = "!" & ex.Message
            closeDB(PBSDB)
        End Try
    End Function

    ''' <summary>
    ''' Adds reward points for each qualifying sale in the date range to customers whose Rewards
    ''' flag is set, then records the run the same way as the category job.
    ''' </summary>
    Private Function generateCustomerRewardsDX(ByVal strOptions As String,
                                                ByVal DBLocation As String,
                                                Optional ByVal MaxRecords As Integer = 0,
                                                Optional ByVal FromUID As String = "") As String
        '**********************************************************************
        '* Name: generateCustomerRewardsdx
        '*
        '* Description: Adds reward points to the customers for the sales
        '*              in a date range
        '*
        '* Options:
        '*    fromDate, toDate
        '* In    : Strings
        '* Out   : String
        '*
        '**********************************************************************

        generateCustomerRewardsDX = ""
        Dim rsCustomer As Microsoft.Office.Interop.Access.Dao.Recordset
        Dim rsTrans As Microsoft.Office.Interop.Access.Dao.Recordset
        Dim rsInfo As Microsoft.Office.Interop.Access.Dao.Recordset
        Dim PBSDB As Microsoft.Office.Interop.Access.Dao.Database = Nothing

        Try


            Dim ActivatedPBO As Boolean
            Dim rsStockTrans As Microsoft.Office.Interop.Access.Dao.Recordset
            Dim Parts, FromDate As String
            Dim myOpts() As String
            Dim PBSDate As DateTime
            Dim packingFactor As Double
            Dim CustCode As String
            Dim PointsPerDollar As Long
            Dim DX, Processed, SalesChanged, UsageChanged As Boolean
            Dim FileName, FileRef, DxContent, SuppCode, chrSom As String
            Dim ln, SOH, OnOrder, strLockStatus, ToDate As String
            Dim j As Integer
            Dim gotLock As Boolean
            Dim chrFF, chrSs, chrRS As String

            strLockStatus = getLockStatus(DBLocation, "READ", "")
            If Mid(strLockStatus, 1, 1) = "!" Then
                generateCustomerRewardsDX = strLockStatus
                Exit Function
            End If

            chrSs = Chr(149)
            chrFF = Chr(151)
            chrRS = Chr(155)
            strOptions = strOptions.Replace("~~", chrSs)
            strOptions = strOptions.Replace("~_", chrFF)
            strOptions = strOptions.Replace("~|", chrRS)
            myOpts = strOptions.Split(CChar(chrRS))

            If DBLocation = "." Then
                DBLocation = AppDomain.CurrentDomain.BaseDirectory
            End If
            If Left(DBLocation, 2) = "./" Then
                DBLocation = AppDomain.CurrentDomain.BaseDirectory + Mid(DBLocation, 3, Len(DBLocation) - 2)
                DBLocation = DBLocation.Replace("/", "\")
            End If

            If DBLocation <> "" And InStr(DBLocation, "\") = 0 Then
                If InStr(DBLocation, ".") = 0 Then DBLocation = "\" & DBLocation
                DBLocation = DBLocation.Replace(".", "\")
            End If
            If DBLocation = "" Then DBLocation = "c:\pbsvb"

            If Right(DBLocation, 1) <> "\" Then DBLocation = DBLocation & "\"
            FromDate = Trim(PBS.getO(myOpts, 1, "fromDate"))
            ToDate = Trim(PBS.getO(myOpts, 1, "toDate"))

            ' Valid dates are rewritten with a month name for the Jet date literals below, and
            ' invalid ones are passed through as typed.
            If IsDate(FromDate) Then FromDate = Format(CDate(FromDate), "dd/MMM/yyyy")
            If IsDate(ToDate) Then ToDate = Format(CDate(ToDate), "dd/MMM/yyyy")
            PBSDB = DBEngine.OpenDatabase(DBLocation & "\PBS.Mdb", False, False, ";pwd=" & dbPwd)
            ' Reads the settings from the first row that this unconditioned join of three tables
            ' returns.
            rsInfo = PBSDB.OpenRecordset("Select PbsDate,Activated999,RewardPointsperDollar from Info,PbsInfo,Businfo")
            ActivatedPBO = rsInfo.Fields("Activated999").Value

            PBSDate = rsInfo.Fields("PbsDate").Value
            PointsPerDollar = Val(rsInfo.Fields("RewardPointsperDollar").Value & "")
            rsInfo.Close()

            Dim selstr As String
            ' Selects sales whose ID starts with "IE" and whose EnteredFrom is not "BCI", within
            ' the due-date range and in UID order. When Activated999 is true, every "PBS." in the
            ' query is switched to "PBO.".
            selstr = "Select UID, CustCode,SubTotal from PBS.pbstrans where ID like 'IE*' and EnteredFrom <> 'BCI' and "
            selstr &= "duedate >=#" & FromDate.Replace("#", "") & "# and duedate <= #" & ToDate.Replace("#", "") & "# "
            If Val(FromUID) > 0 Then
                ' Resumes strictly after FromUID; a zero or non-numeric value leaves the filter
                ' off.
                selstr &= "and uid >" & Str(Val(FromUID))
            End If
            selstr &= " order by uid"
            If ActivatedPBO = True Then
                selstr = selstr.Replace("PBS.", "PBO.")
            End If

            selstr = PBS.setDBOpenString(selstr, DBLocation)

            rsTrans = PBSDB.OpenRecordset(selstr)
            ' An empty range returns "!No Sales in range" before any customer is touched or the
            ' posting number is changed.
            If rsTrans.RecordCount = 0 Then
                generateCustomerRewardsDX = "!No Sales in range"
                rsTrans.Close()
                PBSDB.Close()
                Exit Function
            End If
            rsCustomer = PBSDB.OpenRecordset("Customer")
            rsCustomer.Index = "CustCode"

            Dim errMess As String
            Dim pointsForSale As Long
            Dim PBSPostSeq As String

            pointsForSale = 0
            errMess = ""
            j = 0
            If rsTrans.RecordCount > 0 Then
                rsTrans.MoveLast()
                rsTrans.MoveFirst()
                Do While rsTrans.EOF = False
                    ' A sale whose customer is missing or not flagged for rewards earns nothing,
                    ' but it still counts toward MaxRecords.
                    rsCustomer.Seek("=", rsTrans.Fields("CustCode").Value & "")

                    pointsForSale = 0
                    If rsCustomer.NoMatch = False Then
                        If rsCustomer.Fields("Rewards").Value = True Then
                            EditRec(rsCustomer)
                            ' pointsForSale is a Long, so SubTotal times the rate is rounded to a
                            ' whole number. A SubTotal of 12.30 at 1 point per dollar gives 12,
                            ' and a balance of 100 becomes Int(112.49), or 112.
                            pointsForSale = Val(rsTrans.Fields("SubTotal").Value & "") * PointsPerDollar
                            rsCustomer.Fields("LoyaltyPoints").Value = Int(Val(rsCustomer.Fields("LoyaltyPoints").Value & "") + pointsForSale + 0.49)
                            UpdateRec(rsCustomer)
                        End If
                    End If

                    j = j + 1
                    ' Counts the sale after processing it, and when MaxRecords is reached returns
                    ' its UID. The FromUID filter uses ">", so passing that UID back continues
                    ' with the next sale; for example, MaxRecords 50 processes 50 sales.
                    If MaxRecords > 0 And j >= MaxRecords Then
                        errMess = Str(rsTrans.Fields("UID").Value)
                        Exit Do
                    End If
                    rsTrans.MoveNext()
                Loop
            End If
            rsCustomer.Close()
            rsTrans.Close()
            Dim LastPostingUID As Double = 0
            ' Increments BusInfo.LastPostingUID exactly as the category job does.
            rsInfo = PBSDB.OpenRecordset("Select LastPostingUID from BusInfo")
            EditRec(rsInfo)
            rsInfo.Fields("LastPostingUID").Value = Val(rsInfo.Fields("LastPostingUID").Value & "") + 1
            LastPostingUID = rsInfo.Fields("LastPostingUID").Value
            UpdateRec(rsInfo)
            rsInfo.Close()
            PBSDB.Close()

            If processingPBSPostLog = False Then
                Dim pblFileRef As String
                Dim pblFileName As String
                Dim pblContent As String
                Dim lBaseVal As String
                Dim sQty As Double
                Dim sVal As Double
                Dim gpVal As Double
                Dim cost As Double
                Dim tStarted As Double
                Dim tn As Double
                Dim ud As String
                Dim uc As String
                PBSPostSeq = RSet(Str(LastPostingUID), 10)

                ud = LSet("FX", 10)

                pblContent = "f=generatecustomerrewardsdx&" &
                        "strOptions=" & strOptions & "&" &
                        "dblocation=" & DBLocation & "&" &
                        "maxrecords=" & MaxRecords & "&" &
                        "fromuid=" & FromUID

                ' The log line has the same layout as in the category job, with this function's
                ' parameters.
                uc = Now.ToString("dd/MM/yyyy HH:mm") & " FNX " & PBSPostSeq & " " & ud & " " & pblContent.Replace(vbCr, "").Replace(vbLf, "")
                updatePBSPostLog(DBLocation, uc)

            End If
            ' As in the category job, the result is "Success" only when MaxRecords is 0.
            If MaxRecords = 0 Then errMess = "Success"
            generateCustomerRewardsDX = errMess

        Catch ex As Exception
            PBS.LogError(Me.GetType().Name & " : " & MethodBase.GetCurrentMethod().Name, ex.Message)
            generateCustomerRewardsDX = "!" & ex.Message
            closeDB(PBSDB)
        End Try
    End Function


End Class
