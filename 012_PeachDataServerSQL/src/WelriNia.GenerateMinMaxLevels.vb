' Recalculates minimum and maximum stock levels from monthly sales history in the PBS Access
' database and writes them back, either onto Product rows or onto per-area consignment rows. The
' options string is parsed once; PBS.Mdb is opened in the resolved folder and the filtered
' products are selected. For each product not set manually, the code works out an averaging period
' and a min/max cover in days, which the preferred supplier can override. It then sums the
' qualifying months from the sales graph table, turns the sum into a daily rate and multiplies it
' by the cover. Lock or runtime failures come back as a string starting with "!".
Imports System.Reflection

Partial Public Class WelriNia

    ''' <summary>
    ''' Every option is read through getO with index 1, and these lookups repeat inside the product
    ''' loop, so each product sees the same option values.
    ''' </summary>
    Private Function GenerateMinMaxLevels(ByVal strOptions As String, ByVal WHArea As String, ByVal DBLocation As String) As String
        ' WE JUST NEED TO LOOK AT THE SALES DATABASE AND SEE WHAT IS SELLING
        Dim db0 As Microsoft.Office.Interop.Access.Dao.Database = Nothing
        Try
            Dim rsSalesHist As Microsoft.Office.Interop.Access.Dao.Recordset
            Dim rsSupplier As Microsoft.Office.Interop.Access.Dao.Recordset
            Dim rsSprod As Microsoft.Office.Interop.Access.Dao.Recordset
            Dim rsProdCsgn As Microsoft.Office.Interop.Access.Dao.Recordset
            Dim rsInfo As Microsoft.Office.Interop.Access.Dao.Recordset
            Dim strOut As String = ""
            Dim lngRecs As Double
            Dim sadj(25) As Double
            Dim strSQL As String = ""
            Dim strthisArea As String

            ' The lock check runs before anything is opened, and a status starting with "!" is
            ' passed straight back, the same error form the Catch block returns.
            Dim strStatus As String = getLockStatus(DBLocation, "READ", "")
            If Mid(strStatus, 1, 1) = "!" Then
                Return (strStatus)
            End If

            Dim mB153 As String = Chr(149)
            Dim mB151 As String = Chr(151)
            Dim mB155 As String = Chr(155)

            ' The replacements run in this order, so "~~" is consumed first: "~~|" becomes
            ' Chr(149) followed by "|" rather than "~" followed by a separator. Only the Chr(155)
            ' made from "~|" splits entries.
            strOptions = strOptions.Replace("~~", mB153)
            strOptions = strOptions.Replace("~_", mB151)
            strOptions = strOptions.Replace("~|", mB155)
            Dim aryHold() As String = strOptions.Split(CChar(mB155))

            ' DBLocation is normalised to a folder ending in a backslash: "." becomes the
            ' application base directory, "./sub/dir" becomes the base directory plus "sub\dir", a
            ' bare name such as "data" becomes "\data", a dotted name such as "a.b" becomes "a\b",
            ' and an empty value falls back to c:\pbsvb.
            If DBLocation = "." Then
                DBLocation = AppDomain.CurrentDomain.BaseDirectory
            End If
            If Left(DBLocation, 2) = "./" Then
                DBLocation = AppDomain.CurrentDomain.BaseDirectory & Mid(DBLocation, 3, Len(DBLocation) - 2)
                DBLocation = DBLocation.Replace("/", "\")
            End If
            If DBLocation > "" And InStr(DBLocation, "\") = 0 Then
                If InStr(DBLocation, ".") = 0 Then
                    DBLocation = "\" & DBLocation
                End If
                DBLocation = DBLocation.Replace(".", "\")
            End If
            If DBLocation = "" Then DBLocation = "c:\pbsvb"
            If Right(DBLocation, 1) <> "\" Then
                DBLocation = DBLocation & "\"
            End If

            ' The database is opened neither exclusive nor read-only, which the edits made through
            ' the recordsets below need.
            db0 = DBEngine.OpenDatabase(DBLocation & "\PBS.Mdb", False, False, ";pwd=" & dbPwd)
            ' Info is only read at the record it is positioned on after opening: PbsDate gives the
            ' reference month and AirSea switches on the supplier sea values.
            rsInfo = db0.OpenRecordset("Info")
            rsProdCsgn = db0.OpenRecordset("ProdCsgn")
            ' A table-type recordset needs its Index set before Seek works, so ProdCsgn is
            ' searched by part and area and Supplier by supplier code.
            rsProdCsgn.Index = "Part"
            rsSupplier = db0.OpenRecordset("Supplier")
            rsSupplier.Index = "SuppCode"

            ' CsgnArea decides the whole run. When empty, history comes from Prodgrph and levels
            ' go onto Product. With any area, Csgngrph is searched with an extra area key and
            ' levels go into ProdCsgn.
            strthisArea = Trim(getO(aryHold, 1, "CsgnArea"))
            If strthisArea = "" Then
                rsSprod = db0.OpenRecordset("Prodgrph")
            Else
                rsSprod = db0.OpenRecordset("Csgngrph")
            End If
            rsSprod.Index = "Part"

            strSQL = ""
            ' Part > '.' is always present, so each optional filter can simply be appended with
            ' "and". Single quotes in option values are doubled so they stay inside the string
            ' literal.
            strSQL = "Select * from Product where Part >'.' "
            If Trim(getO(aryHold, 1, "PrefSupp")) > "" Then
                strSQL = strSQL & " and PrefSupp = '" & Trim(getO(aryHold, 1, "PrefSupp")).Replace("'", "''") & "'"
            End If
            If Trim(getO(aryHold, 1, "PrefSupp2")) > "" Then
                strSQL = strSQL & " and PrefSupp2 = '" & Trim(getO(aryHold, 1, "PrefSupp2")).Replace("'", "''") & "'"
            End If
            If Trim(getO(aryHold, 1, "GrpCode")) > "" Then
                strSQL = strSQL & " and GrpCode = '" & Trim(getO(aryHold, 1, "GrpCode")).Replace("'", "''") & "'"
            End If
            If Trim(getO(aryHold, 1, "SubGroup")) > "" Then
                ' ExcludeSubGroup turns the subgroup filter from equality into inequality.
                If fnTrue(getO(aryHold, 1, "ExcludeSubGroup")) = True Then
                    strSQL = strSQL & " and SubGroup <> '" & Trim(getO(aryHold, 1, "SubGroup")).Replace("'", "''") & "'"
                Else
                    strSQL = strSQL & " and SubGroup = '" & Trim(getO(aryHold, 1, "SubGroup")).Replace("'", "''") & "'"
                End If
            End If
            If Trim(getO(aryHold, 1, "Brand")) > "" Then
                strSQL = strSQL & " and Brand = '" & Trim(getO(aryHold, 1, "Brand")).Replace("'", "''") & "'"
            End If
            If Trim(getO(aryHold, 1, "Location")) > "" Then
                strSQL = strSQL & " and Location = '" & Trim(getO(aryHold, 1, "Location")).Replace("'", "''") & "'"
            End If
            If Trim(getO(aryHold, 1, "Category")) > "" Then
                strSQL = strSQL & " and Category = '" & Trim(getO(aryHold, 1, "Category")).Replace("'", "''") & "'"
            End If

            strSQL = strSQL & " Order by Part"
            strSQL = PBS.setDBOpenString(strSQL, DBLocation)
            rsSalesHist = db0.OpenRecordset(strSQL)

            Dim curAverage As Double
            Dim MinWks As Double
            Dim MaxWks As Double
            Dim intCount As Integer
            Dim intptr As Integer
            Dim intMths As Integer
            Dim IncludeMTDSales As Boolean = fnTrue(getO(aryHold, 1, "IncMTDSales"))
            Dim curField As String = Trim(getO(aryHold, 1, "ProfileKey"))
            Dim UseRounding As Boolean = fnTrue(getO(aryHold, 1, "RoundUp"))
            Dim dblAVE As Double

            ' MoveLast followed by MoveFirst makes DAO populate the whole recordset before it is
            ' walked from the first row.
            If rsSalesHist.RecordCount > 0 Then
                rsSalesHist.MoveLast(0)
                rsSalesHist.MoveFirst()
                Do While Not rsSalesHist.EOF
                    lngRecs = lngRecs + 1
                    ' Rows flagged ROManual are skipped entirely, so their CodeField is left
                    ' untouched as well.
                    If rsSalesHist.Fields("ROManual").Value = False Then
                        ' WE DON'T WANT TO CHANGE THESE VALUES IF THEY ARE SET MANUALLY
                        curAverage = Val(getO(aryHold, 1, "AvePeriod"))
                        Dim minW As String = Trim(getO(aryHold, 1, "MinWeeks") & "")
                        Dim mAxw As String = Trim(getO(aryHold, 1, "MaxWeeks") & "")
                        ' MinWks and MaxWks hold days, not weeks. If MinWeeks contains "D", both
                        ' values are days with their last character dropped, so "10D" and "20D"
                        ' give 10 and 20. Otherwise both are weeks, so "4" gives 28. The last
                        ' character of MaxWeeks is dropped whatever it contains.
                        If InStr(minW, "D") > 0 Then
                            MinWks = Val(Mid(minW, 1, Len(minW) - 1))
                            MaxWks = Val(Mid(mAxw, 1, Len(mAxw) - 1))
                        Else
                            MinWks = Val(minW) * 7
                            MaxWks = Val(mAxw) * 7
                        End If

                        ' CHECK THE SUPPLIER OVERIDES HERE TOO
                        If fnTrue(getO(aryHold, 1, "UsePrefSuppSettings")) = True Then
                            If Trim(getO(aryHold, 1, "PrefSupp2")) > "" Then
                                rsSupplier.Seek("=", rsSalesHist.Fields("PrefSupp2").Value & "")
                            Else
                                rsSupplier.Seek("=", rsSalesHist.Fields("PrefSupp").Value & "")
                            End If
                            If rsSupplier.NoMatch = False Then
                                If Val(rsSupplier.Fields("MinStk").Value & "") > 0 Then
                                    MinWks = Val(rsSupplier.Fields("MinStk").Value & "") * 7
                                End If
                                If Val(rsSupplier.Fields("MaxStk").Value & "") > 0 Then
                                    MaxWks = Val(rsSupplier.Fields("MaxStk").Value & "") * 7
                                End If
                                ' Sea values replace the stock values only when they are
                                ' positive.
                                If rsInfo.Fields("AirSea").Value = True And rsSalesHist.Fields("Sea").Value = True Then
                                    If Val(rsSupplier.Fields("MinSea").Value & "") > 0 Then
                                        MinWks = Val(rsSupplier.Fields("MinSea").Value & "") * 7
                                    End If
                                    If Val(rsSupplier.Fields("MaxSea").Value & "") > 0 Then
                                        MaxWks = Val(rsSupplier.Fields("MaxSea").Value & "") * 7
                                    End If
                                End If
                                ' Averaging is a number of months and replaces AvePeriod when
                                ' positive.
                                If Val(rsSupplier.Fields("Averaging").Value & "") > 0 Then
                                    curAverage = Val(rsSupplier.Fields("Averaging").Value & "")
                                End If
                            End If
                        End If
                        ' An averaging period of 0 becomes 24 months, and anything above 24 is
                        ' capped there to match the 24-month window scanned below. A cover of zero
                        ' becomes 28 days.
                        If curAverage = 0 Then curAverage = 24
                        If curAverage > 24 Then curAverage = 24
                        If MinWks = 0 Then MinWks = 28
                        If MaxWks = 0 Then MaxWks = 28

                        ' this reduces the averaging period by 4 weeks to allow for the mtd sales
                        If IncludeMTDSales = True Then curAverage = curAverage - 1

                        ' intptr and intCount are the month and year of the last complete month
                        ' before PbsDate, so a January date gives December of the previous year.
                        Dim d As Date = rsInfo.Fields("PbsDate").Value
                        intptr = Month(d) - 1
                        intCount = Year(d)
                        If intptr = 0 Then
                            intptr = 12
                            intCount = intCount - 1
                        End If
                        intMths = intptr
                        ' Starting two years back and stepping one month per pass, the 24 passes
                        ' visit the 24 months ending at that last complete month. For a PbsDate in
                        ' March, they run from March two years earlier through February of the
                        ' current year.
                        Dim cYr As Integer = intCount - 2
                        Dim accum As Double = 0
                        Dim cAcc As Integer = 0

                        Dim DynMin As Double = 0
                        Dim DynMax As Double = 0
                        For n As Integer = 1 To 24
                            intMths = intMths + 1
                            If intMths > 12 Then
                                intMths = 1
                                cYr = cYr + 1
                            End If
                            ' This is the distance in months back from the last complete month.
                            ' Only distances below curAverage count, so curAverage 6 keeps
                            ' distances 0 to 5. A month with no graph row is not counted in cAcc,
                            ' yet the divisor still uses curAverage, so it counts as zero sales.
                            If (intCount * 12 + intptr) - (cYr * 12 + intMths) < curAverage Then
                                If Trim(strthisArea) = "" Then
                                    rsSprod.Seek("=", rsSalesHist.Fields("Part").Value, cYr, intMths)
                                Else
                                    rsSprod.Seek("=", rsSalesHist.Fields("Part").Value, strthisArea, cYr, intMths)
                                End If
                                If rsSprod.NoMatch = False Then
                                    cAcc = cAcc + 1
                                    ' Each of the three flags that is set adds its own quantity to
                                    ' accum, while sadj keeps the last one assigned for the month.
                                    ' cAcc never exceeds 24, which fits the sadj bounds.
                                    If fnTrue(getO(aryHold, 1, "SalesUsage")) = True Then
                                        sadj(cAcc) = Val(rsSprod.Fields("SalesQty").Value & "") + Val(rsSprod.Fields("UsageQty").Value & "")
                                        accum = accum + Val(rsSprod.Fields("SalesQty").Value & "") + Val(rsSprod.Fields("UsageQty").Value & "")
                                    End If
                                    If fnTrue(getO(aryHold, 1, "SalesOnly")) = True Then
                                        sadj(cAcc) = Val(rsSprod.Fields("SalesQty").Value & "")
                                        accum = accum + Val(rsSprod.Fields("SalesQty").Value & "")
                                    End If
                                    If fnTrue(getO(aryHold, 1, "UsageOnly")) = True Then
                                        sadj(cAcc) = Val(rsSprod.Fields("UsageQty").Value & "")
                                        accum = accum + Val(rsSprod.Fields("UsageQty").Value & "")
                                    End If
                                    ' The first month found seeds both DynMax and DynMin, and
                                    ' later months widen them. The result is the highest and
                                    ' lowest single-month quantity, used by smoothing and by the
                                    ' DefaultMinSalesQty rule.
                                    If sadj(cAcc) > DynMax Or cAcc = 1 Then DynMax = sadj(cAcc)
                                    If sadj(cAcc) < DynMin Or cAcc = 1 Then DynMin = sadj(cAcc)
                                End If
                            End If
                        Next

                        ' SMOOTHING FEATURE (drops the highest and lowest month)
                        If fnTrue(getO(aryHold, 1, "SmoothAverage")) = True And curAverage > 3 Then
                            ' Smoothing needs more than three months. Removing one high and one
                            ' low month also takes two months off the divisor, so the result stays
                            ' a monthly average.
                            accum = accum - DynMax - DynMin
                            curAverage = curAverage - 2
                        End If

                        ' A month counts as 28 days throughout, so dblAVE is a daily rate. For
                        ' example, 560 units over 6 months gives 560 / 168 ≈ 3.33 per day, and 28
                        ' days of cover gives 93.3.
                        If strthisArea = "" Then
                            EditRec(rsSalesHist)
                            ' With month-to-date sales, the divisor is the shortened period plus
                            ' the days elapsed this month, capped at 28. Five months on day 10
                            ' gives 5 * 28 + 10 = 150 days.
                            If IncludeMTDSales = True Then
                                Dim pd As Integer = Day(d)
                                If pd > 28 Then pd = 28
                                accum = accum + Val(rsSalesHist.Fields("SalQtyMtd").Value & "")
                                dblAVE = accum / (curAverage * 28 + pd)
                            Else
                                dblAVE = accum / (curAverage * 28)
                            End If
                            ' RoundUp uses Ceiling, so 93.3 becomes 94. Otherwise Math.Round sends
                            ' halves to the even number, so 93.3 becomes 93 and 2.5 becomes 2.
                            If UseRounding = True Then
                                rsSalesHist.Fields("MinLvlQty").Value = Math.Ceiling(dblAVE * MinWks)
                                rsSalesHist.Fields("MaxLvlQty").Value = Math.Ceiling(dblAVE * MaxWks)
                            Else
                                rsSalesHist.Fields("MinLvlQty").Value = Math.Round(dblAVE * MinWks)
                                rsSalesHist.Fields("MaxLvlQty").Value = Math.Round(dblAVE * MaxWks)
                            End If
                            ' LowestMin and LowestMax are floors applied after rounding, and a
                            ' value of 0 leaves non-negative levels unchanged.
                            If rsSalesHist.Fields("MinlvlQty").Value < Val(getO(aryHold, 1, "LowestMin")) Then
                                rsSalesHist.Fields("MinlvlQty").Value = Val(getO(aryHold, 1, "LowestMin"))
                            End If
                            If rsSalesHist.Fields("MaxlvlQty").Value < Val(getO(aryHold, 1, "LowestMax")) Then
                                rsSalesHist.Fields("MaxlvlQty").Value = Val(getO(aryHold, 1, "LowestMax"))
                            End If
                            ' A level still below 1 becomes 1 only when DefaultMinSalesQty is
                            ' positive and some single month in the window exceeded it. For
                            ' example, with DefaultMinSalesQty 2 and a best month of 3, a level of
                            ' 0 becomes 1.
                            If rsSalesHist.Fields("MinLvlQty").Value < 1 And Val(getO(aryHold, 1, "DefaultMinSalesQty")) > 0 And DynMax > Val(getO(aryHold, 1, "DefaultMinSalesQty")) Then rsSalesHist.Fields("MinLvlQty").Value = 1
                            If rsSalesHist.Fields("MaxLvlQty").Value < 1 And Val(getO(aryHold, 1, "DefaultMinSalesQty")) > 0 And DynMax > Val(getO(aryHold, 1, "DefaultMinSalesQty")) Then rsSalesHist.Fields("MaxLvlQty").Value = 1
                            ' The profile key is cut to the field's declared size before it is
                            ' stored.
                            If curField > "" Then rsSalesHist.Fields("CodeField").Value = Mid(curField, 1, rsSalesHist.Fields("CodeField").Size)
                            UpdateRec(rsSalesHist)
                        Else
                            ' Consignment levels live in ProdCsgn, keyed by part and area. A
                            ' missing row is added with those two keys, so every processed part
                            ' ends up with a row for the area.
                            rsProdCsgn.Seek("=", rsSalesHist.Fields("Part").Value & "", strthisArea)
                            If rsProdCsgn.NoMatch = False Then
                                EditRec(rsProdCsgn)
                            Else
                                AddNewRec(rsProdCsgn)
                                rsProdCsgn.Fields("Part").Value = rsSalesHist.Fields("Part").Value & ""
                                rsProdCsgn.Fields("Area").Value = strthisArea
                            End If

                            If IncludeMTDSales = True Then
                                Dim pd As Integer = Day(d)
                                If pd > 28 Then pd = 28
                                ' Here the month-to-date quantity comes from the ProdCsgn row,
                                ' which on a newly added row holds whatever the table gives a new
                                ' record.
                                accum = accum + Val(rsProdCsgn.Fields("SalQtyMtd").Value & "")
                                dblAVE = accum / (curAverage * 28 + pd)
                            Else
                                dblAVE = accum / (curAverage * 28)
                            End If

                            If UseRounding = True Then
                                rsProdCsgn.Fields("MinLvlQty").Value = Math.Ceiling(dblAVE * MinWks)
                                rsProdCsgn.Fields("MaxLvlQty").Value = Math.Ceiling(dblAVE * MaxWks)
                            Else
                                rsProdCsgn.Fields("MinLvlQty").Value = Math.Round(dblAVE * MinWks)
                                rsProdCsgn.Fields("MaxLvlQty").Value = Math.Round(dblAVE * MaxWks)
                            End If

                            If rsProdCsgn.Fields("MinlvlQty").Value < Val(getO(aryHold, 1, "LowestMin")) Then
                                rsProdCsgn.Fields("MinlvlQty").Value = Val(getO(aryHold, 1, "LowestMin"))
                            End If
                            If rsProdCsgn.Fields("MaxlvlQty").Value < Val(getO(aryHold, 1, "LowestMax")) Then
                                rsProdCsgn.Fields("MaxlvlQty").Value = Val(getO(aryHold, 1, "LowestMax"))
                            End If
                            If rsProdCsgn.Fields("MinLvlQty").Value < 1 And Val(getO(aryHold, 1, "DefaultMinSalesQty")) > 0 And DynMax > Val(getO(aryHold, 1, "DefaultMinSalesQty")) Then rsProdCsgn.Fields("MinLvlQty").Value = 1
                            If rsProdCsgn.Fields("MaxLvlQty").Value < 1 And Val(getO(aryHold, 1, "DefaultMinSalesQty")) > 0 And DynMax > Val(getO(aryHold, 1, "DefaultMinSalesQty")) Then rsProdCsgn.Fields("MaxLvlQty").Value = 1
                            UpdateRec(rsProdCsgn)
                            ' In the consignment case, the Product row is edited separately only
                            ' to store the profile key.
                            If curField > "" Then
                                EditRec(rsSalesHist)
                                rsSalesHist.Fields("CodeField").Value = Mid(curField, 1, rsSalesHist.Fields("CodeField").Size)
                                UpdateRec(rsSalesHist)
                            End If

                        End If
                    End If
                    rsSalesHist.MoveNext()
                Loop

            End If

            ' On success strOut has never been assigned, so the caller receives an empty string.
            rsInfo.Close()
            rsProdCsgn.Close()
            rsSupplier.Close()
            rsSprod.Close()
            rsSalesHist.Close()
            db0.Close()
            Return strOut

        Catch ex As Exception
            ' On any failure the error is logged with the class and method name, the database is
            ' closed through closeDB, and the message is returned with a "!" prefix.
            PBS.LogError(Me.GetType.Name & " : " & MethodBase.GetCurrentMethod.Name, ex.Message)
            closeDB(db0)
            Return "!" & ex.Message
        End Try
    End Function

End Class
