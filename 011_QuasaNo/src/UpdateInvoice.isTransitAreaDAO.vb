' Holds DAO stock and order routines for invoice updates: checking whether two consignment areas
' both use transit, removing a packing-slip order header, releasing customer-order lines back to
' local stock, reading in-stock quantities, and deducting stock from bin locations. The routines
' work through shared recordsets (CsgnAreaSet, PboSet, Prodset, CsgnSet, LcnSet) by Seek on each
' one's current index, so every call moves that recordset's current record for later callers.
' Packing-slip details are read from row 1 of pbsO and stkO through getO. The Boolean and String
' routines catch their own errors, log them and copy the message into errorMessage.
Imports QuasaNo.PBS

Partial Class UpdateInvoice

    ''' <summary>
    ''' Looks up both area codes in CsgnAreaSet and reads each one's UseTransitArea flag; the result
    ''' is true only when both areas are found and both are flagged.
    ''' </summary>
    Public Function isTransitAreaDAO(FromTArea As String, ToTArea As String) As Integer
        Dim FromArea As Boolean = False
        Dim ToArea As Boolean = False
        ' If an area code is not found, its flag stays False, so a missing area makes the whole
        ' result false.
        CsgnAreaSet.Seek("=", FromTArea)
        If CsgnAreaSet.NoMatch = False Then
            FromArea = CsgnAreaSet.Fields("UseTransitArea").Value
        End If
        CsgnAreaSet.Seek("=", ToTArea)
        If CsgnAreaSet.NoMatch = False Then
            ToArea = CsgnAreaSet.Fields("UseTransitArea").Value
        End If
        If FromArea = True And ToArea = True Then
            ' The Boolean is converted to the Integer return type, so callers get -1 for true and
            ' 0 for false.
            Return True
        Else
            Return False
        End If

    End Function

    ''' <summary>
    ''' Deletes the order header record behind the current packing slip, but only when it belongs to
    ''' the same customer and is a CO or QT transaction. It returns True when there is nothing to do
    ''' or the delete succeeds, and False after logging any error.
    ''' </summary>
    Private Function PbsDeleteDAO() As Boolean
        Dim strSql As String
        Dim Invset As Microsoft.Office.Interop.Access.Dao.Recordset
        Dim PboSearch As String = ""
        Try
            ' Nothing is deleted when pbsO has no positive UID or stkO has fewer than two entries;
            ' this still counts as success.
            If Val(getO(pbsO, 1, "UID")) < 1 Or stkO.Length < 2 Then Return True
            ' When posting, the header is found by ID taken from the first stock line's idline,
            ' using the text before the first colon; for example "CO123:4" seeks ID "CO123".
            ' Otherwise it is found by the packing slip's UID.
            If _PostingUID > 0 And Trim(getO(stkO, 1, "idline")) > "" Then
                PboSearch = Trim(getO(stkO, 1, "idline")).Split(CChar(":"))(0)
                PboSet.Index = "ID"
                PboSet.Seek("=", PboSearch)
            Else
                PboSet.Index = "UID"
                PboSet.Seek("=", Val(getO(pbsO, 1, "UID")))
            End If
            ' A numbered packing slip must still have its header; a missing one is an error, while
            ' an unnumbered slip with no header is simply left alone.
            If Val(getO(pbsO, 1, "PackSlip")) > 0 Then
                If PboSet.NoMatch Then
                    Throw New Exception("Packing Slip " & Trim(getO(pbsO, 1, "PackSlip")) & " not found. It may have just been deleted or invoiced.")
                End If
            End If
            If PboSet.NoMatch = False Then
                If Trim(PboSet.Fields("CustCode").Value & "") = Trim(getO(pbsO, 1, "CustCode")) And
                                (Trim(PboSet.Fields("TrnType").Value & "") = "CO" Or Trim(PboSet.Fields("TrnType").Value & "") = "QT") Then
                    ' With BOSystem off, the header is deleted only once no stktrans rows carry
                    ' its ID. With BOSystem on, it is deleted whatever lines remain.
                    If Infoset.Fields("BOSystem").Value = False Then
                        strSql = "Select * from stktrans where ID = '" & Replace(Trim(PboSet.Fields("ID").Value & ""), "'", "''") & "'"
                        Invset = Pbodb.OpenRecordset(strSql)
                        Try
                            If Invset.RecordCount = 0 Then
                                If DeleteRec(PboSet) = False Then Throw New Exception("Error PbsDelete " & errorMessage)
                            End If
                        Finally
                            Invset.Close()
                        End Try
                    Else
                        If DeleteRec(PboSet) = False Then Throw New Exception("Error PbsDelete " & errorMessage)
                    End If
                End If
            End If
            Return True
        Catch ex As Exception
            ' Any failure, including a failed DeleteRec, ends here: the error is logged with the
            ' class and method name, and the message is kept in errorMessage.
            LogError(Me.GetType().Name + " : " + System.Reflection.MethodInfo.GetCurrentMethod().Name, ex.Message)
            errorMessage = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' For the current packing slip, zeroes every open customer-order line in stktrans (ID "CO"
    ''' plus the slip number, Ord &gt; 0). It moves each line's ordered quantity out of the
    ''' product's customer-order totals and back into its local stock.
    ''' </summary>
    Private Function DeleteCustOrdersDAO() As Boolean
        Dim strSql As String
        Dim RetSet As Microsoft.Office.Interop.Access.Dao.Recordset
        Dim sQty As Single
        Try
            If Val(getO(pbsO, 1, "PackSlip")) > 0 Then
                strSql = "SELECT * FROM stktrans WHERE ID = 'CO" & Replace(Trim(getO(pbsO, 1, "PackSlip")), "'", "''") & "' and Ord > 0 "
                RetSet = Pbodb.OpenRecordset(strSql)
                If RetSet.RecordCount > 0 Then
                    RetSet.MoveFirst()
                    Do While Not RetSet.EOF
                        ' The ordered quantity is captured before Ord is zeroed on the next lines,
                        ' because the product adjustments below need the original figure.
                        sQty = Val(RetSet.Fields("Ord").Value & "")
                        EditRec(RetSet)
                        RetSet.Fields("Ord").Value = 0
                        RetSet.Fields("Nett").Value = 0
                        RetSet.Fields("Supp").Value = 0
                        UpdateRec(RetSet)
                        Prodset.Seek("=", RetSet.Fields("Part").Value & "")
                        If Prodset.NoMatch = False Then
                            EditRec(Prodset)
                            ' For example, Ord 5 at Price 2 against CustOrdQty 12 leaves
                            ' CustOrdQty 7, lowers CustOrdVal by 10 and raises LocalQty by 5.
                            Prodset.Fields("CustOrdQty").Value = Val(Prodset.Fields("CustOrdQty").Value & "") - sQty
                            Prodset.Fields("CustOrdVal").Value = Val(Prodset.Fields("CustOrdVal").Value & "") - (sQty * Val(RetSet.Fields("Price").Value & ""))
                            Prodset.Fields("LocalQty").Value = Val(Prodset.Fields("LocalQty").Value & "") + sQty
                            ' LocalVal is recomputed from the LocalQty just written, times
                            ' AveCost, rather than being adjusted by the moved value.
                            Prodset.Fields("LocalVal").Value = Val(Prodset.Fields("LocalQty").Value & "") * Val(Prodset.Fields("AveCost").Value & "")
                            UpdateRec(Prodset)
                        End If
                        RetSet.MoveNext()
                    Loop
                End If
                RetSet.Close()
            End If
            Return True
        Catch ex As Exception
            LogError(Me.GetType().Name + " : " + System.Reflection.MethodInfo.GetCurrentMethod().Name, ex.Message)
            errorMessage = ex.Message
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Returns the product's overall InStkQty when CsgnYN is False. Otherwise it returns a
    ''' consignment quantity, either for one area or summed over all areas when Area is "ALL" in any
    ''' letter case. Anything not found gives 0.
    ''' </summary>
    Public Function getInStkQtyDAO(CGPart As String, Area As String, CsgnYN As Boolean) As Single
        getInStkQtyDAO = 0
        If CsgnYN = False Then
            Prodset.Seek("=", CGPart)
            If Prodset.NoMatch = False Then getInStkQtyDAO = Val(Prodset.Fields("InStkQty").Value & "")
        Else
            If UCase(Area) = "ALL" Then
                ' Seeking at or after the part with a Null area lands on the first consignment row
                ' for the part, since CsgnSet's index is keyed on part then area.
                CsgnSet.Seek(">=", CGPart, DBNull.Value)
                If CsgnSet.NoMatch = False Then
                    ' The loop walks consecutive rows while the part still matches. If the seek
                    ' landed on a different part, nothing is added.
                    Do While Trim(CsgnSet.Fields("Part").Value & "") = Trim(CGPart)
                        ' Areas containing "#" are skipped. So are areas that are missing from
                        ' CsgnAreaSet or flagged Exclude.
                        If InStr(CsgnSet.Fields("Area").Value, "#") = 0 Then   'not a boM part
                            CsgnAreaSet.Seek("=", CsgnSet.Fields("Area").Value)
                            If CsgnAreaSet.NoMatch = False Then
                                If CsgnAreaSet.Fields("Exclude").Value = False Then
                                    getInStkQtyDAO = getInStkQtyDAO + Val(CsgnSet.Fields("InStkQty").Value & "")
                                End If
                            End If
                        End If
                        CsgnSet.MoveNext()
                        ' Stopping at EOF avoids reading fields past the last row when the part is
                        ' the last in the index.
                        If CsgnSet.EOF Then Exit Do
                    Loop
                End If
            Else
                ' A blank area, other than "ALL", returns 0 without a lookup.
                If Area > "" Then
                    CsgnSet.Seek("=", CGPart, Area)
                    If CsgnSet.NoMatch = False Then getInStkQtyDAO = Val(CsgnSet.Fields("InStkQty").Value & "")
                End If
            End If
        End If
    End Function

    ''' <summary>
    ''' Deducts qty from a part's bin location and returns the allocation as comma-separated
    ''' "location:qty" entries. It returns an empty string when lcn is blank or allocation is off,
    ''' and "!" plus the message on error.
    ''' </summary>
    Public Function updateLcnDAO(Part As String, Area As String, lcn As String, qty As Single, Optional priorLocations As String = "") As String
        updateLcnDAO = ""
        Dim mLocations = ""
        Dim sqty As Single = qty, xQty As Single
        Dim Dset As Microsoft.Office.Interop.Access.Dao.Recordset
        Dim lcnQty As Single = 0
        Dim allocQty As Single = 0
        Dim sSql As String = ""
        Try
            If Trim(lcn) = "" Then Return ""
            ' Allocation mode applies only when the AllocateBinLocations option is on and qty is
            ' not negative; otherwise the whole qty is taken from lcn in the Else branch.
            If fnTrue(getO(pbsO, 1, "AllocateBinLocations")) And qty >= 0 Then  'allocate bin locations being used
                LcnSet.Seek("=", Part, Area, lcn)
                ' A missing location record is created only for a blank area, after also trying a
                ' Null CsgnArea key.
                If LcnSet.NoMatch And Trim(Area) = "" Then
                    LcnSet.Seek("=", Part, DBNull.Value, lcn)
                    If LcnSet.NoMatch Then
                        AddNewRec(LcnSet)
                        LcnSet.Fields("Part").Value = Part
                        LcnSet.Fields("CsgnArea").Value = Area
                        LcnSet.Fields("Location").Value = lcn
                        UpdateRec(LcnSet)
                    End If
                End If
                ' Without prior locations, stock is taken first from lcn, then from the part's
                ' other locations in location order. Each source supplies at most its free
                ' quantity, InStkQty minus CustOrdQty.
                If priorLocations = "" Then
                    If Area = "" Then
                        sSql = sSql & "Select Part,CsgnArea,Location,InStkQty,CustordQty,LastUpdated from ProdLcn where Part = '" & Replace(Part, "'", "''") & "' and (CsgnArea = '" & Replace(Area, "'", "''") & "'  or isnull(CsgnArea)) and Location = '" & Replace(lcn, "'", "''") & "'"
                    Else
                        sSql = sSql & "Select Part,CsgnArea,Location,InStkQty,CustordQty,LastUpdated from ProdLcn where Part = '" & Replace(Part, "'", "''") & "' and CsgnArea = '" & Replace(Area, "'", "''") & "' and Location = '" & Replace(lcn, "'", "''") & "'"
                    End If
                    Dset = Pbsdb.OpenRecordset(sSql)
                    If Dset.RecordCount > 0 Then
                        Dset.MoveFirst()
                        lcnQty = Val(Dset.Fields("InStkQty").Value & "") - Val(Dset.Fields("CustOrdQty").Value & "")
                        If lcnQty > 0 Then
                            If lcnQty > sqty Then
                                mLocations = fnComma(mLocations) & lcn & ":" & sqty
                                sqty = 0
                            Else
                                mLocations = fnComma(mLocations) & lcn & ":" & lcnQty
                                sqty = sqty - lcnQty
                            End If
                        End If
                    End If
                    Dset.Close()
                    sSql = ""
                    If Area = "" Then
                        sSql = sSql & "Select Part,CsgnArea,Location,InStkQty,CustordQty,LastUpdated from ProdLcn where Part = '" & Replace(Part, "'", "''") & "' and (CsgnArea = '" & Replace(Area, "'", "''") & "'  or isnull(CsgnArea)) and Location <> '" & Replace(lcn, "'", "''") & "' order by location"
                    Else
                        sSql = sSql & "Select Part,CsgnArea,Location,InStkQty,CustordQty,LastUpdated from ProdLcn where Part = '" & Replace(Part, "'", "''") & "' and CsgnArea = '" & Replace(Area, "'", "''") & "' and Location <> '" & Replace(lcn, "'", "''") & "' order by location"
                    End If
                    ' Example: qty 10 with lcn A1 free 4, then A2 free 3 and A3 free 5, builds
                    ' "A1:4,A2:3,A3:3" and stops once sqty reaches 0.
                    Dset = Pbsdb.OpenRecordset(sSql)
                    If Dset.RecordCount > 0 Then
                        Dset.MoveFirst()
                        Do While Not Dset.EOF
                            lcnQty = Val(Dset.Fields("InStkQty").Value & "") - Val(Dset.Fields("CustOrdQty").Value & "")
                            If lcnQty > 0 Then
                                If lcnQty > sqty Then
                                    mLocations = fnComma(mLocations) & Trim(Dset.Fields("Location").Value & "") & ":" & sqty
                                    sqty = 0
                                Else
                                    mLocations = fnComma(mLocations) & Trim(Dset.Fields("Location").Value & "") & ":" & lcnQty
                                    sqty = sqty - lcnQty
                                End If
                                If sqty = 0 Then Exit Do     'locations sufficient
                            End If
                            Dset.MoveNext()
                        Loop
                        ' Any shortfall is booked against lcn with a trailing "*"; in the example
                        ' without A3 this appends "A1:3*", and Val later reads it as 3.
                        If sqty > 0 Then mLocations = fnComma(mLocations) & lcn & ":" & sqty & "*"
                    End If
                    Dset.Close()
                Else
                    mLocations = priorLocations
                End If
                ' Each listed entry is deducted from its own location record. Entries whose record
                ' is not found are not counted in allocQty.
                If mLocations > "" Then
                    Dim lcnSplit() As String = mLocations.Split(CChar(","))
                    Dim sLcn As String = ""
                    Dim xQ As String = ""
                    Dim xNo As Integer = 1
                    allocQty = 0
                    For i = 0 To lcnSplit.Length - 1
                        If lcnSplit(i).Split(CChar(":")).Length >= 2 Then
                            sLcn = lcnSplit(i).Split(CChar(":"))(0)
                            xQ = lcnSplit(i).Split(CChar(":"))(1)
                        Else
                            sLcn = lcnSplit(i)
                            ' An entry with no ":qty" part, which can come from priorLocations,
                            ' takes the full qty.
                            xQ = Trim(Str(qty))
                        End If

                        LcnSet.Seek("=", Part, Area, sLcn)
                        If LcnSet.NoMatch And Area = "" Then LcnSet.Seek("=", Part, DBNull.Value, sLcn)
                        If LcnSet.NoMatch = False Then
                            EditRec(LcnSet)
                            ' With prior locations, the quantity was already reserved, so the
                            ' reservation in CustOrdQty is released as the stock is removed.
                            If priorLocations > "" Then LcnSet.Fields("CustOrdQty").Value = Val(LcnSet.Fields("CustOrdQty").Value & "") - Val(xQ)
                            LcnSet.Fields("InStkQty").Value = Val(LcnSet.Fields("InStkQty").Value & "") - Val(xQ)
                            allocQty = allocQty + Val(xQ)
                            LcnSet.Fields("LastUpdated").Value = Now().Date.ToString("dd/MMM/yyyy")
                            UpdateRec(LcnSet)
                        End If
                    Next
                    ' Whatever the entries did not cover, qty minus allocQty, is taken from lcn
                    ' itself.
                    If allocQty < qty Then  'insufficient locations
                        LcnSet.Seek("=", Part, Area, lcn)
                        If LcnSet.NoMatch And Area = "" Then LcnSet.Seek("=", Part, DBNull.Value, lcn)
                        If LcnSet.NoMatch = False Then
                            EditRec(LcnSet)
                            LcnSet.Fields("InStkQty").Value = Val(LcnSet.Fields("InStkQty").Value & "") - (qty - allocQty)
                            LcnSet.Fields("LastUpdated").Value = Now().Date.ToString("dd/MMM/yyyy")
                            UpdateRec(LcnSet)
                        End If
                    End If
                End If
            Else
                ' Without allocation, the record is found or created, and qty is subtracted
                ' directly; a negative qty therefore increases InStkQty.
                LcnSet.Seek("=", Part, Area, lcn)
                If LcnSet.NoMatch And Area = "" Then LcnSet.Seek("=", Part, DBNull.Value, lcn)
                If LcnSet.NoMatch = False Then
                    EditRec(LcnSet)
                Else
                    AddNewRec(LcnSet)
                    LcnSet.Fields("Part").Value = Part
                    LcnSet.Fields("CsgnArea").Value = Area
                    LcnSet.Fields("Location").Value = lcn
                End If
                LcnSet.Fields("InStkQty").Value = Val(LcnSet.Fields("InStkQty").Value & "") - qty
                LcnSet.Fields("LastUpdated").Value = Now().Date.ToString("dd/MMM/yyyy")
                UpdateRec(LcnSet)
                ' This branch also handles negative quantities while allocation is on; it returns
                ' a single "lcn:qty" entry then, with Trim removing the leading space Str puts
                ' before positive numbers.
                If fnTrue(getO(pbsO, 1, "AllocateBinLocations")) Then
                    mLocations = lcn & ":" & Trim(Str(qty))
                Else
                    mLocations = ""
                End If
            End If
            Return mLocations
        Catch ex As Exception
            LogError(Me.GetType().Name + " : " + System.Reflection.MethodInfo.GetCurrentMethod().Name, ex.Message)
            errorMessage = ex.Message
            ' Callers can tell a failure by the leading "!".
            Return "!" & errorMessage
        End Try
    End Function

 End Class
