Option Compare Text
Imports System.Text
Imports System.Web
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Web.Script.Services
Imports System.Web.UI.WebControls
Imports System.Web.UI
Imports System.Data
Imports System.Data.SqlClient
Imports System.Runtime.Serialization.Json
Imports Microsoft.Reporting.WebForms
Imports PeachOnlineServer
Imports System.Data.OleDb
Imports System.Drawing.Image
Imports System.Web.Script.Serialization
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports System.Xml
Imports GemBox.Spreadsheet

Partial Public Class PeachReportService
    Inherits System.Web.UI.Page

#Region "Neto REST API (global)"
    'Mar 2016 - moving the GenRpt from subs to global so can be re-used by othe functions
    '            added reference to funcs: PeachReportService, NetObj

#End Region

#Region "Neto Report api"
    Private Function getNetoOrders(ByVal params As String) As String
        'launched from start page/orders loads buttons
        'code for new REST API
        Dim result As String = ""
        ' The fields are positional after decoding. They are read before the Try, so a params
        ' string with too few "~" parts throws to the caller instead of returning a "!" message.
        Dim dataparts() As String = GenRpt.alphaX(params).Split("~")

        Dim accname As String = dataparts(0)
        Dim apiaddress As String = dataparts(1) 'API address
        Dim apikey As String = dataparts(2) 'API Key
        Dim fromdate As String = dataparts(3)
        Dim todate As String = dataparts(4)
        Dim statusx As String = dataparts(5)


        Dim dt As New DataTable
        Try
            'Call url
            Dim postType As String = "GetOrder"

            'Build dataInquiry string for JSON call - Note single quotes will be replaced by double quotes in method to build dataInquiry
            Dim dataInquiry As String
            Dim sb As New StringBuilder("")
            sb = New StringBuilder("")
            sb.Append("{")
            sb.Append("'Filter': {")
            sb.Append("'OrderStatus': ['New'],")
            ' With Option Compare Text, "> """ is a non-empty test. CDate uses the server culture,
            ' so an ambiguous date may be read day-first or month-first.
            If fromdate > "" AndAlso IsDate(fromdate) Then
                ' 00:00:01 to 23:59:59 makes both ends cover whole days. Only dates that pass
                ' IsDate are sent, and each date appends a trailing comma before OutputSelector.
                fromdate = Format(CDate(fromdate), "yyyy-MM-dd") & " 00:00:01"
                sb.Append("'DatePlacedFrom' : '" & fromdate & "',")
            End If
            If todate > "" AndAlso IsDate(todate) Then
                todate = Format(CDate(todate), "yyyy-MM-dd") & " 23:59:59"
                sb.Append("'DatePlacedTo' : '" & todate & "',")
            End If
            'YYYY-MM-DD hh:mm:ss
            sb.Append("'OutputSelector':[")
            sb.Append("'ID'")
            sb.Append(",'OrderID'")
            sb.Append(",'BillAddress'")
            sb.Append(",'ShipAddress'")
            sb.Append(",'BillPhone'")
            sb.Append(",'BillFax'")
            sb.Append(",'ShipPhone'")
            sb.Append(",'ShipFax'")
            sb.Append(",'ShippingTotal'")
            sb.Append(",'DatePlaced'")
            sb.Append(",'DateRequired'")
            sb.Append(",'GrandTotal'")
            sb.Append(",'Email'")
            sb.Append(",'Username'")
            sb.Append(",'DeliveryInstruction'")
            sb.Append(",'PurchaseOrderNumber'")
            sb.Append(",'TaxInclusive'")
            sb.Append(",'SalesChannel'")
            sb.Append(",'OrderPayment'")
            sb.Append(",'OrderPayment.PaymentType'")
            sb.Append(",'OrderPayment.DatePaid'")
            sb.Append(",'OrderLine'")
            sb.Append(",'OrderLine.Quantity'")
            sb.Append(",'OrderLine.ProductName'")
            sb.Append(",'OrderLine.UnitPrice'")
            sb.Append(",'OrderLine.CostPrice'")
            sb.Append("]")
            ' OutputSelector is written inside the Filter object, and this brace closes both.
            sb.Append("}") 'Filter
            sb.Append("}") 'all

            'replace all single quotes with double quotes needed to Netoo
            dataInquiry = sb.ToString.Replace("'", Chr(34))

            'Call API POST Web Service and get Data
            result = postNetoWebClientCall(apiaddress, postType, apikey, dataInquiry)

            'CHECK NACK>ERROR
            'Sample Return string
            '{
            '    "Ack": "Success",
            ' Errors": []
            'to
            '    "Ack": "Error",
            '    "Errors": [
            '        {
            '            "Code": 10,
            '            "Message": "201410000551 The following stock codes are invalid: ddd ",

            If InStr(result, "'Ack':'Error'".Replace("'", Chr(34)), CompareMethod.Text) > 0 Then
                ' The Ack check runs first so that an API error message is reported even when it
                ' contains the texts tested below.
                Dim errormsg As String = translateNetoErrorMessage(result, "Error Getting Summary Data from NETO")
                Throw New Exception(errormsg)
            ElseIf InStr(result, "Invalid API Key", CompareMethod.Text) > 0 Then
                Throw New Exception("Invalid API Key")
            ElseIf InStr(result, "The remote name could not be resolved", CompareMethod.Text) > 0 Then
                Throw New Exception("The remote name could not be resolved")
            ElseIf Mid(result, 1, 1) = "!" Then
                ' A response starting with "!" is already an error text and is passed on
                ' unchanged.
                Throw New Exception(result)
            End If

            'convert to datatable
            dt = CType(createDataTableFromJSON(result), DataTable)
            ' createDataTableFromJSON reports failure through a TableName starting with "!". The
            ' check must run before the name is overwritten below.
            If Mid(dt.TableName, 1, 1) = "!" Then
                Throw New Exception(dt.TableName)
            End If
            dt.TableName = "Pbstrans"

            ' An empty state returns all new orders. A non-empty one keeps only rows whose
            ' ShipState matches. If the table has no ShipState column, the filter throws and a "!"
            ' message is returned.
            If statusx > "" Then
                Dim dv As New DataView
                dv.Table = dt
                ' Doubling apostrophes keeps a state value from closing the RowFilter string
                ' literal.
                dv.RowFilter = "ShipState = '" & statusx.Replace("'", "''") & "'"
                dt = dv.ToTable
            End If

            'Call GemBox create Dx instead - much much faster
            Dim xmlDX As String = NetObj.CreateDXFromDataTable(dt, 0)

            'Return XML-DZI formatted data
            Return xmlDX

        Catch ex As Exception
            ' Callers detect failure by a leading "!", so any "!" inside the message is removed to
            ' keep the marker unambiguous.
            Return "!" + ex.Message.Replace("!", "")
        End Try


    End Function
    Private Function getNetoCustomerData(ByVal params As String) As String
        'launched from start page/orders loads buttons
        'code for new REST API
        Dim resultstring As String = ""
        ' Fields: account, API address, key, then a "|"-separated list of usernames in
        ' dataparts(3).
        Dim dataparts() As String = GenRpt.alphaX(params).Split("~")

        Dim accname As String = dataparts(0) '
        Dim apiaddress As String = dataparts(1) 'API address
        Dim apikey As String = dataparts(2) 'API Key
        Dim orderid As String = dataparts(3) 'order ID

        Dim dt As New DataTable
        Try
            'Call url
            Dim postType As String = "GetCustomer"

            'Build dataInquiry string for JSON call - Note single quotes will be replaced by double quotes in method to build dataInquiry
            Dim dataInquiry As String
            Dim sb As New StringBuilder("")
            sb = New StringBuilder("")
            sb.Append("{")
            sb.Append("'Filter': {")

            sb.Append("'Username':[")

            ' Each piece is matched as a Username. An empty field still sends one empty username.
            Dim orderids() As String = orderid.Split("|")
            For j As Integer = 0 To orderids.Length - 1
                orderids(j) = HttpUtility.JavaScriptStringEncode(orderids(j))
            Next
            sb.Append("'" & String.Join("','", orderids) & "'")
            sb.Append("],")

            sb.Append("'OutputSelector':[")
            sb.Append("'ID'")
            sb.Append(",'Username'")
            sb.Append(",'EmailAddress'")
            sb.Append("]")

            sb.Append("}") 'Filter
            sb.Append("}") 'all

            'replace all single quotes with double quotes needed to Netoo
            dataInquiry = sb.ToString.Replace("'", Chr(34))

            'Call API POST Web Service and get Data
            resultstring = postNetoWebClientCall(apiaddress, postType, apikey, dataInquiry)

            'CHECK NACK>ERROR
            'Sample Return string
            '{
            '    "Ack": "Success",
            ' Errors": []
            'to
            '    "Ack": "Error",
            '    "Errors": [
            '        {
            '            "Code": 10,
            '            "Message": "201410000551 The following stock codes are invalid: ddd ",

            If InStr(resultstring, "'Ack':'Error'".Replace("'", Chr(34)), CompareMethod.Text) > 0 Then
                Dim errormsg As String = translateNetoErrorMessage(resultstring, "Error Getting Data from NETO")
                Throw New Exception(errormsg)
            ElseIf InStr(resultstring, "Invalid API Key", CompareMethod.Text) > 0 Then
                Throw New Exception("Invalid API Key")
            ElseIf InStr(resultstring, "The remote name could not be resolved", CompareMethod.Text) > 0 Then
                Throw New Exception("The remote name could not be resolved")
            ElseIf Mid(resultstring, 1, 1) = "!" Then
                Throw New Exception(resultstring)
            End If

            'convert to datatable
            dt = CType(createDataTableFromJSON(resultstring), DataTable)
            If Mid(dt.TableName, 1, 1) = "!" Then
                Throw New Exception(dt.TableName)
            End If
            dt.TableName = "Customer"

            'Call GemBox create Dx instead - much much faster
            Dim xmlDX As String = NetObj.CreateDXFromDataTable(dt, 0)

            'Return XML-DZI formatted data
            Return xmlDX

        Catch ex As Exception
            Return "!" + ex.Message.Replace("!", "")
        End Try


    End Function

    Private Function updateNetoOrders(ByVal params As String) As String
        'multiple orders with controllers
        Dim result As String = ""
        Dim dataparts() As String = GenRpt.alphaX(params).Split("~")
        Dim accname As String = dataparts(0)
        Dim apiaddress As String = dataparts(1) 'API address
        Dim apikey As String = dataparts(2) 'API Key
        Dim statusx As String = dataparts(3) 'Shipping Statuses
        Dim orderids As String = dataparts(4) 'order ID
        ' Entries are comma-separated, each "orderno_note". A note containing a comma is split
        ' into a separate entry.
        Dim ordercontrollers() As String = orderids.Split(",")

        Try
            'Default to Dispatched status if not passed via params
            If Trim(statusx) = "" Then
                ' One status, defaulting to Dispatched, applies to every order in the batch.
                statusx = "Dispatched"
            End If

            Dim sx As String = ""
            Dim suffix As String = ""
            Dim ordno As String = ""
            For i = 0 To ordercontrollers.Length - 1
                sx = ""
                ' An entry without "_" makes index 1 fail, and the Catch turns that into a "!"
                ' message. Only the text between the first and second "_" is kept, e.g.
                ' "A1_abc_def" gives note "abc".
                ordno = ordercontrollers(i).Split("_")(0)
                suffix = ordercontrollers(i).Split("_")(1)
                ' Values are encoded before the quote swap, so apostrophes inside them stay
                ' escaped and do not close the JSON string.
                sx = "{'OrderID': '" & HttpUtility.JavaScriptStringEncode(ordno) & "'"
                sx += ",'OrderStatus':['" & HttpUtility.JavaScriptStringEncode(statusx) & "']"
                sx += ",'InternalOrderNotes':'" & HttpUtility.JavaScriptStringEncode(suffix) & "'"
                sx += "}"
                ordercontrollers(i) = sx
            Next
            Dim newords As String = String.Join(",", ordercontrollers)

            'Call url
            Dim postType As String = "UpdateOrder"

            'Build dataInquiry string for JSON call - Note single quotes will be replaced by double quotes in method to build dataInquiry
            Dim dataInquiry As String
            Dim sb As New StringBuilder("")
            sb = New StringBuilder("")
            sb.Append("{")
            sb.Append("'Order': [")
            sb.Append(newords)
            sb.Append("]")
            sb.Append("}")

            'replace all single quotes with double quotes needed to Neto
            dataInquiry = sb.ToString.Replace("'", Chr(34))

            '    "Order": [
            '        {
            '            "OrderID": "20141109-7060",
            '            "Quantity": 10
            ' Added ; handled in NETO call to get single quotes for message data
            dataInquiry = dataInquiry.Replace(";", "'")

            'Call API POST Web Service and get Data
            result = postNetoWebClientCall(apiaddress, postType, apikey, dataInquiry)

            'CHECK NACK>ERROR
            'Sample Return string
            '{
            '    "Ack": "Success",
            ' Errors": []
            'to
            '    "Ack": "Error",
            '    "Errors": [
            '        {
            '            "Code": 10,
            '            "Message": "201410000551 The following stock codes are invalid: ddd ",

            If InStr(result, "'Ack':'Error'".Replace("'", Chr(34)), CompareMethod.Text) > 0 Then
                Dim errormsg As String = translateNetoErrorMessage(result, "Error Updating NETO")
                Throw New Exception(errormsg)
            ElseIf InStr(result, "Invalid API Key", CompareMethod.Text) > 0 Then
                Throw New Exception("Invalid API Key")
            ElseIf InStr(result, "The remote name could not be resolved", CompareMethod.Text) > 0 Then
                Throw New Exception("The remote name could not be resolved")
            ElseIf Mid(result, 1, 1) = "!" Then
                Throw New Exception(result)
            End If

            ' "Success" only means none of the error markers above appeared in the response.
            ' Per-order results are not inspected.
            Return "Success"
        Catch ex As Exception
            Return "!" + ex.Message.Replace("!", "")
        End Try
    End Function


#End Region


End Class
