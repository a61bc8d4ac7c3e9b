' Splits exported order CSV files into one file per order number, then reads one such
' pipe-delimited order file into the header and line tables used for a PBS transaction.
' SplitNetoOrderFile scans the import folder, turns each matching file's fields into
' pipe-separated rows, groups consecutive rows by their first column and writes each group, led by
' the source's first row, as neto_<salesOrg>_<orderNo>.csv. importNetoOrder reads one file, fills
' the existing first row of PbstransDT and adds a StktransDT row per item line. Failures are
' reported by giving the header table a name that starts with "!". Option Compare Text makes the
' plain string comparisons, InStr and Replace calls here ignore case.
Option Compare Text

Imports System.IO

Partial Public Class Pbs2WebNew
    Inherits System.Windows.Forms.UserControl

    ''' <summary>
    ''' Runs over every file present when the folder is listed; any exception shows a message box
    ''' and stops the remaining files, since the Try wraps the whole loop.
    ''' </summary>
    Public Sub SplitNetoOrderFile()

        Try

            Dim origFile As String = ""

            ' check neto order export directories to prepare for action
            checkExportDirectories(Trim(txtOrderImportLocation.Text & "\Original"))

            Dim Orders As String()
            Dim Order As String
            Dim fileName As String

            ' for each file of orders
            Orders = Directory.GetFiles(Trim(txtOrderImportLocation.Text))
            ' An empty folder returns before anything is logged.
            If Orders.Length = 0 Then Exit Sub
            txtOrderStatus.AppendText("########### Start Conversion Process - " & Now.ToLongTimeString & vbCrLf)
            lblFileCount.Text = "Checking files for conversion: " & Orders.Length & " Files"
            txtOrderStatus.AppendText(">>> " & lblFileCount.Text & vbCrLf)
            txtOrderStatus.AppendText("-------------------------------------------------------------------------------------------" & vbCrLf)
            ' DoEvents lets the form repaint the status box between slow steps; it recurs for the
            ' same reason below.
            Application.DoEvents()
            Dim i As Integer = 0

            For Each Order In Orders

                ' get filename from directory content
                fileName = System.IO.Path.GetFileName(Order)

                ' if the filename is of interest [e.g. PEACH_ORDER_##_*.CSV"]
                If (LCase(Mid(fileName, 1, 12)) = "peach_order_" Or LCase(Mid(fileName, 1, 3)) = "ord") And InStr(LCase(fileName), ".csv") > 0 Then
                    ' Only names that start with "peach_order_" or "ord" and contain ".csv" get
                    ' here, so the neto_ files this method writes into the same folder are not
                    ' split again on a later run.
                    txtOrderStatus.AppendText("# Converting: " & fileName & vbCrLf)
                    Application.DoEvents()
                    Dim salesOrg As String = ""

                    If LCase(cboOrderDef.Text) = "netoman" Then
                        salesOrg = "00"
                    Else
                        ' ELSE GET SALES ORG FROM FILENAME
                        Dim fileparts As String() = fileName.Split("_"c)
                        ' The sales org is the third underscore-separated part, e.g.
                        ' "PEACH_ORDER_12_A.csv" gives "12" and "PEACH_ORDER_12.csv" also gives
                        ' "12" once ".csv" is removed; a name with fewer than two underscores
                        ' raises an exception, which the outer Catch handles.
                        salesOrg = xtrim(Replace(fileparts(2), ".csv", "", , , CompareMethod.Text))

                    End If

                    ' read in whole text file
                    Dim fs As New IO.FileStream(Order, IO.FileMode.Open, IO.FileAccess.ReadWrite, IO.FileShare.ReadWrite)
                    Dim sr As New IO.StreamReader(fs)

                    ' add lines to collection
                    Dim rawData As New List(Of String)

                    Dim myData As String = ""

                    ' if its a NETO order
                    If LCase(cboOrderDef.Text) = "netoman" Then

                        ' In netoman mode the text is split on CR only, so stray LFs are stripped
                        ' afterwards, and lines whose trimmed length is 5 or less are dropped as
                        ' blank.
                        Dim allDataNeto As String = sr.ReadToEnd
                        For Each linex As String In allDataNeto.Split(CChar(vbCr))
                            If Trim(linex).Length > 5 Then
                                myData = UCase(linex)
                                myData = myData.Replace(vbLf, "").Replace(vbCr, "")
                                rawData.Add(myData)
                            End If
                        Next

                    Else

                        ' Other formats keep every line, blank ones included; blanks are filtered
                        ' after cleaning.
                        While sr.Peek >= 0
                            myData = UCase(sr.ReadLine)
                            rawData.Add(myData)
                        End While

                    End If
                    ' Closing the reader also closes the underlying FileStream.
                    sr.Close()

                    Dim neworderDT As New DataTable

                    ' set field definitions from netorder
                    neworderDT = CreateMultiNetoOrdersDT()

                    Dim myRow As DataRow
                    Dim cleanData As String = ""
                    ' Fields are separated by a quote-pipe-quote sequence, or quote-comma-quote in
                    ' netoman mode, so a pipe or comma inside a value is not a field break.
                    Dim rowsplitter As String = """|""".ToString
                    If LCase(cboOrderDef.Text) = "netoman" Then rowsplitter = """,""".ToString
                    Dim x As Integer = 0

                    For x = 0 To rawData.Count - 1
                        cleanData = UCase(rawData.Item(x))
                        ' Existing carets become spaces so that "^" can serve as a temporary field
                        ' marker. For example, netoman text "A1","X|Y","3" becomes A1^X|Y^3 after
                        ' the marker swap, A1^X/Y^3 once inner pipes turn to slashes, and A1|X/Y|3
                        ' once the markers turn to pipes and the quotes are removed.
                        cleanData = cleanData.Replace("^", " ")

                        cleanData = cleanData.Replace(rowsplitter, "^")
                        cleanData = cleanData.Replace("|", "/")

                        ' swap out separator value
                        cleanData = cleanData.Replace("^", "|")
                        cleanData = cleanData.Replace("""", "") ' remove quotations

                        ' Lines that cleaned down to an empty string are skipped.
                        If cleanData > vbNullString Then

                            Dim dataparts As String() = cleanData.Split("|"c)
                            myRow = neworderDT.NewRow
                            Dim col As Integer = 0
                            ' Parts are placed into columns by position, so the table from
                            ' CreateMultiNetoOrdersDT must have at least as many columns as a line
                            ' has fields, or this assignment throws.
                            For col = 0 To dataparts.Length - 1
                                ' get data output from file and put into same row
                                myRow(col) = xtrim(dataparts(col))
                            Next
                            neworderDT.Rows.Add(myRow)

                        End If
                    Next

                    ' temp values
                    Dim curOrderNo As String = ""
                    Dim thisOrder As String

                    Dim fc As IO.FileStream
                    Dim sw As IO.StreamWriter

                    x = 1
                    curOrderNo = ""
                    thisOrder = ""

                    ' Row 0 is treated as the header and is never grouped. A table holding only
                    ' that row writes no output file, but the source is still filed away.
                    For x = 1 To neworderDT.Rows.Count - 1

                        myRow = neworderDT.Rows(x)

                        ' TAKE HEADER FROM FIRST ROW
                        If xtrim(thisOrder) = "" Then
                            ' Each output file starts with the source's first row, so every split
                            ' file carries the same header line.
                            thisOrder = convDataRowToString(neworderDT.Rows(0), "|") & vbCrLf
                        End If

                        ' Rows join the current group while their first column matches the
                        ' previous row's, so only adjacent rows share a file. An order number seen
                        ' again later starts a new group with the same file name, and
                        ' FileMode.Create then overwrites the earlier file.
                        If curOrderNo = xtrim(myRow(0)) Or curOrderNo = "" Then
                            thisOrder &= convDataRowToString(myRow, "|") & vbCrLf
                            curOrderNo = xtrim(myRow(0))
                        Else

                            fc = New IO.FileStream(xtrim(txtOrderImportLocation.Text) & Path.DirectorySeparatorChar & "neto_" & salesOrg & "_" & curOrderNo & ".csv", IO.FileMode.Create, IO.FileAccess.ReadWrite, IO.FileShare.ReadWrite)
                            sw = New IO.StreamWriter(fc)
                            ' thisOrder already ends in CRLF, so WriteLine leaves a trailing blank
                            ' line in the file.
                            sw.WriteLine(thisOrder)
                            sw.Close()

                            txtOrderStatus.AppendText(">>> Created: " & "neto_" & salesOrg & "_" & curOrderNo & ".csv" & vbCrLf)
                            Application.DoEvents()
                            thisOrder = ""
                            ' Stepping x back makes the Next revisit the row that started the new
                            ' order, which then opens a fresh group with the header. For example,
                            ' with rows header, A, A, B: at x=3 the A file is written, x drops to
                            ' 2, the loop returns to x=3, and B is grouped and written as the last
                            ' row.
                            x = x - 1

                        End If


                        ' The last row flushes the open group, whether it extended the previous
                        ' order or was revisited after a flush.
                        If x = neworderDT.Rows.Count - 1 Then

                            fc = New IO.FileStream(xtrim(txtOrderImportLocation.Text) & Path.DirectorySeparatorChar & "neto_" & salesOrg & "_" & curOrderNo & ".csv", IO.FileMode.Create, IO.FileAccess.ReadWrite, IO.FileShare.ReadWrite)
                            sw = New IO.StreamWriter(fc)
                            sw.WriteLine(thisOrder)
                            sw.Close()
                            txtOrderStatus.AppendText(">>> Created: " & "neto_" & salesOrg & "_" & curOrderNo & ".csv" & vbCrLf)
                            Application.DoEvents()

                        End If

                        ' Set after both branches, so a revisited row compares equal to curOrderNo
                        ' and is appended instead of flushing again.
                        curOrderNo = xtrim(myRow(0))

                    Next

                    ' The source file is handed off only after all of its groups are written.
                    fileOrderAway(Order, "#E")

                    txtOrderStatus.AppendText("-------------------------------------------------------------------------------------------" & vbCrLf)
                    Application.DoEvents()

                End If

            Next

        Catch ex As Exception
            MsgBox(ex.Message, vbExclamation)
        End Try


    End Sub


    ''' <summary>
    ''' Reads one order file line by line. Every data line overwrites the same PbstransDT header
    ''' row, and each line that has a part number adds one StktransDT row. The customer lookup runs
    ''' only on the first data line. A format, date-range or existing-order problem ends reading
    ''' early but still runs CalcPbstransTotals; an invalid customer returns without it.
    ''' </summary>
    Public Sub importNetoOrder(ByVal OrderFilename As Object)

        Dim sr As IO.StreamReader = Nothing

        Try

            Dim fs As New IO.FileStream(CStr(OrderFilename), IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.ReadWrite)
            sr = New IO.StreamReader(fs)
            Dim thisRowData As String = ""
            Dim Customer As String = ""

            Dim completeCheck As Boolean = False

            Dim netogstcheck As String = "False"

            'Temp Date Values
            Dim ThisDate As Date
            Dim tmpDateFrom As Date
            Dim tmpDateTo As Date

            Dim neworder As String()

            Dim HeaderString As String

            Dim StocktransRow As DataRow

            While sr.Peek >= 0

                ' get line of data
                thisRowData = UCase(sr.ReadLine)

                ' NOTE: 28 fields of data per line
                Const datafieldcount As Integer = 28

                ' Lines that contain the column header text are skipped, as are empty lines.
                HeaderString = "ORDERID|TRANSACTIONID|ORDERCREATEDDATE|BUYERID"

                ' dont parse dodgy data lines
                If thisRowData > vbNullString And InStr(UCase(thisRowData), HeaderString) = 0 Then

                    neworder = thisRowData.Split("|"c)

                    ' check count of delims on first line
                    If neworder.Length <> datafieldcount Then
                        ' A line that does not have exactly 28 fields stops the import and marks
                        ' the table.
                        PbstransDT.TableName = "!Format Incorrect"
                        Exit While
                    End If

                    ' check if the order date is within selection date range for the order import
                    ThisDate = CDate(Format(CDate(neworder(2)), "dd/MMM/yyyy"))
                    ' Formatting to dd/MMM/yyyy and parsing back drops the time, so an order dated
                    ' on either bound is in range. Any out-of-range date sets the same "!Before
                    ' Date Range" name.
                    tmpDateFrom = CDate(Format(dateFrom.Value, "dd/MMM/yyyy"))
                    tmpDateTo = CDate(Format(dateTo.Value, "dd/MMM/yyyy"))
                    If IsDate(ThisDate) Then
                        If ThisDate < tmpDateFrom Or ThisDate > tmpDateTo Then
                            PbstransDT.TableName = "!Before Date Range"
                            Exit While
                        End If
                    End If

                    ' get postal data for consistant use
                    Dim Customer_add1 As String = Trim(Mid(neworder(6), 1, 40) & "")
                    Dim Customer_add2 As String = Trim(Mid(neworder(7), 1, 40) & "")
                    Dim Customer_add3 As String = Trim(Mid(neworder(8), 1, 40) & "")
                    Dim CustomerTown As String = Trim(Mid(neworder(9), 1, 40) & "")
                    Dim CustomerState As String = Trim(Mid(neworder(10), 1, 40) & "")
                    Dim CustomerPcode As String = Trim(Mid(neworder(11), 1, 40) & "")
                    Dim CustomerCountry As String = CustomerPcode
                    ' Field 11 is passed through AbvCity; that result is both the postcode text on
                    ' the address line and the value tested against "(AUS)" below.
                    CustomerPcode = AbvCity(CustomerPcode)

                    ' tidy address
                    Dim SOrderNo As String = Trim(neworder(0) & "")

                    ' first check if this order no already exists in PBS database
                    If CheckIfOrderExists(SOrderNo) Then
                        ' An order number already in the database stops the import with "!Order
                        ' Exists".
                        PbstransDT.TableName = "!Order Exists"
                        Exit While
                    End If

                    ' only check Customer once
                    If Not completeCheck Then

                        ' Any value other than "(AUS)" starts the GST flag as the string "True".
                        If UCase(CustomerPcode) <> "(AUS)" Then
                            netogstcheck = "True"
                        End If

                        Customer = CheckCustomerExistsNetoMethod(neworder, netogstcheck)
                        completeCheck = True

                        ' if it was not in the CUSTOMERS file - invalid code
                        If Mid(Customer, 1, 1) = "!" Then
                            ' A customer result that starts with "!" is an error message; it is
                            ' shown, stored as the table name, and the method returns without
                            ' calculating totals.
                            MsgBox(Customer)
                            PbstransDT.TableName = Customer
                            sr.Close()
                            Exit Sub
                        End If

                        ' manual override
                        If Not NetObj.fnTrue(netogstcheck) Then
                            Dim checkgst As Boolean = getGSTStatus(Customer)
                            If checkgst Then
                                ' Assigning the Boolean True to this String stores "True", the
                                ' same form set above.
                                netogstcheck = True
                            End If
                        End If

                    End If

                    ' ===================================================
                    ' add data to file structures
                    ' ===================================================

                    Dim PbstransRow As DataRow
                    ' The header table must already hold a row; it is reused rather than added to,
                    ' so the last data line's values remain.
                    PbstransRow = PbstransDT.Rows(0)
                    PbstransRow.Item("UID") = 0
                    PbstransRow.Item("CustCode") = Customer
                    PbstransRow.Item("BillTo") = Customer
                    PbstransRow.Item("Name") = Trim(Mid(neworder(4), 1, 40) & "")
                    PbstransRow.Item("Address1") = Trim(StrConv(Customer_add1, vbUpperCase) & "")
                    PbstransRow.Item("Address2") = Trim(StrConv(Customer_add2 & " " & Customer_add3, vbUpperCase) & "")
                    PbstransRow.Item("Address3") = Trim(StrConv(AbvCity(CustomerTown) & " " & CustomerState & " " & CustomerPcode, vbUpperCase) & "")
                    ' If the joined second address line is over 40 characters and the third has
                    ' room, address 3 moves to the start of the third line. For example, a
                    ' 30-character address 2 plus a 15-character address 3 gives 46 characters, so
                    ' the second line keeps only address 2.
                    If Len(PbstransRow.Item("Address2")) > 40 And Len(PbstransRow.Item("Address3")) < 40 Then
                        PbstransRow.Item("Address2") = StrConv(Customer_add2, vbUpperCase)
                        PbstransRow.Item("Address3") = StrConv(Customer_add3 & " " & AbvCity(CustomerTown) & " " & CustomerState & " " & UCase(CustomerPcode), vbUpperCase)
                    End If

                    ' Both lines are then cut to 40 characters, whichever layout was chosen.
                    If Len(PbstransRow.Item("Address2")) > 40 Then PbstransRow.Item("Address2") = Mid(PbstransRow.Item("Address2"), 1, 40)
                    If Len(PbstransRow.Item("Address3")) > 40 Then PbstransRow.Item("Address3") = Mid(PbstransRow.Item("Address3"), 1, 40)

                    ' Delivery details are copied from the billing details just built.
                    PbstransRow.Item("DelName") = PbstransRow.Item("Name")
                    PbstransRow.Item("DelAd1") = PbstransRow.Item("Address1")
                    PbstransRow.Item("DelAd2") = PbstransRow.Item("Address2")
                    PbstransRow.Item("DelAd3") = PbstransRow.Item("Address3")

                    PbstransRow.Item("OrderNo") = Trim(Mid(neworder(0), 1, 40) & "")  ' 0 is neto order no
                    PbstransRow.Item("Date") = Format(Now.Date, "dd/MMM/yyyy")
                    PbstransRow.Item("DueDate") = Format(datePeach.Value, "dd/MMM/yyyy")

                    PbstransRow.Item("SalesMan") = UCase(cboOrderDef.SelectedItem)

                    PbstransRow.Item("Message") = "BuyerID: " & xtrim(neworder(3)) & " | Created: " & xtrim(neworder(2)) & " | PmtMethod: " & xtrim(neworder(24))

                    PbstransRow.Item("SubTotal") = 0

                    ' delivery charge
                    Dim Freight As Double = Val(neworder(20) & "")
                    ' Val returns 0 for a blank or non-numeric freight field.
                    PbstransRow.Item("Freight") = Freight

                    PbstransRow.Item("GST") = 0
                    PbstransRow.Item("Total") = 0
                    PbstransRow.Item("Status") = "F"
                    PbstransRow.Item("UserID") = "pbs2web"
                    PbstransRow.Item("Paid") = 0

                    ' get first 10 chars of payment method for account quick check
                    Dim AcctToCheck As String = UCase(xtrim(Mid(neworder(24), 1, 10)))
                    ' The payment text becomes a numeric code only for invoices. Each assignment
                    ' replaces the text with a digit, so later keyword tests fail and the first
                    ' match in this order wins: "MASTERCARD" gives 3, "AMERICAN E" gives 6.
                    If pnlTransType.Visible And radInvoice.Checked Then

                        If InStr(AcctToCheck, "PAYPAL") > 0 Then
                            AcctToCheck = 7
                        End If
                        If InStr(AcctToCheck, "MASTER") > 0 Then
                            AcctToCheck = 3
                        End If
                        If InStr(AcctToCheck, "VISA") > 0 Then
                            AcctToCheck = 3
                        End If
                        If InStr(AcctToCheck, "AMERICAN") > 0 Then
                            AcctToCheck = 6
                        End If
                        If InStr(AcctToCheck, "DIRECT") > 0 Then
                            AcctToCheck = 7
                        End If
                        If InStr(AcctToCheck, "MONEY") > 0 Then
                            AcctToCheck = 7
                        End If
                        If InStr(AcctToCheck, "CHEQUE") > 0 Then
                            AcctToCheck = 8
                        End If
                        ' Text that matched no keyword is still longer than one character and
                        ' defaults to 3, as does an empty method.
                        If Len(Trim(AcctToCheck)) > 1 Or AcctToCheck = "" Then
                            AcctToCheck = 3 'credit card
                        End If

                        ' The account checkbox overrides any mapped code with 9.
                        If chkAccount.Checked Then
                            AcctToCheck = 9
                        End If

                    End If


                    ' Outside invoice mode this stores the first 10 characters of the raw payment
                    ' text.
                    PbstransRow.Item("PmtMethod") = AcctToCheck

                    ' change courier name to be more compatible with search & Peach programme
                    Dim CarrierHold As String = LCase(xtrim(neworder(25)))
                    ' For example, "Australia Post Parcel Post Parcel" becomes "aust post parcel",
                    ' then "AUST POST PARCEL" after the 20-character cut and uppercasing.
                    CarrierHold = CarrierHold.Replace("australia post parcel post parcel", "australia post parcel")
                    CarrierHold = CarrierHold.Replace("australia", "aust")
                    CarrierHold = StrConv(Mid(CarrierHold, 1, 20), vbUpperCase)
                    PbstransRow.Item("Courier") = CarrierHold

                    PbstransRow.Item("EDIPartnerAdd") = LCase(xtrim(neworder(0)))

                    ' add a new row for the first stock item
                    If xtrim(neworder(18)) <> "" Then

                        ' A line with a blank part number adds no stock row but still updates the
                        ' header row.
                        StocktransRow = StktransDT.NewRow
                        StocktransRow.Item("UID") = 0
                        StocktransRow.Item("Lne") = 1
                        StocktransRow.Item("Part") = xtrim(neworder(18))
                        StocktransRow.Item("RefPart") = xtrim(neworder(18))
                        StocktransRow.Item("Description") = xtrim(Mid(neworder(19), 1, 200))
                        StocktransRow.Item("Status") = "F"
                        StocktransRow.Item("Ord") = Val(neworder(21) & "")
                        StocktransRow.Item("Supp") = Val(neworder(21) & "")
                        StocktransRow.Item("B/O") = 0
                        Dim UnitPrice As Double = Val(neworder(22) & "") 'Customer Price

                        StocktransRow.Item("RefPrice") = UnitPrice
                        StocktransRow.Item("Disc") = "0" ' Customer Discount -- UnitDiscount
                        StocktransRow.Item("Price") = UnitPrice 'Customers price after Discount
                        ' Nett is supplied quantity times unit price, e.g. 2 × 12.50 = 25.
                        StocktransRow.Item("Nett") = Val(StocktransRow.Item("Supp") & "") * UnitPrice
                        StocktransRow.Item("StoreID") = Trim(Mid(neworder(1), 1, 10) & "")
                        StocktransRow.Item("Cost") = Val(neworder(23) & "")
                        StktransDT.Rows.Add(StocktransRow)

                    End If

                End If

            End While

            ' Reached after a normal end of file or any Exit While, so totals are calculated even
            ' when the table name already marks a problem.
            sr.Close()

            ' ==================================================================
            ' ' TOTALS CALCULATION OF COMPLETED TRANS STRUCTURE
            ' UPDATE TOTALS AND CENTS ON FIRST LINE
            ' ==================================================================
            CalcPbstransTotals(PbstransDT, StktransDT, netogstcheck)

        Catch ex As Exception
            MsgBox(ex.Message, vbCritical)
            ' Any failure inside the loop, such as an unparseable date in field 2, closes the
            ' reader and marks the table as incorrectly formatted.
            If sr IsNot Nothing Then sr.Close()
            PbstransDT.TableName = "!Format Incorrect"

        End Try

    End Sub


End Class
