' Server-side routines for a stock and accounting back end that keep their data in an Access
' database, pbs.mdb, and in text logs next to it. UpdateTransactionDX checks the write lock, sends
' a transaction string to the handler for its type code and can then post a second data update.
' initialiseProductLocations rebuilds the product-location table from the product and consignment
' tables, then bumps the posting counter and writes a replay line to the post log. Other members
' append CSV or log lines with retries, or hand end-of-month work to GenerateStatistics. Failures
' are reported as strings that start with "!" rather than as exceptions.
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.IO.File
Imports System.IO
Imports System.Reflection
Imports System.Math
Imports PeachDataScheduler
Imports System.Data.OleDb
Imports Microsoft.Office.Interop.Access
Imports Microsoft.Office.Interop.Access.Dao
Imports System.Threading

Partial Public Class JalneRio
    Private Function updatePBSPerfLog(ByVal logFile As String, ByVal dxData As String) As Boolean

        ' The counter is raised before it is tested, so the write runs at most 20 times; after the
        ' 20th failure the jump back finds 21 and leaves.
        Dim spinWaitCounter As Integer = 0
spinWait:
        spinWaitCounter += 1
        If spinWaitCounter > 20 Then GoTo exitSpin
        ' Any exception, such as another process holding the file, leads to a 50 ms pause and a
        ' retry. That is up to 20 pauses, about one second, before giving up.
        Try
            ' FileShare.Read lets others read the log during the append but blocks a second
            ' writer, which is what the retry loop waits out.
            Using fs As New FileStream(logFile, FileMode.Append, FileAccess.Write, FileShare.Read)
                Dim sw As New StreamWriter(fs)
                sw.WriteLine(dxData)
                sw.Flush()
                sw.Close()
            End Using
        Catch ex As Exception
            Threading.Thread.Sleep(50)
            GoTo spinWait
        End Try
exitSpin:
        ' True is returned whether or not a write succeeded, so callers cannot learn from the
        ' result that the line was dropped.
        Return True

    End Function
#Region "4.8"
    Friend Function UpdateTransactionDX(ByVal dx As String, ByVal TrnType As String, ByVal dbLocation As String, Optional ByVal dxDataUpdate As String = "") As String

        Dim result As String = ""
        ' A lock status beginning with "!" is passed straight back, so no handler runs while the
        ' database cannot be written.
        Dim lockStatus As String = getLockStatus(dbLocation, "WRITE", "")
        If Mid(lockStatus, 1, 1) = "!" Then
            Return lockStatus
        End If

        ' The checks are separate If statements, not an ElseIf chain. A code that matches more
        ' than one check runs every matching handler in this order, and result keeps the value of
        ' the last one.
        If TrnType = "GI" Then : result = dxUpdateGI(dx, dbLocation, 0) : End If
        If TrnType = "RFC" Then : result = dxUpdateRFC(dx, dbLocation, 0) : End If
        If TrnType = "RFX" Then : result = dxUpdateRFC("RFX:" + dx, dbLocation, 0) : End If
        If TrnType = "IE" Then : result = dxUpdateIE(dx, dbLocation, 0) : End If
        If TrnType = "WT" Then : result = dxUpdateWI(dx, dbLocation, 0) : End If
        If TrnType = "SO" Then : result = dxUpdateSO(dx, dbLocation, 0) : End If
        If TrnType = "SOX" Then : result = dxDeleteSO(dx, dbLocation, 0) : End If ' deletes serial no audit trail if no longer valid
        If TrnType = "CO" Then : result = dxUpdateCO(dx, dbLocation, 0) : End If
        If TrnType = "COX" Then : result = dxDeleteCO(dx, dbLocation, 0) : End If ' deletes serial no audit trail if no longer valid
        If TrnType = "JCX" Then : result = dxDeleteJC(dx, dbLocation, 0) : End If ' deletes serial no audit trail if no longer valid
        If TrnType = "RFX" Then : result = dxDeleteRFC(dx, dbLocation, 0) : End If ' deletes serial no audit trail if no longer valid
        If TrnType = "POS" Then : result = dxUpdatePOS(dx, dbLocation, 0) : End If
        If TrnType = "CR" Then : result = dxUpdateCR(dx, dbLocation, 0) : End If
        If TrnType = "SP" Then : result = dxUpdateSP(dx, dbLocation, 0) : End If
        If TrnType = "CI" Then : result = dxUpdateCI(dx, dbLocation, 0) : End If
        If TrnType = "SI" Then : result = dxUpdateSI(dx, dbLocation, 0) : End If
        ' Only the ST handler also receives dxDataUpdate; every other handler gets the transaction
        ' string and the location alone.
        If TrnType = "ST" Then : result = dxUpdateST(dx, dbLocation, 0, dxDataUpdate) : End If
        If TrnType = "KM" Or TrnType = "JC" Then : result = dxUpdateKM(dx, dbLocation, 0) : End If
        If TrnType = "GIM" Then : result = dxUpdateGIM(dx, dbLocation, 0) : End If
        If TrnType = "BT" Then : result = dxUpdateBT(dx, dbLocation, 0) : End If
        If TrnType = "BTX" Then : result = dxDeleteBT(dx, dbLocation, 0) : End If
        If TrnType = "CRO" Then : result = dxUpdateCashOut(dx, dbLocation, 0) : End If
        If TrnType = "GLP" Then : result = dxUpdateGLPayments(dx, dbLocation, 0) : End If
        If TrnType = "GLR" Then : result = dxUpdateGLReceipts(dx, dbLocation, 0) : End If
        If TrnType = "GLJ" Then : result = dxUpdateGLJournals(dx, dbLocation, 0) : End If
        If TrnType = "SC" Then : result = dxUpdateSC(dx, dbLocation, 0) : End If

        ' A handler error skips the second update, so dxDataUpdate is posted only after the main
        ' transaction succeeded.
        If Mid(result, 1, 1) = "!" Then Return result
        If dxDataUpdate > "" Then
            'post dxDataUpdate to PBSData
            Dim theChr As String = Chr(149)
            ' The "~~" escape becomes Chr(149) so a single-character Split can be used. The text
            ' needs at least one "~~": with none, Split gives one element and reading element 1
            ' throws, which is not caught here.
            dxDataUpdate = dxDataUpdate.Replace("~~", theChr)
            Dim dx1 As String = dxDataUpdate.Split(CChar(theChr))(0)
            Dim dx2 As String = dxDataUpdate.Split(CChar(theChr))(1)
            ' The part after the separator is passed as the first argument and the part before it
            ' as the second. Both results are then joined with "~", for example "OK~OK".
            Dim result1 As String = UpdatePBSDataDX(dx2, dx1, dbLocation, "pbs.mdb", "", False, "", False)
            result = result & "~" & result1
        End If

        Return result

    End Function
