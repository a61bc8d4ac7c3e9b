' Keeps named report definitions for each report type in an Access database through DAO. It reads
' the stored column layout, saves or renames it, deletes it, and reads chosen fields of a record
' found by index seek. Each DAO method normalises the location the same way, opens db with the
' class password, works through a single recordset and closes both. On failure it logs, passes
' both objects to closeRS and closeDB, and returns "!" plus the message. GetMyRptSQL reads the
' same layout through GetPBSDataDS instead of DAO.
Imports GemBox.Spreadsheet
Imports System.Data.OleDb
Imports System.Math



Partial Public Class WelriNia

    'NEW Dao

    Friend Function GetMyRpt(ByVal dbLocation As String, ByVal db As String, ByVal rptName As String, ByVal rptType As String) As String
        ' Returns RptColumns from the first MyRpt row with this name and type. With no row it
        ' returns "!Error-Not found: " followed by the recordset's Name, not the report name.
        Dim rtn As String = "", rs As Microsoft.Office.Interop.Access.Dao.Recordset, dbs As Microsoft.Office.Interop.Access.Dao.Database

        ' These location rules match GetTableFieldsDX: "." and "./" are relative to the
        ' application folder, a bare name has its dots turned into backslashes, empty means
        ' c:\pbsvb, and a trailing backslash is added.
        If dbLocation = "." Then dbLocation = System.AppDomain.CurrentDomain.BaseDirectory()
        If Left(dbLocation, 2) = "./" Then
            dbLocation = System.AppDomain.CurrentDomain.BaseDirectory() & Mid(dbLocation, 3, Len(dbLocation) - 2)
            dbLocation = dbLocation.Replace("/", "\")
        End If
        If dbLocation > "" And InStr(dbLocation, "\") = 0 Then
            If InStr(dbLocation, ".") = 0 Then dbLocation = "\" & dbLocation
            dbLocation = dbLocation.Replace(".", "\")
        End If
        If dbLocation = "" Then
            dbLocation = "c:\pbsvb"
        End If
        If Right(dbLocation, 1) <> "\" Then
            dbLocation = dbLocation & "\"
        End If

        Try
            dbs = DBEngine.OpenDatabase(dbLocation & db, False, False, ";pwd=" & dbPwd)
            
            'New add SQL
            Dim mySQL As String = "Select * from MyRpt where RptName ='" & Replace(rptName, "'", "''") & "' and rptType = '" & Replace(rptType, "'", "''") & "'"
            ' Single quotes are doubled in both values so that names containing apostrophes stay
            ' inside the string literals.
            rs = dbs.OpenRecordset(mySQL)

            If rs.RecordCount > 0 Then
                rs.MoveFirst()
                rtn = rs.Fields.Item("RptColumns").Value
            Else
                Throw New Exception("Error-Not found: " & rs.Name)
            End If

            rs.Close()
            dbs.Close()

            Return rtn
        Catch ex As Exception
            LogError(Me.GetType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod.Name, ex.Message)
            closeRS(rs)
            closeDB(dbs)
            Return "!" & ex.Message
        End Try
    End Function
    ''' <summary>
    ''' Runs the MyRpt query through GetPBSDataDS with no remote server, so it goes to
    ''' GetPBSDataSQLDX locally. A "!" DataSetName carries that failure, and an empty result fails
    ''' at Rows(0), which the Catch turns into "!" text.
    ''' </summary>
    Friend Function GetMyRptSQL(ByVal dbLocation As String, ByVal db As String, ByVal rptName As String, ByVal rptType As String) As String
        Dim rtn As String = ""

        Try
            Dim mySQL As String = "Select * from MyRpt where RptName ='" & Replace(rptName, "'", "''") & "' and rptType = '" & Replace(rptType, "'", "''") & "'"

            Dim myReportDS As DataSet

            myReportDS = GetPBSDataDS(mySQL, dbLocation, db, 0, False, "", "", False, "")
            If Mid(myReportDS.DataSetName, 1, 1) = "!" Then Throw New Exception(myReportDS.DataSetName)

            rtn = myReportDS.Tables(0).Rows(0)("RptColumns")
            Return rtn


        Catch ex As Exception
            LogError(Me.GetType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod.Name, ex.Message)
            Return "!" & ex.Message
        End Try
    End Function
    ''' <summary>
    ''' Creates or updates one saved definition. If newRptName contains "rptparam" in any case, the
    ''' row is in RptParam, rptColumns goes to RptParams and there is no rename. Otherwise the row
    ''' is in MyRpt, rptColumns goes to RptColumns, and a non-empty newRptName renames it. For
    ''' example, rptName "Sales" with newRptName "RptParam" updates or creates the Sales parameter
    ''' row under its existing name.
    ''' </summary>
    Friend Function UpdateMyRpt(ByVal dbLocation As String, ByVal db As String, ByVal rptName As String, ByVal newRptName As String, ByVal rptType As String, ByVal rptColumns As String) As String
        Dim rs As Microsoft.Office.Interop.Access.Dao.Recordset, dbs As Microsoft.Office.Interop.Access.Dao.Database
        ' The ` and ^ placeholders sent by callers are turned back into < and & before storing.
        rptColumns = rptColumns.Replace("`", "<")
        rptColumns = rptColumns.Replace("^", "&")
        If dbLocation = "." Then dbLocation = System.AppDomain.CurrentDomain.BaseDirectory()
        If Left(dbLocation, 2) = "./" Then
            dbLocation = System.AppDomain.CurrentDomain.BaseDirectory() & Mid(dbLocation, 3, Len(dbLocation) - 2)
            dbLocation = dbLocation.Replace("/", "\")
        End If
        If dbLocation > "" And InStr(dbLocation, "\") = 0 Then
            If InStr(dbLocation, ".") = 0 Then dbLocation = "\" & dbLocation
            dbLocation = dbLocation.Replace(".", "\")
        End If
        If dbLocation = "" Then
            dbLocation = "c:\pbsvb"
        End If
        If Right(dbLocation, 1) <> "\" Then
            dbLocation = dbLocation & "\"
        End If

        Try
            dbs = DBEngine.OpenDatabase(dbLocation & db, False, False, ";pwd=" & dbPwd)

            Dim mySQL As String
            If InStr(LCase(newRptName), "rptparam") > 0 Then
                mySQL = "Select * from RptParam where RptName ='" & Replace(rptName, "'", "''") & "' and rptType = '" & Replace(rptType, "'", "''") & "'"
            Else
                mySQL = "Select * from MyRpt where RptName ='" & Replace(rptName, "'", "''") & "' and rptType = '" & Replace(rptType, "'", "''") & "'"
            End If


            rs = dbs.OpenRecordset(mySQL)

            ' A match is edited in place. Without one, a record is added and given rptName and
            ' rptType, so both cases go through the single UpdateRec below.
            If rs.RecordCount > 0 Then
                rs.MoveFirst()
                If EditRec(rs) = False Then
                    ' EditRec, AddNewRec and UpdateRec report failure by returning False, and the
                    ' detail is read from PBS.errorMessage.
                    Throw New Exception("Error-Edit " & rs.Name & "-" & PBS.errorMessage)
                End If
            Else
                If AddNewRec(rs) = False Then
                    Throw New Exception("Error-AddNew " & rs.Name & "-" & PBS.errorMessage)
                End If
                rs.Fields.Item("RptName").Value = rptName
                rs.Fields.Item("RptType").Value = rptType
            End If

            If InStr(LCase(newRptName), "rptparam") > 0 Then
                rs.Fields.Item("RptParams").Value = rptColumns
            Else
                rs.Fields.Item("RptColumns").Value = rptColumns
                If newRptName > "" Then
                    rs.Fields.Item("RptName").Value = newRptName
                End If
            End If
            If UpdateRec(rs) = False Then
                Throw New Exception("Error-Update " & rs.Name & "-" & PBS.errorMessage)
            End If

            rs.Close()
            dbs.Close()

            Return Trim("Success")
        Catch ex As Exception
            LogError(Me.GetType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod.Name, ex.Message)
            closeRS(rs)
            closeDB(dbs)
            Return "!" & ex.Message
        End Try
    End Function
    ''' <summary>
    ''' Passes the recordset as opened, on its first matching MyRpt row, to DeleteRec; RptParam rows
    ''' are not touched. With no match it returns "!Error-Not found: " with the report name.
    ''' </summary>
    Friend Function DeleteMyRpt(ByVal dbLocation As String, ByVal db As String, ByVal rptName As String, ByVal rptType As String) As String
        Dim rs As Microsoft.Office.Interop.Access.Dao.Recordset, dbs As Microsoft.Office.Interop.Access.Dao.Database
        If dbLocation = "." Then dbLocation = System.AppDomain.CurrentDomain.BaseDirectory()
        If Left(dbLocation, 2) = "./" Then
            dbLocation = System.AppDomain.CurrentDomain.BaseDirectory() & Mid(dbLocation, 3, Len(dbLocation) - 2)
            dbLocation = dbLocation.Replace("/", "\")
        End If
        If dbLocation > "" And InStr(dbLocation, "\") = 0 Then
            If InStr(dbLocation, ".") = 0 Then dbLocation = "\" & dbLocation
            dbLocation = dbLocation.Replace(".", "\")
        End If
        If dbLocation = "" Then
            dbLocation = "c:\pbsvb"
        End If
        If Right(dbLocation, 1) <> "\" Then
            dbLocation = dbLocation & "\"
        End If

        Try
            dbs = DBEngine.OpenDatabase(dbLocation & db, False, False, ";pwd=" & dbPwd)
            Dim mySQL As String = "Select * from MyRpt where RptName ='" & Replace(rptName, "'", "''") & "' and rptType = '" & Replace(rptType, "'", "''") & "'"
            rs = dbs.OpenRecordset(mySQL)

            If rs.RecordCount > 0 Then
                If DeleteRec(rs) = False Then
                    Throw New Exception("Error-Deleting: Not Found:- " & rptName)
                End If
            Else
                Throw New Exception("Error-Not found: " & rptName)
            End If

            rs.Close()
            dbs.Close()

            Return Trim("Success")
        Catch ex As Exception
            LogError(Me.GetType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod.Name, ex.Message)
            closeRS(rs)
            closeDB(dbs)
            Return "!" & ex.Message
        End Try
    End Function

    ''' <summary>
    ''' Looks up one record by index and returns selected fields. dxTable is opened as a recordset
    ''' so that Index and Seek can be used, which DAO allows on table-type recordsets. dxKey is then
    ''' sought for equality on index dxIndex.
    ''' </summary>
    Friend Function GetPBSField(ByVal dbLocation As String, ByVal db As String, ByVal dxTable As String, _
                                ByVal dxIndex As String, ByVal dxKey As String, ByVal dxField As String) As String
        If dbLocation = "." Then dbLocation = System.AppDomain.CurrentDomain.BaseDirectory()
        If Left(dbLocation, 2) = "./" Then
            dbLocation = System.AppDomain.CurrentDomain.BaseDirectory() & Mid(dbLocation, 3, Len(dbLocation) - 2)
            dbLocation = dbLocation.Replace("/", "\")
        End If
        If dbLocation > "" And InStr(dbLocation, "\") = 0 Then
            If InStr(dbLocation, ".") = 0 Then dbLocation = "\" & dbLocation
            dbLocation = dbLocation.Replace(".", "\")
        End If
        If dbLocation = "" Then
            dbLocation = "c:\pbsvb"
        End If
        If Right(dbLocation, 1) <> "\" Then
            dbLocation = dbLocation & "\"
        End If

        Dim rs As Microsoft.Office.Interop.Access.Dao.Recordset, dbs As Microsoft.Office.Interop.Access.Dao.Database
        Try
            dbs = DBEngine.OpenDatabase(dbLocation & db, False, False, ";pwd=" & dbPwd)

            rs = dbs.OpenRecordset(dxTable)
            rs.Index = dxIndex
            rs.Seek("=", dxKey)

            Dim rtn As String = ""
            If Not rs.NoMatch Then
                ' dxField lists field names separated by "~~". Their values come back in that
                ' order joined by a one-character separator, so "Name~~City" gives the Name value,
                ' the separator, then the City value. No match returns an empty string, not an
                ' error.
                Dim separator As String = Chr(149)
                dxField = dxField.Replace("~~", separator)
                Dim dxFields() As String = dxField.Split(separator)
                Dim fNo As Integer
                For fNo = 0 To dxFields.Length - 1
                    If fNo > 0 Then rtn &= separator
                    rtn &= rs.Fields(dxFields(fNo)).Value
                Next
            End If

            rs.Close()
            dbs.Close()

            Return rtn
        Catch ex As Exception
            LogError(Me.GetType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod.Name, ex.Message)
            closeRS(rs)
            closeDB(dbs)
            Return "!" & ex.Message
        End Try
    End Function


End Class
