''' <summary>
''' Deletes a supplier order named by dxTransaction and reverses its effects on stock figures. It
''' works either through DAO against PBS.Mdb and PBO.Mdb in a folder, or through SQL statements when
''' dbLocation is "sqlserver". ProcessTransaction is the entry point: it switches the working
''' directory to the folder, calls DeleteSupplierOrderDAO or DeleteSupplierOrderSQL, then restores
''' the directory. Each path runs in one transaction that lowers supplier-on-order quantity and
''' value on Product (and ProdCsgn when consignment is on), marks matching SOInv rows DEL, removes
''' the order's Stktrans lines and Pbstrans header, and advances BusInfo.LastPostingUID. Progress
''' and failures go out through Status and StatusChanged, with failure messages starting "!". The
''' DAO path shares recordsets held in fields across OpenRecordsets, the delete, RefreshShipDatesDAO
''' and CloseRecordsets.
''' </summary>
Friend Class DeleteSupplierOrder

    Public Event StatusChanged(value As String)

    ''' <summary>
    ''' The one DAO engine used by every DAO call here. Options set on it in the constructor apply
    ''' to databases opened later through it. Its BeginTrans, CommitTrans and Rollback act on the
    ''' default workspace that both databases are opened in, so changes to PBS.Mdb and PBO.Mdb fall
    ''' in one transaction.
    ''' </summary>
    Private DBEngine As New Microsoft.Office.Interop.Access.Dao.DBEngine
    Private _dbLocation As String
    Private _dxTransaction As String

    Private _Status As String
    Private _PostingUID As Double
    Private _TransactionID As String

    Private sqlUpdate As String = ""
    Private sqlFields As String = ""
    Private pbsO() As String
    Private stkO() As String

    Private PBSDateDT As Date
    Private DueDateDT As Date
    Private EntryDateDT As Date
    Private PayDateDT As Date

    Private PbsinfoDS As New DataSet
    Private InfoDS As New DataSet
    Private BusinfoDS As New DataSet
    Private SupplierDS As New DataSet
    Private s As String
    Private c As String
    Private CustomerDisc As String
    Private CRefPrice As Double
    Private CustomerEmail As String = ""
    Private dbOpen As Boolean = False
    Private Pbsdb As Microsoft.Office.Interop.Access.Dao.Database
    Private Pbodb As Microsoft.Office.Interop.Access.Dao.Database
    Private Infoset As Microsoft.Office.Interop.Access.Dao.Recordset
    Private Pbsinfoset As Microsoft.Office.Interop.Access.Dao.Recordset
    Private Businfoset As Microsoft.Office.Interop.Access.Dao.Recordset
    Private Prodset As Microsoft.Office.Interop.Access.Dao.Recordset
    Private PboSet As Microsoft.Office.Interop.Access.Dao.Recordset
    Private Suppset As Microsoft.Office.Interop.Access.Dao.Recordset
    Private Altset As Microsoft.Office.Interop.Access.Dao.Recordset
    Private ProdCsgnSet As Microsoft.Office.Interop.Access.Dao.Recordset
    Private SOInvSet As Microsoft.Office.Interop.Access.Dao.Recordset
    Private StkOrderSet As Microsoft.Office.Interop.Access.Dao.Recordset
    Private csgnareaset As Microsoft.Office.Interop.Access.Dao.Recordset
    ''' <summary>
    ''' Holds True (stored as -1) while a transaction is open and 0 otherwise. The catch blocks
    ''' compare it with True to decide whether to roll back, so it is set right after the
    ''' transaction starts and cleared before committing.
    ''' </summary>
    Private DBBeginTrans As Integer
    Private Mth As Integer
    Private Yr As Integer
    Private PbsDate As String
    Private CsgnWH As String
    ''' <summary>
    ''' Consignment area for the ProdCsgn pass of RefreshShipDatesDAO. Both delete paths set it to
    ''' the order's area, and an empty value skips that pass.
    ''' </summary>
    Private CsgnList As String
    Private Recall As String
    Private PBSUser As String
    Private DueDate As String
    Private AuthCode As String
    Private SupplierCode As String
    Private Account As Integer
    Private BackOrders As Integer
    Private Scan As Integer
    Private CsgnYN As Boolean
    Private DontUpdateSupplier As Boolean
    Private UpdateCurrentCost As Boolean
    Private rc As Boolean
    Private recBatchNo As Double
    Private SupplierOrdNo As Double
    Private SubTotal As Double
    Private Freight As Double
    Private SalesTax As Double
    Private PartSalesTax As Double
    Private LabourSalesTax As Double
    Private Total As Double
    Private COGS As Double
    Private NSCOGS As Double
    Private Labour As Double
    Private FreightSalesTax As Double
    Private InvPaid As Double
    Private Invcost As Double
    Private InvProfit As Double
    Private Invlabour As Double
    Private InvParts As Double
    Private CashDiscRate As Double
    Private CashDiscAmount As Double
    Private Commrate As Double
    Private CommAmount As Double
    Private Tendered As Double
    Private Change As Double
    Private PrimaryGSTRate As Single
    Private PayDays As Integer
    Private COQT As String
    Private PayDate As String
    Private RetailTax As Single
    Private CurrArea As String
    Private KitUpdating As Integer
    Private PromoLine As Integer
    Private Items As Integer
    Private Paymethod As Integer
    Private AllowCashDisc As Integer
    Private BackOrderYN As Integer
    Private DontJump As Integer
    Private Jobactivated As Integer
    Private GSTIncPrice As Boolean
    Private ApplyInvoiceNo As String
    Private InvType As String
    Private LastRODate As String
    Private LastROInvoice As String
    Private CsgnQty As Single
    Private EntryDate As String
    Private COReference As String
    Private SalesTaxInc As Single
    Private RoundTo As Single
    Private Note As String
    ''' <summary>
    ''' Comma-separated parts from the deleted order's lines, gathered during the delete so
    ''' RefreshShipDatesDAO can recompute their dates once the lines are gone.
    ''' </summary>
    Private DeleteSOParts As String = ""


    Private Area As String
    Private PostingID As String

    Public Property dbLocation() As String
        Get
            Return _dbLocation
        End Get
        Set(ByVal Value As String)
            _dbLocation = Value
        End Set
    End Property

    Public Property dxTransaction() As String
        Get
            Return _dxTransaction
        End Get
        Set(ByVal Value As String)
            _dxTransaction = Value
        End Set
    End Property

    ''' <summary>
    ''' Raises StatusChanged only when the text differs from the current value, so setting the same
    ''' message twice in a row notifies once.
    ''' </summary>
    Public Property Status() As String
        Get
            Return _Status
        End Get
        Set(ByVal Value As String)
            If Value <> _Status Then
                RaiseEvent StatusChanged(Value)
            End If
            _Status = Value
        End Set
    End Property

    Public Property TransactionID() As String
        Get
            Return _TransactionID
        End Get
        Set(ByVal Value As String)
            _TransactionID = Value
        End Set
    End Property

    ''' <summary>
    ''' On the DAO path a preset nonzero value is kept and only pushes BusInfo.LastPostingUID
    ''' upward, while zero means take the next number. The SQL path always replaces it with the
    ''' incremented counter.
    ''' </summary>
    Public Property PostingUID() As Double
        Get
            Return _PostingUID
        End Get
        Set(ByVal Value As Double)
            _PostingUID = Value
        End Set
    End Property

    Public Sub New()
        ' Engine overrides are applied only when DBVersion12.ini is beside the executable and
        ' DBNoSettings.ini is not; And evaluates both file checks.
        If System.IO.File.Exists(AppDomain.CurrentDomain.BaseDirectory & "DBVersion12.ini") And System.IO.File.Exists(AppDomain.CurrentDomain.BaseDirectory & "DBNoSettings.ini") = False Then
            SetACERegistryOverrideOptions()
        End If
    End Sub

    ''' <summary>
    ''' Prepares a value for embedding inside a single-quoted SQL literal by doubling each
    ''' apostrophe, so ab'c becomes ab''c. Concatenating with "" turns the value into text first.
    ''' </summary>
    Private Shared Function SqlText(ByVal value As Object) As String
        Return CStr(value & "").Replace("'", "''")
    End Function

    ''' <summary>
    ''' Reads optional tuning from the first line of DBSettings.ini as comma-separated key:value
    ''' pairs with case-insensitive keys. For example,
    ''' "dbmaxbuffersize:8192,dbmaxlocksperfile:20000" gives a buffer size of 8192 and 20000 locks.
    ''' Without the file, the buffer size 4096 and implicit commit sync "yes" still apply. Errors
    ''' are logged and leave the engine as it was.
    ''' </summary>
    Private Sub SetACERegistryOverrideOptions()
        Try
            Const NEW_DB_EXCLUSIVE_ASYNC_DELAY = 60
            Const NEW_DB_SHARED_ASYNC_DELAY = 61
            Const NEW_DB_FLUSH_TRANSACTION_TIMEOUT = 66
            Const NEW_DB_USER_COMMIT_SYNC = 58
            Const NEW_DB_IMPLICIT_COMMIT_SYNC = 59
            Const NEW_DB_LOCK_RETRY = 57
            Const NEW_DB_MAX_BUFFER_SIZE = 8
            Const NEW_DB_PAGE_TIMEOUT = 6
            Const NEW_DB_MAX_LOCKS_PER_FILE = 62
            Const NEW_DB_LOCK_DELAY = 63
            Const NEW_DB_RECYCLE_LVS = 65
            Dim DBMaxBufferSize As String = "4096"
            Dim DBMaxLocksPerFile As String = ""
            Dim DBImplicitCommitSync As String = "yes"
            Dim s As String = ""
            Dim o() As String
            If System.IO.File.Exists(AppDomain.CurrentDomain.BaseDirectory & "DBSettings.ini") Then
                s = ""
                Using FS As New System.IO.FileStream(AppDomain.CurrentDomain.BaseDirectory & "DBSettings.ini", System.IO.FileMode.Open, System.IO.FileAccess.Read, System.IO.FileShare.Read)
                    Using SR As New System.IO.StreamReader(FS)
                        s = SR.ReadLine()
                        SR.Close()
                    End Using
                End Using
                If s > "" Then
                    o = s.Split(",")
                    For i = 0 To o.Length - 1
                        If o(i).Split(":").Length >= 2 Then
                            If LCase(o(i).Split(":")(0)) = "dbmaxbuffersize" Then DBMaxBufferSize = Trim(o(i).Split(":")(1))
                            If LCase(o(i).Split(":")(0)) = "dbmaxlocksperfile" Then DBMaxLocksPerFile = Trim(o(i).Split(":")(1))
                            If LCase(o(i).Split(":")(0)) = "dbimplicitcommitsync" Then DBImplicitCommitSync = Trim(o(i).Split(":")(1))
                        End If
                    Next
                End If
            End If
            ' Only the exact lowercase text "yes" or "no" is passed on; any other value leaves the
            ' engine setting alone.
            If DBImplicitCommitSync = "yes" Or DBImplicitCommitSync = "no" Then DBEngine.SetOption(NEW_DB_IMPLICIT_COMMIT_SYNC, DBImplicitCommitSync)
            ' Val turns non-numeric text into 0, which is still passed to the engine; only an
            ' empty value skips the call.
            If DBMaxBufferSize > "" Then DBEngine.SetOption(NEW_DB_MAX_BUFFER_SIZE, Val(DBMaxBufferSize))
            ' Lock counts of 9500 or less, including the empty default, are not applied.
            If Val(DBMaxLocksPerFile) > 9500 Then DBEngine.SetOption(NEW_DB_MAX_LOCKS_PER_FILE, Val(DBMaxLocksPerFile))
        Catch ex As Exception
            PBS.LogError(Me.GetType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod.Name, ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' dbLocation is either the word "sqlserver" in any case or the folder holding the Access
    ''' files. For a folder, the current directory is switched to it for the duration, and for a
    ''' path such as "D:\Data" the current drive as well. Both are restored afterwards, also after
    ''' an error, where a failed restore is ignored.
    ''' </summary>
    Public Sub ProcessTransaction()
        Dim dxID As String
        Dim myDir As String
        Try
            dxID = _dxTransaction
            myDir = CurDir()
            If LCase(dbLocation) <> "sqlserver" Then
                ChDir(dbLocation)
                If Mid(dbLocation, 2, 1) = ":" Then ChDrive(Mid(dbLocation, 1, 1))
            End If
            If dxID > "" Then
                If LCase(dbLocation) = "sqlserver" Then
                    DeleteSupplierOrderSQL(dxID)
                Else
                    DeleteSupplierOrderDAO(dxID)
                End If
            Else
                ' An empty dxTransaction changes no data and is only reported through Status.
                Status = "Empty dxTransaction ..."
            End If
            If Mid(myDir, 2, 1) = ":" Then ChDrive(Mid(myDir, 1, 1))
            ChDir(myDir)
        Catch ex As Exception
            PBS.LogError(Me.GetType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod.Name, ex.Message)
            Status = "!" & ex.Message
            Try
                If Mid(myDir, 2, 1) = ":" Then ChDrive(Mid(myDir, 1, 1))
                ChDir(myDir)
            Catch
            End Try
        End Try
    End Sub

    ''' <summary>
    ''' Deletes the PbsTrans order with ID dxID and all its Stktrans lines in one DAO transaction,
    ''' adjusting dependent totals and links for each line before deleting it. Any failed lock,
    ''' update or delete throws, which rolls everything back and leaves Status starting with "!".
    ''' </summary>
    Private Sub DeleteSupplierOrderDAO(ByVal dxID)
        Try
            DBBeginTrans = 0
            ' Runs before BeginTrans; if opening fails, DBBeginTrans is still 0, so the catch only
            ' closes what it can.
            OpenRecordsets()

            DBEngine.BeginTrans()
            DBBeginTrans = True

            Status = "Deleting Order..."

            ' Seek relies on the ID index chosen in OpenRecordsets; an unknown order aborts before
            ' anything changes.
            PboSet.Seek("=", dxID)
            If PboSet.NoMatch Then Throw New Exception("Error Matching ID:" & dxID)

            Dim pPart As String = ""
            Dim pQty As Double = 0
            Dim PartCode As String
            Dim PartsToUpdate As String

            ' The header's SuppCode and Area drive the SOInv lookup and the consignment
            ' adjustments for every line.
            PartCode = Trim(PboSet.Fields("SuppCode").Value & "")
            Area = Trim(PboSet.Fields("Area").Value & "")
            ' Takes characters 3 to 12 of the trimmed ID, dropping its first two, so "SO001234"
            ' gives "001234". Linked CO lines carry this value in LaybyOrd.
            PartsToUpdate = Mid(Trim(dxID), 3, 10)
            Dim pboaccount As Boolean = False

            ' Read from the first Info row; when false, ProdCsgn is left untouched for every line.
            CsgnYN = Infoset.Fields("CsgnYN").Value & ""
            CsgnList = Area

            Dim sql As String
            Dim orderRS As Microsoft.Office.Interop.Access.Dao.Recordset
            Dim stkSet As Microsoft.Office.Interop.Access.Dao.Recordset
            Dim sql2 As String

            sql = "Select * from Stktrans where ID = '" & SqlText(dxID) & "'"
            stkSet = Pbodb.OpenRecordset(sql)
            sql2 = "Select * from Stktrans where ID Like 'CO*' and  LaybyOrd = '" & SqlText(PartsToUpdate) & "'"
            orderRS = Pbodb.OpenRecordset(sql2)
            ' A freshly opened DAO recordset reports a nonzero RecordCount whenever it has any
            ' row, which is enough for this existence test. pboaccount then decides whether each
            ' part's linked CO lines are released below.
            If orderRS.RecordCount > 0 Then
                pboaccount = True
            Else
                pboaccount = False
            End If
            orderRS.Close()
            DeleteSOParts = ""
            If stkSet.RecordCount > 0 Then
                stkSet.MoveFirst()
                While Not stkSet.EOF
                    If Trim(stkSet.Fields("Part").Value & "") > "" Then
                        If DeleteSOParts > "" Then DeleteSOParts &= ","
                        DeleteSOParts &= Trim(stkSet.Fields("Part").Value & "")
                    End If

                    ' The SOPart index is searched with supplier code, order number and part in
                    ' that order, so the values must keep that sequence. A line with no SOInv row
                    ' is skipped.
                    SOInvSet.Seek("=", PartCode, Trim(stkSet.Fields("OrderNo").Value & ""), Trim(stkSet.Fields("Part").Value & ""))
                    If Not SOInvSet.NoMatch Then
                        Call EditRec(SOInvSet)
                        SOInvSet.Fields("Status").Value = "DEL"
                        If UpdateRec(SOInvSet) = False Then Throw New Exception("Error StkUpdate " & PBS.errorMessage)
                    End If

                    pPart = Trim(stkSet.Fields("Part").Value & "")
                    pQty = Trim(stkSet.Fields("Ord").Value & "")
                    If pPart > "" Then
                        Prodset.Seek("=", pPart)
                        If Not Prodset.NoMatch Then
                            Call EditRec(Prodset)
                            ' The new quantity is written first and read back for the value, so
                            ' value = remaining quantity × LastCost. For example, on-order 10,
                            ' line Ord 4 and LastCost 2.50 give 6 and 15.00.
                            Prodset.Fields("SuppOrdQty").Value = Val(Prodset.Fields("SuppOrdQty").Value & "") - pQty
                            Prodset.Fields("SuppOrdVal").Value = Val(Prodset.Fields("SuppOrdQty").Value & "") * Val(Prodset.Fields("LastCost").Value & "")
                            If UpdateRec(Prodset) = False Then Throw New Exception("Error StkUpdate " & PBS.errorMessage)
                        End If
                        ' Consignment figures are kept only when Info.CsgnYN is set and the order
                        ' has an area; the ProdCsgn row is found by part, then area.
                        If CsgnYN = True And Area > "" Then
                            ProdCsgnSet.Seek("=", pPart, Area)
                            If Not ProdCsgnSet.NoMatch Then
                                ' A lock failure here aborts the whole delete and rolls back.
                                If EditRec(ProdCsgnSet) = False Then Throw New Exception("Error StkUpdate " & PBS.errorMessage)
                                ProdCsgnSet.Fields("SuppOrdQty").Value = Val(ProdCsgnSet.Fields("SuppOrdQty").Value & "") - pQty
                                ProdCsgnSet.Fields("SuppOrdVal").Value = Val(ProdCsgnSet.Fields("SuppOrdQty").Value & "") * Val(Prodset.Fields("LastCost").Value & "")
                                If UpdateRec(ProdCsgnSet) = False Then Throw New Exception("Error StkUpdate " & PBS.errorMessage)
                            End If
                        End If
                    End If

                    ' Lines of this part tied to the order through LaybyOrd are released. A status
                    ' of "O*" reverts to "O", a null status stays null, and both link fields are
                    ' emptied.
                    If pboaccount Then
                        Dim tempSql As String
                        tempSql = "Select * from Stktrans where Part = '" & SqlText(pPart) & "' "
                        tempSql &= " and (isnull(StkTrans.Status) or StkTrans.Status='O*') "
                        tempSql &= " and LaybyOrd = '" & SqlText(PartsToUpdate) & "'"
                        ' CreateDynaset gives an updatable set for the edits that follow; orderRS
                        ' is reused after being closed above.
                        orderRS = Pbodb.CreateDynaset(tempSql)
                        If orderRS.RecordCount > 0 Then
                            orderRS.MoveFirst()
                            While Not orderRS.EOF
                                EditRec(orderRS)
                                If orderRS.Fields("Status").Value & "" = "O*" Then
                                    orderRS.Fields("Status").Value = "O"
                                Else
                                    orderRS.Fields("Status").Value = DBNull.Value
                                End If
                                orderRS.Fields("LaybyOrd").Value = DBNull.Value
                                orderRS.Fields("LaybyRef").Value = DBNull.Value
                                If UpdateRec(orderRS) = False Then Throw New Exception("Error StkUpdate " & PBS.errorMessage)
                                orderRS.MoveNext()
                            End While
                        End If
                        orderRS.Close()
                    End If
                    ' A line is removed only after its totals and links are adjusted; MoveNext
                    ' then steps past the deleted row.
                    If DeleteRec(stkSet) = False Then Throw New Exception("Error StkUpdate " & PBS.errorMessage)
                    stkSet.MoveNext()
                End While
            End If
            stkSet.Close()

            ' The header goes last, after all of its lines are gone.
            If DeleteRec(PboSet) = False Then Throw New Exception("Error StkUpdate " & PBS.errorMessage)
            _TransactionID = CStr(dxID)
            ' After success, TransactionID holds the deleted ID and dxTransaction gains a
            ' "Delete~_" prefix. A further ProcessTransaction call on this instance would
            ' therefore look up the prefixed value.
            _dxTransaction = "Delete~_" & dxID

            Status = "Finalising Update ..."

            If EditRec(Businfoset) = False Then Throw New Exception("Error EditRec BusInfo - " & PBS.errorMessage)
            ' A zero PostingUID takes the next counter value: 41 becomes 42 and 42 is kept. A
            ' preset value only raises the counter, so 50 sets it to 50 while 30 leaves 41 as it
            ' is.
            If _PostingUID = 0 Then
                Businfoset.Fields("LastPostingUID").Value = Val(Businfoset.Fields("LastPostingUID").Value & "") + 1
                _PostingUID = Businfoset.Fields("LastPostingUID").Value
            Else
                If _PostingUID > Val(Businfoset.Fields("LastPostingUID").Value & "") Then Businfoset.Fields("LastPostingUID").Value = _PostingUID
            End If
            If UpdateRec(Businfoset) = False Then Throw New Exception("Error Updating BusInfo " & PBS.errorMessage)

            Status = "Updating Ship Dates..."
            ' Runs inside the transaction after the lines are deleted, so deleted lines no longer
            ' count toward earliest due dates, and a failure here rolls back the whole delete.
            If Not RefreshShipDatesDAO("", DeleteSOParts) Then Throw New Exception("Error-RefreshShipDatesDAO " & PBS.errorMessage)

            Status = "Finalising Update ..."
            ' Cleared before committing so that a commit error is not followed by a rollback
            ' attempt.
            DBBeginTrans = 0
            DBEngine.CommitTrans(0)

            ' Closing comes after the commit, so a close failure reports "!" even though the
            ' delete is already saved.
            If Not CloseRecordsets() Then Throw New Exception("Error-Closing Recordsets " & PBS.errorMessage)
            Status = "Completed..."

        Catch ex As Exception
            PBS.LogError(Me.GetType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod.Name, ex.Message)
            If DBBeginTrans = True Then DBEngine.Rollback()
            ' CloseRecordsets is still called on failure to release both databases; it logs its
            ' own errors.
            CloseRecordsets()
            Status = "!" & ex.Message
        End Try
    End Sub

    ''' <summary>
    ''' Recomputes SuppOrdDate for each part named by the lines of ID and by partList. The new date
    ''' is the earliest DueDate among remaining supplier-order lines (ID like SO*, Ord &gt; 0),
    ''' written to Product and, for the area in CsgnList, to ProdCsgn. A part with no such lines
    ''' gets a null date. Errors go into PBS.errorMessage with a "!" prefix and return False,
    ''' leaving the caller to roll back. The recordsets must already be open.
    ''' </summary>
    Private Function RefreshShipDatesDAO(ByVal ID As String, Optional ByVal partList As String = "") As Boolean
        Try
            Dim partString As String = ""
            If ID > "" Then
                Dim partRS As Microsoft.Office.Interop.Access.Dao.Recordset
                Dim s As String
                s = "Select Part from stktrans where ID ='" & SqlText(ID) & "'"
                partRS = Pbodb.OpenRecordset(s)
                If partRS.RecordCount > 0 Then
                    partRS.MoveFirst()
                    While Not partRS.EOF
                        If Trim(partRS.Fields("Part").Value & "") > "" Then
                            If partString > "" Then partString &= ","
                            partString &= Trim(partRS.Fields("Part").Value & "")
                        End If
                        partRS.MoveNext()
                    End While
                End If
                partRS.Close()
            End If
            If partList > "" Then
                If partString > "" Then partString &= ","
                partString &= partList
            End If

            ' Loads every open SO line once instead of querying per part. The ORDER BY does not
            ' carry into the DataView lookups below.
            Dim rs As Microsoft.Office.Interop.Access.Dao.Recordset = Pbodb.OpenRecordset("Select Part,FromArea,DueDate,ShipDate,Ord,ID from Stktrans where ID like 'SO*'  and Ord > 0 order by Part,DueDate")
            Dim dt As System.Data.DataTable = CreateDataTableFromRecordset(rs, "stktrans")
            rs.Close()

            Dim dv As System.Data.DataView = dt.DefaultView
            Dim j As Int32 = 0
            Dim earliestDue As Date = Nothing
            If Trim(partString) > "" Then
                Dim partsList As String() = Trim(partString).Split(",")
                If partsList.Length > 0 Then
                    ' FindRows needs the view sorted on exactly the key columns it is given, here
                    ' Part alone.
                    dv.Sort = "Part"
                    Dim ptList As System.Data.DataRowView()
                    For i As Int32 = 0 To partsList.Length - 1
                        earliestDue = Nothing
                        ptList = dv.FindRows(partsList(i))
                        If ptList.Length > 0 Then
                            ' Every match is scanned for the minimum because the view sorts by
                            ' part, not by due date. earliestDue = Nothing (Date's minimum value)
                            ' marks "none found". For example, lines due on days 10 and 3 of one
                            ' month give day 3.
                            For j = 0 To ptList.Length - 1
                                If earliestDue = Nothing Then
                                    earliestDue = ptList(j).Row("DueDate")
                                ElseIf ptList(j).Row("DueDate") < earliestDue Then
                                    earliestDue = ptList(j).Row("DueDate")
                                End If
                            Next
                        End If
                        Prodset.Seek("=", Trim(partsList(i)))
                        If Prodset.NoMatch = False Then
                            If EditRec(Prodset) = False Then Throw New Exception("Refresh Ship Dates " & PBS.errorMessage)
                            ' When no open line remains, the date is cleared instead of keeping
                            ' the deleted order's date.
                            If earliestDue = Nothing Then
                                Prodset.Fields("SuppOrdDate").Value = DBNull.Value
                            Else
                                Prodset.Fields("SuppOrdDate").Value = earliestDue
                            End If
                            If UpdateRec(Prodset) = False Then Throw New Exception("Refresh Ship Dates " & PBS.errorMessage)
                        End If
                    Next
                    If CsgnList > "" Then
                        ' Re-sorts on both key columns so FindRows can match part and area
                        ' together with a two-value key.
                        dv.Sort = "Part,FromArea"
                        For i As Int32 = 0 To partsList.Length - 1
                            earliestDue = Nothing
                            Dim ptList2 As System.Data.DataRowView()
                            ptList2 = dv.FindRows(New Object() {partsList(i), CsgnList})
                            If ptList2.Length > 0 Then
                                For j = 0 To ptList2.Length - 1
                                    If earliestDue = Nothing Then
                                        earliestDue = ptList2(j).Row("DueDate")
                                    ElseIf ptList2(j).Row("DueDate") < earliestDue Then
                                        earliestDue = ptList2(j).Row("DueDate")
                                    End If
                                Next
                            End If
                            ' ProdCsgn is keyed by part then area, the same order the DAO delete
                            ' uses in its Seek.
                            ProdCsgnSet.Seek("=", Trim(partsList(i) & ""), CsgnList)
                            If ProdCsgnSet.NoMatch = False Then
                                If EditRec(ProdCsgnSet) = False Then Throw New Exception("Refresh Ship Dates " & PBS.errorMessage)
                                If earliestDue = Nothing Then
                                    ProdCsgnSet.Fields("SuppOrdDate").Value = DBNull.Value
                                Else
                                    ProdCsgnSet.Fields("SuppOrdDate").Value = earliestDue
                                End If
                                If UpdateRec(ProdCsgnSet) = False Then Throw New Exception("Refresh Ship Dates " & PBS.errorMessage)
                            End If
                        Next
                    End If
                End If
            End If
            Return True
        Catch ex As Exception
            PBS.errorMessage = "!" & ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Deletes the order on SQL Server with set-based statements between BEGIN TRAN T1 and COMMIT
    ''' TRAN T1, all sent through PBS.UpdateD, where a return of -1 means failure. The Product,
    ''' ProdCsgn and SOInv updates join to the order's Stktrans lines, so they must run before those
    ''' lines and then the Pbstrans header are deleted.
    ''' </summary>
    Private Sub DeleteSupplierOrderSQL(ByVal dxID)
        Try
            ' As on the DAO path, consignment figures follow Info.CsgnYN and the order's area.
            CsgnYN = PBS.getD("Select CsgnYN from Info", dbLocation, "").Tables(0).Rows(0).Item("CsgnYN") & ""
            ' The order's area comes from a parameterized lookup on its own connection, before the
            ' transaction starts; an unknown ID yields an empty area.
            Using cn As New System.Data.SqlClient.SqlConnection(PBS.getSQLConnectionString(dbLocation, "").Split("#")(1)), cmd As New System.Data.SqlClient.SqlCommand("Select Area from Pbstrans where ID = @ID", cn)
                cmd.Parameters.AddWithValue("@ID", CStr(dxID))
                cn.Open()
                CsgnList = Trim(cmd.ExecuteScalar() & "")
            End Using
            PBS.UpdateD("BEGIN TRAN T1", dbLocation, "")
            DBBeginTrans = True
            sqlUpdate = ""
            sqlFields = ""
            sqlFields &= "Product.SuppOrdQty = IsNull(Product.SuppOrdQty,0) - Stktrans.Ord"
            ' Both SET expressions see the pre-update SuppOrdQty, so the subtraction is repeated
            ' for the value. For example, on-order 10, Ord 4 and AveCost 3 give 6 and 18. A null
            ' quantity counts as 0.
            sqlFields &= ",Product.SuppOrdVal = (IsNull(Product.SuppOrdQty,0) - Stktrans.Ord) * Product.AveCost"

            sqlUpdate = "Update Product set " & sqlFields
            sqlUpdate &= " from Product inner Join Stktrans on Stktrans.Part = Product.Part"
            sqlUpdate &= " where Stktrans.id ='" & SqlText(dxID) & "'"
            If PBS.UpdateD(sqlUpdate, dbLocation, "") = -1 Then Throw New Exception("Order Delete:" & PBS.errorMessage)

            ' Adjusts the consignment row in the order's area for each part on the order, valued
            ' at Product.AveCost.
            If CsgnYN = True Then
                sqlFields = ""
                sqlFields &= "ProdCsgn.SuppOrdQty = IsNull(ProdCsgn.SuppOrdQty,0) - Stktrans.Ord"
                sqlFields &= ",ProdCsgn.SuppOrdVal = (IsNull(ProdCsgn.SuppOrdQty,0) - Stktrans.Ord) * Product.AveCost"
                sqlUpdate = "Update ProdCsgn set " & sqlFields
                sqlUpdate &= " from Product inner Join Stktrans on Product.Part = Stktrans.Part inner Join ProdCsgn on ProdCsgn.Part = Product.Part"
                sqlUpdate &= " where Stktrans.id ='" & SqlText(dxID) & "' and Area ='" & SqlText(CsgnList) & "'"
                If PBS.UpdateD(sqlUpdate, dbLocation, "") = -1 Then Throw New Exception("Order Delete:" & PBS.errorMessage)
            End If

            sqlUpdate = ""
            ' SOInv rows are matched where SuppCode equals the line's Reference, together with
            ' order number and part.
            sqlUpdate &= " Update SOInv set SOInv.Status='DEL' from SOInv inner Join Stktrans on SOInv.SuppCode = Stktrans.Reference"
            sqlUpdate &= " where Stktrans.id ='" & SqlText(dxID) & "' and SOInv.OrderNo=Stktrans.OrderNo and SOInv.Part=Stktrans.Part"
            If PBS.UpdateD(sqlUpdate, dbLocation, "") = -1 Then Throw New Exception("Order Delete:" & PBS.errorMessage)

            sqlUpdate = ""
            sqlUpdate = sqlUpdate & " Delete Stktrans where ID = '" & SqlText(dxID) & "'"
            If PBS.UpdateD(sqlUpdate, dbLocation, "") = -1 Then Throw New Exception("Order Delete:" & PBS.errorMessage)

            sqlUpdate = ""
            sqlUpdate = sqlUpdate & " Delete Pbstrans where ID = '" & SqlText(dxID) & "'"
            If PBS.UpdateD(sqlUpdate, dbLocation, "") = -1 Then Throw New Exception("Order Delete:" & PBS.errorMessage)

            Status = "Finalising Update ..."
            ' The counter is always incremented and read back, replacing any preset PostingUID.
            PBS.UpdateD("Update BusInfo set LastPostingUID=LastPostingUID + 1", dbLocation, "")
            _PostingUID = Val(PBS.getD("Select LastPostingUID from BusInfo", dbLocation, "").Tables(0).Rows(0).Item("LastPostingUID") & "")

            If DBBeginTrans = True Then
                PBS.UpdateD("COMMIT TRAN T1", dbLocation, "")
                DBBeginTrans = 0
            End If
            Status = "Completed..."

        Catch ex As Exception
            PBS.LogError(Me.GetType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod.Name, ex.Message)
            ' Rolls back only if BEGIN TRAN was issued; an error before that point has changed
            ' nothing.
            If DBBeginTrans = True Then
                PBS.UpdateD("ROLLBACK TRAN T1", dbLocation, "")
            End If
            Status = "!" & ex.Message
        End Try

    End Sub

    ''' <summary>
    ''' Opens PBS.Mdb and PBO.Mdb in dbLocation shared and writable with the password from PBS, then
    ''' opens the table recordsets kept in fields. Indexes are set because Seek works only on a
    ''' table recordset with a current index, and each Seek passes values in that index's key order.
    ''' Info, PBSInfo and BusInfo are moved to their first row, which is the row later read or
    ''' edited.
    ''' </summary>
    Private Sub OpenRecordsets()
        Pbsdb = DBEngine.OpenDatabase(dbLocation & "\PBS.Mdb", False, False, ";pwd=" & PBS.dbPwd)
        Pbodb = DBEngine.OpenDatabase(dbLocation & "\PBO.Mdb", False, False, ";pwd=" & PBS.dbPwd)

        Infoset = Pbsdb.OpenRecordset("Info")
        Pbsinfoset = Pbsdb.OpenRecordset("PBSInfo")
        Businfoset = Pbsdb.OpenRecordset("BusInfo")
        Suppset = Pbsdb.OpenRecordset("Supplier")
        Prodset = Pbsdb.OpenRecordset("Product")
        Altset = Pbsdb.OpenRecordset("ProdAlt")
        ProdCsgnSet = Pbsdb.OpenRecordset("ProdCsgn")
        SOInvSet = Pbsdb.OpenRecordset("SOInv")

        PboSet = Pbodb.OpenRecordset("PbsTrans")
        StkOrderSet = Pbodb.OpenRecordset("StkTrans")

        csgnareaset = Pbsdb.OpenRecordset("CsgnArea")
        csgnareaset.Index = "Area"

        StkOrderSet.Index = "UID"
        PboSet.Index = "ID"
        SOInvSet.Index = "SOPart"
        Prodset.Index = "Part"
        Suppset.Index = "SuppCode"
        ProdCsgnSet.Index = "Part"
        Altset.Index = "ProdSupp"

        Infoset.MoveFirst()
        Pbsinfoset.MoveFirst()
        Businfoset.MoveFirst()

    End Sub

    ''' <summary>
    ''' Closes every recordset and then both databases. If any close throws, the remaining
    ''' recordsets are left, both databases are closed with errors ignored, and False is returned
    ''' with the message in PBS.errorMessage.
    ''' </summary>
    Private Function CloseRecordsets() As Boolean
        Try
            Infoset.Close()
            Pbsinfoset.Close()
            Businfoset.Close()
            Suppset.Close()
            Prodset.Close()
            Altset.Close()
            ProdCsgnSet.Close()
            SOInvSet.Close()
            PboSet.Close()
            StkOrderSet.Close()
            csgnareaset.Close()

            Pbsdb.Close()
            Pbodb.Close()

            Return True
        Catch ex As Exception
            PBS.LogError(Me.GetType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod.Name, ex.Message)
            PBS.errorMessage = ex.Message
            closeDB(Pbsdb)
            closeDB(Pbodb)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' When the ReplaceToDate option in pbsO is a date, it stamps the current Supplier record with
    ''' Info's InvoiceNo and that date as dd/MMM/yyyy text. It needs the recordsets open and Suppset
    ''' already positioned, and returns False with PBS.errorMessage set on failure.
    ''' </summary>
    Public Function SupplierUpdateDAO() As Boolean
        Try
            Dim d As Date

            If IsDate(Trim(PBS.getO(pbsO, 1, "ReplaceToDate"))) Then
                d = Trim(PBS.getO(pbsO, 1, "ReplaceToDate"))
                If EditRec(Suppset) = False Then Throw New Exception("Error StkUpdate " & PBS.errorMessage)
                Suppset.Fields("LastROInvoice").Value = Val(Infoset.Fields("InvoiceNo").Value & "")
                Suppset.Fields("LastRODate").Value = d.ToString("dd/MMM/yyyy")
                If UpdateRec(Suppset) = False Then Throw New Exception("Error StkUpdate " & PBS.errorMessage)
            End If
            Return True

        Catch ex As Exception
            PBS.LogError(Me.GetType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod.Name, ex.Message)
            PBS.errorMessage = ex.Message
            Return False
        End Try

    End Function



    ''' <summary>
    ''' Saves the pending edit, retrying on any error. It makes one first try plus up to four
    ''' retries, because each caught error with i from 0 to 3 allows another. Each retry follows
    ''' Delay and DBEngine.Idle, which lets the engine finish pending work such as releasing locks.
    ''' It returns True or False, and PBS.errorMessage, cleared at the start, holds the last error.
    ''' </summary>
    Private Function UpdateRec(ByRef tbl As Microsoft.Office.Interop.Access.Dao.Recordset)
        Dim ex As Exception
        Dim i As Integer
        i = 0
        PBS.errorMessage = ""
