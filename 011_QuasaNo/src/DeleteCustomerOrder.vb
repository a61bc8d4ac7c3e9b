' Deletes one customer order transaction from two Access databases through DAO, undoing its effect
' on stock figures and recording a posting number. A caller sets dbLocation, dxTransaction and
' optionally PostingUID, then calls ProcessTransaction. ProcessTransaction moves the working
' directory to the database folder and passes the ID to DeleteCustomerOrderDAO. That method opens
' the shared recordsets, starts a DBEngine transaction, lowers ordered quantities on product,
' consignment and bin-location rows, deletes the lines and the header, advances the posting
' counter, then commits or rolls back. Progress and failures go out through Status, where failures
' start with "!", and small retry wrappers absorb transient lock errors on Edit, AddNew, Update
' and Delete.
Imports System.IO
Imports Microsoft.Office.Interop.Access.Dao
Imports System.Threading
Imports Microsoft.Office.Interop
Class DeleteCustomerOrder
    ''' <summary>
    ''' Every method shares this one engine instance: the constructor's option overrides apply to
    ''' it, and BeginTrans, CommitTrans and Rollback all run on it.
    ''' </summary>
    Private DBEngine As New DBEngine
    Private _dbLocation As String
    Private _dxTransaction As String
    Private _Status As String
    ''' <summary>
    ''' Zero means the next number is taken from BusInfo.LastPostingUID during the delete. A nonzero
    ''' value is used as given and only raises the stored counter when it is larger.
    ''' </summary>
    Private _PostingUID As Double
    Private _TransactionID As String
    Private sqlUpdate As String = ""
    Private sqlFields As String = ""
    Dim pbsO() As String
    Dim stkO() As String
    Dim PBSDateDT, DueDateDT, EntryDateDT, PayDateDT As Date
    Dim PbsinfoDS As DataSet = New DataSet
    Dim InfoDS As DataSet = New DataSet
    Dim BusinfoDS As DataSet = New DataSet
    Dim CustomerDS As DataSet = New DataSet
    Dim s, c As String
    Dim CustomerDisc As String
    Dim CRefPrice As Double
    Dim CustomerEmail As String = ""
    Dim dbOpen As Boolean = False
    ''' <summary>
    ''' Pbsdb holds PBS.Mdb (Info, BusInfo, Product, ProdCsgn, COInv, ProdLcn and userlist) and
    ''' Pbodb holds PBO.Mdb (PbsTrans and StkTrans). OpenRecordsets opens both and CloseRecordsets
    ''' closes both.
    ''' </summary>
    Private Pbsdb, Pbodb As Database
    'Recordsets
    Dim Infoset, Pbsinfoset, Businfoset, Prodset, PboSet, Custset, ProdCsgnSet, COInvSet, StkOrderSet, CsgnAreaSet As Recordset
    Dim LcnSet As Recordset
    ''' <summary>
    ''' DBBeginTrans is -1 only between BeginTrans and CommitTrans, so the catch block in
    ''' DeleteCustomerOrderDAO knows whether a rollback is owed.
    ''' </summary>
    Dim DBBeginTrans, Mth, Yr As Integer
    Dim PbsDate, CsgnWH, CsgnIE, CsgnFrom, CsgnList, Recall, PBSUser As String
    Dim DueDate, AuthCode, CustomerCode, OrderNo, RefNote, OrderStatus, SalesMan As String
    Dim Account, BackOrders, Scan, StockOrder As Integer
    Dim CsgnYN, rc As Boolean
    Dim GSTIncPrice As Boolean
    Dim recBatchNo, PackSlipNo As Double
    Dim SubTotal, Freight, SalesTax, PartSalesTax, LabourSalesTax, Total, COGS, NSCOGS, Labour As Double
    Dim FreightSalesTax, InvPaid, Invcost, InvProfit, Invlabour, InvParts As Double
    Dim CashDiscRate, CashDiscAmount, Commrate, CommAmount As Double
    Dim Tendered, Change As Double
    Dim PrimaryGSTRate As Single
    Dim PostingID As String
    Dim PayDays As Integer
    Dim QOType, PayDate As String
    Dim RetailTax As Single
    Dim CurrArea As String
    Dim KitUpdating, PromoLine, Items As Integer
    Dim Paymethod As Integer
    Dim AllowCashDisc As Integer
    Dim BackOrderYN As Integer
    Dim DontJump As Integer
    Dim Jobactivated As Integer
    Dim RetrievedFromQuote As Integer
    Dim GSTInvPrice As Boolean 'SC1310
    Dim ApplyInvoiceNo, InvType As String
    Dim LastRODate As String 'SC3861
    Dim LastROInvoice As String 'SC3861
    Dim CsgnQty As Single 'SC3889
    Dim EntryDate As String
    Dim COReference As String 'SC4126
    Dim SalesTaxInc As Single 'SC5297
    Dim RoundTo As Single 'SC5409
    Dim Note As String 'SC6294
    ''' <summary>
    ''' Raised only from the Status setter, and only when the text actually changes.
    ''' </summary>
    Public Event StatusChanged(ByVal value As String)
    Public Property dbLocation() As String
        Get
            Return _dbLocation
        End Get
        Set(ByVal value As String)
            _dbLocation = value
        End Set
    End Property
    Public Property dxTransaction() As String
        Get
            Return _dxTransaction
        End Get
        Set(ByVal value As String)
            _dxTransaction = value
        End Set
    End Property
    Public Property Status() As String
        Get
            Return _Status
        End Get
        Set(ByVal value As String)
            ' The comparison runs before the assignment, so setting the same text twice raises the
            ' event once. "Finalising Update ..." is assigned twice in a row during a delete but
            ' is announced only once.
            If value <> _Status Then
                RaiseEvent StatusChanged(value)
            End If
            _Status = value
        End Set
    End Property
    Public Property TransactionID() As String
        Get
            Return _TransactionID
        End Get
        Set(ByVal value As String)
            _TransactionID = value
        End Set
    End Property
    Public Property PostingUID() As Double
        Get
            Return _PostingUID
        End Get
        Set(ByVal value As Double)
            _PostingUID = value
        End Set
    End Property
    ''' <summary>
    ''' The engine overrides apply only when DBVersion12.ini exists in the application base folder
    ''' and DBNoSettings.ini does not. Otherwise the DBEngine defaults stay in force.
    ''' </summary>
    Public Sub New()
        If File.Exists(AppDomain.CurrentDomain.BaseDirectory & "DBVersion12.ini") = True And File.Exists(AppDomain.CurrentDomain.BaseDirectory & "DBNoSettings.ini") = False Then
            SetACERegistryOverrideOptions()
        End If
    End Sub
    Private Sub SetACERegistryOverrideOptions()
        Try
            Dim dbExclusiveAsyncDelay As Integer = 60
            Dim dbSharedAsyncDelay As Integer = 61
            Dim dbFlushTransactionTimeout As Integer = 66
            Dim dbUserCommitSync As Integer = 58
            Dim dbImplicitCommitSync As Integer = 59
            Dim dbLockRetry As Integer = 57
            Dim dbPageTimeout As Integer = 6
            Dim dbMaxLocksPerFile As Integer = 62
            Dim dbLockDelay As Integer = 63
            Dim dbRecycleLVs As Integer = 65
            Dim dbMaxBufferSize As Integer = 8
            ' Defaults are a buffer size of 4096, no lock-count override (empty) and implicit
            ' commit sync "yes". The first line of DBSettings.ini can override each of them.
            Dim val1 As String = "4096"
            Dim val2 As String = ""
            Dim val3 As String = "yes"
            If File.Exists(AppDomain.CurrentDomain.BaseDirectory & "DBSettings.ini") = True Then
                Dim dbSettings As String = ""
                Using s As FileStream = New FileStream(AppDomain.CurrentDomain.BaseDirectory & "DBSettings.ini", FileMode.Open, FileAccess.Read, FileShare.Read)
                    Using sr As StreamReader = New StreamReader(s)
                        dbSettings = sr.ReadLine()
                        sr.Close()
                    End Using
                End Using
                If dbSettings > "" Then
                    Dim cix As Integer = 0
                    ' The line is read as comma-separated name:value pairs. For example,
                    ' "dbMaxBufferSize:8192,dbMaxLocksPerFile:20000" yields val1 "8192" and val2
                    ' "20000". Names are compared in lower case, but only the value is trimmed, so
                    ' a space before a name stops it matching. Pairs without a colon are skipped.
                    Dim settings() As String = dbSettings.Split(",") 'Each Connection
                    For cix = 0 To settings.Length - 1
                        If settings(cix).Split(":").Length >= 2 Then
                            If LCase(settings(cix).Split(":")(0)) = "dbmaxbuffersize" Then
                                val1 = Trim(settings(cix).Split(":")(1))
                            End If
                            If LCase(settings(cix).Split(":")(0)) = "dbmaxlocksperfile" Then
                                val2 = Trim(settings(cix).Split(":")(1))
                            End If
                            If LCase(settings(cix).Split(":")(0)) = "dbimplicitcommitsync" Then
                                val3 = Trim(settings(cix).Split(":")(1))
                            End If
                        End If
                    Next
                End If
            End If
            ' Implicit commit sync is applied only for exactly "yes" or "no". Any other text,
            ' including "Yes", leaves the engine setting alone.
            If val3 = "yes" Or val3 = "no" Then DBEngine.SetOption(dbImplicitCommitSync, val3)
            ' Val turns non-numeric text into 0, and that 0 is still passed to SetOption because
            ' only emptiness is tested.
            If val1 > "" Then DBEngine.SetOption(dbMaxBufferSize, Val(val1))
            ' The lock-count override applies only above 9500, so the empty default (Val gives 0)
            ' never changes it.
            If Val(val2) > 9500 Then DBEngine.SetOption(dbMaxLocksPerFile, Val(val2))
        Catch e As Exception
            ' Errors are logged and swallowed, so a bad settings file never stops the object from
            ' being constructed.
            PBS.LogError(Me.GetType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name, e.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Public entry point: it saves the current directory, works inside dbLocation, and restores
    ''' the directory on both the success and failure paths.
    ''' </summary>
    Public Sub ProcessTransaction()
        Dim dxTransaction As String
        Dim currentDir As String
        Try
            dxTransaction = _dxTransaction
            currentDir = CurDir()
            ' Change to the RemotePBSDir.
            ChDir(dbLocation)
            ' ChDir does not switch drives, so a path such as "D:\Data" also needs ChDrive("D").
            ' Paths without a drive letter in the second position skip this step.
            If Mid(dbLocation, 2, 1) = ":" Then ChDrive(Mid(dbLocation, 1, 1))


            ' See if we were told to delete a transaction.
            If dxTransaction > "" Then
                DeleteCustomerOrderDAO(dxTransaction)
            Else
                ' With an empty ID only Status changes; no database is opened.
                Status = "Empty dxTransaction ..."
            End If
            If Mid(currentDir, 2, 1) = ":" Then ChDrive(Mid(currentDir, 1, 1))
            ChDir(currentDir)
        Catch e As Exception
            PBS.LogError(Me.GetType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name, e.Message)
            ' The "!" prefix is how listeners to StatusChanged tell a failure from a progress
            ' message.
            Status = "!" & e.Message
            ' Restoring the directory can itself fail, for example when CurDir threw before
            ' currentDir was set. That error is swallowed so the original message stays in Status.
            Try
                If Mid(currentDir, 2, 1) = ":" Then ChDrive(Mid(currentDir, 1, 1))
                ChDir(currentDir)
            Catch
            End Try
        End Try
    End Sub
    ''' <summary>
    ''' dxID is untyped and must be the PbsTrans ID, such as one starting "CO". All changes are made
    ''' inside one engine transaction, so any thrown error rolls back every stock, bin, line and
    ''' header change made so far.
    ''' </summary>
    Private Sub DeleteCustomerOrderDAO(ByVal dxID)
        Dim CustCode, CustArea, UpdatePart As String
        Dim DELRs As Recordset
        Dim UpdatePartQty As Double
        Dim RecID As String
        Dim sql As String
        Dim Locations2 As String
        Dim MultiLocationStock As Boolean
        Try
            Locations2 = ""
            DBBeginTrans = 0
            OpenRecordsets()
            DBEngine.BeginTrans()
            ' The flag is set only after BeginTrans succeeds, so a failure while opening
            ' recordsets never calls Rollback without an open transaction.
            DBBeginTrans = -1 'SC2527
            Status = "Deleting Order..."
            ' The Seek relies on the "ID" index set in OpenRecordsets. A missing header aborts the
            ' delete before any change is made.
            PboSet.Seek("=", dxID)
            If PboSet.NoMatch = True Then Throw New Exception("Error Matching ID:" & dxID)
            UpdatePart = ""
            UpdatePartQty = 0
            CustCode = Trim(PboSet.Fields("CustCode").Value & "")
            CustArea = Trim(PboSet.Fields("Area").Value & "")
            ' Drops the two-character prefix and keeps up to ten characters, so "CO000123" gives
            ' "000123", which is the order key used in the COInv seek.
            RecID = Mid(Trim(dxID), 3, 10)
            MultiLocationStock = False
            ' Read from the first Info row. The text must convert to Boolean ("True", "False" or a
            ' number); anything else throws and the delete rolls back.
            CsgnYN = Infoset.Fields("CsgnYN").Value & ""
            ' Single quotes are doubled so the ID stays a literal inside the SQL string.
            sql = "Select * from Stktrans where ID = '" & Replace(dxID, "'", "''") & "'"
            DELRs = Pbodb.OpenRecordset(sql)
            Dim useBins As Boolean = False 'SC3845
            ' Bin-location tracking is on only when this global option row exists and its Value
            ' passes PBS.fnTrue.
            Dim CustAreaSet As Recordset = Pbsdb.OpenRecordset("Select * from userlist where userName = 'v12Global' and field ='option_AllocateBinLocations'")
            If CustAreaSet.RecordCount > 0 Then
                CustAreaSet.MoveFirst()
                useBins = PBS.fnTrue(CustAreaSet.Fields("Value").Value & "")
            End If
            CustAreaSet.Close()

            If DELRs.RecordCount > 0 Then
                With DELRs
                    DELRs.MoveFirst()
                    Do While Not DELRs.EOF
                        ' Only IDs starting with "CO" reverse stock. For any other ID the lines
                        ' and the header are deleted without touching stock.
                        If Mid(dxID, 1, 2) = "CO" Then
                            UpdatePart = Trim(DELRs.Fields("Part").Value & "")
                            ' Trim returns text that is converted implicitly to Double, so an
                            ' empty Ord field throws and rolls the delete back.
                            UpdatePartQty = Trim(DELRs.Fields("Ord").Value & "")
                            ' The matching COInv row is keyed by customer, order number and part.
                            ' It is marked "DEL" rather than removed.
                            COInvSet.Seek("=", CustCode, Trim(RecID), UpdatePart)
                            If COInvSet.NoMatch = False Then
                                EditRec(COInvSet)
                                COInvSet.Fields("Status").Value = "DEL"
                                UpdateRec(COInvSet)
                            End If
                            Dim UpdateLocations As String
                            Dim UpdateAreas As String

                            If UpdatePart > "" Then
                                UpdateLocations = ""
                                UpdateAreas = ""
                                Prodset.Seek("=", UpdatePart)
                                If Prodset.NoMatch = False Then
                                    EditRec(Prodset)
                                    'Update Stock
                                    Prodset.Fields("CustOrdQty").Value = Val(Prodset.Fields("CustOrdQty").Value & "") - UpdatePartQty
                                    Prodset.Fields("CustOrdVal").Value = Val(Prodset.Fields("CustOrdVal").Value & "") - UpdatePartQty * Val(DELRs.Fields("Price").Value & "")
                                    Prodset.Fields("LocalQty").Value = Val(Prodset.Fields("InStkQty").Value & "") - Val(Prodset.Fields("CustOrdQty").Value & "") - Val(Prodset.Fields("JCOrdQty").Value & "")
                                    ' Remembers the product's location for the bin update. A blank
                                    ' area means the non-consignment stock rows are targeted.
                                    UpdateLocations = Trim(Prodset.Fields("Location").Value & "")
                                    UpdateAreas = ""
                                    If UpdateRec(Prodset) = False Then Throw New Exception("Error StkUpdate " & PBS.errorMessage)
                                End If

                                ' When consignment is on and the order has an area, a matching
                                ' ProdCsgn row gets the same reversal. Its location and area then
                                ' replace the product's, so the bin update targets that area.
                                If CsgnYN = True And CustArea > "" Then            'Update Stock Consignaee is true
                                    ProdCsgnSet.Seek("=", UpdatePart, CustArea)
                                    If ProdCsgnSet.NoMatch = False Then
                                        If EditRec(ProdCsgnSet) = False Then Throw New Exception("Error StkUpdate " & PBS.errorMessage)
                                        'Update Stock
                                        ProdCsgnSet.Fields("CustOrdQty").Value = Val(ProdCsgnSet.Fields("CustOrdQty").Value & "") - UpdatePartQty
                                        ProdCsgnSet.Fields("CustOrdVal").Value = Val(ProdCsgnSet.Fields("CustOrdVal").Value & "") - UpdatePartQty * Val(DELRs.Fields("Price").Value & "")
                                        ProdCsgnSet.Fields("LocalQty").Value = Val(ProdCsgnSet.Fields("InStkQty").Value & "") - Val(ProdCsgnSet.Fields("CustOrdQty").Value & "") - Val(ProdCsgnSet.Fields("JCOrdQty").Value & "")
                                        UpdateLocations = Trim(ProdCsgnSet.Fields("Location").Value & "")
                                        UpdateAreas = CustArea
                                        If UpdateRec(ProdCsgnSet) = False Then Throw New Exception("Error StkUpdate " & PBS.errorMessage)
                                    End If
                                End If
                                ' The quantity is passed negated, and the line's own Location
                                ' field is passed as the prior allocation. When that list is
                                ' non-empty, updateLcnDAO subtracts each amount it names and
                                ' ignores the quantity argument.
                                If useBins = True Then Locations2 = updateLcnDAO(UpdatePart, UpdateAreas, UpdateLocations, -UpdatePartQty, Trim(DELRs.Fields("Location").Value & ""))
                                ' updateLcnDAO reports failure with a leading "!". Throwing here
                                ' sends the whole delete to rollback.
                                If Left(Locations2, 1) = "!" Then Throw New Exception("Error LcnUpdate " & Mid(Locations2, 2))
                            End If
                        End If
                        ' Every line is deleted, whether or not it is a "CO" line. After Delete,
                        ' MoveNext moves on from the deleted row.
                        If DeleteRec(DELRs) = False Then Throw New Exception("Error Deleting StkTrans " & PBS.errorMessage)
                        DELRs.MoveNext()
                    Loop
                End With
            End If
            DELRs.Close()


            ' Take care of the delete from the PBO...
            If DeleteRec(PboSet) = False Then Throw New Exception("Error Deleting PbsTrans " & PBS.errorMessage)

            ' 
            ' Update the PBO/Posting Info...
            _TransactionID = dxID
            ' After the deletes, the two properties are rewritten so the caller can read what was
            ' done. For example, "CO000123" becomes "Delete~_CO000123".
            _dxTransaction = "Delete~_" & dxID
            Status = "Finalising Update ..."
            ' BusInfo was placed on its first row by OpenRecordsets, so this edits that single
            ' row.
            If EditRec(Businfoset) = False Then Throw New Exception("Error EditRec BusInfo - " & PBS.errorMessage) 'Pdke p20
            ' With LastPostingUID 41 and _PostingUID 0, the counter becomes 42 and 42 is returned.
            ' A given value of 50 raises the counter to 50, while 30 leaves it at 41.
            If _PostingUID = 0 Then
                Businfoset.Fields("LastPostingUID").Value = Val(Businfoset.Fields("LastPostingUID").Value & "") + 1
                _PostingUID = Businfoset.Fields("LastPostingUID").Value
            Else
                If _PostingUID > Val(Businfoset.Fields("LastPostingUID").Value & "") Then Businfoset.Fields("LastPostingUID").Value = _PostingUID
            End If
            If UpdateRec(Businfoset) = False Then Throw New Exception("Error Updating BusInfo " & PBS.errorMessage)


            Status = "Finalising Update ..." 'SC4579
            DBBeginTrans = 0
            ' The flag is cleared before the commit so a later failure, such as in
            ' CloseRecordsets, never tries to roll back committed work.
            DBEngine.CommitTrans(0) 'SC2527
            ' A close failure here still sets a "!" status, even though the data is already
            ' committed.
            If CloseRecordsets() = False Then Throw New Exception("Error-Closing Recordsets " & PBS.errorMessage)
            Status = "Completed..."
        Catch e As Exception
            PBS.LogError(Me.GetType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name, e.Message)
            ' Rollback undoes every edit, delete and bin-location change made since BeginTrans.
            If DBBeginTrans = -1 Then DBEngine.Rollback()  'SC2527
            ' The close result is ignored here; the error message set in Status is the one
            ' reported.
            CloseRecordsets()
            Status = "!" & e.Message
        End Try
    End Sub


    ''' <summary>
    ''' Changes CustOrdQty on ProdLcn rows for a part and area, and returns the "location:qty" list
    ''' it applied, or "!message" on failure. With no priorLocations, qty is spread first over lcn,
    ''' then over the other locations in name order, using free stock (InStkQty − CustOrdQty), and
    ''' each share is added. With priorLocations, that list is used as it stands and each amount is
    ''' subtracted.
    ''' </summary>
    Function updateLcnDAO(ByVal Part As String, ByVal Area As String, ByVal lcn As String, ByVal qty As Single, Optional ByVal priorLocations As String = "") As String
        'On failure, return !,  otherwise return comma and colon separated locations and quantities as updated.
        Dim locations, fieldChk() As String '* Sc0206
        Dim OHQty, QtyToDistribute, bin As Single
        Dim Locations2 As String = "" '2012-08-04 SC4179
        Dim iByte, qtyByte As Integer
        Dim tbl As Recordset
        Dim CurrLoc, CurrQty As String
        ' qty is a Single, so a Double passed by the caller is narrowed here.
        QtyToDistribute = qty
        OHQty = 0
        bin = 0
        locations = ""
        CurrLoc = ""
        CurrQty = ""
        qtyByte = 1
        Dim sqlw As String = ""
        Try
            ' A blank location means there is nothing to track; "" is returned and no row is
            ' changed.
            If Trim(lcn) = "" Then updateLcnDAO = "" : Exit Function
            LcnSet.Seek("=", Part, Area, lcn)
            ' For a blank area, a row with a null CsgnArea also counts. If neither exists, a row
            ' is created so later seeks find it. A missing row for a named area is not created.
            If LcnSet.NoMatch = True And Trim(Area) = "" Then
                LcnSet.Seek("=", Part, DBNull.Value, lcn)
                If LcnSet.NoMatch = True Then
                    AddNewRec(LcnSet)
                    LcnSet.Fields("Part").Value = Part
                    LcnSet.Fields("CsgnArea").Value = Area
                    LcnSet.Fields("Location").Value = lcn
                    UpdateRec(LcnSet)
                End If
            End If


            If priorLocations = "" Then
                'Look for existing qty at lcn and determine outstanding qty
                If Area = "" Then
                    ' A blank area matches both an empty and a null CsgnArea; a named area must
                    ' match exactly.
                    sqlw = sqlw & "Select Part,CsgnArea,Location,InStkQty,CustordQty,LastUpdated from ProdLcn where Part = '" & Replace(Part, "'", "''") & "' and (CsgnArea = '" & Replace(Area, "'", "''") & "'  or isnull(CsgnArea)) and Location = '" & Replace(lcn, "'", "''") & "'"
                Else
                    sqlw = sqlw & "Select Part,CsgnArea,Location,InStkQty,CustordQty,LastUpdated from ProdLcn where Part = '" & Replace(Part, "'", "''") & "' and CsgnArea = '" & Replace(Area, "'", "''") & "' and Location = '" & Replace(lcn, "'", "''") & "'"
                End If
                tbl = Pbsdb.OpenRecordset(sqlw)
                If tbl.RecordCount > 0 Then
                    tbl.MoveFirst()
                    ' Example: qty 5 and lcn "A" with InStkQty 8 and CustOrdQty 5 gives free stock
                    ' 3. The list becomes "A:3" with 2 left to place.
                    OHQty = Val(tbl.Fields("InStkQty").Value & "") - Val(tbl.Fields("CustOrdQty").Value & "")
                    If OHQty > 0 Then
                        ' Only free stock strictly greater than what remains takes all of it.
                        ' Equal stock falls to the else branch and brings the remainder to zero.
                        If OHQty > QtyToDistribute Then
                            Locations2 = fnComma(Locations2) & lcn & ":" & QtyToDistribute
                            QtyToDistribute = 0
                        Else
                            Locations2 = fnComma(Locations2) & lcn & ":" & OHQty
                            QtyToDistribute = QtyToDistribute - OHQty
                        End If
                    End If
                End If
                tbl.Close()

                '2010-05-10 SC3062   Begin
                sqlw = ""
                If Area = "" Then
                    ' This second pass looks at every other location for the part and area, sorted
                    ' by location name.
                    sqlw = sqlw & "Select Part,CsgnArea,Location,InStkQty,CustordQty,LastUpdated from ProdLcn where Part = '" & Replace(Part, "'", "''") & "' and (CsgnArea = '" & Replace(Area, "'", "''") & "'  or isnull(CsgnArea)) and Location <> '" & Replace(lcn, "'", "''") & "' order by location"
                Else
                    sqlw = sqlw & "Select Part,CsgnArea,Location,InStkQty,CustordQty,LastUpdated from ProdLcn where Part = '" & Replace(Part, "'", "''") & "' and CsgnArea = '" & Replace(Area, "'", "''") & "' and Location <> '" & Replace(lcn, "'", "''") & "' order by location"
                End If
                tbl = Pbsdb.OpenRecordset(sqlw)
                If tbl.RecordCount > 0 Then
                    tbl.MoveFirst()
                    Do While Not tbl.EOF
                        OHQty = Val(tbl.Fields("InStkQty").Value & "") - Val(tbl.Fields("CustOrdQty").Value & "")
                        If OHQty > 0 Then
                            If OHQty > QtyToDistribute Then
                                Locations2 = fnComma(Locations2) & Trim(tbl.Fields("Location").Value & "") & ":" & QtyToDistribute
                                QtyToDistribute = 0
                            Else
                                Locations2 = fnComma(Locations2) & Trim(tbl.Fields("Location").Value & "") & ":" & OHQty
                                QtyToDistribute = QtyToDistribute - OHQty
                            End If
                            ' The search stops as soon as the whole quantity is placed.
                            If QtyToDistribute = 0 Then Exit Do
                        End If
                        tbl.MoveNext()
                    Loop
                    ' Any leftover goes back onto lcn with a "*" marker, as in "A:3,B:1,A:1*". Val
                    ' reads "1*" as 1, so A still receives it. The leftover is added only when
                    ' other locations exist.
                    If QtyToDistribute > 0 Then
                        Locations2 = fnComma(Locations2) & lcn & ":" & QtyToDistribute & "*"
                    End If
                End If
                '2010-05-10          End 
                tbl.Close()

            Else
                Locations2 = priorLocations
            End If

            If Locations2 > "" Then
                'Get existing allocation for order
                fieldChk = Locations2.Split(",")
                locations = ""
                CurrLoc = ""
                CurrQty = ""
                iByte = 0 : qtyByte = 1
                ' A multiplier of -1 subtracts a prior allocation; for example, "A:3,B:2" lowers A
                ' by 3 and B by 2. Fresh allocations are added with +1.
                If priorLocations > "" Then qtyByte = -1
                For iByte = 0 To fieldChk.Length - 1
                    ' Entries without a colon are skipped.
                    If fieldChk(iByte).Split(":").Length >= 2 Then
                        CurrLoc = fieldChk(iByte).Split(":")(0)
                        CurrQty = fieldChk(iByte).Split(":")(1)
                        'Update Stock Location for order update qty.
                        LcnSet.Seek("=", Part, Area, CurrLoc)
                        ' The same null-area fallback applies as when the row was first looked up.
                        If LcnSet.NoMatch = True And Area = "" Then
                            LcnSet.Seek("=", Part, DBNull.Value, CurrLoc)
                        End If

                        ' Locations with no matching row are skipped silently.
                        If LcnSet.NoMatch = False Then
                            EditRec(LcnSet)
                            LcnSet.Fields("CustOrdQty").Value = Val(LcnSet.Fields("CustOrdQty").Value & "") + Val(CurrQty) * qtyByte
                            UpdateRec(LcnSet)
                        End If
                    End If
                Next
            End If
            updateLcnDAO = Locations2
        Catch e As Exception
            PBS.LogError(Me.GetType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name, e.Message)
            PBS.errorMessage = e.Message
            ' The leading "!" is what the caller tests for; the message is also kept in
            ' PBS.errorMessage.
            updateLcnDAO = "!" & PBS.errorMessage
        End Try
    End Function
    ''' <summary>
    ''' Builds the "a:1,b:2" lists without a leading comma by adding a separator only after
    ''' non-blank text.
    ''' </summary>
    Private Function fnComma(ByVal strFld As String) As String
        If Len(Trim(strFld)) > 0 Then
            Return strFld & ","
        Else
            Return strFld
        End If
    End Function

    ' ============================================================================================
    ' OpenRecordsets Method
    ' ~~~~~~~~~~~~~~~~~~~~~
    ' Description: Opens up the neccessary recordsets for all transactions that require it.
    ' Date: 28/10/06
    ' ============================================================================================
    Private Sub OpenRecordsets()
        ' Both files are opened shared and writable, with the password passed in the connect
        ' string.
        Pbsdb = DBEngine.OpenDatabase(dbLocation & "\PBS.Mdb", False, False, ";pwd=" & PBS.dbPwd)
        Pbodb = DBEngine.OpenDatabase(dbLocation & "\PBO.Mdb", False, False, ";pwd=" & PBS.dbPwd)
        Infoset = Pbsdb.OpenRecordset("Info")
        Pbsinfoset = Pbsdb.OpenRecordset("PBSInfo")
        Businfoset = Pbsdb.OpenRecordset("BusInfo")
        Custset = Pbsdb.OpenRecordset("Customer")
        Prodset = Pbsdb.OpenRecordset("Product")
        ProdCsgnSet = Pbsdb.OpenRecordset("ProdCsgn")
        COInvSet = Pbsdb.OpenRecordset("COInv")
        PboSet = Pbodb.OpenRecordset("PbsTrans")
        StkOrderSet = Pbodb.OpenRecordset("StkTrans")
        CsgnAreaSet = Pbsdb.OpenRecordset("CsgnArea") 'SC4182
        LcnSet = Pbsdb.OpenRecordset("ProdLcn")
        ' Seek only works on these table recordsets once an index is chosen. The index names must
        ' exist in each table.
        LcnSet.Index = "Part"
        CsgnAreaSet.Index = "Area"
        StkOrderSet.Index = "UID"
        PboSet.Index = "ID"
        COInvSet.Index = "COPart"
        Prodset.Index = "Part"
        ProdCsgnSet.Index = "Part"
        Custset.Index = "CustCode"
        ' These single-row tables are positioned on their first row for later reads and edits. An
        ' empty table throws here, inside the delete's catch.
        Infoset.MoveFirst()
        Pbsinfoset.MoveFirst()
        Businfoset.MoveFirst()
    End Sub

    ''' <summary>
    ''' closeRS and closeDB swallow their own errors, so a recordset that is already closed or was
    ''' never opened does not stop the rest from closing.
    ''' </summary>
    Private Function CloseRecordsets() As Boolean
        Try
            closeRS(Infoset)
            closeRS(Pbsinfoset)
            closeRS(Businfoset)
            closeRS(Custset)
            closeRS(Prodset)
            closeRS(ProdCsgnSet)
            closeRS(COInvSet)
            closeRS(PboSet)
            closeRS(StkOrderSet)
            closeRS(CsgnAreaSet) 'SC4182
            closeRS(LcnSet)
            closeDB(Pbsdb)
            closeDB(Pbodb)
            Return True
        Catch e As Exception
            PBS.LogError(Me.GetType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name, e.Message)
            PBS.errorMessage = e.Message
            Return False
        End Try
    End Function

    ' ============================================================================================
    ' UpdateRec Method
    ' ~~~~~~~~~~~~~~~~
    ' Description: Uopdates a record
    ' Date: 21/06/06
    ' ============================================================================================
    Private Function UpdateRec(ByRef tbl As Recordset)
        Dim retries As Integer = 0
        PBS.errorMessage = ""
        Do While True
            Try
                tbl.Update(1, False)
                Return True
            Catch e As Exception
                If retries > 3 Then 'SC2447
                    PBS.errorMessage = e.Message
                    Return False
                Else
                    Delay()
                    DBEngine.Idle()
                End If
            End Try
            retries = retries + 1
        Loop
    End Function

    ' ============================================================================================
    ' AddNewRec Method
    ' ~~~~~~~~~~~~~~~~
    ' Description: Adds a new record
    ' Date: 21/06/06
    ' ============================================================================================
    Private Function AddNewRec(ByRef tbl As Recordset)
        Dim retries As Integer = 0
        PBS.errorMessage = ""
        Do While True
            Try
                tbl.AddNew()
                Return True
            Catch e As Exception
                If retries > 3 Then 'SC2447
                    PBS.errorMessage = e.Message
                    Return False
                Else
                    Delay()
                    DBEngine.Idle()
                End If
            End Try
            retries = retries + 1
        Loop
    End Function

    ' ============================================================================================
    ' EditRec Method
    ' ~~~~~~~~~~~~~~
    ' Description: Edits an existing record
    ' Date: 21/06/06
    ' ============================================================================================
    Private Function EditRec(ByRef tbl As Recordset)
        Dim retries As Integer = 0
        PBS.errorMessage = ""
        Do While True
            Try
                tbl.Edit()
                Return True
            Catch e As Exception
                If retries > 3 Then 'SC2447
                    PBS.errorMessage = e.Message
                    Return False
                Else
                    Delay()
                    DBEngine.Idle()
                End If
            End Try
            retries = retries + 1
        Loop
    End Function

    ' ============================================================================================
    ' DeleteRec Method
    ' ~~~~~~~~~~~~~~~~
    ' Description: Deletes an existing record
    ' Date: 21/06/06
    ' SC2823 delete loop until no longer locked
    ' ============================================================================================
    Private Function DeleteRec(ByRef tbl As Recordset)
        Dim retries As Integer = 0
        PBS.errorMessage = ""
        Do While True
            Try
                tbl.Delete()
                Return True
            Catch e As Exception
                If retries > 3 Then 'SC2447
                    PBS.errorMessage = e.Message
                    Return False
                Else
                    Delay()
                    DBEngine.Idle()
                End If
            End Try
            retries = retries + 1
        Loop
    End Function

    ' ============================================================================================
    ' Delay Procedure
    ' ~~~~~~~~~~~~~~~
    ' Description: Wait for 1 second 
    ' Date: 21/06/06
    ' ============================================================================================
    Private Sub Delay()
        ' Blocks the thread for about a second before the next retry.
        wait(1)
        Dim OneSecondtimer As Integer = Now.TimeOfDay.TotalSeconds
        Do While OneSecondtimer = Now.TimeOfDay.TotalSeconds
        Loop
    End Sub

    ' ============================================================================================
    ' Wait Procedure
    ' ~~~~~~~~~~~~~~~
    ' Description: Wait for seconds 
    ' Date: 06/12/16
    ' ============================================================================================
    Private Sub wait(ByVal seconds As Integer)
        ' The range 0 To seconds * 10 is inclusive, so one second gives eleven 100 ms sleeps,
        ' about 1.1 s.
        For i As Integer = 0 To seconds * 10
            System.Threading.Thread.Sleep(100)
        Next
    End Sub

    ''' <summary>
    ''' Errors are swallowed and True is always returned, so CloseRecordsets can carry on down its
    ''' list.
    ''' </summary>
    Private Function closeRS(rs As Recordset) As Boolean
        Try
            rs.Close()
        Catch e As Exception
        End Try
        Return True
    End Function
    Private Function closeDB(db As Database) As Boolean
        Try
            db.Close()
        Catch e As Exception
        End Try
        Return True
    End Function

End Class
