' Shared helpers for the service class. They include a cookie-keeping web client, a parser for the
' delimited text the other methods return, a table-name rewriter for SQL, file and log utilities,
' a report-name writer, and retrying wrappers around DAO recordset calls. UpdateRec, AddNewRec,
' EditRec and DeleteRec each retry through Delay and leave the last error text in errorMessage,
' which prsupdatereportdx reads when one of them returns False. closeRS and closeDB are called
' from catch blocks and ignore any error.
Option Explicit On
Imports System.Web
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Data.SqlClient
Imports System.Data.OleDb
Imports System.Reflection
Imports System.Math
Imports Microsoft.Office.Interop
Imports System.Net
Imports GemBox.Spreadsheet
Imports GemBox.Spreadsheet.ExcelFile
Imports System.IO
Imports System.Drawing.Printing

Partial Public Class JalneRio
    Inherits System.Web.Services.WebService

    ''' <summary>
    ''' One CookieContainer is reused for every request, so cookies set by one response are sent on
    ''' the next. Each HTTP request also gets the previous address as its Referer.
    ''' </summary>
    Friend Class CookieAwareWebClient
        Inherits WebClient

        Private cc As CookieContainer
        Private lastPage As String
        Public Sub New()
            cc = New CookieContainer()
        End Sub
        Protected Overrides Function GetWebRequest(address As Uri) As WebRequest
            Dim request As WebRequest = MyBase.GetWebRequest(address)
            If TypeOf request Is HttpWebRequest Then
                Dim httpRequest As HttpWebRequest = TryCast(request, HttpWebRequest)
                httpRequest.CookieContainer = cc
                If lastPage IsNot Nothing Then
                    httpRequest.Referer = lastPage
                End If
            End If
            ' Updated only after the request is built, so the Referer is always the page before
            ' this one; non-HTTP requests advance it too.
            lastPage = address.ToString()
            Return request
        End Function
    End Class

    ''' <summary>
    ''' Parses text in which "~~" separates tables, "~|" separates lines and "~_" separates fields,
    ''' with field 0 of every line ignored. The first line gives column names and the remaining
    ''' lines give trimmed string values. Example: "2~_code~_name~|2~_A1~_x~|2~_B2~_y" yields one
    ''' table with columns code and name and two rows.
    ''' </summary>
    Friend Function CreateDataSetFromDX(ByVal dx As String) As DataSet
        Dim ds As New DataSet
        Dim pp, p1, i As Integer
        Dim spliD, splirow As String()
        Dim s As String
        Dim line As String()
        Dim tbl As Data.DataTable
        Dim rowLine As String()
        Dim dr As DataRow

        'REPLACING SPECIAl CHARACTERS WITH CONTROL CHARS
        Try
            Dim charDelim, CharFldDelim, CharLineDelim As String
            charDelim = Chr(149) '   This is ok as a delimiter we hope. Will work in code as chars have fixed
            CharFldDelim = Chr(151)
            CharLineDelim = Chr(155)

            ' Mapping each two-character marker to a single character lets Split cut on one
            ' character.
            dx = dx.Replace("~~", charDelim) 'Tildes used in dataset to avoid multi-users use byt data.mdb. 
            dx = dx.Replace("~_", CharFldDelim)
            dx = dx.Replace("~|", CharLineDelim)

            ' An empty dx still yields one table, with no columns and no rows.
            spliD = dx.Split(charDelim)
            For i = 0 To spliD.Length - 1
                s = spliD(i)
                tbl = New DataTable
                splirow = s.Split(CharLineDelim)
                line = splirow(0).Split(CharFldDelim)
                'GET COLS
                For pp = 1 To line.Length - 1
                    tbl.Columns.Add(line(pp), Type.GetType("System.String"))
                Next
                For p1 = 1 To splirow.Length - 1
                    rowLine = splirow(p1).Split(CharFldDelim)
                    dr = tbl.NewRow
                    ' A line shorter than the header leaves its trailing columns null. A longer
                    ' line, or a repeated column name, throws and ends in the catch.
                    For pp = 1 To rowLine.Length - 1
                        dr.Item(line(pp)) = Trim(rowLine(pp) & "")
                    Next
                    tbl.Rows.Add(dr)
                Next
                ds.Tables.Add(tbl)
            Next
            Return ds
        Catch ex As Exception
            PBS.LogError("DataAccess : " & MethodInfo.GetCurrentMethod.Name, ex.Message)
            errorMessage = ex.Message
            ' On failure the error travels in DataSetName as "!" plus at most 100 characters, and
            ' the tables parsed before the failure are still returned.
            ds.DataSetName = "!" & Mid(errorMessage, 1, 100)
            PBS.LogError("Function:createDatasetFromDX dx=" & dx, ex.Message)
            Return ds
        End Try
    End Function

    ''' <summary>
    ''' Rewrites references to pbstrans and stktrans, in any letter case, to the pbo schema when
    ''' they follow "pbs.", "from ", "join " or an opening parenthesis. Example: "select * FROM
    ''' stktrans s" becomes "select * from pbo.stktrans s". Names already written as pbo.pbstrans
    ''' match no pattern, so running the method twice changes nothing more.
    ''' </summary>
    Friend Function sql999(ByVal sql As String) As String
        sql = Replace(sql, "pbs.pbstrans", "pbo.pbstrans", 1, -1, vbTextCompare)
        sql = Replace(sql, "from pbstrans", "from pbo.pbstrans", 1, -1, vbTextCompare)
        sql = Replace(sql, "join pbstrans", "join pbo.pbstrans", 1, -1, vbTextCompare)
        sql = Replace(sql, "(pbstrans ", "(pbo.pbstrans ", 1, -1, vbTextCompare)
        sql = Replace(sql, "( pbstrans ", "( pbo.pbstrans ", 1, -1, vbTextCompare)

        sql = Replace(sql, "pbs.stktrans", "pbo.stktrans", 1, -1, vbTextCompare)
        sql = Replace(sql, "from stktrans", "from pbo.stktrans", 1, -1, vbTextCompare)
        sql = Replace(sql, "join stktrans", "join pbo.stktrans", 1, -1, vbTextCompare)
        sql = Replace(sql, "(stktrans ", "(pbo.stktrans ", 1, -1, vbTextCompare)
        sql = Replace(sql, "( stktrans ", "( pbo.stktrans ", 1, -1, vbTextCompare)
        Return sql
    End Function
    ''' <summary>
    ''' Returns the size in bytes as text, or a not-found message without the "!" prefix, so callers
    ''' detect success by the value being numeric. Only an exception produces "!" text.
    ''' </summary>
    Friend Function getFileSize(ByVal dblocation As String, fle As String) As String
        Try
            Dim file As FileInfo
            file = New FileInfo(dblocation & "/" & fle)
            If file.Exists Then
                Return file.Length.ToString
            Else
                Return dblocation & "\" & fle & " nor found."
            End If

        Catch ex As Exception
            PBS.LogError("DataAccess : " & MethodInfo.GetCurrentMethod.Name, ex.Message)
            Return "!" & ex.Message

        End Try
    End Function

    ''' <summary>
    ''' The existence of TimeStamp.log switches logging on; without the file nothing is written.
    ''' Each line is prefixed with a timestamp down to ten-thousandths of a second.
    ''' </summary>
    Private Sub LogTimeStamps(ByVal lstOfData As List(Of String))
        Dim strLogFile As String = System.AppDomain.CurrentDomain.BaseDirectory & "TimeStamp.log"
        If File.Exists(strLogFile) = True Then
            appendToAnyTextFile(strLogFile, lstOfData, Format(Now, "dd/MM/yyyy HH:mm:ss:ffff"))
        End If
    End Sub
    ''' <summary>
    ''' Tries up to 20 times, sleeping 50 ms after each failed open, because FileShare.Read makes a
    ''' second writer fail while another holds the file. It returns False only for an empty list and
    ''' True otherwise, whether or not a write got through.
    ''' </summary>
    Private Function appendToAnyTextFile(ByVal logFileName As String,
                                     ByVal lstOfData As List(Of String),
                                     Optional ByVal logID As String = "") As Boolean
        If lstOfData.Count = 0 Then Return False
        Dim I As Integer = 0
        Dim J As Integer
        Do While True
            I = I + 1
            If I > 20 Then
                Exit Do
            End If
            Try
                'http://www.codeproject.com/Articles/2798/ASP-NET-Concurrent-Logging
                'Preventing multiple threads running simultaneously and accessing the same file for writing
                'This combination means the file can only be opened by one thread at a time.
                Using fs As New System.IO.FileStream(logFileName,
                                         FileMode.Append,
                                         FileAccess.Write,
                                         FileShare.Read)
                    Dim writer As New System.IO.StreamWriter(fs)
                    For J = 0 To lstOfData.Count - 1
                        writer.WriteLine(logID & ":" & lstOfData.Item(J))
                    Next
                    writer.Flush()
                    writer.Close()
                    Exit Do
                End Using
            Catch ex As Exception
                Threading.Thread.Sleep(50)
            End Try
        Loop
        Return True
    End Function
    ''' <summary>
    ''' Writes the "~"-separated names in dxArray into the RptName field of the table's rows, in
    ''' record order. First it blanks up to 101 rows to a single space, and an empty table is seeded
    ''' with 101 rows. Entries beyond the row count are dropped, and blank entries leave their row
    ''' as a space. Example: "A~~C" sets row 1 to A, leaves row 2 blank and sets row 3 to C.
    ''' </summary>
    Friend Function prsupdatereportdx(ByVal dxArray As String, tbl As String,
                                DBLocation As String, Db As String) As String
        'In this instance this has far too much time and astions. So this is my code.
        'The high level code is good but dont go low level ...
        'If you need dao  use dao for goodness sake not ado.
        'Feel free to chnge it so it works but if you dont test it it will screw up.
        Dim db2 As Access.Dao.Database
        Dim t As Integer = 0
        Dim p As Integer
        Dim dxF() As String
        Dim rs As Access.Dao.Recordset

        Try
            t = 0
            Dim dxFld As String = ""
            If dblocation = "." Then dblocation = AppDomain.CurrentDomain.BaseDirectory
            If Left(dblocation, 2) = "./" Then
                dblocation = AppDomain.CurrentDomain.BaseDirectory & Mid(dblocation, 3, Len(dblocation) - 2)
                dblocation = dblocation.Replace("/", "\")
            End If

            If dblocation > "" And InStr(dblocation, "\") = 0 Then
                If InStr(dblocation, ".") = 0 Then dblocation = "\" & dblocation
                dblocation = dblocation.Replace(".", "\")
            End If

            If dblocation = "" Then
                dblocation = "c:\pbsvb"
            End If

            If Right(dblocation, 1) <> "\" Then dblocation = dblocation & "\"

            ' Opened writable (read-only flag False), unlike the read paths.
            db2 = DBEngine.OpenDatabase(dblocation & Db, False, False, ";pwd=" & dbPwd)
            'if it exists open it 
            rs = db2.OpenRecordset((tbl))

            'FIRST Check that record exists
            If rs.RecordCount = 0 Then
                For t = 0 To 100
                    If AddNewRec(rs) = False Then
                        Throw New Exception("Error-AddNew " & rs.Name & "-" & errorMessage)
                    End If
                    rs.Fields("RptName").Value = " "
                    If UpdateRec(rs) = False Then
                        Throw New Exception("Error-UpdateRec " & rs.Name & "-" & errorMessage)
                    End If
                Next t
            End If

            dxF = dxArray.Split("~")
            p = 0
            ' MoveLast then MoveFirst fully populates the DAO recordset, so each loop below starts
            ' from the first record.
            rs.MoveLast()
            rs.MoveFirst()
            For t = 0 To 100
                If rs.EOF Then Exit For
                If EditRec(rs) = False Then
                    Throw New Exception("Error-EditRec " & rs.Name & "-" & errorMessage)
                End If
                rs.Fields("RptName").Value = " "
                If UpdateRec(rs) = False Then
                    Throw New Exception("Error-UpdateRec " & rs.Name & "-" & errorMessage)
                End If
                rs.MoveNext()
            Next t


            rs.MoveLast()
            rs.MoveFirst()

            For t = 0 To dxF.Length - 1
                If rs.EOF Then Exit For
                If EditRec(rs) = False Then
                    Throw New Exception("Error-EditRec " & rs.Name & "-" & errorMessage)
                End If
                If Trim(dxF(t)) > "" Then rs.Fields("RptName").Value = dxF(t)
                If UpdateRec(rs) = False Then
                    Throw New Exception("Error-UpdateRec " & rs.Name & "-" & errorMessage)
                End If
                rs.MoveNext()
            Next t

            rs.Close()
            db2.Close()
            Return "Success"

        Catch ex As Exception
            PBS.LogError(Me.GetType.Name & " : " & MethodInfo.GetCurrentMethod.Name, ex.Message)
            closeRS(rs)
            closeDB(db2)
            Return "!" & ex.Message
        End Try
    End Function
    ''' <summary>
    ''' Val reads the leading number and ignores the rest, so "12abc" gives 12, and Nothing or plain
    ''' text gives 0.
    ''' </summary>
    Public Function xVal(ByVal s) As Double
        s = Val(s & "")
        Return s
    End Function
    Public Function xTrim(ByVal s) As String
        s = Trim(s.ToString & "")
        Return s
    End Function
    ''' <summary>
    ''' True for any nonzero number or, ignoring case, for "true", "yes" or "y"; an empty string and
    ''' "no" give False.
    ''' </summary>
    Public Function xTrue(ByVal s) As Boolean
        s = Trim(s & "")
        If xVal(s) <> 0 Or LCase(s) = "true" Or LCase(s) = "yes" Or LCase(s) = "y" Then Return True
        Return False
    End Function

    ''' <summary>
    ''' Makes up to five attempts. Failures with error_count 0 to 3 wait through Delay and retry;
    ''' the fifth failure stores its message in errorMessage and returns False. errorMessage is
    ''' cleared on entry, so it only ever holds this call's error.
    ''' </summary>
    Friend Function UpdateRec(ByRef tbl As Access.Dao.Recordset) As Object
        Dim error_count As Integer = 0
        errorMessage = ""
        Do
            Try
                tbl.Update(1, False)
                Return True
            Catch ex As Exception
                If error_count <= 3 Then
                    Delay()
                Else
                    errorMessage = ex.Message
                    Return False
                End If
            End Try
            error_count = error_count + 1
        Loop
    End Function
    ''' <summary>
    ''' Same five-attempt retry as UpdateRec, around AddNew.
    ''' </summary>
    Friend Function AddNewRec(ByRef tbl As Access.Dao.Recordset) As Object
        Dim error_count As Integer = 0
        errorMessage = ""
        Do
            Try
                tbl.AddNew()
                Return True
            Catch ex As Exception
                If error_count <= 3 Then
                    Delay()
                Else
                    errorMessage = ex.Message
                    Return False
                End If
            End Try
            error_count = error_count + 1
        Loop
    End Function
    ''' <summary>
    ''' Same five-attempt retry as UpdateRec, around Edit.
    ''' </summary>
    Friend Function EditRec(ByRef tbl As Access.Dao.Recordset) As Object
        Dim error_count As Integer = 0
        errorMessage = ""
        Do
            Try
                tbl.Edit()
                Return True
            Catch ex As Exception
                If error_count <= 3 Then
                    Delay()
                Else
                    errorMessage = ex.Message
                    Return False
                End If
            End Try
            error_count = error_count + 1
        Loop
    End Function

    ''' <summary>
    ''' Same five-attempt retry as UpdateRec, around Delete.
    ''' </summary>
    Friend Function DeleteRec(ByRef tbl As Access.Dao.Recordset) As Object
        Dim error_count As Integer = 0
        errorMessage = ""
        Do
            Try
                tbl.Delete()
                Return True
            Catch ex As Exception
                If error_count <= 3 Then
                    Delay()
                Else
                    errorMessage = ex.Message
                    Return False
                End If
            End Try
            error_count = error_count + 1
        Loop
    End Function
    ''' <summary>
    ''' wait(1) sleeps eleven 100 ms slices because its loop bound is inclusive. The loop then spins
    ''' until the time of day in seconds differs from the value stored in num.
    ''' </summary>
    Friend Sub Delay()
        Dim num As Integer
        wait(1)
        num = Now.TimeOfDay.TotalSeconds
        Do Until num <> Now.TimeOfDay.TotalSeconds
        Loop
    End Sub
    Private Sub wait(seconds As Integer)
        Dim _seconds As Integer, i As Integer
        _seconds = seconds * 10
        For i = 0 To _seconds
            System.Threading.Thread.Sleep(100)
        Next
    End Sub
    ''' <summary>
    ''' Any exception from Close, including on Nothing, is swallowed and True is returned. This lets
    ''' it run in a catch block even when the recordset may never have opened.
    ''' </summary>
    Public Function closeRS(ByVal rs As Access.Dao.Recordset) As Boolean
        Try
            rs.Close()
            Return True
        Catch ex As Exception
            Return True
        End Try
    End Function
    ''' <summary>
    ''' Same error-swallowing behaviour as closeRS, for a database.
    ''' </summary>
    Public Function closeDB(ByVal db As Access.Dao.Database) As Boolean
        Try
            db.Close()
            Return True
        Catch ex As Exception
            Return True
        End Try
    End Function

    Private Class keyvaluepair
        Private tkey As String
        Private tvalue As String
    End Class

End Class
''' <summary>
''' Holds a quantity, price and status. The empty constructor lets an instance be created and filled
''' property by property, as serializers do.
''' </summary>
Public Class qpList
    Public Property qty As Single
    Public Property price As Double
    Public Property status As String

    Public Sub New()
    End Sub
    Public Sub New(ByVal qty As Single, price As Double, status As String)
        Me.qty = qty
        Me.price = price
        Me.status = status
    End Sub

End Class
