' Brings local Access databases into line with template databases and keeps a few shared records.
' RefreshPBS resolves the source folder and calls RefreshDB once per target file, in a fixed
' order, and stops at the first result starting with "!". RefreshDB adds missing tables, fields
' and indexes without removing anything, and copies Info.LastDate into pbs.mdb. CheckPBS compares
' that same date to decide whether a refresh is needed. The remaining functions log user sign-ins,
' bump a posting counter and mark duplicate rows, and all of them report errors as "!" plus the
' message.
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Data.OleDb
Imports System.IO
Imports System.Data.Odbc
Imports System.Math
Imports GemBox.Spreadsheet
Imports System.IO.Compression
Imports Microsoft.Office.Interop.Access

Partial Public Class JalneRio
    Inherits System.Web.Services.WebService

#Disable Warning IDE1006 ' Naming Styles
#Enable Warning IDE1006 ' Naming Styles

#Region "Routines"


    ''' <summary>
    ''' fromLcn is resolved the same way as in RebalanceProducts, except that an empty value becomes
    ''' the application folder. Here the trailing backslash is added before setDBLcn is called.
    ''' </summary>
    Friend Function RefreshPBS(fromLcn As String, toLcn As String, Optional HistoryYear As Integer = 0) As String

        If Left(fromLcn, 2) = "./" Then
            fromLcn = AppDomain.CurrentDomain.BaseDirectory & Mid(fromLcn, 3, Len(fromLcn) - 2)
            fromLcn = fromLcn.Replace("/", "\")
        End If
        If fromLcn = "" Then fromLcn = AppDomain.CurrentDomain.BaseDirectory
        If InStr(fromLcn, "\") = 0 Then
            If InStr(fromLcn, ".") = 0 Then fromLcn = "\" & fromLcn
            fromLcn = fromLcn.Replace(".", "\")
        End If
        If Right(fromLcn, 1) <> "\" Then fromLcn &= "\"
        fromLcn = setDBLcn(fromLcn)

        Dim f As String
        ' The history file name is built from the year. For example, HistoryYear 7 gives Str " 7",
        ' which is trimmed to "pbst7.mdb". The result in f is overwritten by the next call, so the
        ' history refresh never stops the run.
        If HistoryYear > 0 Then
            If Directory.Exists(toLcn) Then
                Dim histFile As String = "pbst" & Trim(Str(HistoryYear)) & ".mdb"
                f = RefreshDB(fromLcn & "pbz.mdb", toLcn & "\" & histFile)
            End If
        End If

        ' Targets are refreshed in the order pbo, pbs, pbsref and myrpt. A "!" result returns at
        ' once and leaves the earlier targets already refreshed.
        f = RefreshDB(fromLcn & "pbz.mdb", toLcn & "\pbo.mdb")
        If Mid(f, 1, 1) = "!" Then
            Return f
        End If
        f = RefreshDB(fromLcn & "pbz.mdb", toLcn & "\pbs.mdb")
        If Mid(f, 1, 1) = "!" Then
            Return f
        End If
        ' A missing pbsref.mdb is created by copying pbzref.mdb whole, rather than refreshed.
        ' Paths are given forward slashes for these File calls.
        If Not File.Exists((toLcn & "\pbsref.mdb").Replace("\", "/")) Then
            Try
                File.Copy((fromLcn & "pbzref.mdb").Replace("\", "/"), (toLcn & "\pbsref.mdb").Replace("\", "/"))
            Catch ex As Exception
                Return "!" & ex.Message
            End Try
        Else
            f = RefreshDB(fromLcn & "pbzref.mdb", toLcn & "\pbsref.mdb")
            If Mid(f, 1, 1) = "!" Then
                Return f
            End If
        End If
        f = RefreshDB(fromLcn & "myrptz.mdb", toLcn & "\myrpt.mdb")
        If Mid(f, 1, 1) = "!" Then
            Return f
        End If

        ' The application's own database\pbz.mdb, when present, overwrites \pbsvb\pbz.mdb.
        If File.Exists(AppDomain.CurrentDomain.BaseDirectory & "\database\pbz.mdb") Then
            Try
                File.Copy(AppDomain.CurrentDomain.BaseDirectory & "\database\pbz.mdb", "\pbsvb\pbz.mdb", True)
            Catch ex As Exception
                Return "!" & ex.Message
            End Try

        End If

        ' Reaching this point means every refresh succeeded, so f holds "Success".
        Return f

    End Function
    ''' <summary>
    ''' Despite their names, pbssp opens the source pbz.mdb read-only and pbzsp opens the target
    ''' pbs.mdb. The answer is "RefreshDB Required" only when the target's LastDate is earlier than
    ''' the source's. Equal dates need no refresh.
    ''' </summary>
    Friend Function CheckPBS(fromLcn As String, toLcn As String) As String
        Dim toUptoDate As Boolean = False
        Dim pbssp As Dao.Database = Nothing
        Dim pbzsp As Dao.Database = Nothing
        Try
            If Left(fromLcn, 2) = "./" Then
                fromLcn = AppDomain.CurrentDomain.BaseDirectory & Mid(fromLcn, 3, Len(fromLcn) - 2)
                fromLcn = fromLcn.Replace("/", "\")
            End If
            If fromLcn = "" Then fromLcn = AppDomain.CurrentDomain.BaseDirectory
            If InStr(fromLcn, "\") = 0 Then
                If InStr(fromLcn, ".") = 0 Then fromLcn = "\" & fromLcn
                fromLcn = fromLcn.Replace(".", "\")
            End If
            fromLcn = setDBLcn(fromLcn)
            If Right(fromLcn, 1) <> "\" Then fromLcn &= "\"
            ' Both files are checked before opening, so a missing file gives a "!" message instead
            ' of a DAO error.
            If Not File.Exists((fromLcn & "pbz.mdb").Replace("\", "/")) Then
                Return "!" & fromLcn & "\pbz.mdb Not found."
            End If

            If Not File.Exists(toLcn & "/pbs.mdb") Then
                Return "!" & toLcn & "\pbs.mdb Not found."
            End If
            pbssp = DBEngine.OpenDatabase(fromLcn & "pbz.mdb", False, True, ";pwd=" & dbPwd)
            pbzsp = DBEngine.OpenDatabase(toLcn & "\pbs.mdb", False, False, ";pwd=" & dbPwd)
            toUptoDate = True

            Dim pbsspinf As Dao.Recordset = pbzsp.OpenRecordset("Info")
            ' LastDate is taken from whichever Info record the recordset opens on.
            Dim toDate As DateTime = pbsspinf.Fields!LastDate.Value
            Dim pbzspinf As Dao.Recordset = pbssp.OpenRecordset("Info")
            Dim fromDate As DateTime = pbzspinf.Fields!LastDate.Value
            pbzspinf.Close()
            pbsspinf.Close()
            pbzsp.Close()
            pbssp.Close()
            If toDate < fromDate Then
                Return "RefreshDB Required"
            End If
            Return "No RefreshDB Required"
        Catch ex As Exception
            closeDB(pbzsp)
            closeDB(pbssp)
            Call PBS.LogError(Me.GetType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message)
            Return "!" & ex.Message
        End Try
    End Function
    ''' <summary>
    ''' Builds a one-record string for updateInfoFields. Fields are separated by "~_" and records by
    ''' "~|", after a header record of column names. For example, table Info, field LastDate and
    ''' value X give the header, then "0~_Info~_LastDate~_X".
    ''' </summary>
    Friend Function updateInfoField(dbLocation As String, infoTable As String, fieldName As String, value As String) As String
        Dim infoRec As String = "Recordcount~_TableName~_FieldName~_FieldValue~|"
        infoRec = infoRec + "0~_" & infoTable & "~_" & fieldName & "~_" & value
        Return updateInfoFields(dbLocation, infoRec, "", False)
    End Function
    ''' <summary>
    ''' The source is opened read-only and the target read-write. Only the schema is copied, apart
    ''' from Info.LastDate. Table, field and index names are compared without regard to case.
    ''' </summary>
    Friend Function RefreshDB(ByVal fromDB As String, ByVal toDB As String) As String
        Dim toTables As New List(Of String)
        Dim toFields As New List(Of String)
        Dim toIndex As New List(Of String)
        Dim TDF As Dao.TableDef
        Dim TDFFrom As Dao.TableDef
        Dim pbsTDF As String
        Dim fromDBSH As Dao.Database
        Dim toDBSH As Dao.Database
        Dim Fld As Dao.Field
        Dim FldFrom As Dao.Field
        Dim idx As Dao.Index
        Dim idxFrom As Dao.Index
        Dim idxTo As Dao.Index
        Dim IdxColTo As Dao.Field
        Dim IdxColFrom As Dao.Field
        Dim histTable As Boolean
        Dim dateTime7 As String
        Dim initialisedP As Boolean = False
        Try
            fromDBSH = DBEngine.OpenDatabase(setDBLcn(fromDB), False, True, ";pwd=" & dbPwd)
            toDBSH = DBEngine.OpenDatabase(toDB, False, False, ";pwd=" & dbPwd)
            initialisedP = True

            toTables.Clear()
            For Each TDF In toDBSH.TableDefs
                toTables.Add(LCase(TDF.Name))
            Next
            For Each TDFFrom In fromDBSH.TableDefs
                pbsTDF = LCase(TDFFrom.Name)
                ' Tables starting with "ms" are always skipped. For targets whose path contains
                ' pbs.mdb, myrpt.mdb, pbsref.mdb or pbst2, every other table qualifies. For any
                ' other target, such as pbo.mdb, only stktrans and pbstrans qualify.
                If Mid(pbsTDF, 1, 2) <> "ms" And ((InStr(LCase(toDB), "pbs.mdb") > 0) Or (pbsTDF = "stktrans") Or (pbsTDF = "pbstrans") Or (InStr(LCase(toDB), "myrpt.mdb") > 0) Or (InStr(LCase(toDB), "pbsref.mdb") > 0) Or InStr(LCase(toDB), "pbst2") > 0) Then
                    histTable = True
                    ' For a pbst2 target, a table is kept only if its name contains pbstrans,
                    ' stktrans, gltrn, coinv, soinv or one of the grph names, or is exactly
                    ' invpmt.
                    If (InStr(LCase(toDB), "pbst2") > 0) And Not _
                       ((InStr(LCase(pbsTDF), "pbstrans") > 0) Or (InStr(LCase(pbsTDF), "stktrans") > 0) Or (InStr(LCase(pbsTDF), "gltrn") > 0) Or (InStr(LCase(pbsTDF), "coinv") > 0) Or (InStr(LCase(pbsTDF), "soinv") > 0) Or (LCase(pbsTDF) = "invpmt") Or (InStr(LCase(pbsTDF), "prodgrph") > 0) Or (InStr(LCase(pbsTDF), "custgrph") > 0) Or (InStr(LCase(pbsTDF), "suppgrph") > 0) Or (InStr(LCase(pbsTDF), "csgngrph") > 0) Or (InStr(LCase(pbsTDF), "glgrph") > 0)) Then
                        histTable = False
                    End If
                    If histTable Then
                        If Not toTables.Contains(LCase(TDFFrom.Name)) Then
                            ' A new table starts with only a UID counter primary key, and the
                            ' fields are added below. The refresh lets the TableDefs lookup on the
                            ' next line find it.
                            toDBSH.Execute("CREATE TABLE [" & TDFFrom.Name & "] ( UID COUNTER, Constraint UID PRIMARY KEY(UID))")
                            toDBSH.TableDefs.Refresh()
                        End If
                        TDF = toDBSH.TableDefs(TDFFrom.Name)
                        toFields.Clear()
                        For Each Fld In TDF.Fields
                            toFields.Add(LCase(Fld.Name))
                        Next
                        For Each FldFrom In TDFFrom.Fields
                            If Not toFields.Contains(LCase(FldFrom.Name)) Then
                                If LCase(FldFrom.Name) <> "uid" Then
                                    ' Only the name, type and size of a missing field are copied.
                                    TDF.Fields.Append(TDF.CreateField(FldFrom.Name, FldFrom.Type, FldFrom.Size))
                                Else
                                    ' A missing UID field is added as a counter by SQL, except on
                                    ' tables with "info" in their name. A failure here is ignored.
                                    If InStr(LCase(TDFFrom.Name), "info") = 0 Then
                                        Try
                                            toDBSH.Execute("ALTER TABLE [" & TDFFrom.Name & "] ADD COLUMN UID COUNTER ")
                                        Catch ex As Exception
                                            dateTime7 = ""
                                        End Try
                                        toDBSH.TableDefs.Refresh()
                                    End If
                                End If
                            End If
                        Next
                        toIndex.Clear()
                        For Each idx In TDF.Indexes
                            toIndex.Add(LCase(idx.Name))
                        Next
                        ' A missing index is rebuilt from the Primary, Required, IgnoreNulls and
                        ' Unique settings and the field names of the source index.
                        For Each idxFrom In TDFFrom.Indexes
                            If Not toIndex.Contains(LCase(idxFrom.Name)) Then
                                If LCase(idxFrom.Name) <> "uid" Then
                                    idxTo = TDF.CreateIndex()
                                    With idxTo
                                        .Name = idxFrom.Name
                                        .Primary = idxFrom.Primary
                                        .Required = idxFrom.Required
                                        .IgnoreNulls = idxFrom.IgnoreNulls
                                        .Unique = idxFrom.Unique
                                    End With
                                    For Each IdxColFrom In idxFrom.Fields
                                        IdxColTo = idxTo.CreateField(IdxColFrom.Name)
                                        idxTo.Fields.Append(IdxColTo)
                                    Next
                                    TDF.Indexes.Append(idxTo)

                                Else
                                    ' The UID index is created by SQL, with the same "info"
                                    ' exclusion, and a failure is ignored.
                                    If InStr(LCase(TDFFrom.Name), "info") = 0 Then
                                        Try
                                            toDBSH.Execute("CREATE INDEX UID On " & TDFFrom.Name & " (UID)")
                                        Catch ex As Exception
                                            dateTime7 = ""
                                        End Try
                                        toDBSH.TableDefs.Refresh()
                                    End If
                                End If
                            End If
                        Next

                    End If

                End If
            Next

            ' For pbs.mdb, the source LastDate is copied into the target Info record. This is the
            ' value CheckPBS compares, so it then sees the two databases as level.
            If InStr(LCase(toDB), "pbs.mdb") > 0 Then
                Dim pbsspinf As Dao.Recordset = toDBSH.OpenRecordset("Info")
                Dim toDate As DateTime = pbsspinf.Fields!LastDate.Value
                Dim pbzspinf As Dao.Recordset = fromDBSH.OpenRecordset("Info")
                Dim fromDate As DateTime = pbzspinf.Fields!LastDate.Value
                pbsspinf.Edit()
                pbsspinf.Fields!LastDate.Value = pbzspinf.Fields!LastDate.Value
                pbsspinf.Update(1, False)
                pbzspinf.Close()
                pbsspinf.Close()
            End If

            toDBSH.Close()
            fromDBSH.Close()

            Return "Success"
        Catch ex As Exception
            closeDB(toDBSH)
            closeDB(fromDBSH)
            Call PBS.LogError(Me.GetType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message)
            Return "!" & ex.Message
        End Try
    End Function
    ''' <summary>
    ''' Inserts or updates the UserLog record for this computer and user, found through the
    ''' ComputerUser index. It marks the record Active and stamps the start or finish time. It then
    ''' increments BusInfo.LastPostingUID and writes a log line tagged with the new number.
    ''' </summary>
    Friend Function updateuserlog(dbLocation As String, computerid As String, username As String, signin As Boolean) As String

        Dim updateDB As Dao.Database = Nothing
        Try
            updateDB = DBEngine.OpenDatabase(dbLocation & "\pbs.mdb", False, False, ";pwd=" & dbPwd)
            ' An empty computerid falls back to userIP, so the Seek and the stored ComputerName
            ' both use that value.
            If computerid = "" Then computerid = userIP
            Dim infoSH As Dao.Recordset = updateDB.OpenRecordset("UserLog")
            infoSH.Index = "ComputerUser"
            infoSH.Seek("=", computerid, username)
            If Not infoSH.NoMatch Then
                ' A False result from EditRec, AddNewRec or UpdateRec is raised with the shared
                ' errorMessage and ends up in the "!" return.
                If EditRec(infoSH) = False Then Throw New Exception(errorMessage)
            Else
                If AddNewRec(infoSH) = False Then Throw New Exception(errorMessage)
            End If
            infoSH.Fields!ComputerName.Value = computerid
            infoSH.Fields!UserName.Value = username
            infoSH.Fields!Active.Value = True
            If signin Then
                infoSH.Fields!LastStartDate.Value = Now()
            Else
                infoSH.Fields!LastFinishDate.Value = Now()
            End If
            If UpdateRec(infoSH) = False Then Throw New Exception(errorMessage)
            infoSH.Close()
            Dim postingUID As Double = 0

            infoSH = updateDB.OpenRecordset("Select LastPostingUID from BusInfo")
            If EditRec(infoSH) = False Then Throw New Exception(errorMessage)
            ' A blank counter reads as 0 through Val, so the first posting number is 1.
            infoSH.Fields!LastPostingUID.Value = Val(infoSH.Fields!LastPostingUID.Value & "") + 1
            postingUID = infoSH.Fields!LastPostingUID.Value
            If UpdateRec(infoSH) = False Then Throw New Exception(errorMessage)
            infoSH.Close()
            updateDB.Close()
            ' The post-log line is skipped while processingPBSPostLog is True.
            If Not processingPBSPostLog Then
                ' The posting number is right-aligned in 10 characters and "FX" is left-aligned in
                ' 10. For example, 42 becomes eight spaces followed by "42". Carriage returns and
                ' line feeds are removed from the parameters so the entry stays on one line.
                Dim argu As String = RSet(Str(postingUID), 10)
                Dim commandX As String = LSet("FX", 10)
                Dim param As String = "f=updateuserlog&dblocation=" & dbLocation & "&computerid=" & computerid & "&username=" & username & "&signin=" & signin
                Dim th As String = Now().ToString("dd/MM/yyyy HH:mm") & " FNX " & argu & " " & commandX & " " & param.Replace(Chr(13), "").Replace(Chr(10), "")
                Call updatePBSPostLog(dbLocation, th)
            End If

            Return "Success"

        Catch ex As Exception
            closeDB(updateDB)
            Call PBS.LogError(Me.GetType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message)
            Return "!" & ex.Message
        End Try
    End Function

    ''' <summary>
    ''' Walks tblName in the order of indexName and sets fldName to "DUP" on each record whose value
    ''' equals the previous one. The field read has the same name as the index, so such a field must
    ''' exist. For example, A, A, B marks only the second A.
    ''' </summary>
    Friend Function flagDuplicates(db As String, tblName As String, indexName As String, fldName As String) As String

        Dim updateDB As Dao.Database = Nothing
        Try
            updateDB = DBEngine.OpenDatabase(db, False, False, ";pwd=" & dbPwd)
            Dim infoSH As Dao.Recordset = updateDB.OpenRecordset(tblName)
            infoSH.Index = indexName
            ' prevIdx starts empty, so a blank or Null value in the first record is also marked
            ' "DUP".
            Dim prevIdx As String = ""
            If infoSH.RecordCount > 0 Then
                infoSH.MoveFirst()
                Do While Not infoSH.EOF
                    If infoSH.Fields.Item(indexName).Value & "" = prevIdx Then
                        EditRec(infoSH)
                        infoSH.Fields.Item(fldName).Value = "DUP"
                        UpdateRec(infoSH)
                    End If
                    prevIdx = infoSH.Fields.Item(indexName).Value & ""
                    infoSH.MoveNext()
                Loop
            End If
            infoSH.Close()
            updateDB.Close()

            Return "Success"

        Catch ex As Exception
            closeDB(updateDB)
            Call PBS.LogError(Me.GetType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message)
            Return "!" & ex.Message
        End Try
    End Function

#End Region


End Class
