' Starts a stocktake over the stock data. The filtered products get their current stock quantities
' copied into the count fields. Optionally, their stock is written off to zero through negative
' "ST" stock transactions that share one batch number. The method opens two Access databases
' through DAO and runs a filtered product query. It then walks the results, seeking each part in
' the indexed Product and ProdCsgn recordsets to update it. When a warehouse area is given, the
' product's total stock is rebuilt afterwards from its area rows.
Imports System.Data.OleDb
Imports System.Security.Cryptography

Partial Public Class WelriNia

   

    ''' <summary>
    ''' WHArea empty means product-level stock and non-empty means that area's ProdCsgn rows.
    ''' zeroStock also writes stock off to zero, and enteredby, when given, goes into each
    ''' transaction's SalesMan field. The return is "Success" or a message starting with "!".
    ''' </summary>
    Friend Function initialiseStocktake(ByVal dbLocation As String, ByVal WHArea As String, ByVal dxGenerate As String, ByVal zeroStock As Boolean, Optional enteredby As String = "") As String
        dbLocation = getLocation(dbLocation)
        ' A read-lock check that reports a problem with a leading "!" stops the stocktake before
        ' any database is opened, and that message is returned unchanged.
        Dim result As String = getLockStatus(dbLocation, "READ", "")
        If Mid(result, 1, 1) = "!" Then Return result
        Dim chrFieldSep As String = Chr(149)
        Dim chrRecordSep As String = Chr(151)
        Dim chrRecordEnd As String = Chr(155)
        Dim splitField() As String
        ' The caller's "~~", "~_" and "~|" markers become single separator characters, so field,
        ' record and end-of-record breaks can be split on one character each.
        dxGenerate = dxGenerate.Replace("~~", chrFieldSep)
        dxGenerate = dxGenerate.Replace("~_", chrRecordSep)
        dxGenerate = dxGenerate.Replace("~|", chrRecordEnd)
        splitField = dxGenerate.Split(chrRecordEnd)
        Dim db As Microsoft.Office.Interop.Access.Dao.Database
        Dim dbO As Microsoft.Office.Interop.Access.Dao.Database
        db = DBEngine.OpenDatabase(dbLocation & "\pbs.mdb", False, False, ";pwd=" & dbPwd)
        dbO = DBEngine.OpenDatabase(dbLocation & "\pbo.mdb", False, False, ";pwd=" & dbPwd)
        Dim rsProduct As Microsoft.Office.Interop.Access.Dao.Recordset
        Dim rsProduct2 As Microsoft.Office.Interop.Access.Dao.Recordset
        Dim rsProdCsgn As Microsoft.Office.Interop.Access.Dao.Recordset
        Dim rsCsgnArea As Microsoft.Office.Interop.Access.Dao.Recordset
        Dim rsStkTrans As Microsoft.Office.Interop.Access.Dao.Recordset
        Dim rsInfo As Microsoft.Office.Interop.Access.Dao.Recordset
        Dim rsPBSInfo As Microsoft.Office.Interop.Access.Dao.Recordset
        Dim rsBusInfo As Microsoft.Office.Interop.Access.Dao.Recordset
        rsProduct = db.OpenRecordset("Product")
        rsProduct.Index = "Part"
        rsProdCsgn = db.OpenRecordset("ProdCsgn")
        rsProdCsgn.Index = "Part"
        rsCsgnArea = db.OpenRecordset("CsgnArea")
        rsCsgnArea.Index = "Area"
        rsInfo = db.OpenRecordset("Info")
        rsPBSInfo = db.OpenRecordset("PBSInfo")
        rsBusInfo = db.OpenRecordset("BusInfo")
        ' The Activated999 flag in BusInfo decides which database holds Stktrans: pbs.mdb when
        ' false and pbo.mdb when true.
        Dim activatedQuery As Boolean = rsBusInfo.Fields("Activated999").Value
        If activatedQuery = False Then
            rsStkTrans = db.OpenRecordset("Stktrans")
        Else
            rsStkTrans = dbO.OpenRecordset("Stktrans")
        End If
        Try
            Dim selQuery As String = ""
            ' With an area, the quantity and count columns come from that area's ProdCsgn row, but
            ' description and cost still come from Product. Single quotes are doubled so the area
            ' can sit inside the SQL literal.
            If WHArea > "" Then
                selQuery = "Select Product.Part,Product.Descr,Product.AveCost,ProdCsgn.InstkQty,ProdCsgn.Count,ProdCsgn.newCount from ProdCsgn "
                selQuery += " inner join Product on (Product.Part=ProdCsgn.Part and ProdCsgn.Area = '" & Replace(WHArea, "'", "''") & "')"

            Else
                selQuery = "Select Product.Part,Product.Descr,Product.InstkQty,Product.AveCost,Product.Count,Product.newCount from Product "
            End If
            ' Only parts sorting after "." are selected, which leaves out blank part codes.
            selQuery += " where product.part > '.' "
            ' Each optional filter (preferred supplier, group, subgroup, location, active only) is
            ' read by name from the split options and is only added when it has a non-blank value.
            If Trim(getO(splitField, 1, "PrefSupp")) > "" Then selQuery += " and Product.PrefSupp = '" & Replace(Trim(getO(splitField, 1, "PrefSupp")), "'", "''") & "'"
            If Trim(getO(splitField, 1, "GrpCode")) > "" Then selQuery += " and Product.GrpCode = '" & Replace(Trim((getO(splitField, 1, "GrpCode"))), "'", "''") & "'"
            If Trim(getO(splitField, 1, "SubGroup")) > "" Then selQuery += " and Product.SubGroup = '" & Replace(Trim((getO(splitField, 1, "SubGroup"))), "'", "''") & "'"
            If Trim(getO(splitField, 1, "Location")) > "" Then selQuery += " and Product.Location = '" & Replace(Trim((getO(splitField, 1, "Location"))), "'", "''") & "'"
            If fnTrue(getO(splitField, 1, "ActiveOnly")) Then selQuery += " and Product.active = true  "
            selQuery += " Order by Product.Part"
            rsProduct2 = db.OpenRecordset(selQuery)
            ' Every transaction in this run gets the next batch number. For example, a stored
            ' RecBatchNo of 41 gives batch 42, and Info is later moved on to 42.
            Dim RecBatchNo As Double = Val(rsInfo.Fields("RecBatchNo").Value & "") + 1
            Dim PbsDate As Date = rsInfo.Fields("PbsDate").Value
            Dim P1 As String = ""
            Dim P2 As Double = 0
            Dim P3 As Double = 0
            Dim stRecs As Integer = 0
            Do Until rsProduct2.EOF
                P1 = Trim(rsProduct2.Fields("Part").Value & "")
                ' Query rows whose part is not found in the Product index are skipped without any
                ' change.
                rsProduct.Seek("=", P1)
                If rsProduct.NoMatch = False Then
                    ' P2 holds the product's total stock before anything is zeroed, so it can be
                    ' used for the transaction's remaining quantity below.
                    P2 = Val(rsProduct.Fields("InStkQty").Value & "")
                    If WHArea = "" Then
                        EditRec(rsProduct)
                        rsProduct.Fields("Count").Value = Val(rsProduct.Fields("Instkqty").Value & "")
                        UpdateRec(rsProduct)
                    Else
                        rsProdCsgn.Seek("=", P1, WHArea)
                        If rsProdCsgn.NoMatch = False Then
                            EditRec(rsProdCsgn)
                            rsProdCsgn.Fields("Count").Value = Val(rsProdCsgn.Fields("Instkqty").Value & "")
                            UpdateRec(rsProdCsgn)
                        End If
                    End If
                    If zeroStock Then
                        ' Only non-zero quantities produce a transaction. With an area set, this
                        ' is the area quantity from the query, not the product total.
                        If Val(rsProduct2.Fields("InstkQty").Value & "") <> 0 Then
                            P3 = Val(rsProduct2.Fields("InstkQty").Value & "")
                            stRecs += 1
                            AddNewRec(rsStkTrans)
                            ' The ID is "ST" followed by the record's UID and is cut to the ID
                            ' field's size.
                            rsStkTrans.Fields("ID").Value = Left("ST" & Trim(rsStkTrans.Fields("UID").Value & ""), rsStkTrans.Fields("ID").Size)
                            rsStkTrans.Fields("Part").Value = rsProduct2.Fields("Part").Value & ""
                            If WHArea > "" Then
                                rsStkTrans.Fields("FromArea").Value = WHArea
                            End If
                            If Trim(rsProduct2.Fields("Descr").Value & "") > "" Then
                                rsStkTrans.Fields("Desc").Value = Left(rsProduct2.Fields("Descr").Value & "", rsStkTrans.Fields("Desc").Size)
                            End If
                            If WHArea > "" Then
                                rsStkTrans.Fields("OrderNo").Value = Left(WHArea, 10)
                            End If
                            rsStkTrans.Fields("Reference").Value = "STOCKTAKE"
                            ' When GL sales posting is on, the reference is marked "STOCKTAKE+"
                            ' and the row is flagged for the GL with status "PBS".
                            If rsPBSInfo.Fields("GLSalesYN").Value = True Then
                                rsStkTrans.Fields("Reference").Value = "STOCKTAKE+"
                                rsStkTrans.Fields("GLStatus").Value = "PBS"
                            End If
                            rsStkTrans.Fields("BatchNo").Value = RecBatchNo
                            ' The quantity is written off as a negative supply valued at average
                            ' cost. For example, 5 on hand at 12.50 gives Supp -5 and Nett -62.50.
                            rsStkTrans.Fields("Supp").Value = P3 * -1
                            rsStkTrans.Fields("Price").Value = Val(rsProduct2.Fields("AveCost").Value & "")
                            rsStkTrans.Fields("Nett").Value = rsStkTrans.Fields("Supp").Value * Val(rsProduct2.Fields("AveCost").Value & "")
                            rsStkTrans.Fields("TrnType").Value = "ST"
                            rsStkTrans.Fields("PartsLabour").Value = "P"
                            rsStkTrans.Fields("DueDate").Value = PbsDate
                            rsStkTrans.Fields("RefNote").Value = "INITIALISE"
                            rsStkTrans.Fields("EnteredFrom").Value = "ST"
                            If WHArea > "" Then rsStkTrans.Fields("WHQty").Value = 0
                            ' The stock left after the write-off is the product total minus the
                            ' quantity removed. For example, a total of 20 with 5 in the area
                            ' leaves 15, and without an area both values are normally equal,
                            ' giving 0.
                            rsStkTrans.Fields("Instkqty").Value = P2 - P3
                            If enteredby > "" Then rsStkTrans.Fields("SalesMan").Value = Left(enteredby, rsStkTrans.Fields("SalesMan").Size)
                            UpdateRec(rsStkTrans)
                        End If
                        ' After a write-off, both quantity and value are cleared on the Product
                        ' row or on this area's ProdCsgn row.
                        If WHArea = "" Then
                            rsProduct.Seek("=", P1)
                            If rsProduct.NoMatch = False Then
                                EditRec(rsProduct)
                                rsProduct.Fields("InStkQty").Value = 0
                                rsProduct.Fields("InStkVal").Value = 0
                                UpdateRec(rsProduct)
                            End If
                        Else
                            rsProdCsgn.Seek("=", P1, WHArea)
                            If rsProdCsgn.NoMatch = False Then
                                EditRec(rsProdCsgn)
                                rsProdCsgn.Fields("InStkQty").Value = 0
                                rsProdCsgn.Fields("InStkVal").Value = 0
                                UpdateRec(rsProdCsgn)
                            End If
                        End If
                    End If
                    ' NewCount is taken after any zeroing, so it ends up 0 on a write-off and
                    ' otherwise equals the current stock.
                    If WHArea = "" Then
                        rsProduct.Seek("=", P1)
                        If rsProduct.NoMatch = False Then
                            EditRec(rsProduct)
                            rsProduct.Fields("NewCount").Value = Val(rsProduct.Fields("Instkqty").Value & "")
                            UpdateRec(rsProduct)
                        End If
                    Else
                        rsProdCsgn.Seek("=", P1, WHArea)
                        If rsProdCsgn.NoMatch = False Then
                            EditRec(rsProdCsgn)
                            rsProdCsgn.Fields("NewCount").Value = Val(rsProdCsgn.Fields("Instkqty").Value & "")
                            UpdateRec(rsProdCsgn)
                        End If
                    End If
                    ' The product total is rebuilt from its area rows because an area was just
                    ' zeroed. Areas with "#" in their name are left out, as are areas missing from
                    ' CsgnArea or marked Exclude. For example, A 3, B 4 (Exclude) and C#1 2 give a
                    ' total of 3.
                    If WHArea > "" Then
                        'loop thru prodcsgn rs for other areas
                        P2 = 0
                        ' Seeking with a null area lands on the first ProdCsgn row for this part,
                        ' and the loop below then walks forward until the part changes.
                        rsProdCsgn.Seek(">=", P1, DBNull.Value)
                        If rsProdCsgn.NoMatch = False Then
                            Do While Trim(rsProdCsgn.Fields("Part").Value & "") = Trim(P1)
                                If InStr(rsProdCsgn.Fields("Area").Value, "#") = 0 Then
                                    rsCsgnArea.Seek("=", rsProdCsgn.Fields("Area").Value)
                                    If rsCsgnArea.NoMatch = False Then
                                        If rsCsgnArea.Fields("Exclude").Value = False Then
                                            P2 = P2 + Val(rsProdCsgn.Fields("InStkQty").Value & "")
                                        End If
                                    End If
                                End If
                                rsProdCsgn.MoveNext()
                                ' The loop leaves at end of file so that Part is never read past
                                ' the last record.
                                If rsProdCsgn.EOF Then Exit Do
                            Loop
                        End If
                        rsProduct.Seek("=", P1)
                        If rsProduct.NoMatch = False Then
                            EditRec(rsProduct)
                            rsProduct.Fields("InStkQty").Value = P2
                            ' Stock value is rebuilt as the new total times the product's average
                            ' cost.
                            rsProduct.Fields("InStkVal").Value = P2 * Val(rsProduct.Fields("AveCost").Value & "")
                            UpdateRec(rsProduct)
                        End If
                    End If
                End If
                rsProduct2.MoveNext()
            Loop
            ' The batch number is only used up when at least one transaction was written. A
            ' failure here raises an error, so the run is not reported as a success.
            If stRecs > 0 Then
                If EditRec(rsInfo) = False Then Throw New Exception("Error EditRec Info - " & errorMessage)
                rsInfo.Fields("recBatchNo").Value = Val(rsInfo.Fields("RecBatchNo").Value & "") + 1
                If UpdateRec(rsInfo) = False Then Throw New Exception("Error UpdateRec Info - " & errorMessage)
            End If

            closeRS(rsProduct)
            closeRS(rsProduct2)
            closeRS(rsProdCsgn)
            closeRS(rsCsgnArea)
            closeRS(rsInfo)
            closeRS(rsPBSInfo)
            closeRS(rsBusInfo)
            closeRS(rsStkTrans)
            closeDB(db)
            closeDB(dbO)
            result = "Success"
        Catch ex As Exception
            ' Any error is logged, both databases are closed, and the message is returned with a
            ' leading "!" so callers can test for failure the same way as with the lock check.
            LogError(Me.GetType().Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod.Name, ex.Message)
            closeDB(db)
            closeDB(dbO)
            result = "!" & ex.Message
        End Try
        ' The result is "Success", the lock-check message, or the "!"-prefixed error text.
        Return result
    End Function
   

End Class
