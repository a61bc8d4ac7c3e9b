' Posts a supplier consignment transaction and adjusts the stock records it touches. It copies
' TrnList lines into Stktrans, reduces outstanding supplier-order quantities and values on Product
' and ProdCsgn, and re-averages the cost of in-stock vehicles that share a make and model. Most
' jobs come in two forms: a DAO form that edits open recordsets (StkOrderSet, Prodset, CsgnSet,
' Pbsdb) and an SQL form that builds statement strings for writeD and getD. They share class state
' (sqlFields, sqlUpdate, trnID, recBatchNo, CsgnList, CsgnYN, Recall, errorMessage). Each returns
' True on success, or logs the exception, stores its text in errorMessage and returns False.
' TrnUpdateSQL and SOReduceSQL both read and write the Stktrans rows joined through
' TrnList.StktransUID, so the order a caller runs them in changes which Ord values SOReduceSQL
' sees.
Imports Microsoft.Office.Interop
Imports System.Reflection

Friend Partial Class UpdateSupplierCsgn

    Private Function TrnUpdateSQL() As Boolean
        Try
            ' The column list must stay in the same order as the values appended to the SELECT
            ' below, because INSERT ... SELECT matches columns by position, not by name.
            sqlFields = "ID,TrnType,Lne,Part,[Desc],Ord,Supp,BkOrd,TaxCode,RefPrice,Disc,Price,Nett,Cost,Profit,PackSize"
            sqlFields &= ",SerialNo,RefNote,PartsLabour,PreTaxPrice,TaxPrice,Freight,SalesTax,GST"
            sqlFields &= ",Reference,OrderNo,InvNo,PackSlip,DueDate,SalesMan,DeptCode,UserID,TaxStatus"
            sqlFields &= ",Hour,BatchNo,EnteredFrom,FromArea,ToArea"
            sqlUpdate = "Insert into Stktrans (" & sqlFields & ")"
            ' Str puts a leading space before positive numbers and Trim removes it, so batch 42
            ' gives the ID "SC42".
            sqlUpdate = sqlUpdate & " Select '" & "SC" & Trim(Str(recBatchNo)) & "'"
            sqlUpdate &= ",'" & "SC" & "'"
            sqlUpdate &= ",TrnList.Lne"
            sqlUpdate &= ",TrnList.Part"
            sqlUpdate &= ",TrnList.[Desc]"
            sqlUpdate &= ",TrnList.Ord"
            sqlUpdate &= ",TrnList.Supp"
            sqlUpdate &= ",TrnList.BkOrd"
            sqlUpdate &= ",TrnList.TaxCode"
            sqlUpdate &= ",TrnList.RefPrice"
            sqlUpdate &= ",TrnList.Disc"
            sqlUpdate &= ",TrnList.Price"
            sqlUpdate &= ",TrnList.Nett"
            sqlUpdate &= ",TrnList.Cost"
            sqlUpdate &= ",TrnList.Profit"
            ' TrnList's PkSize column feeds Stktrans.PackSize; the names differ, but the two lines
            ' up by position.
            sqlUpdate &= ",TrnList.PkSize"
            sqlUpdate &= ",TrnList.SerialNo"
            sqlUpdate &= ",TrnList.RefNote"
            sqlUpdate &= ",TrnList.PartsLabour"
            sqlUpdate &= ",TrnList.PreTaxPrice"
            sqlUpdate &= ",TrnList.TaxPrice"
            sqlUpdate &= ",TrnList.Freight"
            sqlUpdate &= ",TrnList.SalesTax"
            ' SalesTax is selected twice, so the GST column receives the same value as SalesTax.
            sqlUpdate &= ",TrnList.SalesTax"
            ' From here on the values are per-batch constants rather than TrnList columns, so
            ' every inserted line carries the same supplier, order, invoice, dates and user.
            sqlUpdate &= ",'" & Replace(Trim(SupplierCode), "'", "''") & "'"
            sqlUpdate &= ",'" & Replace(Trim(getO(pbsO, 1, "OrderNo")), "'", "''") & "'"
            sqlUpdate &= ",'" & Replace(Trim(getO(pbsO, 1, "InvNo")), "'", "''") & "'"
            sqlUpdate &= ",'" & Replace(Trim(getO(pbsO, 1, "PackSlip")), "'", "''") & "'"
            sqlUpdate &= ",'" & DueDateDT.ToString("dd/MMM/yyyy") & "'"
            sqlUpdate &= ",'" & Replace(Trim(getO(pbsO, 1, "SalesMan")), "'", "''") & "'"
            sqlUpdate &= ",'" & Replace(Trim(getO(pbsO, 1, "DeptCode")), "'", "''") & "'"
            sqlUpdate &= ",'" & Replace(Trim(getO(pbsO, 1, "UserID")), "'", "''") & "'"
            ' TaxStatus stores only the first character of TaxNumber.
            sqlUpdate &= ",'" & Replace(Left(getO(pbsO, 1, "TaxNumber"), 1), "'", "''") & "'"
            ' Hour(Now) records the current hour, 0 to 23, at the time the statement is built.
            sqlUpdate &= "," & Hour(Now)
            sqlUpdate &= "," & recBatchNo
            sqlUpdate &= ",'GI'"
            sqlUpdate &= ",'" & Replace(CsgnFrom, "'", "''") & "'"
            sqlUpdate &= ",'" & "" & "'"
            ' In recall mode only lines not yet linked to a Stktrans row (StktransUID = 0) are
            ' inserted; already-linked lines are refreshed by the UPDATE below, so no line is
            ' written twice.
            If Recall = "R" Then
                sqlUpdate &= " from TrnList where TrnList.id ='" & Replace(trnID, "'", "''") & "' and TrnList.StktransUID = 0"
            Else
                sqlUpdate &= " from TrnList where TrnList.id ='" & Replace(trnID, "'", "''") & "'"
            End If
            If writeD(sqlUpdate) = False Then
                Throw New Exception("Stktrans Insert:" & errorMessage)
            End If
            ' Recall mode only: this copies the edited line fields onto the existing Stktrans rows
            ' that TrnList points to through StktransUID. Header values such as OrderNo, InvNo and
            ' DueDate are left unchanged.
            If Recall = "R" Then
                sqlUpdate = "Update Stktrans set "
                sqlUpdate &= " Stktrans.Lne=TrnList.Lne"
                sqlUpdate &= ",Stktrans.PartsLabour=TrnList.PartsLabour"
                sqlUpdate &= ",Stktrans.Part=TrnList.Part"
                sqlUpdate &= ",Stktrans.[Desc]=TrnList.[Desc]"
                sqlUpdate &= ",Stktrans.Ord=TrnList.Ord"
                sqlUpdate &= ",Stktrans.Supp=TrnList.Supp"
                sqlUpdate &= ",Stktrans.BkOrd=TrnList.BkOrd"
                sqlUpdate &= ",Stktrans.TaxCode=TrnList.TaxCode"
                sqlUpdate &= ",Stktrans.RefPrice=TrnList.RefPrice"
                sqlUpdate &= ",Stktrans.Disc=TrnList.Disc"
                sqlUpdate &= ",Stktrans.Price=TrnList.Price"
                sqlUpdate &= ",Stktrans.PreTaxPrice=TrnList.PreTaxPrice"
                sqlUpdate &= ",Stktrans.Nett=TrnList.Nett"
                sqlUpdate &= ",Stktrans.Cost=TrnList.Cost"
                sqlUpdate &= ",Stktrans.Profit=TrnList.Profit"
                sqlUpdate &= ",Stktrans.SerialNo=TrnList.SerialNo"
                sqlUpdate &= ",Stktrans.RefNote=TrnList.RefNote"
                sqlUpdate &= " from TrnList inner Join Stktrans on Stktrans.UID = TrnList.StktransUID"
                sqlUpdate &= " where TrnList.id ='" & Replace(trnID, "'", "''") & "' and TrnList.StktransUID > 0"
                If writeD(sqlUpdate) = False Then Throw New Exception("Order Stktrans Update:" & errorMessage)
            End If
            Return True
        Catch ex As Exception
            LogError(Me.GetType().Name & " : " & MethodBase.GetCurrentMethod().Name, ex.Message)
            errorMessage = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Reduces one supplier-order line, found by UID in StkOrderSet, by ReduceQty, then takes the
    ''' same amount off the product's and, if CsgnYN is set, the consignment area's on-order totals.
    ''' If UID is not found, nothing changes and the method still returns True.
    ''' </summary>
    Private Function SOReduceDAO(UID As Double, ReduceQty As Single) As Boolean
        Try
            Dim GRAccount As String
            GRAccount = CsgnList
            StkOrderSet.Seek("=", UID)
            If StkOrderSet.NoMatch = False Then
                If EditRec(StkOrderSet) = False Then Throw New Exception("Error SOReduce " & errorMessage)
                ' The reduction is capped at the ordered quantity: with Ord 10 and ReduceQty 15,
                ' ReduceQty becomes 10 and Ord ends at 0. The capped figure is also what the
                ' product and consignment totals drop by.
                If ReduceQty > Val(StkOrderSet.Fields("Ord").Value & "") Then ReduceQty = Val(StkOrderSet.Fields("Ord").Value & "")
                StkOrderSet.Fields("Ord").Value = Val(StkOrderSet.Fields("Ord").Value & "") - ReduceQty
                ' Nett is recalculated from the remaining quantity, and Supp is set to match it;
                ' for example, Ord 6 at Price 2.5 gives Nett 15.
                StkOrderSet.Fields("Nett").Value = Val(StkOrderSet.Fields("Ord").Value & "") * Val(StkOrderSet.Fields("Price").Value & "")
                StkOrderSet.Fields("Supp").Value = Val(StkOrderSet.Fields("Ord").Value & "")
                ' A fully reduced line keeps its row, but its ID and TrnType are set to "XX".
                If Val(StkOrderSet.Fields("Ord").Value & "") = 0 Then
                    StkOrderSet.Fields("ID").Value = "XX"
                    StkOrderSet.Fields("TrnType").Value = "XX"
                End If
                If UpdateRec(StkOrderSet) = False Then Throw New Exception("Error SOReduce " & errorMessage)
                ' Prodset is not sought here; it is edited at whatever record it already sits on,
                ' so the caller must have it positioned on the matching product.
                If EditRec(Prodset) = False Then Throw New Exception("Error SOReduce " & errorMessage)
                Prodset.Fields("SuppOrdQty").Value = Val(Prodset.Fields("SuppOrdQty").Value & "") - ReduceQty
                ' The on-order value is recalculated from the new quantity times LastCost, not
                ' reduced by the line's own price.
                Prodset.Fields("SuppOrdVal").Value = Val(Prodset.Fields("SuppOrdQty").Value & "") * Val(Prodset.Fields("LastCost").Value & "")
                If UpdateRec(Prodset) = False Then Throw New Exception("Error SOReduce " & errorMessage)
                If CsgnYN = True Then
                    ' ProdCsgn rows are keyed by part plus area, and the area comes from CsgnList.
                    CsgnSet.Seek("=", Trim(StkOrderSet.Fields("Part").Value & ""), GRAccount)
                    If CsgnSet.NoMatch = False Then
                        If EditRec(CsgnSet) = False Then Throw New Exception("Error SOReduce " & errorMessage)
                        CsgnSet.Fields("SuppOrdQty").Value = Val(CsgnSet.Fields("SuppOrdQty").Value & "") - ReduceQty
                        ' The consignment value is also priced at the product's LastCost, read
                        ' from Prodset.
                        CsgnSet.Fields("SuppOrdVal").Value = Val(CsgnSet.Fields("SuppOrdQty").Value & "") * Val(Prodset.Fields("LastCost").Value & "")
                        If UpdateRec(CsgnSet) = False Then Throw New Exception("Error SOReduce " & errorMessage)
                    End If
                End If
            End If
            Return True
        Catch ex As Exception
            LogError(Me.GetType().Name & " : " & MethodBase.GetCurrentMethod().Name, ex.Message)
            errorMessage = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Set-based counterpart of the order reduction, covering every TrnList line of trnID that is
    ''' linked to an existing Stktrans order row. The totals drop by the old order and rise by the
    ''' new back-order.
    ''' </summary>
    Private Function SOReduceSQL() As Boolean
        Try
            sqlFields = ""
            ' For example, SuppOrdQty 20, Stktrans.Ord 5 and TrnList.BkOrd 2 give 20 - 5 + 2 = 17.
            ' IsNull treats a missing total as 0, so the result is not NULL. These two updates
            ' must run before the Stktrans update below, because they read the old Stktrans.Ord
            ' and Price.
            sqlFields &= "  Product.SuppOrdQty = IsNull(Product.SuppOrdQty,0) - Stktrans.Ord + TrnList.BkOrd"
            sqlFields &= "  ,Product.SuppOrdVal = IsNull(Product.SuppOrdVal,0) - Stktrans.Ord*Stktrans.Price + TrnList.BkOrd*TrnList.Price"
            sqlUpdate = "Update Product set " & sqlFields
            sqlUpdate &= " from TrnList inner Join Stktrans on Stktrans.UID = TrnList.StktransUID inner join Product on Product.Part = Stktrans.Part"
            sqlUpdate &= " where TrnList.id ='" & Replace(trnID, "'", "''") & "' and TrnList.StktransUID >0"
            If writeD(sqlUpdate) = False Then Throw New Exception("Order Update:" & errorMessage)
            If CsgnYN = True Then
                sqlFields = ""
                sqlFields &= "  ProdCsgn.SuppOrdQty = IsNull(ProdCsgn.SuppOrdQty,0) - Stktrans.Ord + TrnList.BkOrd"
                sqlFields &= "  ,ProdCsgn.SuppOrdVal = IsNull(ProdCsgn.SuppOrdVal,0) - Stktrans.Ord*Stktrans.Price + TrnList.BkOrd*TrnList.Price"
                sqlUpdate = "Update ProdCsgn set " & sqlFields
                sqlUpdate &= " from TrnList inner Join Stktrans on Stktrans.UID = TrnList.StktransUID inner join ProdCsgn on ProdCsgn.Part = Stktrans.Part"
                ' The Area filter limits the consignment update to the CsgnList area's row for
                ' each part.
                sqlUpdate &= " where TrnList.id ='" & Replace(trnID, "'", "''") & "' and TrnList.StktransUID >0 and Area ='" & Replace(CsgnList, "'", "''") & "'"
                If writeD(sqlUpdate) = False Then Throw New Exception("Order Csgn Update:" & errorMessage)
            End If
            ' The back-ordered quantity becomes the new outstanding order, and BkOrd is cleared,
            ' so the remainder is not counted again on the next receipt.
            sqlUpdate = "Update Stktrans set Stktrans.Ord = TrnList.BkOrd, Stktrans.Supp=TrnList.BkOrd, Stktrans.BkOrd=0"
            sqlUpdate &= " from TrnList inner Join Stktrans on Stktrans.UID = TrnList.StktransUID"
            sqlUpdate &= " where TrnList.id ='" & Replace(trnID, "'", "''") & "' and TrnList.StktransUID >0"
            If writeD(sqlUpdate) = False Then Throw New Exception("Order Stktrans Update:" & errorMessage)
            ' Lines whose back-order was 0 now have Ord and Supp both 0, and this delete removes
            ' them. Lines with anything still outstanding remain.
            sqlUpdate = "DELETE Stktrans"
            sqlUpdate &= " from TrnList inner Join Stktrans on Stktrans.UID = TrnList.StktransUID"
            sqlUpdate &= " where TrnList.id ='" & Replace(trnID, "'", "''") & "' and TrnList.StktransUID >0 and Stktrans.Ord=0 and Stktrans.Supp=0 "
            If writeD(sqlUpdate) = False Then Throw New Exception("Order Stktrans Delete:" & errorMessage)
            Return True
        Catch ex As Exception
            LogError(Me.GetType().Name & " : " & MethodBase.GetCurrentMethod().Name, ex.Message)
            errorMessage = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' If the vehicle stocked under Part has a make and model, every vehicle with that make and
    ''' model whose product has InStkQty exactly 1 is given the plain mean of their AveCost values.
    ''' For example, 10000, 12000 and 14000 become 12000 each.
    ''' </summary>
    Private Function AveVehiclesCostDAO(Part As String) As Boolean
        Dim VehicleSet As Access.Dao.Recordset = Nothing
        Try
            Dim sqlText As String
            'PreOwnedAveCost
            sqlText = "Select * from Vehicle where StockID =" & "'" & Replace(Part, "'", "''") & "'"
            VehicleSet = Pbsdb.OpenRecordset(sqlText)

            If VehicleSet.RecordCount > 0 Then
                Dim Make As String = Trim(VehicleSet.Fields("Make").Value & "")
                Dim Model As String = Trim(VehicleSet.Fields("Model").Value & "")
                Dim AveCost As Double = 0
                Dim Qty As Integer = 0
                ' Both make and model must be non-empty; otherwise no averaging is done, and the
                ' method still returns True.
                If Make > "" And Model > "" Then
                    'Calc AveCost 
                    sqlText = "Select * from Vehicle where Make='" & Replace(Make, "'", "''") & "' and Model='" & Replace(Model, "'", "''") & "' and StockID >'0' Order By Rego"
                    ' The first recordset is closed before the variable is reused. The Catch block
                    ' closes whatever VehicleSet holds at the time of the error.
                    VehicleSet.Close()
                    VehicleSet = Nothing
                    VehicleSet = Pbsdb.OpenRecordset(sqlText)
                    If VehicleSet.RecordCount > 0 Then
                        VehicleSet.MoveFirst()
                        Do Until VehicleSet.EOF
                            ' Each Seek moves Prodset, so after this method Prodset is left on the
                            ' last vehicle sought rather than on the record it held before the
                            ' call.
                            Prodset.Seek("=", VehicleSet.Fields("StockID").Value & "")
                            If Prodset.NoMatch = False Then
                                If Val(Prodset.Fields("InStkQty").Value & "") = 1 Then
                                    AveCost += Val(Prodset.Fields("AveCost").Value & "") * Val(Prodset.Fields("InStkQty").Value & "")
                                    Qty += 1
                                End If
                            End If
                            VehicleSet.MoveNext()
                        Loop
                        ' At least two in-stock vehicles are needed, so a lone vehicle keeps its
                        ' own cost. A total of 0 also skips the rewrite.
                        If AveCost > 0 And Qty > 1 Then
                            ' A second pass is needed because the mean is known only after the
                            ' first pass has summed every matching vehicle.
                            VehicleSet.MoveFirst()
                            Do Until VehicleSet.EOF
                                Prodset.Seek("=", VehicleSet.Fields("StockID").Value & "")
                                If Prodset.NoMatch = False Then
                                    If Val(Prodset.Fields("InStkQty").Value & "") = 1 Then
                                        If EditRec(Prodset) = False Then Throw New Exception("Error AveVehicleCosts " & errorMessage)
                                        Prodset.Fields("AveCost").Value = AveCost / Qty
                                        If UpdateRec(Prodset) = False Then Throw New Exception("Error AveVehicleCosts " & errorMessage)
                                    End If
                                End If
                                VehicleSet.MoveNext()
                            Loop
                        End If
                    End If
                End If
            End If
            VehicleSet.Close()
            Return True
        Catch ex As Exception
            If VehicleSet IsNot Nothing Then VehicleSet.Close()
            LogError(Me.GetType().Name & " : " & MethodBase.GetCurrentMethod().Name, ex.Message)
            errorMessage = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Same averaging as the DAO version, but it reads through getD with one Product query per
    ''' vehicle and writes each new cost through its own writeD UPDATE.
    ''' </summary>
    Private Function AveVehiclesCostSQL(Part As String) As Boolean
        Try
            Dim sqlText As String
            Dim VehicleDs As New DataSet
            'PreOwnedAveCost
            sqlText = "Select * from Vehicle where StockID =" & "'" & Replace(Part, "'", "''") & "'"
            VehicleDs = getD(sqlText, dbLocation)

            If VehicleDs.Tables(0).Rows.Count > 0 Then
                Dim Make As String = Trim(VehicleDs.Tables(0).Rows(0)("Make") & "")
                Dim Model As String = Trim(VehicleDs.Tables(0).Rows(0)("Model") & "")
                Dim AveCost As Double = 0
                Dim Qty As Integer = 0
                If Make > "" And Model > "" Then
                    'Calc AveCost 
                    Dim ds2 As New DataSet
                    sqlText = "Select * from Vehicle where Make='" & Replace(Make, "'", "''") & "' and Model='" & Replace(Model, "'", "''") & "' and StockID >'0' Order By Rego"
                    ds2 = getD(sqlText, dbLocation)
                    If ds2.Tables(0).Rows.Count > 0 Then
                        Dim rw As Integer
                        For rw = 0 To ds2.Tables(0).Rows.Count - 1
                            Dim dprd As New DataSet
                            ' The Product query is repeated in the second loop rather than cached,
                            ' so both passes apply the InStkQty = 1 test to freshly read data.
                            dprd = getD("Select Part, INstkQty, AveCost from Product where Part='" & Replace(Trim(ds2.Tables(0).Rows(rw)("StockID") & ""), "'", "''") & "'", dbLocation)
                            If dprd.Tables(0).Rows.Count > 0 Then
                                If Val(dprd.Tables(0).Rows(0)("InStkQty") & "") = 1 Then
                                    AveCost += Val(dprd.Tables(0).Rows(0)("AveCost") & "") * Val(dprd.Tables(0).Rows(0)("InStkQty") & "")
                                    Qty += 1
                                End If
                            End If
                        Next
                        If AveCost > 0 And Qty > 1 Then
                            For rw = 0 To ds2.Tables(0).Rows.Count - 1
                                Dim dprd As New DataSet
                                dprd = getD("Select Part, InStkQty, AveCost from Product where Part='" & Replace(Trim(ds2.Tables(0).Rows(rw)("StockID") & ""), "'", "''") & "'", dbLocation)
                                If dprd.Tables(0).Rows.Count > 0 Then
                                    If Val(dprd.Tables(0).Rows(0)("InStkQty") & "") = 1 Then
                                        ' AveCost / Qty is concatenated straight into the SQL
                                        ' text, so the number is written using the current
                                        ' culture's number format.
                                        If writeD("Update Product Set AveCost = " & AveCost / Qty & " where Part='" & Replace(Trim(ds2.Tables(0).Rows(rw)("StockID") & ""), "'", "''") & "'") = False Then Throw New Exception("Error AveVehicleCosts " & errorMessage)
                                    End If
                                End If
                            Next
                        End If
                    End If
                End If
            End If
            Return True
        Catch ex As Exception
            LogError(Me.GetType().Name & " : " & MethodBase.GetCurrentMethod().Name, ex.Message)
            errorMessage = ex.Message
            Return False
        End Try
    End Function
End Class
