' Turns a tilde-delimited order string into a two-table DataSet, passes it to UpdateCustomerOrder,
' and exports successful orders to whichever export folders exist on the server.
' UpdateCustomerOrderDX and UpdatePOLOrder decode the same way: the first '~~' segment becomes the
' Pbstrans header table and the second becomes the Stktrans line table, both built by
' CreateDataTableFromDX. A result from UpdateCustomerOrder that starts with '!' means failure. Any
' other result is used as the pack slip number that names the export files.
' UpdateCustomerOrderAsCSV writes a caret-separated copy and UpdateCustomerOrderAsFile a
' pipe-separated .soi file; both read Pbstrans row 0 and return '!'-prefixed text on error.
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Web
Imports System.Data.SqlClient
Imports System.Web.Mail
Imports System.Convert
Imports System.IO
Imports System.Xml.Serialization

Partial Public Class WelriNia
    Inherits QuasaNo.JalneRio

    ''' <summary>
    ''' Decodes the order, saves it with one retry and, unless its status begins with 'O', writes
    ''' the export files; the returned text comes from UpdateCustomerOrder alone.
    ''' </summary>
    Friend Function UpdateCustomerOrderDX(ByVal dx As String, ByVal DBLocation As String) As String

        ' With no input, a built-in sample order and a default data location are used, so the
        ' method can be run without arguments.
        If dx = "" Then
            dx = "UID~_CustCode~_BillTo~_Name~_Address1~_Address2~_Address3~_DelName~_DelAd1~_DelAd2~_DelAd3~_PackSlip~_OrderNo~_DueDate~_Reference~_SalesMan~_Courier~_ConNote~_Cartons~_Weight~_Message~_SubTotal~_Freight~_GST~_Total~_Area~_Status~_UserID~_Paid~_PmtMethod~_Tendered~_Change~_InvoicedBy~_PackedBy~_CheckedBy~_CashDiscRate~_CashDiscAmount~_CommRate~_CommAmount~_PayDays~_PayDate~_DeptCode~_GLCode~_Email~|0~_301101~_301101~_Sample Motors Eastfield~_ ~_ ~_   ~_Sample Motors Eastfield~_ ~_ ~_   ~_~_TEST***~_21/Aug/2009~_~_~_ROAD~_~_~_~_***TEST ONLY ***~_112.12~_0~_11.21~_123.33~_~_Final~_AB301101~_0~_~_0~_0~_~_~_~_~_~_~_~_~_~_~_~_sales@eastfield.example~~RecordCount~_Part~_RefPart~_Description~_Status~_Ord~_Supp~_RefPrice~_Disc~_Price~_Total~_UID~|0~_Z9Y~_93827621  ~_SPARK PLUG  ~_ORD~_1~_1~_7.99  ~_ ~_4.36  ~_4.36  ~_ ~|1~_AS9V~_9314409032939  ~_ECHLIN CONTACT SET  ~_ORD~_1~_1~_ ~_ ~_3.69  ~_3.69  ~_ ~|2~_Z9Y~_9315466104690  ~_ACL VRS KIT  ~_ORD~_1~_1~_ ~_ ~_115.28  ~_115.28  ~_"
            DBLocation = "d:\freetime"
        End If

        ' strFF keeps the raw, still-escaped text; UpdateCustomerOrder receives it as its third
        ' argument, while the dataset is built from the decoded copy.
        Dim strFF As String = dx
        ' Undoes transport escaping: '^' stands for '&' and '`' for '<'. The licence routines in
        ' WelriNia.UpdateGLBalance.vb apply the same mapping in the other direction when they
        ' build queries.
        dx = dx.Replace("^", "&")
        dx = dx.Replace("`", "<")
        ' Each two-character marker is swapped for one of these single control characters so that
        ' Split can cut on one character; order text must not contain them, or Split would cut
        ' there as well.
        Dim DXSeparator As String = Chr(149)
        Dim DXColumnSeparator As String = Chr(151)
        Dim DXTableSeparator As String = Chr(155)

        Dim strDX() As String
        Dim strDXStktrans As String
        Dim dtaDXStktrans As DataTable
        Dim dtaDXPbstrans As DataTable
        Dim dstDX As DataSet
        Dim strDXStatus As String
        Dim strReturnValue As String

        ' '~~' is replaced first: in text such as '~~_', replacing '~_' first would use up the
        ' second tilde and lose the table break.
        dx = dx.Replace("~~", DXSeparator)

        dx = dx.Replace("~_", DXColumnSeparator)
        dx = dx.Replace("~|", DXTableSeparator)

        ' Split with a String argument uses its first character. Segment 0 is the header and
        ' segment 1 holds the lines; input with no '~~' throws when strDX(1) is read, and any
        ' further segments are ignored.
        strDX = dx.Split(DXSeparator)
        ' Despite its name, strDXStktrans holds the header segment, which becomes the Pbstrans
        ' table below.
        strDXStktrans = strDX(0)
        dx = strDX(1)
        dtaDXStktrans = New DataTable
        dtaDXStktrans = CreateDataTableFromDX(dx)
        dtaDXStktrans.TableName = "Stktrans"

        dtaDXPbstrans = New DataTable
        dtaDXPbstrans = CreateDataTableFromDX(strDXStktrans)
        dtaDXPbstrans.TableName = "Pbstrans"

        ' The tables are looked up later by these names ("Pbstrans", "Stktrans") in both export
        ' methods, so the names must not change.
        dstDX = New DataSet("CustomerOrder")
        dstDX.Tables.Add(dtaDXPbstrans)
        dstDX.Tables.Add(dtaDXStktrans)


        ' Status is read from header row 0 before the update and is trimmed so that leading spaces
        ' don't hide its first letter; an empty header table throws here.
        strDXStatus = Trim(dstDX.Tables("Pbstrans").Rows(0).Item("Status"))
        strReturnValue = UpdateCustomerOrder(dstDX, DBLocation, strFF, False, 0, "", False)

        ' A leading '!' marks failure. The call is retried once after Delay, with its last flag
        ' set to True, and the second result is kept whether or not it also failed.
        If Mid(strReturnValue, 1, 1) = "!" Then
            Delay()
            strReturnValue = UpdateCustomerOrder(dstDX, DBLocation, strFF, False, 0, "", True)
        End If


        If Mid(strReturnValue, 1, 1) <> "!" Then
            ' Only non-'O' statuses are exported, in either case; the sample's "Final" qualifies.
            If UCase(Mid(strDXStatus, 1, 1)) <> "O" Then
                ' The CSV goes into the POLData subfolder of DBLocation and a second copy into its
                ' History subfolder, but only when the folders exist; History is never checked if
                ' POLData is missing.
                Dim strPOLorderLocation As String = DBLocation & "\POLData"
                Dim PolDirInfo As New System.IO.DirectoryInfo(strPOLorderLocation)
                Dim PolHistoryDirInfo As New System.IO.DirectoryInfo(strPOLorderLocation & "\History")

                If PolDirInfo.Exists Then
                    ' The CSV exports run before UpdateCustomerOrderAsFile, which merges duplicate
                    ' part quantities inside dstDX, so the CSV files still show the original
                    ' lines.
                    UpdateCustomerOrderAsCSV(dstDX, strPOLorderLocation, strReturnValue)
                    If PolHistoryDirInfo.Exists Then
                        UpdateCustomerOrderAsCSV(dstDX, strPOLorderLocation & "\History", strReturnValue)
                    End If
                End If

                ' A fixed export folder on drive D is tried first and the same folder on drive C
                ' as a fallback. The .soi file is written there and, if the web history folder
                ' exists, written again there as a second copy; nothing is moved.
                strPOLorderLocation = "D:\ExpData"
                Dim orderLocation As String = "C:\InetPub\wwwroot\peachonline\History"
                Dim orderDirInfo As New System.IO.DirectoryInfo(strPOLorderLocation)
                Dim historyDirInfo As New System.IO.DirectoryInfo(orderLocation)
                If orderDirInfo.Exists Then
                    'order location exists: write and move to history if possible
                    UpdateCustomerOrderAsFile(dstDX, DBLocation, strReturnValue, strPOLorderLocation)
                    If historyDirInfo.Exists Then
                        UpdateCustomerOrderAsFile(dstDX, DBLocation, strReturnValue, orderLocation)
                    End If
                Else
                    strPOLorderLocation = "c:\ExpData"
                    orderDirInfo = New System.IO.DirectoryInfo(strPOLorderLocation)
                    If orderDirInfo.Exists Then
                        'order location exists: write and move to history if possible
                        UpdateCustomerOrderAsFile(dstDX, DBLocation, strReturnValue, strPOLorderLocation)
                        If historyDirInfo.Exists Then
                            UpdateCustomerOrderAsFile(dstDX, DBLocation, strReturnValue, orderLocation)
                        End If
                    End If
                End If
            End If
        End If
        ' Export results (each '!'-prefixed on error) are discarded and never change the value
        ' returned.
        Return strReturnValue

    End Function

    ''' <summary>
    ''' Same decoding as UpdateCustomerOrderDX, but with a single attempt, no export and no sample
    ''' input; suppressLogFile, postingUID and transactionID are forwarded, with the raw text in
    ''' strTmpDx as the third argument.
    ''' </summary>
    Friend Function UpdatePOLOrder(ByVal dx As String, ByVal DBLocation As String, ByVal trnID As String, ByVal suppressLogFile As Boolean, ByVal postingUID As Double, ByVal transactionID As String) As String
        Dim strTmpDx As String = dx

        dx = dx.Replace("^", "&")
        dx = dx.Replace("`", "<")
        Dim DXSeparator As String = Chr(149)
        Dim DXColumnSeparator As String = Chr(151)
        Dim DXTableSeparator As String = Chr(155)

        Dim strDX() As String
        Dim strDXStktrans As String
        Dim dtaDXStktrans As DataTable
        Dim dtaDXPbstrans As DataTable
        Dim dstDX As DataSet
        Dim strReturnValue As String

        dx = dx.Replace("~~", DXSeparator)

        dx = dx.Replace("~_", DXColumnSeparator)
        dx = dx.Replace("~|", DXTableSeparator)

        strDX = dx.Split(DXSeparator)
        strDXStktrans = strDX(0)
        dx = strDX(1)
        dtaDXStktrans = New DataTable
        dtaDXStktrans = CreateDataTableFromDX(dx)
        dtaDXStktrans.TableName = "Stktrans"

        dtaDXPbstrans = New DataTable
        dtaDXPbstrans = CreateDataTableFromDX(strDXStktrans)
        dtaDXPbstrans.TableName = "Pbstrans"

        dstDX = New DataSet("CustomerOrder")
        dstDX.Tables.Add(dtaDXPbstrans)
        dstDX.Tables.Add(dtaDXStktrans)

        strReturnValue = UpdateCustomerOrder(dstDX, DBLocation, strTmpDx, suppressLogFile, postingUID, transactionID, False)

        Return strReturnValue

    End Function


    ''' <summary>
    ''' Writes one .soi file named from PackSlipNo: a header line, then one line per order line that
    ''' is still active. Returns PackSlipNo, or '!' plus the message on error. It changes Ord values
    ''' in the caller's dataset.
    ''' </summary>
    Friend Function UpdateCustomerOrderAsFile(ByVal customerorderds As DataSet, ByVal DBLocation As String, ByVal PackSlipNo As String, ByVal orderLocation As String) As String

        Dim rowno As Integer
        Dim orderfile As FileStream = Nothing

        Try
            Dim customerorderTbl As DataTable = customerorderds.Tables("Pbstrans")
            Dim customerordertransTbl As DataTable = customerorderds.Tables("Stktrans")


            Dim strFilename As String
            Dim strPBS As String = ""
            Dim strStock As String = ""
            Dim strSeparator As String = "|"
            Dim IntRows As Integer = customerordertransTbl.Rows.Count
            Dim datDueDate As Date
            Dim strDueDate As String
            Dim strDate As String
            Dim strCustCode As String
            Dim strOrderNo As String
            Dim strCourier As String
            Dim strEmail As Object

            ' DueDate must convert to Date or the catch block handles it, yet the file uses the
            ' current date and time instead.
            datDueDate = customerorderTbl.Rows(0).Item("DueDate")
            '20120106 - ignore user - use current date

            strDueDate = Now.ToString("ddMMyy")
            ' strDueDate is day-month-year and strDate is a 24-hour time, both taken from the
            ' clock at write time.
            strDate = Now.ToString("HHmmss")

            strCustCode = customerorderTbl.Rows(0).Item("CustCode")
            strOrderNo = customerorderTbl.Rows(0).Item("OrderNo")
            strCourier = customerorderTbl.Rows(0).Item("Courier")
            strEmail = customerorderTbl.Rows(0).Item("Email")
            ' Example: PackSlipNo "1234" gives 10001234; Str adds a leading space, Trim removes
            ' it, and the first digit is forced to '0', giving "00001234". A non-numeric slip
            ' gives "00000000".
            Dim maxPart As Long = 10000000 + Val(PackSlipNo)
            Dim strCustBin As String = Trim(Str(maxPart))
            Mid(strCustBin, 1, 1) = "0"
            Dim OrderLineNo As Integer
            Dim strPart As String
            Dim strPrice As String

            ' Part codes are copied before merging so that comparisons use the original codes.
            Dim strPartArr(customerordertransTbl.Rows.Count) As String
            Dim rowno1, rowno2 As Integer
            OrderLineNo = 0
            For rowno = 0 To customerordertransTbl.Rows.Count - 1
                strPartArr(rowno) = customerordertransTbl.Rows(rowno).Item("Part")
            Next
            ' For each row, every later row with the same Part adds its Ord to the first and is
            ' set to 0, so it fails the Ord > 0 filter. In the sample, Z9Y rows 0 and 2 (1 each)
            ' become 2 and 0. Merging again only adds zeros, so a second call writes the same
            ' lines.
            For rowno1 = 0 To customerordertransTbl.Rows.Count - 1
                strPart = customerordertransTbl.Rows(rowno1).Item("Part")
                For rowno2 = rowno1 + 1 To customerordertransTbl.Rows.Count - 1
                    If rowno2 <> rowno1 Then
                        If strPartArr(rowno2) = strPart Then
                            'add second and kill second
                            customerordertransTbl.Rows(rowno1).Item("Ord") = Val(customerordertransTbl.Rows(rowno1).Item("Ord")) + Val(customerordertransTbl.Rows(rowno2).Item("Ord"))
                            customerordertransTbl.Rows(rowno2).Item("Ord") = 0
                        End If
                    End If
                Next
            Next
            ' The count uses the same filter as the writing loop below, so the header's line count
            ' equals the number of lines written.
            OrderLineNo = 0
            For rowno = 0 To customerordertransTbl.Rows.Count - 1
                If customerordertransTbl.Rows(rowno).Item("Status") <> "DTS" And _
                    customerordertransTbl.Rows(rowno).Item("Status") <> "X" And _
                    Val(customerordertransTbl.Rows(rowno).Item("Ord")) > 0 Then OrderLineNo = OrderLineNo + 1
            Next

            strFilename = strCustBin & ".soi"
            Dim strShortPackslipNo As String = strCustBin

            ' String comparison: an order number that sorts after "." is appended, e.g. "TEST***"
            ' gives "00001234-TEST***"; an empty one leaves the bare number.
            If strOrderNo > "." Then strShortPackslipNo = strCustBin & "-" & strOrderNo

            ' FileMode.Create overwrites an earlier file for the same pack slip, and
            ' FileShare.None locks it while writing.
            orderfile = New FileStream(orderLocation & "\" & strFilename, FileMode.Create, FileAccess.Write, FileShare.None)
            Dim orderwriter As New StreamWriter(orderfile)

            ' Header record: type 0, line count, date, time, customer, pack slip reference, six
            ' empty fields, courier, the literal "EDI Order", an empty field, email, an empty
            ' field and a fixed final value.
            strPBS = strPBS & "0" & strSeparator
            strPBS = strPBS & Trim(Str(OrderLineNo)) & strSeparator
            strPBS = strPBS & strDueDate & strSeparator
            strPBS = strPBS & strDate & strSeparator
            strPBS = strPBS & strCustCode & strSeparator
            strPBS = strPBS & strShortPackslipNo & strSeparator
            strPBS = strPBS & strSeparator
            strPBS = strPBS & strSeparator
            strPBS = strPBS & strSeparator
            strPBS = strPBS & strSeparator
            strPBS = strPBS & strSeparator
            strPBS = strPBS & strSeparator
            strPBS = strPBS & strCourier & strSeparator
            strPBS = strPBS & "EDI Order" & strSeparator
            strPBS = strPBS & strSeparator
            strPBS = strPBS + strEmail + strSeparator
            strPBS = strPBS & strSeparator
            strPBS = strPBS & "101270"

            orderwriter.WriteLine(strPBS)

            OrderLineNo = 0
            For rowno = 0 To customerordertransTbl.Rows.Count - 1
                If customerordertransTbl.Rows(rowno).Item("Status") <> "DTS" And _
                    customerordertransTbl.Rows(rowno).Item("Status") <> "X" And _
                    Val(customerordertransTbl.Rows(rowno).Item("Ord")) > 0 Then

                    ' Line record: type 1, a line number counting from 1, RefPart, Part, an empty
                    ' field, quantity, and two empty fields at the end.
                    strStock = ""
                    OrderLineNo = OrderLineNo + 1
                    Dim strRefPart As String
                    Dim strOrderQty As String

                    strRefPart = customerordertransTbl.Rows(rowno).Item("RefPart")
                    strPart = customerordertransTbl.Rows(rowno).Item("Part")
                    ' Val, Str and Trim normalise the quantity, e.g. " 2 " becomes "2".
                    strOrderQty = Trim(Str(Val(customerordertransTbl.Rows(rowno).Item("Ord"))))
                    strPrice = Trim(Str(Val(customerordertransTbl.Rows(rowno).Item("Price"))))

                    strStock = strStock & "1" & strSeparator
                    strStock = strStock & Trim(Str(OrderLineNo)) & strSeparator
                    strStock = strStock & strRefPart & strSeparator
                    strStock = strStock & strPart & strSeparator
                    strStock = strStock & strSeparator
                    strStock = strStock & strOrderQty & strSeparator
                    strStock = strStock & strSeparator
                    strStock = strStock & ""

                    orderwriter.WriteLine(strStock)
                End If
            Next

            orderwriter.Flush()
            orderwriter.Close()
            orderfile.Close()

            Return PackSlipNo

        Catch e As Exception
            ' On failure the error is logged, the stream is closed if it was opened, and '!' plus
            ' the message is returned.
            PBS.LogError(Me.GetType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name, e.Message)
            If orderfile IsNot Nothing Then orderfile.Close()

            Return "!" & e.Message

        End Try

    End Function

    ''' <summary>
    ''' Writes CO_&lt;PackSlipNo&gt;.txt with '^' separators: a row of column names, then one row
    ''' per line item; each row repeats the customer, due date, order number, pack slip and the
    ''' header's Message.
    ''' </summary>
    Friend Function UpdateCustomerOrderAsCSV(ByVal customerorderds As DataSet, ByVal OrderPath As String, ByVal PackSlipNo As String) As String

        Dim rowno As Integer
        Dim flhorder As FileStream = Nothing

        Try
            Dim customerorderTbl As DataTable = customerorderds.Tables("Pbstrans")
            Dim customerordertransTbl As DataTable = customerorderds.Tables("Stktrans")
            Dim strSeparator As String = "^"
            Dim IntRows As Integer = customerordertransTbl.Rows.Count
            Dim datDueDate As Date
            Dim strDueDate As String
            Dim strDate As String
            Dim strCustCode As String
            Dim strOrderNo As String
            Dim strCourier As String
            Dim strNotes As String

            datDueDate = customerorderTbl.Rows(0).Item("DueDate")
            '20120106 - ignore user - use current date

            strDueDate = Now.ToString("ddMMyy")
            strDate = Now.ToString("hhmmss")

            strCustCode = customerorderTbl.Rows(0).Item("CustCode")
            strOrderNo = customerorderTbl.Rows(0).Item("OrderNo")
            strCourier = customerorderTbl.Rows(0).Item("Courier")
            strNotes = customerorderTbl.Rows(0).Item("Message")

            flhorder = New FileStream((OrderPath) & "\CO_" & PackSlipNo & ".txt", FileMode.Create, FileAccess.Write, FileShare.None)
            Dim swhorder As New StreamWriter(flhorder)
            Dim strPart As String,
                strOrd As String,
                strPrice As String,
                strRefPart As String,
                strCSV As String = ""

            strCSV = strCSV & "CustCode" & strSeparator
            strCSV = strCSV & "Date" & strSeparator
            strCSV = strCSV & "OrderNo" & strSeparator
            strCSV = strCSV & "PackSlipNo" & strSeparator
            strCSV = strCSV & "Part" & strSeparator
            strCSV = strCSV & "Qty" & strSeparator
            strCSV = strCSV & "Price" & strSeparator
            strCSV = strCSV & "Message"

            swhorder.WriteLine(strCSV)

            For rowno = 0 To customerordertransTbl.Rows.Count - 1
                ' Trim(Part) > "!" drops blank part codes. Status is not checked here, unlike the
                ' .soi file, so DTS and X lines with a positive Ord are included.
                If Trim(customerordertransTbl.Rows(rowno).Item("Part")) > "!" And Val(customerordertransTbl.Rows(rowno).Item("Ord")) > 0 Then
                    strCSV = ""
                    strRefPart = customerordertransTbl.Rows(rowno).Item("RefPart")
                    strPart = customerordertransTbl.Rows(rowno).Item("Part")
                    strOrd = Trim(Str(Val(customerordertransTbl.Rows(rowno).Item("Ord"))))
                    strPrice = Trim(Str(Val(customerordertransTbl.Rows(rowno).Item("Price"))))
                    strCSV = ""
                    strCSV = strCSV & strCustCode & strSeparator
                    ' The Date column is the order's DueDate converted by CStr in the current
                    ' culture, not today's date.
                    strCSV = strCSV & CStr(datDueDate) & strSeparator
                    strCSV = strCSV & strOrderNo & strSeparator
                    strCSV = strCSV & PackSlipNo & strSeparator
                    strCSV = strCSV & strPart & strSeparator
                    strCSV = strCSV & strOrd & strSeparator
                    strCSV = strCSV & strPrice & strSeparator
                    strCSV = strCSV & strNotes

                    swhorder.WriteLine(strCSV)
                End If

            Next
            swhorder.Flush()
            swhorder.Close()
            flhorder.Close()

            Return PackSlipNo

        Catch e As Exception
            PBS.LogError(Me.GetType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name, e.Message)
            If flhorder IsNot Nothing Then flhorder.Close()

            Return "!" & e.Message

        End Try
    End Function

    ''' <summary>
    ''' For callers that already hold a DataSet: no decoding, retry or export, and dxTrn is passed
    ''' in the raw-text position.
    ''' </summary>
    Friend Function UpdateCustomerOrderDS(ByVal ds As DataSet, ByVal DBLocation As String, ByVal dxTrn As String) As String
        Dim strUpdateCustomerOrder As String

        strUpdateCustomerOrder = UpdateCustomerOrder(ds, DBLocation, dxTrn, False, 0, "", False)
        Return strUpdateCustomerOrder

    End Function

End Class
