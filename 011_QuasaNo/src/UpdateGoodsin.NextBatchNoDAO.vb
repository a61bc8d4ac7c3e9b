' Goods-in data access over DAO recordsets: it allocates receipt batch numbers, removes an order's
' stock transactions, reads in-stock quantities, reverses deleted supplier-order lines, adjusts
' stock per location and looks up tax rates. Recordsets such as Infoset, csgnareaset, Prodset,
' CsgnSet and StkOrderSet are shared fields positioned by Seek, so each method leaves them moved
' for whatever runs next. Writes go through EditRec, AddNewRec, UpdateRec and DeleteRec, which
' retry and report failure in the shared errorMessage field. Callers turn a False result into an
' exception, so a failure ends in a Try/Catch that logs, keeps the message and returns False.
Imports Microsoft.Office.Interop

Partial Friend Class UpdateGoodsin


#Region "Batchno"
    ''' <summary>
    ''' Returns the next receipt batch number and only stores it when UpdateCounter is -1; any other
    ''' value just previews it. With consignment invoice numbering on, the consignment area's own
    ''' Batchno is used when positive, otherwise the global RecBatchno. Example: area Batchno 41
    ''' gives 42; with -1 the area row is also set to 42.
    ''' </summary>
    Public Function NextBatchNoDAO(UpdateCounter As Integer) As Long

        ' String comparison with "" is true for any non-empty CsgnList, so an empty list falls
        ' through to the global counter.
        If CsgnList > "" And Businfoset.Fields("CsgnInvoiceNumbers").Value = True Then
            csgnareaset.Seek("=", CsgnList)
            If Not csgnareaset.NoMatch Then
                If Val(csgnareaset.Fields("Batchno").Value & "") > 0 Then
                    recBatchNo = Val(csgnareaset.Fields("Batchno").Value & "") + 1
                Else
                    recBatchNo = Val(Infoset.Fields("RecBatchno").Value & "") + 1
                End If


                ' The number is read again after Edit so the stored increment comes from the
                ' record as it stands once Edit has been called, not from the earlier preview
                ' read.
                If UpdateCounter = -1 Then


                    If Val(csgnareaset.Fields("Batchno").Value & "") > 0 Then

                        If EditRec(csgnareaset) = False Then Throw New Exception("Error EditRec CsgnArea - " & errorMessage)

                        recBatchNo = Val(csgnareaset.Fields("Batchno").Value & "") + 1
                        csgnareaset.Fields("Batchno").Value = recBatchNo
                        If UpdateRec(csgnareaset) = False Then Throw New Exception("Error UpdateRec CsgnArea - " & errorMessage)
                    Else


                        If EditRec(Infoset) = False Then Throw New Exception("Error EditRec Info - " & errorMessage)

                        recBatchNo = Val(Infoset.Fields("RecBatchno").Value & "") + 1
                        Infoset.Fields("RecBatchno").Value = recBatchNo
                        If UpdateRec(Infoset) = False Then Throw New Exception("Error UpdateRec Info - " & errorMessage)

                    End If

                End If

            Else
                ' An unknown consignment area yields 0 and nothing is written, even when
                ' UpdateCounter is -1.
                recBatchNo = 0
            End If
        Else
            ' Same read-then-store pattern as above, against the global counter only.
            recBatchNo = Val(Infoset.Fields("Recbatchno").Value & "") + 1
            If UpdateCounter = -1 Then

                If EditRec(Infoset) = False Then Throw New Exception("Error EditRec Info - " & errorMessage)
                recBatchNo = Val(Infoset.Fields("Recbatchno").Value & "") + 1
                Infoset.Fields("Recbatchno").Value = recBatchNo
                If UpdateRec(Infoset) = False Then Throw New Exception("Error UpdateRec Info - " & errorMessage)

            End If
        End If


        Return recBatchNo

    End Function
