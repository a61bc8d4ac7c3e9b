' Builds JSON-style object text for a product from its database rows: packing dimensions per
' packaging level, stock and sales figures for one warehouse area, and an array of its bin
' locations. Each method either uses a row the caller passes in or fetches one through
' sqldb.getData, doubling single quotes in the filter values it builds into the SQL. It then
' concatenates key:value pairs: text values pass through fnQ, and numeric values pass through Val
' so that blanks or nulls become 0. When no row is found, the result is an empty string rather
' than an empty object or array.
Partial Public Class WelriNia

    ''' <summary>
    ''' A caller that already holds the prodpack row can pass it as dr to skip the query. DBLocation
    ''' is not read here.
    ''' </summary>
    Friend Function createpackingDetailsSQL(part As String, DBLocation As String, Optional ByVal dr As DataRowView = Nothing) As String
        Dim Results As String = ""
        If dr Is Nothing Then
            Dim sql As String = ""
            ' Doubling quotes keeps a part such as O'Ring inside the SQL literal as O''Ring.
            sql = "Select * from prodpack where part ='" & Replace(part, "'", "''") & "'"
            Dim dtprodpack As DataTable = sqldb.getData(sql, "").Tables(0).Copy
            ' Only the first returned row is used, in the order the database returned the rows,
            ' since the view has no sort. With no match, dr stays Nothing and the method returns
            ' "".
            If dtprodpack.Rows.Count > 0 Then dr = dtprodpack.DefaultView(0)
        End If
        If dr IsNot Nothing Then
            Results += "{"
            ' Concatenating "" turns a DBNull into "", and Val then yields 0, so a missing
            ' quantity is written as 0. Val also reads only the leading number, so "12 pcs"
            ' becomes 12.
            Results += fnQL("UnitQty") + ":" + Trim(Val(dr("UnitQty") & "")) + ","
            ' Barcode and pack fields stay text and are trimmed before fnQ, unlike the numeric
            ' fields, which are written bare.
            Results += fnQL("UnitBarCode") + ":" + fnQ(Trim(dr("UnitBarCode") & "")) + ","
            Results += fnQL("UnitLength") + ":" + Trim(Val(dr("UnitLength") & "")) + ","
            Results += fnQL("UnitWidth") + ":" + Trim(Val(dr("UnitWidth") & "")) + ","
            Results += fnQL("UnitHeight") + ":" + Trim(Val(dr("UnitHeight") & "")) + ","
            Results += fnQL("UnitWeight") + ":" + Trim(Val(dr("UnitWeight") & "")) + ","
            Results += fnQL("UnitVolume") + ":" + Trim(Val(dr("UnitVolume") & "")) + ","
            Results += fnQL("UnitM2") + ":" + Trim(Val(dr("UnitM2") & "")) + ","
            Results += fnQL("UnitPack") + ":" + fnQ(Trim(dr("UnitPack") & "")) + ","

            ' The same nine fields repeat for each packaging level (Unit, Inner, Outer, Layer,
            ' Pallet). Adding a column means adding its pair to every level's block.
            Results += fnQL("InnerQty") + ":" + Trim(Val(dr("InnerQty") & "")) + ","
            Results += fnQL("InnerBarCode") + ":" + fnQ(Trim(dr("InnerBarCode") & "")) + ","
            Results += fnQL("InnerLength") + ":" + Trim(Val(dr("InnerLength") & "")) + ","
            Results += fnQL("InnerWidth") + ":" + Trim(Val(dr("InnerWidth") & "")) + ","
            Results += fnQL("InnerHeight") + ":" + Trim(Val(dr("InnerHeight") & "")) + ","
            Results += fnQL("InnerWeight") + ":" + Trim(Val(dr("InnerWeight") & "")) + ","
            Results += fnQL("InnerVolume") + ":" + Trim(Val(dr("InnerVolume") & "")) + ","
            Results += fnQL("InnerM2") + ":" + Trim(Val(dr("InnerM2") & "")) + ","
            Results += fnQL("InnerPack") + ":" + fnQ(Trim(dr("InnerPack") & "")) + ","

            Results += fnQL("OuterQty") + ":" + Trim(Val(dr("OuterQty") & "")) + ","
            Results += fnQL("OuterBarCode") + ":" + fnQ(Trim(dr("OuterBarCode") & "")) + ","
            Results += fnQL("OuterLength") + ":" + Trim(Val(dr("OuterLength") & "")) + ","
            Results += fnQL("OuterWidth") + ":" + Trim(Val(dr("OuterWidth") & "")) + ","
            Results += fnQL("OuterHeight") + ":" + Trim(Val(dr("OuterHeight") & "")) + ","
            Results += fnQL("OuterWeight") + ":" + Trim(Val(dr("OuterWeight") & "")) + ","
            Results += fnQL("OuterVolume") + ":" + Trim(Val(dr("OuterVolume") & "")) + ","
            Results += fnQL("OuterM2") + ":" + Trim(Val(dr("OuterM2") & "")) + ","
            Results += fnQL("OuterPack") + ":" + fnQ(Trim(dr("OuterPack") & "")) + ","

            Results += fnQL("LayerQty") + ":" + Trim(Val(dr("LayerQty") & "")) + ","
            Results += fnQL("LayerBarCode") + ":" + fnQ(Trim(dr("LayerBarCode") & "")) + ","
            Results += fnQL("LayerLength") + ":" + Trim(Val(dr("LayerLength") & "")) + ","
            Results += fnQL("LayerWidth") + ":" + Trim(Val(dr("LayerWidth") & "")) + ","
            Results += fnQL("LayerHeight") + ":" + Trim(Val(dr("LayerHeight") & "")) + ","
            Results += fnQL("LayerWeight") + ":" + Trim(Val(dr("LayerWeight") & "")) + ","
            Results += fnQL("LayerVolume") + ":" + Trim(Val(dr("LayerVolume") & "")) + ","
            Results += fnQL("LayerM2") + ":" + Trim(Val(dr("LayerM2") & "")) + ","
            Results += fnQL("LayerPack") + ":" + fnQ(Trim(dr("LayerPack") & "")) + ","

            Results += fnQL("PalletQty") + ":" + Trim(Val(dr("PalletQty") & "")) + ","
            Results += fnQL("PalletBarCode") + ":" + fnQ(Trim(dr("PalletBarCode") & "")) + ","
            Results += fnQL("PalletLength") + ":" + Trim(Val(dr("PalletLength") & "")) + ","
            Results += fnQL("PalletWidth") + ":" + Trim(Val(dr("PalletWidth") & "")) + ","
            Results += fnQL("PalletHeight") + ":" + Trim(Val(dr("PalletHeight") & "")) + ","
            Results += fnQL("PalletWeight") + ":" + Trim(Val(dr("PalletWeight") & "")) + ","
            Results += fnQL("PalletVolume") + ":" + Trim(Val(dr("PalletVolume") & "")) + ","
            Results += fnQL("PalletM2") + ":" + Trim(Val(dr("PalletM2") & "")) + ","
            ' The final pair has no trailing comma, so any new field added after it must put a
            ' comma before itself.
            Results += fnQL("PalletPack") + ":" + fnQ(Trim(dr("PalletPack") & ""))

            Results += "}"
        End If
        Return Results
    End Function
    ''' <summary>
    ''' An existing ProdCsgn row can be passed as drc. Otherwise dr must hold the product row,
    ''' because its Part value keys the lookup. DBLocation is not read.
    ''' </summary>
    Friend Function createAreaDetailsSQL(WHArea As String, dr As DataRowView, DBLocation As String, Optional ByVal drc As DataRowView = Nothing) As String
        Dim Results As String = ""
        ' A string compared with "" is greater whenever it is non-empty, and Nothing compares
        ' equal to "". An empty or missing area therefore returns "" without querying.
        If WHArea > "" Then
            If drc Is Nothing Then
                Dim sql As String = "Select Part,Area, InStkQty,CustOrdQty,SuppOrdQty,BkOrdQty,JCOrdQty,SuppCsgnQty,"
                sql += " MinLvlQty, MaxLvlQty, AveSale, SalQtyMtd, SalQtyYtd, UseQtyMtd, UseQtyYtd, UseQtyLY, "
                ' The query names its columns explicitly, so every field read below must appear in
                ' this list, or the row indexer will fail.
                sql += " SalQtyLY, Location, FPurDate, LPurDate, FSaleDate, LSaleDate from ProdCsgn where Part ='" & Replace(dr("Part") & "", "'", "''") & "' and Area = '" & Replace(WHArea, "'", "''") & "'"
                Dim dtprodlcn As DataTable = sqldb.getData(sql, "").Tables(0)
                If dtprodlcn.Rows.Count > 0 Then drc = dtprodlcn.DefaultView(0)
            End If
            If drc IsNot Nothing Then
                Results += "{"
                Results += fnQ("Area") + ":" + fnQ(drc("Area") & "") + ","
                ' formatN1 receives the Val result, so blank or null quantities are formatted from
                ' 0.
                Results += fnQ("InStkQty") + ":" + formatN1(Val(drc("Instkqty") & "")) + ","
                Results += fnQ("CustOrdQty") + ":" + formatN1(Val(drc("CustOrdQty") & "")) + ","
                Results += fnQ("SuppOrdQty") + ":" + formatN1(Val(drc("SuppOrdQty") & "")) + ","
                Results += fnQ("BkOrdQty") + ":" + formatN1(Val(drc("BkOrdQty") & "")) + ","
                Results += fnQ("JCOrdQty") + ":" + formatN1(Val(drc("JCOrdQty") & "")) + ","
                ' Available is stock on hand minus customer orders and job orders. For example,
                ' 100 - 30 - 5 gives 65. Supplier orders and back orders are not counted, and the
                ' result can be negative when commitments exceed stock.
                Results += fnQ("Available") + ":" + formatN1(Val(drc("Instkqty") & "") - Val(drc("CustOrdQty") & "") - Val(drc("JCOrdQty") & "")) + ","
                Results += fnQ("SuppCsgnQty") + ":" + formatN1(Val(drc("SuppCsgnQty") & "")) + ","
                Results += fnQ("MinLvlQty") + ":" + formatN1(Val(drc("MinLvlQty") & "")) + ","
                Results += fnQ("MaxLvlQty") + ":" + formatN1(Val(drc("MaxLvlQty") & "")) + ","
                Results += fnQ("AveSale") + ":" + formatN1(Val(drc("AveSale") & "")) + ","
                Results += fnQ("SalQtyMtd") + ":" + formatN1(Val(drc("SalQtyMtd") & "")) + ","
                Results += fnQ("SalQtyYtd") + ":" + formatN1(Val(drc("SalQtyYtd") & "")) + ","
                Results += fnQ("SalQtyLY") + ":" + formatN1(Val(drc("SalQtyLY") & "")) + ","
                Results += fnQ("UseQtyMtd") + ":" + formatN1(Val(drc("UseQtyMtd") & "")) + ","
                Results += fnQ("UseQtyYtd") + ":" + formatN1(Val(drc("UseQtyYtd") & "")) + ","
                Results += fnQ("UseQtyLY") + ":" + formatN1(Val(drc("UseQtyLY") & "")) + ","
                Results += fnQ("AveSale") + ":" + formatN1(Val(drc("AveSale") & "")) + ","
                ' Location and the four date fields are written as trimmed text in whatever string
                ' form the row holds, without any date formatting.
                Results += fnQ("Location") + ":" + fnQ(Trim(drc("Location") & "")) + ","
                Results += fnQ("FPurDate") + ":" + fnQ(Trim(drc("FPurDate") & "")) + ","
                Results += fnQ("LPurDate") + ":" + fnQ(Trim(drc("LPurDate") & "")) + ","
                Results += fnQ("FSaleDate") + ":" + fnQ(Trim(drc("FSaleDate") & "")) + ","
                Results += fnQ("LSaleDate") + ":" + fnQ(Trim(drc("LSaleDate") & ""))
                Results += "}"
            End If
        End If
        Results &= ""
        Return Results
    End Function
    ''' <summary>
    ''' Returns a JSON-style array of bin locations for the part, optionally limited to one
    ''' consignment area.
    ''' </summary>
    Friend Function createProdLcnDetailsSQL(Part As String, WHArea As String) As String
        ' An empty part returns at once and never issues an unfiltered query.
        If Part = "" Then Return ""
        Dim sql As String = "select * from ProdLcn where Part = '" & Replace(Part, "'", "''") & "' order By Part, Location"
        ' When an area is given, it is matched against the CsgnArea column. Both query variants
        ' sort by Part and Location.
        If WHArea > "" Then sql = "select * from ProdLcn where Part = '" & Replace(Part, "'", "''") & "' and CsgnArea = '" & Replace(WHArea, "'", "''") & "' order By Part, Location"
        Dim Results As String = ""
        Dim dt As DataTable = sqldb.getData(sql, "").Tables(0)
        If dt.Rows.Count > 0 Then
            For i = 0 To dt.Rows.Count - 1
                Dim drc As DataRow = dt.Rows(i)
                ' A comma goes before every object except the first, so three rows give
                ' {..},{..},{..}.
                If Results > "" Then Results += ","
                Results += "{"
                Results += fnQ("uid") + ":" + fnQ(drc.Item("UID") & "") + ","
                Results += fnQ("location") + ":" + fnQ(drc.Item("Location") & "") + ","
                Results += fnQ("instkqty") + ":" + formatN1(Val(drc.Item("Instkqty") & "")) + ","
                Results += fnQ("custordqty") + ":" + formatN1(Val(drc.Item("CustOrdQty") & ""))
                Results += "}"
            Next
        End If
        ' Brackets are added only when at least one row was found, so callers receive "" rather
        ' than "[]" for no locations.
        If Results > "" Then Results = "[" + Results + "]"
        Return Results

    End Function

End Class
