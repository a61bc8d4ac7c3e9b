' Each method turns a loose folder string into a Jet database path, opens the database with DAO
' and works on it inside a Try. Every method returns "!" plus the message on failure, so callers
' tell errors apart by that leading character. getNextCustCode and getNextSupplierCode read, and
' can bump, counters in pbs.mdb, and addPartNumber picks a free Product key. UpdatePBSField and
' DeletePBSField change a record in any named database, then raise BusInfo.LastPostingUID and,
' unless processingPBSPostLog is set, pass a one-line description of the call to updatePBSPostLog.
Imports System.Security.Cryptography
Imports System.Web.Services
Imports Microsoft.Office.Interop.Access.Dao
Imports Microsoft.Reporting.WebForms

Imports System.IO.IsolatedStorage
Imports System.Xml.Serialization

Partial Public Class JalneRio


#Region "data Entry..."

    ''' <summary>
    ''' Returns the NextCust value from the first Info record. With updateCounter, the value is
    ''' raised and saved before it is read, so 41 stored gives "42" and the table then holds 42.
    ''' Without it, the method gives "41" and changes nothing. An empty field counts as 0 through
    ''' Val.
    ''' </summary>
    Friend Function getNextCustCode(ByVal dbLocation As String, updateCounter As Boolean) As String
        Dim s As String = ""
        Dim db As Database = Nothing
        Dim rst As Recordset = Nothing

        ' All five methods share this normalisation. "." becomes the application folder, and
        ' "./data/x" becomes the application folder plus "data\x".
        If dbLocation = "." Then dbLocation = System.AppDomain.CurrentDomain.BaseDirectory
        If Left(dbLocation, 2) = "./" Then
            dbLocation = System.AppDomain.CurrentDomain.BaseDirectory & Mid(dbLocation, 3, Len(dbLocation) - 2)
            dbLocation = dbLocation.Replace("/", "\")
        End If
        ' A name with no backslash is read as a path. "fx-data" becomes "\fx-data", and "a.b"
        ' becomes "a\b", because every dot turns into a backslash.
        If dbLocation > "" And InStr(dbLocation, "\") = 0 Then 'SHOULD  include "fx-data\"
            If InStr(dbLocation, ".") = 0 Then dbLocation = "\" & dbLocation
            dbLocation = dbLocation.Replace(".", "\")
        End If
        If dbLocation = "" Then dbLocation = "c:\pbsvb"
        ' The trailing backslash lets the file name be appended directly below.
        If Right(dbLocation, 1) <> "\" Then dbLocation = dbLocation & "\"
        Try
            db = DBEngine.OpenDatabase(dbLocation & "pbs.mdb", False, False, ";pwd=" & dbPwd)
            rst = db.OpenRecordset("Info")
            rst.MoveFirst()
            If updateCounter Then
                ' A False from EditRec or UpdateRec becomes an exception carrying errorMessage, so
                ' the Catch block closes the objects and reports it.
                If EditRec(rst) = False Then Throw New Exception("Error-Edit Info - " & errorMessage)

                rst.Fields("NextCust").Value = Val(rst.Fields("NextCust").Value & "") + 1
                If UpdateRec(rst) = False Then Throw New Exception("Error-Edit Info - " & errorMessage)

            End If
            s = Trim(rst.Fields("NextCust").Value & "")
            rst.Close()
            db.Close()
            Return s
        Catch ex As Exception
            ' rst and db are still Nothing here if opening the database or table threw.
            closeRS(rst)
            closeDB(db)
            PBS.LogError(Me.GetType.Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message)
            Return "!" & ex.Message
        End Try
    End Function

    ''' <summary>
    ''' Same steps as getNextCustCode, but on BusInfo. The result is the alpha prefix plus the
    ''' counter, cut to 10 characters. Prefix "SUP" with 1234567 gives "SUP1234567", and prefix
    ''' "ABCDE" with the same counter gives "ABCDE12345".
    ''' </summary>
    Friend Function getNextSupplierCode(ByVal dbLocation As String, updateCounter As Boolean) As String
        Dim s As String = ""
        Dim db As Database = Nothing
        Dim rst As Recordset = Nothing

        If dbLocation = "." Then dbLocation = System.AppDomain.CurrentDomain.BaseDirectory
        If Left(dbLocation, 2) = "./" Then
            dbLocation = System.AppDomain.CurrentDomain.BaseDirectory & Mid(dbLocation, 3, Len(dbLocation) - 2)
            dbLocation = dbLocation.Replace("/", "\")
        End If
        If dbLocation > "" And InStr(dbLocation, "\") = 0 Then 'SHOULD  include "fx-data\"
            If InStr(dbLocation, ".") = 0 Then dbLocation = "\" & dbLocation
            dbLocation = dbLocation.Replace(".", "\")
        End If
        If dbLocation = "" Then dbLocation = "c:\pbsvb"
        If Right(dbLocation, 1) <> "\" Then dbLocation = dbLocation & "\"
        Try
            db = DBEngine.OpenDatabase(dbLocation & "pbs.mdb", False, False, ";pwd=" & dbPwd)
            rst = db.OpenRecordset("BusInfo")
            rst.MoveFirst()
            If updateCounter Then
                If EditRec(rst) = False Then Throw New Exception("Error-Edit Info - " & errorMessage)

                rst.Fields("NextSupplierCode").Value = Val(rst.Fields("NextSupplierCode").Value & "") + 1
                If UpdateRec(rst) = False Then Throw New Exception("Error-Edit Info - " & errorMessage)

            End If
            s = Left(Trim(rst.Fields("SupplierCodeAlphaPrefix").Value & "") & Trim(rst.Fields("NextSupplierCode").Value & ""), 10)
            rst.Close()
            db.Close()
            Return s
        Catch ex As Exception
            closeRS(rst)
            closeDB(db)
            PBS.LogError(Me.GetType.Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message)
            Return "!" & ex.Message
        End Try
    End Function


    ''' <summary>
    ''' Returns PartNumber if no product uses it yet. For a taken key with allowDuplicates, it
    ''' returns the first unused variant made by appending character 160 one at a time. Nothing is
    ''' written to Product.
    ''' </summary>
    Friend Function addPartNumber(ByVal dbLocation As String, PartNumber As String, allowDuplicates As Boolean) As String
        Dim x As String = ""
        Dim db As Database
        Dim rst As Recordset

        If dbLocation = "." Then dbLocation = System.AppDomain.CurrentDomain.BaseDirectory
        If Left(dbLocation, 2) = "./" Then
            dbLocation = System.AppDomain.CurrentDomain.BaseDirectory & Mid(dbLocation, 3, Len(dbLocation) - 2)
            dbLocation = dbLocation.Replace("/", "\")
        End If
        If dbLocation > "" And InStr(dbLocation, "\") = 0 Then 'SHOULD  include "fx-data\"
            If InStr(dbLocation, ".") = 0 Then dbLocation = "\" & dbLocation
            dbLocation = dbLocation.Replace(".", "\")
        End If
        If dbLocation = "" Then dbLocation = "c:\pbsvb"
        If Right(dbLocation, 1) <> "\" Then dbLocation = dbLocation & "\"
        Try
            db = DBEngine.OpenDatabase(dbLocation & "pbs.mdb", False, False, ";pwd=" & dbPwd)
            rst = db.OpenRecordset("Product")
            ' Seek works only on a table-type recordset with an Index set, so the Part index must
            ' exist on Product.
            rst.Index = "Part"
            rst.Seek("=", PartNumber)
            If rst.NoMatch Then
                x = PartNumber
            Else
                If allowDuplicates Then
                    x = PartNumber
                    ' Every pass adds one character and tries again, giving up once the key passes
                    ' 18 characters. "AB12" can take 14 variants, of lengths 5 to 18. A part of 18
                    ' or more characters throws on its first duplicate.
                    Do
                        x &= Chr(160)
                        If Len(x) > 18 Then
                            ' This Catch does no closing, so each throw path closes the recordset
                            ' and database itself first.
                            rst.Close()
                            db.Close()
                            Throw New Exception("The Maximum number of duplicates are already added for this Part.")
                        End If
                        rst.Seek("=", x)
                        If rst.NoMatch Then Exit Do
                    Loop
                Else
                    rst.Close()
                    db.Close()
                    Throw New Exception("Product:" & PartNumber & " already exists.")
                End If

            End If
            rst.Close()
            db.Close()

            Return x
        Catch ex As Exception
            PBS.LogError(Me.GetType.Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message)
            Return "!" & ex.Message
        End Try
    End Function


    ''' <summary>
    ''' Updates fields of the record whose dxIndex equals dxKey in table dxTable of database db, or
    ''' adds that record if none matches.
    ''' </summary>
    Friend Function UpdatePBSField(ByVal dbLocation As String, db As String, dxTable As String, dxIndex As String, dxKey As String, dxField As String, ByVal dxValue As String) As String
        ' Backtick and caret are decoded to "<" and "&" here, and the log command below turns them
        ' back.
        dxValue = dxValue.Replace("`", "<")
        dxValue = dxValue.Replace("^", "&")

        Dim readDB As Database = Nothing
        Dim rw As Recordset = Nothing
        Dim sq As String
        Dim rst As Recordset = Nothing
        Dim UID As Double
        If dbLocation = "." Then dbLocation = System.AppDomain.CurrentDomain.BaseDirectory
        If Left(dbLocation, 2) = "./" Then
            dbLocation = System.AppDomain.CurrentDomain.BaseDirectory & Mid(dbLocation, 3, Len(dbLocation) - 2)
            dbLocation = dbLocation.Replace("/", "\")
        End If
        If dbLocation > "" And InStr(dbLocation, "\") = 0 Then 'SHOULD  include "pbsvb\"
            If InStr(dbLocation, ".") = 0 Then dbLocation = "\" & dbLocation
            dbLocation = dbLocation.Replace(".", "\")
        End If
        If dbLocation = "" Then dbLocation = "c:\pbsvb"
        If Right(dbLocation, 1) <> "\" Then dbLocation = dbLocation & "\"
        Try
            readDB = DBEngine.OpenDatabase(dbLocation & db, False, False, ";pwd=" & dbPwd)
            rw = readDB.OpenRecordset(dxTable)
            rw.Index = dxIndex
            rw.Seek("=", dxKey)


            ' A missing key adds a new record. The key field is set from dxIndex, so the index
            ' name must also be a field name.
            If Not rw.NoMatch Then
                If EditRec(rw) = False Then Throw New Exception("Error-Edit " & rw.Name & "-" & errorMessage)
            Else
                If AddNewRec(rw) = False Then Throw New Exception("Error-AddNew " & rw.Name & "-" & errorMessage)
                rw.Fields(dxIndex).Value = dxKey
            End If
            ' Pairs in dxField and dxValue are split on "~~", mapped first to Chr(149).
            ' "Name~~Phone" with "Bob~~" sets Name to "Bob" and Phone to Null, because an empty
            ' value becomes DBNull.
            Dim d As String = Chr(149)
            dxField = dxField.Replace("~~", d)
            dxValue = dxValue.Replace("~~", d)
            Dim arf() As String = dxField.Split(d)
            Dim arv() As String = dxValue.Split(d)
            ' The loop follows the field list, so the value list needs at least as many parts.
            ' Extra values are ignored.
            For i = 0 To arf.Length - 1
                If arv(i) = "" Then
                    rw.Fields(arf(i)).Value = DBNull.Value
                Else
                    rw.Fields(arf(i)).Value = arv(i)
                End If
            Next
            If UpdateRec(rw) = False Then Throw New Exception("Error-Update " & rw.Name & "-" & errorMessage)

            rw.Close()
            ' The SELECT has no WHERE clause, so the record edited is the first one returned. Each
            ' successful change takes the next UID, read after the increment.
            UID = 0
            sq = "Select LastPostingUID from BusInfo"
            rst = readDB.OpenRecordset(sq)
            If EditRec(rst) = False Then Throw New Exception("Error-Edit BusInfo-" & errorMessage)
            rst.Fields("LastPostingUID").Value = Val(rst.Fields("LastPostingUID").Value & "") + 1
            UID = rst.Fields("LastPostingUID").Value
            If UpdateRec(rst) = False Then Throw New Exception("Error-Update BusInfo-" & errorMessage)
            rst.Close()
            readDB.Close()
            ' With processingPBSPostLog set, the change and the UID increment still happen, but
            ' nothing is logged.
            If Not processingPBSPostLog Then
                ' Str gives a positive number a leading space, and RSet right-aligns it in 10
                ' characters, so 42 becomes "        42". LSet pads "FX" to 10 characters.
                Dim UIDs As String = RSet(Str(UID), 10)
                Dim uid2 As String = LSet("FX", 10)
                ' Chr(149) goes back to "~~", then "<" and "&" go to "`" and "^", so the log line
                ' never holds "&" inside a value. dbLocation is already normalised.
                Dim cmd As String = "f=dupdatepbsfield&dblocation=" & dbLocation & "&db=" & db & "&dxtable=" & dxTable & "&dxindex=" & dxIndex & "&dxkey=" & dxKey & "&dxfield=" & dxField.Replace(d, "~~") & "&dxvalue=" & dxValue.Replace(d, "~~").Replace("<", "`").Replace("&", "^")
                ' Removing CR and LF keeps each logged call on a single line.
                Dim logMessage As String = Now.ToString("dd/MM/yyyy HH:mm") & " FNX " & UIDs & " " & uid2 & " " & cmd.Replace(vbCr, "").Replace(vbLf, "")
                Me.updatePBSPostLog(dbLocation, logMessage)
            End If
            Return Trim("Success")
        Catch ex As Exception
            closeRS(rw)
            closeRS(rst)
            closeDB(readDB)
            PBS.LogError(Me.GetType.Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message)
            Return "!" & ex.Message
        End Try
    End Function

    ''' <summary>
    ''' Deletes the record whose dxIndex equals dxKey, then raises LastPostingUID and logs the call
    ''' the same way UpdatePBSField does.
    ''' </summary>
    Friend Function DeletePBSField(ByVal dbLocation As String, db As String, dxTable As String, dxIndex As String, dxKey As String) As String
        Dim readDB As Database = Nothing
        Dim rw As Recordset = Nothing, rst As Recordset = Nothing
        If dbLocation = "." Then dbLocation = System.AppDomain.CurrentDomain.BaseDirectory
        If Left(dbLocation, 2) = "./" Then
            dbLocation = System.AppDomain.CurrentDomain.BaseDirectory & Mid(dbLocation, 3, Len(dbLocation) - 2)
            dbLocation = dbLocation.Replace("/", "\")
        End If
        If dbLocation > "" And InStr(dbLocation, "\") = 0 Then 'SHOULD  include "pbsvb\"
            If InStr(dbLocation, ".") = 0 Then dbLocation = "\" & dbLocation
            dbLocation = dbLocation.Replace(".", "\")
        End If
        If dbLocation = "" Then dbLocation = "c:\pbsvb"
        If Right(dbLocation, 1) <> "\" Then dbLocation = dbLocation & "\"
        Try
            readDB = DBEngine.OpenDatabase(dbLocation & db, False, False, ";pwd=" & dbPwd)
            rw = readDB.OpenRecordset(dxTable)
            rw.Index = dxIndex
            rw.Seek("=", dxKey)
            If Not rw.NoMatch Then
                If DeleteRec(rw) = False Then Throw New Exception("Error-Deleting " & rw.Name & "-" & errorMessage)
            Else
                ' Unlike UpdatePBSField, a missing key is an error here, so the UID is not raised
                ' and nothing is logged.
                Throw New Exception("Error-Not found: " & rw.Name & ":" & dxIndex & ":" & dxKey)
            End If
            rw.Close()

            Dim UID As Double = 0

            Dim sq As String = "Select LastPostingUID from BusInfo"
            rst = readDB.OpenRecordset(sq)
            If EditRec(rst) = False Then Throw New Exception("Error-Edit BusInfo-" & errorMessage)
            rst.Fields("LastPostingUID").Value = Val(rst.Fields("LastPostingUID").Value & "") + 1
            UID = rst.Fields("LastPostingUID").Value
            If UpdateRec(rst) = False Then Throw New Exception("Error-Update BusInfo-" & errorMessage)
            rst.Close()
            readDB.Close()
            ' The delete command has no field or value parts, so nothing needs encoding here.
            If Not processingPBSPostLog Then
                Dim UIDs As String = RSet(Str(UID), 10)
                Dim uid2 As String = LSet("FX", 10)
                Dim cmd As String = "f=deletepbsfield&dblocation=" & dbLocation & "&db=" & db & "&dxtable=" & dxTable & "&dxindex=" & dxIndex & "&dxkey=" & dxKey
                Dim logMessage As String = Now.ToString("dd/MM/yyyy HH:mm") & " FNX " & UIDs & " " & uid2 & " " & cmd.Replace(vbCr, "").Replace(vbLf, "")
                Me.updatePBSPostLog(dbLocation, logMessage)
            End If
            Return Trim("Success")
        Catch ex As Exception
            closeRS(rw)
            closeRS(rst)
            closeDB(readDB)
            PBS.LogError(Me.GetType.Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message)
            Return "!" & ex.Message
        End Try
    End Function

#End Region

End Class
