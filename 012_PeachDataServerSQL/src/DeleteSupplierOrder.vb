''' <summary>
''' Deletes one supplier-order stock transaction and reverses its effect on on-order figures. A
''' caller sets dbLocation and dxTransaction, then calls ProcessTransaction, which takes the id and
''' passes it to DeleteSupplierOrderSQL. That method reads settings, opens a database transaction,
''' lowers product and (with consignment on) per-area supplier-order quantities and values, marks
''' matching supplier-order lines deleted, removes the Stktrans and Pbstrans rows, increments
''' BusInfo.LastPostingUID and commits. Results reach the caller only through Status, with failures
''' prefixed "!".
''' </summary>
Class DeleteSupplierOrder
#Region "Public Properties"
    Public Event StatusChanged(ByVal value As String)


    Public Property dbLocation As String
    Public Property dxTransaction As String

    Private _Status As String
    Public Property Status() As String
        Get
            Return _Status
        End Get
        Set(ByVal value As String)
            ' StatusChanged fires only when the text actually changes, so setting the same status
            ' twice raises one event.
            If value <> _Status Then
                RaiseEvent StatusChanged(value)
            End If
            _Status = value
        End Set
    End Property
    Public Property TransactionID As String
    Public Property PostingUID As Double

#End Region
#Region "Private data"

    Private DBBeginTrans As Boolean
    Private dbOpen As Boolean = False
    Private sqldb As New SQLDBConn
    Private strUpdate As String = "", strFields As String = ""
    Private UpdatedRecords As Integer
    Private trnID As String = ""
    Private PBSDateDT, DueDateDT, EntryDateDT, PayDateDT As Date
    Private PbsinfoDS As New DataSet
    Private InfoDS As New DataSet
    Private BusinfoDS As New DataSet
    Private PbsDate, CsgnWH As String
    Private CsgnYN, GSTIncPrice As Boolean
    Private recBatchNo As Double
    Private trnSource As String = "v12"
#End Region

    Public Sub ProcessTransaction()
        Try
            ' Only the first "~"-separated field is used, e.g. "1234~abc" gives "1234".
            Dim args() As String = _dxTransaction.Split("~")
            Dim dxID = args(0)

            If sqldb.testOnly = True Then
                DeleteLOGSQL()
            End If

            ' Any non-empty id goes on to the delete; an empty one only sets a status and touches
            ' no data.
            If dxID > "" Then
                DeleteSupplierOrderSQL(dxID)
            Else
                Status = "Empty dxTransaction ..."
            End If

        Catch ex As Exception
            LogError(Me.GetType().Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message)
            Status = "!" & ex.Message
        End Try
    End Sub
    Private Sub DeleteSupplierOrderSQL(dxID)
        Try
            Dim idValue As Long
            ' The id is trimmed and parsed as an invariant-culture integer, then rewritten, so "
            ' 0042 " becomes "42" before it is put into SQL text; non-numeric input throws before
            ' the database is opened.
            If Not Long.TryParse(Trim$(dxID & ""), System.Globalization.NumberStyles.Integer, System.Globalization.CultureInfo.InvariantCulture, idValue) Then
                Throw New Exception("Invalid transaction id: " & dxID)
            End If
            dxID = idValue.ToString(System.Globalization.CultureInfo.InvariantCulture)

            If Not sqldb.open(dbLocation, "") Then Throw New Exception(sqldb.ErrorMessage)
            ' dbOpen is set only after a successful open, so the catch block closes only a
            ' connection that exists.
            dbOpen = True
            InfoDS = sqldb.getData("Select PbsDate,CsgnWH,CsgnYN,RoundTo,BOSystem,CutYN,PeriodNo,YearNo,COSupply,AutoKit,KitFromCsgn from Info", "")
            PbsinfoDS = sqldb.getData("Select GSTIncPrice,SupressKitTrn,ActivePartsOnly,EnforceInvoiceSalesperson,GLSalesYN,IndustryStyle,KitCheckStockLvl,TaxRateA,TaxRateB,TaxRateC,TaxRateD,TaxRateE,TaxRateG,TaxRateG,TaxRateH,KitCheckStockLvl from PbsInfo", "")
            BusinfoDS = sqldb.getData("Select TrackSerialNumbers,ReCostItem,SyncLocationQty,SalesIncludeUsage,TIUsage,IECOZero,RewardPointsperDollar,CsgnInvoiceNumbers from BusInfo", "")

            ' Settings come from the first row only; an empty Info table throws here and is
            ' reported through Status.
            PbsDate = Trim$(InfoDS.Tables(0).Rows(0).Item("PbsDate") & "")
            CsgnYN = InfoDS.Tables(0).Rows(0).Item("CsgnYN")
            CsgnWH = Trim$(InfoDS.Tables(0).Rows(0).Item("CsgnWH") & "")
            ' Any non-zero numeric value counts as true; a blank or null field gives Val("") = 0,
            ' so false.
            GSTIncPrice = IIf(Val(PbsinfoDS.Tables(0).Rows(0).Item("GSTIncPrice") & "") = 0, False, True)
            PBSDateDT = InfoDS.Tables(0).Rows(0).Item("PbsDate")
            _TransactionID = dxID

            If isSQLServer Then
                strUpdate = "BEGIN TRANSACTION"
                If Not sqldb.UpdateData(strUpdate) Then Throw New Exception(sqldb.ErrorMessage)
                strUpdate = "SET ANSI_WARNINGS OFF"
                If Not sqldb.UpdateData(strUpdate) Then Throw New Exception(sqldb.ErrorMessage)
            ElseIf isMYSQL Then
                strUpdate = "START TRANSACTION"
                If Not sqldb.UpdateData(strUpdate) Then Throw New Exception(sqldb.ErrorMessage)
            End If
            ' DBBeginTrans tells the catch block whether a rollback is needed.
            DBBeginTrans = True

            strUpdate = ""
            strFields = ""

            ' These updates join Stktrans for the ordered quantity, so they must run before that
            ' row is deleted. Example: SuppOrdQty 10, Ord 4, AveCost 2.5 gives quantity 6 and
            ' value (10 - 4) * 2.5 = 15; the value expression repeats the subtraction because it
            ' reads the pre-update quantity.
            strFields += "Product.SuppOrdQty = IsNull(Product.SuppOrdQty,0) - Stktrans.Ord"
            strFields += ",Product.SuppOrdVal = (IsNull(Product.SuppOrdQty,0) - Stktrans.Ord) * Product.AveCost"

            strUpdate = "Update Product set " & strFields & " from Product inner Join Stktrans on Stktrans.Part = Product.Part"
            strUpdate &= " where Stktrans.id =" & fnDlm(dxID, False)

            If Not sqldb.UpdateData(strUpdate) Then Throw New Exception(sqldb.ErrorMessage)

            ' With consignment on, the per-area row matching the part and the transaction's
            ' FromArea is reduced the same way, still costed at Product.AveCost.
            If CsgnYN Then
                strFields = ""
                strFields += "ProdCsgn.SuppOrdQty = IsNull(ProdCsgn.SuppOrdQty,0) - Stktrans.Ord"
                strFields += ",ProdCsgn.SuppOrdVal = (IsNull(ProdCsgn.SuppOrdQty,0) - Stktrans.Ord) * Product.AveCost"

                strUpdate = "Update ProdCsgn set " & strFields & " from Product inner Join Stktrans on Product.Part = Stktrans.Part inner " &
                    " join ProdCsgn on (ProdCsgn.Part = Stktrans.Part and ProdCsgn.Area = Stktrans.FromArea)"
                strUpdate &= " where Stktrans.id =" & fnDlm(dxID, False)
                If Not sqldb.UpdateData(strUpdate) Then Throw New Exception(sqldb.ErrorMessage)

            End If
            strUpdate = ""
            ' Supplier-order lines are matched by supplier code (Stktrans.Reference), order number
            ' and part, and are flagged 'DEL' rather than removed.
            strUpdate &= " Update SOInv set SOInv.Status='DEL' from SOInv inner Join Stktrans on SOInv.SuppCode = Stktrans.Reference"
            strUpdate &= " where Stktrans.id =" & fnDlm(dxID, False) & " and SOInv.OrderNumber=Stktrans.OrderNo and SOInv.Part=Stktrans.Part"
            If Not sqldb.UpdateData(strUpdate) Then Throw New Exception(sqldb.ErrorMessage)

            strUpdate = ""
            ' The Stktrans row is deleted only after every statement that joins on it has run.
            strUpdate = strUpdate & " Delete Stktrans where ID =" & fnDlm(dxID, False)
            If Not sqldb.UpdateData(strUpdate) Then Throw New Exception(sqldb.ErrorMessage)

            strUpdate = ""
            strUpdate = strUpdate & " Delete Pbstrans where ID =" & fnDlm(dxID, False)
            If Not sqldb.UpdateData(strUpdate) Then Throw New Exception(sqldb.ErrorMessage)

            strUpdate = "Update BusInfo set LastPostingUID=LastPostingUID + 1"
            If Not sqldb.UpdateData(strUpdate) Then Throw New Exception(sqldb.ErrorMessage)

            If isSQLServer Then
                If Not sqldb.UpdateData("COMMIT TRANSACTION") Then Throw New Exception(sqldb.ErrorMessage)
            ElseIf isMYSQL Then
                If Not sqldb.UpdateData("COMMIT") Then Throw New Exception(sqldb.ErrorMessage)
            End If
            ' Cleared right after commit, so a failure while closing does not trigger a rollback.
            DBBeginTrans = False

            If Not sqldb.close Then Throw New Exception(sqldb.ErrorMessage)
            dbOpen = False
            Status = "Completed..."

        Catch ex As Exception
            LogError(Me.GetType().Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message)
            ' Rolls back only if a transaction was started and closes only an open connection,
            ' then reports the error through Status.
            If DBBeginTrans Then sqldb.UpdateData("ROLLBACK TRANSACTION")
            If dbOpen Then sqldb.close()
            Status = "!" & ex.Message
        End Try
    End Sub
End Class
