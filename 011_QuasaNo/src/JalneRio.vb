' Sets up an Access DAO engine when the class is constructed, reads small settings, token and text
' files from the application base directory, and adjusts names and paths depending on whether a
' version marker file is present. The constructor applies engine overrides from DBSettings.ini
' only when DBVersion12.ini exists and DBNoSettings.ini does not. strCompare and setDBLcn share
' the AccessDB field, which accessVersion fills on the first call of either and which is then
' reused, so the marker is checked once per instance. getSTAFunction parses an ampersand-separated
' parameter string into values, runs zThread on a single-threaded apartment thread, waits for it
' to end and returns the threadResult field.
Imports System
Imports System.IO
Imports System.IO.TextReader
Imports Microsoft.Office.Interop
Imports System.Data.OleDb
Imports System.Web.UI.WebControls

Partial Public Class JalneRio
    Private POLVersion As Object = "*20210310"
    Dim errorMessage As String = ""
    Private Reference As Long
    Private test As Boolean = False
    Private RefCustomer As String = ""
    Private CustomerDisc As String = ""
    Private CustomerPLvl As String = ""
    Private CustomerLineDisc As String = ""
    Private QtyPriceLevels As String = ""
    Private QtyPriceList As New ArrayList
    Private QtyPriceStatus As String = ""
    Private CustSpecialPriceOverPQty As Boolean = False
    Private ClearCustomerPLvl As Boolean = False
    Private recBatchNumber As Double
    Private CRefPrice As Double
    Private basePrice As Double = 0
    Private CustomerEmail As String = ""
    Private dbPwd As String = PBS.dbPwd
    Private dbOpen As Boolean = False
    Private SQLServer As Boolean = False
    Dim tID As String = ""
    Friend threadResult As String = ""
    Private dtThreadResult As DataTable
    Private doubleThreadResult As Double
    Dim pgdomain As String = "peachonline"
    Dim rennezaUser As Integer = 0
    Dim rennezaPwd As String = ""
    Dim rennezaAccount As String = ""
    Dim rennezaRefIP As Object = ""
    Dim rennezaRefLocation As Object = ""
    Dim rennezaRefDB As Object = ""

    Dim _userIP As String = ""
    Dim retryPost As Boolean = False
    Dim processingPBSPostLog As Boolean = False
    Dim AccessDB As Integer = 0
    Dim DBEngine As Access.Dao.DBEngine
    Sub New()
        DBEngine = New Access.Dao.DBEngine
        ' And evaluates both existence checks every time; the overrides run only when the version
        ' marker is present and the opt-out file is absent.
        If File.Exists(AppDomain.CurrentDomain.BaseDirectory & "DBVersion12.ini") And Not File.Exists(AppDomain.CurrentDomain.BaseDirectory & "DBNoSettings.ini") Then SetACERegistryOverrideOptions()
    End Sub
    Private Sub SetACERegistryOverrideOptions()
        Try
            ' These locals hold option identifiers for SetOption, and only DBImplicitCommitSync,
            ' DBMaxBufferSize and DBMaxLocksPerFile are used below. The defaults are a buffer of
            ' "4096", no lock override (empty) and implicit commit "yes".
            Dim DBExclusiveAsyncDelay As Integer = 60
            Dim DBSharedAsyncDelay = 61
            Dim DBFlushTransactionTimeout = 66
            Dim DBUserCommitSync = 58
            Dim DBImplicitCommitSync = 59
            Dim DBLockRetry As Integer = 57
            Dim DBMaxLocksPerFile As Integer = 62
            Dim DBLockDelay As Integer = 63
            Dim DBRecycleLVs = 65
            Dim DBMaxBufferSize = 8
            Dim ACEMaxBuffer As String = "4096"
            Dim ACEMaxLocks As String = ""
            Dim ACCImplicitCommitSync As String = "yes"
            ' read custom access settings from file dbsettings.ini
            If File.Exists(AppDomain.CurrentDomain.BaseDirectory & "DBSettings.ini") Then
                Dim sSetting As String = ""
                Using fs As New FileStream(AppDomain.CurrentDomain.BaseDirectory & "DBSettings.ini", FileMode.Open, FileAccess.Read, FileShare.Read)
                    Using sr As New StreamReader(fs)
                        ' Only the first line is read, as comma-separated key:value pairs, for
                        ' example "dbmaxbuffersize:8192,dbmaxlocksperfile:20000"; an empty first
                        ' line keeps the defaults.
                        sSetting = sr.ReadLine
                        sr.Close()
                    End Using
                End Using
                If sSetting > "" Then
                    Dim strSettings = sSetting.Split(",")
                    Dim i As Integer = 0
                    Do While i <= strSettings.Length - 1
                        ' Entries without a colon and unknown keys are skipped. Keys match
                        ' case-insensitively and values are trimmed, and a key given twice takes
                        ' its later value.
                        If strSettings(i).Split(":").Length >= 2 Then
                            If LCase(strSettings(i).Split(":")(0)) = "dbmaxbuffersize" Then ACEMaxBuffer = Trim(strSettings(i).Split(":")(1))
                            If LCase(strSettings(i).Split(":")(0)) = "dbmaxlocksperfile" Then ACEMaxLocks = Trim(strSettings(i).Split(":")(1))
                            If LCase(strSettings(i).Split(":")(0)) = "dbimplicitcommitsync" Then ACCImplicitCommitSync = Trim(strSettings(i).Split(":")(1))
                        End If
                        i += 1
                    Loop
                End If
            End If
            ' Only the exact lowercase values "yes" or "no" are applied, so "Yes" or "true" leaves
            ' the engine setting alone.
            If ACCImplicitCommitSync = "yes" Or ACCImplicitCommitSync = "no" Then
                DBEngine.SetOption(DBImplicitCommitSync, ACCImplicitCommitSync)
            End If
            If ACEMaxBuffer > "" Then
                ' Val reads the leading number, so "8192kb" sets 8192 and non-numeric text sets 0.
                DBEngine.SetOption(DBMaxBufferSize, Val(ACEMaxBuffer))
            End If
            ' The lock count is applied only above 9500: "20000" is set, while "5000" or an empty
            ' value (Val gives 0) keeps the engine default.
            If Val(ACEMaxLocks) > 9500 Then
                DBEngine.SetOption(DBMaxLocksPerFile, Val(ACEMaxLocks))
            End If
        Catch ex As Exception
            ' A failure while reading or applying settings is logged with the class and method
            ' name and swallowed, so construction still completes.
            PBS.LogError(Me.GetType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod.Name, ex.Message)
        End Try
    End Sub
    Public Property userIP() As String
        Get
            Return _userIP
        End Get
        Set(ByVal Value As String)
            _userIP = Value
        End Set
    End Property
    ''' <summary>
    ''' Returns 12 when the DBVersion12.ini marker exists and 2 otherwise; callers keep the result
    ''' in AccessDB.
    ''' </summary>
    Private Function accessVersion() As Integer
        If File.Exists(AppDomain.CurrentDomain.BaseDirectory & "DBVersion12.ini") Then Return 12
        Return 2
    End Function
    Public Function strCompare(ByVal strValue As String) As String


        If AccessDB = 0 Then AccessDB = accessVersion()
        ' Under version 12 every hyphen becomes an underscore, for example "price-list" becomes
        ' "price_list"; otherwise the value is returned unchanged.
        If AccessDB = 12 Then
            ' convert links of form to-
            Return strValue.Replace("-", "_")
        End If
        Return strValue

    End Function
    Public Function setDBLcn(ByVal strValue As String) As String


        If AccessDB = 0 Then AccessDB = accessVersion()
        If AccessDB = 12 Then
            ' A path without "\12" gets "\12\" appended, and the backslash doubled there is
            ' collapsed. For example, "C:\data\" becomes "C:\data\12\".
            If InStr(strValue, "\12", CompareMethod.Binary) = 0 Then
                strValue &= "\12\"
                strValue = strValue.Replace("\\12\", "\12\")
            End If
        End If
        Return strValue

    End Function
    Friend Function getSTAFunction(param As String) As String
        Dim params As String = param
        ' Each "name=value" segment is cut to the text after its first "=": "a=1&b=x=y" yields
        ' {"1","x=y"}. A segment with no "=" stays whole, because InStr gives 0 and Mid then
        ' starts at 1.
        Dim strParam() As String = params.Split("&")
        For arg As Integer = 0 To strParam.Length - 1
            Dim eq As Integer = InStr(strParam(arg), "=")
            strParam(arg) = Mid(strParam(arg), eq + 1, Len(strParam(arg)) - eq)
        Next
        Dim aThread As New Threading.Thread(AddressOf zThread)
        ' An STA apartment is set before Start, as COM interop components can require it, and the
        ' en-AU culture fixes how numbers and dates are formatted inside the thread whatever the
        ' server culture is. Join blocks the caller until the thread ends.
        aThread.SetApartmentState(Threading.ApartmentState.STA)
        aThread.CurrentCulture = New Globalization.CultureInfo("en-AU")
        aThread.CurrentUICulture = New Globalization.CultureInfo("en-AU")
        aThread.Start(strParam)
        aThread.Join()
        Return threadResult
    End Function
    Private Function fnPOLKey(strParam As String) As String
        Dim dKeyParam As Double
        ' A position-weighted checksum over at most the first 300 characters adds each character
        ' code times the square of its position. For "ab" this is 97*1 + 98*4 = 489.
        For i = 1 To Len(strParam)
            If i <= 300 Then
                dKeyParam += Asc(Mid(strParam, i, 1)) * i * i
            Else
                ' limit in case a pdf file with many thousands of characters is encoded and passed
            End If
        Next
        ' Continuing the example, 489 Mod 10000000 + 90000000 gives 90000489.
        dKeyParam = dKeyParam Mod 10000000 + 90000000
        ' A string that already contains "&key" (any case) is returned untouched, even though the
        ' checksum has been computed.
        If InStr(LCase(strParam), "&key") > 0 Then Return strParam
        Dim strStartDate As String = Now.ToFileTime
        ' The first digit of the current file-time value is replaced with "O", and the result is
        ' appended directly after the checksum, as in "&key=90000489O…".
        Mid(strStartDate, 1, 1) = "O"
        Return strParam & "&key=" & Trim(Str(dKeyParam)) + strStartDate
    End Function
    Function Reverse(value As String) As String
        ' Reverses the characters, so "abc" becomes "cba".
        Dim arr() As Char = value.ToCharArray()
        Array.Reverse(arr)
        Return New String(arr)
    End Function
    Friend Function getToken() As String

        Dim iToken As String = "" ' value > "" indicates a registered terminal
        Dim oToken As String = ""
        Try
            ' When key.pbs is absent, the empty iToken is returned.
            If File.Exists(AppDomain.CurrentDomain.BaseDirectory & "key.pbs") Then
                Using fs As New FileStream(AppDomain.CurrentDomain.BaseDirectory & "key.pbs", FileMode.OpenOrCreate, FileAccess.ReadWrite, FileShare.ReadWrite)
                    Using logWriter As New StreamReader(fs)
                        iToken = logWriter.ReadLine()
                        oToken = iToken
                        logWriter.Close()
                    End Using
                End Using
                ' A blank or non-numeric stored value is replaced with the file time of one day
                ' ago, which forces a refresh below.
                If iToken = "" Or Not IsNumeric(iToken) Then iToken = DateAdd(DateInterval.Day, -1, Now).ToFileTime
                Dim expirydate As Date = Date.FromFileTime(iToken)
                ' Whenever DateDiff reports a nonzero day difference between now and the stored
                ' time, the current file time is written back and returned.
                If DateDiff(DateInterval.Day, Now, expirydate) <> 0 Then
                    iToken = Now.ToFileTime
                    Using fs As New FileStream(AppDomain.CurrentDomain.BaseDirectory & "key.pbs", FileMode.OpenOrCreate, FileAccess.ReadWrite, FileShare.ReadWrite)
                        Using logWriter As New StreamWriter(fs)
                            logWriter.WriteLine(iToken)
                            logWriter.Close()
                        End Using
                    End Using
                End If

            Else
            End If
            Return iToken

        Catch ex As Exception
            PBS.LogError(Me.GetType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod.Name, ex.Message)
            ' On failure the error is logged, and the returned string starts with " !" followed by
            ' the message, so callers can tell it apart from a numeric token.
            Return " !" & ex.Message

        End Try
    End Function
    Friend Function readFile(filename As String) As String
        Dim s = ""
        ' Returns the whole file as one string, or an empty string when the file does not exist.
        If File.Exists(filename) Then
            Dim sr As StreamReader = File.OpenText(filename)
            s = sr.ReadToEnd
            sr.Close()
        End If
        Return s
    End Function

End Class
