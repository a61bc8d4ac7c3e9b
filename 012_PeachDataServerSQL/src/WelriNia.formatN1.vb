' Builds bracketed, quote-delimited text arrays that describe a product's stock quantities. The
' shape depends on whether WHArea is non-empty: either a per-area table headed 'Area','In
' Stk','Avail', or four labelled totals ('In Stk', 'C/Ord', 'BkOrd', 'S/Ord'). The variants differ
' mainly in where their rows come from: a DAO recordset found with Seek, a batched SQL query that
' fills an AreaQty column for a whole DataTable, a per-row query or a supplied DataView, or a
' pre-fetched DataRowView array. Every number passes through formatN1 and then fnDlm with False,
' and Avail is always InStkQty minus CustOrdQty minus JCOrdQty.
Imports Microsoft.VisualBasic
Imports Dao = Microsoft.Office.Interop.Access.Dao
Imports PeachDataServerSQL.CommonFunc
Imports System
Imports PeachDataServerSQL.PBS
Imports System.Data
Imports System.Data.SqlClient
Imports System.Text
Imports System.Web
Imports System.Web.Services
Imports System.Xml.XPath
Imports System.Xml.Serialization
Imports PeachDB.PeachDataServerSQL.WS
Imports PeachDataServerSQL.Utilities

