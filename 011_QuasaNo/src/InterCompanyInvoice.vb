' Moves inter-company invoice data between local DataTables and a remote HTTP service using a
' delimited text format (DX), in which lines are separated by "~|" and fields by "~_". Requests go
' through getServerData, which appends a key from fnPOLKey, POSTs the form data and turns the
' reply into a DataSet through CreateDataTableFromDX or CreateTypedDataTableFromDX. Errors come
' back as a DataSetName or TableName that starts with "!" rather than as exceptions, so callers
' test that first character. RePriceInvoice uses this path to fetch customer prices for invoice
' lines, while createPbstransDX and createStktransDX build header and line DX strings from an
' invoice table. The DAO record helpers retry failed operations with Delay between attempts and
' report the final failure through errorMessage.
Imports System
Imports System.Data
Imports System.Data.SqlClient
Imports System.Security.Cryptography
Imports System.Text
Imports Microsoft.Office.Interop.Access.Dao
Imports System.IO
Imports System.Threading
Imports System.Globalization


Module InterCompanyInvoice
    ''' <summary>
    ''' DAO engine instance, created once when the module is first used and kept for the life of the
    ''' process.
    ''' </summary>
    Private DBEngine As New DBEngine
#Disable Warning IDE0051 ' Remove unused private members
    Private Function Rounding(ByVal temp As Double, ByVal RoundTo As Single) As Double