#End Region 'Functions Compatible with 4.8
    Friend Function logviewdx(ByVal custcode As String, ByVal username As String, ByVal part As String, ByVal DBLocation As String) As String
        Try
            ' A path such as "./data" becomes the application base directory plus "data" with
            ' backslashes, so the folder checks below use a Windows path.
            If Left(DBLocation, 2) = "./" Then DBLocation = DBLocation.Replace("./", System.AppDomain.CurrentDomain.BaseDirectory) : DBLocation = DBLocation.Replace("/", "\")
            If Not Directory.Exists(DBLocation & "\POL_Log") Then Directory.CreateDirectory(DBLocation & "\POL_Log")
            ' There is one CSV per month, named from the abbreviated month and four-digit year.
            ' The header is written only when that month's file did not exist before this call.
            Dim logFile As String = "POL" & Now.ToString("MMMyyyy") & ".csv"
            Dim blnAddColumnHeader As Boolean = False
            If Not File.Exists(DBLocation & "\POL_Log\" + logFile) Then blnAddColumnHeader = True
            ' ReadWrite sharing lets other requests append to the same monthly file at the same
            ' time.
            Using fs As System.IO.FileStream = New System.IO.FileStream(DBLocation & "\POL_Log\" & logFile, IO.FileMode.Append, IO.FileAccess.Write, IO.FileShare.ReadWrite)
                Dim sw As StreamWriter = New StreamWriter(fs)
                If blnAddColumnHeader Then sw.WriteLine("DateTime,CustCode,Username,IP_Address,Part_Number")
                ' Fields are joined with commas without quoting, so a comma inside a customer
                ' code, user name or part number adds an extra column.
                sw.WriteLine(Now.ToString("dd/MM/yyyy HH:mm") & "," & custcode & "," & username & "," & userIP & "," & part)
                sw.Flush() : sw.Close()
            End Using
            Return "Success"
        Catch ex As Exception
            ' The error is logged twice, once under the class and method name and once under a
            ' fixed label.
            LogError(Me.GetType.Name & " : " & MethodBase.GetCurrentMethod.Name, ex.Message)
            Dim msg As String = "!" & ex.Message
            LogError("Function:logviewdx", ex.Message)
            Return msg
        End Try
    End Function
#Region "BAL6.3"
    Friend Function generateEOMSummary(ByVal dbLocation As String) As String

        ' A new GenerateStatistics is made on each call, so no state is carried between
        ' end-of-month requests.
        Dim genStats As New GenerateStatistics
        Return genStats.generateEOMSummary(dbLocation)

    End Function
    Friend Function setNewPeriod(ByVal dbLocation As String) As String

        Dim genStats As New GenerateStatistics
        Return genStats.SetNewPeriod(dbLocation)

    End Function
#End Region 'BAL6.3 function
    Friend Function initialiseProductLocations(ByVal dbLocation As String, ByVal dxInitialise As String)
        Dim theChr As String = Chr(149) ' delim
        Dim mChr As String = Chr(151) ' mv
        Dim fldChr As String = Chr(155)
        ' The caller's two-character escapes are turned into control characters, and fields are
        ' then split on Chr(155). Values inside a field can still hold Chr(149) or Chr(151).
        dxInitialise = dxInitialise.Replace("~~", theChr) 'delim
        dxInitialise = dxInitialise.Replace("~_", mChr) 'mv
        dxInitialise = dxInitialise.Replace("~|", fldChr) ' field delim
        Dim RFC As String()
        Dim x As Integer
        Dim DeleteAllFound As Boolean
        Dim UpdateQtyGood As Boolean
        Dim LocationIsGood As Boolean
        Dim ValidLcn As Boolean
        Dim checkLocation As Boolean

        RFC = dxInitialise.Split(CChar(fldChr))
        x = 0
        ' checkLocation starts True and is replaced by the ValidLcn option only when that option
        ' is given with a non-empty value. Leaving it out therefore keeps blank locations marked
        ' "TBA".
        checkLocation = True
        DeleteAllFound = fnTrue(getO(RFC, 1, "DeleteAll"))
        UpdateQtyGood = fnTrue(getO(RFC, 1, "UpdateQty"))
        ValidLcn = fnTrue(getO(RFC, 1, "ValidLcn"))
        If getO(RFC, 1, "ValidLcn") & "" > "" Then checkLocation = ValidLcn
        Dim PBSDatabase As Database = Nothing
        Try
            ' The database is opened shared and writable. All table, index and Seek calls below
            ' depend on this one handle until it is closed.
            PBSDatabase = DBEngine.OpenDatabase(dbLocation & "\pbs.mdb", False, False, ";pwd=" & dbPwd)
            Dim InfoTable As Recordset = PBSDatabase.OpenRecordset("Info")
            Dim BusInfoTable As Recordset = PBSDatabase.OpenRecordset("BusInfo")
            Dim ProdLcnTable As Recordset = PBSDatabase.OpenRecordset("ProdLcn")
            ' The "Part" index must be set before Seek; ProdLcn's index is searched on part,
            ' consignment area and location together.
            ProdLcnTable.Index = "Part"
            Dim ProductTable As Recordset = PBSDatabase.OpenRecordset("Product")
            ProductTable.Index = "Part"
            Dim ProdCsgnTable As Recordset = PBSDatabase.OpenRecordset("ProdCsgn")
            ProdCsgnTable.Index = "Part"
            Dim CsgnYN As Boolean = CBool(InfoTable.Fields("CsgnYN").Value)
            Dim CsgnWH As String = Trim(CStr(InfoTable.Fields("CsgnWH").Value & ""))
            Dim sameLocation As Boolean
            ' DeleteAll clears ProdLcn completely. Otherwise existing rows are kept with their
            ' quantity set to 0, so locations no longer used stay behind with zero stock.
            If DeleteAllFound Then
                PBSDatabase.Execute("delete * from ProdLcn")
            Else
                If ProdLcnTable.RecordCount > 0 Then
                    ProdLcnTable.MoveFirst()
                    While Not ProdLcnTable.EOF
                        EditRec(ProdLcnTable)
                        ProdLcnTable.Fields("InstkQty").Value = 0
                        UpdateRec(ProdLcnTable)
                        ProdLcnTable.MoveNext()
                    End While
                End If
            End If
            If ProductTable.RecordCount > 0 Then
                ProductTable.MoveFirst()
                x = 0
                While Not ProductTable.EOF
                    LocationIsGood = True
                    EditRec(ProductTable)
                    If Trim(CStr(ProductTable.Fields("Location").Value & "")) = "" Then
                        ' A blank location with nonzero stock becomes "TBA" and is marked invalid.
                        ' A blank location with zero stock stays blank and is still marked valid.
                        If checkLocation And (Not Val(ProductTable.Fields("InStkQty").Value & "") = 0) Then
                            ProductTable.Fields("Location").Value = "TBA"
                            LocationIsGood = False
                        End If
                    Else
                        'lcn must not be less than BusInfo "minLocation" (if specified)
                        If Trim(CStr(BusInfoTable.Fields("minLocation").Value & "")) > "" Then
                            ' Bounds are plain string comparisons, not numeric ones. With
                            ' minLocation "A100", location "A050" is invalid because "A050" <
                            ' "A100", and "B5" can sort after "B10".
                            If Trim(CStr(ProductTable.Fields("Location").Value & "")) < Trim(CStr(BusInfoTable.Fields("minLocation").Value & "")) Then
                                LocationIsGood = False
                            End If
                        End If
                        'lcn must not be greater than BusInfo "maxLocation" (if specified)
                        If Trim(CStr(BusInfoTable.Fields("maxLocation").Value & "")) > "" Then
                            If Trim(CStr(ProductTable.Fields("Location").Value & "")) > Trim(CStr(BusInfoTable.Fields("maxLocation").Value & "")) Then
                                LocationIsGood = False
                            End If
                        End If
                        'lcn length must conform to BusInfo "fixedLocationLength" (if specified)
                        If Val(BusInfoTable.Fields("fixedLocationLength").Value & "") > 0 Then
                            ' With fixedLocationLength 4, a trimmed location "B12" (length 3) is
                            ' marked invalid; a value of 0 or blank turns the check off.
                            If Not Len(Trim(CStr(ProductTable.Fields("Location").Value & ""))) = Val(BusInfoTable.Fields("fixedLocationLength").Value & "") Then
                                LocationIsGood = False
                            End If
                        End If
                    End If
                    ProductTable.Fields("ValidLocation").Value = LocationIsGood
                    x += 1
                    If Not CsgnYN Then
                        ' This test comes after any "TBA" assignment above, so a product just
                        ' given "TBA" also gets a ProdLcn row at "TBA".
                        If Trim(CStr(ProductTable.Fields("Location").Value & "")) > "" Then
                            ProdLcnTable.Seek("=", Trim(CStr(ProductTable.Fields("Part").Value & "")), "", Trim(CStr(ProductTable.Fields("Location").Value & "")))

                            If ProdLcnTable.NoMatch Then
                                ' An empty-string area does not match a Null area in the index, so
                                ' the lookup is repeated with DBNull before a new row is added.
                                ProdLcnTable.Seek("=", Trim(CStr(ProductTable.Fields("Part").Value & "")), DBNull.Value, Trim(CStr(ProductTable.Fields("Location").Value & "")))
                            End If

                            If Not ProdLcnTable.NoMatch Then
                                EditRec(ProdLcnTable)
                            Else
                                AddNewRec(ProdLcnTable)
                                ProdLcnTable.Fields("Part").Value = Trim(CStr(ProductTable.Fields("Part").Value & ""))
                            End If

                            ProdLcnTable.Fields("Location").Value = Trim(CStr(ProductTable.Fields("Location").Value & ""))
                            ' Without UpdateQty, a reused row keeps its earlier quantity, which is
                            ' 0 unless DeleteAll removed it, and a new row keeps the table's
                            ' default.
                            If UpdateQtyGood Then ProdLcnTable.Fields("InStkQty").Value = Val(ProductTable.Fields("InStkQty").Value & "")
                            UpdateRec(ProdLcnTable)
                        End If
                    End If
                    UpdateRec(ProductTable)
                    ProductTable.MoveNext()
                End While
            End If

            x = 0 'csgn

            If CsgnYN Then
                If ProdCsgnTable.RecordCount > 0 Then
                    ProdCsgnTable.MoveFirst()
                    While Not ProdCsgnTable.EOF
                        ' ProdCsgn parts are looked up without Trim, unlike the other part keys
                        ' used in this method.
                        ProductTable.Seek("=", ProdCsgnTable.Fields("Part").Value & "")
                        If Not ProductTable.NoMatch Then
                            If Not Val(ProdCsgnTable.Fields("InStkQty").Value & "") = 0 Then
                                ' Only stock held in the warehouse named by CsgnWH takes the
                                ' product's main location; other areas keep their own.
                                sameLocation = Trim(CStr(ProdCsgnTable.Fields("Area").Value & "")) = CsgnWH
                                If sameLocation Then
                                    EditRec(ProdCsgnTable)
                                    ProdCsgnTable.Fields("Location").Value = Trim(CStr(ProductTable.Fields("Location").Value & ""))
                                    UpdateRec(ProdCsgnTable)
                                End If

                                If checkLocation And (Trim(CStr(ProdCsgnTable.Fields("Location").Value & "")) = "") Then
                                    EditRec(ProdCsgnTable)
                                    ProdCsgnTable.Fields("Location").Value = "TBA"
                                    UpdateRec(ProdCsgnTable)
                                End If

                                ProdLcnTable.Seek("=", Trim(CStr(ProdCsgnTable.Fields("Part").Value & "")), ProdCsgnTable.Fields("Area").Value & "", Trim(CStr(ProdCsgnTable.Fields("Location").Value & "")))

                                If Not ProdLcnTable.NoMatch Then
                                    EditRec(ProdLcnTable)
                                Else
                                    AddNewRec(ProdLcnTable)
                                    ProdLcnTable.Fields("Part").Value = Trim(CStr(ProdCsgnTable.Fields("Part").Value & ""))
                                    ProdLcnTable.Fields("CsgnArea").Value = ProdCsgnTable.Fields("Area").Value & ""
                                    ProdLcnTable.Fields("Location").Value = Trim(CStr(ProdCsgnTable.Fields("Location").Value & ""))
                                End If

                                If UpdateQtyGood Then ProdLcnTable.Fields("InStkQty").Value = Val(ProdCsgnTable.Fields("InStkQty").Value & "")
                                ' This sets "TBA" even when checkLocation is False, so a ProdLcn
                                ' row never keeps a blank location from the consignment pass.
                                If Trim(CStr(ProdLcnTable.Fields("Location").Value & "")) = "" Then ProdLcnTable.Fields("Location").Value = "TBA"
                                UpdateRec(ProdLcnTable)
                            End If
                        End If
                        x += 1
                        ProdCsgnTable.MoveNext()
                    End While
                End If
            End If
            InfoTable.Close()
            BusInfoTable.Close()
            ProductTable.Close()
            ProdCsgnTable.Close()
            ProdLcnTable.Close()
            Dim InStkQty As Double = 0
            BusInfoTable = PBSDatabase.OpenRecordset("Select LastPostingUID from BusInfo")
            EditRec(BusInfoTable)
            ' LastPostingUID is raised by one and its new value becomes the posting ID written to
            ' the log below.
            BusInfoTable.Fields("LastPostingUID").Value = Val(BusInfoTable.Fields("LastPostingUID").Value & "") + 1
            InStkQty = CDbl(BusInfoTable.Fields("LastPostingUID").Value)
            UpdateRec(BusInfoTable)
            BusInfoTable.Close()
            PBSDatabase.Close()

            ' The flag stops a replay of the post log from writing its own entry again.
            If Not processingPBSPostLog Then
                ' Str gives positive numbers a leading space, and RSet pads the ID on the left to
                ' 10 characters so that log columns line up.
                Dim postLogPostingID As String = RSet(Str(InStkQty), 10)
                Dim postLogPostingTrnType As String = LSet("FX", 10)
                ' The call is logged as a query string so it can be repeated. dxInitialise is
                ' logged after its escapes were turned into control characters.
                Dim postLogPostingDX As String = "f=initialiseproductlocations&dblocation=" & dbLocation & "&dxinitialise=" & dxInitialise
                ' Carriage returns and line feeds are removed so that each posting stays on one
                ' log line.
                Dim postLogData As String = Now.ToString("dd/MM/yyyy HH:mm") & " FNX " & postLogPostingID & " " & postLogPostingTrnType & " " & postLogPostingDX.Replace(vbCr, "").Replace(vbLf, "")
                updatePBSPostLog(dbLocation, postLogData)
            End If

            Return "Success"

        Catch ex As Exception
            LogError(Me.GetType.Name & " : " & MethodBase.GetCurrentMethod.Name, ex.Message)
            ' Only the error path closes the database through closeDB; the success path closed it
            ' above before logging.
            closeDB(PBSDatabase)
            Dim msg As String = "!" & ex.Message
            Return msg
        End Try
    End Function

End Class