Recta:
        Try
            tbl.Update()
            UpdateRec = True
        Catch ex
            If (i <= 3) Then
                Delay()
                DBEngine.Idle()
                i = i + 1
                GoTo Recta
            Else
                PBS.errorMessage = ex.Message
                UpdateRec = False
            End If
        End Try
        Exit Function
    End Function

    ''' <summary>
    ''' Same five-attempt retry as UpdateRec, applied to AddNew; the new record still needs
    ''' UpdateRec to be saved.
    ''' </summary>
    Private Function AddNewRec(ByRef tbl As Microsoft.Office.Interop.Access.Dao.Recordset)
        Dim ex As Exception
        Dim i As Integer
        i = 0
        PBS.errorMessage = ""
Recta:
        Try
            tbl.AddNew()
            AddNewRec = True
        Catch ex
            If (i <= 3) Then
                Delay()
                DBEngine.Idle()
                i = i + 1
                GoTo Recta
            Else
                PBS.errorMessage = ex.Message
                AddNewRec = False
            End If
        End Try
        Exit Function
    End Function

    ''' <summary>
    ''' Same five-attempt retry for Edit; True means the current record is ready for field changes
    ''' and a later UpdateRec.
    ''' </summary>
    Private Function EditRec(ByRef tbl As Microsoft.Office.Interop.Access.Dao.Recordset)
        Dim ex As Exception
        Dim i As Integer
        i = 0
        PBS.errorMessage = ""
