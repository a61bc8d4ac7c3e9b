' Connects a point-of-sale client to a back-office Access database for customer lookup, order
' entry, sales export and option lookup. Each entry point first checks the caller's access code
' with ValidatePwd, then re-reads the database folder from the first line of renneza.ini beside
' the application into dbLcn. Reads go through GetPBSData and order lines are written through DAO
' recordsets. Option values are loaded once into dsUserList and shared by the option getters.
' Errors come back in the result itself: strings and DataSet names that begin with "!" carry the
' message, and the order wrappers use that prefix to decide on one delayed retry.
Option Strict Off
Imports System
Imports System.Web.Mail
Imports System.Math
Imports System.Xml
Imports System.Xml.Serialization
Imports System.IO
Imports System.Reflection
Imports System.Threading.Thread
Imports Microsoft.Office.Interop.Access.Dao

Partial Friend Class RennezaData
    Dim ShortTimeout As Boolean
    ''' <summary>
    ''' GetStatus lowers this to 10, and because it is an instance field the lower value stays for
    ''' later calls on the same object.
    ''' </summary>
    Dim TimeoutVal As Integer = 60 '60 seconds default

    Dim DsResult As DataSet
    Dim ReqDs As New DataSet
    Dim RespRow() As DataRow
    Dim RetDs As New DataSet
    ''' <summary>
    ''' ReqDs is created on the line above, and field initialisers run in declaration order, so both
    ''' tables exist as soon as the instance is built.
    ''' </summary>
    Dim RequestTable As DataTable = ReqDs.Tables.Add("RequestTable")
    Dim PartsRequestTable As DataTable = ReqDs.Tables.Add("PartsRequestTable")

    Dim CustomerDisc As String
    Dim CRefPrice As Double

    Dim errorMessage As String = ""
    Dim CustomerEmail As String = ""

#Region "PBS Declarations"
    ''' <summary>
    ''' Appended after ";pwd=" in the DAO connect string when CreateOrder opens PBS.Mdb.
    ''' </summary>
    Dim dbPwd As String = "DB_PASSWORD_PLACEHOLDER"
    ''' <summary>
    ''' Takes the first line of renneza.ini as the database folder if the file exists, otherwise the
    ''' default folder; most entry points read the file again, so edits take effect without a
    ''' restart.
    ''' </summary>
    Dim dbLcn As String = If(File.Exists(AppDomain.CurrentDomain.BaseDirectory & "renneza.ini"), File.ReadAllLines(AppDomain.CurrentDomain.BaseDirectory & "renneza.ini")(0), "c:\pbsvb")
    Dim dbOpen As Boolean = False
    Dim promoLine As Boolean = False
    Dim specialPrice As Boolean = False

    ''' <summary>
    ''' Stays empty until GetUserListOption first runs; a table count of zero is how that method
    ''' knows it still has to query.
    ''' </summary>
    Dim dsUserList As New System.Data.DataSet
