' Keeps supplier-order figures on stock records in step with changes made during goods-in, working
' through DAO recordsets. RefreshShipDatesDAO finds the earliest due date of open SO lines for
' each affected part. SOReduceDAO and DeleteBackOrdersDAO lower order quantities and subtract the
' same amounts from SuppOrdQty and SuppOrdVal. AveVehiclesCostDAO evens out average cost across
' in-stock vehicles of one make and model. The routines share the positioned recordsets Prodset,
' CsgnSet and StkOrderSet and the consignment key CsgnList. Each catches its own exceptions,
' leaves the text in PBS.errorMessage and returns False rather than throwing.
Imports QuasaNo.PBS

Partial Class UpdateGoodsin



    ''' <summary>
    ''' Builds a comma-separated part list from the lines of stock transaction ID, plus any parts
    ''' passed in partList. For each part it writes the earliest DueDate among open SO lines to
    ''' SuppOrdDate, or null when it finds no such line.
    ''' </summary>
    Private Function RefreshShipDatesDAO(ByVal ID As String, Optional ByVal partList As String = "") As Boolean

        Try

            Dim PartS As String = ""

            ' An empty ID skips the lookup, so only partList supplies parts.
            If ID > "" Then
                Dim qryStr As String = "'"

                ' Activated999 chooses the pbo or pbs table prefix for the same query.
                If Activated999 Then
                    qryStr = "Select Part from pbo.stktrans where ID ='" & Replace(ID, "'", "''") & "'"
                Else
                    qryStr = "Select Part from pbs.stktrans where ID ='" & Replace(ID, "'", "''") & "'"
                End If


                Dim ds As Microsoft.Office.Interop.Access.dao.Recordset
                qryStr = setDBOpenString(qryStr, dbLocation)
                ds = Pbsdb.OpenRecordset(qryStr)
                If ds.RecordCount > 0 Then
                    ds.MoveFirst()
                    While Not ds.EOF
                        ' Blank parts are dropped so that the list never gets empty entries from
                        ' this query.
                        If Trim(ds.Fields("Part").Value & "") > "" Then
                            If PartS > "" Then PartS = PartS & ","
                            PartS = PartS & Trim(ds.Fields("Part").Value & "")
                        End If
                        ds.MoveNext()
                    End While
                End If
                ds.Close()
            End If

            ' Parts from partList are appended without checking for duplicates. A repeated part is
            ' just processed twice with the same result.
            If partList > "" Then
                If PartS > "" Then PartS = PartS & ","
                PartS = PartS & partList
            End If
            Dim StkTransSet As Microsoft.Office.Interop.Access.dao.Recordset
            ' Reads every open SO line (ID starting SO, Ord above zero) once into a DataTable.
            ' Each part below is then looked up in memory instead of querying per part.
            StkTransSet = Pbodb.OpenRecordset("Select Part,FromArea,DueDate,ShipDate,Ord,ID from Stktrans " & _
            "where ID like 'SO*'  and Ord > 0 order by Part,DueDate")
            Dim tDT As DataTable = CreateDataTableFromRecordset(StkTransSet, "stktrans")
            StkTransSet.Close()
            Dim ds2View As DataView = tDT.DefaultView
            Dim i As Integer = 0
            ' A Date set to Nothing holds its default minimum value, and the code tests for that
            ' value to mean "no due date found yet".
            Dim Dt As Date = Nothing
            If Trim(PartS) > "" Then
                Dim Bits() As String = Trim(PartS).Split(",")
                If Bits.Length > 0 Then
                    ' FindRows searches on the view's sort key, so Sort must name Part before the
                    ' lookup.
                    ds2View.Sort = "Part"
                    For p As Integer = 0 To Bits.Length - 1
                        Dt = Nothing
                        ' Example: part A has open lines due on day 10 and day 4. The loop keeps
                        ' day 4 whatever the row order, and day 4 is written to SuppOrdDate.
                        Dim foundRows() = ds2View.FindRows(Bits(p))
                        If foundRows.Length > 0 Then
                            For i = 0 To foundRows.Length - 1
                                If Dt = Nothing Then
                                    Dt = foundRows(i).Row("DueDate")
                                Else
                                    If foundRows(i).Row("DueDate") < Dt Then
                                        Dt = foundRows(i).Row("DueDate")
                                    End If
                                End If
                            Next
                        End If

                        ' The part is trimmed for the Seek on the product index. A part with no
                        ' product record is skipped silently.
                        Prodset.Seek("=", Trim(Bits(p)))
                        If Not Prodset.NoMatch Then
                            If EditRec(Prodset) = False Then
                                Throw New Exception("Refresh Ship Dates " & PBS.errorMessage)
                            End If
                            ' No open SO line for the part clears SuppOrdDate instead of leaving
                            ' an old date.
                            If Dt = Nothing Then
                                Prodset.Fields("SuppOrdDate").Value = DBNull.Value
                            Else
                                Prodset.Fields("SuppOrdDate").Value = Dt
                            End If
                            If UpdateRec(Prodset) = False Then
                                Throw New Exception("Refresh Ship Dates " & PBS.errorMessage)
                            End If
                        End If
                    Next
                    ' A second pass runs only when a consignment area is set. It repeats the
                    ' minimum-date search restricted to lines whose FromArea equals CsgnList.
                    If CsgnList > "" Then
                        ' The two-column sort must match the two-value key passed to FindRows just
                        ' below.
                        ds2View.Sort = "Part,FromArea"
                        For p As Integer = 0 To Bits.Length - 1
                            Dt = Nothing
                            Dim foundRows() = ds2View.FindRows(New Object() {Bits(p), CsgnList})
                            If foundRows.Length > 0 Then
                                For i = 0 To foundRows.Length - 1
                                    If Dt = Nothing Then
                                        Dt = foundRows(i).Row("DueDate")
                                    Else
                                        If foundRows(i).Row("DueDate") < Dt Then
                                            Dt = foundRows(i).Row("DueDate")
                                        End If
                                    End If
                                Next
                            End If
                            CsgnSet.Seek("=", Trim(Bits(p) & ""), CsgnList)
                            If Not CsgnSet.NoMatch Then
                                If EditRec(CsgnSet) = False Then
                                    Throw New Exception("Refresh Ship Dates " & PBS.errorMessage)
                                End If
                                If Dt = Nothing Then
                                    CsgnSet.Fields("SuppOrdDate").Value = DBNull.Value
                                Else
                                    CsgnSet.Fields("SuppOrdDate").Value = Dt
                                End If
                                If UpdateRec(CsgnSet) = False Then
                                    Throw New Exception("Refresh Ship Dates " & PBS.errorMessage)
                                End If
                            End If
                        Next
                    End If
                End If
            End If
            Return True
        Catch ex As Exception
            ' The leading "!" is added only by this routine, and it writes no log entry.
            PBS.errorMessage = "!" & ex.Message
            Return False
        End Try


    End Function

    ''' <summary>
    ''' Lowers the open quantity of the stock order line with key UID by ReduceQty. It then
    ''' subtracts the same quantity from the product's and, when consignment is on, the consignment
    ''' record's supplier order figures.
    ''' </summary>
    Private Function SOReduceDAO(ByVal UID As Double, ByVal ReduceQty As Double) As Boolean

        Try
            ' CsgnList is copied before any record is changed, and the consignment Seek below uses
            ' the copy.
            Dim CsgnList2 = CsgnList
            StkOrderSet.Seek("=", UID)
            If Not StkOrderSet.NoMatch Then
                If EditRec(StkOrderSet) = False Then
                    Throw New Exception("Error SOReduce " & PBS.errorMessage)
                End If
                ' The reduction is capped at the current Ord, so Ord cannot go below zero here.
                ' Example: Ord 5 and ReduceQty 8 give ReduceQty 5 and Ord 0.
                If ReduceQty > Val(StkOrderSet.Fields("Ord").Value & "") Then
                    ReduceQty = Val(StkOrderSet.Fields("Ord").Value & "")
                End If
                ' Rounds the reduction to three decimals through text, for example 2.34567 becomes
                ' 2.346. The same rounded value is used for every record below.
                ReduceQty = Val(Format(Val(ReduceQty), ".###"))
                StkOrderSet.Fields("Ord").Value = Val(StkOrderSet.Fields("Ord").Value & "") - ReduceQty
                ' Nett is recomputed from the new Ord times Price, and Supp is set to match Ord.
                StkOrderSet.Fields("Nett").Value = Val(StkOrderSet.Fields("Ord").Value & "") * Val(StkOrderSet.Fields("Price").Value & "")
                StkOrderSet.Fields("Supp").Value = Val(StkOrderSet.Fields("Ord").Value & "")
                ' A line reduced to zero gets ID and TrnType "XX", which takes it out of the
                ' SO-line queries elsewhere in this class.
                If Val(StkOrderSet.Fields("Ord").Value & "") = 0 Then
                    StkOrderSet.Fields("ID").Value = "XX"
                    StkOrderSet.Fields("TrnType").Value = "XX"
                End If
                If UpdateRec(StkOrderSet) = False Then
                    Throw New Exception("Error SOReduce " & PBS.errorMessage)
                End If

                ' Prodset is not sought here. The product record it is positioned on when this is
                ' called is the one adjusted.
                If EditRec(Prodset) = False Then
                    Throw New Exception("Error SOReduce " & PBS.errorMessage)
                End If

                Prodset.Fields("SuppOrdQty").Value = Val(Prodset.Fields("SuppOrdQty").Value & "") - ReduceQty
                ' SuppOrdVal is recalculated from the reduced quantity times LastCost rather than
                ' reduced by a value.
                Prodset.Fields("SuppOrdVal").Value = Val(Prodset.Fields("SuppOrdQty").Value & "") * Val(Prodset.Fields("LastCost").Value & "")
                If UpdateRec(Prodset) = False Then
                    Throw New Exception("Error SOReduce " & PBS.errorMessage)
                End If
                If CsgnYN = True Then
                    ' The consignment record is keyed by the order line's part and the copied
                    ' consignment area.
                    CsgnSet.Seek("=", Trim(StkOrderSet.Fields("Part").Value & ""), CsgnList2)
                    If Not CsgnSet.NoMatch Then
                        If EditRec(CsgnSet) = False Then
                            Throw New Exception("Error SOReduce " & PBS.errorMessage)
                        End If
                        CsgnSet.Fields("SuppOrdQty").Value = Val(CsgnSet.Fields("SuppOrdQty").Value & "") - ReduceQty
                        ' The consignment value uses the product's LastCost from Prodset.
                        CsgnSet.Fields("SuppOrdVal").Value = Val(CsgnSet.Fields("SuppOrdQty").Value & "") * Val(Prodset.Fields("LastCost").Value & "")
                        If UpdateRec(CsgnSet) = False Then
                            Throw New Exception("Error SOReduce " & PBS.errorMessage)
                        End If
                    End If
                End If
            End If
            Return True
        Catch ex As Exception
            LogError(Me.GetType().Name() & " : " & System.Reflection.MethodBase.GetCurrentMethod.Name, ex.Message)
            PBS.errorMessage = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Averages AveCost across all vehicles sharing the make and model of the vehicle whose StockID
    ''' is Part. Only vehicles with exactly one unit in stock are counted.
    ''' </summary>
    Private Function AveVehiclesCostDAO(ByVal Part As String) As Boolean

        Try

            Dim QryString As String = ""
            Dim Make As String, Model As String, Rego As String
            Dim Tcost As Double = 0
            Dim Tcount As Integer = 0
            QryString = "Select * from Vehicle where StockID ='" & Replace(Part, "'", "''") & "'"
            Dim dsSales As Microsoft.Office.Interop.Access.dao.Recordset
            dsSales = Pbsdb.OpenRecordset(QryString)
            ' When no vehicle has this StockID, nothing is changed and True is returned.
            If dsSales.RecordCount > 0 Then
                Make = Trim(dsSales.Fields("Make").Value & "")
                Model = Trim(dsSales.Fields("Model").Value & "")
                ' Both make and model must be present, otherwise no grouping is done.
                If Make > "" And Model > "" Then
                    ' StockID > '0' is a text comparison that drops empty StockIDs.
                    QryString = "Select * from Vehicle where Make='" & _
                    Replace(Make, "'", "''") & "' and Model='" & Replace(Model, "'", "''") & "' and StockID >'0' Order By Rego"
                    dsSales.Close()
                    dsSales = Pbsdb.OpenRecordset(QryString)
                    If dsSales.RecordCount > 0 Then
                        dsSales.MoveFirst()
                        While Not dsSales.EOF
                            Prodset.Seek("=", dsSales.Fields("StockID").Value & "")
                            If Not Prodset.NoMatch Then
                                ' Only stock quantity 1 is counted, so Tcost is just the sum of
                                ' AveCost for those vehicles.
                                If Val(Prodset.Fields("InStkQty").Value & "") = 1 Then
                                    Tcost = Tcost + Val(Prodset.Fields("AveCost").Value & "") * Val(Prodset.Fields("InStkQty").Value & "")
                                    Tcount = Tcount + 1
                                End If
                            End If
                            dsSales.MoveNext()
                        End While
                        ' Needs a positive total and at least two vehicles. Example: three
                        ' vehicles at 10000, 12000 and 14000 give 36000 / 3, and each is set to
                        ' 12000.
                        If Tcost > 0 And Tcount > 1 Then
                            dsSales.MoveFirst()
                            While Not dsSales.EOF
                                ' The second pass repeats the same Seek and quantity test, so
                                ' exactly the vehicles counted above are updated.
                                Prodset.Seek("=", dsSales.Fields("StockID").Value & "")
                                If Not Prodset.NoMatch Then
                                    If Val(Prodset.Fields("InStkQty").Value & "") = 1 Then
                                        If EditRec(Prodset) = False Then
                                            Throw New Exception("Error AveVehicleCosts " & PBS.errorMessage)
                                        End If
                                        Prodset.Fields("AveCost").Value = Tcost / Tcount
                                        If UpdateRec(Prodset) = False Then
                                            Throw New Exception("Error AveVehicleCosts " & PBS.errorMessage)
                                        End If
                                    End If
                                End If
                                dsSales.MoveNext()
                            End While
                        End If
                    End If
                End If
            End If
            ' Closes whichever vehicle recordset is open at this point: the first lookup or the
            ' make-and-model list.
            dsSales.Close()

            Return True
        Catch ex As Exception
            LogError(Me.GetType().Name() & " : " & System.Reflection.MethodBase.GetCurrentMethod.Name, ex.Message)
            PBS.errorMessage = ex.Message
            Return False
        End Try

    End Function


    ''' <summary>
    ''' Cancels the outstanding quantities on the current order's SO lines and backs them out of the
    ''' supplier order figures. It then releases BO, CO and JC lines linked to that order and
    ''' supplier.
    ''' </summary>
    Private Function DeleteBackOrdersDAO() As Boolean

        Try
            ' With BackOrders equal to 1, nothing is changed and the call reports success.
            If BackOrders = 1 Then Return True
            Dim CsgnList2 = CsgnList
            ' Work is done only when the current order number is numeric and above zero.
            If Val(getO(pbsO, 1, "OrderNo")) > 0 Then
                Dim ds As Microsoft.Office.Interop.Access.dao.Recordset
                Dim QryString = "SELECT * FROM stktrans WHERE ID = 'SO" & Replace(Trim(getO(pbsO, 1, "OrderNo")), "'", "''") & "' and Ord > 0 "
                ds = Pbodb.OpenRecordset(QryString)
                If ds.RecordCount > 0 Then
                    ds.MoveFirst()
                    Dim OneOrder As Double
                    While Not ds.EOF
                        ' The open quantity is captured before it is zeroed, because the product
                        ' and consignment updates below subtract it.
                        OneOrder = Val(ds.Fields("Ord").Value & "")
                        If EditRec(ds) = False Then
                            Throw New Exception("Error-DeleteBackOrders " & PBS.errorMessage)
                        End If
                        ' Ord, Nett and Supp are zeroed but the line keeps its SO ID, unlike the
                        ' "XX" marking in SOReduceDAO.
                        ds.Fields("Ord").Value = 0
                        ds.Fields("Nett").Value = 0
                        ds.Fields("Supp").Value = 0
                        If UpdateRec(ds) = False Then
                            Throw New Exception("Error-DeleteBackOrders " & PBS.errorMessage)
                        End If

                        ' Unlike SOReduceDAO, Prodset is sought here by each line's part before it
                        ' is edited.
                        Prodset.Seek("=", ds.Fields("Part").Value & "")
                        If Not Prodset.NoMatch Then
                            If EditRec(Prodset) = False Then
                                Throw New Exception("Error-DeleteBackOrders " & PBS.errorMessage)
                            End If
                            Prodset.Fields("SuppOrdQty").Value = Val(Prodset.Fields("SuppOrdQty").Value & "") - OneOrder
                            Prodset.Fields("SuppOrdVal").Value = Val(Prodset.Fields("SuppOrdQty").Value & "") * Val(Prodset.Fields("LastCost").Value & "")
                            If UpdateRec(Prodset) = False Then
                                Throw New Exception("Error-DeleteBackOrders " & PBS.errorMessage)
                            End If

                        End If
                        If CsgnYN = True Then
                            CsgnSet.Seek("=", ds.Fields("Part").Value & "", CsgnList2)
                            If Not CsgnSet.NoMatch Then
                                If EditRec(CsgnSet) = False Then
                                    Throw New Exception("Error-DeleteBackOrders " & PBS.errorMessage)
                                End If
                                CsgnSet.Fields("SuppOrdQty").Value = Val(CsgnSet.Fields("SuppOrdQty").Value & "") - OneOrder
                                ' The consignment value here uses the consignment record's own
                                ' LastCost.
                                CsgnSet.Fields("SuppOrdVal").Value = Val(CsgnSet.Fields("SuppOrdQty").Value & "") * Val(CsgnSet.Fields("LastCost").Value & "")
                                If UpdateRec(CsgnSet) = False Then
                                    Throw New Exception("Error-DeleteBackOrders " & PBS.errorMessage)
                                End If

                            End If
                        End If
                        ds.MoveNext()
                    End While
                End If
                ds.Close()
                Dim qryStr As String
                ' Clears the order link (Status, LaybyOrd, LayByRef) on BO and CO lines that carry
                ' this order number and supplier code.
                qryStr = "Update stktrans set Status = null, LaybyOrd= null , LayByRef = null"
                qryStr &= " where (id like 'BO*' or id like 'CO*')"
                qryStr &= " and LaybyOrd= '" & Replace(Trim(getO(pbsO, 1, "OrderNo")), "'", "''") & "'"
                qryStr &= " and LaybyRef= '" & Replace(Trim(getO(pbsO, 1, "SuppCode")), "'", "''") & "'"
                qryStr &= " and Status = 'O*' "
                Pbodb.Execute(qryStr)

                ' Job card lines are in Pbodb when Activated999 is set and in Pbsdb otherwise,
                ' while the BO and CO lines above are in Pbodb.
                qryStr = "Update stktrans set Status = null, LaybyOrd= null , LayByRef = null"
                ' Applies the same release to JC lines.
                qryStr &= " where id like 'JC*'"
                qryStr &= " and LaybyOrd= '" & Replace(Trim(getO(pbsO, 1, "OrderNo")), "'", "''") & "'"
                qryStr &= " and LaybyRef= '" & Replace(Trim(getO(pbsO, 1, "SuppCode")), "'", "''") & "'"
                qryStr &= " and Status = 'O*' "
                If Activated999 Then Pbodb.Execute(qryStr) Else Pbsdb.Execute(qryStr)
                Return True
            End If
            Return True
        Catch ex As Exception
            LogError(Me.GetType().Name() & " : " & System.Reflection.MethodBase.GetCurrentMethod.Name, ex.Message)
            PBS.errorMessage = ex.Message
            Return False
        End Try

    End Function

End Class
