' Posts an order held in pbsO into the DAO Access databases as a document of type I, C, Q or J.
' UpdateWTDAO reads header values from the orders object and the info recordsets, splits parts,
' labour and freight into ex-tax and tax amounts, and rejects duplicate posts, unknown consignment
' areas and client/server month mismatches. It then opens one DAO transaction to allocate the
' number and run the info, stock, transaction, vehicle, customer, mechanic and order-delete
' updates in a fixed order, and advances LastPostingUID. After commit it may post to the GL, and
' it reports the outcome through Status, prefixed with "!" on failure.
Imports PeachDataServerSQL
Imports System.IO

Namespace Global.GalleVan
Partial Friend Class UpdateWorkShop

#Region "Variables"
  ''' <summary>
  ''' Engine whose BeginTrans, CommitTrans and Rollback bracket every update made in UpdateWTDAO.
  ''' </summary>
  Private DBEngine As Microsoft.Office.Interop.Access.Dao.DBEngine
  Private _dxTransaction As String
  ''' <summary>
  ''' Zero means a first post. A positive value runs checkUIDS, replaces the server date with the
  ''' due date, and is written back into LastPostingUID.
  ''' </summary>
  Private _PostingUID As Double
  Private _TransactionID As String
  ''' <summary>
  ''' Orders data; every value here is read through getO from row 1.
  ''' </summary>
  Private pbsO() As String
  Private PBSDateDT, DueDateDT, EntryDateDT, PayDateDT, ServiceDueDT As Date
  Private Pbsdb As Microsoft.Office.Interop.Access.Dao.Database
  Private Pbodb As Microsoft.Office.Interop.Access.Dao.Database
  Private Infoset, Pbsinfoset, Businfoset, Custset As Microsoft.Office.Interop.Access.Dao.Recordset
  ''' <summary>
  ''' Set to -1 only while the DAO transaction is open; the catch block rolls back only in that
  ''' state.
  ''' </summary>
  Private DBBeginTrans As Integer
  Private PbsDate As String
  Private CsgnWH As String
  Private CsgnIE As String
  Private CsgnFrom As String
  Private CsgnTo As String
  Private CsgnList As String
  Private Recall As String
  Private PBSUser As String
  Private Account As Integer
  Private BackOrders As Integer
  Private Scan As Integer
  Private CsgnYN As Boolean
  Private InvoiceNo As String
  Private SubTotal As Double
  Private Freight As Double
  Private SalesTax As Double
  Private Total As Double
  Private Labour As Double
  Private RoundingAmount As Double
  Private laboursubtotal, laboursalestax, labourTotal As Double
  Private partSubtotal, partSalestax, partTotal As Double
  Private freightSubtotal, freightSalestax, freightTotal As Double
  Private InvPaid As Double
  Private Tendered, Change As Double
  Private PrimaryGSTRate As Single
  Private PayDate As String
  Private Paymethod, AllowCashDisc, GSTInvPrice As Integer
  Private ApplyInvoiceNo As String
  Private InvType As String
  Private EntryDate As String
  Private COReference As String
  Private RoundTo As Single
  Private Note As String
  Private Activated999 As Boolean
#End Region


#Region "MailOut"

  Private RecalledID As String

