' Three routines enrich each row of a product table from an area-details table keyed by Part, and
' each returns the same product table it was given. Each one sorts the area table's DefaultView on
' Part and calls Find with every product's Part. It then writes the matching row's values back
' into the product row. The DefaultView belongs to the area table, so any Sort or RowFilter set
' here stays on it for later callers.
Imports System.IO.Compression
Imports System.Data.OleDb
Imports System.Web
Imports System.Web.UI
Imports System.Web.Mail
Imports System.Web.HttpContext
Imports System.Text

Partial Public Class WelriNia

#Region "Deprecated Code"
#Region "Get Stock Transaction and Area Data"

    ''' <summary>
    ''' Stores, for each product with a matching area row, a JSON object built from that one row in
    ''' the AreaDetails column. Products without a match keep whatever AreaDetails already held.
    ''' </summary>
    Friend Function getStktransAreaDetailsSQL(ByVal WHArea As String, ByVal dtProduct As DataTable, ByVal dtAreaDetails As DataTable, ByVal DBLocation As String) As DataTable

        Dim ndx As Integer
        Dim dtView As DataView

        ndx = dtProduct.Rows.Count
        dtView = dtAreaDetails.DefaultView
        ' Find searches on the view's sort column, so this Sort must be set before the loop
        ' starts.
        dtView.Sort = "Part"
        Dim indxarea As Integer
        Dim jsondata As New StringBuilder("")
        Dim sw As New Stopwatch
        sw.Start()
        For i = 0 To ndx - 1
            indxarea = dtView.Find(dtProduct.Rows(i)("Part"))
            If indxarea > -1 Then
                ' One builder is reused, so it is emptied before each product's object is built.
                jsondata.Clear()
                jsondata.Append("{")
                jsondata.Append(PBS.fnQ("Area") & ":" & PBS.fnQ(dtView(indxarea)("Area") & "") & ",")
                ' Appending "" turns DBNull into an empty string, which Val reads as 0. Val also
                ' keeps only the leading numeric part of the text, so "12abc" gives 12.
                jsondata.Append(PBS.fnQ("InStkQty") & ":" & formatN1(Val(dtView(indxarea)("Instkqty") & "")) & ",")
                jsondata.Append(PBS.fnQ("CustOrdQty") & ":" & formatN1(Val(dtView(indxarea)("CustOrdQty") & "")) & ",")
                jsondata.Append(PBS.fnQ("SuppOrdQty") & ":" & formatN1(Val(dtView(indxarea)("SuppOrdQty") & "")) & ",")
                jsondata.Append(PBS.fnQ("BkOrdQty") & ":" & formatN1(Val(dtView(indxarea)("BkOrdQty") & "")) & ",")
                jsondata.Append(PBS.fnQ("JCOrdQty") & ":" & formatN1(Val(dtView(indxarea)("JCOrdQty") & "")) & ",")
                ' Available here is in-stock minus customer orders minus JC orders; for example 10
                ' - 3 - 2 gives 5.
                jsondata.Append(PBS.fnQ("Available") & ":" & formatN1(Val(dtView(indxarea)("Instkqty") & "") - Val(dtView(indxarea)("CustOrdQty") & "") - Val(dtView(indxarea)("JCOrdQty") & "")) & ",")
                jsondata.Append(PBS.fnQ("SuppCsgnQty") & ":" & formatN1(Val(dtView(indxarea)("SuppCsgnQty") & "")) & ",")
                jsondata.Append(PBS.fnQ("MinLvlQty") & ":" & formatN1(Val(dtView(indxarea)("MinLvlQty") & "")) & ",")
                jsondata.Append(PBS.fnQ("MaxLvlQty") & ":" & formatN1(Val(dtView(indxarea)("MaxLvlQty") & "")) & ",")
                jsondata.Append(PBS.fnQ("AveSale") & ":" & formatN1(Val(dtView(indxarea)("AveSale") & "")) & ",")
                jsondata.Append(PBS.fnQ("SalQtyMtd") & ":" & formatN1(Val(dtView(indxarea)("SalQtyMtd") & "")) & ",")
                jsondata.Append(PBS.fnQ("SalQtyYtd") & ":" & formatN1(Val(dtView(indxarea)("SalQtyYtd") & "")) & ",")
                jsondata.Append(PBS.fnQ("SalQtyLY") & ":" & formatN1(Val(dtView(indxarea)("SalQtyLY") & "")) & ",")
                jsondata.Append(PBS.fnQ("UseQtyMtd") & ":" & formatN1(Val(dtView(indxarea)("UseQtyMtd") & "")) & ",")
                jsondata.Append(PBS.fnQ("UseQtyYtd") & ":" & formatN1(Val(dtView(indxarea)("UseQtyYtd") & "")) & ",")
                jsondata.Append(PBS.fnQ("UseQtyLY") & ":" & formatN1(Val(dtView(indxarea)("UseQtyLY") & "")) & ",")
                jsondata.Append(PBS.fnQ("AveSale") & ":" & formatN1(Val(dtView(indxarea)("AveSale") & "")) & ",")
                jsondata.Append(PBS.fnQ("Location") & ":" & PBS.fnQ(Trim(dtView(indxarea)("Location") & "")) & ",")
                jsondata.Append(PBS.fnQ("FPurDate") & ":" & PBS.fnQ(Trim(dtView(indxarea)("FPurDate") & "")) & ",")
                jsondata.Append(PBS.fnQ("LPurDate") & ":" & PBS.fnQ(Trim(dtView(indxarea)("LPurDate") & "")) & ",")
                jsondata.Append(PBS.fnQ("FSaleDate") & ":" & PBS.fnQ(Trim(dtView(indxarea)("FSaleDate") & "")) & ",")
                ' The last pair has no trailing comma, so the closing brace finishes a well-formed
                ' object.
                jsondata.Append(PBS.fnQ("LSaleDate") & ":" & PBS.fnQ(Trim(dtView(indxarea)("LSaleDate") & "")))
                jsondata.Append("}")
                dtProduct.Rows(i)("AreaDetails") = jsondata.ToString
            End If
        Next i
        sw.Stop()
        Return dtProduct
    End Function
