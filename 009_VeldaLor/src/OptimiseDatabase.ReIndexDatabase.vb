' Re-indexes the two Access databases pbs.mdb and pbo.mdb at DBLocation, one step after another:
' lock, initialise, repair PBSold.mdb and PBOold.mdb under Optimise, copy the repaired files back
' over the live ones, unlock, and delete the dated files. Each step calls NetObj directly when the
' server is local, or sends a query string through getAsyncDXData when it is remote. Any result
' starting with "!" is thrown, so a failed step stops all later steps. Progress and error text go
' out only through OptimiseDBEvent, and the catch block always tries to unlock. Option Compare
' Text makes the string comparisons in this file case-insensitive.
Option Compare Text

Partial Public Class OptimiseDatabase
    ''' <summary>
    ''' Because this is an Async Sub, callers cannot await it or catch its exceptions, so
    ''' OptimiseDBEvent messages are the only way they learn the outcome.
    ''' </summary>
    Public Async Sub ReIndexDatabase(_dbVersion As Integer)
        ' Passed as the lock interval to both the local and the remote lock calls.
        Dim iInterval As Integer = 300
        Dim dt As Date

        Dim sdate As String
        Dim sCopyPBO As String
        Dim sCopyPBS As String
        Dim err As Exception
        Dim sDBResult As String
        Dim sRepairResult As String
        Dim sUnlockResult As String
        Try

            dt = Now()
            ' Formats as day, three-letter month and two-digit year; this suffix later builds the
            ' names of the dated files to delete.
            sdate = dt.ToString("ddMMMyy")
            sCopyPBS = ""
            sCopyPBO = ""
            err = Nothing
            ' An empty serverIP, or one containing "localhost", selects the direct NetObj path for
            ' every step below.
            If serverIP = "" Or InStr(LCase(serverIP), "localhost") > 0 Then
                localServer = True
            Else
                localServer = False
            End If
            RaiseEvent OptimiseDBEvent("Locking Databases... Please Wait...")
            If localServer = True Then
                dxResult = NetObj.LockDatabase(DBLocation, "LOCKREAD", "OptimiseDatabaseOptimiseDatabase:" & Environment.MachineName, iInterval)
            Else
                param = "f=lockdatabase&lcn=" & DBLocation & "&lockstatus=LOCKREAD&lockreason=OptimiseDatabase:" & Environment.MachineName & "&lockInterval=" & Trim(Str(iInterval))
                dxResult = Await getAsyncDXData(param, _uploadURL)

            End If
            ' Mid returns "" for an empty result, so an empty reply counts as success here and in
            ' every later "!" check.
            If Mid(dxResult, 1, 1) = "!" Then
                RaiseEvent OptimiseDBEvent("Database is Locked...")
                Throw New Exception(dxResult)
            End If
            RaiseEvent OptimiseDBEvent("Initialising Databases... Please Wait...")
            sDBResult = ""
            If localServer = True Then
                sDBResult = NetObj.InitialiseDatabases(DBLocation, _dbVersion)
            Else
                param = "f=initialisedatabases&lcn=" & DBLocation & "&dbversion=" & Trim(Str(_dbVersion))
                sDBResult = Await getAsyncDXData(param, _uploadURL)
            End If
            If Mid(sDBResult, 1, 1) = "!" Then
                Throw New Exception(sDBResult)
            End If
            ' Set only after both the lock and the initialise steps have succeeded.
            _dbRenamed = True
            RaiseEvent OptimiseDBEvent("Re-Indexing PBS. Please Wait...")
            sRepairResult = ""
            If localServer = True Then
                ' Both repairs read from the Optimise subfolder, so that folder must already hold
                ' PBSold.mdb and PBOold.mdb.
                sRepairResult = NetObj.RepairDataBase(DBLocation & "/Optimise", "PBSold.mdb")
            Else
                param = "f=repairdatabase&lcn=" & DBLocation & "/Optimise&db=PBSold.mdb"
                sRepairResult = Await getAsyncDXData(param, _uploadURL)
            End If
            If Mid(sRepairResult, 1, 1) = "!" Then
                Throw New Exception(sRepairResult)
            End If
            RaiseEvent OptimiseDBEvent("Re-Indexing PBO. Please Wait...")
            If localServer = True Then
                sRepairResult = NetObj.RepairDataBase(DBLocation & "/Optimise", "PBOold.mdb")
            Else
                param = "f=repairdatabase&lcn=" & DBLocation & "/Optimise&db=PBOold.mdb"
                sRepairResult = Await getAsyncDXData(param, _uploadURL)
            End If
            If Mid(sRepairResult, 1, 1) = "!" Then
                Throw New Exception(sRepairResult)
            End If
            RaiseEvent OptimiseDBEvent("Copying PBS ... ")
            If localServer = True Then
                ' At version 64 and above the repaired copy is read from Optimise\compact; for
                ' example, _dbVersion 63 copies from Optimise\PBSold.mdb instead.
                If _dbVersion >= 64 Then
                    ' The live pbs.mdb is overwritten only after both repairs have passed their
                    ' checks.
                    sCopyPBS = NetObj.copyFile(DBLocation, DBLocation & "\Optimise\compact\PBSold.mdb", DBLocation & "\pbs.mdb", True, False)
                Else
                    sCopyPBS = NetObj.copyFile(DBLocation, DBLocation & "\Optimise\PBSold.mdb", DBLocation & "\pbs.mdb", True, False)
                End If

            Else
                If _dbVersion >= 64 Then
                    param = "f=copyfile&db=" & DBLocation & "&fromfile=" & DBLocation & "\Optimise\compact\PBSold.mdb&toFile=" & DBLocation & "\pbs.mdb&overwrite=true"
                    sCopyPBS = Await getAsyncDXData(param, _uploadURL)
                Else
                    param = "f=copyfile&db=" & DBLocation & "&fromfile=" & DBLocation & "\Optimise\PBSold.mdb&toFile=" & DBLocation & "\pbs.mdb&overwrite=true"
                    sCopyPBS = Await getAsyncDXData(param, _uploadURL)
                End If
            End If

            If Mid(sCopyPBS, 1, 1) = "!" Then
                Throw New Exception(sCopyPBS)
            End If
            RaiseEvent OptimiseDBEvent("Copying PBO ... ")
            If localServer = True Then
                If _dbVersion >= 64 Then
                    sCopyPBO = NetObj.copyFile(DBLocation, DBLocation & "\Optimise\compact\PBOold.mdb", DBLocation & "\pbo.mdb", True, False)
                Else
                    sCopyPBO = NetObj.copyFile(DBLocation, DBLocation & "\Optimise\PBOold.mdb", DBLocation & "\pbo.mdb", True, False)
                End If
            Else
                If _dbVersion >= 64 Then
                    param = "f=copyfile&db=" & DBLocation & "&fromfile=" & DBLocation & "\Optimise\compact\PBOold.mdb&toFile=" & DBLocation & "\pbo.mdb&overwrite=true"
                    sCopyPBO = Await getAsyncDXData(param, _uploadURL)
                Else
                    param = "f=copyfile&db=" & DBLocation & "&fromfile=" & DBLocation & "\Optimise\PBOold.mdb&toFile=" & DBLocation & "\pbo.mdb&overwrite=true"
                    sCopyPBO = Await getAsyncDXData(param, _uploadURL)
                End If
            End If

            If Mid(sCopyPBO, 1, 1) = "!" Then
                Throw New Exception(sCopyPBO)
            End If
            ' Unlocking runs only after both copies have succeeded; any earlier failure leaves the
            ' unlock to the catch block.
            sUnlockResult = ""
            If localServer = True Then
                sUnlockResult = NetObj.UnLockDatabase(DBLocation)
            Else
                param = "f=unlockdatabase&lcn=" & DBLocation
                sUnlockResult = Await getAsyncDXData(param, _uploadURL)
            End If
            If Mid(sUnlockResult, 1, 1) = "!" Then
                Throw New Exception(sUnlockResult)
            End If
            ' Builds a comma-separated list of two names, pbs plus sdate and pbo plus sdate, each
            ' ending in ".mdb", inside the optimise folder.
            param = "f=deletefiles&lcn=" & DBLocation & "\optimise&filenames=pbs" & sdate & ".mdb,pbo" & sdate & ".mdb"
            ' Goes through GetServerDataDX with serverIP even when localServer is True, and its
            ' result is not tested for "!".
            dxResult = NetObj.GetServerDataDX(serverIP, GlobalSettings.fnKey(param))
            ' The re-index time is saved only after every step before it has succeeded.
            saveOptimiseSettings("optimise_datereindexed", Now().ToString("dd/MMM/yyyy HH:mm"))
            RaiseEvent OptimiseDBEvent("Completed Re-Index...")
        Catch ex As Exception
            ' Runs for a failure at any step, including a failed lock, so an unlock is always
            ' attempted before the error message is raised.
            If localServer = True Then
                dxResult = NetObj.UnLockDatabase(DBLocation)
            Else
                param = "f=unlockdatabase&lcn=" & DBLocation
                ' Unlike the main path, the remote unlock here is synchronous, and its result is
                ' not checked.
                dxResult = NetObj.GetServerDataDX(serverIP, GlobalSettings.fnKey(param))
            End If
            RaiseEvent OptimiseDBEvent(ex.Message)
        End Try

    End Sub

End Class
