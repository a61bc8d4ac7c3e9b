' Rolls product consignment stock over at month end, one batch of part codes at a time.
' GenerateProdCsgnEOMSQL reads the period date and settings from info and businfo, then picks the
' batch from the product table. It then runs three statements in order: prodcsgn opening
' quantities and values are reset from in-stock quantities, missing csgngrph rows for the month
' are added, and in-stock quantities are copied into them. The returned part code lets a caller
' page through all products by passing it back as fromItem.
Imports System.Net.Mail
Imports System.Data
Imports System.Data.SqlClient
Imports System.Math
Imports System.IO.Compression
Imports GemBox.Spreadsheet
Partial Public Class GenerateStatistics

#Region "Product Cosignment Reports"

#Region "Stock Qty - SQL"
    ''' <summary>
    ''' Returns the last part of the batch when more parts remain, an empty string once the final
    ''' batch is done, or a message starting with "!" on any failure, so callers must check the
    ''' first character before paging on.
    ''' </summary>
    Public Function GenerateProdCsgnEOMSQL(ByVal dbLocation As String, ByVal NewPeriodYN As Boolean, Optional ByVal fromItem As String = "", Optional ByVal toItem As String = "", Optional ByVal maxRecords As Integer = 0, Optional ByVal currDate As String = "") As String
        'used to build product cosignment stock levels for a whole period 
        Try
            Dim strSQL As String = ""
            Dim FromPart As String = ""
            Dim ToPart As String = ""
            Dim nextPart As String = ""
            Dim Completed As Boolean = False
            Dim ConsoleCsgnDatabases As Boolean = False
            Dim ActivatedCsgnDatabases As Boolean
            Dim ConsolidateMinMaxYN As Boolean = False
            Dim SalesIncludeUsage As Boolean = False
            Dim rstout As DataTable
            Dim PeriodFirstMonth As DateTime
            Dim PeriodStartMonth As Integer
            Dim PeriodLastMonth As Integer
            Dim sw As New Stopwatch
            sw.Start()
            Dim rowdata As DataRow
            ' Takes the first row of the cross join of info and businfo; if either table is empty,
            ' Rows(0) throws and the method returns an error string.
            rowdata = sqldb.getData("Select pbsdate, activated999,CsgnYN,ConsolidateMinMax,SalesIncludeUsage,YearEndMth from info,businfo", "").Tables(0).Rows(0)
            PeriodFirstMonth = CDate(rowdata("PbsDate"))
            If currDate > "" Then
                If IsDate(currDate) Then
                    ' A valid currDate replaces pbsdate as the month being closed; an unparseable
                    ' one returns an error before any data changes.
                    PeriodFirstMonth = CDate(currDate)
                Else
                    Return "! Incorrect date format: " & currDate
                End If
            End If
            ActivatedCsgnDatabases = rowdata("Activated999")
            ConsoleCsgnDatabases = CBool(rowdata("CsgnYN"))
            ConsolidateMinMaxYN = CBool(rowdata("ConsolidateMinMax"))
            SalesIncludeUsage = CBool(rowdata("SalesIncludeUsage"))
            Dim sw2 As New Stopwatch
            sw2.Start()
            ' Asks for one row more than maxRecords so the extra row shows whether more parts
            ' remain; quotes are doubled to keep fromItem inside the SQL literal.
            strSQL = "select " & If(maxRecords > 0, "top " & Str(maxRecords + 1), "") & " part from product where part > '" & Replace(fromItem, "'", "''") & "' order by part"
            rstout = sqldb.getData(strSQL, "").Tables(0)
            FromPart = fromItem
            ' maxRecords 0 takes every product; if none follows fromItem, the batch ends at it.
            If maxRecords > 0 AndAlso rstout.Rows.Count > maxRecords Then
                'not all records, so set last part for paging
                ToPart = rstout.Rows(rstout.Rows.Count - 2)("Part")
                Completed = False
            Else
                If rstout.Rows.Count > 0 Then ToPart = rstout.Rows(rstout.Rows.Count - 1)("Part") Else ToPart = fromItem
                Completed = True
            End If
            sw2.Stop()

            'Mar 2012 get period end month from businfo and convert to integer
            'assume default is period 6
            Dim periodEndMonth As Integer = 6
            ' Joining the column to "" before Val turns a null or non-numeric month into 0, which
            ' keeps the default of 6.
            If Val(rowdata("YearEndMth") & "") > 0 Then periodEndMonth = CInt(Val(rowdata("YearEndMth") & ""))

            ' Months are counted as year times 12 plus month so they can be compared and
            ' subtracted across years.
            Dim tmpMonth2 As Integer = (Year(PeriodFirstMonth) * 12) + Month(PeriodFirstMonth)
            Dim FirstMonthNum As Integer = tmpMonth2
            'set period start 
            Dim CurrYear As Integer
            Dim LastYear As Integer
            'chg period start instead of cplan start to use last 2 pds Mar 2012
            'need lastperiod start - period end year plus cplan month  - 12
            If Month(PeriodFirstMonth) > periodEndMonth Then
                CurrYear = (Year(PeriodFirstMonth) * 12) + (periodEndMonth + 1)
                LastYear = FirstMonthNum
                PeriodStartMonth = CurrYear - 12
                PeriodLastMonth = CurrYear - 1
            Else
                CurrYear = ((Year(PeriodFirstMonth) - 1) * 12) + (periodEndMonth + 1)
                LastYear = FirstMonthNum
                PeriodStartMonth = CurrYear - 12
                PeriodLastMonth = CurrYear - 1
            End If
            ' In SQL Server the openqty on the right-hand side is the value from before this
            ' update. So openval is priced from instkqty, the new opening quantity.
            strUpdate = "update prodcsgn set openqty=isnull(instkqty,0), openval = isnull(instkqty,0) * isnull(avecost,0)"
            ' The range includes fromItem, which the product query excluded, so a boundary part is
            ' covered by two batches and gets the same values again.
            strUpdate &= " where part >='" & Replace(FromPart, "'", "''") & "' and part <='" & Replace(ToPart, "'", "''") & "'"
            ' A false result is turned into an exception so the catch block logs it and returns
            ' the "!" message, and the later statements do not run.
            If Not sqldb.UpdateData(strUpdate) Then Throw New Exception(sqldb.ErrorMessage)
            'insert new records into csgngrph
            'use full part code and area rather than barcode Dec 2011
            strUpdate = "insert into csgngrph (part, area, [month], [year])"
            ' Only part and area pairs with a nonzero in-stock quantity get a row, and the not
            ' exists test stops a rerun for this month from adding duplicates.
            strUpdate &= " select prodcsgn.part as part, prodcsgn.area as area," & Month(PeriodFirstMonth) & " As [month], " & Year(PeriodFirstMonth) & " As [year]"
            strUpdate &= " from prodcsgn"
            strUpdate &= " where not exists"
            strUpdate &= " (select csgngrph.part from csgngrph where prodcsgn.part = csgngrph.part and prodcsgn.area=csgngrph.area"
            strUpdate &= " and csgngrph.[month]=" & Month(PeriodFirstMonth) & " And csgngrph.[year] = " & Year(PeriodFirstMonth) & " )"
            strUpdate &= " and prodcsgn.part >='" & Replace(FromPart, "'", "''") & "' and prodcsgn.part <='" & Replace(ToPart, "'", "''") & "'"
            strUpdate &= " and prodcsgn.instkqty<>0 and prodcsgn.instkqty IS NOT NULL"
            If Not sqldb.UpdateData(strUpdate) Then Throw New Exception(sqldb.ErrorMessage)
            'update new records in csgngrph
            strUpdate = "Update csgngrph set csgngrph.instkqty = prodcsgn.instkqty"
            ' The join also reaches rows that existed before this run for the same month and year,
            ' so rerunning a batch refreshes their quantities.
            strUpdate &= "  from prodcsgn inner join csgngrph on (csgngrph.part = prodcsgn.part and csgngrph.area = prodcsgn.area"
            strUpdate &= " and csgngrph.[month]=" & Month(PeriodFirstMonth) & " and csgngrph.[year] = " & Year(PeriodFirstMonth) & ")"
            strUpdate &= " where (prodcsgn.instkqty IS NOT NULL and prodcsgn.instkqty <>0)"
            strUpdate &= " and prodcsgn.part >='" & Replace(FromPart, "'", "''") & "' and prodcsgn.part <='" & Replace(ToPart, "'", "''") & "'"
            If Not sqldb.UpdateData(strUpdate) Then Throw New Exception(sqldb.ErrorMessage)

            sw.Stop()

            If Completed Then ToPart = ""
            Return ToPart
        Catch ex As Exception
            PBS.LogError("DataAccess : " & System.Reflection.MethodInfo.GetCurrentMethod.Name, ex.Message)
            PBS.errorMessage = "!" & ex.Message
            If sqldb.isOpen Then sqldb.close()
            Return "!" & ex.Message
        End Try
    End Function
#End Region
#End Region
End Class
