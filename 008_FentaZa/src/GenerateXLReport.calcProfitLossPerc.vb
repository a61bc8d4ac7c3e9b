' Works out percentage columns and group captions for report DataTables. calcProfitLossPerc walks
' a ledger table and, for income, expense and profit-total rows, divides each period amount by an
' entry of GLINTotal, GLDETotal or GLOETotal, writing the results back into the same row.
' getGroupCaption turns a grouping column name and a row index into readable text, either from a
' description column of that row or a fixed label. Option Compare Text makes every string =
' comparison here case-insensitive, so "income" also matches "Income".
Option Compare Text

Imports System.Web
Imports GemBox.Spreadsheet

Partial Public Class GenerateXLReport

    Function calcProfitLossPerc(ByVal dt As DataTable, ByVal rptExtraOptions As String) As DataTable
        ' Options are expected as two Boolean strings joined by a colon, e.g. "True:True". Without
        ' a colon the table is returned unchanged. CBool throws if either part is not a valid
        ' Boolean, and any parts after the second are ignored.
        If InStr(rptExtraOptions, ":", vbTextCompare) > 0 Then
            Dim wmtd As Boolean = CBool(rptExtraOptions.Split(CChar(":"))(0))
            Dim wmtdx As Boolean = CBool(rptExtraOptions.Split(CChar(":"))(1))
            ' The second flag switches the whole calculation on; the first adds the month-to-date
            ' columns.
            If wmtdx Then    'True
                Dim p1 As Integer = 1
                Dim p2 As Integer = 5
                ' Totals index paired with each column: p1 with Formula_ly, p2 with Formula_ytd
                ' (5, or 7 when wmtd is True), p3x with Formula_LMTD and p3 with Formula_MTD.
                If wmtd Then p2 = 7
                Dim p3x As Integer = 3
                Dim p3 As Integer = 9

                Dim j As Integer = 0
                Dim sval As String = ""
                Dim sval2 As String = ""
                Dim dr As DataRow

                For j = 0 To dt.Rows.Count - 1
                    dr = dt.Rows(j)
                    sval = xTrim(dr("gledgertype"))
                    sval2 = xTrim(dr("comments"))

                    ' Each ledger type divides by its own totals. The two month columns are
                    ' written only when wmtd is True; otherwise they keep whatever values they
                    ' already held.
                    If (sval = "Income") Then
                        dr("Formula_gply") = xVal(dr("Formula_ly")) / GLINTotal(p1)
                        dr("Formula_gpytd") = xVal(dr("Formula_ytd")) / GLINTotal(p2)
                        If wmtd Then
                            dr("Formula_gplmtd") = xVal(dr("Formula_LMTD")) / GLINTotal(p3x)
                            dr("Formula_gpmtd") = xVal(dr("Formula_MTD")) / GLINTotal(p3)
                        End If
                    End If

                    If (sval = "Direct Expenses") Then
                        dr("Formula_gply") = xVal(dr("Formula_ly")) / GLDETotal(p1)
                        dr("Formula_gpytd") = xVal(dr("Formula_ytd")) / GLDETotal(p2)
                        If wmtd Then
                            dr("Formula_gplmtd") = xVal(dr("Formula_LMTD")) / GLDETotal(p3x)
                            dr("Formula_gpmtd") = xVal(dr("Formula_MTD")) / GLDETotal(p3)
                        End If
                    End If

                    If (sval = "Overhead Expenses") Then
                        dr("Formula_gply") = xVal(dr("Formula_ly")) / GLOETotal(p1)
                        dr("Formula_gpytd") = xVal(dr("Formula_ytd")) / GLOETotal(p2)
                        If wmtd Then
                            dr("Formula_gplmtd") = xVal(dr("Formula_LMTD")) / GLOETotal(p3x)
                            dr("Formula_gpmtd") = xVal(dr("Formula_MTD")) / GLOETotal(p3)
                        End If
                    End If
                    ' Profit total rows are found by their comments text, not by ledger type, and
                    ' are divided by the income totals. This check runs last, so it overwrites any
                    ' values set above if a row also matched a ledger type.
                    If sval2 = "T:Gross Profit" Or sval2 = "T:Nett Profit" Then
                        dr("Formula_gply") = xVal(dr("Formula_ly")) / GLINTotal(p1)
                        dr("Formula_gpytd") = xVal(dr("Formula_ytd")) / GLINTotal(p2)
                        If wmtd Then
                            dr("Formula_gplmtd") = xVal(dr("Formula_LMTD")) / GLINTotal(p3x)
                            dr("Formula_gpmtd") = xVal(dr("Formula_MTD")) / GLINTotal(p3)
                        End If
                    End If
                Next

            End If
        End If
        ' The same table instance is returned, with its rows changed in place.
        Return dt
    End Function

    ''' <summary>
    ''' Returns an empty string when no rule matches the column name or the needed description
    ''' column is absent. rwCnt must be a valid row index of dt.
    ''' </summary>
    Function getGroupCaption(ByVal dt As DataTable, ByVal rwCnt As Integer, ByVal columnName As String) As String
        Dim s As String = ""
        If LCase(columnName) = "part" Or LCase(columnName) = "kitcode" Or LCase(columnName) = "kitpart" Then
            ' For part-like columns, the first of these description columns that exists wins, in
            ' this order.
            If dt.Columns.Contains("productdescr") Then
                s = xTrim(dt.Rows(rwCnt)("productdescr"))
            ElseIf dt.Columns.Contains("stktransdescr") Then
                s = xTrim(dt.Rows(rwCnt)("stktransdescr"))
            ElseIf dt.Columns.Contains("kitproductdescr") Then
                s = xTrim(dt.Rows(rwCnt)("kitproductdescr"))
            End If
        End If
        If LCase(columnName) = "custcode" Or LCase(columnName) = "customer" Then
            If dt.Columns.Contains("customername") Then s = xTrim(dt.Rows(rwCnt)("customername"))
        End If
        If LCase(columnName) = "suppcode" Or LCase(columnName) = "prefsupp" Then
            If dt.Columns.Contains("suppliername") Then s = xTrim(dt.Rows(rwCnt)("suppliername"))
        End If
        ' grpcode and subgroup both take their caption from groupname.
        If LCase(columnName) = "grpcode" Then
            If dt.Columns.Contains("groupname") Then s = xTrim(dt.Rows(rwCnt)("groupname"))
        End If
        If LCase(columnName) = "subgroup" Then
            If dt.Columns.Contains("groupname") Then s = xTrim(dt.Rows(rwCnt)("groupname"))
        End If
        If LCase(columnName) = "salesman" Then
            If dt.Columns.Contains("salesmanname") Then s = xTrim(dt.Rows(rwCnt)("salesmanname"))
        End If
        If LCase(columnName) = "glcode" Then
            If dt.Columns.Contains("gledgername") Then s = xTrim(dt.Rows(rwCnt)("gledgername"))
        End If
        If LCase(columnName) = "uncode" Or LCase(columnName) = "dgcode" Then
            If dt.Columns.Contains("dnggoodsdescription") Then s = xTrim(dt.Rows(rwCnt)("dnggoodsdescription"))
        End If
        ' reportType is a class-level value. When it is "G", these columns get fixed labels
        ' instead of row data.
        If reportType = "G" Then
            If LCase(columnName) = "batch" Then s = "Batch"
            If LCase(columnName) = "bankctrl" Then s = "Bank Control"
            If LCase(columnName) = "division" Then s = "Division"
        End If
        If LCase(columnName) = "enteredfrom" Then
            If dt.Columns.Contains("pbstransenteredfrom") Then
                ' The stored source code is upper-cased and then mapped to a label. An
                ' unrecognised code leaves the caption empty.
                Dim s4 As String = UCase(xTrim(dt.Rows(rwCnt)("pbstransenteredfrom")))
                If s4 = "WI" Then s = "Workshop"
                If s4 = "IE" Then s = "Invoice"
                If s4 = "POS" Then s = "POS Sale"
                If s4 = "GI" Then s = "Goods In"
                If s4 = "BT" Then s = "Branch Transfer"
                If s4 = "JC" Then s = "Job Card"
                If s4 = "ST" Then s = "Stocktake"
                If s4 = "CO" Then s = "Customer Order"
                If s4 = "SO" Then s = "Supplier Order"
                If s4 = "BO" Then s = "Backorder"
                If s4 = "KM" Then s = "Kit Manufacture"
                If s4 = "CC" Then s = "Customer Consignment"
                If s4 = "SC" Then s = "Supplier Consignment"
            End If
        End If
        ' A column named code takes its caption from mechanicname, but only when that column
        ' exists.
        If LCase(columnName) = "code" Then
            If dt.Columns.Contains("mechanicname") Then
                s = xTrim(dt.Rows(rwCnt)("mechanicname"))
            End If
        End If
        If LCase(columnName) = "brand" Then
            If dt.Columns.Contains("brandname") Then
                s = xTrim(dt.Rows(rwCnt)("brandname"))
            End If
        End If
        Return s
    End Function

End Class
