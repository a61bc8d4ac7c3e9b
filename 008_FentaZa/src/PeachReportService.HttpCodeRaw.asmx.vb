' Helper routines for the report page. They turn a JSON object into a flat DataTable, pack an SMS
' send result into a one-row table, test URLs for picture extensions, convert objects to and from
' JSON with two serializers, and wrap text in tagged Base64. With Option Compare Text, the Like
' test and the VB string comparisons below ignore case. The helpers share no state, so they can be
' called in any order.
Option Compare Text
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports Microsoft.Reporting.WebForms
Imports System.Web.HttpContext
Imports PeachOnlineServer
Imports System.IO
Imports GemBox.Spreadsheet
Imports System.Web.Configuration
Imports System.Data.SqlClient
Imports System.Text
Imports System.Web.Script.Serialization
Imports System.Runtime.Serialization.Json
Imports Models
Imports System.Net.Http
Imports System.Net.Http.Formatting
Imports System.Text.RegularExpressions.Regex
Imports System.Linq
Imports System.Collections.Generic
Partial Public Class PeachReportService
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Holds the parsed outcome of one SMS send. The field values are passed through to a table
    ''' unchanged.
    ''' </summary>
    Private Class smsResult
        Public Property HttpCodeRaw As String
        Public Property HttpCodeClean As String
        Public Property CarrierCodeRaw As String
        Public Property CarrierCodeClean As String
        Public Property RespCodeRaw As String
        Public Property RespCodeClean As String
        Public Property DefaultMsg As String
        Public Property TotalPrice As String
        Public Property AccBalance As String
        ''' <summary>
        ''' Builds a one-row table named "smsresult". CarrierCodeRaw goes into the "carrierstatus"
        ''' column, and CarrierCodeClean is not copied.
        ''' </summary>
        Public Function createDataTablefromSmsResult() As DataTable
            Dim rtn As New DataTable
            rtn.Columns.Add("httpcoderaw")
            rtn.Columns.Add("httpcodeclean")
            rtn.Columns.Add("respcoderaw")
            rtn.Columns.Add("respcodeclean")
            rtn.Columns.Add("defaultmsg")
            rtn.Columns.Add("carrierstatus")
            rtn.Columns.Add("totalprice")
            rtn.Columns.Add("accbalance")
            Dim row As DataRow
            row = rtn.NewRow
            row("httpcoderaw") = HttpCodeRaw
            row("httpcodeclean") = HttpCodeClean
            row("respcoderaw") = RespCodeRaw
            row("respcodeclean") = RespCodeClean
            row("defaultmsg") = DefaultMsg
            row("carrierstatus") = CarrierCodeRaw
            row("totalprice") = TotalPrice
            row("accbalance") = AccBalance
            rtn.Rows.Add(row)
            rtn.TableName = "smsresult"
            Return rtn
        End Function
    End Class

    ''' <summary>
    ''' Flattens a JSON object whose first key maps to an array of records. The result is one row
    ''' per record, and that first key becomes the table name. On any failure the table name becomes
    ''' "!" plus the error message, so callers can spot a failed parse by the leading "!".
    ''' </summary>
    Private Function shopifyCreateDataTableFromJSON(ByVal dxresult As String)
        Dim dt As New DataTable
        Try
            Dim MyJavaScriptSerializer As New JavaScriptSerializer()
            ' Raises the serializer's length limit so large payloads can be parsed.
            MyJavaScriptSerializer.MaxJsonLength = 999999999
            Dim mlrDic = MyJavaScriptSerializer.Deserialize(Of Dictionary(Of String, Object))(dxresult)
            ' Only the first top-level key is read, and any other keys are ignored.
            Dim mlrTable As String = mlrDic.Keys(0)
            Dim rowscnt As Integer = mlrDic(mlrTable).count
            Dim dr As Object
            Dim row As DataRow
            Dim j As Integer = 0
            ' A single object instead of an array gives a table with one empty row, no columns and
            ' no table name.
            If InStr(mlrDic(mlrTable).GetType().Name, "Dictionary", CompareMethod.Text) > 0 Then
                row = dt.NewRow
                dt.Rows.Add(row)
                Return dt
            End If
            For j = 0 To rowscnt - 1
                row = dt.NewRow
                For Each dr In mlrDic(mlrTable)(j)
                    Dim drkey As String = dr.Key
                    Dim drvalue As String = ""
                    If dr.value Is Nothing Then
                        ' Columns are added lazily in lower case. Row lookups by the original key
                        ' still resolve, because DataTable falls back to a case-insensitive column
                        ' match.
                        If Not dt.Columns.Contains(LCase(drkey)) Then dt.Columns.Add(LCase(drkey))
                        row.Item(drkey) = drvalue
                        Continue For
                    End If

                    ' An array of objects is merged into this one row. Each member key becomes a
                    ' column, and repeated keys are joined with "^". For example,
                    ' [{"sku":"A"},{"sku":"B^1"}] yields sku = "A^B-1".
                    If dr.Value.GetType().Name = "ArrayList" Then
                        Dim arrCnt As Integer = mlrDic(mlrTable)(j)(drkey).count
                        Dim arrTmp2 As New List(Of String)
                        For i As Integer = 0 To arrCnt - 1
                            For Each ele2 In mlrDic(mlrTable)(j)(drkey)(i)
                                Dim ele2key As String = ele2.Key
                                Dim ele2value As String = xTrim(ele2.Value)
                                ' A literal "^" in a value becomes "-", so the "^" separator stays
                                ' unambiguous.
                                ele2value = ele2value.Replace("^", "-")

                                If Not dt.Columns.Contains(LCase(ele2key)) Then dt.Columns.Add(LCase(ele2key))
                                ' A separator is added only when the cell already holds a
                                ' non-blank value. The first value is therefore stored without a
                                ' leading "^".
                                If Trim(row.Item(ele2key) & "") > "" Then
                                    row.Item(ele2key) = row.Item(ele2key) & "^"
                                End If

                                row.Item(ele2key) = Trim(row.Item(ele2key) & "") & ele2value
                            Next
                        Next
                    ElseIf LCase(dr.Value.GetType().Name).StartsWith("keyvaluepair") Then
                        Dim arrCnt As Integer = mlrDic(mlrTable)(j)(drkey).count
                        Dim arrTmp2 As New List(Of String)
                        Dim arrTmp = mlrDic(mlrTable)(j).item(drkey)
                        Dim ele2 As Object
                        For i As Integer = 0 To arrCnt - 1
                            For Each ele2 In arrTmp
                                Dim ele2key As String = ele2.Key
                                Dim ele2value As String = xTrim(ele2.Value)
                                ele2value = ele2value.Replace("^", "-")

                                If Not dt.Columns.Contains(LCase(ele2key)) Then dt.Columns.Add(LCase(ele2key))
                                If Trim(row.Item(ele2key) & "") > "" Then
                                    row.Item(ele2key) = row.Item(ele2key) & "^"
                                End If

                                row.Item(ele2key) = Trim(row.Item(ele2key) & "") & ele2value
                            Next
                        Next
                    ElseIf LCase(dr.Value.GetType().Name).StartsWith("dictionary") Then
                        Dim arrCnt As Integer = mlrDic(mlrTable)(j).item(drkey).count
                        Dim arrTmp2 As New List(Of String)
                        Dim arrTmp = mlrDic(mlrTable)(j).item(drkey)
                        Dim ele2 As Object
                        For Each ele2 In arrTmp
                            Dim ele2key As String = ele2.Key
                            Dim ele2value As String = xTrim(ele2.Value)
                            ele2value = ele2value.Replace("^", "-")

                            If Not dt.Columns.Contains(LCase(ele2key)) Then dt.Columns.Add(LCase(ele2key))
                            If Trim(row.Item(ele2key) & "") > "" Then
                                row.Item(ele2key) = row.Item(ele2key) & "^"
                            End If

                            row.Item(ele2key) = Trim(row.Item(ele2key) & "") & ele2value
                        Next
                    Else
                        drvalue = xTrim(dr.Value)
                        ' Keys that contain "date" have parseable values reformatted to
                        ' dd/MM/yyyy. Values that do not parse are kept as they are.
                        If (InStr(LCase(drkey), "date") > 0) Then
                            If IsDate(drvalue) Then
                                drvalue = Format(CDate(drvalue), "dd/MM/yyyy")
                            End If
                        End If

                        If Not dt.Columns.Contains(LCase(drkey)) Then dt.Columns.Add(LCase(drkey))
                        row.Item(drkey) = drvalue
                    End If
                Next

                dt.Rows.Add(row)
            Next
            dt.TableName = mlrTable
        Catch ex As Exception
            dt.TableName = "!" & ex.Message
        End Try

        Return dt
    End Function

    Friend Function isPictureUrl(ByVal url As String) As Boolean

        Dim filters As New List(Of String)
        filters.Add("*.*.jpg*")
        filters.Add("*.*.png*")
        filters.Add("*.*.jpeg*")

        Dim found As Boolean = filters.Any(Function(x) url Like x)
        Return If(found, True, False)

    End Function
    ''' <summary>
    ''' Writes JSON with DataContractJsonSerializer, using the object's runtime type, and decodes
    ''' the bytes as UTF-8.
    ''' </summary>
    Friend Function Serialize(Of T)(ByVal obj As T) As String
        Try
            Dim serializer = New DataContractJsonSerializer(obj.[GetType]())
            Using memoryStream = New MemoryStream()
                serializer.WriteObject(memoryStream, obj)
                Dim rtn = System.Text.Encoding.UTF8.GetString(memoryStream.ToArray())
                Return rtn
            End Using
        Catch e As Exception
            ' Any failure is replaced by a plain Exception that names the type. The original
            ' exception is not attached.
            Throw New Exception("Failed serializing object : " + obj.[GetType]().Name)
        End Try
    End Function

    ''' <summary>
    ''' Reads JSON with DataContractJsonSerializer for type T from the string's UTF-8 bytes. A
    ''' failure is rethrown as a plain Exception that names T.
    ''' </summary>
    Friend Function DeserializeDC(Of T)(ByVal json As String) As T
        Try
            Dim serializer = New DataContractJsonSerializer(GetType(T))
            Using memoryStream = New MemoryStream(System.Text.Encoding.UTF8.GetBytes(json))
                memoryStream.Position = 0
                Dim rtnObj = CType(serializer.ReadObject(memoryStream), T)
                Return rtnObj
            End Using
        Catch e As Exception
            Throw New Exception("Failed deserializing object : " + GetType(T).Name)
        End Try
    End Function
    ''' <summary>
    ''' Uses JavaScriptSerializer instead of the data-contract serializer, so the mapping follows
    ''' public members, not data-contract attributes. Errors are rewrapped with T's name.
    ''' </summary>
    Friend Function Deserialize(Of T)(ByVal json As String) As T
        Dim rtnObj As T
        Try
            Dim serializer = New JavaScriptSerializer
            rtnObj = serializer.Deserialize(Of T)(json)
        Catch e As Exception
            Throw New Exception("Failed serializing object : " + GetType(T).Name)
        End Try

        Return rtnObj
    End Function
    ''' <summary>
    ''' Encodes the UTF-8 bytes as Base64 and, by default, prefixes the marker tag. For example,
    ''' "hi" becomes "{SxH}:aGk=". Base64Decode recognises values by this marker.
    ''' </summary>
    Private Function Base64Encode(ByVal plainText As String, Optional ByVal addTagYN As Boolean = True) As String
        Dim tag As String = "{SxH}:"
        Dim plainTextBytes = System.Text.Encoding.UTF8.GetBytes(plainText)
        Dim rtn As String = System.Convert.ToBase64String(plainTextBytes)
        If addTagYN = True Then rtn = tag & rtn
        Return rtn
    End Function

    ''' <summary>
    ''' Only tagged input is decoded, and anything without the tag is returned unchanged. Untagged
    ''' Base64 made with addTagYN = False therefore comes back still encoded. Text after the tag
    ''' that is not valid Base64 makes FromBase64String throw.
    ''' </summary>
    Private Function Base64Decode(ByVal base64EncodedData As String) As String
        Dim tag As String = "{SxH}:"
        If base64EncodedData.StartsWith(tag) = False Then Return base64EncodedData
        Dim data As String = base64EncodedData.Substring(tag.Length)
        Dim base64EncodedBytes = System.Convert.FromBase64String(data)
        Return System.Text.Encoding.UTF8.GetString(base64EncodedBytes)
    End Function

End Class