#End Region

    ''' <summary>
    ''' Removes the order's unallocated (ord=0) stock transactions and, only when no transaction
    ''' with ord&gt;0 is left, its Pbstrans rows too. Order 123 maps to ID 'SO123'; single quotes in
    ''' the number are doubled so the SQL literal stays intact.
    ''' </summary>
    Public Sub DeleteOrderDAO()


        If Trim(getO(pbsO, 1, "OrderNo")) > "" Then
            Dim sql As String
            Pbodb.Execute("Delete * from Stktrans where ID='SO" & Replace(Trim(getO(pbsO, 1, "OrderNo")), "'", "''") & "' and ord=0 ")
            sql = "Select * from Stktrans where ID='SO" & Replace(Trim(getO(pbsO, 1, "OrderNo")), "'", "''") & "' and ord>0 "

            Dim rs As Access.Dao.Recordset
            rs = Pbodb.CreateSnapshot(sql)
            ' A snapshot with no rows means nothing still holds quantity for this order, so its
            ' header transactions can go.
            If rs.RecordCount = 0 Then
                Pbodb.Execute("Delete * from Pbstrans where ID='SO" & Replace(Trim(getO(pbsO, 1, "OrderNo")), "'", "''") & "'")
            End If
            rs.Close()

        End If


    End Sub


    ''' <summary>
    ''' Returns the in-stock quantity: from the product row when not consignment, otherwise from
    ''' consignment rows. A part or area that is not found, or consignment with an empty Area, gives
    ''' 0.
    ''' </summary>
    Public Function getInStkQtyDAO(CGPart As String, Area As String, CsgnYN As Boolean) As Single
        getInStkQtyDAO = 0.0

        If CsgnYN = False Then
            Prodset.Seek("=", CGPart)
            If Not Prodset.NoMatch Then
                getInStkQtyDAO = Val(Prodset.Fields("InStkQty").Value & "")
            End If

        Else
            ' UCase lets "all" or "All" select the summing path.
            If UCase(Area) = "ALL" Then
                ' Seeking at or after (part, Null) lands on the part's first area row; the loop
                ' then walks rows until the part changes or EOF.
                CsgnSet.Seek(">=", CGPart, DBNull.Value)
                If Not CsgnSet.NoMatch Then
                    While Trim(CsgnSet.Fields("Part").Value & "") = Trim(CGPart)


                        ' Area names containing "#" are skipped, as are areas whose CsgnArea row
                        ' is flagged Exclude; an area without a CsgnArea row is also skipped.
                        If InStr(CsgnSet.Fields("Area").Value & "", "#") = 0 Then
                            csgnareaset.Seek("=", CsgnSet.Fields("Area").Value & "")
                            If Not csgnareaset.NoMatch Then
                                If csgnareaset.Fields("Exclude").Value = False Then
                                    getInStkQtyDAO += Val(CsgnSet.Fields("InStkQty").Value & "")
                                End If
                            End If
                        End If


                        CsgnSet.MoveNext()
                        If CsgnSet.EOF Then Exit While
                    End While
                End If
            Else
                If Area > "" Then
                    CsgnSet.Seek("=", CGPart, Area)
                    If Not CsgnSet.NoMatch Then
                        getInStkQtyDAO = Val(CsgnSet.Fields("InStkQty").Value & "")
                    End If

                End If

            End If

        End If




    End Function


    ''' <summary>
    ''' Reverses supplier-order lines listed in DeletedRows, a comma-separated list of StkOrderSet
    ''' keys. Entries whose Val is not positive are skipped, so "12,,abc,15" processes only 12 and
    ''' 15. Only SO lines whose Reference matches SuppCode are touched. Returns True even when
    ''' nothing matched.
    ''' </summary>
    Private Function StkDeleteRowsDAO() As Boolean

        Dim lcsgnfrom As String
        If CsgnFrom = "" Then
            lcsgnfrom = CsgnList
        Else
            lcsgnfrom = CsgnList
        End If

        Try
            If Trim(getO(pbsO, 1, "DeletedRows")) > "" Then
                Dim strnos() As String = Trim(getO(pbsO, 1, "DeletedRows")).Split(","c)
                If strnos.Length > 0 Then
                    For i As Integer = 0 To strnos.Length - 1
                        If Val(strnos(i)) > 0 Then
                            StkOrderSet.Seek("=", Val(strnos(i)))
                            If Not StkOrderSet.NoMatch Then
                                If Trim(StkOrderSet.Fields("TrnType").Value & "") = "SO" Then
                                    If Trim(StkOrderSet.Fields("Reference").Value & "") = Trim(getO(pbsO, 1, "SuppCode")) Then
                                        Dim CGpart As String = Trim(StkOrderSet.Fields("Part").Value & "")
                                        Prodset.Seek("=", CGpart)
                                        lcsgnfrom = CsgnList
                                        ' The consignment area comes from the line's FromArea when
                                        ' set.
                                        If Trim(StkOrderSet.Fields("FromArea").Value & "") > "" Then
                                            ' lcsgnfrom is reset per line, so a line without a
                                            ' FromArea uses CsgnList.
                                            lcsgnfrom = Trim(StkOrderSet.Fields("FromArea").Value & "")
                                        End If
                                        If Not Prodset.NoMatch Then
                                            If EditRec(Prodset) = False Then Throw New Exception("Error StkUpdate " & errorMessage)

                                            ' The value is recomputed from the new quantity rather
                                            ' than reduced: SuppOrdQty 10, Ord 4, LastCost 2.5
                                            ' gives quantity 6 and value 15.
                                            Prodset.Fields("SuppOrdQty").Value = Val(Prodset.Fields("SuppOrdQty").Value & "") - Val(StkOrderSet.Fields("Ord").Value & "")
                                            Prodset.Fields("SuppOrdVal").Value = Val(Prodset.Fields("SuppOrdQty").Value & "") * Val(Prodset.Fields("LastCost").Value & "")
                                            ' Month- and year-to-date SO transaction counts drop
                                            ' by one per deleted line.
                                            Prodset.Fields("SOTrnMtd").Value = Val(Prodset.Fields("SOTrnMtd").Value & "") - 1
                                            Prodset.Fields("SOTrnYtd").Value = Val(Prodset.Fields("SOTrnYtd").Value & "") - 1

                                            If UpdateRec(Prodset) = False Then Throw New Exception("Error StkUpdate " & errorMessage)

                                        End If

                                        If CsgnYN Then
                                            CsgnSet.Seek("=", CGpart, lcsgnfrom)
                                            If Not CsgnSet.NoMatch Then
                                                If EditRec(CsgnSet) = False Then Throw New Exception("Error StkUpdate " & errorMessage)
                                                CsgnSet.Fields("SuppOrdQty").Value = Val(CsgnSet.Fields("SuppOrdQty").Value & "") - Val(StkOrderSet.Fields("Ord").Value & "")
                                                CsgnSet.Fields("SuppOrdVal").Value = Val(CsgnSet.Fields("SuppOrdQty").Value & "") * Val(Prodset.Fields("LastCost").Value & "")

                                                If UpdateRec(CsgnSet) = False Then Throw New Exception("Error StkUpdate " & errorMessage)
                                            End If

                                        End If

                                        ' The line is deleted only after the product and
                                        ' consignment totals were reduced, so a failure above
                                        ' leaves the line in place for another attempt.
                                        If DeleteRec(StkOrderSet) = False Then Throw New Exception("Error StkUpdate " & errorMessage)

                                    End If
                                End If
                            End If
                        End If
                    Next
                End If
            End If

            Return True
        Catch ex As Exception
            ' Changes already written for earlier lines stay; only the remaining lines are left
            ' undone.
            LogError(Me.GetType().Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message)
            errorMessage = ex.Message
            Return False
        End Try

    End Function