Rectc:
        Try
            tbl.Edit()
            EditRec = True
        Catch ex
            If (i <= 3) Then
                Delay()
                DBEngine.Idle()
                i = i + 1
                GoTo Rectc
            Else
                PBS.errorMessage = ex.Message
                EditRec = False
            End If
        End Try
        Exit Function
    End Function

    ''' <summary>
    ''' Same five-attempt retry for Delete; the recordset stays on the deleted row until the caller
    ''' moves.
    ''' </summary>
    Private Function DeleteRec(ByRef tbl As Microsoft.Office.Interop.Access.Dao.Recordset)
        Dim ex As Exception
        Dim i As Integer
        i = 0
        PBS.errorMessage = ""
Rectd:
        Try
            tbl.Delete()
            DeleteRec = True
        Catch ex
            If (i <= 3) Then
                Delay()
                DBEngine.Idle()
                i = i + 1
                GoTo Rectd
            Else
                PBS.errorMessage = ex.Message
                DeleteRec = False
            End If
        End Try
        Exit Function
    End Function

    ''' <summary>
    ''' Pauses a little over a second between retries, mostly through wait.
    ''' </summary>
    Private Sub Delay()
        Dim st As Integer

        wait(1)
        st = CInt(Now().TimeOfDay.TotalSeconds)
        While st = Now().TimeOfDay.TotalSeconds
        End While
    End Sub
    ''' <summary>
    ''' Both loop bounds are inclusive, so the body runs seconds × 10 + 1 times: wait(1) sleeps 11 ×
    ''' 100 ms.
    ''' </summary>
    Private Sub wait(ByVal seconds As Integer)
        For i As Integer = 0 To seconds * 10
            System.Threading.Thread.Sleep(100)
        Next
    End Sub

    ''' <summary>
    ''' Closes a recordset, ignoring any error, and always reports True, for cleanup where it may
    ''' already be closed.
    ''' </summary>
    Private Function closeRS(ByVal rs As Microsoft.Office.Interop.Access.Dao.Recordset) As Boolean
        Try
            rs.Close()
        Catch ex As Exception
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Closes a database, ignoring any error, and always reports True, used after a failed
    ''' CloseRecordsets.
    ''' </summary>
    Private Function closeDB(ByVal db As Microsoft.Office.Interop.Access.Dao.Database) As Boolean
        Try
            db.Close()
        Catch ex As Exception
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Copies a DAO recordset into a DataTable with one typed column per field, so rows can be
    ''' sorted and searched in memory. Field types not listed below keep the String type.
    ''' </summary>
    Friend Function CreateDataTableFromRecordset(ByVal rs As Microsoft.Office.Interop.Access.Dao.Recordset, ByVal tblName As String) As System.Data.DataTable
        Dim sw As Stopwatch = New Stopwatch
        Dim newTable As New System.Data.DataTable(tblName)
        sw.Start()
        With rs
            For Each col In .Fields
                Dim FieldType As Int32 = col.Type
                Dim FieldName As String = col.Name
                Dim column As New System.Data.DataColumn(FieldName)
                column.DataType = System.Type.GetType("System.String")
                Select Case FieldType
                    Case 10 'dbText
                        column.DataType = System.Type.GetType("System.String")
                    Case 8 'dbDate
                        column.DataType = System.Type.GetType("System.DateTime")
                    Case 4, 5, 6, 7 'DbLong,dbcurrency,dbsingle,dbdouble
                        column.DataType = System.Type.GetType("System.Double")
                    ' 1 is dbBoolean.
                    Case 1
                        column.DataType = System.Type.GetType("System.Boolean")
                End Select
                column.ColumnName = FieldName
                newTable.Columns.Add(column)
            Next
        End With
        With rs
            If .RecordCount > 0 Then
                ' MoveLast makes RecordCount the full row count, since DAO counts only visited
                ' rows until then; MoveFirst rewinds for GetRows.
                .MoveLast(0)
                .MoveFirst()

                Dim i As Int32, j As Int32
                Dim ptData = New Object
                Dim rows As Int32 = 0, cols As Int32 = 0
                rows = .RecordCount
                cols = .Fields.Count
                If rows > 0 Then
                    .MoveFirst()
                    ' GetRows returns a 2-D array indexed by field first and row second, hence
                    ' ptData(j, i): 3 rows of 6 fields end at ptData(5, 2).
                    ptData = .GetRows(rows)
                    For i = 0 To rows - 1
                        Dim rw As System.Data.DataRow = newTable.NewRow()
                        For j = 0 To cols - 1
                            rw(j) = ptData(j, i)
                        Next
                        newTable.Rows.Add(rw)
                    Next
                End If
            End If
        End With
        sw.Stop()
        Return newTable
    End Function

End Class
