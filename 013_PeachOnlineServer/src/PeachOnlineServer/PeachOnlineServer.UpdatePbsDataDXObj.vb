' Unpacks loosely typed argument arrays into calls on QuasaNo.JalneRio or
' PeachDataServerSQL.WelriNia, choosing between them with isSQLConnection and accessVersion. It
' also fetches data from another server instance by posting form data to its
' peachonlineserver.aspx page. Replies travel as delimited text, with rows split on "~|" and
' fields on "~_". getServerData turns that text into a DataSet through CreateDataTableFromDX or
' CreateTypedDataTableFromDX. Throughout, a result string, table name or DataSet name that starts
' with "!" carries an error message, so callers test the first character rather than catching
' exceptions, and copyFile resolves embedded and relative folder paths before copying or moving
' one file.
Imports System.IO
Imports System.Threading
Imports System.Web.UI
Imports System.IO.Compression
Imports System.Web.UI.WebControls
Imports System.Globalization

Namespace PeachOnlineServer
Partial Public Class PeachOnlineServer
    Inherits System.Web.UI.Page

#Region " DataAccess Class"
    ''' <summary>
    ''' Indexes 0 to 6 of s are required. There is no Try here, so a shorter array or an element
    ''' that CStr or CBool cannot convert throws to the caller. The trailing False is fixed and is
    ''' never taken from s.
    ''' </summary>
    Public Function UpdatePbsDataDXObj(ByVal s() As Object) As String
        ' Setting the request thread's culture to en-AU makes the culture-sensitive conversions
        ' that follow, here and in the called data code, use Australian formats. The setting stays
        ' on the thread after the method returns.
        Thread.CurrentThread.CurrentCulture = New System.Globalization.CultureInfo("en-AU")
        ' On a SQL connection this operation is refused with a "!"-prefixed message, which callers
        ' treat as an error.
        If isSQLConnection() Then Return "!Not Activated"
        ' Both branches create a new QuasaNo.JalneRio and forward the same arguments, so the
        ' accessVersion test only selects which branch runs.
        If accessVersion() = 12 Then
            Dim AddPOLDX12 = New QuasaNo.JalneRio
            Return AddPOLDX12.UpdatePBSDataDX(CStr(s(0)), CStr(s(1)), CStr(s(2)), CStr(s(3)), CStr(s(4)), CBool(s(5)), CStr(s(6)), False)
        Else
            Dim AddPOLDX = New QuasaNo.JalneRio
            Return AddPOLDX.UpdatePBSDataDX(CStr(s(0)), CStr(s(1)), CStr(s(2)), CStr(s(3)), CStr(s(4)), CBool(s(5)), CStr(s(6)), False)
        End If
    End Function

    ''' <summary>
    ''' Takes three or four elements. The fourth is optional, and an absent or Nothing element
    ''' becomes an empty string in s3.
    ''' </summary>
    Public Function UpdateTransactionDXobj(ByVal s() As Object) As String
        Thread.CurrentThread.CurrentCulture = New System.Globalization.CultureInfo("en-AU")
        Dim s3 As String = ""
        ' This length test guards index 3, so a three-element array does not throw.
        If s.Length > 3 Then
            If Not IsNothing(s(3)) Then s3 = CStr(s(3))
        End If
        If isSQLConnection() Then
            Dim PODXSQL = New PeachDataServerSQL.WelriNia
            ' The SQL path passes an empty fourth argument and ignores s3.
            Return PODXSQL.UpdateTransactionDX(CStr(s(0)), CStr(s(1)), CStr(s(2)), "")
        Else
            If accessVersion() = 12 Then
                Dim PODX12 = New QuasaNo.JalneRio
                Return PODX12.UpdateTransactionDX(CStr(s(0)), CStr(s(1)), CStr(s(2)), s3)
            Else
                Dim PODX = New QuasaNo.JalneRio
                Return PODX.UpdateTransactionDX(CStr(s(0)), CStr(s(1)), CStr(s(2)), s3)
            End If
        End If
    End Function
    ''' <summary>
    ''' When a SQL connection is active this returns an empty DataSet rather than a "!" string, so
    ''' callers see no tables instead of an error name.
    ''' </summary>
    Public Function GetProductPriceDSObj(ByVal s() As Object) As DataSet
        System.Threading.Thread.CurrentThread.CurrentCulture = New System.Globalization.CultureInfo("en-AU")

        If isSQLConnection() Then Return New DataSet
        If accessVersion() = 12 Then
            Dim pod12 = New QuasaNo.JalneRio
            ' s(4) must convert to Integer; for example "12" works and "abc" throws.
            Return pod12.GetProductPriceDS(CStr(s(0)), CStr(s(1)), CStr(s(2)), CStr(s(3)), CInt(s(4)))
        Else
            Dim pod = New QuasaNo.JalneRio
            Return pod.GetProductPriceDS(CStr(s(0)), CStr(s(1)), CStr(s(2)), CStr(s(3)), CInt(s(4)))
        End If

    End Function
    ''' <summary>
    ''' No isSQLConnection check runs here, so the QuasaNo.JalneRio call is made on either back end,
    ''' and its result is forced to String with CStr.
    ''' </summary>
    Public Function GenerateProductShipDatesObj(ByVal s() As Object) As String
        System.Threading.Thread.CurrentThread.CurrentCulture = New System.Globalization.CultureInfo("en-AU")

        If accessVersion() = 12 Then
            Dim pod12 = New QuasaNo.JalneRio
            Return CStr(pod12.GenerateProductShipDates(CStr(s(0)), CInt(s(1)), CStr(s(2))))
        Else
            Dim pod = New QuasaNo.JalneRio
            Return CStr(pod.GenerateProductShipDates(CStr(s(0)), CInt(s(1)), CStr(s(2))))
        End If
    End Function
    Public Function prsUpdateReportDXobj(ByVal s() As Object) As String
        Thread.CurrentThread.CurrentCulture = New System.Globalization.CultureInfo("en-AU")
        ' Only this path uses PeachDataServerSQL.WelriNia. All three paths pass the same four
        ' strings.
        If isSQLConnection() Then
            Dim PRSDXSQL = New PeachDataServerSQL.WelriNia
            Return PRSDXSQL.prsupdatereportdx(CStr(s(0)), CStr(s(1)), CStr(s(2)), CStr(s(3)))
        Else
            If accessVersion() = 12 Then
                Dim PRSDX12 = New QuasaNo.JalneRio
                Return PRSDX12.prsupdatereportdx(CStr(s(0)), CStr(s(1)), CStr(s(2)), CStr(s(3)))
            Else
                Dim PRSDX = New QuasaNo.JalneRio
                Return PRSDX.prsupdatereportdx(CStr(s(0)), CStr(s(1)), CStr(s(2)), CStr(s(3)))
            End If
        End If
    End Function
    ''' <summary>
    ''' Needs seven elements in s. On a SQL connection it returns "!Not Activated" without touching
    ''' them.
    ''' </summary>
    Public Function UpdateKeyValuesObj(ByVal s() As Object) As String
        Thread.CurrentThread.CurrentCulture = New System.Globalization.CultureInfo("en-AU")
        If isSQLConnection() Then Return "!Not Activated"
        If accessVersion() = 12 Then
            Dim PODX = New QuasaNo.JalneRio
            Return PODX.UpdateKeyValues(CStr(s(0)), CStr(s(1)), CStr(s(2)), CStr(s(3)), CStr(s(4)), CStr(s(5)), CStr(s(6)))
        Else
            Dim PODX = New QuasaNo.JalneRio
            Return PODX.UpdateKeyValues(CStr(s(0)), CStr(s(1)), CStr(s(2)), CStr(s(3)), CStr(s(4)), CStr(s(5)), CStr(s(6)))
        End If
    End Function
    Public Function AddProductsFromRefFileObj(ByVal s() As Object) As String
        Thread.CurrentThread.CurrentCulture = New System.Globalization.CultureInfo("en-AU")
        ' Like the other Access-only operations, this refuses SQL connections with a "!" message
        ' before reading s.
        If isSQLConnection() Then Return "!Not Activated"
        If accessVersion() = 12 Then
            Dim AddPOLDX = New QuasaNo.JalneRio
            Return AddPOLDX.AddProductsFromRefFile(CStr(s(0)), CStr(s(1)))
        Else
            Dim AddPOLDX = New QuasaNo.JalneRio
            Return AddPOLDX.AddProductsFromRefFile(CStr(s(0)), CStr(s(1)))
        End If
    End Function
    Public Function changePartNumberObj(ByVal s() As Object) As String
        Thread.CurrentThread.CurrentCulture = New System.Globalization.CultureInfo("en-AU")
        ' s(2) goes through CBool, so values such as "True", "False" or numbers convert and other
        ' text throws.
        If isSQLConnection() Then Return "!Not Activated"
        If accessVersion() = 12 Then
            Dim POD = New QuasaNo.JalneRio
            Return POD.changePartNumber(CStr(s(0)), CStr(s(1)), CBool(s(2)), CStr(s(3)))
        Else
            Dim POD = New QuasaNo.JalneRio
            Return POD.changePartNumber(CStr(s(0)), CStr(s(1)), CBool(s(2)), CStr(s(3)))
        End If
    End Function
#End Region

#Region " DataAccess Access"

    ''' <summary>
    ''' Posts postdata to the remote page and returns its raw reply text. A reply that begins with
    ''' "!" is rethrown so that it is logged and returned through the same catch path as network
    ''' failures, as "!" plus at most 250 characters of the message.
    ''' </summary>
    Friend Function getServerDataDX(ByVal ServerURL As String, ByVal postdata As String) As String
        Dim serverData As String = ""
        Try
            Dim URI As String = setProtocol(ServerURL) & "/peachonline/peachonlineserver.aspx"
            ' postdata is replaced by fnPOLKey's result before sending, so the copy logged on
            ' failure is the transformed one.
            postdata = fnPOLKey(postdata)

            Using webClient As New Net.WebClient
                ' Setting Proxy to Nothing makes WebClient connect directly instead of through the
                ' system proxy.
                webClient.Proxy = Nothing
                webClient.Headers.Add("Content-Type", "application/x-www-form-urlencoded")
                ' The body is sent as UTF-8 and the reply is decoded as UTF-8, so both ends must
                ' agree on that encoding.
                Dim dataBytes As Byte() = Text.Encoding.UTF8.GetBytes(postdata)
                Dim responseBytes As Byte() = webClient.UploadData(New Uri(URI), "POST", dataBytes)
                serverData = Text.Encoding.UTF8.GetString(responseBytes)
            End Using
            If Mid(serverData, 1, 1) = "!" Then
                Throw New Exception(serverData)
            End If

            Return serverData
        Catch ex As Exception
            LogError("DataAccess : " & System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message & " " & postdata)
            Return "!" & Mid(ex.Message, 1, 250)
        End Try
    End Function

    ''' <summary>
    ''' Sends the same request as getServerDataDX but shapes the reply into a DataSet. Failures
    ''' never leave this method: they are reported through a DataSetName that begins with "!".
    ''' </summary>
    Friend Function getServerData(ByVal ServerURL As String, ByVal postdata As String) As DataSet
        Dim serverData As String = ""
        Dim myDS As New DataSet
        Try
            Dim URI As String = setProtocol(ServerURL) & "/peachonline/peachonlineserver.aspx"
            postdata = fnPOLKey(postdata)

            Using webClient As New Net.WebClient
                webClient.Proxy = Nothing
                webClient.Headers.Add("Content-Type", "application/x-www-form-urlencoded")
                Dim dataBytes As Byte() = Text.Encoding.UTF8.GetBytes(postdata)
                Dim responseBytes As Byte() = webClient.UploadData(New Uri(URI), "POST", dataBytes)
                serverData = Text.Encoding.UTF8.GetString(responseBytes)
            End Using
            If Mid(serverData, 1, 1) = "!" Then
                Throw New Exception(serverData)
            End If

            Dim dt As New DataTable
            ' A reply with no "~" is treated as a plain message rather than a table.
            If InStr(serverData, "~") > 0 Then
                ' A lower-cased reply containing "|datatype" goes to the typed parser; any other
                ' reply yields all-string columns.
                If InStr(LCase(serverData), "|datatype") = 0 Then
                    dt = CreateDataTableFromDX(serverData)
                Else
                    dt = CreateTypedDataTableFromDX(serverData)
                End If
                ' The parsers signal failure with a "!" table name. It is copied to DataSetName so
                ' callers only need to check one place.
                If Mid(dt.TableName, 1, 1) = "!" Then
                    myDS.DataSetName = dt.TableName
                ElseIf fnVal(dt.TableName) > 0 Then
                    dt.TableName = "Data:" & dt.TableName
                Else
                    dt.TableName = "Data"
                End If
            Else
                ' A plain reply becomes a one-column "Result" table that holds the whole text in
                ' one row. Its first 250 characters also name both the table and the DataSet.
                dt.Columns.Add("Result")
                dt.Rows.Add(New Object() {serverData})
                dt.TableName = Mid(serverData, 1, 250)
                myDS.DataSetName = Mid(serverData, 1, 250)
            End If
            myDS.Tables.Add(dt)

            Return myDS

        Catch ex As Exception
            ' This catch is reached before Tables.Add runs, so the returned DataSet has no tables
            ' and only an error name.
            myDS.DataSetName = "!" & Mid(ex.Message, 1, 250)
            LogError("DataAccess : " & System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message & " " & postdata)
            Return myDS
        End Try

    End Function

    ''' <summary>
    ''' Parses untyped delimited text. Element 0 of the header and of each row is skipped, so field
    ''' i of a row fills the column named by header field i. For example, "x~_Name~_Qty~|y~_Bob~_5"
    ''' gives string columns Name and Qty and one row holding Bob and 5.
    ''' </summary>
    Friend Function CreateDataTableFromDX(ByVal dx As String) As DataTable
        Dim dt As New DataTable("dt")
        Dim Columns() As String
        Dim ColumnNames() As String
        Dim RowData() As String
        Dim sDel2 As String = "~_"
        Dim sDel3 As String = "~|"
        RowData = dx.Split(New String() {sDel3}, StringSplitOptions.None)
        ColumnNames = RowData(0).Split(New String() {sDel2}, StringSplitOptions.None)
        Dim colcount As Integer = 0
        ' Empty header names are skipped in both passes, which keeps the positional match. A
        ' repeated name makes Columns.Add throw before the Try below, so that exception reaches
        ' the caller.
        For i = 1 To ColumnNames.Length - 1
            If ColumnNames(i) > "" Then
                dt.Columns.Add(ColumnNames(i), Type.GetType("System.String"))
                colcount += 1
            End If
        Next

        Try
            For j = 1 To RowData.Length - 1
                Columns = RowData(j).Split(New String() {sDel2}, StringSplitOptions.None)
                Dim dr As DataRow = dt.NewRow
                For i = 1 To ColumnNames.Length - 1
                    If ColumnNames(i) > "" Then
                        ' Appending "" turns a Nothing field into an empty string before Trim. A
                        ' row with fewer fields than the header throws here and lands in the
                        ' Catch.
                        dr(ColumnNames(i)) = Trim(Columns(i) & "")
                    End If
                Next
                dt.Rows.Add(dr)
            Next
            Return dt
        Catch ex As Exception
            LogError("DataAccess : " & System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message)
            ' errorMessage is class-level state, and each failure overwrites it.
            errorMessage = ex.Message
            ' The "!" table name is how getServerData detects the failure; the message is cut to
            ' 100 characters.
            dt.TableName = "!" & Mid(errorMessage, 1, 100)
            Return dt
        End Try
    End Function
    ''' <summary>
    ''' Parses typed text. Header element 0 is the record count, row 1 holds a numeric type code per
    ''' column, and data starts at row 2. For example, "3~_Name~_Qty~|0~_0~_2~|r~_Bob~_5" yields
    ''' Name as String, Qty as Double 5 and the table name "3".
    ''' </summary>
    Friend Function CreateTypedDataTableFromDX(ByVal dx As String) As DataTable
        ' Under en-AU, IsDate and Convert.ToDateTime read "01/02/2020" as 1 February.
        Thread.CurrentThread.CurrentCulture = New System.Globalization.CultureInfo("en-AU")
        Dim dt As New DataTable("dt")
        Dim Columns() As String
        Dim ColumnNames() As String
        Dim DataTypes() As String
        Dim RowData() As String
        Try
            Dim recCount As Double = 0
            Dim sDel2 As String = "~_"
            Dim sDel3 As String = "~|"
            RowData = dx.Split(New String() {sDel3}, StringSplitOptions.None)
            ColumnNames = RowData(0).Split(New String() {sDel2}, StringSplitOptions.None)
            ' A reply with only a header row makes RowData(1) throw, and the Catch turns that into
            ' a "!" table name.
            DataTypes = RowData(1).Split(New String() {sDel2}, StringSplitOptions.None)
            ' first element in RecCount
            If ColumnNames.Length > 0 Then
                recCount = fnVal(ColumnNames(0))
            End If
            For i = 1 To ColumnNames.Length - 1
                ' Codes map as follows: 1 is Boolean, 2 to 7 are Double, 8 is DateTime, and
                ' anything else, including blank, is String. The same mapping is repeated when
                ' filling rows, and the two places must stay in step.
                If Val(DataTypes(i)) = 1 Then
                    dt.Columns.Add(ColumnNames(i), Type.GetType("System.Boolean"))
                ElseIf Val(DataTypes(i)) = 2 Or Val(DataTypes(i)) = 3 Or Val(DataTypes(i)) = 4 Or Val(DataTypes(i)) = 5 Or Val(DataTypes(i)) = 6 Or Val(DataTypes(i)) = 7 Then
                    dt.Columns.Add(ColumnNames(i), Type.GetType("System.Double"))
                ElseIf Val(DataTypes(i)) = 8 Then
                    dt.Columns.Add(ColumnNames(i), Type.GetType("System.DateTime"))
                Else
                    dt.Columns.Add(ColumnNames(i), Type.GetType("System.String"))
                End If
            Next
            For j = 2 To RowData.Length - 1
                Columns = RowData(j).Split(New String() {sDel2}, StringSplitOptions.None)
                Dim dr As DataRow = dt.NewRow
                ' This loop runs over the row's own field count. A short row leaves its trailing
                ' columns DBNull, while a row with more fields than DataTypes throws.
                For i = 1 To Columns.Length - 1
                    If Val(DataTypes(i)) = 1 Then
                        dr(i - 1) = fnTrue(Columns(i))
                    ElseIf Val(DataTypes(i)) = 2 Or Val(DataTypes(i)) = 3 Or Val(DataTypes(i)) = 4 Or Val(DataTypes(i)) = 5 Or Val(DataTypes(i)) = 6 Or Val(DataTypes(i)) = 7 Then
                        ' A blank numeric field stays DBNull rather than becoming 0.
                        If Trim(Columns(i)) = "" Then
                        Else
                            ' Val reads leading numeric text with "." as the decimal point
                            ' whatever the culture, so "5.5kg" gives 5.5 and "abc" gives 0.
                            dr(i - 1) = Val(Columns(i))
                        End If
                    ElseIf Val(DataTypes(i)) = 8 Then
                        ' A text that is not a date leaves the cell DBNull.
                        If IsDate(Columns(i)) Then
                            dr(i - 1) = Convert.ToDateTime(Columns(i))
                        End If
                    Else
                        dr(i - 1) = Trim(Columns(i))
                    End If
                Next
                dt.Rows.Add(dr)
            Next
            ' Str puts a leading space before a non-negative number, and Trim removes it, so 3
            ' becomes "3".
            dt.TableName = Trim(Str(recCount))
            Return dt
        Catch ex As Exception
            LogError("DataAccess : " & System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message)
            errorMessage = ex.Message
            dt.TableName = "!" & Mid(errorMessage, 1, 100)
            Return dt
        End Try
    End Function
    ''' <summary>
    ''' Copies one file, or moves it when MoveYN is True, and reports the outcome as text. The
    ''' result is "Success"; or a "Success File ... already exists..." note when the target exists
    ''' and OverwriteYN is False; or a "!" message when the source is missing or an exception
    ''' occurs.
    ''' </summary>
    Friend Function copyFile(dbLocation As String, FromFile As String, ToFile As String, OverwriteYN As Boolean, Optional MoveYN As Boolean = False) As String
        Dim msg As String = "Success"
        Try
            Dim FromLoc As String = dbLocation
            Dim ToLoc As String = dbLocation
            FromFile = FromFile.Replace("\\", "\")
            ToFile = ToFile.Replace("\\", "\")
            ' When a name contains a backslash, its folder part replaces dbLocation entirely. For
            ' example, FromFile "D:\in\a.txt" gives FromLoc "D:\in\" and FromFile "a.txt".
            If FromFile.Split("\").Length > 1 Then
                Dim FF As String = FromFile
                FromFile = FF.Split("\")(FF.Split("\").Length - 1)
                FromLoc = FF.Substring(0, FF.Length - FromFile.Length)
            End If
            If ToFile.Split("\").Length > 1 Then
                Dim TF As String = ToFile
                ToFile = TF.Split("\")(TF.Split("\").Length - 1)
                ToLoc = TF.Substring(0, TF.Length - ToFile.Length)
            End If
            ' A "./" prefix resolves against the application's base directory; for example,
            ' "./data" becomes the base directory followed by "data".
            If Left(FromLoc, 2) = "./" Then
                FromLoc = System.AppDomain.CurrentDomain.BaseDirectory() & Mid(FromLoc, 3, Len(FromLoc) - 2)
                FromLoc = FromLoc.Replace("/", "\")
            End If
            If Left(ToLoc, 2) = "./" Then
                ToLoc = System.AppDomain.CurrentDomain.BaseDirectory() & Mid(ToLoc, 3, Len(ToLoc) - 2)
                ToLoc = ToLoc.Replace("/", "\")
            End If

            ' All separators end up as "/", and folder and file names are joined with "/".
            FromLoc = FromLoc.Replace("\\", "\").Replace("\", "/")
            ToLoc = ToLoc.Replace("\\", "\").Replace("\", "/")

            If File.Exists(FromLoc & "/" & FromFile) Then
                If Not Directory.Exists(ToLoc) Then Directory.CreateDirectory(ToLoc)
                If Not File.Exists(ToLoc & "/" & ToFile) Then
                    ' Both copy calls pass overwrite True, so the File.Exists test around them is
                    ' what enforces OverwriteYN.
                    File.Copy(FromLoc & "/" & FromFile, ToLoc & "/" & ToFile, True)
                    If MoveYN = True Then
                        ' The source is deleted only after File.Copy returns, so a failed copy
                        ' leaves it in place.
                        File.Delete(FromLoc & "/" & FromFile)
                    End If
                Else
                    If OverwriteYN = True Then
                        File.Copy(FromLoc & "/" & FromFile, ToLoc & "/" & ToFile, True)
                        If MoveYN = True Then
                            File.Delete(FromLoc & "/" & FromFile)
                        End If
                    Else
                        msg = "Success File " & ToLoc & " \ " & ToFile & " already exists..."
                    End If
                End If
            Else
                msg = "!From File Not Found " & FromLoc & "\" & FromFile
            End If
            Return msg
        Catch ex As Exception
            LogError(Me.GetType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message)
            Return "!" & ex.Message
        End Try
    End Function

#End Region

End Class
End Namespace
