' Recomputes month-to-date, year-to-date and last-year purchase, FOB and paid totals for one batch
' of suppliers, taken in code order, from their monthly SuppGrph rows. It first copies pbzsql.mdb
' to pbssql.mdb as a work database. It then reads the system date and year-end month from info and
' picks the batch boundary. Next it zeroes the batch's totals, sums SuppGrph into tmpSupplier and
' copies those sums back into Supplier. The return value tells the caller where to resume: the
' last code processed, an empty string when the batch reached the end, or error text.
Imports System.Data.OleDb

Partial Public Class GenerateStatistics

#Region "Statistics"


    Function GenerateSupplierStatisticsSQL(dbLocation As String, NewPeriodYN As Boolean, Optional fromItem As String = "", Optional toItem As String = "", Optional maxRecords As Integer = 0, Optional currDate As String = "") As String
        Try
            Dim tSQL As String = ""
            Dim dstSQL As String = ""
            Dim fSQL As String = ""
            Dim toCode As String = ""
            Dim allCodes As Boolean = False
            Dim st As New Stopwatch
            st.Start()
            ' copy pbz and rename to pbs
            If copytmpFile(dbLocation, "pbzsql.mdb", "pbssql.mdb") <> "Success" Then
                Return PBS.errorMessage
            End If
            Dim drInfo As DataRow = GetPBSData("Select pbsdate, activated999,YearEndMth from info,businfo", "Info", dbLocation, "", 0, False, "", "", False, "").Tables.Item(0).Rows(0)
            Dim PbsDate As Date = drInfo.Item("PbsDate")
            ' When NewPeriodYN is set, totals are computed as of the first day of the month after
            ' PbsDate, by formatting day 01 of that month and converting it back to a Date.
            If NewPeriodYN Then
                Dim d As Date = DateAdd(DateInterval.Month, 1, PbsDate)
                PbsDate = d.ToString("01/MMM/yyyy")
            End If
            ' A non-empty currDate overrides both dates. It must parse as a date, or the method
            ' returns an error before Supplier is changed.
            If currDate > "" Then
                If IsDate(currDate) Then
                    PbsDate = currDate
                Else
                    Return "! Incorrect date format: " + currDate
                End If
            End If
            Dim activated As Boolean = drInfo.Item("Activated999")

            Dim st2 As New Stopwatch
            st2.Start()

            '---------------------------------------------------------------------------------------------------------
            ' ------ Count Number of Suppliers
            '---------------------------------------------------------------------------------------------------------
            dstSQL = "select top " & Str(maxRecords + 1) & " SuppCode from Supplier where SuppCode > '" & Replace(fromItem, "'", "''") & "' order by SuppCode"

            ' Fetching one row beyond maxRecords shows whether more suppliers remain after this
            ' batch. Here codes are strictly greater than fromItem, while the later updates use >=
            ' fromItem.
            Dim dtSupp As DataTable = GetPBSData(dstSQL, "Supplier", dbLocation, "", 0, False, "", "", False, "").Tables.Item(0)
            tSQL = Replace(fromItem, "'", "''")
            ' With maxRecords=50 and 51 rows, toCode is the 50th code and allCodes is False. With
            ' 30 rows, toCode is the last code and allCodes is True. With maxRecords=0, one row
            ' goes to the ElseIf branch with allCodes False, so each call covers just the next
            ' code. With no rows, the range is fromItem alone.
            If dtSupp.Rows.Count > maxRecords And dtSupp.Rows.Count > 1 Then
                toCode = dtSupp.Rows(dtSupp.Rows.Count - 2)("SuppCode")
                allCodes = False
            ElseIf dtSupp.Rows.Count > 0 Then
                toCode = dtSupp.Rows(dtSupp.Rows.Count - 1)("SuppCode")
                allCodes = (dtSupp.Rows.Count <= maxRecords)
            Else
                toCode = fromItem
                allCodes = True
            End If
            st2.Stop()

            '---------------------------------------------------------------------------------------------------------
            ' ------ Update Monthly (MTD), Yearly (YTD), Last Year Total (LY) Tables
            '---------------------------------------------------------------------------------------------------------
            fSQL = "update Supplier set purvalmtd=0,purvalytd=0,purvally=0,fobvalmtd=0,fobvalytd=0,fobvally=0"
            fSQL += ",paidmtd=0,paidytd=0,paidly=0"
            ' The range is inclusive at both ends, and the aggregate and the final update use the
            ' same bounds, so all three steps touch the same suppliers.
            fSQL += " where SuppCode >='" & tSQL & "' and SuppCode <='" & Replace(toCode, "'", "''") & "'"
            If UpdateSQL(fSQL, dbLocation, "pbs.mdb", "", True, "") <> "Success" Then
                Return PBS.errorMessage
            End If
            Dim period, prevMth, prevYr, currYr, lastYrMth As Integer
            period = 6 ' default 6 months
            ' A blank or zero YearEndMth falls back to 6.
            If Val(drInfo!YearEndMth & "") > 0 Then
                period = Val(drInfo!YearEndMth & "") ' user defined month or  year end month
            End If
            ' Each month becomes one integer, year*12+month, so ranges that cross a year boundary
            ' compare as plain numbers.
            Dim currMth As Integer = Year(PbsDate) * 12 + Month(PbsDate)
            Dim currMth1 As Integer = currMth
            ' Take March 2024 with period 6. Then currMth=24291, and because 3<=6,
            ' currYr=2023*12+7=24283 (July 2023), prevYr=24271 (July 2022) and lastYrMth=24282
            ' (June 2023). So YTD covers July 2023 to March 2024, and LY covers July 2022 to June
            ' 2023. In August 2024, the first branch gives currYr as July 2024.
            If Month(PbsDate) > period Then
                currYr = Year(PbsDate) * 12 + period + 1
                prevMth = currMth1
                prevYr = currYr - 12
                lastYrMth = currYr - 1
            Else
                currYr = (Year(PbsDate) - 1) * 12 + period + 1
                prevMth = currMth1
                prevYr = currYr - 12
                lastYrMth = currYr - 1
            End If

            ' tmpSupplier lives in the work database copied at the start. Each SuppCode gets one
            ' row holding nine sums, and null source values count as 0.
            fSQL = " INSERT INTO [pbssql].tmpSupplier SELECT SuppCode AS SuppCode,"
            fSQL += "  sum(iif(SuppGrph.[month]+SuppGrph.[year]*12= " & currMth & " and isnull(SuppGrph.purchval)=false,SuppGrph.purchval,0)) AS [purvalmtd] "
            fSQL += ", sum(iif(SuppGrph.[month]+SuppGrph.[year]*12>= " & currYr & " and SuppGrph.[month]+SuppGrph.[year]*12<= " & prevMth & " and isnull(SuppGrph.purchval)=false,SuppGrph.purchval,0)) AS [purvalytd] "
            fSQL += ", sum(iif(SuppGrph.[month]+SuppGrph.[year]*12>= " & prevYr & " and SuppGrph.[month]+SuppGrph.[year]*12<= " & lastYrMth & " and isnull(SuppGrph.purchval)=false,SuppGrph.purchval,0)) AS [purvally] "
            fSQL += ", sum(iif(SuppGrph.[month]+SuppGrph.[year]*12= " & currMth & " and isnull(SuppGrph.purchfob)=false,SuppGrph.purchfob,0)) AS [fobvalmtd] "
            fSQL += ", sum(iif(SuppGrph.[month]+SuppGrph.[year]*12>= " & currYr & " and SuppGrph.[month]+SuppGrph.[year]*12<= " & prevMth & " and isnull(SuppGrph.purchfob)=false,SuppGrph.purchfob,0)) AS [fobvalytd] "
            fSQL += ", sum(iif(SuppGrph.[month]+SuppGrph.[year]*12>= " & prevYr & " and SuppGrph.[month]+SuppGrph.[year]*12<= " & lastYrMth & " and isnull(SuppGrph.purchfob)=false,SuppGrph.purchfob,0)) AS [fobvally] "
            fSQL += ",  sum(iif(SuppGrph.[month]+SuppGrph.[year]*12= " & currMth & " and isnull(SuppGrph.paidval)=false,SuppGrph.paidval,0)) AS [paidmtd] "
            fSQL += ", sum(iif(SuppGrph.[month]+SuppGrph.[year]*12>= " & currYr & " and SuppGrph.[month]+SuppGrph.[year]*12<= " & prevMth & " and isnull(SuppGrph.paidval)=false,SuppGrph.paidval,0)) AS [paidytd] "
            fSQL += ", sum(iif(SuppGrph.[month]+SuppGrph.[year]*12>= " & prevYr & " and SuppGrph.[month]+SuppGrph.[year]*12<= " & lastYrMth & " and isnull(SuppGrph.paidval)=false,SuppGrph.paidval,0)) AS [paidly] "

            ' Only months from currMth-24 onward are read. For a year-end month of 1 to 12, prevYr
            ' is at most 23 months before currMth, so the whole LY window is included.
            fSQL += " from pbs.SuppGrph where [year]*12+[month] >= " & currMth - 24 & " and SuppGrph.SuppCode >='" & tSQL & "' and SuppGrph.SuppCode <='" & Replace(toCode, "'", "''") & "'"
            fSQL += " GROUP BY SuppGrph.SuppCode"

            If UpdateSQL(fSQL, dbLocation, "pbs.mdb", "", True, "") <> "Success" Then
                Return PBS.errorMessage
            End If

            ' update Monthly,Yearly and LastYear values using tmp table 
            fSQL = "UPDATE Supplier INNER JOIN [pbssql].tmpSupplier ON Supplier.SuppCode=tmpSupplier.SuppCode set"
            fSQL += "  Supplier.[purvalmtd]=iif(isnull(tmpSupplier.[purvalmtd]),0,tmpSupplier.[purvalmtd])"
            fSQL += ", Supplier.[purvalytd]=iif(isnull(tmpSupplier.[purvalytd]),0,tmpSupplier.[purvalytd])"
            fSQL += ", Supplier.[purvally]=iif(isnull(tmpSupplier.[purvally]),0,tmpSupplier.[purvally])"
            fSQL += ", Supplier.[fobvalmtd]=iif(isnull(tmpSupplier.[fobvalmtd]),0,tmpSupplier.[fobvalmtd])"
            fSQL += ", Supplier.[fobvalytd]=iif(isnull(tmpSupplier.[fobvalytd]),0,tmpSupplier.[fobvalytd])"
            fSQL += ", Supplier.[fobvally]=iif(isnull(tmpSupplier.[fobvally]),0,tmpSupplier.[fobvally])"
            fSQL += ", Supplier.[paidmtd]=iif(isnull(tmpSupplier.[paidmtd]),0,tmpSupplier.[paidmtd])"
            fSQL += ", Supplier.[paidytd]=iif(isnull(tmpSupplier.[paidytd]),0,tmpSupplier.[paidytd])"
            fSQL += ", Supplier.[paidly]=iif(isnull(tmpSupplier.[paidly]),0,tmpSupplier.[paidly])"
            fSQL += " where Supplier.SuppCode >='" & tSQL & "' and Supplier.SuppCode <='" & Replace(toCode, "'", "''") & "'"

            ' Suppliers with no SuppGrph rows in that window have no tmpSupplier row, so the inner
            ' join leaves their totals at the zeros set above.
            If UpdateSQL(fSQL, dbLocation, "pbs.mdb", "", True, "") <> "Success" Then
                Return PBS.errorMessage
            End If
            st.Stop()
            ' Returning an empty string signals that no suppliers remain. Otherwise the caller
            ' passes toCode back as fromItem for the next batch.
            If allCodes Then toCode = ""
            Return toCode

        Catch ex As Exception
            ' The error is logged, and the message is returned with a leading "!" so the caller
            ' can tell it apart from a supplier code.
            PBS.LogError("DataAccess : " & System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message)
            Return "!" & ex.Message
        End Try
    End Function

#End Region


End Class
