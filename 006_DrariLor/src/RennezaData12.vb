' Answers requests from an online ordering service against a PBS Access database whose folder is
' the first line of renneza.ini beside the application, or c:\pbsvb when that file is absent.
' Methods that take an access code check it with ValidatePwd first. They then either query through
' GetPBSData and copy rows into fixed-shape result tables, or write PartList rows directly through
' DAO. Failures come back in-band, as a DataSet name or result string starting with "!" followed
' by the message. Option lookups load four userlist settings once into dsUserList and reuse that
' cache on later calls.
Imports System.Data
Imports System.Data.OleDb
Imports PeachOnlineServer
Imports System.IO
Imports Microsoft.Office.Interop.Access
Partial Friend Class RennezaData12

  Private ShortTimeout As Boolean
  Private TimeoutVal As Integer = 60
  Private DsResult As DataSet
  Private ReqDs As New DataSet
  Private RespRow() As DataRow
  Private RetDs As New DataSet
  Private RequestTable As DataTable = ReqDs.Tables.Add("RequestTable")
  Private PartsRequestTable As DataTable = ReqDs.Tables.Add("PartsRequestTable")
  Private CustomerDisc As String
  Private CRefPrice As Double
  Private errorMessage As String = ""
  Private CustomerEmail As String = ""
  ''' <summary>
  ''' Password put into the DAO connect string as ";pwd=" when CreateOrder opens PBS.Mdb.
  ''' </summary>
  Dim dbPwd As String = "YOUR_DB_PASSWORD"
  ''' <summary>
  ''' Folder holding PBS.Mdb. It is read when the object is created, and GetCustomer, CreateOrder
  ''' and getTradeConnectSales read the first line of renneza.ini again on each call, so a changed
  ''' folder takes effect without a new instance.
  ''' </summary>
  Dim dbLcn As String = If(File.Exists(AppDomain.CurrentDomain.BaseDirectory & "renneza.ini"), File.ReadAllLines(AppDomain.CurrentDomain.BaseDirectory & "renneza.ini")(0), "c:\pbsvb")
  Private dbOpen As Boolean = False
  Private promoLine As Boolean = False
  Private specialPrice As Boolean = False
  ''' <summary>
  ''' Cache for GetUserListOption, filled on the first lookup that needs it; it holds no tables
  ''' until then.
  ''' </summary>
  Dim dsUserList As New DataSet
  Dim dsThreadResult As DataSet

  Private Function ValidatePwd(ByVal Pwd) As Boolean
    ' The PeachTest test is a plain string comparison, while the second test lower-cases the input
    ' first, so ows, OWS and Ows all pass.
    If Pwd = "PeachTest" Or LCase(Pwd) = "ows" Then
      ValidatePwd = True
    Else
      ValidatePwd = False
    End If
  End Function

  Private Function ServerLogin() As Boolean
    ' Always True, so GetStatus always reports True whatever AccessCode is.
    ServerLogin = True
  End Function

  Friend Function GetStatus(ByVal AccessCode As String) As Boolean

    Dim retResult As Boolean = False
    ' Changing TimeoutVal to 10 is a side effect of every status call.
    TimeoutVal = 10

    If ServerLogin() Then
      GetStatus = True
    Else
      GetStatus = retResult
    End If

  End Function

  Friend Function UseV12PricingMethod() As Boolean
    ' A missing option or a failed lookup hands an empty string to fnTrue.
    UseV12PricingMethod = fnTrue(GetUserListOption("option_POLRennezaPriceV12"))
  End Function
  Friend Function GetStockOption() As Boolean
    GetStockOption = fnTrue(GetUserListOption("option_POLDrariLorAvailStock"))
  End Function
  Friend Function GetUseReferenceFileOption() As Boolean
    GetUseReferenceFileOption = fnTrue(GetUserListOption("option_POLDrariLorUseReferenceFile"))
  End Function
  Friend Function GetRRPOption() As String
    ' Maps a stored letter A to F, in either case, to the price column Price1 to Price6. For
    ' example "c" gives Price3. An empty, unknown or unreadable option falls back to Price1.
    Select Case UCase(GetUserListOption("option_POLDrariLorRRP"))
      Case "A"
        GetRRPOption = "Price1"
      Case "B"
        GetRRPOption = "Price2"
      Case "C"
        GetRRPOption = "Price3"
      Case "D"
        GetRRPOption = "Price4"
      Case "E"
        GetRRPOption = "Price5"
      Case "F"
        GetRRPOption = "Price6"
      Case Else
        GetRRPOption = "Price1"
    End Select
  End Function

  Friend Function GetUserListOption(ByVal optFld As String) As String
    Dim Dr As DataRow
    Dim strSQL As String
    Dim lp As Int32
    Try
      ' The query runs only while the cache has no tables, so all four options arrive in one round
      ' trip and later calls only scan cached rows. A field name outside this WHERE list is never
      ' found and yields an empty string.
      If dsUserList.Tables.Count = 0 Then
        'check the UserList for Account
        strSQL = "Select field, Value from userlist "
        strSQL += "where field = 'option_POLDrariLorAvailStock' "
        strSQL += "or field = 'option_POLDrariLorRRP' "
        strSQL += "or field = 'option_POLRennezaPriceV12' "
        strSQL += "or field = 'option_POLDrariLorUseReferenceFile' "

        dsUserList = GetPBSData(strSQL, "UserList", dbLcn)

        ' A DataSetName starting with "!" marks a GetPBSData failure. Throwing sends it to the
        ' catch, which returns an empty string. If the failed DataSet has no tables, the next call
        ' queries again.
        If Mid(dsUserList.DataSetName, 1, 1) = "!" Then
          Throw New Exception(dsUserList.DataSetName)
        End If

        If dsUserList.Tables.Count = 0 Then
          Throw New Exception("No Tables")
        End If
      End If

      For lp = 0 To dsUserList.Tables(0).Rows.Count - 1
        Dr = dsUserList.Tables(0).Rows(lp)
        ' Names are compared case-insensitively after xTrim, and the first matching row wins.
        If LCase(xTrim(Dr("Field"))) = LCase(optFld) Then
          Return xTrim(Dr("Value"))
        End If
      Next

      Return ""

    Catch ex As Exception
      Return ""
    End Try
  End Function

  Friend Function GetCustomer(ByVal AccessCode As String, ByVal CustStr As String) As DataTable

    Dim Dr As DataRow
    Dim CustDS As DataSet
    Dim retResult As Boolean = False
    Dim CustTable As DataTable
    Dim lp As Int32
    ' A bad access code gives Nothing. An empty CustStr gives an empty CustomerResults table that
    ' has its columns but no rows.
    If Not ValidatePwd(AccessCode) Then Return Nothing
    If File.Exists(AppDomain.CurrentDomain.BaseDirectory & "renneza.ini") Then
      Dim sr As StreamReader = File.OpenText(AppDomain.CurrentDomain.BaseDirectory & "renneza.ini")
      dbLcn = sr.ReadLine
      sr.Close()
    End If
    CustDS = New DataSet
    CustTable = New DataTable
    CustTable.TableName = "CustomerResults"
    CustTable.Columns.Add("CustID", Type.GetType("System.String"))
    CustTable.Columns.Add("CustAccount", Type.GetType("System.String"))
    CustTable.Columns.Add("Name", Type.GetType("System.String"))
    CustTable.Columns.Add("abbreviation", Type.GetType("System.String"))
    CustTable.Columns.Add("address1", Type.GetType("System.String"))
    CustTable.Columns.Add("address2", Type.GetType("System.String"))
    CustTable.Columns.Add("city", Type.GetType("System.String"))
    CustTable.Columns.Add("state", Type.GetType("System.String"))
    CustTable.Columns.Add("postalcode", Type.GetType("System.String"))

    If CustStr > "" Then
      Dim strSQL As String
      'Need mapping from OWS to PBS
      'CustID=UID
      'Name=Name
      'CustAccount=CustCode

      Dim safeCustStr As String = Replace(CustStr, "'", "''")
      ' Single quotes in the input are doubled before it is placed in the SQL. The Access wildcard
      ' * makes Name a prefix match, so "Smi" finds every name starting with Smi, while CustCode
      ' must match exactly.
      strSQL = "SELECT UID,CustCode,Name,Address1,Address2,Address3,PCode From Customer where Name like '" & safeCustStr & "*' or CustCode ='" & safeCustStr & "'"
      CustDS = GetPBSData(strSQL, "Customer", dbLcn)
      For lp = 0 To CustDS.Tables(0).Rows.Count - 1
        Dr = CustTable.NewRow
        Dr("CustID") = CustDS.Tables(0).Rows(lp).Item("UID")
        Dr("CustAccount") = CustDS.Tables(0).Rows(lp).Item("CustCode")
        Dr("Name") = CustDS.Tables(0).Rows(lp).Item("Name")
        Dr("abbreviation") = ""
        Dr("address1") = CustDS.Tables(0).Rows(lp).Item("Address1")
        Dr("address2") = CustDS.Tables(0).Rows(lp).Item("Address2")
        ' The query selects no state or abbreviation, so those stay blank and Address3 is reported
        ' as the city.
        Dr("city") = CustDS.Tables(0).Rows(lp).Item("Address3")
        Dr("state") = ""
        Dr("postalcode") = CustDS.Tables(0).Rows(lp).Item("PCode")
        CustTable.Rows.Add(Dr)
      Next

    End If
    ' Marks the added rows as Unchanged, so the returned table carries no pending additions.
    CustTable.AcceptChanges()
    GetCustomer = CustTable

  End Function

  Friend Function CreateOrder(ByVal AccessCode As String, ByVal UniqueId As Int32, ByVal CustomerID As String, ByVal CustPO As String, ByVal CustomerName As String, ByVal DeliveryAddress As String(), ByVal ProdDS As DataSet, ByVal Note As String, ByVal ComputerID As String) As String
    ' Returns Nothing on a bad access code, "Success" when every line is written, or "!" plus the
    ' exception message.
    If Not ValidatePwd(AccessCode) Then Return Nothing
    'Create PartList Order

    Dim oDaoEngine As Dao.DBEngine = New Dao.DBEngine()

    Dim rs As Dao.Recordset = Nothing
    Dim dbs As Dao.Database = Nothing
    Dim dbsProduct As Dao.Recordset = Nothing

    Dim dtParts As DataTable

    Try
      If File.Exists(AppDomain.CurrentDomain.BaseDirectory & "renneza.ini") Then
        Dim sr As StreamReader = File.OpenText(AppDomain.CurrentDomain.BaseDirectory & "renneza.ini")
        dbLcn = sr.ReadLine
        sr.Close()
      End If

      ' Opens PBS.Mdb non-exclusively and read-write, with the password in the connect string.
      dbs = oDaoEngine.OpenDatabase(dbLcn & "\PBS.Mdb", False, False, ";pwd=" & dbPwd)
      rs = dbs.OpenRecordset("PartList")
      dbsProduct = dbs.OpenRecordset("Product")
      ' Seek needs a table-type recordset with an index set. Each SKU is looked up in the UID
      ' index before its PartList row is added, and NoMatch further down reports the outcome.
      dbsProduct.Index = "UID"

      Dim lp As Int32
      dtParts = ProdDS.Tables(0)
      For lp = 0 To dtParts.Rows.Count - 1
        dbsProduct.Seek("=", dtParts.Rows(lp)("SKU"))
        AddNewRec(rs)
        ' Val keeps only the leading number, so a SKU of "123A" is stored as 123 and an empty SKU
        ' as 0.
        rs.Fields("SKU").Value = Trim(Val(dtParts.Rows(lp)("SKU") & ""))
        rs.Fields("Qty").Value = Val(dtParts.Rows(lp)("ordQty") & "")
        ' Lne numbers the lines from 1 in ProdDS row order, and every line shares UniqueId as its
        ' PartListNo.
        rs.Fields("Lne").Value = lp + 1
        rs.Fields("PartListNo").Value = UniqueId
        rs.Fields("Date").Value = Date.Now
        'truncate Customer ID to size
        If Trim(CustomerID & "") > "" Then rs.Fields("CustCode").Value = Mid(CustomerID, 1, rs.Fields("CustCode").Size)
        'truncate Customer Name to size
        If Trim(CustomerName & "") > "" Then rs.Fields("CustomerName").Value = Mid(CustomerName, 1, rs.Fields("CustomerName").Size)
        'truncate Customer PO to size
        If Trim(CustPO & "") > "" Then rs.Fields("OrderNo").Value = Mid(CustPO, 1, rs.Fields("OrderNo").Size)
        'notes giving problems with size
        If Trim(Note & "") > "" Then rs.Fields("Note").Value = Note

        ' Part and Description come from Product only when the SKU was found; otherwise those
        ' fields are left unset.
        If Not dbsProduct.NoMatch Then
          'truncate Part number to size
          If Trim(dbsProduct.Fields("Part").Value & "") > "" Then rs.Fields("Part").Value = Mid(Trim(dbsProduct.Fields("Part").Value & ""), 1, rs.Fields("Part").Size)
          'truncate part description to size
          If Trim(dbsProduct.Fields("Descr").Value & "") > "" Then rs.Fields("Description").Value = Mid(Trim(dbsProduct.Fields("Descr").Value & ""), 1, rs.Fields("Description").Size)
        End If

        'Delivery Address
        If Trim(DeliveryAddress(0) & "") > "" Then rs.Fields("DelAd1").Value = Mid(Trim(DeliveryAddress(0) & ""), 1, rs.Fields("DelAd1").Size)
        ' DeliveryAddress needs at least three elements, or the indexing throws into the catch.
        ' Rows already saved by UpdateRec in earlier iterations stay written. Each text value is
        ' cut to its column Size, so a 60-character address going into a 40-character field keeps
        ' its first 40 characters.
        If Trim(DeliveryAddress(1) & "") > "" Then rs.Fields("DelAd2").Value = Mid(Trim(DeliveryAddress(1) & ""), 1, rs.Fields("DelAd2").Size)
        If Trim(DeliveryAddress(2) & "") > "" Then rs.Fields("DelAd3").Value = Mid(Trim(DeliveryAddress(2) & ""), 1, rs.Fields("DelAd3").Size)
        If ComputerID > "" Then rs.Fields("ComputerName").Value = Mid(ComputerID, 1, rs.Fields("ComputerName").Size)
        UpdateRec(rs)
      Next
      rs.Close()
      dbsProduct.Close()
      dbs.Close()
      CreateOrder = "Success"
    Catch ex As Exception
      ' CloseQuietly releases whichever DAO objects were opened. The message is then appended to
      ' RennezaError.txt, opened with shared read-write access, and also passed to LogError.
      RennezaData.CloseQuietly(rs, dbsProduct, dbs)
      Dim fs As New FileStream(AppDomain.CurrentDomain.BaseDirectory & "RennezaError.txt", FileMode.Append, FileAccess.Write, FileShare.ReadWrite)
      Dim sw As New StreamWriter(fs)
      sw.WriteLine(ex.Message)
      sw.Flush()
      sw.Close()
      fs.Close()

      LogError(Me.GetType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod.Name, ex.Message)
      CreateOrder = "!" & ex.Message
    End Try
  End Function

  Friend Function getTradeConnectSales(ByVal AccessCode As String, ByVal FromDate As Date, ByVal ToDate As Date) As DataSet
    Dim ds As New DataSet
    Dim dt As DataTable = ds.Tables.Add("PartsResponseTable")
    Dim lp As Int32
    Dim Dr As DataRow

    ' Returns Nothing on a bad access code. The columns are defined before the query runs, so even
    ' an error result keeps the table shape.
    If Not ValidatePwd(AccessCode) Then Return Nothing

    Try
      dt.Columns.Add("InvoiceDate", Type.GetType("System.DateTime"))
      dt.Columns.Add("InvoiceNumber", Type.GetType("System.String"))
      dt.Columns.Add("OrderNumber", Type.GetType("System.String"))
      dt.Columns.Add("CustCode", Type.GetType("System.String"))
      dt.Columns.Add("Part", Type.GetType("System.String"))
      dt.Columns.Add("Description", Type.GetType("System.String"))
      dt.Columns.Add("OWSID", Type.GetType("System.String"))
      dt.Columns.Add("Qty", Type.GetType("System.Double"))
      dt.Columns.Add("Price", Type.GetType("System.Double"))

      Dim DsSales As New DataSet

      If IsDate(FromDate) And IsDate(ToDate) Then
        If File.Exists(AppDomain.CurrentDomain.BaseDirectory & "renneza.ini") Then
          Dim sr As StreamReader = File.OpenText(AppDomain.CurrentDomain.BaseDirectory & "renneza.ini")
          dbLcn = sr.ReadLine
          sr.Close()
        End If
        Dim strSQL As String = ""

        ' Only invoice lines whose CustomerPart starts with "OWS:" are returned, and both date
        ' bounds are inclusive. The dates are formatted dd/MMM/yyyy in the invariant culture, so
        ' the month is spelled out in English and Access reads the # literals without day/month
        ' ambiguity.
        strSQL = "Select * from COInv where CustomerPart like  'OWS:*' "
        strSQL += " and DateSupplied>=#" & FromDate.ToString("dd/MMM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "# And DateSupplied <=#" & ToDate.ToString("dd/MMM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "#"
        strSQL += " order by UID"

        DsSales = GetPBSData(strSQL, "Product", dbLcn)
        ' "TradeConnect" names a successful result. The catch below replaces it with "!" plus the
        ' message.
        ds.DataSetName = "TradeConnect"
        If DsSales.Tables(0).Rows.Count > 0 Then
          For lp = 0 To DsSales.Tables(0).Rows.Count - 1
            Dr = ds.Tables("PartsResponseTable").NewRow
            Dr("InvoiceDate") = DsSales.Tables(0).Rows(lp)("DateSupplied")
            Dr("InvoiceNumber") = Trim(DsSales.Tables(0).Rows(lp)("InvoiceNumber") & "")
            Dr("OrderNumber") = Trim(DsSales.Tables(0).Rows(lp)("OrderNumber") & "")
            Dr("CustCode") = Trim(DsSales.Tables(0).Rows(lp)("CustCode") & "")
            Dr("Part") = Trim(DsSales.Tables(0).Rows(lp)("Part") & "")
            Dr("Description") = Trim(DsSales.Tables(0).Rows(lp)("Description") & "")
            Dr("OWSID") = Trim(DsSales.Tables(0).Rows(lp)("CustomerPart") & "")
            Dr("Qty") = Val(DsSales.Tables(0).Rows(lp)("QtySupplied"))
            ' Price goes through Rounding with ".01"; Qty is taken through Val unchanged.
            Dr("Price") = Rounding(Val(DsSales.Tables(0).Rows(lp)("PriceSupplied")), ".01")
            ds.Tables("PartsResponseTable").Rows.Add(Dr)
          Next
          ' Once the rows are copied, the source rows are cleared.
          If DsSales.Tables.Count > 0 Then DsSales.Tables(0).Rows.Clear()
        End If
      Else
        ds.DataSetName = "!Invalid Date Range"
      End If
      getTradeConnectSales = ds
    Catch ex As Exception
      LogError(Me.GetType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod.Name, ex.Message)
      ds.DataSetName = "!" & ex.Message
      getTradeConnectSales = ds
    End Try
  End Function

  Friend Function CreatePeachOnlineOrder(ByVal AccessCode As String, ByVal UniqueId As Int32, ByVal CustomerID As String, ByVal CustPO As String, ByVal CustomerName As String, ByVal DeliveryAddress As String(), ByVal ProdDS As DataSet, ByVal Note As String, ByVal ComputerID As String) As String
    Dim result As String = ""
    Dim watchOsc As New Stopwatch
    watchOsc.Start()

    ' The first attempt passes an empty StoreArea and False. A result starting with "!" triggers
    ' exactly one retry after Delay, with the same UniqueId and True as the last argument.
    result = GeneratePeachOnlineOrder(AccessCode, UniqueId, CustomerID, CustPO, CustomerName, DeliveryAddress, ProdDS, Note, ComputerID, "", False)
    If Mid(result, 1, 1) = "!" Then
      'retry same order number
      Delay()
      result = GeneratePeachOnlineOrder(AccessCode, UniqueId, CustomerID, CustPO, CustomerName, DeliveryAddress, ProdDS, Note, ComputerID, "", True)
    End If
    watchOsc.Stop()
    ' Any failure while logging is swallowed, so it cannot change the order result returned to the
    ' caller.
    Try
      ' Timing is written only when PbsPerf.Log already exists. Customer details and the error
      ' text are filled in only for failed orders.
      If File.Exists(AppDomain.CurrentDomain.BaseDirectory & "PbsPerf.Log") Then
        Dim errMsg As String = ""
        Dim custPbsPo As String = ""
        If Mid(result, 1, 1) = "!" Then
          errMsg = result
          custPbsPo = CustomerID & " " & CustomerName & " " & CustPO & " " & ComputerID
        End If

        ' Converts milliseconds to seconds, so 1234 ms becomes 1.234.
        Dim elapsedTm As String = (watchOsc.ElapsedMilliseconds / 1000).ToString("0.##0")
        Dim updtXt As String = Now.ToString("dd/MMM/yy HH:mm:ss") & ", " & elapsedTm & ", OWS" & ", " & "generatepeachonlineorder" & ", " & custPbsPo & ", " & errMsg
        updatePBSPerfLog(AppDomain.CurrentDomain.BaseDirectory & "PbsPerf.Log", updtXt)
      End If
    Catch ex As Exception

    End Try
    Return result
  End Function
  ''' <summary>
  ''' Placing online order with storearea option.
  ''' </summary>
  Friend Function CreatePeachOnlineOrderA(ByVal AccessCode As String, ByVal UniqueId As Int32, ByVal CustomerID As String, ByVal CustPO As String, ByVal CustomerName As String, ByVal DeliveryAddress As String(), ByVal ProdDS As DataSet, ByVal Note As String, ByVal ComputerID As String, ByVal StoreArea As String, ByVal retryPost As Boolean) As String
    Dim result As String = ""
    Dim watchOsc As New Stopwatch
    watchOsc.Start()

    ' Uses the same retry and timing flow as CreatePeachOnlineOrder, but passes StoreArea to both
    ' attempts.
    result = GeneratePeachOnlineOrder(AccessCode, UniqueId, CustomerID, CustPO, CustomerName, DeliveryAddress, ProdDS, Note, ComputerID, StoreArea, False)
    If Mid(result, 1, 1) = "!" Then
      'retry same order number
      Delay()
      result = GeneratePeachOnlineOrder(AccessCode, UniqueId, CustomerID, CustPO, CustomerName, DeliveryAddress, ProdDS, Note, ComputerID, StoreArea, True)
    End If
    watchOsc.Stop()
    Try
      If File.Exists(AppDomain.CurrentDomain.BaseDirectory & "PbsPerf.Log") Then
        Dim errMsg As String = ""
        Dim custPbsPo As String = ""
        If Mid(result, 1, 1) = "!" Then
          errMsg = result
          custPbsPo = CustomerID & " " & CustomerName & " " & CustPO & " " & ComputerID
        End If

        Dim elapsedTm As String = (watchOsc.ElapsedMilliseconds / 1000).ToString("0.##0")
        ' Writes a comma-separated line of timestamp, seconds, OWS and the operation name, then
        ' customer details and error for failures. Both order variants log the same operation
        ' name.
        Dim updtXt As String = Now.ToString("dd/MMM/yy HH:mm:ss") & ", " & elapsedTm & ", OWS" & ", " & "generatepeachonlineorder" & ", " & custPbsPo & ", " & errMsg
        updatePBSPerfLog(AppDomain.CurrentDomain.BaseDirectory & "PbsPerf.Log", updtXt)
      End If
    Catch ex As Exception

    End Try
    Return result
  End Function

End Class
