' Runs a product search against the PBS.Mdb Access database through DAO and returns the matches as
' one delimited string. GetProductSearchDX works out the database folder, then counts and fetches
' up to the row limit from Product using the caller's where clause. It can add rows found through
' a ProdAlt join, and merges both sets into one DataTable sorted by part. Each row is then
' formatted with stock, consignment-area stock, price and picture columns. Fields are joined with
' "~_" and rows with "~|", the first row carrying the total match count and the column names, and
' any error comes back as text starting with "!".
Imports System.Data.SqlClient
Imports System.IO
Imports System.IO.Compression
Imports System.Data.DataSetExtensions
Imports System.Security.Cryptography
Imports Microsoft.Office.Interop.Access.Dao
Imports DAO = Microsoft.Office.Interop.Access.Dao
Partial Public Class WelriNia



    ''' <summary>
    ''' SearchRecords caps how many rows are formatted, but the header's first field reports the
    ''' full count of matches across both queries, so that count can exceed the rows returned.
    ''' </summary>
    Friend Function GetProductSearchDX(strSQL As String, SrchAltSQL As String, WHArea As String, DBLocation As String, SearchRecords As Integer) As String
        Dim DSSearch As DataSet = New DataSet
        Dim rsPBSINFO As DAO.Recordset
        Dim rsBusInfo As DAO.Recordset
        Dim rsinfo As DAO.Recordset
        Dim rsCsgn As DAO.Recordset
        Dim strAreaWH As String = ""
        Dim blnCsgn As Boolean
        Dim maxrec As Integer
        Dim db As DAO.Database = Nothing
        Dim strGetCount As String
        Dim strPicBase As String = System.AppDomain.CurrentDomain.BaseDirectory() + "pics\"
        Dim intRecPos As Integer
        Dim blnIsInstock As Boolean
        Dim sw As New Stopwatch
        Dim sw1 As New Stopwatch

        sw.Start()
        sw1.Start()

        Try
            ' A location starting with "./" is taken relative to the application folder, so
            ' "./data/shop" becomes the base directory followed by "data\shop".
            If Left(DBLocation, 2) = "./" Then
                DBLocation = System.AppDomain.CurrentDomain.BaseDirectory() + Mid(DBLocation, 3, Len(DBLocation) - 2)
                DBLocation = DBLocation.Replace("/", "\")
            End If

            ' A name with no backslash is read as a dotted path: with no dot it gains a leading
            ' "\", and every dot becomes a backslash, so "c:.pbsvb" turns into "c:\pbsvb" and
            ' "shop" into "\shop".
            If (DBLocation > "") And (InStr(DBLocation, "\") = 0) Then
                If InStr(DBLocation, ".") = 0 Then
                    DBLocation = "\" + DBLocation
                End If
                For i As Integer = 1 To Len(DBLocation)
                    If Mid(DBLocation, i, 1) = "." Then
                        Mid(DBLocation, i, 1) = "\"
                    End If
                Next
            End If
            If DBLocation = "" Then DBLocation = "c:\pbsvb"
            ' PBS.Mdb is opened non-exclusive and read-only, using the class's password in the
            ' connect string.
            db = DBEngine.OpenDatabase(DBLocation + "\PBS.Mdb", False, True, ";pwd=" + dbPwd)

            ' The where clauses arrive with "^" standing for "&" and "`" standing for "<", so both
            ' characters are restored before the clauses are spliced into SQL.
            strSQL = strSQL.Replace("^", "&")
            strSQL = strSQL.Replace("`", "<")
            SrchAltSQL = SrchAltSQL.Replace("^", "&")
            SrchAltSQL = SrchAltSQL.Replace("`", "<")
            'This returns a delimited string of all the product fields

            If Val(SearchRecords) = 0 Then
                ' A zero limit falls back to 10 rows.
                maxrec = 10
            Else
                maxrec = Val(SearchRecords)
            End If

            Dim rsSearch As Recordset

            Dim strFields As String

            strFields = ""
            ' The count query uses the same where clause without TOP, so the header gets the full
            ' number of matches even when fewer rows are fetched.
            strGetCount = "Select count(*)"
            strGetCount = strGetCount + " from Product"
            strGetCount = strGetCount + " Where " + strSQL
            rsSearch = db.OpenRecordset(strGetCount)
            Dim intProdRecs As Integer
            If rsSearch.RecordCount > 0 Then
                intProdRecs = rsSearch.Fields(0).Value ' RecordCount
            Else
                intProdRecs = 0
            End If
            rsSearch.Close()

            ' Str leaves a leading space for positive numbers, so maxrec 25 yields "Select  top
            ' 25". The field list here fixes the column order that the ProdAlt query must follow.
            strGetCount = "Select  top " + Str(maxrec)
            strFields = ""
            strFields = strFields + " product.uid,part, oem, descr, price1, grpcode, subgroup, prefsupp, location, "
            strFields = strFields + " instkqty, custordqty,bkordqty,jcordqty,suppordqty, notes,packsize, picturefile "
            strGetCount = strGetCount + strFields + " from Product  "
            strGetCount = strGetCount + "Where " + strSQL
            strGetCount = strGetCount + " Order By Part "

            rsSearch = db.OpenRecordset(strGetCount)
            Dim strtbl As String = "dsPBS"

            DSSearch = New DataSet(strtbl)

            Dim dt1 As DataTable = New DataTable("Product")


            Dim field As Field
            Dim fieldname As String
            Dim fieldtype As Integer


            ' Each recordset field becomes a DataTable column. The numeric checks are DAO type
            ' codes: 8 (date) maps to DateTime; 4 to 7 (long, currency, single, double) map to
            ' Double; 1 (boolean) maps to Boolean; every other type stays String.
            For Each field In rsSearch.Fields
                fieldtype = field.Type
                fieldname = field.Name
                Dim Column As DataColumn = New DataColumn(fieldname)
                Column.DataType = Type.GetType("System.String")
                If rsSearch.Fields(fieldname).Type = 8 Then
                    Column.DataType = Type.GetType("System.DateTime")
                ElseIf rsSearch.Fields(fieldname).Type = 4 Or rsSearch.Fields(fieldname).Type = 5 Or rsSearch.Fields(fieldname).Type = 6 Or rsSearch.Fields(fieldname).Type = 7 Then
                    Column.DataType = Type.GetType("System.Double")
                ElseIf rsSearch.Fields(fieldname).Type = 1 Then
                    Column.DataType = Type.GetType("System.Boolean")
                End If
                Column.ColumnName = fieldname
                dt1.Columns.Add(Column)
            Next
            DSSearch.Tables.Add(dt1)

            If rsSearch.RecordCount > 0 Then
                ' A DAO dynaset only counts the records it has visited, so MoveLast is needed
                ' before RecordCount holds the full total that sizes GetRows.
                rsSearch.MoveLast(0)
                rsSearch.MoveFirst()

                Dim myarray As New Object
                Dim intrecs As Integer = rsSearch.RecordCount
                Dim intfieldcnt As Integer = rsSearch.Fields.Count
                Dim i As Integer
                Dim j As Integer
                intRecPos = 0
                If intrecs > 0 Then
                    rsSearch.MoveFirst()
                    ' GetRows returns a two-dimensional array indexed by field and then by row,
                    ' which is why cells are read as myarray(j, i).
                    myarray = rsSearch.GetRows(intrecs)
                    For i = 0 To intrecs - 1
                        Dim row As DataRow = dt1.NewRow
                        For j = 0 To intfieldcnt - 1
                            row(j) = myarray(j, i)
                        Next
                        dt1.Rows.Add(row)
                    Next
                Else
                End If

            End If
            rsSearch.Close()
            sw.Stop()

            Dim intprodrecs1 As Integer = 0

            ' The alternate search runs only when a ProdAlt where clause was given. It joins
            ' Product.Part to ProdAlt.SuppProd and adds its rows to the same table.
            If Trim(SrchAltSQL) > "" Then
                strGetCount = "Select count (*)"
                strGetCount = strGetCount + " from Product inner Join ProdAlt on Product.Part = ProdAlt.SuppProd"
                strGetCount = strGetCount + " Where " + SrchAltSQL

                rsSearch = db.OpenRecordset(strGetCount)

                If rsSearch.RecordCount > 0 Then
                    intprodrecs1 = rsSearch.Fields(0).Value ' RecordCount
                Else
                    intprodrecs1 = 0
                End If
                rsSearch.Close()
                If intprodrecs1 > 0 Then
                    strGetCount = "Select  top " + Str(maxrec)
                    strFields = ""
                    ' SuppPart is aliased as oem and the other fields keep the primary query's
                    ' order, so each row copies into dt1 by column position.
                    strFields = strFields + " product.uid,part, supppart as oem, descr, price1, grpcode, subgroup, prefsupp, location, "
                    strFields = strFields + " instkqty, custordqty,bkordqty,jcordqty,suppordqty, notes,packsize, picturefile "
                    strGetCount = strGetCount + strFields + " from Product inner Join ProdAlt on Product.Part = ProdAlt.SuppProd "
                    strGetCount = strGetCount + "Where " + SrchAltSQL
                    strGetCount = strGetCount + " Order By Part,SuppPart "
                    rsSearch = db.OpenRecordset(strGetCount)

                    If rsSearch.RecordCount > 0 Then
                        rsSearch.MoveLast(0)
                        rsSearch.MoveFirst()

                        Dim myarray As New Object
                        Dim intrecs As Integer = rsSearch.RecordCount
                        Dim intfieldcnt As Integer = rsSearch.Fields.Count
                        Dim i As Integer
                        Dim j As Integer
                        intRecPos = 0
                        If intrecs > 0 Then
                            rsSearch.MoveFirst()
                            myarray = rsSearch.GetRows(intrecs)
                            For i = 0 To intrecs - 1
                                Dim row As DataRow = dt1.NewRow
                                For j = 0 To intfieldcnt - 1
                                    row(j) = myarray(j, i)
                                Next
                                dt1.Rows.Add(row)
                            Next
                        Else
                        End If

                    End If
                    rsSearch.Close()
                End If
            End If

            Dim sw2 As New Stopwatch
            sw2.Start()


            Dim myview As DataView
            ' Sorting the default view by Part interleaves the rows of both queries, so a part
            ' matched both ways can appear more than once.
            myview = DSSearch.Tables(0).DefaultView
            myview.Sort = "Part"

            Dim dtrows As DataRowView


            Dim intRecCount As Integer = myview.Count
            ' The table can hold up to twice maxrec rows, but only the first maxrec in part order
            ' are formatted.
            If intRecCount > maxrec Then intRecCount = maxrec

            rsinfo = db.OpenRecordset("Select * From Info")
            rsPBSINFO = db.OpenRecordset("Select * From PBSInfo")
            rsBusInfo = db.OpenRecordset("Select * From BusInfo")
            rsCsgn = db.OpenRecordset("ProdCsgn")
            ' ProdCsgn is opened as a table so that Seek can use its Part index, which is searched
            ' by part and warehouse together.
            rsCsgn.Index = "Part"

            strAreaWH = Trim(rsinfo.Fields("CsgnWH").Value & "")
            ' A WHArea of two or more characters overrides the warehouse from Info; a blank or
            ' one-character value keeps the Info setting.
            If Len(Trim(WHArea)) > 1 Then strAreaWH = WHArea


            blnCsgn = Trim(rsinfo.Fields("CsgnYN").Value)

            Dim ReturnString2 As String = ""
            ' Slot 0 holds the header and slots 1 to intRecCount hold the data rows.
            Dim aryrows(intRecCount) As String
            Dim arycols(15) As String
            ' arycols(0) is never reassigned in the loop, so every data row also begins with the
            ' total match count.
            arycols(0) = Trim(Str(intProdRecs + intprodrecs1))
            arycols(1) = "part"
            arycols(2) = "oem"
            arycols(3) = "descr"
            arycols(4) = "grpcode"
            arycols(5) = "prefsupp"
            arycols(6) = "location"
            arycols(7) = "instkqty"
            arycols(8) = "available"
            arycols(9) = "areainstkqty"
            arycols(10) = "areaavailable"
            arycols(11) = "price1"
            arycols(12) = "packsize"
            arycols(13) = "notes"
            arycols(14) = "picturefile"
            arycols(15) = "uid"
            aryrows(0) = String.Join("~_", arycols)
            intRecPos = 0
            If intRecCount > 0 Then
                For intRecPos = 0 To intRecCount - 1
                    blnIsInstock = True
                    If blnIsInstock Then

                        If intRecPos > aryrows.Length - 1 Then ReDim Preserve aryrows(intRecPos)
                        If intRecPos > maxrec Then Exit For
                        dtrows = myview.Item(intRecPos)

                        arycols(1) = fnPad(dtrows("Part") & "")
                        arycols(2) = fnPad(dtrows("OEM") & "")
                        arycols(3) = fnPad(dtrows("Descr") & "")
                        arycols(4) = fnPad(dtrows("GrpCode") & "")
                        arycols(5) = fnPad(dtrows("PrefSupp") & "")
                        arycols(6) = fnPad(dtrows("Location") & "")
                        arycols(7) = Format(Val(dtrows("InStkQty") & ""), "#####0")
                        ' Available is stock less CustOrdQty and JCOrdQty; for example, 20 in
                        ' stock with 5 and 3 ordered gives 12.
                        arycols(8) = Format(Val(dtrows("InStkQty") & "") - Val(dtrows("CustOrdQty") & "") - Val(dtrows("JCOrdQty") & ""), "#####0")

                        'if csgnyn is true and there is a csgnwh
                        If blnCsgn And strAreaWH > "" Then
                            ' With consignment on and an area warehouse set, area stock comes from
                            ' the ProdCsgn row for this part and warehouse, and area available
                            ' subtracts only CustOrdQty. A missing row reports 0 for both.
                            rsCsgn.Seek("=", (dtrows("Part") & ""), strAreaWH)
                            If Not rsCsgn.NoMatch Then
                                arycols(9) = Format(Val(rsCsgn.Fields("Instkqty").Value & ""), "#####0")
                                arycols(10) = Format(Val(rsCsgn.Fields("Instkqty").Value & "") - Val(rsCsgn.Fields("CustOrdQty").Value & ""), "#####0")
                            Else
                                arycols(9) = "0"
                                arycols(10) = "0"
                            End If
                        Else
                            'if not a csgnimplemntation or it is but no area has been specified
                            arycols(9) = Format(Val(dtrows("InStkQty") & ""), "#####0")
                            arycols(10) = Format(Val(dtrows("InStkQty") & "") - Val(dtrows("CustOrdQty") & "") - Val(dtrows("JCOrdQty") & ""), "#####0")

                        End If

                        ' Price is formatted to two decimals; Val turns a null or non-numeric
                        ' value into 0.
                        arycols(11) = Format(Val(dtrows("Price1") & ""), "#####0.00")
                        arycols(12) = CStr(dtrows("PackSize") & "")
                        arycols(13) = CStr(dtrows("Notes") & "")

                        ' The picture column gets "<Part>.jpg" only when that file exists in the
                        ' application's pics folder; the fetched PictureFile field is not read.
                        If File.Exists(strPicBase + Trim(dtrows("Part")) + ".jpg") Then
                            arycols(14) = Trim(dtrows("Part")) + ".jpg"
                        Else
                            arycols(14) = ""
                        End If

                        arycols(15) = Val(dtrows("UID") & "")

                        ' The view row at position n goes into slot n+1, after the header.
                        aryrows(intRecPos + 1) = String.Join("~_", arycols)
                    Else
                    End If
                Next
            Else
            End If

            sw2.Stop()

            ' With no matches, the result is just the header row.
            ReturnString2 = String.Join("~|", aryrows)
            rsinfo.Close()
            rsPBSINFO.Close()
            rsBusInfo.Close()
            rsCsgn.Close()

            db.Close()
            sw1.Stop()

            Return ReturnString2

        Catch e As System.Exception
            ' Any failure is logged with the where clause, the database is closed through closeDB,
            ' and the message is returned prefixed with "!" so callers can tell it apart from
            ' data.
            PBS.LogError(Me.GetType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name, e.Message + " " + strSQL)
            closeDB(db)
            Return "!" & e.Message

        End Try

    End Function

    ''' <summary>
    ''' Returns True only for strings of 8 to 13 characters that are all digits; "12345678" passes,
    ''' while "1234567X" and any 7-digit string fail.
    ''' </summary>
    Private Function isBarcode(ByVal s As String) As Boolean

        Dim i As Integer
        isBarcode = False
        If Len(s) >= 8 And Len(s) <= 13 Then
            isBarcode = True
            For i = 1 To Len(s)
                If Mid(s, i, 1) < "0" Or Mid(s, i, 1) > "9" Then
                    isBarcode = False
                    Exit For
                End If
            Next


        End If

    End Function


End Class
