' Posts a supplier goods-in (consignment) transaction into the stock database by one of two paths:
' a DAO path over Access recordsets and an SQL Server path that builds one script. Both read
' header options from index 1 of pbsO with PBS.getO and line values from stkO, fill the shared
' fields declared at the top, then call a fixed sequence of update helpers. Each helper returns
' False on failure, and the caller turns that into an exception. The DAO path wraps the helpers in
' a DBEngine transaction that it commits or rolls back. The SQL path collects statements in w
' between BEGIN and COMMIT TRANSACTION and sends the whole text in one PBS.updateD call; Status
' carries progress text, prefixed with "!" on failure.
Imports PeachDataServerSQL
Imports System.Data.SqlClient
Imports System.IO
Imports System.IO.Compression
Imports Microsoft.Office.Interop

Namespace Global.GalleVan
Partial Class UpdateSupplierCsgn
#Region " DAO "
    ''' <summary>
    ''' Engine whose BeginTrans, CommitTrans and Rollback span every DAO helper write in one unit.
    ''' </summary>
    Dim DBEngine As Access.Dao.DBEngine
    ''' <summary>
    ''' Appended to the logged message when the DAO path fails.
    ''' </summary>
    Dim _dxTransaction As String
    ''' <summary>
    ''' Zero means a new posting. A positive value is handled as a transfer in/out, which runs
    ''' checkUIDS instead of the menu-date and duplicate checks. After commit it holds the UID
    ''' written to BusInfo.
    ''' </summary>
    Dim _PostingUID As Double 'Key pointer - in all transaction files
    ''' <summary>
    ''' When True, the check that the server PbsDate equals the menu PbsDate is skipped.
    ''' </summary>
    Dim _PriorPeriod As Boolean

    '------------------------------------------------------------------------------------
    'For DAO
    Dim w As StringWriter
    ''' <summary>
    ''' Keys the TrnList rows of this posting: CreateTrnList tags each row with it, and the SQL
    ''' script deletes those rows again before committing.
    ''' </summary>
    Dim trnID As String
    ''' <summary>
    ''' Result of PBS.updateD; -1 signals failure.
    ''' </summary>
    Dim UpdatedRecords As Integer
    Dim sqlUpdate As String
    ''' <summary>
    ''' pbsO holds header options read at index 1. stkO holds posting lines read from index 1 to
    ''' Length - 1.
    ''' </summary>
    Dim pbsO(), stkO() As String
    Dim PBSDateDT As DateTime
    Dim DueDateDT As DateTime
    Dim GLDateDT As DateTime
    ''' <summary>
    ''' Filled only by the SQL path. Row 0 of each table is read directly, so an empty settings
    ''' table raises an exception.
    ''' </summary>
    Dim PbsinfoDS, InfoDS, BusinfoDS, GLInfoDS, SupplierDS As DataSet

    ''' <summary>
    ''' Scratch text, reused for the CreateTrnList query and for the final script sent to the
    ''' server.
    ''' </summary>
    Dim s As String
    Dim q As String
    'DAO
    Dim Pbsdb As Access.Dao.Database,
        Pbodb As Access.Dao.Database
    ''' <summary>
    ''' Opened by OpenRecordsets and released by CloseRecordsets on both success and failure.
    ''' </summary>
    Dim Infoset, Businfoset, PboSet, GLInfoset As Access.Dao.Recordset
    ''' <summary>
    ''' -1 while a DAO transaction or SQL script is open, 0 otherwise. The DAO catch block rolls
    ''' back only when it is -1.
    ''' </summary>
    Dim DBBeginTrans As Integer
    'SQL Variables
    Dim PbsDate, CsgnWH, CsgnGI, CsgnList, CsgnFrom, Recall, PBSUser As String
    Dim DueDate, SupplierCode As String
    ''' <summary>
    ''' Read with Val, so a missing or non-numeric option gives 0.
    ''' </summary>
    Dim DelDocket, KitMfg, GITfr, BackOrders As Integer 'Y/N =-1/0
    ''' <summary>
    ''' Both paths set DontUpdateSupplier to True. UpdateCurrentCost is True only for the option
    ''' text "1" or "true" in any case.
    ''' </summary>
    Dim CsgnYN, DontUpdateSupplier, UpdateCurrentCost, GSTIncPrice As Boolean
    ''' <summary>
    ''' Set only by the SQL path, from Info.RoundTo and PbsInfo.TaxRateG.
    ''' </summary>
    Dim RoundTo, PrimaryGSTRate As Single
    ''' <summary>
    ''' Database name placed in the IN clause of the duplicate query, so the check reads Pbstrans
    ''' from that database.
    ''' </summary>
    Dim trn999DB As String