#End Region

#Region "Get Product Area Details"
    ''' <summary>
    ''' Totals InStkQty over every enabled area row for the part into ConsolidatedInStkQty. It
    ''' copies the order quantities only from the row whose Area equals WHArea.
    ''' </summary>
    Friend Function getProductAreaDetailsSQL(ByVal WHArea As String, ByVal dtProduct As DataTable, ByVal dtAreaDetails As DataTable, ByVal DBLocation As String) As DataTable

        Dim ndx As Integer
        Dim indxomes As Double = 0
        Dim dvProduct As DataView
        Dim jsondata As New StringBuilder("")
        Dim sw As New Stopwatch
        Dim indxarea As Integer
        Dim j As Integer

        ndx = dtProduct.Rows.Count
        dvProduct = dtAreaDetails.DefaultView
        ' Rows with DisableArea true are hidden before Find runs, so they count neither toward the
        ' total nor as the WHArea row.
        dvProduct.RowFilter = "DisableArea = false"
        dvProduct.Sort = "Part"
        sw.Start()
        indxarea = 0
        For i = 0 To ndx - 1
            indxarea = dvProduct.Find(dtProduct.Rows(i)("Part"))
            If indxarea > -1 Then
                ' The view is sorted on Part, so rows for one part sit next to each other. The
                ' scan walks forward from the found index and stops at the first different Part.
                For j = indxarea To dvProduct.Count - 1
                    If dvProduct(j)("Part") <> dtProduct.Rows(i)("Part") Then
                        Exit For
                    End If
                    ' The total adds onto the column's current value, which counts as 0 when it is
                    ' DBNull. For example, two areas holding 4 and 6 give 10.
                    dtProduct.Rows(i)("ConsolidatedInStkQty") = Val(dtProduct.Rows(i)("ConsolidatedInStkQty") & "") + Val(dvProduct(j)("InStkQty") & "")
                    If dvProduct(j)("Area") = WHArea Then
                        dtProduct.Rows(i)("InStkQty") = Val(dvProduct(j)("InStkQty") & "")
                        dtProduct.Rows(i)("CustordQty") = Val(dvProduct(j)("CustordQty") & "")
                        dtProduct.Rows(i)("SuppordQty") = Val(dvProduct(j)("SuppordQty") & "")
                        dtProduct.Rows(i)("BkOrdQty") = Val(dvProduct(j)("BkOrdQty") & "")
                        ' Unlike the JSON routine, Available here subtracts back orders; for
                        ' example 10 - 3 - 1 gives 6.
                        dtProduct.Rows(i)("Available") = Val(dvProduct(j)("InStkQty") & "") - Val(dvProduct(j)("CustOrdQty") & "") - Val(dvProduct(j)("BkOrdQty") & "")
                    End If
                Next j
            Else
                ' A product with no enabled area row gets zero order quantities and a zero total,
                ' while its InStkQty is left as it was.
                dtProduct.Rows(i)("CustordQty") = 0
                dtProduct.Rows(i)("SuppordQty") = 0
                dtProduct.Rows(i)("BkOrdQty") = 0
                dtProduct.Rows(i)("Available") = 0
                dtProduct.Rows(i)("ConsolidatedInStkQty") = 0
            End If

        Next i
        sw.Stop()
        Return dtProduct
    End Function
#End Region

#Region "Get Product Spec"
    ''' <summary>
    ''' Copies the trimmed Specs text from a matching area row, or an empty string when there is
    ''' none.
    ''' </summary>
    Friend Function getProductSpecsSQL(ByVal WHArea As String, ByVal dtProduct As DataTable, ByVal dtAreaDetails As DataTable, ByVal DBLocation As String) As DataTable

        Dim ndx As Integer
        Dim dvProduct As DataView

        ndx = dtProduct.Rows.Count
        dvProduct = dtAreaDetails.DefaultView
        ' Only Sort is set here, so a RowFilter set earlier on this same table's DefaultView still
        ' limits what Find can match.
        dvProduct.Sort = "Part"
        Dim indxarea As Integer
        Dim jsondata As New StringBuilder("")
        Dim sw As New Stopwatch
        sw.Start()
        For i = 0 To ndx - 1
            indxarea = dvProduct.Find(dtProduct.Rows(i)("Part"))
            If indxarea > -1 Then
                dtProduct.Rows(i)("Specs") = Trim(dvProduct(indxarea)("Specs") & "")
            Else
                dtProduct.Rows(i)("Specs") = ""
            End If
        Next i
        sw.Stop()
        Return dtProduct
    End Function
#End Region
#End Region

End Class