#Region "Stock Location"

    ''Update Stocklocation
    Public Function updateLcnDAO(Part As String, Area As String, lcn As String, qty As Single) As Boolean
        ' Adds qty (negative to reduce) to the stock held for a part in an area at a location,
        ' creating the row when it does not exist. A blank location is a no-op that reports
        ' success.
        Dim InventoryLCNset As Access.Dao.Recordset = Nothing
        Try
            If Trim(lcn) = "" Then Return True
            InventoryLCNset = Pbsdb.OpenRecordset("ProdLcn")
            InventoryLCNset.Index = "Part"
            InventoryLCNset.Seek("=", Part, Area, lcn)
            ' With an empty Area the stored row may hold Null instead of "", so a second seek
            ' looks for that form.
            If InventoryLCNset.NoMatch And Area = "" Then
                InventoryLCNset.Seek("=", Part, DBNull.Value, lcn)
            End If


            If Not InventoryLCNset.NoMatch Then
                If EditRec(InventoryLCNset) = False Then Throw New Exception("Error EditRec Lcn - " & errorMessage)
            Else
                ' New rows start with InStkQty empty, which Val turns into 0 before qty is added.
                If AddNewRec(InventoryLCNset) = False Then Throw New Exception("Error AddNewRec Lcn - " & errorMessage)
                InventoryLCNset.Fields("Part").Value = Part
                InventoryLCNset.Fields("CsgnArea").Value = Area
                InventoryLCNset.Fields("Location").Value = lcn
            End If


            InventoryLCNset.Fields("InStkQty").Value = Val(InventoryLCNset.Fields("InStkQty").Value & "") + qty
            ' LastUpdated is written as text in dd/MMM/yyyy form.
            InventoryLCNset.Fields("LastUpdated").Value = Now.Date.ToString("dd/MMM/yyyy")
            If UpdateRec(InventoryLCNset) = False Then Throw New Exception("Error UpdateRec Lcn - " & errorMessage)
            ' This method opens its own recordset, so it closes it on success and through closeRS
            ' on failure.
            InventoryLCNset.Close()
            Return True
        Catch ex As Exception
            LogError(Me.GetType().Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message)
            errorMessage = ex.Message
            closeRS(InventoryLCNset)
            Return False
        End Try
    End Function
