Imports System.Web.Services
Imports System.Data.SqlClient
Imports System.Data.OleDb
Imports GemBox.Spreadsheet
Imports DAO = Microsoft.Office.Interop.Access.Dao

Partial Public Class JalneRio
    Inherits System.Web.Services.WebService

    ''' <summary>
    ''' After decoding, dx holds one section per table, in the same order as the section-separated
    ''' names in dxTable. In each section, row 0 lists the field names and the later rows hold
    ''' values. Each statement runs on its own with no transaction, so rows applied before a failure
    ''' stay in the database. Returns "Success" or "!" plus the error message.
    ''' </summary>
    Friend Function UpdatePBSDataCDX(ByVal dx As String, ByVal dxTable As String, ByVal dbLocation As String, ByVal db As String, Optional ByVal remoteServerIP As String = "", Optional ByVal ownerLock As Boolean = False) As String
        'This function updates PBS Database with information updated in the back office machine generally, but occassionally with information of a remote back office
        Dim DxTables() As String
        Dim RecArray() As String
        Dim FieldArray() As String
        Dim FieldValues() As String
        Dim PBSCnTable As Integer
        Dim j, colct, lastRecord As Integer

        Dim key, dxkey As String
        Dim valueStr, fieldStr As String
        Dim dbCnToExecute As OleDb.OleDbConnection
        Dim SQLToExecuteString As String
        Dim dbCommand As System.Data.OleDb.OleDbCommand
        Dim dbConnectionString As String
        Dim DbAdapter As OleDbDataAdapter
        Dim sqlStr As String
        Dim ds As DataSet
        Dim TimesBack As Integer
        Dim valStr As String
        Dim dxString As String

        Dim fldTyp As Type
        Dim FieldDelim, rowDelim, ChrSection As String

        dxkey = dxTable & "||" & dx

        Dim s As String
        ' The packet carries & and < as ^ and `, so they are restored first; any literal ^ or ` in
        ' the data therefore arrives as & or <.
        dx = dx.Replace("^", "&")
        dx = dx.Replace("`", "<")

        ' Three control characters serve as the section, field and row delimiters, so each
        ' two-character escape in the packet can be split with a single-character Split. "~~" is
        ' replaced before "~_" and "~|", so a run such as "~~_" becomes a section break followed
        ' by "_".
        ChrSection = Chr(149)
        FieldDelim = Chr(151)
        rowDelim = Chr(155)
        ' dxTable uses the same section escape, so DxTables(i) names the table for RecArray(i); if
        ' it has fewer names than dx has sections, the lookup fails and the catch below returns
        ' the error.
        dxTable = dxTable.Replace("~~", ChrSection)
        dx = dx.Replace("~~", ChrSection)
        dx = dx.Replace("~_", FieldDelim)
        dx = dx.Replace("~|", rowDelim)

        s = dxTable
        DxTables = s.Split(ChrSection) 'Split dx to db tables in the backoffice machine

        s = dx
        RecArray = s.Split(ChrSection) 'Split dx to db tables in the backoffice machine

        SQLToExecuteString = ""
        dxString = ""
        fieldStr = ""
        valStr = ""
        sqlStr = ""

        ' Normalises the folder: "." becomes the application base directory, and "./data/x"
        ' becomes that directory plus "data\x". A value with no backslash has its dots turned into
        ' backslashes, and gets a leading backslash if it had no dot, so "pbsvb" becomes "\pbsvb\"
        ' and "c:.pbs" becomes "c:\pbs\". An empty value becomes c:\pbsvb, and the result always
        ' ends with a backslash.
        If dbLocation = "." Then dbLocation = AppDomain.CurrentDomain.BaseDirectory
        If Left(dbLocation, 2) = "./" Then
            dbLocation = AppDomain.CurrentDomain.BaseDirectory & Mid(dbLocation, 3, Len(dbLocation) - 2)
            dbLocation = dbLocation.Replace("/", "\")
        End If
        If dbLocation > "" And InStr(dbLocation, "\") = 0 Then
            If InStr(dbLocation, ".") = 0 Then
                dbLocation = "\" & dbLocation
            End If
            dbLocation = dbLocation.Replace(".", "\")
        End If

        If dbLocation = "" Then dbLocation = "c:\pbsvb"
        If Right(dbLocation, 1) <> "\" Then dbLocation = dbLocation & "\"

        Try
            Dim transIsBackEnd As Boolean = False
            dbCommand = New System.Data.OleDb.OleDbCommand

            ' The Jet 4.0 provider is used unless dbVersion12.ini exists in the application base
            ' directory, in which case the ACE 12.0 provider is used; the single open connection
            ' is shared by every statement below.
            dbConnectionString = "Provider=Microsoft.JET.OLEDB.4.0;data source=" & dbLocation & db + ";Jet OLEDB:Database Password=DB_PASSWORD;"
            If IO.File.Exists(AppDomain.CurrentDomain.BaseDirectory & "dbVersion12.ini") Then
                dbConnectionString = "Provider=Microsoft.ACE.OLEDB.12.0;data source=" & dbLocation & db + ";Jet OLEDB:Database Password=DB_PASSWORD;"
            End If
            dbCnToExecute = New OleDb.OleDbConnection(dbConnectionString)
            dbCnToExecute.Open()

            For PBSCnTable = 0 To RecArray.Length - 1   'For each dx submitted table
                FieldArray = RecArray(PBSCnTable).Split(rowDelim)
                colct = 0
                FieldValues = FieldArray(0).Split(FieldDelim)
                colct = FieldValues.Length

                ' VB sizes the array to an upper bound of colct, so it has one spare empty slot;
                ' only indexes 0 to colct-1 are filled from the header row.
                Dim PBSFields(colct) As String

                Dim PBSFieldNames As String = ""
                For j = 0 To colct - 1
                    PBSFields(j) = FieldValues(j)
                    If PBSFieldNames > "" Then PBSFieldNames &= ","
                    PBSFieldNames &= PBSFields(j)
                Next

                ' Row 0 is the header, so the data rows run from 1 to this upper bound.
                lastRecord = FieldArray.GetUpperBound(0)

                ' The header names are concatenated into SQL text, so they are first matched
                ' against the table's schema, ignoring letter case.
                If Not TableHasColumns(dbCnToExecute, DxTables(PBSCnTable), PBSFields, colct) Then
                    Throw New Exception("Unknown table or field in " & DxTables(PBSCnTable))
                End If

                ' Top 1 is only needed for the column metadata: ds.Tables(0).Columns(j) then lines
                ' up by index with PBSFields(j), and the loop reads each column's type and
                ' MaxLength by that index.
                sqlStr = "Select top 1 " & PBSFieldNames & " from " & DxTables(PBSCnTable)
                DbAdapter = New OleDbDataAdapter(sqlStr, dbCnToExecute)
                ds = New DataSet
                DbAdapter.Fill(ds, DxTables(PBSCnTable))
                DbAdapter.Dispose()
                Dim offset As Int32 = 0 ' 20100525
                ' If the first header entry is itself a positive number rather than a name, column
                ' 0 is skipped and FieldValues(1) becomes the row's selector; for a header
                ' starting with "uid", Val gives 0 and the selector stays in column 0.
                If Val(PBSFields(0)) > 0 Then offset = 1 '20100525

                ' The selector value FieldValues(offset) picks the action for each row: 0 inserts,
                ' a positive value updates the row with that uid, and a negative value deletes
                ' "where uid =" that same negative number.
                For TimesBack = 1 To lastRecord ' 20100522 recordset in dx
                    FieldValues = FieldArray(TimesBack).Split(FieldDelim)  'Split the record into its field values
                    colct = FieldValues.GetUpperBound(0) + 1

                    ' An empty row, such as one left by a trailing row delimiter, ends this
                    ' table's section, and any rows after it in the section are ignored.
                    If FieldArray(TimesBack) = "" Then Exit For

                    fieldStr = "" : valStr = "" : dxString = ""
                    For j = offset To colct - 1
                        key = LCase(PBSFields(j))

                        valueStr = ""
                        ' uid and recordcount are never written; the uid only takes part through
                        ' the selector in the WHERE clause.
                        If key <> "uid" And key <> "recordcount" Then

                            fldTyp = ds.Tables(0).Columns(j).DataType
                            ' Text values have single quotes doubled, are cut to MaxLength when it
                            ' is known, then trimmed and quoted, so "O'Neil " becomes 'O''Neil';
                            ' an empty value becomes NULL.
                            If fldTyp = System.Type.GetType("System.String") Then       'character or string
                                If FieldValues(j) > "" Then
                                    valueStr = FieldValues(j).Replace("'", "''")                               'drop any '
                                    ' gets value and adds quotes for strings over 1 word long
                                    If ds.Tables(0).Columns(j).MaxLength > 0 Then
                                        valueStr = "'" & Trim(Left(valueStr, ds.Tables(0).Columns(j).MaxLength)) & "'"
                                    Else
                                        valueStr = "'" & Trim(valueStr) & "'"
                                    End If
                                Else
                                    valueStr = "NULL"
                                End If

                            ElseIf fldTyp = System.Type.GetType("System.Double") Or fldTyp = System.Type.GetType("System.Int16") Or fldTyp = System.Type.GetType("System.Int32") Or fldTyp = System.Type.GetType("System.Int64") Or fldTyp = System.Type.GetType("System.Single") Or fldTyp = System.Type.GetType("System.Decimal") Then
                                ' Numbers go through Val and then Str, so non-numeric text gives 0
                                ' and "12abc" gives 12. Str always writes a "." decimal point, and
                                ' Trim removes the leading space Str adds to positive values.
                                valueStr = Trim(Str(Val(FieldValues(j) & "")))

                            ElseIf fldTyp = System.Type.GetType("System.DateTime") Then
                                If FieldValues(j) > "" Then
                                    ' Valid date text is wrapped in # for a Jet date literal. Text
                                    ' that is not a date skips the column entirely, leaving it out
                                    ' of both the insert list and the update list, while empty
                                    ' text becomes NULL.
                                    If IsDate(FieldValues(j)) Then
                                        valueStr = "#" & FieldValues(j) & "#"
                                    Else
                                        Continue For
                                    End If
                                Else
                                    valueStr = "NULL"
                                End If

                            ElseIf fldTyp = System.Type.GetType("System.Boolean") Then 'True False 
                                ' "true" in any letter case, or a number that compares equal to
                                ' True, gives true; any other text, including empty text, gives
                                ' false.
                                If LCase(FieldValues(j)) = "true" Or Val(FieldValues(j)) = True Then
                                    valueStr = "true"
                                Else
                                    valueStr = "false"
                                End If
                            End If

                            ' A zero selector adds the value to the parallel column and value
                            ' lists used for Insert, a positive one adds "[key]=value" pairs for
                            ' Update, and a negative one adds to neither list.
                            If Val(FieldValues(offset)) = 0 Then
                                If fieldStr > "" Then
                                    fieldStr &= ","
                                    valStr &= ","
                                End If
                                fieldStr = fieldStr & "[" & key & "]" '1April2008
                                valStr &= valueStr
                            End If

                            If Val(FieldValues(offset)) > 0 Then
                                If dxString > "" Then dxString &= ","
                                dxString &= "[" & key & "]" & "=" & valueStr

                            End If

                        End If
                    Next
                    SQLToExecuteString = ""
                    ' Deletes are skipped for tables whose names contain "info", so a negative
                    ' selector has no effect on those tables.
                    If Val(FieldValues(offset)) < 0 Then
                        If InStr(LCase(DxTables(PBSCnTable)), "info") = 0 Then
                            SQLToExecuteString = "Delete from " & DxTables(PBSCnTable) & " where uid = " & Val(FieldValues(offset))
                        End If
                    Else
                        ' Tables whose names contain "info" get an Update with no WHERE clause
                        ' whatever the selector is, so every row in the table takes the sent
                        ' values.
                        If InStr(LCase(DxTables(PBSCnTable)), "info") > 0 Then      ' if table name contains info do update
                            SQLToExecuteString = "Update " & DxTables(PBSCnTable) & " set  " & dxString
                        Else
                            Dim pbo As String = ""
                            If (LCase(DxTables(PBSCnTable)) = "pbstrans" Or LCase(DxTables(PBSCnTable)) = "stktrans") And LCase(db) = "pbs.mdb" And transIsBackEnd Then pbo = "pbo."
                            If Val(FieldValues(offset)) > 0 Then ' Update record
                                SQLToExecuteString = "Update " & pbo & DxTables(PBSCnTable) & " set  " & dxString & " where uid = " & Val(FieldValues(offset))
                            Else
                                SQLToExecuteString = "Insert Into " & pbo & DxTables(PBSCnTable) & "(" & fieldStr & ") VALUES (" & valStr & ")"
                            End If
                        End If
                    End If

                    If SQLToExecuteString > "" Then
                        dbCommand.Connection = dbCnToExecute
                        ' The statement is passed through setDBOpenString with dbLocation before
                        ' it runs; the affected-row count is read but not checked.
                        SQLToExecuteString = setDBOpenString(SQLToExecuteString, dbLocation)
                        dbCommand.CommandText = SQLToExecuteString
                        Dim rcdCt As Int32 = dbCommand.ExecuteNonQuery()
                    End If
                Next
            Next
            dbCommand.Dispose()
            dbCnToExecute.Close()

            Return Trim("Success")

        Catch ex As Exception
            ' The error is logged, and the command and connection are released on the failure path
            ' as on the success path, before the message is returned with a "!" prefix.
            LogError("DataAccess : " & System.Reflection.MethodBase.GetCurrentMethod.Name, ex.Message)
            If dbCommand IsNot Nothing Then dbCommand.Dispose()
            If dbCnToExecute IsNot Nothing Then dbCnToExecute.Close()
            Return "!" & ex.Message
        End Try
    End Function

    ''' <summary>
    ''' Returns False if the table is missing or if any of the first fieldCount names, trimmed, has
    ''' no matching column, compared case-insensitively. With fieldCount 0 it only checks that the
    ''' table exists, and duplicate names pass.
    ''' </summary>
    Private Function TableHasColumns(ByVal cn As OleDbConnection, ByVal tableName As String, ByVal fieldNames() As String, ByVal fieldCount As Integer) As Boolean
        Dim tables As DataTable = cn.GetOleDbSchemaTable(OleDbSchemaGuid.Tables, New Object() {Nothing, Nothing, tableName, Nothing})
        If tables Is Nothing OrElse tables.Rows.Count = 0 Then Return False
        Dim columns As DataTable = cn.GetOleDbSchemaTable(OleDbSchemaGuid.Columns, New Object() {Nothing, Nothing, tableName, Nothing})
        If columns Is Nothing Then Return False
        For i As Integer = 0 To fieldCount - 1
            Dim name As String = Trim(fieldNames(i) & "")
            Dim found As Boolean = False
            For Each row As DataRow In columns.Rows
                If String.Equals(Convert.ToString(row("COLUMN_NAME")), name, StringComparison.OrdinalIgnoreCase) Then
                    found = True
                    Exit For
                End If
            Next
            If Not found Then Return False
        Next
        Return True
    End Function

    ''' <summary>
    ''' Applies a single-table packet through a DAO table recordset, seeking each row by its first
    ''' value on the UID index. A matching row is edited and a missing one is added, and all rows
    ''' share one transaction, so any failure rolls back every row.
    ''' </summary>
    Friend Function UpdateReportDX(ByVal dx As String, ByVal dxTable As String, ByVal dbLocation As String, ByVal db As String) As String
        Dim mycount As Int32 = 0
        Dim RecordSet As DAO.Recordset
        Dim DBase As DAO.Database

        Dim RecArray() As String
        Dim FieldArray() As String
        Dim PBSCnTable As Integer
        Dim PBSFields() As String
        Dim i, j, colct, TimesBack As Integer
        Dim key As String

        dx = dx.Replace("^", "&")
        dx = dx.Replace("`", "<")
        Dim FieldDelim, rowDelim As String
        FieldDelim = Chr(151)
        rowDelim = Chr(155)
        ' Only the row and field delimiters split this packet, so a "~~" escape stays inside a
        ' field value as the section character.
        dx = dx.Replace("~~", Chr(149))
        dx = dx.Replace("~_", FieldDelim)
        dx = dx.Replace("~|", rowDelim)

        RecArray = dx.Split(rowDelim) 'rowDelim split dx to db Records to be processed in this bulk update 

        colct = 0
        FieldArray = RecArray(0).Split(FieldDelim)
        ' Unlike UpdatePBSDataCDX, colct here is an upper bound rather than a count, so the loops
        ' run from 0 to colct inclusive.
        colct = FieldArray.GetUpperBound(0)
        ReDim PBSFields(colct)
        For i = 0 To colct
            PBSFields(i) = FieldArray(i)
        Next

        ' PBSCnTable is reused here as the index of the last row, not as a table counter.
        PBSCnTable = RecArray.GetUpperBound(0)

        If dbLocation = "." Then dbLocation = AppDomain.CurrentDomain.BaseDirectory
        If Left(dbLocation, 2) = "./" Then
            dbLocation = AppDomain.CurrentDomain.BaseDirectory & Mid(dbLocation, 3, Len(dbLocation) - 2)
            dbLocation = dbLocation.Replace("/", "\")
        End If
        If dbLocation > "" And InStr(dbLocation, "\") = 0 Then
            If InStr(dbLocation, ".") = 0 Then
                dbLocation = "\" & dbLocation
            End If
            dbLocation = dbLocation.Replace(".", "\")
        End If

        If dbLocation = "" Then dbLocation = "c:\pbsvb"
        If Right(dbLocation, 1) <> "\" Then dbLocation = dbLocation & "\"

        ' Paths containing "\reports\" are replaced by the location that setDBLcn returns before
        ' the database is opened.
        If InStr(LCase(dbLocation), "\reports\") > 0 Then       'find the connect to db location
            dbLocation = setDBLcn(dbLocation)
        End If

        ' These opens happen before the Try, so a failure here goes to the caller instead of
        ' returning "!". Seek and Index need a table-type recordset with an index named UID.
        DBase = DBEngine.OpenDatabase(dbLocation & db, False, False, ";pwd=" + dbPwd)
        RecordSet = DBase.OpenRecordset(dxTable)
        RecordSet.Index = "UID"

        Try
            DBEngine.BeginTrans()
            ' mycount = -1 records that BeginTrans succeeded, so the catch rolls back only a
            ' transaction that was actually started.
            mycount = -1

            For TimesBack = 1 To PBSCnTable   'For each record in the dx
                FieldArray = RecArray(TimesBack).Split(FieldDelim)  'Split the record into its field values
                colct = FieldArray.GetUpperBound(0)
                ' A row with fewer than two values, such as a trailing empty row, stops the loop;
                ' the earlier rows are still committed.
                If FieldArray.Length < 2 Then Exit For

                ' The key is Val of the first value, so blank or non-numeric text seeks 0. Because
                ' uid is skipped in the field loop, this code does not copy the sent UID into an
                ' added record.
                RecordSet.Seek("=", Val(FieldArray(0)))
                If Not RecordSet.NoMatch Then
                    If EditRec(RecordSet) = False Then Throw New Exception("Error-Edit " & RecordSet.Name & "-" & errorMessage)
                Else
                    If AddNewRec(RecordSet) = False Then Throw New Exception("Error-AddNew " & RecordSet.Name & "-" & errorMessage)
                End If

                For j = 0 To colct
                    key = LCase(PBSFields(j))

                    If key <> "uid" And key <> "recordcount" Then

                        ' Handling follows the DAO Type code. Code 10 values are cut to the field
                        ' Size and trimmed, codes 3 to 7 go through Val, and code 8 is set only
                        ' when IsDate passes, otherwise left unchanged. Code 1 stores -1 or 0, and
                        ' code 12 and other codes store the text, with empty text stored as Null.
                        If RecordSet.Fields(key).Type = 10 Then
                            If FieldArray(j) > "" Then
                                RecordSet.Fields(key).Value = Trim(Left(FieldArray(j), RecordSet.Fields(key).Size) & "")
                            Else
                                RecordSet.Fields(key).Value = DBNull.Value
                            End If

                        ElseIf RecordSet.Fields(key).Type = 12 Then
                            If FieldArray(j) > "" Then
                                RecordSet.Fields(key).Value = FieldArray(j)
                            Else
                                RecordSet.Fields(key).Value = DBNull.Value
                            End If

                        ElseIf RecordSet.Fields(key).Type = 3 Or RecordSet.Fields(key).Type = 4 Or RecordSet.Fields(key).Type = 5 Or RecordSet.Fields(key).Type = 6 Or RecordSet.Fields(key).Type = 7 Then
                            RecordSet.Fields(key).Value = Val(FieldArray(j) & "")

                        ElseIf RecordSet.Fields(key).Type = 8 Then
                            If IsDate(FieldArray(j)) Then
                                RecordSet.Fields(key).Value = FieldArray(j)
                            End If

                        ElseIf RecordSet.Fields(key).Type = 1 Then 'True False 
                            If LCase(FieldArray(j)) = "true" Or Val(FieldArray(j)) = True Then
                                RecordSet.Fields(key).Value = -1
                            Else
                                RecordSet.Fields(key).Value = 0
                            End If
                        Else
                            If FieldArray(j) > "" Then
                                RecordSet.Fields(key).Value = FieldArray(j)
                            Else
                                RecordSet.Fields(key).Value = DBNull.Value
                            End If

                        End If
                    End If
                Next

                ' Each row is saved before the next seek; a failed save throws, and the rollback
                ' in the catch undoes the rows already saved.
                If UpdateRec(RecordSet) = False Then Throw New Exception("Error-Update " & RecordSet.Name & "-" & errorMessage)
            Next

            DBEngine.CommitTrans()
            RecordSet.Close()
            DBase.Close()

            Return Trim("Success")

        Catch ex As Exception
            LogError("DataAccess : " & System.Reflection.MethodBase.GetCurrentMethod.Name, ex.Message)
            If mycount = -1 Then
                DBEngine.Rollback()
            End If
            closeRS(RecordSet)
            closeDB(DBase)

            Return "!" & ex.Message
        End Try
    End Function

    ''' <summary>
    ''' Forwards a packet to another server and returns that server's response text unchanged, or
    ''' "!" plus the message if the request fails.
    ''' </summary>
    Friend Function updateRemotePbsDataDX(ByVal dx As String, ByVal dxTable As String, ByVal dbLocation As String, ByVal db As String, ByVal serverIP As String, Optional ByVal ownerLock As Boolean = False) As String
        Dim ServerUrl As String
        Dim myPostData As String
        Dim result As String

        Try
            If InStr(LCase(serverIP), "aspx") > 0 Then
                ' An address containing "aspx" is used as the full page; otherwise a fixed page
                ' path is appended to the address that setProtocol returns.
                ServerUrl = setProtocol(serverIP)
            Else
                ServerUrl = setProtocol(serverIP) & "/peachonline/peachonlineserver.aspx"
            End If

            result = ""

            'Post Query to be executed in ServerUrl
            myPostData = "f=updatepbsdatadx&dx=" & dx & "&dxTable=" & dxTable & "&dbLocation=" & dbLocation & "&db=" & db & "&serverip=" & "&ownerLock = " & (ownerLock)
            myPostData = fnPOLKey(myPostData)
            Using myWebClient As New System.Net.WebClient
                ' Setting Proxy to Nothing sends the request directly instead of through the
                ' default proxy.
                myWebClient.Proxy = Nothing
                myWebClient.Headers.Add("Content-Type", "application/x-www-form-urlencoded")
                Dim bytesToPost As Byte() = System.Text.Encoding.UTF8.GetBytes(myPostData)
                Dim responseBytes As Byte() = myWebClient.UploadData(New Uri(ServerUrl), "POST", bytesToPost)
                result = System.Text.Encoding.UTF8.GetString(responseBytes)
                Return result
            End Using

        Catch ex As Exception
            LogError(System.Reflection.MethodBase.GetCurrentMethod.Name, ex.Message)
            Return "!" & ex.Message
        End Try
    End Function

    ''' <summary>
    ''' Reads PbsDate from the first Info row of pbs.mdb. It is moved to today only when it lies in
    ''' the current month and year, so the 3rd of this month becomes today, while a date in last
    ''' month is left unchanged. Returns the resulting date formatted as day/month/year.
    ''' </summary>
    Friend Function refreshPbsDate(ByVal dbLocation As String) As String 'replace all previous dates with the today's date
        Dim currentDate As Date = Now.Date
        Dim pbsDate As Date
        Dim DBase As DAO.Database
        Dim RecordSet As DAO.Recordset

        Try
            ' dbLocation is used as given and not normalised, with "\pbs.mdb" appended directly.
            DBase = DBEngine.OpenDatabase(dbLocation & "\pbs.mdb", False, False, ";pwd=" & dbPwd)
            RecordSet = DBase.OpenRecordset("Info")

            RecordSet.MoveFirst()
            pbsDate = RecordSet.Fields("PbsDate").Value

            If pbsDate <> currentDate Then
                If Month(pbsDate) = Month(currentDate) And Year(pbsDate) = Year(currentDate) Then
                    RecordSet.MoveFirst()
                    pbsDate = RecordSet.Fields("PbsDate").Value

                    If EditRec(RecordSet) = False Then Throw New Exception("Error-Edit " & RecordSet.Name & "-" & errorMessage)
                    RecordSet.Fields("PbsDate").Value = currentDate
                    pbsDate = currentDate

                    If UpdateRec(RecordSet) = False Then Throw New Exception("Error-Update " & RecordSet.Name & "-" & errorMessage)
                End If
            End If

            RecordSet.Close()
            DBase.Close()
            ' In a custom format string, "/" is replaced by the current culture's date separator.
            Return pbsDate.ToString("dd/MM/yyyy")

        Catch ex As Exception
            LogError("DataAccess : " & System.Reflection.MethodBase.GetCurrentMethod.Name, ex.Message)
            closeRS(RecordSet)
            closeDB(DBase)
            Return "!" & ex.Message
        End Try
    End Function

    ''' <summary>
    ''' Derives this year's and last year's financial-year ranges from Info.YearEndMth, defaulting
    ''' to 6 when it is zero, and the year of Info.PbsDate, then writes them to the first PbsInfo
    ''' row.
    ''' </summary>
    Friend Function setFinancialYearStartEndDates(ByVal dbLocation As String) As String 'replace all previous dates with the today's date
        Dim currentDate As Date = Now.Date
        Dim DBase As DAO.Database
        Dim rsInfo As DAO.Recordset
        Dim sqlStr As String
        Dim yearEndmth As Integer
        Dim rs As DAO.Recordset

        Try
            yearEndmth = 0
            DBase = DBEngine.OpenDatabase(dbLocation & "\pbs.mdb", False, False, ";pwd=" & dbPwd)
            sqlStr = "Select PbsDate, YearEndMth from Info"
            rsInfo = DBase.OpenRecordset(sqlStr)
            ' Both values are converted from text, so an empty PbsDate or YearEndMth makes the
            ' conversion throw, and the error is returned as "!".
            Dim pbsDate As Date = Trim(rsInfo.Fields("PbsDate").Value & "")
            yearEndmth = Trim(rsInfo.Fields("YearEndMth").Value & "")
            rsInfo.Close()

            Dim ThisMonth As Int32 = 6
            If Val(yearEndmth) > 0 Then ThisMonth = Val(yearEndmth & "")
            Dim ToYear As Int32 = Year(pbsDate)
            Dim LsYear As Int32 = Year(pbsDate) - 1
            ' With a December year end the year starts in January of the same year, so the start
            ' year is not moved back one year.
            If ThisMonth = 12 Then LsYear = ToYear

            ' DateSerial day 0 gives the last day of the previous month. With month 6 and PbsDate
            ' year Y, the start is 01/07/(Y-1) and the end is DateSerial(Y,7,0) = 30/06/Y; with
            ' month 12 they are 01/01/Y and 31/12/Y.
            Dim mth As String = Format(DateSerial(LsYear, (ThisMonth Mod 12) + 1, 1), "dd/MM/yyyy")
            Dim ytd As String = Format(DateSerial(ToYear, ThisMonth + 1, 0), "dd/MM/yyyy")

            ' Last year's range is the same calculation with both years one lower.
            Dim lmth As String = Format(DateSerial(LsYear - 1, (ThisMonth Mod 12) + 1, 1), "dd/MM/yyyy")
            Dim lytd As String = Format(DateSerial(ToYear - 1, ThisMonth + 1, 0), "dd/MM/yyyy")

            rs = DBase.OpenRecordset("PbsInfo")
            rs.MoveFirst()

            If EditRec(rs) = False Then Throw New Exception("Error-Edit " & rs.Name & "-" & errorMessage) 'Start - Replace date fields
            ' Each formatted string is written only if IsDate accepts it under the current
            ' culture; otherwise that field keeps its old value.
            If IsDate(mth) Then rs.Fields("YTDStart").Value = mth
            If IsDate(ytd) Then rs.Fields("YTDEnd").Value = ytd
            If IsDate(lmth) Then rs.Fields("LYTDStart").Value = lmth
            If IsDate(lytd) Then rs.Fields("LYTDEnd").Value = lytd
            If UpdateRec(rs) = False Then Throw New Exception("Error-Update " & rs.Name & "-" & errorMessage) '     End - Replace date fields

            rs.Close()
            DBase.Close()

            Return "Success"

        Catch ex As Exception
            LogError("DataAccess : " & System.Reflection.MethodBase.GetCurrentMethod.Name, ex.Message)
            closeRS(rs)
            closeDB(DBase)
            Return "!" & ex.Message
        End Try
    End Function
End Class
