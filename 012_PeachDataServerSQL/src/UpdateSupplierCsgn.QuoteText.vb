' Provides stock-order helpers for supplier consignment updates, mostly in pairs: DAO versions
' work on Access recordsets (Pbodb, Pbsdb, Prodset, CsgnSet), and SQL versions build command text
' for PBS.getD and writeD. Back-order deletion zeroes outstanding sales-order lines, lowers the
' product and consignment on-order totals by the removed quantity, and then clears order links on
' BO, CO and JC lines. Batch numbering reads or increments a counter held either per consignment
' area or in Info, and leaves the result in the shared recBatchNo field. Order matching writes
' order-line UIDs into stkO, and order deletion removes sales-order headers that no longer have
' lines. Shared inputs are pbsO row 1, stkO, CsgnList and SupplierCode; errors are reported
' through PBS.errorMessage.
Imports System.Data.Sql
Imports System.Data.SqlClient
Partial Friend Class UpdateSupplierCsgn

    ''' <summary>
    ''' Appending "" turns Nothing into an empty string, so the Replace always has text to work on;
    ''' doubling single quotes keeps a value such as A'B inside an SQL literal as A''B.
    ''' </summary>
    Private Function QuoteText(ByVal value As String) As String
        Return Replace(value & "", "'", "''")
    End Function

    Private Function DeleteBackOrdersDAO() As Boolean
        Try

            ' When BackOrders is 1, no record is touched and the call counts as a success.
            If BackOrders = 1 Then Return True

            Dim c As String, c1 As String, d As String
            c = "SELECT * FROM stktrans WHERE ID = "
            Dim CsgnFilter As String
            CsgnFilter = CsgnList

            ' Val of a blank or non-numeric order number is 0, so all of the updates are skipped
            ' and the method still returns True.
            If Val(PBS.getO(pbsO, 1, "OrderNo")) > 0 Then
                d = c & "'SO" & QuoteText(Trim(PBS.getO(pbsO, 1, "OrderNo"))) & "' and Ord > 0 "
                Dim Boset As Microsoft.Office.Interop.Access.Dao.Recordset, Borec As Single
                Boset = Pbodb.OpenRecordset(d)
                Try
                If Boset.RecordCount > 0 Then
                    Boset.MoveFirst()
                    Do Until Boset.EOF
                        ' The outstanding quantity is captured before Ord is zeroed below, because
                        ' both on-order totals are reduced by this captured value.
                        Borec = Val(Boset!Ord & "")
                        If EditRec(Boset) = False Then Throw New Exception("Error-DeleteBackOrders " & PBS.errorMessage)
                        Boset.Fields("Ord").Value = 0
                        Boset.Fields("Nett").Value = 0
                        Boset.Fields("Supp").Value = 0
                        If UpdateRec(Boset) = False Then Throw New Exception("Error-DeleteBackOrders " & PBS.errorMessage)

                        ' A part with no product record leaves the product totals unchanged;
                        ' processing carries on with the consignment record.
                        Prodset.Seek("=", Boset!Part & "") 'Read inventory
                        If Not Prodset.NoMatch Then
                            If EditRec(Prodset) = False Then Throw New Exception("Error-DeleteBackOrders " & PBS.errorMessage)
                            Prodset.Fields("SuppOrdQty").Value = Val(Prodset!SuppOrdQty & "") - Borec
                            ' The value is recomputed from the quantity just written in the edit
                            ' buffer, e.g. SuppOrdQty 10 less 4 gives 6, and at LastCost 2.5 the
                            ' value becomes 15.
                            Prodset.Fields("SuppOrdVal").Value = Val(Prodset!SuppOrdQty & "") * Val(Prodset!LastCost & "")
                            If UpdateRec(Prodset) = False Then Throw New Exception("Error-DeleteBackOrders " & PBS.errorMessage)
                        End If

                        If CsgnYN Then
                            ' The consignment row is found by a two-part key: the part plus the
                            ' consignment area taken from CsgnList.
                            CsgnSet.Seek("=", Boset!Part & "", CsgnFilter)
                            If Not CsgnSet.NoMatch Then
                                If EditRec(CsgnSet) = False Then Throw New Exception("Error-DeleteBackOrders " & PBS.errorMessage)
                                CsgnSet.Fields("SuppOrdQty").Value = Val(CsgnSet!SuppOrdQty & "") - Borec
                                CsgnSet.Fields("SuppOrdVal").Value = Val(CsgnSet!SuppOrdQty & "") * Val(CsgnSet!LastCost & "")
                                If UpdateRec(CsgnSet) = False Then Throw New Exception("Error-DeleteBackOrders " & PBS.errorMessage)
                            End If
                        End If

                        Boset.MoveNext()
                    Loop
                End If
                Finally
                    ' Finally closes the recordset even when a failed EditRec or UpdateRec throws
                    ' partway through, so the outer Catch still logs the error and returns False.
                    Boset.Close()
                End Try

                ' Clears the links on BO and CO lines in Pbodb that point at this order and
                ' supplier; the * in LIKE is the Access wildcard.
                c1 = "Update stktrans set Status = null, LaybyOrd= null , LayByRef = null"
                c1 = c1 & " where (id like 'BO*' or id like 'CO*')"
                c1 = c1 & " and LaybyOrd= '" & QuoteText(Trim(PBS.getO(pbsO, 1, "OrderNo"))) & "'"
                c1 = c1 & " and LaybyRef= '" & QuoteText(Trim(PBS.getO(pbsO, 1, "SuppCode"))) & "'"
                c1 = c1 & " and Status = 'O*' "
                Pbodb.Execute(c1)

                ' Uses the same filter for JC lines, but these are cleared in Pbsdb, not Pbodb.
                c1 = "Update stktrans set Status = null, LaybyOrd= null , LayByRef = null"
                c1 = c1 & " where id like 'JC*'"
                c1 = c1 & " and LaybyOrd= '" & QuoteText(Trim(PBS.getO(pbsO, 1, "OrderNo"))) & "'"
                c1 = c1 & " and LaybyRef= '" & QuoteText(Trim(PBS.getO(pbsO, 1, "SuppCode"))) & "'"
                c1 = c1 & " and Status = 'O*' "
                Pbsdb.Execute(c1)
            End If

            Return True
        Catch ex As Exception
            ' Logs the failure under this class and method name and keeps the message in
            ' PBS.errorMessage so the caller can show why False came back.
            PBS.LogError(Me.GetType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message)
            PBS.errorMessage = ex.Message
            Return False
        End Try
    End Function
    'Kits
    Private Function UpdateKitsDAO() As Boolean
        Try

            Return True
        Catch ex As Exception
            PBS.LogError(Me.GetType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message)
            PBS.errorMessage = ex.Message
            Return False
        End Try
    End Function
    Private Function UpdateKitsSQL() As Boolean
        Try

            Return True
        Catch ex As Exception
            PBS.LogError(Me.GetType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message)
            PBS.errorMessage = ex.Message
            Return False
        End Try
    End Function

    ' Get the next number for a transaction batch
    Public Function NextBatchNoDAO(ByVal UpdateCounter As Integer) As Long
        ' UpdateCounter -1 commits the increment; any other value only previews the next number.
        ' Example: area Batchno 41 previews 42, and with -1 stores and returns 42. An area counter
        ' of 0 falls back to the Info RecBatchno counter. There is no Try here, so EditRec or
        ' UpdateRec failures propagate to the caller as exceptions.
        If CsgnList > "" And Businfoset!CsgnInvoiceNumbers = True Then
            csgnareaset.Seek("=", CsgnList)
            If Not csgnareaset.NoMatch Then
                If Val(csgnareaset!Batchno & "") > 0 Then
                    recBatchNo = Val(csgnareaset!Batchno & "") + 1
                Else
                    recBatchNo = Val(Infoset!RecBatchno & "") + 1
                End If
                If UpdateCounter = -1 Then
                    If Val(csgnareaset!Batchno & "") > 0 Then
                        If EditRec(csgnareaset) = False Then Throw New Exception("Error EditRec CsgnArea - " & PBS.errorMessage)
                        ' The number is read again after EditRec, so the value stored is based on
                        ' the record as it stands once editing starts.
                        recBatchNo = Val(csgnareaset!Batchno & "") + 1
                        csgnareaset!Batchno = recBatchNo
                        If UpdateRec(csgnareaset) = False Then Throw New Exception("Error UpdateRec CsgnArea - " & PBS.errorMessage)
                    Else
                        If EditRec(Infoset) = False Then Throw New Exception("Error EditRec Info - " & PBS.errorMessage)
                        recBatchNo = Val(Infoset!RecBatchno & "") + 1
                        Infoset!RecBatchno = recBatchNo
                        If UpdateRec(Infoset) = False Then Throw New Exception("Error UpdateRec Info - " & PBS.errorMessage)
                    End If
                End If
            Else
                ' An unknown consignment area gives batch number 0.
                recBatchNo = 0
            End If
        Else
            recBatchNo = Val(Infoset!Recbatchno & "") + 1
            If UpdateCounter = -1 Then
                If EditRec(Infoset) = False Then Throw New Exception("Error EditRec Info - " & PBS.errorMessage)
                Infoset!Recbatchno = recBatchNo
                If UpdateRec(Infoset) = False Then Throw New Exception("Error UpdateRec Info - " & PBS.errorMessage)
            End If
        End If

        Return recBatchNo
    End Function

    Public Function NextBatchNoSQL(ByVal UpdateCounter As Integer) As Long
        If CsgnList > "" And BusinfoDS.Tables(0).Rows(0)("CsgnInvoiceNumbers") = True Then
            Dim InfoDS As DataSet
            InfoDS = New DataSet
            ' Checks that the area row exists before touching it; a missing area gives 0, as in
            ' the DAO path.
            If PBS.getD("Select * from CsgnArea where Area = '" & QuoteText(CsgnList) & "'", dbLocation).Tables(0).Rows.Count > 0 Then
                If UpdateCounter = -1 Then
                    ' The increment runs in the database and is then read back. Unlike the DAO
                    ' path there is no fallback to Info, so an area counter of 0 becomes 1.
                    writeD("Update CsgnArea set BatchNo=BatchNo + 1 where Area = '" & QuoteText(CsgnList) & "'")
                    recBatchNo = Val(PBS.getD("Select BatchNo from CsgnArea where Area = '" & QuoteText(CsgnList) & "'", dbLocation).Tables(0).Rows(0)("BatchNo"))
                Else
                    recBatchNo = Val(PBS.getD("Select BatchNo from CsgnArea where Area = '" & QuoteText(CsgnList) & "'", dbLocation).Tables(0).Rows(0)("BatchNo")) + 1
                End If
            Else
                recBatchNo = 0
            End If
        Else
            If UpdateCounter = -1 Then
                ' The update has no WHERE clause and the read takes the first row, so Info is
                ' treated as holding a single counter row.
                writeD("Update Info set RecBatchNo=RecBatchNo + 1")
                recBatchNo = Val(PBS.getD("Select RecBatchNo from Info", dbLocation).Tables(0).Rows(0)("RecBatchNo"))
            Else
                recBatchNo = Val(PBS.getD("Select RecBatchNo from Info", dbLocation).Tables(0).Rows(0)("RecBatchNo")) + 1
            End If
        End If

        Return recBatchNo
    End Function

    Public Function MatchOrdersDAO(ByVal ID As String) As Boolean
        Try
            Dim c As String, i As Integer

            Dim Ostkset As Microsoft.Office.Interop.Access.Dao.Recordset
            ' Index 0 of stkO is skipped by every loop here; each UID is reset to 0 so matching
            ' starts clean.
            For i = 1 To stkO.Length - 1
                PBS.putO(stkO, i, "UID", "0")
            Next i
            ' The source lines depend on Recall. For "R" with DelDkt 2, GI lines come from the
            ' trn999DB database; for "E", lines come from this sales order. Otherwise GIReduceSO
            ' chooses between this order only and every SO whose Reference is the supplier code.
            If Recall = "R" And Val(PBS.getO(pbsO, 1, "DelDkt")) = 2 Then
                c = "SELECT * FROM stktrans in " & trn999DB & " WHERE ID = 'GI" & QuoteText(Trim(PBS.getO(pbsO, 1, "RecBatchNo"))) & "' order by lne asc"
                Ostkset = Pbsdb.OpenRecordset(c)
            ElseIf Recall = "E" Then
                c = "SELECT * FROM stktrans WHERE ID = 'SO" & QuoteText(Trim(PBS.getO(pbsO, 1, "OrderNo"))) & "' order by lne asc"
                Ostkset = Pbodb.OpenRecordset(c)
            Else
                If Pbsinfoset!GIReduceSO = False Then
                    If Val(Trim(PBS.getO(pbsO, 1, "OrderNo"))) > 0 Then
                        c = "SELECT * FROM stktrans WHERE ID = 'SO" & QuoteText(Trim(PBS.getO(pbsO, 1, "OrderNo"))) & "'"
                    Else
                        ' With no numeric order number there is nothing to match, and stkO keeps
                        ' its reset UIDs.
                        Return True
                    End If
                Else 'Read supplier matching orders created in the pbs

                    c = "SELECT * FROM stktrans WHERE ID Like  'SO*' and Reference = '" & QuoteText(SupplierCode) & "'"

                End If
                Ostkset = Pbodb.OpenRecordset(c)
            End If
            If Ostkset.RecordCount > 0 Then
                Ostkset.MoveFirst()
                Do Until Ostkset.EOF
                    For i = 1 To stkO.Length - 1
                        ' Matching is greedy and in record order: each order line goes to the
                        ' first stkO entry with the same StoredPart whose UID is still 0. Two stkO
                        ' entries for part X and order lines X(7), X(9) get 7 and 9; a third X
                        ' line finds no free entry and is ignored.
                        If Trim(PBS.getO(stkO, i, "StoredPart")) = Trim(Ostkset!Part & "") And Val(PBS.getO(stkO, i, "UID")) = 0 Then
                            PBS.putO(stkO, i, "UID", Trim(Val(Ostkset!UID & "")))
                            Exit For
                        End If
                    Next i
                    Ostkset.MoveNext()
                Loop
            End If
            Ostkset.Close()

            Return True
        Catch ex As Exception
            PBS.LogError(Me.GetType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message)
            PBS.errorMessage = ex.Message
            Return False
        End Try
    End Function
    Public Function MatchOrdersSQL(ByVal ID As String) As Boolean
        Try
            Dim c As String, i As Integer, s As Integer
            Dim Ostkset As New DataSet

            For i = 1 To stkO.Length - 1
                PBS.putO(stkO, i, "UID", "0")
            Next i

            ' Unlike the DAO version, the caller's ID selects the transaction lines directly.
            c = "SELECT * FROM stktrans WHERE ID = '" & Replace(ID & "", "'", "''") & "' order by lne asc"
            Ostkset = PBS.getD(c, dbLocation)
            If Ostkset.Tables(0).Rows.Count > 0 Then
                For s = 0 To Ostkset.Tables(0).Rows.Count - 1
                    For i = 1 To stkO.Length - 1
                        If Trim(PBS.getO(stkO, i, "StoredPart")) = Trim(Ostkset.Tables(0).Rows(s)("Part")) And Val(PBS.getO(stkO, i, "UID")) = 0 Then
                            PBS.putO(stkO, i, "UID", Val(Ostkset.Tables(0).Rows(s)("UID")))
                            Exit For
                        End If
                    Next i
                Next s
            End If


            Return True
        Catch ex As Exception
            PBS.LogError(Me.GetType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message)
            PBS.errorMessage = ex.Message
            Return False
        End Try
    End Function
    Public Sub DeleteOrderDAO()
        ' Zero-quantity lines are removed first. The header in Pbstrans is then deleted only when
        ' no line with Ord above 0 remains for this order.
        If Trim(PBS.getO(pbsO, 1, "OrderNo")) > "" Then
            'Delete any zero quantity trans records first
            Pbodb.Execute("Delete * from Stktrans where ID='SO" & QuoteText(Trim(PBS.getO(pbsO, 1, "OrderNo"))) & "' and ord=0 ")
            'Check for non zero quantity trans records
            Dim c As String, OstkSet As Microsoft.Office.Interop.Access.Dao.Recordset
            c = "Select * from Stktrans where " & "ID='SO" & QuoteText(Trim(PBS.getO(pbsO, 1, "OrderNo"))) & "' and ord>0 "
            ' The snapshot is used only to count the remaining positive lines.
            OstkSet = Pbodb.CreateSnapshot(c)
            If OstkSet.RecordCount = 0 Then ' Delete the doc based on no trans records
                Pbodb.Execute("Delete * from Pbstrans where ID='SO" & QuoteText(Trim(PBS.getO(pbsO, 1, "OrderNo"))) & "'")
            End If
            OstkSet.Close()
        End If
    End Sub
    Public Function DeleteOrderSQL() As Boolean
        Try

            ' The LEFT JOIN with stktrans.id IS NULL picks SO headers of this supplier that have
            ' no stktrans line at all. This covers every such order of the supplier, not just the
            ' current OrderNo, and % is the SQL Server wildcard.
            sqlUpdate = "Delete pbstrans from pbstrans left join stktrans on pbstrans.id=stktrans.id" _
            & " where pbstrans.SuppCode = '" & QuoteText(Trim(PBS.getO(pbsO, 1, "SuppCode"))) _
            & "' and Pbstrans.id like 'SO%' and stktrans.id is null"

            ' A False from writeD is turned into an exception, so it is logged and reported the
            ' same way as other failures.
            If writeD(sqlUpdate) = False Then Throw New Exception("Order Deletion:" & PBS.errorMessage)
            Return True
        Catch ex As Exception
            PBS.LogError(Me.GetType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message)
            PBS.errorMessage = ex.Message
            Return False
        End Try
    End Function
    Public Function UpdateCOJCStatusSQL() As Boolean
        Try

            Return True
        Catch ex As Exception
            PBS.LogError(Me.GetType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message)
            PBS.errorMessage = ex.Message
            Return False
        End Try
    End Function
End Class