#End Region
    ''' <summary>
    ''' Maps tax codes A to H to the matching TaxRate field of Pbsinfoset. The comparison is
    ''' case-sensitive and any other code returns 0; the Single rate is returned as a String.
    ''' </summary>
    Public Function TaxpcDAO(Cde As String) As String

        Dim TaxPC As Single = 0.0

        If Cde = "A" Then
            TaxPC = Val(Pbsinfoset.Fields("TaxRateA").Value & "")
        End If
        If Cde = "B" Then
            TaxPC = Val(Pbsinfoset.Fields("TaxRateB").Value & "")
        End If
        If Cde = "C" Then
            TaxPC = Val(Pbsinfoset.Fields("TaxRateC").Value & "")
        End If
        If Cde = "D" Then
            TaxPC = Val(Pbsinfoset.Fields("TaxRateD").Value & "")
        End If
        If Cde = "E" Then
            TaxPC = Val(Pbsinfoset.Fields("TaxRateE").Value & "")
        End If
        If Cde = "F" Then
            TaxPC = Val(Pbsinfoset.Fields("TaxRateF").Value & "")
        End If
        If Cde = "G" Then
            TaxPC = Val(Pbsinfoset.Fields("TaxRateG").Value & "")
        End If
        If Cde = "H" Then
            TaxPC = Val(Pbsinfoset.Fields("TaxRateH").Value & "")
        End If

        Return TaxPC

    End Function
    ''' <summary>
    ''' Same mapping as TaxpcDAO, read from the first row of the first table in PbsinfoDS.
    ''' </summary>
    Public Function TaxPCSQL(Cde As String) As String
        Dim TaxPC As Single = 0.0
        If Cde = "A" Then
            TaxPC = Val(PbsinfoDS.Tables(0).Rows(0)("TaxRateA") & "")
        End If
        If Cde = "B" Then
            TaxPC = Val(PbsinfoDS.Tables(0).Rows(0)("TaxRateB") & "")
        End If
        If Cde = "C" Then
            TaxPC = Val(PbsinfoDS.Tables(0).Rows(0)("TaxRateC") & "")
        End If
        If Cde = "D" Then
            TaxPC = Val(PbsinfoDS.Tables(0).Rows(0)("TaxRateD") & "")
        End If
        If Cde = "E" Then
            TaxPC = Val(PbsinfoDS.Tables(0).Rows(0)("TaxRateE") & "")
        End If
        If Cde = "F" Then
            TaxPC = Val(PbsinfoDS.Tables(0).Rows(0)("TaxRateF") & "")
        End If
        If Cde = "G" Then
            TaxPC = Val(PbsinfoDS.Tables(0).Rows(0)("TaxRateG") & "")
        End If
        If Cde = "H" Then
            TaxPC = Val(PbsinfoDS.Tables(0).Rows(0)("TaxRateH") & "")
        End If

        Return TaxPC
    End Function
    ''' <summary>
    ''' Commits a pending Edit or AddNew on tbl. A failing attempt waits through Delay and
    ''' DBEngine.Idle and tries again; the fifth failure stores the exception text in errorMessage
    ''' and returns False.
    ''' </summary>
    Private Function UpdateRec(ByRef tbl As Access.Dao.Recordset)


        ' errorMessage is cleared first so a message from an earlier call is not mistaken for this
        ' one.
        Dim tries As Integer : tries = 0 : errorMessage = ""
