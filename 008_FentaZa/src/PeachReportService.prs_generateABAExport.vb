' Builds a fixed-width bank payment file from a pay-run table and one GLInfo settings row, then
' returns "Success~" plus the file path or "!" plus an error. The file has a header record, one
' credit record per payable row, an optional balancing record and a trailer. Alongside it sit
' helpers: a numeric code generator, a DataTable column retyper, a web GET wrapper, a one-second
' wait and string coercers. Web-store requests enter through prs_NetoWebService, which picks a
' handler from the first "~" field of the decoded params. Option Compare Text makes the = and
' default InStr tests here case-insensitive.
Option Compare Text
Imports System.IO
Imports System.Data
Imports System.Data.SqlClient
Imports System.Web.UI
Imports System.Web.HttpContext
Imports System.Security.Cryptography
Partial Public Class PeachReportService
    Inherits System.Web.UI.Page

    'PBSws.asmx
    Public Function prs_generateABAExport(params() As String, Optional ByVal exportFolder As String = "") As String
        'f=GenABAExport&sql=PayRunJSDate=7/11/2018&toEmptyFolderYN=Y&db=velvatix.mdb&exportFolder=C:\VELVATIX\tmpfiles\
        Dim whereClause As String = params(1)
        ' payRunDate is later read by fixed positions, so it is expected as DD/MM/YYYY with
        ' two-digit day and month.
        Dim payRunDate As String = params(2)
        Dim ABATotal As String = params(3)
        ' These conversions and index reads run before the Try, so a missing param or a value that
        ' cannot become Boolean raises to the caller instead of returning "!".
        Dim toEmptyFolderYN As Boolean = params(4)
        Dim filename As String = params(5)
        Dim db As String
        Dim ServerIP As String = params(6)
        Dim lcn As String = params(7)
        If params.Length > 8 Then exportFolder = params(8)
        If exportFolder = "" Then exportFolder = AppDomain.CurrentDomain.BaseDirectory
        If Right(exportFolder, 1) <> "\" AndAlso Right(exportFolder, 1) <> "/" Then exportFolder &= "/"

        ' The incoming clause uses "^" where CreateDataTableFromDX expects "~". No replacement
        ' produces "^", so their order does not change the result. The table is also built outside
        ' the Try, so a parse failure raises to the caller.
        whereClause = whereClause.Replace("^~", "~~")
        whereClause = whereClause.Replace("^_", "~_")
        whereClause = whereClause.Replace("^|", "~|")
        Dim dt As New DataTable
        dt = NetObj.CreateDataTableFromDX(whereClause)
        Dim dr As DataRow
        Try
            'CHECK FOR GLINFO DATA
            Dim ds As DataSet, dx As String
            ds = New DataSet
            Dim sql As String = "Select ABADescription, ABABankcode, ABABank, ABABranch,ABAUserID, ABAUserName, ABARemitter from GLInfo"
            Dim tURL As String = "f=getpbsdatadx&sql=" & sql & "&lcn=" & lcn & "&db=pbs.mdb&maxrec=&typData=true" & "&serverIP="
            ds = NetObj.GetServerData(ServerIP, tURL)
            ' A server-side failure comes back as a DataSet whose name starts with "!". That name
            ' is returned unchanged and no file is written.
            If Mid(ds.DataSetName, 1, 1) = "!" Then db = ds.DataSetName : GoTo checkFileCondition
            ' Rows(0) throws inside the Try when GLInfo is empty, and the catch turns that into
            ' "!" plus the message.
            Dim dr1 As DataRow = ds.Tables(0).Rows(0)
            ' Only the file-name part is kept, so the file always lands in exportFolder. & ""
            ' turns Nothing into an empty name.
            filename = Path.GetFileName(filename & "")
            ' A name without ".aba" or shorter than five characters is rebuilt from the pay run
            ' date: "07/11/2018" becomes "07112018", then "0711" & "18", giving "071118.aba".
            If InStr(LCase(filename), ".aba") = 0 Or Len(filename) < 5 Then
                filename = payRunDate.Replace("/", "")
                filename = Mid$(filename, 1, 4) & Mid$(filename, 7, 2)
                filename &= ".aba"
            End If
            Dim fpath As String = Path.Combine(exportFolder, filename)
            Dim sw As System.IO.StreamWriter

            Dim strHeader As String

            ' Header           
            Dim sDataOut As New List(Of String)
            ' Every record starts as 120 spaces. The Mid statement overwrites in place and never
            ' changes the length, so a short value leaves spaces after it and a long one is cut at
            ' the field width.
            strHeader = Space(120)
            Dim recLine As String
            ' 1-1 Transaction Type
            ' 19-2 Transaction Code
            ' 21-3 BSB (Branch No)
            ' 31-26 Reference 26 char       ie ABAName
            ' 57-6 User ID (Remitter ID) 6 digit index (large software vendor has an ID assigned else do not worry)
            ' 63-12 User Name/company  26 char
            ' 75-6 Remittance Date DDMMYY
            Mid(strHeader, 1, 1) = "0"          ' Transaction Type 0
            Mid(strHeader, 19, 2) = "01"        ' Transaction Code 
            Mid(strHeader, 21, 3) = "888"       ' Branch No 
            ' Ref
            Mid(strHeader, 21, 3) = Trim(ds.Tables(0).Rows(0).Item("ABABankCode") & "")
            Mid(strHeader, 31, 26) = Trim(ds.Tables(0).Rows(0).Item("ABAUserName") & "")
            Mid(strHeader, 57, 6) = Trim(ds.Tables(0).Rows(0).Item("ABAUserID") & "")
            ' Description
            Mid(strHeader, 63, 12) = Trim(ds.Tables(0).Rows(0).Item("ABADescription") & "")
            ' Takes day, month and two-digit year from fixed positions: "07/11/2018" gives "07",
            ' "11" and "18", so "071118".
            dx = Mid(payRunDate, 1, 2) & Mid(payRunDate, 4, 2) & Mid(payRunDate, 9, 2)
            Mid(strHeader, 75, 6) = dx     'Remittance Date                    
            sDataOut.Add(strHeader)
            ' Details
            Dim i123 As Integer = 0
            Dim recCount, iCnt As Integer
            For iCnt = 0 To dt.Rows.Count - 1
                dr = dt.Rows(iCnt)
                ' Val reads only a leading number, so "062-000" counts as 62 and blank or text as
                ' 0. A row failing any of the three tests is neither written nor counted in
                ' recCount.
                If (Val(dr.Item("SuppBSB") & "") > 0 And Val(dr.Item("SuppBranch") & "") > 0 And Val(dr.Item("SuppAmount") & "") > 0) Then
                    recCount += 1

                    recLine = Space(120)
                    Mid(recLine, 1, 1) = "1"        ' Transaction Type 1
                    Mid(recLine, 2, 7) = dr.Item("SuppBSB") & ""    'BSB
                    ' Spaces and dashes are removed, and the number is cut to nine characters so 9
                    ' - Len never goes negative. For "12-345 678", NAB gives "012345678" and any
                    ' other bank " 12345678".
                    Dim WKS1 As String = Trim(dr.Item("SuppBranch") & "").Replace(" ", "").Replace("-", "")    'Account number
                    WKS1 = Mid(WKS1, 1, 9)
                    If UCase(Trim(ds.Tables(0).Rows(0).Item("ABABankCode") & "")) = "NAB" Then
                        WKS1 = Space(9 - Len(WKS1)).Replace(" ", "0") & WKS1
                    Else
                        WKS1 = Space(9 - Len(WKS1)) & WKS1
                    End If
                    Mid(recLine, 9, 9) = WKS1
                    Mid(recLine, 19, 2) = "50"   'Trans Code 53 Debit 50 Credit
                    Dim wkS2 As String
                    ' Amounts are in cents: "145.005" is 14500.5 cents, which rounds away from
                    ' zero to 14501. Str adds a leading space that Trim removes, and zero-filling
                    ' gives "0000014501".
                    wkS2 = Trim(Str(CLng(Math.Round(CDec(Val(dr.Item("SuppAmount") & "")) * 100, MidpointRounding.AwayFromZero))))
                    wkS2 = Mid(wkS2, 1, 10)
                    wkS2 = Space(10 - Len(wkS2)).Replace(" ", "0") & wkS2     '"01450000"
                    Mid(recLine, 21, 10) = wkS2
                    Dim wkS4 As String
                    wkS4 = Trim(dr.Item("SuppPayee") & "")
                    wkS4 = Mid(wkS4, 1, 32)
                    wkS4 = wkS4 & Space(32 - Len(wkS4))
                    Mid(recLine, 31, 32) = wkS4     'Payee name
                    Dim wkS5 As String
                    ' The cheque number, cut to 18 characters, is the reference. When it is blank,
                    ' the GLInfo remitter is used instead.
                    wkS5 = Trim(dr.Item("ChequeNo") & "")           'Second Payment Ref 
                    wkS5 = Mid(wkS5, 1, 18)
                    If wkS5 = "" Then
                        wkS5 = Trim(ds.Tables(0).Rows(0).Item("ABARemitter") & "")
                        wkS5 = Mid(wkS5, 1, 18)
                    End If
                    wkS5 = wkS5 & Space(18 - Len(wkS5))
                    Mid(recLine, 63, 18) = wkS5

                    ' The trailing account fields come from GLInfo and are the same on every
                    ' detail record.
                    Mid(recLine, 81, 7) = Trim(ds.Tables(0).Rows(0).Item("ABABank") & "")     'G L Bank 
                    Mid(recLine, 88, 9) = Trim(ds.Tables(0).Rows(0).Item("ABABranch") & "") 'G L Branch  Number
                    Mid(recLine, 97, 16) = Trim(ds.Tables(0).Rows(0).Item("ABARemitter") & "") 'G L Account name
                    'zero
                    Mid(recLine, 113, 8) = Space(8).Replace(" ", "0")
                    sDataOut.Add(recLine)
                End If
            Next
            ' Add Labour Support          
            If toEmptyFolderYN = True Then
                recLine = Space(120)
                recCount += 1
                Mid(recLine, 1, 1) = "1"        ' Transaction Type 1
                ' As able you will use this bank account and it has to validate through the bank reconstruction
                Mid(recLine, 2, 7) = Trim(ds.Tables(0).Rows(0).Item("ABABank") & "")    'BSB
                Dim WKS1 As String = Trim(ds.Tables(0).Rows(0).Item("ABABranch") & "").Replace(" ", "").Replace("-", "")  'Account number
                WKS1 = Mid(WKS1, 1, 9)
                If UCase(Trim(ds.Tables(0).Rows(0).Item("ABABankCode") & "")) = "NAB" Then
                    WKS1 = Space(9 - Len(WKS1)).Replace(" ", "0") & WKS1
                Else
                    WKS1 = Space(9 - Len(WKS1)) & WKS1
                End If
                Mid(recLine, 9, 9) = WKS1
                Mid(recLine, 19, 2) = "13"   'Trans Code 53 Debit 50 Credit
                Dim wkS2 As String
                ' ABATotal comes from the caller and is converted to cents as the detail amounts
                ' are. It is not summed from the rows written above.
                wkS2 = Trim(Str(CLng(Math.Round(CDec(Val(ABATotal & "")) * 100, MidpointRounding.AwayFromZero))))
                wkS2 = Mid(wkS2, 1, 10)
                wkS2 = Space(10 - Len(wkS2)).Replace(" ", "0") & wkS2     '"01450000"
                Mid(recLine, 21, 10) = wkS2
                Dim wkS4 As String
                wkS4 = Trim(ds.Tables(0).Rows(0).Item("ABAUsername") & "")           ' Payroll
                wkS4 = Mid(wkS4, 1, 32)
                wkS4 = wkS4 & Space(32 - Len(wkS4))
                Mid(recLine, 31, 32) = wkS4
                Dim wkS5 As String
                wkS5 = "DIRECT CREDIT"         ' Payroll Name
                wkS5 = Mid(wkS5, 1, 18)


                wkS5 = wkS5 & Space(18 - Len(wkS5))
                Mid(recLine, 63, 18) = wkS5
                Mid(recLine, 81, 7) = Trim(ds.Tables(0).Rows(0).Item("ABABank") & "")           'G L Bank 
                Mid(recLine, 88, 9) = Trim(ds.Tables(0).Rows(0).Item("ABABranch") & "")
                Mid(recLine, 97, 16) = Trim(ds.Tables(0).Rows(0).Item("ABAUsername") & "")        'G L Account name
                'zero
                Mid(recLine, 113, 8) = Space(8).Replace(" ", "0")
                sDataOut.Add(recLine)
            End If
            ' ----------------------------------------------------------------
            ' END RECORD
            ' Trans Type 7
            ' BSB 999-999
            ' Amount 
            ' ----------------------------------------------------------------
            Dim xString As String = Space(120)
            Mid(xString, 1, 1) = "7"
            Mid(xString, 2, 7) = "999-999"                      ' Branch No 
            ' The trailer writes the same ABATotal cents into positions 31 to 40 and 41 to 50, and
            ' zeros into 21 to 30.
            Dim wkCredit As String = Trim(Str(CLng(Math.Round(CDec(Val(ABATotal)) * 100, MidpointRounding.AwayFromZero))))
            wkCredit = Mid(wkCredit, 1, 10)
            wkCredit = Space(10 - Len(wkCredit)).Replace(" ", "0") & wkCredit     '"00000000"
            Mid(xString, 31, 10) = wkCredit
            Mid(xString, 41, 10) = wkCredit
            Mid(xString, 21, 10) = Space(10).Replace(" ", "0")
            Dim wksRecCount As String
            wksRecCount = Trim(Str(recCount))       ' Nom entries
            ' The count covers detail rows plus the balancing record when present, zero-filled to
            ' six digits: three records give "000003".
            wksRecCount = Space(6 - Len(wksRecCount)).Replace(" ", "0") & wksRecCount     '"00000000"                    
            Mid(xString, 75, 6) = wksRecCount
            sDataOut.Add(xString)
            ' FileMode.Create replaces any file of the same name, so a rerun for the same pay run
            ' date overwrites the earlier export.
            Using fs As New System.IO.FileStream(fpath, FileMode.Create, FileAccess.Write, FileShare.ReadWrite)
                sw = New StreamWriter(fs)
                For i123 = 0 To sDataOut.Count - 1
                    ' Records are written one per line in the order header, details, balancing
                    ' record, trailer.
                    sw.WriteLine(sDataOut(i123))
                Next
                sw.Flush()
                sw.Close()
            End Using
            ' Runs after the file is closed. If opening the folder throws, the catch replaces the
            ' result with "!" even though the file was written.
            If Environment.OSVersion.Platform = PlatformID.Win32NT Then Process.Start(Path.GetDirectoryName(fpath)) ' no file manager to show it on a server here
            db = "Success~" & fpath
        Catch ex As Exception
            db = "!" & ex.Message
        End Try
