' Turns Access DAO recordset rows into JSON-style text for a web service. createpackingDetails
' seeks one packing record by part in a recordset the caller supplies and opens, and emits a
' single object of unit, inner, outer, layer and pallet fields. createProdLcnDetails opens, reads
' and closes its own ProdLcn query, and emits an array with one object per location row. Both
' return an empty string rather than an empty object or array when nothing matches, so callers
' must handle "" as the no-data case.
Option Strict Off
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Web
Imports System.Data.SqlClient
Imports PDFsResPDFs
Imports Microsoft.Office.Interop.Excel


Partial Public Class JalneRio
    Inherits System.Web.Services.WebService

    ''' <summary>
    ''' ByRef recordset must already have an index whose key is the part, because Seek depends on
    ''' it; the call leaves the cursor on the matched record.
    ''' </summary>
    Friend Function createpackingDetails(ByRef prodpackSet As Microsoft.Office.Interop.Access.Dao.Recordset, ByVal part As String) As String
        Dim tblStr As String = ""
        ' Seek "=" positions on a record whose index key equals part; on failure NoMatch is set
        ' and the function returns "".
        prodpackSet.Seek("=", part)
        If Not prodpackSet.NoMatch Then
            tblStr &= "{"
            ' Appending "" turns a Null field into "", and Val("") is 0, so empty numeric fields
            ' become 0. Val also reads only the leading number, e.g. "12.5kg" gives 12.5, and this
            ' number is written without quotes.
            tblStr &= fnQL("UnitQty") & ":" & Trim(Val(prodpackSet.Fields("UnitQty").Value & "")) & ","
            ' Text fields such as barcodes and pack descriptions are trimmed and passed through
            ' fnQ, while numeric fields are written bare.
            tblStr &= fnQL("UnitBarCode") & ":" & fnQ(Trim(prodpackSet.Fields("UnitBarCode").Value & "")) & ","
            tblStr &= fnQL("UnitLength") & ":" & Trim(Val(prodpackSet.Fields("UnitLength").Value & "")) & ","
            tblStr &= fnQL("UnitWidth") & ":" & Trim(Val(prodpackSet.Fields("UnitWidth").Value & "")) & ","
            tblStr &= fnQL("UnitHeight") & ":" & Trim(Val(prodpackSet.Fields("UnitHeight").Value & "")) & ","
            tblStr &= fnQL("UnitWeight") & ":" & Trim(Val(prodpackSet.Fields("UnitWeight").Value & "")) & ","
            tblStr &= fnQL("UnitVolume") & ":" & Trim(Val(prodpackSet.Fields("UnitVolume").Value & "")) & ","
            tblStr &= fnQL("UnitM2") & ":" & Trim(Val(prodpackSet.Fields("UnitM2").Value & "")) & ","
            tblStr &= fnQL("UnitPack") & ":" & fnQ(Trim(prodpackSet.Fields("UnitPack").Value & "")) & ","
            tblStr &= fnQL("InnerQty") & ":" & Trim(Val(prodpackSet.Fields("InnerQty").Value & "")) & ","
            tblStr &= fnQL("InnerBarCode") & ":" & fnQ(Trim(prodpackSet.Fields("InnerBarCode").Value & "")) & ","
            tblStr &= fnQL("InnerLength") & ":" & Trim(Val(prodpackSet.Fields("InnerLength").Value & "")) & ","
            tblStr &= fnQL("InnerWidth") & ":" & Trim(Val(prodpackSet.Fields("InnerWidth").Value & "")) & ","
            tblStr &= fnQL("InnerHeight") & ":" & Trim(Val(prodpackSet.Fields("InnerHeight").Value & "")) & ","
            tblStr &= fnQL("InnerWeight") & ":" & Trim(Val(prodpackSet.Fields("InnerWeight").Value & "")) & ","
            tblStr &= fnQL("InnerVolume") & ":" & Trim(Val(prodpackSet.Fields("InnerVolume").Value & "")) & ","
            tblStr &= fnQL("InnerM2") & ":" & Trim(Val(prodpackSet.Fields("InnerM2").Value & "")) & ","
            tblStr &= fnQL("InnerPack") & ":" & fnQ(Trim(prodpackSet.Fields("InnerPack").Value & "")) & ","
            tblStr &= fnQL("OuterQty") & ":" & Trim(Val(prodpackSet.Fields("OuterQty").Value & "")) & ","
            tblStr &= fnQL("OuterBarCode") & ":" & fnQ(Trim(prodpackSet.Fields("OuterBarCode").Value & "")) & ","
            tblStr &= fnQL("OuterLength") & ":" & Trim(Val(prodpackSet.Fields("OuterLength").Value & "")) & ","
            tblStr &= fnQL("OuterWidth") & ":" & Trim(Val(prodpackSet.Fields("OuterWidth").Value & "")) & ","
            tblStr &= fnQL("OuterHeight") & ":" & Trim(Val(prodpackSet.Fields("OuterHeight").Value & "")) & ","
            tblStr &= fnQL("OuterWeight") & ":" & Trim(Val(prodpackSet.Fields("OuterWeight").Value & "")) & ","
            tblStr &= fnQL("OuterVolume") & ":" & Trim(Val(prodpackSet.Fields("OuterVolume").Value & "")) & ","
            tblStr &= fnQL("OuterM2") & ":" & Trim(Val(prodpackSet.Fields("OuterM2").Value & "")) & ","
            tblStr &= fnQL("OuterPack") & ":" & fnQ(Trim(prodpackSet.Fields("OuterPack").Value & "")) & ","
            tblStr &= fnQL("LayerQty") & ":" & Trim(Val(prodpackSet.Fields("LayerQty").Value & "")) & ","
            tblStr &= fnQL("LayerBarCode") & ":" & fnQ(Trim(prodpackSet.Fields("LayerBarCode").Value & "")) & ","
            tblStr &= fnQL("LayerLength") & ":" & Trim(Val(prodpackSet.Fields("LayerLength").Value & "")) & ","
            tblStr &= fnQL("LayerWidth") & ":" & Trim(Val(prodpackSet.Fields("LayerWidth").Value & "")) & ","
            tblStr &= fnQL("LayerHeight") & ":" & Trim(Val(prodpackSet.Fields("LayerHeight").Value & "")) & ","
            tblStr &= fnQL("LayerWeight") & ":" & Trim(Val(prodpackSet.Fields("LayerWeight").Value & "")) & ","
            tblStr &= fnQL("LayerVolume") & ":" & Trim(Val(prodpackSet.Fields("LayerVolume").Value & "")) & ","
            tblStr &= fnQL("LayerM2") & ":" & Trim(Val(prodpackSet.Fields("LayerM2").Value & "")) & ","
            tblStr &= fnQL("LayerPack") & ":" & fnQ(Trim(prodpackSet.Fields("LayerPack").Value & "")) & ","
            tblStr &= fnQL("PalletQty") & ":" & Trim(Val(prodpackSet.Fields("PalletQty").Value & "")) & ","
            tblStr &= fnQL("PalletBarCode") & ":" & fnQ(Trim(prodpackSet.Fields("PalletBarCode").Value & "")) & ","
            tblStr &= fnQL("PalletLength") & ":" & Trim(Val(prodpackSet.Fields("PalletLength").Value & "")) & ","
            tblStr &= fnQL("PalletWidth") & ":" & Trim(Val(prodpackSet.Fields("PalletWidth").Value & "")) & ","
            tblStr &= fnQL("PalletHeight") & ":" & Trim(Val(prodpackSet.Fields("PalletHeight").Value & "")) & ","
            tblStr &= fnQL("PalletWeight") & ":" & Trim(Val(prodpackSet.Fields("PalletWeight").Value & "")) & ","
            tblStr &= fnQL("PalletVolume") & ":" & Trim(Val(prodpackSet.Fields("PalletVolume").Value & "")) & ","
            tblStr &= fnQL("PalletM2") & ":" & Trim(Val(prodpackSet.Fields("PalletM2").Value & "")) & ","
            ' The final field has no trailing comma, so the object can be closed directly.
            tblStr &= fnQL("PalletPack") & ":" & fnQ(Trim(prodpackSet.Fields("PalletPack").Value & ""))
            tblStr &= "}"
        End If
        ' Returns "" when the part was not found, not an empty object.
        Return tblStr
    End Function

    Friend Function createProdLcnDetails(ByVal Part As String, ByVal WHArea As String, ByVal pbsdb As Microsoft.Office.Interop.Access.Dao.Database) As String
        ' An empty part skips the query and returns "".
        If Part = "" Then Return ""
        ' Doubling single quotes keeps the values inside the SQL literals, e.g. O'Neil becomes
        ' O''Neil.
        Dim sqlPart As String = Replace(Part, "'", "''")
        Dim sqlArea As String = Replace(WHArea, "'", "''")
        Dim ProdLcnsql As String = "select * from ProdLcn where Part = '" & sqlPart & "' order By Part, Location"
        ' Any non-empty WHArea compares greater than "", which adds the CsgnArea filter; an empty
        ' area returns rows for every area.
        If WHArea > "" Then ProdLcnsql = "select * from ProdLcn where Part = '" & sqlPart & "' and CsgnArea = '" & sqlArea & "' order By Part, Location"
        Dim tblStr As String = ""
        Dim prodLcnSet As Microsoft.Office.Interop.Access.Dao.Recordset
        prodLcnSet = pbsdb.OpenRecordset(ProdLcnsql)
        If prodLcnSet.RecordCount > 0 Then
            ' MoveLast then MoveFirst walks to the end of the set and rewinds to the first row
            ' before the loop starts.
            prodLcnSet.MoveLast()
            prodLcnSet.MoveFirst()
            Do While Not prodLcnSet.EOF
                ' A comma goes before every object except the first, so rows join as {..},{..}.
                If tblStr > "" Then tblStr &= ","
                tblStr &= "{"
                tblStr &= fnQ("uid") & ":" & fnQ(prodLcnSet.Fields("UID").Value & "") & ","
                tblStr &= fnQ("location") & ":" & fnQ(prodLcnSet.Fields("Location").Value & "") & ","
                ' Location keys are lowercase and quoted with fnQ, unlike the packing keys, and
                ' quantities go through formatN1 after Val, which maps Null to 0.
                tblStr &= fnQ("instkqty") & ":" & formatN1(Val(prodLcnSet.Fields("Instkqty").Value & "")) & ","
                tblStr &= fnQ("custordqty") & ":" & formatN1(Val(prodLcnSet.Fields("CustOrdQty").Value & ""))
                tblStr &= "}"
                prodLcnSet.MoveNext()
            Loop
        End If
        ' The recordset is closed whether or not any rows were read.
        closeRS(prodLcnSet)
        ' Brackets are added only when at least one row was written, so no rows gives "" rather
        ' than "[]".
        If tblStr > "" Then tblStr = "[" & tblStr & "]"
        Return tblStr

    End Function


End Class
