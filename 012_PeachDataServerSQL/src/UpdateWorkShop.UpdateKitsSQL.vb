' Posts the stock effects of the kit lines on one transaction (trnID) through a fixed sequence of
' SQL statements sent to writeD. It first prices each kit line from its components' average costs.
' It then takes the components out of Product and ProdGrph, and also out of the ProdCsgn and
' CsgnGrph rows of area CsgnList when CsgnYN is set, and adds the kit part's own quantity back
' into stock at that price. StkTrans rows with the ID 'KM' plus InvoiceNo are written for both
' sides unless SupressKitTrn is set, and each kit line's Cost and Profit are recomputed last.
' Every statement is built by concatenation from class-level fields (trnID, InvoiceNo, DueDateDT,
' PBSDateDT, the Csgn values and the two settings DataSets), which must be set before the call,
' with text values passed through SqlText.
Imports System
Imports System.Data

Partial Class UpdateWorkShop


    ''' <summary>
    ''' The order is fixed because later statements read what earlier ones wrote: KitCost feeds the
    ''' kit part's restock, and the restocked Product.AveCost feeds the area value and the final
    ''' Cost and Profit. This method opens no transaction of its own, so statements that ran before
    ''' a failure are not undone here.
    ''' </summary>
    Private Function UpdateKitsSQL() As Boolean
        Try

            sqlUpdate = ""
            sqlUpdate &= "WITH TrnSupp as "
            ' KitTotal sums KitQty*AveCost over a kit line's components. For example, components 2
            ' at 3.00 and 1 at 4.00 give 10.00. ISNULL turns a sum with no non-null terms into 0.
            ' Lines whose Part has no Kit rows drop out of the inner joins and keep their existing
            ' KitCost.
            sqlUpdate &= " (SELECT Lne,TrnList.Part, isnull(SUM(KitQty*AveCost) ,0) as KitTotal FROM TrnList"
            sqlUpdate &= " INNER JOIN Kit ON TrnList.Part = Kit.KitCode "
            sqlUpdate &= " INNER JOIN Product ON Product.Part=Kit.KitPart"
            sqlUpdate &= " WHERE TrnList.id ='" & SqlText(trnID) & "' GROUP BY TrnList.Lne,TrnList.Part)"
            ' Joining back on Lne alone is enough because the CTE is already limited to this
            ' trnID, and the outer WHERE repeats that limit.
            sqlUpdate &= " Update TrnList SET TrnList.KitCost= TrnSupp.KitTotal"
            sqlUpdate &= " From TrnList inner Join TrnSupp on TrnList.Lne = TrnSupp.Lne"
            sqlUpdate &= " where TrnList.id ='" & SqlText(trnID) & "'"
            If writeD(sqlUpdate) = False Then Throw New Exception("KitCost Update:" & PBS.errorMessage)

            sqlFields = ""
            ' In these deltas, TrnList and Kit refer to the aggregated source built in the
            ' statement below, not to the base tables.
            sqlFields &= " Product.InstkQty = Product.InStkQty - TrnList.Supp * Kit.KitQty "
            sqlFields &= ",Product.UseQtyMtd = Product.UseQtyMtd + TrnList.Supp * Kit.KitQty "
            sqlFields &= ",Product.UseQtyYtd = Product.UseQtyYtd + TrnList.Supp * Kit.KitQty "
            ' With SalesIncludeUsage on, component consumption is also counted as sales.
            If BusinfoDS.Tables(0).Rows(0)("SalesIncludeUsage") = True Then
                sqlFields &= ",Product.SalQtyMtd = Product.SalQtyMtd + TrnList.Supp * Kit.KitQty "
                sqlFields &= ",Product.SalQtyYtd = Product.SalQtyYtd + TrnList.Supp * Kit.KitQty "
            End If
            ' In SQL Server each SET expression reads the row as it was before the update, so the
            ' new quantity is recomputed here rather than taken from the InstkQty just assigned.
            ' Example: InStkQty 10, 3 taken and AveCost 2 give InStkQty 7 and InStkVal 14.
            sqlFields &= ", Product.InStkVal = (Product.InStkQty - TrnList.Supp * Kit.KitQty)*Product.AveCost"
            sqlFields &= ", Product.LastModified = '" & PBSDateDT.ToString(PBS.dateFormat) & "'"
            If PbsinfoDS.Tables(0).Rows(0)("ActivePartsOnly") = True Then
                sqlFields &= ",Active = 1"
            End If
            ' Kit lines are summed per component first, so TrnList.Supp holds the total taken out
            ' of each component and Kit.KitQty is 1.
            sqlUpdate = "Update Product set " & sqlFields & " from (Select Kit.KitPart, SUM(TrnList.Supp * Kit.KitQty) as Supp from TrnList inner Join Kit on TrnList.Part = Kit.KitCode where TrnList.id ='" & SqlText(trnID) & "' group by Kit.KitPart) TrnList cross join (Select 1 as KitQty) Kit inner join Product on Product.Part = TrnList.KitPart"
            ' The per-component sum matters because an UPDATE ... FROM that matches one Product
            ' row to several source rows applies only one of them. Without it, a component used by
            ' two kit lines would lose only one line's quantity.
            If writeD(sqlUpdate) = False Then Throw New Exception("Kit Update:" & PBS.errorMessage)

            'update prodgrph
            sqlUpdate = "Insert Into ProdGrph (Part, Year, Month) Select distinct Kit.KitPart, " & Year(DueDateDT) & ", " & Month(DueDateDT) & " from TrnList inner Join Kit on TrnList.Part = Kit.KitCode where TrnList.id ='" & SqlText(trnID) & "'"
            ' The insert first creates any missing month row for a component, so the UPDATE below
            ' can add usage through its inner join. Both statements include only lines whose Part
            ' sorts above '.'.
            sqlUpdate &= " and TrnList.Part >'.' and not exists (Select ProdGrph.Part from ProdGrph where ProdGrph.Part = Kit.KitPart and ProdGrph.Year = " & Year(DueDateDT) & " and ProdGrph.Month = " & Month(DueDateDT) & ")"
            If writeD(sqlUpdate) = False Then Throw New Exception("ProdCsgn Update:" & PBS.errorMessage)
            sqlFields = ""
            sqlFields &= " ProdGrph.UsageQty = ProdGrph.UsageQty + TrnList.Supp * Kit.KitQty"
            If BusinfoDS.Tables(0).Rows(0)("SalesIncludeUsage") = True Then
                sqlFields &= ", ProdGrph.SalesQty = ProdGrph.SalesQty + TrnList.Supp * Kit.KitQty"
            End If
            ' Uses the same per-component aggregation and constant-1 KitQty as the Product update,
            ' limited to the row for the DueDateDT year and month.
            sqlUpdate = "Update ProdGrph set  " & sqlFields & " from (Select Kit.KitPart, SUM(TrnList.Supp * Kit.KitQty) as Supp from TrnList inner Join Kit on TrnList.Part = Kit.KitCode where TrnList.id ='" & SqlText(trnID) & "' and TrnList.Part >'.' group by Kit.KitPart) TrnList cross join (Select 1 as KitQty) Kit inner join ProdGrph on ProdGrph.Part = TrnList.KitPart where ProdGrph.Year = " & Year(DueDateDT) & " and ProdGrph.Month = " & Month(DueDateDT)
            If writeD(sqlUpdate) = False Then Throw New Exception("ProdGrph Update:" & PBS.errorMessage)

            ''update prodCsgn
            If CsgnYN = True Then
                ' Consignment rows are keyed by Part and Area. Missing component rows for CsgnList
                ' are created first so the update below finds them.
                sqlUpdate = "Insert Into ProdCsgn (Part, Area) Select distinct Kit.KitPart, '" & SqlText(CsgnList) & "' from TrnList inner Join Kit on TrnList.Part = Kit.KitCode where TrnList.id ='" & SqlText(trnID) & "'"
                sqlUpdate &= " and not exists (Select ProdCsgn.Part from ProdCsgn where ProdCsgn.Part = Kit.KitPart and ProdCsgn.Area = '" & SqlText(CsgnList) & "')"
                If writeD(sqlUpdate) = False Then Throw New Exception("ProdCsgn Update:" & PBS.errorMessage)
                sqlFields = ""
                sqlFields &= " ProdCsgn.InstkQty = ProdCsgn.InStkQty -TrnList.Supp * Kit.KitQty "
                sqlFields &= ",ProdCsgn.UseQtyMtd = ProdCsgn.UseQtyMtd + TrnList.Supp * Kit.KitQty "
                sqlFields &= ",ProdCsgn.UseQtyYtd = ProdCsgn.UseQtyYtd + TrnList.Supp * Kit.KitQty "
                If BusinfoDS.Tables(0).Rows(0)("SalesIncludeUsage") = True Then
                    sqlFields &= ",ProdCsgn.SalQtyMtd = ProdCsgn.SalQtyMtd + TrnList.Supp * Kit.KitQty "
                    sqlFields &= ",ProdCsgn.SalQtyYtd = ProdCsgn.SalQtyYtd + TrnList.Supp * Kit.KitQty "
                End If
                ' The area value uses Product.AveCost from the join added on the next line,
                ' applied to the area's new quantity.
                sqlFields &= ", ProdCsgn.InStkVal = (ProdCsgn.InStkQty -TrnList.Supp * Kit.KitQty)*Product.AveCost"
                sqlUpdate = "Update ProdCsgn set " & sqlFields & " from (Select Kit.KitPart, SUM(TrnList.Supp * Kit.KitQty) as Supp from TrnList inner Join Kit on TrnList.Part = Kit.KitCode where TrnList.id ='" & SqlText(trnID) & "' group by Kit.KitPart) TrnList cross join (Select 1 as KitQty) Kit inner join ProdCsgn on (ProdCsgn.Part = TrnList.KitPart and ProdCsgn.Area = '" & SqlText(CsgnList) & "')"
                sqlUpdate &= " inner join Product on Product.Part = prodCsgn.Part"
                If writeD(sqlUpdate) = False Then Throw New Exception("Kit Update:" & PBS.errorMessage)

                'update CsgnGrph
                sqlUpdate = "Insert Into CsgnGrph (Part, Area, Year, Month) Select distinct Kit.KitPart, '" & SqlText(CsgnList) & "', " & Year(DueDateDT) & ", " & Month(DueDateDT) & " from TrnList inner Join Kit on TrnList.Part = Kit.KitCode where TrnList.id ='" & SqlText(trnID) & "'"
                ' Uses the same insert-then-update pattern keyed by Part, Area, Year and Month.
                ' Unlike ProdGrph, these statements have no filter on TrnList.Part > '.'.
                sqlUpdate &= " and not exists (Select CsgnGrph.Part from CsgnGrph where CsgnGrph.Part = Kit.KitPart and CsgnGrph.Year = " & Year(DueDateDT) & " and CsgnGrph.Month = " & Month(DueDateDT) & " and CsgnGrph.Area ='" & SqlText(CsgnList) & "')"
                If writeD(sqlUpdate) = False Then Throw New Exception("ProdCsgn Update:" & PBS.errorMessage)
                sqlFields = ""
                sqlFields &= " CsgnGrph.UsageQty = CsgnGrph.UsageQty  + TrnList.Supp * Kit.KitQty"
                If BusinfoDS.Tables(0).Rows(0)("SalesIncludeUsage") = True Then
                    sqlFields &= ", CsgnGrph.SalesQty = CsgnGrph.SalesQty  + TrnList.Supp * Kit.KitQty"
                End If
                sqlUpdate = "Update CsgnGrph set  " & sqlFields & " from (Select Kit.KitPart, SUM(TrnList.Supp * Kit.KitQty) as Supp from TrnList inner Join Kit on TrnList.Part = Kit.KitCode where TrnList.id ='" & SqlText(trnID) & "' group by Kit.KitPart) TrnList cross join (Select 1 as KitQty) Kit  inner Join CsgnGrph on CsgnGrph.Part = TrnList.KitPart  where CsgnGrph.Year = " & Year(DueDateDT) & " and CsgnGrph.Month = " & Month(DueDateDT) & " and Area ='" & SqlText(CsgnList) & "'"
                If writeD(sqlUpdate) = False Then Throw New Exception("CsgnGrph Update:" & PBS.errorMessage)
            End If

            ''update stkTrans
            If PbsinfoDS.Tables(0).Rows(0)("SupressKitTrn") = False Then
                ' Writes one movement row per kit line and component. Each row carries the kit
                ' line's Lne and Part, the negated Supp*KitQty as quantity, and the component's
                ' AveCost times KitQty as cost.
                sqlUpdate = "Insert Into Stktrans (ID,Lne,Reference,OrderNo,InvNo,DueDate,TrnType,Part,Supp,Cost,InstkQty,BatchNo,EnteredFrom,Source,FromArea,ToArea) "
                sqlUpdate &= " Select 'KM" & SqlText(Trim(InvoiceNo)) & "'"
                sqlUpdate &= ",TrnList.Lne"
                sqlUpdate &= ",'" & SqlText(Trim(PBS.getO(pbsO, 1, "CustCode"))) & "'"
                sqlUpdate &= ",'" & SqlText(Trim(PBS.getO(pbsO, 1, "OrderNo"))) & "'"
                sqlUpdate &= ",'" & SqlText(Trim(InvoiceNo)) & "'"
                sqlUpdate &= ",'" & DueDateDT.ToString(PBS.dateFormat) & "'"
                sqlUpdate &= ",'KM'"
                sqlUpdate &= ",TrnList.Part"
                sqlUpdate &= ",TrnList.Supp*Kit.KitQty*-1"
                sqlUpdate &= ",Product.AveCost*Kit.KitQty"
                ' This is the component's stock after the deduction above. It is overwritten later
                ' by the refresh that follows both inserts.
                sqlUpdate &= ",Product.InStkQty"
                sqlUpdate &= "," & recBatchNo
                sqlUpdate &= ",'IE'"
                sqlUpdate &= ",'" & SqlText(trnSource) & "'"
                sqlUpdate &= ",'" & SqlText(CsgnFrom) & "'"
                sqlUpdate &= ",'" & SqlText(CsgnTo) & "'"
                sqlUpdate &= " from TrnList inner Join Kit on TrnList.Part = Kit.KitCode inner join Product on Product.Part = Kit.KitPart where TrnList.id ='" & SqlText(trnID) & "'"
                If writeD(sqlUpdate) = False Then Throw New Exception("Kit Trn Update:" & PBS.errorMessage)
            End If
            ''update product
            sqlFields = ""
            ' Restocks the kit part itself. Each qualifying line adds its Supp and sets the
            ' current and last cost to the KitCost priced in the first statement.
            sqlFields &= " Product.InstkQty = Product.InStkQty + TrnList.Supp "
            sqlFields &= " ,Product.CurrCost = TrnList.KitCost"
            sqlFields &= " ,Product.LastCost = TrnList.KitCost"
            ' Weighted average over the kit part's own stock. It falls back to KitCost when the
            ' current average is zero or less, or when the stock before or after restocking is below 1. Example:
            ' InStkQty 8 before restocking, Supp 2, AveCost 4 and KitCost 6 give (8*4 + 2*6)/10 = 4.4.
            sqlFields &= " ,Product.AveCost = CASE WHEN (Product.AveCost<=0 or Product.InStkQty <1 or (Product.InStkQty+TrnList.Supp) <1) THEN TrnList.KitCost ELSE (Product.InStkQty*Product.AveCost + TrnList.Supp*KitCost)/(Product.InStkQty+TrnList.Supp)  END"
            ' Uses the same fallback test as AveCost, on pre-update values. With the figures
            ' above, the value is 8*4 + 2*6 = 44, which equals the new quantity 10 times the new
            ' average 4.4. On fallback it is the new quantity times KitCost.
            sqlFields &= ", Product.InStkVal = CASE WHEN (Product.AveCost<=0 or Product.InStkQty <1 or (Product.InStkQty+TrnList.Supp) <1) THEN (Product.InStkQty+TrnList.Supp)*TrnList.KitCost ELSE Product.InStkQty*Product.AveCost + TrnList.Supp*TrnList.KitCost END"
            sqlFields &= ", Product.LastModified = '" & PBSDateDT.ToString(PBS.dateFormat) & "'"
            If PbsinfoDS.Tables(0).Rows(0)("ActivePartsOnly") = True Then
                sqlFields &= ",Active = 1"
            End If

            sqlUpdate = "Update Product set " & sqlFields & " from TrnList inner join Product on Product.Part = TrnList.Part where TrnList.id ='" & SqlText(trnID) & "'"
            ' Only lines with KitCost above -1 take part here and in the kit-part statements that
            ' follow. The first statement writes KitCost only on lines that have Kit rows, so
            ' other lines pass or fail this test on the KitCost they already hold.
            sqlUpdate &= " and TrnList.KitCost > -1"
            If writeD(sqlUpdate) = False Then Throw New Exception("Kit Update:" & PBS.errorMessage)
            If CsgnYN = True Then
                ' Adds a missing ProdCsgn row for the kit part in area CsgnList before the area
                ' restock below.
                sqlUpdate = "Insert Into ProdCsgn (Part, Area) Select TrnList.Part, '" & SqlText(CsgnList) & "' from TrnList where TrnList.id ='" & SqlText(trnID) & "' and TrnList.KitCost > -1"
                sqlUpdate &= " and not exists (Select ProdCsgn.Part from ProdCsgn where ProdCsgn.Part = TrnList.Part"
                sqlUpdate &= " and ProdCsgn.Area = '" & SqlText(CsgnList) & " ')"
                If writeD(sqlUpdate) = False Then Throw New Exception("ProdCsgn Update:" & PBS.errorMessage)
                sqlFields = ""
                sqlFields &= " ProdCsgn.InstkQty = ProdCsgn.InStkQty + TrnList.Supp "
                sqlFields &= " ,ProdCsgn.CurrCost = TrnList.KitCost"
                sqlFields &= " ,ProdCsgn.LastCost = TrnList.KitCost"
                ' Uses the same weighted average as the Product update, but the fallback also
                ' applies at an area stock of exactly 1 (<=1 here against <1 there). Example: area
                ' stock 1 and Supp 2 give KitCost directly.
                sqlFields &= " ,ProdCsgn.AveCost = CASE WHEN (ProdCsgn.AveCost<=0 or ProdCsgn.InStkQty <=1 or (ProdCsgn.InStkQty+TrnList.Supp) <1) THEN TrnList.KitCost ELSE (ProdCsgn.InStkQty*ProdCsgn.AveCost + TrnList.Supp*KitCost)/(ProdCsgn.InStkQty+TrnList.Supp)  END"
                ' Product was already restocked by the earlier statement, so this Product.AveCost
                ' is the new company-wide average, applied to the area's new quantity.
                sqlFields &= ", ProdCsgn.InStkVal = (ProdCsgn.InStkQty+TrnList.Supp)*Product.AveCost"
                sqlUpdate = "Update ProdCsgn set " & sqlFields & " from TrnList inner Join Product on Product.Part = TrnList.Part  "
                sqlUpdate &= " inner Join ProdCsgn on (ProdCsgn.Part = TrnList.Part and ProdCsgn.Area = '" & SqlText(CsgnList) & " ')"
                sqlUpdate &= " where TrnList.id ='" & SqlText(trnID) & "' and TrnList.KitCost > -1 "
                If writeD(sqlUpdate) = False Then Throw New Exception("Kit Update:" & PBS.errorMessage)
            End If
            ''update stkTrans

            If PbsinfoDS.Tables(0).Rows(0)("SupressKitTrn") = False Then
                ' Kit-part movement rows share the 'KM' ID with the component rows. They carry a
                ' positive Supp, KitCost as cost, and InStkQty read after the restock.
                sqlUpdate = "Insert Into Stktrans (ID,Lne,Reference,OrderNo,InvNo,DueDate,TrnType,Part,Supp,Cost,InstkQty,BatchNo,EnteredFrom,Source,FromArea,ToArea) "
                sqlUpdate &= " Select 'KM" & SqlText(Trim(InvoiceNo)) & "'"
                sqlUpdate &= ",TrnList.Lne"
                sqlUpdate &= ",'" & SqlText(Trim(PBS.getO(pbsO, 1, "CustCode"))) & "'"
                sqlUpdate &= ",'" & SqlText(Trim(PBS.getO(pbsO, 1, "OrderNo"))) & "'"
                sqlUpdate &= ",'" & SqlText(Trim(InvoiceNo)) & "'"
                sqlUpdate &= ",'" & DueDateDT.ToString(PBS.dateFormat) & "'"
                sqlUpdate &= ",'KM'"
                sqlUpdate &= ",TrnList.Part"
                sqlUpdate &= ",TrnList.Supp"
                sqlUpdate &= ",TrnList.KitCost"
                sqlUpdate &= ",Product.InStkQty"
                sqlUpdate &= "," & recBatchNo
                sqlUpdate &= ",'IE'"
                sqlUpdate &= ",'" & SqlText(trnSource) & "'"
                sqlUpdate &= ",'" & SqlText(CsgnFrom) & "'"
                sqlUpdate &= ",'" & SqlText(CsgnTo) & "'"
                sqlUpdate &= " from TrnList inner join Product on Product.Part = TrnList.Part where TrnList.id ='" & SqlText(trnID) & "'"
                sqlUpdate &= " and TrnList.KitCost > -1"
                If writeD(sqlUpdate) = False Then Throw New Exception("Kit Trn Update:" & PBS.errorMessage)
            End If

            'update instkqty on trn rec
            If PbsinfoDS.Tables(0).Rows(0)("SupressKitTrn") = False Then
                ' Runs after both inserts, so every row with this ID receives the final Product
                ' stock of its Part, replacing the value captured at insert time.
                sqlUpdate = "Update Stktrans set Stktrans.InStkQty = Product.InStkQty from Stktrans inner Join Product on Stktrans.Part = Product.Part"
                sqlUpdate &= " where Stktrans.id ='KM" & SqlText(Trim(InvoiceNo)) & "'"
                If writeD(sqlUpdate) = False Then Throw New Exception("Stktrans.InStkQty:" & PBS.errorMessage)

                If CsgnYN = True Then
                    ' WHQty takes the CsgnList area quantity from ProdCsgn, matched by Part, after
                    ' all area updates have run.
                    sqlUpdate = "Update Stktrans set Stktrans.WHQty = ProdCsgn.inStkQty from Stktrans inner Join ProdCsgn on Stktrans.Part = ProdCsgn.Part "
                    sqlUpdate &= " where Stktrans.id = 'KM" & SqlText(Trim(InvoiceNo)) & "' and ProdCsgn.Area = '" & SqlText(CsgnList) & "' "
                    If writeD(sqlUpdate) = False Then Throw New Exception("Stktrans.WHQty Update:" & PBS.errorMessage)
                End If
            End If

            ' Cost uses the kit part's updated AveCost. Example: AveCost 4.4, Supp 2 and
            ' PreTaxPrice 10 give Cost 8.8 and Profit 20 - 8.8 = 11.2.
            sqlUpdate = "Update TrnList set TrnList.Cost = Product.AveCost*TrnList.Supp, TrnList.Profit= (TrnList.PreTaxPrice*Supp) - (Product.AveCost*TrnList.Supp)"
            sqlUpdate &= " from TrnList inner Join Product on Product.Part = TrnList.Part"
            sqlUpdate &= " where  TrnList.id ='" & SqlText(trnID) & "' and TrnList.KitCost > -1 "
            If writeD(sqlUpdate) = False Then Throw New Exception("Kit ReCost:" & PBS.errorMessage)

            Return True
        Catch ex As Exception
            ' Each writeD failure arrives here as an exception whose message is a step label
            ' followed by PBS.errorMessage. The error is logged with the class and method name,
            ' and errorMessage is replaced with that full text for the caller.
            PBS.LogError(Me.GetType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod.Name, ex.Message)
            PBS.errorMessage = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Doubles each single quote so a value can sit inside a single-quoted SQL literal, for example
    ''' a'b becomes a''b. Nothing is returned as an empty string.
    ''' </summary>
    Private Shared Function SqlText(ByVal value As String) As String
        If value Is Nothing Then Return ""
        Return value.Replace("'", "''")
    End Function

End Class
