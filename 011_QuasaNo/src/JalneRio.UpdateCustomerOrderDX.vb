' Turns a tilde-delimited customer order string into a two-table DataSet and hands it to
' UpdateCustomerOrder, which does the posting. The header table is Pbstrans and the line table is
' Stktrans. UpdateCustomerOrderDX retries once after a delay when the result starts with "!", the
' failure marker the export helpers here also return. On success it exports the order as a
' caret-separated CO_ text file and a pipe-separated .soi file into whichever known folders exist.
' UpdatePOLOrder and UpdateCustomerOrderDS are thinner entry points with no retry or exports. The
' .soi export rewrites quantities in the shared DataSet, so the order of the export calls matters.
Imports System.Data.SqlClient
Imports System.IO
Imports System.Security.Cryptography
Imports System.Net.Mail
Imports GemBox
Imports GemBox.Spreadsheet


Partial Public Class JalneRio

    ''' <summary>
    ''' Parses dx, posts it and returns UpdateCustomerOrder's result unchanged; the export helpers'
    ''' return values are ignored, so a failed export does not change the result.
    ''' </summary>
    Friend Function UpdateCustomerOrderDX(ByVal dx As String, ByVal DBLocation As String) As String
        Dim dxall() As String
        Dim dxh As String
        Dim dxtable As System.Data.DataTable

        Dim ds As DataSet
        Dim PBS As DataTable
        Dim status As String

        ' An empty dx is replaced by a built-in sample with one header row and three lines, and
        ' DBLocation is forced to a fixed folder, so calling with "" runs the whole path.
        If dx = "" Then
            dx = "UID~_CustCode~_BillTo~_Name~_Address1~_Address2~_Address3~_DelName~_DelAd1~_DelAd2~_DelAd3~_PackSlip~_OrderNo~_DueDate~_Reference~_SalesMan~_Courier" &
            "~_ConNote~_Cartons~_Weight~_Message~_SubTotal~_Freight~_GST~_Total~_Area~_Status~_UserID~_Paid~_PmtMethod~_Tendered~_Change~_InvoicedBy~_PackedBy~_CheckedBy" &
            "~_CashDiscRate~_CashDiscAmount~_CommRate~_CommAmount~_PayDays~_PayDate~_DeptCode~_GLCode~_Email" &
            "~|0~_301101~_301101~_Sample Motors~_ ~_ ~_   ~_Sample Motors~_ ~_ ~_   ~_~_TEST***~_21/Aug/2009~_~_~_ROAD~_~_~_~_***TEST ONLY ***~_112.12~_0~_11.21~_123.33~_~_" &
            "Final~_AB301101~_0~_~_0~_0~_~_~_~_~_~_~_~_~_~_~_~_sales@sample-motors.example" &
            "~~RecordCount~_Part~_RefPart~_Description~_Status~_Ord~_Supp~_RefPrice~_Disc~_Price~_Total~_UID" &
            "~|0~_Z9Y~_93827621  ~_SPARK PLUG  ~_ORD~_1~_1~_7.99  ~_ ~_4.36  ~_4.36  ~_ " &
            "~|1~_AS9V~_9314409032939  ~_ECHLIN CONTACT SET  ~_ORD~_1~_1~_ ~_ ~_3.69  ~_3.69  ~_ " &
            "~|2~_Z9Y~_9315466104690  ~_ACL VRS KIT  ~_ORD~_1~_1~_ ~_ ~_115.28  ~_115.28  ~_"
            DBLocation = "d:\freetime"
        End If
        ' origdx keeps the text before any substitution; it is what UpdateCustomerOrder receives
        ' alongside the parsed DataSet.
        Dim origdx As String = dx
        ' Every "^" becomes "&" across the whole string, so no parsed value can contain "^", which
        ' the CSV export uses as its separator.
        dx = dx.Replace("^", "&").Replace("`", "<")
        Dim SectionDivider As String = Chr(149)
        Dim RowDivider As String = Chr(151)
        Dim EndDivider As String = Chr(155)
        ' The two-character markers become single characters so Split can cut on them. "~~" must
        ' go first: in "~~_" this gives a SectionDivider followed by "_", whereas replacing "~_"
        ' first would leave "~" plus a RowDivider.
        dx = dx.Replace("~~", SectionDivider)
        dx = dx.Replace("~_", RowDivider)
        dx = dx.Replace("~|", EndDivider)
        ' Split with a String argument uses its first character. Element 0 is the header section
        ' and element 1 the lines; input without "~~" has no element 1, and indexing it throws.
        dxall = dx.Split(SectionDivider)
        dxh = dxall(0)
        dx = dxall(1)

        ' The New DataTable assignments are discarded because CreateDataTableFromDX supplies the
        ' tables; the names Pbstrans and Stktrans are the keys the export helpers look the tables
        ' up by.
        dxtable = New DataTable
        dxtable = CreateDataTableFromDX(dx)
        dxtable.TableName = "Stktrans"
        PBS = New DataTable
        PBS = CreateDataTableFromDX(dxh)
        PBS.TableName = "Pbstrans"

        ds = New DataSet("CustomerOrder")
        ds.Tables.Add(PBS)
        ds.Tables.Add(dxtable)

        ' Status is read from the first header row, and only its first letter is used below.
        status = Trim(ds.Tables("Pbstrans").Rows(0)("Status"))

        ' The first attempt passes False as the last argument. A result starting with "!" triggers
        ' one retry after Delay with True, and the retry's result is kept whatever it is.
        Dim result = UpdateCustomerOrder(ds, DBLocation, origdx, False, 0, "", False)

        If Mid(result, 1, 1) = "!" Then
            Delay()
            result = UpdateCustomerOrder(ds, DBLocation, origdx, False, 0, "", True)
        End If

        If Mid(result, 1, 1) <> "!" Then
            ' Orders whose status starts with "O" in either case are posted but not exported. For
            ' example, "Open" skips the exports and "Final" runs them.
            If UCase(Mid(status, 1, 1)) <> "O" Then
                Dim path = DBLocation & "\POLData"
                Dim dirPOLInfo As DirectoryInfo = New DirectoryInfo(path)
                Dim dirPOLHistoryInfo As DirectoryInfo = New DirectoryInfo(path & "\History")

                ' The CSV goes to DBLocation\POLData and, only when that folder exists, also to
                ' its History subfolder; a History folder without POLData gets nothing.
                If dirPOLInfo.Exists = True Then
                    ' The posting result is passed as the pack-slip number, so it names the CO_
                    ' file.
                    UpdateCustomerOrderAsCSV(ds, path, result)
                    If dirPOLHistoryInfo.Exists = True Then
                        UpdateCustomerOrderAsCSV(ds, path & "\History", result)
                    End If
                End If

                path = "D:\ExpData"
                Dim OrderPath = "C:\InetPub\wwwroot\peachonline\History"
                Dim dirInfo As DirectoryInfo = New DirectoryInfo(path)
                Dim dirOrderInfo As DirectoryInfo = New DirectoryInfo(OrderPath)

                ' The .soi file goes to D:\ExpData if it exists, else to c:\ExpData. The web
                ' History copy is written only when one of those two exists as well.
                If dirInfo.Exists = True Then
                    ' The CSV is written first because UpdateCustomerOrderAsFile merges duplicate
                    ' parts inside the shared Stktrans table; a CSV written afterwards would show
                    ' merged quantities.
                    UpdateCustomerOrderAsFile(ds, DBLocation, result, path)
                    If dirOrderInfo.Exists = True Then
                        UpdateCustomerOrderAsFile(ds, DBLocation, result, OrderPath)
                    End If
                Else
                    path = "c:\ExpData"
                    dirInfo = New DirectoryInfo(path)

                    If dirInfo.Exists = True Then
                        UpdateCustomerOrderAsFile(ds, DBLocation, result, path)
                        If dirOrderInfo.Exists = True Then
                            UpdateCustomerOrderAsFile(ds, DBLocation, result, OrderPath)
                        End If
                    End If
                End If
            End If
        End If

        Return result

    End Function

    ''' <summary>
    ''' Parses dx the same way as UpdateCustomerOrderDX but with no sample default, no retry and no
    ''' exports. The log flag, posting UID and transaction ID go straight to UpdateCustomerOrder,
    ''' with False as the last argument.
    ''' </summary>
    Friend Function UpdatePOLOrder(ByVal dx As String, ByVal DBLocation As String, ByVal trnID As String, ByVal suppressLogFile As Boolean, ByVal postingUID As Double, ByVal transactionID As String) As String
        Dim dxall() As String
        Dim dxh As String
        Dim dxtable As System.Data.DataTable

        Dim origdx As String = dx
        dx = dx.Replace("^", "&").Replace("`", "<")
        Dim SectionDivider As String = Chr(149)
        Dim RowDivider As String = Chr(151)
        Dim EndDivider As String = Chr(155)
        dx = dx.Replace("~~", SectionDivider)
        dx = dx.Replace("~_", RowDivider)
        dx = dx.Replace("~|", EndDivider)
        dxall = dx.Split(SectionDivider)
        dxh = dxall(0)
        dx = dxall(1)

        dxtable = New DataTable
        dxtable = CreateDataTableFromDX(dx)
        dxtable.TableName = "Stktrans"
        Dim PBS As DataTable = New DataTable
        PBS = CreateDataTableFromDX(dxh)
        PBS.TableName = "Pbstrans"

        Dim ds = New DataSet("CustomerOrder")
        ds.Tables.Add(PBS)
        ds.Tables.Add(dxtable)

        Dim result = UpdateCustomerOrder(ds, DBLocation, origdx, suppressLogFile, postingUID, transactionID, False)

        Return result
    End Function

    ''' <summary>
    ''' Writes &lt;PostingUID&gt;.soi into orderLocation: one pipe-separated header line, then one
    ''' line per orderable item. Returns PackSlipNo on success, or "!" plus the error message.
    ''' </summary>
    Friend Function UpdateCustomerOrderAsFile(ByVal customerorderds As DataSet, ByVal DBLocation As String, ByVal PackSlipNo As String, ByVal orderLocation As String) As String
        Dim fs As FileStream = Nothing
        Try
            Dim PBS = customerorderds.Tables("Pbstrans")
            Dim Stktrans = customerorderds.Tables("Stktrans")

            Dim rowindex As Integer
            Dim RefPart As String
            Dim ord As Integer
            Dim PartNo As String
            Dim Price As String
            Dim FinalString As String = ""
            Dim OrderString As String = ""
            Dim EndLine As String = "|"
            Dim DueDate As Date
            Dim total As Integer
            Dim rows As Integer
            Dim OrderID As String
            Dim courier As String
            Dim Email As Object
            Dim ConsNo As Long
            Dim qty As String
            Dim thispartno As String

            Dim PostingUID As String
            Dim PostingDate As String
            Dim Reference As String
            Dim TransactionID As String

            rows = Stktrans.Rows.Count
            DueDate = PBS.Rows(0)("DueDate")
            PostingDate = Now.ToString("ddMMyy")
            TransactionID = Now.ToString("HHmmss")
            Reference = PBS.Rows(0)("CustCode")
            OrderID = PBS.Rows(0)("OrderNo")
            courier = PBS.Rows(0)("Courier")
            Email = PBS.Rows(0)("Email")
            ' Adding 10000000 and overwriting the first digit with "0" left-pads the pack-slip
            ' number to eight digits. For example, "1234" gives 10001234, Str gives " 10001234",
            ' Trim drops the sign space, and the result is "00001234". A non-numeric value gives 0
            ' and "00000000".
            ConsNo = 10000000 + Val(PackSlipNo)
            PostingUID = Trim(Str(ConsNo))
            Mid(PostingUID, 1, 1) = "0"

            Dim orders(Stktrans.Rows.Count) As String

            'get ords lined up for matching 
            total = 0
            For rowindex = 0 To Stktrans.Rows.Count - 1
                orders(rowindex) = Stktrans.Rows(rowindex)("Part")
            Next

            ' Duplicate parts are folded into their first occurrence: each later row with the same
            ' Part adds its Ord to the first and is set to 0. For example, Z9Y 1, AS9V 1, Z9Y 1
            ' become Z9Y 2, AS9V 1, Z9Y 0. This changes the DataSet itself, so a second call sees
            ' merged values, and re-adding the zeroed rows changes nothing.
            For rowindex = 0 To Stktrans.Rows.Count - 1
                thispartno = Stktrans.Rows(rowindex)("Part")
                For ord = rowindex + 1 To Stktrans.Rows.Count - 1
                    If ord = rowindex Then Continue For
                    If orders(ord) = thispartno Then
                        Stktrans.Rows(rowindex)("Ord") = Val(Stktrans.Rows(rowindex)("Ord")) + Val(Stktrans.Rows(ord)("Ord"))
                        Stktrans.Rows(ord)("Ord") = 0
                    End If
                Next
            Next

            ' total counts only the rows the line loop will write: status not DTS or X, and Ord
            ' above zero. The header's record count therefore matches the number of lines.
            total = 0
            For rowindex = 0 To Stktrans.Rows.Count - 1
                If Stktrans.Rows(rowindex)("Status") <> "DTS" And Stktrans.Rows(rowindex)("Status") <> "X" And Val(Stktrans.Rows(rowindex)("Ord")) > 0 Then
                    total = total + 1
                End If
            Next


            'try order file

            Dim doc As String
            Dim docnameNOdash As String

            ' The file name uses only PostingUID, and FileMode.Create replaces an existing file of
            ' that name; the order number goes only into the name written inside the header.
            doc = PostingUID & ".soi"
            docnameNOdash = PostingUID
            ' An empty OrderNo sorts below "." and adds no suffix.
            If OrderID > "." Then
                'make this file unique - add order id
                docnameNOdash = PostingUID & "-" & OrderID
            End If

            ' FileShare.None keeps other processes from opening the file until it is closed.
            fs = New FileStream(orderLocation & "\" & doc, FileMode.Create, FileAccess.Write, FileShare.None)
            Dim sw As StreamWriter = New StreamWriter(fs)

            '1 UID
            FinalString = FinalString & "0" & EndLine

            '2 record  count
            FinalString = FinalString & Trim(Str(total)) & EndLine

            '3 'Posting Date
            FinalString = FinalString & PostingDate & EndLine

            '4 Transaction ID
            FinalString = FinalString & TransactionID & EndLine

            '5 Reference
            FinalString = FinalString & Reference & EndLine

            '6 doc
            FinalString = FinalString & docnameNOdash & EndLine

            '7 Description
            FinalString = FinalString & "" & EndLine

            '8 Status
            FinalString = FinalString & "" & EndLine

            '9 Date Posted
            FinalString = FinalString & "" & EndLine

            '10 Posting Detail Count
            FinalString = FinalString & "" & EndLine

            '11 DocID
            FinalString = FinalString & "" & EndLine

            '13 ConNote
            FinalString = FinalString & "" & EndLine

            '14 Rep In
            FinalString = FinalString & courier & EndLine

            '15 Reason
            FinalString = FinalString & "EDI Order" & EndLine

            '16 Cartons
            FinalString = FinalString & "" & EndLine

            FinalString = FinalString + Email + EndLine

            FinalString = FinalString & "" & EndLine

            ' The last header field is a fixed value and, unlike the others, has no trailing
            ' separator.
            FinalString = FinalString & "101270"

            sw.WriteLine(FinalString)


            ' total restarts as a sequence number, so lines are numbered 1 up to the header's
            ' count with no gaps for skipped rows. A line with merged quantity 2 at sequence 1
            ' reads "1|1|<RefPart>|<Part>||2||".
            total = 0
            For rowindex = 0 To Stktrans.Rows.Count - 1
                If Stktrans.Rows(rowindex)("Status") <> "DTS" And Stktrans.Rows(rowindex)("Status") <> "X" And Val(Stktrans.Rows(rowindex)("Ord")) > 0 Then
                    OrderString = ""
                    total = total + 1
                    RefPart = Stktrans.Rows(rowindex)("RefPart")
                    PartNo = Stktrans.Rows(rowindex)("Part")
                    ' Str(Val(...)) converts the text quantity to a number and back, so padding
                    ' such as "2  " becomes "2"; Str always writes "." as the decimal point.
                    qty = Trim(Str(Val(Stktrans.Rows(rowindex)("Ord"))))
                    Price = Trim(Str(Val(Stktrans.Rows(rowindex)("Price"))))
                    OrderString = OrderString & "1" & EndLine
                    OrderString = OrderString & Trim(Str(total)) & EndLine
                    OrderString = OrderString & RefPart & EndLine
                    OrderString = OrderString & PartNo & EndLine
                    OrderString = OrderString & EndLine
                    OrderString = OrderString & qty & EndLine
                    OrderString = OrderString & EndLine
                    OrderString = OrderString & ""
                    sw.WriteLine(OrderString)
                End If
            Next

            ' Closing the writer also closes fs. The Finally clause closes fs again so the handle
            ' is released when an exception skips these lines.
            sw.Flush()
            sw.Close()
            fs.Close()

            Return PackSlipNo
        Catch ex As Exception
            ' Failures are logged under the class and method name and returned with the "!" prefix
            ' rather than thrown.
            LogError(MyClass.GetType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message)
            Return "!" & ex.Message
        Finally
            If fs IsNot Nothing Then fs.Close()

        End Try
    End Function

    ''' <summary>
    ''' Writes CO_&lt;PackSlipNo&gt;.txt into OrderPath as "^"-separated text: a fixed line naming
    ''' the eight columns, then one row per line item. Returns PackSlipNo, or "!" plus the error
    ''' message.
    ''' </summary>
    Friend Function UpdateCustomerOrderAsCSV(ByVal customerorderds As DataSet, ByVal OrderPath As String, ByVal PackSlipNo As String) As String

        Dim fs As FileStream = Nothing
        Try
            Dim PBS = customerorderds.Tables("Pbstrans")
            Dim Stktrans = customerorderds.Tables("Stktrans")

            Dim rowindex As Integer
            Dim RefPart As String
            Dim CustCode As String
            Dim Part As String
            Dim Price As String
            Dim FinalString As String = ""
            Dim SectionDivider As String = "^"
            Dim Quantity As String
            Dim OrderID As String
            Dim OrderDate As Date
            Dim PostingDate As String
            Dim TransactionID As String
            Dim total As Integer
            Dim courier As String
            Dim Message As String


            total = Stktrans.Rows.Count
            ' DueDate from the header fills the Date column.
            OrderDate = PBS.Rows(0)("DueDate")
            PostingDate = Now.ToString("ddMMyy")
            TransactionID = Now.ToString("hhmmss")
            CustCode = PBS.Rows(0)("CustCode")
            OrderID = PBS.Rows(0)("OrderNo")
            courier = PBS.Rows(0)("Courier")
            Message = PBS.Rows(0)("Message")

            fs = New FileStream(OrderPath & "\CO_" & PackSlipNo & ".txt", FileMode.Create, FileAccess.Write, FileShare.None)
            Dim sw As StreamWriter = New StreamWriter(fs)

            FinalString = ""
            FinalString = FinalString & "CustCode" & SectionDivider
            FinalString = FinalString & "Date" & SectionDivider
            FinalString = FinalString & "OrderNo" & SectionDivider
            FinalString = FinalString & "PackSlipNo" & SectionDivider
            FinalString = FinalString & "Part" & SectionDivider
            FinalString = FinalString & "Qty" & SectionDivider
            FinalString = FinalString & "Price" & SectionDivider
            FinalString = FinalString & "Message"

            sw.WriteLine(FinalString)

            For rowindex = 0 To Stktrans.Rows.Count - 1
                ' A Part that is empty or only spaces trims to "", which sorts below "!" and is
                ' skipped, as are rows without a positive quantity. Unlike the .soi file, DTS and
                ' X rows are kept here, and Price is written.
                If Trim(Stktrans.Rows(rowindex)("Part")) > "!" And Val(Stktrans.Rows(rowindex)("Ord")) > 0 Then
                    FinalString = ""
                    RefPart = Stktrans.Rows(rowindex)("RefPart")
                    Part = Stktrans.Rows(rowindex)("Part")
                    Quantity = Trim(Str(Val(Stktrans.Rows(rowindex)("Ord"))))
                    Price = Trim(Str(Val(Stktrans.Rows(rowindex)("Price"))))

                    FinalString = ""
                    FinalString = FinalString & CustCode & SectionDivider
                    ' OrderDate is a Date, so concatenation formats it in the current culture's
                    ' default date format.
                    FinalString = FinalString & OrderDate & SectionDivider
                    FinalString = FinalString & OrderID & SectionDivider
                    FinalString = FinalString & PackSlipNo & SectionDivider
                    FinalString = FinalString & Part & SectionDivider
                    FinalString = FinalString & Quantity & SectionDivider
                    FinalString = FinalString & Price & SectionDivider
                    ' The header row's Message repeats on every line.
                    FinalString = FinalString & Message & ""

                    sw.WriteLine(FinalString)
                End If

            Next
            sw.Flush()
            sw.Close()
            fs.Close()

            Return PackSlipNo
        Catch ex As Exception
            LogError(MyClass.GetType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message)
            Return "!" & ex.Message
        Finally
            If fs IsNot Nothing Then fs.Close()

        End Try
    End Function


    ''' <summary>
    ''' Posts a DataSet the caller has already built, with dxTrn as the original text, default
    ''' logging arguments, and no retry or exports.
    ''' </summary>
    Friend Function UpdateCustomerOrderDS(ByVal ds As System.Data.DataSet, ByVal DBLocation As String, ByVal dxTrn As String) As String

        Dim result = UpdateCustomerOrder(ds, DBLocation, dxTrn, False, 0, "", False)

        Return result
    End Function

End Class
