' Writes one supplier consignment transaction for a batch into PbsTrans and, for non-docket
' records, a matching InvPmt row. PbsupdateSQL reads header values from row 1 of pbsO through
' PBS.getO and escapes text with SqlStr. It passes each statement to writeD in a fixed order: an
' optional delete of a sales-order row, then either a check for an existing row (recall by UID) or
' a placeholder insert, then one Update that fills that row. Inputs such as Recall, recBatchNo,
' SupplierCode, the two dates and SupplierDS come from class members rather than parameters, and
' failures are reported through a False result and PBS.errorMessage.
Partial Friend Class UpdateSupplierCsgn


    ''' <summary>
    ''' Doubles each single quote so the value can sit inside a quoted SQL literal, e.g. O'Neil
    ''' becomes O''Neil; Nothing gives an empty string so the concatenations below do not fail.
    ''' </summary>
    Private Shared Function SqlStr(ByVal value As String) As String
        If value Is Nothing Then Return ""
        Return value.Replace("'", "''")
    End Function

    ''' <summary>
    ''' Returns True once every statement has been passed to writeD; an exception gives False, and
    ''' statements already written before it are not undone here.
    ''' </summary>
    Private Function PbsupdateSQL() As Boolean
        '----------------------SQL To Insert data into Accounts Payable table of PBS
        Try
            ' On an "E" recall with no back orders, the sales-order row with ID 'SO' plus the
            ' order number is deleted first; a blank order number skips this, so a bare 'SO' ID is
            ' never targeted.
            If Recall = "E" And BackOrders = 0 Then
                'IF SO ALREADY teH SUPPLIER, SO IS DELETED ON CREATING A PO
                'NEED TO DELETE REQUEST TOO

                If Trim(PBS.getO(pbsO, 1, "OrderNo")) > "" Then
                    'IF SO DELETED DUE TO PO, then not existing, so ignore NO RECS on resending...
                    s = "Delete Pbstrans where ID ='SO" & SqlStr(Trim(PBS.getO(pbsO, 1, "OrderNo"))) & "'"
                    writeD(s)
                End If

            End If

            ' A recall "R" with a positive UID reuses that existing row; the lookup only confirms
            ' it exists, and the throw stops the final Update from matching nothing.
            If Recall = "R" And Val(PBS.getO(pbsO, 1, "UID")) > 0 Then
                'substituting SCs for SDs

                Dim TDS As New DataSet
                TDS = PBS.getD("Select UID, ID, DueDate from PbsTrans where UID = " & Val(PBS.getO(pbsO, 1, "UID")), dbLocation)
                If TDS.Tables(0).Rows.Count = 0 Then Throw New Exception("Del Dkt not found with UID " & Val(PBS.getO(pbsO, 1, "UID")))
            Else
                ' Otherwise a placeholder row holding only its ID is created, e.g. 'GI42' for
                ' batch 42; the Update finds it by that ID, so this insert must come first.
                writeD("Insert Into PbsTrans (ID) Values ('GI" & recBatchNo & "')")

            End If

            ' Renames the row's ID to 'SC' plus the batch number; Trim(Str(42)) gives "42", since
            ' Str adds a leading space for positive numbers.
            s = "Update Pbstrans Set"
            s = s & " ID = 'SC" & Trim(Str(recBatchNo)) & "'"
            s = s & ",TrnType = 'SC'"

            s = s & ",SuppCode ='" & SqlStr(Trim(SupplierCode)) & "'"
            ' BillTo falls back to the supplier code when the order's BillTo is blank.
            s = s & ",BillTo ='" & SqlStr(If(Trim(PBS.getO(pbsO, 1, "BillTo")) > "", Trim(PBS.getO(pbsO, 1, "BillTo")), Trim(SupplierCode))) & "'"
            s = s & ",Name ='" & SqlStr(Trim(PBS.getO(pbsO, 1, "Name"))) & "'"
            s = s & ",Address1 ='" & SqlStr(Trim(PBS.getO(pbsO, 1, "Address1"))) & "'"
            s = s & ",Address2 ='" & SqlStr(Trim(PBS.getO(pbsO, 1, "Address2"))) & "'"
            s = s & ",Address3 ='" & SqlStr(Trim(PBS.getO(pbsO, 1, "Address3"))) & "'"
            s = s & ",DelNme ='" & SqlStr(Trim(PBS.getO(pbsO, 1, "DelNme1"))) & "'"
            s = s & ",DelAd1 ='" & SqlStr(Trim(PBS.getO(pbsO, 1, "DelAd1"))) & "'"
            s = s & ",DelAd2 ='" & SqlStr(Trim(PBS.getO(pbsO, 1, "DelAd2"))) & "'"
            s = s & ",DelAd3 ='" & SqlStr(Trim(PBS.getO(pbsO, 1, "DelAd3"))) & "'"

            s = s & ",InvNo ='" & SqlStr(Trim(PBS.getO(pbsO, 1, "InvNo"))) & "'"
            s = s & ",OrderNo ='" & SqlStr(Trim(PBS.getO(pbsO, 1, "OrderNo"))) & "'"
            s = s & ",Ship ='" & SqlStr(Trim(PBS.getO(pbsO, 1, "Ship"))) & "'"
            s = s & ",ShipDate ='" & DueDateDT.ToString("dd/MMM/yyyy") & "'"

            s = s & ",DueDate ='" & DueDateDT.ToString("dd/MMM/yyyy") & "'"
            s = s & ",Date ='" & PBSDateDT.ToString("dd/MMM/yyyy") & "'"
            s = s & ",EnterBy ='" & SqlStr(Trim(PBS.getO(pbsO, 1, "EnterBy"))) & "'"
            s = s & ",UserID ='" & SqlStr(Trim(PBS.getO(pbsO, 1, "UserID"))) & "'"
            s = s & ",LastModified ='" & PBSDateDT.ToString("dd/MMM/yyyy") & "'"
            s = s & ",GLCode ='" & SqlStr(Trim(PBS.getO(pbsO, 1, "GLCode"))) & "'"

            'take SO ref if forced due to SO
            If PBS.getO(pbsO, 1, "SOReference") > "" Then
                ' A non-empty SOReference takes precedence over the order's own Reference.
                s = s & ",Reference ='" & SqlStr(Trim(PBS.getO(pbsO, 1, "SOReference"))) & "'"
            Else
                s = s & ",Reference ='" & SqlStr(Trim(PBS.getO(pbsO, 1, "Reference"))) & "'"
            End If

            ' Kit manufacture and delivery-docket records get zero in every money column;
            ' otherwise amounts come from the order, with GST taken from the SalesTax field.
            If KitMfg = 1 Or DelDocket = 1 Then
                s = s & ",SubTotal =" & 0
                s = s & ",NSCogs =" & 0
                s = s & ",Freight =" & 0
                s = s & ",SalesTax =" & 0
                s = s & ",GST =" & 0
                s = s & ",Total =" & 0
            Else
                s = s & ",SubTotal =" & Val(PBS.getO(pbsO, 1, "SubTotal"))
                s = s & ",NSCogs =" & NSCogs
                s = s & ",Freight =" & Val(PBS.getO(pbsO, 1, "Freight"))
                s = s & ",SalesTax =" & Val(PBS.getO(pbsO, 1, "SalesTax"))
                s = s & ",GST =" & Val(PBS.getO(pbsO, 1, "SalesTax"))
                s = s & ",Total =" & Val(PBS.getO(pbsO, 1, "Total"))
            End If

            ' Marked fully paid: UnPaid is zero and Paid is the order Total, even when the money
            ' columns above were zeroed.
            s = s & ",UnPaid =" & 0
            s = s & ",Paid =" & Val(PBS.getO(pbsO, 1, "Total"))
            s = s & ",Internal = " & 1
            s = s & ",NOGL =" & 1
            s = s & ",FileStatus ='Y'"
            s = s & ",BatchNo = " & recBatchNo
            ' DontPost and Suspended are set when the first supplier row has NoGL or KitMfg true,
            ' or the invoice number is exactly "DEL DKT".
            If SupplierDS.Tables(0).Rows(0).Item("NoGL") = True Or SupplierDS.Tables(0).Rows(0).Item("KitMfg") = True Or PBS.getO(pbsO, 1, "InvNo") = "DEL DKT" Then
                s = s & ",DontPost = " & 1
                s = s & ",Suspended = " & 1
            Else
                s = s & ",DontPost = " & 0
                s = s & ",Suspended = " & 0
            End If

            s = s & ",EnteredFrom = 'GI'"

            If CsgnYN = True Then
                s = s & ",Area = '" & SqlStr(CsgnList) & "'"
            Else
                s = s & ",Area = '" & SqlStr(CsgnWH) & "'"
            End If
            s = s & ",GLUpdateStock = 1"

            ' The WHERE clause must match the row prepared above: the recalled UID, or the GI
            ' placeholder ID.
            If Recall = "R" And Val(PBS.getO(pbsO, 1, "UID")) > 0 Then
                s = s & " where UID =" & Val(PBS.getO(pbsO, 1, "UID"))
            Else
                s = s & " where ID ='GI" & Trim(Str(recBatchNo)) & "'"
            End If

            writeD(s)


            ' Non-docket records also get a payment row referenced as 'SC' + supplier code + '-' +
            ' invoice number, e.g. SCABC-1001, for the order total and sales tax.
            If DelDocket = 0 Then
                s = "Insert into InvPmt (TrnDate, ApplyDate, CustSupp,Reference,Amount,GST,Batch,GLCode) Values ("
                s = s & "'" & DueDateDT.ToString("dd/MMM/yyyy") & "'"
                s = s & ",'" & DueDateDT.ToString("dd/MMM/yyyy") & "'"
                s = s & ",'" & SqlStr(If(Trim(PBS.getO(pbsO, 1, "BillTo")) > "", Trim(PBS.getO(pbsO, 1, "BillTo")), Trim(SupplierCode))) & "'"
                s = s & ",'SC" & SqlStr(SupplierCode) & "-" & SqlStr(Trim(PBS.getO(pbsO, 1, "InvNo"))) & "'"
                s = s & "," & Val(PBS.getO(pbsO, 1, "Total"))
                s = s & "," & Val(PBS.getO(pbsO, 1, "SalesTax"))
                s = s & "," & recBatchNo
                s = s & ",'" & SqlStr(PBS.getO(pbsO, 1, "GLCode")) & "'"
                s = s & ")"


                'InvPmt for total amt (incl GST change)
                writeD(s)
            End If

            Return True

        Catch ex As Exception
            ' The class and method name are logged with the message, which is also kept in
            ' PBS.errorMessage for the caller.
            PBS.LogError(Me.GetType().Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message)
            PBS.errorMessage = ex.Message
            Return False
        End Try
    End Function


End Class
