' Applies a batch of inserts, edits and deletes, encoded as one delimited string, to tables of an
' Access database through DAO inside one DBEngine transaction, and returns "Success" or an error
' text starting with "!". UpdatePBSDataDX may first route the request elsewhere: to the remote
' path when a server address is given, or to the report path when the database name contains
' "rpt". Otherwise it checks the write lock, decodes the delimiters, walks each table's rows and
' writes field values converted by field type. After the batch it increments LastPostingUID in
' BusInfo of pbs.mdb and, unless suppressed, appends a line to the posting log. UpdatePDX wraps it
' with one delayed retry.
Imports System.Reflection

Partial Public Class JalneRio

    ''' <summary>
    ''' Callers test only the first character of the result for "!". ownerLock skips the write-lock
    ''' check, and suppressLogFile skips the posting-log line.
    ''' </summary>
    Friend Function UpdatePBSDataDX(ByVal dx As String, ByVal dxTable As String, ByVal dbLocation As String, ByVal db As String, Optional ByVal remoteServerIP As String = "", Optional ByVal ownerLock As Boolean = False, Optional ByVal key As String = "", Optional ByVal suppressLogFile As Boolean = False) As String
        Dim UIDIndex As Integer
        Dim r As Microsoft.Office.Interop.Access.Dao.Recordset
        Dim g As Integer, X As Integer, z As Integer
        Dim fields(), fvs(), fv(), rows() As String, af As Integer
        Dim fieldToCheck As String, rowCount As Integer, rowIndex As Integer
        Dim dbPBO, dbPBS As Microsoft.Office.Interop.Access.Dao.Database
        Dim tableProduct As Microsoft.Office.Interop.Access.Dao.Recordset
        Dim activated As Boolean, priceUpdate As Boolean
        Dim fieldBinding() As String
        Dim newValue As Double
        Dim tableName() As String, j As Integer
        Dim d1, d2 As Exception
        Dim dbFile As Microsoft.Office.Interop.Access.Dao.Database
        Dim eventLogKey, eventLogRef, eventLogText As String
        ' Locations matching the hard-coded folder name, spelled with either single or doubled
        ' backslashes, are redirected to one fixed drive path before any other path handling.
        If InStr(LCase(dbLocation), "peach\peachacc") > 0 Or InStr(LCase(dbLocation), "peach\\peachacc") > 0 Then
            dbLocation = "p:\peachacc"
        End If
        ' A non-empty remoteServerIP hands the request, including ownerLock, to
        ' updateRemotePbsDataDX; key and suppressLogFile are not forwarded.
        If remoteServerIP > "" Then
            UpdatePBSDataDX = updateRemotePbsDataDX(dx, dxTable, dbLocation, db, remoteServerIP, ownerLock)
            Exit Function
        Else
            If Not ownerLock Then
                Dim lockStatus As String
                ' A lock status beginning with "!" aborts before any database is opened and is
                ' passed back unchanged as the result.
                lockStatus = getLockStatus(dbLocation, "WRITE", "")
                If Mid(lockStatus, 1, 1) = "!" Then
                    UpdatePBSDataDX = lockStatus
                    Exit Function
                End If
            End If
        End If
        ' Any database name containing "rpt" goes to UpdateReportDX, so the rest of this method
        ' only handles other databases.
        If InStr(LCase(db), "rpt") > 0 Then
            UpdatePBSDataDX = UpdateReportDX(dx, dxTable, dbLocation, db)
            Exit Function
        End If
        ' z is 0 before BeginTrans, -1 while the transaction is open and 1 after CommitTrans; the
        ' Catch block uses it to decide whether to roll back and whether to still report success.
        z = 0 'serves as a flag for entire transaction process
        ' The log key is captured before the substitutions below, so the posting log records the
        ' request text as received.
        eventLogKey = dxTable & "||" & dx
        ' Incoming "^" becomes "&" and "`" becomes "<" before parsing, so those characters reach
        ' the database fields as & and <.
        dx = dx.Replace("^", "&").Replace("`", "<")
        ' The two-character delimiters become single characters so String.Split can be used: "~~"
        ' separates table blocks (and names in dxTable), "~_" separates fields and "~|" separates
        ' rows. Example: dxTable "Contacts~~Product" with dx
        ' "UID~_Name~|0~_Ann~~UID~_Price1~|12~_9.5" gives a Contacts block adding Ann and a
        ' Product block editing UID 12.
        Const delimiterFieldSep As String = "~~", delimiterRowSep As String = "~_", delimiterTableSep As String = "~|"
        Dim spacer2, spacer3, spacer4 As String
        spacer2 = Chr(149)
        spacer3 = Chr(151)
        spacer4 = Chr(155)
        dxTable = dxTable.Replace(delimiterFieldSep, spacer2)
        dx = dx.Replace(delimiterFieldSep, spacer2).Replace(delimiterRowSep, spacer3).Replace(delimiterTableSep, spacer4)
        ' tableName(g) must exist for every block in fv; a dx with more blocks than names fails
        ' with an index error and is rolled back.
        tableName = dxTable.Split(spacer2)
        fv = dx.Split(spacer2)
        priceUpdate = False
        dbLocation = setDBLocation(dbLocation)
        If InStr(LCase(dbLocation), "\reports\") > 0 Then
            dbLocation = setDBLcn(dbLocation)
        End If
        Dim pbsPostStr2 As String
        Try
            activated = False
            'open database
            dbFile = DBEngine.OpenDatabase(dbLocation & db, False, False, ";pwd=" & dbPwd)
            dbPBO = DBEngine.OpenDatabase(dbLocation & "pbo.mdb", False, False, ";pwd=" & dbPwd)
            ' Activated999 is read only for pbs.mdb; for any other database activated stays False
            ' and every table is opened from dbFile.
            If LCase(db) = "pbs.mdb" Then
                'check whether system is activated
                r = dbFile.OpenRecordset("Select Activated999 from BusInfo")
                activated = CBool(r.Fields("Activated999").Value)
                r.Close()
            End If
            ' Every write in the loop shares this workspace transaction, so an exception before
            ' CommitTrans undoes the whole batch, including earlier table blocks.
            DBEngine.BeginTrans()
            z = -1
            For g = 0 To fv.Length - 1 'loop through each transaction
                rows = fv(g).Split(spacer4)  'fieldname and values
                X = 0
                ' rows(0) is the header of field names; rows 1 to rowCount hold values in the same
                ' column order.
                fields = rows(0).Split(spacer3)
                X = fields.Length
                ReDim fieldBinding(X)
                For j = 0 To X - 1
                    fieldBinding(j) = fields(j)
                Next
                rowCount = rows.GetUpperBound(0)
                ' pbstrans and stktrans are written to pbo.mdb instead of the named file, but only
                ' when db is pbs.mdb and the system is activated.
                If (LCase(tableName(g)) = "pbstrans" Or LCase(tableName(g)) = "stktrans") And activated And LCase(db) = "pbs.mdb" Then
                    ' Each open is tried twice with a Delay between; a second failure is rethrown
                    ' carrying only its message.
                    Try
                        tableProduct = dbPBO.OpenRecordset(tableName(g))
                    Catch ex As Exception
                        d1 = ex
                        Delay()
                        Try
                            tableProduct = dbPBO.OpenRecordset(tableName(g))
                        Catch ex2 As Exception
                            d2 = ex2
                            Throw New Exception(d2.Message)
                        End Try
                    End Try
                Else
                    Try
                        tableProduct = dbFile.OpenRecordset(tableName(g))
                    Catch ex As Exception
                        d1 = ex
                        Delay()
                        Try
                            tableProduct = dbFile.OpenRecordset(tableName(g))
                        Catch ex2 As Exception
                            d2 = ex2
                            Throw New Exception(d2.Message)
                        End Try
                    End Try
                End If
                ' Tables whose names contain "info" are handled as single-record tables with no
                ' UID index; every other table needs an index named UID for the Seek calls below.
                If InStr(LCase(tableName(g)), "info") = 0 Then tableProduct.Index = "UID"
                UIDIndex = 0
                ' If the first header entry is a positive number rather than a name, the UID is
                ' read from column 1 and column 0 is never written; with a header starting "UID",
                ' Val gives 0 and the UID is column 0.
                If Val(fields(0)) > 0 Then UIDIndex = 1
                For rowIndex = 1 To rowCount 'iterate through each record row
                    priceUpdate = False
                    fvs = rows(rowIndex).Split(spacer3)
                    X = fvs.GetUpperBound(0) + 1
                    If fvs.Length < 1 Then Exit For
                    ' A negative UID deletes the record with the matching positive UID, e.g. -7
                    ' seeks UID 7; a missing record is ignored, while a failed DeleteRec aborts
                    ' the batch.
                    If Val(fvs(UIDIndex)) < 0 Then 'delete command indicated in uid as negative value
                        'Ignore <info> record to delete...
                        If InStr(LCase(tableName(g)), "info") = 0 Then
                            tableProduct.Seek("=", Val(fvs(UIDIndex)) * (-1))
                            If Not tableProduct.NoMatch Then
                                If DeleteRec(tableProduct) = False Then
                                    Throw New Exception("Error-Deleting " & tableProduct.Name & "-" & errorMessage)
                                End If
                            End If
                        End If
                    Else
                        'check whether record needs to be edited. if yes, edit, else addnew
                        If InStr(LCase(tableName(g)), "info") > 0 Then
                            ' An info table is always edited in place on its first record,
                            ' whatever UID the row carries.
                            tableProduct.MoveFirst()
                            If EditRec(tableProduct) = False Then
                                Throw New Exception("Error-Edit " & tableProduct.Name & "-" & errorMessage)
                            End If
                        Else
                            ' A positive UID must already exist or the batch fails; zero, or a
                            ' non-numeric UID that Val turns into 0, adds a new record.
                            If Val(fvs(UIDIndex)) > 0 Then
                                tableProduct.Seek("=", Val(fvs(UIDIndex)))
                                If Not tableProduct.NoMatch Then
                                    If EditRec(tableProduct) = False Then
                                        Throw New Exception("Error-Edit " & tableProduct.Name & "-" & errorMessage)
                                    End If
                                Else
                                    Throw New Exception("Error Updating: " & tableProduct.Name & "-UID:" & Trim(Str(fvs(UIDIndex))) & " not found...")
                                End If
                            Else
                                If AddNewRec(tableProduct) = False Then
                                    Throw New Exception("Error-AddNew " & tableProduct.Name & "-" & errorMessage)
                                End If
                            End If
                        End If
                        ' Values are written from column UIDIndex to the row's own length, so a
                        ' row shorter than the header leaves the remaining fields unchanged; uid
                        ' and recordcount columns are never written.
                        For af = UIDIndex To X - 1
                            fieldToCheck = LCase(fieldBinding(af))
                            If fieldToCheck <> "uid" And fieldToCheck <> "recordcount" Then
                                ' Type 10 values are cut to the field's Size before trimming, and
                                ' an empty string stores Null rather than empty text.
                                If tableProduct.Fields(fieldToCheck).Type = 10 Then
                                    If fvs(af) > "" Then
                                        tableProduct.Fields(fieldToCheck).Value = Trim(Left(fvs(af), tableProduct.Fields(fieldToCheck).Size) & "")
                                    Else : tableProduct.Fields(fieldToCheck).Value = DBNull.Value
                                    End If
                                Else
                                    If tableProduct.Fields(fieldToCheck).Type = 3 Or tableProduct.Fields(fieldToCheck).Type = 4 Or tableProduct.Fields(fieldToCheck).Type = 5 Or tableProduct.Fields(fieldToCheck).Type = 6 Or tableProduct.Fields(fieldToCheck).Type = 7 Then 'long,int,single,double, currency
                                        ' Numeric columns take Val of the text, so empty or
                                        ' non-numeric input stores 0 rather than Null.
                                        tableProduct.Fields(fieldToCheck).Value = Val(fvs(af) & "")
                                    Else
                                        ' Type 8 values are stored as day, month-name, year text,
                                        ' with a 12-hour time added only when the input contains a
                                        ' colon; input that IsDate rejects leaves the field
                                        ' unchanged.
                                        If tableProduct.Fields(fieldToCheck).Type = 8 Then
                                            If fvs(af) > "" Then
                                                If IsDate(fvs(af)) Then
                                                    Dim dateLocal As Date = CDate(fvs(af))
                                                    If InStr(fvs(af), ":") > 0 Then
                                                        tableProduct.Fields(fieldToCheck).Value = dateLocal.ToString("dd/MMM/yyyy hh:mm:ss tt")
                                                    Else
                                                        tableProduct.Fields(fieldToCheck).Value = dateLocal.ToString("dd/MMM/yyyy")
                                                    End If
                                                End If
                                            Else
                                                tableProduct.Fields(fieldToCheck).Value = DBNull.Value
                                            End If
                                        Else
                                            If tableProduct.Fields(fieldToCheck).Type = 1 Then 'bit
                                                ' Only "true" in any case or -1 count as true and
                                                ' store -1; anything else, including 1 or empty,
                                                ' stores 0.
                                                If LCase(fvs(af)) = "true" Or Val(fvs(af)) = -1 Then
                                                    tableProduct.Fields(fieldToCheck).Value = -1
                                                Else : tableProduct.Fields(fieldToCheck).Value = 0
                                                End If
                                            Else
                                                If fvs(af) > "" Then
                                                    tableProduct.Fields(fieldToCheck).Value = fvs(af)
                                                Else
                                                    tableProduct.Fields(fieldToCheck).Value = DBNull.Value
                                                End If
                                            End If
                                        End If
                                    End If 'numeric fields
                                End If
                                ' Writing any of these four price columns flags the row, so a
                                ' product record gets PriceUpdated set to today below; the flag is
                                ' reset for each row.
                                If fieldToCheck = "price1" Or fieldToCheck = "price2" Or fieldToCheck = "price3" Or fieldToCheck = "pricefretail" Then
                                    priceUpdate = True
                                End If
                            End If
                        Next
                        If LCase(tableName(g)) = "product" Then
                            If priceUpdate Then tableProduct.Fields("PriceUpdated").Value = Now.Date
                        End If
                        If UpdateRec(tableProduct) = False Then Throw New Exception("Error-Update " & tableProduct.Name & "-" & errorMessage)
                    End If
                Next
                tableProduct.Close()
            Next
            ' newValue stays 0 unless a LastPostingUID is incremented, and is written into the
            ' posting log as its reference.
            newValue = 0
            If LCase(db) = "pbs.mdb" Then
                ' For pbs.mdb the posting counter is incremented inside the transaction, so a
                ' failure rolls it back with the data.
                r = dbFile.OpenRecordset("Select LastPostingUID from BusInfo")
                If EditRec(r) = False Then Throw New Exception("Error-Edit " & r.Name & "-" & errorMessage)
                r.Fields("LastPostingUID").Value = Val(r.Fields("LastPostingUID").Value & "") + 1
                newValue = CDbl(r.Fields("LastPostingUID").Value)
                If UpdateRec(r) = False Then Throw New Exception("Error-Update " & r.Name & "-" & errorMessage)
                r.Close()
            End If
            DBEngine.CommitTrans()
            z = 1
            closeDB(dbFile)
            closeDB(dbPBO)
            ' For pbo.mdb the counter lives in pbs.mdb and is incremented after the commit on a
            ' new connection, outside the transaction, and the EditRec and UpdateRec results are
            ' not checked.
            If LCase(db) = "pbo.mdb" Then
                dbPBS = DBEngine.OpenDatabase(dbLocation & "pbs.mdb", False, False, ";pwd=" & dbPwd)
                r = dbPBS.OpenRecordset("Select LastPostingUID from BusInfo")
                EditRec(r)
                r.Fields("LastPostingUID").Value = Val(r.Fields("LastPostingUID").Value & "") + 1
                newValue = CDbl(r.Fields("LastPostingUID").Value)
                UpdateRec(r)
                r.Close()
                closeDB(dbPBS)
            End If

            If LCase(db) = "pbs.mdb" Or LCase(db) = "pbo.mdb" Then
                If Not suppressLogFile Then
                    If Not processingPBSPostLog Then
                        ' The log line has fixed widths: a 16-character timestamp, " PDX ", then
                        ' the posting number right-aligned in 10 characters starting at column 22,
                        ' which is where getPbsPostData reads it back.
                        eventLogRef = RSet(Str(newValue), 10)
                        eventLogText = LSet("DX", 10)
                        ' Line breaks are stripped from the key so each post stays on one log
                        ' line.
                        pbsPostStr2 = Now.ToString("dd/MM/yyyy HH:mm") & " PDX " & eventLogRef & " " & eventLogText & " " & eventLogKey.Replace(vbCr, "").Replace(vbLf, "")
                        updatePBSPostLog(dbLocation, pbsPostStr2)
                    End If
                End If
            End If
            UpdatePBSDataDX = Trim("Success")
        Catch ex As Exception
            PBS.LogError("DataAccess : " & MethodBase.GetCurrentMethod().Name, ex.Message)
            ' Rollback runs only while the transaction is open; once z is 1 the data is committed,
            ' so a later failure in logging or in the pbo.mdb counter still returns Success.
            If z = -1 Then DBEngine.Rollback()
            closeRS(tableProduct)
            closeRS(r)
            closeDB(dbPBS)
            closeDB(dbFile)
            closeDB(dbPBO)
            If z = 1 Then
                UpdatePBSDataDX = Trim("Success")
            Else
                UpdatePBSDataDX = "!" & ex.Message
            End If
        End Try
    End Function
    ''' <summary>
    ''' Makes at most two attempts: a "!" result from the first call is followed by Delay and one
    ''' identical retry, whose result is returned as is. Only the four required arguments are
    ''' passed, so the lock check and posting log always apply.
    ''' </summary>
    Friend Function UpdatePDX(ByVal dx As String, ByVal dxTable As String, ByVal dbLocation As String, ByVal db As String) As String
        UpdatePDX = UpdatePBSDataDX(dx, dxTable, dbLocation, db)
        If Mid(UpdatePDX, 1, 1) = "!" Then
            Delay()
            UpdatePDX = UpdatePBSDataDX(dx, dxTable, dbLocation, db)
        End If
    End Function
End Class
