' Writes mechanic performance rows for an invoice, and reverses a job-card or quote stock
' transaction. MechPerfUpdateDAO reads up to four mechanic code and hours pairs from pbsO and adds
' one MechanicSet row per named mechanic. UndoJCQTDAO deletes every stktrans row with the given ID
' and, for "JC" IDs, takes the job-card quantities back off the product and consignment records.
' Both rely on recordsets the class has already opened, and both return False with errorMessage
' set on failure.
Imports System.IO.Compression
Imports GemBox.Spreadsheet
Imports System.Web

Partial Friend Class UpdateWorkShop




    Private Function MechPerfUpdateDAO() As Boolean

        Try
            Dim totHours As Double
            Dim typeFac As Integer = 1
            ' When InvType is "C", typeFac is -1, so the parts and labour amounts are stored
            ' negated.
            If InvType = "C" Then typeFac = -1
            ' Only indexes 1 to 4 are used, matching MechCode1 to MechCode4; a slot with a blank
            ' code stays empty, and the later loops skip it.
            Dim MC(4) As String
            Dim HR(4) As Double
            If Trim$(getO(pbsO, 1, "MechCode1") & "") > "" Then
                MC(1) = getO(pbsO, 1, "MechCode1")
                HR(1) = Val(getO(pbsO, 1, "MechHours1") & "")
            End If
            If Trim$(getO(pbsO, 1, "MechCode2") & "") > "" Then
                MC(2) = getO(pbsO, 1, "MechCode2")
                HR(2) = Val(getO(pbsO, 1, "MechHours2") & "")
            End If
            If Trim$(getO(pbsO, 1, "MechCode3") & "") > "" Then
                MC(3) = getO(pbsO, 1, "MechCode3")
                HR(3) = Val(getO(pbsO, 1, "MechHours3") & "")
            End If
            If Trim$(getO(pbsO, 1, "MechCode4") & "") > "" Then
                MC(4) = getO(pbsO, 1, "MechCode4")
                HR(4) = Val(getO(pbsO, 1, "MechHours4") & "")
            End If
            ' Hours are totalled before any row is written because each row stores the full total.
            ' For example, 2 and 3 hours give TotalHours 5 on both rows.
            For j = 1 To 4
                If MC(j) > "" Then totHours += HR(j)
            Next
            For j = 1 To 4
                If MC(j) > "" Then
                    ' A failed add or update throws, so the catch logs it and returns False. Rows
                    ' already saved for earlier mechanics remain.
                    If AddNewRec(MechanicSet) = False Then Throw New Exception("Error MechPerf " & errorMessage)
                    MechanicSet.Fields("Code").Value = MC(j)
                    MechanicSet.Fields("Hours").Value = HR(j)
                    MechanicSet.Fields("TotalHours").Value = totHours
                    MechanicSet.Fields("InvNo").Value = InvoiceNo
                    MechanicSet.Fields("DueDate").Value = DueDateDT.ToString("dd/MMM/yyyy")
                    ' The department code is cut to the DeptCode field's size so the assignment
                    ' fits the column.
                    If getO(pbsO, 1, "CurrentDept") > "" Then MechanicSet.Fields("DeptCode").Value = Left(Trim$(getO(pbsO, 1, "CurrentDept")), MechanicSet.Fields("DeptCode").Size)
                    ' Each mechanic row gets the whole invoice's parts and labour subtotals, not a
                    ' share.
                    MechanicSet.Fields("Parts").Value = partSubtotal * typeFac
                    MechanicSet.Fields("Labour").Value = laboursubtotal * typeFac
                    Dim Fac As Double = 0
                    If totHours > 0 Then Fac = HR(j) / totHours

                    If UpdateRec(MechanicSet) = False Then Throw New Exception("Error MechPerf " & errorMessage)
                End If
            Next
            Return True

        Catch ex As Exception
            ' The error is logged under the class and method name, and the message is kept in
            ' errorMessage for the caller.
            LogError(Me.GetType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message)
            errorMessage = ex.Message
            Return False
        End Try
    End Function
    Private Function UndoJCQTDAO(ByVal JCQTID As String) As Boolean
        Dim STset As Microsoft.Office.Interop.Access.Dao.Recordset = Nothing
        Try
            Dim sq As String
            ' Activated999 selects the PBO or PBS schema. Single quotes in the ID are doubled so
            ' it stays inside the SQL literal.
            If Activated999 Then
                sq = "Select * from PBO.stktrans where ID= '" & Replace(JCQTID & "", "'", "''") & "'"
            Else
                sq = "Select * from PBS.stktrans where ID= '" & Replace(JCQTID & "", "'", "''") & "'"
            End If
            sq = setDBOpenString(sq, dbLocation)
            STset = Pbsdb.CreateDynaset(sq)
            If STset.RecordCount > 0 Then
                STset.MoveFirst()
                While Not STset.EOF
                    ' Stock is adjusted only for IDs starting with "JC" whose row has a part. All
                    ' fetched rows are deleted whatever their prefix.
                    If Mid(JCQTID, 1, 2) = "JC" And Trim$(STset.Fields("Part").Value & "") > "" Then
                        Prodset.Seek("=", STset.Fields("Part").Value & "")

                        If Not Prodset.NoMatch Then
                            EditRec(Prodset)
                            ' The job-card ordered quantity and value are lowered by this row's
                            ' Supp and Nett.
                            Prodset.Fields("JCOrdQty").Value = Val(Prodset.Fields("JCOrdQty").Value & "") - (STset.Fields("Supp").Value & "")
                            Prodset.Fields("JCOrdVal").Value = Val(Prodset.Fields("JCOrdVal").Value & "") - (STset.Fields("Nett").Value & "")
                            If CsgnYN Then
                                ' If no consignment record exists for this part and area, a new
                                ' one is created. Its blank fields read as 0 through Val, so Supp
                                ' 3 leaves JCOrdQty at -3.
                                CsgnSet.Seek("=", STset.Fields("Part").Value & "", CsgnList)
                                If Not CsgnSet.NoMatch Then
                                    EditRec(CsgnSet)
                                Else
                                    AddNewRec(CsgnSet)
                                    CsgnSet.Fields("Part").Value = STset.Fields("Part").Value & ""
                                    CsgnSet.Fields("Area").Value = CsgnList
                                End If
                                CsgnSet.Fields("JCOrdQty").Value = Val(CsgnSet.Fields("JCOrdQty").Value & "") - (STset.Fields("Supp").Value & "")
                                CsgnSet.Fields("JCOrdVal").Value = Val(CsgnSet.Fields("JCOrdVal").Value & "") - (STset.Fields("Nett").Value & "")
                                UpdateRec(CsgnSet)
                            End If
                            ' Local stock is recomputed after JCOrdQty changes. For example,
                            ' InstkQty 10, CustOrdQty 2 and JCOrdQty 3 give LocalQty 5, which is
                            ' valued at AveCost.
                            Prodset.Fields("LocalQty").Value = Val(Prodset.Fields("InstkQty").Value & "") - Val(Prodset.Fields("CustOrdQty").Value & "") - Val(Prodset.Fields("JCOrdQty").Value & "")
                            Prodset.Fields("LocalVal").Value = Val(Prodset.Fields("LocalQty").Value & "") * Val(Prodset.Fields("AveCost").Value & "")
                            Prodset.Fields("LastModified").Value = PBSDateDT.ToString("dd/MMM/yyyy")
                            UpdateRec(Prodset)
                        End If
                    End If
                    ' The row is deleted before moving on, so the ID's transactions are gone once
                    ' the loop ends.
                    DeleteRec(STset)
                    STset.MoveNext()
                End While
            End If
            STset.Close()
            Return True
        Catch ex As Exception
            ' The recordset is closed on failure too, because the normal close is skipped.
            If STset IsNot Nothing Then STset.Close()
            LogError(Me.GetType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message)
            errorMessage = ex.Message
            Return False
        End Try
    End Function

End Class
