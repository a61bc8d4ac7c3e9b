' Builds the outgoing HTTP requests for the WooCommerce and Shopify integrations and runs Shopify
' operations, with shared helpers for logging, percentage and tax arithmetic, CSV appends, request
' copying, JSON string escaping and Link header paging. prs_ShopifyWebService decodes and
' deserializes its parameter string, logs it with the credentials masked, then hands control to
' one Shopify routine chosen by funcName; those routines build their requests with the
' constructors here. Every catch block marks its message with a leading "!", and a message that
' already has one is passed through unchanged, so only the innermost failure point is named.
' Option Compare Text makes the string "=" and ">" comparisons below case-insensitive.
Option Compare Text

Imports System
Imports System.Web
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Collections
Imports System.Collections.Generic
Imports System.Linq

Imports System.Data.SqlClient
Imports System.Globalization.CultureInfo
Imports System.Text
Imports System.Xml.Serialization
Imports System.IO
Imports System.IO.Path
Imports System.Web.HttpContext
Imports System.Web.Script.Serialization
Imports Microsoft.CSharp.RuntimeBinder
Imports System.Net
Imports System.Net.Http

Imports PeachOnlineServer.PeachServer

Partial Public Class PeachReportService
    Inherits System.Web.UI.Page

#Region "WooCommerce Integration"

    Private Function wooConstructRequest(pbsparams As Models.WooPBSParams,
                                          method As HttpMethod,
                                          requestUri As String,
                                          Optional queryParams As Dictionary(Of String, String) = Nothing,
                                          Optional bodyText As String = Nothing) As System.Net.Http.HttpRequestMessage
        Dim strFunctionName As String = "wooConstructRequest"
        Try

            ' WooCommerce credentials travel as query-string values rather than a header, so the
            ' URI gets its "?" here and any later parameters are joined with "&". For example,
            ' requestUri ".../orders" with queryParams {status: processing} becomes
            ' ".../orders?consumer_key=K&consumer_secret=S&status=processing".
            Dim authstr As String = "consumer_key=" & xTrim(pbsparams.wooUsername) & "&consumer_secret=" & xTrim(pbsparams.wooPassword)
            Dim httpReq As New HttpRequestMessage

            httpReq.Method = method
            httpReq.Headers.Add("Accept", "application/json")
            ' The Uri constructor throws on a malformed address; the catch below rethrows that as
            ' a "!"-prefixed message.
            httpReq.RequestUri = New Uri(requestUri.ToString & "?" & authstr)

            If Not String.IsNullOrEmpty(bodyText) Then
                httpReq.Content = New StringContent(bodyText, Encoding.UTF8, "application/json")
            End If

            'Query Params will be passed as querystring because POST base-endpoint must be the RestAPI endpoint E.g. orders
            'For non-content requests, the endpoint is this content E.g. orders/123
            If queryParams IsNot Nothing Then
                Dim lstQuerystring As New List(Of String)
                For Each key In queryParams.Keys
                    lstQuerystring.Add(key & "=" & queryParams(key))
                Next

                httpReq.RequestUri = New Uri(httpReq.RequestUri.ToString & "&" & Join(lstQuerystring.ToArray(), "&"))
            End If

            Return httpReq
        Catch ex As Exception
            Dim msg = ex.Message
            ' The "!" prefix tells outer handlers that the message is already wrapped, so it is
            ' not prefixed a second time.
            If Not msg.StartsWith("!") Then msg = "!wooConstructRequest:" & strFunctionName & " : " & msg
            Throw New Exception(msg)
        End Try

    End Function

#End Region

