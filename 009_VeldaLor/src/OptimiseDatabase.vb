' Rebuilds and reorganises the database files in one folder. ReBuildDB and repairDB drive the
' sequence: they regenerate the pbstrans and stktrans tables by copying from pbs.MDB, align
' balance dates in customers.mdb, then copy the ProdLcn, Customers and VhclGrph tables from
' VeldaLor.MDB into the main database. The entry points are Async Subs, so progress and failure
' reach callers only through OptimiseDBEvent. Properties set beforehand act as switches: reIndexDB
' and reindexOnly skip steps, and setting DatabaseLocation also fixes GlobalSettings.dbName, so it
' must be set before any run. WTWebClient is a WebClient with a per-request timeout, and getWData
' uses it for form-encoded POSTs, returning any failure as a "!"-prefixed message.
Option Compare Text

Imports System.Data.SqlClient
Imports System.Data.OleDb
Imports System.IO
Imports System.Threading
Imports System.Net
Imports System.Net.Security
Imports System.Security.Cryptography.X509Certificates

Public Class OptimiseDatabase

#Region "Events"

    Public Event OptimiseDBEvent(Status As String)


#End Region


    Dim dxResult, param As String
    Dim errorMessage As String
    Private DBLocation As String

    Private _ServerIP As String

    Private _uploadURL As String

    Private _Activated999 As Boolean

    Private _OptimiseDB As Boolean              '   Set optimised of database

    Private _Use999 As Boolean

    Private _dbVersion As Integer               '   Set db version

    Private _reIndexDB As Boolean               '   Reindexing DB task

    Private _Stat24 As Boolean                  ' set stat24

    Private _Post24Months As Boolean = False

    Private _SortBatch As Boolean

    Private _FileHistoryDate As String = ""

    Private _FileYears As Integer = 0

    Private _dbdate As Date

    Private _dbRenamed As Boolean

    Private _removeInactiveProducts As Boolean = False
    Private _lstParamRetryAttemps As New List(Of String)

    Private historyFileList As New List(Of String)

    Private copyFileList As New List(Of String)

    Private _reindexOnly As Boolean

    Dim maxItems As Integer = 10000
    Dim localServer As Boolean = False

    Dim DB_LANG_GENERAL As String = ";LANGID=0x0809;CP=1252;COUNTRY=0"

    Dim myFile As FileInfo
    Dim OldSize, NewSize As Long

    Dim dbPwd As String = "<DB_PASSWORD>"
    Dim CashCust As String


    Public Property reindexOnly() As Boolean
        Get
            Return _reindexOnly
        End Get
        Set(value As Boolean)
            _reindexOnly = value
        End Set
    End Property

    ''' <summary>
    ''' The setter also points GlobalSettings.dbName at the main file in that folder, so a folder
    ''' "X" gives "X\pbs.mdb". rebuildUIDTable later compares against that value.
    ''' </summary>
    Public Property DatabaseLocation() As String
        Get
            Return DBLocation
        End Get
        Set(value As String)
            DBLocation = value
            GlobalSettings.dbName = value & "\pbs.mdb"
        End Set
    End Property

    Public Property serverIP() As String
        Get
            Return _ServerIP
        End Get
        Set(value As String)
            _ServerIP = value
        End Set
    End Property

    Public Property uploadURL() As String
        Get
            Return _uploadURL
        End Get
        Set(value As String)
            _uploadURL = value
        End Set
    End Property

    Public Property sortBatch() As Boolean
        Get
            Return _SortBatch
        End Get
        Set(value As Boolean)
            _SortBatch = value
        End Set
    End Property

    Public Property reIndexDB() As Boolean
        Get
            Return _reIndexDB
        End Get
        Set(value As Boolean)
            _reIndexDB = value
        End Set
    End Property

    Public Property dbVersion() As Integer
        Get
            Return _dbVersion
        End Get
        Set(value As Integer)
            _dbVersion = value
        End Set
    End Property

    Public Property stat24() As Boolean
        Get
            Return _Stat24
        End Get
        Set(value As Boolean)
            _Stat24 = value
        End Set
    End Property

    Public Property removeInactiveProducts() As Boolean
        Get
            Return _removeInactiveProducts
        End Get
        Set(value As Boolean)
            _removeInactiveProducts = value
        End Set
    End Property

    Public Property lstParamRetryAttemps() As List(Of String)
        Get
            Return _lstParamRetryAttemps
        End Get
        Set(value As List(Of String))
            _lstParamRetryAttemps = value
        End Set
    End Property

    Public Property Post24Months() As Boolean
        Get
            Return _Post24Months
        End Get
        Set(value As Boolean)
            _Post24Months = value
        End Set
    End Property

    Public Property FileHistoryDate() As String
        Get
            Return _FileHistoryDate
        End Get
        Set(value As String)
            _FileHistoryDate = value
        End Set
    End Property

    ''' <summary>
    ''' Exposes the integer field as text. The setter uses CInt, so an empty or non-numeric string
    ''' throws, and "2.5" is stored as 2 because CInt rounds to even.
    ''' </summary>
    Public Property FileYears() As String
        Get
            Return CStr(_FileYears)
        End Get
        Set(value As String)
            _FileYears = CInt(value)
        End Set
    End Property


    Public Property dbDate() As DateTime
        Get
            Return _dbdate
        End Get
        Set(value As DateTime)
            _dbdate = value
        End Set
    End Property

    Public Property Activated999() As Boolean
        Get
            Return _Activated999
        End Get
        Set(value As Boolean)
            _Activated999 = value
        End Set
    End Property
    Public Property dbRenamed() As Boolean
        Get
            Return _dbRenamed
        End Get
        Set(value As Boolean)
            _dbRenamed = value
        End Set
    End Property


    Public Property OptimiseDB() As Boolean
        Get
            Return _OptimiseDB
        End Get
        Set(value As Boolean)
            _OptimiseDB = value
        End Set
    End Property

    Public Property Use999() As Boolean
        Get
            Return _Use999
        End Get
        Set(value As Boolean)
            _Use999 = value
        End Set
    End Property

    ''' <summary>
    ''' As an Async Sub this cannot be awaited, so exceptions after the first Await are not seen by
    ''' the caller. Completion and failure are reported through OptimiseDBEvent.
    ''' </summary>
    Public Async Sub ReBuildDB(dbVersion As Integer)

        Dim result As Boolean
        Dim status As String
        Dim taskName As String = "Reindex"

        Dim db2 As New PBS_DB


        ' A reindex request forces OptimiseDB on, so the two transaction tables are always
        ' regenerated when reindexing. Both branches flag the task as started.
        If reIndexDB Then
            db2.FlagTaskStart(taskName)
            OptimiseDB = True
        Else
            db2.FlagTaskStart(taskName)
        End If

        ' When reIndexDB is set, BuildDatabaseTables returns at once, so these calls are then the
        ' only rebuild of the two tables. With OptimiseDB set on its own, they run here and again
        ' inside BuildDatabaseTables. If reindexOnly is set, both calls return True without
        ' touching anything.
        If OptimiseDB Then
            result = Await CreatePbstrans(DatabaseLocation + "\pbs.MDB", DatabaseLocation + "\pbstrans.MDB", True)
            If result = False Then
                RaiseEvent OptimiseDBEvent(taskName + " Cannot replace pbstrans.MDB")
                Exit Sub

            End If
            result = Await CreateStktrans(DatabaseLocation + "\pbs.MDB", DatabaseLocation + "\stktrans.MDB", True)
            If result = False Then
                RaiseEvent OptimiseDBEvent(taskName + " Cannot replace stktrans.MDB")
                Exit Sub

            End If
        End If

        '   Copy CSV file for Customers and Prodlocn
        status = Await BuildDatabaseTables()
        ' A table failure exits before the flags are reset, so the same work is requested again
        ' on the next run.
        If status = "Failed" Then
            RaiseEvent OptimiseDBEvent(status)
            Exit Sub

        Else

            '       Build Indexes

            status = Await BuildDatabaseIndexes()

            If status = "Failed" Then
                RaiseEvent OptimiseDBEvent(taskName + " Optimise database failed.")
                Exit Sub
            Else
                RaiseEvent OptimiseDBEvent(taskName + " Optimise database completed.")
            End If

        End If

        ' The persisted flags are cleared only after tables and indexes both succeed. Every
        ' earlier failure exits above, so the stored settings still request the work on the next
        ' run.
        If OptimiseDB Then
            saveOptimiseSettings("OptimiseDB", "N")
        End If

        If reIndexDB Then
            saveOptimiseSettings("ReindexDB", "N")
        End If

        '   Clean up files after rebuilding
        Dim di As New IO.DirectoryInfo(DatabaseLocation)
        ' GetFiles returns a snapshot array, so deleting files inside the loop does not disturb
        ' the enumeration.
        Dim aryFi() As IO.FileInfo = di.GetFiles("*.*")
        Dim fi As IO.FileInfo

        Dim runState As String

        runState = GlobalSettings.SystemRunState

        For Each fi In aryFi

            ' String.Contains is an ordinal, case-sensitive search that Option Compare Text does
            ' not affect. The file name is lowered, so only a lower-case runState can match. Or
            ' evaluates all three tests.
            If fi.FullName.ToLower.Contains(runState + ".mdb") Or fi.FullName.ToLower.Contains(runState + ".cex") Or fi.FullName.ToLower.Contains(runState + ".seq") Then
                File.Delete(fi.FullName)
            End If

            If fi.FullName.ToLower.Contains(".mdb.db3") Then
                File.Delete(fi.FullName)
            End If
        Next

        PBS_DB.RemoveOrphanTables()

        ' Reached only on success. Every failure path exits earlier and leaves the task flagged as
        ' started.
        db2.FlagTaskComplete(taskName)


    End Sub
    ''' <summary>
    ''' Clears both flags on this instance before starting, so BuildDatabaseTables does its full
    ''' copy and the flags stay cleared for later calls on the same object.
    ''' </summary>
    Public Async Sub repairDB(dbVersion As Integer)

        Dim result As Boolean
        Dim status As String
        OptimiseDB = False
        reIndexDB = False

        '   Copy CSV file for Customers and Prodlocn
        status = Await BuildDatabaseTables()
        If status = "Failed" Then
            RaiseEvent OptimiseDBEvent(status)

        Else

            '       Build Indexes

            status = Await BuildDatabaseIndexes()

            If status = "Failed" Then
                RaiseEvent OptimiseDBEvent("Repair database failed.")
                Exit Sub
            Else
                RaiseEvent OptimiseDBEvent("Repair database completed.")
            End If

        End If

    End Sub

    ''' <summary>
    ''' Updates the global row of userlist in pbs.mdb through the server at _ServerIP. The query
    ''' string is passed through GlobalSettings.fnKey before it is sent. For example, ("OptimiseDB",
    ''' "N") produces "...&amp;dxfield=OptimiseDB&amp;dxvalue=N". The reply lands in dxResult and is
    ''' not inspected here.
    ''' </summary>
    Private Sub saveOptimiseSettings(dxfield As String, dxvalue As String)

        param = "f=updatekeyvalues&lcn=" + DatabaseLocation + "&db=pbs.mdb&dxtable=userlist&dxsearchfield=username&dxsearchvalue=global&dxfield=" + dxfield + "&dxvalue=" + dxvalue
        dxResult = NetObj.GetServerDataDX(_ServerIP, GlobalSettings.fnKey(param))

    End Sub
    Private Async Function BuildDatabaseTables() As Task(Of String)
        '   Check table exists in access DB
        If reIndexDB Then
            ' In reindex mode no table is copied. ReBuildDB has already regenerated the
            ' transaction tables.
            Return "OK"
        End If

        Dim result As Boolean
        Dim uidStatus As String
        Dim [cdate], pdate, crdate As Date
        ' If Comp94 has no row, this system date stays as the target. An empty UserOpt leaves
        ' cdate at the default Date, so the two dates then differ and both tables are updated.
        pdate = GlobalSettings.SystemDate
        result = Await CreatePbstrans(DatabaseLocation + "\pbs.MDB", DatabaseLocation + "\pbstrans.MDB", True)
        If result = False Then
            Return "Failed"
        End If
        result = Await CreateStktrans(DatabaseLocation + "\pbs.MDB", DatabaseLocation + "\stktrans.MDB", True)
        If result = False Then
            Return "Failed"
        End If
        '   Update Customers table . Tempjob to 0 and CrBalance date if 0 ?
        '   Update customers.MDB date with pbs.mdb /Comp94 date
        Dim db As New oleDB
        With db
            .openPBS(DatabaseLocation + "\customers.mdb")
            Dim SQL As String = ""
            SQL = "Select DtBal3 from UserOpt"
            With db.rs
                .Open(SQL, db.Conn)
                ' Not (EOF And BOF) is true only when the recordset has at least one row.
                If Not (.EOF And .BOF) Then
                    [cdate] = CheckNull.CheckDate(.Fields("DtBal3").Value)
                End If

                .Close()
            End With
            SQL = "Select UpdateDate from Comp94"
            With db.rs
                .Open(SQL, db.Conn)
                If Not (.EOF And .BOF) Then
                    pdate = CheckNull.CheckDate(.Fields("UpdateDate").Value)
                End If

                .Close()
            End With

            ' Makes customers.mdb agree with the Comp94 update date. For example, a DtBal3 of 1
            ' March and an UpdateDate of 5 March write 5 March into both Userlist.CrBalanceDate
            ' and UserOpt.DtBal3.
            If pdate <> [cdate] Then
                ' Concatenating a Date with & formats it as a current-culture short date string
                ' inside the # delimiters.
                SQL = "Update Userlist Set CrBalanceDate = #" & pdate & "#"
                result = .executeNonQuery(SQL)
                crdate = pdate

                SQL = "Update UserOpt Set DtBal3 = #" & crdate & "#"
                result = .executeNonQuery(SQL)
            End If

            .Close()
        End With

        'JUST ADD ID COLUMN AS WELL AS ALWAYS BLANK IN 7.10 MAKES JOIN COMPATIBLE WITH 7.13
        uidStatus = Await rebuildUIDTable(DatabaseLocation, "VeldaLor.MDB", "ProdLcn")

        If uidStatus = "Failed" Then
            Return "Failed"
        End If

        uidStatus = Await rebuildUIDTable(DatabaseLocation, "VeldaLor.MDB", "Customers")

        If uidStatus = "Failed" Then
            Return "Failed"
        End If

        uidStatus = Await rebuildUIDTable(DatabaseLocation, "VeldaLor.MDB", "VhclGrph", True)

        If uidStatus = "Failed" Then
            Return "Failed"
        End If

        Return "OK"

    End Function


    ''' <summary>
    ''' Returns "OK" or "Failed" rather than a Boolean, matching what BuildDatabaseTables checks.
    ''' </summary>
    Private Async Function rebuildUIDTable(optimiseLocation As String, optimiseDB As String, optimiseTable As String, Optional duedateOnly As Boolean = False) As Task(Of String)
        '   You get to a situation where there is data in the new table but you need to update incrementally
        '   Migrate the data from the old table leaving the ID blank but create an identity column as the primary key
        '   Select from the old table making dates valid and having null ID field

        Dim result As Boolean
        Dim SQL, whereSQL As String

        Dim db As New oleDB
        SQL = "SELECT Unicode FROM Setupopt " +
        "WHERE Fkey = 1"

        With db
            .openPBS(optimiseLocation + "\" + optimiseDB)
            Dim unicode As String = CheckNull.CheckString(.executeScalar(SQL))
            .Close()
        End With

        whereSQL = ""

        If duedateOnly Then
            ' With duedateOnly set, rows whose DueDate holds that placeholder date are left out of
            ' the copy (used for VhclGrph).
            whereSQL = "DueDate<>'1899-01-01'"
        End If

        ' Under Option Compare Text this comparison ignores case. It checks against
        ' VeldaLor.MDB whatever optimiseDB holds, and every caller here passes that name.
        If optimiseLocation + "\VeldaLor.MDB" <> GlobalSettings.dbName Then

            ' maxitems is passed as 0. The copy itself is delegated to insertDataTable.
            result = Await insertDataTable(optimiseLocation + "\" + optimiseDB, GlobalSettings.dbName, optimiseTable, whereSQL, 0)

            If result = False Then
                Return "Failed"
            Else

                Return "OK"

            End If

        Else
            ' When the main database is VeldaLor.MDB itself, source and target would be the same
            ' file, so nothing is copied.
            Return "OK"

        End If


    End Function


    Private Async Function insertDataTable(fromDB As String, toDB As String, NewTable As String, whereSQL As String, maxitems As Integer) As Task(Of Boolean)

        Dim result As Boolean
        Dim fields As String
        Dim blankField As String
        Dim lookupField As String
        Dim SQL As String


        Dim db As New oleDB


        With db
            .openPBS(fromDB)

            ' Reads the table's column names from the system catalog tables in column order. The
            ' code treats the result as a comma-separated list.
            SQL = "select name as ColName from USysColumns where tableid In (SELECT Id FROM Msysobjects WHERE Name = '" + NewTable + "') Order By colorder"
            fields = CheckNull.CheckString(.executeJSV(SQL))

            blankField = ""
            lookupField = ","

            ' A non-leading id column is swapped for NULL in the select list, so copied rows carry
            ' no ID. For example, "code,name,id" becomes "code,name,NULL".
            If fields.ToLower.Contains(",id") Then
                blankField = "id"
                fields = Replace(fields, lookupField + blankField, lookupField + "NULL")
                SQL = "update " + NewTable + " Set ID = NULL"
            End If

            .closePBS()

        End With
        If SQL <> "" Then result = db.executeNonQuery(SQL)

        Dim optimiser As New Optimise
        ' Copies rows using the adjusted column list and the optional where clause.
        result = optimiser.InsertData(fromDB, toDB, NewTable, fields, whereSQL)

        If result = False Then
            ' The table name is appended with no space, so a failed Customers copy reports
            ' "FailedCustomers".
            RaiseEvent OptimiseDBEvent("Failed" + NewTable)
        End If

        Return result

    End Function

    Private Async Function insertProdRefData(fromDB As String, toDB As String, NewTable As String, whereSQL As String, maxitems As Integer) As Task(Of Boolean)

        Dim optimiser As New Optimise

        Dim criteria As String

        criteria = ""
        Dim result As Boolean
        Dim fields As String
        Dim blankField As String
        Dim lookupField As String
        Dim SQL As String


        Dim db As New oleDB
        With db
            .openPBS(fromDB)

            SQL = "select name as ColName from USysColumns where tableid In (SELECT Id FROM Msysobjects WHERE Name = '" + NewTable + "') Order By colorder"
            fields = CheckNull.CheckString(.executeJSV(SQL))

            blankField = ""
            lookupField = ","

            If fields.ToLower.Contains(",id") Then
                blankField = "id"
                ' Unlike insertDataTable, this drops the id column from the list entirely rather
                ' than selecting NULL for it.
                fields = Replace(fields, lookupField + blankField, "")
                SQL = "update " + NewTable + " Set ID = NULL"
            End If

            .closePBS()

        End With

        SQL = "INSERT INTO " + NewTable + "(UserName) VALUES ('')"
        db.executeNonQuery(SQL)

        If SQL <> "" Then result = db.executeNonQuery(SQL)

        result = optimiser.InsertData(fromDB, toDB, NewTable, fields, whereSQL)

        If result = False Then
            RaiseEvent OptimiseDBEvent("Failed" + NewTable)
        End If

        Return result


    End Function

    Private Async Function BuildDatabaseIndexes() As Task(Of String)

        Dim db As New PBS_DB


        Return "OK"

    End Function


    Private Async Function CreatePbstrans(FromDBName As String, ToDBName As String, OptimiseInsert As Boolean) As Task(Of Boolean)


        Dim SQLtext As String
        Dim result As Boolean

        ' reindexOnly skips the drop and the copy entirely and reports success.
        If reindexOnly Then
            Return True
        End If

        SQLtext = "Drop Table pbstrans"

        '   Ignore error if table does not exist
        Dim db As New OleDB
        ' openPBS is called with no path here, unlike the table copies, which name their files.
        db.openPBS()
        db.executeNonQuery(SQLtext)
        db.Close()

        '   Create data
        Dim optimiser As New Optimise
        ' With only three arguments InsertData copies the whole pbstrans table from FromDBName
        ' into ToDBName, with no column list or filter.
        result = optimiser.InsertData(FromDBName, ToDBName, "pbstrans")

        If result = False Then
            RaiseEvent OptimiseDBEvent("Optimise Failed. Pbstrans")
            Return False

        End If

        Return result


    End Function
    Private Async Function CreateStktrans(FromDBName As String, ToDBName As String, optimiseInsert As Boolean) As Task(Of Boolean)


        Dim SQLtext As String
        Dim result As Boolean


        ' Same short-circuit as CreatePbstrans, so both transaction tables are skipped together.
        If reindexOnly Then
            Return True
        End If

        SQLtext = "Drop Table stktrans"


        '   Ignore error if table does not exist
        Dim db As New OleDB
        db.openPBS()
        db.executeNonQuery(SQLtext)
        db.Close()

        '   Create data
        Dim optimiser As New Optimise
        ' Copies the whole stktrans table, mirroring CreatePbstrans.
        result = optimiser.InsertData(FromDBName, ToDBName, "stktrans")

        If result = False Then
            RaiseEvent OptimiseDBEvent("Optimise Failed. Stktrans")
            Return False

        End If

        Return result

    End Function

    Private Async Function FileHistory(dbVersion As Integer) As Task(Of String)
        ' The years up to the history date, each into its Pbst<year> file.
        Return Await AddHistoryTables(dbVersion)
    End Function

    Private Async Function FileHistoryYears(historyYear As Integer, dbVersion As Integer) As Task(Of Boolean)
        ' One year's finished records into Pbst<year>.New.
        Return Await DoOptimise(historyYear, dbVersion)
    End Function

    ''' <summary>
    ''' StrConv with vbProperCase capitalises the first letter and lowers the rest, for example
    ''' "PRODLCN" becomes "Prodlcn". The checks below then restore the mixed-case table names,
    ''' giving "ProdLcn". Under Option Compare Text each = test ignores case. Names with no entry
    ''' keep their proper-case form, for example "customers" becomes "Customers".
    ''' </summary>
    Function fnULCase(ByVal v As String) As String
        v = StrConv(v, vbProperCase)
        If v = "Businfo" Then
            v = "BusInfo"
        End If
        If v = "Pbsinfo" Then
            v = "PbsInfo"
        End If
        If v = "Bnkrcsum" Then
            v = "BnkRcSum"
        End If
        If v = "Bnkrctrn" Then
            v = "BnkRcTrn"
        End If
        If v = "Coinv" Then
            v = "COInv"
        End If
        If v = "Csgnarea" Then
            v = "CsgnArea"
        End If
        If v = "Csgnstat" Then
            v = "CsgnStat"
        End If
        If v = "Csgngrph" Then
            v = "CsgnGrph"
        End If
        If v = "Custdisc" Then
            v = "CustDisc"
        End If
        If v = "Custgrp" Then
            v = "CustGrp"
        End If
        If v = "Custgrph" Then
            v = "CustGrph"
        End If
        If v = "Custmkt" Then
            v = "CustMkt"
        End If
        If v = "Custpack" Then
            v = "CustPack"
        End If
        If v = "Custprce" Then
            v = "CustPrce"
        End If
        If v = "Custstat" Then
            v = "CustStat"
        End If
        If v = "Delvlab" Then
            v = "DelvLab"
        End If
        If v = "Dgrparts" Then
            v = "DGRParts"
        End If
        If v = "Dnggoods" Then
            v = "DNGGoods"
        End If
        If v = "Edisetup" Then
            v = "EDISetup"
        End If
        If v = "Fobprice" Then
            v = "FOBPrice"
        End If
        If v = "Gldiv" Then
            v = "GLDiv"
        End If
        If v = "Glimport" Then
            v = "GLImport"
        End If
        If v = "Gledger" Then
            v = "GLedger"
        End If
        If v = "Glpost" Then
            v = "GLPost"
        End If
        If v = "Gltrn" Then
            v = "GLTrn"
        End If
        If v = "Gltype" Then
            v = "GLType"
        End If
        If v = "Glgrph" Then
            v = "GLGrph"
        End If
        If v = "Glinfo" Then
            v = "GLInfo"
        End If
        If v = "Glinvpmt" Then
            v = "GLInvPmt"
        End If
        If v = "Glrpt" Then
            v = "GLRpt"
        End If
        If v = "Invpmt" Then
            v = "InvPmt"
        End If
        If v = "Lostsales" Then
            v = "LostSales"
        End If
        If v = "Proddel" Then
            v = "ProdDel"
        End If
        If v = "Prodlcn" Then
            v = "ProdLcn"
        End If
        If v = "Prodstat" Then
            v = "ProdStat"
        End If
        If v = "Prodspec" Then
            v = "ProdSpec"
        End If
        If v = "Prodsrch" Then
            v = "ProdSrch"
        End If
        If v = "Prodcsgn" Then
            v = "ProdCsgn"
        End If
        If v = "Prodgrph" Then
            v = "ProdGrph"
        End If
        If v = "Prodalt" Then
            v = "ProdAlt"
        End If
        If v = "Rptcodes" Then
            v = "RptCodes"
        End If
        If v = "Rptgraph" Then
            v = "RptGraph"
        End If
        If v = "Soinv" Then
            v = "SOInv"
        End If
        If v = "Setupopt" Then
            v = "SetupOpt"
        End If
        If v = "Stdorder" Then
            v = "StdOrder"
        End If
        If v = "Suppgrph" Then
            v = "SuppGrph"
        End If
        If v = "Userid" Then
            v = "UserID"
        End If
        If v = "Userlist" Then
            v = "UserList"
        End If
        If v = "Userlog" Then
            v = "UserLog"
        End If
        If v = "Usermenu" Then
            v = "UserMenu"
        End If
        If v = "Useropt" Then
            v = "UserOpt"
        End If
        If v = "Vhclgrph" Then
            v = "VhclGrph"
        End If
        If v = "Vscodes" Then
            v = "VsCodes"
        End If
        If v = "Vservice" Then
            v = "VService"
        End If
        If v = "Vsetup" Then
            v = "VSetup"
        End If
        If v = "Xref" Then
            v = "XRef"
        End If
        Return v
    End Function


    ''' <summary>
    ''' Blocking call, so the async wrappers below run it on the thread pool.
    ''' </summary>
    Public Function getWData(wParam As String, wUploadUrlUrl As String) As Byte()

        Try
            Using wClient As New WTWebClient
                ' WTWebClient applies this 180000 ms limit to each request it creates.
                wClient.Timeout = 180000 '03 min timeout
                ' Setting Proxy to Nothing sends the request directly, bypassing any system proxy.
                wClient.Proxy = Nothing
                wClient.Headers.Add("Content-Type", "application/x-www-form-urlencoded")
                ' ASCII encoding turns any non-ASCII character in the parameters into '?'.
                Dim postResponse As Byte() = System.Text.Encoding.ASCII.GetBytes(wParam)
                Dim postRequest As Byte() = wClient.UploadData(New Uri(wUploadUrlUrl), "POST", postResponse)

                Return postRequest
            End Using
        Catch ex As Exception
            ' Failures come back as data rather than exceptions, so callers must check for a
            ' leading "!" to tell an error message from a server reply.
            Dim ResponseBytes As Byte() = System.Text.Encoding.ASCII.GetBytes("!" & ex.Message)
            Return ResponseBytes
        End Try

    End Function

    Private Async Function getAsyncDXData(param As String, uploadURL As String) As Task(Of String)
        ' Passes the parameters through GlobalSettings.fnKey before sending and decodes the reply
        ' as ASCII text.
        Return System.Text.Encoding.ASCII.GetString(Await Task.Run(Function() getWData(GlobalSettings.fnKey(param), uploadURL)))
    End Function

    Private Async Function getAsyncBinaryData(param As String, uploadURL As String) As Task(Of Byte())
        ' Unlike getAsyncDXData, this sends the parameters unchanged and returns the raw bytes.
        Return Await Task.Run(Function() getWData(param, uploadURL))
    End Function