#Enable Warning IDE0051 ' Remove unused private members
        'this function is to round to nearest 1c/5c/10c
        'example rounding(13.2681,0.05), rounding(14.476,0.1)
        'added February 2016 - exception when price exceed 9,999,999
        If temp > 9999999 Or temp < -9999999 Then Return temp

        ' The sign is set aside and the absolute value is rounded, so a negative amount rounds the
        ' same way as its positive counterpart before the sign is restored.
        Dim mul As Integer = 1
        If temp < 0 Then mul = -1
        temp = Math.Abs(temp)
        'round to 1c
        If Int(RoundTo * 100) / 100 = 0.01 Then
            temp = Int((temp + 0.005) * 100) / 100 * mul
        End If
        'round to 5c
        If Int(RoundTo * 1000) / 1000 = 0.055 Then
            ' Always rounds up to the next 5c step. For example, 13.2681 gives 13.2681*20+0.99 =
            ' 266.352, Int gives 266, and 266/20 = 13.30.
            temp = Int(temp * 20 + 0.99) / 20 * mul
        ElseIf Int(RoundTo * 100) / 100 = 0.05 Then
            ' Rounds to the nearest 5c. For example, rounding(13.2681,0.05) gives
            ' (13.2681+0.025)*20 = 265.862, Int gives 265, and 265/20 = 13.25.
            temp = Int((temp + 0.025) * 20) / 20 * mul
        End If
        'round to 10c
        If Int(RoundTo * 100) / 100 = 0.1 Then
            ' Rounds to the nearest 10c. For example, rounding(14.476,0.1) gives (14.476+0.05)*10
            ' = 145.26, Int gives 145, and 145/10 = 14.5.
            temp = Int((temp + 0.05) * 10) / 10 * mul
        End If
        Return temp
    End Function
    ''' <summary>
    ''' Sends only the Part column to the server and writes back Price and Nett on the same
    ''' DataTable it was given. Returned price rows are matched to invoice lines by position, so the
    ''' reply must list them in the same order and number as dt's rows.
    ''' </summary>
    Private Function RePriceInvoice(ByVal dt As DataTable, ByVal CustCode As String, ByVal ServerIP As String, ByVal DBLocation As String) As DataTable
        Dim dt_dx As New DataTable
        Dim i As Integer = 0
        dt_dx.Columns.Add("Part", System.Type.GetType("System.String"))
        For i = 0 To dt.Rows.Count - 1
            Dim dr_dx As DataRow = dt_dx.NewRow
            dr_dx("Part") = dt.Rows(i).Item("Part")
            dt_dx.Rows.Add(dr_dx)
        Next
        Dim dxData As String = CreateDXFromDataTable(dt_dx)
        ' "<" and "&" are swapped for "`" and "^". An unescaped "&" would split the dxproduct
        ' value into extra form fields.
        dxData = dxData.Replace("<", "`").Replace("&", "^")
        Dim PostDataString As String = "f=getcustomerpricingdx" & "&dxproduct=" & dxData & "&lcn=" & DBLocation & "&custcode=" & CustCode & "&rebate=false&promoyn=false"
        Dim ds_price As DataSet = getServerData(ServerIP, PostDataString)
        ' An error reply leaves dt's prices untouched and passes the "!" message back in
        ' dt.TableName for the caller to check.
        If Mid(ds_price.DataSetName, 1, 1) = "!" Then
            dt.TableName = ds_price.DataSetName
            Return dt
        Else
            dt_dx = ds_price.Tables(0)
            For i = 0 To dt.Rows.Count - 1
                ' The & "" followed by Val turns a null or blank CustomerPrice into 0.
                dt.Rows(i).Item("Price") = Val(dt_dx.Rows(i).Item("CustomerPrice") & "")
                ' Nett is the line total from price times supplied quantity. For example, Price
                ' 2.5 and Supp 4 give Nett 10.
                dt.Rows(i).Item("Nett") = Val(dt.Rows(i).Item("Price")) * Val(dt.Rows(i).Item("Supp"))
            Next
            Return dt
        End If
    End Function
    ''' <summary>
    ''' Builds a two-line DX: a line of 70 field names, then one line of values taken from the first
    ''' row of dt only. An empty dt raises an index error to the caller. Unlike
    ''' CreateDXFromDataTable, the header starts directly with field names and carries no row count.
    ''' </summary>
    Private Function createPbstransDX(ByVal dt As DataTable, ByVal TrnType As String, ByVal CustCode As String) As String
        Dim c_Fieldlist(69) As String
        c_Fieldlist(0) = "UID"
        c_Fieldlist(1) = "TransactionType"
        c_Fieldlist(2) = "ID"
        c_Fieldlist(3) = "CustCode"
        c_Fieldlist(4) = "Billto"
        c_Fieldlist(5) = "Name"
        c_Fieldlist(6) = "Address1"
        c_Fieldlist(7) = "Address2"
        c_Fieldlist(8) = "Address3"
        c_Fieldlist(9) = "DelNme"
        c_Fieldlist(10) = "DelAd1"
        c_Fieldlist(11) = "DelAd2"
        c_Fieldlist(12) = "DelAd3"
        c_Fieldlist(13) = "Orderno"
        c_Fieldlist(14) = "PackSlip"
        c_Fieldlist(15) = "TaxNumber"
        c_Fieldlist(16) = "Salesman"
        c_Fieldlist(17) = "DueDate"
        c_Fieldlist(18) = "Courier"
        c_Fieldlist(19) = "ConNote"
        c_Fieldlist(20) = "Cartons"
        c_Fieldlist(21) = "PackedBy"
        c_Fieldlist(22) = "Weight"
        c_Fieldlist(23) = "Labels"
        c_Fieldlist(24) = "SubTotal"
        c_Fieldlist(25) = "Freight"
        c_Fieldlist(26) = "Labour"
        c_Fieldlist(27) = "SalesTax"
        c_Fieldlist(28) = "Total"
        c_Fieldlist(29) = "Note"
        c_Fieldlist(30) = "EntryDate"
        c_Fieldlist(31) = "COReference"
        c_Fieldlist(32) = "CsgnIE"
        c_Fieldlist(33) = "CsgnList"
        c_Fieldlist(34) = "CsgnFrom"
        c_Fieldlist(35) = "Recall"
        c_Fieldlist(36) = "Account"
        c_Fieldlist(37) = "Backorders"
        c_Fieldlist(38) = "Scan"
        c_Fieldlist(39) = "UserID"
        c_Fieldlist(40) = "CashDiscRate"
        c_Fieldlist(41) = "CashDiscAmount"
        c_Fieldlist(42) = "CommRate"
        c_Fieldlist(43) = "CommAmount"
        c_Fieldlist(44) = "PayDays"
        c_Fieldlist(45) = "PayDate"
        c_Fieldlist(46) = "PayMethod"
        c_Fieldlist(47) = "AllowCashDisc"
        c_Fieldlist(48) = "KitUpdating"
        c_Fieldlist(49) = "Tendered"
        c_Fieldlist(50) = "Change"
        c_Fieldlist(51) = "InvType"
        c_Fieldlist(52) = "CurrentDept"
        c_Fieldlist(53) = "AdjustStock"
        c_Fieldlist(54) = "GLCode"
        c_Fieldlist(55) = "Drawer"
        c_Fieldlist(56) = "Bank"
        c_Fieldlist(57) = "Branch"
        c_Fieldlist(58) = "BankReference"
        c_Fieldlist(59) = "InvoicedBy"
        c_Fieldlist(60) = "CheckedBy"
        c_Fieldlist(61) = "AuthCode"
        c_Fieldlist(62) = "COUserID"
        c_Fieldlist(63) = "InvPaid"
        c_Fieldlist(64) = "ApplyInvoiceNo"
        c_Fieldlist(65) = "BatchID"
        c_Fieldlist(66) = "PbsDate"
        c_Fieldlist(67) = "InterCompanyStatus"
        c_Fieldlist(68) = "RepriceInvoice"
        c_Fieldlist(69) = "Reference"
        Dim pbstran As String = Join(c_Fieldlist, "~_")

        ' The same array is reused for the values, so every slot from 0 to 69 must be reassigned
        ' below. Numeric literals are stored as their string form, for example 0 becomes "0".
        c_Fieldlist(0) = 0
        c_Fieldlist(1) = TrnType
        c_Fieldlist(2) = ""
        ' A "TI" transaction copies the customer and bill-to details from the source row. Any
        ' other type bills the CustCode argument under the fixed name "SOLITE" and puts the source
        ' customer code and invoice number into the address lines for reference.
        If TrnType = "TI" Then
            c_Fieldlist(3) = dt.Rows(0).Item("CustCode") & ""
            c_Fieldlist(4) = dt.Rows(0).Item("Billto") & ""
            c_Fieldlist(5) = dt.Rows(0).Item("Name") & ""
            c_Fieldlist(6) = dt.Rows(0).Item("Address1") & ""
            c_Fieldlist(7) = dt.Rows(0).Item("Address2") & ""
            c_Fieldlist(8) = dt.Rows(0).Item("Address3") & ""
        Else
            c_Fieldlist(3) = CustCode
            c_Fieldlist(4) = CustCode
            c_Fieldlist(5) = "SOLITE"
            c_Fieldlist(6) = ""
            c_Fieldlist(7) = "CustCode: " & dt.Rows(0).Item("CustCode") & ""
            c_Fieldlist(8) = "Cust Invoice: " & dt.Rows(0).Item("InvNo") & ""
        End If
        c_Fieldlist(9) = dt.Rows(0).Item("DelNme") & ""
        c_Fieldlist(10) = dt.Rows(0).Item("DelAd1") & ""
        c_Fieldlist(11) = dt.Rows(0).Item("DelAd2") & ""
        c_Fieldlist(12) = dt.Rows(0).Item("DelAd3") & ""
        If TrnType = "TI" Then
            c_Fieldlist(13) = dt.Rows(0).Item("InvNo") & ""
        Else
            c_Fieldlist(13) = dt.Rows(0).Item("InvNo") & ""
        End If
        c_Fieldlist(14) = dt.Rows(0).Item("CustCode") & ""
        c_Fieldlist(15) = dt.Rows(0).Item("TaxNumber") & ""
        c_Fieldlist(16) = dt.Rows(0).Item("Salesman") & ""
        c_Fieldlist(17) = dt.Rows(0).Item("DueDate") & ""
        c_Fieldlist(18) = dt.Rows(0).Item("Courier") & ""
        c_Fieldlist(19) = dt.Rows(0).Item("ConNote") & ""
        c_Fieldlist(20) = dt.Rows(0).Item("Cartons") & ""
        c_Fieldlist(21) = dt.Rows(0).Item("PackedBy") & ""
        c_Fieldlist(22) = dt.Rows(0).Item("Weight") & ""
        c_Fieldlist(23) = ""
        c_Fieldlist(24) = dt.Rows(0).Item("SubTotal") & ""
        c_Fieldlist(25) = dt.Rows(0).Item("Freight") & ""
        c_Fieldlist(26) = dt.Rows(0).Item("Labour") & ""
        c_Fieldlist(27) = dt.Rows(0).Item("SalesTax") & ""
        c_Fieldlist(28) = dt.Rows(0).Item("Total") & ""
        c_Fieldlist(29) = dt.Rows(0).Item("Message") & ""
        c_Fieldlist(30) = dt.Rows(0).Item("EntryDate") & ""
        c_Fieldlist(31) = dt.Rows(0).Item("COReference") & ""
        c_Fieldlist(32) = dt.Rows(0).Item("Area") & ""
        c_Fieldlist(33) = dt.Rows(0).Item("Area") & ""
        c_Fieldlist(34) = dt.Rows(0).Item("TOArea") & ""
        ' For "IE", the two Csgn fields take the row's Reference instead of the Area values
        ' assigned just above, so this override must stay after them.
        If TrnType = "IE" Then
            c_Fieldlist(32) = dt.Rows(0).Item("Reference") & ""
            c_Fieldlist(33) = dt.Rows(0).Item("Reference") & ""
        End If
        c_Fieldlist(35) = ""
        c_Fieldlist(36) = 1
        c_Fieldlist(37) = 1
        c_Fieldlist(38) = 0
        c_Fieldlist(39) = dt.Rows(0).Item("UserID") & ""
        c_Fieldlist(40) = dt.Rows(0).Item("CashDiscRate") & ""
        c_Fieldlist(41) = dt.Rows(0).Item("CashDiscAmount") & ""
        c_Fieldlist(42) = dt.Rows(0).Item("CommRate") & ""
        c_Fieldlist(43) = dt.Rows(0).Item("CommAmount") & ""
        c_Fieldlist(44) = dt.Rows(0).Item("PayDays") & ""
        c_Fieldlist(45) = dt.Rows(0).Item("PayDate") & ""
        ' "IE" forces pay method "9" and zero tendered and change, whatever the source row holds.
        If TrnType = "IE" Then
            c_Fieldlist(46) = "9"
        Else
            c_Fieldlist(46) = dt.Rows(0).Item("PmtMethod")
        End If
        c_Fieldlist(47) = ""
        c_Fieldlist(48) = 0
        c_Fieldlist(49) = dt.Rows(0).Item("Tendered") & ""
        c_Fieldlist(50) = dt.Rows(0).Item("Change") & ""
        If TrnType = "IE" Then
            c_Fieldlist(49) = "0"
            c_Fieldlist(50) = "0"
        End If
        If TrnType = "TI" Then
            c_Fieldlist(51) = "T"
        Else
            c_Fieldlist(51) = "I"
        End If
        c_Fieldlist(52) = dt.Rows(0).Item("DeptCode")
        c_Fieldlist(53) = 1
        c_Fieldlist(54) = dt.Rows(0).Item("GLCode") & ""
        c_Fieldlist(55) = dt.Rows(0).Item("Drawer") & ""
        c_Fieldlist(56) = dt.Rows(0).Item("Bank") & ""
        c_Fieldlist(57) = dt.Rows(0).Item("Branch") & ""
        c_Fieldlist(58) = ""
        c_Fieldlist(59) = dt.Rows(0).Item("InvoicedBy") & ""
        c_Fieldlist(60) = dt.Rows(0).Item("CheckedBy") & ""
        c_Fieldlist(61) = ""
        c_Fieldlist(62) = ""
        ' A "TI" is marked paid for its full Total, while every other type is posted with InvPaid
        ' 0.
        If TrnType = "TI" Then
            c_Fieldlist(63) = dt.Rows(0).Item("Total") & ""
        Else
            c_Fieldlist(63) = 0
        End If
        c_Fieldlist(64) = ""
        c_Fieldlist(65) = ""
        c_Fieldlist(66) = ""
        c_Fieldlist(67) = "Y"
        c_Fieldlist(68) = 0
        c_Fieldlist(69) = dt.Rows(0).Item("Reference") & ""
        ' The header and value lines are joined with "~|", the same line separator the DX readers
        ' split on.
        pbstran = pbstran & "~|" & Join(c_Fieldlist, "~_")
        Return pbstran
    End Function


    ''' <summary>
    ''' Produces one header line plus one value line per row of dt. An empty table yields only the
    ''' header. Because the array's upper bound is 16 and slot 16 is never set, each joined line
    ''' ends with an empty 17th field.
    ''' </summary>
    Private Function createStktransDX(ByVal dt As DataTable, ByVal TrnType As String, ByVal CustCode As String) As String
        Dim c_Fieldlist(16) As String
        Dim stktran As String
        Dim i As Integer = 0
        c_Fieldlist(0) = "UID"
        c_Fieldlist(1) = "ApplyUID"
        c_Fieldlist(2) = "Lne"
        c_Fieldlist(3) = "Part"
        c_Fieldlist(4) = "Desc"
        c_Fieldlist(5) = "TaxCode"
        c_Fieldlist(6) = "Ord"
        c_Fieldlist(7) = "Supp"
        c_Fieldlist(8) = "BOrd"
        c_Fieldlist(9) = "RefPrice"
        c_Fieldlist(10) = "Disc"
        c_Fieldlist(11) = "Price"
        c_Fieldlist(12) = "Nett"
        c_Fieldlist(13) = "UnitCost"
        c_Fieldlist(14) = "SerialNo"
        c_Fieldlist(15) = "CustomerPart"

        stktran = Join(c_Fieldlist, "~_")

        For i = 0 To dt.Rows.Count - 1
            c_Fieldlist(0) = 0
            c_Fieldlist(1) = ""
            c_Fieldlist(2) = dt.Rows(i).Item("Lne") & ""
            c_Fieldlist(3) = dt.Rows(i).Item("Part") & ""
            c_Fieldlist(4) = dt.Rows(i).Item("Desc") & ""
            c_Fieldlist(5) = dt.Rows(i).Item("TaxCode") & ""
            c_Fieldlist(6) = dt.Rows(i).Item("Ord") & ""
            c_Fieldlist(7) = dt.Rows(i).Item("Supp") & ""
            ' The source column names differ from the DX names here and below: BkOrd is written as
            ' BOrd, Cost as UnitCost and AltPart as CustomerPart.
            c_Fieldlist(8) = dt.Rows(i).Item("BkOrd") & ""
            c_Fieldlist(9) = dt.Rows(i).Item("RefPrice") & ""
            c_Fieldlist(10) = dt.Rows(i).Item("Disc") & ""
            c_Fieldlist(11) = dt.Rows(i).Item("Price") & ""
            c_Fieldlist(12) = dt.Rows(i).Item("Nett") & ""
            c_Fieldlist(13) = dt.Rows(i).Item("Cost") & ""
            c_Fieldlist(14) = dt.Rows(i).Item("SerialNo") & ""
            c_Fieldlist(15) = dt.Rows(i).Item("AltPart") & ""

            stktran = stktran & "~|" & Join(c_Fieldlist, "~_")
        Next
        Return stktran
    End Function


    ''' <summary>
    ''' ServerURL is a host (optionally with port), not a full URL; the fixed service path is
    ''' appended. The returned DataSet has one table on success. On any failure it has no tables and
    ''' a DataSetName of "!" plus up to 250 characters of the message.
    ''' </summary>
    Friend Function getServerData(ByVal ServerURL As String, ByVal postdata As String) As DataSet
        Dim responseContent As String = ""
        Dim responseString As String
        Dim ds_returnvalue As New DataSet
        Try

            Dim dt_Result As DataTable
            Dim targetURL = "http://" & ServerURL & "/peachonline/peachonlineserver.aspx"

            ' The key is appended before sending, so the logged postdata in the Catch block
            ' includes it.
            postdata = fnPOLKey(postdata)
            Using client = New System.Net.WebClient
                ' Setting Proxy to Nothing sends the request directly instead of through the
                ' system default proxy.
                client.Proxy = Nothing
                client.Headers.Add("Content-Type", "application/x-www-form-urlencoded")
                Dim bytearrayoutput = System.Text.Encoding.UTF8.GetBytes(postdata)
                Dim bytearrayresponse As Byte() = client.UploadData(New Uri(targetURL), "POST", bytearrayoutput)
                responseContent = System.Text.Encoding.UTF8.GetString(bytearrayresponse)
            End Using
            ' A reply starting with "!" is a server-reported error. Throwing it routes it through
            ' the same Catch path as network failures.
            If Mid(responseContent, 1, 1) = "!" Then
                Throw New Exception(responseContent)
            End If
            dt_Result = New DataTable
            If InStr(responseContent, "~") > 0 Then
                ' A reply with "|datatype" at the start of a line carries a type-code line and is
                ' parsed into typed columns. Otherwise all columns are strings.
                If InStr(LCase(responseContent), "|datatype") = 0 Then
                    dt_Result = CreateDataTableFromDX(responseContent)
                Else
                    dt_Result = CreateTypedDataTableFromDX(responseContent)
                End If
                If Mid(dt_Result.TableName, 1, 1) = "!" Then
                    ds_returnvalue.DataSetName = dt_Result.TableName
                ElseIf fnVal(dt_Result.TableName) > 0 Then
                    dt_Result.TableName = "Data:" & dt_Result.TableName
                Else
                    dt_Result.TableName = "Data"
                End If
            Else
                ' A reply without "~" is not DX. It is wrapped as a one-cell "Result" table, and
                ' its first 250 characters are also copied to both names, so a reply that begins
                ' with "!" still reads as an error to callers.
                dt_Result.Columns.Add("Result")
                dt_Result.Rows.Add(responseContent)
                dt_Result.TableName = Mid(responseContent, 1, 250)
                ds_returnvalue.DataSetName = Mid(responseContent, 1, 250)
            End If
            ds_returnvalue.Tables.Add(dt_Result)
            responseString = responseContent
            Return ds_returnvalue
        Catch ex As Exception
            ds_returnvalue.DataSetName = "!" & Mid(ex.Message, 1, 250)
            LogError("DataAccess : " & System.Reflection.MethodInfo.GetCurrentMethod.Name, ex.Message & " " & postdata)

            Return ds_returnvalue
        End Try
    End Function

    ''' <summary>
    ''' The key value is the sum of each character code times the square of its position, over at
    ''' most the first 300 characters. It is then reduced mod 10,000,000 and offset by 90,000,000,
    ''' so it always has eight digits starting with 9. For example, "ab" gives 97*1 + 98*4 = 489, so
    ''' the key is 90000489.
    ''' </summary>
    Private Function fnPOLKey(ByVal strParam As String) As String
        ' Creates key value for POL requests
        ' This key makes sure that the request is unique and the data on the request
        ' hasn't been changed in transmission
        Dim keyValue As Double
        Dim dtNow As Date
        Dim dblTime As String
        Dim strTime As String
        Dim ic As Integer

        For ic = 1 To Len(strParam)
            If ic <= 300 Then
                keyValue = keyValue + (Asc(Mid(strParam, ic, 1)) * ic * ic)
            End If
        Next
        ' The key is computed before the "&key" check, so a string that already has a key is
        ' returned unchanged and the value is discarded.
        keyValue = keyValue Mod 10000000 + 90000000

        ' If the parameter string already has been done then bail out
        If InStr(LCase(strParam), "&key") > 0 Then
            fnPOLKey = strParam
            Exit Function
        End If

        dtNow = Now
        dblTime = CStr(dtNow.ToFileTime())
        ' The current file-time tick count follows the key digits, with its first digit
        ' overwritten by the letter "O", giving "&key=" + eight digits + "O" + the remaining tick
        ' digits.
        Mid(dblTime, 1, 1) = "O"
        strTime = dblTime

        fnPOLKey = strParam & "&key=" & Trim$(Str(keyValue)) & strTime

    End Function

