' Posts a workshop invoice's lines to the stock tables by building SQL text and running each
' statement through writeD. StkUpdateSQL folds the TrnList lines for the current trnID into
' product, monthly graph, customer-group, consignment-area, location and customer-order totals.
' TrnUpdateSQL copies the same lines into Stktrans under an id built from the transaction type and
' InvoiceNo. Both methods read shared class state (trnID, InvoiceNo, DueDateDT, CsgnList,
' CsgnFrom, CsgnTo, CsgnYN, pbsO) and reuse the sqlFields and sqlUpdate fields as scratch buffers.
' Each returns False after logging the error instead of throwing. Stktrans rows get their stock
' snapshot only if their id equals trnID when StkUpdateSQL runs.
Imports System.IO
Imports System.Data.SqlClient
Imports System.Reflection
Imports GemBox.Spreadsheet
Imports GemBox.Spreadsheet.WebExtensions
Imports System.Web.UI.WebControls
Imports System.Web
Imports DataServer
Imports Newtonsoft.Json


Partial Friend Class UpdateWorkShop

    ''' <summary>
    ''' Doubles every single quote so the value can sit inside a quoted SQL literal. For example,
    ''' O'Brien becomes O''Brien.
    ''' </summary>
    Private Shared Function EscapeSql(value As String) As String
        Return Replace(value, "'", "''")
    End Function

    ''' <summary>
    ''' Runs a fixed sequence of statements, each limited to the TrnList rows whose id is trnID. The
    ''' first writeD failure throws, and the Catch logs it and returns False. Nothing here undoes
    ''' statements that already ran, so a failure partway leaves the earlier tables updated.
    ''' </summary>
    Private Function StkUpdateSQL() As Boolean
        Try
            ' Every value placed inside a quoted literal below is escaped first. CustCode comes
            ' from row 1 of pbsO.
            Dim CustCode = EscapeSql(Trim(PBS.getO(pbsO, 1, "CustCode")))
            Dim TrnListID = EscapeSql(trnID)
            Dim CsgnArea = EscapeSql(CsgnList)
            Dim CsgnFromArea = EscapeSql(CsgnFrom)
            'Stock Updates
            sqlFields = ""
            ' Supp is taken off stock and added to the sales counters. For example, Supp 3 at
            ' PreTaxPrice 10 lowers InStkQty by 3 and raises SalQtyMtd by 3 and SalValMtd by 30.
            ' IsNull treats a missing total as 0.
            sqlFields &= "  Product.InStkQty = IsNull(Product.InStkQty,0) - TrnList.Supp"
            sqlFields &= "  ,Product.SalQtyMtd = IsNull(Product.SalQtyMtd,0) + TrnList.Supp"
            sqlFields &= "  ,Product.SalQtyYtd = IsNull(Product.SalQtyYtd,0) + TrnList.Supp"
            sqlFields &= "  ,Product.SalValMtd = IsNull(Product.SalValMtd,0) + TrnList.PreTaxPrice*TrnList.Supp"
            sqlFields &= "  ,Product.SalValYtd = IsNull(Product.SalValYtd,0) + TrnList.PreTaxPrice*TrnList.Supp"
            sqlFields &= "  ,Product.PftValMtd = IsNull(Product.PftValMtd,0) + TrnList.Profit"
            sqlFields &= "  ,Product.PftValYtd = IsNull(Product.PftValYtd,0) + TrnList.Profit"
            ' The derived LocalQty, LocalVal and InStkVal read columns set earlier in the same SET
            ' list. SQL Server evaluates every right-hand side against the row as it was before
            ' the update. MySQL assigns left to right, so later expressions see the new values.
            sqlFields &= "  ,Product.LocalQty = IsNull(Product.InStkQty,0) - IsNull(Product.CustOrdQty,0) - IsNull(Product.JCOrdQty,0)"
            sqlFields &= "  ,Product.LocalVal = IsNull(Product.LocalQty,0)* Product.AveCost"
            sqlFields &= "  ,Product.InStkVal = IsNull(Product.InStkQty,0) * Product.AveCost"
            sqlFields &= "  ,Product.LSaleDate = '" & DueDateDT.ToString(PBS.dateFormat) & "'"
            sqlFields &= "  ,Product.LastModified = '" & PBSDateDT.ToString(PBS.dateFormat) & "'"
            ' When the ActivePartsOnly setting is on, each sold part is also flagged Active = 1.
            If PbsinfoDS.Tables(0).Rows(0).Item("ActivePartsOnly") = True Then
                sqlFields &= ",Active = 1"
            End If
            ' Part > '.' drops lines whose part is empty or sorts at or below '.', so non-stock
            ' lines never touch Product.
            sqlUpdate = "Update Product inner Join TrnList on Product.Part = TrnList.Part set " _
                            & sqlFields _
                            & " where TrnList.id ='" & TrnListID & "' and TrnList.Part > '.' "
            If writeD(sqlUpdate) = False Then
                Throw New Exception("Product Update:" & PBS.errorMessage)
            End If
            ' Only products with no first-sale date get one, so an existing FSaleDate is kept.
            sqlUpdate = "Update Product inner Join TrnList on Product.Part = TrnList.Part" _
                & " set Product.FSaleDate = '" & DueDateDT.ToString(PBS.dateFormat) & "' " _
                & "where TrnList.id ='" & TrnListID & "' and TrnList.Part > '.' and DATE(Product.FSaleDate) is NULL"
            If writeD(sqlUpdate) = False Then
                Throw New Exception("Product Update:" & PBS.errorMessage)
            End If

            'update sales percentage for all three files
            sqlUpdate = "Update Product inner Join TrnList on Product.Part = TrnList.Part" _
                & " set Product.PftPcMtd = Product.PftValMtd*100 / Product.SalValMtd " _
                & "where TrnList.id ='" & TrnListID & "' and TrnList.Part > '.' and Product.SalValMtd>0"
            ' The month-to-date profit percentage is recomputed from the totals just updated.
            ' SalValMtd>0 skips rows that would divide by zero. For example, PftValMtd 25 over
            ' SalValMtd 100 gives 25.
            If writeD(sqlUpdate) = False Then
                Throw New Exception("Product Update:" & PBS.errorMessage)
            End If
            ' Same calculation for year-to-date, using the same guard against a zero or negative
            ' sales value.
            sqlUpdate = "Update Product " _
                & " inner Join TrnList on Product.Part = TrnList.Part" _
                & " set Product.PftPcYtd = Product.PftValYtd*100 / Product.SalValYtd " _
                & "where TrnList.id ='" & TrnListID & "' and TrnList.Part > '.' and Product.SalValYtd>0"
            If writeD(sqlUpdate) = False Then
                Throw New Exception("Product Update:" & PBS.errorMessage)
            End If
            ' The last-year totals are not changed by this method, but their percentage is
            ' recomputed for the sold parts anyway.
            sqlUpdate = "Update Product " _
                & " inner Join TrnList on Product.Part = TrnList.Part" _
                & " set Product.PftPcLY = Product.PftValLY*100 / Product.SalValLY " _
                & "where TrnList.id ='" & TrnListID & "' and TrnList.Part > '.' and Product.SalValLY>0"
            If writeD(sqlUpdate) = False Then
                Throw New Exception("Product Update:" & PBS.errorMessage)
            End If

            'Monthly Product Graph update

            sqlUpdate = "Insert Into ProdGrph (Part, Year, Month) Select Distinct TrnList.Part, " &
                Year(DueDateDT) & ", " & Month(DueDateDT) & " from TrnList" &
                " where TrnList.id ='" & TrnListID & "'"

            ' NOT EXISTS inserts a ProdGrph row only for parts that lack one for the due date's
            ' year and month. DISTINCT keeps a part that appears on several lines from being
            ' inserted twice. The row must exist before the update that follows can add to it.
            sqlUpdate &= " and  not exists " _
                & "(Select ProdGrph.Part " _
                & "from ProdGrph " _
                & "where ProdGrph.Part = TrnList.Part and ProdGrph.Year = " &
                Year(DueDateDT) & " and ProdGrph.Month = " & Month(DueDateDT) & ")"
            If writeD(sqlUpdate) = False Then
                Throw New Exception("ProdCsgn Update:" & PBS.errorMessage)
            End If

            ' sqlFields is cleared before reuse because it still holds the Product SET list.
            sqlFields = ""
            sqlFields &= " ProdGrph.SalesQty = IsNull(ProdGrph.SalesQty,0) + TrnList.Supp"
            sqlFields &= ", ProdGrph.SalesVal = IsNull(ProdGrph.SalesVal,0) + TrnList.PreTaxPrice*TrnList.Supp"
            sqlFields &= " ,ProdGrph.ProfitVal = IsNull(ProdGrph.ProfitVal,0) +  TrnList.Profit"

            ' Adds the sale to the graph row for DueDateDT's year and month. The join is on Part
            ' only and has no Part > '.' filter.
            sqlUpdate = "Update ProdGrph inner Join TrnList on" _
                & " ProdGrph.Part = TrnList.Part" _
                & " set  " _
                & sqlFields _
                & " where TrnList.id ='" & TrnListID _
                & "' and ProdGrph.Year = " &
                Year(DueDateDT) & " and ProdGrph.Month = " & Month(DueDateDT)

            If writeD(sqlUpdate) = False Then
                Throw New Exception("ProdCsgn Update:" & PBS.errorMessage)
            End If

            'OK here is where we will put the CustGrp update details
            sqlUpdate = "Insert Into CustGrp (CustCode, GrpCode, Year, Month) Select Distinct '" & CustCode &
                "',Product.Grpcode ," & Year(DueDateDT) & ", " & Month(DueDateDT)
            ' The product group comes from Product through the line's part. The CustGrp key is
            ' customer, group, year and month.
            sqlUpdate &= " from TrnList" _
                & " inner Join Product on Product.Part = TrnList.Part" _
                & " where TrnList.id ='" & TrnListID & "'"

            ' The row is inserted only when no CustGrp row exists for this customer, group and
            ' period. The closing parenthesis is added on the next statement.
            sqlUpdate &= " and not exists " _
                & "(Select CustGrp.CustCode, CustGrp.GrpCode from CustGrp " _
                & " where CustGrp.GrpCode=Product.GrpCode and CustGrp.CustCode ='" & CustCode & "'"

            sqlUpdate &= " and CustGrp.Year = " & Year(DueDateDT) & " and CustGrp.Month = " & Month(DueDateDT) & " )"


            If writeD(sqlUpdate) = False Then
                Throw New Exception("CustGrp Update:" & PBS.errorMessage)
            End If

            'At this stage the file is written so we now update it
            sqlFields = ""
            ' Trans accumulates the quantity supplied, not a count of transactions.
            sqlFields &= " CustGrp.SalesVal = IsNull(CustGrp.SalesVal,0) + TrnList.PreTaxPrice*TrnList.Supp"
            sqlFields &= " ,CustGrp.ProfitVal = IsNull(CustGrp.ProfitVal,0) +  TrnList.Profit"
            sqlFields &= " ,CustGrp.Trans = IsNull(CustGrp.Trans,0) +  TrnList.Supp"

            ' CustGrp is reached through Product.GrpCode, so each line's sale goes to its
            ' product's group for this customer and period.
            sqlUpdate = "Update CustGrp INNER JOIN Product ON Product.GrpCode = CustGrp.GrpCode  INNER JOIN TrnList ON Product.Part = TrnList.Part set " _
                & sqlFields _
                & " where TrnList.id ='" & TrnListID & "' and CustGrp.CustCode ='" & CustCode & "'"
            sqlUpdate &= " and CustGrp.Year = " & Year(DueDateDT) & " and CustGrp.Month = " & Month(DueDateDT)

            If writeD(sqlUpdate) = False Then
                Throw New Exception("CustGrp Update:" & PBS.errorMessage)
            End If
            'The next bit writes to the ProdCsgn file, but only when consignment is enabled and an area is set
            If CsgnYN = True And CsgnList > "" Then
                ' Runs only when consignment is on and CsgnList is non-empty. Every area-level
                ' table below is keyed by CsgnArea. This insert creates missing product-and-area
                ' rows so the update can find them.
                sqlUpdate = "Insert Into ProdCsgn (Part, Area) Select Distinct TrnList.Part, '" & CsgnArea &
                    "' from TrnList inner Join Product on Product.Part = TrnList.Part where TrnList.id ='" & TrnListID & "'"
                sqlUpdate &= " and not exists (Select ProdCsgn.Part from ProdCsgn" &
                    " where (ProdCsgn.Part = TrnList.Part " & " and prodCsgn.Area ='" & CsgnArea & "')"
                ' Closes the NOT EXISTS subquery opened above.
                sqlUpdate &= " )"
                If writeD(sqlUpdate) = False Then
                    Throw New Exception("ProdCsgn Update:" & PBS.errorMessage)
                End If

                ' Mirrors the Product stock update at area level. Stock values use
                ' Product.AveCost, not a cost held on ProdCsgn.
                sqlFields = ""
                sqlFields &= "  ProdCsgn.InStkQty = IsNull(ProdCsgn.InStkQty,0) - TrnList.Supp"
                sqlFields &= "  ,ProdCsgn.SalQtyMtd = IsNull(ProdCsgn.SalQtyMtd,0) + TrnList.Supp"
                sqlFields &= "  ,ProdCsgn.SalQtyYtd = IsNull(ProdCsgn.SalQtyYtd,0) + TrnList.Supp"
                sqlFields &= "  ,ProdCsgn.SalValMtd = IsNull(ProdCsgn.SalValMtd,0) + TrnList.PreTaxPrice*TrnList.Supp"
                sqlFields &= "  ,ProdCsgn.SalValYtd = IsNull(ProdCsgn.SalValYtd,0) + TrnList.PreTaxPrice*TrnList.Supp"
                sqlFields &= "  ,ProdCsgn.PftValMtd = IsNull(ProdCsgn.PftValMtd,0) + TrnList.Profit"
                sqlFields &= "  ,ProdCsgn.PftValYtd = IsNull(ProdCsgn.PftValYtd,0) + TrnList.Profit"
                sqlFields &= "  ,ProdCsgn.LocalQty = IsNull(ProdCsgn.InStkQty,0) - IsNull(ProdCsgn.CustOrdQty,0) - IsNull(ProdCsgn.JCOrdQty,0)"
                sqlFields &= "  ,ProdCsgn.LocalVal = IsNull(ProdCsgn.LocalQty,0)* Product.AveCost"
                sqlFields &= "  ,ProdCsgn.InStkVal = IsNull(ProdCsgn.InStkQty,0) * Product.AveCost"
                sqlFields &= "  ,ProdCsgn.LSaleDate = '" & DueDateDT.ToString(PBS.dateFormat) & "'"
                ' Keeps an existing first-sale date. MySQL tests the date with DATE() IS NULL,
                ' while the other branch uses SQL Server's ISDATE, which returns 0 for a value
                ' that is not a date.
                If PBS.isMYSQL Then
                    sqlFields &= "  ,ProdCsgn.FSaleDate = CASE WHEN (DATE(ProdCsgn.FSaleDate) IS NULL) THEN " & " '" & DueDateDT.ToString(PBS.dateFormat) & "' " & " ELSE ProdCsgn.FSaleDate END"
                Else
                    sqlFields &= "  ,ProdCsgn.FSaleDate = CASE WHEN (isDate(ProdCsgn.FSaleDate)= 0) THEN " & " '" & DueDateDT.ToString(PBS.dateFormat) & "' " & " ELSE ProdCsgn.FSaleDate END"
                End If
                ' A CASE with no ELSE sets the percentage to NULL when the sales value is zero.
                sqlFields &= "  ,ProdCsgn.PftPcMtd = CASE WHEN (ProdCsgn.SalValMtd<>0) THEN ProdCsgn.PftValMtd*100 / ProdCsgn.SalValMtd END"
                sqlFields &= "  ,ProdCsgn.PftPcYtd = CASE WHEN (ProdCsgn.SalValYtd<>0) THEN ProdCsgn.PftValYtd*100 / ProdCsgn.SalValYtd END"
                sqlFields &= "  ,ProdCsgn.PftPcLY = CASE WHEN (ProdCsgn.SalValLY<>0) THEN ProdCsgn.PftValLY*100 / ProdCsgn.SalValLY END"

                ' The area test is in the join condition, so only the ProdCsgn row for CsgnArea is
                ' updated.
                sqlUpdate = "Update ProdCsgn" _
                        & " inner Join TRNLIST on (ProdCsgn.Part = TrnList.Part and ProdCsgn.Area='" & CsgnArea & "')" _
                        & " inner Join Product On Product.Part = ProdCsgn.Part" _
                        & " Set " & sqlFields
                sqlUpdate &= " where TrnList.id ='" & TrnListID & "' and TrnList.Part >'.'"

                If writeD(sqlUpdate) = False Then
                    Throw New Exception("TrnList Update:" & PBS.errorMessage)
                End If

                'csgn month
                sqlUpdate = "Insert Into CsgnGrph (Part, Area, Year, Month) Select Distinct TrnList.Part, '" & CsgnArea & "'," &
                    Year(DueDateDT) & ", " & Month(DueDateDT)
                ' Joining Product limits the graph inserts to lines whose part exists in Product.
                sqlUpdate &= " from TrnList inner Join Product on Product.Part = TrnList.Part" _
                    & " where TrnList.id ='" & TrnListID & "'"

                ' One CsgnGrph row is kept per part, area, year and month.
                sqlUpdate &= " and  not exists " _
                    & "(Select CsgnGrph.Part from CsgnGrph" _
                    & " where (CsgnGrph.Part = TrnList.Part and CsgnGrph.Area ='" & CsgnArea & "')" _
                    & " and CsgnGrph.Year = " &
                    Year(DueDateDT) & " and CsgnGrph.Month = " & Month(DueDateDT) & ")"
                If writeD(sqlUpdate) = False Then
                    Throw New Exception("CsgnGrph Update:" & PBS.errorMessage)
                End If
                sqlFields = ""
                sqlFields &= " CsgnGrph.SalesQty = IsNull(CsgnGrph.SalesQty,0) + TrnList.Supp"
                sqlFields &= ", CsgnGrph.SalesVal = IsNull(CsgnGrph.SalesVal,0) + TrnList.PreTaxPrice*TrnList.Supp"
                sqlFields &= " ,CsgnGrph.ProfitVal = IsNull(CsgnGrph.ProfitVal,0) +  TrnList.Profit"

                ' Like the ProdGrph update, but filtered to CsgnArea through the Area column.
                sqlUpdate = "Update CsgnGrph inner Join TrnList on" _
                    & " CsgnGrph.Part = TrnList.Part" _
                    & " set  " _
                    & sqlFields _
                    & "  where" _
                    & " TrnList.id ='" & TrnListID _
                    & "' and CsgnGrph.Year = " &
                    Year(DueDateDT) & " and CsgnGrph.Month = " & Month(DueDateDT) & " and Area ='" & CsgnArea & "'"
                If writeD(sqlUpdate) = False Then
                    Throw New Exception("ProdCsgn Update:" & PBS.errorMessage)
                End If

            End If


            ' Copies each product's stock level after the sale onto its Stktrans rows. Only rows
            ' whose id equals trnID are reached, and TrnUpdateSQL builds that id from TransType
            ' and InvoiceNo.
            sqlUpdate = "Update Stktrans inner Join Product on Stktrans.Part = Product.Part" _
                & " set Stktrans.InStkQty = Product.InStkQty" _
                & " where Stktrans.id ='" & TrnListID & "' "

            If writeD(sqlUpdate) = False Then
                Throw New Exception("Stktrans.InStkQty:" & PBS.errorMessage)
            End If

            ' With consignment on, WHQty records the area's remaining stock from ProdCsgn for
            ' CsgnArea.
            If CsgnYN Then
                sqlUpdate = "Update Stktrans inner Join ProdCsgn on Stktrans.Part = ProdCsgn.Part" _
                     & " set Stktrans.WHQty = ProdCsgn.inStkQty"
                sqlUpdate &= "  where StkTrans.id ='" & TrnListID & "' and ProdCsgn.Area = '" & CsgnArea & "'"
                If writeD(sqlUpdate) = False Then
                    Throw New Exception("Stktrans.WHQty Update:" & PBS.errorMessage)
                End If
            End If
            'Write the location files for the Job if they exist
            'First of all insert the Location only if this Location record does not exist in the ProdLcn File
            If BusinfoDS.Tables(0).Rows(0).Item("SyncLocationQty") = True Then
                ' Location stock is synced only when the business SyncLocationQty setting is on.
                ' Without consignment the location comes from Product.Location. With consignment
                ' it comes from the ProdCsgn row for CsgnArea.
                If Not CsgnYN Then

                    ' Creates a missing part-and-location row so the decrement that follows has a
                    ' row to change.
                    sqlUpdate = "Insert Into ProdLcn (Part, Location) Select Distinct TrnList.Part, Product.Location from TrnList inner join Product On Product.Part=TrnList.Part "
                    sqlUpdate &= " where TrnList.ID ='" & TrnListID & "'"
                    sqlUpdate &= " and not exists " _
                                & "(Select ProdLcn.Part from ProdLcn" _
                                & " where ProdLcn.Part = Product.Part and ProdLcn.Location = Product.Location )"
                    If writeD(sqlUpdate) = False Then
                        Throw New Exception("Location Update:" & PBS.errorMessage)
                    End If

                    ' Takes Supp off the location's stock. LastUpdated uses today's date, not
                    ' DueDateDT.
                    sqlUpdate = "Update ProdLcn inner Join Product on ProdLcn.Part = Product.Part " _
                        & " inner Join TrnList on Product.Part=TrnList.Part" _
                        & " set ProdLcn.InStkQty = isNull(ProdLcn.InStkQty,0) - TrnList.Supp, LastUpdated = '" & Now.Date.ToString(PBS.dateFormat) & "'"
                    sqlUpdate &= " where TrnList.id ='" & TrnListID & "' and ProdLcn.Location = Product.Location"
                    If writeD(sqlUpdate) = False Then
                        Throw New Exception("Stktrans.InStkQty:" & PBS.errorMessage)
                    End If
                Else
                    ' Consignment variant. The ProdLcn row also carries the area, and the
                    ' existence check includes it.
                    sqlUpdate = "Insert Into ProdLcn (Part, Area, Location) Select Distinct TrnList.Part, '" & CsgnArea & "', ProdCsgn.Location from TrnList inner join ProdCsgn On ProdCsgn.Part=TrnList.Part and ProdCsgn.Area = '" & CsgnArea & "' "
                    sqlUpdate &= " where TrnList.ID ='" & TrnListID & "'"
                    sqlUpdate &= " and not exists " _
                                & "(Select ProdLcn.Part from ProdLcn" _
                                & " where ProdLcn.Part = ProdCsgn.Part and ProdLcn.Location = ProdCsgn.Location and ProdLcn.Area = '" & CsgnArea & "'  )"
                    If writeD(sqlUpdate) = False Then
                        Throw New Exception("Location Update:" & PBS.errorMessage)
                    End If

                    ' Takes Supp off the location's stock only where both ProdLcn and ProdCsgn
                    ' belong to CsgnArea and their locations match.
                    sqlUpdate = "Update ProdLcn inner Join ProdCsgn on ProdLcn.Part = ProdCsgn.Part" _
                        & " inner Join TrnList on ProdCsgn.Part=TrnList.Part" _
                        & " set ProdLcn.InStkQty = isNull(ProdLcn.InStkQty,0) - TrnList.Supp, LastUpdated = '" & Now.Date.ToString(PBS.dateFormat) & "'"
                    sqlUpdate &= " where TrnList.id ='" & TrnListID & "' and ProdLcn.Location = ProdCsgn.Location and ProdCsgn.Area = '" & CsgnArea & "' and ProdLcn.Area = '" & CsgnArea & "'"
                    If writeD(sqlUpdate) = False Then
                        Throw New Exception("Stktrans.InStkQty:" & PBS.errorMessage)
                    End If
                End If
            End If
            ' A non-empty PackSlip marks the matching customer-order lines as supplied on this
            ' invoice.
            If Trim(PBS.getO(pbsO, 1, "PackSlip")) > "" Then

                'Update CoInv file
                sqlFields = ""
                sqlFields &= " OrderNumber = '" & EscapeSql(Trim(PBS.getO(pbsO, 1, "OrderNumber"))) & "'"
                sqlFields &= ",InvoiceNumber = '" & EscapeSql(Trim(InvoiceNo)) & "'"
                sqlFields &= ",DateSupplied ='" & DueDateDT.ToString(PBS.dateFormat) & "'"
                sqlFields &= ",QtySupplied = TrnList.Supp"
                sqlFields &= ",PriceSupplied = TrnList.Price"
                ' The status code 'IE' matches the EnteredFrom value that TrnUpdateSQL writes.
                sqlFields &= ",Status ='IE'"

                ' COInv rows match on part and pack slip in the join, and on customer in the WHERE
                ' clause.
                sqlUpdate = "Update COInv inner Join TRNLIST on (COINV.Part = TRNLIST.Part and  COInv.PackSlip = '" & EscapeSql(Trim(PBS.getO(pbsO, 1, "PackSlip"))) & "') set " _
                        & sqlFields
                sqlUpdate &= " where TrnList.id ='" & TrnListID & "' and COInv.Part = TrnList.Part and COInv.CustCode = '" & EscapeSql(Trim(PBS.getO(pbsO, 1, "CustCode"))) & "'"
                If writeD(sqlUpdate) = False Then
                    Throw New Exception("COInv Update:" & PBS.errorMessage)
                End If
            End If


            ' True is reached only after every statement above has succeeded.
            StkUpdateSQL = True
        Catch ex As Exception
            ' The error is logged under the class and method name. Its message is left in
            ' PBS.errorMessage for the caller.
            PBS.LogError(Me.GetType.Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message)
            PBS.errorMessage = ex.Message
            StkUpdateSQL = False
        End Try
    End Function
    ''' <summary>
    ''' Copies the lines for trnID into Stktrans with a single INSERT ... SELECT. Per-line columns
    ''' come from TrnList, and header values from row 1 of pbsO and class state.
    ''' </summary>
    Private Function TrnUpdateSQL(TransType As String) As Boolean

        Try

            ' The order of this column list must match the order of the SELECT values built below,
            ' one for one.
            sqlFields = "ID,TrnType,Lne,Part,[Desc],Ord,Supp,BkOrd,TaxCode,RefPrice,Disc,Price,Nett,Cost,Profit"
            sqlFields = sqlFields & ",SerialNo,RefNote,PartsLabour,PreTaxPrice,TaxPrice,Freight,SalesTax"
            sqlFields = sqlFields & ",Reference,OrderNo,InvNo,PackSlip,DueDate,SalesMan,DeptCode,UserID,TaxStatus"
            sqlFields = sqlFields & ",Hour,BatchNo,EnteredFrom,FromArea,ToArea"
            sqlFields = PBS.fieldDlm(sqlFields)
            sqlUpdate = "Insert into Stktrans (" & sqlFields & ")"

            ' The Stktrans ID is TransType followed by the trimmed InvoiceNo. For example, "IE"
            ' with invoice "1001" gives "IE1001". All lines of the invoice share that ID.
            sqlUpdate = sqlUpdate & " Select '" & EscapeSql(TransType) & EscapeSql(Trim(InvoiceNo)) & "'"
            sqlUpdate = sqlUpdate & ",'" & EscapeSql(TransType) & "'"
            sqlUpdate = sqlUpdate & ",TrnList.Lne"
            sqlUpdate = sqlUpdate & ",TrnList.Part"
            sqlUpdate = sqlUpdate & ",TrnList.[Desc]"
            sqlUpdate = sqlUpdate & ",TrnList.Ord"
            sqlUpdate = sqlUpdate & ",TrnList.Supp"
            sqlUpdate = sqlUpdate & ",TrnList.BkOrd"
            sqlUpdate = sqlUpdate & ",TrnList.TaxCode"
            sqlUpdate = sqlUpdate & ",TrnList.RefPrice"
            sqlUpdate = sqlUpdate & ",TrnList.Disc"
            sqlUpdate = sqlUpdate & ",TrnList.Price"
            sqlUpdate = sqlUpdate & ",TrnList.Nett"
            sqlUpdate = sqlUpdate & ",TrnList.Cost"
            sqlUpdate = sqlUpdate & ",TrnList.Profit"
            sqlUpdate = sqlUpdate & ",TrnList.SerialNo"
            sqlUpdate = sqlUpdate & ",TrnList.RefNote"
            sqlUpdate = sqlUpdate & ",TrnList.PartsLabour"
            sqlUpdate = sqlUpdate & ",TrnList.PreTaxPrice"
            sqlUpdate = sqlUpdate & ",TrnList.TaxPrice"
            sqlUpdate = sqlUpdate & ",TrnList.Freight"
            sqlUpdate = sqlUpdate & ",TrnList.SalesTax"
            ' This value fills the Reference column with the customer code.
            sqlUpdate = sqlUpdate & ",'" & EscapeSql(Trim(PBS.getO(pbsO, 1, "CustCode"))) & "'"

            ' Val of a blank or non-numeric AdjustStock is 0. In that case OrderNo is stored as
            ' the text 'No Stk Adj' instead of the order number.
            If Val(PBS.getO(pbsO, 1, "AdjustStock")) = 0 Then
                sqlUpdate = sqlUpdate & ",'No Stk Adj'"
            Else
                sqlUpdate = sqlUpdate & ",'" & EscapeSql(Trim(PBS.getO(pbsO, 1, "OrderNo"))) & "'"
            End If
            ' InvNo, then PackSlip, then DueDate, as in the column list.
            sqlUpdate = sqlUpdate & ",'" & EscapeSql(Trim(InvoiceNo)) & "'"
            sqlUpdate = sqlUpdate & ",'" & EscapeSql(Trim(PBS.getO(pbsO, 1, "PackSlip"))) & "'"
            sqlUpdate = sqlUpdate & ",'" & DueDateDT.ToString(PBS.dateFormat) & "'"

            sqlUpdate = sqlUpdate & ",'" & EscapeSql(Trim(PBS.getO(pbsO, 1, "SalesMan"))) & "'"
            sqlUpdate = sqlUpdate & ",'" & EscapeSql(Trim(PBS.getO(pbsO, 1, "DeptCode"))) & "'"
            sqlUpdate = sqlUpdate & ",'" & EscapeSql(Trim(PBS.getO(pbsO, 1, "UserID"))) & "'"
            ' TaxStatus keeps only the first character of TaxNumber.
            sqlUpdate = sqlUpdate & ",'" & EscapeSql(Left(PBS.getO(pbsO, 1, "TaxNumber"), 1)) & "'"
            ' Hour records the current clock hour (0 to 23), not the hour of the due date.
            sqlUpdate = sqlUpdate & "," & Hour(Now())
            ' recBatchNo is written without quotes, so it is inserted as a number.
            sqlUpdate = sqlUpdate & "," & recBatchNo
            sqlUpdate = sqlUpdate & ",'IE'"
            ' FromArea and ToArea come from CsgnFrom and CsgnTo.
            sqlUpdate = sqlUpdate & ",'" & EscapeSql(CsgnFrom) & "'"
            sqlUpdate = sqlUpdate & ",'" & EscapeSql(CsgnTo) & "'"

            ' One Stktrans row is written per TrnList line. There is no Part > '.' filter here, so
            ' lines without a part are copied as well.
            sqlUpdate = sqlUpdate & " from TrnList where TrnList.id ='" & EscapeSql(trnID) & "'"

            ' A failed insert throws, so the Catch logs it and returns False.
            If writeD(sqlUpdate) = False Then
                Throw New Exception("Stktrans Insert:" & PBS.errorMessage)
            End If
            TrnUpdateSQL = True
        Catch ex As Exception
            PBS.LogError(Me.GetType.Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message)
            PBS.errorMessage = ex.Message
            TrnUpdateSQL = False
        End Try
    End Function

End Class
