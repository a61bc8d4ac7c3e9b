' Reads and writes single rows of Access databases through DAO. Most methods first normalise
' dbLocation the same way, open the named database with dbPwd, and return data or "Success", or
' "!" plus the message after logging. UpdateKeyValues and DeleteMyRpt also increment
' BusInfo.LastPostingUID and, unless processingPBSPostLog is set, pass updatePBSPostLog a one-line
' entry naming the call and its arguments. UpdateMyRpt writes no such entry.
Imports System.Web
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.IO.Compression
Imports Microsoft.Office.Interop.Access.Dao
Partial Public Class JalneRio
 
#Region " Web Services "

    ''' <summary>
    ''' Upsert: every row of dxTable whose dxSearchField and Field columns match gets Value set, and
    ''' when none match one row is added. An empty dxValue stores Null.
    ''' </summary>
    Friend Function UpdateKeyValues(ByVal dbLocation As String, ByVal db As String, dxTable As String, ByVal dxSearchField As String, ByVal dxSearchValue As String, ByVal dxField As String, ByVal dxValue As String) As String
        ' Reverses the "^" for "&" and "`" for "<" substitutions applied to values sent in.
        dxValue = dxValue.Replace("`", "<")
        dxValue = dxValue.Replace("^", "&")
        Dim dbD As Database
        Dim rs, rs1 As Recordset
        ' Worked cases: "." becomes the app base folder; "./a/b" becomes base plus "a\b"; "abc"
        ' becomes "\abc"; "x.y" becomes "x\y"; empty becomes "c:\pbsvb". A trailing "\" is then
        ' ensured.
        If dbLocation = "." Then dbLocation = System.AppDomain.CurrentDomain.BaseDirectory
        If Left(dbLocation, 2) = "./" Then
            dbLocation = System.AppDomain.CurrentDomain.BaseDirectory & Mid(dbLocation, 3, Len(dbLocation) - 2)
            dbLocation = dbLocation.Replace("/", "\")
        End If
        If dbLocation > "" And InStr(dbLocation, "\") = 0 Then
            If InStr(dbLocation, ".") = 0 Then dbLocation = "\" & dbLocation
            dbLocation = dbLocation.Replace(".", "\")
        End If
        If dbLocation = "" Then dbLocation = "c:\pbsvb"
        If Right(dbLocation, 1) <> "\" Then dbLocation = dbLocation & "\"

        Try
            dbD = DBEngine.OpenDatabase(dbLocation & db, False, False, ";pwd=" & dbPwd)
            ' The whole table is opened and scanned row by row; no filter is applied in the query.
            rs = dbD.OpenRecordset(dxTable)
            Dim dxUpdated As Boolean = False
            If rs.RecordCount > 0 Then
                rs.MoveFirst()
                While Not rs.EOF
                    ' Stored values are trimmed and lowercased, but the incoming ones are only
                    ' lowercased, so arguments with surrounding spaces never match.
                    If LCase(Trim(rs.Fields(dxSearchField).Value & "")) = LCase(dxSearchValue) _
                    And LCase(Trim(rs.Fields("Field").Value & "")) = LCase(dxField) _
                    Then
                        If EditRec(rs) = False Then
                            Throw New Exception("Error-Edit " & rs.Name & "-" & errorMessage)
                        End If
                        dxUpdated = True
                        If dxValue > "" Then
                            rs.Fields("Value").Value = dxValue
                        Else
                            rs.Fields("Value").Value = System.DBNull.Value
                        End If
                        If UpdateRec(rs) = False Then
                            Throw New Exception("Error-Update " & rs.Name & "-" & errorMessage)
                        End If
                    End If
                    rs.MoveNext()
                End While
            End If
            If Not dxUpdated Then
                If AddNewRec(rs) = False Then
                    Throw New Exception("Error-AddNew " & rs.Name & "-" & errorMessage)
                End If
                rs.Fields(dxSearchField).Value = dxSearchValue
                rs.Fields("Field").Value = dxField
                If dxValue > "" Then rs.Fields("Value").Value = dxValue Else rs.Fields("Value").Value = System.DBNull.Value
                If UpdateRec(rs) = False Then
                    Throw New Exception("Error-Update " & rs.Name & "-" & errorMessage)
                End If

            End If
            rs.Close()

            ' The counter lives in BusInfo of the same database named by db, unlike DeleteMyRpt,
            ' which uses pbs.mdb.
            Dim LastPostingUID As Double = 0
            rs1 = dbD.OpenRecordset("Select LastPostingUID from BusInfo")
            If EditRec(rs1) = False Then
                Throw New Exception("Error-Edit " & rs1.Name & "-" & errorMessage)
            End If
            rs1.Fields("LastPostingUID").Value = Val(rs1.Fields("LastPostingUID").Value & "") + 1
            LastPostingUID = rs1.Fields("LastPostingUID").Value
            If UpdateRec(rs1) = False Then
                Throw New Exception("Error-Update " & rs1.Name & "-" & errorMessage)
            End If
            rs1.Close()

            dbD.Close()

            If Not processingPBSPostLog Then
                ' Entry layout: "dd/MM/yyyy HH:mm", " FNX ", the counter right-aligned in 10
                ' characters, a space, "FX" padded to 10, a space, then the query string. Line
                ' breaks are stripped so the entry stays on one line. Only dxValue has "&" turned
                ' to "^"; other arguments go in as given.
                Dim dx1 As String = RSet(Str(LastPostingUID), 10)
                Dim t As String = LSet("FX", 10)
                Dim dx As String = "f=updatekeyvalues&dblocation=" & dbLocation & "&db=" & db _
                & "&dxtable=" & dxTable & "&dxsearchfield=" & dxSearchField & "&dxsearchvalue=" & dxSearchValue & "&dxfield=" & dxField & "&dxvalue=" & dxValue.Replace("&", "^")
                Dim ta(6) As String
                ta(0) = Now.ToString("dd/MM/yyyy HH:mm")
                ta(1) = " FNX "
                ta(2) = dx1
                ta(3) = " "
                ta(4) = t
                ta(5) = " "
                ta(6) = dx.Replace(Chr(13), "").Replace(Chr(10), "")
                Dim tx As String = String.Join("", ta)
                updatePBSPostLog(dbLocation, tx)
            End If

            Return Trim("Success")
        Catch ex As Exception
            PBS.LogError(Me.GetType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod.Name, ex.Message)
            ' Releases whatever was opened before the failure.
            closeRS(rs)
            closeRS(rs1)
            closeDB(dbD)
            Return "!" & ex.Message
        End Try
    End Function
     ''' <summary>
     ''' Returns RptColumns of the first MyRpt row matching name and type, with apostrophes doubled
     ''' for the query. With no match it returns "!Error-Not found:" plus the recordset name; a Null
     ''' RptColumns also ends as an error.
     ''' </summary>
     Friend Function GetMyRpt(ByVal dbLocation As String, ByVal db As String, ByVal rptName As String, ByVal rptType As String) As String
        Dim myrptColumns As String = ""
        Dim dbRef As Database
        If dbLocation = "." Then dbLocation = System.AppDomain.CurrentDomain.BaseDirectory
        If Left(dbLocation, 2) = "./" Then
            dbLocation = System.AppDomain.CurrentDomain.BaseDirectory & Mid(dbLocation, 3, Len(dbLocation) - 2)
            dbLocation = dbLocation.Replace("/", "\")
        End If
        If dbLocation > "" And InStr(dbLocation, "\") = 0 Then
            If InStr(dbLocation, ".") = 0 Then dbLocation = "\" & dbLocation
            dbLocation = dbLocation.Replace(".", "\")
        End If
        If dbLocation = "" Then dbLocation = "c:\pbsvb"
        If Right(dbLocation, 1) <> "\" Then dbLocation = dbLocation & "\"

        Try
            dbRef = DBEngine.OpenDatabase(dbLocation & db, False, False, ";pwd=" & dbPwd)

            Dim sql As String = "Select * from MyRpt where RptName ='" & Replace(rptName, "'", "''") & "' and rptType = '" & Replace(rptType, "'", "''") & "'"
            Dim rs As Recordset = dbRef.OpenRecordset(sql)
            If rs.RecordCount > 0 Then
                rs.MoveFirst()
                myrptColumns = rs.Fields("RptColumns").Value
            Else
                Throw New Exception("Error-Not found: " & rs.Name)
            End If
            rs.Close()
            dbRef.Close()
            Return myrptColumns
        Catch ex As Exception
            PBS.LogError(Me.GetType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod.Name, ex.Message)
            closeDB(dbRef)
            Return "!" & ex.Message
        End Try
    End Function
 ''' <summary>
 ''' Same lookup as GetMyRpt, but through GetPBSDataDS, which signals failure by a DataSetName
 ''' starting with "!". No matching row makes Rows(0) raise, and that is returned as an error.
 ''' </summary>
 Friend Function GetMyRptSQL(ByVal dbLocation As String, ByVal db As String, ByVal rptName As String, ByVal rptType As String) As String
        Dim myrptColumns As String = ""

        Try

            Dim dxtable As String = "Select * from MyRpt where RptName ='" & Replace(rptName, "'", "''") & "' and rptType = '" & Replace(rptType, "'", "''") & "'"
            Dim ds As DataSet = GetPBSDataDS(dxtable, dbLocation, db, 0, False, "", "", False, "")
            If Mid(ds.DataSetName, 1, 1) = "!" Then
                Throw New Exception(ds.DataSetName)
            End If
            myrptColumns = ds.Tables(0).Rows(0).Item("RptColumns")
            Return myrptColumns
        Catch ex As Exception
            PBS.LogError(Me.GetType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod.Name, ex.Message)
            Return "!" & ex.Message
        End Try
    End Function
    ''' <summary>
    ''' When newRptName contains "rptparam" in any case, the target is RptParam and rptColumns goes
    ''' into RptParams. Otherwise it goes into MyRpt.RptColumns, and a non-empty newRptName renames
    ''' the row. A missing row is added with rptName and rptType.
    ''' </summary>
    Friend Function UpdateMyRpt(ByVal dbLocation As String, ByVal db As String, ByVal rptName As String, ByVal newRptName As String, ByVal rptType As String, ByVal rptColumns As String) As String
        rptColumns = rptColumns.Replace("`", "<")
        rptColumns = rptColumns.Replace("^", "&")

        Dim dbRef As Database
        If dbLocation = "." Then dbLocation = System.AppDomain.CurrentDomain.BaseDirectory
        If Left(dbLocation, 2) = "./" Then
            dbLocation = System.AppDomain.CurrentDomain.BaseDirectory & Mid(dbLocation, 3, Len(dbLocation) - 2)
            dbLocation = dbLocation.Replace("/", "\")
        End If
        If dbLocation > "" And InStr(dbLocation, "\") = 0 Then
            If InStr(dbLocation, ".") = 0 Then dbLocation = "\" & dbLocation
            dbLocation = dbLocation.Replace(".", "\")
        End If
        If dbLocation = "" Then dbLocation = "c:\pbsvb"
        If Right(dbLocation, 1) <> "\" Then dbLocation = dbLocation & "\"

        Try
            dbRef = DBEngine.OpenDatabase(dbLocation & db, False, False, ";pwd=" & dbPwd)
            Dim rs As Recordset

            Dim sql = ""
            ' This test is repeated when choosing the field to write; both must stay in step.
            If InStr(LCase(newRptName), "rptparam") > 0 Then
                sql = "Select * from RptParam where RptName ='" & Replace(rptName, "'", "''") & "' and rptType = '" & Replace(rptType, "'", "''") & "'"
            Else
                sql = "Select * from MyRpt where RptName ='" & Replace(rptName, "'", "''") & "' and rptType = '" & Replace(rptType, "'", "''") & "'"
            End If
            rs = dbRef.OpenRecordset(sql)

            If rs.RecordCount > 0 Then
                rs.MoveFirst()
                If EditRec(rs) = False Then
                    Throw New Exception("Error-Edit " & rs.Name & "-" & errorMessage)
                End If
            Else
                If AddNewRec(rs) = False Then
                    Throw New Exception("Error-AddNew " & rs.Name & "-" & errorMessage)
                End If
                rs.Fields("RptName").Value = rptName
                rs.Fields("RptType").Value = rptType
            End If
            If InStr(LCase(newRptName), "rptparam") > 0 Then
                rs.Fields("RptParams").Value = rptColumns
            Else
                rs.Fields("RptColumns").Value = rptColumns
                If newRptName > "" Then rs.Fields("RptName").Value = newRptName
            End If
            If UpdateRec(rs) = False Then
                Throw New Exception("Error-Update " & rs.Name & "-" & errorMessage)
            End If

            rs.Close()
            dbRef.Close()
            Return Trim("Success")
        Catch ex As Exception
            PBS.LogError(Me.GetType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod.Name, ex.Message)
            closeDB(dbRef)
            Return "!" & ex.Message
        End Try
    End Function
 ''' <summary>
 ''' Deletes the MyRpt row the query opens on and fails when none matches. It opens pbs.mdb in the
 ''' same folder for the posting counter.
 ''' </summary>
 Friend Function DeleteMyRpt(ByVal dbLocation As String, ByVal db As String, ByVal rptName As String, ByVal rptType As String) As String

        Dim dbRef, dbPBS As Database
        If dbLocation = "." Then dbLocation = System.AppDomain.CurrentDomain.BaseDirectory
        If Left(dbLocation, 2) = "./" Then
            dbLocation = System.AppDomain.CurrentDomain.BaseDirectory & Mid(dbLocation, 3, Len(dbLocation) - 2)
            dbLocation = dbLocation.Replace("/", "\")
        End If
        If dbLocation > "" And InStr(dbLocation, "\") = 0 Then
            If InStr(dbLocation, ".") = 0 Then dbLocation = "\" & dbLocation
            dbLocation = dbLocation.Replace(".", "\")
        End If
        If dbLocation = "" Then dbLocation = "c:\pbsvb"
        If Right(dbLocation, 1) <> "\" Then dbLocation = dbLocation & "\"

        Try
            dbRef = DBEngine.OpenDatabase(dbLocation & db, False, False, ";pwd=" & dbPwd)
            dbPBS = DBEngine.OpenDatabase(dbLocation & "pbs.mdb", False, False, ";pwd=" & dbPwd)

            Dim sql = "Select * from MyRpt where RptName ='" & Replace(rptName, "'", "''") & "' and rptType = '" & Replace(rptType, "'", "''") & "'"
            Dim rs As Recordset
            rs = dbRef.OpenRecordset(sql)

            If rs.RecordCount > 0 Then
                ' DeleteRec is called once, on the record the query is positioned at when opened.
                If DeleteRec(rs) = False Then
                    Throw New Exception("Error-Deleting: Not Found:- " & rptName)
                End If

            Else
                Throw New Exception("Error-Not found: " & rptName)
            End If
            rs.Close()
            dbRef.Close()

            Dim LastPostingUID As Double = 0
            Dim rs1 As Recordset = dbPBS.OpenRecordset("Select LastPostingUID from BusInfo")
            If EditRec(rs1) = False Then
                Throw New Exception("Error-Edit " & rs1.Name & "-" & errorMessage)
            End If
            rs1.Fields("LastPostingUID").Value = Val(rs1.Fields("LastPostingUID").Value & "") + 1
            LastPostingUID = rs1.Fields("LastPostingUID").Value
            If UpdateRec(rs1) = False Then
                Throw New Exception("Error-Update " & rs1.Name & "-" & errorMessage)
            End If
            rs1.Close()
            dbPBS.Close()

            ' Same log layout as UpdateKeyValues; here no argument is escaped.
            If Not processingPBSPostLog Then
                Dim dx1 As String = RSet(Str(LastPostingUID), 10)
                Dim t As String = LSet("FX", 10)
                Dim dx As String = "f=deletemyrpt&dblocation=" & dbLocation & "&db=" & db _
                    & "&rptname=" & rptName & "&rpttype=" & rptType
                Dim ta(6) As String
                ta(0) = Now.ToString("dd/MM/yyyy HH:mm")
                ta(1) = " FNX "
                ta(2) = dx1
                ta(3) = " "
                ta(4) = t
                ta(5) = " "
                ta(6) = dx.Replace(Chr(13), "").Replace(Chr(10), "")
                Dim tx As String = String.Join("", ta)
                updatePBSPostLog(dbLocation, tx)
            End If

            Return Trim("Success")
        Catch ex As Exception
            PBS.LogError(Me.GetType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod.Name, ex.Message)
            closeDB(dbRef)
            closeDB(dbPBS)
            Return "!" & ex.Message
        End Try
    End Function
    ''' <summary>
    ''' Seeks dxKey on index dxIndex of dxTable, which Seek requires to be a table with that index.
    ''' It returns the fields named in dxField ("~~"-separated), joined by a separator character; no
    ''' match gives an empty string. For "A~~B" the result is A's value, the separator, then B's
    ''' value.
    ''' </summary>
    Friend Function GetPBSField(ByVal dbLocation As String, ByVal db As String, ByVal dxTable As String, ByVal dxIndex As String, ByVal dxKey As String, ByVal dxField As String) As String
        Dim dx As String
 
        Dim dbRef As Database
        If dbLocation = "." Then dbLocation = System.AppDomain.CurrentDomain.BaseDirectory
        If Left(dbLocation, 2) = "./" Then
            dbLocation = System.AppDomain.CurrentDomain.BaseDirectory & Mid(dbLocation, 3, Len(dbLocation) - 2)
            dbLocation = dbLocation.Replace("/", "\")
        End If
        If dbLocation > "" And InStr(dbLocation, "\") = 0 Then
            If InStr(dbLocation, ".") = 0 Then dbLocation = "\" & dbLocation
            dbLocation = dbLocation.Replace(".", "\")
        End If
        If dbLocation = "" Then dbLocation = "c:\pbsvb"
        If Right(dbLocation, 1) <> "\" Then dbLocation = dbLocation & "\"

        Try
            dbRef = DBEngine.OpenDatabase(dbLocation & db, False, False, ";pwd=" & dbPwd)

            Dim rs As Recordset
            rs = dbRef.OpenRecordset(dxTable)
            rs.Index = dxIndex
            rs.Seek("=", dxKey)
            dx = ""
            If Not rs.NoMatch Then
                Dim delimiter As String
                delimiter = Chr(149)
                dxField = dxField.Replace("~~", delimiter)
                Dim a() As String = dxField.Split(delimiter)
                For i As Integer = 0 To a.Length - 1
                    If i > 0 Then dx &= delimiter
                    dx = dx & rs.Fields(a(i)).Value
                Next
            End If
            rs.Close()
            dbRef.Close()
            Return dx
        Catch ex As Exception
            PBS.LogError(Me.GetType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod.Name, ex.Message)
            closeDB(dbRef)
            Return "!" & ex.Message
        End Try
    End Function

#End Region


End Class
