' Posts the follow-on records for a workshop invoice through DAO recordsets: it refreshes the
' customer's vehicle record, writes one mechanic-performance row per mechanic, and reverses the
' stock transactions saved under a job card or quote ID. Invoice values come from getO(pbsO, 1,
' ...) and from class fields such as InvoiceNo, InvType and the subtotals, which must be set
' before these are called. VehicleSet, Prodset and CsgnSet must already be open on an index that
' Seek can use. Each function returns True on success; on any exception it logs the method name,
' stores the message in an error-message field and returns False.
Imports Microsoft.Office.Interop

Partial Class UpdateWorkShop

    Private Function VehicleUpdateDAO() As Boolean
        Try

            ' Looks up the vehicle by the invoice's CustCode on the current index; a miss fails
            ' the whole update instead of being skipped.
            VehicleSet.Seek("=", getO(pbsO, 1, "CustCode"))
            If VehicleSet.NoMatch Then
                Throw New Exception("Vehicle: " & getO(pbsO, 1, "CustCode") & " not found...")
            End If
            ' A vehicle whose Rego is "GEN" is left untouched and still counts as success; the &
            ' "" keeps a null Rego from raising.
            If Trim(VehicleSet.Fields("Rego").Value & "") = "GEN" Then Return True

            If EditRec(VehicleSet) = False Then Throw New Exception("Error Vehicle " & errorMessage)

            ' A blank incoming value keeps the stored Make, Model, Colour, ChassisNo or EngineNo,
            ' so partial invoice data never erases them.
            If getO(pbsO, 1, "Make") > "" Then VehicleSet.Fields("Make").Value = getO(pbsO, 1, "Make")
            If getO(pbsO, 1, "Model") > "" Then VehicleSet.Fields("Model").Value = getO(pbsO, 1, "Model")

            If getO(pbsO, 1, "Colour") > "" Then VehicleSet.Fields("Colour").Value = getO(pbsO, 1, "Colour")
            If getO(pbsO, 1, "ChassisNo") > "" Then VehicleSet.Fields("ChassisNo").Value = getO(pbsO, 1, "ChassisNo")
            If getO(pbsO, 1, "EngineNo") > "" Then VehicleSet.Fields("EngineNo").Value = getO(pbsO, 1, "EngineNo")
            ' Unlike the fields above, a blank ServiceDue or ServiceNote clears the stored value
            ' to null; the date written is ServiceDueDT, not the raw text.
            If getO(pbsO, 1, "ServiceDue") > "" Then VehicleSet.Fields("ServDue").Value = ServiceDueDT.ToString("dd/MMM/yyyy") Else VehicleSet.Fields("ServDue").Value = DBNull.Value
            If getO(pbsO, 1, "ServiceNote") > "" Then VehicleSet.Fields("ServiceNote").Value = getO(pbsO, 1, "ServiceNote") Else VehicleSet.Fields("ServiceNote").Value = DBNull.Value
            VehicleSet.Fields("BatchNo").Value = recBatchNo
            If UpdateRec(VehicleSet) = False Then Throw New Exception("Error Vehicle " & PBS.errorMessage)
            Return True
        Catch ex As Exception
            LogError(Me.GetType().Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message)
            PBS.errorMessage = ex.Message
            Return False
        End Try
    End Function
    Private Function MechPerfUpdateDAO() As Boolean

        Try
            ' For InvType "C" every hours and money figure below is negated, so these rows offset
            ' the ones written for the original invoice.
            Dim mult As Integer = 1
            If InvType = "C" Then mult = -1
            Dim i As Integer
            ' The arrays run 0 to 4 and slot 0 is unused; a slot is filled only when that mechanic
            ' code is non-blank, and Val turns non-numeric hours into 0.
            Dim mecno(4) As String
            Dim mechours(4) As Double
            Dim TotalMechHours, mechprofitratio As Double
            If Trim(getO(pbsO, 1, "MechCode1") & "") > "" Then mecno(1) = getO(pbsO, 1, "MechCode1") : mechours(1) = Val(getO(pbsO, 1, "MechHours1") & "")
            If Trim(getO(pbsO, 1, "MechCode2") & "") > "" Then mecno(2) = getO(pbsO, 1, "MechCode2") : mechours(2) = Val(getO(pbsO, 1, "MechHours2") & "")
            If Trim(getO(pbsO, 1, "MechCode3") & "") > "" Then mecno(3) = getO(pbsO, 1, "MechCode3") : mechours(3) = Val(getO(pbsO, 1, "MechHours3") & "")
            If Trim(getO(pbsO, 1, "MechCode4") & "") > "" Then mecno(4) = getO(pbsO, 1, "MechCode4") : mechours(4) = Val(getO(pbsO, 1, "MechHours4") & "")

            ' Only named mechanics count toward the total, e.g. hours 2 and 6 give TotalMechHours
            ' 8.
            For i = 1 To 4
                If mecno(i) > "" Then TotalMechHours += mechours(i)
            Next

            ' Each named mechanic gets a new row carrying the full invoice totals plus their own
            ' share in Ratio; with 2 of 8 hours the ratio is 0.25.
            For i = 1 To 4
                If mecno(i) > "" Then
                    If AddNewRec(MechanicSet) = False Then Throw New Exception("Error MechPerf " & PBS.errorMessage)
                    MechanicSet.Fields("Code").Value = mecno(i)
                    MechanicSet.Fields("Hours").Value = mechours(i) * mult
                    MechanicSet.Fields("TotalHours").Value = TotalMechHours * mult
                    MechanicSet.Fields("InvNo").Value = InvoiceNo
                    MechanicSet.Fields("DueDate").Value = DueDateDT.ToString("dd/MMM/yyyy")
                    MechanicSet.Fields("TotalHoursCharged").Value = totalHoursCharged * mult
                    ' DeptCode is trimmed and then cut to the column's defined size so a long
                    ' department code cannot fail the write.
                    If getO(pbsO, 1, "CurrentDept") > "" Then MechanicSet.Fields("DeptCode").Value = Left(Trim(getO(pbsO, 1, "CurrentDept")), MechanicSet.Fields("DeptCode").Size)

                    MechanicSet.Fields("Parts").Value = partSubtotal * mult
                    MechanicSet.Fields("Labour").Value = laboursubtotal * mult
                    MechanicSet.Fields("Total").Value = Total * mult
                    MechanicSet.Fields("PartsPft").Value = InvProfit * mult
                    mechprofitratio = 0
                    ' When every named mechanic has zero hours, the ratio stays 0 rather than
                    ' dividing by zero.
                    If TotalMechHours <> 0 Then mechprofitratio = mechours(i) / TotalMechHours
                    MechanicSet.Fields("Ratio").Value = mechprofitratio

                    If UpdateRec(MechanicSet) = False Then Throw New Exception("Error MechPerf " & PBS.errorMessage)
                End If
            Next
            Return True
        Catch ex As Exception
            LogError(Me.GetType().Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message)
            PBS.errorMessage = ex.Message
            Return False
        End Try
    End Function
    Private Function UndoJCQTDAO(JCQTID As String) As Boolean
        Dim stkset As Access.Dao.Recordset = Nothing
        Try
            Dim sql As String
            ' Activated999 picks which schema's stktrans table is read; single quotes in the ID
            ' are doubled so they cannot break the SQL literal.
            If Activated999 = True Then
                sql = "Select * from PBO.stktrans where ID= '" & Replace(JCQTID, "'", "''") & "'"
            Else
                sql = "Select * from PBS.stktrans where ID= '" & Replace(JCQTID, "'", "''") & "'"
            End If
            sql = setDBOpenString(sql, dbLocation)
            stkset = Pbsdb.CreateDynaset(sql)
            If stkset.RecordCount > 0 Then
                stkset.MoveFirst()
                Do While Not stkset.EOF
                    ' Only IDs starting with "JC" feed back into product order quantities, and
                    ' only for rows with a part; every fetched row is still deleted.
                    If Mid(JCQTID, 1, 2) = "JC" And Trim(stkset.Fields("Part").Value & "") > "" Then
                        Prodset.Seek("=", stkset.Fields("Part").Value & "")
                        If Prodset.NoMatch = False Then
                            EditRec(Prodset)
                            Prodset.Fields("JCOrdQty").Value = Val(Prodset.Fields("JCOrdQty").Value & "") - (stkset.Fields("Supp").Value & "")
                            Prodset.Fields("JCOrdVal").Value = Val(Prodset.Fields("JCOrdVal").Value & "") - (stkset.Fields("Nett").Value & "")
                            ' With consignment tracking on, the part/area row is found by part and
                            ' CsgnList, or created when missing, so the reversal can leave it
                            ' negative.
                            If CsgnYN = True Then
                                CsgnSet.Seek("=", stkset.Fields("Part").Value & "", CsgnList)
                                If CsgnSet.NoMatch = False Then
                                    EditRec(CsgnSet)
                                Else
                                    AddNewRec(CsgnSet)
                                    CsgnSet.Fields("Part").Value = stkset.Fields("Part").Value & ""
                                    CsgnSet.Fields("Area").Value = CsgnList
                                End If
                                CsgnSet.Fields("JCOrdQty").Value = Val(CsgnSet.Fields("JCOrdQty").Value & "") - (stkset.Fields("Supp").Value & "")
                                CsgnSet.Fields("JCOrdVal").Value = Val(CsgnSet.Fields("JCOrdVal").Value & "") - (stkset.Fields("Nett").Value & "")
                                If UpdateRec(CsgnSet) = False Then Throw New Exception("Error Consignment " & errorMessage)
                            End If

                            ' Free stock is recomputed from the updated JCOrdQty, e.g. InstkQty 10
                            ' − CustOrdQty 2 − JCOrdQty 3 gives LocalQty 5, valued at AveCost.
                            Prodset.Fields("LocalQty").Value = Val(Prodset.Fields("InstkQty").Value & "") - Val(Prodset.Fields("CustOrdQty").Value & "") - Val(Prodset.Fields("JCOrdQty").Value & "")
                            Prodset.Fields("LocalVal").Value = Val(Prodset.Fields("LocalQty").Value & "") * Val(Prodset.Fields("AveCost").Value & "")
                            Prodset.Fields("LastModified").Value = PBSDateDT.ToString("dd/MMM/yyyy")
                            If UpdateRec(Prodset) = False Then Throw New Exception("Error Product " & errorMessage)
                        End If
                    End If
                    ' The transaction row is removed whether or not its part was found in Prodset.
                    DeleteRec(stkset)
                    stkset.MoveNext()
                Loop
            End If
            stkset.Close()
            Return True
        Catch ex As Exception
            LogError(Me.GetType().Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message)
            errorMessage = ex.Message
            ' On failure the dynaset is released through closeRS; the success path closes it
            ' above.
            closeRS(stkset)
            Return False
        End Try
    End Function
End Class
