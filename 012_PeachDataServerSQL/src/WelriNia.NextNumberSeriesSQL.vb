' Works out the next document number for a database and sends requests to build supplier orders or
' branch transfers. NextNumberSeriesSQL reads the business prefix and the stored counter for a
' document type. The counter comes from a consignment area's own row or from the shared
' Info/PBSInfo tables, and the method returns prefix plus counter + 1 without saving it.
' GenerateSupplierOrder and GenerateBranchTransfer first check the database lock status. They then
' turn a tilde-marked parameter string into rows and choose a generator by the GenerateType value.
Imports System
Imports System.Data
Imports System.Data.OleDb
Imports System.IO
Imports System.IO.Compression
Imports System.Text 'used for encoding and decoding
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Web

Imports System.Security.Cryptography ' required for encryption


Imports GemBox.Spreadsheet

Partial Public Class WelriNia

    Inherits QuasaNo.JalneRio


    ''' <summary>
    ''' Returns the prefix followed by the next number for the QOI code (IE, CN, TI, CO, QT, SO, RC,
    ''' JC, JN). The counter is only read here; nothing in this method writes the incremented value
    ''' back.
    ''' </summary>
    Friend Function NextNumberSeriesSQL(ByVal QOI As String, ByVal WHArea As String, ByVal DBLocation As String) As String

        Dim newNum As Double
        Dim ds As New DataSet
        Dim ds1 As New DataSet
        Dim dsWH As New DataSet

        'Open connection to the database
        sqldb.open(DBLocation, "")
        Try
        ' Get the number for the QOI
        ds = sqldb.getData("Select PbsDate,CsgnWH,CsgnYN,RoundTo,BOSystem,CutYN,PeriodNo,YearNo,COSupply,AutoKit,KitFromCsgn from Info", "")
        ds1 = sqldb.getData("Select TrackSerialNumbers,ReCostItem,SyncLocationQty,SalesIncludeUsage,TIUsage,IECOZero,RewardPointsperDollar,CsgnInvoiceNumbers,CsgnLocalCosts from BusInfo", "")
        ' Concatenating "" lets a null Prefix become an empty string before Trim, so a missing
        ' prefix yields just the number.
        Dim NextNumSeries As String = Trim(sqldb.getData("Select Prefix from BusInfo", "").Tables(0).Rows(0).Item("Prefix") & "")

        'CsgnInvoiceNumbers is in BusInfo while CsgnWH,CsgnYN,RoundTo,BOSystem are in Info
        If WHArea > "" And ds1.Tables(0).Rows(0).Item("CsgnInvoiceNumbers") <> False Then
            ' Doubling single quotes keeps the area inside the SQL literal, e.g. O'Neil becomes
            ' O''Neil.
            Dim areaSql As String = WHArea.Replace("'", "''")
            If sqldb.getData("Select * from CsgnArea where Area = '" & areaSql & "'", "").Tables(0).Rows.Count > 0 Then
                'If we are dealing with a cons location
                If QOI = "IE" Then newNum = Val(sqldb.getData("Select InvoiceNo from CsgnArea where Area = '" & areaSql & "'", "").Tables(0).Rows(0).Item("InvoiceNo")) + 1         ' Increment number for invoices
                If QOI = "CN" Then newNum = Val(sqldb.getData("Select CreditNo from CsgnArea where Area = '" & areaSql & "'", "").Tables(0).Rows(0).Item("CreditNo")) + 1              ' Increment number for credits
                If QOI = "TI" Then newNum = Val(sqldb.getData("Select TransferNo from CsgnArea where Area = '" & areaSql & "'", "").Tables(0).Rows(0).Item("TransferNo")) + 1           ' Increment number for transfers
                If QOI = "CO" Then newNum = Val(sqldb.getData("Select PackSlipNo from CsgnArea where Area = '" & areaSql & "'", "").Tables(0).Rows(0).Item("PackSlipNo")) + 1        ' Increment number for Packing slips
                If QOI = "QT" Then newNum = Val(sqldb.getData("Select QuoteNo from CsgnArea where Area = '" & areaSql & "'", "").Tables(0).Rows(0).Item("QuoteNo")) + 1          ' Increment number for quote
                If QOI = "SO" Then newNum = Val(sqldb.getData("Select SuppOrdNo from CsgnArea where Area = '" & areaSql & "'", "").Tables(0).Rows(0).Item("SuppOrdNo")) + 1      ' Increment number for Supplier orders
                If QOI = "RC" Then newNum = Val(sqldb.getData("Select RFCNo from CsgnArea where Area = '" & areaSql & "'", "").Tables(0).Rows(0).Item("RFCNo")) + 1          ' Increment number for Replenishment of Kits
                If QOI = "JC" Then newNum = Val(sqldb.getData("Select JobNo from CsgnArea where Area = '" & areaSql & "'", "").Tables(0).Rows(0).Item("JobNo")) + 1         ' Increment number for the Job Cards
                ' JN has no per-area counter, so even for a consignment area it comes from Info.
                If QOI = "JN" Then newNum = Val(sqldb.getData("Select JrnlNo from Info", "").Tables(0).Rows(0).Item("JrnlNo")) + 1         ' Increment number for the Journal in the Info table


            Else
                ' An area that is not in CsgnArea also gives 0 rather than falling back to the
                ' global counters.
                newNum = 0
            End If
        Else
            If QOI = "IE" Then newNum = Val(sqldb.getData("Select InvoiceNo from Info", "").Tables(0).Rows(0).Item("InvoiceNo")) + 1          ' Increment number for invoices
            If QOI = "CN" Then newNum = Val(sqldb.getData("Select CreditNo  from Info", "").Tables(0).Rows(0).Item("CreditNo")) + 1          ' Increment number for credits
            If QOI = "TI" Then newNum = Val(sqldb.getData("Select TransferNo from Info", "").Tables(0).Rows(0).Item("TransferNo")) + 1       ' Increment number for transfers
            If QOI = "CO" Then newNum = Val(sqldb.getData("Select PackSlipNo from Info", "").Tables(0).Rows(0).Item("PackSlipNo")) + 1        ' Increment number for Packing slips
            If QOI = "QT" Then newNum = Val(sqldb.getData("Select QuoteNo from Info", "").Tables(0).Rows(0).Item("QuoteNo")) + 1         ' Increment number for quote
            If QOI = "SO" Then newNum = Val(sqldb.getData("Select SuppOrdNo from Info", "").Tables(0).Rows(0).Item("SuppOrdNo")) + 1     ' Increment number for Supplier orders
            ' Outside consignment areas the RC counter lives in PBSInfo, not Info.
            If QOI = "RC" Then newNum = Val(sqldb.getData("Select RFCNo from PBSInfo", "").Tables(0).Rows(0).Item("RFCNo")) + 1          ' Increment number for Replenishment of Kits
            If QOI = "JC" Then newNum = Val(sqldb.getData("Select JobNo from Info", "").Tables(0).Rows(0).Item("JobNo")) + 1         ' Increment number for the Job Cards
            If QOI = "JN" Then newNum = Val(sqldb.getData("Select JrnlNo from Info", "").Tables(0).Rows(0).Item("JrnlNo")) + 1         ' Increment number for the Journal in the Info table
        End If

        sqldb.close()
        ' Str puts a leading space before positive numbers, which Trim removes. Example: prefix
        ' "AB" and stored InvoiceNo "00041" give Val 41, +1 = 42, and the result "AB42".
        Return NextNumSeries & Trim(Str(Int(newNum)))
        Catch
            ' The connection is closed before the error is rethrown. The open call sits before the
            ' Try, so a failed open is not followed by close.
            sqldb.close()
            Throw
        End Try

    End Function

    ''' <summary>
    ''' Builds supplier orders from an encoded parameter table and returns the chosen generator's
    ''' result, or the lock message if the database is not readable.
    ''' </summary>
    Friend Function GenerateSupplierOrder(ByVal dxGenerate As String, ByVal WHArea As String, ByVal DBLocation As String) As String

        ' With no parameters, a built-in header row of field names plus one value row is used. The
        ' string assigned last is the one that gets decoded.
        If dxGenerate = "" Then
            dxGenerate = "GenerateType~_SuppCode~_SecondarySupplier~_UpToMin~_UpToMax~_GrpCode~_ExcludeGrpCode~_SubGroup~_ExcludeSubGroup~_Category~_ExcludeCategory~_Location~_ToLocation~_ActiveOnly~_ExcludeZZ~_ConsolidateOrders~_AllCsgnAreas~_AdjustStock~_AdjustCO~_AdjustSO~_FromDate~_ToDate~_FromInvoice~_ToInvoice~_OnlyMinLvl~_IncludeTI~_DailyOrder~_StockOrder"
            dxGenerate += "~|"
            dxGenerate += "1. MinMax~_WHOSUP~_False~_True~_False"


            dxGenerate = "GenerateType~_SuppCode~_SecondarySupplier~_UpToMin~_UpToMax~_GrpCode~_ExcludeGrpCode~_SubGroup~_ExcludeSubGroup~_Category~_ExcludeCategory~_Location~_ToLocation~_ActiveOnly~_ExcludeZZ~_ConsolidateOrders~_AllCsgnAreas~_AdjustStock~_AdjustCO~_AdjustSO~_FromDate~_ToDate~_FromInvoice~_ToInvoice~_OnlyMinLvl~_IncludeTI~_DailyOrderType~_AdjustBO~_BelowEqualMinLvl~_AdjustNegStk~_Air~_Sea~|3. Replace/Forecast Sales~_13050~_false~_false~_false~_~_false~_~_false~_~_false~_~_~_false~_false~_false~_false~_false~_false~_false~_01/09/2013~_~_~_~_false~_false~_~_false~_false~_false~_false~_false"
        End If


        'Check il file are available
        Dim [readOnly] As String = getLockStatus(DBLocation, "READ", "")
        ' A lock status starting with "!" is passed straight back to the caller and no order is
        ' generated.
        If Mid([readOnly], 1, 1) = "!" Then Return [readOnly]


        'Decode trasfer parameters.
        Dim test As String = Chr(149)
        Dim tab As String = Chr(151)
        Dim param As String
        Dim splitRow As String = Chr(155)
        ' "~~" must be replaced before "~_" and "~|". Otherwise a sequence such as "~~_" would be
        ' split as "~" plus a field separator.
        dxGenerate = dxGenerate.Replace("~~", test)
        dxGenerate = dxGenerate.Replace("~_", tab)
        dxGenerate = dxGenerate.Replace("~|", splitRow)
        param = dxGenerate
        'Split Orders to create
        Dim Orders() As String
        ' After splitting, Orders(0) holds the field names and Orders(1) the values, as the
        ' default strings show. GenerateType is read from row 1.
        Orders = param.Split(splitRow)

        Dim allOrders As String = ""

        ' Types 1 and 2 share the min/max generator, with a separate routine for SQL connections.
        If PBS.fnVal(PBS.getO(Orders, 1, "GenerateType")) = 1 Or PBS.fnVal(PBS.getO(Orders, 1, "GenerateType")) = 2 Then
            'Check db system sql
            If PBS.isSQLConnection(DBLocation, "") Then
                allOrders = GenerateMinMaxOrderSQL(Orders, WHArea, DBLocation)
            Else
                allOrders = GenerateMinMaxOrder(Orders, WHArea, DBLocation)
            End If

        End If
        ' Types 3 to 5 each have their own generator. Any other GenerateType leaves allOrders
        ' empty, so "" is returned.
        If PBS.fnVal(PBS.getO(Orders, 1, "GenerateType")) = 3 Then allOrders = GenerateReplaceSales(Orders, WHArea, DBLocation)
        If PBS.fnVal(PBS.getO(Orders, 1, "GenerateType")) = 4 Then allOrders = GenerateFillOrders(Orders, WHArea, DBLocation)
        If PBS.fnVal(PBS.getO(Orders, 1, "GenerateType")) = 5 Then allOrders = GenerateAllProductsOrder(Orders, WHArea, DBLocation)


        Return allOrders

    End Function


    ''' <summary>
    ''' Builds a branch transfer from fromArea to toArea using the same lock check and parameter
    ''' encoding as GenerateSupplierOrder.
    ''' </summary>
    Friend Function GenerateBranchTransfer(ByVal dxGenerate As String, ByVal fromArea As String, ByVal toArea As String, ByVal DBLocation As String) As String

        ' The default asks for type 1, below-minimum-level transfers.
        If dxGenerate = "" Then
            dxGenerate = "GenerateType~_PrefSupp~_PrefSupp2~_GrpCode~_SubGroup~_Category~_UpToMin~_UpToMax~_BelowEqualMinLvl~_StockedOnly~_ActiveOnly"
            dxGenerate += "~|"
            dxGenerate += "1. Below Min Level~_WHOSUP~_~_16~_~_~_false~_true~_false~_false~_false"
        End If


        'Check il file are available
        Dim [readOnly] As String = getLockStatus(DBLocation, "READ", "")
        If Mid([readOnly], 1, 1) = "!" Then Return [readOnly]


        'Decode trasfer parameters.
        Dim test As String = Chr(149)
        Dim tab As String = Chr(151)
        Dim param As String
        Dim splitRow As String = Chr(155)
        dxGenerate = dxGenerate.Replace("~~", test)
        dxGenerate = dxGenerate.Replace("~_", tab)
        dxGenerate = dxGenerate.Replace("~|", splitRow)
        param = dxGenerate

        'Split Branch Transer to generate.
        Dim branchTransfer() As String
        branchTransfer = param.Split(splitRow)

        ' Only type 3 uses the replace-sales generator. Every other GenerateType value, including
        ' one that cannot be read as a number, goes to the min/max levels generator.
        If PBS.fnVal(PBS.getO(branchTransfer, 1, "GenerateType")) = 3 Then
            Return GenerateBTReplaceSales(branchTransfer, fromArea, toArea, DBLocation)
        Else
            Return GenerateBTMinMaxLevels(branchTransfer, fromArea, toArea, DBLocation)
        End If


    End Function

End Class
