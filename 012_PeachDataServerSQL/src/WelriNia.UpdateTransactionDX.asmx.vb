Imports System.Web.Services
Imports System.IO
Imports System.Web
Imports Microsoft.Office.Interop
Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports Microsoft.Office.Interop.Access.Dao
Imports Microsoft.VisualBasic.FileIO
Imports System.IO.Compression

Partial Public Class WelriNia
        Inherits QuasaNo.JalneRio

    Friend Function UpdateTransactionDX(ByVal dx As String, ByVal TrnType As String, ByVal dbLocation As String, Optional ByVal dxDataUpdate As String = "") As String
        'dxDataUpdate is only used if PBSdata is to be updated
        Dim UpdTrnDX As String = ""
        If Not PBS.isSQLConnection(dbLocation, "") Then
            Dim chkLock = getLockStatus(dbLocation, "WRITE", "")
            If Mid(chkLock, 1, 1) = "!" Then Return chkLock
        End If
        If TrnType = "GI" Then UpdTrnDX = dxUpdateGI(dx, dbLocation, 0)
        If TrnType = "RFC" Then UpdTrnDX = dxUpdateRFC(dx, dbLocation, 0)
        If TrnType = "RFX" Then UpdTrnDX = dxUpdateRFC("RFX:" & dx, dbLocation, 0)
        If TrnType = "IE" Then UpdTrnDX = dxUpdateIE(dx, dbLocation, 0)
        If TrnType = "WT" Then UpdTrnDX = dxUpdateWI(dx, dbLocation, 0)
        If TrnType = "SO" Then UpdTrnDX = dxUpdateSO(dx, dbLocation, 0)
        If TrnType = "SOX" Then UpdTrnDX = dxDeleteSO(dx, dbLocation, 0)
        If TrnType = "CO" Then UpdTrnDX = dxUpdateCO(dx, dbLocation, 0)
        If TrnType = "COX" Then UpdTrnDX = dxDeleteCO(dx, dbLocation, 0)
        If TrnType = "JCX" Then UpdTrnDX = dxDeleteJC(dx, dbLocation, 0)
        If TrnType = "RFX" Then UpdTrnDX = dxDeleteRFC(dx, dbLocation, 0)
        If TrnType = "POS" Then UpdTrnDX = dxUpdatePOS(dx, dbLocation, 0)
        If TrnType = "CR" Then UpdTrnDX = dxUpdateCR(dx, dbLocation, 0)
        If TrnType = "SP" Then UpdTrnDX = dxUpdateSP(dx, dbLocation, 0)
        If TrnType = "CI" Then UpdTrnDX = dxUpdateCI(dx, dbLocation, 0)
        If TrnType = "SI" Then UpdTrnDX = dxUpdateSI(dx, dbLocation, 0)
        If TrnType = "ST" Then UpdTrnDX = dxUpdateST(dx, dbLocation, 0, dxDataUpdate)
        If TrnType = "KM" Or TrnType = "JC" Then UpdTrnDX = dxUpdateKM(dx, dbLocation, 0)
        If TrnType = "GIM" Then UpdTrnDX = dxUpdateGIM(dx, dbLocation, 0)
        If TrnType = "BT" Then UpdTrnDX = dxUpdateBT(dx, dbLocation, 0)
        If TrnType = "BTX" Then UpdTrnDX = dxDeleteBT(dx, dbLocation, 0)
        If TrnType = "CRO" Then UpdTrnDX = dxUpdateCashOut(dx, dbLocation, 0)
        If TrnType = "GLP" Then UpdTrnDX = dxUpdateGLPayments(dx, dbLocation, 0)
        If TrnType = "GLR" Then UpdTrnDX = dxUpdateGLReceipts(dx, dbLocation, 0)
        If TrnType = "GLJ" Then UpdTrnDX = dxUpdateGLJournals(dx, dbLocation, 0)
        If TrnType = "SC" Then UpdTrnDX = dxUpdateSC(dx, dbLocation, 0)
        'The debtor balances are doubtful as deleting an order does not reverse the original amount.
        'Debtor Dues are not implemented
        If Not Mid(UpdTrnDX, 1, 1) = "!" Then
            If dxDataUpdate > "" Then
                Dim codelist As String = Chr(149)
                dxDataUpdate = dxDataUpdate.Replace("~~", codelist)
                Dim dxcsList = dxDataUpdate.Split(codelist)(0)
                Dim dxData = dxDataUpdate.Split(codelist)(1)
                Dim updMsg = UpdatePBSDataSQLDX(dxData, dxcsList, dbLocation)
                UpdTrnDX &= "~" & updMsg
            End If
        End If
        Return UpdTrnDX
    End Function
    Friend Function logviewdx(ByVal custcode As String, ByVal username As String, ByVal part As String, ByVal DBLocation As String) As String
        Try
            If Left(DBLocation, 2) = "./" Then
                DBLocation = DBLocation.Replace("./", AppDomain.CurrentDomain.BaseDirectory)
                DBLocation = DBLocation.Replace("/", "\")
            End If
            If Not Directory.Exists(DBLocation & "\POL_Log") Then
                Directory.CreateDirectory(DBLocation & "\POL_Log")
            End If
            Dim LogFilename As String = "POL" & Now.ToString("MMMyyyy") + ".csv"
            Dim isNewFile = False
            If Not System.IO.File.Exists(DBLocation & "\POL_Log\" & LogFilename) Then
                isNewFile = True
            End If
            Using fs As New System.IO.FileStream(DBLocation & "\POL_Log\" & LogFilename, System.IO.FileMode.Append, System.IO.FileAccess.Write, System.IO.FileShare.ReadWrite)
                Dim debugfs As New System.IO.StreamWriter(fs)
                If isNewFile Then debugfs.WriteLine("DateTime,CustCode,Username,IP_Address,Part_Number")
                debugfs.WriteLine(Now.ToString("dd/MM/yyyy HH:mm") & "," & custcode & "," & username & "," & userIP & "," & part)
                debugfs.Flush()
                debugfs.Close()
            End Using
            Return "Success"
        Catch ex As Exception
            PBS.LogError([GetType].Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message)
            Dim strError = "!" & ex.Message
            PBS.LogError("Function:logviewdx", ex.Message)
            Return strError
        End Try
    End Function
    Friend Function generateEOMSummary(ByVal dbLocation As String) As String
        Dim genStats As New GenerateStatistics
        Dim rtn = genStats.generateEOMSummary(dbLocation)
        Return rtn
    End Function

    Friend Function setNewPeriod(ByVal dbLocation As String) As String
        Dim genStats As New GenerateStatistics
        Dim rtn = genStats.SetNewPeriod(dbLocation)
        Return rtn
    End Function

    Friend Function setNewPeriodSQL(ByVal dbLocation As String) As String
        Dim genStats As New GenerateStatistics
        Dim periodDtl = genStats.SetNewPeriodSQL(dbLocation)
        Return periodDtl
    End Function
    Friend Function initialiseProductLocations(ByVal dbLocation As String, ByVal dxInitialise As String)
        Dim codeList As String = Chr(149)
        Dim optionList As String = Chr(151)
        Dim csList As String = Chr(155)
        dxInitialise = dxInitialise.Replace("~~", codeList)
        dxInitialise = dxInitialise.Replace("~_", optionList)
        dxInitialise = dxInitialise.Replace("~|", csList)
        Dim dxParam = dxInitialise.Split(csList)
        Dim d As Database = Nothing
        Dim ct As Integer = 0
        '* Extract options defined by user
        Dim isValidLcn As Boolean
        Dim ValidateLocation As Boolean = True
        Dim deleteAll As Boolean = PBS.fnTrue(PBS.getO(dxParam, 1, "DeleteAll"))
        Dim UpdateQty As Boolean = PBS.fnTrue(PBS.getO(dxParam, 1, "UpdateQty"))
        Dim validLcn As Boolean = PBS.fnTrue(PBS.getO(dxParam, 1, "ValidLcn"))
        If PBS.getO(dxParam, 1, "ValidLcn") & "" > "" Then ValidateLocation = validLcn
        Try
            '* Do Overall check against the limits set ie., Min/Max Location, FixedLengthLocation
            '* Do the control cards logic - Validate each newly stored record
            '* Put it on either the ProdLcn or PrdCsgn files depending on whether it has valid Control Card data
            '* If after all the validations have been done we find the record is without a location,
            '*     set the location as TBA and bring it as the last location, if it is still valid.
            '*     This record has to be in the ProdLctn
            '* If there are more than one location defined for the same product take:
            '*     First One - The lowest sequence number
            '*     Last One - The Highest sequence number
            '* ProdLctn is the main file that is regularly updated during the day
            '* Prdlctn is only updated during night with SQLServer
            '* In ISAM the file is updated when the user executed only.
            d = DBEngine.OpenDatabase(dbLocation & "\pbs.mdb", False, False, ";pwd=" & dbPwd)
            Dim i As Recordset = d.OpenRecordset("Info")
            Dim BusInfo As Recordset = d.OpenRecordset("BusInfo")
            Dim PL = d.OpenRecordset("ProdLcn")
            pl.Index = "Part"
            Dim PU As Recordset = d.OpenRecordset("Product")
            pu.Index = "Part"
            Dim PC As Recordset = d.OpenRecordset("ProdCsgn")
            pc.Index = "Part"
            '* Get Info parameters
            Dim CsgnYN As Boolean = CBool(i("CsgnYN").Value)
            Dim CsgnWH As String = Trim(i("CsgnWH").Value & "")
            If deleteAll Then
                d.Execute("delete * from ProdLcn")
            Else
                If pl.RecordCount > 0 Then
                    pl.MoveFirst()
                    Do While Not pl.EOF
                        EditRec(pl)
                        '* reset RO entry that has been changed during day
                        pl("InstkQty").Value = 0
                        UpdateRec(pl)
                        pl.MoveNext()
                    Loop
                End If
            End If
            If pu.RecordCount > 0 Then
                pu.MoveFirst()
                ct = 0
                Do While Not pu.EOF
                    isValidLcn = True
                    EditRec(pu)
                    '* validate location with min/max location
                    If Trim(pu("Location").Value & "") = "" Then
                        If ValidateLocation And Val(pu("InStkQty").Value & "") <> 0 Then
                            '* Set location before commiting to file.
                            '* An invalid location for a product with stock
                            pu("Location").Value = "TBA"
                            isValidLcn = False
                        End If
                    Else
                        '* Verify if location is within the acceptable limit - minLocation and maxLocation
                        If Trim(BusInfo("minLocation").Value & "") > "" Then If Trim(pu("Location").Value & "") < Trim(BusInfo("minLocation").Value & "") Then isValidLcn = False
                        If Trim(BusInfo("maxLocation").Value & "") > "" Then If Trim(pu("Location").Value & "") > Trim(BusInfo("maxLocation").Value & "") Then isValidLcn = False
                        If Val(BusInfo("fixedLocationLength").Value & "") > 0 Then
                            If Not Len(Trim(pu("Location").Value & "")) = Val(BusInfo("fixedLocationLength").Value & "") Then isValidLcn = False
                        End If
                    End If
                    pu("ValidLocation").Value = isValidLcn
                    ct += 1
                    '* filter ProdLcn from Product database
                    '* We are not sure when the location is attached with the product
                    '* Use PBS.dbf only to find out location after taking the rolling generation out
                    '* Put the last entry on the location because of the way entries take place
                    If Not CsgnYN Then
                        If Trim(pu("Location").Value & "") > "" Then
                            pl.Seek("=", Trim(pu("Part").Value & ""), "", Trim(pu("Location").Value & ""))
                            If pl.NoMatch Then pl.Seek("=", Trim(pu("Part").Value & ""), DBNull.Value, Trim(pu("Location").Value & ""))
                            If Not pl.NoMatch Then
                                EditRec(pl)
                            Else
                                AddNewRec(pl)
                                pl("Part").Value = Trim(pu("Part").Value & "")
                            End If
                            pl("Location").Value = Trim(pu("Location").Value & "")
                            If UpdateQty Then pl("InStkQty").Value = Val(pu("InStkQty").Value & "")
                            UpdateRec(pl)
                        End If
                    End If
                    UpdateRec(pu)
                    pu.MoveNext()
                Loop
            End If
            '* Add from ProdCsgn file based on Auto Filling parameters in info
            ct = 0
            If CsgnYN Then
                If pc.RecordCount > 0 Then
                    pc.MoveFirst()
                    Do While Not pc.EOF
                        '* Check whether this part and location are defined in the ProdLcn file
                        pu.Seek("=", pc("Part").Value & "")
                        If Not pu.NoMatch Then
                            If Val(pc("InStkQty").Value & "") = 0 Then
                                '* Ignore locations with 0 on hand level when autofill is on
                            Else
                                '* Do this only if the area is the same as that defined in the info dbf
                                If Trim(pc("Area").Value & "") = CsgnWH Then
                                    EditRec(pc)
                                    pc("Location").Value = Trim(pu("Location").Value & "")
                                    UpdateRec(pc)
                                End If
                                '* Put TBA as the location if it has stock
                                If ValidateLocation And Trim(pc("Location").Value & "") = "" Then
                                    EditRec(pc)
                                    pc("Location").Value = "TBA"
                                    UpdateRec(pc)
                                End If
                                pl.Seek("=", Trim(pc("Part").Value & ""), pc("Area").Value & "", Trim(pc("Location").Value & ""))
                                If Not pl.NoMatch Then
                                    EditRec(pl)
                                Else
                                    AddNewRec(pl)
                                    pl("Part").Value = Trim(pc("Part").Value & "")
                                    pl("CsgnArea").Value = pc("Area").Value & ""
                                    pl("Location").Value = Trim(pc("Location").Value & "")
                                End If
                                If UpdateQty Then pl("InStkQty").Value = Val(pc("InStkQty").Value & "")
                                If Trim(pl("Location").Value & "") = "" Then pl("Location").Value = "TBA"
                                UpdateRec(pl)
                            End If
                        End If
                        ct = ct + 1
                        pc.MoveNext()
                    Loop
                End If
            End If
            i.Close()
            BusInfo.Close()
            pu.Close()
            pc.Close()
            pl.Close()
            d.Close()
            Return "Success"
        Catch ex As Exception
            PBS.LogError([GetType].Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message)
            Dim strError = "!" & ex.Message
            closeDB(d)
            Return strError
        End Try
    End Function
End Class
