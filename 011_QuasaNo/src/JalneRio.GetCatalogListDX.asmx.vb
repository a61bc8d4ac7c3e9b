' Turns folder listings and query results into delimited text: "~_" separates fields, "~|"
' separates rows, and the first row is a header. GetCatalogListDX and GetPDFListDX turn a location
' string into a folder path, list the .mdb or .pdf files in it and number them. GetCDX runs a
' read-only SQL query against an Access file over OLE DB and writes the result in the same layout.
' GetPOLPartsDX gets part rows from a remote server, whose URL it builds with setProtocol, or
' locally from GetPBSDataDX, reshapes them, may add stock quantities from GetProductPADX, and
' writes them out again. Every method except setProtocol reports a failure by logging it and
' returning "!" followed by the exception message.
Imports System
Imports System.Data
Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Web
Imports System.Text
Imports System.Security.Cryptography
Imports System.Math
Imports System.IO
Imports System.IO.Compression
Imports Microsoft.Reporting.WebForms
Imports GemBoxSpreadsheet = GemBox.Spreadsheet

Partial Public Class JalneRio

    ''' <summary>
    ''' Lists the catalog databases in a folder under the header '1~_Catalog~_Lines', then one row
    ''' per .mdb file with a running number, the name before its first dot and the size in bytes;
    ''' for example Ford.mdb of 4096 bytes gives '1~_Catalog~_Lines~|1~_Ford~_4096'.
    ''' </summary>
    Private Function GetCatalogListDX(ByVal DBLocation As String) As String

        Try
            ' A './' prefix means relative to the application base directory, so './data/cat'
            ' becomes the base directory plus 'data\cat'.
            If Left(DBLocation, 2) = "./" Then
                DBLocation = System.AppDomain.CurrentDomain.BaseDirectory() + Mid(DBLocation, 3, Len(DBLocation) - 2)
                DBLocation = DBLocation.Replace("/", "\")
            End If
            If DBLocation = "" Then
                DBLocation = System.AppDomain.CurrentDomain.BaseDirectory
            End If

            ' A value with no backslash is read as a dotted path: 'Cat' becomes '\Cat' and
            ' 'data.cat' becomes 'data\cat', and then a trailing backslash is added below.
            If InStr(DBLocation, "\") = 0 Then
                Dim BinLocation As Integer = InStr(DBLocation, ".")
                If BinLocation = 0 Then
                    DBLocation = "\" + DBLocation
                End If
                DBLocation = DBLocation.Replace(".", "\")
            End If
            If Right(DBLocation, 1) <> "\" Then
                DBLocation = DBLocation + "\"
            End If

            Dim strFileName As String = ""
            Dim dirInfo As New System.IO.DirectoryInfo(DBLocation)

            Dim arrFiles As System.IO.FileInfo() = dirInfo.GetFiles("*.mdb")
            Dim strFiles As String = ""
            Dim intpos As Integer
            Dim lngSize As Integer
            Dim strCatalogDBName As String
            Dim ctr As Integer = 0
            ' The first header field is the constant 1, not a file count, unlike GetCDX, where
            ' that field holds the row count.
            strFiles = "1" & "~_" & "Catalog" & "~_" & "Lines"
            For Each objFile As System.IO.FileInfo In arrFiles
                strCatalogDBName = objFile.Name
                ' icat.mdb is matched case-insensitively and skipped, so it never appears in the
                ' list and does not advance the counter.
                If LCase(strCatalogDBName) = "icat.mdb" Then
                Else
                    intpos = InStr(strCatalogDBName, ".")
                    ' strFiles already holds the header, so this test always passes and every file
                    ' row is preceded by the row separator.
                    If strFiles > "" Then strFiles = strFiles & "~|"
                    strCatalogDBName = strCatalogDBName.Replace(ControlChars.NullChar, " ")
                    ctr = ctr + 1
                    ' Taking Mid up to intpos - 1 keeps the text before the first dot, so
                    ' 'a.b.mdb' is listed as 'a'; the counter numbers only listed files, starting
                    ' at 1.
                    strFiles = strFiles & Trim(Str(ctr)) & "~_" & Mid(strCatalogDBName, 1, intpos - 1) & "~_" & objFile.Length
                End If
            Next
            Return strFiles

        Catch ex As Exception
            PBS.LogError(Me.GetType().Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message)
            Return "!" & ex.Message
        End Try


    End Function
    ''' <summary>
    ''' Lists the PDF files of a folder with the same path rules and row layout as GetCatalogListDX,
    ''' under the header '1~_pdfname~_size', and skips no file.
    ''' </summary>
    Private Function GetPDFListDX(ByVal DBLocation As String) As String

        Try
            If Left(DBLocation, 2) = "./" Then
                DBLocation = System.AppDomain.CurrentDomain.BaseDirectory() + Mid(DBLocation, 3, Len(DBLocation) - 2)
                DBLocation = DBLocation.Replace("/", "\")
            End If
            If DBLocation = "" Then
                DBLocation = System.AppDomain.CurrentDomain.BaseDirectory
            End If

            If InStr(DBLocation, "\") = 0 Then
                Dim BinLocation As Integer = InStr(DBLocation, ".")
                If BinLocation = 0 Then
                    DBLocation = "\" + DBLocation
                End If
                DBLocation = DBLocation.Replace(".", "\")
            End If
            If Right(DBLocation, 1) <> "\" Then
                DBLocation = DBLocation + "\"
            End If

            Dim strFileName As String = ""
            Dim dirInfo As New System.IO.DirectoryInfo(DBLocation)

            Dim arrFiles As System.IO.FileInfo() = dirInfo.GetFiles("*.pdf")
            Dim strFiles As String = ""
            Dim intpos As Integer
            Dim lngSize As Integer
            Dim strPDFName As String
            Dim ctr As Integer = 0
            strFiles = "1" & "~_" & "pdfname" & "~_" & "size"
            For Each objFile As System.IO.FileInfo In arrFiles
                strPDFName = objFile.Name

                intpos = InStr(strPDFName, ".")
                If strFiles > "" Then strFiles = strFiles & "~|"
                strPDFName = strPDFName.Replace(ControlChars.NullChar, " ")
                ctr = ctr + 1
                ' A name with several dots, such as 'a.b.pdf', is cut at the first one and listed
                ' as 'a'.
                strFiles = strFiles & Trim(Str(ctr)) & "~_" & Mid(strPDFName, 1, intpos - 1) & "~_" & objFile.Length

            Next
            Return strFiles

        Catch ex As Exception
            PBS.LogError(Me.GetType().Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message)
            Return "!" & ex.Message
        End Try


    End Function
    ''' <summary>
    ''' Runs strSQL against the Access file db in DBLocation and returns a header row of the row
    ''' count and the column names, then one row per record; Cols(0) is never overwritten, so every
    ''' data row also starts with the row count, and two columns A,B with two records give
    ''' '2~_A~_B~|2~_x~_y~|2~_p~_q'.
    ''' </summary>
    Friend Function GetCDX(ByVal strSQL As String, ByVal DBLocation As String, ByVal db As String) As String

        Dim objDataSet As New System.Data.DataSet()
        Dim Result As String

        Dim strFullLocation As String
        Dim strPath = System.AppDomain.CurrentDomain.BaseDirectory

        Try

            Dim objBinCMD As New OleDbCommand
            Dim BinLocation As Integer
            If Left(DBLocation, 2) = "./" Then
                DBLocation = strPath + Mid(DBLocation, 3, Len(DBLocation) - 2)
                ' Mid used as a statement rewrites the string in place, turning each '/' into '\'
                ' one character at a time.
                For BinLocation = 1 To Len(DBLocation)
                    If Mid(DBLocation, BinLocation, 1) = "/" Then Mid(DBLocation, BinLocation, 1) = "\"
                Next
            End If
            If DBLocation = "" Then
                DBLocation = strPath
            End If

            ' '^' and '`' are turned into '&' and '<' in the location, the file name and the SQL;
            ' because '^' is replaced first, '^gt;' in the SQL becomes '&gt;' and then '>' in the
            ' step after.
            DBLocation = DBLocation.Replace("^", "&")
            DBLocation = DBLocation.Replace("`", "<")
            db = db.Replace("^", "&")
            db = db.Replace("`", "<")
            strSQL = strSQL.Replace("^", "&")
            strSQL = strSQL.Replace("`", "<")
            strSQL = strSQL.Replace("&gt;", ">")

            ' When the base directory contains 'v12beta' or 'v12test', the user databases are read
            ' from the matching 'v12' folder instead of the passed location, and the path is
            ' lowercased in the process.
            If LCase(db) = "v12users.mdb" Or LCase(db) = "pbsusers.mdb" Then
                If InStr(LCase(System.AppDomain.CurrentDomain.BaseDirectory()), "v12beta") > 0 Then
                    DBLocation = LCase(System.AppDomain.CurrentDomain.BaseDirectory()).Replace("v12beta", "v12")
                End If
                If InStr(LCase(System.AppDomain.CurrentDomain.BaseDirectory()), "v12test") > 0 Then
                    DBLocation = LCase(System.AppDomain.CurrentDomain.BaseDirectory()).Replace("v12test", "v12")
                End If
            End If
            If Right(DBLocation, 1) <> "\" Then
                DBLocation = DBLocation + "\"
            End If
            ' Mode = Read opens the database file read-only.
            Dim strConnectionString As String = "Provider=Microsoft.JET.OLEDB.4.0;data source=" + DBLocation + db + ";Jet OLEDB:Database Password=YOUR_DB_PASSWORD;Mode = Read;"
            ' Only the presence of dbVersion12.ini in the base directory, not its content, selects
            ' the ACE 12.0 provider in place of Jet 4.0.
            If System.IO.File.Exists(System.AppDomain.CurrentDomain.BaseDirectory() + "dbVersion12.ini") Then
                strConnectionString = "Provider=Microsoft.ACE.OLEDB.12.0;data source=" + DBLocation + db + ";Jet OLEDB:Database Password=YOUR_DB_PASSWORD;Mode = Read;"
            End If
            Dim objDBConnection As New OleDbConnection(strConnectionString)
            Dim maxRecords As Integer = 0

            Dim strCDXId As String
            strCDXId = strSQL
            Dim objOleDbDataAdapter As New OleDbDataAdapter(strCDXId, objDBConnection)
            ' Fill opens and closes the connection itself, which is why the connection is disposed
            ' right after without an explicit Open.
            objOleDbDataAdapter.Fill(objDataSet, "tbl")
            objOleDbDataAdapter.Dispose()
            objDBConnection.Dispose()
            Dim dataColumns As Integer = objDataSet.Tables(0).Columns.Count
            Dim dataRows As Integer = objDataSet.Tables(0).Rows.Count

            ' VB array bounds are upper indexes, so Cols has one slot more than the columns (slot
            ' 0 for the count) and Rows one more than the records (slot 0 for the header).
            Dim Cols(dataColumns) As String
            Dim Rows(dataRows) As String
            Dim col As Integer
            Dim row As Integer
            ' maxRecords is 0 here, so slot 0 takes the number of rows read.
            If maxRecords > 0 Then
                Cols(0) = maxRecords
            Else
                Cols(0) = dataRows
            End If
            For col = 0 To dataColumns - 1
                Cols(col + 1) = objDataSet.Tables(0).Columns(col).ColumnName
            Next
            Rows(0) = String.Join("~_", Cols)
            For row = 0 To dataRows - 1
                For col = 0 To dataColumns - 1
                    ' Appending '' turns a DBNull value into an empty string.
                    Cols(col + 1) = objDataSet.Tables(0).Rows(row)(col) & ""
                Next
                Rows(row + 1) = String.Join("~_", Cols)
            Next
            Result = String.Join("~|", Rows)
            objDataSet.Clear()
            Return Result


        Catch ex As Exception
            PBS.LogError(Me.GetType().Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message)
            Return "!" & ex.Message
        End Try

    End Function

    Friend Function setProtocol(ByVal ServerIP As String) As String
        Dim testIP As String = "http://"
        If InStr(LCase(ServerIP), "http") = 1 Then
            testIP = ""
        End If
        Return testIP & ServerIP
    End Function

    ''' <summary>
    ''' Returns part rows for strSQL as delimited text. When LocalDBLocation compares greater than
    ''' '.', the query goes to the remote server and stock quantities are added from the local
    ''' database; otherwise the data comes from GetPBSDataDX and no quantities are added.
    ''' </summary>
    Friend Function GetPOLPartsDX(ByVal strSQL As String, ByVal POLDBLocation As String, ByVal POLdb As String, ByVal POLServerIP As String, ByVal LocalDBLocation As String) As String
        Try
            Dim neturl As String
            neturl = setProtocol(POLServerIP) & "/peachonline/peachonlineserver.aspx"
            Dim bytResult As Byte()
            Dim strResult As String = ""
            Dim objDataRow As DataRow
            Dim objTable As DataTable
            Dim objTable2 As DataTable
            Dim strLocalDX As String
            Dim strrequest As String
            Dim strResultDX As String
            Dim AVIL As Double
            Dim i As Integer
            Dim strPADX As String

            ' This is a string comparison, so '' and '.' select the local branch, while a path
            ' such as 'c:\data' selects the remote one.
            If LocalDBLocation > "." Then
                strrequest = "f=getpbsdatadx&sql=" & strSQL &
                     "&lcn=" & POLDBLocation &
                     "&db=" & POLdb
                strrequest = strrequest & "&maxrecords=0&typeddata=false&remoteserver=&pagefield=&ownerlock=false"
                ' The form string goes through fnPOLKey before it is sent, so the server receives
                ' that method's output rather than the plain request.
                strrequest = fnPOLKey(strrequest)

                Using client = New System.Net.WebClient()
                    ' Setting Proxy to Nothing sends the request straight to the server and
                    ' bypasses any configured proxy.
                    client.Proxy = Nothing
                    client.Headers.Add("Content-Type", "application/x-www-form-urlencoded")
                    Dim postData As Byte() = System.Text.Encoding.UTF8.GetBytes(strrequest)
                    Dim result As Byte() = client.UploadData(New Uri(neturl), "POST", postData)
                    strResult = System.Text.Encoding.UTF8.GetString(result)
                End Using

            Else
                strResult = GetPBSDataDX(strSQL, POLDBLocation, POLdb, 0, False, "", "", False, "")

            End If

            objTable2 = New DataTable
            objTable2 = CreateDataTableFromDX(strResult)
            ' objTable holds only the columns given to GetProductPADX; it is rebuilt from that
            ' method's output below and is not part of the result.
            objTable = New DataTable
            objTable.Columns.Add("Part")
            objTable.Columns.Add("BarCode")
            objTable.Columns.Add("SKU")
            objTable.Columns.Add("Brand")
            objTable.Columns.Add("Supplier")
            objTable.Columns.Add("RefPrice")
            objTable.Columns.Add("Price")
            objTable.Columns.Add("Cost")
            objTable.Columns.Add("InStkQty")
            objTable.Columns.Add("Available")
            objTable.Columns.Add("AAPI")
            i = 0

            For i = 0 To objTable2.Rows.Count - 1
                objDataRow = objTable.NewRow
                objDataRow("Part") = objTable2.Rows(i)("Part")
                objDataRow("BarCode") = objTable2.Rows(i)("BarCode")
                objDataRow("SKU") = objTable2.Rows(i)("SKU")
                objDataRow("Brand") = objTable2.Rows(i)("Brand")
                ' The source column MfgCode is carried under the name Supplier.
                objDataRow("Supplier") = objTable2.Rows(i)("MfgCode")
                objDataRow("AAPI") = ""

                objTable.Rows.Add(objDataRow)
            Next
            If LocalDBLocation > "." Then

                strLocalDX = CreateDXFromDataTable(objTable, 0.0)


                strPADX = GetProductPADX(strLocalDX, "", "", "", LocalDBLocation, False, True, 0)
                objTable = CreateDataTableFromDX(strPADX)
                objTable2.Columns.Add("InStkQty")
                For i = 0 To objTable2.Rows.Count - 1
                    ' Quantities are copied by row position, so this relies on GetProductPADX
                    ' returning one row per input row, in the same order.
                    objTable2.Rows(i)("InStkQty") = objTable.Rows(i)("InStkQty")
                Next

            End If

            ' Val reads the leading number in the response's first six characters and stops at the
            ' first character that is not numeric, so a response starting '12~_Part' gives 12;
            ' that value is passed to CreateDXFromDataTable.
            AVIL = Val(Mid(strResult, 1, 6))
            strResultDX = CreateDXFromDataTable(objTable2, AVIL)

            Return strResultDX
        Catch ex As Exception
            PBS.LogError(Me.GetType().Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message)
            Return "!" & ex.Message
        End Try
    End Function

End Class
