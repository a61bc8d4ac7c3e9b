' Builds the data for a customer account statement from a report definition file and the accounts
' database, then returns it as a DataSet for the report to bind. Each CommandText in the
' definition is cut down to the table named after " from ". The info, pbsinfo and customer queries
' are run either locally through NetObj.GetPBSData or, when serverIP is set, through
' NetObj.GetServerData. The info row's pbsdate fixes the statement month. That month drives the
' receipts query, the invoices query and the "*" and "#" markers. The rows are laid out in a
' StmtDetails table in open-item or closed-item form. A DataSetName beginning with "!" reports
' failure, and Option Compare Text makes the string = and InStr tests here case-insensitive.
Option Compare Text

Imports Microsoft.Reporting.WebForms
Imports System.IO
Imports System.Xml


Partial Public Class GenerateReport

    ''' <summary>
    ''' stmtFile is either a path containing a backslash or a file name under the Reports folder.
    ''' incAllUnpaid and incPaidMtd shape the transaction query, and openItem picks the layout.
    ''' incOrderNo affects only the open-item layout.
    ''' </summary>
    Public Function GenerateStatement(ByVal stmtFile As String, ByVal CustCode As String, ByVal DBLocation As String, ByVal incPaidMtd As Boolean, ByVal incAllUnpaid As Boolean, ByVal incOrderNo As Boolean, ByVal openItem As Boolean, ByVal serverIP As String) As DataSet

        Dim ds As New DataSet
        ' The DataSetName is the status channel. It keeps this "!" value until a step overwrites
        ' it with another "!" message or, on success, with "NewDataSet".
        ds.DataSetName = "!GenerateStatement"

        ' Collects one elapsed-time note per stage. Stopwatch sw is reset after each note, so
        ' every figure covers only its own stage.
        Dim datasetList As New List(Of String)

        Try
            datasetList.Clear()

            Dim LabelList As Warning() = Nothing
            Dim streams As String() = Nothing
            Dim fileName As String = Nothing
            Dim extension As String = Nothing
            Dim mimeType As String = Nothing
            Dim encoding As String = Nothing
            Dim filepath As String = ""
            Dim PDFFlg As Boolean = False

            Dim dtCopy As New DataTable
            Dim basePath As String = System.AppDomain.CurrentDomain.BaseDirectory
            Dim xDoc As New XmlDocument
            Dim xCmdList As XmlNodeList
            Dim xName As XmlNodeList
            Dim rptlocal As New LocalReport

            Dim dtInfo As New DataSet
            Dim PBSInfoDataset As New DataSet
            Dim CustomerDataset As New DataSet
            Dim dtReceiptsData As New DataSet
            Dim resultDS As New DataSet
            Dim YearNo As Integer = 0
            Dim PeriodNo As Integer = 0
            Dim ToDate As String = ""
            Dim FromDate As String = ""
            Dim LiveFlg As Boolean = False
            Dim DBPathName As String = DBLocation & "\pbs.mdb"

            Dim sw As Stopwatch = New Stopwatch()
            sw.Start()

            ' Doubling single quotes keeps the code inside the quoted SQL literals built below, so
            ' AB'C becomes AB''C.
            Dim safeCustCode As String = Replace(CustCode, "'", "''")

            Dim InfoRow As DataRow
            Dim CustRow As DataRow
            Dim rptRow As DataRow
            Dim dteFromDate As Date
            Dim pbsInfoQuery As String
            Dim infoQuery As String
            Dim customerQuery As String
            Dim receiptsQuery As String
            Dim unpaidQuery As String
            Dim StartPos As Integer
            Dim i As Integer
            Dim sqlTrans As String

            ' The test looks for ".rdl" anywhere in the name, ignoring case. "stmt" becomes
            ' "stmt.rdl", while "Stmt.RDL" is left unchanged.
            If InStr(LCase(stmtFile), ".rdl") = 0 Then
                stmtFile = stmtFile & ".rdl"
            End If

            ' A name containing a backslash is read as a full path. Any other name is looked for
            ' under the application base folder's Reports directory. A missing file ends the call
            ' with a "!File:" name and no tables.
            If InStr(stmtFile, "\") > 0 Then
                If File.Exists(stmtFile) Then
                    xDoc.LoadXml(File.ReadAllText(stmtFile))
                Else
                    ds.DataSetName = "!File: " & stmtFile & " - doesn't exist..."
                    GenerateStatement = ds
                    Exit Function
                End If
            Else
                If File.Exists(basePath & "Reports/" & stmtFile) Then
                    xDoc.Load(basePath & "Reports/" & stmtFile)
                Else
                    ds.DataSetName = "!File: " & stmtFile & " - doesn't exist..."
                    GenerateStatement = ds
                    Exit Function
                End If
            End If

            ' Each CommandText element holds the query text of one report dataset. This loop turns
            ' each into a table name and, for three known names, fetches the data.
            xCmdList = xDoc.GetElementsByTagName("CommandText")
            xName = xDoc.GetElementsByTagName("DataSourceName")
            Dim dt1 As New DataTable
            Dim dsName As String = ""
            Dim sqlCmd As String = ""

            'first loop - read each dataset of the report and get its data
            For Each xCmd As Object In xCmdList
                sqlCmd = xCmd.innerText
                ' Line breaks become spaces so " from " is found even when FROM begins a new line
                ' in the definition. Queries with no " from " are skipped.
                sqlCmd = sqlCmd.Replace(vbLf, " ").Replace(vbCr, " ")
                StartPos = 0
                If InStr(LCase(sqlCmd), " from ") > 0 Then
                    ' StartPos points just past the six characters of " from ". For "select * from
                    ' customer", InStr gives 9, so StartPos is 15, the "c" of customer.
                    StartPos = InStr(LCase(sqlCmd), " from ") + 6
                    dsName = ""
                    i = 0
                    ' Copies characters up to the next space or the end of the text, so only the
                    ' first word after the first " from " is used.
                    For i = StartPos To Len(sqlCmd)
                        If Mid(sqlCmd, i, 1) = " " Then
                            Exit For
                        End If
                        dsName = dsName & Mid(sqlCmd, i, 1)
                    Next
                    dsName = dsName.Replace(vbLf, "")
                    dsName = dsName.Replace(vbCr, "")
                    ' These Replace calls are String.Replace, which is case-sensitive whatever
                    ' Option Compare says. "(pbs.Customer)," becomes "Customer", but a "PBS."
                    ' prefix would stay.
                    dsName = dsName.Replace("(", "")
                    dsName = dsName.Replace(")", "")
                    dsName = dsName.Replace(",", "")
                    dsName = dsName.Replace("pbo.", "")
                    dsName = dsName.Replace("pbs.", "")
                    dsName = Trim(dsName)

                    If Trim(dsName) = "" Then
                        ds.DataSetName = "!No DatasetName: " & sqlCmd
                        GenerateStatement = ds
                        Exit Function
                    End If

                    ' Only the pbsinfo, info and customer queries are fetched; other report
                    ' datasets are ignored. Order matters: the customer step reads
                    ' dtInfo.Tables(0) for overdue notes, so the info query must come earlier in
                    ' the definition. All three must be present, because their first tables are
                    ' copied into the result at the end. A missing one ends in the catch with an
                    ' "!" message.
                    Select Case LCase(dsName)
                        Case "pbsinfo"
                            If serverIP = "" Then
                                ' The local call uses the command text as written. The remote path
                                ' sends it in a query string to serverIP and renames the first
                                ' returned table to dsName, so both paths give the same table
                                ' name.
                                PBSInfoDataset = NetObj.GetPBSData(sqlCmd, dsName, DBLocation, "", 0, False, "", "", False, "")
                            Else
                                pbsInfoQuery = "f=getpbsdatadx" & "&sql=" & sqlCmd & "&lcn=" & DBLocation & "&db=pbs.mdb&maxrec=0&typData=true&serverIP=&pagefield=&ownerlock=false"
                                PBSInfoDataset = NetObj.GetServerData(serverIP, pbsInfoQuery)
                                If PBSInfoDataset.Tables.Count > 0 Then
                                    PBSInfoDataset.Tables(0).TableName = dsName
                                End If
                            End If

                        Case "info"
                            If serverIP = "" Then
                                dtInfo = NetObj.GetPBSData(sqlCmd, dsName, DBLocation, "", 0, False, "", "", False, "")
                            Else
                                infoQuery = "f=getpbsdatadx" & "&sql=" & sqlCmd & "&lcn=" & DBLocation & "&db=pbs.mdb&maxrec=0&typData=true&serverIP=&pagefield=&ownerlock=false"
                                dtInfo = NetObj.GetServerData(serverIP, infoQuery)
                                If dtInfo.Tables.Count > 0 Then
                                    dtInfo.Tables(0).TableName = dsName
                                End If
                            End If

                            If dtInfo.Tables.Count > 0 Then
                                If dtInfo.Tables(0).Rows.Count > 0 Then
                                    InfoRow = dtInfo.Tables(0).Rows(0)
                                    ' PeriodNo and YearNo are the statement month and year. They
                                    ' select the month's receipts and mark which transactions were
                                    ' due or last paid in that month.
                                    PeriodNo = CInt(InfoRow.Item("PeriodNo"))
                                    YearNo = CInt(InfoRow.Item("YearNo"))
                                    dteFromDate = Trim(InfoRow.Item("pbsdate"))
                                    ' The "dd" pattern always gives two day digits, so Mid(ToDate,
                                    ' 3, 10) is the "/MMM/yyyy" tail. If pbsdate falls on the 14th
                                    ' of a 31-day month, ToDate becomes "31" plus that tail and
                                    ' FromDate "01" plus the same tail. Both strings are later
                                    ' placed between # marks in the SQL.
                                    ToDate = dteFromDate.ToString("dd/MMM/yyyy")

                                    'last day of the month
                                    ToDate = CStr(DateTime.DaysInMonth(Year(CDate(ToDate)), Month(CDate(ToDate)))) & Mid(ToDate, 3, 10)

                                    'first day of the month
                                    FromDate = "01" & Mid(ToDate, 3, 10)
                                Else
                                    ' An info table with no rows leaves no month to report, so the
                                    ' call stops here.
                                    ds.DataSetName = "!No Info Rows"
                                    GenerateStatement = ds
                                    Exit Function
                                End If
                            Else
                                ds.DataSetName = "!No Info Table"
                                GenerateStatement = ds
                                Exit Function
                            End If

                        Case "customer"
                            ' The filter is appended to the report's customer command text as it
                            ' stands. That text must end where a WHERE clause can follow.
                            sqlCmd = sqlCmd & " where custcode = '" & safeCustCode & "'"
                            If serverIP = "" Then
                                CustomerDataset = NetObj.GetPBSData(sqlCmd, dsName, DBLocation, "", 0, False, "", "", False, "")
                            Else
                                customerQuery = "f=getpbsdatadx" & "&sql=" & sqlCmd & "&lcn=" & DBLocation & "&db=pbs.mdb&maxrec=0&typData=true&serverIP=&pagefield=&ownerlock=false"
                                CustomerDataset = NetObj.GetServerData(serverIP, customerQuery)
                                If CustomerDataset.Tables.Count > 0 Then
                                    CustomerDataset.Tables(0).TableName = dsName
                                End If
                            End If

                            If CustomerDataset.Tables.Count > 0 Then
                                ' Overdue and OverDueNote are added when the query lacks them, so
                                ' the report can always bind both.
                                If Not CustomerDataset.Tables(0).Columns.Contains("Overdue") Then
                                    CustomerDataset.Tables(0).Columns.Add("Overdue", Type.GetType("System.String"))
                                End If
                                If Not CustomerDataset.Tables(0).Columns.Contains("OverDueNote") Then
                                    CustomerDataset.Tables(0).Columns.Add("OverDueNote", Type.GetType("System.String"))
                                End If

                                If CustomerDataset.Tables(0).Rows.Count > 0 Then
                                    CustRow = CustomerDataset.Tables(0).Rows(0)
                                    ' Overdue is everything older than thirty days, formatted with
                                    ' a dollar sign. Total 500, Current 200 and ThirtyDays 100
                                    ' give "$200.00".
                                    CustRow.Item("Overdue") = (Val(CustRow.Item("Total") & "") - Val(CustRow.Item("Current") & "") - Val(CustRow.Item("ThirtyDays") & "")).ToString("$###,##0.#0")

                                    ' The note comes from the oldest bucket with a positive
                                    ' balance: 120 days before 90 before 60. Each note column is
                                    ' tried with and without square brackets. When no bucket is
                                    ' positive, OverDueNote stays null.
                                    If Val(CustRow.Item("120Days") & "") > 0 Then
                                        If dtInfo.Tables(0).Columns.Contains("[120DayNote]") Then
                                            CustRow.Item("OverDueNote") = dtInfo.Tables(0).Rows(0).Item("[120DayNote]")
                                        ElseIf dtInfo.Tables(0).Columns.Contains("120DayNote") Then
                                            CustRow.Item("OverDueNote") = dtInfo.Tables(0).Rows(0).Item("120DayNote")
                                        End If
                                    ElseIf Val(CustRow.Item("NinetyDays") & "") > 0 Then
                                        If dtInfo.Tables(0).Columns.Contains("[90DayNote]") Then
                                            CustRow.Item("OverDueNote") = dtInfo.Tables(0).Rows(0).Item("[90DayNote]")
                                        ElseIf dtInfo.Tables(0).Columns.Contains("90DayNote") Then
                                            CustRow.Item("OverDueNote") = dtInfo.Tables(0).Rows(0).Item("90DayNote")
                                        End If
                                    ElseIf Val(CustRow.Item("SixtyDays") & "") > 0 Then
                                        If dtInfo.Tables(0).Columns.Contains("[60DayNote]") Then
                                            CustRow.Item("OverDueNote") = dtInfo.Tables(0).Rows(0).Item("[60DayNote]")
                                        ElseIf dtInfo.Tables(0).Columns.Contains("60DayNote") Then
                                            CustRow.Item("OverDueNote") = dtInfo.Tables(0).Rows(0).Item("60DayNote")
                                        End If
                                    End If
                                Else
                                    ds.DataSetName = "!No Customer Rows"
                                    GenerateStatement = ds
                                    Exit Function
                                End If
                            Else
                                ds.DataSetName = "!No Customer Table"
                                GenerateStatement = ds
                                Exit Function
                            End If
                    End Select
                End If
            Next

            sw.Stop()
            datasetList.Add("Finished 1st Loop:    " & Format(sw.Elapsed.TotalSeconds, "0.000"))
            sw.Reset()
            sw.Start()

            sqlTrans = ""

            sqlTrans = "Select ID, Billto, DueDate, Reference, Received, Discount, PmtMethod, " &
            "month(Duedate) as Period, year(Duedate) as Year, OrderNo, GST "

            ' ID like 'CR*' uses the database's * wildcard. Only receipt rows whose DueDate falls
            ' in PeriodNo and YearNo are selected.
            sqlTrans = sqlTrans & "from Pbstrans where Billto ='" & safeCustCode & "' and "

            'get only CR in this month
            sqlTrans = sqlTrans & "ID like 'CR*' and " &
                    "(month(Duedate) = " & PeriodNo & " and " &
                    "year(Duedate) = " & YearNo & ")"

            If serverIP = "" Then
                dtReceiptsData = NetObj.GetPBSData(sqlTrans, "Pbstrans", DBLocation, "", 0, False, "", "", False, "")
            Else
                receiptsQuery = "f=getpbsdatadx" & "&sql=" & sqlTrans & "&lcn=" & DBLocation & "&db=pbs.mdb&maxrec=0&typData=true&serverIP=&pagefield=&ownerlock=false"
                dtReceiptsData = NetObj.GetServerData(serverIP, receiptsQuery)

                If dtReceiptsData.Tables.Count > 0 Then
                    dtReceiptsData.Tables(0).TableName = "Pbstrans"
                End If
            End If

            ' A receipts table with zero rows is accepted. Only a missing table stops the call.
            If dtReceiptsData.Tables.Count > 0 Then
                If dtReceiptsData.Tables(0).Rows.Count > 0 Then

                End If
            Else
                ds.DataSetName = "!No Pbstrans table"
                GenerateStatement = ds
                Exit Function
            End If

            sw.Stop()
            datasetList.Add("Get Receipts:    " & Format(sw.Elapsed.TotalSeconds, "0.000"))
            sw.Reset()
            'second step - get the sales invoices, journals and tidying up records
            sw.Start()

            sqlTrans = ""

            sqlTrans = "Select ID, CustCode, Billto, DueDate, InvNo, Total, Paid, UnPaid, month(Duedate) as Period, "

            sqlTrans = sqlTrans & "year(Duedate) as Year, LastPaid, Reference, OrderNo from Pbstrans where Billto ='" & safeCustCode & "' and "

            ' Invoices, journals and the TI rows are selected. The opening "((" below leaves one
            ' group open. The optional paid-this-month branch joins it with OR, and the final ")"
            ' closes it before the ORDER BY.
            sqlTrans = sqlTrans & "(ID like 'IE*' or " &
            "ID like 'JN*' or " &
                "ID like 'TI*') and "

            ' With incAllUnpaid, every unpaid item due up to month end is listed. Without it, only
            ' unpaid items due within the month are listed.
            If incAllUnpaid Then
                sqlTrans = sqlTrans & "((duedate <= #" & ToDate & "# and (UnPaid <> 0) ) "
            Else
                sqlTrans = sqlTrans & "((duedate >= #" & FromDate & "# " &
                "and duedate <= #" & ToDate & "# and (UnPaid <> 0) ) "
            End If

            ' Adds items last paid during the month that were also due on or after its first day,
            ' even if now fully paid.
            If incPaidMtd Then

                sqlTrans = sqlTrans & " or (lastpaid >= #" & FromDate & "# " &
                    "and lastpaid <= #" & ToDate & "# "

                sqlTrans = sqlTrans & "AND duedate >= #" & FromDate & "# and lastpaid <= #" & ToDate & "# ) "

            End If

            sqlTrans = sqlTrans & ") order by DueDate, InvNo"

            If serverIP = "" Then
                resultDS = NetObj.GetPBSData(sqlTrans, "Pbstrans", DBLocation, "", 0, False, "", "", False, "")
            Else
                unpaidQuery = "f=getpbsdatadx" & "&sql=" & sqlTrans & "&lcn=" & DBLocation & "&db=pbs.mdb&maxrec=0&typData=true&serverIP=&pagefield=&ownerlock=false"
                resultDS = NetObj.GetServerData(serverIP, unpaidQuery)

                If resultDS.Tables.Count > 0 Then
                    resultDS.Tables(0).TableName = "Pbstrans"
                End If
            End If

            If resultDS.Tables.Count > 0 Then
                ' The Balance column is filled with the running total by whichever layout loop
                ' runs, and is returned as the fifth table.
                resultDS.Tables(0).Columns.Add("Balance", Type.GetType("System.Double"))

                If resultDS.Tables(0).Rows.Count > 0 Then

                End If
            Else
                ds.DataSetName = "!No Pbstrans table"
                GenerateStatement = ds
                Exit Function
            End If

            'Loop now to get the total
            Dim iCntr As Integer = 0
            Dim Amount As Double = 0
            ' Amount sums Total over rows due from FromDate to ToDate, so earlier items pulled in
            ' by incAllUnpaid are left out. Rows due in the month with totals 100 and 50, plus an
            ' older unpaid 30, give 150. Only the open-item "Invoiced *" line uses it.
            For iCntr = 0 To resultDS.Tables(0).Rows.Count - 1
                If resultDS.Tables(0).Rows(iCntr).Item("DueDate") >= FromDate And resultDS.Tables(0).Rows(iCntr).Item("DueDate") <= ToDate Then
                    Amount = Amount + Val(resultDS.Tables(0).Rows(iCntr).Item("Total") & "")
                End If
            Next

            sw.Stop()
            datasetList.Add("Get Unpaid Invoices:    " & Format(sw.Elapsed.TotalSeconds, "0.000"))
            sw.Reset()
            sw.Start()

            ' The customer table is known to have a row here, because the customer step stops the
            ' call when it has none.
            rptRow = CustomerDataset.Tables(0).Rows(0)

            Dim stmtDetailsTable As DataTable
            Dim newstmtrow As DataRow
            Dim TransRow As DataRow
            Dim TransactionsRow As DataRow
            Dim tmpTranString As String
            Dim TDate As Date
            Dim LastPaidDate As Date
            Dim BalanceAmount As Double
            Dim Balance As Double
            Dim rcptCnt As Integer
            Dim cnt As Integer
            Dim closedCnt As Integer
            Dim closedRcptCnt As Integer
            Dim newClosedRow As DataRow
            Dim ClosedTransRow As DataRow
            Dim ClosedDate As Date
            Dim ClosedLastPaid As Date

            ' Every column is text so headings, labels and formatted amounts can share it. Column
            ' names do not match content in every row: in detail rows, Balance shows the item's
            ' unpaid amount and Total shows the running balance.
            stmtDetailsTable = New DataTable
            stmtDetailsTable.TableName = "StmtDetails"
            stmtDetailsTable.Columns.Add("Date", Type.GetType("System.String"))
            stmtDetailsTable.Columns.Add("Reference", Type.GetType("System.String"))
            stmtDetailsTable.Columns.Add("Debit", Type.GetType("System.String"))
            stmtDetailsTable.Columns.Add("Credit", Type.GetType("System.String"))
            stmtDetailsTable.Columns.Add("Balance", Type.GetType("System.String"))
            stmtDetailsTable.Columns.Add("InvNo", Type.GetType("System.String"))
            stmtDetailsTable.Columns.Add("Unpaid", Type.GetType("System.String"))
            stmtDetailsTable.Columns.Add("Total", Type.GetType("System.String"))
            stmtDetailsTable.Columns.Add("rw_shade", Type.GetType("System.String"))
            stmtDetailsTable.Columns.Add("rw_fontcolour", Type.GetType("System.String"))

            ' Print out if Open Item selected
            If openItem Then
                newstmtrow = stmtDetailsTable.NewRow
                newstmtrow.Item("Date") = "SUMMARY FOR THE"
                newstmtrow.Item("Reference") = "MONTH"
                newstmtrow.Item("Debit") = ""
                newstmtrow.Item("Credit") = ""
                newstmtrow.Item("Balance") = ""
                newstmtrow.Item("InvNo") = ""
                newstmtrow.Item("Unpaid") = ""
                newstmtrow.Item("Total") = ""

                stmtDetailsTable.Rows.Add(newstmtrow)

                newstmtrow = stmtDetailsTable.NewRow
                newstmtrow.Item("Date") = "Opening Balance"
                newstmtrow.Item("Reference") = ""
                newstmtrow.Item("Debit") = ""
                newstmtrow.Item("Credit") = ""
                newstmtrow.Item("Balance") = Val(rptRow.Item("OpenBal") & "").ToString("###,##0.#0")
                newstmtrow.Item("InvNo") = ""
                newstmtrow.Item("Unpaid") = ""
                newstmtrow.Item("Total") = ""
                stmtDetailsTable.Rows.Add(newstmtrow)

                newstmtrow = stmtDetailsTable.NewRow
                newstmtrow.Item("Date") = ""
                newstmtrow.Item("Reference") = "Invoiced *"
                newstmtrow.Item("Debit") = Val(Amount).ToString("###,##0.#0")
                newstmtrow.Item("Credit") = ""
                newstmtrow.Item("Balance") = ""
                newstmtrow.Item("InvNo") = ""
                newstmtrow.Item("Unpaid") = ""
                newstmtrow.Item("Total") = ""
                stmtDetailsTable.Rows.Add(newstmtrow)

                'receipts and discounts of this month
                For rcptCnt = 0 To dtReceiptsData.Tables(0).Rows.Count - 1
                    TransRow = dtReceiptsData.Tables(0).Rows(rcptCnt)

                    ' A receipt row can yield both a Paid line and a Discount line. Each line is
                    ' skipped only when its own amount is zero.
                    If Val(TransRow.Item("Received") & "") = 0 Then
                        'do nothing
                    Else
                        newstmtrow = stmtDetailsTable.NewRow
                        newstmtrow.Item("Date") = ""
                        ' Keeps the first four characters of Reference and the "dd/MM" part of the
                        ' due date, giving "Paid # " plus 4 characters, " > " and the day and
                        ' month.
                        newstmtrow.Item("Reference") = "Paid # " & Mid(Trim(TransRow.Item("Reference") & ""), 1, 4) & " > " & Mid(Trim(Format(TransRow.Item("Duedate"), "dd/MM/yy") & ""), 1, 5)
                        newstmtrow.Item("Debit") = ""
                        newstmtrow.Item("Credit") = Val(TransRow.Item("Received") & "").ToString("###,##0.#0")
                        newstmtrow.Item("Balance") = ""
                        newstmtrow.Item("InvNo") = ""
                        newstmtrow.Item("Unpaid") = ""
                        newstmtrow.Item("Total") = ""
                        stmtDetailsTable.Rows.Add(newstmtrow)

                    End If
                    If Val(TransRow.Item("Discount") & "") = 0 Then
                        'do nothing
                    Else
                        'check if rebate or discount
                        newstmtrow = stmtDetailsTable.NewRow
                        tmpTranString = "Discount"
                        ' An OrderNo of "rebate", in any case and after trimming, labels the line
                        ' Rebate. The credit shown is Discount plus GST, so 10 and 1 give "11.00".
                        If LCase(Trim(TransRow.Item("OrderNo") & "")) = "rebate" Then
                            tmpTranString = "Rebate"
                        End If
                        newstmtrow.Item("Date") = ""
                        newstmtrow.Item("Reference") = tmpTranString & " # " & Mid(Trim(TransRow.Item("Reference") & ""), 1, 4) & " > " & Mid(Trim(Format(TransRow.Item("Duedate"), "dd/MM/yy") & ""), 1, 5)
                        newstmtrow.Item("Debit") = ""
                        newstmtrow.Item("Credit") = Val(Val(TransRow.Item("Discount") & "") + Val(TransRow.Item("GST") & "")).ToString("###,##0.#0")
                        newstmtrow.Item("Balance") = ""
                        newstmtrow.Item("InvNo") = ""
                        newstmtrow.Item("Unpaid") = ""
                        newstmtrow.Item("Total") = ""
                        stmtDetailsTable.Rows.Add(newstmtrow)
                    End If

                Next

                newstmtrow = stmtDetailsTable.NewRow
                newstmtrow.Item("Date") = "Closing Balance"
                newstmtrow.Item("Reference") = ""
                newstmtrow.Item("Debit") = ""
                newstmtrow.Item("Credit") = ""
                newstmtrow.Item("Balance") = Val(rptRow.Item("Total") & "").ToString("###,##0.#0")
                newstmtrow.Item("InvNo") = "Please Tick the"
                newstmtrow.Item("Unpaid") = "invoices you"
                newstmtrow.Item("Total") = "are paying.    "

                stmtDetailsTable.Rows.Add(newstmtrow)

                'blank line
                newstmtrow = stmtDetailsTable.NewRow
                newstmtrow.Item("Date") = ""
                newstmtrow.Item("Reference") = ""
                newstmtrow.Item("Debit") = ""
                newstmtrow.Item("Credit") = ""
                newstmtrow.Item("Balance") = ""
                newstmtrow.Item("InvNo") = ""
                newstmtrow.Item("Unpaid") = ""
                newstmtrow.Item("Total") = ""
                stmtDetailsTable.Rows.Add(newstmtrow)

                'print the header for the sales Invoices and overdue amounts
                newstmtrow = stmtDetailsTable.NewRow
                newstmtrow.Item("Date") = "UNPAID INVOICES"
                newstmtrow.Item("Reference") = ""
                newstmtrow.Item("Debit") = ""
                newstmtrow.Item("Credit") = ""
                newstmtrow.Item("Balance") = ""
                newstmtrow.Item("InvNo") = ""
                newstmtrow.Item("Unpaid") = ""
                newstmtrow.Item("Total") = ""

                stmtDetailsTable.Rows.Add(newstmtrow)

                newstmtrow = stmtDetailsTable.NewRow
                newstmtrow.Item("Date") = "Date"
                newstmtrow.Item("Reference") = "Invoice/Credit No."
                newstmtrow.Item("Debit") = "Amount"
                newstmtrow.Item("Credit") = "Paid"
                newstmtrow.Item("Balance") = "Unpaid"
                newstmtrow.Item("InvNo") = "Invoice No."
                newstmtrow.Item("Unpaid") = "Unpaid"
                newstmtrow.Item("Total") = "Balance"

                ' Any non-null rw_fontcolour marks a heading row. The shading loop below turns
                ' such rows white on navy.
                newstmtrow.Item("rw_fontcolour") = "flag"

                stmtDetailsTable.Rows.Add(newstmtrow)

                For cnt = 0 To resultDS.Tables(0).Rows.Count - 1
                    TransactionsRow = resultDS.Tables(0).Rows(cnt)
                    newstmtrow = stmtDetailsTable.NewRow

                    TDate = CDate(Trim(TransactionsRow.Item("DueDate") & ""))

                    newstmtrow.Item("Date") = TDate.ToString("dd MMM yyyy")
                    ' Journal rows show "ID: Reference" and use the ID as the invoice number. All
                    ' other rows use InvNo for both columns.
                    If UCase(Mid(TransactionsRow.Item("ID"), 1, 2)) = "JN" Then
                        newstmtrow.Item("Reference") = TransactionsRow.Item("ID") & ": " & TransactionsRow.Item("Reference")
                        newstmtrow.Item("InvNo") = TransactionsRow.Item("ID")
                    Else
                        newstmtrow.Item("Reference") = TransactionsRow.Item("InvNo")
                        newstmtrow.Item("InvNo") = TransactionsRow.Item("InvNo")

                    End If
                    If incOrderNo Then
                        newstmtrow.Item("Reference") = newstmtrow.Item("Reference") & " (O/N: " & Trim(TransactionsRow.Item("OrderNo") & "") & ")"
                    End If

                    newstmtrow.Item("Unpaid") = Val(TransactionsRow.Item("Unpaid")).ToString("###,##0.#0")
                    ' " *" marks an item due in the statement month and " #" one last paid in it.
                    ' Both can apply, giving " * #".
                    If Val(TransactionsRow.Item("Period") & "") = PeriodNo And
                    Val(TransactionsRow.Item("Year") & "") = YearNo Then
                        newstmtrow.Item("Reference") = newstmtrow.Item("Reference") + " *"
                        newstmtrow.Item("InvNo") = newstmtrow.Item("InvNo") + " *"

                    End If
                    If IsDate(TransactionsRow.Item("LastPaid")) Then
                        LastPaidDate = CDate(TransactionsRow.Item("LastPaid"))
                        If LastPaidDate.Month = PeriodNo And
                        LastPaidDate.Year = YearNo Then
                            newstmtrow.Item("Reference") = newstmtrow.Item("Reference") + " #"
                            newstmtrow.Item("InvNo") = newstmtrow.Item("InvNo") + " #"
                        End If

                    End If

                    If Val(TransactionsRow.Item("Total") & "") = 0 Then
                        newstmtrow.Item("Debit") = ""
                    Else
                        newstmtrow.Item("Debit") = Val(TransactionsRow.Item("Total")).ToString("###,##0.#0")
                    End If
                    If Val(TransactionsRow.Item("Paid") & "") = 0 Then
                        newstmtrow.Item("Credit") = ""
                    Else
                        newstmtrow.Item("Credit") = Val(TransactionsRow.Item("Paid")).ToString("###,##0.#0")
                    End If
                    newstmtrow.Item("Balance") = Val(TransactionsRow.Item("Unpaid")).ToString("###,##0.#0")

                    stmtDetailsTable.Rows.Add(newstmtrow)
                    ' The running balance adds Unpaid in query order, by DueDate then InvNo.
                    ' Unpaid values of 100, -20 and 50 show 100.00, 80.00 and 130.00. The row was
                    ' already added, but it is the same object, so setting Total afterwards still
                    ' shows.
                    BalanceAmount = BalanceAmount + Val(TransactionsRow.Item("Unpaid"))
                    newstmtrow.Item("Total") = BalanceAmount.ToString("###,##0.#0")
                    'calc bal for statement
                    TransactionsRow.Item("Balance") = BalanceAmount.ToString("###,##0.#0")
                Next

                sw.Stop()
                datasetList.Add("Create Open Item:    " & Format(sw.Elapsed.TotalSeconds, "0.000"))
                sw.Reset()
                sw.Start()

            Else
                ' The closed-item layout uses the opening balance line as the column heading. It
                ' lists the transactions first, then one "Paid #" line for every receipt row,
                ' including zero amounts. It shows no discounts and ignores incOrderNo and the
                ' journal format.
                If Not openItem Then       'Close Item
                    'print the opening balance
                    newClosedRow = stmtDetailsTable.NewRow
                    newClosedRow.Item("Date") = "Opening Balance"
                    newClosedRow.Item("Reference") = ""
                    newClosedRow.Item("Debit") = ""
                    newClosedRow.Item("Credit") = ""
                    newClosedRow.Item("Balance") = Val(rptRow.Item("OpenBal") & "").ToString("###,##0.#0")
                    newClosedRow.Item("InvNo") = "Inv No."
                    newClosedRow.Item("Unpaid") = "Unpaid"
                    newClosedRow.Item("Total") = "Acc. Total"

                    stmtDetailsTable.Rows.Add(newClosedRow)

                    For closedCnt = 0 To resultDS.Tables(0).Rows.Count - 1
                        ClosedTransRow = resultDS.Tables(0).Rows(closedCnt)
                        newClosedRow = stmtDetailsTable.NewRow

                        ClosedDate = CDate(ClosedTransRow.Item("DueDate"))
                        newClosedRow.Item("Date") = ClosedDate.ToString("dd MMM yyyy")
                        newClosedRow.Item("Reference") = ClosedTransRow.Item("InvNo")
                        newClosedRow.Item("InvNo") = ClosedTransRow.Item("InvNo")
                        newClosedRow.Item("Unpaid") = Val(ClosedTransRow.Item("Unpaid")).ToString("###,##0.#0")
                        If Val(ClosedTransRow.Item("Period") & "") = PeriodNo And
                        Val(ClosedTransRow.Item("Year") & "") = YearNo Then
                            newClosedRow.Item("Reference") = newClosedRow.Item("Reference") + " *"
                            newClosedRow.Item("InvNo") = newClosedRow.Item("InvNo") + " *"
                        End If
                        If IsDate(ClosedTransRow.Item("LastPaid")) Then
                            ClosedLastPaid = CDate(ClosedTransRow.Item("LastPaid"))
                            If ClosedLastPaid.Month = PeriodNo And
                            ClosedLastPaid.Year = YearNo Then
                                newClosedRow.Item("Reference") = newClosedRow.Item("Reference") + " #"
                                newClosedRow.Item("InvNo") = newClosedRow.Item("InvNo") + " #"
                            End If
                        End If

                        If Val(ClosedTransRow.Item("Total") & "") = 0 Then
                            newClosedRow.Item("Debit") = ""
                        Else
                            newClosedRow.Item("Debit") = Val(ClosedTransRow.Item("Total")).ToString("###,##0.#0")
                        End If
                        If Val(ClosedTransRow.Item("Paid") & "") = 0 Then
                            newClosedRow.Item("Credit") = ""
                        Else
                            newClosedRow.Item("Credit") = Val(ClosedTransRow.Item("Paid")).ToString("###,##0.#0")
                        End If
                        newClosedRow.Item("Balance") = Val(ClosedTransRow.Item("Unpaid")).ToString("###,##0.#0")

                        stmtDetailsTable.Rows.Add(newClosedRow)
                        'calc balance
                        Balance = Balance + Val(ClosedTransRow.Item("Unpaid"))
                        newClosedRow.Item("Total") = Balance.ToString("###,##0.#0")
                        'calc bal for statement
                        ClosedTransRow.Item("Balance") = Balance.ToString("###,##0.#0")
                    Next

                    'receipts of this month
                    For closedRcptCnt = 0 To dtReceiptsData.Tables(0).Rows.Count - 1

                        newClosedRow = stmtDetailsTable.NewRow
                        newClosedRow.Item("Date") = ""
                        newClosedRow.Item("Reference") = "Paid #"
                        newClosedRow.Item("Debit") = ""
                        newClosedRow.Item("Credit") = Val(dtReceiptsData.Tables(0).Rows(closedRcptCnt).Item("Received") & "").ToString("###,##0.#0")
                        newClosedRow.Item("Balance") = ""
                        newClosedRow.Item("InvNo") = ""
                        newClosedRow.Item("Unpaid") = ""
                        newClosedRow.Item("Total") = ""
                        stmtDetailsTable.Rows.Add(newClosedRow)
                    Next

                    newClosedRow = stmtDetailsTable.NewRow
                    newClosedRow.Item("Date") = "Closing Balance"
                    newClosedRow.Item("Reference") = ""
                    newClosedRow.Item("Debit") = ""
                    newClosedRow.Item("Credit") = ""
                    newClosedRow.Item("Balance") = Val(rptRow.Item("Total") & "").ToString("###,##0.#0")
                    newClosedRow.Item("InvNo") = "Please Tick the"
                    newClosedRow.Item("Unpaid") = "Invoices you"
                    newClosedRow.Item("Total") = "are paying.    "

                    stmtDetailsTable.Rows.Add(newClosedRow)

                    sw.Stop()
                    datasetList.Add("Create Closed Item:    " & Format(sw.Elapsed.TotalSeconds, "0.000"))
                    sw.Reset()
                    sw.Start()

                End If

            End If

            Dim rowcount As Integer = 0
            ' Rows without a font colour alternate by row index: even indexes are Gainsboro and
            ' odd ones Transparent. The heading row still counts in the index, so the pattern
            ' carries on across it.
            For rowcount = 0 To stmtDetailsTable.Rows.Count - 1
                If IsDBNull(stmtDetailsTable.Rows(rowcount).Item("rw_fontcolour")) Then
                    stmtDetailsTable.Rows(rowcount).Item("rw_fontcolour") = "Black"
                    If ((rowcount Mod 2) = 0) Then
                        stmtDetailsTable.Rows(rowcount).Item("rw_shade") = "Gainsboro"
                    Else
                        stmtDetailsTable.Rows(rowcount).Item("rw_shade") = "Transparent"
                    End If
                Else
                    stmtDetailsTable.Rows(rowcount).Item("rw_fontcolour") = "White"
                    stmtDetailsTable.Rows(rowcount).Item("rw_shade") = "Navy"

                End If
            Next

            ' The result tables come in a fixed order: info, pbsinfo, customer, StmtDetails, then
            ' Pbstrans. Each is copied because a DataTable can belong to only one DataSet.
            ds.Tables.Add(dtInfo.Tables(0).Copy)
            ds.Tables.Add(PBSInfoDataset.Tables(0).Copy)
            ds.Tables.Add(CustomerDataset.Tables(0).Copy)
            ds.Tables.Add(stmtDetailsTable.Copy)
            ds.Tables.Add(resultDS.Tables(0).Copy)

            sw.Stop()
            datasetList.Add("Finished:    " & Format(sw.Elapsed.TotalSeconds, "0.000"))
            ' "NewDataSet" is the only name without a leading "!", so callers tell success from
            ' failure by that first character.
            ds.DataSetName = "NewDataSet"
            GenerateStatement = ds

        Catch ex As Exception
            ' Any exception, including a missing report query that leaves a Tables(0) lookup
            ' empty, comes back as "!" followed by the message.
            ds.DataSetName = "!" & ex.Message
            GenerateStatement = ds
            Exit Function
        End Try

    End Function

End Class
