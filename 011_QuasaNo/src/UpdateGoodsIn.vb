' Posts one goods-in transaction into the PBS.Mdb and PBO.Mdb Access databases through DAO.
' UpdateGoodsInDAO drives the work: OpenRecordsets opens both databases and the module-level
' recordsets that the steps share, and the header values are read from pbsO. Date and duplicate
' checks then run, followed by the info, kit, stock, transaction, ship-date, supplier, delete and
' back-order steps inside one DBEngine transaction, which ends by advancing the BusInfo posting
' counter. After the commit, optional cleanup and GL posting run, and CloseRecordsets releases
' everything on both the success and the failure path. Progress is reported through Status, and
' the catch block prefixes "!" to a failure message.
Imports DAO = Microsoft.Office.Interop.Access.Dao

Partial Friend Class UpdateGoodsin
    
    ''' <summary>
    ''' Posting options and header fields, read by name with PBS.getO at row 1; values arrive as
    ''' strings and are converted with Val, IsDate or string compares where they are used.
    ''' </summary>
    Dim pbsO() As String ' CS050

    ''' <summary>
    ''' PBSDateDT comes from Info, DueDateDT from pbsO, and GLDateDT from GLInfo only when that
    ''' field holds a valid date; otherwise GLDateDT keeps its default value.
    ''' </summary>
    Dim PBSDateDT, DueDateDT, GLDateDT As Date 'CS020

    ''' <summary>
    ''' Pbsdb is PBS.Mdb and Pbodb is PBO.Mdb; OpenRecordsets opens both and CloseRecordsets closes
    ''' both.
    ''' </summary>
    Private Pbsdb, Pbodb As DAO.Database

    ''' <summary>
    ''' Opened once in OpenRecordsets and shared by the update steps; most are given an index there
    ''' so Seek can be used on them.
    ''' </summary>
    Private Infoset, Pbsinfoset, Businfoset, Prodset,
      PGrphSet, CsgnGrphSet, GIStkSet, KitInvSet, PbsSet, PboSet, Suppset, SGrphset,
      Altset, CsgnSet, InvPmtSet, SOInvSet,
      StkOrderSet, GLInfoset, csgnareaset As DAO.Recordset

    ''' <summary>
    ''' Nonzero once BeginTrans has run, and cleared just before CommitTrans, so the catch block
    ''' rolls back only while a transaction is still open.
    ''' </summary>
    Dim DBBeginTrans As Integer
    Dim PbsDate As String
    Dim CsgnWH, CsgnGI, CsgnList, CsgnFrom,
        Recall, PBSUser, DueDate, SupplierCode As String
    ''' <summary>
    ''' Filled with Val, so a blank or non-numeric option becomes 0.
    ''' </summary>
    Dim DelDocket, KitMfg, GITfr, BackOrders As Integer
    Dim CsgnYN As Boolean
    Dim DontUpdateSupplier, UpdateCurrentCost As Boolean
    Dim recBatchNo As Double  'CS124

    ''' <summary>
    ''' Each step reports failure by returning False, which is turned into an exception, so one
    ''' catch block handles logging, rollback, closing and the failure Status.
    ''' </summary>
    Private Sub UpdateGoodsInDAO()

        Try

            DBBeginTrans = 0
            ' Runs before the transaction starts; if it throws, the catch still calls
            ' CloseRecordsets, whose own catch closes the databases.
            OpenRecordsets()    'CB13 Call Main Update

            If _PostingUID > 0 Then
                If Not checkUIDS() Then
                    Throw New Exception(PBS.errorMessage)
                End If
            End If

            CsgnGI = PBS.getO(pbsO, 1, "CsgnGI") 'CS234
            CsgnList = PBS.getO(pbsO, 1, "CsgnList")
            CsgnFrom = PBS.getO(pbsO, 1, "CsgnFrom") 'CS203
            PBSUser = PBS.getO(pbsO, 1, "PBSUser")
            DelDocket = Val(PBS.getO(pbsO, 1, "DelDocket"))
            Recall = PBS.getO(pbsO, 1, "Recall")
            KitMfg = Val(PBS.getO(pbsO, 1, "KitMfg"))
            GITfr = Val(PBS.getO(pbsO, 1, "GITfr"))
            BackOrders = Val(PBS.getO(pbsO, 1, "BackOrders"))
            ' Accepts "1" or "true" in any letter case; any other value, including blank, gives
            ' False.
            If PBS.getO(pbsO, 1, "DontUpdateSupplier") = "1" Or LCase(PBS.getO(pbsO, 1, "DontUpdateSupplier")) = "true" Then DontUpdateSupplier = True Else DontUpdateSupplier = False
            If PBS.getO(pbsO, 1, "UpdateCurrentCost") = "1" Or LCase(PBS.getO(pbsO, 1, "UpdateCurrentCost")) = "true" Then UpdateCurrentCost = True Else UpdateCurrentCost = False
            CsgnWH = Trim(Infoset.Fields("CsgnWH").Value & "")
            PbsDate = Trim(Infoset.Fields("PbsDate").Value & "")
            PBSDateDT = Infoset.Fields("PbsDate").Value 'CS369
            ' Implicit conversion from the option string, so a DueDate that is not a valid date
            ' throws and ends the posting here.
            DueDateDT = PBS.getO(pbsO, 1, "DueDate")
            If IsDate(GLInfoset.Fields("GLDate").Value) Then GLDateDT = GLInfoset.Fields("GLDate").Value
            CsgnYN = Infoset.Fields("CsgnYn").Value & ""
            SupplierCode = Trim(PBS.getO(pbsO, 1, "SuppCode"))

            ' Applies only to new postings outside a prior period, and only when both dates are
            ' valid. For example, Info holding 01/Mar while the menu sends 02/Mar aborts the
            ' posting.
            If _PostingUID = 0 And IsDate(PBS.getO(pbsO, 1, "PbsDate")) And IsDate(PBSDateDT) And Not _PriorPeriod Then
                Dim ServerDate As Date : ServerDate = PBS.getO(pbsO, 1, "PbsDate")
                If PBSDateDT <> ServerDate Then
                    Throw New Exception("Server Date: " & PBSDateDT.ToString("dd/MMM/yyyy") & " is different to the Menu Date: " & ServerDate.ToString("dd/MMM/yyyy"))
                End If
            End If

            ' For a new posting, reads the newest GI row for the same supplier and due date. If
            ' its BatchID equals the incoming one, the posting is refused. A blank or "0" BatchID
            ' fails the string test "> 0", so the check is skipped.
            If _PostingUID = 0 Then
                Dim ss As String
                If Activated999 Then
                    ss = "Select top 1 SuppCode, PackSlip,OrderNo,Total,PbsTime,BatchID from PBO.Pbstrans where duedate = #" & DueDateDT.ToString("dd/MMM/yyyy") & "# " 'CS645
                Else
                    ss = "Select top 1 SuppCode, PackSlip,OrderNo,Total,PbsTime,BatchID from PBS.Pbstrans where duedate = #" & DueDateDT.ToString("dd/MMM/yyyy") & "# " 'CB13
                End If
                ' Single quotes are doubled so a supplier code containing an apostrophe still
                ' forms valid SQL.
                ss = ss & "and SuppCode ='" & Replace(PBS.getO(pbsO, 1, "SuppCode"), "'", "''") & "' and trntype = 'GI' order By UID Desc" 'CB13

                ss = PBS.setDBOpenString(ss, dbLocation)
                Dim tempRS As DAO.Recordset = Pbsdb.OpenRecordset(ss)
                If tempRS.RecordCount > 0 Then
                    If Trim(tempRS.Fields("SuppCode").Value & "") = Trim(PBS.getO(pbsO, 1, "SuppCode")) Then 'CS275
                        If Trim(PBS.getO(pbsO, 1, "BatchID")) > "0" Then
                            If Trim(tempRS.Fields("BatchID").Value & "") = Trim(PBS.getO(pbsO, 1, "BatchID")) Then 'CS375
                                Throw New Exception("Duplicate: This Goods In has already processed so it was not updated again. If this continues to happen please advise Bluegum Systems...")
                            End If
                        End If
                    End If
                End If
                tempRS.Close()
            End If

            ' Everything from here to CommitTrans succeeds or fails as one unit.
            DBEngine.BeginTrans() : DBBeginTrans = True
            Status = "Updating Info..."
            If Not InfoUpdateDAO() Then Throw New Exception("Error-InfoUpdate " & PBS.errorMessage)

            Status = "Updating Kits..."           'CS108
            ' Kits are built only for kit manufacture that is not a consignment transfer.
            If Val(PBS.getO(pbsO, 1, "KitMfg")) = 1 And CsgnFrom = "" Then
                If Not UpdateKitsDAO() Then Throw New Exception("Error-UpdateKits " & PBS.errorMessage)
            End If

            ' When CsgnFrom is set, the stock, transaction, ship-date and supplier steps are
            ' skipped, and only the delete, back-order, order and BusInfo steps run.
            If CsgnFrom = "" Then
                Status = "Updating Products..."
                If Not StkUpdateDAO() Then Throw New Exception("Error-StkUpdate " & PBS.errorMessage)

                Status = "Updating Transaction..."
                If Not PbsupdateDAO() Then Throw New Exception("Error-PbsUpdate " & PBS.errorMessage)

                Status = "Updating Ship Dates..." 'CS170
                If Not RefreshShipDatesDAO("", DeleteSOParts) Then Throw New Exception("Error-RefreshShipDatesDAO " & PBS.errorMessage)

                ' The supplier is left untouched for kit manufacture and when InvNo is "DEL DKT".
                If KitMfg = 0 And PBS.getO(pbsO, 1, "InvNo") <> "DEL DKT" Then
                    Status = "Updating Supplier..."
                    If Not SuppUpdateDAO() Then Throw New Exception("Error-SuppUpdate " & PBS.errorMessage)
                End If

            Else

            End If       'CB13

            If Not StkDeleteRowsDAO() Then Throw New Exception("Error-StkDeleteRows " & PBS.errorMessage)

            Status = "Updating BackOrders..." 'CS180
            If Not DeleteBackOrdersDAO() Then Throw New Exception("Error-DeleteBackOrders() " & PBS.errorMessage)

            Call DeleteOrderDAO()

            'CS323 Update Businfo Last updated
            Status = "Finalising Update ..."
            If EditRec(Businfoset) = False Then Throw New Exception("Error EditRec BusInfo - " & PBS.errorMessage)
            ' A new posting takes the next number, e.g. 41 becomes 42. A re-post writes its own
            ' UID back when higher. This runs inside the transaction, so a rollback also undoes the increment.
            If _PostingUID = 0 Then
                Businfoset.Fields("LastPostingUID").Value = Val("" & Businfoset.Fields("LastPostingUID").Value) + 1
                _PostingUID = Businfoset.Fields("LastPostingUID").Value
            Else
                If _PostingUID > Val(Businfoset.Fields("LastPostingUID").Value & "") Then Businfoset.Fields("LastPostingUID").Value = _PostingUID
            End If
            If UpdateRec(Businfoset) = False Then Throw New Exception("Error UpdateRec BusInfo - " & PBS.errorMessage)

            'CS323
            Status = "Finalising Update ..."
            ' The flag is cleared before the commit, so a later exception in cleanup or GL posting
            ' does not call Rollback with no open transaction.
            DBBeginTrans = 0 : DBEngine.CommitTrans()

            ' Runs after the commit and swallows its own errors, so it cannot undo the posting.
            ' The LEFT JOIN gives Lines = 0 for this supplier's SO headers in PBO that have no
            ' StkTrans rows, and those headers are deleted.
            If Recall = "E" Then 'CS306
                Try
                    Pbodb.Execute("Delete from Stktrans where ID = 'XX'")
                Catch ex As Exception
                End Try
                Dim ss As String = "select pbstrans.id, count(stktrans.uid) as Lines from pbstrans LEFT join stktrans on pbstrans.id = stktrans.id where pbstrans.suppcode = '" & Replace(SupplierCode, "'", "''") & "' and Pbstrans.TrnType='SO' group by pbstrans.id" 'CS257
                Dim rs As DAO.Recordset : rs = Pbodb.OpenRecordset(ss)
                Try
                    ' Seek on PboSet requires the ID index to be current.
                    PboSet.Index = "ID" 'CS257
                    If rs.RecordCount > 0 Then
                        rs.MoveFirst()

                        While Not rs.EOF
                            If Val("" & rs.Fields("Lines").Value) = 0 Then
                                PboSet.Seek("=", Trim("" & rs.Fields("ID").Value))
                                If Not PboSet.NoMatch Then DeleteRec(PboSet)
                            End If
                            rs.MoveNext()
                        End While

                    End If
                Catch ex As Exception
                End Try
                rs.Close()
            End If 'CS306

            ' GLDirectUpdate is read from the first GLInfo row; with no rows, no GL posting
            ' happens.
            Dim GLPost As Boolean = False
            Dim GLrs As DAO.Recordset = Pbsdb.OpenRecordset("Select GLDirectUpdate from GLInfo")
            If GLrs.RecordCount > 0 Then
                GLrs.MoveFirst()
                GLPost = GLrs.Fields("GLDirectUpdate").Value
            End If
            GLrs.Close()

            ' Recordsets and both databases are closed before the GL posting step runs.
            If Not CloseRecordsets() Then Throw New Exception("Error-Closing Recordsets " & PBS.errorMessage)

            If GLPost Then
                Dim GL As New UpdateGL
                GL.dbLocation = dbLocation
                Dim ss As String = GL.GLPost(dbLocation, _TransactionID, 0, False)
                ' A GL result starting with "!" is kept in Status after "Completed:", so the
                ' caller sees the GL message even though the goods-in posting itself committed.
                If Mid(ss, 1, 1) = "!" Then
                    Status = "Completed:" & ss
                Else
                    Status = "Completed..."
                End If
            Else
                Status = "Completed..."
            End If

        Catch ex As Exception

            PBS.LogError(Me.GetType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod.Name, ex.Message & " : " & _dxTransaction)
            ' Rollback runs only when the flag shows an open transaction.
            If DBBeginTrans = True Then DBEngine.Rollback()  'CB13
            Call CloseRecordsets()
            Status = "!" & ex.Message

        End Try

    End Sub

    ''' <summary>
    ''' Opens both databases as shared and writable, using the password from PBS.dbPwd, then sets
    ''' the indexes that later Seek calls need and moves the settings tables to their first row so
    ''' field reads see a record.
    ''' </summary>
    Private Sub OpenRecordsets()

        Pbsdb = DBEngine.OpenDatabase(dbLocation & "\PBS.Mdb", False, False, ";pwd=" & PBS.dbPwd)
        Pbodb = DBEngine.OpenDatabase(dbLocation & "\PBO.Mdb", False, False, ";pwd=" & PBS.dbPwd)

        Infoset = Pbsdb.OpenRecordset("Info")
        Pbsinfoset = Pbsdb.OpenRecordset("PBSInfo")
        Businfoset = Pbsdb.OpenRecordset("BusInfo")
        Suppset = Pbsdb.OpenRecordset("Supplier")
        Prodset = Pbsdb.OpenRecordset("Product")

        ' Decides which database supplies PbsTrans and StkTrans for GIStkSet and PbsSet; PboSet
        ' and StkOrderSet always come from PBO.
        Activated999 = Businfoset.Fields("Activated999").Value 'CS645
        If Not Activated999 Then
            PbsSet = Pbsdb.OpenRecordset("PbsTrans") : GIStkSet = Pbsdb.OpenRecordset("Stktrans") 'CS645
        Else
            PbsSet = Pbodb.OpenRecordset("PbsTrans") : GIStkSet = Pbodb.OpenRecordset("Stktrans") 'CS645
        End If

        PGrphSet = Pbsdb.OpenRecordset("ProdGrph")
        CsgnGrphSet = Pbsdb.OpenRecordset("CsgnGrph")
        SGrphset = Pbsdb.OpenRecordset("SuppGrph")
        Altset = Pbsdb.OpenRecordset("ProdAlt")
        CsgnSet = Pbsdb.OpenRecordset("ProdCsgn")
        InvPmtSet = Pbsdb.OpenRecordset("InvPmt") 'CS228

        SOInvSet = Pbsdb.OpenRecordset("SOInv") 'CS219
        PboSet = Pbodb.OpenRecordset("PbsTrans")  'CS044

        StkOrderSet = Pbodb.OpenRecordset("StkTrans") 'CS704
        KitInvSet = Pbsdb.OpenRecordset("Kit") 'CS108

        csgnareaset = Pbsdb.OpenRecordset("CsgnArea") 'CS533

        csgnareaset.Index = "Area" 'CS553
        StkOrderSet.Index = "UID" 'CS596 'CS645
        SOInvSet.Index = "SOPart" 'CS580
        Prodset.Index = "Part"
        Suppset.Index = "SuppCode"
        GIStkSet.Index = "UID" 'CS149
        PGrphSet.Index = "Part"
        CsgnGrphSet.Index = "Part" 'CS533
        CsgnSet.Index = "Part"
        SGrphset.Index = "SuppCode"
        Altset.Index = "ProdSupp"
        KitInvSet.Index = "KitCode" 'CS108
        InvPmtSet.Index = "Reference" 'CS228

        Infoset.MoveFirst() 'CB13
        Pbsinfoset.MoveFirst()
        Businfoset.MoveFirst()

        GLInfoset = Pbsdb.OpenRecordset("GLInfo") 'CS260

    End Sub

    ''' <summary>
    ''' Closes the recordsets in order. The first failure jumps to the catch, which closes both
    ''' databases through closeDB, records the message in PBS.errorMessage and returns False.
    ''' </summary>
    Private Function CloseRecordsets() As Boolean

        Try
            Infoset.Close()
            Pbsinfoset.Close()
            Businfoset.Close()
            Suppset.Close()
            Prodset.Close()
            PbsSet.Close()
            GIStkSet.Close()
            PGrphSet.Close()
            CsgnGrphSet.Close()
            SGrphset.Close()
            Altset.Close()
            CsgnSet.Close()
            InvPmtSet.Close()
            SOInvSet.Close()
            PboSet.Close()
            StkOrderSet.Close() 'CB25
            KitInvSet.Close() 'CS108
            csgnareaset.Close() 'CS533

            GLInfoset.Close() 'CS260

            Pbsdb.Close()
            Pbodb.Close()

            Return True

        Catch ex As Exception
            closeDB(Pbsdb)
            closeDB(Pbodb)
            PBS.LogError(Me.GetType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod.Name, ex.Message)
            PBS.errorMessage = ex.Message
            Return False
        End Try

    End Function

    'CS124
    Private Function InfoUpdateDAO() As Boolean

        Try

            ' With DelDocket = 2 no batch number is taken, so recBatchNo keeps whatever value it
            ' already held.
            If DelDocket = 2 Then Return True

            ' A new posting takes the next batch number; a re-post replaces it with the numeric
            ' value PBS.getNumericString returns for _TransactionID, when that value is above
            ' zero.
            recBatchNo = NextBatchNoDAO(-1)
            If _PostingUID > 0 Then
                Dim ss As Double = PBS.getNumericString(_TransactionID)
                If ss > 0 Then
                    recBatchNo = ss
                End If
            End If

            Return True

        Catch ex As Exception
            PBS.LogError(Me.GetType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod.Name, ex.Message)
            PBS.errorMessage = ex.Message
            Return False
        End Try

    End Function


End Class