checkFileCondition:
        Return db

    End Function

    ''' <summary>
    ''' Returns a string of digits. With randomYN False the result depends on genFrom alone, so
    ''' equal inputs give equal results. An empty genFrom returns "" in both modes.
    ''' </summary>
    Function prs_generatePassword(ByVal genFrom As String, ByVal randomYN As Boolean) As String
        Dim i As Integer
        Dim s1 As String = ""
        If genFrom = "" Then Return ""
        If randomYN = True Then
            Dim rb(3) As Byte
            Using rng As New RNGCryptoServiceProvider()
                rng.GetBytes(rb)
            End Using
            ' Four random bytes read as a UInt32 and divided by 2^32 give a fraction from 0 up to
            ' below 1, turned into text through Single.
            Dim x As String = CSng(BitConverter.ToUInt32(rb, 0) / 4294967296.0)
            s1 = Now.Ticks
            s1 = Right(s1, 6)
            ' Both string operands are converted to numbers for *: with ticks ending "123456" and
            ' x "0.25", "025" gives 25, so s1 becomes "3086400".
            s1 = s1 * x.Replace(".", "")
        Else
            ' Each digit is a character code mod 10. This loop reads Len - 3 characters backwards
            ' from the end, and the next appends the last three in order: "ABCDE" gives 9, 8 then
            ' 7, 8, 9, so "98789". Inputs of three characters or fewer skip this loop.
            For i = 1 To Len(genFrom) - 3
                s1 &= Asc(Mid$(genFrom, (Len(genFrom) + 1 - i), 1)) Mod 10
            Next i
            For i = Math.Max(1, Len(genFrom) - 2) To Len(genFrom)
                s1 &= Asc(Mid$(genFrom, i, 1)) Mod 10
            Next i
        End If
        Return s1

    End Function

    ''' <summary>
    ''' Replaces a column with one of the new type under the same name. Returns False when the
    ''' column is missing or the swap throws, and True at once when the type already matches.
    ''' </summary>
    Function ChangeDataTableColumnDataType(ByVal i_dtTable As DataTable, ByVal i_sColumnName As String,
                                       ByVal i_oNewType As Type) As Boolean

        If Not i_dtTable.Columns.Contains(i_sColumnName) Then
            Return False
        End If

        Dim oCurrentColumn As DataColumn
        oCurrentColumn = i_dtTable.Columns(i_sColumnName)
        If oCurrentColumn.DataType = i_oNewType Then
            Return True
        End If

        Try
            Dim oNewColumn As New DataColumn("$temporary^", i_oNewType)
            i_dtTable.Columns.Add(oNewColumn)
            ' Inserting at the old column's index pushes the old column one place right, so once
            ' it is removed the new column sits where it was.
            oNewColumn.SetOrdinal(i_dtTable.Columns.IndexOf(oCurrentColumn))

            For Each oRow As DataRow In i_dtTable.Rows
                ' A value that cannot convert, such as "abc" to Integer, leaves that cell null
                ' instead of failing the whole change.
                Try
                    oRow("$temporary^") = Convert.ChangeType(oRow(i_sColumnName), i_oNewType)
                Catch

                End Try
            Next

            ' Removing the old column first frees its name for the rename.
            i_dtTable.Columns.Remove(i_sColumnName)
            oNewColumn.ColumnName = i_sColumnName

        Catch ex As Exception
            Return False
        End Try

        Return True

    End Function

    ''' <summary>
    ''' Performs an HTTP GET and returns the body. On failure, "!" characters are stripped from the
    ''' message so only the prefix marks the error.
    ''' </summary>
    Function prs_getWebData(ByVal webAddress As String) As Object
        'assumes that webAddress is fully constructed. 
        'used to send data to a web address
        If webAddress = "" Then Return ""
        Dim tResult As String = ""
        Try
            Dim webAddressx As String = webAddress
            Using localClient As New System.Net.WebClient()
                tResult = localClient.DownloadString(webAddressx)
                Return tResult
            End Using
        Catch ex As Exception
            Return "!" & ex.Message.Replace("!", "")
        End Try
    End Function
    ''' <summary>
    ''' Blocks until the clock reaches the next whole second: at 12:00:00.300 it sleeps 700 ms. The
    ''' loop repeats if the thread wakes before the second has changed.
    ''' </summary>
    Private Sub Delay()
        Dim iDelay As Integer
        iDelay = Int(Now.TimeOfDay.TotalSeconds)
        Do
            System.Threading.Thread.Sleep(1000 - Now.Millisecond)
        Loop Until iDelay <> Int(Now.TimeOfDay.TotalSeconds)
    End Sub
    ''' <summary>
    ''' Only an empty input yields a single space. Spaces-only input trims to "", because the test
    ''' reads the untrimmed value.
    ''' </summary>
    Private Function fnPad(ByVal fld As String) As String
        If IsDBNull(fld) Then fld = ""
        Dim x As String = Trim(fld)
        If fld = "" Then x = " "
        Return x
    End Function


    ''' <summary>
    ''' Blank, "0", "no" and "false" in any case give False; any other text, including "N", gives
    ''' True.
    ''' </summary>
    Function xTrue(ByVal s As Object) As Boolean
        s = Trim(s & "")
        s = LCase(s)
        If s = "" Then Return False
        If s = "0" Then Return False
        If s = "no" Then Return False
        If s = "false" Then Return False
        Return True
    End Function

    Function xTrim(ByVal s As Object) As String
        Try
            s = Trim(s & "")
            Return s
        Catch ex As Exception
            Return ""
        End Try
    End Function


    ''' <summary>
    ''' Val reads the leading number: "12abc" gives 12 and "abc" gives 0.
    ''' </summary>
    Function xVal(ByVal s As Object) As Double
        Try
            s = Val(s & "")
            Return s
        Catch ex As Exception
            Return 0
        End Try
    End Function

    Friend Function setProtocol(ByVal ServerIP As String) As String
        Dim s As String = "http://"
        If InStr(LCase(ServerIP), "http", vbTextCompare) = 1 Then s = ""
        Return (s & ServerIP)
    End Function


    'netoVELVATIX.asmx
    Function prs_NetoWebService(ByVal params As String) As String
        Try
            ' An unknown command returns "". Each handler receives the raw params, not the decoded
            ' s.
            Dim s As String = GenRpt.alphaX(params)
            Dim s1 As String = LCase(s.Split("~")(0))
            Dim db As String = ""
            If s1 = "checkconnection" Then db = netoCheckConnectivity(params)
            If s1 = "getorders" Then db = getNetoOrders(params)
            If s1 = "updateorders" Then db = updateNetoOrders(params)
            If s1 = "updateproducts" Then db = updateNetoProducts(params)
            If s1 = "getwarehouses" Then db = getNetoWareHouses(params)
            If s1 = "getcustomer" Then db = getNetoCustomerData(params)
            Return db
        Catch ex As Exception
            Return "!" & ex.Message
        End Try
    End Function

    ''' <summary>
    ''' Sends a GetItem call filtered on SKU TESTPART and maps known response text to messages.
    ''' Fewer than three "~" fields make the index reads throw, and the dispatcher returns that as
    ''' "!" plus the message.
    ''' </summary>
    Private Function netoCheckConnectivity(ByVal params As String) As String
        Dim sRes As String = ""
        Dim Action As String = ""
        Dim APIKey As String = ""
        Dim StoreName As String
        Dim Cmd As String
        ' extract value from params
        Dim params1 As String = GenRpt.alphaX(params)
        Dim x = params1    ' cmd~StoreName~ApiKey
        Dim xs() = x.Split("~")
        Cmd = xs(0)
        StoreName = xs(1)
        APIKey = xs(2)
        Dim jString As String
        Action = "GetItem"
        '"filter": { "SKU": "1440" }
        Dim sb As New System.Text.StringBuilder("")
        sb = New System.Text.StringBuilder("")
        sb.Append("{")
        sb.Append("'Filter': {")
        sb.Append("'SKU': '" & "TESTPART" & "'")
        sb.Append("}")
        sb.Append("}")
        jString = sb.ToString
        ' The JSON is written with single quotes and then swapped, giving {"Filter": {"SKU":
        ' "TESTPART"}}.
        jString = jString.Replace("'", Chr(34))
        sRes = postNetoWebClientCall(StoreName, Action, APIKey, jString)
        ' The checks run in order, so a response containing "Success" wins. Unmatched text is
        ' returned raw.
        If InStr(sRes, "Success", vbTextCompare) > 0 Then Return "Connection Successful ...."
        If InStr(sRes, "Invalid API Key", vbTextCompare) > 0 Then Return "Invalid API Key"
        If InStr(sRes, "The remote name could not be resolved", vbTextCompare) > 0 Then
            Return "Web Store Address not valid. Requires a valid domain. <br/>" &
                "eg: my-store.neto.com.au"
        End If
        Return sRes
    End Function

End Class
