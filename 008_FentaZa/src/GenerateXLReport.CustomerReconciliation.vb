' Builds a month-end customer reconciliation by adding monthly totals into the caller's customer
' table. It reads the PBS date from the Info table and sets the month from its first to its last
' day. It then loads invoice, journal and credit transactions and adds each amount into columns of
' the matching customer row, before computing a variance per row. Both queries go to the local
' database when serverIP is empty and to the server otherwise, and progress is reported through
' Report_Progress using the shared Args object. Option Compare Text makes the string comparisons
' below, such as the trntype tests, ignore case.
Option Compare Text

Imports PDFLibNet
Imports System.Data
Imports GemBox.Spreadsheet
Imports GemBox.Spreadsheet.Drawing
Imports CrystalDecisions.Shared
Imports CrystalDecisions.ReportSource
Imports CrystalDecisions.CrystalReports.Engine
Imports System.Reflection.Emit
Imports System.IO
Imports OfficeOpenXml
Imports OfficeOpenXml.Style
Imports OfficeOpenXml.ExcelPackage
Imports System.Drawing
Imports System.Web


Partial Public Class GenerateXLReport

#Region "ReportGenXL"

    ''' <summary>
    ''' dtCustomer is changed in place and returned; it must already have the grouping column plus
    ''' the accumulator, customeropenbal, customertotal and variance columns, possibly with a
    ''' "formula_" prefix. On failure the same table is returned with its name starting with "!", so
    ''' callers must check TableName rather than expect an exception.
    ''' </summary>
    Function CustomerReconciliation(ByVal summaryOnly As Boolean, ByVal grpbyfld As String, dbLocation As String, dtCustomer As DataTable,
                                    formName As String, ByVal serverIP As String) As DataTable

        Dim dtPBS As New DataTable
        Dim cmd As String

        ' Args is shared state, so every progress event overwrites the same fields before raising.
        Args.Data = ""
        Args.DataFunction = "Generating Report..." : Args.DataDuration = 0R : Args.DataSuccess = True
        Args.FormName = formName
        RaiseEvent Report_Progress("FentaZa", Args)


        Try
            '--------------------------------------
            ' Read the Current Date from the Info file
            '---------------------------------------
            cmd = "Select Name, PbsDate from Info"
            Dim dtInfo As DataTable
            If serverIP = "" Then
                ' The local and server branches send the same SQL; the server form passes it in
                ' the query string with the database location and pbs.mdb.
                dtInfo = GetPBSData(cmd, "Info", dbLocation, "", 0, False, "", "", False, "").Tables(0)
            Else
                dtInfo = GetServerData(serverIP, "f=getpbsdatadx&sql=" & cmd & "&lcn=" & dbLocation & "&db=pbs.mdb" & "&maxrec=0&typData=true&serverIP=&pagefield=&ownerlock=false").Tables(0)
            End If

            ' An empty Info table aborts the run; the throw lands in the Catch below and becomes
            ' the "!" table name.
            If dtInfo.Rows.Count = 0 Then Throw New ArgumentException("Info Data Not found...")
            ' Only element 0 is filled, so the primary key is the single grouping column.
            Dim dcKey(1) As DataColumn
            Dim grpfld As String

            If Not summaryOnly Then
                '----------------------------------
                ' Group on the customer code
                '--------------------------------------
                grpfld = "customercustcode"
            Else
                ' Dots are stripped so the name matches the alias the transaction query gives
                ' grpbyfld; for example "customer.area" becomes "customerarea".
                grpfld = grpbyfld.Replace(".", "")
            End If

            Dim rowIdx As Integer
            Dim maxrow As Integer = dtCustomer.Rows.Count
            For rowIdx = 0 To maxrow - 1
                ' Blank keys become Chr(31) so they sort last and can be found like transactions
                ' with no key. Two or more blank keys would share Chr(31), so setting the primary
                ' key would fail and the Catch would return the error table.
                If xTrim(dtCustomer.Rows(rowIdx)(grpfld)) = "" Then dtCustomer.Rows(rowIdx)(grpfld) = Chr(31)  ' make sure last recs in sorted dtCustomer table are not spaces/empty 
                ' A key that starts with a space is collapsed to a single space.
                If Asc(dtCustomer.Rows(rowIdx)(grpfld) & "") = 32 Then dtCustomer.Rows(rowIdx)(grpfld) = Chr(32)
            Next
            ' Removing the "formula_" prefix lets the plain names used below, such as invgenmtd,
            ' address the accumulator columns.
            For i As Integer = 0 To dtCustomer.Columns.Count - 1
                dtCustomer.Columns(i).ColumnName = dtCustomer.Columns(i).ColumnName.Replace("formula_", "")
            Next
            ' The primary key is what lets Rows.Find locate the customer row for each transaction.
            dcKey(0) = dtCustomer.Columns(grpfld)
            dtCustomer.PrimaryKey = dcKey

            '-------------------------------------------------
            ' Derive the Month range based on PBS Month
            '-------------------------------------------------
            Dim lAnnMtdRatio As Double
            Dim fromDate, pbsDate As Date
            Dim monStart, monEnd As String

            lAnnMtdRatio = 0
            ' Formatting with a literal "01" day gives the first day of the PBS month as text,
            ' which is converted back to a Date.
            fromDate = Format(dtInfo.Rows(0)("PbsDate"), "01/MMM/yyyy") ' First day of Month
            monStart = fromDate.ToString("dd/MMM/yyyy") ' First day of Month
            pbsDate = dtInfo.Rows(0)("PbsDate")

            ' Month end is found as the first day plus one month minus one day, so pbsDate now
            ' holds the last day of the month rather than the Info date. Every "in month" test
            ' below uses fromDate to pbsDate inclusive.
            pbsDate = DateAdd(DateInterval.Month, 1, fromDate)
            pbsDate = DateAdd(DateInterval.Day, -1, pbsDate)
            monEnd = pbsDate.ToString("dd/MMM/yyyy") ' Last Day of Month


            '-----------------------------------------------
            '' Get the detail Transactions
            '-----------------------------------------------
            cmd = "Select pbstrans.uid, pbstrans.duedate,pbstrans.date,pbstrans.custcode,pbstrans.billto, pbstrans.trntype, pbstrans.area, pbstrans.toarea, pbstrans.orderno, pbstrans.enteredfrom"
            cmd = cmd + " ,pbstrans.cogs, pbstrans.total,pbstrans.unpaid, pbstrans.received, pbstrans.discount, pbstrans.pmtmethod"
            ' The grouping field is only selected when grpbyfld is given, and it is aliased to its
            ' dotless name; summary mode reads that column from each transaction, so it relies on
            ' grpbyfld being set.
            If grpbyfld > "" Then
                cmd = cmd + " ," & grpbyfld & " as " & grpbyfld.Replace(".", "")
            End If
            cmd = cmd + " from Pbs.Pbstrans left join customer on customer.custcode = pbstrans.billto"
            ' Transactions whose Date and DueDate both fall before the month are excluded, so
            ' older fully settled items never reach the accumulators.
            cmd = cmd + " where (pbstrans.Date >= #" & monStart & "# Or pbstrans.DueDate >= #" & monStart & "#)"
            cmd = cmd + " And (trntype='IE' or trntype = 'JN' or trntype = 'TI' or trntype ='CR')"
            cmd = cmd + " order by pbstrans.date"

            If serverIP = "" Then
                dtPBS = GetPBSData(cmd, "pbstrans", dbLocation, "", 0, False, "", "", False, "").Tables(0)
            Else
                dtPBS = GetServerData(serverIP, "f=getpbsdatadx&sql=" & cmd & "&lcn=" & dbLocation & "&db=pbs.mdb" & "&maxrec=0&typData=true&serverIP=&pagefield=&ownerlock=false").Tables(0)
            End If

            '------------------------------------------------------
            ' Scan Transaction and build Accumulators in customer table 
            '------------------------------------------------------
            Dim ivRow As DataRow
            Dim toCust As String
            Dim rowX As DataRow

            ' A progress event is raised every 100 rows, with the row count as Data.
            For rowIdx = 0 To dtPBS.Rows.Count - 1
                If rowIdx Mod 100 = 0 Then
                    Args.Data = rowIdx
                    If rowIdx = 0 Then
                        Args.DataFunction = "Scanning Transactions..."
                    Else
                        Args.DataFunction = "Scanning Transactions: " & Str(rowIdx)
                    End If

                    Args.DataDuration = 0R : Args.DataSuccess = True
                    Args.FormName = formName
                    RaiseEvent Report_Progress("FentaZa", Args)
                End If

                '----------------------------------------------
                ' Get the Customer key for this Transaction
                '--------------------------------------------------
                If Not summaryOnly Then
                    ' In detail mode the key is the trimmed billto code; a blank billto maps to
                    ' Chr(31), the same value blank customer keys were given.
                    If xTrim(dtPBS.Rows(rowIdx).Item("billto")) > "" Then
                        toCust = Trim(dtPBS.Rows(rowIdx).Item("billto") & "")
                    Else
                        toCust = Chr(31)
                    End If
                Else
                    If xTrim(dtPBS.Rows(rowIdx).Item(grpfld)) > "" Then
                        toCust = dtPBS.Rows(rowIdx).Item(grpfld)
                    Else
                        toCust = Chr(31)
                    End If
                End If
                ' Control characters below Chr(31) and a leading space collapse to a single space,
                ' so such keys can only match a customer row whose key was also collapsed to a
                ' space.
                If Asc(toCust) < 31 Or Asc(toCust) = 32 Then toCust = " "
                ' find any transactions with no value and will not find a matching customer table record

                If toCust > Chr(30) Then
                    If Not summaryOnly Then
                        ' Both branches perform the same lookup on the grouping key.
                        ivRow = dtCustomer.Rows.Find(toCust)
                    Else
                        ivRow = dtCustomer.Rows.Find(toCust)
                    End If
                    ' Transactions with no matching customer row add nothing to any total.
                    If Not IsNothing(ivRow) Then
                        '-------------------------------------------------------------
                        ' Summaries any Transactions to all individual Customer
                        '------------------------------------------------------------

                        '--------------------------------------------
                        ' Invoices (incl Tuning Invoices and Journals for movement)
                        '------------------------------------------
                        If dtPBS.Rows(rowIdx)("Trntype") = "IE" Or dtPBS.Rows(rowIdx)("Trntype") = "TI" Or dtPBS.Rows(rowIdx)("Trntype") = "JN" Then
                            '----------------------------------------------------       
                            ' Invoiced in Month - on (Estimate Date Basis)
                            '----------------------------------------------------

                            '--------------------------------------
                            ' Then check EstDate
                            '--------------------------------------
                            If dtPBS.Rows(rowIdx)("Date") >= fromDate And dtPBS.Rows(rowIdx)("Date") <= pbsDate Then
                                ' invgenmtd holds the total of invoice, tuning-invoice and journal
                                ' rows dated within the month.
                                ivRow("invgenmtd") = Val(ivRow("invgenmtd") & "") _
                                            + Val(dtPBS.Rows(rowIdx).Item("total") & "")
                            End If

                            '--------------------------------------
                            ' Then check DueDate within the month
                            '--------------------------------------
                            If dtPBS.Rows(rowIdx)("DueDate") >= fromDate And dtPBS.Rows(rowIdx)("DueDate") <= pbsDate Then
                                ' invdatedmtd uses the due date instead, so one row can count in
                                ' both when both dates fall in the month.
                                ivRow("invdatedmtd") = Val(ivRow("invdatedmtd") & "") _
                                            + Val(dtPBS.Rows(rowIdx).Item("total") & "")
                            End If

                            '------------------------------------------------
                            ' If Transaction was on Date then prior item
                            '------------------------------------------------
                            If dtPBS.Rows(rowIdx)("Date") >= fromDate And dtPBS.Rows(rowIdx)("DueDate") < fromDate Then
                                ' Prior items are dated from the month start on but due before it;
                                ' the date has no upper bound, so rows dated after month end also
                                ' count.
                                ivRow("invpriormtd") = Val(ivRow("invpriormtd") & "") _
                                            + Val(dtPBS.Rows(rowIdx).Item("total") & "")
                            End If

                            '------------------------------------------------
                            ' If Transaction was on Date and due after the month then forward item
                            '------------------------------------------------
                            If dtPBS.Rows(rowIdx)("Date") >= fromDate And dtPBS.Rows(rowIdx)("Date") <= pbsDate And dtPBS.Rows(rowIdx)("DueDate") > pbsDate Then
                                ' Forward items are dated in the month but due after month end.
                                ivRow("invfwdmtd") = Val(ivRow("invfwdmtd") & "") _
                                            + Val(dtPBS.Rows(rowIdx).Item("total") & "")
                            End If
                        End If

                        '--------------------------------------
                        ' Credit Notes and Tuning Credits 
                        '--------------------------------------
                        If dtPBS.Rows(rowIdx)("Trntype") = "CR" Then
                            '----------------------------------
                            ' Now any credit notes created this month
                            '----------------------------------

                            '-------------------------------------------------------
                            ' then check EstDate
                            '-------------------------------------------------------
                            If dtPBS.Rows(rowIdx)("Date") >= fromDate And dtPBS.Rows(rowIdx)("Date") <= pbsDate Then
                                ' Credits are counted as received plus discount, not total, in
                                ' each of the three credit columns.
                                ivRow("recgenmtd") = Val(ivRow("recgenmtd") & "") _
                                            + Val(dtPBS.Rows(rowIdx).Item("received") & "") _
                                            + Val(dtPBS.Rows(rowIdx).Item("discount") & "")
                            End If


                            '-------------------------------------------------------
                            ' Then check DueDate within the month
                            '-------------------------------------------------------
                            If dtPBS.Rows(rowIdx)("DueDate") >= fromDate And dtPBS.Rows(rowIdx)("DueDate") <= pbsDate Then
                                ivRow("recdatedmtd") = Val(ivRow("recdatedmtd") & "") _
                                            + Val(dtPBS.Rows(rowIdx).Item("received") & "") _
                                            + Val(dtPBS.Rows(rowIdx).Item("discount") & "")
                            End If

                            '------------------------------------------------
                            ' If Transaction was on Date then prior item
                            '------------------------------------------------
                            If dtPBS.Rows(rowIdx)("Date") >= fromDate And dtPBS.Rows(rowIdx)("DueDate") < fromDate Then
                                ivRow("custrcptprior") = Val(ivRow("custrcptprior") & "") _
                                            + Val(dtPBS.Rows(rowIdx).Item("received") & "") _
                                            + Val(dtPBS.Rows(rowIdx).Item("discount") & "")
                            End If
                        End If

                        '------------------------------------
                        ' Cash Sales 
                        '------------------------------------

                        '------------------------------------------
                        ' Summarise Cash Sales
                        '------------------------------------------
                        If (((dtPBS.Rows(rowIdx)("Trntype") = "IE" Or dtPBS.Rows(rowIdx)("Trntype") = "TI")) And Val(dtPBS.Rows(rowIdx)("PmtMethod") & "") < 9.0) Then
                            '-----------------------------------------------------------
                            ' Only Cash Sales invoiced in the month
                            '-----------------------------------------------------------
                            If (dtPBS.Rows(rowIdx)("Date") >= fromDate And (dtPBS.Rows(rowIdx)("Date") <= pbsDate)) Then
                                ivRow("cashsalemtd") = Val(ivRow("cashsalemtd") & "") _
                                            + Val(dtPBS.Rows(rowIdx).Item("total") & "")
                            End If
                        End If

                        '----------------------------------------------------
                        ' Accumulate prior + fwd + outstanding balance
                        '----------------------------------------------------

                        '-------------------------------------------------------------------       
                        ' Priors (Invoiced and due Prior and not paid yet)
                        '-------------------------------------------------------------------
                        If dtPBS.Rows(rowIdx)("Trntype") = "IE" Or dtPBS.Rows(rowIdx)("Trntype") = "TI" Or dtPBS.Rows(rowIdx)("Trntype") = "JN" Then
                            '--------------------------------------
                            ' Then check EstDate
                            '--------------------------------------
                            If dtPBS.Rows(rowIdx)("Date") < fromDate And dtPBS.Rows(rowIdx)("DueDate") >= fromDate Then
                                ' priorfwd holds items dated before the month but due in or after
                                ' it; given the query filter, only rows fetched because of their
                                ' DueDate can qualify.
                                ivRow("priorfwd") = Val(ivRow("priorfwd") & "") + Val(dtPBS.Rows(rowIdx).Item("total") & "")
                            End If

                            '------------------------------------------------
                            ' If Transaction is due after the month then forward dated item
                            '------------------------------------------------
                            If dtPBS.Rows(rowIdx)("DueDate") > pbsDate Then
                                ' fwddated takes any invoice or journal due after month end,
                                ' whatever its date.
                                ivRow("fwddated") = Val(ivRow("fwddated") & "") + Val(dtPBS.Rows(rowIdx).Item("total") & "")
                            End If
                        End If

                    End If
                Else
                    ' Rows that fail the key test are skipped.
                    Dim dummy As String    ' found empty customerid so skip
                    dummy = "dummy"
                End If

            Next

            '--------------------------------------
            ' Calc Variance 
            '--------------------------------------
            For rowIdx = 0 To dtCustomer.Rows.Count - 1
                rowX = dtCustomer.Rows(rowIdx)
                ' Val of an empty or null column reads as 0, so customers without transactions
                ' still get a variance. For example, an opening balance of 1000, priorfwd 200,
                ' invgenmtd 500, recgenmtd 300, cashsalemtd 100, customertotal 1100 and fwddated
                ' 150 give 1300 - 1100 - 150 = 50.
                rowX("variance") = (Val(rowX("customeropenbal") & "") _
                                    + Val(rowX("priorfwd") & "") _
                                    + Val(rowX("invgenmtd") & "") _
                                    - Val(rowX("recgenmtd") & "") _
                                    - Val(rowX("cashsalemtd") & "")) _
                                    - Val(rowX("customertotal") & "") _
                                    - Val(rowX("fwddated") & "")
            Next

            '------------------------------------------------
            '----------------------------------------------------
            ' Now Write the DataTable to the Report
            '----------------------------------------------------
            '------------------------------------------------------
            dtCustomer.PrimaryKey = Nothing
            ' Removing the key and allowing nulls in the grouping column frees the returned table
            ' from the constraints that the lookup needed.
            dtCustomer.Columns(grpfld).AllowDBNull = True

            Return dtCustomer

        Catch ex As Exception
            ' Totals already added before the error stay in the returned table; only the "!" name
            ' marks the failure.
            dtCustomer.TableName = "!" & ex.Message
            Return dtCustomer
        End Try

    End Function
#End Region


End Class