Partial Public Class WelriNia
    ''' <summary>
    ''' Prints a whole number without decimals and anything else with one decimal. Val reads the
    ''' leading number of the text, so text that is not numeric becomes 0 and prints as "0". For
    ''' example, 12 gives "12", 2.46 gives "2.5" and -3 gives "-3".
    ''' </summary>
    Friend Function formatN1(ByVal v As Object) As String
        If Val(v) = Int(Val(v)) Then
            formatN1 = Format(Val(v), "#######0")
        Else
            formatN1 = Format(Val(v), "######0.0")
        End If
    End Function
    ''' <summary>
    ''' ps must already be on the current product. csgnset is searched with Seek, so it must be a
    ''' table-type recordset whose current index orders it by Part. The search moves csgnset past
    ''' the product's area rows.
    ''' </summary>
    Friend Function createAreaQty(ByVal WHArea As String, ByRef ps As Dao.Recordset, ByRef csgnset As Dao.Recordset) As String
        createAreaQty = "["
        ' A non-empty WHArea selects the per-area table. An empty string or Nothing, which Visual
        ' Basic compares as empty, selects the four totals from ps.
        If WHArea > "" Then
            ' Seek with ">=" lands on the first index entry at or after the part, and that entry
            ' may belong to a later part. In that case the loop below exits at once and the result
            ' is only the header, "[['Area','In Stk','Avail']]".
            csgnset.Seek(">=", ps("Part").Value & "")
            If csgnset.NoMatch = False Then
                createAreaQty = createAreaQty & "['Area','In Stk','Avail']"
                Do While csgnset.EOF = False
                    ' Both sides are trimmed so that padding in either Part field does not end
                    ' this product's run early. Reading stops at the first row of another part.
                    If Trim(csgnset("Part").Value & "") <> Trim(ps("Part").Value & "") Then
                        Exit Do
                    End If

                    createAreaQty = createAreaQty & ","
                    createAreaQty = createAreaQty & "["
                    createAreaQty = createAreaQty & fnDlm(csgnset("Area").Value & "", False) & ","
                    createAreaQty = createAreaQty & fnDlm(formatN1(Val(csgnset("Instkqty").Value & "")), False) & ","
                    ' Avail is in-stock minus customer-order and JCOrd quantities. For example,
                    ' Instkqty 10, CustOrdQty 3 and JCOrdQty 1.5 give 5.5, which prints as "5.5".
                    ' A negative result is kept as it is.
                    createAreaQty = createAreaQty & fnDlm(formatN1(Val(csgnset("Instkqty").Value & "") - Val(csgnset("CustOrdQty").Value & "") - Val(csgnset("JCOrdQty").Value & "")), False)

                    createAreaQty = createAreaQty & "]"

                    csgnset.MoveNext()
                Loop
            End If
        Else
            If createAreaQty > "[" Then
                createAreaQty = createAreaQty & ","
            End If
            createAreaQty = createAreaQty & "["
            createAreaQty = createAreaQty & "'In Stk'" & ","
            ' The totals come in the fixed order In Stk, C/Ord, BkOrd, S/Ord. Empty or non-numeric
            ' fields count as 0 because of the & "" and Val.
            createAreaQty = createAreaQty & fnDlm(formatN1(Val(ps("Instkqty").Value & "")), False)
            createAreaQty = createAreaQty & "]"
            createAreaQty = createAreaQty & ","
            createAreaQty = createAreaQty & "["
            createAreaQty = createAreaQty & "'C/Ord'" & ","
            createAreaQty = createAreaQty & fnDlm(formatN1(Val(ps("CustOrdQty").Value & "")), False)
            createAreaQty = createAreaQty & "]"
            createAreaQty = createAreaQty & ","
            createAreaQty = createAreaQty & "["
            createAreaQty = createAreaQty & "'BkOrd'" & ","
            createAreaQty = createAreaQty & fnDlm(formatN1(Val(ps("BkOrdQty").Value & "")), False)
            createAreaQty = createAreaQty & "]"
            createAreaQty = createAreaQty & ","
            createAreaQty = createAreaQty & "["
            createAreaQty = createAreaQty & "'S/Ord'" & ","
            createAreaQty = createAreaQty & fnDlm(formatN1(Val(ps("SuppOrdQty").Value & "")), False)
            createAreaQty = createAreaQty & "]"

        End If
        createAreaQty = createAreaQty & "]"

    End Function


    ''' <summary>
    ''' Writes the AreaQty column of every row in dtProduct and returns the same table, so the
    ''' caller's table is changed in place. dtProduct must have Part and AreaQty columns, plus the
    ''' quantity columns that the totals branch reads.
    ''' </summary>
    Friend Function getAreaQtySQL(ByVal WHArea As String, ByVal dtProduct As DataTable, ByVal DBLocation As String) As DataTable
        Dim i, j As Integer
        Dim k, l As Integer
        If WHArea > "" Then
            Dim batch As Integer = 100
            Dim maxBatch As Integer
            ' maxBatch is the row count divided by 100, rounded up. For example, 250 rows give
            ' 2.5, so Int gives 2 and one more batch covers the remainder, for 3 batches. 200 rows
            ' give exactly 2, and an empty table gives 0, so no query runs.
            If Int(dtProduct.Rows.Count / batch) = (dtProduct.Rows.Count / batch) Then
                maxBatch = Int(dtProduct.Rows.Count / batch)
            Else
                maxBatch = Int(dtProduct.Rows.Count / batch) + 1
            End If
            Dim b = 0
            Dim inPart As String
            Dim sqlout As StringBuilder
            For b = 1 To maxBatch
                k = (b - 1) * batch
                ' The 99 matches a batch size of 100, so changing batch also means changing this
                ' offset. The last batch is clipped: with 250 rows, batch 3 covers rows 200 to
                ' 249.
                l = k + 99
                If l > dtProduct.Rows.Count - 1 Then l = dtProduct.Rows.Count - 1
                sqlout = New StringBuilder("")
                inPart = ""
                Dim lc As New Stopwatch
                lc.Start()
                For j = k To l
                    If inPart > "" Then
                        inPart = inPart & ","
                    End If
                    ' Each part becomes a quoted SQL literal with its single quotes doubled,
                    ' giving one IN list of up to 100 values per query.
                    inPart = inPart & "'" & Replace(dtProduct.Rows(j)("Part") & "", "'", "''") & "'"
                Next
                lc.Stop()
                If inPart > "" Then
                    Dim sql As String = "Select Part,Area, InStkQty,CustOrdQty,BkOrdQty,JCOrdQty from ProdCsgn where Part in (" & inPart & ") "
                    ' One query serves a whole batch of products rather than one product.
                    ' sqldb.getData receives the query text and an empty string, and only its
                    ' first table is used.
                    Dim dtCsgn As DataTable = sqldb.getData(sql, "").Tables(0)
                    Dim drc As Integer
                    Dim dvCsgn As DataView = dtCsgn.DefaultView
                    ' Sorting the view on Part lets Find search by part and keeps each part's area
                    ' rows next to each other, so the loop below can read forward from the found
                    ' row.
                    dvCsgn.Sort = "Part"

                    For j = k To l
                        Dim strareaQty As String = "["
                        ' Find returns -1 when the part has no ProdCsgn row, and AreaQty is then
                        ' set to "[]" without a header.
                        drc = dvCsgn.Find(dtProduct.Rows(j)("Part"))
                        If drc > -1 Then
                            strareaQty = strareaQty & "['Area','In Stk','Avail']"
                            For i = drc To dvCsgn.Count - 1
                                ' Reading stops at the first row of another part. This comparison
                                ' is not trimmed, unlike the one in createAreaQty.
                                If dvCsgn.Item(i)("Part") <> dtProduct.Rows(j)("Part") Then
                                    Exit For
                                End If

                                strareaQty = strareaQty & ","
                                strareaQty = strareaQty & "["
                                strareaQty = strareaQty & fnDlm(dvCsgn.Item(i)("Area"), False) & ","
                                strareaQty = strareaQty & fnDlm(formatN1(Val(dvCsgn.Item(i)("Instkqty") & "")), False) & ","
                                strareaQty = strareaQty & fnDlm(formatN1(Val(dvCsgn.Item(i)("Instkqty") & "") - Val(dvCsgn.Item(i)("CustOrdQty") & "") - Val(dvCsgn.Item(i)("JCOrdQty") & "")), False)

                                strareaQty = strareaQty & "]"

                            Next
                        End If
                        strareaQty = strareaQty & "]"
                        dtProduct.Rows(j)("AreaQty") = strareaQty
                    Next
                End If
            Next
        Else
            ' In the totals branch no query is made; every value comes from the product row
            ' itself.
            For i = 0 To dtProduct.Rows.Count - 1
                Dim dr As DataRow = dtProduct.Rows(i)

                Dim strareaQty As String = "["
                strareaQty = strareaQty & "["
                strareaQty = strareaQty & "'In Stk'" & ","
                ' Each total prefers a Product-prefixed column when the table has one, such as
                ' ProductInstkQty over Instkqty, so the same code serves tables with either
                ' naming.
                If dtProduct.Columns.Contains("ProductInstkQty") Then
                    strareaQty = strareaQty & fnDlm(formatN1(Val(dr("ProductInstkqty") & "")), False) & ","
                Else
                    strareaQty = strareaQty & fnDlm(formatN1(Val(dr("Instkqty") & "")), False) & ","
                End If
                strareaQty = strareaQty & "]"
                strareaQty = strareaQty & ","
                strareaQty = strareaQty & "["
                strareaQty = strareaQty & "'C/Ord'" & ","
                If dtProduct.Columns.Contains("ProductCustOrdQty") Then
                    strareaQty = strareaQty & fnDlm(formatN1(Val(dr("ProductCustOrdQty") & "")), False) & ","
                Else
                    strareaQty = strareaQty & fnDlm(formatN1(Val(dr("CustOrdQty") & "")), False) & ","
                End If
                strareaQty = strareaQty & "]"
                strareaQty = strareaQty & ","
                strareaQty = strareaQty & "["
                strareaQty = strareaQty & "'BkOrd'" & ","
                If dtProduct.Columns.Contains("ProductBkOrdQty") Then
                    strareaQty = strareaQty & fnDlm(formatN1(Val(dr("ProductBkOrdQty") & "")), False) & ","
                Else
                    strareaQty = strareaQty & fnDlm(formatN1(Val(dr("BkOrdQty") & "")), False) & ","
                End If
                strareaQty = strareaQty & "]"
                strareaQty = strareaQty & ","
                strareaQty = strareaQty & "["
                strareaQty = strareaQty & "'S/Ord'" & ","
                If dtProduct.Columns.Contains("ProductSuppOrdQty") Then
                    strareaQty = strareaQty & fnDlm(formatN1(Val(dr("ProductSuppOrdQty") & "")), False) & ","
                Else
                    strareaQty = strareaQty & fnDlm(formatN1(Val(dr("SuppOrdQty") & "")), False) & ","
                End If
                strareaQty = strareaQty & "]"

                strareaQty = strareaQty & "]"
                dtProduct.Rows(i)("AreaQty") = strareaQty
            Next
        End If

        Return dtProduct
    End Function

    ''' <summary>
    ''' Builds the string for a single product row. In the per-area case, the area rows come from
    ''' drv when it is supplied and otherwise from a query on the row's Part.
    ''' </summary>
    Friend Function createAreaQtySQL(ByVal WHArea As String, ByVal dr As DataRowView, ByVal DBLocation As String, Optional drv As DataView = Nothing) As String
        createAreaQtySQL = "["
        If WHArea > "" Then
            Dim dtCsgn As DataTable
            Dim drvCsgn As DataView
            ' A supplied drv is used as it is, with no check on Part or Area, so the caller must
            ' pass a view already limited to this product.
            If drv Is Nothing Then
                ' Keeps only rows whose Area compares greater than '.', which leaves out an empty
                ' area. The part is quoted with its single quotes doubled.
                Dim sql As String = "Select Part,Area, InStkQty,CustOrdQty,BkOrdQty,JCOrdQty from ProdCsgn where Part ='" & Replace(dr("Part") & "", "'", "''") & "' and Area > '.' "
                dtCsgn = sqldb.getData(sql, "").Tables(0)
                drvCsgn = dtCsgn.DefaultView
            Else
                drvCsgn = drv
            End If

            ' A DefaultView from a query is never Nothing, so the header is written even when the
            ' part has no area rows, giving "[['Area','In Stk','Avail']]". createCsgnAreaQtySQL
            ' returns "[]" in that case.
            If drvCsgn IsNot Nothing Then
                createAreaQtySQL = createAreaQtySQL & "['Area','In Stk','Avail']"
                Dim i As Integer
                For i = 0 To drvCsgn.Count - 1

                    createAreaQtySQL = createAreaQtySQL & ","
                    createAreaQtySQL = createAreaQtySQL & "["
                    createAreaQtySQL = createAreaQtySQL & fnDlm(drvCsgn(i)("Area"), False) & ","
                    createAreaQtySQL = createAreaQtySQL & fnDlm(formatN1(Val(drvCsgn(i)("Instkqty") & "")), False) & ","
                    createAreaQtySQL = createAreaQtySQL & fnDlm(formatN1(Val(drvCsgn(i)("Instkqty") & "") - Val(drvCsgn(i)("CustOrdQty") & "") - Val(drvCsgn(i)("JCOrdQty") & "")), False)

                    createAreaQtySQL = createAreaQtySQL & "]"

                Next
            End If
        Else
            If createAreaQtySQL > "[" Then
                createAreaQtySQL = createAreaQtySQL & ","
            End If
            createAreaQtySQL = createAreaQtySQL & "["
            createAreaQtySQL = createAreaQtySQL & "'In Stk'" & ","
            ' Columns are looked up through dr.Row.Table because a DataRowView has no column
            ' collection of its own. The Product-prefixed column wins when present, as in
            ' getAreaQtySQL.
            If dr.Row.Table.Columns.Contains("ProductInstkQty") Then
                createAreaQtySQL = createAreaQtySQL & fnDlm(formatN1(Val(dr("ProductInstkqty") & "")), False) & ","
            Else
                createAreaQtySQL = createAreaQtySQL & fnDlm(formatN1(Val(dr("Instkqty") & "")), False) & ","
            End If
            createAreaQtySQL = createAreaQtySQL & "]"
            createAreaQtySQL = createAreaQtySQL & ","
            createAreaQtySQL = createAreaQtySQL & "["
            createAreaQtySQL = createAreaQtySQL & "'C/Ord'" & ","
            If dr.Row.Table.Columns.Contains("ProductCustOrdQty") Then
                createAreaQtySQL = createAreaQtySQL & fnDlm(formatN1(Val(dr("ProductCustOrdQty") & "")), False) & ","
            Else
                createAreaQtySQL = createAreaQtySQL & fnDlm(formatN1(Val(dr("CustOrdQty") & "")), False) & ","
            End If
            createAreaQtySQL = createAreaQtySQL & "]"
            createAreaQtySQL = createAreaQtySQL & ","
            createAreaQtySQL = createAreaQtySQL & "["
            createAreaQtySQL = createAreaQtySQL & "'BkOrd'" & ","
            If dr.Row.Table.Columns.Contains("ProductBkOrdQty") Then
                createAreaQtySQL = createAreaQtySQL & fnDlm(formatN1(Val(dr("ProductBkOrdQty") & "")), False) & ","
            Else
                createAreaQtySQL = createAreaQtySQL & fnDlm(formatN1(Val(dr("BkOrdQty") & "")), False) & ","
            End If
            createAreaQtySQL = createAreaQtySQL & "]"
            createAreaQtySQL = createAreaQtySQL & ","
            createAreaQtySQL = createAreaQtySQL & "["
            createAreaQtySQL = createAreaQtySQL & "'S/Ord'" & ","
            If dr.Row.Table.Columns.Contains("ProductSuppOrdQty") Then
                createAreaQtySQL = createAreaQtySQL & fnDlm(formatN1(Val(dr("ProductSuppOrdQty") & "")), False) & ","
            Else
                createAreaQtySQL = createAreaQtySQL & fnDlm(formatN1(Val(dr("SuppOrdQty") & "")), False) & ","
            End If
            createAreaQtySQL = createAreaQtySQL & "]"

        End If
        createAreaQtySQL = createAreaQtySQL & "]"

    End Function
    ''' <summary>
    ''' Works on area rows the caller has already selected, so it does no lookup or filtering. In
    ''' the per-area case drvArea must not be Nothing, because For Each over Nothing throws. The
    ''' header is written even for an empty array.
    ''' </summary>
    Friend Function createAreaQtyDRV(ByVal WHArea As String, ByVal drProduct As DataRow, ByVal drvArea() As DataRowView) As String
        createAreaQtyDRV = "["
        Dim dr As DataRowView
        If WHArea > "" Then
            createAreaQtyDRV = createAreaQtyDRV & "['Area','In Stk','Avail']"
            For Each dr In drvArea
                createAreaQtyDRV = createAreaQtyDRV & ","
                createAreaQtyDRV = createAreaQtyDRV & "["
                createAreaQtyDRV = createAreaQtyDRV & fnDlm(dr("Area"), False) & ","
                createAreaQtyDRV = createAreaQtyDRV & fnDlm(formatN1(Val(dr("Instkqty") & "")), False) & ","
                createAreaQtyDRV = createAreaQtyDRV & fnDlm(formatN1(Val(dr("Instkqty") & "") - Val(dr("CustOrdQty") & "") - Val(dr("JCOrdQty") & "")), False)

                createAreaQtyDRV = createAreaQtyDRV & "]"
            Next
        Else
            If createAreaQtyDRV > "[" Then
                createAreaQtyDRV = createAreaQtyDRV & ","
            End If
            ' The totals read only the plain column names from drProduct and have no
            ' Product-prefixed fallback.
            createAreaQtyDRV = createAreaQtyDRV & "["
            createAreaQtyDRV = createAreaQtyDRV & "'In Stk'" & ","
            createAreaQtyDRV = createAreaQtyDRV & fnDlm(formatN1(Val(drProduct("Instkqty") & "")), False)

            createAreaQtyDRV = createAreaQtyDRV & "]"
            createAreaQtyDRV = createAreaQtyDRV & ","
            createAreaQtyDRV = createAreaQtyDRV & "["
            createAreaQtyDRV = createAreaQtyDRV & "'C/Ord'" & ","
            createAreaQtyDRV = createAreaQtyDRV & fnDlm(formatN1(Val(drProduct("CustOrdQty") & "")), False)

            createAreaQtyDRV = createAreaQtyDRV & "]"
            createAreaQtyDRV = createAreaQtyDRV & ","
            createAreaQtyDRV = createAreaQtyDRV & "["
            createAreaQtyDRV = createAreaQtyDRV & "'BkOrd'" & ","
            createAreaQtyDRV = createAreaQtyDRV & fnDlm(formatN1(Val(drProduct("BkOrdQty") & "")), False)

            createAreaQtyDRV = createAreaQtyDRV & "]"
            createAreaQtyDRV = createAreaQtyDRV & ","
            createAreaQtyDRV = createAreaQtyDRV & "["
            createAreaQtyDRV = createAreaQtyDRV & "'S/Ord'" & ","
            createAreaQtyDRV = createAreaQtyDRV & fnDlm(formatN1(Val(drProduct("SuppOrdQty") & "")), False)

            createAreaQtyDRV = createAreaQtyDRV & "]"
        End If
        createAreaQtyDRV = createAreaQtyDRV & "]"

    End Function
    ''' <summary>
    ''' Always queries ProdCsgn for the row's part, keeping only rows with Area greater than '.',
    ''' whatever WHArea holds. The header is written only when at least one row comes back, so a
    ''' part with no areas yields "[]".
    ''' </summary>
    Friend Function createCsgnAreaQtySQL(ByVal WHArea As String, ByVal dr As DataRowView, ByVal DBLocation As String) As String
        createCsgnAreaQtySQL = "["
        Dim sql As String = "Select Part,Area, InStkQty,CustOrdQty,BkOrdQty,JCOrdQty from ProdCsgn where Part ='" & Replace(dr("Part") & "", "'", "''") & "' and Area > '.' "
        Dim dtCsgn As DataTable = sqldb.getData(sql, "").Tables(0)

        If dtCsgn.Rows.Count > 0 Then
            createCsgnAreaQtySQL = createCsgnAreaQtySQL & "['Area','In Stk','Avail']"
            Dim i As Integer
            ' Each area row adds one entry of area, formatted in-stock and formatted available
            ' quantity, in the order the query returned them.
            For i = 0 To dtCsgn.Rows.Count - 1

                createCsgnAreaQtySQL = createCsgnAreaQtySQL & ","
                createCsgnAreaQtySQL = createCsgnAreaQtySQL & "["
                createCsgnAreaQtySQL = createCsgnAreaQtySQL & fnDlm(dtCsgn.Rows(i)("Area"), False) & ","
                createCsgnAreaQtySQL = createCsgnAreaQtySQL & fnDlm(formatN1(Val(dtCsgn.Rows(i)("Instkqty") & "")), False) & ","
                createCsgnAreaQtySQL = createCsgnAreaQtySQL & fnDlm(formatN1(Val(dtCsgn.Rows(i)("Instkqty") & "") - Val(dtCsgn.Rows(i)("CustOrdQty") & "") - Val(dtCsgn.Rows(i)("JCOrdQty") & "")), False)

                createCsgnAreaQtySQL = createCsgnAreaQtySQL & "]"

            Next
        End If

        createCsgnAreaQtySQL = createCsgnAreaQtySQL & "]"

    End Function


End Class
