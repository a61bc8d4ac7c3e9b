' Builds text describing a product's stock quantities, either per warehouse area or as
' product-wide totals. The results are bracketed array literals or comma-joined key/value objects.
' createAreaQty and createAreaDetails seek a DAO area recordset to the current part of a product
' recordset, then walk the following rows while the part matches. createAreaQtyDRV builds the same
' array as createAreaQty from rows the caller has already chosen. Every quantity goes through
' formatN1, and every cell goes through PBS.fnDlm or PBS.fnQ. The area recordset must have a
' two-field index whose first field is the part, so that Seek works and rows for one part sit
' together.
Imports System
Imports System.Data
Imports System.Data.OleDb

Partial Public Class JalneRio


#Region "Database Operation"
    ''' <summary>
    ''' With a non-empty WHArea, returns a header row plus one row per area: area, in-stock and
    ''' available. Otherwise it returns four label/value rows taken from the product record. csgnset
    ''' is moved by this call and ends on the first row past the part, or at EOF.
    ''' </summary>
    Friend Function createAreaQty(ByVal WHArea As String, ByRef ps As Microsoft.Office.Interop.Access.Dao.Recordset, ByRef csgnset As Microsoft.Office.Interop.Access.Dao.Recordset) As String
        createAreaQty = "["
        ' Any non-empty string compares greater than "", so this branch is taken whenever an area
        ' is given.
        If WHArea > "" Then
            ' ">=" with an empty second key lands on the first index entry at or after this part.
            ' NoMatch means no such entry exists, and the result is then just "[]".
            csgnset.Seek(">=", ps.Fields("Part").Value & "", "")
            If csgnset.NoMatch = False Then

                createAreaQty = createAreaQty & "['Area','In Stk','Avail']"

                While csgnset.EOF = False
                    ' The index keeps a part's rows contiguous, so the first row of a different
                    ' part ends the scan. This includes a Seek that landed on a later part, which
                    ' leaves only the header row. Both sides are trimmed so padded values still
                    ' match.
                    If Trim(csgnset.Fields("Part").Value & "") <> Trim(ps.Fields("Part").Value & "") Then Exit While
                    ' Rows with a blank area are skipped, but the cursor still advances below.
                    If Trim(csgnset.Fields("Area").Value & "") <> "" Then
                        createAreaQty = createAreaQty & ","
                        createAreaQty = createAreaQty & "["
                        createAreaQty = createAreaQty & PBS.fnDlm(csgnset.Fields("Area").Value & "") & ","
                        createAreaQty = createAreaQty & PBS.fnDlm(formatN1(Val(csgnset.Fields("Instkqty").Value & ""))) & ","
                        ' Available is in-stock minus customer-ordered minus JC-ordered. For
                        ' example, 10 − 3 − 2.5 = 4.5, which prints as "4.5". A blank field reads
                        ' as 0 through Val.
                        createAreaQty = createAreaQty & PBS.fnDlm(formatN1(Val(csgnset.Fields("Instkqty").Value & "") - Val(csgnset.Fields("CustOrdQty").Value & "") - Val(csgnset.Fields("JCOrdQty").Value & "")))
                        createAreaQty = createAreaQty & "]"
                    End If

                    csgnset.MoveNext()
                End While
            End If
        Else
            If createAreaQty > "[" Then
                createAreaQty = createAreaQty & ","
            End If
            ' Without an area, the product's own totals are emitted as four two-item rows labelled
            ' 'In Stk', 'C/Ord', 'BkOrd' and 'S/Ord'.
            createAreaQty = createAreaQty & "["
            createAreaQty = createAreaQty & "'In Stk',"
            createAreaQty = createAreaQty & PBS.fnDlm(formatN1(Val(ps.Fields("Instkqty").Value & "")))
            createAreaQty = createAreaQty & "]"
            createAreaQty = createAreaQty & ","
            createAreaQty = createAreaQty & "["
            createAreaQty = createAreaQty & "'C/Ord',"
            createAreaQty = createAreaQty & PBS.fnDlm(formatN1(Val(ps.Fields("CustOrdQty").Value & "")))
            createAreaQty = createAreaQty & "]"
            createAreaQty = createAreaQty & ","
            createAreaQty = createAreaQty & "["
            createAreaQty = createAreaQty & "'BkOrd',"
            createAreaQty = createAreaQty & PBS.fnDlm(formatN1(Val(ps.Fields("BkOrdQty").Value & "")))
            createAreaQty = createAreaQty & "]"
            createAreaQty = createAreaQty & ","
            createAreaQty = createAreaQty & "["
            createAreaQty = createAreaQty & "'S/Ord',"
            createAreaQty = createAreaQty & PBS.fnDlm(formatN1(Val(ps.Fields("SuppOrdQty").Value & "")))
            createAreaQty = createAreaQty & "]"
        End If
        ' Closes the outer array, so every path returns a bracket-balanced string.
        createAreaQty = createAreaQty & "]"
    End Function

    ''' <summary>
    ''' Whole numbers print with no decimals, for example 12 gives "12". Others are rounded to one
    ''' decimal, for example 2.46 gives "2.5". Int floors, so a negative fraction such as −1.5 also
    ''' takes the one-decimal format. Text input is parsed by Val, which reads a leading number and
    ''' yields 0 for blank text.
    ''' </summary>
    Friend Function formatN1(ByVal v) As String
        If Val(v) = Int(Val(v)) Then
            formatN1 = Format(Val(v), "#######0")
        Else
            formatN1 = Format(Val(v), "######0.0")
        End If
    End Function

    ''' <summary>
    ''' Gives the same output shape as createAreaQty. Here, however, no part check or blank-area
    ''' filter runs: every row in drvArea becomes an area row. An empty array gives only the header
    ''' row. drProduct is read only when WHArea is empty.
    ''' </summary>
    Friend Function createAreaQtyDRV(ByVal WHArea As String, ByVal drProduct As DataRow, ByVal drvArea() As DataRowView) As String
        createAreaQtyDRV = "["
        If WHArea > "" Then
            createAreaQtyDRV = createAreaQtyDRV & "['Area','In Stk','Avail']"
            For Each drv As DataRowView In drvArea
                createAreaQtyDRV = createAreaQtyDRV & ","
                createAreaQtyDRV = createAreaQtyDRV & "["
                ' The Area value is passed to PBS.fnDlm as the item itself, not concatenated with
                ' "" as the quantity fields are.
                createAreaQtyDRV = createAreaQtyDRV & PBS.fnDlm(drv.Item("Area")) & ","
                createAreaQtyDRV = createAreaQtyDRV & PBS.fnDlm(formatN1(Val(drv.Item("Instkqty") & ""))) & ","
                createAreaQtyDRV = createAreaQtyDRV & PBS.fnDlm(formatN1(Val(drv.Item("Instkqty") & "") - Val(drv.Item("CustOrdQty") & "") - Val(drv.Item("JCOrdQty") & "")))
                createAreaQtyDRV = createAreaQtyDRV & "]"
            Next
        Else
            If createAreaQtyDRV > "[" Then
                createAreaQtyDRV = createAreaQtyDRV & ","
            End If
            createAreaQtyDRV = createAreaQtyDRV & "["
            createAreaQtyDRV = createAreaQtyDRV & "'In Stk',"
            ' Quantities are read from drProduct with & "" so that a DBNull becomes blank text and
            ' then 0 through Val.
            createAreaQtyDRV = createAreaQtyDRV & PBS.fnDlm(formatN1(Val(drProduct.Item("Instkqty") & "")))
            createAreaQtyDRV = createAreaQtyDRV & "]"
            createAreaQtyDRV = createAreaQtyDRV & ","
            createAreaQtyDRV = createAreaQtyDRV & "["
            createAreaQtyDRV = createAreaQtyDRV & "'C/Ord',"
            createAreaQtyDRV = createAreaQtyDRV & PBS.fnDlm(formatN1(Val(drProduct.Item("CustOrdQty") & "")))
            createAreaQtyDRV = createAreaQtyDRV & "]"
            createAreaQtyDRV = createAreaQtyDRV & ","
            createAreaQtyDRV = createAreaQtyDRV & "["
            createAreaQtyDRV = createAreaQtyDRV & "'BkOrd',"
            createAreaQtyDRV = createAreaQtyDRV & PBS.fnDlm(formatN1(Val(drProduct.Item("BkOrdQty") & "")))
            createAreaQtyDRV = createAreaQtyDRV & "]"
            createAreaQtyDRV = createAreaQtyDRV & ","
            createAreaQtyDRV = createAreaQtyDRV & "["
            createAreaQtyDRV = createAreaQtyDRV & "'S/Ord',"
            createAreaQtyDRV = createAreaQtyDRV & PBS.fnDlm(formatN1(Val(drProduct.Item("SuppOrdQty") & "")))
            createAreaQtyDRV = createAreaQtyDRV & "]"
        End If
        createAreaQtyDRV = createAreaQtyDRV & "]"
    End Function

    ''' <summary>
    ''' Returns comma-joined object literals, with no outer brackets, for those rows of this part
    ''' whose area equals WHArea. An empty WHArea, a failed Seek or no matching area returns "".
    ''' Like createAreaQty, this call moves ProdCsgnset.
    ''' </summary>
    Friend Function createAreaDetails(ByVal WHArea As String, ByRef productSet As Microsoft.Office.Interop.Access.Dao.Recordset, ByRef ProdCsgnset As Microsoft.Office.Interop.Access.Dao.Recordset) As String
        createAreaDetails = ""
        If WHArea > "" Then
            ' Uses the same Seek and part-boundary scan as createAreaQty, so the same index on
            ' part is required.
            ProdCsgnset.Seek(">=", productSet.Fields("Part").Value & "", "")
            If ProdCsgnset.NoMatch = False Then
                While ProdCsgnset.EOF = False
                    If Trim(ProdCsgnset.Fields("Part").Value & "") <> Trim(productSet.Fields("Part").Value & "") Then Exit While
                    ' Area matching ignores case and surrounding spaces, so " north" matches
                    ' "NORTH". More than one matching row yields more than one object.
                    If Trim(UCase(ProdCsgnset.Fields("Area").Value & "")) = Trim(UCase(WHArea)) Then
                        ' Comma-joins the objects: a comma goes before every object except the
                        ' first.
                        If createAreaDetails <> "" Then createAreaDetails = createAreaDetails & ","
                        ' Each object gives every key through PBS.fnQ. Quantities are left bare as
                        ' formatN1 text, while area, location and dates are wrapped by PBS.fnQ as
                        ' trimmed text.
                        createAreaDetails = createAreaDetails & "{"
                        createAreaDetails = createAreaDetails & PBS.fnQ("Area") & ":" & PBS.fnQ(ProdCsgnset.Fields("Area").Value & "") & ","
                        createAreaDetails = createAreaDetails & PBS.fnQ("InStkQty") & ":" & formatN1(Val(ProdCsgnset.Fields("Instkqty").Value & "")) & ","
                        createAreaDetails = createAreaDetails & PBS.fnQ("CustOrdQty") & ":" & formatN1(Val(ProdCsgnset.Fields("CustOrdQty").Value & "")) & ","
                        createAreaDetails = createAreaDetails & PBS.fnQ("SuppOrdQty") & ":" & formatN1(Val(ProdCsgnset.Fields("SuppOrdQty").Value & "")) & ","
                        createAreaDetails = createAreaDetails & PBS.fnQ("BkOrdQty") & ":" & formatN1(Val(ProdCsgnset.Fields("BkOrdQty").Value & "")) & ","
                        createAreaDetails = createAreaDetails & PBS.fnQ("JCOrdQty") & ":" & formatN1(Val(ProdCsgnset.Fields("JCOrdQty").Value & "")) & ","
                        ' Available uses the same in-stock minus customer-ordered minus JC-ordered
                        ' formula as the array builders, so the views agree.
                        createAreaDetails = createAreaDetails & PBS.fnQ("Available") & ":" & formatN1(Val(ProdCsgnset.Fields("Instkqty").Value & "") - Val(ProdCsgnset.Fields("CustOrdQty").Value & "") - Val(ProdCsgnset.Fields("JCOrdQty").Value & "")) & ","
                        createAreaDetails = createAreaDetails & PBS.fnQ("SuppCsgnQty") & ":" & formatN1(Val(ProdCsgnset.Fields("SuppCsgnQty").Value & "")) & ","
                        createAreaDetails = createAreaDetails & PBS.fnQ("MinLvlQty") & ":" & formatN1(Val(ProdCsgnset.Fields("MinLvlQty").Value & "")) & ","
                        createAreaDetails = createAreaDetails & PBS.fnQ("MaxLvlQty") & ":" & formatN1(Val(ProdCsgnset.Fields("MaxLvlQty").Value & "")) & ","
                        createAreaDetails = createAreaDetails & PBS.fnQ("AveSale") & ":" & formatN1(Val(ProdCsgnset.Fields("AveSale").Value & "")) & ","
                        createAreaDetails = createAreaDetails & PBS.fnQ("SalQtyMtd") & ":" & formatN1(Val(ProdCsgnset.Fields("SalQtyMtd").Value & "")) & ","
                        createAreaDetails = createAreaDetails & PBS.fnQ("SalQtyYtd") & ":" & formatN1(Val(ProdCsgnset.Fields("SalQtyYtd").Value & "")) & ","
                        createAreaDetails = createAreaDetails & PBS.fnQ("SalQtyLY") & ":" & formatN1(Val(ProdCsgnset.Fields("SalQtyLY").Value & "")) & ","
                        createAreaDetails = createAreaDetails & PBS.fnQ("UseQtyMtd") & ":" & formatN1(Val(ProdCsgnset.Fields("UseQtyMtd").Value & "")) & ","
                        createAreaDetails = createAreaDetails & PBS.fnQ("UseQtyYtd") & ":" & formatN1(Val(ProdCsgnset.Fields("UseQtyYtd").Value & "")) & ","
                        createAreaDetails = createAreaDetails & PBS.fnQ("UseQtyLY") & ":" & formatN1(Val(ProdCsgnset.Fields("UseQtyLY").Value & "")) & ","
                        createAreaDetails = createAreaDetails & PBS.fnQ("Location") & ":" & PBS.fnQ(Trim(ProdCsgnset.Fields("Location").Value & "")) & ","
                        createAreaDetails = createAreaDetails & PBS.fnQ("FPurDate") & ":" & PBS.fnQ(Trim(ProdCsgnset.Fields("FPurDate").Value & "")) & ","
                        createAreaDetails = createAreaDetails & PBS.fnQ("LPurDate") & ":" & PBS.fnQ(Trim(ProdCsgnset.Fields("LPurDate").Value & "")) & ","
                        createAreaDetails = createAreaDetails & PBS.fnQ("FSaleDate") & ":" & PBS.fnQ(Trim(ProdCsgnset.Fields("FSaleDate").Value & "")) & ","
                        createAreaDetails = createAreaDetails & PBS.fnQ("LSaleDate") & ":" & PBS.fnQ(Trim(ProdCsgnset.Fields("LSaleDate").Value & "")) & ","
                        ' The last pair has no trailing comma before the closing brace.
                        createAreaDetails = createAreaDetails & PBS.fnQ("STUpdated") & ":" & PBS.fnQ(Trim(ProdCsgnset.Fields("STUpdated").Value & ""))
                        createAreaDetails = createAreaDetails & "}"
                    End If
                    ' The cursor advances on every row, matching or not, so the loop always
                    ' reaches a part change or EOF.
                    ProdCsgnset.MoveNext()
                End While
            End If
        End If
        createAreaDetails = createAreaDetails & ""
    End Function

#End Region

End Class
