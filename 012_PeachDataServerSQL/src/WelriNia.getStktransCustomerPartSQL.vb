' Fills derived columns on a product DataTable from lookup tables that have already been loaded.
' Each method sorts the lookup table's DefaultView on its key column, calls DataView.Find with
' each product row's Part value, and writes the result back onto that product row. Some columns
' get a single copied value or a flag. Others get text built from all view rows that share the
' key, scanned forward from the found position until the key changes. Each method returns the same
' dtProduct it was given, which must already have the target column, and the new sort stays on the
' lookup table's shared default view after the call.
Imports System.Data.SqlClient

Partial Public Class WelriNia
    Friend Function getStktransCustomerPartSQL(WHArea As String, dtProduct As DataTable, dtCustomerPart As DataTable, DBLocation As String) As DataTable
        ' Sorting on Part lets Find search by that key. Find returns -1 when no row has the
        ' product's Part, and such product rows keep whatever CustomerPart they already held.
        Dim dv As DataView = dtCustomerPart.DefaultView
        dv.Sort = "Part"
        Dim j As Integer
        For i = 0 To dtProduct.Rows.Count - 1
            j = dv.Find(dtProduct.Rows(i)("Part"))
            If j > -1 Then
                dtProduct.Rows(i)("CustomerPart") = dv(j)("CustPart")
            End If
        Next
        Return dtProduct
    End Function
    Friend Function getStktransSupplierDetailsSQL(WHArea As String, dtProduct As DataTable, dtSupplierDetails As DataTable, DBLocation As String) As DataTable
        Dim dv As DataView = dtSupplierDetails.DefaultView
        ' The product's Part is matched against the supplier table's suppprod column. A match
        ' copies three supplier fields onto the product row, and unmatched rows are left as they
        ' were.
        dv.Sort = "suppprod"
        Dim j As Integer
        For i = 0 To dtProduct.Rows.Count - 1
            j = dv.Find(dtProduct.Rows(i)("Part"))
            If j > -1 Then
                dtProduct.Rows(i)("SupplierPart") = dv(j)("SuppPart")
                dtProduct.Rows(i)("SupplierCost") = dv(j)("SuppCost")
                dtProduct.Rows(i)("SupplierFOB") = dv(j)("SuppFOB")
            End If
        Next
        Return dtProduct
    End Function
    Friend Function getStktransSerialListSQL(WHArea As String, dtProduct As DataTable, dtSerialNumberDetails As DataTable, DBLocation As String) As DataTable
        Dim dv As DataView = dtSerialNumberDetails.DefaultView
        dv.Sort = "Part"
        Dim j As Integer
        For i = 0 To dtProduct.Rows.Count - 1
            j = dv.Find(dtProduct.Rows(i)("Part"))
            ' Unlike the other lookups, every product row is written here: the string "True" when
            ' at least one serial-number row shares its Part, otherwise "False".
            If j > -1 Then
                dtProduct.Rows(i)("SerialList") = "True"
            Else
                dtProduct.Rows(i)("SerialList") = "False"
            End If
        Next
        Return dtProduct
    End Function
    Friend Function getStktransAltPartCountSQL(WHArea As String, dtProduct As DataTable, dtAltPartCount As DataTable, DBLocation As String) As DataTable
        Dim p As Integer = 0
        Dim dv As DataView = dtAltPartCount.DefaultView
        dv.Sort = "SuppProd"
        Dim j As Integer

        Dim sw2 As New Stopwatch
        sw2.Start()
        For i = 0 To dtProduct.Rows.Count - 1
            j = dv.Find(dtProduct.Rows(i)("Part"))
            If j > -1 Then
                p = 0
                ' Rows with equal SuppProd lie next to each other in the sorted view, so counting
                ' forward from j until the key changes gives the number of alternate-part rows for
                ' this product.
                For k = j To dv.Count - 1
                    If dv(k)("SuppProd") <> dtProduct.Rows(i)("Part") Then Exit For
                    p = p + 1   'Increment count of alt parts
                Next
                ' Str puts a leading space before a non-negative number, so Trim is needed: with
                ' three matching rows Str(3) gives " 3" and the stored value is "3". Products
                ' without a match keep their old AltPartCount.
                dtProduct.Rows(i)("AltPartCount") = Trim(Str(p))

            End If
        Next
        sw2.Stop()

        Return dtProduct
    End Function
    Friend Function getStktransLocationListSQL(WHArea As String, dtProduct As DataTable, dtLocationList As DataTable, DBLocation As String) As DataTable
        Dim dv As DataView = dtLocationList.DefaultView
        dv.Sort = "Part"
        Dim j As Integer
        Dim sw4 As New Stopwatch
        sw4.Start()
        For i = 0 To dtProduct.Rows.Count - 1
            j = dv.Find(dtProduct.Rows(i)("Part"))
            If j > -1 Then
                Dim s As String = ""
                For k = j To dv.Count - 1
                    If dv(k)("Part") <> dtProduct.Rows(i)("Part") Then Exit For
                    Dim drv As DataRowView = dv(k)
                    ' Any non-empty string compares greater than "", so a comma is added only
                    ' between entries, never before the first.
                    If s > "" Then s = s & ","
                    s = s & "{"
                    ' Appending "" to each field turns a DBNull into an empty string before fnQ or
                    ' Val sees it, so a missing Instkqty becomes Val("") = 0 rather than an error.
                    s = s & fnQ("uid") & ":" & fnQ(drv("UID") & "") & ","
                    s = s & fnQ("location") & ":" & fnQ(drv("Location") & "") & ","
                    s = s & fnQ("instkqty") & ":" & formatN1(Val(drv("Instkqty") & "")) & ","
                    s = s & fnQ("custordqty") & ":" & formatN1(Val(drv("CustOrdQty") & ""))
                    s = s & "}"
                Next
                ' The objects are wrapped in brackets only when at least one was built; two
                ' location rows for a part give "[{...},{...}]".
                If s > "" Then s = "[" & s & "]"
                dtProduct.Rows(i)("LocationList") = Trim(s)

            End If
        Next
        sw4.Stop()

        Return dtProduct
    End Function
    Friend Function getStktransPackingDetailsSQL(WHArea As String, dtProduct As DataTable, dtPackingDetails As DataTable, DBLocation As String) As DataTable
        Dim s As String = ""
        Dim dv As DataView = dtPackingDetails.DefaultView
        dv.Sort = "Part"
        Dim j As Integer

        Dim sw5 As New Stopwatch
        sw5.Start()
        For i = 0 To dtProduct.Rows.Count - 1
            j = dv.Find(dtProduct.Rows(i)("Part"))
            If j > -1 Then
                ' Only the single row Find returns is used, so a part with several packing rows
                ' still gets one object.
                Dim drv As DataRowView = dv(j)
                s = "{"
                ' Each of the five levels (Unit, Inner, Outer, Layer, Pallet) repeats the same
                ' eight fields. Numeric fields go through Val and Trim and are written bare, while
                ' barcode and pack text go through fnQ. Only the final field omits the trailing
                ' comma.
                s = s & fnQL("UnitQty") & ":" & Trim(Val(drv("UnitQty") & "")) & ","
                s = s & fnQL("UnitBarCode") & ":" & fnQ(Trim(drv("UnitBarCode") & "")) & ","
                s = s & fnQL("UnitLength") & ":" & Trim(Val(drv("UnitLength") & "")) & ","
                s = s & fnQL("UnitWidth") & ":" & Trim(Val(drv("UnitWidth") & "")) & ","
                s = s & fnQL("UnitHeight") & ":" & Trim(Val(drv("UnitHeight") & "")) & ","
                s = s & fnQL("UnitWeight") & ":" & Trim(Val(drv("UnitWeight") & "")) & ","
                s = s & fnQL("UnitVolume") & ":" & Trim(Val(drv("UnitVolume") & "")) & ","
                s = s & fnQL("UnitM2") & ":" & Trim(Val(drv("UnitM2") & "")) & ","
                s = s & fnQL("UnitPack") & ":" & fnQ(Trim(drv("UnitPack") & "")) & ","
                s = s & fnQL("InnerQty") & ":" & Trim(Val(drv("InnerQty") & "")) & ","
                s = s & fnQL("InnerBarCode") & ":" & fnQ(Trim(drv("InnerBarCode") & "")) & ","
                s = s & fnQL("InnerLength") & ":" & Trim(Val(drv("InnerLength") & "")) & ","
                s = s & fnQL("InnerWidth") & ":" & Trim(Val(drv("InnerWidth") & "")) & ","
                s = s & fnQL("InnerHeight") & ":" & Trim(Val(drv("InnerHeight") & "")) & ","
                s = s & fnQL("InnerWeight") & ":" & Trim(Val(drv("InnerWeight") & "")) & ","
                s = s & fnQL("InnerVolume") & ":" & Trim(Val(drv("InnerVolume") & "")) & ","
                s = s & fnQL("InnerM2") & ":" & Trim(Val(drv("InnerM2") & "")) & ","
                s = s & fnQL("InnerPack") & ":" & fnQ(Trim(drv("InnerPack") & "")) & ","
                s = s & fnQL("OuterQty") & ":" & Trim(Val(drv("OuterQty") & "")) & ","
                s = s & fnQL("OuterBarCode") & ":" & fnQ(Trim(drv("OuterBarCode") & "")) & ","
                s = s & fnQL("OuterLength") & ":" & Trim(Val(drv("OuterLength") & "")) & ","
                s = s & fnQL("OuterWidth") & ":" & Trim(Val(drv("OuterWidth") & "")) & ","
                s = s & fnQL("OuterHeight") & ":" & Trim(Val(drv("OuterHeight") & "")) & ","
                s = s & fnQL("OuterWeight") & ":" & Trim(Val(drv("OuterWeight") & "")) & ","
                s = s & fnQL("OuterVolume") & ":" & Trim(Val(drv("OuterVolume") & "")) & ","
                s = s & fnQL("OuterM2") & ":" & Trim(Val(drv("OuterM2") & "")) & ","
                s = s & fnQL("OuterPack") & ":" & fnQ(Trim(drv("OuterPack") & "")) & ","
                s = s & fnQL("LayerQty") & ":" & Trim(Val(drv("LayerQty") & "")) & ","
                s = s & fnQL("LayerBarCode") & ":" & fnQ(Trim(drv("LayerBarCode") & "")) & ","
                s = s & fnQL("LayerLength") & ":" & Trim(Val(drv("LayerLength") & "")) & ","
                s = s & fnQL("LayerWidth") & ":" & Trim(Val(drv("LayerWidth") & "")) & ","
                s = s & fnQL("LayerHeight") & ":" & Trim(Val(drv("LayerHeight") & "")) & ","
                s = s & fnQL("LayerWeight") & ":" & Trim(Val(drv("LayerWeight") & "")) & ","
                s = s & fnQL("LayerVolume") & ":" & Trim(Val(drv("LayerVolume") & "")) & ","
                s = s & fnQL("LayerM2") & ":" & Trim(Val(drv("LayerM2") & "")) & ","
                s = s & fnQL("LayerPack") & ":" & fnQ(Trim(drv("LayerPack") & "")) & ","
                s = s & fnQL("PalletQty") & ":" & Trim(Val(drv("PalletQty") & "")) & ","
                s = s & fnQL("PalletBarCode") & ":" & fnQ(Trim(drv("PalletBarCode") & "")) & ","
                s = s & fnQL("PalletLength") & ":" & Trim(Val(drv("PalletLength") & "")) & ","
                s = s & fnQL("PalletWidth") & ":" & Trim(Val(drv("PalletWidth") & "")) & ","
                s = s & fnQL("PalletHeight") & ":" & Trim(Val(drv("PalletHeight") & "")) & ","
                s = s & fnQL("PalletWeight") & ":" & Trim(Val(drv("PalletWeight") & "")) & ","
                s = s & fnQL("PalletVolume") & ":" & Trim(Val(drv("PalletVolume") & "")) & ","
                s = s & fnQL("PalletM2") & ":" & Trim(Val(drv("PalletM2") & "")) & ","
                s = s & fnQL("PalletPack") & ":" & fnQ(Trim(drv("PalletPack") & ""))
                s = s & "}"
                ' s is reset to "{" on each match, so nothing carries over between products;
                ' unmatched products keep their old PackingDetails.
                dtProduct.Rows(i)("PackingDetails") = s
            End If
        Next
        sw5.Stop()

        Return dtProduct
    End Function
    Friend Function getStktransKitDetailsSQL(WHArea As String, dtProduct As DataTable, dtKitDetails As DataTable, DBLocation As String) As DataTable
        Dim dv As DataView = dtKitDetails.DefaultView
        dv.Sort = "KitCode"
        Dim j, k As Integer
        Dim sw3 As New Stopwatch
        sw3.Start()
        For i = 0 To dtProduct.Rows.Count - 1
            j = dv.Find(dtProduct.Rows(i)("Part"))
            If j > -1 Then
                Dim s As String = ""
                For k = j To dv.Count - 1
                    If dv(k)("KitCode") <> dtProduct.Rows(i)("Part") Then Exit For
                    If s > "" Then s = s & ","
                    ' Entries are KitPart:KitQty pairs joined by commas, so a kit with part A1 at
                    ' quantity 2 and B7 at quantity 1 yields "A1:2,B7:1".
                    s = s & dv(k)("KitPart") & ":" & dv(k)("KitQty")
                Next
                dtProduct.Rows(i)("KitParts") = s

            End If
        Next
        sw3.Stop()

        Return dtProduct
    End Function
    Friend Function getStktransAreaQtySQL(WHArea As String, dtProduct As DataTable, dtArea As DataTable, DBLocation As String) As DataTable

        Dim swA As New Stopwatch
        swA.Start()

        ' A non-empty WHArea selects a per-area breakdown taken from dtArea. An empty one builds a
        ' fixed four-row summary from columns already on the product row, and dtArea is not read.
        If WHArea > "" Then
            Dim j, k As Integer
            j = dtProduct.Rows.Count
            Dim dv As DataView = dtArea.DefaultView
            dv.Sort = "Part"
            For i = 0 To dtProduct.Rows.Count - 1
                ' s starts with "[" even when no area row matches, so an unmatched product gets
                ' "[]" written rather than being skipped.
                Dim s As String = "["
                k = dv.Find(dtProduct.Rows(i)("Part"))
                If k > -1 Then
                    ' A header row comes first, then one row per matching area, each separated by
                    ' a leading comma.
                    s = s & "['Area','In Stk','Avail']"
                    'Loop thru result and add the areas
                    For j = k To dv.Count - 1
                        If dv(j)("Part") <> dtProduct.Rows(i)("Part") Then Exit For
                        s = s & ","
                        s = s & "["
                        s = s & fnDlm(dv(j)("Area"), False) & ","
                        s = s & fnDlm(formatN1(Val(dv(j)("Instkqty") & "")), False) & ","
                        ' Available is Instkqty less CustOrdQty and JCOrdQty, with each blank
                        ' treated as 0. For example, Instkqty 10, CustOrdQty 3 and JCOrdQty 2 give
                        ' 5.
                        s = s & fnDlm(formatN1(Val(dv(j)("Instkqty") & "") - Val(dv(j)("CustOrdQty") & "") - Val(dv(j)("JCOrdQty") & "")), False)
                        s = s & "]"
                    Next
                End If
                s = s & "]"
                dtProduct.Rows(i)("AreaQty") = s
            Next
        Else
            Dim rowIndex As Integer
            For rowIndex = 0 To dtProduct.Rows.Count - 1
                Dim dr As DataRow = dtProduct.Rows(rowIndex)
                Dim s As String = "["
                s = s & "["
                s = s & "'In Stk'" & ","
                ' Each of the four quantities prefers a Product-prefixed column when dtProduct has
                ' one and otherwise falls back to the plain column name, so the same code serves
                ' tables shaped either way.
                If dtProduct.Columns.Contains("ProductInstkQty") Then
                    s = s & fnDlm(formatN1(Val(dr("ProductInstkqty") & "")), False) & ","
                Else
                    s = s & fnDlm(formatN1(Val(dr("Instkqty") & "")), False) & ","
                End If
                s = s & "]"
                s = s & ","
                s = s & "["
                s = s & "'C/Ord'" & ","
                If dtProduct.Columns.Contains("ProductCustOrdQty") Then
                    s = s & fnDlm(formatN1(Val(dr("ProductCustOrdQty") & "")), False) & ","
                Else
                    s = s & fnDlm(formatN1(Val(dr("CustOrdQty") & "")), False) & ","
                End If
                s = s & "]"
                s = s & ","

                s = s & "["
                s = s & "'BkOrd'" & ","
                If dtProduct.Columns.Contains("ProductBkOrdQty") Then
                    s = s & fnDlm(formatN1(Val(dr("ProductBkOrdQty") & "")), False) & ","
                Else
                    s = s & fnDlm(formatN1(Val(dr("BkOrdQty") & "")), False) & ","
                End If
                s = s & "]"

                s = s & ","
                s = s & "["
                s = s & "'S/Ord'" & ","
                If dtProduct.Columns.Contains("ProductSuppOrdQty") Then
                    s = s & fnDlm(formatN1(Val(dr("ProductSuppOrdQty") & "")), False) & ","
                Else
                    s = s & fnDlm(formatN1(Val(dr("SuppOrdQty") & "")), False) & ","
                End If
                s = s & "]"
                s = s & "]"
                ' Labels are fixed as In Stk, C/Ord, BkOrd and S/Ord in that order, each paired
                ' with its formatted quantity.
                dtProduct.Rows(rowIndex)("AreaQty") = s
            Next
        End If
        swA.Stop()

        Return dtProduct
    End Function

End Class
