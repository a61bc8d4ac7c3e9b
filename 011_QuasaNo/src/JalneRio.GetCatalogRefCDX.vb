' Reads catalog and reference data from Access databases and writes it as '~|'-separated rows of
' '~_'-separated fields; the first row is a header whose first field is the total match count.
' GetCatalogRefCDX queries a catalog file over OLE DB, then for each row looks the part up in the
' RefPart table of PBSRef.Mdb through DAO to add stock, pack size, price and a picture file name.
' GetDX runs any query through DAO and returns all of its fields. Both count the matches with a
' 'Select Count (*)' built from the query's FROM clause before they read the rows. Both report a
' failure by logging it and returning '!' with the message, and Option Strict Off lets field
' values convert implicitly to strings and numbers.
Option Strict Off
Imports System.Data.OleDb
Imports System.Reflection
Imports Microsoft.Office.Interop
Imports System.Math

Partial Public Class JalneRio

#Region " - Properties from other file parts - "
#End Region

#Region "Catalog Quote code and online ordering"

    ''' <summary>
    ''' Returns a header of the total match count and 34 fixed column names, then one 35-field row
    ''' per catalog record; the query must return the columns Make, Model, Series, Year, Engine,
    ''' Item, Part, Description, PartDesc, Catalog and UID, while PartNote and Qty are used only
    ''' when present.
    ''' </summary>
    Private Function GetCatalogRefCDX(ByVal strSQL As String, ByVal DBLocation As String, ByVal db As String, ByVal CustCode As String, ByVal WHArea As String, ByVal SearchRecords As Integer, ByVal RebateYN As Boolean, ByVal PricingQty As Single) As String
        Dim p As Integer
        Dim dsMV As New System.Data.DataSet
        Dim strData As String
        Dim PartDB As Access.Dao.Database = Nothing
        Dim dt1 As DataTable
        Dim p1rs As Access.Dao.Recordset = Nothing
        Dim BaseDir As String = AppDomain.CurrentDomain.BaseDirectory

        dt1 = New DataTable
        ' A './' prefix is resolved against the base directory, an empty location means the base
        ' directory, and a trailing backslash is ensured.
        If Left(DBLocation, 2) = "./" Then
            DBLocation = BaseDir & Mid(DBLocation, 3, Len(DBLocation) - 2)
            For p = 1 To Len(DBLocation)
                If Mid(DBLocation, p, 1) = "/" Then Mid(DBLocation, p, 1) = "\"
            Next
        End If
        If DBLocation = "" Then DBLocation = BaseDir
        ' '^' and '`' are turned into '&' and '<' in the location, the file name and the SQL.
        DBLocation = DBLocation.Replace("^", "&")
        DBLocation = DBLocation.Replace("`", "<")
        If Right(DBLocation, 1) <> "\" Then DBLocation = DBLocation & "\"
        db = db.Replace("^", "&")
        db = db.Replace("`", "<")
        strSQL = strSQL.Replace("^", "&")
        strSQL = strSQL.Replace("`", "<")
        Dim timer1 As New Stopwatch
        timer1.Start()
        Try

            ' The reference database is opened non-exclusive and read-only, and setting Index to
            ' Part is what lets Seek below find a record by part.
            PartDB = DBEngine.OpenDatabase(DBLocation & "\PBSRef.Mdb", False, True, ";pwd=" & dbPwd)
            p1rs = PartDB.OpenRecordset("RefPart")
            p1rs.Index = "Part"
            Dim cmd As New OleDbCommand

            ' The catalog file is read from the Catalog subfolder of DBLocation, and
            ' dbVersion12.ini selects the provider the same way as in GetCDX.
            Dim ccStrng As String = "Provider=Microsoft.JET.OLEDB.4.0;data source=" & DBLocation & "Catalog\" & db & ";Jet OLEDB:Database Password=DB_PASSWORD_PLACEHOLDER;Mode = Read;"
            If IO.File.Exists(System.AppDomain.CurrentDomain.BaseDirectory & "dbVersion12.ini") Then
                ccStrng = "Provider=Microsoft.ACE.OLEDB.12.0;data source=" & DBLocation & "Catalog\" & db & ";Jet OLEDB:Database Password=DB_PASSWORD_PLACEHOLDER;Mode = Read;"
            End If
            Dim acn As OleDbConnection = New OleDbConnection(ccStrng)
            Dim m As Integer
            Dim n As Integer
            m = InStr(LCase(strSQL), "from ")
            n = InStr(LCase(strSQL), "order by")
            Dim totalsql As String
            Dim adp1 As OleDbDataAdapter
            ' The count query keeps the text from 'from ' up to 'order by' and drops the character
            ' just before it: for 'Select * from Cat order by Part', m is 10 and n is 19, Mid
            ' takes 8 characters, 'from Cat', and totalsql is 'Select Count (*) from Cat'. Without
            ' 'from ', m is 0, Mid throws, and the Catch returns the error.
            If n > 0 Then
                totalsql = "Select Count (*) " & Mid(strSQL, m, n - m - 1)
            Else
                totalsql = "Select Count (*) " & Mid(strSQL, m, Len(strSQL) - m + 1)
            End If

            Dim adpT As OleDbDataAdapter
            adpT = New OleDbDataAdapter(totalsql, acn)
            Dim dsT As DataSet = New DataSet
            adpT.Fill(dsT, "tbl")
            Dim ReturnTotRecNo As Integer = 0
            If dsT.Tables(0).Rows.Count > 0 Then
                ' With Option Strict Off, the count field converts to Integer implicitly.
                ReturnTotRecNo = dsT.Tables(0).Rows(0).Item(0)
            End If

            Dim sqlcmd As String
            sqlcmd = strSQL

            adp1 = New OleDbDataAdapter(sqlcmd, acn)
            adp1.Fill(dsMV, "tbl")

            adp1.Dispose()
            acn.Dispose()

            Dim colNo As Integer
            Dim RecNo As Integer
            Dim i As Integer
            Dim x As Integer
            colNo = dsMV.Tables(0).Columns.Count
            RecNo = dsMV.Tables(0).Rows.Count
            Dim tempStr() As String
            Dim OutStr() As String
            Dim thePart As String

            ' There are 35 slots, 0 to 34: slot 0 holds the count in the header and the row number
            ' in data rows, and slots 1 to 34 hold the named fields.
            ReDim tempStr(35)
            ReDim OutStr(RecNo)
            tempStr(0) = CStr(ReturnTotRecNo)
            tempStr(1) = "Make"
            tempStr(2) = "Model"
            tempStr(3) = "Series"
            tempStr(4) = "Year"
            tempStr(5) = "Engine"
            tempStr(6) = "Item"
            tempStr(7) = "Part"
            tempStr(8) = "Description"
            tempStr(9) = "PartDesc"
            tempStr(10) = "InStkQty"
            tempStr(11) = "Available"
            tempStr(12) = "Status"
            tempStr(13) = "PackSize"
            tempStr(14) = "Notes"
            tempStr(15) = "RefPrice"
            tempStr(16) = "Disc"
            tempStr(17) = "Price"
            tempStr(18) = "PictureFile"
            tempStr(19) = "UID"
            tempStr(20) = "QtyPriceLevels"
            tempStr(21) = "CustOrdQty"
            tempStr(22) = "BkOrdQty"
            tempStr(23) = "ConsolidatedInStkQty"
            tempStr(24) = "Catalog"
            tempStr(25) = "CatalogNotes"
            tempStr(26) = "PartNote"
            tempStr(27) = "AveCost"
            tempStr(28) = "Price1"
            tempStr(29) = "Price2"
            tempStr(30) = "Price3"
            tempStr(31) = "Price4"
            tempStr(32) = "Price5"
            tempStr(33) = "Price6"
            tempStr(34) = "Qty"
            OutStr(0) = String.Join("~_", tempStr)
            timer1.Stop()
            timer1.Reset()
            timer1.Start()
            For x = 0 To RecNo - 1

                ' Data rows are numbered from 0 here, while GetDX numbers them from 1.
                tempStr(0) = CStr(x)
                ' Every slot is cleared first, so a part missing from RefPart gets empty stock,
                ' price and picture fields instead of the previous row's values.
                For i = 1 To 34
                    tempStr(i) = ""
                Next
                tempStr(1) = dsMV.Tables(0).Rows(x).Item("Make") & ""
                tempStr(2) = dsMV.Tables(0).Rows(x).Item("Model") & ""
                tempStr(3) = dsMV.Tables(0).Rows(x).Item("Series") & ""
                tempStr(4) = dsMV.Tables(0).Rows(x).Item("Year") & ""
                tempStr(5) = dsMV.Tables(0).Rows(x).Item("Engine") & ""
                tempStr(6) = dsMV.Tables(0).Rows(x).Item("Item") & ""
                tempStr(7) = dsMV.Tables(0).Rows(x).Item("Part") & ""
                tempStr(8) = dsMV.Tables(0).Rows(x).Item("Description") & ""
                tempStr(9) = dsMV.Tables(0).Rows(x).Item("PartDesc") & ""
                tempStr(24) = dsMV.Tables(0).Rows(x).Item("Catalog") & ""
                tempStr(12) = ""
                If dsMV.Tables(0).Columns.Contains("PartNote") Then tempStr(26) = dsMV.Tables(0).Rows(x).Item("PartNote") & ""

                thePart = dsMV.Tables(0).Rows(x).Item("Part") & ""
                ' Seek on the Part index positions on the RefPart record with exactly this part,
                ' and NoMatch is true when there is none.
                p1rs.Seek("=", thePart)
                If Not p1rs.NoMatch Then
                    ' InStkQty fills the in-stock, available and consolidated columns alike, and a
                    ' null value becomes 0 through Val.
                    tempStr(10) = Val(p1rs.Fields("InStkQty").Value & "")
                    tempStr(11) = Val(p1rs.Fields("InStkQty").Value & "")
                    tempStr(21) = CStr(0)
                    tempStr(22) = CStr(0)
                    tempStr(23) = Val(p1rs.Fields("InStkQty").Value & "")

                    tempStr(13) = Trim(p1rs.Fields("PackSize").Value & "")
                    ' Reference price and price both come from PriceA, so a PriceA of 12.5 shows
                    ' '12.50' in both columns; when PriceA is 0 or missing, RefPrice stays empty
                    ' while Price shows '0.00'.
                    CRefPrice = Val(p1rs.Fields("PriceA").Value & "")
                    Dim MVPrice As Double = Val(p1rs.Fields("PriceA").Value & "")
                    ' CustomerDisc and QtyPriceLevels are class members that are reset to empty
                    ' for each matched part, so Disc is written as empty.
                    CustomerDisc = ""
                    QtyPriceLevels = ""

                    If CRefPrice < MVPrice Then CRefPrice = MVPrice
                    If CRefPrice > 0 Then tempStr(15) = Format(CRefPrice, "#####0.00")
                    If CustomerDisc = "0" Then CustomerDisc = ""
                    tempStr(16) = CustomerDisc
                    tempStr(17) = Format(MVPrice, "#####0.00")
                    Dim PictureFileStr As String = "" 'Check for Picture
                    PictureFileStr = AppDomain.CurrentDomain.BaseDirectory & "pics\"
                    ' A .jpg in the pics folder under the base directory wins over a .png with the
                    ' same part name, and only the file name is returned.
                    If IO.File.Exists(PictureFileStr & Trim(p1rs.Fields("Part").Value) & ".jpg") Then
                        tempStr(18) = Trim(p1rs.Fields("Part").Value) & ".jpg"
                    ElseIf IO.File.Exists(PictureFileStr & Trim(p1rs.Fields("Part").Value) & ".png") Then
                        tempStr(18) = Trim(p1rs.Fields("Part").Value) & ".png"
                    Else
                        tempStr(18) = ""
                    End If
                End If
                tempStr(19) = dsMV.Tables(0).Rows(x).Item("UID") & ""
                tempStr(20) = QtyPriceLevels
                ' Qty is optional in the query, and its slot stays empty when the column is
                ' absent.
                If dsMV.Tables(0).Columns.Contains("Qty") Then tempStr(34) = dsMV.Tables(0).Rows(x).Item("Qty") & ""
                OutStr(x + 1) = String.Join("~_", tempStr)
            Next

            strData = String.Join("~|", OutStr)
            dsMV.Clear()
            p1rs.Close()
            PartDB.Close()
            timer1.Stop()
            Return strData
        Catch ex As Exception
            ' p1rs and PartDB start as Nothing, so closeRS and closeDB receive Nothing when the
            ' failure came before they were opened.
            closeRS(p1rs)
            closeDB(PartDB)
            LogError(Me.GetType.Name & " : " & MethodBase.GetCurrentMethod().Name, ex.Message)
            Return "!" & ex.Message
        End Try
    End Function

    ''' <summary>
    ''' Runs strSQL through DAO against DBLocation plus db and returns a header of the total match
    ''' count and the field names, then rows numbered from 1 with each field's value; when the query
    ''' returns no records, the result is an empty string without even the header.
    ''' </summary>
    Friend Function GetDX(ByVal strSQL As String, ByVal DBLocation As String, ByVal db As String) As String
        Dim dataStr As String = ""
        Dim rsdd As Access.Dao.Database = Nothing
        Dim rsT As Access.Dao.Recordset = Nothing
        Dim rs As Access.Dao.Recordset = Nothing
        Try
            ' A location of '.' means the base directory, and a backslash-free name then follows
            ' the same dotted-path rule as GetCatalogListDX.
            If DBLocation = "." Then DBLocation = AppDomain.CurrentDomain.BaseDirectory
            If Left(DBLocation, 2) = "./" Then
                DBLocation = AppDomain.CurrentDomain.BaseDirectory & Mid(DBLocation, 3, Len(DBLocation) - 2)
                DBLocation = DBLocation.Replace("/", "\")
            End If
            ' Only non-empty values are rewritten here, so an empty location reaches the fixed
            ' default folder below.
            If DBLocation > "" And InStr(DBLocation, "\") = 0 Then
                If InStr(DBLocation, ".") = 0 Then DBLocation = "\" & DBLocation
                DBLocation = DBLocation.Replace(".", "\")
            End If

            If DBLocation = "" Then DBLocation = "c:\pbsvb"
            If Right(DBLocation, 1) <> "\" Then DBLocation = DBLocation & "\"
            ' Unlike GetCatalogRefCDX, only the SQL is decoded here, and the location and file
            ' name are used as given.
            strSQL = strSQL.Replace("^", "&")
            strSQL = strSQL.Replace("`", "<")

            rsdd = DBEngine.OpenDatabase(DBLocation & db, False, True, ";pwd=" & dbPwd)
            Dim m As Integer
            Dim n As Integer
            m = InStr(LCase(strSQL), "from ")
            n = InStr(LCase(strSQL), "order by")
            Dim totalsql As String
            If n > 0 Then
                totalsql = "Select Count (*) " & Mid(strSQL, m, n - m - 1)
            Else
                totalsql = "Select Count (*) " & Mid(strSQL, m, Len(strSQL) - m + 1)
            End If
            ' Both the count query and the main query pass through setDBOpenString with the
            ' location before DAO opens them.
            totalsql = setDBOpenString(totalsql, DBLocation)
            rsT = rsdd.OpenRecordset(totalsql)
            Dim ReturnTotRecNo As String = CStr(0)
            If rsT.RecordCount > 0 Then
                ReturnTotRecNo = rsT.Fields(0).Value
            End If
            rsT.Close()

            strSQL = setDBOpenString(strSQL, DBLocation)
            rs = rsdd.OpenRecordset(strSQL)
            ' DAO counts only the records visited so far, so moving to the last record makes
            ' RecordCount the full total, which sizes OutputArr below.
            If rs.RecordCount > 0 Then
                rs.MoveFirst()
                rs.MoveLast()
            End If
            Dim FieldsNo As Integer
            Dim RecNo As Integer
            FieldsNo = rs.Fields.Count
            RecNo = rs.RecordCount
            ' tempArr has one slot per field plus slot 0 for the counter, and OutputArr has one
            ' slot per record plus the header.
            Dim tempArr(FieldsNo) As String
            Dim OutputArr(RecNo) As String
            Dim i As Integer
            Dim rfld As Access.Dao.Field
            i = 0
            ' Str converts the count string implicitly to a number and adds a leading space for
            ' positive values, which Trim removes.
            tempArr(i) = Trim(Str(ReturnTotRecNo))
            For Each rfld In rs.Fields
                i = i + 1
                tempArr(i) = rfld.Name
            Next
            OutputArr(0) = String.Join("~_", tempArr)
            Dim a As Integer
            a = 0

            If rs.RecordCount > 0 Then
                rs.MoveFirst()
                While Not rs.EOF
                    a = a + 1
                    i = 0
                    tempArr(i) = Trim(Str(a))
                    For Each rfld In rs.Fields
                        i = i + 1
                        ' Appending '' turns a null field value into an empty string.
                        tempArr(i) = rfld.Value & ""
                    Next
                    OutputArr(a) = String.Join("~_", tempArr)
                    rs.MoveNext()
                End While
                dataStr = String.Join("~|", OutputArr)
            End If
            rs.Close()
            rsdd.Close()
            Return dataStr
        Catch ex As Exception
            closeRS(rsT)
            closeRS(rs)
            closeDB(rsdd)
            LogError(Me.GetType.Name & " : " & MethodBase.GetCurrentMethod().Name, ex.Message)
            Return "!" & ex.Message
        End Try
    End Function

#End Region

End Class
