' Copies schema between two password-protected Access databases opened through DAO's DBEngine with
' the shared dbPwd. It can copy missing tables with their rows, copy missing indexes and fields,
' and add a UID autonumber column and index to tables that lack them. Each function walks the
' TableDefs, Indexes or Fields collections and compares names case-insensitively, then appends
' only what the target lacks. Each function logs failures through PBS.LogError and returns
' "Success" or "!" followed by the exception message. Index copying skips UID; UID indexes are
' built with Access SQL instead, using QuoteTableName to bracket the table name.
Imports System.Web.Services
Imports System.Xml.Serialization
Imports System
Imports System.Data
Imports System.Data.SqlClient
Imports System.Math

Imports Microsoft.Office.Interop

Imports System.Drawing

Imports QuasaNo.PeachOnlineDB

Imports Microsoft.VisualBasic
Imports GemBox.ExcelLite

Imports System.Web.Configuration

Imports System.Web.Script.Services
Imports System.Web.Services.Protocols



Partial Public Class JalneRio
    Inherits System.Web.Services.WebService



#Region "Table Indices"

    'creates indices in a database based on those in a source database
    Friend Function CreatePBSIndexes(ByVal fromDB As String, ByVal toDB As String) As String

        ' Declared outside the Try so the Catch block can hand both databases to closeDB when a
        ' later step throws.
        Dim catFromdb As Microsoft.Office.Interop.Access.Dao.Database
        Dim catTodb As Microsoft.Office.Interop.Access.Dao.Database
        Try

            ' The two False arguments open the file non-exclusive and writable, and the password
            ' goes in the connect string.
            catFromdb = DBEngine.OpenDatabase(fromDB, False, False, ";pwd=" & dbPwd)
            catTodb = DBEngine.OpenDatabase(toDB, False, False, ";pwd=" & dbPwd)
            Dim name As String
            Dim numberOftables As Integer
            Dim numberOfFields As Integer
            Dim aNumberOfFields As Integer
            Dim numberOfIndexes As Integer
            Dim aNumberOfIndexes As Integer
            Dim count As Integer
            Dim indexName As String
            Dim founD As Boolean
            Dim idX As Microsoft.Office.Interop.Access.Dao.Index
            Dim aI As Integer
            Dim i As Integer
            Dim ii As Integer


            ' This is the upper bound of an inclusive For, so a database with no tables gives -1
            ' and the loop body never runs.
            numberOftables = catFromdb.TableDefs.Count - 1
            For i = 0 To numberOftables
                name = catFromdb.TableDefs(i).Name

                ' Skips every name starting with "MS" in any case, so a user table such as
                ' "Msales" is skipped along with the system tables.
                If UCase(Mid(name, 1, 2)) <> "MS" Then

                    numberOfIndexes = catFromdb.TableDefs(i).Indexes.Count - 1
                    ' Looks the table up by name in the target, so a source table missing from the
                    ' target throws here and ends the whole run with "!"; indexes already appended
                    ' to earlier tables stay in place.
                    aNumberOfIndexes = catTodb.TableDefs(name).Indexes.Count
                    ' Despite its name, this holds the full source index count, not an upper bound
                    ' like numberOfIndexes, so the loop below runs from 0 to count-1.
                    numberOfFields = catFromdb.TableDefs(name).Indexes.Count

                    count = 0
                    For ii = 0 To numberOfFields - 1
                        founD = False
                        indexName = catFromdb.TableDefs(name).Indexes.Item(ii).Name
                        ' The target count was read before any appends, so indexes added in this
                        ' pass are not rescanned; all target names are checked with no early exit.
                        For aI = 0 To aNumberOfIndexes - 1
                            If UCase(catTodb.TableDefs(name).Indexes.Item(aI).Name) = UCase(indexName) Then
                                founD = True
                            End If
                        Next
                        If Not founD Then
                            ' UID is left to the SQL-based routines, which can make it unique or
                            ' plain as asked.
                            If UCase(catFromdb.TableDefs(name).Indexes.Item(ii).Name) <> "UID" Then


                                count = count + 1

                                ' Only Name, Fields and Unique are copied, so a source primary key
                                ' arrives in the target as an ordinary index, unique if it was
                                ' unique.
                                idX = New Microsoft.Office.Interop.Access.Dao.Index
                                idX.Name = catFromdb.TableDefs(name).Indexes.Item(ii).Name
                                idX.Fields = catFromdb.TableDefs(name).Indexes.Item(ii).Fields
                                idX.Unique = catFromdb.TableDefs(name).Indexes.Item(ii).Unique
                                ' Appending to the Indexes of a stored TableDef builds the index
                                ' at once, so an error such as duplicate values under Unique
                                ' throws here.
                                catTodb.TableDefs(name).Indexes.Append(idX)


                            End If

                        End If
                    Next


                End If
            Next

            catTodb.Close()
            catFromdb.Close()

            Return "Success"

        Catch ex As Exception
            PBS.LogError(Me.GetType().Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message)
            closeDB(catTodb)
            closeDB(catFromdb)
            ' Callers tell failure from success by the leading "!".
            Return "!" & ex.Message
        Finally
        End Try

    End Function

    'creates indices for a named table
    Friend Function CreatePBSTableIndexes(ByVal fromDB As String, ByVal toDB As String, ByVal tableName As String, Optional ByVal primaryuid As Boolean = False) As String

        Dim catFromdb As Microsoft.Office.Interop.Access.Dao.Database
        Dim catTodb As Microsoft.Office.Interop.Access.Dao.Database
        Try

            catFromdb = DBEngine.OpenDatabase(fromDB, False, False, ";pwd=" & dbPwd)
            catTodb = DBEngine.OpenDatabase(toDB, False, False, ";pwd=" & dbPwd)
            Dim name As String
            Dim numberOftables As Integer
            Dim numberOfFields As Integer
            Dim aNumberOfFields As Integer
            Dim numberOfIndexes As Integer
            Dim aNumberOfIndexes As Integer
            Dim count As Integer
            Dim indexName As String
            Dim founD As Boolean
            Dim idX As Microsoft.Office.Interop.Access.Dao.Index
            Dim aI As Integer
            Dim i As Integer
            Dim ii As Integer
            Dim apost As String
            Dim carot As String
            Dim bar As String

            ' These three characters stand in for escape sequences in the incoming table list; the
            ' one stored in bar becomes the list separator.
            apost = Chr(149)
            carot = Chr(151)
            bar = Chr(155)

            ' Decodes the table list: "^" becomes "&", "`" becomes "<", and the "~" pairs become
            ' the characters above. For example, "Orders~|Order^Lines" becomes "Orders", bar,
            ' "Order&Lines", which the split then turns into two names.
            tableName = tableName.Replace("^", "&").Replace("`", "<")
            tableName = tableName.Replace("~~", apost)
            tableName = tableName.Replace("~_", carot)
            tableName = tableName.Replace("~|", bar)

            ' An empty argument yields one empty name, and looking that name up in TableDefs
            ' throws, so the call returns "!".
            Dim tableNames() As String = tableName.Split(bar)

            For Each name In tableNames

                numberOfFields = catFromdb.TableDefs(name).Indexes.Count
                ' Read before the UID index is created below, so that new index is not in the
                ' count; this does no harm because UID is skipped when copying.
                aNumberOfIndexes = catTodb.TableDefs(name).Indexes.Count

                ' The UID index is created first, and any error is discarded, for example when the
                ' index already exists, the table has no UID column, or QuoteTableName rejects the
                ' name. The loop then goes on with the other indexes.
                Try
                    ' primaryuid chooses between a unique and a plain UID index.
                    If Not primaryuid Then
                        catTodb.Execute("CREATE INDEX UID ON " & QuoteTableName(name) & " (UID)")
                    Else
                        catTodb.Execute("CREATE UNIQUE INDEX UID ON " & QuoteTableName(name) & " (UID)")
                    End If
                Catch ex As Exception

                End Try

                ' The same name-matching copy as in CreatePBSIndexes, limited to the listed
                ' tables.
                For ii = 0 To numberOfFields - 1
                    founD = False
                    indexName = catFromdb.TableDefs(name).Indexes.Item(ii).Name

                    For aI = 0 To aNumberOfIndexes - 1
                        If UCase(catTodb.TableDefs(name).Indexes.Item(aI).Name) = UCase(indexName) Then
                            founD = True
                        End If
                    Next
                    If Not founD Then
                        If UCase(catFromdb.TableDefs(name).Indexes.Item(ii).Name) <> "UID" Then

                            idX = New Microsoft.Office.Interop.Access.Dao.Index
                            idX.Name = catFromdb.TableDefs(name).Indexes.Item(ii).Name
                            idX.Fields = catFromdb.TableDefs(name).Indexes.Item(ii).Fields
                            idX.Unique = catFromdb.TableDefs(name).Indexes.Item(ii).Unique
                            catTodb.TableDefs(name).Indexes.Append(idX)

                        End If

                    End If
                Next

            Next

            catTodb.Close()
            catFromdb.Close()

            Return "Success"

        Catch ex As Exception
            PBS.LogError(Me.GetType().Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message)
            closeDB(catTodb)
            closeDB(catFromdb)
            Return "!" & ex.Message
        Finally
        End Try

    End Function

    'creates named index for a named table
    Friend Function CreatePBSTableIndex(ByVal fromDB As String, ByVal toDB As String, ByVal tableName As String, ByVal indexName As String, Optional ByVal primaryuid As Boolean = False) As String

        Dim catFromdb As Microsoft.Office.Interop.Access.Dao.Database
        Dim catTodb As Microsoft.Office.Interop.Access.Dao.Database
        Try

            catFromdb = DBEngine.OpenDatabase(fromDB, False, False, ";pwd=" & dbPwd)
            catTodb = DBEngine.OpenDatabase(toDB, False, False, ";pwd=" & dbPwd)

            Dim idX As Microsoft.Office.Interop.Access.Dao.Index

            Dim aI As Integer

            ' For UID the index is built by SQL, and any error is discarded, so the function still
            ' reaches "Success" when nothing was created.
            If UCase(indexName) = "UID" Then
                Try
                    If Not primaryuid Then
                        catTodb.Execute("CREATE INDEX UID ON " & QuoteTableName(tableName) & " (UID)")
                    Else
                        catTodb.Execute("CREATE UNIQUE INDEX UID ON " & QuoteTableName(tableName) & " (UID)")
                    End If
                Catch ex As Exception

                End Try
            Else


                idX = New Microsoft.Office.Interop.Access.Dao.Index
                ' Item(indexName) looks the index up by name, so an unknown name throws. The
                ' target is not checked first, so an index that already exists there makes Append
                ' throw.
                idX.Name = catFromdb.TableDefs(tableName).Indexes.Item(indexName).Name
                idX.Fields = catFromdb.TableDefs(tableName).Indexes.Item(indexName).Fields
                idX.Unique = catFromdb.TableDefs(tableName).Indexes.Item(indexName).Unique
                catTodb.TableDefs(tableName).Indexes.Append(idX)


            End If

            catTodb.Close()
            catFromdb.Close()

            Return "Success"

        Catch ex As Exception
            PBS.LogError(Me.GetType().Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message)
            closeDB(catTodb)
            closeDB(catFromdb)
            Return "!" & ex.Message
        Finally
        End Try

    End Function

