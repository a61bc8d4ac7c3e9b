' Runs a sequence of period-end jobs against a company database (an end-of-month summary, a
' database or file snapshot, and customer, supplier, product and order statistics), each either in
' process or on a remote server. Every step has the same two routes: an empty serverIP or
' "localhost" calls NetObj or a GenerateStatistics object directly, and any other address sends an
' "f=...&..." request string through NetObj.GetServerDataDX after passing it through fnKey. A
' reply starting with "!" is failure text; it is rethrown and then caught, so each public Sub
' reports progress, cancellation and errors only through GenStatsEvent. The caller sets the
' properties first, and may set cancelProcess while a job runs; the batch loops check it before
' every batch. Option Compare Text makes every string "=" in this file case-insensitive, so a
' serverIP of "LocalHost" also takes the local route.
Option Compare Text

Public Class GenStatsAsync

    ''' <summary>
    ''' Every report is the text "stage:kind:value", where kind is maximum, value, increment,
    ''' completed, cancel or error. For completed and cancel the value part is empty; for error it
    ''' is the exception message. None of the generate or copy methods lets an exception reach the
    ''' caller, so a listener must parse these strings to learn the outcome.
    ''' </summary>
    Public Event GenStatsEvent(Status As String)

    Private _dbLocation As String
    Private _serverIP As String
    ''' <summary>
    ''' Used two ways: as a subfolder name under dbLocation for the file copies, and as a suffix on
    ''' the name of the restored SQL Server database.
    ''' </summary>
    Private _backupFolder As String
    Private _sinceLastGenerated As Boolean
    ''' <summary>
    ''' Holds the most recent reply from any step. Every method overwrites it, and a leading "!"
    ''' marks the reply as an error message.
    ''' </summary>
    Private result As String
    Private dsResult As DataSet
    Private sql As String
    Private customerCount As Integer
    Private supplierCount As Integer
    Private productCount As Integer
    Private orderCount As Integer
    ''' <summary>
    ''' Batch size given to every generator call, and also the amount each increment event reports.
    ''' Defaults to 100.
    ''' </summary>
    Private _maxItems As Integer = 100
    ''' <summary>
    ''' The resume cursor for the batch loops, shared by all methods of the instance. Each loop
    ''' resets it to "" before starting, so two methods running at once on one instance would
    ''' overwrite each other's position. toItem stays "" throughout.
    ''' </summary>
    Private fromItem As String
    Private toItem As String
    ''' <summary>
    ''' Read only at set checkpoints: before each batch in the loops, and after the work in
    ''' generateEOMSummary and copyDatabase. Setting it takes effect at the next checkpoint, and
    ''' that method returns after a cancel event without a completed event.
    ''' </summary>
    Private _cancelProcess As Boolean = False
    ''' <summary>
    ''' Sent unchanged as the np argument (or np= request value) to every generator call.
    ''' </summary>
    Private _isNewPeriod As Boolean = False
    ''' <summary>
    ''' Sent as the rebuild flag to the statistics generators and, on the remote route only, to the
    ''' supplier balances request.
    ''' </summary>
    Private _rebuildGraphs As Boolean = False

    Public Property dbLocation As String
        Get
            Return _dbLocation
        End Get
        Set
            _dbLocation = Value
        End Set
    End Property

    Public Property serverIP As String
        Get
            Return _serverIP
        End Get
        Set
            _serverIP = Value
        End Set
    End Property

    ''' <summary>
    ''' Exposed as Double but stored as Integer. CInt rounds halves to even, so 150.5 is stored as
    ''' 150 and 151.5 as 152. A value outside the Integer range throws OverflowException from this
    ''' setter. Zero or negative values are stored as given.
    ''' </summary>
    Public Property maxItems As Double
        Get
            Return _maxItems
        End Get
        Set(value As Double)
            _maxItems = CInt(value)
        End Set
    End Property

    Public Property sinceLastGenerated As Boolean
        Get
            Return _sinceLastGenerated
        End Get
        Set
            _sinceLastGenerated = Value
        End Set
    End Property
    Public Property cancelProcess As Boolean
        Get
            Return _cancelProcess
        End Get
        Set
            _cancelProcess = Value
        End Set
    End Property
    Public Property isNewPeriod As Boolean
        Get
            Return _isNewPeriod
        End Get
        Set
            _isNewPeriod = Value
        End Set
    End Property
    Public Property rebuildGraphs As Boolean
        Get
            Return _rebuildGraphs
        End Get
        Set
            _rebuildGraphs = Value
        End Set
    End Property
    Public Property backupFolder As String
        Get
            Return _backupFolder
        End Get
        Set
            _backupFolder = Value
        End Set
    End Property
    ''' <summary>
    ''' A single remote call with no local route: the request always goes to serverIP through
    ''' GetServerDataDX, whatever serverIP holds.
    ''' </summary>
    Public Sub generateEOMSummary()
        Try
            Dim PBS As New PeachOnlineServer.GenerateStatistics
            Dim classMethod As String = "f=generateeomsummary" & "&lcn=" & dbLocation
            result = NetObj.GetServerDataDX(serverIP, fnKey(classMethod))
            ' With Option Compare Text a one-character comparison works the same as a
            ' case-sensitive one, so any reply starting with "!" becomes the error message.
            If Mid(result, 1, 1) = "!" Then
                Throw New Exception(result)
            End If
            RaiseEvent GenStatsEvent("generateeomsummary:completed:")

            ' Cancellation is checked only after the summary has run, so a cancelled run still
            ' raises completed first and then cancel.
            If _cancelProcess = True Then
                RaiseEvent GenStatsEvent("generateeomsummary:cancel:")
                Exit Sub
            End If

        Catch ex As Exception
            RaiseEvent GenStatsEvent("generateeomsummary:error:" & ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Snapshots the current data into backupFolder. If SQL Server is active, the database is
    ''' backed up and then restored under a new name. Otherwise the pbs.mdb and pbo.mdb files are
    ''' rotated. In both cases the log files are then moved into the backup folder.
    ''' </summary>
    Public Sub copyDatabase()
        Try
            Dim isActive As Boolean = False
            ' This local-or-remote test is repeated before every step below. The local calls and
            ' the remote requests take the same values in the same roles.
            If serverIP = "" Or LCase(serverIP) = "localhost" Then
                isActive = NetObj.getsqlserveractive
            Else
                Dim classMethod As String = "f=getsqlserveractive"
                result = NetObj.GetServerDataDX(serverIP, fnKey(classMethod))
                ' The remote reply counts as active only when its trimmed text is "true" in any
                ' case. An error reply such as "!..." therefore counts as inactive, and the method
                ' falls through to the file-copy branch instead of failing.
                isActive = (LCase(Trim(result)) = "true")
            End If
            If isActive Then
                Dim shortDBName As String
                Dim sourceDBPath As String
                If serverIP = "" Or LCase(serverIP) = "localhost" Then
                    result = NetObj.getsqlserverdbname(dbLocation)
                Else
                    Dim classMethod As String = "f=getsqlserverdbname" & "&db=" & dbLocation
                    result = NetObj.GetServerDataDX(serverIP, fnKey(classMethod))
                End If
                If Mid(result, 1, 1) = "!" Then
                    Throw New Exception(result)
                End If
                ' The database name returned here is used in every later SQL Server step: the
                ' data-path lookup, the backup, and the restored name.
                shortDBName = result
                If serverIP = "" Or LCase(serverIP) = "localhost" Then
                    result = NetObj.getsqlserverdatapath(shortDBName)
                Else
                    Dim classMethod As String = "f=getsqlserverdatapath" & "&db=" & shortDBName
                    result = NetObj.GetServerDataDX(serverIP, fnKey(classMethod))
                End If
                If Mid(result, 1, 1) = "!" Then
                    Throw New Exception(result)
                End If
                sourceDBPath = result
                ' For example, a database named PBS with backupFolder "P01" gives the target name
                ' "PBS_P01". If sourceDBPath is "D:\DATA\", the backup goes to "D:\DATA\Backup\"
                ' and the restore goes to "D:\DATA\P01\". The path is joined with no separator
                ' added, so sourceDBPath needs its trailing backslash.
                Dim targetDBName As String = shortDBName & "_" & backupFolder
                Dim backupFolderPath = sourceDBPath & "Backup\"
                Dim restoreFolderPath = sourceDBPath & backupFolder & "\"
                'replace \\ characters in path
                sourceDBPath = sourceDBPath.Replace("\\", "\")
                ' Backslashes cannot stay in a database name, so all of them are removed. A
                ' backupFolder of "\P01" still gives "PBS_P01", while the restore path
                ' "D:\DATA\\P01\" is collapsed to "D:\DATA\P01\" by the Replace calls next to it.
                targetDBName = targetDBName.Replace("\", "")
                backupFolderPath = backupFolderPath.Replace("\\", "\")
                restoreFolderPath = restoreFolderPath.Replace("\\", "\")

                'backup sql server db
                If serverIP = "" Or LCase(serverIP) = "localhost" Then
                    ' The backup must return without "!" before the restore runs, because the
                    ' restore reads from the same backupFolderPath. A failed backup throws and
                    ' skips the restore.
                    result = NetObj.BackupSQLServerDB(shortDBName, sourceDBPath, backupFolderPath)
                Else
                    Dim classMethod As String = "f=backupsqlserverdb" & "&db=" & shortDBName & "&fromlcn=" & sourceDBPath & "&tolcn=" & backupFolderPath
                    result = NetObj.GetServerDataDX(serverIP, fnKey(classMethod))
                End If
                If Mid(result, 1, 1) = "!" Then
                    Throw New Exception(result)
                End If
                'restore sql server db to new prior folder
                If serverIP = "" Or LCase(serverIP) = "localhost" Then
                    ' Restores the backup as a second database named targetDBName, with its files
                    ' under restoreFolderPath. The source database keeps its name shortDBName.
                    result = NetObj.RestoreSQLServerDB(shortDBName, targetDBName, backupFolderPath, restoreFolderPath)
                Else
                    Dim classMethod As String = "f=restoresqlserverdb" & "&db=" & shortDBName & "&restoredbname=" & targetDBName & "&backupdblcn=" & backupFolderPath & "&restoredblcn=" & restoreFolderPath
                    result = NetObj.GetServerDataDX(serverIP, fnKey(classMethod))
                End If
                If Mid(result, 1, 1) = "!" Then
                    Throw New Exception(result)
                End If
            Else
                'copy pbs and pbo files from current folder to new prior folder

                If serverIP = "" Or LCase(serverIP) = "localhost" Then
                    ' The move into prioryear has to come before the copy below. Otherwise the
                    ' earlier snapshot in backupFolder would be overwritten and lost. The two True
                    ' arguments match overwrite=true&move=true in the remote request.
                    result = NetObj.copyFile("", dbLocation & "\" & backupFolder & "\pbs.mdb", dbLocation & "\" & backupFolder & "\prioryear\pbs.mdb", True, True)
                Else
                    Dim classMethod As String = "f=copyfile" & "&lcn=" & "&fromfile=" & dbLocation & "\" & backupFolder & "\pbs.mdb&tofile=" & dbLocation & "\" & backupFolder & "\prioryear\pbs.mdb&overwrite=true&move=true"
                    result = NetObj.GetServerDataDX(serverIP, fnKey(classMethod))
                End If
                ' A missing source file is accepted here, because InStr in text mode finds "From
                ' File Not Found" in any case. On a first run there is no earlier snapshot to
                ' move. Any other "!" reply still throws.
                If Mid(result, 1, 1) = "!" And InStr(result, "From File Not Found", CompareMethod.Text) = 0 Then
                    Throw New Exception(result)
                End If

                If serverIP = "" Or LCase(serverIP) = "localhost" Then
                    result = NetObj.copyFile("", dbLocation & "\" & backupFolder & "\pbo.mdb", dbLocation & "\" & backupFolder & "\prioryear\pbo.mdb", True, True)
                Else
                    Dim classMethod As String = "f=copyfile" & "&lcn=" & "&fromfile=" & dbLocation & "\" & backupFolder & "\pbo.mdb&tofile=" & dbLocation & "\" & backupFolder & "\prioryear\pbo.mdb&overwrite=true&move=true"
                    result = NetObj.GetServerDataDX(serverIP, fnKey(classMethod))
                End If
                If Mid(result, 1, 1) = "!" And InStr(result, "From File Not Found", CompareMethod.Text) = 0 Then
                    Throw New Exception(result)
                End If

                'copy pbs and pbo files from backup to new current folder
                If serverIP = "" Or LCase(serverIP) = "localhost" Then
                    ' A plain copy (move is False), so the live pbs.mdb stays in dbLocation.
                    ' Unlike the moves above, a missing source file is treated as an error.
                    result = NetObj.copyFile("", dbLocation & "\pbs.mdb", dbLocation & "\" & backupFolder & "\pbs.mdb", True, False)
                Else
                    Dim classMethod As String = "f=copyfile" & "&lcn=" & "&fromfile=" & dbLocation & "\pbs.mdb" & "&tofile=" & dbLocation & "\" & backupFolder & "\pbs.mdb&overwrite=true&move=false"
                    result = NetObj.GetServerDataDX(serverIP, fnKey(classMethod))
                End If
                If Mid(result, 1, 1) = "!" Then
                    Throw New Exception(result)
                End If

                If serverIP = "" Or LCase(serverIP) = "localhost" Then
                    result = NetObj.copyFile("", dbLocation & "\pbo.mdb", dbLocation & "\" & backupFolder & "\pbo.mdb", True, False)
                Else
                    Dim classMethod As String = "f=copyFile" & "&lcn=" & "&fromfile=" & dbLocation & "\pbo.mdb" & "&tofile=" & dbLocation & "\" & backupFolder & "\pbo.mdb&overwrite=true&move=false"
                    result = NetObj.GetServerDataDX(serverIP, fnKey(classMethod))
                End If
                If Mid(result, 1, 1) = "!" Then
                    Throw New Exception(result)
                End If
            End If
            ' The log moves run after either branch. Each one accepts a missing source file, so an
            ' absent log does not stop the rest.
            If serverIP = "" Or LCase(serverIP) = "localhost" Then
                result = NetObj.copyFile("", dbLocation & "\pbspost.log", dbLocation & "\" & backupFolder & "\pbspost.log", True, True)
            Else
                Dim classMethod As String = "f=copyfile" & "&lcn=" & "&fromfile=" & dbLocation & "\pbspost.log" & "&tofile=" & dbLocation & "\" & backupFolder & "\pbspost.log&overwrite=true&move=true"
                result = NetObj.GetServerDataDX(serverIP, fnKey(classMethod))
            End If
            If Mid(result, 1, 1) = "!" And InStr(result, "From File Not Found", CompareMethod.Text) = 0 Then
                Throw New Exception(result)
            End If


            If serverIP = "" Or LCase(serverIP) = "localhost" Then
                ' These three logs are named relative to "./" instead of dbLocation, on both the
                ' local and the remote route.
                result = NetObj.copyFile("./", "polerror.log", dbLocation & "\" & backupFolder & "\polerror.log", True, True)
            Else
                Dim classMethod As String = "f=copyfile" & "&lcn=./&fromfile=polerror.log&tofile=" & dbLocation & "\" & backupFolder & "\polerror.log&overwrite=true&move=true"
                result = NetObj.GetServerDataDX(serverIP, fnKey(classMethod))
            End If
            If Mid(result, 1, 1) = "!" And InStr(result, "From File Not Found", CompareMethod.Text) = 0 Then
                Throw New Exception(result)
            End If

            If serverIP = "" Or LCase(serverIP) = "localhost" Then
                result = NetObj.copyFile("./", "pbsperf.log", dbLocation & "\" & backupFolder & "\pbsperf.log", True, True)
            Else
                Dim classMethod As String = "f=copyfile" & "&lcn=./&fromfile=pbsperf.log&tofile=" & dbLocation & "\" & backupFolder & "\pbsperf.log&overwrite=true&move=true"
                result = NetObj.GetServerDataDX(serverIP, fnKey(classMethod))
            End If
            If Mid(result, 1, 1) = "!" And InStr(result, "From File Not Found", CompareMethod.Text) = 0 Then
                Throw New Exception(result)
            End If


            If serverIP = "" Or LCase(serverIP) = "localhost" Then
                result = NetObj.copyFile("./", "pbsdebug.log", dbLocation & "\" & backupFolder & "\pbsdebug.log", True, True)
            Else
                Dim classMethod As String = "f=copyfile" & "&lcn=./&fromfile=pbsdebug.log&tofile=" & dbLocation & "\" & backupFolder & "\pbsdebug.log&overwrite=true&move=true"
                result = NetObj.GetServerDataDX(serverIP, fnKey(classMethod))
            End If
            If Mid(result, 1, 1) = "!" And InStr(result, "From File Not Found", CompareMethod.Text) = 0 Then
                Throw New Exception(result)
            End If

            ' Completed is raised before the cancel check, so a cancel set during the copy is
            ' reported after completed.
            RaiseEvent GenStatsEvent("copydatabase:completed:")
            If _cancelProcess = True Then
                RaiseEvent GenStatsEvent("copydatabase:cancel:")
                Exit Sub
            End If

        Catch ex As Exception
            RaiseEvent GenStatsEvent("copydatabase:error:" & ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Two passes over the customers: first balances, then statistics. Both use the same batch
    ''' protocol and the same progress range.
    ''' </summary>
    Public Sub generateCustomerStatistics()
        Try
            '************* Customer Balances - Part 1 *************************************
            Dim gs As New PeachOnlineServer.GenerateStatistics
            Dim buildStats24 As Boolean = False
            Dim custStatCount As Integer = 0

            ' The custstat row count is read into custStatCount. buildStats24 stays False, so the
            ' customer statistics pass always sends False for stat24.
            sql = "select count(*) as cnt from custstat"

            dsResult = NetObj.GetPBSDataDS(sql, _dbLocation, "pbs.mdb", 0, True, _serverIP, "", True, "")
            If Mid(dsResult.DataSetName, 1, 1) = "!" Then
                Throw New Exception(dsResult.DataSetName)
            End If

            custStatCount = CInt(dsResult.Tables(0).Rows(0)("cnt"))
            buildStats24 = False

            fromItem = ""
            toItem = ""
            ' custcode > '' skips blank codes. Because a NULL comparison is not true in SQL, it
            ' also skips NULL codes. This count sets the progress range for both passes.
            sql = "select count(custcode) as cnt from customer where custcode > ''"

            dsResult = NetObj.GetPBSDataDS(sql, _dbLocation, "pbs.mdb", 0, True, _serverIP, "", True, "")
            If Mid(dsResult.DataSetName, 1, 1) = "!" Then
                Throw New Exception(dsResult.DataSetName)
            End If
            customerCount = CInt(dsResult.Tables(0).Rows(0)("cnt"))

            ' Str adds a leading space to non-negative numbers, so 250 customers arrive as
            ' "customerbalances:maximum: 250".
            RaiseEvent GenStatsEvent("customerbalances:maximum:" & Str(customerCount))
            RaiseEvent GenStatsEvent("customerbalances:value:0")

            ' Each call works from fromItem with a batch size of _maxItems. A non-empty reply
            ' becomes the next fromItem, so the following call resumes from it. An empty reply
            ' ends the pass. The loop has no other exit except cancel or an error.
            Do While True
                If _cancelProcess = True Then
                    RaiseEvent GenStatsEvent("customerbalances:cancel:")
                    Exit Sub
                End If

                If _serverIP = "" Or LCase(_serverIP) = "localhost" Then
                    result = gs.GenerateCustomerBalances(_dbLocation, _isNewPeriod, fromItem, toItem, _maxItems, "")
                Else
                    ' "&" and "<" in a key are swapped for "^" and "`" so that a key containing
                    ' "&" cannot split the request into extra name=value pairs.
                    Dim classMethod = "f=generatecustomerbalances&lcn=" & _dbLocation & "&np=" & strBoolean(_isNewPeriod) & "&fromitem=" & _
                        fromItem.Replace("&", "^").Replace("<", "`") & "&toitem=" & toItem.Replace("&", "^").Replace("<", "`") & "&maxitems=" & _maxItems & "&currdate="
                    result = NetObj.GetServerDataDX(_serverIP, fnKey(classMethod))
                End If
                ' The "!" test must come before the empty test. An error reply is never empty, and
                ' an empty reply is the only signal that the pass is finished.
                If Mid(result, 1, 1) = "!" Then
                    Throw New Exception(result)
                ElseIf result = "" Then
                    ' The increments add up to _maxItems times the number of non-empty replies,
                    ' which need not equal the count. This event therefore sets the progress value
                    ' to the exact total.
                    RaiseEvent GenStatsEvent("customerbalances:value:" & Str(customerCount))
                    Exit Do
                End If
                RaiseEvent GenStatsEvent("customerbalances:increment:" & Str(_maxItems))
                fromItem = result
            Loop
            ' Resets the progress value for the statistics pass. No new maximum is sent, so the
            ' range is still customerCount.
            RaiseEvent GenStatsEvent("customerstatistics:value:0")

            fromItem = ""
            toItem = ""
            Do While True
                If _cancelProcess = True Then
                    RaiseEvent GenStatsEvent("customerstatistics:cancel:")
                    Exit Sub
                End If

                If _serverIP = "" Or LCase(_serverIP) = "localhost" Then
                    result = gs.GenerateCustomerStatistics(_dbLocation, _isNewPeriod, fromItem, toItem, _maxItems, "", buildStats24, rebuildGraphs)
                Else
                    ' Str on a Boolean gives "True" or "False" with a capital letter, while np is
                    ' written through strBoolean in lower case.
                    Dim classMethod = "f=generatecustomerstatistics&lcn=" & _dbLocation & "&np=" & strBoolean(_isNewPeriod) & "&fromitem=" & _
                        fromItem.Replace("&", "^").Replace("<", "`") & "&toitem=" & toItem.Replace("&", "^").Replace("<", "`") & "&maxitems=" & _maxItems & "&currdate=&stat24=" & Trim(Str(buildStats24)) & "&rebuild=" & Trim(Str(rebuildGraphs))
                    result = NetObj.GetServerDataDX(_serverIP, fnKey(classMethod))
                End If
                If Mid(result, 1, 1) = "!" Then
                    Throw New Exception(result)
                ElseIf result = "" Then
                    RaiseEvent GenStatsEvent("customerstatistics:value:" & Str(customerCount))
                    ' Completed is raised only here. A run that stops during the balances pass
                    ' never reports completed.
                    RaiseEvent GenStatsEvent("customerstatistics:completed:")
                    Exit Do
                End If
                RaiseEvent GenStatsEvent("customerstatistics:increment:" & Str(_maxItems))
                fromItem = result
            Loop

        Catch ex As Exception
            ' Any failure in either pass, and in the count queries too, is reported under the
            ' "customerstatistics" stage label.
            RaiseEvent GenStatsEvent("customerstatistics:error:" & ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Same two-pass protocol as the customer method, counted over suppliers with non-blank codes,
    ''' and with no stat24 flag.
    ''' </summary>
    Public Sub generateSupplierStatistics()

        Try
            Dim gs As New PeachOnlineServer.GenerateStatistics
            fromItem = ""
            toItem = ""

            sql = "select count(suppcode) as cnt from supplier where suppcode > ''"

            dsResult = NetObj.GetPBSDataDS(sql, _dbLocation, "pbs.mdb", 0, True, _serverIP, "", True, "")
            If Mid(dsResult.DataSetName, 1, 1) = "!" Then
                Throw New Exception(dsResult.DataSetName)
            End If
            supplierCount = CInt(dsResult.Tables(0).Rows(0)("cnt"))

            RaiseEvent GenStatsEvent("supplierbalances:maximum:" & Str(supplierCount))
            RaiseEvent GenStatsEvent("supplierbalances:value:0")

            Do While True
                If _cancelProcess = True Then
                    RaiseEvent GenStatsEvent("supplierbalances:cancel:")
                    Exit Sub
                End If

                If _serverIP = "" Or LCase(_serverIP) = "localhost" Then
                    result = gs.GenerateSupplierBalances(dbLocation, _isNewPeriod, fromItem, toItem, _maxItems, "")
                Else
                    ' The remote balances request also carries the rebuild flag, but the local
                    ' GenerateSupplierBalances call is not given one.
                    Dim classMethod = "f=generatesupplierbalances&lcn=" & dbLocation & "&np=" & strBoolean(_isNewPeriod) & "&fromitem=" & _
                        fromItem.Replace("&", "^").Replace("<", "`") & "&toitem=" & toItem.Replace("&", "^").Replace("<", "`") & "&maxitems=" & _
                        _maxItems & "&currdate=&rebuild=" & Trim(Str(rebuildGraphs))
                    result = NetObj.GetServerDataDX(_serverIP, fnKey(classMethod))
                End If
                If Mid(result, 1, 1) = "!" Then
                    Throw New Exception(result)
                ElseIf result = "" Then
                    RaiseEvent GenStatsEvent("supplierbalances:value:" & Str(supplierCount))
                    Exit Do
                End If
                RaiseEvent GenStatsEvent("supplierbalances:increment:" & Str(_maxItems))
                fromItem = result
            Loop
            RaiseEvent GenStatsEvent("supplierstatistics:value:0")

            fromItem = ""
            toItem = ""
            Do While True
                If _cancelProcess = True Then
                    RaiseEvent GenStatsEvent("supplierstatistics:cancel:")
                    Exit Sub
                End If

                If _serverIP = "" Or LCase(_serverIP) = "localhost" Then
                    result = gs.GenerateSupplierStatistics(dbLocation, _isNewPeriod, fromItem, toItem, _maxItems, "", rebuildGraphs)
                Else
                    Dim classMethod = "f=generatesupplierstatistics&lcn=" & dbLocation & "&np=" & strBoolean(_isNewPeriod) & "&fromitem=" & _
                        fromItem.Replace("&", "^").Replace("<", "`") & "&toitem=" & toItem.Replace("&", "^").Replace("<", "`") & "&maxitems=" & _
                        _maxItems & "&currdate=&rebuild=" & Trim(Str(rebuildGraphs))
                    result = NetObj.GetServerDataDX(_serverIP, fnKey(classMethod))
                End If
                If Mid(result, 1, 1) = "!" Then
                    Throw New Exception(result)
                ElseIf result = "" Then
                    RaiseEvent GenStatsEvent("supplierstatistics:value:" & Str(supplierCount))
                    RaiseEvent GenStatsEvent("supplierstatistics:completed:")
                    Exit Do
                End If
                RaiseEvent GenStatsEvent("supplierstatistics:increment:" & Str(_maxItems))
                fromItem = result
            Loop

        Catch ex As Exception
            ' Errors from either supplier pass are reported under the "supplierstatistics" label.
            RaiseEvent GenStatsEvent("supplierstatistics:error:" & ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' A product pass and then a product-area pass. Both use the product count as their progress
    ''' range and both send the stat24 and rebuild flags.
    ''' </summary>
    Public Sub generateProductStatistics()

        Try
            Dim gs As New PeachOnlineServer.GenerateStatistics
            Dim buildStats24 As Boolean = False
            Dim stat24Count As Integer = 0

            sql = "select count(*) as cnt from prodstat"

            dsResult = NetObj.GetPBSDataDS(sql, _dbLocation, "pbs.mdb", 0, True, _serverIP, "", True, "")
            If Mid(dsResult.DataSetName, 1, 1) = "!" Then
                Throw New Exception(dsResult.DataSetName)
            End If

            ' The prodstat row count is stored in stat24Count. buildStats24 is set to True right
            ' after, so both product passes always receive True for stat24.
            stat24Count = CInt(dsResult.Tables(0).Rows(0)("cnt"))
            buildStats24 = False
            buildStats24 = True

            fromItem = ""
            toItem = ""
            sql = "select count(part) as cnt from product where part > '' "

            dsResult = NetObj.GetPBSDataDS(sql, _dbLocation, "pbs.mdb", 0, True, _serverIP, "", True, "")
            If Mid(dsResult.DataSetName, 1, 1) = "!" Then
                Throw New Exception(dsResult.DataSetName)
            End If
            productCount = CInt(dsResult.Tables(0).Rows(0)("cnt"))

            RaiseEvent GenStatsEvent("productstatistics:maximum:" & Str(productCount))
            RaiseEvent GenStatsEvent("productstatistics:value:0")
            Do While True
                If _cancelProcess = True Then
                    RaiseEvent GenStatsEvent("productstatistics:cancel:")
                    Exit Sub
                End If

                If _serverIP = "" Or LCase(_serverIP) = "localhost" Then
                    result = gs.GenerateProductStatistics(_dbLocation, _isNewPeriod, fromItem, toItem, _maxItems, "", buildStats24, rebuildGraphs)
                Else
                    Dim classMethod = "f=generateproductstatistics&lcn=" & _dbLocation & "&np=" & strBoolean(_isNewPeriod) & "&fromitem=" & _
                        fromItem.Replace("&", "^").Replace("<", "`") & "&toitem=" & toItem.Replace("&", "^").Replace("<", "`") & "&maxitems=" & _maxItems & "&currdate=&stat24=" & Trim(Str(buildStats24)) & "&rebuild=" & Trim(Str(rebuildGraphs))
                    result = NetObj.GetServerDataDX(_serverIP, fnKey(classMethod))
                End If
                If Mid(result, 1, 1) = "!" Then
                    Throw New Exception(result)
                ElseIf result = "" Then
                    RaiseEvent GenStatsEvent("productstatistics:value:" & Str(productCount))
                    Exit Do
                End If
                RaiseEvent GenStatsEvent("productstatistics:increment:" & Str(_maxItems))
                fromItem = result
            Loop
            ' Resets the progress value before the area pass. The area events then use the
            ' "productareastatistics" label, with no new maximum.
            RaiseEvent GenStatsEvent("productstatistics:value:0")

            fromItem = ""
            toItem = ""
            Do While True
                If _cancelProcess = True Then
                    RaiseEvent GenStatsEvent("productareastatistics:cancel:")
                    Exit Sub
                End If

                If _serverIP = "" Or LCase(_serverIP) = "localhost" Then
                    ' Same cursor protocol as the product pass, with fromItem reset to "" above so
                    ' the area pass starts from the beginning.
                    result = gs.GenerateProductAreaStatistics(_dbLocation, _isNewPeriod, fromItem, toItem, _maxItems, "", buildStats24, rebuildGraphs)
                Else
                    Dim classMethod = "f=generateproductareastatistics&lcn=" & _dbLocation & "&np=" & strBoolean(_isNewPeriod) & "&fromitem=" & _
                        fromItem.Replace("&", "^").Replace("<", "`") & "&toitem=" & toItem.Replace("&", "^").Replace("<", "`") & "&maxitems=" & _maxItems & "&currdate=&stat24=" & Trim(Str(buildStats24)) & "&rebuild=" & Trim(Str(rebuildGraphs))
                    result = NetObj.GetServerDataDX(_serverIP, fnKey(classMethod))
                End If
                If Mid(result, 1, 1) = "!" Then
                    Throw New Exception(result)
                ElseIf result = "" Then
                    RaiseEvent GenStatsEvent("productareastatistics:value:" & Str(productCount))
                    RaiseEvent GenStatsEvent("productareastatistics:completed:")
                    Exit Do
                End If
                RaiseEvent GenStatsEvent("productareastatistics:increment:" & Str(_maxItems))
                fromItem = result

            Loop

            Dim updateBackupFolders = _isNewPeriod

        Catch ex As Exception
            ' Errors from either product pass are reported under the "productstatistics" label.
            RaiseEvent GenStatsEvent("productstatistics:error:" & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Order totals are built per product and then per product area. Branch transfers follow only
    ''' after the area pass ends normally.
    ''' </summary>
    Public Sub generateOrderStatistics()
        Try
            Dim PBS As New PeachOnlineServer.GenerateStatistics
            fromItem = ""
            toItem = ""
            ' Progress for both order passes is measured against the count of non-blank product
            ' codes, the same query the product method uses.
            sql = "select count(part) as cnt from product where part > ''"

            dsResult = NetObj.GetPBSDataDS(sql, _dbLocation, "pbs.mdb", 0, True, _serverIP, "", True, "")
            If Mid(dsResult.DataSetName, 1, 1) = "!" Then
                Throw New Exception(dsResult.DataSetName)
            End If
            productCount = CInt(dsResult.Tables(0).Rows(0)("cnt"))

            RaiseEvent GenStatsEvent("orderstatistics:maximum:" & Str(productCount))
            RaiseEvent GenStatsEvent("orderstatistics:value:0")

            Do While True
                If _cancelProcess = True Then
                    RaiseEvent GenStatsEvent("orderstatistics:cancel:")
                    Exit Sub
                End If

                If _serverIP = "" Or LCase(_serverIP) = "localhost" Then
                    result = PBS.GenerateProductOrders(_dbLocation, _isNewPeriod, fromItem, toItem, _maxItems, "")
                Else
                    Dim classMethod = "f=generateproductorders&lcn=" & _dbLocation & "&np=" & strBoolean(_isNewPeriod) & "&fromitem=" & _
                        fromItem.Replace("&", "^").Replace("<", "`") & "&toitem=" & toItem.Replace("&", "^").Replace("<", "`") & "&maxitems=" & _maxItems & "&currdate="
                    result = NetObj.GetServerDataDX(_serverIP, fnKey(classMethod))
                End If
                If Mid(result, 1, 1) = "!" Then
                    Throw New Exception(result)
                ElseIf result = "" Then
                    RaiseEvent GenStatsEvent("orderstatistics:value:" & Str(productCount))
                    Exit Do
                End If
                RaiseEvent GenStatsEvent("orderstatistics:increment:" & Str(_maxItems))
                fromItem = result
            Loop
            RaiseEvent GenStatsEvent("orderstatistics:value:0")
            fromItem = ""
            toItem = ""
            Do While True
                If _cancelProcess = True Then
                    RaiseEvent GenStatsEvent("orderareastatistics:cancel:")
                    Exit Sub
                End If
                If _serverIP = "" Or LCase(_serverIP) = "localhost" Then
                    ' Unlike the statistics methods, the order passes send no stat24 or rebuild
                    ' flags.
                    result = PBS.GenerateProductAreaOrders(_dbLocation, _isNewPeriod, fromItem, toItem, _maxItems, "")
                Else
                    Dim classMethod = "f=generateproductareaorders&lcn=" & _dbLocation & "&np=" & strBoolean(_isNewPeriod) & "&fromitem=" & _
                        fromItem.Replace("&", "^").Replace("<", "`") & "&toitem=" & toItem.Replace("&", "^").Replace("<", "`") & "&maxitems=" & _maxItems & "&currdate="
                    result = NetObj.GetServerDataDX(_serverIP, fnKey(classMethod))
                End If
                If Mid(result, 1, 1) = "!" Then
                    Throw New Exception(result)
                ElseIf result = "" Then
                    If _serverIP = "" Or LCase(_serverIP) = "localhost" Then
                        ' Runs once, only after the area pass returns empty. A cancel or an error
                        ' in either pass skips it. A "!" reply throws before the completed event.
                        result = PBS.generateBranchTransfers(_dbLocation)
                    Else
                        Dim classMethod = "f=generatebranchtransfers" & "&lcn=" & _dbLocation
                        result = NetObj.GetServerDataDX(_serverIP, fnKey(classMethod))
                    End If
                    If Mid(result, 1, 1) = "!" Then
                        Throw New Exception(result)
                    End If
                    RaiseEvent GenStatsEvent("orderareastatistics:value:" & Str(productCount))
                    RaiseEvent GenStatsEvent("orderareastatistics:completed:")
                    Exit Do
                End If
                RaiseEvent GenStatsEvent("orderareastatistics:increment:" & Str(_maxItems))
                fromItem = result
            Loop

        Catch ex As Exception
            ' Errors from both passes and from the branch transfers are reported under the
            ' "orderstatistics" label.
            RaiseEvent GenStatsEvent("orderstatistics:error:" & ex.Message)
        End Try


    End Sub
    ''' <summary>
    ''' Gives the lower-case "true" or "false" used for the np value in the remote requests.
    ''' </summary>
    Public Function strBoolean(valTrue As Boolean) As String
        If valTrue Then
            Return "true"
        Else
            Return "false"
        End If
    End Function

End Class
