' Connects this report page to a Neto web store and to a set of Xero operations. Failures travel
' as strings that start with "!" instead of as exceptions, and the same rule covers a DataTable's
' TableName. getNetoWareHouses posts a JSON filter through postNetoWebClientCall. It checks the
' raw reply for error markers, parses it with createDataTableFromJSON and serialises the table
' with NetObj.CreateDXFromDataTable. prs_XeroWebService decodes its parameters and logs them with
' credentials masked. It then picks one Xero routine by funcName and blocks on any task that
' routine returns. Option Compare Text makes every "=", ">" and funcName test here
' case-insensitive.
Option Compare Text

Imports System
Imports System.Data.OleDb
Imports System.IO.Compression
Imports System.Text
Imports System.Web.Services
Imports System.Web.Script.Services
Imports System.Web.Services.Protocols
Imports System.ComponentModel
Imports GemBox.Spreadsheet
Imports PeachOnlineServer.NetObj
Imports System.Deployment.Application


Partial Public Class PeachReportService
    Inherits System.Web.UI.Page

    Private Function getNetoWareHouses(params As String) As String

        Dim strsql As String = ""
        ''''''''' Neto Warehouses
        Dim data As DataTable
        Dim action As String

        Dim xParams As String = ""
        ' Numeric input is first passed through GenRpt.alphaX, while anything else is used as is.
        ' The result must be a "~"-separated string.
        If IsNumeric(params) Then
            xParams = GenRpt.alphaX(params)
        Else
            xParams = params
        End If

        ' Needs at least three "~" fields. This runs before the Try, so a shorter or null input
        ' raises to the caller instead of becoming a "!" string.
        Dim str() As String = xParams.Split("~")
        Dim APIKey As String = str(0)
        Dim netoWebStore As String = str(1)
        Dim netoAPIKey As String = str(2)

        data = New DataTable

        Try
            action = "GetWarehouse"

            Dim dxML As New Text.StringBuilder("")

            dxML = New Text.StringBuilder("")
            ' Single quotes are swapped for double quotes below, so the body becomes {"Filter":
            ' {"OutputSelector":[...]}} and asks for just these four warehouse fields.
            dxML.Append("{")
            dxML.Append("'Filter': {")
            dxML.Append("'OutputSelector':['WarehouseID','WarehouseReference', 'WarehouseName', 'IsPrimary']")
            dxML.Append("}")
            dxML.Append("}")

            Dim reqMessage As String = dxML.ToString.Replace("'", """")

            strsql = postNetoWebClientCall(netoWebStore, action, netoAPIKey, reqMessage)

            ' Neto signals failure inside a normal reply with "Ack":"Error". The search text is
            ' built with the same quote swap, and the reply is parsed for a readable description.
            If InStr(strsql, "'Ack':'Error'".Replace("'", """"), CompareMethod.Text) > 0 Then
                Dim errDetails As String = translateNetoErrorMessage(strsql, "Error Getting Summary Data from NETO")

                Throw New Exception(errDetails)
            End If

            If InStr(strsql, "Invalid API Key", CompareMethod.Text) > 0 Then
                Throw New Exception("Invalid API Key")
            End If
            If InStr(strsql, "The remote name could not be resolved", CompareMethod.Text) > 0 Then
                Throw New Exception("The remote name could not be resolved")
            End If
            ' Any remaining "!" prefix is a transport failure reported by postNetoWebClientCall.
            If Mid(strsql, 1, 1) = "!" Then
                Throw New Exception(strsql)
            End If

            data = createDataTableFromJSON(strsql)

            ' createDataTableFromJSON reports parse failures through TableName rather than by
            ' throwing.
            If Mid(data.TableName, 1, 1) = "!" Then
                Throw New Exception(data.TableName)
            End If

            Dim ds As String = NetObj.CreateDXFromDataTable(data, 0)

            Return ds

        Catch ex As Exception
            ' Removes every "!" and adds one at the front, so callers always see exactly one
            ' leading "!".
            Return "!" + ex.Message.Replace("!", "")
        End Try

    End Function

    Private Function cleanNetoValue(str As String, exLst As List(Of String)) As String
        ' Backslashes, CR and LF become spaces, and both quote kinds become Chr(160). After that,
        ' each non-empty exLst entry is replaced with a space. Empty entries are skipped because
        ' String.Replace rejects an empty search string.
        str = str.Replace("\", " ").Replace(""""c, Chr(160)).Replace("'", Chr(160)).Replace(vbLf, " ").Replace(vbCr, " ")
        For r As Integer = 0 To exLst.Count - 1
            If exLst(r) > "" Then
                str = str.Replace(exLst(r), " ")
            End If
        Next
        Return str
    End Function

    ''' <summary>
    ''' Both parameters are untyped Objects. Reads Messages.Warning.Description, and any missing key
    ''' or unexpected shape throws and falls back to the default text.
    ''' </summary>
    Private Function translateNetoErrorMessage(strJSON, defaultErrorMessage) As String
        Dim errMessage As String = defaultErrorMessage

        Try
            Dim ser As New System.Web.Script.Serialization.JavaScriptSerializer
            Dim obj As Dictionary(Of String, Object) = ser.Deserialize(Of Dictionary(Of String, Object))(strJSON)

            errMessage = obj("Messages")("Warning")("Description")

        Catch ex As Exception
            errMessage = defaultErrorMessage
        End Try

        Return errMessage
    End Function

    ''' <summary>
    ''' Only the first top-level JSON key is read. Its array elements become rows, and column names
    ''' are the lowercased keys. Row cells are addressed with the original key, which works because
    ''' DataTable column lookup falls back to case-insensitive matching.
    ''' </summary>
    Private Function createDataTableFromJSON(dxresult As String)
        Dim dt As New DataTable
        Dim dr As DataRow
        Dim I As Integer
        Try
            Dim serializer As New System.Web.Script.Serialization.JavaScriptSerializer
            ' Raised above the serializer's default limit of 2097152 characters so large replies
            ' still deserialize.
            serializer.MaxJsonLength = 999999999
            Dim obj As Dictionary(Of String, Object) = serializer.Deserialize(Of Dictionary(Of String, Object))(dxresult)

            Dim key1 As String = obj.Keys(0)
            Dim tblObjCount As Integer = obj(key1).count
            I = 0

            ' A single object instead of an array gives one row with no columns.
            If InStr(obj(key1).GetType.Name, "Dictionary", CompareMethod.Text) > 0 Then
                dr = dt.NewRow
                dt.Rows.Add(dr)
                Return dt
            End If

            For I = 0 To tblObjCount - 1
                dr = dt.NewRow
                For Each subObj In obj(key1)(I)
                    Dim cKey As String = subObj.Key
                    Dim cVal As String = ""
                    ' Null and scalar values are stored as text, and a null becomes "".
                    If subObj.Value Is Nothing OrElse Not (TypeOf subObj.Value Is ArrayList OrElse TypeOf subObj.Value Is IDictionary) Then
                        cVal = subObj.Value & ""
                        ' For keys containing "date", any value IsDate accepts is rewritten as
                        ' dd/MM/yyyy. Other values are left unchanged.
                        If InStr(LCase(cKey), "date", CompareMethod.Text) > 0 Then
                            If IsDate(cVal) Then
                                cVal = Format(CDate(cVal), "dd/MM/yyyy")
                            End If
                        End If
                        If Not dt.Columns.Contains(LCase(cKey)) Then
                            dt.Columns.Add(LCase(cKey))
                        End If
                        dr(cKey) = cVal
                    ElseIf subObj.Value.GetType.Name = "ArrayList" Then
                        Dim iListCount As Integer = obj(key1)(I)(cKey).count
                        Dim cListVal As New List(Of String)
                        For i2 = 0 To iListCount - 1
                            If Not TypeOf obj(key1)(I)(cKey)(i2) Is IDictionary Then
                                If Not dt.Columns.Contains(LCase(cKey)) Then dt.Columns.Add(LCase(cKey))
                                ' Scalars in the array are appended to one cell, with any "^"
                                ' inside a value turned into "-". For example, ["a","b^c"] becomes
                                ' "a^b-c".
                                dr(cKey) = Trim(dr(cKey) & "") & If(Trim(dr(cKey) & "") > "", "^", "") & (obj(key1)(I)(cKey)(i2) & "").Replace("^", "-")
                                Continue For
                            End If
                            ' For arrays of objects, each inner key becomes its own column. That
                            ' key's values from every element are joined with "^".
                            For Each subObj2 In obj(key1)(I)(cKey)(i2)
                                Dim sKey2 As String = subObj2.Key
                                Dim sVal2 As String = (subObj2.Value & "").replace("^", "-")
                                If Not dt.Columns.Contains(LCase(sKey2)) Then
                                    dt.Columns.Add(LCase(sKey2))
                                End If
                                ' The separator is added only when the cell already holds
                                ' something, so the first value gets no leading "^".
                                If Trim(dr(sKey2) & "") > "" Then
                                    dr(sKey2) = dr(sKey2) & "^"
                                End If
                                dr(sKey2) = Trim(dr(sKey2) & "") & sVal2
                            Next
                        Next
                    End If
                Next
                dt.Rows.Add(dr)
            Next
            dt.TableName = key1
        Catch ex As Exception
            ' Any failure, including an empty top-level object, returns the partly built table
            ' with the error in TableName.
            dt.TableName = "!" & ex.Message
            Return dt
        End Try
        Return dt


    End Function

    Private Function postNetoWebClientCall(netoWebStore As String, netoAction As String, netoAPIKey As String, params As String) As String
        Try
            ' A non-empty NetoApiUrl setting overrides the per-store endpoint built from the host
            ' name.
            Dim apiURL As String = If(WebConfig.GetParameter("NetoApiUrl") > "", WebConfig.GetParameter("NetoApiUrl"), "https://" & netoWebStore & "/do/WS/NetoAPI")
            Dim response As String = ""

            Using client As New System.Net.WebClient()
                Dim postString As String = params
                ' Setting Proxy to Nothing makes the request skip any default proxy.
                client.Proxy = Nothing
                client.Headers.Add("Content-Type", "application/json")
                client.Headers.Add("NETOAPI_ACTION", netoAction)
                client.Headers.Add("NETOAPI_KEY", netoAPIKey)
                client.Headers.Add("Accept", "application/json")

                Dim byteArray As Byte() = System.Text.Encoding.UTF8.GetBytes(postString)
                Dim byteResponse As Byte() = client.UploadData(New Uri(apiURL), "POST", byteArray)

                response = System.Text.Encoding.UTF8.GetString(byteResponse)
                Return response

            End Using

        Catch ex As Exception
            ' WebClient throws on network errors and non-success HTTP statuses. Both come back as
            ' "!" plus the message.
            Return "!" & ex.Message
        End Try

    End Function

    Public Function prs_XeroWebService(ByVal params As String) As String

        Try
            Dim dxResult As String = ""
            Dim xParams As String
            ' Decodes params with GenRpt.alphaX and deserializes the result.
            Dim xpb As Models.XeroPBSParams = Deserialize(Of Models.XeroPBSParams)(GenRpt.alphaX(params))

            xParams = GenRpt.alphaX(params)
            ' Credentials are masked in the decoded copy before it is logged.
            If xpb.xeroClientId > "" Then
                xParams = xParams.Replace(xpb.xeroClientId, "*****")
            End If
            If xpb.xeroClientSecret > "" Then
                xParams = xParams.Replace(xpb.xeroClientSecret, "*****")
            End If

            addToIntegrationLogFile("XeroWebService Params = " & xParams)

            Dim xSw As New Models.PBSStopwatch
            xSw.Start()

            ' Several routines return tasks, and .Result blocks until they finish. An unmatched
            ' funcName returns "".
            If xpb.funcName = "tokenexchange" Then
                dxResult = xeroTokenExchange(xpb).Result
            ElseIf xpb.funcName = "getglcodes" Then
                dxResult = xeroGetGLCodes(xpb).Result
            ElseIf xpb.funcName = "gettenants" Then
                dxResult = xeroGetConnections(xpb).Result
            ElseIf xpb.funcName = "getuidarray" Then
                dxResult = xeroGetUIDArray(xpb)
            ElseIf xpb.funcName = "xeropostjournals" Then
                dxResult = xeroPostJournals(xpb).Result
            ElseIf xpb.funcName = "xeropostcijournals" Then
                dxResult = xeroPostCIJournals(xpb).Result
            ElseIf xpb.funcName = "xeropostgimjournals" Then
                dxResult = xeroPostGIMJournals(xpb).Result
            ElseIf xpb.funcName = "xeropostpurchases" Then
                dxResult = xeroPostPurchases(xpb).Result
            ElseIf xpb.funcName = "xeropostsales" Then
                dxResult = xeroPostSales(xpb).Result
            ElseIf xpb.funcName = "resetsupplierbalances" Then
                dxResult = xeroResetSupplierBalances(xpb)
            ElseIf xpb.funcName = "xerobeginexportcontacts" Then
                dxResult = xeroBeginExportContacts(xpb)
            ElseIf xpb.funcName = "xeroexportcontacts" Then
                dxResult = xeroExportContacts(xpb).Result
            ElseIf xpb.funcName = "xeropostcashsales" Then
                dxResult = xeroPostCashSales(xpb).Result
            ElseIf xpb.funcName = "initialisexero" Then
                dxResult = xeroInitialise(xpb).Result
            End If

            ' Total time is logged only when the call succeeds.
            xSw.WriteLogStep(xpb.funcName, "xeroWebService - TOTAL TIME")

            Return dxResult
        Catch ex As Exception
            ' Faults from .Result arrive wrapped in an AggregateException, so the inner message is
            ' used when there is one.
            Dim result As String = If(TypeOf ex Is AggregateException AndAlso ex.InnerException IsNot Nothing, ex.InnerException.Message, ex.Message)

            ' Messages that already carry the "!" error prefix are passed through unchanged.
            If Not result.StartsWith("!") Then
                result = "!XeroWebService : " & result
            End If
            addToIntegrationLogFile("XeroWebService Exception = " & result)

            Return result
        End Try
    End Function

End Class