#End Region

#Region "Create Tables"

    'creates tables in the database from a source database
    Friend Function CreatePBSTables(ByVal fromdb As String, ByVal todb As String) As String

        ' Both databases are opened inside the Try, so the Catch has no handle with which to close
        ' them.
        Try
            Dim catfrmDb As Microsoft.Office.Interop.Access.Dao.Database = DBEngine.OpenDatabase(fromdb, False, False, ";pwd=" & dbPwd)

            Dim cattodB As Microsoft.Office.Interop.Access.Dao.Database = DBEngine.OpenDatabase(todb, False, False, ";pwd=" & dbPwd)
            Dim name As String
            Dim numberOftables As Integer
            Dim anumberOftables As Integer
            Dim founD As Boolean
            Dim aI As Integer
            Dim i As Integer
            Dim sql As String

            numberOftables = catfrmDb.TableDefs.Count - 1
            ' The target table count is read once; tables created in this loop are not rescanned,
            ' which is fine because each source name comes up only once.
            anumberOftables = cattodB.TableDefs.Count - 1

            For i = 0 To numberOftables
                founD = False
                name = catfrmDb.TableDefs(i).Name

                If UCase(Mid(name, 1, 2)) <> "MS" Then
                    For aI = 0 To anumberOftables
                        If UCase(cattodB.TableDefs(aI).Name) = UCase(catfrmDb.TableDefs(i).Name) Then
                            founD = True
                        End If
                    Next
                    If Not founD Then


                        ' An Access make-table query run in the source writes a new table with the
                        ' source's columns and rows into the target file named by IN. It does not
                        ' bring indexes, which the index functions add later.
                        sql = "SELECT [" & name & "].* INTO [" & name & "] IN '" & todb & "' FROM [" & name & "]"

                        catfrmDb.Execute(sql)

                    End If

                End If
            Next

            cattodB.Close()
            catfrmDb.Close()

            Return "Success"

        Catch ex As Exception
            PBS.LogError(Me.GetType().Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message)
            Return "!" & ex.Message
        Finally
        End Try

    End Function