#End Region

#Region " DAO "
    ''' <summary>
    ''' DAO posting: opens recordsets, validates dates and duplicates, runs the helpers in one
    ''' transaction, advances LastPostingUID, commits, then may tidy empty supplier orders. Any
    ''' exception logs, rolls back if the transaction is open, closes the recordsets and sets Status
    ''' to "!" plus the message.
    ''' </summary>
    Private Sub UpdateSupplierCsgnDAO()
        Try

            ' Reset first so a failure before BeginTrans does not call Rollback.
            DBBeginTrans = 0

            OpenRecordsets()
            If _PostingUID > 0 Then ' MUST be a Transfer In/Out
                ' A transfer is rejected when checkUIDS fails. The message comes from
                ' PBS.errorMessage.
                If checkUIDS() = False Then
                    Throw New Exception(PBS.errorMessage)
                End If
            End If
            CsgnGI = PBS.getO(pbsO, 1, "CsgnGI")
            CsgnList = PBS.getO(pbsO, 1, "CsgnList")
            CsgnFrom = PBS.getO(pbsO, 1, "CsgnFrom")
            PBSUser = PBS.getO(pbsO, 1, "PBSUser")
            DelDocket = Val(PBS.getO(pbsO, 1, "DelDocket"))
            Recall = PBS.getO(pbsO, 1, "Recall")
            KitMfg = Val(PBS.getO(pbsO, 1, "KitMfg"))
            GITfr = Val(PBS.getO(pbsO, 1, "GITfr"))
            BackOrders = Val(PBS.getO(pbsO, 1, "BackOrders"))
            DontUpdateSupplier = True
            ' Only "1" or "true" (any case) turns the option on. For example, "True" lowercases to
            ' "true" and gives True, while "-1" or empty gives False.
            If (PBS.getO(pbsO, 1, "UpdateCurrentCost") = "1") Or (LCase(PBS.getO(pbsO, 1, "UpdateCurrentCost")) = "true") Then
                UpdateCurrentCost = True
            Else
                UpdateCurrentCost = False
            End If

            ' Concatenating "" turns a Null field into an empty string before Trim.
            CsgnWH = Trim(Infoset.Fields("CsgnWH").Value & "")
            PbsDate = Trim(Infoset.Fields("PbsDate").Value & "")
            ' CDate throws on a Null or non-date PbsDate, which is caught and aborts before any
            ' write.
            PBSDateDT = CDate(Infoset.Fields("PbsDate").Value)
            DueDateDT = CDate(PBS.getO(pbsO, 1, "DueDate"))

            ' GLDateDT changes only when GLDate holds a date; otherwise it keeps whatever it held.
            If IsDate(GLInfoset.Fields("GLDate").Value) = True Then
                GLDateDT = CDate(GLInfoset.Fields("GLDate").Value)
            End If
            ' CBool on an empty string throws, so a Null CsgnYn aborts the posting.
            CsgnYN = CBool(Infoset.Fields("CsgnYn").Value & "")
            SupplierCode = Trim(PBS.getO(pbsO, 1, "SuppCode"))
            If (_PostingUID = 0) And IsDate(PBS.getO(pbsO, 1, "PbsDate")) And IsDate(PBSDateDT) Then
                If _PriorPeriod = False Then
                    ' Example: server date 01/Mar/2020 against menu date 28/Feb/2020 throws here.
                    ' Nothing has been written yet, because the transaction has not begun.
                    If PBSDateDT <> CDate(PBS.getO(pbsO, 1, "PbsDate")) Then
                        Throw New Exception("Server Date:" & PBSDateDT.ToString("dd/MMM/yyyy") & "is different to the Menu Date:" _
                                            & CDate(PBS.getO(pbsO, 1, "PbsDate")).ToString("dd/MMM/yyyy"))
                    End If
                End If
            End If

            If _PostingUID = 0 Then
                ' Fetches the newest GI transaction for the same supplier and due date from
                ' trn999DB, ordered by UID descending.
                Dim dupSql As String = "Select top 1 SuppCode, PackSlip,OrderNo,Total,PbsTime,BatchID from Pbstrans in " & trn999DB _
                & " where duedate = #" & DueDateDT.ToString("dd/MMM/yyyy") & "# "
                ' Doubling single quotes keeps a supplier code such as O'Neil inside the SQL
                ' literal.
                dupSql = dupSql & "and SuppCode ='" & Replace(PBS.getO(pbsO, 1, "SuppCode"), "'", "''") & "' and trntype = 'GI' order By UID Desc"

                Dim rs As Access.Dao.Recordset = Pbsdb.OpenRecordset(dupSql)
                If rs.RecordCount > 0 Then
                    If Trim(rs.Fields("SuppCode").Value & "") = Trim(PBS.getO(pbsO, 1, "SuppCode")) Then
                        ' A blank BatchID skips the duplicate test, since "" sorts below "0" in
                        ' string comparison. A matching non-blank BatchID rejects the posting
                        ' before anything is written.
                        If Trim(PBS.getO(pbsO, 1, "BatchID")) > "0" Then
                            If Trim(rs.Fields("BatchID").Value & "") = Trim(PBS.getO(pbsO, 1, "BatchID")) Then
                                Throw New Exception("Duplicate: This Goods In has already processed so it was not updated again. If this continues to happen please advise Orchard Systems...")
                            End If
                        End If
                    End If
                End If
                rs.Close()
            End If 'Transfer

            ' From here until CommitTrans, all helper writes belong to one transaction. The flag
            ' is set right after so the catch block knows to roll back.
            DBEngine.BeginTrans()
            DBBeginTrans = -1
            Status = "Updating Info..."
            If InfoUpdateDAO() = False Then Throw New Exception("Error-InfoUpdate " & PBS.errorMessage)
            Status = "Updating Products..."
            If StkUpdateDAO() = False Then Throw New Exception("Error-StkUpdate " & PBS.errorMessage)
            Status = "Updating Transaction..."
            If PbsupdateDAO() = False Then Throw New Exception("Error-PbsUpdate " & PBS.errorMessage)
            If StkDeleteRowsDAO() = False Then Throw New Exception("Error-StkDeleteRows " & PBS.errorMessage)

            Status = "Updating BackOrders..."
            If DeleteBackOrdersDAO() = False Then Throw New Exception("Error-DeleteBackOrders() " & PBS.errorMessage)

            ' Its return value is not tested, so this step does not abort the posting.
            DeleteOrderDAO()
            Status = "Finalising Update ..."

            ' EditRec and UpdateRec bracket the BusInfo edit inside the same transaction.
            EditRec(Businfoset)
            ' A new posting takes the next LastPostingUID. A transfer keeps its own UID and writes
            ' it back as the last one when higher.
            If _PostingUID = 0 Then
                Businfoset.Fields("LastPostingUID").Value = Val(Businfoset.Fields("LastPostingUID").Value & "") + 1
                _PostingUID = Businfoset.Fields("LastPostingUID").Value
            Else
                ' Example: with LastPostingUID 41, a new posting makes it 42. A transfer with UID
                ' 50 stores 50, while a transfer with UID 30 leaves 41.
                If _PostingUID > Val(Businfoset.Fields("LastPostingUID").Value & "") Then Businfoset.Fields("LastPostingUID").Value = _PostingUID
            End If
            UpdateRec(Businfoset)

            '-------------------------
            Status = "Finalising Update ..."
            ' Cleared before the commit, so a later failure during cleanup or closing does not
            ' call Rollback on committed work.
            DBBeginTrans = 0
            DBEngine.CommitTrans(False)

            ' Runs only when Recall is "E", after the commit. It removes Stktrans rows with ID
            ' 'XX', then deletes this supplier's SO order headers that have no Stktrans lines.
            ' Errors are swallowed so this tidy-up cannot fail a committed posting.
            If Recall = "E" Then
                Try
                    Pbodb.Execute("Delete from Stktrans where ID = 'XX'")
                Catch ex As Exception

                End Try
                ' The LEFT JOIN gives a count of 0 for order headers with no lines, and only those
                ' are deleted.
                Dim sql As String = "select pbstrans.id, count(stktrans.uid) as Lines from pbstrans LEFT join stktrans on pbstrans.id = stktrans.id" _
                & " where pbstrans.suppcode = '" & Replace(SupplierCode, "'", "''") & "' and Pbstrans.TrnType='SO' group by pbstrans.id"
                Dim rs As Access.Dao.Recordset = Pbodb.OpenRecordset(sql)
                Try
                    ' Seek works only on a recordset whose Index is set, here to ID.
                    PboSet.Index = "ID"
                    If rs.RecordCount > 0 Then
                        rs.MoveFirst()
                        While Not rs.EOF
                            If Val(rs.Fields("Lines").Value & "") = 0 Then
                                PboSet.Seek("=", Trim(rs.Fields("ID").Value & ""))
                                If PboSet.NoMatch = False Then
                                    DeleteRec(PboSet)
                                End If
                            End If
                            rs.MoveNext()
                        End While
                    End If
                Catch ex As Exception

                End Try
                rs.Close()
            End If

            ' A failed close raises an exception, so Status ends with "!" even though the data is
            ' already committed.
            If CloseRecordsets() = False Then
                Throw New Exception("Error-Closing Recordsets " & PBS.errorMessage)
            End If

            Status = "Completed..."

        Catch ex As Exception
            PBS.LogError(Me.GetType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message & " : " & _dxTransaction)
            If DBBeginTrans = -1 Then
                DBEngine.Rollback()
            End If

            CloseRecordsets()
            Status = "!" & ex.Message
        End Try

    End Sub

