' Prices a list of reference parts and describes table columns, all in the class's DX text format,
' where "~|" separates rows or sections, "~_" separates fields and "~~" separates items. For
' pricing, a DX part list is parsed into a table, and each row is matched to a RefPart record
' through the temporary table #tmpdb_RefPartList on the shared sqldb connection. The matched rows
' are filled with reference data and an optional customer price, then turned back into DX. The
' schema methods return column names, types and sizes in one shared layout, read from SQL Server,
' an OLE DB schema or an Access database opened with DAO. Failures are logged and reported as text
' starting with "!", or in the returned table's TableName.
Imports System.Data.OleDb
Imports System.Data.SqlClient

Imports Microsoft.Office.Interop.Access.Dao

Partial Public Class WelriNia


#Region " Stock Replenishment / Purchase Strategy "

    ''' <summary>
    ''' Calls getLockStatus in READ mode first and returns its text unchanged when it starts with
    ''' "!". Otherwise the priced table is serialised with CreateDXFromDataTable, and any exception
    ''' comes back as "!" plus its message.
    ''' </summary>
    Friend Function GetCustomerRefPricingDX(ByVal dxRefPart As String, ByVal DBLocation As String, ByVal CustCode As String) As String
        Try
            Dim dtRefList As System.Data.DataTable

            Dim DBStatus As String = getLockStatus(DBLocation, "READ", "")
            If Mid(DBStatus, 1, 1) = "!" Then Return DBStatus

            ' Callers send "&" and "<" as "^" and "`", so they are restored before the DX is
            ' parsed.
            dxRefPart = dxRefPart.Replace("^", "&") : dxRefPart = dxRefPart.Replace("`", "<") ' in case of SGBE et al - & ^ ` < > |
            dtRefList = CreateDataTableFromDX(dxRefPart)
            Dim dtRePartPricing As System.Data.DataTable = GetCustomerRefPricingDT(dtRefList, DBLocation, CustCode)
            Dim dxPO As String = CreateDXFromDataTable(dtRePartPricing, 0)

            Return dxPO

        Catch ex As Exception
            LogError(Me.GetType.Name + " : " + Reflection.MethodBase.GetCurrentMethod.Name, ex.Message)
            Return "!" + ex.Message
        End Try
    End Function


    '***********************************************************************************
    '*  GetCustomerRefPricingDT()
    '***********************************************************************************

    Friend Function GetCustomerRefPricingDT(ByVal dtRefPart As System.Data.DataTable, ByVal DBLocation As String, ByVal CustCode As String) As System.Data.DataTable
        ' Adds the output columns, matches each row to a RefPart record and fills the row in
        ' place. The same DataTable instance is returned on success and on failure; on failure the
        ' error message is in its TableName.
        Dim strSQL As String
        Dim rowIndx As Integer

        Try

            strSQL = ""
            rowIndx = 0

            If dtRefPart.Columns.Contains("UID") = False Then dtRefPart.Columns.Add("UID", Type.GetType("System.Double"))
            If dtRefPart.Columns.Contains("RefUID") = False Then dtRefPart.Columns.Add("RefUID", Type.GetType("System.Double"))
            If dtRefPart.Columns.Contains("Part") = False Then dtRefPart.Columns.Add("Part", Type.GetType("System.String"))
            If dtRefPart.Columns.Contains("PartNo") = False Then dtRefPart.Columns.Add("PartNo", Type.GetType("System.String"))
            If dtRefPart.Columns.Contains("RefPart") = False Then dtRefPart.Columns.Add("RefPart", Type.GetType("System.String"))
            If dtRefPart.Columns.Contains("Barcode") = False Then dtRefPart.Columns.Add("Barcode", Type.GetType("System.String"))
            If dtRefPart.Columns.Contains("AAPI") = False Then dtRefPart.Columns.Add("AAPI", Type.GetType("System.String"))
            If dtRefPart.Columns.Contains("Brand") = False Then dtRefPart.Columns.Add("Brand", Type.GetType("System.String"))
            If dtRefPart.Columns.Contains("GrpCode") = False Then dtRefPart.Columns.Add("GrpCode", Type.GetType("System.String"))
            If dtRefPart.Columns.Contains("SubGroup") = False Then dtRefPart.Columns.Add("SubGroup", Type.GetType("System.String"))
            If dtRefPart.Columns.Contains("PriceLvl") = False Then dtRefPart.Columns.Add("PriceLvl", Type.GetType("System.String"))
            If dtRefPart.Columns.Contains("Price1") = False Then dtRefPart.Columns.Add("Price1", Type.GetType("System.Double"))
            If dtRefPart.Columns.Contains("Price2") = False Then dtRefPart.Columns.Add("Price2", Type.GetType("System.Double"))
            If dtRefPart.Columns.Contains("Price3") = False Then dtRefPart.Columns.Add("Price3", Type.GetType("System.Double"))
            If dtRefPart.Columns.Contains("Price4") = False Then dtRefPart.Columns.Add("Price4", Type.GetType("System.Double"))
            If dtRefPart.Columns.Contains("Price5") = False Then dtRefPart.Columns.Add("Price5", Type.GetType("System.Double"))
            If dtRefPart.Columns.Contains("Price6") = False Then dtRefPart.Columns.Add("Price6", Type.GetType("System.Double"))
            If dtRefPart.Columns.Contains("CurrCost") = False Then dtRefPart.Columns.Add("CurrCost", Type.GetType("System.Double"))
            If dtRefPart.Columns.Contains("CustomerPrice") = False Then dtRefPart.Columns.Add("CustomerPrice", Type.GetType("System.Double"))
            If dtRefPart.Columns.Contains("F8Price") = False Then dtRefPart.Columns.Add("F8Price", Type.GetType("System.Double"))

            ' create a temporary list of Refparts
            If CreateTempRefPartList(dtRefPart) = False Then Throw New Exception(errorMessage)

            ' The customer price list is loaded only for a non-blank customer code, and getPrice
            ' is then called once for each matched row further down.
            Dim cp As New CustomerPricing
            cp.dbLocation = DBLocation
            cp.CustCode = CustCode
            If Trim(CustCode) > "" Then cp.loadCustPrce()

            If sqldb.open(DBLocation, "") = False Then Throw New Exception(sqldb.ErrorMessage)

            'update refpartlist with matching refpartUID
            Dim strSQL1 As String = ""
            ' Matching runs in three passes of falling priority: AAPI alone, then Part with Brand,
            ' then Barcode with Brand. Each pass only touches rows whose RefPartUID is still 0, so
            ' the first key that matches wins. A row whose AAPI and Part/Brand point at different
            ' records gets the AAPI record. The >'' tests keep blank keys from matching blank
            ' RefPart columns.
            strSQL1 = "Update #tmpdb_RefPartList set #tmpdb_RefPartList.RefPartUID=RefPart.UID"
            strSQL1 &= " from #tmpdb_RefPartList inner Join RefPart on RefPart.AAPI = #tmpdb_RefPartList.AAPI"
            strSQL1 &= " where #tmpdb_RefPartList.AAPI >'' and #tmpdb_RefPartList.RefPartUID=0"
            If sqldb.UpdateData(strSQL1) = False Then Throw New Exception(sqldb.ErrorMessage)

            strSQL1 = "Update #tmpdb_RefPartList set #tmpdb_RefPartList.RefPartUID=RefPart.UID"
            strSQL1 &= " from #tmpdb_RefPartList inner Join RefPart on ( RefPart.Part = #tmpdb_RefPartList.Part and RefPart.Brand = #tmpdb_RefPartList.Brand)"
            strSQL1 &= " where #tmpdb_RefPartList.Part >'' and #tmpdb_RefPartList.Brand >'' and #tmpdb_RefPartList.RefPartUID=0"
            If sqldb.UpdateData(strSQL1) = False Then Throw New Exception(sqldb.ErrorMessage)

            strSQL1 = "Update #tmpdb_RefPartList set #tmpdb_RefPartList.RefPartUID=RefPart.UID"
            strSQL1 &= " from #tmpdb_RefPartList inner Join RefPart on ( RefPart.BarCode = #tmpdb_RefPartList.BarCode and RefPart.Brand = #tmpdb_RefPartList.Brand)"
            strSQL1 &= " where #tmpdb_RefPartList.BarCode >'' and #tmpdb_RefPartList.Brand >'' and #tmpdb_RefPartList.RefPartUID=0"
            If sqldb.UpdateData(strSQL1) = False Then Throw New Exception(sqldb.ErrorMessage)

            'get all refparts
            Dim dtAllRefp As System.Data.DataTable
            Dim strSQL2 As String = ""
            ' The temp list's line number comes back as RefPartLne to serve as the lookup key.
            ' RefPart.Part is repeated as RefPartPart for the name check below.
            strSQL2 &= "#tmpdb_RefPartList.Lne as RefPartLne, refpart.uid, refpart.part, refpart.part as RefPartPart, refpart.pricea,refpart.priceb,refpart.pricec,refpart.priced,refpart.pricee,refpart.pricef,refpart.cost"
            strSQL2 &= ",refpart.[group],refpart.subgroup,refpart.brand,refpart.barcode,refpart.aapi"

            ' RefPartUID > 0 keeps only rows that one of the three passes matched, so unmatched
            ' input lines have no entry in dtAllRefp.
            strSQL = "Select " & strSQL2 & " from #tmpdb_RefPartList left join RefPart on #tmpdb_RefPartList.RefPartUID=RefPart.UID"
            strSQL &= " where #tmpdb_RefPartList.RefPartUID > 0"
            strSQL &= " order by #tmpdb_RefPartList.Lne"
            dtAllRefp = sqldb.getData(strSQL, "").Tables(0)

            Dim dv As DataView = dtAllRefp.DefaultView
            ' DataView.Find searches the sort key, so after this sort dv.Find(n) gives the
            ' position of the row whose RefPartLne equals n, or -1.
            dv.Sort = "RefPartLne"

            Dim rowIdx As Integer = -1
            For rowIndx = 0 To dtRefPart.Rows.Count - 1
                If Trim(dtRefPart.Rows(rowIndx).Item("Part") & "") > "" Then
                    ' The zero-based loop index is the lookup key. A row is priced only when its
                    ' temp-list line number equals its position in dtRefPart; for example the
                    ' third row, index 2, looks up RefPartLne 2.
                    rowIdx = dv.Find(rowIndx)
                    If rowIdx > -1 Then
                        ' Values are copied only when the trimmed Part equals RefPart.Part. A
                        ' match made through AAPI or Barcode to a record with a different Part
                        ' leaves the row's reference columns unfilled.
                        If Trim(dtRefPart.Rows(rowIndx).Item("Part") & "") = Trim(dv.Item(rowIdx).Item("RefPartPart") & "") Then
                                Dim F8Price As Double = 0

                                Dim drx = dtRefPart.DefaultView(rowIndx)
                                drx("RefUID") = Val(dv.Item(rowIdx).Item("UID") & "")
                                drx("RefPart") = Trim(dv.Item(rowIdx).Item("Part") & "")
                                drx("Barcode") = Trim(dv.Item(rowIdx).Item("Barcode") & "")
                                drx("AAPI") = Trim(dv.Item(rowIdx).Item("AAPI") & "")
                                drx("GrpCode") = Trim(dv.Item(rowIdx).Item("Group") & "")
                                drx("SubGroup") = Trim(dv.Item(rowIdx).Item("SubGroup") & "")
                                drx("Price1") = Val(dv.Item(rowIdx).Item("PriceA") & "")
                                drx("Price2") = Val(dv.Item(rowIdx).Item("PriceB") & "")
                                drx("Price3") = Val(dv.Item(rowIdx).Item("PriceC") & "")
                                drx("Price4") = Val(dv.Item(rowIdx).Item("PriceD") & "")
                                drx("Price5") = Val(dv.Item(rowIdx).Item("PriceE") & "")
                                drx("Price6") = Val(dv.Item(rowIdx).Item("PriceF") & "")
                                drx("CurrCost") = Val(dv.Item(rowIdx).Item("Cost") & "")
                                drx("Brand") = Trim(dv.Item(rowIdx).Item("Brand") & "")
                                drx("F8Price") = F8Price

                            ' getPrice receives the row just filled, so it sees the reference
                            ' prices and group codes copied above. A "!" result aborts the whole
                            ' call rather than skipping the row.
                            If CustCode > "" Then
                                Dim cuspce As String = Trim(cp.getPrice(dtRefPart.Rows(rowIndx)) & "")
                                If Mid(cuspce, 1, 1) = "!" Then Throw New Exception(cuspce)
                                drx("CustomerPrice") = Val(cuspce)
                            End If
                        End If
                    End If
                End If
            Next
            sqldb.close()
            Return dtRefPart


        Catch ex As Exception
            LogError(Me.GetType.Name + "  " + Reflection.MethodBase.GetCurrentMethod.Name, ex.Message)
            If sqldb.isOpen Then sqldb.close()
            ' Rows filled before the failure stay filled; the error reaches the caller only
            ' through TableName.
            dtRefPart.TableName = ex.Message
            Return dtRefPart
        End Try

    End Function


#End Region


    Friend Function insertMultiTableData(ByVal dbLocation As String, ByVal fromDB As String, ByVal toDB As String, ByVal NewTable As String) As String
        Dim sparms() As String = NewTable.Split(",")
        Dim strSQL As String = "" : Dim x As Integer = 0
        Dim filNam As String = "" : Dim newFilNam As String = "" : Dim newTab As String = ""
        Dim impFilNam As String = ""
        Dim boy() As Byte = Nothing
        Dim sPath As String = ""


        Try

            Return ""


        Catch ex As Exception
            errorMessage = "!" + ex.Message
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Accepts either a select statement or a bare table name. The table name is everything after
    ''' the first " from " in any case: for "select * from RefPart", InStr finds position 9 and Mid
    ''' takes 7 characters from position 15, giving "RefPart". Any clause after the name stays part
    ''' of it.
    ''' </summary>
    Friend Function GetFieldsSQLDX(ByVal strSQL As String, ByVal DBLocation As String, ByVal db As String) As String
        Dim lne As String = ""
        Dim x As Integer = 0
        Dim parts(3) As String
        Try
            'change to table name
            Dim xname = InStr(LCase(strSQL), " from ")
            Dim tableName As String
            If xname > 0 Then
                tableName = Trim(Mid(strSQL, xname + 6, Len(strSQL) - xname - 5))   'tablename
            Else
                tableName = strSQL
            End If

            Dim dtSchema As System.Data.DataTable
            ' Columns come from INFORMATION_SCHEMA.COLUMNS on sqldb, except in OLE DB mode, where
            ' getOLEDBSchema reads them from db at DBLocation.
            If Not PBS.isOLEDB Then
                sqldb.open(DBLocation, "")
                dtSchema = sqldb.getData("select column_name, data_type, character_maximum_length from INFORMATION_SCHEMA.COLUMNS where table_name = '" + tableName.Replace("'", "''") + "'", "").Tables(0)
                sqldb.close()
            Else
                dtSchema = getOLEDBSchema(DBLocation, db, "Columns", tableName)
            End If

            ' Each array has one slot more than the column count. Slot 0 holds the count, and
            ' slots 1 to max hold one column each in schema row order. The result is three
            ' "~_"-joined lists (names, then data types, then maximum lengths) joined by "~|". For
            ' columns id and name it starts "2~_id~_name~|2~_...".
            Dim max As Integer = dtSchema.Rows.Count
            Dim ary(max) As String
            Dim ary2(max) As String
            Dim ary3(max) As String

            ary(0) = max
            For x = 0 To dtSchema.Rows.Count - 1
                ary(x + 1) = LCase(Trim(dtSchema.Rows(x).Item("column_name") & ""))
            Next x

            ary3(0) = max
            For x = 0 To dtSchema.Rows.Count - 1
                ary3(x + 1) = LCase(Trim(dtSchema.Rows(x).Item("data_type") & ""))
            Next x

            ary2(0) = max
            For x = 0 To dtSchema.Rows.Count - 1
                ary2(x + 1) = fnVal(dtSchema.Rows(x).Item("character_maximum_length") & "")
            Next x
            parts(0) = String.Join("~_", ary)
            parts(1) = String.Join("~_", ary3)
            parts(2) = String.Join("~_", ary2)

            lne = String.Join("~|", parts)
            Return lne

        Catch ex As Exception
            If sqldb.isOpen Then sqldb.close()
            LogError(Me.GetType.Name + " : " + Reflection.MethodBase.GetCurrentMethod.Name, ex.Message)
            Dim err As String = "!" + ex.Message
            Return err
        End Try

    End Function

    ''' <summary>
    ''' Takes one or more table names separated by "~~" and opens the Access database db under
    ''' DBLocation through DAO, read-only, with the class password. For each table it returns field
    ''' names, DAO type codes and sizes in the three-list layout. Table blocks are joined with "~~"
    ''' in input order.
    ''' </summary>
    Friend Function GetTableFieldsDX(ByVal sqlCmd As String, ByVal DBLocation As String, ByVal db As String) As String
        Dim sep As String = Chr(149) : Dim dx() As String
        Dim x As Integer
        Dim fld As Field
        Dim lne As String = ""
        Dim fileList As String = ""
        sqlCmd = sqlCmd.Replace("~~", sep) : dx = sqlCmd.Split(sep)
        Dim Db1 As Database = Nothing


        Try
            ' "." means the application folder, and "./a/b" is appended to it with slashes turned
            ' into backslashes. A location without any backslash has its dots turned into
            ' backslashes and gains a leading backslash when it has no dot, so "data.co1" becomes
            ' "data\co1" and "data" becomes "\data". An empty location becomes c:\pbsvb, and a
            ' trailing backslash is always added before db.
            If DBLocation = "." Then DBLocation = System.AppDomain.CurrentDomain.BaseDirectory
            If Left(DBLocation, 2) = "./" Then
                DBLocation = System.AppDomain.CurrentDomain.BaseDirectory + Mid(DBLocation, 3, Len(DBLocation) - 2)
                DBLocation = DBLocation.Replace("/", "\")
            End If
            If DBLocation > "" And InStr(DBLocation, "\") = 0 Then
                If InStr(DBLocation, ".") = 0 Then
                    DBLocation = "\" + DBLocation
                End If
                For x = 1 To Len(DBLocation)
                    If Mid(DBLocation, x, 1) = "." Then Mid(DBLocation, x, 1) = "\"
                Next
            End If
            If DBLocation = "" Then DBLocation = "c:\pbsvb"
            If Right(DBLocation, 1) <> "\" Then DBLocation = DBLocation + "\"

            Db1 = DBEngine.OpenDatabase(DBLocation & db, False, True, ";pwd=" & dbPwd)

            Dim tblName As String = ""

            For y = 0 To dx.Length - 1
                tblName = dx(y)
                Dim xx As Integer = 0
                Dim max As Integer = Db1.TableDefs.Item(tblName).Fields.Count
                Dim ary(max) As String
                Dim ary2(max) As String
                Dim ary3(max) As String
                Dim parts(2) As String

                ' Slot 0 of the three lists holds the field count, "1" and "2" respectively. The
                ' field loop then fills slots 1 to max in TableDefs order.
                ary(xx) = Trim(Str(max))
                ary2(xx) = "1"
                ary3(xx) = "2"
                For Each fld In Db1.TableDefs.Item(tblName).Fields
                    xx = xx + 1
                    ary(xx) = Trim(fld.Name)
                    ary2(xx) = Trim(fld.Type)
                    ary3(xx) = Trim(fld.Size)
                Next
                parts(0) = String.Join("~_", ary)
                parts(1) = String.Join("~_", ary2)
                parts(2) = String.Join("~_", ary3)

                lne = String.Join("~|", parts)

                If y = 0 Then
                    fileList += lne
                Else
                    fileList += "~~" + lne
                End If
            Next
            Db1.Close()
            Return fileList

        Catch ex As Exception
            LogError(Me.GetType.Name + " : " + Reflection.MethodBase.GetCurrentMethod.Name, ex.Message)
            Dim err As String = "!" + ex.Message
            closeDB(Db1)
            Return err
        End Try

    End Function

#Region "Sql Server"
    ''' <summary>
    ''' Describes the result columns of a query on the strCon connection. FillSchema reads only the
    ''' column layout, no rows, and names the table "RefPart". The three lists keep the same layout,
    ''' but slot 0 holds "RecordCount" in the name list and 0 in the other two. Types are .NET type
    ''' names such as String or Int32, and MaxLength is -1 for columns without a length limit.
    ''' </summary>
    Friend Function GetFieldsSQLDX(ByVal strSql As String) As String
        strSql = strSql.Replace("^", "&") : strSql = strSql.Replace("`", "<") ' in case of SGBE et al - & ^ ` < > |


        Dim con As New SqlConnection(strCon)
        Dim cmd As New SqlCommand(strSql, con)
        cmd.CommandTimeout = 30
        Dim da As New SqlDataAdapter
        da.SelectCommand = cmd
        ' The connection opens before the Try, so a failure to open is thrown to the caller
        ' instead of coming back as "!" text.
        con.Open()

        Dim ds As DataSet
        Dim dt As System.Data.DataTable
        Dim lne As String


        ds = New DataSet
        dt = New System.Data.DataTable

        Try
            da.FillSchema(ds, SchemaType.Mapped, "RefPart")
            dt = ds.Tables(0)


            Dim parts1(2) As String
            Dim x As Integer
            Dim ary(dt.Columns.Count) As String
            Dim occ As Integer = dt.Columns.Count

            ary(0) = "RecordCount"
            For x = 0 To occ - 1
                ary(x + 1) = dt.Columns(x).ColumnName
            Next
            parts1(0) = String.Join("~_", ary)

            ary(0) = 0
            For x = 0 To occ - 1
                ary(x + 1) = dt.Columns(x).DataType.Name
            Next
            parts1(1) = String.Join("~_", ary)

            ary(0) = 0
            For x = 0 To occ - 1
                ary(x + 1) = dt.Columns(x).MaxLength
            Next
            parts1(2) = String.Join("~_", ary)

            lne = String.Join("~|", parts1)

            Return lne


        Catch ex As Exception
            LogError(Me.GetType.Name + " : " + Reflection.MethodBase.GetCurrentMethod.Name, ex.Message)
            Dim err As String = "!" + ex.Message
            Return err

        Finally
            con.Close()
        End Try


    End Function

#End Region

    ''' <summary>
    ''' Parses DX into a table whose columns are all strings. The first "~|" section is the header,
    ''' and each later section is one row. Within a section, field 0 is skipped and fields 1 onwards
    ''' map to the header names by position, so "x~_Part~_Qty~|1~_A1~_5" gives columns Part and Qty
    ''' and one row A1, 5. A row with fewer fields leaves its later columns DBNull.
    ''' </summary>
    Friend Function fnCreateDataTable(ByVal dx As String) As System.Data.DataTable
        Dim dt As System.Data.DataTable
        Dim dr As DataRow
        Dim rw(), lne(), hdr() As String, x, y As Integer
        Dim lineSEP As String = Chr(149)
        Dim pipeSEP As String = Chr(151)
        Dim tildaSEP As String = Chr(155)

        ' The "~~" pairs are replaced first, so in a run like "~~_" the first two tildes become
        ' the item separator and the "_" stays as text.
        dx = dx.Replace("~~", lineSEP)
        dx = dx.Replace("~_", pipeSEP)
        dx = dx.Replace("~|", tildaSEP)

        rw = dx.Split(tildaSEP)

        hdr = rw(0).Split(pipeSEP)

        dt = New System.Data.DataTable("dt")
        For y = 1 To hdr.Length - 1
            dt.Columns.Add(hdr(y), Type.GetType("System.String"))
        Next

        For x = 1 To rw.Length - 1
            lne = rw(x).Split(pipeSEP)
            dr = dt.NewRow
            For y = 1 To lne.Length - 1
                dr.Item(hdr(y)) = Trim(lne(y) & "")
            Next
            dt.Rows.Add(dr)

        Next

        Return dt
    End Function


End Class
