' Runs a whole database optimise as one ordered pipeline: lock, initialise the optimise copies,
' optionally reindex and file history, create tables and indexes, swap the new files in, check the
' version, unlock, then write flags and settings. Most steps either call NetObj directly when the
' server is local or send a query string through getAsyncDXData otherwise. Any reply starting with
' "!" is thrown as an exception. The single catch reports the message through OptimiseDBEvent and
' unlocks, so a failure at any later step still releases the lock taken at the start.
Option Compare Text
Option Strict Off
Imports System.Runtime.InteropServices
Imports System.Net.Mail
Imports System.Net.Http
Imports PeachOnlineServer
Imports System.Data.OleDb

Partial Public Class OptimiseDatabase

    Public Async Function BuildDatabase(dbVersion As Double) As Task
        Dim lockDatabase As List(Of String) = Nothing
        Dim result As String
        Dim fdate As String
        ' Formatted as day, three-letter month and two-digit year, this names the dated backups
        ' pbs<fdate>.mdb and pbo<fdate>.mdb that are deleted near the end.
        Fdate = Now.ToString("ddMMMyy")
        Try
            ' The same interval goes to both the local and the remote lock call.
            Dim interval As Integer = 600
            ' An empty serverIP, or any address containing "localhost" in any case, selects the
            ' local path. localserver and localServer are the same variable, since Visual Basic
            ' ignores case, and it steers every later local-or-remote branch.
            If serverIP = "" Or InStr(LCase(serverIP), "localhost") > 0 Then
                localserver = True
            Else
                localserver = False
            End If
            RaiseEvent OptimiseDBEvent("Locking Databases... Please Wait...")
            If localserver = True Then
                dxResult = NetObj.LockDatabase(DBLocation, "LOCKREAD", "OptimiseDatabaseOptimiseDatabase:" & Environment.MachineName, interval)
            Else
                param = "f=lockdatabase&lcn=" & DBLocation & "&lockstatus=LOCKREAD&lockreason=OptimiseDatabase:" & Environment.MachineName & "&lockInterval=" & Trim(Str(interval))
                dxResult = Await getAsyncDXData(param, _uploadURL)
            End If
            ' A reply starting with "!" means the lock was refused. Throwing here still reaches
            ' the catch, which attempts an unlock.
            If Mid(dxResult, 1, 1) = "!" Then
                RaiseEvent OptimiseDBEvent("Database is Locked...")
                Throw New System.Exception(dxResult)
            End If
            RaiseEvent OptimiseDBEvent("Initialising Databases... Please Wait...")

            result = ""
            If localServer = True Then
                result = NetObj.InitialiseDatabases(DBLocation, dbVersion)
            Else
                param = "f=initialisedatabases&lcn=" & DBLocation & "&dbversion=" & Trim(Str(dbVersion))
                result = Await getAsyncDXData(param, _uploadURL)
            End If
            If Mid(result, 1, 1) = "!" Then
                Throw New System.Exception(result)
            End If

            _dbRenamed = True

            ' Under Option Compare Text, > "" is true for any non-empty FileHistoryDate, so
            ' history work happens only when a date is set. Both history tables are reindexed in
            ' both old copies before FileHistory runs, and each failure gets its own prefixed
            ' message.
            If FileHistoryDate > "" Then
                RaiseEvent OptimiseDBEvent("Reindexing pbs.pbstrans... ")
                dxResult = Await rebuildUID(DBLocation & "\optimise", "pbsold.mdb", "pbstrans", True)
                If Mid(dxResult, 1, 1) = "!" Then
                    Throw New System.Exception("!History Indexing Error:  " & dxResult)
                End If
                RaiseEvent OptimiseDBEvent("Reindexing pbs.stktrans... ")
                dxResult = Await rebuildUID(DBLocation & "\optimise", "pbsold.mdb", "stktrans", True)
                If Mid(dxResult, 1, 1) = "!" Then
                    Throw New System.Exception("!History Indexing Error:  " & dxResult)
                End If

                RaiseEvent OptimiseDBEvent("Reindexing pbo.pbstrans... ")
                dxResult = Await rebuildUID(DBLocation & "\optimise", "pboold.mdb", "pbstrans", True)
                If Mid(dxResult, 1, 1) = "!" Then
                    Throw New System.Exception("!History Indexing Error:  " & dxResult)
                End If

                RaiseEvent OptimiseDBEvent("Reindexing pbo.stktrans... ")
                dxResult = Await rebuildUID(DBLocation & "\optimise", "pboold.mdb", "stktrans", True)
                If Mid(dxResult, 1, 1) = "!" Then
                    Throw New System.Exception("!History Indexing Error:  " & dxResult)
                End If

                RaiseEvent OptimiseDBEvent("Filing History... ")
                dxResult = Await FileHistory(dbVersion)
                If Mid(dxResult, 1, 1) = "!" Then
                    Throw New System.Exception("!History Filing Error:  " & dxResult)
                End If

            End If

            RaiseEvent OptimiseDBEvent("Creating Tables... ")
            result = ""
            ' Tables must exist before optimiseDatabase creates the indexes on them, so these two
            ' calls keep this order.
            result = Await optimiseDatabaseDX()
            If Mid(result, 1, 1) = "!" Then
                Throw New System.Exception(result)
            End If

            RaiseEvent OptimiseDBEvent("Create New PBS Tables... ")
            RaiseEvent OptimiseDBEvent("Creating Indexes... ")
            result = Await optimiseDatabase()
            If Mid(result, 1, 1) = "!" Then
                Throw New System.Exception(result)
            End If

            param = "f=closeV9Process"
            ' CBool throws if the server reply is not a recognisable boolean, and that sends the
            ' whole build to the catch.
            Dim HasManualTrans As Boolean = CBool(NetObj.GetServerDataDX(_ServerIP, GlobalSettings.fnKey(param)))

            RaiseEvent OptimiseDBEvent("Copying  ... ")

            Dim copyfiledx As String = ""
            copyfiledx = ""
            ' The copy spec is a comma-separated list. Each entry joins three paths with "_": live
            ' file, new file, old file, named as initialiseDatabases made them (a plain file copy finds
            ' no other case). For example, DBLocation "C:\d" gives
            ' "C:\d/pbs.mdb_C:\d/Optimise/PBSNEW.MDB_C:\d/Optimise/PBSold.mdb".
            copyfiledx += DBLocation & "/pbs.mdb" & "_" & DBLocation & "/Optimise/PBSNEW.MDB_" & DBLocation & "/Optimise/PBSold.mdb"
            ' Entries are comma-joined, so the pbo entry and each history entry begin with ",".
            ' History files use .New and .old extensions instead of NEW.MDB and old.mdb.
            copyfiledx += "," & DBLocation & "/pbo.mdb" & "_" & DBLocation & "/Optimise/PBONEW.MDB_" & DBLocation & "/Optimise/PBOold.mdb"
            If FileHistoryDate > "" Then
                Dim fn As String = ""
                For Each fn In historyFileList
                    copyfiledx += "," & DBLocation & "/" & fn & ".mdb" & "_" & DBLocation & "/Optimise/" & fn & ".New" & "_" & DBLocation & "/Optimise/" & fn & ".old"
                Next
            End If
            If Mid(dxResult, 1, 1) = "!" Then
                Throw New System.Exception(dxResult)
            End If
            Dim s As String = ""
            If localServer = True Then
                ' The whole spec is passed as one string; on the remote path it goes unencoded
                ' into the query.
                s = NetObj.copyFilesWithFallBack(copyfiledx)
            Else
                param = "f=copyfileswithfallback&copyfiledx=" & copyfiledx
                s = Await getAsyncDXData(param, _uploadURL)
            End If
            If Mid(s, 1, 1) = "!" Then
                Throw New System.Exception(s)
            End If

            RaiseEvent OptimiseDBEvent("Checking Version... ")
            ' This version check always goes through getAsyncDXData, even for a local server.
            param = "f=checkpbs&pbzlcn=./database&pbslcn=" & DBLocation
            dxResult = Await getAsyncDXData(param, _uploadURL)
            If Mid(dxResult, 1, 1) = "!" Then
                Throw New System.Exception(dxResult)
            End If
            ' Only this exact reply, compared case-insensitively, triggers a refresh. Any other
            ' reply without "!" skips it.
            If LCase(dxResult) = "refreshdb required" Then
                RaiseEvent OptimiseDBEvent("Refreshing Version... ")
                param = "f=refreshpbs&pbzlcn=./database&pbslcn=" & DBLocation
                dxResult = Await getAsyncDXData(param, _uploadURL)
                If Mid(dxResult, 1, 1) = "!" Then
                    Throw New System.Exception(dxResult)
                End If
            End If

            param = "f=unlockdatabase&lcn=" & DBLocation
            If localServer = True Then
                ' The unlock reply is overwritten by the Businfo update below before it is ever
                ' tested.
                dxResult = NetObj.UnLockDatabase(DBLocation)
            Else
                dxResult = Await getAsyncDXData(param, _uploadURL)
            End If

            Dim upsql As String

            ' The two flags map directly into the SQL. For example, _OptimiseDB True and _Use999
            ' False gives "Update Businfo Set OptimiseDB=True, Activated999=False".
            If _OptimiseDB = True Then
                If _Use999 = True Then
                    upsql = "Update Businfo Set OptimiseDB=True, Activated999=True"
                Else
                    upsql = "Update Businfo Set OptimiseDB=True, Activated999=False"
                End If
            Else
                If _Use999 = True Then
                    upsql = "Update Businfo Set OptimiseDB=False, Activated999=True"
                Else
                    upsql = "Update Businfo Set OptimiseDB=False, Activated999=False"
                End If
            End If
            param = "f=updatesql&sql=" & upsql & "&lcn=" & DBLocation & "&db=pbs.mdb&serverip=&ownerlock=true"

            If localServer = True Then
                ' The local call carries the same values as the remote query: the SQL, location,
                ' pbs.mdb, an empty server IP and ownerlock True.
                dxResult = NetObj.UpdateSQL(upsql, DBLocation, "pbs.mdb", "", True, "")
            Else
                dxResult = Await getAsyncDXData(param, _uploadURL)
            End If

            If Mid(dxResult, 1, 1) = "!" Then
                Throw New System.Exception(dxResult)
            End If

            ' Deletes the backups named with fdate from the optimise folder. Its reply is never
            ' tested, so a failed delete does not stop the settings from being saved.
            param = "f=deletefiles&lcn=" & DBLocation & "\optimise&filenames=pbs" & fdate & ".mdb,pbo" & fdate & ".mdb"
            dxResult = NetObj.GetServerDataDX(serverIP, GlobalSettings.fnKey(param))
            ' The settings are written only after every earlier step succeeded, so a failed build
            ' leaves the previous values in place.
            saveOptimiseSettings("optimise_dateoptimised", Now.ToString("dd/MMM/yyyy HH:mm"))
            saveOptimiseSettings("optimise_filehistorydate", FileHistoryDate)
            saveOptimiseSettings("optimise_fileyears", FileYears)
            RaiseEvent OptimiseDBEvent("Completed...")
        Catch ex As Exception
            RaiseEvent OptimiseDBEvent("!" & ex.Message)
            ' This also runs when locking itself failed, so an unlock is attempted even if no lock
            ' was taken.
            If localServer = True Then
                dxResult = NetObj.UnLockDatabase(DBLocation)
            Else
                param = "f=unlockdatabase&lcn=" & DBLocation
                dxResult = NetObj.GetServerDataDX(serverIP, GlobalSettings.fnKey(param))
            End If
        End Try
    End Function
End Class
