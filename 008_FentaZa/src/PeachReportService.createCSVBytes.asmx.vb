' Turns a stock transaction into CSV bytes, renders customer statements through a local report,
' and forwards report-update requests to NetObj. createCSVBytes first tries a CSVDEF layout chosen
' by customer or supplier code, and queries only the listed stktrans/product columns. If no layout
' applies, no lines come back, or anything throws, it jumps to getfromDataSet, which builds a
' fixed-format CSV from a passed-in or freshly queried info/stktrans/pbstrans dataset; an
' exception there makes it return Nothing. Both paths leave a file name in the shared
' CSVAttachmentFileName field. Option Compare Text makes every = and > string test here
' case-insensitive, and errors come back as strings starting with "!".
Option Compare Text

Imports System.ComponentModel
Imports System.Web
Imports System.Web.Script.Services
Imports Microsoft.Reporting.WebForms
Imports System.Net.Mail
Imports System.IO
Imports System.Drawing
Imports System.Web.UI
Imports Microsoft.Reporting.WebForms.Report
Imports System.Data
Imports GemBox.Spreadsheet
Imports System.Xml
Imports System.Text
Imports System.Web.Script.Serialization

Partial Public Class PeachReportService
    Inherits System.Web.UI.Page
#Region "Field Members"
#End Region


    ''' <summary>
    ''' Returns ISO-8859-1 CSV bytes for one transaction and also tries to stream them to the
    ''' current Response as report.csv.
    ''' </summary>
    Public Function createCSVBytes(ds As DataSet, TransID As String, custSupp As String, DBLocation As String, serverIP As String) As Byte()

        'this takes the CSVDef table and gets the stktrans entries on the transaction and returns it as CSV

        Dim csvFileString As String = ""
        Dim delim As String = Chr(34)
        'delim is a double quote, 0x22
        'replace the @Prf in the TransID
        TransID = TransID.Replace("@", "")

        Try

            Dim bcustorsupp As Boolean = False
            ' Rows with an empty csvLayout are excluded, and the CSVDEF000 row is fetched
            ' alongside the specific code so it can serve as a shared layout.
            Dim sql As String = "Select * from CSVDEF where csvLayout > '' and (custcode ='" + custSupp.Replace("'", "''") + "' or custcode ='CSVDEF000')"
            ' "SO" and "GI" transactions look the code up in suppcode instead of custcode; under
            ' Option Compare Text "so" matches too.
            If Mid(TransID, 1, 2) = "SO" Or Mid(TransID, 1, 2) = "GI" Then
                bcustorsupp = True
                sql = "Select * from CSVDEF where csvLayout > '' and (suppcode ='" + custSupp.Replace("'", "''") + "' or suppcode ='CSVDEF000')"
            End If

            Dim dt As New DataTable
            ' An empty serverIP queries the database directly; otherwise the same SQL is sent to
            ' the remote server inside a query string.
            If serverIP = "" Then
                dt = NetObj.GetPBSData(sql, "csvdef", DBLocation, "", 0, False).Tables(0)
            Else
                Dim qs As String = "f=getpbsdatadx&sql=" & sql & "&lcn=" & DBLocation & "&db=pbs.mdb" & "&maxrec=0&typData=true&serverIP=&pagefield=&ownerlock=false"
                dt = NetObj.GetServerData(serverIP, qs).Tables(0)
            End If

            ' No matching CSVDEF row means the fixed-format path is used.
            If dt.Rows.Count = 0 Then
                GoTo getfromDataSet
            End If

            Dim csvLayout As String = ""        'this the list of fields to be included
            Dim csvHeader As String = ""
            Dim csvsep As String = ""
            Dim includehead As Boolean = True

            ' A single row is used as is, whether it is the specific code or the CSVDEF000 row.
            If dt.Rows.Count = 1 Then
                csvLayout = xTrim(dt.Rows(0).Item("csvLayout"))       'this the list of fields to be included
                csvHeader = xTrim(dt.Rows(0).Item("csvHeader"))
                csvsep = xTrim(dt.Rows(0).Item("csvSep"))
                includehead = xTrue(dt.Rows(0).Item("IncludeHeader"))
            Else

                ' With several rows only the one whose code equals custSupp is used, so if none
                ' matches the layout stays empty and the fixed-format path runs.
                Dim fld As String = "SuppCode"
                If Not bcustorsupp Then
                    fld = "CustCode"
                End If

                Dim i As Integer
                For i = 0 To dt.Rows.Count - 1
                    If xTrim(dt.Rows(i).Item(fld)) = custSupp Then
                        csvLayout = xTrim(dt.Rows(i).Item("csvLayout"))       'this the list of fields to be included
                        csvHeader = xTrim(dt.Rows(i).Item("csvHeader"))
                        csvsep = xTrim(dt.Rows(i).Item("csvSep"))
                        includehead = xTrue(dt.Rows(i).Item("IncludeHeader"))
                        Exit For
                    End If
                Next

            End If
            If csvLayout = "" Then
                GoTo getfromDataSet
            End If
            ' An empty separator defaults to a comma.
            If csvsep = "" Then
                csvsep = ","
            End If

            Dim fields() As String
            sql = ""
            ' Each layout name becomes a lower-cased stktrans column, e.g. "Part,Qty" gives "
            ' stktrans.part, stktrans.qty".
            For Each fld In csvLayout.Split(",")
                If sql > "" Then
                    sql = sql & ","
                End If
                sql = sql & " stktrans." & LCase(fld)
            Next

            ' barcode and refpart are read from the product table instead, with refpart mapped to
            ' product.oem.
            sql = sql.Replace("stktrans.barcode", "product.barcode")
            sql = sql.Replace("stktrans.refpart", "product.oem")

            ' The left join keeps lines whose part has no product record, and ordering by lne
            ' keeps CSV rows in transaction line order.
            sql = "Select " & sql & " from stktrans left join pbs.product on stktrans.part = product.part where stktrans.id = '" & TransID.Replace("'", "''") & "' order by stktrans.lne"
            Dim ss As String = Mid(TransID, 1, 2)
            Dim bll As Boolean = False
            ' CO, SO and QT transactions are read from pbo.mdb and all others from pbs.mdb, while
            ' product is always qualified as pbs.product.
            If ss = "CO" Or ss = "SO" Or ss = "QT" Then
                bll = True
            End If
            Dim dbs As String = "pbs.mdb"
            If bll Then
                dbs = "pbo.mdb"
            End If
            Dim dt1 As New DataTable
            If serverIP = "" Then
                dt1 = NetObj.GetPBSData(sql, "Parts", DBLocation, dbs, 0, True).Tables(0)
            Else
                Dim qs As String = "f=getpbsdatadx&sql=" & sql & "&lcn=" & DBLocation & "&db=" & dbs & "&maxrec=0&typData=true&serverIP=&pagefield=&ownerlock=false"
                dt1 = NetObj.GetServerData(serverIP, qs).Tables(0)
            End If
            ' A transaction with no lines falls back to the fixed-format path.
            If dt1.Rows.Count = 0 Then
                GoTo getfromDataSet
            End If

            Dim line As String = ""
            csvFileString = ""

            For i = 0 To dt1.Rows.Count - 1
                line = ""
                For j = 0 To dt1.Columns.Count - 1
                    If line > "" Then
                        line = line & csvsep
                    End If
                    ' Values are not quoted, so the separator, LF and CR inside a value become
                    ' spaces, e.g. with separator ";" the value "A;B" is written as "A B".
                    line = line & xTrim(dt1.Rows(i).Item(j)).Replace(csvsep, " ").Replace(vbLf, " ").Replace(vbCr, " ")
                Next
                ' Rows are joined with CRLF and the last row has no trailing newline.
                If csvFileString > "" Then
                    csvFileString = csvFileString & vbCrLf
                End If
                csvFileString = csvFileString & line
            Next
            If includehead Then
                ' The header text is split on commas and rejoined with csvsep; its column count is
                ' not checked against the layout.
                fields = csvHeader.Split(",")
                Dim hline As String = ""
                For i = 0 To fields.Length - 1
                    If hline > "" Then
                        hline = hline & csvsep
                    End If
                    hline = hline & fields(i)
                Next
                csvFileString = hline & vbCrLf & csvFileString
            End If

            ' Characters outside ISO-8859-1 are encoded with the encoding's replacement character.
            Dim myEnc0 As System.Text.Encoding = System.Text.Encoding.GetEncoding("iso-8859-1")
            Dim CSVbytes = myEnc0.GetBytes(csvFileString)

            ' Any failure writing to the Response is ignored, and the bytes are still returned to
            ' the caller.
            Try
                Response.Buffer = True
                Response.Clear()
                Response.AddHeader("content-disposition", "attachment; filename=report.csv")
                Response.ContentType = "text/csv"
                Response.BinaryWrite(CSVbytes)
            Catch ex As Exception

            End Try
            ' The name uses TransID after "@" was stripped, and emailReportBytes reads this field
            ' when it attaches CSV bytes.
            CSVAttachmentFileName = TransID + ".csv"
            Return CSVbytes
        Catch ex As Exception
            ' Any error in the layout path, including a failed query, retries with the
            ' fixed-format path.
            GoTo getfromDataSet

        End Try
        Exit Function