#End Region

#Region "SQL"

    ''' <summary>
    ''' SQL posting: every write except CreateTrnList is appended to the script in w, and nothing in
    ''' the script reaches the server until the single PBS.updateD call at the end. A failure before
    ''' that call discards the script.
    ''' </summary>
    Private Sub UpdateSupplierCsgnSQL()
        Try
            DBBeginTrans = 0

            ' Settings are read from the tables on dbLocation, with row 0 of each result used.
            InfoDS = PBS.getD("Select PbsDate,CsgnWH,CsgnYN,RoundTo,BOSystem,CutYN,PriceLvl2,PeriodNo,YearNo,COSupply,AutoKit,KitFromCsgn,BaseCost,GLYN from Info", dbLocation)
            PbsinfoDS = PBS.getD("Select GSTIncPrice,SupressKitTrn,MarkupHigherOnly,ROUnitQty,GIJCActiveTracking,ActivePartsOnly,EnforceInvoiceSalesperson,GLSalesYN,IndustryStyle,KitCheckStockLvl,TaxRateA,TaxRateB,TaxRateC,TaxRateD,TaxRateE,TaxRateG,TaxRateG,TaxRateH,KitCheckStockLvl,CodefieldasPart from PbsInfo", dbLocation)
            BusinfoDS = PBS.getD("Select TrackSerialNumbers,AveVehicleCosts,ReCostItem,SyncLocationQty,SalesIncludeUsage,TIUsage,IECOZero,RewardPointsperDollar,CsgnInvoiceNumbers,CurrCostOnlyPrefSupp from BusInfo", dbLocation)
            GLInfoDS = PBS.getD("Select GLDate from GLInfo", dbLocation)

            SupplierCode = Trim(PBS.getO(pbsO, 1, "SuppCode"))
            q = "Select SuppCode,BillTo,PurValMtd, PurValYtd, LastModified,BatchNo"
            q += ",Phone,Fax,Account,[Current],ThirtyDays,SixtyDays,NinetyDays"
            q += ",Future,GLCurrent,GL30Days,GL60Days,GL90Days,GLInvFuture,Total,NOGL,KitMfg"
            q = q + " from Supplier where SuppCode ='" & Replace(SupplierCode, "'", "''") & "'"
            SupplierDS = PBS.getD(q, dbLocation)
            ' An unknown supplier aborts before any script is built.
            If SupplierDS.Tables(0).Rows.Count = 0 Then
                Throw New Exception("Supplier " & SupplierCode & " not found...")
            End If

            PbsDate = Trim(InfoDS.Tables(0).Rows(0).Item("PbsDate"))
            CsgnYN = Trim(InfoDS.Tables(0).Rows(0).Item("CsgnYN"))
            CsgnWH = Trim(InfoDS.Tables(0).Rows(0).Item("CsgnWH"))
            RoundTo = Val(InfoDS.Tables(0).Rows(0).Item("RoundTo"))
            PrimaryGSTRate = Val(PbsinfoDS.Tables(0).Rows(0).Item("TaxRateG"))
            ' Any nonzero GSTIncPrice counts as tax-inclusive pricing.
            GSTIncPrice = IIf(Val(PbsinfoDS.Tables(0).Rows(0).Item("GSTIncPrice")) = 0, False, True)


            DueDateDT = CDate(PBS.getO(pbsO, 1, "DueDate"))
            PBSDateDT = CDate(InfoDS.Tables(0).Rows(0).Item("PbsDate"))
            If IsDate(GLInfoDS.Tables(0).Rows(0).Item("GLDate")) = True Then
                GLDateDT = CDate(GLInfoDS.Tables(0).Rows(0).Item("GLDate"))
            End If
            CsgnGI = PBS.getO(pbsO, 1, "CsgnGI")
            CsgnList = PBS.getO(pbsO, 1, "CsgnList")
            CsgnFrom = PBS.getO(pbsO, 1, "CsgnFrom")
            ' Here the user comes from the "UserID" option, whereas the DAO path reads "PBSUser".
            PBSUser = PBS.getO(pbsO, 1, "UserID")
            DelDocket = Val(PBS.getO(pbsO, 1, "DelDocket"))
            Recall = PBS.getO(pbsO, 1, "Recall")
            KitMfg = Val(PBS.getO(pbsO, 1, "KitMfg"))
            GITfr = Val(PBS.getO(pbsO, 1, "GITfr"))
            BackOrders = Val(PBS.getO(pbsO, 1, "BackOrders"))
            DontUpdateSupplier = True
            If (PBS.getO(pbsO, 1, "UpdateCurrentCost") = "1") Or (LCase(PBS.getO(pbsO, 1, "UpdateCurrentCost")) = "true") Then
                UpdateCurrentCost = True
            Else
                UpdateCurrentCost = False
            End If
            ' A fresh writer each run, so script text from an earlier posting is not carried over.
            w = New StringWriter
            writeD("BEGIN TRANSACTION")
            writeD("SET ANSI_WARNINGS OFF")
            ' From here, the statements are written between BEGIN TRANSACTION and COMMIT
            ' TRANSACTION, so the server applies them as one unit.
            DBBeginTrans = -1

            Status = "Updating Info..."
            If InfoUpdateSQL() = False Then Throw New Exception("Error-InfoUpdate " & PBS.errorMessage)

            ' CreateTrnList writes TrnList at once, outside the script's transaction, so these
            ' rows exist before the script runs.
            If CreateTrnList() = False Then Throw New Exception("Error Creating TrnList...")

            Status = "Updating Kits..."
            ' Kits are updated only when the KitMfg option is 1 and CsgnFrom is empty.
            If Val(PBS.getO(pbsO, 1, "KitMfg")) = 1 And CsgnFrom = "" Then
                If UpdateKitsSQL() = False Then Throw New Exception("Error-UpdateKits " & PBS.errorMessage)
            End If

            Status = "Updating Trn ..."
            If TrnUpdateSQL() = False Then Throw New Exception("Error-TrnUpdate " & PBS.errorMessage)

            Status = "Updating Products..."
            If StkUpdateSQL() = False Then Throw New Exception("Error-StkUpdate " & PBS.errorMessage)
            Status = "Updating Transaction..."
            If PbsupdateSQL() = False Then Throw New Exception("Error-PbsUpdate " & PBS.errorMessage)

            ' Supplier balances are updated only for non-kit postings whose InvNo is not "DEL
            ' DKT".
            If KitMfg = 0 And PBS.getO(pbsO, 1, "InvNo") <> "DEL DKT" Then
                Status = "Updating Supplier..."
                If SuppUpdateSQL() = False Then Throw New Exception("Error-SuppUpdate " & PBS.errorMessage)
            End If

            Status = "Updating Supplier Orders..."
            If SOReduceSQL() = False Then Throw New Exception("Error-DeleteBackOrders() " & PBS.errorMessage)
            If DeleteOrderSQL() = False Then Throw New Exception("Error-DeleteBackOrders() " & PBS.errorMessage)

            If UpdateCOJCStatusSQL() = False Then Throw New Exception("Error-DeleteBackOrders() " & PBS.errorMessage)

            Status = "Finalising Update ..."

            ' The TrnList cleanup is part of the script, so those rows are removed only if the
            ' whole script commits.
            sqlUpdate = "Delete  from  TrnList where ID ='" & trnID & "'"
            If writeD(sqlUpdate) = False Then Throw New Exception("Error Deleting TrnList:" & trnID & ": " & PBS.errorMessage)

            ' This path always adds 1 to LastPostingUID; _PostingUID is not used here.
            writeD("Update BusInfo set LastPostingUID=LastPostingUID + 1")

            'Close writer
            writeD("COMMIT TRANSACTION")

            ' Re-reads the script line by line, joining the lines with CRLF. The result starts
            ' with a leading CRLF.
            Dim reader As New StringReader(w.ToString())
            s = ""
            Dim LineCount As Integer = 0
            While reader.Peek >= 0
                s = s & vbCrLf & reader.ReadLine
                LineCount += 1
            End While
            reader.Close()
            w.Close()
            UpdatedRecords = PBS.updateD(s, dbLocation)
            ' -1 from updateD means the script failed on the server.
            If UpdatedRecords = -1 Then Throw New Exception("Error Updating SQL " & PBS.errorMessage)
            Status = "Completed..."

        Catch ex As Exception
            PBS.LogError(Me.GetType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message)
            If DBBeginTrans = -1 Then
            End If
            Status = "!" & ex.Message
        End Try
    End Sub

    Function CreateTrnList() As Boolean
        Try
            Dim row As DataRow
            Dim dt As New DataTable
            s = "SELECT "
            s = s & "ID, Lne,Part,[Desc],Ord,Supp,BkOrd,TaxCode,"
            s = s & "RefPrice,Disc,Price,Nett, Cost, Profit, SerialNo, RefNote, PartsLabour,FOB,PreTaxPrice,TaxPrice,Freight,SalesTax"
            s = s & " from STKTRANS where ID ='Z1'"
            ' dt starts with the STKTRANS columns returned by this query for ID 'Z1'.
            dt = PBS.getD(s, dbLocation).Tables(0)
            ' Extra columns are appended after the STKTRANS ones in this order, with the types
            ' given.
            dt.Columns.Add("RefPart", System.Type.GetType("System.String"))
            dt.Columns.Add("DutyRate", System.Type.GetType("System.Double"))
            dt.Columns.Add("Markup", System.Type.GetType("System.String"))
            dt.Columns.Add("Price1", System.Type.GetType("System.Double"))
            dt.Columns.Add("Price2", System.Type.GetType("System.Double"))
            dt.Columns.Add("Price3", System.Type.GetType("System.Double"))
            dt.Columns.Add("Price4", System.Type.GetType("System.Double"))
            dt.Columns.Add("Price5", System.Type.GetType("System.Double"))
            dt.Columns.Add("Price6", System.Type.GetType("System.Double"))
            dt.Columns.Add("StktransUID", System.Type.GetType("System.Double"))
            dt.Columns.Add("ProductUID", System.Type.GetType("System.Double"))
            dt.Columns.Add("ProdGrphUID", System.Type.GetType("System.Double"))
            dt.Columns.Add("ProdAltUID", System.Type.GetType("System.Double"))
            dt.Columns.Add("ProdCsgnUID", System.Type.GetType("System.Double"))
            dt.Columns.Add("ProdLcnUID", System.Type.GetType("System.Double"))
            dt.Columns.Add("CsgnGrphUID", System.Type.GetType("System.Double"))
            dt.Columns.Add("KitCost", System.Type.GetType("System.Double"))
            dt.Columns.Add("PkSize", System.Type.GetType("System.String"))
            dt.Columns.Add("PackSlip", System.Type.GetType("System.String"))
            Dim TaxRate As Single
            Dim Lne As Integer = 1
            Dim RowsAffected As Integer
            ' Lines run from index 1, so an stkO of one element or none produces an empty table.
            For x As Integer = 1 To stkO.Length - 1
                row = dt.NewRow
                row("ID") = trnID
                ' Val on a missing value gives 0, and appending "" keeps Trim from failing on
                ' Nothing.
                row("Lne") = Val(PBS.getO(stkO, x, "Lne") & "")
                row("Part") = Trim(PBS.getO(stkO, x, "Part") & "")
                row("Desc") = Trim(PBS.getO(stkO, x, "Desc") & "")
                row("Ord") = Val(PBS.getO(stkO, x, "Ord") & "")
                row("Supp") = Val(PBS.getO(stkO, x, "Supp") & "")
                ' The incoming key "BOrd" fills the BkOrd column.
                row("BkOrd") = Val(PBS.getO(stkO, x, "BOrd") & "")

                row("TaxCode") = Trim(PBS.getO(stkO, x, "TaxCode") & "")
                TaxRate = TaxPCSQL(PBS.getO(stkO, x, "TaxCode"))

                row("RefPrice") = 0
                row("Disc") = ""
                ' Price and PreTaxPrice both take the "PreTax" value.
                row("Price") = Val(PBS.getO(stkO, x, "PreTax"))
                row("Nett") = Val(PBS.getO(stkO, x, "Nett"))
                row("Cost") = 0
                row("Profit") = 0
                row("SerialNo") = Trim(PBS.getO(stkO, x, "SerialNo") & "")

                ' RefNote takes the customer part, and RefPart takes the supplier part.
                row("RefNote") = Trim(PBS.getO(stkO, x, "CustomerPart") & "")
                row("PartsLabour") = Trim(PBS.getO(stkO, x, "PartsLabour") & "")
                row("FOB") = 0
                row("PreTaxPrice") = Val(PBS.getO(stkO, x, "PreTax"))
                row("TaxPrice") = 0
                row("Freight") = Val(PBS.getO(stkO, x, "Freight") & "")
                row("SalesTax") = Val(PBS.getO(stkO, x, "SalesTax"))
                row("RefPart") = PBS.getO(stkO, x, "SuppPart")
                row("DutyRate") = 0
                row("Markup") = PBS.getO(stkO, x, "MU")
                row("Price1") = Val(PBS.getO(stkO, x, "Price1"))
                row("Price2") = Val(PBS.getO(stkO, x, "Price2"))
                row("Price3") = Val(PBS.getO(stkO, x, "Price3"))
                row("Price4") = Val(PBS.getO(stkO, x, "Price4"))
                row("Price5") = Val(PBS.getO(stkO, x, "Price5"))
                row("Price6") = Val(PBS.getO(stkO, x, "Price6"))
                ' Keeps the incoming line UID. The product UID columns start at 0 and KitCost at
                ' -1.
                row("StktransUID") = Val(PBS.getO(stkO, x, "UID") & "")
                row("ProductUID") = 0
                row("ProdGrphUID") = 0
                row("ProdAltUID") = 0
                row("ProdCsgnUID") = 0
                row("ProdLcnUID") = 0
                row("CsgnGrphUID") = 0
                row("KitCost") = -1
                row("PkSize") = Trim(PBS.getO(stkO, x, "PkSize") & "")
                row("PackSlip") = Trim(PBS.getO(stkO, x, "PackSlip") & "")
                dt.Rows.Add(row)

            Next
            ' Clears earlier TrnList rows with this ID, so rows from a prior attempt are not left
            ' beside the new ones.
            s = "Delete TrnList where ID = '" & trnID & "'"
            UpdatedRecords = PBS.updateD(s, dbLocation)
            If UpdatedRecords = -1 Then
                Throw New Exception("Error Deleting TRNList ")
            End If

            ' The Using blocks close and dispose the connection and command even when
            ' ExecuteNonQuery throws.
            Using cn As New SqlConnection(PBS.getSQLConnectionString(dbLocation, ""))
                Using cmd As New SqlCommand("GenTrnList", cn)
                    cn.Open()
                    cmd.CommandType = CommandType.StoredProcedure
                    ' AddWithValue with a DataTable sends it as a table-valued parameter.
                    Dim parm As SqlParameter = cmd.Parameters.AddWithValue("@trn", dt)
                    RowsAffected = cmd.ExecuteNonQuery()
                End Using
            End Using

            Return True
        Catch ex As Exception
            PBS.LogError(Me.GetType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message)
            PBS.LogError("CreateTrnList", ex.Message)
            Return False
        End Try
    End Function
#End Region

End Class
End Namespace