#End Region

  Private Sub UpdateWTDAO()
    Try
      ' Reset first so that a failure before BeginTrans does not trigger a rollback.
      DBBeginTrans = 0
      DBEngine.Idle()
      ' Must run before any field reads below, since Infoset, Pbsinfoset, Businfoset and Custset
      ' come from it.
      OpenRecordsets()
      If _PostingUID > 0 Then
        If Not checkUIDS() Then Throw New Exception(PBS.errorMessage)
      End If
      PrimaryGSTRate = Val(Pbsinfoset.Fields("TaxRateG").Value & "")

      ' Two sources for CsgnList (CsgnFrom) the Infoset field and the info passed in the orders object pbsO - which was copied originally from Infoset
      CsgnIE = getO(pbsO, 1, "CsgnList") 'UserName is the old code position for csgn code and now passed as Csgnlist in "Orders" object passed
      CsgnList = getO(pbsO, 1, "CsgnList")
      Recall = getO(pbsO, 1, "Recall")
      Account = Val(getO(pbsO, 1, "Account"))
      BackOrders = Val(getO(pbsO, 1, "BackOrders"))
      Scan = Val(getO(pbsO, 1, "Scan"))
      PBSUser = getO(pbsO, 1, "PbsUser")
      Paymethod = Val(getO(pbsO, 1, "Paymethod"))
      ' Anything outside 1 to 9 becomes 9, including a missing value, which Val turns into 0.
      If Paymethod < 1 Or Paymethod > 9 Then Paymethod = 9
      CsgnWH = Trim(Infoset.Fields("CsgnWH").Value & "")
      PbsDate = Trim(Infoset.Fields("PbsDate").Value & "")
      CsgnYN = Infoset.Fields("CsgnYn").Value & ""
      AllowCashDisc = Val(getO(pbsO, 1, "AllowCashDisc"))
      GSTInvPrice = Val(Pbsinfoset.Fields("GSTIncPrice").Value)

      'Get the info from the temp file
      SubTotal = Val(getO(pbsO, 1, "SubTotal"))
      Freight = Val(getO(pbsO, 1, "Freight"))
      Labour = Val(getO(pbsO, 1, "Labour"))
      SalesTax = Val(getO(pbsO, 1, "SalesTax"))
      Total = Val(getO(pbsO, 1, "Total"))
      Tendered = Val(getO(pbsO, 1, "Tendered"))
      Change = Val(getO(pbsO, 1, "Change"))
      RoundingAmount = 0
      ' Cash rounding applies only to Paymethod 1 with something tendered. Example: Total 10.03,
      ' Tendered 20, Change 9.95 gives RoundingAmount 0.02 and Total 10.05.
      If Businfoset.Fields("POSRounding").Value = True Then
        If Paymethod = 1 And Not Tendered = 0 Then
          RoundingAmount = Tendered - Change - Total
          Total = Tendered - Change
        End If
      End If
      freightSalestax = Val(getO(pbsO, 1, "FreightSalesTax"))
      InvPaid = Val(getO(pbsO, 1, "InvPaid"))
      Note = Trim(getO(pbsO, 1, "Note"))
      EntryDate = Trim(getO(pbsO, 1, "EntryDate"))
      ' DueDate must convert to a Date; an empty or non-date string throws here and ends in the
      ' catch block.
      DueDateDT = getO(pbsO, 1, "DueDate")
      If getO(pbsO, 1, "ServiceDue") > "" Then ServiceDueDT = getO(pbsO, 1, "ServiceDue")
      ' With no entry date supplied, the entry date falls back to the due date.
      If getO(pbsO, 1, "EntryDate") > "" Then EntryDateDT = getO(pbsO, 1, "EntryDate") Else EntryDateDT = DueDateDT
      PBSDateDT = Infoset.Fields("PbsDate").Value

      'PART STUFF
      partTotal = Val(getO(pbsO, 1, "SubTotal"))
      partSalestax = 0
      partSubtotal = partTotal 'Parts exclusive of salestax
      If partSubtotal > 0 And Custset.Fields("GSTExempt").Value = False Then
        ' GSTInvPrice is an Integer, so the comparison with True only matches -1.
        If GSTInvPrice = True Then 'Inclusive Pricing
          partSubtotal = partTotal / ((100 + PrimaryGSTRate) / 100)
          partSalestax = partTotal / ((100 + PrimaryGSTRate) / 100) * PrimaryGSTRate / 100
        Else
          partSubtotal = partTotal
          partSalestax = partTotal * (PrimaryGSTRate / 100)
        End If
      End If
      'LABOUR STUFF
      labourTotal = Val(getO(pbsO, 1, "Labour"))
      laboursalestax = 0
      laboursubtotal = labourTotal 'Labour exclusive of salestax
      If laboursubtotal > 0 And Custset.Fields("GSTExempt").Value = False Then
        If GSTInvPrice = True Then 'Inclusive Pricing
          laboursubtotal = labourTotal / ((100 + PrimaryGSTRate) / 100)
          laboursalestax = labourTotal / ((100 + PrimaryGSTRate) / 100) * PrimaryGSTRate / 100
        Else
          laboursubtotal = labourTotal
          laboursalestax = labourTotal * (PrimaryGSTRate / 100)
        End If
      End If
      'FREIGHT STUFF
      freightTotal = Val(getO(pbsO, 1, "Freight"))
      freightSalestax = 0
      freightSubtotal = freightTotal 'Freight exclusive of salestax
      If freightSubtotal > 0 And Custset.Fields("GSTExempt").Value = False Then
        If GSTInvPrice = True Then 'Inclusive Pricing
          freightSubtotal = freightTotal / ((100 + PrimaryGSTRate) / 100)
          freightSalestax = freightTotal / ((100 + PrimaryGSTRate) / 100) * PrimaryGSTRate / 100
        Else
          freightSubtotal = freightTotal
          freightSalestax = freightTotal * (PrimaryGSTRate / 100)
        End If
      End If
      ' On a repost with a UID, the server posting date is overridden by the document's due date.
      If _PostingUID > 0 Then PBSDateDT = DueDateDT 'Allows dates to be overwritten if Create Posting at branch.
      ' A non-date PayDate leaves PayDateDT as the default Date.
      If IsDate(getO(pbsO, 1, "PayDate")) Then PayDateDT = getO(pbsO, 1, "PayDate") Else PayDateDT = Nothing
      Note = Trim(getO(pbsO, 1, "Note"))
      COReference = Trim(getO(pbsO, 1, "COReference"))
      InvType = Trim(getO(pbsO, 1, "InvType"))
      ' A non-empty ID marks a recalled document, which is reversed inside the transaction before
      ' stock is updated.
      RecalledID = Trim(getO(pbsO, 1, "ID"))
      RoundTo = Val(Infoset.Fields("RoundTo").Value & "")
      CsgnFrom = CsgnList
      CsgnTo = ""
      ApplyInvoiceNo = Trim(getO(pbsO, 1, "ApplyInvoiceNo"))
      Dim s1 As New Stopwatch
      s1.Start()
      'UPDATE INFO
      If _PostingUID = 0 And IsDate(getO(pbsO, 1, "PbsDate")) And IsDate(PBSDateDT) Then
        Dim tmpPbsDate As Date = getO(pbsO, 1, "PbsDate")
        If Not Month(PBSDateDT) = Month(tmpPbsDate) Or Not Year(PBSDateDT) = Year(tmpPbsDate) Then
          Throw New Exception("Server Date:" & PBSDateDT.ToString("dd/MMM/yyyy") & " is in a different month to client date:" & tmpPbsDate.ToString("dd/MMM/yyyy"))
        End If
      End If
      ' Duplicate guard. It fetches the newest IE transaction for this customer and due date, and
      ' rejects the post when that row's BatchID equals the incoming BatchID. Activated999 chooses
      ' between the PBO and PBS tables.
      If _PostingUID = 0 Then
        Dim sqlstr As String
        If Activated999 Then sqlstr = "Select top 1 CustCode,PackSlip,OrderNo,Total,PbsTime,BatchID from PBO.Pbstrans" & " where duedate = #" & DueDateDT.ToString("dd/MMM/yyyy") & "# " Else sqlstr = "Select top 1 CustCode,PackSlip,OrderNo,Total,PbsTime,BatchID from PBS.Pbstrans" & " where duedate = #" & DueDateDT.ToString("dd/MMM/yyyy") & "# "
        ' Single quotes are doubled so a customer code containing an apostrophe stays inside the
        ' SQL literal.
        sqlstr += "and CustCode ='" & Replace(getO(pbsO, 1, "CustCode"), "'", "''") & "' and trntype = 'IE' order By UID Desc"
        sqlstr = setDBOpenString(sqlstr, dbLocation)
        ' This local recordset shadows the Infoset field, which stays open and is not touched
        ' here.
        Dim Infoset As Microsoft.Office.Interop.Access.Dao.Recordset = Pbsdb.OpenRecordset(sqlstr)
        If Infoset.RecordCount > 0 Then
          If Trim(Infoset.Fields("CustCode").Value & "") = Trim(getO(pbsO, 1, "CustCode")) Then
            If Trim(getO(pbsO, 1, "BatchID")) > "0" Then
              If Trim(Infoset.Fields("BatchID").Value & "") = Trim(getO(pbsO, 1, "BatchID")) Then
                Infoset.Close()
                Throw New Exception("Duplicate: This Invoice has already processed so it was not updated again. If this continues to happen please advise MelviZo...")
              End If
            End If
          End If
        End If
        Infoset.Close()
      End If
      ' With consignment on and an area given, the area must exist in CsgnArea or the post stops
      ' before any write.
      If CsgnYN And CsgnList > "" Then
        Dim sqlstr As String = "Select Area from CsgnArea where Area = '" & Replace(CsgnList, "'", "''") & "'"
        Dim Areaset As Microsoft.Office.Interop.Access.Dao.Recordset = Pbsdb.OpenRecordset(sqlstr)
        If Areaset.RecordCount = 0 Then
          Areaset.Close()
          Throw New Exception("Area: " & CsgnList & " is not a valid Branch/Csgn Area...")
        End If
        Areaset.Close()
      End If
      'Update Type,InvoiceNo use necessary Invoice No for "J" Receipts
      DBEngine.BeginTrans()
      DBBeginTrans = -1
      ' Other InvType values leave InvoiceNo unchanged.
      If InvType = "I" Then InvoiceNo = NextNumberSeriesDAO("I", 0)
      If InvType = "C" Then InvoiceNo = NextNumberSeriesDAO("C", 0)
      If InvType = "Q" Then InvoiceNo = NextNumberSeriesDAO("Q", 0)
      If InvType = "J" Then InvoiceNo = NextNumberSeriesDAO("J", 0)
      Status = "Updating Info..."
      ' Each step returns False on failure, which is turned into an exception carrying
      ' PBS.errorMessage so the catch block rolls back the whole transaction.
      If Not InfoUpdateDAO() Then Throw New Exception("Error-InfoUpdate " & PBS.errorMessage)
      If RecalledID > "" Then
        Status = "Reversing JC/QT..."
        If Not UndoJCQTDAO(RecalledID) Then Throw New Exception("Error-Reverse JC/QT " & PBS.errorMessage)
      End If
      Status = "Updating Products..."
      If Not StkUpdateDAO() Then Throw New Exception("Error-StkUpdate " & PBS.errorMessage)
      If Not PbsUpdateDAO() Then Throw New Exception("Error-PBSUpdate " & PBS.errorMessage)
      If Not VehicleUpdateDAO() Then Throw New Exception("Error-VehicleUpdate " & PBS.errorMessage)
      If InvType = "I" Or InvType = "C" Then
        Status = "Updating Customers..."
        If Not CustomerUpdateDAO() Then Throw New Exception("Error-CustUpdate " & PBS.errorMessage)
      End If
      If InvType = "I" Or InvType = "C" Then
        Status = "Updating Mech Performance ..."
        If Not MechPerfUpdateDAO() Then Throw New Exception("Error-MechPerfUpdate " & PBS.errorMessage)
      End If
      Status = "Deleting Order ..."
      If Not PbsDeleteDAO() Then Throw New Exception("Error-PBSDelete " & PBS.errorMessage)
      Status = "Finalising Update ..."
      EditRec(Businfoset)
      ' A first post increments the counter and adopts it, so 41 becomes 42. A repost only raises
      ' the counter when its UID is higher, so the counter never goes backwards.
      If _PostingUID = 0 Then 'If first post, set the uids to same value.
        Businfoset.Fields("LastPostingUID").Value = Val(Businfoset.Fields("LastPostingUID").Value & "") + 1
        _PostingUID = Businfoset.Fields("LastPostingUID").Value
      Else
        If _PostingUID > Val(Businfoset.Fields("LastPostingUID").Value & "") Then Businfoset.Fields("LastPostingUID").Value = _PostingUID
      End If
      UpdateRec(Businfoset)
      ' Cleared before commit, so failures in the GL stage or in closing recordsets do not call
      ' Rollback once the transaction has ended.
      DBBeginTrans = 0
      DBEngine.CommitTrans()
      'Delete the stktrans off the manufacture assembly in final stage so it doesn't have primary key problems when doing "Manufacture" bulk transaction types
      Try
        ' Runs outside the transaction, and any error from it is ignored.
        Pbodb.Execute("Delete from Stktrans where ID = 'XX'")
      Catch ex As Exception
      End Try
      s1.Stop()

      'UPDATE GL
      Dim GLDU As Boolean = False
      ' Only the first GLInfo row is read; an empty table leaves GL posting off.
      Dim ql As Microsoft.Office.Interop.Access.Dao.Recordset = Pbsdb.OpenRecordset("Select GLDirectUpdate from GLInfo")
      If ql.RecordCount > 0 Then
        ql.MoveFirst()
        GLDU = ql.Fields("GLDirectUpdate").Value
      End If
      ql.Close()
      ' Recordsets are closed before the GL post runs.
      If Not CloseRecordsets() Then Throw New Exception("Error-Closing Recordsets " & PBS.errorMessage)
      If GLDU = True Then
        Dim gl As New UpdateGL
        gl.dbLocation = dbLocation
        Dim glUpdate As String = gl.GLPost(dbLocation, _TransactionID, 0, False)
        ' A GLPost result that starts with "!" is carried into Status, matching the error
        ' convention used in the catch block.
        If Microsoft.VisualBasic.Left(glUpdate, 1) = "!" Then
          Status = "Completed:" & glUpdate
        Else
          Status = "Completed..."
        End If
      Else
        Status = "Completed..."
      End If
    Catch ex1 As Exception
      ' Logs the failure, rolls back only if the transaction is still open, closes the recordsets
      ' and reports the message with a "!" prefix.
      PBS.LogError(Me.GetType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod.Name, ex1.Message & " : " & _dxTransaction)
      If DBBeginTrans = -1 Then DBEngine.Rollback()
      CloseRecordsets()
      Status = "!" & ex1.Message
    End Try
  End Sub

End Class

End Namespace
