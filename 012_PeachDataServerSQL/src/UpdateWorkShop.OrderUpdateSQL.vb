' Posts a finished sales transaction's order lines against the order book and stock totals,
' choosing one of two paths from the BOSystem flag in the first row of InfoDS's first table. In
' both paths the Product (and, when CsgnYN is set, ProdCsgn) totals are adjusted first, because
' they read Stktrans.Ord and Price, which the later Stktrans changes overwrite or delete. Every
' statement is scoped to the TrnList rows for trnID and sent through writeD; any failure is thrown
' with PBS.errorMessage and handled by the one Catch, which logs it and returns False. Order
' header rows left with no Stktrans lines are removed at the end.
Partial Class UpdateWorkShop
    Private Function OrderUpdateSQL() As Boolean
        Try
            ' When BOSystem is False, each order line is reduced to its outstanding quantity in
            ' place; otherwise the original order line is removed and the outstanding quantity is
            ' moved into separate 'BO' backorder lines.
            If InfoDS.Tables(0).Rows(0).Item("BOSystem") = False Then '################# Backorderless changes 20081002
                sqlFields = ""
                ' Takes out the original ordered quantity and puts back what is still outstanding.
                ' For example, CustOrdQty 50, Stktrans.Ord 10 and TrnList.BkOrd 3 give 50 - 10 + 3
                ' = 43; at price 5 the value changes by -50 + 15.
                sqlFields &= "  Product.CustOrdQty = IsNull(Product.CustOrdQty,0) - Stktrans.Ord + TrnList.BkOrd"
                sqlFields &= "  ,Product.CustOrdVal = IsNull(Product.CustOrdVal,0) - Stktrans.Ord*Stktrans.Price + TrnList.BkOrd*TrnList.Price"
                ' Available stock is what is on hand less what is committed to customer orders and
                ' job cards, and LocalVal prices that at average cost.
                sqlFields &= "  ,Product.LocalQty = IsNull(Product.InStkQty,0) - IsNull(Product.CustOrdQty,0) - IsNull(Product.JCOrdQty,0)"
                sqlFields &= "  ,Product.LocalVal = Product.LocalQty* Product.AveCost"
                sqlUpdate = "Update Product inner join TrnList on Product.Part = TrnList.Part inner Join Stktrans on Stktrans.UID = TrnList.StktransUID set " & sqlFields
                ' Every trnID is quoted with doubled single quotes so it stays one SQL string
                ' literal. StktransUID > 0 keeps only lines linked to an existing order line.
                sqlUpdate &= " where TrnList.id ='" & Replace(trnID, "'", "''") & "' and TrnList.StktransUID >0"
                If Not writeD(sqlUpdate) Then Throw New Exception("Order Update:" & PBS.errorMessage)
                ' With consignment enabled, the same order adjustment is applied to the ProdCsgn
                ' row for the CsgnList area, so the per-area totals track the product totals.
                If CsgnYN Then
                    sqlFields = ""
                    sqlFields &= "  ProdCsgn.CustOrdQty = IsNull(ProdCsgn.CustOrdQty,0) - Stktrans.Ord + TrnList.BkOrd"
                    sqlFields &= "  ,ProdCsgn.CustOrdVal = IsNull(ProdCsgn.CustOrdVal,0) - Stktrans.Ord*Stktrans.Price + TrnList.BkOrd*TrnList.Price"
                    sqlUpdate = "Update ProdCsgn inner join TrnList on ProdCsgn.Part = TrnList.Part inner Join Stktrans on Stktrans.UID = TrnList.StktransUID"
                    sqlUpdate &= " inner Join Product on Product.Part =ProdCsgn.Part set " & sqlFields
                    sqlUpdate &= " where TrnList.id ='" & Replace(trnID, "'", "''") & "' and TrnList.StktransUID >0 "
                    sqlUpdate &= " and ProdCsgn.Area ='" & Replace(CsgnList, "'", "''") & "'"
                    If Not writeD(sqlUpdate) Then Throw New Exception("Order Csgn Update:" & PBS.errorMessage)
                End If
                ' This runs only after the Product and ProdCsgn updates, which still need the old
                ' Stktrans.Ord. The order line becomes an order for the outstanding quantity only,
                ' with nothing left on backorder.
                sqlUpdate = "Update Stktrans inner Join trnList on Stktrans.UID = TrnList.StktransUID set Stktrans.Ord = TrnList.BkOrd, Stktrans.Supp=TrnList.BkOrd, Stktrans.BkOrd=0"
                sqlUpdate &= " where TrnList.id ='" & Replace(trnID, "'", "''") & "' and TrnList.StktransUID >0"
                If Not writeD(sqlUpdate) Then Throw New Exception("Order Stktrans Update:" & PBS.errorMessage)
                ' A line whose outstanding quantity was 0 now has Ord and Supp of 0, so it is
                ' removed as fully supplied.
                sqlUpdate = "DELETE Stktrans from Stktrans inner Join TrnList on Stktrans.UID = TrnList.StktransUID"
                sqlUpdate &= " where TrnList.id ='" & Replace(trnID, "'", "''") & "' and TrnList.StktransUID >0 and Stktrans.Ord=0 and Stktrans.Supp=0 "
                If Not writeD(sqlUpdate) Then Throw New Exception("Order Stktrans Delete:" & PBS.errorMessage)
            Else

                sqlFields = ""
                ' In the backorder path, the whole original ordered quantity leaves the customer
                ' order totals. No remaining quantity is added back here, because it is recorded
                ' as backorder below.
                sqlFields &= "  Product.CustOrdQty = IsNull(Product.CustOrdQty,0) - Stktrans.Ord"
                sqlFields &= "  ,Product.CustOrdVal = IsNull(Product.CustOrdVal,0) - Stktrans.Ord*Stktrans.Price"
                sqlFields &= "  ,Product.LocalQty = IsNull(Product.InStkQty,0) - IsNull(Product.CustOrdQty,0) - IsNull(Product.JCOrdQty,0)"
                sqlFields &= "  ,Product.LocalVal = Product.LocalQty* Product.AveCost"
                sqlUpdate = "Update Product  inner Join TrnList on Product.Part = TrnList.Part inner Join Stktrans on Stktrans.UID = TrnList.StktransUID set " & sqlFields
                sqlUpdate &= " where TrnList.id ='" & Replace(trnID, "'", "''") & "' and TrnList.StktransUID >0"
                If Not writeD(sqlUpdate) Then Throw New Exception("BackOrder Stktrans:" & PBS.errorMessage)

                sqlFields = ""
                ' This must run before the Stktrans delete further down, because it joins
                ' the order lines that the delete removes.
                sqlFields &= " Product.BkOrdQty = IsNull(Product.BkOrdQty,0) + TrnList.BkOrd"
                sqlFields &= "  ,Product.BkOrdVal = IsNull(Product.BkOrdVal,0) + TrnList.BkOrd*TrnList.Price"
                sqlUpdate = "Update Product  inner Join TrnList on Product.Part = TrnList.Part inner Join Stktrans on Stktrans.UID = TrnList.StktransUID set " & sqlFields
                ' This filter uses BkOrd > 0 instead of StktransUID. The inner join to Stktrans
                ' still limits it to lines linked to an order line.
                sqlUpdate &= " where TrnList.id ='" & Replace(trnID, "'", "''") & "' and TrnList.BkOrd >0"
                If Not writeD(sqlUpdate) Then Throw New Exception("Order Update:" & PBS.errorMessage)
                If CsgnYN Then
                    sqlFields = ""
                    sqlFields &= "  ProdCsgn.CustOrdQty = IsNull(ProdCsgn.CustOrdQty,0) - Stktrans.Ord"
                    sqlFields &= "  ,ProdCsgn.CustOrdVal = IsNull(ProdCsgn.CustOrdVal,0) - Stktrans.Ord*Stktrans.Price"
                    sqlFields &= "  ,ProdCsgn.BkOrdQty = IsNull(ProdCsgn.BkOrdQty,0) + TrnList.BkOrd"
                    sqlFields &= "  ,ProdCsgn.BkOrdVal =IsNull( ProdCsgn.BkOrdVal,0) + TrnList.BkOrd*TrnList.Price"
                    ' These are the consignment equivalents of the two Product updates, limited to
                    ' the CsgnList area and done in one statement.
                    sqlUpdate = "Update ProdCsgn  inner Join TrnList on ProdCsgn.Part = TrnList.Part inner Join Stktrans on Stktrans.UID = TrnList.StktransUID set " & sqlFields
                    sqlUpdate &= " where TrnList.id ='" & Replace(trnID, "'", "''") & "' and TrnList.StktransUID >0 and Area ='" & Replace(CsgnList, "'", "''") & "'"
                    If Not writeD(sqlUpdate) Then Throw New Exception("Order Csgn Update:" & PBS.errorMessage)
                    sqlUpdate &= " where TrnList.id ='" & Replace(trnID, "'", "''") & "' and TrnList.StktransUID >0"
                    sqlFields = ""
                    sqlFields &= "ProdCsgn.BkOrdQty = IsNull(ProdCsgn.BkOrdQty,0) + Stktrans.BkOrd"
                    sqlFields &= " ,ProdCsgn.BkOrdVal = IsNull(ProdCsgn.BkOrdVal,0) + Stktrans.BkOrd*Stktrans.Price"
                    sqlUpdate = "Update ProdCsgn  inner Join TrnList on ProdCsgn.Part = TrnList.Part inner Join Stktrans on Stktrans.UID = TrnList.StktransUID set " & sqlFields
                    sqlUpdate &= " where TrnList.id ='" & Replace(trnID, "'", "''") & "' and TrnList.BkOrd >0"
                End If
                ' Unlike the non-backorder path, every linked order line is deleted, whatever its
                ' quantities. Any outstanding quantity is re-created as a new 'BO' line by the
                ' insert that follows.
                sqlUpdate = "DELETE Stktrans from Stktrans inner Join TrnList on Stktrans.UID = TrnList.StktransUID"
                sqlUpdate &= " where TrnList.id ='" & Replace(trnID, "'", "''") & "' and TrnList.StktransUID >0 "
                If Not writeD(sqlUpdate) Then Throw New Exception("Order Stktrans Delete:" & PBS.errorMessage)

                ' The column list must stay in the same order as the values appended to the Select
                ' below.
                sqlFields = "ID,TrnType,Lne,Part,Desc,Ord,Supp,BkOrd,TaxCode,RefPrice,Disc,Price,Nett,Cost,Profit"
                sqlFields &= ",SerialNo,RefNote,PartsLabour,PreTaxPrice,TaxPrice,Freight,SalesTax"
                sqlFields &= ",Reference,OrderNo,InvNo,PackSlip,DueDate,SalesMan,DeptCode,UserID,TaxStatus"
                sqlFields &= ",Hour,BatchNo,EnteredFrom,FromArea,ToArea"
                sqlFields = PBS.fieldDlm(sqlFields)
                sqlUpdate = "Insert into Stktrans (" & sqlFields & ")"
                ' Each new line's ID is 'BO' followed by the trimmed invoice number, and its
                ' TrnType is 'BO'. Ord and Supp are 0 and the outstanding quantity goes into
                ' BkOrd.
                sqlUpdate &= " Select 'BO" & Replace(Trim(InvoiceNo), "'", "''") & "'"
                sqlUpdate &= ",'BO'"
                sqlUpdate &= ",TrnList.Lne"
                sqlUpdate &= ",TrnList.Part"
                sqlUpdate &= ",TrnList.[Desc]"
                sqlUpdate &= ",0"
                sqlUpdate &= ",0"
                sqlUpdate &= ",TrnList.BkOrd"
                sqlUpdate &= ",TrnList.TaxCode"
                sqlUpdate &= ",TrnList.RefPrice"
                sqlUpdate &= ",TrnList.Disc"
                sqlUpdate &= ",TrnList.Price"
                sqlUpdate &= ",TrnList.Nett"
                sqlUpdate &= ",TrnList.Cost"
                sqlUpdate &= ",TrnList.Profit"
                sqlUpdate &= ",TrnList.SerialNo"
                sqlUpdate &= ",TrnList.RefNote"
                sqlUpdate &= ",TrnList.PartsLabour"
                sqlUpdate &= ",TrnList.PreTaxPrice"
                sqlUpdate &= ",TrnList.TaxPrice"
                sqlUpdate &= ",TrnList.Freight"
                sqlUpdate &= ",TrnList.SalesTax"
                ' The header values (customer, order number, packing slip, salesman, department
                ' and user) come from row 1 of pbsO, so they are the same on every inserted line.
                sqlUpdate &= ",'" & Replace(Trim(PBS.getO(pbsO, 1, "CustCode")), "'", "''") & "'"
                sqlUpdate &= ",'" & Replace(Trim(PBS.getO(pbsO, 1, "OrderNo")), "'", "''") & "'"
                sqlUpdate &= ",'" & Replace(Trim(InvoiceNo), "'", "''") & "'"
                sqlUpdate &= ",'" & Replace(Trim(PBS.getO(pbsO, 1, "PackSlip")), "'", "''") & "'"
                sqlUpdate &= ",'" & DueDateDT.ToString(PBS.dateFormat) & "'"
                sqlUpdate &= ",'" & Replace(Trim(PBS.getO(pbsO, 1, "SalesMan")), "'", "''") & "'"
                sqlUpdate &= ",'" & Replace(Trim(PBS.getO(pbsO, 1, "DeptCode")), "'", "''") & "'"
                sqlUpdate &= ",'" & Replace(Trim(PBS.getO(pbsO, 1, "UserID")), "'", "''") & "'"
                ' TaxStatus keeps only the first character of the header's TaxNumber.
                sqlUpdate &= ",'" & Replace(Left(PBS.getO(pbsO, 1, "TaxNumber"), 1), "'", "''") & "'"
                ' Hour stores the current clock hour (0 to 23), BatchNo takes recBatchNo, and
                ' EnteredFrom is fixed as 'IE'.
                sqlUpdate &= "," & Hour(Now)
                sqlUpdate &= "," & recBatchNo
                sqlUpdate &= ",'IE'"
                sqlUpdate &= ",'" & Replace(CsgnFrom, "'", "''") & "'"
                sqlUpdate &= ",'" & Replace(CsgnTo, "'", "''") & "'"
                ' The inner join to Product means a line is copied only if its part exists in
                ' Product. Only lines with outstanding quantity get a backorder row.
                sqlUpdate &= " from TrnList inner join Product on Product.Part = TrnList.Part where TrnList.id ='" & Replace(trnID, "'", "''") & "'"
                sqlUpdate &= " and TrnList.BkOrd > 0"
                If Not writeD(sqlUpdate) Then Throw New Exception("BackOrder Update:" & PBS.errorMessage)
            End If '################ Backorderless changes 20081002
            ' This runs in both paths. It deletes the customer's 'CO' order headers that no longer
            ' have any Stktrans row with the same id, which happens once all their lines have been
            ' supplied or moved to backorder.
            sqlUpdate = "Delete pbstrans from pbstrans left join stktrans on pbstrans.id=stktrans.id where pbstrans.custcode = '" & Replace(Trim(PBS.getO(pbsO, 1, "CustCode")), "'", "''") & "' and pbstrans.id like 'CO%' and stktrans.id is null"
            If Not writeD(sqlUpdate) Then Throw New Exception("Order Deletion:" & PBS.errorMessage)

            Return True
        Catch ex As Exception
            ' The log entry names the class and this method. Callers get False and can read the
            ' reason from PBS.errorMessage.
            PBS.LogError(Me.GetType.Name & " : " & Reflection.MethodBase.GetCurrentMethod.Name, ex.Message)
            PBS.errorMessage = ex.Message
            Return False
        End Try
    End Function
End Class