getrec:
        Try
            tbl.Update(1, False)
            Return True
        Catch ex As Exception
            If tries > 3 Then
                errorMessage = ex.Message
                Return False
            Else
                Delay()
                DBEngine.Idle()
            End If
        End Try
        tries += 1
        GoTo getrec


    End Function

    ''' <summary>
    ''' Starts a new record on tbl, retrying in the same way as UpdateRec; fields set afterwards
    ''' need UpdateRec to be saved.
    ''' </summary>
    Private Function AddNewRec(ByRef tbl As Access.Dao.Recordset)

        Dim tries As Integer : tries = 0 : errorMessage = ""
getrec:
        Try
            tbl.AddNew()
            Return True
        Catch ex As Exception
            If tries > 3 Then
                errorMessage = ex.Message
                Return False
            Else
                Delay()
                DBEngine.Idle()
            End If
        End Try
        tries += 1
        GoTo getrec

    End Function
    ''' <summary>
    ''' Puts the current record of tbl into edit mode, retrying in the same way as UpdateRec.
    ''' </summary>
    Private Function EditRec(ByRef tbl As Access.Dao.Recordset)
        Dim tries As Integer : tries = 0 : errorMessage = ""
getrec:
        Try
            tbl.Edit()
            Return True
        Catch ex As Exception
            If tries > 3 Then
                errorMessage = ex.Message
                Return False
            Else
                Delay()
                DBEngine.Idle()
            End If
        End Try
        tries += 1
        GoTo getrec
    End Function

    ''' <summary>
    ''' Deletes the current record of tbl, retrying in the same way as UpdateRec.
    ''' </summary>
    Private Function DeleteRec(ByRef tbl As Access.Dao.Recordset)
        Dim tries As Integer : tries = 0 : errorMessage = ""
getrec:
        Try
            tbl.Delete()
            Return True
        Catch ex As Exception
            If tries > 3 Then
                errorMessage = ex.Message
                Return False
            Else
                Delay()
                DBEngine.Idle()
            End If
        End Try
        tries += 1
        GoTo getrec
    End Function

    ''' <summary>
    ''' Pause between retries of the record helpers; it runs before DBEngine.Idle, which lets the
    ''' engine finish pending work before the next attempt.
    ''' </summary>
    Private Sub Delay()
        wait(1)

        Dim oldsec As Integer = Now.TimeOfDay.TotalSeconds

        While oldsec = Now.TimeOfDay.TotalSeconds

        End While
    End Sub

End Class