#Disable Warning IDE0051 ' Remove unused private members
    ''' <summary>
    ''' Appends one line to PBSPost.LOG in the DBLocation folder. After a failure it waits and tries
    ''' once more, then falls back to PBSPostAlt.LOG, and returns False only when all three attempts
    ''' fail. FileShare.ReadWrite lets other writers keep the same log open at the same time.
    ''' </summary>
    Private Function updatePBSPostLog(ByVal DBLocation As String, ByVal dxData As String) As Boolean
#Enable Warning IDE0051 ' Remove unused private members
        Try
            Using lockfile As New FileStream(DBLocation & "\" & "PBSPost.LOG", FileMode.Append, FileAccess.Write, FileShare.ReadWrite)
                Dim tws As New StreamWriter(lockfile)
                tws.WriteLine(dxData)
                tws.Flush()
                tws.Close()
            End Using
        Catch ex As Exception
            Delay()
            Try
                Using lockfile As New FileStream(DBLocation & "\" & "PBSPost.LOG", FileMode.Append, FileAccess.Write, FileShare.ReadWrite)
                    Dim tws As New StreamWriter(lockfile)
                    tws.WriteLine(dxData)
                    tws.Flush()
                    tws.Close()
                End Using
            Catch ex1 As Exception
                Try
                    Using lockfile As New FileStream(DBLocation & "\" & "PBSPostAlt.LOG", FileMode.Append, FileAccess.Write, FileShare.ReadWrite)
                        Dim tws As New StreamWriter(lockfile)
                        tws.WriteLine(dxData)
                        tws.Flush()
                        tws.Close()
                    End Using
                Catch ex2 As Exception
                    Return False
                End Try
            End Try
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Writes a header line of row count followed by column names, then one line per row of a
    ''' 1-based row number followed by the values. For example, two rows with one Part column give
    ''' "2~_Part~|1~_A100~|2~_B200". Null values become "". On error it returns "!" plus the
    ''' message.
    ''' </summary>
    Friend Function CreateDXFromDataTable(ByVal dt As DataTable, Optional ByVal rowDataCount As Double = 0.0) As String
        Dim retValue As String
        Try
            ' dx has Rows.Count+1 slots, one for the header and one per row. dxLine has one more
            ' slot than the column count, for the leading count or row number.
            Dim dx(dt.Rows.Count) As String
            Dim dxLine(dt.Columns.Count) As String
            'Write the number of rows and columns to be transferred to the Header line of the DX:
            Dim r As Integer = 0
            Dim c As Integer = 0
            Dim rMax As Integer = dt.Rows.Count
            Dim cMax As Integer = dt.Columns.Count
            If rowDataCount = 0 Then
                dxLine(0) = Trim(Str(dt.Rows.Count))
            Else
                ' A nonzero rowDataCount replaces the table's own row count in the header only,
                ' and the per-row numbering still comes from this table.
                dxLine(0) = rowDataCount 'for dataset with more than one table, ensure the correct row count in dx
            End If

            'Write the Column Names to the Header line of the DX:
            For c = 0 To cMax - 1
                dxLine(c + 1) = (dt.Columns(c).ColumnName)
            Next
            dx(r) = String.Join("~_", dxLine)

            'Write all the data (row by row) into the DX:
            For r = 0 To rMax - 1
                dxLine(0) = Trim(Str(r + 1))
                For c = 0 To cMax - 1
                    dxLine(c + 1) = dt.Rows(r)(c) & ""
                Next
                dx(r + 1) = String.Join("~_", dxLine)
            Next
            'Join ALL the DX lines (one for column headers, and one for each data row):
            Dim LineBuilder As String = String.Join("~|", dx)
            'Return the string:
            retValue = LineBuilder
        Catch ex As Exception
            LogError("DataAccess : " & System.Reflection.MethodInfo.GetCurrentMethod.Name, ex.Message)
            errorMessage = ex.Message
            retValue = "!" & ex.Message
        End Try
        Return retValue
    End Function
    ''' <summary>
    ''' Every column is typed String. Element 0 of the header (the count) and element 0 of each data
    ''' line (the row number) are skipped, and blank header names create no column.
    ''' </summary>
    Friend Function CreateDataTableFromDX(ByVal dx As String) As DataTable
        Dim dt As New DataTable("dt")
        Dim dxHeader() As String
        Dim dxLines() As String
        Dim dxField() As String
        Dim dxData As String
        Dim dxDataType As String
        Dim dxDecimal As String
        Dim i As Integer
        Dim j As Integer
        Dim fc As Integer

        dxData = Chr(149)
        dxDataType = Chr(151)
        dxDecimal = Chr(155)
        ' The two-character separators are mapped to single characters so String.Split can use a
        ' Char array. "~~" is replaced first, so "~~_" reads as a doubled tilde followed by an
        ' underscore rather than as a field separator.
        dx = dx.Replace("~~", dxData)
        dx = dx.Replace("~_", dxDataType)
        dx = dx.Replace("~|", dxDecimal)
        dxLines = dx.Split(New [Char]() {dxDecimal})
        dxHeader = dxLines(0).Split(New [Char]() {dxDataType})
        fc = 0
        For i = 1 To dxHeader.Length - 1
            If dxHeader(i) > "" Then
                ' Columns are added outside the Try, so a duplicate header name raises to the
                ' caller instead of being reported in TableName.
                dt.Columns.Add(dxHeader(i), System.Type.GetType("System.String"))
                fc = fc + 1
            End If
        Next
        Try
            For j = 1 To dxLines.Length - 1
                dxField = dxLines(j).Split(New [Char]() {dxDataType})
                Dim dr_new As DataRow = dt.NewRow
                For i = 1 To dxHeader.Length - 1
                    If dxHeader(i) > "" Then
                        ' A data line with fewer fields than the header raises an index error. The
                        ' Catch then returns the rows read so far, with the error in TableName.
                        dr_new(dxHeader(i)) = Trim$(dxField(i) & "")
                    End If
                Next
                dt.Rows.Add(dr_new)
            Next
            Return dt
        Catch ex As Exception
            LogError("DataAccess : " & System.Reflection.MethodInfo.GetCurrentMethod.Name, ex.Message)
            errorMessage = ex.Message
            dt.TableName = "!" & Mid(errorMessage, 1, 100)
            Return dt
        End Try
    End Function

    Friend Function CreateTypedDataTableFromDX(ByVal dx As String) As DataTable
        'This program processes a DX and creates a typed Datatable
        Dim prevCulture As CultureInfo = Thread.CurrentThread.CurrentCulture
        ' Date conversion below depends on the current culture, so en-AU is set here for the
        ' duration of the parse and the previous culture is restored in the Finally block on every
        ' path.
        Thread.CurrentThread.CurrentCulture = New CultureInfo("en-AU")
        Dim dt As New DataTable("dt")
        Try
            Dim TableID As Double = 0
            Dim dxHeader() As String
            Dim dxLines() As String
            Dim dxType() As String
            Dim dxField() As String
            Dim dxData As String
            Dim dxDataType As String
            Dim dxDecimal As String
            Dim i As Integer
            Dim j As Integer

            dxData = Chr(149)
            dxDataType = Chr(151)
            dxDecimal = Chr(155)
            dx = dx.Replace("~~", dxData)
            dx = dx.Replace("~_", dxDataType)
            dx = dx.Replace("~|", dxDecimal)
            dxLines = dx.Split(New [Char]() {dxDecimal})
            dxHeader = dxLines(0).Split(New [Char]() {dxDataType})
            dxType = dxLines(1).Split(New [Char]() {dxDataType})
            If dxHeader.Length > 0 Then
                TableID = fnVal(dxHeader(0))
            End If
            For i = 1 To dxHeader.Length - 1
                ' Type code 1 maps to Boolean, 2 to 7 to Double, 8 to DateTime, and any other code
                ' (including blank) to String.
                If Val(dxType(i)) = 1 Then
                    dt.Columns.Add(dxHeader(i), System.Type.GetType("System.Boolean"))
                ElseIf Val(dxType(i)) = 2 Or Val(dxType(i)) = 3 Or Val(dxType(i)) = 4 Or Val(dxType(i)) = 5 Or Val(dxType(i)) = 6 Or Val(dxType(i)) = 7 Then
                    dt.Columns.Add(dxHeader(i), System.Type.GetType("System.Double"))
                ElseIf Val(dxType(i)) = 8 Then
                    dt.Columns.Add(dxHeader(i), System.Type.GetType("System.DateTime"))
                Else
                    dt.Columns.Add(dxHeader(i), System.Type.GetType("System.String"))

                End If
            Next
            For j = 2 To dxLines.Length - 1
                dxField = dxLines(j).Split(New [Char]() {dxDataType})
                Dim dr_new As DataRow = dt.NewRow
                ' Values are stored by position, so field i goes to column i-1. A line with more
                ' fields than the type line raises an index error that is caught below.
                For i = 1 To dxField.Length - 1
                    If Val(dxType(i)) = 1 Then
                        dr_new(i - 1) = fnTrue(dxField(i))
                    ElseIf Val(dxType(i)) = 2 Or Val(dxType(i)) = 3 Or Val(dxType(i)) = 4 Or Val(dxType(i)) = 5 Or Val(dxType(i)) = 6 Or Val(dxType(i)) = 7 Then
                        ' A blank numeric field is left as DBNull rather than 0.
                        If Trim(dxField(i)) = "" Then
                        Else
                            dr_new(i - 1) = Val(dxField(i))
                        End If
                    ElseIf Val(dxType(i)) = 8 Then
                        ' A text that IsDate rejects is left as DBNull instead of raising an
                        ' error.
                        If IsDate(dxField(i)) Then dr_new(i - 1) = Convert.ToDateTime(dxField(i))
                    Else
                        dr_new(i - 1) = Trim$(dxField(i))
                    End If
                Next
                dt.Rows.Add(dr_new)
            Next
            dt.TableName = Trim$(Str(TableID))
            Return dt
        Catch ex As Exception
            LogError("DataAccess : " & System.Reflection.MethodInfo.GetCurrentMethod.Name, ex.Message)
            errorMessage = ex.Message
            dt.TableName = "!" & Mid(errorMessage, 1, 100)
            Return dt
        Finally
            Thread.CurrentThread.CurrentCulture = prevCulture
        End Try
    End Function

    ''' <summary>
    ''' Tries Update up to five times, calling Delay after each of the first four failures. On the
    ''' fifth failure it stores the message in errorMessage and returns False. The result is
    ''' returned untyped as True or False. AddNewRec, EditRec and DeleteRec repeat the same retry
    ''' pattern for their own DAO calls.
    ''' </summary>
    Private Function UpdateRec(ByRef tbl As Recordset)
        Dim RetryCount As Integer = 0
        errorMessage = ""

        Do
            Try
                ' Regular update with Force False, so the write is not forced over changes made by
                ' other users.
                tbl.Update(UpdateTypeEnum.dbUpdateRegular, False)
                Return True
            Catch ex As Exception
                If RetryCount > 3 Then
                    errorMessage = ex.Message
                    Return False
                Else
                    Delay()
                End If
            End Try
            RetryCount = RetryCount + 1
        Loop
    End Function

    Private Function AddNewRec(ByRef tbl As Recordset)
        Dim RetryCount As Integer = 0
        errorMessage = ""
        Do
            Try
                tbl.AddNew()
                Return True
            Catch ex As Exception
                If RetryCount > 3 Then
                    errorMessage = ex.Message
                    Return False
                Else
                    Delay()
                End If
            End Try
            RetryCount = RetryCount + 1
        Loop

    End Function

    Private Function EditRec(ByRef tbl As Recordset)
        Dim RetryCount As Integer = 0
        errorMessage = ""

        Do
            Try
                tbl.Edit()
                Return True
            Catch ex As Exception
                If RetryCount > 3 Then
                    errorMessage = ex.Message
                    Return False
                Else
                    Delay()
                End If
            End Try
            RetryCount = RetryCount + 1
        Loop

    End Function

    Private Function DeleteRec(ByRef tbl As Recordset)
        Dim RetryCount As Integer = 0
        errorMessage = ""

        Do
            Try
                tbl.Delete()
                Return True
            Catch ex As Exception
                If RetryCount > 3 Then
                    errorMessage = ex.Message
                    Return False
                Else
                    Delay()
                End If
            End Try
            RetryCount = RetryCount + 1
        Loop

    End Function
    ''' <summary>
    ''' Pauses about 1.1 seconds through wait(1) before the next retry attempt.
    ''' </summary>
    Private Sub Delay()
        wait(1)
        Dim myTI As Integer
        myTI = Now.TimeOfDay.TotalSeconds
        Do While myTI = Now.TimeOfDay.TotalSeconds
        Loop
    End Sub

    ''' <summary>
    ''' Sleeps in 100 ms slices from 0 to seconds*10 inclusive, so wait(n) lasts about (n*10+1)*100
    ''' ms.
    ''' </summary>
    Private Sub wait(ByVal seconds As Integer)
        For i As Integer = 0 To seconds * 10
            Thread.Sleep(100)
        Next
    End Sub

    ''' <summary>
    ''' Any error from Close is swallowed and True is always returned, so cleanup code can call it
    ''' on a recordset that is already closed without a Try block. closeDB does the same for a
    ''' Database.
    ''' </summary>
    Private Function closeRS(ByVal rs As Recordset) As Boolean
        Try
            rs.Close()
        Catch ex As Exception
            ' do nothing
        End Try
        Return True
    End Function

    Private Function closeDB(ByVal db As Database) As Boolean
        Try
            db.Close()
        Catch ex As Exception
            ' do nothing
        End Try
        Return True
    End Function
End Module
