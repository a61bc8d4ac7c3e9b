''' <summary>
''' Deletes one customer-order stock transaction and reverses its effects, all inside one database
''' transaction. ProcessTransaction takes the caller-set dxTransaction, uses its first "~"-separated
''' field as the transaction id, and hands that id to DeleteCustomerOrderSQL. That method opens the
''' database at dbLocation, reads settings, and lowers the order quantity and value on Product, and
''' on ProdCsgn when consignment is active. It then marks matching COInv rows 'DEL', deletes the
''' Stktrans and Pbstrans rows, bumps LastPostingUID and commits. Results and errors reach the
''' caller through Status and the StatusChanged event, with error text prefixed by "!".
''' </summary>
Class DeleteCustomerOrder
    Public Event StatusChanged(ByVal value As String)
    Dim DBBeginTrans As Boolean
    Dim dbOpen As Boolean = False
    Dim sqldb As SQLDBConn = New SQLDBConn
    Dim strUpdate As String = ""
    Dim sqlFields As String = ""

    Dim UpdatedRecords As Integer
    Public Property dbLocation As String
    Public Property dxTransaction As String
    Private _Status As String
    Public Property Status As String
        Get
            Return _Status
        End Get
        Set(ByVal value As String)
            ' The event fires before _Status is updated, so a handler reading Status still sees
            ' the old text, and setting the same text twice raises no second event.
            If value <> _Status Then RaiseEvent StatusChanged(value)
            _Status = value
        End Set
    End Property

    Public Property TransactionID As String
    Public Property PostingUID As Double
    Dim trnID As String = ""
    Dim PBSDateDT As Date
    Dim DueDateDT As Date
    Dim EntryDateDT As Date
    Dim PayDateDT As Date
    Dim PbsinfoDS As New DataSet
    Dim InfoDS As New DataSet
    Dim BusinfoDS As New DataSet

    Dim PbsDate As String         'date MM/DD/YYYY
    Dim CsgnWH As String          'TransPbs.WH, Kit items assigned to CSGN by deafult instead of working area
    Dim CsgnYN As Boolean         'Info.CsgnYN true if CSGN is active
    Dim GSTIncPrice As Boolean  'Pbsinfo.GSTIncPrice if true, Prices include Tax
    Dim recBatchNo As Double

    Private trnSource As String = "v12"
    ''' <summary>
    ''' This method should be called from the program requiring this method
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub ProcessTransaction()
        Try

            ' Only the first field is used; any further "~" fields are ignored.
            Dim strAllData() As String = _dxTransaction.Split("~"c)
            Dim dxID As String = strAllData(0)
            If sqldb.testOnly Then DeleteLOGSQL()
            If dxID > "" Then
                DeleteCustomerOrderSQL(dxID)
            Else
                Status = "Empty dxTransaction ..."
            End If

        Catch ex As Exception
            ' DeleteCustomerOrderSQL catches its own errors, so this handler mostly sees failures
            ' from splitting or indexing dxTransaction.
            LogError(Me.GetType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message)
            Status = "!" & ex.Message
        End Try
    End Sub

    ''' <summary>
    ''' dxID has no declared type, so it arrives as Object.
    ''' </summary>
    Private Sub DeleteCustomerOrderSQL(dxID)
        Try
            If Not sqldb.open(dbLocation, "") Then
                Throw New Exception(sqldb.ErrorMessage)
            Else
                dbOpen = True
            End If

            ' Each settings query is read through Rows(0) below, so an empty table throws and is
            ' caught before any transaction starts.
            InfoDS = sqldb.getData("Select PbsDate,CsgnWH,CsgnYN,RoundTo,BOSystem,CutYN,PeriodNo,YearNo,COSupply,AutoKit,KitFromCsgn from Info", "")
            PbsinfoDS = sqldb.getData("Select GSTIncPrice,SupressKitTrn,ActivePartsOnly,EnforceInvoiceSalesperson,GLSalesYN,IndustryStyle,KitCheckStockLvl,TaxRateA,TaxRateB,TaxRateC,TaxRateD,TaxRateE,TaxRateG,TaxRateG,TaxRateH,KitCheckStockLvl from PbsInfo", "")
            BusinfoDS = sqldb.getData("Select TrackSerialNumbers,ReCostItem,SyncLocationQty,SalesIncludeUsage,TIUsage,IECOZero,RewardPointsperDollar,CsgnInvoiceNumbers from BusInfo", "")

            ' Appending "" turns a DBNull into text before Trim, so a null date becomes empty
            ' rather than an error.
            PbsDate = Trim(InfoDS.Tables(0).Rows(0).Item("PbsDate") & "")              'date MM/DD/YYYY
            CsgnYN = InfoDS.Tables(0).Rows(0).Item("CsgnYN") 'Info.CsgnYN true if CSGN is active
            CsgnWH = Trim(InfoDS.Tables(0).Rows(0).Item("CsgnWH") & "") 'TransPbs.WH, Kit items assigned to CSGN by deafult instead of working area
            ' Val turns the stored flag into a number, and that number becomes a Boolean, so any
            ' nonzero value means True and a null gives 0, which means False.
            GSTIncPrice = Val(PbsinfoDS.Tables(0).Rows(0).Item("GSTIncPrice") & "")   'Pbsinfo.GSTIncPrice if true, Prices include Tax
            ' Unlike the line above, this reads PbsDate straight into a Date, so a null value
            ' throws here.
            PBSDateDT = InfoDS.Tables(0).Rows(0).Item("PbsDate")
            _TransactionID = dxID
            If isSQLServer Then 'Start an SQL transaction so the any errors will reverse the tranaction
                strUpdate = "BEGIN TRANSACTION"
                If Not sqldb.UpdateData(strUpdate) Then
                    Throw New Exception(sqldb.ErrorMessage)
                End If
                strUpdate = "SET ANSI_WARNINGS OFF" 'sett off the warning that a value is NULL
                If Not sqldb.UpdateData(strUpdate) Then
                    Throw New Exception(sqldb.ErrorMessage)
                End If
            ElseIf isMYSQL Then
                strUpdate = "START TRANSACTION"
                If Not sqldb.UpdateData(strUpdate) Then
                    Throw New Exception(sqldb.ErrorMessage)
                End If
            End If
            ' From here the catch block knows it must roll back.
            DBBeginTrans = True


            'Reduce the customer order quantity and value

            strUpdate = ""
            sqlFields = ""
            ''*** 1. PRODUCT Adjustment.
            sqlFields &= "Product.CustOrdQty = IsNull(Product.CustOrdQty,0) - Stktrans.Ord" 'adjust the customer order quantity
            sqlFields &= ",Product.CustOrdVal = IsNull(Product.CustOrdVal,0) - Stktrans.Ord*Stktrans.Price" 'adjust the customer order value
            ' The Stktrans row's quantity and value are subtracted through a join on Part; for
            ' example, CustOrdQty 10, CustOrdVal 25, Ord 4 and Price 2.50 leave 6 and 15, and a
            ' null CustOrdQty is treated as 0, giving -4.
            strUpdate = "Update Product set " & sqlFields & " from Product inner Join Stktrans on Stktrans.Part = Product.Part"
            strUpdate &= " where Stktrans.id = " & fnDlm(dxID, False)
            If Not sqldb.UpdateData(strUpdate) Then
                Throw New Exception(sqldb.ErrorMessage)
            End If

            If CsgnYN Then
                sqlFields = ""
                ''*** 2. PRODCSGN Adjustment
                sqlFields &= "ProdCsgn.CustOrdQty = IsNull(ProdCsgn.CustOrdQty,0) - Stktrans.Ord" 'adjust the customer order quantity
                sqlFields &= ",ProdCsgn.CustOrdVal = IsNull(ProdCsgn.CustOrdVal,0) - Stktrans.Ord*Stktrans.Price" 'adjust the customer order value
                ' Consignment stock is matched by both part and the transaction's FromArea, so
                ' only that area's row changes.
                strUpdate = "Update ProdCsgn set " & sqlFields & " from ProdCsgn inner Join Stktrans on (ProdCsgn.Part = Stktrans.Part and ProdCsgn.Area = Stktrans.FromArea)"
                strUpdate &= " where Stktrans.id =" & fnDlm(dxID, False)
                If Not sqldb.UpdateData(strUpdate) Then
                    Throw New Exception(sqldb.ErrorMessage)
                End If

            End If

            'Mark the COInv records as deleted
            strUpdate = ""
            ' COInv rows are kept, not deleted; they are matched to the order by customer code
            ' (Stktrans.Reference), packing slip and part.
            strUpdate &= " Update COInv Set COInv.Status='DEL' from COInv inner Join Stktrans on COInv.CustCode = Stktrans.Reference"
            strUpdate &= " where Stktrans.id =" & fnDlm(dxID, False) & " and COInv.PackSlip=Stktrans.PackSlip and COInv.Part=Stktrans.Part"
            If Not sqldb.UpdateData(strUpdate) Then
                Throw New Exception(sqldb.ErrorMessage)
            End If

            ''*** 5. STKTRANS Delete
            strUpdate = ""
            ' The Stktrans row must go after the updates above, because each of them joins to it;
            ' deleting it first would leave them changing no rows.
            strUpdate &= " Delete Stktrans where ID =" & fnDlm(dxID, False)
            If Not sqldb.UpdateData(strUpdate) Then
                Throw New Exception(sqldb.ErrorMessage)
            End If

            strUpdate = ""
            strUpdate &= " Delete Pbstrans where ID =" & fnDlm(dxID, False)
            If Not sqldb.UpdateData(strUpdate) Then
                Throw New Exception(sqldb.ErrorMessage)
            End If

            ''*** 7. Business Set LastPostingUID
            strUpdate = "Update BusInfo set LastPostingUID=LastPostingUID + 1"
            ' Each completed deletion moves the counter on by one, for example from 500 to 501.
            If Not sqldb.UpdateData(strUpdate) Then
                Throw New Exception(sqldb.ErrorMessage)
            End If

            'do the final step before committing the complete transaction.
            If isSQLServer Then
                If Not sqldb.UpdateData("COMMIT TRANSACTION") Then Throw New Exception(sqldb.ErrorMessage)
            ElseIf isMYSQL Then
                If Not sqldb.UpdateData("COMMIT") Then Throw New Exception(sqldb.ErrorMessage)
            End If
            ' Cleared right after commit so that a later failure while closing does not try to
            ' roll back committed work.
            DBBeginTrans = False
            'all Done

            If Not sqldb.close() Then
                Throw New Exception(sqldb.ErrorMessage)
            Else
                dbOpen = False
            End If
            ' Reached only after commit and close both succeed.
            Status = "Completed..."

        Catch ex As Exception
            LogError(Me.GetType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message)
            ' The rollback undoes every statement since the transaction began, so the tables are
            ' not left half adjusted; Status is set only after this cleanup.
            If DBBeginTrans Then sqldb.UpdateData("ROLLBACK TRANSACTION")
            If dbOpen Then sqldb.close()
            Status = "!" & ex.Message
        End Try
    End Sub

End Class