#Region "Shopify Integration"

    Public Function prs_ShopifyWebService(params As String) As String
        Try
            Dim strResult As String = ""
            Dim strLogParams As String
            ' The same decoded string is deserialized here and, on the next statement, kept for
            ' the log line.
            Dim pbsparams As Models.ShopifyPBSParams = Deserialize(Of Models.ShopifyPBSParams)(GenRpt.alphaX(params))

            strLogParams = GenRpt.alphaX(params)
            ' Credentials are masked before logging. With Option Compare Text, "> """ holds for
            ' any non-empty value, so an empty username or password is not used as a search
            ' string.
            If pbsparams.shopifyUsername > "" Then
                strLogParams = strLogParams.Replace(pbsparams.shopifyUsername, "*****")
            End If
            If pbsparams.shopifyPassword > "" Then
                strLogParams = strLogParams.Replace(pbsparams.shopifyPassword, "*****")
            End If
            addToIntegrationLogFile("ShopifyWebService Params = " & strLogParams)

            Dim sw As New Models.PBSStopwatch
            sw.Start()

            ' Each branch blocks on the task's Result. An unrecognised funcName matches no branch,
            ' and the caller then gets an empty string.
            If LCase(pbsparams.funcName) = "checkconnection" Then
                strResult = shopifyCheckConnection(pbsparams).Result
            ElseIf LCase(pbsparams.funcName) = "uploadproducts" Then
                strResult = shopifyUploadProducts(pbsparams).Result
            ElseIf LCase(pbsparams.funcName) = "getlocations" Then
                strResult = shopifyGetLocations(pbsparams).Result
            ElseIf LCase(pbsparams.funcName) = "getorders" Then
                strResult = shopifyGetOrders(pbsparams).Result
            ElseIf LCase(pbsparams.funcName) = "updateorders" Then
                strResult = shopifyTagOrders(pbsparams).Result
            ElseIf LCase(pbsparams.funcName) = "getcustomers" Then
                strResult = shopifyGetCustomers(pbsparams).Result
            ElseIf LCase(pbsparams.funcName) = "getproductcount" Then
                strResult = shopifyGetProductCount(pbsparams).Result
            ElseIf LCase(pbsparams.funcName) = "exportproducts" Then
                strResult = shopifyExportProducts(pbsparams).Result
            End If

            sw.WriteLogStep(pbsparams.funcName, "shopifyWebService - TOTAL TIME")
            Return strResult
        Catch ex As Exception
            Dim msg As String = ex.Message
            If Not msg.StartsWith("!") Then msg = "!prs_ShopifyWebService : " & msg
            addToIntegrationLogFile(msg)
            ' Errors are returned rather than thrown, so the caller tells failure from success by
            ' the leading "!" in the result.
            Return msg
        End Try
    End Function

    Private Function shopifyConstructGraphQLRequest(pbsparams As Models.ShopifyPBSParams, bodyText As String) As System.Net.Http.HttpRequestMessage
        Dim strFunctionName As String = "shopifyConstructGraphQLRequest"
        Try
            Dim httpReq As New HttpRequestMessage

            httpReq.Method = HttpMethod.Post
            httpReq.Headers.Add("Accept", "application/json")
            ' The GraphQL endpoint authenticates with the stored password sent as an access-token
            ' header, not with Basic auth. A Nothing bodyText makes StringContent throw, which is
            ' reported through the catch below.
            httpReq.Headers.Add("X-Shopify-Access-Token", pbsparams.shopifyPassword)
            httpReq.RequestUri = New Uri(pbsparams.shopifyServerURL & "/graphql.json")
            httpReq.Content = New StringContent(bodyText, Encoding.UTF8, "application/json")

            Return httpReq
        Catch ex As Exception
            Dim msg = ex.Message
            If Not msg.StartsWith("!") Then msg = "!shopifyConstructGraphQLRequest:" & strFunctionName & " : " & msg
            Throw New Exception(msg)
        End Try
    End Function

    Private Function shopifyConstructRequest(pbsparams As Models.ShopifyPBSParams,
                                              method As HttpMethod,
                                              requestUri As String,
                                              Optional queryParams As Dictionary(Of String, String) = Nothing,
                                              Optional bodyText As String = Nothing) As System.Net.Http.HttpRequestMessage
        Dim strFunctionName As String = "shopifyConstructRequest"
        Try
            Dim httpReq As New HttpRequestMessage

            httpReq.Method = method
            httpReq.Headers.Add("Accept", "application/json")
            ' The REST variant uses Basic auth built from username:password.
            httpReq.Headers.Add("Authorization", "Basic " & Base64Encode(pbsparams.shopifyUsername & ":" & pbsparams.shopifyPassword, False))
            httpReq.RequestUri = New Uri(requestUri.ToString)

            If Not String.IsNullOrEmpty(bodyText) Then
                httpReq.Content = New StringContent(bodyText, Encoding.UTF8, "application/json")
            End If

            If queryParams IsNot Nothing Then
                Dim lstQuerystring As New List(Of String)
                For Each key In queryParams.Keys
                    lstQuerystring.Add(key & "=" & queryParams(key))
                Next

                ' Unlike the WooCommerce builder, no credentials are in the URI, so the query
                ' string starts with "?".
                httpReq.RequestUri = New Uri(httpReq.RequestUri.ToString & "?" & Join(lstQuerystring.ToArray(), "&"))
            End If

            Return httpReq
        Catch ex As Exception
            Dim msg = ex.Message
            If Not msg.StartsWith("!") Then msg = "!shopifyConstructRequest:" & strFunctionName & " : " & msg
            Throw New Exception(msg)
        End Try
    End Function

