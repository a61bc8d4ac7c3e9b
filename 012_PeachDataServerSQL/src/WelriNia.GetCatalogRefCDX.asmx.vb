' Both functions run a caller-supplied SQL query against an Access catalog database and flatten
' the result into one string, with "~_" between fields and "~|" between rows. The first row is a
' header whose first field is the total match count, taken from a Count(*) query built from the
' same FROM/WHERE text. GetCatalogRefCDX reads through OLE DB into a fixed 36-field layout and
' looks up each row's part number in the RefPart table of PBSRef.Mdb for stock, pack size, price
' and picture file. GetDX reads through DAO and emits whatever columns the query returns. On
' failure, each function logs the error and returns the message prefixed with "!".
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.ComponentModel

Imports System.IO
Imports Microsoft.Office.Interop
Imports System.Web.Mail
Imports System.Data.OleDb
Imports System.Drawing.Drawing2D
Imports System.Reflection
Imports System.Math
Imports System.Drawing.Text
Imports System.Drawing.Imaging
Imports System.IO.Compression
Imports GemBox.Spreadsheet

Partial Public Class WelriNia
    Inherits QuasaNo.JalneRio

    ''' <summary>
    ''' Returns the catalog rows of strSQL in the fixed column order given in the header below.
    ''' Stock, price and picture fields come from the RefPart lookup, not from the catalog query.
    ''' </summary>
    Private Function GetCatalogRefCDX(strSQL As String, DBLocation As String, db As String, CustCode As String, WHArea As String, SearchRecords As Integer, RebateYN As Boolean, PricingQty As Single) As String
        Dim DSsql As DataSet
        Dim result As String
        Dim tmpSQL As String
        Dim CDBLocation As String
        Dim DB1 As Microsoft.Office.Interop.Access.Dao.Database
        Dim DBREF As Microsoft.Office.Interop.Access.Dao.Database
        Dim DBART As Microsoft.Office.Interop.Access.Dao.Database
        Dim rst As Microsoft.Office.Interop.Access.Dao.Recordset
        Dim RSQty As Microsoft.Office.Interop.Access.Dao.Recordset
        Dim RSCust As Microsoft.Office.Interop.Access.Dao.Recordset
        Dim RSART As Microsoft.Office.Interop.Access.Dao.Recordset
        Dim DX As String
        Dim StartDB As String
        Dim DX1 As String
        Dim SRCH As Integer
        Dim tblFieldCount As Integer
        Dim tblRecordCount As Integer
        Dim Arr() As String
        Dim Arr1() As String
        Dim SQLOK As Boolean
        Dim SvgDBLocation As String

        Dim TotalReturnVal As Double
        Dim CurrencyRateFieldvalue As Double
        Dim CurrencyTypeFieldValue As String
        Dim SpecialPriceTypeFieldValue As String
        Dim q As Integer
        Dim p As Integer

        Dim sw As Stopwatch

        DSsql = New System.Data.DataSet()
        StartDB = System.AppDomain.CurrentDomain.BaseDirectory

        ' A relative path is resolved against the application base directory and its slashes are
        ' flipped. For example, "./data/cat" becomes base & "data\cat", then gains a trailing "\"
        ' below.
        If Left(DBLocation, 2) = "./" Then
            DBLocation = StartDB & Mid(DBLocation, 3, Len(DBLocation) - 2)
            For p = 1 To Len(DBLocation)
                If Mid(DBLocation, p, 1) = "/" Then
                    Mid(DBLocation, p, 1) = "\"
                End If
            Next
        End If
        If DBLocation = "" Then DBLocation = StartDB
        ' Restores "&" and "<", which arrive encoded as "^" and "`" in the path, the database name
        ' and the SQL.
        DBLocation = DBLocation.Replace("^", "&")
        DBLocation = DBLocation.Replace("`", "<")
        If Right(DBLocation, 1) <> "\" Then
            DBLocation = DBLocation + "\"
        End If
        db = db.Replace("^", "&")
        db = db.Replace("`", "<")
        strSQL = strSQL.Replace("^", "&")
        strSQL = strSQL.Replace("`", "<")

        sw = New Stopwatch
        sw.Start()
        Try


            ' The reference database is opened as a DAO table recordset, so Seek can use the
            ' "Part" index for each row's lookup.
            DBREF = DBEngine.OpenDatabase(DBLocation + "\PBSRef.Mdb", False, True, ";pwd=" + dbPwd)
            rst = DBREF.OpenRecordset("RefPart", , )
            rst.Index = "Part"

            Dim dbCommand As OleDb.OleDbCommand = New OleDbCommand
            ' {set connection string to link to the database}
            Dim strConnection = "Provider=Microsoft.JET.OLEDB.4.0;data source=" & DBLocation & "Catalog\" + db + ";Jet OLEDB:Database Password=YOUR_DB_PASSWORD;Mode = Read;"

            '  {create a new ado connection object}
            Dim dbConnection As OleDbConnection = New OleDbConnection(strConnection)

            Dim SearchRecordsSQL As String

            ' Builds the count query from the text starting at "from ". For "SELECT * FROM Parts
            ' ORDER BY Part", startpos is 10 and orderpos is 21, so Mid takes 21-10-1 = 10
            ' characters, "FROM Parts", dropping the space before ORDER BY. With no "from ",
            ' startpos is 0, Mid throws, and the error return is used.
            Dim startpos = InStr(LCase(strSQL), "from ")
            Dim orderpos = InStr(LCase(strSQL), "order by")
            If orderpos > 0 Then
                SearchRecordsSQL = "Select Count (*) " & Mid(strSQL, startpos, orderpos - startpos - 1)
            Else
                SearchRecordsSQL = "Select Count (*) " & Mid(strSQL, startpos, Len(strSQL) - startpos + 1)
            End If

            Dim SearchRecordsDA As System.Data.OleDb.OleDbDataAdapter = New OleDb.OleDbDataAdapter(SearchRecordsSQL, dbConnection)
            Dim SearchRecordsDS As New DataSet
            SearchRecordsDA.Fill(SearchRecordsDS, "tbl")
            Dim RecordCount As Integer
            Dim Price As Double
            ' An empty count result gives a total of 0 rather than failing on Rows(0).
            If SearchRecordsDS.Tables(0).Rows.Count > 0 Then
                RecordCount = SearchRecordsDS.Tables(0).Rows(0)(0)
            Else
                RecordCount = 0
            End If

            Dim SQL As String = strSQL
            Dim dataAdapter As OleDbDataAdapter = New OleDbDataAdapter(SQL, dbConnection)
            ' {use the adapter to fill the dataset with your sql query}
            dataAdapter.Fill(DSsql, "tbl")

            ' {free resources}
            dataAdapter.Dispose()
            dbConnection.Dispose()
            ' The OLE DB connection is already disposed. From here on only the in-memory DataSet
            ' and the DAO recordset are read.
            tblFieldCount = DSsql.Tables(0).Columns.Count
            tblRecordCount = DSsql.Tables(0).Rows.Count

            Dim j As Integer
            ' Indexes 0..35 give 36 fields per row. Index 35 is never filled, so every row ends
            ' with one empty field.
            Dim sy(35) As String
            ' Slot 0 holds the header and slots 1..tblRecordCount hold the data rows, hence the
            ' upper bound equals the row count.
            Dim sx(tblRecordCount) As String
            sy(0) = RecordCount
            sy(1) = "Make"
            sy(2) = "Model"
            sy(3) = "Series"
            sy(4) = "Year"
            sy(5) = "Engine"
            sy(6) = "Item"
            sy(7) = "Part"
            sy(8) = "Description"
            sy(9) = "PartDesc"
            sy(10) = "InStkQty"
            sy(11) = "Available"
            sy(12) = "Status"
            sy(13) = "PackSize"
            sy(14) = "Notes"
            sy(15) = "RefPrice"
            sy(16) = "Disc"
            sy(17) = "Price"
            sy(18) = "PictureFile"
            sy(19) = "UID"
            sy(20) = "QtyPriceLevels"
            sy(21) = "CustOrdQty"
            sy(22) = "BkOrdQty"
            sy(23) = "ConsolidatedInStkQty"
            sy(24) = "Catalog"
            sy(25) = "CatalogNotes"
            sy(26) = "PartNote"
            sy(27) = "AveCost"
            sy(28) = "Price1"
            sy(29) = "Price2"
            sy(30) = "Price3"
            sy(31) = "Price4"
            sy(32) = "Price5"
            sy(33) = "Price6"
            sy(34) = "Qty"
            ' Header row: the total count from the Count(*) query, then the field names in the
            ' exact positions the data rows use.
            sx(0) = String.Join("~_", sy)
            sw.Stop()
            sw.Reset()
            sw.Start()
            For j = 0 To tblRecordCount - 1
                ' Data rows number from 0 here, whereas GetDX numbers from 1. All fields are
                ' blanked so nothing carries over from the previous row when the part lookup
                ' misses.
                sy(0) = j
                For i = 1 To 34
                    sy(i) = ""
                Next i
                ' These catalog columns must exist in the query result, or indexing the row throws
                ' and the error string is returned. PartNote and Qty are the only optional ones.
                sy(1) = DSsql.Tables(0).Rows(j)("Make") & ""
                sy(2) = DSsql.Tables(0).Rows(j)("Model") & ""
                sy(3) = DSsql.Tables(0).Rows(j)("Series") & ""
                sy(4) = DSsql.Tables(0).Rows(j)("Year") & ""
                sy(5) = DSsql.Tables(0).Rows(j)("Engine") & ""
                sy(6) = DSsql.Tables(0).Rows(j)("Item") & ""
                sy(7) = DSsql.Tables(0).Rows(j)("Part") & ""
                sy(8) = DSsql.Tables(0).Rows(j)("Description") & ""
                sy(9) = DSsql.Tables(0).Rows(j)("PartDesc") & ""
                sy(24) = DSsql.Tables(0).Rows(j)("Catalog") & ""
                sy(12) = ""
                If DSsql.Tables(0).Columns.Contains("PartNote") Then
                    sy(26) = DSsql.Tables(0).Rows(j)("PartNote") & ""
                End If

                Dim tmppart As String = DSsql.Tables(0).Rows(j)("Part") & ""

                ' Exact-match seek on the Part index. When NoMatch is True, the stock, pack, price
                ' and picture fields stay empty.
                rst.Seek("=", tmppart)
                If rst.NoMatch = False Then
                    ' Val turns a null or blank field into 0 and reads only a leading number.
                    ' On-hand, available and consolidated stock all take the same InStkQty value,
                    ' while customer and back-order quantities are 0.
                    sy(10) = Val(rst.Fields("InStkQty").Value & "")
                    sy(11) = Val(rst.Fields("InStkQty").Value & "")
                    sy(21) = 0
                    sy(22) = 0
                    sy(23) = Val(rst.Fields("InStkQty").Value & "")
                    sy(13) = Trim(rst.Fields("PackSize").Value & "")
                    CRefPrice = Val(rst.Fields("PriceA").Value & "")
                    Price = Val(rst.Fields("PriceA").Value & "")
                    CustomerDisc = ""
                    QtyPriceLevels = ""
                    If CRefPrice < Price Then
                        CRefPrice = Price
                    End If
                    ' The reference price is written only when positive. A price of 12.5 formats
                    ' as "12.50".
                    If CRefPrice > 0 Then sy(15) = Format(CRefPrice, "#####0.00")

                    If CustomerDisc = "0" Then CustomerDisc = ""
                    sy(16) = CustomerDisc
                    sy(17) = Format(Price, "#####0.00")
                    Dim StartPicsPath As String = ""
                    StartPicsPath = System.AppDomain.CurrentDomain.BaseDirectory & "pics\"
                    ' Looks for a picture named after the trimmed part number in the pics folder,
                    ' trying .jpg before .png. For part "AB12 " this checks "AB12.jpg", then
                    ' "AB12.png".
                    If IO.File.Exists(StartPicsPath & Trim(rst.Fields("Part").Value) & ".jpg") Then
                        sy(18) = Trim(rst.Fields("Part").Value) + ".jpg"
                    ElseIf IO.File.Exists(StartPicsPath & Trim(rst.Fields("Part").Value) & ".png") Then
                        sy(18) = Trim(rst.Fields("Part").Value) + ".png"
                    Else
                        sy(18) = ""
                    End If
                End If
                sy(19) = DSsql.Tables(0).Rows(j)("UID") & ""
                sy(20) = QtyPriceLevels
                ' Qty is copied only when the query selects it. Otherwise field 34 stays empty.
                If DSsql.Tables(0).Columns.Contains("Qty") Then
                    sy(34) = DSsql.Tables(0).Rows(j)("Qty") & ""
                End If

                ' Offset by one because sx(0) already holds the header.
                sx(j + 1) = String.Join("~_", sy)
            Next

            ' The DAO recordset and database are closed only on this success path. The Catch block
            ' closes them on failure.
            result = String.Join("~|", sx)

            DSsql.Clear()
            rst.Close()
            DBREF.Close()
            sw.Stop()

            Return result
        Catch ex As Exception
            closeRS(rst)
            closeDB(DBREF)
            LogError(Me.GetType.Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message)
            Dim ReturnString As String = "!" + ex.Message
            Return ReturnString
        End Try
    End Function

    ''' <summary>
    ''' Runs strSQL through DAO on the database file db and returns a header of the count plus the
    ''' query's own field names, followed by one row per record. On failure it returns "!" plus the
    ''' message.
    ''' </summary>
    Friend Function GetDX(strSQL As String, DBLocation As String, db As String) As String
        Dim DB1 As Microsoft.Office.Interop.Access.Dao.Database
        Dim DB2 As Microsoft.Office.Interop.Access.Dao.Database
        Dim CountRST As Microsoft.Office.Interop.Access.Dao.Recordset
        Dim rst As Microsoft.Office.Interop.Access.Dao.Recordset
        Dim CDBLocation As String
        Dim tmpSQL As String
        Dim results As String
        Dim StartDB As String
        Dim SvgDBLocation As String
        Dim DX As String = ""
        Dim DX1 As String
        Dim SRCH As Integer
        Try
            Dim RecCount As Integer
            Dim FieldCount As Integer
            Dim recno As Integer
            Dim tfield As Microsoft.Office.Interop.Access.Dao.Field
            Dim fldnames As String
            Dim p As Integer
            Dim tbfieldCount As Integer
            Dim tbrecCount As Integer
            Dim XX() As String
            Dim XXX() As String
            Dim startpos As Integer
            Dim orderpos As Integer
            Dim countsql As String
            Dim RecordCount As String
            ' "." means the base directory, and "./x/y" becomes base & "x\y".
            If DBLocation = "." Then DBLocation = System.AppDomain.CurrentDomain.BaseDirectory
            If Left(DBLocation, 2) = "./" Then
                DBLocation = System.AppDomain.CurrentDomain.BaseDirectory + Mid(DBLocation, 3, Len(DBLocation) - 2)
                DBLocation = DBLocation.Replace("/", "\")
            End If
            ' A non-empty location with no backslash is read as dotted path segments. For example,
            ' "pbs.data" becomes "pbs\data", and "data" with no dot becomes "\data".
            If (DBLocation > "") And (InStr(DBLocation, "\") = 0) Then
                If InStr(DBLocation, ".") = 0 Then DBLocation = "\" & DBLocation
                DBLocation = DBLocation.Replace(".", "\")
            End If

            ' An empty location defaults to c:\pbsvb. A trailing backslash is then ensured so the
            ' database name can be appended directly.
            If DBLocation = "" Then DBLocation = "c:\pbsvb"
            If (Right(DBLocation, 1) <> "\") Then DBLocation = DBLocation & "\"
            strSQL = strSQL.Replace("^", "&")
            strSQL = strSQL.Replace("`", "<")

            DB1 = DBEngine.OpenDatabase(DBLocation + db, False, True, ";pwd=" + dbPwd)


            startpos = InStr(LCase(strSQL), "from ")
            orderpos = InStr(LCase(strSQL), "order by")
            If orderpos > 0 Then
                ' Same FROM/ORDER BY slicing as in GetCatalogRefCDX: the count covers the same
                ' rows without the sort clause.
                countsql = "Select Count (*) " & Mid(strSQL, startpos, orderpos - startpos - 1)
            Else
                countsql = "Select Count (*) " & Mid(strSQL, startpos, Len(strSQL) - startpos + 1)
            End If

            countsql = setDBOpenString(countsql, DBLocation)
            CountRST = DB1.OpenRecordset(countsql)
            RecordCount = 0

            ' The total stays 0 when the count query yields no record.
            If CountRST.RecordCount > 0 Then

                RecordCount = CountRST.Fields(0).Value

            End If
            CountRST.Close()

            strSQL = setDBOpenString(strSQL, DBLocation)
            rst = DB1.OpenRecordset(strSQL)
            ' A DAO recordset's RecordCount reflects only the records visited so far. Moving to
            ' the last record makes it the full total, which sizes the arrays below.
            If rst.RecordCount > 0 Then
                rst.MoveFirst()
                rst.MoveLast(0)
            End If
            Dim fc = rst.Fields.Count
            Dim rc = rst.RecordCount

            'dimension arrays here

            Dim y(fc) As String
            ' One slot per record plus slot 0 for the header. Likewise, each row holds the count
            ' or record number in slot 0 and the field values after it.
            Dim x(rc) As String

            'first the header row
            p = 0
            ' Str puts a leading space before non-negative numbers, so Trim is needed. For
            ' example, 42 becomes " 42" and then "42".
            y(p) = Trim(Str(RecordCount))
            For Each tfield In rst.Fields
                p = p + 1
                y(p) = tfield.Name
            Next tfield
            x(0) = String.Join("~_", y)

            'now the data rows
            recno = 0

            If (rst.RecordCount > 0) Then
                rst.MoveFirst()
                While Not rst.EOF
                    recno = recno + 1
                    p = 0
                    ' Records are numbered from 1 in field 0, and each field value is concatenated
                    ' with "" so a null becomes an empty string.
                    y(p) = Trim(Str(recno))
                    For Each tfield In rst.Fields
                        p = p + 1
                        y(p) = tfield.Value & ""
                    Next tfield
                    x(recno) = String.Join("~_", y)
                    rst.MoveNext()
                End While
                ' The string is joined only when there are records. With none, DX stays empty and
                ' the header row built above is not returned.
                DX = String.Join("~|", x)

            End If

            rst.Close()
            DB1.Close()

            GetDX = DX

        Catch ex As Exception
            ' The count recordset, the main recordset and the database are all passed to the close
            ' helpers before the error is logged and returned.
            closeRS(CountRST)
            closeRS(rst)
            closeDB(DB1)
            LogError(Me.GetType.Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message)
            Dim ReturnString As String = "!" + ex.Message
            Return ReturnString
        End Try

    End Function
End Class