#End Region

    Private dsThreadResult As DataSet

    ''' <summary>
    ''' Pwd is untyped, so the comparisons are late-bound under Option Strict Off; it passes when it
    ''' equals the first literal exactly or when its lower-cased form equals the second, and Or
    ''' evaluates both tests.
    ''' </summary>
    Private Function ValidatePwd(ByVal Pwd) As Boolean
        'Add your code here to manage access to your service

        If Pwd = "ACCESS_CODE_PLACEHOLDER" Or LCase(Pwd) = "access_code_placeholder" Then
            ValidatePwd = True
        Else
            ValidatePwd = False
        End If
    End Function

    ''' <summary>
    ''' Returns True on every call, so GetStatus reports True whenever it is called.
    ''' </summary>
    Private Function ServerLogin() As Boolean
        Dim sqlSt As String
        ServerLogin = True
    End Function


    ''' <summary>
    ''' The result depends only on ServerLogin; AccessCode is not checked here.
    ''' </summary>
    Friend Function GetStatus(ByVal AccessCode As String) As Boolean
        GetStatus = False
        TimeoutVal = 10 '10 second timeout on GetStatus
        If ServerLogin() Then
            GetStatus = True
        End If
    End Function

    Friend Function UseV12PricingMethod() As Boolean
        ' An absent option or a failed lookup reaches fnTrue as an empty string.
        UseV12PricingMethod = fnTrue(GetUserListOption("option_POLRennezaPriceV12"))
    End Function

    Friend Function GetStockOption() As Boolean
        GetStockOption = fnTrue(GetUserListOption("option_POLDrariLorAvailStock"))
    End Function

    Friend Function GetUseReferenceFileOption() As Boolean
        GetUseReferenceFileOption = fnTrue(GetUserListOption("option_POLDrariLorUseReferenceFile"))
    End Function

    ''' <summary>
    ''' Maps the option letter A to F onto the price column names Price1 to Price6, ignoring case;
    ''' e.g. "c" becomes "C" and returns "Price3", while an empty or unknown value falls back to
    ''' "Price1".
    ''' </summary>
    Friend Function GetRRPOption() As String
        Select Case UCase(GetUserListOption("option_POLDrariLorRRP"))
            Case "A"
                Return "Price1"
            Case "B"
                Return "Price2"
            Case "C"
                Return "Price3"
            Case "D"
                Return "Price4"
            Case "E"
                Return "Price5"
            Case "F"
                Return "Price6"
            Case Else
                Return "Price1"
        End Select
    End Function

    ''' <summary>
    ''' Looks up one option value by field name, loading the option rows on the first call and
    ''' scanning the cached rows on later calls.
    ''' </summary>
    Friend Function GetUserListOption(ByVal optFld As String) As String
        Try
            Dim UserListRow As DataRow
            If dsUserList.Tables.Count = 0 Then
                ' Only these four fields are fetched, so asking for any other field name always
                ' returns "".
                Dim selStr As String = "Select field, Value from userlist "
                selStr &= "where field = 'option_POLDrariLorAvailStock' "
                selStr &= "or field = 'option_POLDrariLorRRP' "
                selStr &= "or field = 'option_POLRennezaPriceV12' "
                selStr &= "or field = 'option_POLDrariLorUseReferenceFile' "

                dsUserList = GetPBSData(selStr, "UserList", dbLcn)
                ' A DataSet name starting with "!" marks a failed read; the throw lands in the
                ' Catch below, which returns "".
                If Mid(dsUserList.DataSetName, 1, 1) = "!" Then
                    Throw New Exception(dsUserList.DataSetName)
                End If
                ' A failed load leaves dsUserList without tables, so the next call runs the query
                ' again.
                If dsUserList.Tables.Count = 0 Then
                    Throw New Exception("No Tables")
                End If
            End If
            For r As Integer = 0 To dsUserList.Tables(0).Rows.Count - 1
                UserListRow = dsUserList.Tables(0).Rows(r)
                ' Both sides are trimmed and lower-cased before comparing, and the first matching
                ' row wins.
                If LCase(xTrim(UserListRow("Field"))) = LCase(optFld) Then
                    GetUserListOption = xTrim(UserListRow("Value"))
                    Exit Function
                End If
            Next
            GetUserListOption = ""
        Catch ex As Exception
            GetUserListOption = ""
        End Try

    End Function

    Friend Function GetCustomer(ByVal AccessCode As String, ByVal CustStr As String) As DataTable
        Dim iniStream As StreamReader
        Dim sqlString As String
        Dim ExtractDs As New DataSet
        Dim addRow As DataRow
        Dim cdt As DataTable
        Dim r As Integer

        Dim selAcIsCode As Boolean = False

        ' A bad access code returns Nothing rather than an empty table, so callers must check for
        ' Nothing.
        If ValidatePwd(AccessCode) = False Then
            Return Nothing
        End If

        If File.Exists(AppDomain.CurrentDomain.BaseDirectory() & "renneza.ini") Then
            iniStream = File.OpenText(AppDomain.CurrentDomain.BaseDirectory() & "renneza.ini")
            dbLcn = iniStream.ReadLine
            iniStream.Close()
        End If

        ExtractDs = New DataSet
        ' The output columns are fixed here, so an empty search still returns a table with the
        ' full column set.
        cdt = New DataTable
        cdt.TableName = "CustomerResults"
        cdt.Columns.Add("CustID", System.Type.GetType("System.String"))
        cdt.Columns.Add("CustAccount", System.Type.GetType("System.String"))
        cdt.Columns.Add("Name", System.Type.GetType("System.String"))
        cdt.Columns.Add("abbreviation", System.Type.GetType("System.String"))
        cdt.Columns.Add("address1", System.Type.GetType("System.String"))
        cdt.Columns.Add("address2", System.Type.GetType("System.String"))
        cdt.Columns.Add("city", System.Type.GetType("System.String"))
        cdt.Columns.Add("state", System.Type.GetType("System.String"))
        cdt.Columns.Add("postalcode", System.Type.GetType("System.String"))

        'Add your code here to change customer information before it is sent to RennezaPOS.
        If CustStr > "" Then
            ' Doubling single quotes lets names such as O'Brien sit inside the quoted SQL literal.
            Dim safeCustStr As String = Replace(CustStr, "'", "''")
            ' "*" is the Jet LIKE wildcard, so "Smi" matches names starting with Smi, or a
            ' customer code that is exactly "Smi".
            sqlString = "SELECT UID,CustCode,Name,Address1,Address2,Address3,PCode From Customer where Name like '" & safeCustStr & "*' or CustCode ='" & safeCustStr & "'"
            ExtractDs = GetPBSData(sqlString, "Customer", dbLcn)
            For r = 0 To ExtractDs.Tables(0).Rows.Count - 1
                addRow = cdt.NewRow
                addRow("CustID") = ExtractDs.Tables(0).Rows(r).Item("UID")
                addRow("CustAccount") = ExtractDs.Tables(0).Rows(r).Item("CustCode")
                addRow("Name") = ExtractDs.Tables(0).Rows(r).Item("Name")
                ' Columns that have no source field are filled with "", and Address3 is returned
                ' as the city.
                addRow("abbreviation") = ""
                addRow("address1") = ExtractDs.Tables(0).Rows(r).Item("Address1")
                addRow("address2") = ExtractDs.Tables(0).Rows(r).Item("Address2")
                addRow("city") = ExtractDs.Tables(0).Rows(r).Item("Address3")
                addRow("state") = ""
                addRow("postalcode") = ExtractDs.Tables(0).Rows(r).Item("PCode")
                cdt.Rows.Add(addRow)
            Next
        End If
        ' Marks every added row as Unchanged before the table is handed back.
        cdt.AcceptChanges()
        Return cdt
    End Function


    ''' <summary>
    ''' Writes one PartList row per row of ProdDS.Tables(0), all under PartListNo = UniqueId with
    ''' line numbers 1, 2, 3 in row order.
    ''' </summary>
    Friend Function CreateOrder(ByVal AccessCode As String, ByVal UniqueId As Integer, _
            ByVal CustomerID As String, ByVal CustPO As String, ByVal CustomerName As String, _
            ByVal DeliveryAddress() As String, ByVal ProdDS As DataSet, ByVal Note As String, ByVal ComputerID As String) As String

        'Code to connect to back office to place order goes here

        Dim iniStream As StreamReader
        ' A bad code returns Nothing, not a "!" string.
        If ValidatePwd(AccessCode) = False Then
            Return Nothing
        End If

        Dim pbsDbEngine As DBEngine = New DBEngine
        Dim pbsRs As Recordset
        Dim pbsDB As DAO.Database
        Dim prRs As Recordset
        Dim prodDT As DataTable
        Dim partqty As Double

        Try
            If File.Exists(AppDomain.CurrentDomain.BaseDirectory() & "renneza.ini") Then
                iniStream = File.OpenText(AppDomain.CurrentDomain.BaseDirectory() & "renneza.ini")
                dbLcn = iniStream.ReadLine
                iniStream.Close()
            End If
            pbsDB = pbsDbEngine.OpenDatabase(dbLcn & "\PBS.Mdb", False, False, ";pwd=" & dbPwd)
            pbsRs = pbsDB.OpenRecordset("PartList")
            prRs = pbsDB.OpenRecordset("Product") 'Used to look up the part and description of each SKU

            ' Seek needs the index set first; the Product recordset is searched on its UID index.
            prRs.Index = "UID"
            prodDT = ProdDS.Tables(0)
            For r As Integer = 0 To prodDT.Rows.Count - 1
                ' The match result is read through NoMatch further down; a missing product still
                ' gets a PartList row, only without Part and Description.
                prRs.Seek("=", prodDT.Rows(r).Item("SKU"))

                ' AddNewRec must come before the field assignments and UpdateRec after them;
                ' fields set outside that pair are not written.
                AddNewRec(pbsRs) '*** Add to PartList table ***

                ' Val turns the SKU into a number before storing it as text, so "00123" is stored
                ' as "123" and "12A" as "12".
                pbsRs.Fields("SKU").Value = Trim(Val(prodDT.Rows(r).Item("SKU") & ""))
                ' A blank ordQty becomes 0 through Val.
                pbsRs.Fields("Qty").Value = Val(prodDT.Rows(r).Item("ordQty") & "")
                pbsRs.Fields("Lne").Value = r + 1
                pbsRs.Fields("PartListNo").Value = UniqueId
                pbsRs.Fields("Date").Value = Date.Now
                ' Mid cuts the value to the column's Size; a 12-character code going into a
                ' 10-character field keeps its first 10 characters.
                If Trim(CustomerID & "") > "" Then pbsRs.Fields("CustCode").Value = Mid(CustomerID, 1, pbsRs.Fields("CustCode").Size)
                If Trim(CustomerName & "") > "" Then pbsRs.Fields("CustomerName").Value = Mid(CustomerName, 1, pbsRs.Fields("CustomerName").Size)
                If Trim(CustPO & "") > "" Then pbsRs.Fields("OrderNo").Value = Mid(CustPO, 1, pbsRs.Fields("OrderNo").Size)
                ' Unlike the other text fields, Note is stored without trimming to the field size.
                If Trim(Note & "") > "" Then pbsRs.Fields("Note").Value = Note
                If Not prRs.NoMatch Then
                    If Trim(prRs.Fields("Part").Value & "") > "" Then pbsRs.Fields("Part").Value = Mid(Trim(prRs.Fields("Part").Value & ""), 1, pbsRs.Fields("Part").Size)
                    If Trim(prRs.Fields("Descr").Value & "") > "" Then pbsRs.Fields("Description").Value = Mid(Trim(prRs.Fields("Descr").Value & ""), 1, pbsRs.Fields("Description").Size)
                End If
                ' DeliveryAddress needs at least three elements; a shorter array throws here and
                ' the order ends in the Catch.
                If Trim(DeliveryAddress(0) & "") > "" Then pbsRs.Fields("DelAd1").Value = Mid(Trim(DeliveryAddress(0) & ""), 1, pbsRs.Fields("DelAd1").Size)
                If Trim(DeliveryAddress(1) & "") > "" Then pbsRs.Fields("DelAd2").Value = Mid(Trim(DeliveryAddress(1) & ""), 1, pbsRs.Fields("DelAd2").Size)
                If Trim(DeliveryAddress(2) & "") > "" Then pbsRs.Fields("DelAd3").Value = Mid(Trim(DeliveryAddress(2) & ""), 1, pbsRs.Fields("DelAd3").Size)

                If ComputerID > "" Then pbsRs.Fields("ComputerName").Value = Mid(ComputerID, 1, pbsRs.Fields("ComputerName").Size)

                UpdateRec(pbsRs) '*** All field values set - write to disk ***
            Next r
            pbsRs.Close()
            prRs.Close()
            pbsDB.Close()
            Return "Success"
        Catch ex As Exception
            ' Lines already written by earlier loop passes are not removed by this handler.
            CloseQuietly(pbsRs, prRs, pbsDB)
            ' The message is appended to RennezaError.txt; FileShare.ReadWrite lets other writers
            ' keep the file open at the same time.
            Dim fs As New FileStream(AppDomain.CurrentDomain.BaseDirectory() & "RennezaError.txt", FileMode.Append, FileAccess.Write, FileShare.ReadWrite)
            Dim sw As New StreamWriter(fs)
            sw.WriteLine(ex.Message)
            sw.Flush()
            sw.Close()
            fs.Close()
            LogError(Me.GetType().Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message)
            ' The "!" prefix is what CreatePeachOnlineOrder-style callers test to detect failure.
            Return "!" & ex.Message
        End Try
    End Function

    ''' <summary>
    ''' Returns invoice lines supplied between the two dates as a DataSet named "TradeConnect",
    ''' holding one table, PartsResponseTable.
    ''' </summary>
    Friend Function getTradeConnectSales(ByVal AccessCode As String, ByVal FromDate As DateTime, ByVal ToDate As DateTime) As DataSet

        Dim iniStream As StreamReader
        Dim PBSDs As DataSet
        Dim invoiceDs As New DataSet
        Dim invoiceDT As DataTable = invoiceDs.Tables.Add("PartsResponseTable")
        Dim SQLstring As String
        Dim RsRow As DataRow

        If Not ValidatePwd(AccessCode) Then
            Return Nothing
        End If

        Try
            invoiceDT.Columns.Add("InvoiceDate", System.Type.GetType("System.DateTime"))
            invoiceDT.Columns.Add("InvoiceNumber", System.Type.GetType("System.String"))
            invoiceDT.Columns.Add("OrderNumber", System.Type.GetType("System.String"))
            invoiceDT.Columns.Add("CustCode", System.Type.GetType("System.String"))
            invoiceDT.Columns.Add("Part", System.Type.GetType("System.String"))
            invoiceDT.Columns.Add("Description", System.Type.GetType("System.String"))
            invoiceDT.Columns.Add("OWSID", System.Type.GetType("System.String"))
            invoiceDT.Columns.Add("Qty", System.Type.GetType("System.Double"))
            invoiceDT.Columns.Add("Price", System.Type.GetType("System.Double"))

            PBSDs = New DataSet
            If IsDate(FromDate) And IsDate(ToDate) Then
                If File.Exists(AppDomain.CurrentDomain.BaseDirectory() & "renneza.ini") Then
                    iniStream = File.OpenText(AppDomain.CurrentDomain.BaseDirectory() & "renneza.ini")
                    dbLcn = iniStream.ReadLine
                    iniStream.Close()
                End If
                SQLstring = ""
                ' Only invoice lines whose CustomerPart begins with "OWS:" are selected.
                SQLstring = "Select * from COInv where CustomerPart like  'OWS:*' "
                ' Dates are written with the invariant culture and a month abbreviation so Jet
                ' reads them the same way under any locale; only the day is kept, and both bounds
                ' are inclusive.
                SQLstring &= " and DateSupplied>=#" & FromDate.ToString("dd/MMM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "# And DateSupplied <=#" & ToDate.ToString("dd/MMM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "#"
                SQLstring &= " order by UID"

                ' If the read fails without returning a table, Tables(0) below throws and the
                ' Catch names the DataSet with "!".
                PBSDs = GetPBSData(SQLstring, "Product", dbLcn)
                ' Set before the rows are copied; the error paths replace this name with a "!"
                ' message.
                invoiceDs.DataSetName = "TradeConnect"
                If PBSDs.Tables(0).Rows.Count > 0 Then
                    For r As Integer = 0 To PBSDs.Tables(0).Rows.Count - 1
                        RsRow = invoiceDs.Tables("PartsResponseTable").NewRow
                        RsRow("InvoiceDate") = PBSDs.Tables(0).Rows(r)("DateSupplied")
                        RsRow("InvoiceNumber") = Trim(PBSDs.Tables(0).Rows(r)("InvoiceNumber") & "")
                        RsRow("OrderNumber") = Trim(PBSDs.Tables(0).Rows(r)("OrderNumber") & "")
                        RsRow("CustCode") = Trim(PBSDs.Tables(0).Rows(r)("CustCode") & "")
                        RsRow("Part") = Trim(PBSDs.Tables(0).Rows(r)("Part") & "")
                        RsRow("Description") = Trim(PBSDs.Tables(0).Rows(r)("Description") & "")
                        ' OWSID keeps the whole CustomerPart text, "OWS:" prefix included.
                        RsRow("OWSID") = Trim(PBSDs.Tables(0).Rows(r)("CustomerPart") & "")
                        RsRow("Qty") = Val(PBSDs.Tables(0).Rows(r)("QtySupplied"))
                        ' The supplied price is passed through Val and then to Rounding with the
                        ' step ".01".
                        RsRow("Price") = Rounding(Val(PBSDs.Tables(0).Rows(r)("PriceSupplied")), ".01")
                        invoiceDs.Tables("PartsResponseTable").Rows.Add(RsRow)
                    Next
                    ' Empties the source rows once they are copied into invoiceDs.
                    If PBSDs.Tables.Count > 0 Then PBSDs.Tables(0).Rows.Clear()
                End If
            Else
                invoiceDs.DataSetName = "!Invalid Date Range"
            End If

            getTradeConnectSales = invoiceDs

        Catch ex As Exception
            LogError(Me.GetType().Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message)
            invoiceDs.DataSetName = "!" & ex.Message
            Return invoiceDs
        End Try

    End Function

    ''' <summary>
    ''' Places an order through GeneratePeachOnlineOrder with no store area and retries once, after
    ''' Delay, when the first result starts with "!"; the last argument is False on the first
    ''' attempt and True on the retry.
    ''' </summary>
    Friend Function CreatePeachOnlineOrder(ByVal AccessCode As String, ByVal UniqueId As Integer, _
                                            ByVal CustomerID As String, ByVal CustPO As String, ByVal CustomerName As String, _
                                            ByVal DeliveryAddress() As String, ByVal ProdDS As DataSet, ByVal Note As String, ByVal ComputerID As String) As String
        Dim POResult As String = ""
        Dim sW As New Stopwatch
        Dim logString As String

        sW.Start()
        POResult = GeneratePeachOnlineOrder(AccessCode, UniqueId, CustomerID, CustPO, CustomerName, DeliveryAddress, ProdDS, Note, ComputerID, "", False)
        If Mid(POResult, 1, 1) = "!" Then
            Delay()
            POResult = GeneratePeachOnlineOrder(AccessCode, UniqueId, CustomerID, CustPO, CustomerName, DeliveryAddress, ProdDS, Note, ComputerID, "", True)
        End If
        sW.Stop()

        Try
            ' Timing is logged only when PbsPerf.Log already exists; the file is never created
            ' here.
            If File.Exists(AppDomain.CurrentDomain.BaseDirectory() & "PbsPerf.Log") Then
                Dim errMsg As String = ""
                Dim customer As String = ""
                ' Customer details and the error text are logged only for a failed result, so a
                ' successful line has empty fields.
                If Mid(POResult, 1, 1) = "!" Then
                    errMsg = POResult
                    customer = CustomerID & " " & CustomerName & " " & CustPO & " " & ComputerID
                End If

                ' Milliseconds become seconds with three decimals, e.g. 1234 ms gives "1.234".
                Dim elapsedTime As String = (sW.ElapsedMilliseconds / 1000).ToString("0.##0")
                logString = Now.ToString("dd/MMM/yy HH:mm:ss") & ", " & elapsedTime & ", OWS, generatepeachonlineorder, " & customer & ", " & errMsg
                updatePBSPerfLog(AppDomain.CurrentDomain.BaseDirectory() & "PbsPerf.Log", logString)
            End If
        Catch ex As Exception

        End Try

        Return POResult

    End Function

    ''' <summary>
    ''' Behaves like CreatePeachOnlineOrder, but passes StoreArea to both attempts; the first
    ''' attempt gets False as the last argument and the retry gets True.
    ''' </summary>
    Friend Function CreatePeachOnlineOrderA(ByVal AccessCode As String, ByVal UniqueId As Integer, _
                                          ByVal CustomerID As String, ByVal CustPO As String, ByVal CustomerName As String, _
                                          ByVal DeliveryAddress() As String, ByVal ProdDS As DataSet, ByVal Note As String, ByVal ComputerID As String, ByVal StoreArea As String, ByVal retryPost As Boolean) As String
        Dim POResult As String = ""
        Dim sW As New Stopwatch
        Dim logString As String

        sW.Start()
        POResult = GeneratePeachOnlineOrder(AccessCode, UniqueId, CustomerID, CustPO, CustomerName, DeliveryAddress, ProdDS, Note, ComputerID, StoreArea, False)
        If Mid(POResult, 1, 1) = "!" Then
            Delay()
            POResult = GeneratePeachOnlineOrder(AccessCode, UniqueId, CustomerID, CustPO, CustomerName, DeliveryAddress, ProdDS, Note, ComputerID, StoreArea, True)
        End If
        sW.Stop()

        Try
            ' Writes the same log line format as CreatePeachOnlineOrder, so the two entry points
            ' cannot be told apart in PbsPerf.Log.
            If File.Exists(AppDomain.CurrentDomain.BaseDirectory() & "PbsPerf.Log") Then
                Dim errMsg As String = ""
                Dim customer As String = ""
                If Mid(POResult, 1, 1) = "!" Then
                    errMsg = POResult
                    customer = CustomerID & " " & CustomerName & " " & CustPO & " " & ComputerID
                End If

                Dim elapsedTime As String = (sW.ElapsedMilliseconds / 1000).ToString("0.##0")
                logString = Now.ToString("dd/MMM/yy HH:mm:ss") & ", " & elapsedTime & ", OWS, generatepeachonlineorder, " & customer & ", " & errMsg
                updatePBSPerfLog(AppDomain.CurrentDomain.BaseDirectory() & "PbsPerf.Log", logString)
            End If
        Catch ex As Exception

        End Try

        Return POResult

    End Function
End Class
