' Posts one supplier receiving transaction, the TrnList rows whose id is trnID, into the stock
' tables with a series of T-SQL statements sent one at a time through writeD. For a recall (Recall
' = "R"), the amounts already posted on the linked Stktrans rows are first taken back out of
' Product, ProdGrph and, for consignment, ProdCsgn and CsgnGrph. The TrnList quantities and values
' are then added to the same tables. After that, the resulting stock on hand is copied back onto
' the Stktrans rows, and location quantities are synchronised when the business settings ask for
' it. Monthly and area tables follow an insert-if-missing step and then an UPDATE, because the
' UPDATE's inner join only reaches rows that already exist.
Imports System.Web
Imports System.Data
Imports GemBox.Spreadsheet
Imports System.Math
Imports ReportsPDFHandler

Partial Class UpdateSupplierCsgn

    ''' <summary>
    ''' Returns True when every statement succeeds. On the first writeD failure it throws, which
    ''' jumps to the catch block, so none of the later statements run. It reads trnID, Recall,
    ''' DueDateDT, CsgnYN, CsgnList, CsgnFrom, SupplierCode, recBatchNo, GITfr, KitMfg and the
    ''' settings datasets from the partial class.
    ''' </summary>
    Private Function StkUpdateSQL() As Boolean
        Try
            ' Reversal pass: only TrnList lines linked to an earlier Stktrans row (StktransUID >
            ' 0) are subtracted, using the quantity (Supp) and value (Nett) stored on that
            ' Stktrans row rather than the TrnList figures.
            If Recall = "R" Then
                sqlFields = ""
                ' Because the forward pass below adds TrnList.Supp for every line, a recalled line
                ' that was posted as 5 and now reads 7 ends with InStkQty raised by a net 2.
                sqlFields += "  Product.InStkQty = IsNull(Product.InStkQty,0) - Stktrans.Supp"
                sqlFields += "  ,Product.PurQtyMtd = IsNull(Product.PurQtyMtd,0) - Stktrans.Supp"
                sqlFields += "  ,Product.PurQtyYtd = IsNull(Product.PurQtyYtd,0) - Stktrans.Supp"
                sqlFields += "  ,Product.PurValMtd = IsNull(Product.PurValMtd,0) - Stktrans.Nett"
                sqlFields += "  ,Product.PurValYtd = IsNull(Product.PurValYtd,0) - Stktrans.Nett"
                sqlFields += "  ,Product.InStkVal = IsNull(Product.InStkQty,0) * Product.AveCost"
                sqlUpdate = "Update Product set " & sqlFields & " from TrnList inner Join Stktrans on Stktrans.UID = TrnList.StktransUID "
                sqlUpdate += " inner Join Product on Product.Part = TrnList.Part"
                ' trnID goes through SqlStr, so an embedded quote is doubled before it is placed
                ' inside the literal.
                sqlUpdate += " where TrnList.id ='" & SqlStr(trnID) & "' and TrnList.StktransUID >0 "
                If Not writeD(sqlUpdate) Then Throw New Exception("Product Update:" & PBS.errorMessage)

                ' Creates the ProdGrph row for the DueDateDT year and month when it is missing, so
                ' that the subtracting UPDATE that follows has a row to join to.
                sqlUpdate = "Insert Into ProdGrph (Part, Year, Month) Select TrnList.Part, " & Year(DueDateDT) & ", " & Month(DueDateDT) & " from TrnList where TrnList.id ='" & SqlStr(trnID) & "'"
                sqlUpdate += " and not exists (Select ProdGrph.Part from ProdGrph where ProdGrph.Part = TrnList.Part "
                sqlUpdate += " and TrnList.Part >'.'"
                sqlUpdate += " and ProdGrph.Year = " & Year(DueDateDT) & " And ProdGrph.Month = " & Month(DueDateDT) & ")"
                If Not writeD(sqlUpdate) Then Throw New Exception("ProdCsgn Update:" & PBS.errorMessage)

                sqlFields = ""
                sqlFields += " ProdGrph.PurchQty = IsNull(ProdGrph.PurchQty,0) - Stktrans.Supp"
                sqlFields += ", ProdGrph.PurchVal = IsNull(ProdGrph.PurchVal,0) - Stktrans.Nett"
                sqlUpdate = "Update ProdGrph set  " & sqlFields & " from TrnList inner Join Stktrans on Stktrans.UID = TrnList.StktransUID inner Join ProdGrph on ProdGrph.Part = TrnList.Part " _
                              & " where TrnList.id ='" & SqlStr(trnID) & "' and ProdGrph.Year = " & Year(DueDateDT) & " and ProdGrph.Month = " & Month(DueDateDT)
                If Not writeD(sqlUpdate) Then Throw New Exception("ProdCsgn Update:" & PBS.errorMessage)
                ' The consignment tables are touched only when consignment is on and an area code
                ' is present. An empty CsgnList skips the whole block.
                If CsgnYN And CsgnList > "" Then
                    ' Seeds a ProdCsgn row for the area. The join to Product limits this to parts
                    ' that exist in the Product table.
                    sqlUpdate = "Insert Into ProdCsgn (Part, Area) Select TrnList.Part, '" & SqlStr(CsgnList) & "' from TrnList inner Join Product on Product.Part = TrnList.Part where TrnList.id ='" & SqlStr(trnID) & "'"
                    sqlUpdate += " and not exists (Select ProdCsgn.Part from TrnList inner Join ProdCsgn on ProdCsgn.Part = TrnList.Part"
                    sqlUpdate += " inner Join Product on (Product.Part = ProdCsgn.Part and Area ='" & SqlStr(CsgnList) & "' )"
                    sqlUpdate += " where TrnList.id ='" & SqlStr(trnID) & "' and TrnList.Part >'.' )"
                    If Not writeD(sqlUpdate) Then Throw New Exception("ProdCsgn Update:" & PBS.errorMessage)

                    sqlFields = ""
                    sqlFields += "  ProdCsgn.InStkQty = IsNull(ProdCsgn.InStkQty,0)  - Stktrans.Supp"
                    sqlFields += "  ,ProdCsgn.PurQtyMtd = IsNull(ProdCsgn.PurQtyMtd,0)  - Stktrans.Supp"
                    sqlFields += "  ,ProdCsgn.PurQtyYtd = IsNull(ProdCsgn.PurQtyYtd,0)  - Stktrans.Supp"
                    sqlFields += "  ,ProdCsgn.PurValMtd = IsNull(ProdCsgn.PurValMtd,0) - Stktrans.Nett"
                    sqlFields += "  ,ProdCsgn.PurValYtd = IsNull(ProdCsgn.PurValYtd,0)  - Stktrans.Nett"
                    ' ProdCsgn.InStkVal multiplies the area's quantity by the part's AveCost from
                    ' Product, taken from the row as it stood before this statement.
                    sqlFields += "  ,ProdCsgn.InStkVal = IsNull(ProdCsgn.InStkQty,0) * Product.AveCost"
                    sqlUpdate = "Update ProdCsgn set " & sqlFields & " from TrnList inner Join Stktrans on Stktrans.UID = TrnList.StktransUID inner Join ProdCsgn on ProdCsgn.Part = TrnList.Part inner Join Product on Product.Part = ProdCsgn.Part"
                    sqlUpdate += " where TrnList.id ='" & SqlStr(trnID) & "' and TrnList.Part >'.' and Area ='" & SqlStr(CsgnList) & "'"
                    If Not writeD(sqlUpdate) Then Throw New Exception("TrnList Update:" & PBS.errorMessage)


                    ' Same insert-if-missing step as for ProdGrph, but keyed on part, area, year
                    ' and month.
                    sqlUpdate = "Insert Into CsgnGrph (Part, Area, Year, Month) Select TrnList.Part, '" & SqlStr(CsgnList) & "'," & Year(DueDateDT) & ", " & Month(DueDateDT)
                    sqlUpdate += " from TrnList"
                    sqlUpdate += " where TrnList.id ='" & SqlStr(trnID) & "'"
                    sqlUpdate += " and  not exists (Select CsgnGrph.Part from CsgnGrph where (CsgnGrph.Part = TrnList.Part  and Area ='" & SqlStr(CsgnList) & "')"
                    sqlUpdate += " and CsgnGrph.Year = " & Year(DueDateDT) & " and CsgnGrph.Month = " & Month(DueDateDT) & ")"
                    If Not writeD(sqlUpdate) Then Throw New Exception("CsgnGrph Update:" & PBS.errorMessage)


                    ' Takes the recalled quantity and Nett value out of the area's monthly totals
                    ' for the DueDateDT period.
                    sqlFields = ""
                    sqlFields += " CsgnGrph.PurchQty = IsNull(CsgnGrph.PurchQty,0)  - Stktrans.Supp"
                    sqlFields += ", CsgnGrph.PurchVal = IsNull(CsgnGrph.PurchVal,0) - Stktrans.Nett"
                    sqlUpdate = "Update CsgnGrph set  " & sqlFields & " from TrnList inner Join Stktrans on Stktrans.UID = TrnList.StktransUID inner Join CsgnGrph on (CsgnGrph.Part = TrnList.Part  and  Area ='" & SqlStr(CsgnList) & "')"
                    sqlUpdate += " where TrnList.id ='" & SqlStr(trnID) & "' and CsgnGrph.Year = " & Year(DueDateDT) & " and CsgnGrph.Month = " & Month(DueDateDT)
                    If Not writeD(sqlUpdate) Then Throw New Exception("ProdCsgn Update:" & PBS.errorMessage)
                End If
            End If

            ' Forward pass, run for both normal and recall transactions. InStkQty always receives
            ' TrnList.Supp, and the other fields are appended according to the flags below.
            sqlFields = ""
            sqlFields += "  Product.InStkQty = IsNull(Product.InStkQty,0) + TrnList.Supp"
            ' When GITfr is 1 or KitMfg is nonzero, no cost or price column is changed. Only
            ' quantity, dates, batch and supplier fields are written.
            If GITfr <> 1 And KitMfg = 0 Then
                ' A CASE with no ELSE yields NULL, so LastCost is cleared when Supp is zero or
                ' negative. With PreTaxPrice 10, Freight 6 and Supp 3, LastCost becomes 10 + 6/3 =
                ' 12.
                sqlFields += ",Product.LastCost = CASE WHEN (TrnList.Supp>0) THEN TrnList.PreTaxPrice + TrnList.Freight/TrnList.Supp END"
                ' AllocQty receives the pre-tax unit price, not a quantity, and becomes NULL when
                ' Supp is not positive.
                sqlFields += ",Product.AllocQty = CASE WHEN (TrnList.Supp>0) THEN TrnList.PreTaxPrice END"
                ' CurrCost is only in the SET list when UpdateCurrentCost is on. When present, it
                ' becomes NULL for rows whose CASE condition fails, because the CASE has no ELSE.
                If UpdateCurrentCost Then
                    ' With ActivePartsOnly set, CurrCost is taken only when the new price is
                    ' higher than the stored one. Otherwise any positive receipt from the
                    ' preferred supplier, or for a part with no preferred supplier, replaces it.
                    If PbsinfoDS.Tables(0).Rows(0)("ActivePartsOnly") = True Then
                        sqlFields += ",Product.CurrCost = CASE WHEN (TrnList.Supp>0 and (Product.PrefSupp='" & SqlStr(SupplierCode) & "' or (Product.PrefSupp Is NULL or Product.PrefSupp ='')) and TrnList.PreTaxPrice>Product.CurrCost ) THEN TrnList.PreTaxPrice END"
                    Else
                        sqlFields += ",Product.CurrCost = CASE WHEN (TrnList.Supp>0 and (Product.PrefSupp='" & SqlStr(SupplierCode) & "' or (Product.PrefSupp Is NULL or Product.PrefSupp =''))  ) THEN TrnList.PreTaxPrice END"
                    End If
                End If
                ' A missing or non-positive AveCost or stored quantity, or a stored quantity plus
                ' Supp not above zero, takes the new price outright. This also keeps the divisor
                ' in the ELSE branch above zero.
                sqlFields += ",Product.AveCost = CASE WHEN (isnull(Product.AveCost,0) <=0 or isnull(Product.InStkQty,0) <=0 or isnull(Product.InStkQty,0)+TrnList.Supp <=0 ) "
                sqlFields += " THEN TrnList.PreTaxPrice "
                ' SQL Server evaluates every SET expression against the row as stored before this
                ' statement, so Product.InStkQty here is the quantity before TrnList.Supp is
                ' added. With InStkQty 10, Supp 4, AveCost 5 and PreTaxPrice 8, the new AveCost is
                ' (10*5 + 4*8)/14, about 5.86.
                sqlFields += " ELSE ( isnull(Product.InStkQty,0) * isnull(Product.AveCost,0) + TrnList.Supp*TrnList.PreTaxPrice) / (Product.InStkQty+TrnList.Supp)"
                sqlFields += " END"
                ' InStkVal uses InStkQty and AveCost as they stood before this statement, not the
                ' quantity and average set alongside it.
                sqlFields += "  ,Product.InStkVal = IsNull(Product.InStkQty,0) * Product.AveCost"
                ' Price1 to Price6 are only normalised, with NULL turned into 0. Their existing
                ' values are kept.
                sqlFields += " ,Product.Price1 = IsNull(Product.Price1,0)"
                sqlFields += " ,Product.Price2 = IsNull(Product.Price2,0)"
                sqlFields += " ,Product.Price3 = IsNull(Product.Price3,0)"
                sqlFields += " ,Product.Price4 = IsNull(Product.Price4,0)"
                sqlFields += " ,Product.Price5 = IsNull(Product.Price5,0)"
                sqlFields += " ,Product.Price6 = IsNull(Product.Price6,0)"
                ' The comparison sees the stored Product prices, not the zero-filled ones set in
                ' the same statement. A NULL on either side makes the test unknown, which leaves
                ' PriceUpdated NULL.
                sqlFields += " ,Product.PriceUpdated = CASE WHEN (TrnList.Price1 <> Product.Price1 or TrnList.Price2 <> Product.Price2 or TrnList.Price3 <> Product.Price3) THEN '" & DueDateDT.ToString("dd/MMM/yyyy") & "' END"
            End If
            ' Last-purchase date, supplier and invoice number are recorded for every non-kit
            ' receipt, even when GITfr is 1. Each becomes NULL on lines with no positive Supp.
            If KitMfg = 0 Then
                sqlFields += ",Product.LPurDate = CASE WHEN (TrnList.Supp>0) THEN  '" & DueDateDT.ToString("dd/MMM/yyyy") & "' END"
                sqlFields += ",Product.LastSupp = CASE WHEN (TrnList.Supp>0) THEN  '" & SqlStr(SupplierCode) & "' END"
                sqlFields += ",Product.LastGIInvoice = CASE WHEN (TrnList.Supp>0) THEN  '" & SqlStr(PBS.getO(pbsO, 1, "InvNo")) & "' END"
            End If
            ' LastModified uses PBSDateDT, while the purchase dates above use DueDateDT.
            sqlFields += "  ,Product.LastModified = '" & PBSDateDT.ToString("dd/MMM/yyyy") & "'"
            ' Str puts a leading space before positive numbers (Str(42) gives " 42"), so Trim is
            ' needed to produce a clean numeric literal. The same batch number later picks out the
            ' Stktrans rows to refresh.
            sqlFields += "  ,Product.batchNo = " & Trim(Str(recBatchNo))
            ' The option string is accepted as "1" or as "true" in any letter case. Any other
            ' value leaves PrefSupp unchanged.
            If PBS.getO(pbsO, 1, "UpdatePrefSupp") = "1" Or LCase(PBS.getO(pbsO, 1, "UpdatePrefSupp")) = "true" Then sqlFields += "  ,Product.PrefSupp = '" & SqlStr(SupplierCode) & "'"
            If PbsinfoDS.Tables(0).Rows(0)("ActivePartsOnly") = True Then sqlFields += ",Active = 1"
            ' Parts that sort at or below '.', including an empty part code, are excluded from the
            ' Product update.
            sqlUpdate = "Update Product set " & sqlFields & " from TrnList inner Join Product on Product.Part = TrnList.Part  where TrnList.id ='" & SqlStr(trnID) & "' and TrnList.Part > '.'"
            If Not writeD(sqlUpdate) Then Throw New Exception("Product Update:" & PBS.errorMessage)

            ' FPurDate is written only when ISDATE reports the stored value as not a date. That
            ' covers NULL, so the first purchase date is kept once it has been set.
            sqlUpdate = "Update Product set Product.FPurDate = '" & DueDateDT.ToString("dd/MMM/yyyy") & "' from TrnList inner Join Product on Product.Part = TrnList.Part  where TrnList.id ='" & SqlStr(trnID) & "' and TrnList.PArt > '.' and isDate(Product.FPurDate)= 0"
            If Not writeD(sqlUpdate) Then Throw New Exception("Product Update:" & PBS.errorMessage)

            sqlUpdate = "Insert Into ProdGrph (Part, Year, Month) Select TrnList.Part, " & Year(DueDateDT) & ", " & Month(DueDateDT) & " from TrnList where TrnList.id ='" & SqlStr(trnID) & "'"
            sqlUpdate += " and  not exists (Select ProdGrph.Part from ProdGrph where ProdGrph.Part = TrnList.Part "
            sqlUpdate += " and TrnList.Part >'.' and ProdGrph.Year = " & Year(DueDateDT) & " and ProdGrph.Month = " & Month(DueDateDT) & ")"
            If Not writeD(sqlUpdate) Then Throw New Exception("ProdCsgn Update:" & PBS.errorMessage)

            sqlFields = ""
            ' The monthly purchase value is built as unit price times quantity. The reversal pass,
            ' by contrast, subtracts the Nett stored on Stktrans.
            sqlFields += " ProdGrph.PurchQty = IsNull(ProdGrph.PurchQty,0) + TrnList.Supp"
            sqlFields += ", ProdGrph.PurchVal = IsNull(ProdGrph.PurchVal,0) + TrnList.PreTaxPrice*TrnList.Supp"
            sqlUpdate = "Update ProdGrph set  " & sqlFields & " from TrnList inner Join ProdGrph on ProdGrph.Part = TrnList.Part " _
                          & " where TrnList.id ='" & SqlStr(trnID) & "' and ProdGrph.Year = " & Year(DueDateDT) & " and ProdGrph.Month = " & Month(DueDateDT)
            If Not writeD(sqlUpdate) Then Throw New Exception("ProdCsgn Update:" & PBS.errorMessage)

            ' Forward consignment posting, with the same insert-if-missing and then update order
            ' as the reversal block above.
            If CsgnYN And CsgnList > "" Then
                sqlUpdate = "Insert Into ProdCsgn (Part, Area) Select TrnList.Part, '" & SqlStr(CsgnList) & "' from TrnList inner Join Product on Product.Part = TrnList.Part where TrnList.id ='" & SqlStr(trnID) & "'"
                sqlUpdate += " and not exists (Select ProdCsgn.Part from TrnList inner Join ProdCsgn on ProdCsgn.Part = TrnList.Part  "
                sqlUpdate += " inner Join Product on (Product.Part = ProdCsgn.Part and Area ='" & SqlStr(CsgnList) & "')"
                sqlUpdate += " where TrnList.id ='" & SqlStr(trnID) & "' and TrnList.Part >'.' )"
                If Not writeD(sqlUpdate) Then Throw New Exception("ProdCsgn Update:" & PBS.errorMessage)

                sqlFields = ""
                sqlFields += "  ProdCsgn.InStkQty = IsNull(ProdCsgn.InStkQty,0) + TrnList.Supp"
                sqlFields += "  ,ProdCsgn.PurQtyMtd = IsNull(ProdCsgn.PurQtyMtd,0) + TrnList.Supp"
                sqlFields += "  ,ProdCsgn.PurQtyYtd = IsNull(ProdCsgn.PurQtyYtd,0) + TrnList.Supp"
                sqlFields += "  ,ProdCsgn.PurValMtd = IsNull(ProdCsgn.PurValMtd,0) + TrnList.PreTaxPrice*TrnList.Supp"
                sqlFields += "  ,ProdCsgn.PurValYtd = IsNull(ProdCsgn.PurValYtd,0) + TrnList.PreTaxPrice*TrnList.Supp"
                sqlFields += "  ,ProdCsgn.InStkVal = IsNull(ProdCsgn.InStkQty,0) * Product.AveCost"
                ' LPurDate is overwritten on every posting. FPurDate keeps its existing value
                ' unless ISDATE rejects it.
                sqlFields += "  ,ProdCsgn.LPurDate = '" & DueDateDT.ToString("dd/MMM/yyyy") & "'"
                sqlFields += "  ,ProdCsgn.FPurDate = CASE WHEN (isDate(ProdCsgn.FPurDate)= 0) THEN  '" & DueDateDT.ToString("dd/MMM/yyyy") & "' ELSE ProdCsgn.FPurDate END"
                sqlUpdate = "Update ProdCsgn set " & sqlFields & " from TrnList inner Join ProdCsgn on ProdCsgn.Part = TrnList.Part"
                sqlUpdate += " inner Join Product on (Product.Part = ProdCsgn.Part and Area ='" & SqlStr(CsgnList) & "')"
                sqlUpdate += " where TrnList.id ='" & SqlStr(trnID) & "' and TrnList.Part >'.' "
                If Not writeD(sqlUpdate) Then Throw New Exception("TrnList Update:" & PBS.errorMessage)


                sqlUpdate = "Insert Into CsgnGrph (Part, Area, Year, Month) Select TrnList.Part, '" & SqlStr(CsgnList) & "'," & Year(DueDateDT) & ", " & Month(DueDateDT)
                sqlUpdate += " from TrnList"
                sqlUpdate += " where TrnList.id ='" & SqlStr(trnID) & "'"
                sqlUpdate += " and  not exists (Select CsgnGrph.Part from CsgnGrph where CsgnGrph.Part = TrnList.Part"
                sqlUpdate += " and CsgnGrph.Year = " & Year(DueDateDT) & " and CsgnGrph.Month = " & Month(DueDateDT) & " and Area ='" & SqlStr(CsgnList) & "')"
                If Not writeD(sqlUpdate) Then Throw New Exception("CsgnGrph Update:" & PBS.errorMessage)

                sqlFields = ""
                sqlFields += " CsgnGrph.PurchQty = IsNull(CsgnGrph.PurchQty,0) + TrnList.Supp"
                sqlFields += ", CsgnGrph.PurchVal = IsNull(CsgnGrph.PurchVal,0) + TrnList.PreTaxPrice*TrnList.Supp"
                sqlUpdate = "Update CsgnGrph set  " & sqlFields & " from TrnList inner Join CsgnGrph on (CsgnGrph.Part = TrnList.Part and Area ='" & SqlStr(CsgnList) & "')"
                sqlUpdate += " where TrnList.id ='" & SqlStr(trnID) & "' and CsgnGrph.Year = " & Year(DueDateDT) & " and CsgnGrph.Month = " & Month(DueDateDT)
                If Not writeD(sqlUpdate) Then Throw New Exception("ProdCsgn Update:" & PBS.errorMessage)
            End If

            ' The stock-on-hand figure written back to Stktrans is the Product quantity after all
            ' the updates above have run.
            If Recall = "R" Then
                'a recall transaction updates stktrans SOH quantities directly from product table value, so batchNo not used. 
                sqlUpdate = "Update Stktrans set Stktrans.InStkQty = Product.InStkQty from Stktrans inner Join Product on Stktrans.Part = Product.Part inner Join TrnList on (TrnList.id = Stktrans.id and TrnList.Part = Stktrans.Part) where Stktrans.id ='" & SqlStr(trnID) & "' "
                ' In a recall, only lines not already linked to a Stktrans row are refreshed,
                ' matched on both id and part.
                sqlUpdate += " and TrnList.StktransUID = 0"
            Else
                ' Outside a recall, the rows are picked by the batch number stamped on Product
                ' above. This assumes the Stktrans rows for this posting carry the same
                ' recBatchNo.
                sqlUpdate = "Update Stktrans set Stktrans.InStkQty = Product.InStkQty from Stktrans inner Join Product on Stktrans.Part = Product.Part where Stktrans.id ='" & SqlStr(trnID) & "' "
                sqlUpdate += " and Stktrans.BatchNo = " & Trim(Str(recBatchNo))
            End If
            If Not writeD(sqlUpdate) Then Throw New Exception("Stktrans.InStkQty:" & PBS.errorMessage)
            ' WHQty mirrors the consignment area's quantity. Unlike the earlier blocks, this test
            ' does not also require CsgnList to be non-empty.
            If CsgnYN Then
                If Recall = "R" Then
                    ' Same row selection as the InStkQty refresh, but restricted to the ProdCsgn
                    ' row for CsgnList.
                    sqlUpdate = "Update Stktrans set Stktrans.WHQty = ProdCsgn.inStkQty from Stktrans inner Join ProdCsgn on (Stktrans.Part = ProdCsgn.Part  and ProdCsgn.Area = '" & SqlStr(CsgnList) & "') inner Join TrnList on (TrnList.id = Stktrans.id and TrnList.Part = Stktrans.Part)"
                    sqlUpdate += "  where StkTrans.id ='" & SqlStr(trnID) & "'"
                    sqlUpdate += " and TrnList.StktransUID = 0"
                Else
                    sqlUpdate = "Update Stktrans set Stktrans.WHQty = ProdCsgn.inStkQty from Stktrans inner Join ProdCsgn on Stktrans.Part = ProdCsgn.Part "
                    sqlUpdate += "  where StkTrans.id ='" & SqlStr(trnID) & "' and ProdCsgn.Area = '" & SqlStr(CsgnList) & "'"
                    sqlUpdate += " and Stktrans.BatchNo = " & Trim(Str(recBatchNo))
                End If
                If Not writeD(sqlUpdate) Then Throw New Exception("Stktrans.WHQty Update:" & PBS.errorMessage)
            End If

            ' Location quantities are kept in step only when the first row of the business
            ' settings has SyncLocationQty set.
            If BusinfoDS.Tables(0).Rows(0)("SyncLocationQty") = True Then
                If CsgnYN = False Then
                    ' DISTINCT stops a part listed on several TrnList lines from producing
                    ' duplicate (Part, Location) rows. The location comes from Product.Location.
                    sqlUpdate = "Insert Into ProdLcn (Part, Location) Select Distinct TrnList.Part, Product.Location from TrnList inner join Product On Product.Part=TrnList.Part "
                    sqlUpdate += " where TrnList.ID ='" & SqlStr(trnID) & "'"
                    sqlUpdate += " and not exists (Select ProdLcn.Part from Product inner Join TrnList on Product.Part=TrnList.Part inner Join ProdLcn on ProdLcn.Part = Product.Part"
                    sqlUpdate += " where TrnList.ID ='" & SqlStr(trnID) & "' and TrnList.Part >'.' and ProdLcn.Location = Product.Location )"
                    If Not writeD(sqlUpdate) Then Throw New Exception("Location Update:" & PBS.errorMessage)

                    ' LastUpdated takes today's date from Now.Date, not the transaction's
                    ' DueDateDT.
                    sqlUpdate = "Update ProdLcn set ProdLcn.InStkQty = isNull(ProdLcn.InStkQty,0) + TrnList.Supp, LastUpdated = '" & Now.Date.ToString("dd/MMM/yyyy") & "'"
                    sqlUpdate += " from Product inner Join TrnList on Product.Part=TrnList.Part inner Join ProdLcn on ProdLcn.Part = Product.Part"
                    sqlUpdate += " where TrnList.id ='" & SqlStr(trnID) & "' and ProdLcn.Location = Product.Location"
                    If Not writeD(sqlUpdate) Then Throw New Exception("Stktrans.InStkQty:" & PBS.errorMessage)
                Else
                    ' The consignment branch takes the location from the part's ProdCsgn row. The
                    ' inserted Area value comes from CsgnFrom, while the existence test and the
                    ' update below filter ProdCsgn on CsgnList.
                    sqlUpdate = "Insert Into ProdLcn (Part, Area, Location) Select Distinct TrnList.Part, '" & SqlStr(CsgnFrom) & "', ProdCsgn.Location from TrnList inner join ProdCsgn On ProdCsgn.Part=TrnList.Part "
                    sqlUpdate += " where TrnList.ID ='" & SqlStr(trnID) & "'"
                    sqlUpdate += " and not exists (Select ProdLcn.Part from ProdCsgn inner Join TrnList on ProdCsgn.Part=TrnList.Part"
                    sqlUpdate += " inner Join ProdLcn on (ProdLcn.Part = ProdCsgn.Part and ProdCsgn.Area = '" & SqlStr(CsgnList) & "' )"
                    sqlUpdate += " where TrnList.ID ='" & SqlStr(trnID) & "' and TrnList.Part >'.' and ProdLcn.Location = ProdCsgn.Location )"
                    If Not writeD(sqlUpdate) Then Throw New Exception("Location Update:" & PBS.errorMessage)

                    ' Adds TrnList.Supp to the ProdLcn row whose location matches the part's
                    ' ProdCsgn location for the CsgnList area.
                    sqlUpdate = "Update ProdLcn set ProdLcn.InStkQty = isNull(ProdLcn.InStkQty,0) + TrnList.Supp, LastUpdated = '" & Now.Date.ToString("dd/MMM/yyyy") & "'"
                    sqlUpdate += " from ProdCsgn inner Join TrnList on ProdCsgn.Part=TrnList.Part"
                    sqlUpdate += " inner Join ProdLcn on (ProdLcn.Part = ProdCsgn.Part  And ProdCsgn.Area = '" & SqlStr(CsgnList) & "')"
                    sqlUpdate += " where TrnList.id ='" & SqlStr(trnID) & "' and ProdLcn.Location = ProdCsgn.Location"
                    If Not writeD(sqlUpdate) Then Throw New Exception("Stktrans.InStkQty:" & PBS.errorMessage)
                End If
            End If

            Return True
        Catch ex As Exception
            ' The log entry names the class and method, and the message is copied to
            ' PBS.errorMessage so the caller can show it after receiving False.
            PBS.LogError(Me.GetType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod.Name, ex.Message)
            PBS.errorMessage = ex.Message
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Prepares a value for use inside a single-quoted T-SQL literal. Nothing becomes an empty
    ''' string, and each quote is doubled, so A'B becomes A''B.
    ''' </summary>
    Private Shared Function SqlStr(ByVal value As String) As String
        If value Is Nothing Then Return ""
        Return value.Replace("'", "''")
    End Function

End Class
