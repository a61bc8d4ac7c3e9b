' Fills the monthly sales, profit and margin columns of a customer report table from CustGrph
' history. GenerateCustGrphStats reads the business date, keys the customer table by customer code
' or by up to two group fields, and reuses the caller's customer query to fetch CustGrph rows for
' the reporting window. It then adds each history row into the matching month column and into the
' totals and averages derived from it. Progress goes out through Report_Progress, and a failure is
' returned as the table renamed with a leading "!". Option Compare Text makes the string = and >
' tests below case-insensitive.
Option Compare Text

Imports Microsoft.VisualBasic.Strings
Imports System.Data.SqlClient
Imports System.Math
Imports GemBox.Spreadsheet

Partial Public Class GenerateXLReport


 
#Region "Generate Reports"


    ''' <summary>
    ''' Returns dtCustomer with its s/p/g month columns and total and average columns filled in,
    ''' sorted when orderByPerformance is set. Columns that don't exist are skipped, so the report
    ''' layout decides which figures get computed. On any exception the same table comes back with
    ''' TableName set to "!" plus the message, and callers test for that prefix.
    ''' </summary>
    Function GenerateCustGrphStats(dbLocation As String, ByVal dtCustomer As DataTable, ByVal strSQL As String, grpByFld As String, grpByFld2 As String, rptName As String, rptextraOptions As String, formName As String, ServerIP As String) As DataTable

        Dim sql As String

        Dim spts As Integer

        Dim tCnt As Integer

        Dim s1 As Integer

        Dim BusMonth As Integer
        Dim BusYear As Integer
        Dim CustGrphStatMon1 As Date
        Dim CustGrphStatMon0 As Date

        Dim dsCustGrph As DataSet
        Dim dtCustGrph As DataTable
        Dim r2 As DataRow
        Dim r As DataRow
        Dim currMonth As Integer
        Dim currYear As Integer
        Dim diff As Integer
        Dim grpFld3 As String

        Dim grpKeyFld As String
        Dim grpKeyFld2 As String
        Dim custRowCount As Integer
        Dim tcc As Integer
        Dim partstr() As Object
        Dim tResult As Integer

        Dim grpFld As String
        Dim grpFld2 As String
        Dim custStr As String
        Dim selFields As String


        Dim salestotal_fld As String
        Dim profittotal_fld As String

        Dim grpTotal_fld As String
        Dim gAve_fld As String
        Dim grpTotalCurr_fld As String
        Dim grpTotalPrior_fld As String
        Dim gAveCurr_fld As String
        Dim gAvePrior_fld As String

        Dim pgrpAve_fld As String
        Dim pgrpTotalCurr_fld As String
        Dim pgrpTotalPrior_fld As String
        Dim pAveCurr_fld As String
        Dim pAvePrior_fld As String

        Dim sgrpAve_fld As String
        Dim sgrpTotalCurr_fld As String
        Dim sgrpTotalPrior_fld As String
        Dim sAveCurr_fld As String
        Dim sAvePrior_fld As String

        Dim sMonth_fld As Integer
        Dim pMonth_fld As Integer
        Dim sMonth As Integer

        Dim ROPOS As Boolean

        Dim reOrderWeeks As Double
        Dim aveFactor As Integer
        Dim toMonths As Integer

        Dim dtInfo As DataTable
        Dim sql2 As String

        Dim cnt As Integer


        Try

            ' The business date (pbsdate) anchors every month offset below; only the first row
            ' returned is used.
            sql2 = "Select pbsdate, activated999,LastGenerated from info,pbsinfo,businfo"
            dtInfo = Nothing
            ' An empty ServerIP reads the database directly, otherwise the same query goes to the
            ' server as a URL-style request string.
            If ServerIP = "" Then
                dtInfo = NetObj.GetPBSData(sql2, "Info", dbLocation, "", 0, False, "", "", False, "").Tables(0)
            Else
                Dim sqlString = "f=getpbsdatadx&sql=" & sql2 & "&lcn=" & dbLocation & "&db=pbs.mdb&maxrec=0&typData=true&serverIP=&pagefield=&ownerlock=false"
                dtInfo = NetObj.GetServerData(ServerIP, sqlString).Tables(0)
            End If
            If dtInfo.Rows.Count = 0 Then
                Throw New ArgumentException("Info Data Not found...")
            End If

            ' BusMonth and BusYear mark the newest month, which maps to column 24 in the offset
            ' formula further down.
            CustGrphStatMon1 = dtInfo.Rows(0)("PbsDate")
            BusMonth = Month(CustGrphStatMon1)
            BusYear = Year(CustGrphStatMon1)

            'the group fields are only used as keys for a group summary
            grpKeyFld = ""
            grpKeyFld2 = ""
            ' Group keys are used only for a summary report. If only the second group field is
            ' given, it is moved into the first slot so grpKeyFld is always the one filled first.
            If summaryOnly Then
                If grpByFld = "" Then grpByFld = grpByFld2 : grpByFld2 = ""
                If grpByFld > "" Then
                    grpKeyFld = grpByFld
                End If
                If grpByFld2 > "" Then
                    grpKeyFld2 = grpByFld2
                End If
            End If

            Args.Data = ""
            Args.DataFunction = "Generating Customer Statistics..."
            Args.DataDuration = 0
            Args.DataSuccess = True
            Args.FormName = formName
            RaiseEvent Report_Progress("FentaZa", Args)


            ' Blank key values are replaced with Chr(31) so that every row has a non-empty key
            ' before the primary key is set and rows are looked up with Rows.Find.
            custRowCount = dtCustomer.Rows.Count
            For tcc = 0 To custRowCount - 1


                If grpKeyFld = "" Then
                    If xTrim(dtCustomer.Rows(tcc)("CustomerCustCode")) = "" Then
                        dtCustomer.Rows(tcc)("CustomerCustCode") = Chr(31)
                    End If
                    ' A customer code made only of spaces is collapsed to a single space
                    ' character.
                    If Asc(dtCustomer.Rows(tcc)("CustomerCustCode") & "") = 32 AndAlso Trim(dtCustomer.Rows(tcc)("CustomerCustCode") & "") = "" Then
                        dtCustomer.Rows(tcc)("CustomerCustCode") = " "c
                    End If
                End If
                If grpKeyFld > "" Then
                    If xTrim(dtCustomer.Rows(tcc)(grpKeyFld.Replace(".", ""))) = "" Then
                        dtCustomer.Rows(tcc)(grpKeyFld.Replace(".", "")) = Chr(31)
                    End If
                End If

                If grpKeyFld2 > "" Then
                    If xTrim(dtCustomer.Rows(tcc)(grpKeyFld2.Replace(".", ""))) = "" Then
                        dtCustomer.Rows(tcc)(grpKeyFld2.Replace(".", "")) = Chr(31)
                    End If
                End If


            Next


            ' partstr holds the lookup key for Rows.Find. It has one element unless both group
            ' fields are used, and then two, in the same order as the primary key columns.
            ReDim partstr(0)

            If grpKeyFld = "" And grpKeyFld2 = "" Then
                ' Setting the primary key fails if two rows share a key value, so the customer
                ' table must already be unique on the chosen key columns.
                dtCustomer.PrimaryKey = {dtCustomer.Columns("CustomerCustCode")}
            End If
            If grpKeyFld > "" And grpKeyFld2 = "" Then
                dtCustomer.PrimaryKey = {dtCustomer.Columns(grpKeyFld.Replace(".", ""))}
            End If
            If grpKeyFld > "" And grpKeyFld2 > "" Then
                ReDim partstr(1)
                dtCustomer.PrimaryKey = {dtCustomer.Columns(grpKeyFld.Replace(".", "")), dtCustomer.Columns(grpKeyFld2.Replace(".", ""))}
            End If


            sMonth_fld = 0
            pMonth_fld = 0
            sMonth = 0
            salestotal_fld = ""
            sgrpTotalCurr_fld = ""
            sgrpTotalPrior_fld = ""
            sgrpAve_fld = ""
            sAveCurr_fld = ""
            sAvePrior_fld = ""

            profittotal_fld = ""
            pgrpTotalCurr_fld = ""
            pgrpTotalPrior_fld = ""
            pgrpAve_fld = ""
            pAveCurr_fld = ""
            pAvePrior_fld = ""

            grpTotal_fld = ""
            grpTotalCurr_fld = ""
            grpTotalPrior_fld = ""
            gAve_fld = ""
            gAveCurr_fld = ""
            gAvePrior_fld = ""

            ' Each figure prefers a column named "formula_" plus the base name, falls back to the
            ' plain name, and stays empty when neither exists. An empty name switches that figure
            ' off in the loop below.
            If dtCustomer.Columns.Contains("formula_sTotal") Then
                salestotal_fld = "formula_sTotal"
            ElseIf dtCustomer.Columns.Contains("sTotal") Then
                salestotal_fld = "sTotal"
            End If
            If dtCustomer.Columns.Contains("formula_sTotalCurr") Then
                sgrpTotalCurr_fld = "formula_sTotalCurr"
            ElseIf dtCustomer.Columns.Contains("sTotalCurr") Then
                sgrpTotalCurr_fld = "sTotalCurr"
            End If
            If dtCustomer.Columns.Contains("formula_sTotalPrior") Then
                sgrpTotalPrior_fld = "formula_sTotalPrior"
            ElseIf dtCustomer.Columns.Contains("sTotalPrior") Then
                sgrpTotalPrior_fld = "sTotalPrior"
            End If
            If dtCustomer.Columns.Contains("formula_sAve") Then
                sgrpAve_fld = "formula_sAve"
            ElseIf dtCustomer.Columns.Contains("sAve") Then
                sgrpAve_fld = "sAve"
            End If
            If dtCustomer.Columns.Contains("formula_sAveCurr") Then
                sAveCurr_fld = "formula_sAveCurr"
            ElseIf dtCustomer.Columns.Contains("sAveCurr") Then
                sAveCurr_fld = "sAveCurr"
            End If
            If dtCustomer.Columns.Contains("formula_sAvePrior") Then
                sAvePrior_fld = "formula_sAvePrior"
            ElseIf dtCustomer.Columns.Contains("sAvePrior") Then
                sAvePrior_fld = "sAvePrior"
            End If

            If dtCustomer.Columns.Contains("formula_pTotal") Then
                profittotal_fld = "formula_pTotal"
            ElseIf dtCustomer.Columns.Contains("pTotal") Then
                profittotal_fld = "pTotal"
            End If
            If dtCustomer.Columns.Contains("formula_pTotalCurr") Then
                pgrpTotalCurr_fld = "formula_pTotalCurr"
            ElseIf dtCustomer.Columns.Contains("pTotalCurr") Then
                pgrpTotalCurr_fld = "pTotalCurr"
            End If
            If dtCustomer.Columns.Contains("formula_pTotalPrior") Then
                pgrpTotalPrior_fld = "formula_pTotalPrior"
            ElseIf dtCustomer.Columns.Contains("pTotalPrior") Then
                pgrpTotalPrior_fld = "pTotalPrior"
            End If
            If dtCustomer.Columns.Contains("formula_pAve") Then
                pgrpAve_fld = "formula_pAve"
            ElseIf dtCustomer.Columns.Contains("pAve") Then
                pgrpAve_fld = "pAve"
            End If
            If dtCustomer.Columns.Contains("formula_pAveCurr") Then
                pAveCurr_fld = "formula_pAveCurr"
            ElseIf dtCustomer.Columns.Contains("pAveCurr") Then
                pAveCurr_fld = "pAveCurr"
            End If
            If dtCustomer.Columns.Contains("formula_pAvePrior") Then
                pAvePrior_fld = "formula_pAvePrior"
            ElseIf dtCustomer.Columns.Contains("pAvePrior") Then
                pAvePrior_fld = "pAvePrior"
            End If

            If dtCustomer.Columns.Contains("formula_gTotal") Then
                grpTotal_fld = "formula_gTotal"
            ElseIf dtCustomer.Columns.Contains("gTotal") Then
                grpTotal_fld = "gTotal"
            End If
            If dtCustomer.Columns.Contains("formula_gTotalCurr") Then
                grpTotalCurr_fld = "formula_gTotalCurr"
            ElseIf dtCustomer.Columns.Contains("gTotalCurr") Then
                grpTotalCurr_fld = "gTotalCurr"
            End If
            If dtCustomer.Columns.Contains("formula_gTotalPrior") Then
                grpTotalPrior_fld = "formula_gTotalPrior"
            ElseIf dtCustomer.Columns.Contains("gTotalPrior") Then
                grpTotalPrior_fld = "gTotalPrior"
            End If
            If dtCustomer.Columns.Contains("formula_gAve") Then
                gAve_fld = "formula_gAve"
            ElseIf dtCustomer.Columns.Contains("gAve") Then
                gAve_fld = "gAve"
            End If
            If dtCustomer.Columns.Contains("formula_gAveCurr") Then
                gAveCurr_fld = "formula_gAveCurr"
            ElseIf dtCustomer.Columns.Contains("gAveCurr") Then
                gAveCurr_fld = "gAveCurr"
            End If
            If dtCustomer.Columns.Contains("formula_gAvePrior") Then
                gAvePrior_fld = "formula_gAvePrior"
            ElseIf dtCustomer.Columns.Contains("gAvePrior") Then
                gAvePrior_fld = "gAvePrior"
            End If

            'count the monthly sales and profit columns of the report
            sMonth_fld = 0
            pMonth_fld = 0
            sMonth = 1

            Do

                If dtCustomer.Columns.Contains("s" & Trim(Str(sMonth))) Or dtCustomer.Columns.Contains("formula_s" & Trim(Str(sMonth))) Then
                    sMonth_fld = sMonth_fld + 1
                End If

                If dtCustomer.Columns.Contains("p" & Trim(Str(sMonth))) Or dtCustomer.Columns.Contains("formula_p" & Trim(Str(sMonth))) Then
                    pMonth_fld = pMonth_fld + 1

                End If

                sMonth = sMonth + 1

            Loop While sMonth <= 24


            ' These report options are read from rptextraOptions with getReportParam.
            reOrderWeeks = Val(getReportParam(rptextraOptions, "txtReOrderWeeks"))

            'the number of months the average applies to
            toMonths = Val(getReportParam(rptextraOptions, "cboRODisplayMths"))

            aveFactor = Val(getReportParam(rptextraOptions, "txtROFactor"))
            ROPOS = NetObj.fnTrue(getReportParam(rptextraOptions, "chkROPosQtyOnly"))
            ' A positive display-month option overrides both column counts, so averages divide by
            ' that number of months instead.
            If toMonths > 0 Then
                sMonth_fld = toMonths
                pMonth_fld = toMonths
            End If
            ' tResult is the larger of the two counts and sets how many months of history are
            ' fetched.
            tResult = sMonth_fld


            If pMonth_fld > tResult Then
                tResult = pMonth_fld
            End If
            ' Window start is the business month moved back tResult - 1 months. For example,
            ' business month 3 with 12 columns gives month 4 of the previous year, so exactly 12
            ' months are included.
            CustGrphStatMon0 = DateAdd(DateInterval.Month, (((tResult - 1) * -1)), CustGrphStatMon1)


            ' Reuses the caller's customer query. A left join to CustGrph is inserted at " where
            ' ", which String.Replace matches case-sensitively, and any group by and order by
            ' tails are cut off.
            custStr = strSQL.Replace(" where ", " left join CustGrph on Customer.CustCode=CustGrph.CustCode where ")
            spts = InStr(custStr, " group by ", CompareMethod.Text)
            If spts > 0 Then
                custStr = Mid(custStr, 1, spts - 1)
            End If
            tCnt = InStr(custStr, " order by ", CompareMethod.Text)
            If tCnt > 0 Then
                custStr = Mid(custStr, 1, tCnt - 1)
            End If
            ' Only the text from " from " onward is kept, so the caller's select list is discarded
            ' and replaced by the CustGrph fields built next.
            s1 = InStr(custStr, " from ", CompareMethod.Text)

            If s1 > 0 Then
                custStr = Mid(custStr, s1, Len(custStr) - s1 + 1)
            End If

            selFields = ""
            ' SalesVal and ProfitVal are fetched only when the report has matching month columns.
            If sMonth_fld > 0 Then
                selFields = selFields & ",CustGrph.SalesVal"
            End If
            If pMonth_fld > 0 Then
                selFields = selFields & ",CustGrph.ProfitVal"
            End If


            If summaryOnly = False Then
                sql = "Select CustGrph.CustCode,CustGrph.Year,CustGrph.Month" & selFields
            Else
                'group summary
                sql = "Select CustGrph.CustCode,CustGrph.Year,CustGrph.Month" & selFields
                ' In a summary, the group fields are added to the select list so each history row
                ' carries the values needed to build its group key.
                If grpByFld > "" Then

                    sql = sql & "," & grpByFld


                End If

                If grpByFld2 > "" Then

                    sql = sql & "," & grpByFld2


                End If
            End If

            sql = sql & " " & custStr

            ' Excludes history rows whose customer code sorts at or below '.'.
            sql = sql & " And CustGrph.CustCode >'.' "

            ' Keeps months from the window start onward: any later year, or the start year from
            ' the start month on.
            sql = sql & " and (CustGrph.Year > " & Str(Year(CustGrphStatMon0))
            sql = sql & " or (CustGrph.Year = " & Str(Year(CustGrphStatMon0)) & " and CustGrph.Month >= " & Str(Month(CustGrphStatMon0)) & "))"


            sql = sql & " order by CustGrph.CustCode,CustGrph.Year,CustGrph.Month"
            If ServerIP = "" Then
                dsCustGrph = NetObj.GetPBSData(sql, "CustGrph", dbLocation, "", 0, False, "", "", False, "")
            Else
                ' In the request string "&" separates parameters, so "<" and "&" in the SQL are
                ' swapped for "`" and "^" before sending.
                sql = sql.Replace("<", "`").Replace("&", "^")
                Dim sqlString = "f=getpbsdatadx&sql=" & sql & "&lcn=" & dbLocation & "&db=pbs.mdb&maxrec=0&typData=true&serverIP=&pagefield=&ownerlock=false"
                dsCustGrph = NetObj.GetServerData(ServerIP, sqlString)
            End If
            ' The data layer reports errors through a DataSetName beginning with "!". That is
            ' turned into an exception so the catch block handles it.
            If Mid(dsCustGrph.DataSetName, 1, 1) = "!" Then
                Throw New Exception(dsCustGrph.DataSetName)
            End If
            dtCustGrph = dsCustGrph.Tables(0)

            For cnt = 0 To dtCustGrph.Rows.Count - 1

                r2 = dtCustGrph.Rows(cnt)

                ' Builds the lookup key from the history row. Group field names have a "customer."
                ' prefix removed, which is a case-sensitive match.
                If grpKeyFld = "" And grpKeyFld2 = "" Then
                    partstr(0) = r2("CustCode") & ""
                End If

                If grpKeyFld > "" And grpKeyFld2 = "" Then
                    partstr(0) = r2(grpKeyFld.Replace("customer.", "")) & ""
                End If
                If grpKeyFld > "" And grpKeyFld2 > "" Then
                    partstr(0) = r2(grpKeyFld.Replace("customer.", "")) & ""
                    partstr(1) = r2(grpKeyFld2.Replace("customer.", "")) & ""
                End If

                ' History rows whose key isn't in the customer table give Nothing and are skipped.
                r = dtCustomer.Rows.Find(partstr)

                If IsNothing(r) = False Then
                    currMonth = r2("Month")
                    currYear = r2("Year")
                    ' Converts year and month to a month count and offsets it so the business
                    ' month maps to 24. For example, business month 3 of year Y and a row for
                    ' month 5 of year Y-1 give (5 + 12(Y-1)) - (3 + 12Y) + 24 = 14, so the value
                    ' lands in s14 and p14.
                    diff = ((currMonth + (currYear * 12)) - ((BusMonth) + (BusYear * 12))) + 24
                    ' Offsets outside 1 to 24 have no column and are ignored.
                    If diff < 1 Or diff > 24 Then
                        'might never happen cos of the way the list is created
                    Else
                        grpFld = ""
                        If dtCustomer.Columns.Contains("formula_s" & Trim(Str(diff))) Then
                            grpFld = "formula_s" & Trim(Str(diff))
                        ElseIf dtCustomer.Columns.Contains("s" & Trim(Str(diff))) Then
                            grpFld = "s" & Trim(Str(diff))
                        End If

                        If grpFld > "" Then
                            If (LCase(Mid(grpFld, 1, 1)) = "s") Or (LCase(Mid(grpFld, 1, 9)) = "formula_s") Then
                                ' Adds sales into the month column. Val of a value joined with ""
                                ' reads an empty or null cell as 0, so the first addition starts
                                ' from zero.
                                r(grpFld) = Val((r(grpFld) & "")) + Val((r2("SalesVal") & ""))

                                If salestotal_fld > "" Then
                                    r(salestotal_fld) = Val((r(salestotal_fld) & "")) + Val((r2("SalesVal") & ""))
                                    ' The overall average is recomputed after every addition,
                                    ' dividing the running total by sMonth_fld (the column count
                                    ' or the display-month option). It is only final once the last
                                    ' row has been processed.
                                    If sgrpAve_fld > "" And sMonth_fld > 0 Then
                                        r(sgrpAve_fld) = Val((r(salestotal_fld) & "")) / sMonth_fld
                                    End If

                                End If
                                ' Offsets 13 to 24 are the current 12 months ending at the
                                ' business month. Their average always divides by 12, however many
                                ' months have data.
                                If sgrpTotalCurr_fld > "" And diff >= 13 And diff <= 24 Then
                                    r(sgrpTotalCurr_fld) = Val((r(sgrpTotalCurr_fld) & "")) + Val((r2("SalesVal") & ""))
                                    If sAveCurr_fld > "" Then
                                        r(sAveCurr_fld) = Val((r(sgrpTotalCurr_fld) & "")) / 12
                                    End If
                                End If

                                ' Offsets 1 to 12 are the 12 months before the current year and
                                ' also average over a fixed 12.
                                If sgrpTotalPrior_fld > "" And diff >= 1 And diff <= 12 Then
                                    r(sgrpTotalPrior_fld) = Val((r(sgrpTotalPrior_fld) & "")) + Val((r2("SalesVal") & ""))
                                    If sAvePrior_fld > "" Then
                                        r(sAvePrior_fld) = Val((r(sgrpTotalPrior_fld) & "")) / 12
                                    End If
                                End If
                            End If

                        End If

                        grpFld2 = ""
                        If dtCustomer.Columns.Contains("formula_p" & Trim(Str(diff))) Then
                            grpFld2 = "formula_p" & Trim(Str(diff))
                        ElseIf dtCustomer.Columns.Contains("p" & Trim(Str(diff))) Then
                            grpFld2 = "p" & Trim(Str(diff))
                        End If

                        If grpFld2 > "" Then
                            If (LCase(Mid(grpFld2, 1, 1)) = "p") Or (LCase(Mid(grpFld2, 1, 9)) = "formula_p") Then
                                ' Profit follows the same steps as sales, using the p columns and
                                ' pMonth_fld as the average divisor.
                                r(grpFld2) = Val((r(grpFld2) & "")) + Val((r2("ProfitVal") & ""))
                                If profittotal_fld > "" Then
                                    r(profittotal_fld) = Val((r(profittotal_fld) & "")) + Val((r2("ProfitVal") & ""))
                                    If pgrpAve_fld > "" And pMonth_fld > 0 Then
                                        r(pgrpAve_fld) = Val((r(profittotal_fld) & "")) / pMonth_fld
                                    End If
                                End If

                                If pgrpTotalCurr_fld > "" And diff >= 13 And diff <= 24 Then
                                    r(pgrpTotalCurr_fld) = Val((r(pgrpTotalCurr_fld) & "")) + Val((r2("ProfitVal") & ""))
                                    If pAveCurr_fld > "" Then
                                        r(pAveCurr_fld) = Val((r(pgrpTotalCurr_fld) & "")) / 12
                                    End If
                                End If

                                If pgrpTotalPrior_fld > "" And diff >= 1 And diff <= 12 Then
                                    r(pgrpTotalPrior_fld) = Val((r(pgrpTotalPrior_fld) & "")) + Val((r2("ProfitVal") & ""))
                                    If pAvePrior_fld > "" Then
                                        r(pAvePrior_fld) = Val((r(pgrpTotalPrior_fld) & "")) / 12
                                    End If
                                End If

                            End If
                        End If

                        grpFld3 = ""
                        If dtCustomer.Columns.Contains("formula_g" & Trim(Str(diff))) Then
                            grpFld3 = "formula_g" & Trim(Str(diff))
                        ElseIf dtCustomer.Columns.Contains("g" & Trim(Str(diff))) Then
                            grpFld3 = "g" & Trim(Str(diff))
                        End If
                        ' The month margin in g is profit divided by sales for that month. It is
                        ' only computed when the sales, profit and margin columns all exist for
                        ' this offset.
                        If grpFld3 > "" And grpFld > "" And grpFld2 > "" Then

                            ' Zero sales give a margin of 0 instead of a division by zero.
                            If Val(r(grpFld) & "") <> 0 Then
                                r(grpFld3) = Val((r(grpFld2) & "")) / Val(r(grpFld) & "")
                            Else
                                r(grpFld3) = 0
                            End If

                            ' The overall margin is recomputed from the running totals each time a
                            ' month margin is written. It is 0 when total sales are zero.
                            If salestotal_fld > "" And profittotal_fld > "" And grpTotal_fld > "" Then
                                If Val(r(salestotal_fld) & "") <> 0 Then
                                    r(grpTotal_fld) = Val((r(profittotal_fld) & "")) / Val(r(salestotal_fld) & "")
                                Else
                                    r(grpTotal_fld) = 0
                                End If
                            End If
                        End If
                    End If
                End If

                ' Progress is raised on every 1000th history row, including the first row.
                If (cnt Mod 1000 = 0) Then
                    Args.Data = cnt
                    Args.DataFunction = "Generating Reorder Stats :   " & Str(cnt)
                    Args.DataDuration = 0
                    Args.DataSuccess = True
                    Args.FormName = formName
                    RaiseEvent Report_Progress("FentaZa", Args)

                End If

            Next


            ' The primary key is removed so later processing isn't bound by key uniqueness.
            dtCustomer.PrimaryKey = Nothing

            ' The first column, and the next one or two when group keys were used, are made to
            ' accept nulls again.
            dtCustomer.Columns(0).AllowDBNull = True
            If grpKeyFld > "" Then
                dtCustomer.Columns(1).AllowDBNull = True
            End If
            If grpKeyFld2 > "" Then
                dtCustomer.Columns(2).AllowDBNull = True
            End If

            ' Sorts descending by the first figure that exists, in this order: current sales,
            ' current profit, current margin, total sales, total profit, total margin. The first
            ' column breaks ties.
            If orderByPerformance Then
                Dim dv As DataView = dtCustomer.DefaultView
                Dim orderby As String = sgrpTotalCurr_fld
                If orderby = "" Then
                    orderby = pgrpTotalCurr_fld
                End If
                If orderby = "" Then
                    orderby = grpTotalCurr_fld
                End If
                If orderby = "" Then
                    orderby = salestotal_fld
                End If
                If orderby = "" Then
                    orderby = profittotal_fld
                End If
                If orderby = "" Then
                    orderby = grpTotal_fld
                End If

                If orderby > "" Then
                    dv.Sort = orderby & " Desc, " & dtCustomer.Columns(0).ColumnName
                    ' ToTable builds a new table in the sorted order, and that new table is what
                    ' gets returned.
                    dtCustomer = dv.ToTable()
                End If

            End If

            Return dtCustomer

        Catch e As Exception

            ' Failures are passed back in the table name instead of being rethrown. The table may
            ' already hold partly accumulated values.
            dtCustomer.TableName = "!" & e.Message
            Return dtCustomer

        End Try

    End Function

#End Region

End Class
