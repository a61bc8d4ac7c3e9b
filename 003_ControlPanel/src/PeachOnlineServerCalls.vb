' The in-process calls the control panel makes on 013's PeachOnlineServer class under their typed
' names, handed on to that class's *OBJ members (or, where it has none, to its getSTAFunctionOBJ
' dispatcher), which choose the data engine as the class does for its other callers.
Imports System.Runtime.CompilerServices

Friend Module PeachOnlineServerCalls

    <Extension()>
    Function LockDatabase(pol As PeachOnlineServer.PeachOnlineServer, DBLocation As String, lockStatus As String, lockReason As String, lockSeconds As Integer) As String
        Return pol.lockDataBaseOBJ({DBLocation, lockStatus, lockReason, lockSeconds, Nothing})
    End Function

    <Extension()>
    Function UnLockDatabase(pol As PeachOnlineServer.PeachOnlineServer, DBLocation As String) As String
        Return pol.UnlockDataBaseOBJ({DBLocation, Nothing})
    End Function

    <Extension()>
    Function initialiseDatabases(pol As PeachOnlineServer.PeachOnlineServer, DBLocation As String, Optional dbVersion As Integer = 32) As String
        Return pol.InitialiseDatabasesOBJ({DBLocation, dbVersion, Nothing})
    End Function

    <Extension()>
    Function RepairDataBase(pol As PeachOnlineServer.PeachOnlineServer, DBLocation As String, db As String) As String
        Return pol.RepairDataBaseOBJ({DBLocation, db, Nothing})
    End Function

    ' The control panel reads and writes the databases under the lock its own rebuild holds, so it
    ' passes ownerLock as 009's Optimise does (NetObj.GetPBSDataDS/UpdateSQL ..., True, "").
    <Extension()>
    Function UpdateSQL(pol As PeachOnlineServer.PeachOnlineServer, strSQL As String, dbLocation As String, db As String, Optional RemoteServerIP As String = "") As String
        Return pol.UpdateSQLObj({strSQL, dbLocation, db, RemoteServerIP, True, "", Nothing})
    End Function

    <Extension()>
    Function GetPBSDataDS(pol As PeachOnlineServer.PeachOnlineServer, SrchSQL As String, DBLocation As String, db As String, maxRecords As Integer, TypedData As Boolean, RemoteServerIP As String, pageField As String) As DataSet
        Return pol.GetPBSDataDSObj({SrchSQL, DBLocation, db, maxRecords, TypedData, RemoteServerIP, pageField, True, "", Nothing})
    End Function

    <Extension()>
    Function GetPBSData(pol As PeachOnlineServer.PeachOnlineServer, SrchSQL As String, SrchTbl As String, DBLocation As String) As DataSet
        Return pol.GetPBSDataObj({SrchSQL, SrchTbl, DBLocation, "", 0, False, "", "", False, "", Nothing})
    End Function

    <Extension()>
    Function getInfoFields(pol As PeachOnlineServer.PeachOnlineServer, dbLocation As String, remoteServerIP As String) As String
        Return pol.getSTAFunctionOBJ({"f=getinfofields&lcn=" & dbLocation & "&serverip=" & remoteServerIP})
    End Function

    <Extension()>
    Function updateInfoFields(pol As PeachOnlineServer.PeachOnlineServer, dbLocation As String, dxInfo As String, remoteServerIP As String) As String
        Return pol.getSTAFunctionOBJ({"f=updateinfofields&lcn=" & dbLocation & "&dx=" & dxInfo & "&serverip=" & remoteServerIP})
    End Function

End Module
