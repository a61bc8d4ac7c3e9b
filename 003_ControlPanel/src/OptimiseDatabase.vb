' Rebuilds the pbs.mdb and pbo.mdb Access files by copying table contents out of their old copies
' (pbsold.mdb, pboold.mdb) into fresh files, pruning history and moving transaction rows between
' the two files as the option properties direct. ReBuildDB is the entry point and runs in this
' order: lock, initialise, file copy, BuildDatabase, server-side table/UID/index creation, Businfo
' update, unlock. BuildDatabase copies every non-MS table of pbsold.mdb with Jet SELECT ... INTO
' ... IN statements and hands pbstrans and stktrans to CreatePbstrans and CreateStktrans, which
' copy in batches bounded by UID. Each step calls the PeachOnlineServer object directly or sends a
' query string through getServerDataDX, and a reply starting with "!" is turned into an exception.
' Progress text goes out through OptimiseDBEvent, so the options must be set before ReBuildDB is
' called.
Option Strict Off
Imports System.IO
Imports PeachOnlineServer
Public Class OptimiseDatabase

    ''' <summary>
    ''' When empty, the lock, initialise, copy and unlock steps in ReBuildDB call pol directly. Any
    ''' other value sends those steps as query strings to this address through getServerDataDX. Most
    ''' other steps pass it along whatever it holds.
    ''' </summary>
    Private _ServerIP As String
    ''' <summary>
    ''' Folder holding the data files. It is joined with "\" to build the path in every Jet IN
    ''' clause, joined with "/" for the Optimise copy list, and sent as the lcn value in server
    ''' queries.
    ''' </summary>
    Private _DBLocation As String

    ''' <summary>
    ''' Last reply string, shared by every method here. A later check reads whatever the most recent
    ''' call left, including calls made inside BuildDatabase and the Create methods.
    ''' </summary>
    Private dxResult As String
    ''' <summary>
    ''' With Use999 set and this False, PBOold's transaction rows are copied to PBO unchanged, and
    ''' PBSold's rows go to PBO through the optimised path. With this True, PBSold's pbstrans and
    ''' stktrans are not copied by the table loop.
    ''' </summary>
    Private _Activated999 As Boolean
    ''' <summary>
    ''' When False, BuildDatabase copies pbstrans and stktrans year by year. When True, it routes
    ''' them through CreatePbstrans and CreateStktrans, and ReBuildDB also writes the Businfo flags.
    ''' </summary>
    Private _OptimiseDB As Boolean
    ''' <summary>
    ''' When True, PBSold's pbstrans and stktrans are sent to PBO.MDB instead of PBS.MDB, and only
    ''' while neither Undo999 nor Activated999 is set.
    ''' </summary>
    Private _Use999 As Boolean
    ''' <summary>
    ''' When True, BuildDatabase first appends PBSold's pbstrans and stktrans into PBOold. Its final
    ''' section then sends PBOold's rows to PBS, except rows with BO, CO and SO IDs, which go to
    ''' PBO. That final section runs unless Use999 is set with Activated999 clear.
    ''' </summary>
    Private _Undo999 As Boolean
    ''' <summary>
    ''' When True, prodstat and custstat keep only the rows whose key column equals 'ZeroStat'. When
    ''' False, both tables are copied whole.
    ''' </summary>
    Private _Post24Months As Boolean
    Private _SortBatch As Boolean
    ''' <summary>
    ''' Only its sign is used. Any value above 0 switches on the date filter for gltrn and invpmt,
    ''' and the filter itself uses _GLHistoryDate.
    ''' </summary>
    Private _GLHistoryYear As Integer 'Years for glTrn/InvPmt
    ''' <summary>
    ''' Placed between # marks in Jet SQL, so it must be text that Jet reads as a date literal.
    ''' </summary>
    Private _GLHistoryDate As String = "" 'Stores date related to years before for glTrn/InvPmt
    ''' <summary>
    ''' Used both as the on/off test (above 0) and as the lowest Year column value kept in prodgrph,
    ''' custgrph and suppgrph. It therefore has to hold a calendar year for the filter to keep
    ''' anything.
    ''' </summary>
    Private _GraphHistoryYear As Integer 'Years for Graphs
    ''' <summary>
    ''' Set True only when a BuildDatabase run reaches its end without an exception. ReBuildDB reads
    ''' it to decide whether to run the server table, UID and index steps and the Businfo update.
    ''' </summary>
    Private Success As Boolean
    Private DB_LANG_GENERAL As String = ";LANGID=0x0809;CP=1252;COUNTRY=0"
    Private myFile As FileInfo
    Private OldSize As Long
    Private NewSize As Long
    Private dbPwd As String = "DB_PASSWORD_PLACEHOLDER"

    ''' <summary>
    ''' Customer code that splits POS rows between passes in CreatePbstrans. Its single quotes are
    ''' doubled before it is placed inside SQL string literals.
    ''' </summary>
    Private CashCust As String
    ''' <summary>
    ''' Single PeachOnlineServer instance through which every lock, copy, query and SQL update in
    ''' this class is made.
    ''' </summary>
    Private pol As New PeachOnlineServer.PeachOnlineServer

    ''' <summary>
    ''' Progress text for the caller. It is raised before each step and each batch, and raised with
    ''' an empty string when initialising fails.
    ''' </summary>
    Event OptimiseDBEvent(ByVal Status As String)

    Property DatabaseLocation() As String
        Get
            Return _DBLocation

        End Get
        Set(ByVal value As String)
            _DBLocation = value
        End Set
    End Property
    ''' <summary>
    ''' Leave empty to run lock, initialise, copy and unlock in-process; set it to route them to a
    ''' server.
    ''' </summary>
    Property WebServerIP() As String
        Get
            Return _ServerIP
        End Get
        Set(ByVal value As String)
            _ServerIP = value
        End Set
    End Property
    Property sortBatch() As Boolean
        Get
            Return _SortBatch
        End Get
        Set(ByVal NewValue As Boolean)
            _SortBatch = NewValue
        End Set
    End Property
    Property Post24Months() As Boolean
        Get
            Return _Post24Months
        End Get
        Set(ByVal NewValue As Boolean)
            _Post24Months = NewValue
        End Set
    End Property
    Property GraphHistoryYear() As Integer
        Get
            Return _GraphHistoryYear
        End Get
        Set(ByVal NewValue As Integer)
            _GraphHistoryYear = NewValue
        End Set
    End Property
    Property GLHistoryDate() As String
        Get
            Return _GLHistoryDate
        End Get
        Set(ByVal NewValue As String)
            _GLHistoryDate = NewValue
        End Set
    End Property

    Property GLHistoryYear() As Integer
        Get
            Return _GLHistoryYear
        End Get
        Set(ByVal NewValue As Integer)
            _GLHistoryYear = NewValue
        End Set
    End Property
    Property Activated999() As Boolean
        Get
            Return _Activated999
        End Get
        Set(ByVal NewValue As Boolean)
            _Activated999 = NewValue
        End Set
    End Property

    Property OptimiseDB() As Boolean
        Get

            Return _OptimiseDB
        End Get
        Set(ByVal NewValue As Boolean)
            _OptimiseDB = NewValue
        End Set
    End Property
    Property UnDo999() As Boolean
        Get
            Return _Undo999
        End Get
        Set(ByVal NewValue As Boolean)
            _Undo999 = NewValue
        End Set
    End Property
    Property Use999() As Boolean
        Get
            Return _Use999
        End Get
        Set(ByVal NewValue As Boolean)
            _Use999 = NewValue
        End Set
    End Property
    ''' <summary>
    ''' Any "!" reply met directly in this method is thrown to the Catch below, which unlocks and
    ''' shows the message. Failures inside BuildDatabase are reported there instead and show up here
    ''' only as Success not being True.
    ''' </summary>
    Public Sub ReBuildDB()
        Dim MDBExists As Boolean
        Dim sMessage As String
        Try
            RaiseEvent OptimiseDBEvent("Locking Databases... Please Wait...")
            If _ServerIP = "" Then
                ' Takes a LOCKREAD lock for 900 seconds with a reason label. The remote form sends
                ' the same four values as query parameters, so both branches must be changed
                ' together.
                dxResult = pol.LockDatabase(_DBLocation, "LOCKREAD", "OptimiseDatabase", 900)
            Else
                Dim myString As String = "f=lockdatabase&lcn=" & _DBLocation & "&status=LOCKREAD&reason=OptimiseDatabase&seconds=900"
                dxResult = pol.getServerDataDX(_ServerIP, myString)
            End If
            RaiseEvent OptimiseDBEvent("Initialising Databases... Please Wait...")
            If _ServerIP = "" Then
                ' Initialisation runs while the lock is held. Its reply decides whether the
                ' rebuild continues.
                dxResult = pol.initialiseDatabases(_DBLocation)
            Else
                Dim myString As String = "f=initialisedatabases&lcn=" & _DBLocation
                dxResult = pol.getServerDataDX(_ServerIP, myString)
            End If

            ' Mid(x, 1, 1) reads the first character, and a leading "!" is the failure marker for
            ' every reply in this class. Here the lock is released and the status line cleared
            ' before throwing, and the Catch then unlocks again.
            If Mid(dxResult, 1, 1) = "!" Then

                If _ServerIP = "" Then
                    dxResult = pol.UnLockDatabase(_DBLocation)
                Else
                    Dim myString As String = "f=unlockdatabase&lcn=" & _DBLocation
                    dxResult = pol.getServerDataDX(_ServerIP, myString)
                End If
                RaiseEvent OptimiseDBEvent("")
                Throw New System.Exception(dxResult)

            End If

            ' The server leaves the old copies (PBSold/PBOold) and the new empty files (PBSNEW/PBONEW) in
            ' its Optimise folder; the build below reads pbsold/pboold and writes PBS/PBO in the data folder
            ' (where resetdatabases looks for PBSold/PBOold).
            Dim opt As String = _DBLocation & "/Optimise/"
            ' Entries are separated by commas, and each entry joins three paths with "_". With
            ' _DBLocation "D", the first entry reads
            ' D/pbs.mdb_D/Optimise/PBSNEW.MDB_D/Optimise/PBSold.mdb. The two entries added next
            ' end in a trailing "_".
            Dim copyfiledx As String = _DBLocation & "/pbs.mdb_" & opt & "PBSNEW.MDB_" & opt & "PBSold.mdb," & _DBLocation & "/pbo.mdb_" & opt & "PBONEW.MDB_" & opt & "PBOold.mdb,"
            copyfiledx &= _DBLocation & "/PBSold.mdb_" & opt & "PBSold.mdb_," & _DBLocation & "/PBOold.mdb_" & opt & "PBOold.mdb_"
            If _ServerIP = "" Then
                ' The local call takes the same string wrapped in a one-element array. The remote
                ' call sends it as the copyfiledx parameter, so the string format is shared by
                ' both paths.
                dxResult = pol.copyfileswithfallbackOBJ({copyfiledx})
            Else
                dxResult = pol.getServerDataDX(_ServerIP, "f=copyfileswithfallback&copyfiledx=" & copyfiledx)
            End If
            If Mid(dxResult, 1, 1) = "!" Then
                Throw New System.Exception(dxResult)
            End If

            MDBExists = True
            If MDBExists = False Then
                RaiseEvent OptimiseDBEvent("Re-Indexing PBS. Please Wait...")
                If _ServerIP = "" Then
                    dxResult = pol.RepairDataBase(_DBLocation, "pbsold.mdb")

                Else
                    Dim myString As String = "f=repairdatabase&lcn=" & _DBLocation & "&db=pbsold.mdb"
                    dxResult = pol.getServerDataDX(_ServerIP, myString)
                End If

                If Mid(dxResult, 1, 1) = "!" Then
                    Throw New System.Exception(dxResult)
                End If
                RaiseEvent OptimiseDBEvent("Re-Indexing PBO. Please Wait...")

                If _ServerIP = "" Then
                    dxResult = pol.RepairDataBase(_DBLocation, "pboold.mdb")

                Else
                    Dim myString As String = "f=repairdatabase&lcn=" & _DBLocation & "&db=pboold.mdb"
                    dxResult = pol.getServerDataDX(_ServerIP, myString)
                End If

                If Mid(dxResult, 1, 1) = "!" Then
                    Throw New System.Exception(dxResult)

                End If
            End If

            ' BuildDatabase shows its own errors in a message box and returns normally. The
            ' outcome is therefore read from Success rather than from an exception.
            BuildDatabase()

            If Success = True Then

                RaiseEvent OptimiseDBEvent("Creating PBS Tables... ")
                ' These server steps always go through getServerDataDX with _ServerIP, with no
                ' local branch like the one used above. The fromdb and todb values are full paths
                ' of the old and rebuilt PBS files, joined with "\".
                Dim myString As String = "f=createpbstables&fromdb=" & _DBLocation & "\pbsold.mdb" & "&todb=" & _DBLocation & "\pbs.mdb"
                dxResult = pol.getServerDataDX(_ServerIP, myString)
                If Mid(dxResult, 1, 1) = "!" Then
                    Throw New System.Exception(dxResult)
                End If

                RaiseEvent OptimiseDBEvent("Creating PBS Table UIDs... ")
                ' Runs the server's UID step on the rebuilt pbs.mdb after its tables are created
                ' and before its indexes.
                myString = "f=createtableuids&lcn=" & _DBLocation & "&db=pbs.mdb"
                dxResult = pol.getServerDataDX(_ServerIP, myString)
                If Mid(dxResult, 1, 1) = "!" Then
                    Throw New System.Exception(dxResult)
                End If
                RaiseEvent OptimiseDBEvent("Creating PBS Indexes... ")
                ' Index creation reads definitions from pbsold.mdb and applies them to pbs.mdb.
                myString = "f=createpbsindexes&fromdb=" & _DBLocation & "\pbsold.mdb" & "&todb=" & _DBLocation & "\pbs.mdb"
                dxResult = pol.getServerDataDX(_ServerIP, myString)
                If Mid(dxResult, 1, 1) = "!" Then
                    Throw New System.Exception(dxResult)
                End If

                RaiseEvent OptimiseDBEvent("Creating PBS Table UIDs... ")
                ' Same UID step, run against pbo.mdb.
                myString = "f=createtableuids&lcn=" & _DBLocation & "&db=pbo.mdb"
                dxResult = pol.getServerDataDX(_ServerIP, myString)
                If Mid(dxResult, 1, 1) = "!" Then
                    Throw New System.Exception(dxResult)
                End If
                RaiseEvent OptimiseDBEvent("Creating PBO Indexes... ")
                ' The PBO index step reuses the createpbsindexes function, passing the PBO pair of
                ' files.
                myString = "f=createpbsindexes&fromdb=" & _DBLocation & "\pboold.mdb" & "&todb=" & _DBLocation & "\pbo.mdb"
                dxResult = pol.getServerDataDX(_ServerIP, myString)
                If Mid(dxResult, 1, 1) = "!" Then
                    Throw New System.Exception(dxResult)

                End If


            End If

            If Success = True Then

                If _OptimiseDB = True Then

                    ' When both Undo999 and Use999 are set, the Undo999 statement wins because it
                    ' is assigned last.
                    sMessage = "Update Businfo set OptimiseDB=true, Activated999=true"
                    If _Use999 = True Then
                        sMessage = "Update Businfo set OptimiseDB=true, Activated999=true"
                    End If
                    If _Undo999 = True Then
                        sMessage = "Update Businfo set OptimiseDB=true, Activated=false"

                    End If
                    ' UpdateSQL receives the server address and runs the statement against pbs.mdb
                    ' in the data folder.
                    dxResult = pol.UpdateSQL(sMessage, _DBLocation, "pbs.mdb", _ServerIP)
                    If Mid(dxResult, 1, 1) = "!" Then
                        Throw New System.Exception(dxResult)

                    End If

                End If
                RaiseEvent OptimiseDBEvent("Completed...")
            Else

                RaiseEvent OptimiseDBEvent("Completed...")

            End If

            ' dxResult is shared, so this reads the reply of the most recent call made anywhere in
            ' the run, including calls inside BuildDatabase.
            If Mid(dxResult, 1, 1) <> "!" Then

                If _ServerIP = "" Then
                    dxResult = pol.UnLockDatabase(_DBLocation)
                Else
                    Dim myString As String = "f=unlockdatabase&lcn=" & _DBLocation
                    dxResult = pol.getServerDataDX(_ServerIP, myString)
                End If


            End If
        Catch ex As Exception

            ' Releases the lock even if the failure happened before it was taken, then shows the
            ' error. The exception is not rethrown, so the caller learns of failure only through
            ' the message box and the event text.
            If _ServerIP = "" Then
                dxResult = pol.UnLockDatabase(_DBLocation)
            Else
                Dim myString As String = "f=unlockdatabase&lcn=" & _DBLocation
                dxResult = pol.getServerDataDX(_ServerIP, myString)
            End If
            MsgBox(ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Reads the company date from pbsold.mdb, then copies every table whose name does not start
    ''' with MS into PBS.MDB. Each copy is a Jet SELECT ... INTO ... IN statement run against
    ''' pbsold, and some tables are filtered by the history options. Transaction tables take
    ''' separate routes chosen by the 999 flags, and PBOold's transactions are handled last. Any "!"
    ''' reply throws to the Catch, which shows it and skips setting Success.
    ''' </summary>
    Public Sub BuildDatabase()
        Dim myString As String
        Dim FromDBName As String
        Dim MyDS As DataSet
        Dim OptimiseInsert As Boolean
        Dim pbsdate As Date
        Dim sWhere As String
        Dim sInsert As String
        Dim sTable As String
        Dim sMessage As String
        Dim sTableNames As String
        Dim sTables() As String
        Dim item As Integer
        Dim noRecords As Integer
        Dim ToDBName As String
        Dim YearToday, Year As Integer
        Dim FromDate, ToDate As String
        Dim KitTrn As Integer
        Dim CreateCsgnStat As Integer

        Try
            FromDBName = "Pbsold.mdb"
            MyDS = New DataSet
            ' Info, PbsInfo and Businfo are listed with no join condition, so the result is their
            ' cross product. Only the first row is read below.
            sMessage = "Select PbsDate,Activated999,OptimiseDB,CashCust, SupressKitTrn,CreateCsgnStat from Info,PbsInfo,Businfo"

            ' Errors come back as a DataSet whose DataSetName starts with "!", not as an
            ' exception.
            MyDS = pol.GetPBSDataDS(sMessage, _DBLocation, "pbsold.mdb", 0, True, _ServerIP, "")
            If Mid(MyDS.DataSetName, 1, 1) = "!" Then
                Throw New System.Exception(MyDS.DataSetName)
            End If

            ' Option Strict Off lets these Object values convert implicitly. A DBNull value here
            ' throws InvalidCastException, and an empty result throws on Rows(0); both reach the
            ' Catch.
            pbsdate = MyDS.Tables(0).Rows(0)("PbsDate")
            KitTrn = MyDS.Tables(0).Rows(0)("SupressKitTrn")
            CreateCsgnStat = MyDS.Tables(0).Rows(0)("CreateCsgnStat")

            ' Runs against pbsold and appends its pbstrans and stktrans rows into PBOold.mdb. This
            ' must happen before the PBO section at the end reads PBOold.
            If _Undo999 = True Then
                sMessage = "Insert Into Pbstrans IN '" & _DBLocation & "\PBOold.mdb' SELECT * FROM [pbstrans] "
                dxResult = pol.UpdateSQL(sMessage, _DBLocation, "pbsold.mdb", _ServerIP)
                sMessage = "Insert Into Stktrans IN '" & _DBLocation & "\PBOold.mdb' SELECT * FROM [Stktrans] "
                dxResult = pol.UpdateSQL(sMessage, _DBLocation, "pbsold.mdb", _ServerIP)
                If Mid(dxResult, 1, 1) = "!" Then

                    Throw New System.Exception(dxResult)

                End If
            End If

            ' Asks the server for a comma-separated list of pbsold.mdb's table names. It always
            ' goes through getServerDataDX.
            myString = "f=gettablenames&lcn=" & _DBLocation & "&db=pbsold.mdb"

            dxResult = pol.getServerDataDX(_ServerIP, myString)
            If Mid(dxResult, 1, 1) = "!" Then
                Throw New System.Exception(dxResult)
            End If

            sTableNames = dxResult
            ' Splits on commas. Each name is then copied in list order.
            sTables = sTableNames.Split(",")
            noRecords = sTables.Length 'Get number of fields
            ToDBName = "PBS.mdb"
            For item = 0 To noRecords - 1
                OptimiseInsert = False
                sTable = sTables(item)
                ' Names starting with MS, in any case, are skipped. This excludes Access system
                ' tables such as MSysObjects.
                If UCase(Mid(sTable, 1, 2)) <> "MS" Then
                    OptimiseInsert = False
                    If OptimiseInsert = False Then
                        ' pbstrans and stktrans never reach the branches below. Which of their two
                        ' routes runs depends only on _OptimiseDB.
                        If LCase(sTable) = "stktrans" Or LCase(sTable) = "pbstrans" Then
                            If _OptimiseDB = False Then
                                ' Slices the copy into ten calendar years ending at PbsDate's
                                ' year. If that year is Y, the loop covers Y-9 up to Y, and each
                                ' statement moves one slice.
                                For YearToday = 1 To 10
                                    Year = DateAndTime.Year(pbsdate) - 10 + YearToday
                                    RaiseEvent OptimiseDBEvent("Table:" & Str(Year) & " " & sTable)
                                    If YearToday = 1 Then
                                        ' Only the first slice uses SELECT INTO, which creates the
                                        ' target table. The later nine append to it with INSERT
                                        ' INTO, so the order of slices matters.
                                        sInsert = "SELECT [" & sTable & "].* INTO [" & sTable & "] IN '" & _DBLocation & "\PBS.MDB' FROM [" & sTable & "]"
                                    Else
                                        sInsert = "INSERT INTO [" & sTable & "] IN '" & _DBLocation & "\PBS.MDB' SELECT * FROM [" & sTable & "]"
                                    End If
                                    ' Jet date literals are month/day/year between # marks. Trim
                                    ' strips the leading space that Str puts before a positive
                                    ' number.
                                    FromDate = "#01/01/" & Trim(Str(Year)) & "#"
                                    ToDate = "#12/31/" & Trim(Str(Year)) & "#"

                                    ' The first slice takes every row due up to 31 December of
                                    ' Y-9, the middle slices take one year each, and the last
                                    ' takes everything from 1 January of Y with no upper bound.
                                    ' Every dated row lands in exactly one slice, and rows with a
                                    ' null duedate match none.
                                    If YearToday = 1 Then
                                        sInsert &= " where duedate<=" & ToDate
                                    ElseIf YearToday < 10 Then
                                        sInsert &= " where duedate>=" & FromDate & " and duedate<=" & ToDate
                                    Else
                                        sInsert &= " where duedate>=" & FromDate
                                    End If

                                    ' KM rows are held back from slices 1 to 9. They are therefore
                                    ' copied only when their duedate falls in year Y or later.
                                    If LCase(sTable) = "stktrans" And YearToday < 10 Then
                                        sInsert &= " and (ID not Like 'KM*')"
                                    End If

                                    dxResult = pol.UpdateSQL(sInsert, _DBLocation, "pbsold.mdb", _ServerIP)
                                    If Mid(dxResult, 1, 1) = "!" Then
                                        Throw New System.Exception(dxResult)

                                    End If

                                Next YearToday
                            Else

                                ' The optimised route. The target file is chosen from Use999,
                                ' Undo999 and Activated999.
                                If LCase(sTable) = "pbstrans" Then
                                    RaiseEvent OptimiseDBEvent("Table : " & sTable)
                                    ' With Use999 set, PBSold's rows go to PBO.MDB, and they are
                                    ' not copied at all if Undo999 or Activated999 is True.
                                    If _Use999 = True Then
                                        If _Undo999 = False And _Activated999 = False Then
                                            CreatePbstrans("PBSold.mdb", "PBO.MDB", True)
                                        End If
                                    Else
                                        CreatePbstrans("PBSold.mdb", "PBS.MDB", True)
                                    End If
                                End If
                                If LCase(sTable) = "stktrans" Then
                                    RaiseEvent OptimiseDBEvent("Table : " & sTable)
                                    If _Use999 = True Then
                                        If _Undo999 = False And _Activated999 = False Then
                                            CreateStktrans("PBSold.mdb", "PBO.MDB", True)
                                        End If
                                    Else
                                        CreateStktrans("PBSold.mdb", "PBS.MDB", True)
                                    End If
                                End If

                            End If
                        ElseIf LCase(sTable) = "prodalt" Then
                            ' Keeps only prodalt rows where at least one of the four supplier
                            ' columns is filled.
                            RaiseEvent OptimiseDBEvent("Table : " & sTable)
                            sInsert = "SELECT [" & sTable & "].* INTO [" & sTable & "] IN '" & _DBLocation & "\PBS.MDB'  FROM [" & sTable & "]"
                            sInsert &= " Where (SuppPart is not Null or SuppCode is not Null or SuppBCode is not Null or SuppCost is not Null)"

                            dxResult = pol.UpdateSQL(sInsert, _DBLocation, "pbsold.mdb", _ServerIP)
                            If Mid(dxResult, 1, 1) = "!" Then
                                Throw New System.Exception(dxResult)

                            End If

                        ElseIf LCase(sTable) = "invpmt" And _GLHistoryYear > 0 Then
                            ' Reached only when _GLHistoryYear is above 0. Otherwise invpmt falls
                            ' through to the final Else and is copied whole. invpmt filters on
                            ' TrnDate, while gltrn below filters on DueDate.
                            RaiseEvent OptimiseDBEvent("Table : " & sTable)
                            sInsert = "SELECT [" & sTable & "].* INTO [" & sTable & "] IN '" & _DBLocation & "\PBS.MDB'  FROM [" & sTable & "]"
                            sInsert &= " Where TrnDate >= #" & _GLHistoryDate & "#"
                            dxResult = pol.UpdateSQL(sInsert, _DBLocation, "pbsold.mdb", _ServerIP)
                            If Mid(dxResult, 1, 1) = "!" Then
                                Throw New System.Exception(dxResult)

                            End If

                        ElseIf LCase(sTable) = "gltrn" And _GLHistoryYear > 0 Then
                            RaiseEvent OptimiseDBEvent("Table : " & sTable)
                            sInsert = "SELECT [" & sTable & "].* INTO [" & sTable & "] IN '" & _DBLocation & "\PBS.MDB'  FROM [" & sTable & "]"
                            sInsert &= " Where DueDate >= #" & _GLHistoryDate & "#"
                            dxResult = pol.UpdateSQL(sInsert, _DBLocation, "pbsold.mdb", _ServerIP)
                            If Mid(dxResult, 1, 1) = "!" Then
                                Throw New System.Exception(dxResult)

                            End If

                        ElseIf LCase(sTable) = "prodgrph" And _GraphHistoryYear > 0 Then
                            ' The three graph tables keep rows from the _GraphHistoryYear year
                            ' onward. With the option at 0, each is copied whole through the final
                            ' Else.
                            RaiseEvent OptimiseDBEvent("Table : " & sTable)
                            sInsert = "SELECT [" & sTable & "].* INTO [" & sTable & "] IN '" & _DBLocation & "\PBS.MDB'  FROM [" & sTable & "]"
                            sInsert &= " Where Year >= " & _GraphHistoryYear
                            dxResult = pol.UpdateSQL(sInsert, _DBLocation, "pbsold.mdb", _ServerIP)
                            If Mid(dxResult, 1, 1) = "!" Then
                                Throw New System.Exception(dxResult)

                            End If

                        ElseIf LCase(sTable) = "custgrph" And _GraphHistoryYear > 0 Then
                            RaiseEvent OptimiseDBEvent("Table : " & sTable)
                            sInsert = "SELECT [" & sTable & "].* INTO [" & sTable & "] IN '" & _DBLocation & "\PBS.MDB'  FROM [" & sTable & "]"
                            sInsert &= " Where Year >= " & _GraphHistoryYear
                            dxResult = pol.UpdateSQL(sInsert, _DBLocation, "pbsold.mdb", _ServerIP)
                            If Mid(dxResult, 1, 1) = "!" Then
                                Throw New System.Exception(dxResult)

                            End If

                        ElseIf LCase(sTable) = "suppgrph" And _GraphHistoryYear > 0 Then
                            RaiseEvent OptimiseDBEvent("Table : " & sTable)
                            sInsert = "SELECT [" & sTable & "].* INTO [" & sTable & "] IN '" & _DBLocation & "\PBS.MDB'  FROM [" & sTable & "]"
                            sInsert &= " Where Year >= " & _GraphHistoryYear
                            dxResult = pol.UpdateSQL(sInsert, _DBLocation, "pbsold.mdb", _ServerIP)
                            If Mid(dxResult, 1, 1) = "!" Then
                                Throw New System.Exception(dxResult)

                            End If

                        ElseIf LCase(sTable) = "prodstat" And Post24Months = True Then
                            ' prodstat keys on Part and custstat on CustCode. In both, only the
                            ' 'ZeroStat' rows survive when Post24Months is on.
                            RaiseEvent OptimiseDBEvent("Table : " & sTable)
                            sInsert = "SELECT [" & sTable & "].* INTO [" & sTable & "] IN '" & _DBLocation & "\PBS.MDB'  FROM [" & sTable & "]"
                            sInsert &= " Where Part ='ZeroStat'"
                            dxResult = pol.UpdateSQL(sInsert, _DBLocation, "pbsold.mdb", _ServerIP)
                            If Mid(dxResult, 1, 1) = "!" Then
                                Throw New System.Exception(dxResult)

                            End If

                        ElseIf LCase(sTable) = "custstat" And Post24Months = True Then
                            RaiseEvent OptimiseDBEvent("Table : " & sTable)
                            sInsert = "SELECT [" & sTable & "].* INTO [" & sTable & "] IN '" & _DBLocation & "\PBS.MDB'  FROM [" & sTable & "]"
                            sInsert &= " Where CustCode ='ZeroStat'"
                            dxResult = pol.UpdateSQL(sInsert, _DBLocation, "pbsold.mdb", _ServerIP)
                            If Mid(dxResult, 1, 1) = "!" Then
                                Throw New System.Exception(dxResult)

                            End If

                        Else
                            ' Every table not matched above is copied whole, including the
                            ' filtered ones whose option is off.
                            RaiseEvent OptimiseDBEvent("Table : " & sTable)
                            sInsert = "SELECT [" & sTable & "].* INTO [" & sTable & "] IN '" & _DBLocation & "\PBS.MDB'  FROM [" & sTable & "]"
                            dxResult = pol.UpdateSQL(sInsert, _DBLocation, "pbsold.mdb", "")
                            If Mid(dxResult, 1, 1) = "!" Then
                                Throw New System.Exception(dxResult)

                            End If
                        End If

                    End If
                End If
            Next item

            ' PBO section: PBOold's transaction tables are rebuilt after all PBS tables exist.
            FromDBName = "PBOold.mdb"
            ToDBName = "PBO.MDB"
            ' Use999 with Activated999 clear copies PBOold to PBO unchanged. Otherwise, without
            ' Undo999, PBOold goes to PBO through the optimised path; with Undo999, PBOold goes to
            ' PBS and the BO/CO/SO rows go to PBO.
            If _Use999 = True And _Activated999 = False Then
                RaiseEvent OptimiseDBEvent("Table PBO : Pbstrans")
                CreatePbstrans(FromDBName, ToDBName, False)
                RaiseEvent OptimiseDBEvent("Table PBO : Stktrans")
                CreateStktrans(FromDBName, ToDBName, False)
            Else
                If _Undo999 = False Then
                    RaiseEvent OptimiseDBEvent("Table PBO : Pbstrans")
                    CreatePbstrans(FromDBName, ToDBName, True)
                    RaiseEvent OptimiseDBEvent("Table PBO : Stktrans")
                    CreateStktrans(FromDBName, ToDBName, True)

                Else
                    ' PBOold's transactions go to PBS. CreatePbstrans and CreateStktrans leave out
                    ' BO, CO and SO rows in their last pass while Undo999 is set.
                    FromDBName = "PBOold.mdb"
                    ToDBName = "PBS.MDB"
                    RaiseEvent OptimiseDBEvent("Table PBO : Pbstrans")
                    CreatePbstrans(FromDBName, ToDBName, True)
                    RaiseEvent OptimiseDBEvent("Table PBO : Stktrans")

                    CreateStktrans(FromDBName, ToDBName, True)

                    FromDBName = "PBOold.mdb"
                    ToDBName = "PBO.MDB"
                    sWhere = ""
                    ' These statements run against pbsold and move its BO, CO and SO rows, ordered
                    ' by UID, into new tables in PBO.MDB. They match the rows held back from PBS
                    ' above.
                    sInsert = "SELECT * INTO [Pbstrans] IN '" & _DBLocation & "\" & ToDBName & "' FROM [Pbstrans] "
                    sInsert &= "Where ID Like 'BO*' or ID like 'CO*' or id like 'SO*'"
                    sInsert &= " Order By UID "

                    dxResult = pol.UpdateSQL(sInsert, _DBLocation, "pbsold.mdb", _ServerIP)
                    If Mid(dxResult, 1, 1) = "!" Then
                        Throw New System.Exception(dxResult)

                    End If


                    sInsert = "SELECT * INTO [Stktrans] IN '" & _DBLocation & "\" & ToDBName & "' FROM [Stktrans] "
                    sInsert &= "Where ID Like 'BO*' or ID like 'CO*' or id like 'SO*'"
                    sInsert &= " Order By UID "

                    dxResult = pol.UpdateSQL(sInsert, _DBLocation, "pbsold.mdb", _ServerIP)
                    If Mid(dxResult, 1, 1) = "!" Then
                        Throw New System.Exception(dxResult)

                    End If

                End If

            End If

            ' Reached only when no exception occurred. CreatePbstrans and CreateStktrans handle
            ' their own errors, so their failures do not stop this line.
            Success = True

            Exit Sub

        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub
    Public Sub post24Month()

    End Sub
    ''' <summary>
    ''' Copies pbstrans between two files in the data folder, in batches bounded by UID. With
    ''' OptimiseInsert set, it creates the target with a base column list and fills it in four
    ''' passes, adding columns through addtablefields between passes, so each group of rows carries
    ''' only the columns selected for it. Without it, every row is appended to a target table that
    ''' must already exist. Errors are shown in a message box and not passed to the caller.
    ''' </summary>
    Public Sub CreatePbstrans(ByVal FromDBName As String, ByVal ToDBName As String, ByVal OptimiseInsert As Boolean)
        Dim BigDecimal = 0.0
        ' Sent as maxItems to getuidarray and added to BigDecimal after each batch. BigDecimal
        ' only feeds progress text, so it shows the batch count times Limit, not the number of
        ' rows copied.
        Dim Limit = 10000
        Dim sInsert As String
        Dim ItemArray() As String
        Dim Selstatement As String
        Dim SelectStk As String
        Dim sTable As String = "pbstrans"
        Dim sWhere As String = ""
        Dim sFieldString As String = ""
        Dim Tablename As String = ""
        Dim DBConnection As String = ""
        Dim tableDataSet As DataSet
        'FieldNames :
        Dim noRecords As Integer = 0
        Dim item As Integer
        Dim sResult As String
        Dim Drawer As String
        Try
            'Create Empty Tables
            Tablename = ""
            sWhere = ""
            sTable = "pbstrans"
            sResult = ""
            tableDataSet = New DataSet()
            SelectStk = ""
            BigDecimal = 0.0
            Limit = 10000
            Selstatement = ""
            sInsert = ""
            DBConnection = ""
            sFieldString = ""
            Tablename = ""
            sWhere = ""
            Drawer = ""
            If OptimiseInsert = True Then

                RaiseEvent OptimiseDBEvent("Preparing : " & ToDBName & " : Pbstrans")
                'Get List of uids from the original table :
                sResult = "f=getuidarray&db=" & _DBLocation & "\" & FromDBName & "&tblName=pbstrans&maxItems=" & Limit
                dxResult = pol.getServerDataDX(_ServerIP, sResult)

                If Mid(dxResult, 1, 1) = "!" Then

                    Throw New System.Exception(dxResult)
                End If

                ' Consecutive elements form half-open ranges. For {"0","10000","20000"}, the
                ' batches are uid > 0 and uid <= 10000, then uid > 10000 and uid <= 20000. Only
                ' UIDs above the first boundary are covered.
                ItemArray = dxResult.Split(",") 'Split it by the seperator we chose

                BigDecimal = 0.0
                Tablename = ""

                sFieldString = ""
                sFieldString += "UID,ID,TrnType,CustCode,BillTo,Date,DueDate,OrderNo,InvNo,Reference,PackSlip,TaxNumber,Area,ToArea,BatchNo,"
                sFieldString += "Name,DelNme,"
                sFieldString += "SubTotal,Freight,Labour,SalesTax,GST,Total,Paid,UnPaid,Parts,TaxF,TaxG,TAXH,COGS,NSCOGS,Profit,"
                sFieldString += "PmtMethod,Tendered,Change,Terms,Received,"
                sFieldString += "EnteredFrom,OrderUserID,UserID,SalesMan,Message,EntryDate,DeptCode,"
                sFieldString += "Items,PbsTime,Note1,Ship,ShipDate,Arrival,Suspended,Internal,COReference,JobStatus,Status,CommRate, "
                sFieldString += "PrePayMents,ShiftNo,Rounding,PriorPayments,"
                sFieldString += "JobDescription, GLPosted,GLStatus,GLCode,GLCtrl,GLPresented,Period,Year,ABN, "
                sFieldString += "Disputed,Discount,PmtBatch,RefNote,Source,LastModified "


                ' Creates Pbstrans in the target with the base columns. The filter on a single
                ' literal ID brings across only rows whose ID is exactly that text.
                Selstatement = "SELECT " & sFieldString & " INTO [Pbstrans] IN '" & _DBLocation & "\" & ToDBName & "' FROM [Pbstrans] where ID ='XXRECORD'"
                dxResult = pol.UpdateSQL(Selstatement, _DBLocation, FromDBName, _ServerIP)
                If Mid(dxResult, 1, 1) = "!" Then
                    Throw New System.Exception(dxResult)
                End If

                DBConnection = "Insert Into Pbstrans IN '" & _DBLocation & "\" & ToDBName & "' SELECT "
                DBConnection = DBConnection & sFieldString
                DBConnection = DBConnection & "FROM [pbstrans] "
                ' Pass 1: IE rows entered from POS for the cash customer with no Drawer. They
                ' carry only the base columns.
                sWhere = "Where ID Like 'IE*' and EnteredFrom='POS' and (CustCode='" & Replace(CashCust, "'", "''") & "' and Drawer is null) "
                'Append
                BigDecimal = 0.0
                ' Stops at Length - 2 so that ItemArray(item + 1) stays in range. With fewer than
                ' two boundaries, no batch runs.
                For item = 0 To ItemArray.Length - 2
                    RaiseEvent OptimiseDBEvent(ToDBName & " : Pbstrans POS " & Str(BigDecimal))
                    Selstatement = DBConnection & sWhere & " and uid >" & ItemArray(item) & " and uid <=" & ItemArray(item + 1)
                    dxResult = pol.UpdateSQL(Selstatement, _DBLocation, FromDBName, _ServerIP)
                    If Mid(dxResult, 1, 1) = "!" Then
                        Throw New System.Exception(dxResult)
                    End If
                    BigDecimal += Limit
                Next item


                'WI Sales
                BigDecimal = 0.0


                sFieldString = ""
                sFieldString += "Address1,Address2,Address3, DelAd1, DelAd2,DelAd3, Courier, Cartons,ConNote,Weight,InvoicedBy,PackedBy,CheckedBy,CashDiscRate,CashDiscAmount, "
                sFieldString += "CommAmount, Note2,Note3,Note4,LastPdAmt, LastPaid, ChequeNo,PayDays,PayDate,RetailTax,Drawer, Bank,Branch"

                ' Asks the server to add the listed fields to the target's Pbstrans, passing both
                ' file paths. The next pass selects these columns, so this call must come first.
                sResult = "f=addtablefields" & "&fromDB=" & _DBLocation & "\" & FromDBName & "&toDB=" & _DBLocation & "\" & ToDBName & "&tableName=Pbstrans" & "&fieldNames=" & sFieldString
                dxResult = pol.getServerDataDX(_ServerIP, sResult)

                If Mid(dxResult, 1, 1) = "!" Then

                    Throw New System.Exception(dxResult)
                End If

                DBConnection = ""
                Selstatement = DBConnection & "Insert Into Pbstrans IN '" & _DBLocation & "\" & ToDBName & "'  SELECT "

                Selstatement = Selstatement & "UID,ID,TrnType,CustCode,BillTo,Date,DueDate,OrderNo,InvNo,Reference,PackSlip,TaxNumber,Area,ToArea,BatchNo,"
                Selstatement = Selstatement & "Name,DelNme,"
                Selstatement = Selstatement & "Address1,Address2,Address3,DelAd1,DelAd2,DelAd3,"
                Selstatement = Selstatement & "SubTotal,Freight,Labour,SalesTax,GST,Total,Paid,UnPaid,Parts,TaxF,TaxG,TAXH,COGS,NSCOGS,Profit,"
                Selstatement = Selstatement & "PmtMethod,Tendered,Change,Terms,Received,"
                Selstatement = Selstatement & "EnteredFrom,OrderUserID,UserID,SalesMan,Message,EntryDate,DeptCode,"
                Selstatement = Selstatement & "Items,PbsTime,Note1,Ship,ShipDate,Arrival,Suspended,Internal,COReference,JobStatus,Status,CommRate, "
                Selstatement = Selstatement & "PrePayMents,ShiftNo,Rounding,PriorPayments,"
                Selstatement = Selstatement & "Courier,Cartons,ConNote,Weight,InvoicedBy,PackedBy,CheckedBy,"
                Selstatement = Selstatement & "CashDiscRate,CashDiscAmount,CommAmount,Note2,Note3,Note4,"
                Selstatement = Selstatement & "LastPdAmt,LastPaid,ChequeNo,PayDays,PayDate,RetailTax,"
                Selstatement = Selstatement & "Drawer,Bank,Branch,"
                Selstatement = Selstatement & "JobDescription,GLPosted,GLStatus,GLCode,GLCtrl,GLPresented,Period,Year,ABN, "
                Selstatement = Selstatement & "Disputed,Discount,PmtBatch,RefNote,Source,LastModified "
                Selstatement = Selstatement & "FROM [pbstrans] "
                ' Pass 2: IE, CG and CT rows entered from IE, or from POS for another customer or
                ' with a Drawer. It uses the base columns plus those just added.
                sWhere = "Where (ID Like 'IE*' or ID Like 'CG*' or ID Like 'CT*') and (EnteredFrom ='IE' or (EnteredFrom='POS' and (CustCode<>'" & Replace(CashCust, "'", "''") & "' or Drawer is Not null) ) )"

                'Append
                BigDecimal = 0.0
                For item = 0 To ItemArray.Length - 2
                    RaiseEvent OptimiseDBEvent(ToDBName & " : Pbstrans IE " & Str(BigDecimal))
                    SelectStk = Selstatement & sWhere & " and uid >" & ItemArray(item) & " and uid <=" & ItemArray(item + 1)
                    dxResult = pol.UpdateSQL(SelectStk, _DBLocation, FromDBName, _ServerIP)
                    If Mid(dxResult, 1, 1) = "!" Then
                        Throw New System.Exception(dxResult)
                    End If
                    BigDecimal += Limit
                Next item

                'WI Order

                BigDecimal = 0.0
                sFieldString = ""
                sFieldString += "JobNo,Kilometers,OtherCost,AgentCost,Duty,Mech1,MechHr1,Mech2,MechHr2,Mech3,MechHr3,Mech4,MechHr4,"
                sFieldString += "WSPrintParts,WSPrintPartQty,WSPrintLabHours,WSPrintLineTotals, WSPrintServiceNotes,JobHours,Picked,Packed"

                sResult = "f=addtablefields" & "&fromDB=" & _DBLocation & "\" & FromDBName & "&toDB=" & _DBLocation & "\" & ToDBName & "&tableName=Pbstrans" & "&fieldNames=" & sFieldString
                dxResult = pol.getServerDataDX(_ServerIP, sResult)

                If Mid(dxResult, 1, 1) = "!" Then

                    Throw New System.Exception(dxResult)
                End If


                DBConnection = ""
                ' Pass 3 adds the job and workshop columns added just above.
                Selstatement = DBConnection & "Insert Into Pbstrans IN '" & _DBLocation & "\" & ToDBName & "' SELECT "

                Selstatement = Selstatement & "UID,ID,TrnType,CustCode,BillTo,Date,DueDate,OrderNo,InvNo,Reference,PackSlip,TaxNumber,Area,ToArea,BatchNo,"
                Selstatement = Selstatement & "Name,Address1,Address2,Address3,DelNme,DelAd1,DelAd2,DelAd3,"
                Selstatement = Selstatement & "SubTotal,Freight,Labour,SalesTax,GST,Total,Paid,UnPaid,Parts,TaxF,TaxG,TAXH,COGS,NSCOGS,Profit,RetailTax,"
                Selstatement = Selstatement & "LastPdAmt,LastPaid,ChequeNo,PmtMethod,Tendered,Change,PayDays,PayDate,Terms,Received,"
                Selstatement = Selstatement & "EnteredFrom,OrderUserID,UserID,SalesMan,Message,EntryDate,DeptCode,"
                Selstatement = Selstatement & "Items,PbsTime,Note1,Ship,ShipDate,Arrival,Suspended,Internal,COReference,JobStatus,Status,CommRate, "
                Selstatement = Selstatement & "PrePayMents,ShiftNo,Rounding,PriorPayments,"
                Selstatement = Selstatement & "Courier,Cartons,ConNote,Weight,InvoicedBy,PackedBy,CheckedBy,"
                Selstatement = Selstatement & "CashDiscRate,CashDiscAmount,CommAmount,Note2,Note3,Note4,"
                Selstatement = Selstatement & "JobNo,Kilometers,OtherCost,AgentCost,Duty,Mech1,Mech2,Mech3,Mech4,MechHr1,MechHr2,MechHr3,MechHr4,"
                Selstatement = Selstatement & "WSPrintParts,WSPrintPartQty,WSPrintLabHours,WSPrintLineTotals,WSPrintServiceNotes,"
                Selstatement = Selstatement & "JobDescription,JobHours,Picked,Packed, "
                Selstatement = Selstatement & "GLPosted,GLStatus,GLCode,GLCtrl,GLPresented,Period,Year,ABN, "
                Selstatement = Selstatement & "Drawer,Bank,Branch,Disputed,Discount,PmtBatch,RefNote,Source,LastModified "
                Selstatement = Selstatement & "FROM [pbstrans] "
                ' IE, CG and CT rows whose EnteredFrom is anything other than IE or POS, including null. The
                ' filter does not overlap the two earlier passes.
                sWhere = "Where (ID Like 'IE*' or ID Like 'CG*' or ID Like 'CT*') and ((EnteredFrom<>'IE' and EnteredFrom<>'POS') or EnteredFrom is Null) "


                For item = 0 To ItemArray.Length - 2
                    RaiseEvent OptimiseDBEvent(ToDBName & " : Pbstrans WI " & Str(BigDecimal))
                    SelectStk = Selstatement & sWhere & " and uid >" & ItemArray(item) & " and uid <=" & ItemArray(item + 1)
                    dxResult = pol.UpdateSQL(SelectStk, _DBLocation, FromDBName, _ServerIP)
                    If Mid(dxResult, 1, 1) = "!" Then
                        Throw New System.Exception(dxResult)
                    End If
                    BigDecimal += Limit
                Next item
                ' "ALL" is sent as the field list so that the remaining source columns are added
                ' before the final SELECT * pass.
                sFieldString = "ALL"
                sResult = "f=addtablefields" & "&fromDB=" & _DBLocation & "\" & FromDBName & "&toDB=" & _DBLocation & "\" & ToDBName & "&tableName=Pbstrans" & "&fieldNames=" & sFieldString
                dxResult = pol.getServerDataDX(_ServerIP, sResult)

                If Mid(dxResult, 1, 1) = "!" Then

                    Throw New System.Exception(dxResult)
                End If

                Selstatement = ""
                BigDecimal = 0.0
                ' Pass 4 takes every row outside the IE, CG and CT prefixes. With Undo999 it also
                ' leaves out BO, CO and SO, which BuildDatabase sends to PBO.
                If _Undo999 = False Then
                    DBConnection = ""
                    Selstatement = DBConnection & "Insert Into Pbstrans IN '" & _DBLocation & "\" & ToDBName & "' SELECT * FROM [pbstrans] "
                    sWhere = "Where (ID Not Like 'IE*' and  ID Not Like 'CG*' and  ID not Like 'CT*' )"
                Else
                    DBConnection = ""
                    Selstatement = DBConnection & "Insert Into Pbstrans IN '" & _DBLocation & "\" & ToDBName & "' SELECT * FROM [pbstrans] "
                    sWhere = "Where (ID Not Like 'IE*' and  ID Not Like 'CG*' and  ID not Like 'CT*' and ID not like 'BO*' and ID not like 'CO*' and ID not like 'SO*' )"
                End If

            Else
                ' Plain-copy route. It fetches the same UID boundaries but creates no table, so
                ' Pbstrans must already exist in ToDBName.
                sResult = "f=getuidarray&db=" & _DBLocation & "\" & FromDBName & "&tblName=pbstrans&maxItems=" & Limit
                dxResult = pol.getServerDataDX(_ServerIP, sResult)
                If Mid(dxResult, 1, 1) = "!" Then
                    Throw New System.Exception(dxResult)
                End If
                ItemArray = dxResult.Split(",")

                DBConnection = ""
                Selstatement = DBConnection & "Insert Into Pbstrans IN '" & _DBLocation & "\" & ToDBName & "' SELECT * FROM [pbstrans] "
                ' A text comparison that keeps IDs sorting after '.'. A null ID fails the
                ' comparison and is not copied.
                sWhere = " Where ID > '.' "

            End If
            'Append
            For item = 0 To ItemArray.Length - 2
                RaiseEvent OptimiseDBEvent(ToDBName & " : Pbstrans ALL " & Str(BigDecimal))
                ' Shared by both routes. It uses whichever Selstatement and sWhere were set above.
                SelectStk = Selstatement & sWhere & " and uid >" & ItemArray(item) & " and uid <=" & ItemArray(item + 1)
                dxResult = pol.UpdateSQL(SelectStk, _DBLocation, FromDBName, _ServerIP)
                If Mid(dxResult, 1, 1) = "!" Then
                    Throw New System.Exception(dxResult)
                End If
                BigDecimal += Limit
            Next item

            Exit Sub

        Catch ex As Exception
            MsgBox(ex.Message)
        End Try

    End Sub
    ''' <summary>
    ''' Copies stktrans in UID-bounded batches, following the same pattern as CreatePbstrans. The
    ''' optimised path creates the target with base columns, copies KM and ST rows, adds columns,
    ''' copies IE, CG and CT rows, then adds all remaining columns and copies the rest. The plain
    ''' path appends every row to an existing target. Errors are shown in a message box and not
    ''' passed to the caller.
    ''' </summary>
    Public Sub CreateStktrans(ByVal FromDBName As String, ByVal ToDBName As String, ByVal optimiseInsert As Boolean)
        Dim Selstatement As String
        Dim SelectStk As String
        Dim BigDecimal As Double = 0.0
        Dim Limit As Integer = 10000
        Dim sInsert As String = ""
        Dim ItemArray() As String
        Dim sTable As String = "stktrans"
        Dim ToDBConnection As String = ""
        Dim FieldsTrn As String = ""
        Dim FieldsOrder As String = ""
        Dim sResult As String = ""

        Dim sFieldString As String = ""
        Dim Tablename As String = ""
        Dim DBConnection As String = ""
        Dim sWhere As String = ""
        'FieldNames :
        Dim noRecords As Integer = 0
        Dim item As Integer = 0
        Try

            'Create Empty Tables
            If optimiseInsert = True Then


                RaiseEvent OptimiseDBEvent("Preparing : " & ToDBName & " : Stktrans")


                'Get List of uids from the original table :

                sResult = "f=getuidarray&db=" & _DBLocation & "\" & FromDBName & "&tblName=stktrans&maxItems=" & Limit
                ' UID boundaries for stktrans in the source file. They are paired into half-open
                ' ranges exactly as in CreatePbstrans.
                dxResult = pol.getServerDataDX(_ServerIP, sResult)

                If Mid(dxResult, 1, 1) = "!" Then

                    Throw New System.Exception(dxResult)
                End If

                ItemArray = dxResult.Split(",") 'Split it by the seperator we chose

                BigDecimal = 0.0

                sFieldString = ""
                sFieldString += "UID,ID,Part,Ord,Supp,Reference,DueDate,OrderNo,PackSlip,TrnType,InStkQty,WHQty,GLStatus,BatchNo,EnteredFrom,"
                sFieldString += "RefNote,ShipDate,UserID,FromArea,ToArea,FOB,SuppPart,SalesMan,StoreID,Desc,Price,Nett,PartsLabour "

                ' Creates Stktrans in the target with the base columns. Only rows whose ID is
                ' exactly 'XX' would be copied here.
                Selstatement = "SELECT " & sFieldString & " INTO [Stktrans] IN '" & _DBLocation & "\" & ToDBName & "' FROM [Stktrans] where ID ='XX'"
                dxResult = pol.UpdateSQL(Selstatement, _DBLocation, FromDBName, _ServerIP)
                If Mid(dxResult, 1, 1) = "!" Then
                    Throw New System.Exception(dxResult)
                End If

                sInsert = "Insert Into Stktrans IN '" & _DBLocation & "\" & ToDBName & "' "

                Selstatement = sInsert & " SELECT "
                Selstatement = Selstatement & sFieldString
                Selstatement = Selstatement & "FROM [Stktrans] "
                ' First pass: KM and ST rows, which keep only the base columns.
                sWhere = "Where (ID Like 'KM*' or ID Like 'ST*')"

                'Append
                For item = 0 To ItemArray.Length - 2
                    RaiseEvent OptimiseDBEvent(ToDBName & " : Stktrans KM " & Str(BigDecimal))
                    SelectStk = Selstatement & sWhere & " and uid >" & ItemArray(item) & " and uid <=" & ItemArray(item + 1)
                    dxResult = pol.UpdateSQL(SelectStk, _DBLocation, FromDBName, _ServerIP)
                    If Mid(dxResult, 1, 1) = "!" Then
                        Throw New System.Exception(dxResult)
                    End If
                    BigDecimal += Limit
                Next item

                'Add New Fields
                sFieldString = ""
                sFieldString += " BkOrd ,TaxCode ,RefPrice ,Disc ,Salestax,GST,Cost,Profit,Location,GrpCode, Lne, TaxPerc,Status,TaxPrice,"
                sFieldString += "InvNo,Hour,Freight ,PromoLine ,SerialNo , SubGroup ,PreTaxPrice ,  Source, LastModified,DeptCode, Category, GLCode, RfcQty,InvPrice"

                ' Adds the pricing, tax and classification fields to the target's Stktrans before
                ' the IE pass selects them.
                sResult = "f=addtablefields" & "&fromDB=" & _DBLocation & "\" & FromDBName & "&toDB=" & _DBLocation & "\" & ToDBName & "&tableName=Stktrans" & "&fieldNames=" & sFieldString
                dxResult = pol.getServerDataDX(_ServerIP, sResult)

                If Mid(dxResult, 1, 1) = "!" Then

                    Throw New System.Exception(dxResult)
                End If


                BigDecimal = 0.0
                DBConnection = ""
                Selstatement = DBConnection & "Insert Into Stktrans IN '" & _DBLocation & "\" & ToDBName & "'  SELECT "
                Selstatement = Selstatement & "UID,ID,Part,Desc,Ord,Supp,BkOrd,TaxCode,RefPrice,Disc,Price,Nett,SalesTax,GST,Cost,Profit,Location,GrpCode,"
                Selstatement = Selstatement & "Lne,TaxPerc,Status,TaxPrice,FromArea,ToArea,Reference,DueDate,OrderNo,PackSlip,TrnType,InvNo,Hour,SalesMan,"
                Selstatement = Selstatement & "Freight,InStkQty,PartsLabour,PromoLine,SerialNo,SubGroup,UserID,PreTaxPrice,GLStatus,BatchNo,Source, "
                Selstatement = Selstatement & "LastModified,EnteredFrom,DeptCode,Category,WHQty,GLCode,RfcQty,FOB,InvPrice "
                Selstatement = Selstatement & "FROM [Stktrans] "
                ' Second pass takes all IE, CG and CT rows, whatever their EnteredFrom value.
                sWhere = "Where (ID Like 'IE*' or ID Like 'CG*' or ID Like 'CT*') "


                'Append
                For item = 0 To ItemArray.Length - 2
                    RaiseEvent OptimiseDBEvent(ToDBName & " : Stktrans IE " & Str(BigDecimal))
                    SelectStk = Selstatement & sWhere & " and uid >" & ItemArray(item) & " and uid <=" & ItemArray(item + 1)
                    dxResult = pol.UpdateSQL(SelectStk, _DBLocation, FromDBName, _ServerIP)
                    If Mid(dxResult, 1, 1) = "!" Then
                        Throw New System.Exception(dxResult)
                    End If
                    BigDecimal += Limit
                Next item

                ' Adds every remaining source column before the final SELECT * pass.
                sFieldString = "ALL"
                sResult = "f=addtablefields" & "&fromDB=" & _DBLocation & "\" & FromDBName & "&toDB=" & _DBLocation & "\" & ToDBName & "&tableName=Stktrans" & "&fieldNames=" & sFieldString
                dxResult = pol.getServerDataDX(_ServerIP, sResult)

                If Mid(dxResult, 1, 1) = "!" Then

                    Throw New System.Exception(dxResult)
                End If

                BigDecimal = 0.0
                Selstatement = ""
                If _Undo999 = False Then
                    DBConnection = ""
                    Selstatement = DBConnection & "Insert Into Stktrans IN '" & _DBLocation & "\" & ToDBName & "'  SELECT * FROM [Stktrans] "
                    ' Excludes the five prefixes handled by the earlier passes, so each row with
                    ' one of those prefixes is copied by one pass only.
                    sWhere = " Where (ID Not Like 'IE*' and  ID Not Like 'CG*' and  ID Not Like 'CT*' and ID Not Like 'KM*' and ID Not Like 'ST*')"
                Else
                    DBConnection = ""
                    Selstatement = DBConnection & "Insert Into Stktrans IN '" & _DBLocation & "\" & ToDBName & "'  SELECT * FROM [Stktrans] "
                    ' With Undo999, BO, CO and SO rows are also left out. BuildDatabase copies
                    ' them to PBO separately.
                    sWhere = " Where (ID Not Like 'IE*' and  ID Not Like 'CG*' and  ID Not Like 'CT*' and ID Not Like 'KM*' and ID Not Like 'ST*' and ID Not Like 'BO*' and ID Not Like 'CO*' and ID Not Like 'SO*')"
                End If
            Else
                sResult = "f=getuidarray&db=" & _DBLocation & "\" & FromDBName & "&tblName=stktrans&maxItems=" & Limit
                dxResult = pol.getServerDataDX(_ServerIP, sResult)
                If Mid(dxResult, 1, 1) = "!" Then
                    Throw New System.Exception(dxResult)
                End If
                ItemArray = dxResult.Split(",")

                DBConnection = ""
                ' Plain route. It creates no table, so Stktrans must already exist in ToDBName,
                ' and null IDs fail the ID > '.' test.
                Selstatement = DBConnection & "Insert Into Stktrans IN '" & _DBLocation & "\" & ToDBName & "'  SELECT* FROM [Stktrans] "
                sWhere = " Where ID >'.'"
            End If
            'Append
            For item = 0 To ItemArray.Length - 2
                RaiseEvent OptimiseDBEvent(ToDBName & " : Stktrans ALL " & Str(BigDecimal))
                ' Final batched pass shared by both routes, using the Selstatement and sWhere
                ' chosen above.
                SelectStk = Selstatement & sWhere & " and uid >" & ItemArray(item) & " and uid <=" & ItemArray(item + 1)
                dxResult = pol.UpdateSQL(SelectStk, _DBLocation, FromDBName, _ServerIP)
                If Mid(dxResult, 1, 1) = "!" Then
                    Throw New System.Exception(dxResult)
                End If
                BigDecimal += Limit
            Next item


            Exit Sub
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try

    End Sub

End Class