#End Region


#Region "Create Table UIDs "

    Friend Function CreateTableUIDs(ByVal dbLocation As String, ByVal db As String) As String

        Dim noOfTables As Integer
        Dim tableName As String
        Dim tableName1 As String
        ' Slots 1 to 200 are used and slot 0 stays empty, so a database with more than 200 tables
        ' lacking UID throws once the count passes 200, and the call returns "!".
        Dim aAtable(200) As String

        Try
            Dim numberOfIndexes As Integer
            Dim aNumberOfFields As Integer
            Dim numberOfFields As Integer

            Dim countA As Integer
            Dim counTable As Integer
            Dim adB As Microsoft.Office.Interop.Access.Dao.Database
            Dim anIndexName As String
            countA = 0
            ' The file path is the folder and file name joined with a backslash.
            adB = DBEngine.OpenDatabase(dbLocation & "\" & db, False, False, ";pwd=" & dbPwd)
            noOfTables = adB.TableDefs.Count - 1

            For counTable = 0 To noOfTables
                ' The uppercase copy is the one stored in aAtable and used in the SQL below.
                tableName1 = UCase(adB.TableDefs(counTable).Name)
                ' Besides the "MS" prefix, any table whose name contains "INFO" is left alone.
                If UCase(Mid(tableName1, 1, 2)) <> "MS" And InStr(tableName1, "INFO") = 0 Then

                    numberOfFields = adB.TableDefs(tableName1).Fields.Count
                    Dim foundAUID As Boolean
                    foundAUID = False

                    For aNumberOfFields = 0 To numberOfFields - 1

                        anIndexName = adB.TableDefs(tableName1).Fields.Item(aNumberOfFields).Name
                        If UCase(anIndexName) = "UID" Then
                            foundAUID = True
                        End If

                    Next

                    If Not foundAUID Then
                        countA += 1
                        ' countA is raised before the store, so entries run from 1 to countA,
                        ' matching the J loops.
                        aAtable(countA) = tableName1
                    End If

                End If
            Next

            adB.Close()

            ' Each phase works on a fresh open of the file, after the previous phase's changes
            ' have been written.
            adB = DBEngine.OpenDatabase(dbLocation & "\" & db, False, False, ";pwd=" & dbPwd)

            For J = 1 To countA
                tableName = aAtable(J)
                Try
                    ' COUNTER is Access's autonumber type, so existing rows are numbered as the
                    ' column is added. A failure on one table is discarded, and the remaining
                    ' tables are still processed.
                    adB.Execute("ALTER TABLE " & QuoteTableName(tableName) & " ADD COLUMN UID COUNTER ")
                Catch ex As Exception

                End Try
            Next

            adB.Close()

            adB = DBEngine.OpenDatabase(dbLocation & "\" & db, False, False, ";pwd=" & dbPwd)

            ' The array is reused for the second list; entries above the new countA are left over
            ' and never read.
            countA = 0

            ' Reuses the table count from the first pass, since adding columns creates no tables.
            For counTable = 0 To noOfTables

                tableName1 = UCase(adB.TableDefs(counTable).Name)
                If UCase(Mid(tableName1, 1, 2)) <> "MS" And InStr(tableName1, "INFO") = 0 Then


                    ' This pass looks for an index named UID rather than a field, so it also
                    ' catches tables that already had a UID column but no index on it.
                    numberOfIndexes = adB.TableDefs(tableName1).Indexes.Count

                    Dim foundIUID As Boolean
                    foundIUID = False

                    For aNumberOfFields = 0 To numberOfIndexes - 1

                        anIndexName = adB.TableDefs(tableName1).Indexes.Item(aNumberOfFields).Name
                        If UCase(anIndexName) = "UID" Then
                            foundIUID = True
                        End If

                    Next

                    If Not foundIUID Then
                        countA += 1
                        aAtable(countA) = tableName1
                    End If


                End If

            Next

            adB.Close()

            adB = DBEngine.OpenDatabase(dbLocation & "\" & db, False, False, ";pwd=" & dbPwd)

            For J = 1 To countA
                tableName = aAtable(J)
                Try
                    ' Always a plain, non-unique index, unlike the primaryuid option of the index
                    ' copiers.
                    adB.Execute("CREATE INDEX UID ON " & QuoteTableName(tableName) & " (UID)")
                Catch ex As Exception

                End Try
            Next


            adB.Close()

            Return "Success"
        Catch ex As Exception
            PBS.LogError(Me.GetType().Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message)
            Return "!" & ex.Message
        Finally
        End Try


    End Function
#End Region

    'creates fields in a database based on the fields in a source database
    Friend Function AddTableFields(ByVal fromDB As String, ByVal toDB As String, ByVal tableName As String, ByVal fieldNames As String) As String

        ' Starting as Nothing means the Finally passes Nothing to closeDB when an open fails.
        Dim catFromdb As Microsoft.Office.Interop.Access.Dao.Database = Nothing
        Dim catTodb As Microsoft.Office.Interop.Access.Dao.Database = Nothing
        Try

            catFromdb = DBEngine.OpenDatabase(fromDB, False, False, ";pwd=" & dbPwd)
            catTodb = DBEngine.OpenDatabase(toDB, False, False, ";pwd=" & dbPwd)
            Dim numberOftables As Integer
            Dim numberOfFields As Integer
            Dim aNumberOfFields As Integer
            Dim count As Integer
            Dim fieldName As String
            Dim founD As Boolean
            Dim aI As Integer
            Dim i As Integer

            ' "ALL" in any case, or an empty string, copies every source field the target lacks;
            ' any other value is taken as a field list.
            If UCase(fieldNames) = "ALL" Or UCase(fieldNames) = "" Then

                numberOfFields = catFromdb.TableDefs(tableName).Fields.Count
                aNumberOfFields = catTodb.TableDefs(tableName).Fields.Count


                For i = 0 To numberOfFields - 1
                    founD = False
                    fieldName = catFromdb.TableDefs(tableName).Fields.Item(i).Name

                    ' Stops at the first case-insensitive match.
                    For aI = 0 To aNumberOfFields - 1
                        If UCase(catTodb.TableDefs(tableName).Fields.Item(aI).Name) = UCase(fieldName) Then
                            founD = True
                            Exit For
                        End If
                    Next
                    If Not founD Then
                        If UCase(catFromdb.TableDefs(tableName).Fields.Item(i).Name) <> "UID" Then


                            count = count + 1

                            Dim fld As Microsoft.Office.Interop.Access.Dao.Field
                            fld = New Microsoft.Office.Interop.Access.Dao.Field
                            ' Only Name, Type and Size are carried over, so properties such as
                            ' defaults or Required take the target's defaults.
                            fld.Name = catFromdb.TableDefs(tableName).Fields.Item(i).Name
                            fld.Type = catFromdb.TableDefs(tableName).Fields.Item(i).Type
                            fld.Size = catFromdb.TableDefs(tableName).Fields.Item(i).Size

                            catTodb.TableDefs(tableName).Fields.Append(fld)

                        End If

                    End If
                Next

            Else
                ' All spaces are removed before splitting on commas, so "City, Zip Code" becomes
                ' "City" and "ZipCode".
                Dim flDs() As String = fieldNames.Replace(" ", "").Split(",")
                aNumberOfFields = flDs.Length
                ' Listed fields are not checked against the target and UID is not excluded. A
                ' field already present makes Append throw, which stops the remaining names, while
                ' fields appended before it stay.
                For i = 0 To aNumberOfFields - 1
                    Dim fld As Microsoft.Office.Interop.Access.Dao.Field
                    fld = New Microsoft.Office.Interop.Access.Dao.Field
                    fld.Name = catFromdb.TableDefs(tableName).Fields.Item(flDs(i)).Name
                    fld.Type = catFromdb.TableDefs(tableName).Fields.Item(flDs(i)).Type
                    fld.Size = catFromdb.TableDefs(tableName).Fields.Item(flDs(i)).Size

                    catTodb.TableDefs(tableName).Fields.Append(fld)


                Next


            End If

            ' The Finally still runs after this Return, so both databases are closed on every
            ' path.
            Return "Success"

        Catch ex As Exception
            PBS.LogError(Me.GetType().Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message)
            Return "!" & ex.Message
        Finally
            closeDB(catTodb)
            closeDB(catFromdb)
        End Try

    End Function

    'wraps a table name in brackets for use in Access SQL
    Private Shared Function QuoteTableName(ByVal tableName As String) As String
        ' A name that is Nothing or contains a bracket throws, and the caller's surrounding Try
        ' catches the exception. Otherwise the name is wrapped, so "Order Lines" becomes "[Order
        ' Lines]".
        If tableName Is Nothing OrElse tableName.IndexOf("]"c) >= 0 OrElse tableName.IndexOf("["c) >= 0 Then
            Throw New ArgumentException("Invalid table name.", "tableName")
        End If
        Return "[" & tableName & "]"
    End Function

End Class
