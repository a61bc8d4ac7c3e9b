' Activates a licence from a PIN code. The PIN's month and year give a licence end date, and a key
' is derived from that date, the first three letters of the company name in the info table, and
' MaxUsers. When that key matches the PIN's key part, the key and the date are saved to the info
' record.
Imports Microsoft.VisualBasic
Imports System
Imports System.Data.SqlClient
Imports System.Web
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Web.HttpContext

Imports GemBox.Spreadsheet
Imports Microsoft.Office.Interop
Imports System.Threading.Thread
Imports Microsoft.Office.Interop.Excel
Imports Microsoft.Office.Interop.Access.Dao
Imports System.Reflection


Partial Public Class WelriNia
    Inherits QuasaNo.JalneRio


    Friend Function updatePinCode(ByVal DBLocation As String, ByVal pinCode As String)
        Dim db As Access.Dao.Database
        Dim r, s As Access.Dao.Recordset
        Dim result As String = "Success"

        Try
            db = DBEngine.OpenDatabase(DBLocation & "\pbs.mdb", False, False, ";pwd=" & dbPwd)
            r = db.OpenRecordset("select name,pbsdate,licdate,licence from info")
            s = db.OpenRecordset("select maxusers from pbsinfo")

            Dim companyName = r.Fields("Name").Value & ""
            Dim licenceDate As Date = r.Fields("LicDate").Value
            Dim pbsDate As Date = r.Fields("PbsDate").Value
            Dim licNo As Double = Val(r.Fields("Licence").Value & "")
            Dim maxUsers As Integer = Val(s.Fields("MaxUsers").Value & "")

            Dim cmpOne As Integer = 0
            Dim gooDate As Boolean = True
            Dim getKey As String = ""

            If maxUsers < 1 Or maxUsers > 100 Then
                result = "!Please enter your maximum number of concurrent users ..."
            End If
            ' PIN layout: characters 1–2 are the month, 3–4 are the two-digit year, 5 is "-", and
            ' the key starts at character 6.
            If Mid$(pinCode, 5, 1) <> "-" Then
                result = "!Incorrect PIN Code format"
            End If

            Dim monthDate As Integer = Val(Mid$(pinCode, 1, 2))
            Dim monthString As String
            ' The licence ends on the last day of the month, with February always set to 28. The
            ' day/month/20yy text is converted to a Date using the current culture.
            If (monthDate = 9) Or (monthDate = 4) Or (monthDate = 6) Or (monthDate = 11) Then
                monthString = "30"
            ElseIf monthDate = 2 Then
                monthString = "28"
            Else
                monthString = "31"
            End If
            licenceDate = monthString & "/" & Mid$(pinCode, 1, 2) & "/20" & Mid$(pinCode, 3, 2)

            getKey = Mid(pinCode, 6, 8)
            ' Two-digit years below 80 get 80 added, so 2025 becomes 25, then 105.
            Dim jYear As Integer = Year(licenceDate) Mod 100
            If jYear < 80 Then jYear = jYear + 80
            Dim jMonth As Integer = Month(licenceDate)
            Dim jDay As Integer = Day(licenceDate)

            'Calculate the key (in pin key)
            Dim j As Double = 3.000000E+07
            ' The key starts at 30,000,000. It adds the character codes of the first three name
            ' letters, weighted by year³, month² and day, then maxUsers × 77. Only the first 8
            ' characters are kept. A name shorter than three letters makes Asc fail, and the error
            ' is returned as "!".
            j = j + Asc(Mid(companyName, 1, 1)) * jYear * jYear * jYear
            j = j + Asc(Mid(companyName, 2, 1)) * jMonth * jMonth
            j = j + Asc(Mid(companyName, 3, 1)) * jDay
            j = j + (maxUsers * 77)
            j = CDbl(Mid(Trim(CStr(j)), 1, 8))

            If Trim$(getKey) = Trim$(Str$(j)) Then
                ' A failed edit or update is thrown, so the database is left unchanged and the
                ' caller gets "!" with errorMessage.
                If (EditRec(r) = False) Then Throw New Exception("Error EditRec Info - " & errorMessage)
                r.Fields("Licence").Value = getKey
                r.Fields("LicDate").Value = licenceDate
                If (UpdateRec(r) = False) Then Throw New Exception("Error UpdateRec Info - " & errorMessage)
                result = "Success"
            Else
                result = "Invalid Pin Code..."
            End If

            r.Close()
            s.Close()
            db.Close()
            Return result
        Catch ex As Exception
            LogError(Me.GetType().Name & " : " & MethodBase.GetCurrentMethod().Name, ex.Message)
            Return "!" & ex.Message
        End Try
    End Function

End Class