' The fixed format is a header line of quoted descriptive fields followed by one quoted line per
' stktrans row.
getfromDataSet:

        'this current procedure for a dataset is as follows
        'it takes the stktrans entries and puts them in a data table, the select looks at the first two characters of the transid
        'if the first two characters are CO SO, or QT, it brings back format fields from the pbo database, otherwise it brings back format
        'fields from the pbs database
        'a data set is essentially a collection of tables, in our case it is the standard 'info' 'stktrans' and pbstrans'
        'the side effect of this is that the same fields that are standard on a document are the default on the CSV file.
        'seems like good simple approach, could be an issue with customers using the barcodes for product.  To solve this you
        'just need a pl where you can list the fields that you use for the CSV file, and also allow for headings (the select
        ' goes to the pbs database

        Try
            Dim dt As DataTable
            '++++++++++++++++++++++++++++++++++++++++++++++++
            'attempt to get the dataset from these three SQL calls.
            'Note that the Select code only considers the stktrans and pbstrans table entries
            'so only those rows are exported to the CSV file.


            If IsNothing(ds) Then
                ' this current sub is confused, we pass in a data table (which has been defined ds - data set)
                'we fill the data set with queries ?!?!

                Dim DS1 As New DataSet
                Dim sqlDS As String
                ' The same CO/SO/QT prefix rule as the layout path selects pbo.mdb, while info is
                ' always read from pbs.mdb.
                Dim sqlTrans As String = Mid(TransID, 1, 2)
                Dim blVendor As Boolean = False
                If sqlTrans = "CO" Or sqlTrans = "SO" Or sqlTrans = "QT" Then
                    blVendor = True
                End If
                Dim dbs As String = "pbs.mdb"
                If blVendor Then
                    dbs = "pbo.mdb"
                End If

                ' The info name is only used for the header when pbstrans gives none.
                sqlDS = "select name from info"
                Dim dtTemp1 As New DataTable
                If serverIP = "" Then
                    dtTemp1 = NetObj.GetPBSData(sqlDS, "data", DBLocation, "pbs.mdb", 0, True).Tables(0)
                Else
                    Dim qs As String = "f=getpbsdatadx&sql=" & sqlDS & "&lcn=" & DBLocation & "&db=pbs.mdb&maxrec=0&typData=true&serverIP=&pagefield=&ownerlock=false"
                    dtTemp1 = NetObj.GetServerData(serverIP, qs).Tables(0)
                End If
                dtTemp1.TableName = "info"
                ' Tables(0) already belongs to the DataSet returned by the query, and a DataTable
                ' can belong to only one DataSet, so a copy is added.
                DS1.Tables.Add(dtTemp1.Copy())

                ' These columns are all the fixed-format loop below needs: part, supppart, ord,
                ' supp and price.
                sqlDS = "select id, part,supppart, ord, supp, price from stktrans where id = '" + TransID.Replace("'", "''") + "' order by lne"
                dtTemp1.Reset()
                If serverIP = "" Then
                    dtTemp1 = NetObj.GetPBSData(sqlDS, "data", DBLocation, dbs, 0, True).Tables(0)
                Else
                    Dim qs As String = "f=getpbsdatadx&sql=" & sqlDS & "&lcn=" & DBLocation & "&db=" & dbs & "&maxrec=0&typData=true&serverIP=&pagefield=&ownerlock=false"
                    dtTemp1 = NetObj.GetServerData(serverIP, qs).Tables(0)
                End If
                dtTemp1.TableName = "stktrans"
                DS1.Tables.Add(dtTemp1.Copy())

                sqlDS = "select id, DelNme,name, DueDate, OrderNo from pbstrans where id = '" + TransID.Replace("'", "''") + "'"
                dtTemp1.Reset()
                If serverIP = "" Then
                    dtTemp1 = NetObj.GetPBSData(sqlDS, "data", DBLocation, dbs, 0, True).Tables(0)
                Else
                    Dim qs As String = "f=getpbsdatadx&sql=" & sqlDS & "&lcn=" & DBLocation & "&db=" & dbs & "&maxrec=0&typData=true&serverIP=&pagefield=&ownerlock=false"
                    dtTemp1 = NetObj.GetServerData(serverIP, qs).Tables(0)
                End If
                dtTemp1.TableName = "pbstrans"
                DS1.Tables.Add(dtTemp1.Copy())

                ' From here on, ds is the same regardless of whether the caller supplied it or it
                ' was built above.
                ds = DS1.Copy()
            End If
            '++++++++++++++++++++++++++++++++++++++++++++++++
            If ds.Tables.Contains("stktrans") Then
                ' The DataTableCollection lookup is case-insensitive when there is one match, so
                ' "Stktrans" finds the table added as "stktrans".
                dt = ds.Tables("Stktrans").Copy
            Else
                ' Without a stktrans table there is nothing to export and Nothing is returned.
                Return Nothing
            End If
            ' Header fields come from the first pbstrans row and are joined with "|" so that
            ' commas inside values can be removed first.
            If ds.Tables.Contains("pbstrans") AndAlso ds.Tables("pbstrans").Rows.Count > 0 Then
                Dim TransType = ""
                If ds.Tables("pbstrans").Columns.Contains("ID") Then
                    ' TransType is the upper-cased two-character prefix of the pbstrans ID.
                    TransType = UCase(Mid(xTrim(ds.Tables("pbstrans").Rows(0)("ID")), 1, 2))
                    CSVAttachmentFileName = xTrim(ds.Tables("pbstrans").Rows(0)("ID")) + ".csv"
                End If
                csvFileString = ""
                ' For SO the delivery name (DelName, else DelNme) is used, otherwise Name; each
                ' piece is quoted and the first starts with "*".
                If ds.Tables("pbstrans").Columns.Contains("DelName") And TransType = "SO" Then
                    csvFileString = csvFileString & delim & "*" & xTrim(ds.Tables("pbstrans").Rows(0)("DelName")) & delim & "|"
                ElseIf ds.Tables("pbstrans").Columns.Contains("DelNme") And TransType = "SO" Then
                    csvFileString = csvFileString & delim & "*" & xTrim(ds.Tables("pbstrans").Rows(0)("DelNme")) & delim & "|"
                Else
                    If ds.Tables("pbstrans").Columns.Contains("Name") Then
                        csvFileString = csvFileString & delim & "*" & xTrim(ds.Tables("pbstrans").Rows(0)("Name")) & delim & "|"
                    End If
                End If
                If ds.Tables("pbstrans").Columns.Contains("DueDate") Then
                    csvFileString = csvFileString & delim & "Date: " & xTrim(ds.Tables("pbstrans").Rows(0)("DueDate")) & delim & "|"
                End If
                ' SO transactions show the customer order number; others show the transaction ID.
                If ds.Tables("pbstrans").Columns.Contains("OrderNo") And TransType = "SO" Then
                    csvFileString = csvFileString & delim & "Order No: " & xTrim(ds.Tables("pbstrans").Rows(0)("OrderNo")) & delim
                Else
                    If ds.Tables("pbstrans").Columns.Contains("ID") Then
                        csvFileString = csvFileString & delim & "Trans No: " & xTrim(ds.Tables("pbstrans").Rows(0)("ID")) & delim
                    End If
                End If
            End If
            ' Without a pbstrans header the line is "*" followed by the info name, or just "*" if
            ' info has no Name column.
            If csvFileString = "" AndAlso ds.Tables.Contains("info") AndAlso ds.Tables("info").Rows.Count > 0 Then
                csvFileString = "*"
                If ds.Tables("info").Columns.Contains("Name") Then
                    csvFileString += xTrim(ds.Tables("Info").Rows(0)("Name"))
                End If
            End If
            If csvFileString = "" Then
                csvFileString = "*CSV File"
            End If

            ' Order matters: commas inside values become spaces first, then "|" becomes the column
            ' comma, e.g. "*North, Depot"|"Date: x" gives "*North  Depot","Date: x".
            csvFileString = csvFileString.Replace(",", " ")
            csvFileString = csvFileString.Replace("|", ",")

            If dt.Rows.Count > 0 Then
                Dim i As Integer
                Dim j As Integer
                Dim val As String = ""
                Dim row As DataRow
                Dim line As String
                Dim bl As Boolean = False
                Dim TransType As String = ""
                ' Each stktrans row adds CRLF and then its line, so the header stays first and the
                ' file has no trailing newline.
                For i = 0 To dt.Rows.Count - 1
                    line = ""
                    row = dt.Rows(i)
                    TransType = ""
                    If dt.Columns.Contains("ID") Then
                        ' TransType is taken from each row's own ID, so column selection follows
                        ' the row rather than the header.
                        TransType = UCase(Mid(xTrim(row("ID")), 1, 2))
                        If CSVAttachmentFileName = "" Then
                            CSVAttachmentFileName = xTrim(row("ID")) + ".csv"
                        End If

                    End If

                    ' part, price and barcode are always written; supppart and ord only for SO
                    ' rows; supp only for non-SO rows; order follows the table's columns.
                    For j = 0 To dt.Columns.Count - 1
                        bl = False
                        If LCase(dt.Columns(j).ColumnName) = "part" Then
                            bl = True
                        End If
                        If LCase(dt.Columns(j).ColumnName) = "supppart" And TransType = "SO" Then
                            bl = True
                        End If
                        If LCase(dt.Columns(j).ColumnName) = "ord" And TransType = "SO" Then
                            bl = True
                        End If
                        If LCase(dt.Columns(j).ColumnName) = "supp" And TransType <> "SO" Then
                            bl = True
                        End If
                        If LCase(dt.Columns(j).ColumnName) = "price" Then
                            bl = True
                        End If
                        If LCase(dt.Columns(j).ColumnName) = "barcode" Then
                            bl = True
                        End If
                        If bl Then
                            ' String columns are trimmed and price is formatted with "#.#0", e.g.
                            ' 12.5 gives "12.50" and 0.5 gives ".50".
                            If dt.Columns(j).DataType.Name = "String" Then
                                val = xTrim(row(j))
                            Else
                                If LCase(dt.Columns(j).ColumnName) = "price" Then
                                    val = Format(xVal(row(j)), "#.#0")
                                Else
                                    val = xVal(row(j))
                                End If
                            End If
                            ' Each value is wrapped in double quotes, but commas and line breaks
                            ' are still replaced with spaces.
                            val = val.Replace(",", " ")
                            val = val.Replace(vbLf, " ").Replace(vbCr, " ")
                            ' The comma goes only between values that were written, so skipped
                            ' columns leave no empty fields.
                            If xTrim(line) <> "" Then
                                line = line & ","
                            End If
                            line = line & delim & val & delim
                        End If
                    Next
                    csvFileString = csvFileString & vbCrLf & line
                Next

            End If

            Dim myEnc As System.Text.Encoding = System.Text.Encoding.GetEncoding("iso-8859-1")
            Dim CSVbytes = myEnc.GetBytes(csvFileString)

            ' A failure writing to the Response still returns the bytes.
            Try
                Response.Buffer = True
                Response.Clear()
                Response.AddHeader("content-disposition", "attachment; filename=report.csv")
                Response.ContentType = "text/csv"
                Response.BinaryWrite(CSVbytes)

            Catch exn As Exception
                Return CSVbytes


            End Try


            Return CSVbytes

        Catch e As Exception

        End Try
    End Function


    ''' <summary>
    ''' Renders a customer statement to PDF, or to Excel when xlsFormatYN is set, and returns the
    ''' bytes; on failure it returns Nothing with the reason in ErrorMsgFromGenStmt.
    ''' </summary>
    Public Function genStmt(stmtFile As String, CustCode As String, DBLocation As String, incPaidMtd As Boolean, incAllUnpaid As Boolean, incOrderNo As Boolean, openItem As Boolean, serverIP As String, xlsFormatYN As Boolean) As Byte()
        Try
            Dim LogIt As New List(Of String)()
            Dim bytes As Byte()
            Dim oo() As Warning = Nothing
            Dim oo1() As String = Nothing
            Dim mt As String = Nothing
            Dim enc As String = Nothing
            Dim ext As String = Nothing

            Dim SetupDir As String = AppDomain.CurrentDomain.BaseDirectory
            Dim localreport As New LocalReport
            Dim ds1 As New DataSet

            Dim sw As New System.Diagnostics.Stopwatch 'the stop watch is for performance tuning, can prob be left in permanently as an overhead of approx 20ms
            sw.Start()
            ds1 = GenRpt.GenerateStatement(stmtFile, CustCode, DBLocation, incPaidMtd, incAllUnpaid, incOrderNo, openItem, serverIP)
            ' GenerateStatement signals failure by a DataSetName starting with "!", which is
            ' passed on as the error message.
            If Mid(ds1.DataSetName, 1, 1) = "!" Then
                ErrorMsgFromGenStmt = ds1.DataSetName
                Return Nothing
            End If
            sw.Stop()
            LogIt.Add("Dataset Created: " & vbTab & Format(sw.Elapsed.TotalSeconds, "0.000"))
            sw.Reset()
            sw.Start()

            Dim doc As New System.Xml.XmlDocument
            'again its too hard to get the path working here so we'll just use the reports directory

            If InStr(LCase(stmtFile), ".rdl", CompareMethod.Text) = 0 Then
                ' ".rdl" is appended only when the name contains it nowhere, e.g. "Stmt" becomes
                ' "Stmt.rdl".
                stmtFile = stmtFile + ".rdl"
            End If
            'if it has a "\" then assume that it is a complete path name
            If InStr(stmtFile, "\", CompareMethod.Text) > 0 Then
                ' A name containing "\" is loaded as a full path; any other name is looked up in
                ' the Reports folder under the application base directory.
                If Not File.Exists(stmtFile) Then
                    ErrorMsgFromGenStmt = "!" + stmtFile + " - doesn't exist.."
                    Return Nothing
                End If
                doc.Load(stmtFile)
            Else
                If File.Exists(SetupDir + "Reports/" + stmtFile) Then
                    doc.Load(SetupDir + "Reports/" + stmtFile)
                Else
                    ErrorMsgFromGenStmt = "!" + SetupDir + "Reports/" + stmtFile + " - doesn't exist.."
                    Return Nothing
                End If

            End If

            Dim modifyDocTest As XmlNodeList = doc.GetElementsByTagName("InteractiveHeight")

            If modifyDocTest.Count > 0 Then
                ' The first InteractiveHeight element is set to 16.5cm in the loaded XML only, and
                ' the file on disk is left unchanged.
                modifyDocTest(0).ChildNodes(0).Value = "16.5cm"
            End If


            ' The edited XML is passed to LoadReportDefinition as a stream, which is why
            ' ReportPath is cleared rather than pointing at the file.
            Dim reportBytes As Byte() = System.Text.Encoding.UTF8.GetBytes(doc.OuterXml)
            Dim ms As New MemoryStream(reportBytes)

            localreport.ReportPath = String.Empty
            ' DisplayName carries the customer code and an extension that matches the render
            ' format.
            localreport.DisplayName = "Stmt_" & CustCode & ".pdf"
            If xlsFormatYN Then
                localreport.DisplayName = "Stmt_" & CustCode & ".xls"
            End If

            localreport.LoadReportDefinition(ms)
            localreport.Refresh()
            Dim i As Integer

            For i = 0 To ds1.Tables.Count - 1
                ' Each table is registered under its lower-cased name, so the RDL datasets must
                ' use those names.
                localreport.DataSources.Add(New ReportDataSource(LCase(ds1.Tables(i).TableName), ds1.Tables(i)))
            Next

            sw.Stop()
            LogIt.Add("Prepare Report Options: " & vbTab & Format(sw.Elapsed.TotalSeconds, "0.000"))
            sw.Reset()
            sw.Start()

            Dim deviceInfo As String = Nothing
            If Not xlsFormatYN Then
                ' PDF is sent inline with its length; any failure writing the Response is ignored
                ' and the bytes are still returned.
                bytes = localreport.Render("PDF", deviceInfo, mt, enc, ext, oo1, oo)


                Try
                    Response.ClearContent()
                    Response.ClearHeaders()
                    Response.ContentType = "application/pdf"
                    Response.AddHeader("Content-Disposition", "inline; filename=stmt.pdf")
                    Response.AddHeader("Content-Length", bytes.Length)
                    Response.BinaryWrite(bytes)


                Catch exn As Exception
                End Try
            Else
                ' Excel output is written to the Response without a Content-Disposition header.
                bytes = localreport.Render("EXCEL", deviceInfo, mt, enc, ".xls", oo1, oo)

                Try
                    Response.ClearContent()
                    Response.ClearHeaders()
                    Response.ContentType = "application/vnd.ms-excel"
                    Response.BinaryWrite(bytes)


                Catch exn As Exception
                End Try

            End If

            sw.Stop()
            LogIt.Add("Finished Render: " & vbTab & Format(sw.Elapsed.TotalSeconds, "0.000"))

            Return bytes
        Catch e As Exception
            ' The message starts with "!" and appends the inner exception's message after " : "
            ' when there is one.
            ErrorMsgFromGenStmt = "!" & e.Message
            If Not IsNothing(e.InnerException) Then
                ErrorMsgFromGenStmt = ErrorMsgFromGenStmt & " : " & e.InnerException.Message
            End If
            Return Nothing
        End Try

    End Function
    ''' <summary>
    ''' Reads SQL, user, ppt and report name from elements 1 to 4, leaving element 0 unread; a short
    ''' array or a NetObj failure yields "!" plus the exception message.
    ''' </summary>
    Private Function prs_updatereportdx(rqs() As String) As String
        Dim SQL As String = ""
        Dim user As String = ""
        Dim ppt As String = ""
        Dim rptName As String = "PeachRpt.mdb"
        Dim retval As String

        Try

            SQL = rqs.GetValue(1)
            user = rqs.GetValue(2)
            ppt = rqs.GetValue(3)
            rptName = rqs.GetValue(4)
            retval = NetObj.prsupdatereportdx(SQL, user, ppt, rptName)

        Catch ex As Exception
            retval = "!" & ex.Message
        End Try

        Return retval

    End Function

End Class
