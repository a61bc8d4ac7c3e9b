' Runs a product search against PBS.Mdb using WHERE conditions supplied by the caller, and returns
' the results as delimited text: "~_" between columns and "~|" between rows, with a header row
' first. The main query and an optional alternate query (Product joined to ProdAlt) both load into
' one DataTable. That table is then sorted by Part and capped at SearchRecords rows, or 10 when
' SearchRecords is zero. Each row is then formatted with stock, available quantity, area stock
' (from ProdCsgn when consignment is on in Info), price and picture file name. Any exception
' returns "!" followed by the message.
Option Strict Off
Imports System.IO
Imports Microsoft.Office.Interop.Access.Dao

Partial Public Class JalneRio

    ''' <summary>
    ''' strSQL and SrchAltSQL are placed verbatim after "Where" in the queries. A blank SrchAltSQL
    ''' skips the alternate search. A WHArea longer than one character replaces the consignment
    ''' warehouse set in Info.
    ''' </summary>
    Friend Function GetProductSearchDX(ByVal strSQL As String, ByVal SrchAltSQL As String, ByVal WHArea As String, ByVal DBLocation As String, ByVal SearchRecords As Integer) As String
        Dim ws As DataSet = New DataSet
        Dim rsComadant As Recordset
        Dim rsProdCsgn As Recordset
        Dim CsgnWH As String = ""
        Dim CsgnYN As Boolean
        Dim GetProductSrchDX As String
        Dim d As Integer
        Dim rs As Recordset
        Dim recvar As Integer
        Dim reccnt As Integer
        Dim reccntalt As Integer
        Dim reccnt1 As Integer
        Dim rowcnt As Integer
        Dim colcnt As Integer
        Dim altrowcnt As Integer
        Dim altcolcnt As Integer
        Dim viewcnt As Integer
        Dim rscnt As String
        Dim aOK As Boolean
        Dim rsinfo As Recordset
        Dim rspbsinfo As Recordset
        ' Picture files are looked for here, named after the trimmed part with ".jpg", e.g.
        ' pics\ABC123.jpg.
        Dim PicturePath As String = AppDomain.CurrentDomain.BaseDirectory & "pics\"
        Dim strSQL2 As String
        Dim sw As Stopwatch = New Stopwatch
        Dim sw2 As Stopwatch = New Stopwatch
        Dim MyDB As Microsoft.Office.Interop.Access.Dao.Database = Nothing
        sw.Start()
        sw2.Start()
        '===== Start Config stuff ============
        Try
            ' A "./" path is taken relative to the application folder, e.g. "./data" becomes
            ' BaseDirectory & "data".
            If Left(DBLocation, 2) = "./" Then
                DBLocation = AppDomain.CurrentDomain.BaseDirectory & Mid(DBLocation, 3, Len(DBLocation) - 2)
                DBLocation = DBLocation.Replace("/", "\")
            End If
            ' A name with no backslash has each dot turned into a backslash, e.g. "pbs.ref"
            ' becomes "pbs\ref", and a bare "pbsvb" becomes "\pbsvb".
            If DBLocation > "" And InStr(DBLocation, "\") = 0 Then
                ' if first char not "\" and DBLoc contains no "\" it should be the root folder of the server "c:\pbsvb"
                ' first check if it contains a "." (e.g. not just pbsvb, but "."
                If InStr(DBLocation, ".") = 0 Then DBLocation = "\" & DBLocation
                ' then replace the "." with a "\" (so "c:\pbsvb\"
                For d = 1 To Len(DBLocation)
                    If Mid(DBLocation, d, 1) = "." Then Mid(DBLocation, d, 1) = "\"
                Next
            End If
            If DBLocation = "" Then DBLocation = "c:\pbsvb"
            ' The database is opened shared and read-only, with the class password dbPwd.
            MyDB = DBEngine.OpenDatabase(DBLocation & "\PBS.Mdb", False, True, ";pwd=" & dbPwd)
            ' "^" and "`" are turned back into "&" and "<", so the caller can send those
            ' characters in encoded form.
            strSQL = strSQL.Replace("^", "&")
            strSQL = strSQL.Replace("`", "<")
            SrchAltSQL = SrchAltSQL.Replace("^", "&")
            SrchAltSQL = SrchAltSQL.Replace("`", "<")

            If Val(SearchRecords) = 0 Then
                reccnt1 = 10
            Else
                reccnt1 = Val(SearchRecords)
            End If

            strSQL2 = ""
            ' This count is not limited by TOP. Together with reccntalt it gives the total shown
            ' in the header, which can exceed the number of rows returned.
            rscnt = "Select count(*)"
            rscnt = rscnt & " from Product"
            rscnt = rscnt & " Where " & strSQL
            rs = MyDB.OpenRecordset(rscnt)
            If rs.RecordCount > 0 Then
                reccnt = rs.Fields(0).Value
            Else : reccnt = 0
            End If
            rs.Close()

            ' Str adds a leading space, giving e.g. "Select  top  10 product.uid,...". The main
            ' query returns at most reccnt1 rows, ordered by Part.
            rscnt = "Select  top " & Str(reccnt1)
            strSQL2 = ""

            strSQL2 = strSQL2 & " product.uid,part, oem, descr, price1, grpcode, subgroup, prefsupp, location, "
            strSQL2 = strSQL2 & " instkqty, custordqty,bkordqty,jcordqty,suppordqty, notes,packsize, picturefile "

            rscnt = rscnt & strSQL2 & " from Product  "
            rscnt = rscnt & "Where " & strSQL
            rscnt = rscnt & " Order By Part "

            rs = MyDB.OpenRecordset(rscnt)
            Dim strValue As String = "dsPBS"
            ws = New DataSet(strValue)
            Dim Datatable = New DataTable("Product")
            Dim myField As Microsoft.Office.Interop.Access.Dao.Field
            ' Each DAO field becomes a DataColumn with the same name and order. Date fields map to
            ' DateTime, Long/Currency/Single/Double fields to Double, Boolean fields to Boolean,
            ' and every other type to String.
            For Each myField In rs.Fields
                Dim intType As Integer
                With myField
                    intType = .Type
                    Dim Fieldx As String = .Name
                    Dim base = New DataColumn(Fieldx)
                    base.DataType = System.Type.GetType("System.String")
                    If rs.Fields(Fieldx).Type = Microsoft.Office.Interop.Access.Dao.DataTypeEnum.dbDate Then
                        base.DataType = System.Type.GetType("System.DateTime")
                    ElseIf rs.Fields(Fieldx).Type = Microsoft.Office.Interop.Access.Dao.DataTypeEnum.dbLong Or rs.Fields(Fieldx).Type = Microsoft.Office.Interop.Access.Dao.DataTypeEnum.dbCurrency _
                        Or rs.Fields(Fieldx).Type = Microsoft.Office.Interop.Access.Dao.DataTypeEnum.dbSingle Or rs.Fields(Fieldx).Type = Microsoft.Office.Interop.Access.Dao.DataTypeEnum.dbDouble Then
                        base.DataType = System.Type.GetType("System.Double")
                    ElseIf rs.Fields(Fieldx).Type = Microsoft.Office.Interop.Access.Dao.DataTypeEnum.dbBoolean Then
                        base.DataType = System.Type.GetType("System.Boolean")
                    End If
                    base.ColumnName = Fieldx
                    Datatable.Columns.Add(base)
                End With
            Next

            ws.Tables.Add(Datatable)
            If rs.RecordCount > 0 Then
                ' MoveLast then MoveFirst makes RecordCount the full row count, so GetRows fetches
                ' every row.
                rs.MoveLast(0)
                rs.MoveFirst()
                Dim x = New Object()
                rowcnt = rs.RecordCount
                colcnt = rs.Fields.Count
                recvar = 0
                If rowcnt > 0 Then
                    rs.MoveFirst()
                    ' GetRows returns a two-dimensional array indexed (field, row), which is why
                    ' cells are read as x(j, i).
                    x = rs.GetRows(rowcnt)
                    For i As Integer = 0 To rowcnt - 1
                        Dim Product As DataRow
                        Product = Datatable.NewRow()
                        For j As Integer = 0 To colcnt - 1
                            Product(j) = x(j, i)
                        Next
                        Datatable.Rows.Add(Product)
                    Next i
                Else
                End If
            End If
            rs.Close()
            sw.Stop()
            reccntalt = 0
            ' The alternate search matches supplier part numbers through ProdAlt.SuppProd =
            ' Product.Part. Its rows are appended to the same DataTable as the main results.
            If Trim(SrchAltSQL) > "" Then
                rscnt = "Select count (*)"
                rscnt = rscnt & " from Product inner Join ProdAlt on Product.Part = ProdAlt.SuppProd"
                rscnt = rscnt & " Where " & SrchAltSQL

                rs = MyDB.OpenRecordset(rscnt)
                If rs.RecordCount > 0 Then
                    reccntalt = rs.Fields(0).Value
                Else : reccntalt = 0
                End If
                rs.Close()

                If reccntalt > 0 Then
                    rscnt = "Select  top " & Str(reccnt1)
                    strSQL2 = ""
                    ' "supppart as oem" keeps the same seventeen columns in the same order as the
                    ' main query, so the rows fill the DataTable by position.
                    strSQL2 = strSQL2 & " product.uid,part, supppart as oem, descr, price1, grpcode, subgroup, prefsupp, location, "
                    strSQL2 = strSQL2 & " instkqty, custordqty,bkordqty,jcordqty,suppordqty, notes,packsize, picturefile "

                    rscnt = rscnt & strSQL2 & " from Product inner Join ProdAlt on Product.Part = ProdAlt.SuppProd "
                    rscnt = rscnt & "Where " & SrchAltSQL
                    rscnt = rscnt & " Order By Part,SuppPart "

                    rs = MyDB.OpenRecordset(rscnt)
                    If rs.RecordCount > 0 Then
                        rs.MoveLast(0)
                        rs.MoveFirst()
                        Dim x = New Object()
                        altrowcnt = rs.RecordCount
                        altcolcnt = rs.Fields.Count
                        recvar = 0
                        If altrowcnt > 0 Then
                            rs.MoveFirst()
                            x = rs.GetRows(altrowcnt)
                            For i As Integer = 0 To altrowcnt - 1
                                Dim Product As DataRow
                                Product = Datatable.NewRow()
                                For j As Integer = 0 To altcolcnt - 1
                                    Product(j) = x(j, i)
                                Next
                                Datatable.Rows.Add(Product)
                            Next i
                        Else
                        End If
                    End If
                    rs.Close()
                End If
            End If

            Dim MyStopwatch As New Stopwatch()
            MyStopwatch.Start()

            ' The combined rows are sorted by Part and then cut to the limit. For example, 8 main
            ' rows plus 5 alternate rows with a limit of 10 output 10 rows.
            Dim newview As DataView = ws.Tables(0).DefaultView
            newview.Sort = "Part"
            viewcnt = newview.Count
            If viewcnt > reccnt1 Then viewcnt = reccnt1
            rsinfo = MyDB.OpenRecordset("Select * From Info")
            rspbsinfo = MyDB.OpenRecordset("Select * From PBSInfo")
            rsComadant = MyDB.OpenRecordset("Select * From BusInfo")
            rsProdCsgn = MyDB.OpenRecordset("ProdCsgn")
            rsProdCsgn.Index = "Part"
            ' The consignment warehouse comes from Info unless WHArea overrides it, e.g. WHArea
            ' "MEL" replaces it, but a one-character WHArea does not.
            CsgnWH = Trim(rsinfo.Fields("CsgnWH").Value & "")
            If Len(Trim(WHArea)) > 1 Then
                CsgnWH = WHArea
            End If
            ' CsgnYN is read as trimmed text and converted to Boolean on assignment.
            CsgnYN = Trim(rsinfo.Fields("CsgnYN").Value)

            GetProductSrchDX = ""

            ' x5 has viewcnt + 1 slots: slot 0 holds the header and data row recvar goes in slot
            ' recvar + 1.
            Dim x5(viewcnt) As String
            Dim values(15) As String

            ' values(0) is set only here, so the uncapped total match count is the first column of
            ' the header and of every data row.
            values(0) = Trim(Str(reccnt + reccntalt))
            values(1) = "part"
            values(2) = "oem"
            values(3) = "descr"
            values(4) = "grpcode"
            values(5) = "prefsupp"
            values(6) = "location"
            values(7) = "instkqty"
            values(8) = "available"
            values(9) = "areainstkqty"
            values(10) = "areaavailable"
            values(11) = "price1"
            values(12) = "packsize"
            values(13) = "notes"
            values(14) = "picturefile"
            values(15) = "uid"
            x5(0) = String.Join("~_", values)
            recvar = 0
            If viewcnt > 0 Then
                For recvar = 0 To viewcnt - 1
                    aOK = True
                    If aOK = True Then
                        If recvar > x5.Length - 1 Then
                            ReDim Preserve x5(recvar)
                        End If

                        If recvar > reccnt1 Then Exit For
                        Dim dv As DataRowView = newview.Item(recvar)
                        values(1) = fnPad(dv("Part") & "")
                        values(2) = fnPad(dv("OEM") & "")
                        values(3) = fnPad(dv("Descr") & "")
                        values(4) = fnPad(dv("GrpCode") & "")
                        values(5) = fnPad(dv("PrefSupp") & "")
                        values(6) = fnPad(dv("Location") & "")
                        values(7) = Format(Val(dv("InStkQty") & ""), "#####0")
                        ' Available is stock less customer and job-card orders, e.g. InStkQty 10,
                        ' CustOrdQty 3, JCOrdQty 2 gives 5.
                        values(8) = Format((Val(dv("InStkQty") & "") - Val(dv("CustOrdQty") & "") - Val(dv("JCOrdQty") & "")), "#####0")
                        ' With consignment on, the area figures come from the ProdCsgn row for
                        ' this part and warehouse. Area available there subtracts only CustOrdQty.
                        ' With no such row, both area figures are 0.
                        If CsgnYN = True And CsgnWH > "" Then
                            rsProdCsgn.Seek("=", dv("Part") & "", CsgnWH)
                            If rsProdCsgn.NoMatch = False Then
                                values(9) = Format((Val(rsProdCsgn.Fields("Instkqty").Value & "")), "#####0")
                                values(10) = Format((Val(rsProdCsgn.Fields("Instkqty").Value & "")) - Val(rsProdCsgn.Fields("CustOrdQty").Value & ""), "#####0")
                            Else
                                values(9) = 0
                                values(10) = 0
                            End If
                        Else
                            ' Without consignment, the area columns repeat the overall stock and
                            ' available figures.
                            values(9) = Format(Val(dv("InStkQty") & ""), "#####0")
                            values(10) = Format((Val(dv("InStkQty") & "") - Val(dv("CustOrdQty") & "") - Val(dv("JCOrdQty") & "")), "#####0")
                        End If
                        values(11) = Format(Val(dv("Price1") & ""), "#####0.00")
                        values(12) = dv("PackSize") & ""
                        values(13) = dv("Notes") & ""
                        If File.Exists(PicturePath & Trim(dv("Part")) & ".jpg") Then
                            values(14) = Trim(dv("Part")) & ".jpg"
                        Else
                            values(14) = ""
                        End If

                        ' UID is passed through Val, so it is written as numeric text.
                        values(15) = Val(dv("UID") & "")
                        x5(recvar + 1) = String.Join("~_", values)
                    End If
                Next recvar
            Else
            End If

            MyStopwatch.Stop()

            GetProductSrchDX = String.Join("~|", x5)
            rsinfo.Close()
            rspbsinfo.Close()
            rsComadant.Close()
            rsProdCsgn.Close()
            MyDB.Close()
            sw2.Stop()
            GetProductSearchDX = GetProductSrchDX

        Catch ex As Exception
            ' The failing WHERE text is logged with the error. The returned message is "!" with no
            ' space before it.
            PBS.LogError(Me.GetType().Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod().Name, ex.Message & " " & strSQL)
            closeDB(MyDB)
            GetProductSearchDX = "!" & ex.Message
        End Try

    End Function

End Class
