' Applies one stocktake batch, passed in as an encoded string, to the stock tables in two Access
' databases through DAO, inside a single engine transaction. ProcessTransaction decodes the string
' into the header rows (pbsO) and line rows (stkO), then calls u. u opens every recordset, checks
' the posting date, and runs either a quantity update or a cost revaluation. It then bumps the
' posting counter, commits or rolls back, and may hand the batch to UpdateGL. Results go out
' through Status and its StatusChanged event, where a leading "!" marks a failure. The Edit,
' AddNew, Update and Delete wrappers retry on errors and share the errorMessage variable with
' their callers.
Imports DAO = Microsoft.Office.Interop.Access.Dao

Friend Class UpdateStocktake

    ''' <summary>
    ''' Raised only when Status changes to a different value, so setting the same message twice
    ''' notifies listeners once.
    ''' </summary>
    Public Event StatusChanged(ByVal value As String)
    ''' <summary>
    ''' Created when the object is built, before the constructor body runs, so
    ''' SetACERegistryOverrideOptions can set engine options before any database is opened.
    ''' </summary>
    Private DBEngine As New DAO.DBEngine

    Private _dbLocation As String
    Public Property dbLocation() As String
        Get
            Return _dbLocation
        End Get
        Set(ByVal value As String)
            _dbLocation = value
        End Set
    End Property
    Private _dxTransaction As String
    Public Property dxTransaction() As String
        Get
            Return _dxTransaction
        End Get
        Set(ByVal value As String)
            _dxTransaction = value
        End Set
    End Property
    Private _Status As String
    Public Property Status() As String
        Get
            Return _Status
        End Get
        Set(ByVal value As String)
            ' Compared before assignment, so the event carries the new value while the old one is
            ' still stored.
            If value <> _Status Then RaiseEvent StatusChanged(value)
            _Status = value
        End Set
    End Property
    Private _TransactionID As String
    Public Property TransactionID() As String
        Get
            Return _TransactionID
        End Get
        Set(ByVal value As String)
            _TransactionID = value
        End Set
    End Property
    ''' <summary>
    ''' When zero, u takes the next number from BusInfo.LastPostingUID and checks the menu date.
    ''' When non-zero, the date check is skipped and the value can only raise the stored counter.
    ''' </summary>
    Private _PostingUID As Double
    Public Property PostingUID() As Double
        Get
            Return _PostingUID
        End Get
        Set(ByVal value As Double)
            _PostingUID = value
        End Set
    End Property

    ''' <summary>
    ''' Defaults to True. Setting it False stops per-location (ProdLcn) quantities from being
    ''' changed even when BusInfo.SyncLocationQty is on.
    ''' </summary>
    Private _UpdateLocations As Boolean = True
    Public Property UpdateLocations() As Boolean
        Get
            Return _UpdateLocations
        End Get
        Set(ByVal value As Boolean)
            _UpdateLocations = value
        End Set
    End Property
    ''' <summary>
    ''' pbsO holds header rows, read through getO at row 1. stkO holds one row per counted part,
    ''' read from index 1 upward, so element 0 is never treated as a part.
    ''' </summary>
    Dim pbsO() As String
    Dim stkO() As String

    Dim DueDateDT As Date
    Dim PbsDateDT As Date
    Dim CustomerDisc As String
    Dim CRefPrice As Double
    Dim PrimaryGSTRate As Single
    Dim CustomerEmail As String = ""
    Dim dbOpen As Boolean = False

    Dim Pbsdb As DAO.Database
    Dim Pbodb As DAO.Database
    Dim Infoset As DAO.Recordset
    Dim Pbsinfoset As DAO.Recordset
    Dim Businfoset As DAO.Recordset
    Dim ProdSet, CsgnSet, StkSet, csgnareaset As DAO.Recordset
    ''' <summary>
    ''' Acts as a flag: -1 once BeginTrans has run and 0 otherwise, so the error handler in u rolls
    ''' back only a transaction that is actually open.
    ''' </summary>
    Dim DBBeginTrans As Integer

    Dim Mth As Integer, Yr As Integer
    Dim PbsDate As String
    Dim CsgnWH, CsgnArea As String
    Dim CsgnList, PBSUser As String
    Dim CsgnYN As Boolean
    Dim recBatchNo, InvoiceNo As Double
    Dim PostingID As String
    Dim Activated999 As Boolean = False
    Dim trn999DB As String = ""

    Sub New()
        ' Engine options are applied only when DBVersion12.ini is present and DBNoSettings.ini is
        ' absent in the application folder.
        If (System.IO.File.Exists(System.AppDomain.CurrentDomain.BaseDirectory & "DBVersion12.ini") And _
            Not System.IO.File.Exists(System.AppDomain.CurrentDomain.BaseDirectory & "DBNoSettings.ini") = True) Then
            SetACERegistryOverrideOptions()
        End If
    End Sub
    ''' <summary>
    ''' Sets engine options from built-in defaults, optionally overridden by the first line of
    ''' DBSettings.ini. Any error is logged and swallowed, so the engine keeps its own defaults and
    ''' construction still succeeds.
    ''' </summary>
    Private Sub SetACERegistryOverrideOptions()
        Try
            Const DBOptionExclusiveAsyncDelay As Integer = 60
            Const DBOptionSharedAsyncDelay As Integer = 61
            Const DBOptionFlushTransactionTimeout As Integer = 66
            Const DBOptionUserCommitSync As Integer = 58
            Const DBOptionImplicitCommitSync As Integer = 59
            Const DBOptionLockRetry As Integer = 57
            Const DBOptionPageTimeout As Integer = 6
            Const DBOptionMaxLocksPerFile As Integer = 62
            Const DBOptionLockDelay As Integer = 63
            Const DBOptionRecycleLVs As Integer = 65
            Const DBOptionMaxBufferSize As Integer = 8

            Dim ImplicitSync As String
            Dim MaxBuffer As String
            Dim MaxLocks As String

            MaxBuffer = "4096"
            MaxLocks = ""
            ImplicitSync = "yes"

            If System.IO.File.Exists(System.AppDomain.CurrentDomain.BaseDirectory & "DBSettings.ini") = True Then
                Dim DBSettings As String = ""
                Using Rsy As New System.IO.FileStream(System.AppDomain.CurrentDomain.BaseDirectory & "DBSettings.ini", System.IO.FileMode.Open, System.IO.FileAccess.Read, System.IO.FileShare.Read)
                    Using R As New System.IO.StreamReader(Rsy)

                        DBSettings = R.ReadLine
                        R.Close()
                    End Using
                End Using

                ' Only the first line of the file is read. It is a comma-separated list of
                ' key:value pairs, for example "dbmaxbuffersize:8192,dbmaxlocksperfile:20000".
                If DBSettings > "" Then
                    For Each DBS As String In DBSettings.Split(",")
                        ' Keys are lowercased but not trimmed, so a space after a comma stops that
                        ' key matching. Values are trimmed. Entries without a colon are ignored.
                        If DBS.Split(":").Length >= 2 Then
                            If LCase(DBS.Split(":")(0)) = "dbmaxbuffersize" Then
                                MaxBuffer = Trim(DBS.Split(":")(1))
                            End If
                            If LCase(DBS.Split(":")(0)) = "dbmaxlocksperfile" Then
                                MaxLocks = Trim(DBS.Split(":")(1))
                            End If
                            If LCase(DBS.Split(":")(0)) = "dbimplicitcommitsync" Then
                                ImplicitSync = Trim(DBS.Split(":")(1))
                            End If
                        End If
                    Next
                End If
            End If

            ' Applied only for exactly "yes" or "no" in lower case. Any other value leaves the
            ' engine setting untouched.
            If ImplicitSync = "yes" Or ImplicitSync = "no" Then DBEngine.SetOption(DBOptionImplicitCommitSync, ImplicitSync)
            ' Val turns a non-numeric value into 0, and that 0 is still passed to the engine.
            If MaxBuffer > "" Then DBEngine.SetOption(DBOptionMaxBufferSize, Val(MaxBuffer))
            ' Only values above 9500 are applied. The default empty string gives Val 0, so by
            ' default this option is not set.
            If Val(MaxLocks) > 9500 Then DBEngine.SetOption(DBOptionMaxLocksPerFile, Val(MaxLocks))

        Catch ex As Exception
            LogError(Me.GetType().Name & " : " & System.Reflection.MethodBase.GetCurrentMethod.Name, ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Entry point. Set dbLocation and dxTransaction first, and PostingUID when needed. The outcome
    ''' is reported through Status, not through a return value or exception.
    ''' </summary>
    Public Sub ProcessTransaction()
        Dim c() As String
        Dim MyWorkingDirectory As String = ""

        Try

            Dim ln As String

            ln = dxTransaction

            ' set the current directory to the ZenvaTo Business directory
            MyWorkingDirectory = CurDir()
            ' The process working directory is switched to the database folder for the run and
            ' restored in Finally. When the path starts with a drive letter, the drive is switched
            ' too.
            ChDir(dbLocation)
            If Mid(dbLocation, 2, 1) = ":" Then
                ChDrive(Mid(dbLocation, 1, 1))
            End If

            If ln > "" Then
                ' Marker sequences in the incoming text are turned into the separators that the
                ' later Split calls expect, with "^" standing for "&".
                ln = ln.Replace("^", "&")
                ln = ln.Replace("~~", splitTables)
                ln = ln.Replace("~_", splitColumns)
                ln = ln.Replace("~|", splitRows)

                ' c(0) becomes the header rows and c(1) the stock rows. Text with no table
                ' separator makes c(1) throw, and that error ends up in Status with a "!" prefix.
                c = ln.Split(splitTables)
                pbsO = c(0).Split(splitRows)
                stkO = c(1).Split(splitRows)

                ' sets the global variable array PBSO

                u()
            Else
                ' An empty transaction string is not treated as an error: no databases are opened
                ' and no "!" is added.
                Status = "Empty dxTransaction ..."
            End If

        Catch ex As Exception
            LogError(Me.GetType().Name & " : " & System.Reflection.MethodBase.GetCurrentMethod.Name, ex.Message)
            Status = "!" & ex.Message
        Finally
            ' set the working directory back to the original directory
            If MyWorkingDirectory > "" Then
                If Mid(MyWorkingDirectory, 2, 1) = ":" Then
                    ChDrive(Mid(MyWorkingDirectory, 1, 1))
                End If
                ChDir(MyWorkingDirectory)
            End If
        End Try

    End Sub
    ''' <summary>
    ''' Runs the whole posting. It opens recordsets, checks dates, updates stock and BusInfo inside
    ''' one DBEngine transaction, commits, closes everything and optionally posts to GL. Any failure
    ''' rolls back the open transaction and sets Status to "!" plus the message.
    ''' </summary>
    Private Sub u()

        Try
            Dim ML As Boolean
            ' Reset before anything can throw, so a failure in OpenRecordsets does not trigger a
            ' rollback of a transaction that never started.
            DBBeginTrans = 0
            OpenRecordsets()

            CsgnWH = Trim(Infoset.Fields("CsgnWH").Value & "")
            PbsDate = Infoset.Fields("PbsDate").Value
            CsgnYN = Infoset.Fields("CsgnYn").Value & ""

            PrimaryGSTRate = Val(Pbsinfoset.Fields("TaxRateG").Value & "")

            PbsDateDT = Infoset.Fields("PbsDate").Value
            DueDateDT = Infoset.Fields("PbsDate").Value

            ' Runs only for new postings where both dates parse. For example, a server PbsDate of
            ' 30/Jun and a menu PbsDate of 01/Jul abort the run before any write.
            If _PostingUID = 0 And IsDate(getO(pbsO, 1, "PbsDate")) And IsDate(PbsDateDT) Then
                If PbsDateDT <> getO(pbsO, 1, "PbsDate") Then
                    Throw New Exception("Server Date: " & PbsDateDT.ToString("dd/MMM/yyyy") & " is different to the Menu Date: " & CDate(getO(pbsO, 1, "PbsDate")).ToString("dd/MMM/yyyy"))
                End If
            End If


            ' Everything from here to CommitTrans, including the batch counter increment in
            ' NextBatchNo, is undone together if any step throws.
            DBEngine.BeginTrans()
            DBBeginTrans = -1

            Status = "Updating Stocktake..."

            ' errorMessage still holds the text set by the failing helper inside StocktakeUpdate,
            ' so the thrown message carries the underlying cause.
            If Not StocktakeUpdate() Then Throw New Exception("Error-Stocktake Update " & errorMessage)

            If EditRec(Businfoset) = False Then Throw New Exception("Error EditRec BusInfo - " & errorMessage)
            ' Example: with LastPostingUID 41 and PostingUID 0, the counter becomes 42 and
            ' PostingUID takes 42. With PostingUID 50 the counter is raised to 50. With PostingUID
            ' 30 it stays 41.
            If _PostingUID = 0 Then
                Businfoset.Fields("LastPostingUID").Value = Val(Businfoset.Fields("LastPostingUID").Value & "") + 1
                _PostingUID = Businfoset.Fields("LastPostingUID").Value
            Else
                If _PostingUID > Val(Businfoset.Fields("LastPostingUID").Value & "") Then Businfoset.Fields("LastPostingUID").Value = _PostingUID
            End If
            If UpdateRec(Businfoset) = False Then Throw New Exception("Error UpdateRec BusInfo - " & errorMessage)

            Status = "Finalising Update ..."
            DBBeginTrans = 0
            ' The flag is cleared before CommitTrans, so a failure during the commit is not
            ' followed by a rollback.
            DBEngine.CommitTrans()

            ML = False
            Dim GLRS As DAO.Recordset
            ' Read after the commit, outside the transaction. An empty GLInfo table leaves ML
            ' False and skips the GL post.
            GLRS = Pbsdb.OpenRecordset("Select GLDirectUpdate from GLInfo")
            If GLRS.RecordCount > 0 Then
                GLRS.MoveFirst()
                ML = GLRS.Fields("GLDirectUpdate").Value
            End If
            GLRS.Close()

            ' Both databases are closed before UpdateGL runs, and UpdateGL is given only the
            ' folder path.
            If Not CloseRecordsets() Then Throw New Exception("Error-Closing Recordsets " & errorMessage)

            If ML = True Then
                ' call the multi locations update
                Dim M As UpdateGL = New UpdateGL
                M.dbLocation = dbLocation
                ' _TransactionID was set to the batch number of the last stock transaction
                ' written, so GL posting is keyed as "ST" plus that batch number.
                Dim Er As String = M.GLPost(dbLocation, "ST" & _TransactionID, 0, False)
                ' A GL failure does not undo the committed stock update. It is only appended to
                ' the completion message.
                If Mid(Er, 1, 1) = "!" Then
                    Status = "Completed:" & Er
                Else
                    Status = "Completed..."
                End If
            Else
                Status = "Completed..."
            End If

        Catch ex As Exception
            LogError(Me.GetType().Name & " : " & System.Reflection.MethodBase.GetCurrentMethod.Name, ex.Message & " : " & _dxTransaction)
            ' Rollback happens before CloseRecordsets, so no uncommitted edits are pending when
            ' the databases close.
            If DBBeginTrans = -1 Then DBEngine.Rollback()
            CloseRecordsets()
            Status = "!" & ex.Message
        End Try

    End Sub

    ''' <summary>
    ''' Opens PBS.Mdb and PBO.Mdb with the shared password and the table-type recordsets that the
    ''' update needs. It sets the indexes that Seek depends on and moves the single-row settings
    ''' tables to their first record.
    ''' </summary>
    Private Sub OpenRecordsets()

        Pbsdb = DBEngine.OpenDatabase(dbLocation & "\PBS.Mdb", False, False, ";pwd=" & dbPwd)
        Pbodb = DBEngine.OpenDatabase(dbLocation & "\PBO.Mdb", False, False, ";pwd=" & dbPwd)


        Infoset = Pbsdb.OpenRecordset("Info")
        Pbsinfoset = Pbsdb.OpenRecordset("PBSInfo")
        Businfoset = Pbsdb.OpenRecordset("BusInfo")
        ' Read from BusInfo's current record right after opening, before the MoveFirst calls
        ' below.
        Activated999 = Businfoset.Fields("Activated999").Value
        If Activated999 = True Then
            trn999DB = "PBO.MDB"
        Else
            trn999DB = "PBS.MDB"
        End If


        ' Activated999 decides which database receives the Stktrans rows. Every other table always
        ' comes from PBS.Mdb.
        If Activated999 = False Then
            StkSet = Pbsdb.OpenRecordset("Stktrans")
        Else
            StkSet = Pbodb.OpenRecordset("Stktrans")
        End If

        ProdSet = Pbsdb.OpenRecordset("Product")
        CsgnSet = Pbsdb.OpenRecordset("ProdCsgn")
        csgnareaset = Pbsdb.OpenRecordset("CsgnArea")

        ' Seek on a table-type recordset needs an Index. CsgnSet is later sought with two keys
        ' (part and area), and ProdLcn with three.
        ProdSet.Index = "Part"
        CsgnSet.Index = "Part"
        csgnareaset.Index = "Area"

        Infoset.MoveFirst()
        Pbsinfoset.MoveFirst()
        Businfoset.MoveFirst()

    End Sub
    ''' <summary>
    ''' Closes every recordset before the databases, skipping any that were never opened. The first
    ''' exception stops the remaining closes, and the function returns False with errorMessage set.
    ''' </summary>
    Private Function CloseRecordsets() As Boolean

        Try

            If Infoset IsNot Nothing Then Infoset.Close()
            If Pbsinfoset IsNot Nothing Then Pbsinfoset.Close()
            If Businfoset IsNot Nothing Then Businfoset.Close()
            If ProdSet IsNot Nothing Then ProdSet.Close()
            If CsgnSet IsNot Nothing Then CsgnSet.Close()
            If StkSet IsNot Nothing Then StkSet.Close()
            If csgnareaset IsNot Nothing Then csgnareaset.Close()

            If Pbsdb IsNot Nothing Then Pbsdb.Close()
            If Pbodb IsNot Nothing Then Pbodb.Close()

            CloseRecordsets = True
        Catch ex As Exception
            LogError(Me.GetType().Name & " : " & System.Reflection.MethodBase.GetCurrentMethod.Name, ex.Message)
            errorMessage = ex.Message
            CloseRecordsets = False
        End Try

    End Function
    ''' <summary>
    ''' Applies counted quantities from stkO to Product or ProdCsgn, adjusts location quantities,
    ''' and writes one "ST" Stktrans row per matched part. Returns False with errorMessage set on
    ''' any failure, so u can roll back.
    ''' </summary>
    Private Function StocktakeUpdate() As Boolean
        Dim PartQty As Double
        Dim Pt As String, Comment, Stat, GLC As String
        Dim CommitmentQty, WHQty As Double

        Try

            ' A header Status of "$" means a cost revaluation rather than a quantity count.
            ' Otherwise "T" adds the counted quantities to stock and any other status replaces
            ' them.
            If getO(pbsO, 1, "Status") = "$" Then
                Return StocktakeValuationUpdate()
            End If

            Comment = getO(pbsO, 1, "Comment")
            Stat = getO(pbsO, 1, "Status")
            GLC = getO(pbsO, 1, "GLCode")
            Pt = ""
            WHQty = 0
            PartQty = 0
            CommitmentQty = 0

            CsgnArea = getO(pbsO, 1, "CsgnArea")
            PBSUser = getO(pbsO, 1, "PbsUser")
            ' -1 makes NextBatchNo store the incremented counter, so every row in this run shares
            ' one batch number.
            recBatchNo = NextBatchNo(-1)

            PbsDateDT = Infoset.Fields("PBSDate").Value
            DueDateDT = Infoset.Fields("PBSDate").Value

            ' Blank part codes and parts not found in Product are skipped without error.
            For ctr As Integer = 1 To stkO.Length() - 1
                Pt = Trim(getO(stkO, ctr, "Part"))
                WHQty = Val(getO(stkO, ctr, "Qty"))
                If Pt > "" Then
                    ProdSet.Seek("=", Pt)
                    If Not ProdSet.NoMatch Then
                        If EditRec(ProdSet) = False Then Throw New Exception("Error StkUpdate " & errorMessage)

                        ' Consignment mode, when an area is given and Info.CsgnYn is on. The count
                        ' applies to the part's row for that area, and a missing row is created
                        ' starting from zero.
                        If CsgnArea > "" And CsgnYN = True Then
                            CsgnSet.Seek("=", Pt, CsgnArea)
                            If Not CsgnSet.NoMatch Then
                                If EditRec(CsgnSet) = False Then Throw New Exception("Error StkUpdate " & errorMessage)
                                PartQty = Val(CsgnSet.Fields("InStkQty").Value & "") 'current
                            Else
                                If AddNewRec(CsgnSet) = False Then Throw New Exception("Error StkUpdate " & errorMessage)
                                CsgnSet.Fields("Area").Value = CsgnArea
                                CsgnSet.Fields("Part").Value = Pt
                                PartQty = 0
                            End If
                            ' Example: area stock 12 and a count of 15. Under "T" the result is
                            ' 27. Otherwise it is 15, and PartQty keeps the old 12 for the
                            ' difference recorded later.
                            If Stat = "T" Then
                                CsgnSet.Fields("Instkqty").Value = Val(CsgnSet.Fields("Instkqty").Value & "") + WHQty
                            Else
                                CsgnSet.Fields("Instkqty").Value = WHQty
                            End If
                            ' Area value is the new area quantity times the product's average
                            ' cost. Blank fields count as 0 through Val.
                            CsgnSet.Fields("InStkVal").Value = Val(CsgnSet.Fields("Instkqty").Value & "") * Val(ProdSet.Fields("AveCost").Value & "")

                            CommitmentQty = Val(CsgnSet.Fields("Instkqty").Value & "")

                            CsgnSet.Fields("STUpdated").Value = DueDateDT

                            ' A blank location is set to "TBA" first, so updateLcnDAO has a
                            ' location to post to instead of returning early.
                            If Businfoset.Fields("SyncLocationQty").Value = True And _UpdateLocations = True Then
                                If Trim(CsgnSet.Fields("Location").Value & "") = "" Then CsgnSet.Fields("Location").Value = "TBA"
                                If Trim(ProdSet.Fields("Location").Value & "") = "" Then ProdSet.Fields("Location").Value = "TBA"

                                ' updateLcnDAO adds its qty argument to the location, so a
                                ' movement is passed: the counted amount under "T", otherwise the
                                ' change (15 - 12 = 3 in the example above).
                                If Stat = "T" Then
                                    'only the new location quantity to be shown
                                    If updateLcnDAO(Pt, CsgnArea, Trim(CsgnSet.Fields("Location").Value & ""), WHQty) = False Then Throw New Exception("Error StkUpdate " & errorMessage)
                                Else
                                    'onlt the new location quantity to be shown
                                    If updateLcnDAO(Pt, CsgnArea, Trim(CsgnSet.Fields("Location").Value & ""), WHQty - PartQty) = False Then Throw New Exception("Error StkUpdate " & errorMessage)
                                End If

                            End If
                            If UpdateRec(CsgnSet) = False Then Throw New Exception("Error StkUpdate " & errorMessage)

                            ' Called after CsgnSet is saved, because getInStkQtyDAO moves CsgnSet
                            ' while summing every counted area for the part. The product total
                            ' then becomes that sum.
                            ProdSet.Fields("InStkQty").Value = getInStkQtyDAO(Pt, "ALL", CsgnYN)

                        Else

                            ' Non-consignment path: the count applies directly to
                            ' Product.InStkQty, with the same "T" add or replace rule and the old
                            ' quantity kept in PartQty.
                            PartQty = Val(ProdSet.Fields("InStkQty").Value & "") 'current
                            If Stat = "T" Then
                                ProdSet.Fields("Instkqty").Value = Val(ProdSet.Fields("Instkqty").Value & "") + WHQty
                            Else
                                ProdSet.Fields("Instkqty").Value = WHQty
                            End If

                            If Businfoset.Fields("SyncLocationQty").Value = True And _UpdateLocations = True Then
                                If Trim(ProdSet.Fields("Location").Value & "") = "" Then ProdSet.Fields("Location").Value = "TBA"
                                If Stat = "T" Then
                                    'only the new location quantity to be shown
                                    If updateLcnDAO(Pt, "", Trim(ProdSet.Fields("Location").Value & ""), WHQty) = False Then Throw New Exception("Error StkUpdate " & errorMessage)
                                Else
                                    'onlt the new location quantity to be shown
                                    If updateLcnDAO(Pt, "", Trim(ProdSet.Fields("Location").Value & ""), WHQty - PartQty) = False Then Throw New Exception("Error StkUpdate " & errorMessage)
                                End If
                            End If

                        End If

                        ' Product value is recomputed from whichever quantity was just set, at the
                        ' unchanged average cost.
                        ProdSet.Fields("InstkVal").Value = Val(ProdSet.Fields("Instkqty").Value & "") * Val(ProdSet.Fields("AveCost").Value & "")

                        ' These product fields receive a dd/MMM/yyyy string, while
                        ' ProdCsgn.STUpdated and Stktrans.DueDate receive the Date value.
                        ProdSet.Fields("STUpdated").Value = DueDateDT.ToString("dd/MMM/yyyy")
                        ProdSet.Fields("LastModified").Value = DueDateDT.ToString("dd/MMM/yyyy")
                        ProdSet.Fields("BatchNo").Value = recBatchNo

                        If Pbsinfoset.Fields("ActivePartsOnly").Value = True Then ProdSet.Fields("Active").Value = True

                        If UpdateRec(ProdSet) = False Then Throw New Exception("Error StkUpdate " & errorMessage)

                        ' create a new stock transaction
                        If AddNewRec(StkSet) = False Then Throw New Exception("Error StkUpdate " & errorMessage)
                        ' The row ID is "ST" followed by the UID value read right after AddNew.
                        StkSet.Fields("ID").Value = "ST" & Trim(StkSet.Fields("UID").Value & "")
                        StkSet.Fields("Part").Value = ProdSet.Fields("Part").Value & ""
                        If Trim(ProdSet.Fields("Descr").Value & "") > "" Then StkSet.Fields("Desc").Value = Left(ProdSet.Fields("Descr").Value & "", StkSet.Fields("Desc").Size)

                        ' OrderNo records the area, cut to 10 characters, only in consignment
                        ' mode.
                        If CsgnArea > "" And CsgnYN = True Then
                            StkSet.Fields("OrderNo").Value = Left(CsgnArea, 10)
                        End If
                        StkSet.Fields("Reference").Value = "STOCKTAKE"

                        ' When GLSalesYN is on and GLCashBasis is off, the row is tagged
                        ' "STOCKTAKE+" and GLStatus "PBS" instead of plain "STOCKTAKE".
                        If Pbsinfoset.Fields("GLSalesYN").Value = True And Pbsinfoset.Fields("GLCashBasis").Value = False Then
                            StkSet.Fields("Reference").Value = "STOCKTAKE+"
                            StkSet.Fields("GLStatus").Value = "PBS"
                        End If

                        StkSet.Fields("BatchNo").Value = recBatchNo

                        StkSet.Fields("Price").Value = Val(ProdSet.Fields("AveCost").Value & "")
                        ' The movement is priced at average cost. Under "T" it is the counted
                        ' amount. Otherwise it is the difference, for example 15 - 12 = 3 units at
                        ' cost 2.50, giving Nett 7.50.
                        If Stat = "T" Then
                            StkSet.Fields("Supp").Value = WHQty
                            StkSet.Fields("Nett").Value = WHQty * Val(ProdSet.Fields("AveCost").Value & "")
                            StkSet.Fields("CommitVal").Value = WHQty * Val(ProdSet.Fields("AveCost").Value & "")
                            StkSet.Fields("CommitQty").Value = WHQty
                            StkSet.Fields("ShipDate").Value = PbsDateDT.ToString("dd/MMM/yyyy")
                        Else
                            StkSet.Fields("Supp").Value = WHQty - PartQty
                            StkSet.Fields("Nett").Value = (WHQty - PartQty) * Val(ProdSet.Fields("AveCost").Value & "")
                            StkSet.Fields("CommitVal").Value = (WHQty - PartQty) * Val(ProdSet.Fields("AveCost").Value & "")
                            StkSet.Fields("CommitQty").Value = WHQty - PartQty
                            StkSet.Fields("ShipDate").Value = PbsDateDT.ToString("dd/MMM/yyyy")
                        End If
                        StkSet.Fields("TrnType").Value = "ST"
                        StkSet.Fields("Source").Value = "v12"
                        StkSet.Fields("PartsLabour").Value = "P"
                        StkSet.Fields("DueDate").Value = DueDateDT

                        If Comment > "" Then StkSet.Fields("RefNote").Value = Left(Comment, StkSet.Fields("Refnote").Size)
                        StkSet.Fields("Instkqty").Value = Val(ProdSet.Fields("instkqty").Value & "")
                        ' CommitmentQty is the area quantity in consignment mode and stays 0
                        ' otherwise.
                        StkSet.Fields("WHqty").Value = CommitmentQty
                        If PBSUser > "" Then StkSet.Fields("UserID").Value = Mid(PBSUser, 1, StkSet.Fields("UserID").Size)
                        If GLC > "" Then StkSet.Fields("GLCode").Value = GLC
                        If CsgnArea > "" Then StkSet.Fields("FromArea").Value = CsgnArea
                        ' Every row carries the same recBatchNo, so this ends up holding the run's
                        ' batch number.
                        _TransactionID = StkSet.Fields("BatchNo").Value
                        If UpdateRec(StkSet) = False Then Throw New Exception("Error StkUpdate " & errorMessage)
                    End If
                End If
            Next

            Return True

        Catch ex As Exception
            LogError(Me.GetType().Name & " :  " & System.Reflection.MethodBase.GetCurrentMethod.Name, ex.Message)
            errorMessage = ex.Message
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Revaluation run. For each matched part it sets AveCost to the row's NewCost and rebuilds
    ''' InstkVal. It writes a pair of Stktrans rows: the quantity on hand reversed at the old cost,
    ''' then posted again at the new cost.
    ''' </summary>
    Private Function StocktakeValuationUpdate() As Boolean
        Dim PriorCost, NewCost As Double
        Dim PartQty As Double
        Dim Pt As String, Comment, Stat, GLC As String
        Dim du As String
        Dim CommitmentQty, WHQty As Double

        Try
            Comment = getO(pbsO, 1, "Comment")
            Stat = getO(pbsO, 1, "Status")
            GLC = getO(pbsO, 1, "GLCode")
            Pt = ""
            PartQty = 0
            NewCost = 0
            PriorCost = 0
            CommitmentQty = 0
            WHQty = 0
            du = ""

            CsgnArea = getO(pbsO, 1, "CsgnArea")
            PBSUser = getO(pbsO, 1, "PbsUser")
            ' As in StocktakeUpdate, the batch counter is incremented and stored once for the
            ' whole run.
            recBatchNo = NextBatchNo(-1)

            PbsDateDT = Infoset.Fields("PBSDate").Value
            DueDateDT = Infoset.Fields("PBSDate").Value

            For ctr As Integer = 1 To stkO.Length() - 1
                Pt = Trim(getO(stkO, ctr, "Part"))
                PartQty = 0
                ' A missing or non-numeric NewCost gives Val 0, which revalues the part at zero
                ' cost.
                NewCost = Val(getO(stkO, ctr, "NewCost"))
                If Pt > "" Then
                    ProdSet.Seek("=", Pt)
                    If Not ProdSet.NoMatch Then
                        ' Old cost and quantity are read before the edit so the reversing row can
                        ' use them.
                        PriorCost = Val(ProdSet.Fields("aveCost").Value & "")
                        PartQty = Val(ProdSet.Fields("InStkQty").Value & "") 'current
                        If EditRec(ProdSet) = False Then Throw New Exception("Error StkUpdate " & errorMessage)
                        ' update the cost for all the csgn parts for the one part
                        If WHQty = -1 Then
                            Dim cmd As String
                            Dim CrS As DAO.Recordset
                            cmd = "Select * from ProdCsgn where part = '" & Pt.Replace("'", "''") & "'"
                            CrS = Pbsdb.OpenRecordset(cmd)
                            If CrS.RecordCount > 0 Then
                                CrS.MoveFirst()
                                Do While Not CrS.EOF
                                    EditRec(CrS)
                                    CsgnSet.Fields("InStkVal").Value = Val(CsgnSet.Fields("Instkqty").Value & "") * NewCost
                                    UpdateRec(CrS)
                                    CrS.MoveNext()
                                Loop
                            End If
                            CrS.Close()
                        End If
                        ProdSet.Fields("aveCost").Value = NewCost

                        ProdSet.Fields("InstkVal").Value = Val(ProdSet.Fields("Instkqty").Value & "") * NewCost

                        ProdSet.Fields("STUpdated").Value = DueDateDT.ToString("dd/MMM/yyyy")
                        ProdSet.Fields("LastModified").Value = DueDateDT.ToString("dd/MMM/yyyy")
                        ProdSet.Fields("BatchNo").Value = recBatchNo

                        If Pbsinfoset.Fields("ActivePartsOnly").Value = True Then ProdSet.Fields("Active").Value = True

                        If UpdateRec(ProdSet) = False Then Throw New Exception("Error StkUpdate " & errorMessage)

                        ' create a new stock transaction
                        If AddNewRec(StkSet) = False Then Throw New Exception("Error StkUpdate " & errorMessage)
                        StkSet.Fields("ID").Value = "ST" & Trim(StkSet.Fields("UID").Value & "")
                        StkSet.Fields("Part").Value = ProdSet.Fields("Part").Value & ""
                        If Trim(ProdSet.Fields("Descr").Value & "") > "" Then StkSet.Fields("Desc").Value = Left(ProdSet.Fields("Descr").Value & "", StkSet.Fields("Desc").Size)

                        StkSet.Fields("OrderNo").Value = "Revalue"
                        StkSet.Fields("Reference").Value = "STOCKTAKE"

                        If Pbsinfoset.Fields("GLSalesYN").Value = True And Pbsinfoset.Fields("GLCashBasis").Value = False Then
                            StkSet.Fields("Reference").Value = "STOCKTAKE+"
                            StkSet.Fields("GLStatus").Value = "PBS"
                        End If

                        StkSet.Fields("BatchNo").Value = recBatchNo

                        'reverse entry
                        StkSet.Fields("Price").Value = PriorCost
                        ' Example: 10 on hand, old cost 4, new cost 5. The reversal records Supp
                        ' -10 and Nett -40, and the next row records Supp 10 and Nett 50, a net
                        ' value change of +10. Quantity is unchanged overall.
                        StkSet.Fields("Supp").Value = PartQty * -1
                        StkSet.Fields("Nett").Value = PartQty * PriorCost * -1
                        StkSet.Fields("CommitVal").Value = PartQty * PriorCost * -1
                        StkSet.Fields("CommitQty").Value = PartQty * -1
                        StkSet.Fields("ShipDate").Value = PbsDateDT.ToString("dd/MMM/yyyy")
                        StkSet.Fields("TrnType").Value = "ST"
                        StkSet.Fields("Source").Value = "v12"
                        StkSet.Fields("PartsLabour").Value = "P"
                        StkSet.Fields("DueDate").Value = DueDateDT

                        StkSet.Fields("RefNote").Value = Left("ReValue:" & Comment, StkSet.Fields("RefNote").Size)
                        StkSet.Fields("Instkqty").Value = Val(ProdSet.Fields("instkqty").Value & "")
                        StkSet.Fields("WHqty").Value = WHQty
                        If PBSUser > "" Then StkSet.Fields("UserID").Value = Mid(PBSUser, 1, StkSet.Fields("UserID").Size)

                        ' Both rows of the pair carry recBatchNo, which becomes the transaction ID
                        ' used for GL posting.
                        _TransactionID = StkSet.Fields("BatchNo").Value
                        If UpdateRec(StkSet) = False Then Throw New Exception("Error StkUpdate " & errorMessage)

                        ' create a new stock transaction with new price
                        If AddNewRec(StkSet) = False Then Throw New Exception("Error StkUpdate " & errorMessage)
                        StkSet.Fields("ID").Value = "ST" & Trim(StkSet.Fields("UID").Value & "")
                        StkSet.Fields("Part").Value = ProdSet.Fields("Part").Value & ""
                        If Trim(ProdSet.Fields("Descr").Value & "") > "" Then StkSet.Fields("Desc").Value = Left(ProdSet.Fields("Descr").Value & "", StkSet.Fields("Desc").Size)

                        StkSet.Fields("OrderNo").Value = "Revalue"
                        StkSet.Fields("Reference").Value = "STOCKTAKE"

                        If Pbsinfoset.Fields("GLSalesYN").Value = True And Pbsinfoset.Fields("GLCashBasis").Value = False Then
                            StkSet.Fields("Reference").Value = "STOCKTAKE+"
                            StkSet.Fields("GLStatus").Value = "PBS"
                        End If

                        StkSet.Fields("BatchNo").Value = recBatchNo

                        'POSTing entry
                        StkSet.Fields("Price").Value = NewCost
                        StkSet.Fields("Supp").Value = PartQty
                        StkSet.Fields("Nett").Value = PartQty * NewCost

                        StkSet.Fields("CommitVal").Value = PartQty * NewCost
                        StkSet.Fields("CommitQty").Value = PartQty
                        StkSet.Fields("ShipDate").Value = PbsDateDT.ToString("dd/MMM/yyyy")
                        StkSet.Fields("TrnType").Value = "ST"
                        StkSet.Fields("Source").Value = "v12"
                        StkSet.Fields("PartsLabour").Value = "P"
                        StkSet.Fields("DueDate").Value = DueDateDT

                        StkSet.Fields("RefNote").Value = Left("ReValue:" & Comment, StkSet.Fields("RefNote").Size)
                        StkSet.Fields("Instkqty").Value = Val(ProdSet.Fields("instkqty").Value & "")
                        StkSet.Fields("WHqty").Value = WHQty
                        If PBSUser > "" Then StkSet.Fields("UserID").Value = Mid(PBSUser, 1, StkSet.Fields("UserID").Size)

                        _TransactionID = StkSet.Fields("BatchNo").Value
                        If UpdateRec(StkSet) = False Then Throw New Exception("Error StkUpdate " & errorMessage)


                    End If
                End If
            Next
            Return True


        Catch ex As Exception
            LogError(Me.GetType().Name & " : " & System.Reflection.MethodBase.GetCurrentMethod.Name, ex.Message)
            errorMessage = ex.Message
            Return False
        End Try

    End Function


    ''' <summary>
    ''' Returns stock on hand for a part. Without consignment it is Product.InStkQty. With
    ''' consignment it is either the sum over counted areas (Area "ALL", any case) or one area's
    ''' quantity. Unknown parts and an empty area give 0.
    ''' </summary>
    Function getInStkQtyDAO(ByVal CGPart As String, ByVal Area As String, _
                       ByVal CsgnYN As Boolean) As Single

        Dim qty As Single

        getInStkQtyDAO = 0
        If Not CsgnYN Then
            ProdSet.Seek("=", CGPart)
            If Not ProdSet.NoMatch Then
                getInStkQtyDAO = Val(ProdSet.Fields("InStkQty").Value & "")
            End If

        Else
            qty = 0
            If UCase(Area) = "ALL" Then
                ' Seeking ">=" with a Null area places CsgnSet on the part's first area row in the
                ' Part index order. The loop then walks forward while the part code still matches.
                CsgnSet.Seek(">=", CGPart, DBNull.Value)
                If Not CsgnSet.NoMatch Then
                    Do While Trim(CsgnSet.Fields("Part").Value & "") = Trim(CGPart)
                        ' Areas whose code contains "#", areas missing from CsgnArea and areas
                        ' marked Exclude are all left out. Example: A=5, B#2=3 and excluded C=4
                        ' gives 5.
                        If InStr(CsgnSet.Fields("Area").Value, "#") = 0 Then
                            csgnareaset.Seek("=", CsgnSet.Fields("Area").Value)
                            If Not csgnareaset.NoMatch Then
                                ' if this area is to be counted
                                If csgnareaset.Fields("Exclude").Value = False Then
                                    qty = qty + Val(CsgnSet.Fields("InStkQty").Value & "")
                                End If
                            End If
                        End If
                        CsgnSet.MoveNext()
                        If CsgnSet.EOF Then Exit Do
                    Loop
                End If

            ElseIf Area > "" Then
                ' Exact match on part and area. No row gives 0.
                CsgnSet.Seek("=", CGPart, Area)
                If Not CsgnSet.NoMatch Then
                    qty = Val(CsgnSet.Fields("InStkQty").Value & "")
                End If
            End If

            getInStkQtyDAO = qty
        End If

    End Function

    ''' <summary>
    ''' Adds qty to a part's ProdLcn row for the given area and location, creating the row if
    ''' needed. A blank location returns True with nothing written. Returns False with errorMessage
    ''' set on failure.
    ''' </summary>
    Function updateLcnDAO(ByVal Part As String, ByVal Area As String, _
                    ByVal lcn As String, ByVal qty As Single) As Boolean

        Try
            If Trim(lcn) = "" Then Return (True)
            Dim LcnSet As DAO.Recordset

            ' A fresh table-type recordset is opened on PBS.Mdb for each call and closed at the
            ' end of the successful path.
            LcnSet = Pbsdb.OpenRecordset("ProdLcn")
            LcnSet.Index = "Part"

            ' When no area is given, a second seek tries a Null area, so rows stored with Null
            ' instead of an empty string are still found.
            LcnSet.Seek("=", Part, Area, lcn)
            If LcnSet.NoMatch And Area = "" Then
                ' in case the area has changed
                LcnSet.Seek("=", Part, DBNull.Value, lcn)
            End If

            If Not LcnSet.NoMatch Then
                If EditRec(LcnSet) = False Then Throw New Exception("Error updateLcn " & errorMessage)
            Else
                If AddNewRec(LcnSet) = False Then Throw New Exception("Error updateLcn " & errorMessage) 'got to this the LCN is in the product list but no in the product lcn list as yet
                LcnSet.Fields("Part").Value = Part
                LcnSet.Fields("CsgnArea").Value = Area
                LcnSet.Fields("Location").Value = lcn
            End If

            ' The quantity is added rather than replaced, so callers pass movements. A new row
            ' starts from blank, which Val treats as 0.
            LcnSet.Fields("InStkQty").Value = Val(LcnSet.Fields("InStkQty").Value & "") + qty

            ' Stamped with the machine's current date, not the posting date used elsewhere.
            LcnSet.Fields("LastUpdated").Value = Now.Date.ToString("dd/MMM/yyyy")

            If UpdateRec(LcnSet) = False Then Throw New Exception("Error updateLcn " & errorMessage)

            LcnSet.Close()

            updateLcnDAO = True
        Catch ex As Exception
            LogError(Me.GetType().Name & " : " & System.Reflection.MethodBase.GetCurrentMethod.Name, ex.Message)
            errorMessage = ex.Message
            updateLcnDAO = False

        End Try
    End Function

    ''' <summary>
    ''' Computes the next batch number and also stores it in recBatchNo. UpdateCounter -1 writes it
    ''' back to the counter's table, and any other value only returns it.
    ''' </summary>
    Function NextBatchNo(ByVal UpdateCounter As Integer) As Long
        recBatchNo = 0
        ' With an area given and BusInfo.CsgnInvoiceNumbers on, the counter belongs to that area's
        ' CsgnArea row. An unknown area gives 0.
        If CsgnArea > "" And Businfoset.Fields("CsgnInvoiceNumbers").Value = True Then
            csgnareaset.Seek("=", CsgnArea)
            If Not csgnareaset.NoMatch Then
                recBatchNo = Val(csgnareaset.Fields("Batchno").Value & "") + 1
                If UpdateCounter = -1 Then
                    EditRec(csgnareaset)
                    csgnareaset.Fields("Batchno").Value = recBatchNo
                    UpdateRec(csgnareaset)
                End If
            Else
                recBatchNo = 0 'no area exists... should never occur
            End If
        Else
            ' Otherwise the shared Info.Recbatchno counter is used, for example 118 gives 119,
            ' which is stored when UpdateCounter is -1.
            recBatchNo = Val(Infoset.Fields("Recbatchno").Value & "") + 1
            If UpdateCounter = -1 Then
                If EditRec(Infoset) = False Then Throw New Exception("Error EditRec Info - " & errorMessage)
                Infoset.Fields("Recbatchno").Value = recBatchNo
                If UpdateRec(Infoset) = False Then Throw New Exception("Error UpdateRec Info - " & errorMessage)
            End If
        End If
        Return recBatchNo
    End Function
    ''' <summary>
    ''' Maps a tax code letter A to H to the matching PBSInfo TaxRate field. Any other code,
    ''' including lower case, gives 0. The Single rate is returned converted to a String.
    ''' </summary>
    Function Taxpc(ByVal Cde As String) As String
        Dim intRate As Single
        intRate = 0

        If Cde = "A" Then
            intRate = Val(Pbsinfoset.Fields("TaxRateA").Value & "")

        ElseIf Cde = "B" Then
            intRate = Val(Pbsinfoset.Fields("TaxRateB").Value & "")

        ElseIf Cde = "C" Then
            intRate = Val(Pbsinfoset.Fields("TaxRateC").Value & "")

        ElseIf Cde = "D" Then
            intRate = Val(Pbsinfoset.Fields("TaxRateD").Value & "")

        ElseIf Cde = "E" Then
            intRate = Val(Pbsinfoset.Fields("TaxRateE").Value & "")

        ElseIf Cde = "F" Then
            intRate = Val(Pbsinfoset.Fields("TaxRateF").Value & "")

        ElseIf Cde = "G" Then
            intRate = Val(Pbsinfoset.Fields("TaxRateG").Value & "")

        ElseIf Cde = "H" Then
            intRate = Val(Pbsinfoset.Fields("TaxRateH").Value & "")

        End If

        Taxpc = intRate

    End Function

    ''' <summary>
    ''' Saves the current edit or new record. Failed attempts are retried with a pause of about a
    ''' second, and five failures in total give up, returning False with the last error in
    ''' errorMessage.
    ''' </summary>
    Private Function UpdateRec(ByRef tbl As DAO.Recordset)
        Dim counter As Integer
        counter = 0
        errorMessage = ""
        Do
            Try
                tbl.Update(1, False)
                UpdateRec = True
                Exit Do
            Catch ex As Exception
                ' The counter is checked before it is incremented, so failures at counts 0 to 3
                ' are retried and the one at count 4 ends the loop.
                If counter <= 3 Then
                    Delay()
                    DBEngine.Idle()
                Else
                    errorMessage = ex.Message
                    UpdateRec = False
                    Exit Do
                End If
            End Try
            counter = counter + 1
        Loop

    End Function
    ''' <summary>
    ''' Same retry pattern as UpdateRec, around AddNew. errorMessage is cleared first so callers
    ''' never see a stale message after success.
    ''' </summary>
    Private Function AddNewRec(ByRef tbl As DAO.Recordset)
        Dim counter As Integer
        counter = 0
        errorMessage = ""
        Do
            Try
                tbl.AddNew()
                AddNewRec = True
                Exit Do
            Catch ex As Exception
                If counter <= 3 Then
                    Delay()
                    DBEngine.Idle()
                Else
                    errorMessage = ex.Message
                    AddNewRec = False
                    Exit Do
                End If
            End Try
            counter = counter + 1
        Loop

    End Function

    ''' <summary>
    ''' Same retry pattern as UpdateRec, around Edit. A record locked by another user gets several
    ''' chances to free up before the caller fails.
    ''' </summary>
    Private Function EditRec(ByRef tbl As DAO.Recordset)
        Dim counter As Integer
        counter = 0
        errorMessage = ""
        Do
            Try
                tbl.Edit()
                EditRec = True
                Exit Do
            Catch ex As Exception
                If counter <= 3 Then
                    Delay()
                    DBEngine.Idle()
                Else
                    errorMessage = ex.Message
                    EditRec = False
                    Exit Do
                End If
            End Try
            counter = counter + 1
        Loop

    End Function
    ''' <summary>
    ''' Same retry pattern as UpdateRec, around Delete.
    ''' </summary>
    Private Function DeleteRec(ByRef tbl As DAO.Recordset)
        Dim counter As Integer
        counter = 0
        errorMessage = ""
        Do
            Try
                tbl.Delete()
                DeleteRec = True
                Exit Do
            Catch ex As Exception
                If counter <= 3 Then
                    Delay()
                    DBEngine.Idle()
                Else
                    errorMessage = ex.Message
                    DeleteRec = False
                    Exit Do
                End If
            End Try
            counter = counter + 1
        Loop

    End Function
    ''' <summary>
    ''' Pause used between retries. wait(1) sleeps for about 1.1 seconds before the loop below.
    ''' </summary>
    Private Sub Delay()
        wait(1)
        ' ts is an Integer, so the whole seconds of the time of day are rounded into it before the
        ' loop compares it with the current time.
        Dim ts As Integer = Now.TimeOfDay.TotalSeconds
        Do Until ts <> Now.TimeOfDay.TotalSeconds

        Loop

    End Sub
    ''' <summary>
    ''' Sleeps in 100 ms steps. The loop is inclusive, so seconds * 10 + 1 steps run, for example 11
    ''' steps for 1 second.
    ''' </summary>
    Private Sub wait(ByVal seconds As Integer)
        Dim counter As Integer

        For counter = 0 To seconds * 10
            System.Threading.Thread.Sleep(100)
        Next
    End Sub
    ''' <summary>
    ''' Closes a recordset, ignores any error and always returns True.
    ''' </summary>
    Private Function closeRS(ByVal rs As DAO.Recordset) As Boolean
        Try

            rs.Close()

        Catch ex As Exception
            ' do nothing
        End Try
        Return True
    End Function
    ''' <summary>
    ''' Closes a database, ignores any error and always returns True.
    ''' </summary>
    Private Function closeDB(ByVal db As DAO.Database) As Boolean
        Try

            db.Close()

        Catch ex As Exception
            ' do nothing
        End Try
        Return True
    End Function
End Class