#End Region

    Public Sub writeToCSV(line As String, fle As String)
        Try
            ' Append mode creates the file if it is absent. Every failure is swallowed, so the
            ' caller never learns that a write was lost.
            Dim fs As New FileStream(fle, FileMode.Append, FileAccess.Write, FileShare.Write)
            Dim sw As New StreamWriter(fs)
            Try
                sw.WriteLine(line)
            Catch
            End Try
            sw.Close()
            fs.Close()
        Catch ex As Exception
        End Try
    End Sub

    Public Function calcPcValue(percentage As Decimal, total As Decimal) As Decimal
        ' For example, calcPcValue(15, 200) = 200 × 0.15 = 30.
        Return total * (percentage / 100)
    End Function

    Public Function calcPc(value As Decimal, total As Decimal) As Decimal
        ' For example, calcPc(30, 200) = 15. A total of 0 raises a Decimal divide-by-zero
        ' exception.
        Return (value / total) * 100
    End Function

    Public Function calcTaxInc(value As Decimal, taxRate As Decimal) As Decimal
        ' Adds tax on top: calcTaxInc(100, 15) = 100 × 1.15 = 115.
        Return value * ((taxRate + 100) / 100)
    End Function

    Public Function calcPreTax(value As Decimal, taxrate As Decimal) As Decimal
        ' Inverse of calcTaxInc: calcPreTax(115, 15) = 115 / 1.15 = 100.
        Return value / ((taxrate / 100) + 1)
    End Function

    Public Sub addToIntegrationLogFile(msg As String)
        If msg = "" Then Exit Sub

        Dim logFile As String = AppDomain.CurrentDomain.BaseDirectory & "V12Integrations.txt"
        Try
            ' Logging happens only when V12Integrations.txt already exists in the application base
            ' directory, so creating or deleting that file switches integration logging on or off.
            If Not File.Exists(logFile) Then Exit Sub

            Dim fs As New FileStream(logFile, FileMode.Append, FileAccess.Write, FileShare.Write)
            Dim sw As New StreamWriter(fs)
            Try
                ' Line breaks are flattened so each entry stays on one "#"-prefixed line with its
                ' timestamp.
                msg = msg.Replace(vbLf, " ").Replace(vbCr, " ")
                sw.WriteLine("# " & CStr(Now) & " : " & msg)
            Catch
            End Try
            sw.Close()
            fs.Close()
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' An HttpRequestMessage cannot be sent twice by HttpClient, so a fresh copy is needed to
    ''' resend one. The body is read back as a string and always re-wrapped as UTF-8 JSON, and only
    ''' request headers are copied, not content headers.
    ''' </summary>
    Private Function cloneRequest(httpRequestMessage As System.Net.Http.HttpRequestMessage) As System.Net.Http.HttpRequestMessage
        Dim clone As New System.Net.Http.HttpRequestMessage(httpRequestMessage.Method, httpRequestMessage.RequestUri)
        Dim content As String

        If httpRequestMessage.Content IsNot Nothing Then
            content = httpRequestMessage.Content.ReadAsStringAsync().Result
            clone.Content = New StringContent(content, Encoding.UTF8, "application/json")
        End If

        clone.Version = httpRequestMessage.Version

        For Each prop As KeyValuePair(Of String, Object) In httpRequestMessage.Properties
            ' Property values are added as the same object references, not deep copies.
            clone.Properties.Add(prop)
        Next

        For Each header As KeyValuePair(Of String, IEnumerable(Of String)) In httpRequestMessage.Headers
            ' TryAddWithoutValidation keeps header values exactly as they were, without re-parsing
            ' them.
            clone.Headers.TryAddWithoutValidation(header.Key, header.Value)
        Next

        Return clone
    End Function

    Private Function valueTrim(value As Object) As Object
        ' Backslashes, quotes, line breaks and tabs are escaped so the value can sit inside a JSON string literal.
        Return xTrim(value).Replace("\", "\\").Replace("""", "\""").Replace(vbCr, "\r").Replace(vbLf, "\n").Replace(vbTab, "\t")
    End Function

    Private Function parseLinkhttpHeader(header As String) As String
        Dim lstLinks As List(Of String) = Split(header, ",").ToList()

        If lstLinks.Count > 0 Then
            For Each link As String In lstLinks
                Dim parts() As String = Split(link, ";")
                Dim rel As String
                ' Each comma-separated entry is split at ";" into the bracketed URL and its rel
                ' attribute. An entry with no ";" gets an empty rel.
                Dim url As String = xTrim(parts(0))
                rel = If(parts.Length > 1, xTrim(parts(1)), "")
                If LCase(rel) = "rel=""next""" And url > "" Then
                    Return url.Substring(1, url.Length - 2)
                End If
            Next
        End If

        Return ""
    End Function

End Class