End Class


Public Class WTWebClient
    Inherits WebClient

    ''' <summary>
    ''' Zero means the request keeps the library's default timeout.
    ''' </summary>
    Dim _TimeoutMS As Integer = 0


    Property Timeout() As Integer
        Get
            Return _TimeoutMS
        End Get
        Set(ByVal value As Integer)
            _TimeoutMS = value
        End Set
    End Property

    Public Sub New()
        MyBase.new()
    End Sub
    Public Sub New(ByVal TimeoutMS As Integer)
        MyBase.new()
        _TimeoutMS = TimeoutMS
    End Sub

    ''' <summary>
    ''' Write-only alternative to Timeout that sets the same field.
    ''' </summary>
    Public WriteOnly Property setTimeout() As Integer
        Set(ByVal value As Integer)
            _TimeoutMS = value
        End Set
    End Property

    ''' <summary>
    ''' WebClient calls this for every request it makes, so the stored timeout applies to each
    ''' request rather than only once.
    ''' </summary>
    Protected Overrides Function GetWebRequest(ByVal address As System.Uri) As System.Net.WebRequest
        GetWebRequest = MyBase.GetWebRequest(address)
        If _TimeoutMS <> 0 Then GetWebRequest.Timeout = _TimeoutMS
    End Function
End Class
