' Holds program-wide settings shared across the application: folder paths, server host names, a
' token and run-state values. fnKey and addKey add a computed key parameter to a request string
' using the shared mToken, and share_addToLogFile writes timestamped lines into storeFolder.
' Option Compare Text makes string comparisons in this module case-insensitive.
Option Compare Text

Imports System.IO


Module GlobalSettings
    Public devMode As Boolean = False
    Public PublicPrinterNames As String ' allows sending printer names from server to local systems......

    Public Function fnKey(strParam As String) As String
        Return strParam & addKey(strParam)
    End Function
    ''' <summary>
    ''' Adds each character code times the square of its position, over at most the first 300
    ''' characters, then folds the sum into 90000000 and up. For example, "AB" gives 65·1 + 66·4 =
    ''' 329, which becomes "&amp;key=90000329" followed by mToken. Returns empty if the string
    ''' already has a key, so a second key is never added.
    ''' </summary>
    Public Function addKey(strParam As String) As String
        Dim totalVal As Double
        Dim L As Integer, i As Integer
        L = Len(strParam)
        For i = 1 To L
            If i <= 300 Then totalVal = totalVal + Asc(Mid$(strParam, i, 1)) * i * i
        Next i

        totalVal = (totalVal Mod 10000000) + 90000000

        If InStr(LCase(strParam), "&key=", vbTextCompare) = 0 Then
            addKey = "&key=" & Trim(Str(totalVal)) & mToken
        Else
            addKey = ""
        End If
    End Function
    ''' <summary>
    ''' Any value other than "B", in either case, yields the A host.
    ''' </summary>
    Public Function getWebServerHost(WebHostAorB As String) As String
        getWebServerHost = "appserver-a.example"
        If UCase(WebHostAorB) = "A" Then getWebServerHost = "appserver-a.example"
        If UCase(WebHostAorB) = "B" Then getWebServerHost = "appserver-b.example"
    End Function
    Public strFct() As String
    Public PBSv12URL As String = "http://appserver-a.example/v12/mdimenu.aspx"
    Public mToken As String = ""
    Public storeFolder As String = Application.StartupPath & "\PBSFiles"
    Public exportFolder As String = Application.StartupPath & "\Export"
    Public uploadFolder As String = System.AppDomain.CurrentDomain.BaseDirectory & "Upload"
    Public chromeCacheLocation As String = Application.StartupPath & "\PBSCache"
    Public settingsFle As String = "talsalin.ini"

    Public PDFFileName As String = ""
    Public XLSFileName As String = ""
    Public globalPartsGridTransfer As String = ""

    Public vbReturnString As String = ""
    Public browser1WebServerLocation As String = ""
    ''' <summary>
    ''' Retries opening the log up to 20 times, 50 ms apart, because another writer may hold the
    ''' file. If every attempt fails, the message is dropped. Returns "" for a blank message and
    ''' True otherwise.
    ''' </summary>
    Friend Function share_addToLogFile(msg As String)
        If Trim(msg) = "" Then Return ""

        For i As Integer = 1 To 20
            Dim file As String = GlobalSettings.storeFolder & "\TalsaLinLog.log"
            Try
                Using fs As New FileStream(file, FileMode.Append, FileAccess.Write, FileShare.Read)
                    Dim sw As New StreamWriter(fs)
                    ' Line breaks become spaces, so each entry stays on one log line.
                    msg = msg.Replace(vbCr, " ").Replace(vbLf, " ").Replace(vbCrLf, " ")
                    sw.WriteLine(Now().ToString("dd/MMM/yyyy:hh:mm:ss tt") & " : " & msg)
                    sw.Flush()
                    sw.Close()
                End Using
                Exit For
            Catch ex As Exception
                'catches when being processed
                System.Threading.Thread.Sleep(50)
            End Try
        Next i

        Return True
    End Function
    ' The optimiser's working database (full path), its system date and the name stem of the work
    ' files (<state>.mdb/.cex/.seq) a rebuild leaves beside the databases.
    Public dbName As String = ""
    Public SystemDate As Date = Today
    Public SystemRunState As String = "optimise"
    Public GlobalPDFDocLicenseKey As String = "YOUR_PDF_LICENSE_KEY"

End Module
