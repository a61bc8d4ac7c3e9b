' Holds customer pricing, database and account state for the partial WelriNia class, plus helpers
' used by other parts of it. The database version is detected lazily from a marker file and cached
' in AccessDB, and strCompare and setDBLcn use it to adjust names and paths. getSTAFunction turns
' a query-style string into plain values and runs getFunction on a separate STA thread. The result
' comes back through the shared threadResult field. Other helpers append a key parameter to a
' query string, keep a daily timestamp in key.pbs and read text files.
Imports PeachDataServerSQL
Partial Public Class WelriNia
    Private Reference As Long
    Private test As Boolean = False
    Private RefCustomer As String = ""
    Private CustomerDisc As String = ""
    Private CustomerPLvl As String = ""
    Private CustomerLineDisc As String = ""
    Private QtyPriceLevels As String = ""
    Private QtyPriceList As New ArrayList              'Qty. PRICE LEVEL. [CustomerPLvl/iID,Scanner/SOHGroup/categoryName,Qty1,Price1,Qty2,Price2,...]
    Private QtyPriceStatus As String = ""
    Private CustSpecialPriceOverPQty As Boolean = False
    Private ClearCustomerPLvl As Boolean = False

    Private recBatchNumber As Double
    Private CRefPrice As Double
    Private basePrice As Double = 0
    Private CustomerEmail As String = ""

    Private dbPwd As String = "DB_PASSWORD_PLACEHOLDER"
    Private dbOpen As Boolean = False
    Private SQLServer As Boolean = False
    Private tID As String = ""
    Friend threadResult As String = ""
    Private dtThreadResult As DataTable
    Private doubleThreadResult As Double
    Private i As Integer = 0
    Private pgdomain As String = "peltalia"

    Private strCon As String                    'connection string
    Private rennezaUser As Integer = 0                'Renneza User ID No.
    Private rennezaPwd As String = ""                'renneza password
    Private rennezaAccount As String = ""            'renneza Account Ref
    Private rennezaRefIP = ""
    Private rennezaRefLocation = ""
    Private rennezaRefDB = ""

    Private _userIP As String = ""

    Private retryPost As Boolean = False
    '12 - V12
    '2 - V2003
    Private AccessDB As Integer = 0
    Private DBEngine As New Microsoft.Office.Interop.Access.Dao.DBEngine()
    Private strUpdate As String = ""
    Private sqldb As New SQLDBConn()
    Public POLVersion = "*20210609SQL"
    Private encryptData = False

    Public Property userIP() As String
        Get
            Return _userIP
        End Get
        Set(ByVal value As String)
            _userIP = value
        End Set
    End Property
    ''' <summary>
    ''' The version is 12 when DBVersion12.ini exists in the application base directory, and 2 in
    ''' every other case.
    ''' </summary>
    Private Function accessVersion() As Integer
        If IO.File.Exists(AppDomain.CurrentDomain.BaseDirectory & "DBVersion12.ini") Then
            Return 12
        Else
            Return 2
        End If
    End Function
    ''' <summary>
    ''' Under version 12, for example, "AB-12" becomes "AB_12". Under version 2 the value is
    ''' returned unchanged.
    ''' </summary>
    Public Function strCompare(ByVal strValue As String) As String
        If AccessDB = 0 Then AccessDB = accessVersion()
        If AccessDB = 12 Then
            Return strValue.Replace("-", "_")   'change all dashes to underscores
        Else
            Return strValue
        End If
    End Function
    ''' <summary>
    ''' Under version 12, appends "\12\" unless the path already contains "\12" (a case-sensitive
    ''' check), then collapses doubled backslashes. For example, "C:\Data\" becomes "C:\Data\\12\"
    ''' and then "C:\Data\12\".
    ''' </summary>
    Public Function setDBLcn(ByVal strValue As String) As String
        If AccessDB = 0 Then AccessDB = accessVersion()
        If AccessDB = 12 Then
            If InStr(strValue, "\12", CompareMethod.Binary) = 0 Then
                strValue = strValue & "\12\"
                ' A leading "\\" UNC prefix is set aside so the Replace cannot collapse it to a
                ' single backslash; "\\srv\share" becomes "\\srv\share\12\".
                Dim uncPrefix As String = If(strValue.StartsWith("\\", StringComparison.Ordinal), "\", "")
                strValue = uncPrefix & strValue.Substring(uncPrefix.Length).Replace("\\", "\")
            End If
        End If
        Return strValue
    End Function
    Friend Function getSTAFunction(ByVal param As String) As String
        ' Each "name=value" part keeps only the text after its first "=", so "a=1&b=x=y" gives
        ' {"1","x=y"}. A part with no "=" has j = 0 and is kept whole.
        Dim params() As String = param.Split("&"c)
        Dim i As Integer
        Dim j As Integer
        For i = 0 To params.Length - 1
            j = InStr(params(i), "=")
            params(i) = Mid(params(i), j + 1, Len(params(i)) - j)
        Next
        Dim newThread As New System.Threading.Thread(AddressOf getFunction)
        newThread.SetApartmentState(Threading.ApartmentState.STA)
        ' The fixed en-AU culture makes number and date formatting on the worker thread
        ' independent of the server's culture.
        newThread.CurrentCulture = New System.Globalization.CultureInfo("en-AU")
        newThread.CurrentUICulture = New System.Globalization.CultureInfo("en-AU")

        newThread.Start(params)
        ' Join blocks the caller until the thread ends, so threadResult holds the value set on
        ' that thread by the time it is returned.
        newThread.Join()
        Return threadResult
    End Function
    Private Function fnPOLKey(ByVal strParam As String) As String
        Dim intLength As Integer = Len(strParam)
        Dim dblResult As Double
        ' This loop uses the class-level field i, not a local. Only the first 300 characters
        ' count, each weighted by the square of its position; for "AB", 65×1 + 66×4 = 329, which
        ' gives 90000329 after the next line.
        For i = 1 To intLength
            If i <= 300 Then dblResult += Asc(Mid(strParam, i, 1)) * i * i
        Next
        dblResult = dblResult Mod 10000000 + 90000000

        ' A string that already has "&key" (in any case) is returned unchanged, so the parameter
        ' is never appended twice.
        If InStr(LCase(strParam), "&key") > 0 Then Return strParam
        Dim strIFT As String = Now.ToFileTime
        ' The first digit of the current file time is replaced with "O", which separates the
        ' numeric key from the timestamp in the appended text.
        Mid(strIFT, 1, 1) = "O"
        ' Str puts a leading space before a positive number; Trim removes it.
        Return strParam & "&key=" & Trim(Str(dblResult)) & strIFT
    End Function

    Public Function Reverse(ByVal value As String) As String
        Dim arr() As Char = value.ToCharArray
        Array.Reverse(arr)
        Return New String(arr)
    End Function
    ''' <summary>
    ''' Returns "" when key.pbs is absent. When an exception occurs, it logs the error and returns "
    ''' !" followed by the message.
    ''' </summary>
    Friend Function getToken() As String
        Dim strRead As String = ""
        Dim oStr As String = ""

        Try
            If IO.File.Exists(System.AppDomain.CurrentDomain.BaseDirectory & "key.pbs") Then
                Using fs As New IO.FileStream(System.AppDomain.CurrentDomain.BaseDirectory & "key.pbs", IO.FileMode.OpenOrCreate, IO.FileAccess.ReadWrite, IO.FileShare.ReadWrite)
                    Using sr As New IO.StreamReader(fs)
                        strRead = sr.ReadLine
                        oStr = strRead
                        sr.Close()
                    End Using
                End Using
                ' An empty or non-numeric first line is replaced with yesterday's file time, so
                ' the check below sees a day difference and rewrites the file.
                If strRead = "" Or Not IsNumeric(strRead) Then strRead = DateAdd(DateInterval.Day, -1, Now()).ToFileTime
                Dim dteLastUse As Date = Date.FromFileTime(CLng(strRead))
                ' When DateDiff reports any non-zero day difference, the current file time is
                ' stored and returned. Otherwise the stored value is returned as read.
                If DateDiff(DateInterval.Day, Now(), dteLastUse) <> 0 Then
                    strRead = Now().ToFileTime
                    Using fs As New IO.FileStream(System.AppDomain.CurrentDomain.BaseDirectory & "key.pbs", IO.FileMode.OpenOrCreate, IO.FileAccess.ReadWrite, IO.FileShare.ReadWrite)
                        Using sw As New IO.StreamWriter(fs)
                            sw.WriteLine(strRead)
                            sw.Close()
                        End Using
                    End Using
                End If
            Else
            End If
            Return strRead
        Catch ex As Exception
            PBS.LogError(Me.GetType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod.Name, ex.Message)
            Return " !" & ex.Message
        End Try

    End Function
    ''' <summary>
    ''' Returns the whole file contents, or "" when the file does not exist.
    ''' </summary>
    Friend Function readFile(ByVal filename As String) As String
        Dim strString As String = ""
        If IO.File.Exists(filename) Then
            Dim sFileStream As IO.StreamReader = IO.File.OpenText(filename)
            strString = sFileStream.ReadToEnd()
            sFileStream.Close()
        End If
        Return strString
    End Function
End Class
