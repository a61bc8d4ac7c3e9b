' Turns a report definition (RDL) and a transaction id into a PDF. GeneratePDF reads a positional
' command array into instance fields. getReportDS then runs each query in the RDL against a data
' server, adding a filter for the transaction, and reshapes the returned tables. savePDF renders
' those tables through a LocalReport into the export folder and PDFByteArray. State moves through
' fields rather than parameters, so GeneratePDF must set TransID, ServerIP, DBLocation and the
' folder first, and getReportDS sets strPageType and the customer/supplier, area and batch values
' that its later queries use. Option Compare Text makes the =, <> and > string comparisons
' case-insensitive.
Option Compare Text
Imports System.IO
Imports Microsoft.Reporting.WinForms
Imports System.Xml

Public Class CreatePDFfromRDL
    ''' <summary>
    ''' Each status string carries a prefix the listener can tell apart: "progress~", "preview:"
    ''' followed by the transaction id, or "error~!" followed by the message.
    ''' </summary>
    Public Event CreatePDFFromRDLEvent(ByVal Status As String)

    ''' <summary>
    ''' Full paths to Pbs.mdb and Pbo.mdb under PbsvbFolder, set by getReportDS; pbsDB is later sent
    ''' as the location for the product lookup in getProductFields.
    ''' </summary>
    Dim pbsDB As String
    Dim pboDB As String
    Dim PbsvbFolder As String
    ''' <summary>
    ''' Transaction id with any "@" removed; its first two letters pick the filter rules and data
    ''' source, and it also names the output PDF.
    ''' </summary>
    Dim TransID As String = ""
    Dim rdlFile As String = ""
    Dim PreviewDoc As Boolean = False
    Dim Copies As Integer = 1
    Dim ServerIP As String = ""
    ''' <summary>
    ''' Starts as cmd(2); getReportDS replaces it with the folder part when cmd(2) names an .mdb
    ''' file.
    ''' </summary>
    Dim DBLocation As String = ""
    Dim PrinterName As String = ""
    ''' <summary>
    ''' Set by getReportDS from the page size or a "dkt_" file name; the value "Docket" turns off
    ''' blank-line padding of stock lines.
    ''' </summary>
    Dim strPageType As String = "Landscape"
    ''' <summary>
    ''' Pipe- and "@"-separated printer list that getPrinterName searches; GeneratePDF copies it
    ''' from PublicPrinterNames before the lookup.
    ''' </summary>
    Dim PrinterINIFileFromPeachApp As String = ""
    Dim PublicPrinterNames As String = ""
    Dim parentParams As String = ""
    Dim _PDFBytes As Byte()
    ''' <summary>
    ''' Holds the rendered PDF after savePDF, so a caller can read it once GeneratePDF returns "".
    ''' </summary>
    Property PDFByteArray As Byte()
        Get
            Return _PDFBytes
        End Get
        Set(value As Byte())
            _PDFBytes = value
        End Set
    End Property

    ''' <summary>
    ''' Service object that builds transaction PDF files in createTransactionPDFFile.
    ''' </summary>
    Dim prs As New FentaZa.PeachReportService

    ''' <summary>
    ''' A non-empty localFolder replaces the shared store folder, from which RDL files and
    ''' _addLines.rdl are read.
    ''' </summary>
    Sub New(Optional ByVal localFolder As String = "")

        If localFolder > "" Then GlobalSettings.storeFolder = localFolder

    End Sub

    '\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\
    Public Function GeneratePDF(ByVal cmd() As String) As String
        Try
            Dim cmdParams As String = String.Join("~", cmd.ToArray())

            PrinterINIFileFromPeachApp = PublicPrinterNames
            PbsvbFolder = cmd(2)
            TransID = cmd(3)
            TransID = TransID.Replace("@", "") ' Each jr is tagged with an "@" to sort previewing and printing
            ' The RDL name is resolved under the store folder, and pathInFolder throws if it
            ' points outside that folder.
            rdlFile = pathInFolder(storeFolder, cmd(4))
            ' Appends the extension only when the last four characters are not ".rdl", e.g.
            ' "C:\store\quote" becomes "C:\store\quote.rdl".
            If LCase(Mid(rdlFile, rdlFile.Length - 3, 4)) <> ".rdl" Then rdlFile = rdlFile & ".rdl"
            ' Implicit conversion of the string to Boolean; text that is not "True", "False" or
            ' numeric throws and is reported through the Catch.
            PreviewDoc = cmd(5)
            ' Val returns 0 for empty or non-numeric text, so a missing copies value gives 0.
            Copies = Val(cmd(7) & "")
            ServerIP = cmd(8)
            DBLocation = cmd(2)
            PrinterName = cmd(6)
            ' If nothing supplied, default to default printer on the specific machine
            If PrinterName = "" Or UCase(PrinterName) = "*DG*" Or UCase(PrinterName) = "*DD*" Then
                ' getPrinterName returns "first~second" for a matching entry, and only the second
                ' part is kept, e.g. "X~Printer1" gives "Printer1"; no match leaves PrinterName
                ' empty.
                PrinterName = getPrinterName(PrinterName)
                If InStr(PrinterName, "~") > 0 Then
                    PrinterName = PrinterName.Split("~")(1)
                End If
            End If
            If Not File.Exists(rdlFile) Then Throw New Exception("File " & rdlFile & " does not exist...")


            RaiseEvent CreatePDFFromRDLEvent("progress~Preparing: " & cmd(3))
            Dim ds As New DataSet
            ' Must run before savePDF, because savePDF binds the tables built here and getReportDS
            ' also sets strPageType.
            ds = getReportDS(rdlFile)
            RaiseEvent CreatePDFFromRDLEvent("progress~Generating: " & cmd(3))
            '\\\\\\ Save output to PDF file \\\\\\\\\\\\\\
            savePDF(ds, rdlFile, PreviewDoc)
            RaiseEvent CreatePDFFromRDLEvent("preview:" & TransID)

        Catch ex As Exception
            Dim errStr As String = ex.Message
            ' The inner exception text is appended because server and rendering errors often wrap
            ' the useful detail.
            If Not IsNothing(ex.InnerException) Then errStr = errStr & ". Alt! " & ex.InnerException.ToString
            RaiseEvent CreatePDFFromRDLEvent("error~!" & errStr)
            Return "!" & errStr
        End Try
        Return ""
    End Function

    ''' <summary>
    ''' Loads the RDL as text so the file is read once and not held open, edits a few expressions,
    ''' binds every table in ds by name and writes TransID.pdf to the export folder. Returns True as
    ''' an Object; previewYN is not read.
    ''' </summary>
    Public Function savePDF(ByVal ds As DataSet, ByVal reportFileName As String, ByVal previewYN As Boolean)
        '   \\\ Get print layout RDL - make temp copy. Avoids file lock if accessed elsewhere \\\\\\
        Dim xmlBatchSelection As New XmlDocument
        xmlBatchSelection.LoadXml(IO.File.ReadAllText(reportFileName))
        ' The same Switch expression in two spacing variants. getReportDS has already replaced
        ' pmtmethod with the payment name, so a Switch matching codes 1 to 9 would find no match;
        ' both variants are rewritten to show the field as it is.
        Dim inXML1 As String = "=Switch(First(Fields!pmtmethod.Value, 'pbstrans') = '1','Cash', First(Fields!pmtmethod.Value, 'pbstrans') = '2','EFTPos', First(Fields!pmtmethod.Value, 'pbstrans') = '3','BankCard', First(Fields!pmtmethod.Value, 'pbstrans') = '4','MasterCard', First(Fields!pmtmethod.Value, 'pbstrans') = '5','Visa', First(Fields!pmtmethod.Value, 'pbstrans') = '6', 'Amex/Other', First(Fields!pmtmethod.Value, 'pbstrans')  = '7','Direct Payment', First(Fields!pmtmethod.Value, 'pbstrans') = '8', 'Cheque',  First(Fields!pmtmethod.Value, 'pbstrans') = '9', 'Account')".Replace("'", """")
        Dim inXML2 As String = "=Switch(First(Fields!pmtmethod.Value, 'pbstrans') = '1', 'Cash', First(Fields!pmtmethod.Value, 'pbstrans') = '2', 'EFTPos', First(Fields!pmtmethod.Value, 'pbstrans') = '3', 'BankCard', First(Fields!pmtmethod.Value, 'pbstrans') = '4', 'MasterCard', First(Fields!pmtmethod.Value, 'pbstrans') = '5', 'Visa', First(Fields!pmtmethod.Value, 'pbstrans') = '6', 'Amex/Other', First(Fields!pmtmethod.Value, 'pbstrans') = '7', 'Direct Payment', First(Fields!pmtmethod.Value, 'pbstrans') = '8', 'Cheque', First(Fields!pmtmethod.Value, 'pbstrans') = '9', 'Account')".Replace("'", """")
        Dim outXML As String = "=First(Fields!pmtmethod.Value, 'pbstrans')".Replace("'", """")
        xmlBatchSelection.InnerXml = xmlBatchSelection.InnerXml.Replace(inXML1, outXML).Replace(inXML2, outXML)
        ' Rewrites a fixed footer phrase in the layout before rendering.
        xmlBatchSelection.InnerXml = xmlBatchSelection.InnerXml.Replace("Report by Peach Software", "Powered by Peach Software")

        ' The edited XML is fed to LoadReportDefinition from memory, so the RDL on disk stays
        ' unchanged.
        Dim result As Byte() = System.Text.Encoding.UTF8.GetBytes(xmlBatchSelection.OuterXml)
        Dim ms As New IO.MemoryStream(result)
        Dim viewerBatchSelection = New LocalReport
        viewerBatchSelection.LoadReportDefinition(ms)
        '\\\\ To make link work on open report \\\\\
        viewerBatchSelection.EnableHyperlinks = True
        Dim tbl As New DataTable
        Dim dataSourceName As String
        ' LocalReport matches data sources to RDL datasets by name, and getReportDS names each
        ' table after the first table in its FROM clause, so the RDL datasets must use those
        ' names.
        For x As Integer = 0 To ds.Tables.Count - 1
            dataSourceName = ds.Tables(x).TableName
            tbl = ds.Tables(x)
            viewerBatchSelection.DataSources.Add(New ReportDataSource(dataSourceName, CType(tbl, DataTable)))
        Next
        '\\\\ SAVE TO PDF \\\\\
        _PDFBytes = viewerBatchSelection.Render("PDF", "", Nothing, Nothing, Nothing, Nothing, Nothing)
        ' The output name is TransID plus ".pdf", and pathInFolder rejects an id that would
        ' resolve outside the export folder.
        File.WriteAllBytes(pathInFolder(exportFolder, TransID & ".pdf"), _PDFBytes)
        Return True
    End Function
    ''' <summary>
    ''' Runs each CommandText in the RDL in document order and returns one table per query, named
    ''' after its FROM table. The customer/supplier code, area and batch come from the pbstrans
    ''' result, so queries on supplier, customer, vehicle, invpmt or csgnarea only get real filter
    ''' values when a pbstrans query comes earlier in the RDL.
    ''' </summary>
    Public Function getReportDS(ByVal reportFileName As String) As DataSet
        Dim transType As String = UCase(Mid(TransID, 1, 2))
        Dim ds As New DataSet
        Dim sql As String = ""
        Dim tableName As String = ""
        Dim custSupp As String = ""
        Dim area As String = ""
        Dim batch As Integer = 0
        Dim Act As String = ""
        Dim lcn As String = DBLocation
        pbsDB = PbsvbFolder & "\Pbs.mdb"
        pboDB = PbsvbFolder & "\Pbo.mdb"
        '\\\\\\ Open RDL to get commandtext \\\\\\\\\\\\\\\\\
        Dim xmlPrintLines As New XmlDocument
        xmlPrintLines.LoadXml(IO.File.ReadAllText(reportFileName))

        '\\\\ Identify table names needed \\\\
        Dim nl As XmlNodeList = xmlPrintLines.GetElementsByTagName("CommandText")
        ' Data source names are paired with CommandText nodes by position, so the Nth query uses
        ' the Nth DataSourceName to pick PBO or PBS.
        Dim nlDatasrc As XmlNodeList = xmlPrintLines.GetElementsByTagName("DataSourceName")
        Dim nlPageHeight As XmlNodeList = xmlPrintLines.GetElementsByTagName("PageHeight")
        Dim nlPageWidth As XmlNodeList = xmlPrintLines.GetElementsByTagName("PageWidth")
        Dim nlCode As XmlNodeList = xmlPrintLines.GetElementsByTagName("Code")

        ' Val reads the leading number, so "29.7cm" gives 29.7, which becomes 30 when stored in
        ' the Integer; only the relative sizes of height and width matter.
        Dim ph As Integer = Val(nlPageHeight.Item(0).ChildNodes(0).Value.ToString & "")
        Dim pw As Integer = Val(nlPageWidth.Item(0).ChildNodes(0).Value.ToString & "")
        If ph > pw Then strPageType = "Portrait" Else strPageType = "Landscape"
        ' A "dkt_" anywhere in the path marks a docket, whatever the page shape.
        If InStr(LCase(reportFileName), "dkt_", CompareMethod.Text) > 0 Then strPageType = "Docket"
        Dim isWorkshop As Boolean = False
        For Each nodeCode In nlCode
            Dim strCode As String = nodeCode.InnerText
            ' Only an RDL Code block whose whole text is "dim workshop" (any case) sets the flag,
            ' and the flag keeps workshop transactions on PBS.
            If LCase(strCode) = "dim workshop" Then isWorkshop = True
        Next
        '\\\\ Each select statement on RDL - can have up to 5 \\\\
        Dim idxCount As Integer = 0
        For Each nodeCommand As XmlNode In nl
            ' Line breaks are flattened so the " from", " where " and " order by " searches still
            ' match when the SQL spans lines.
            sql = Trim(nodeCommand.ChildNodes(0).InnerText & "").Replace(vbCr, " ").Replace(vbLf, " ")
            Act = nlDatasrc.Item(idxCount).ChildNodes(0).InnerText
            idxCount = idxCount + 1
            '   \\\\\\ Get Tablename from command sql \\\\\\\\\\\\\\\\\\
            Dim x As Integer = 0
            Dim y As Integer = 0
            tableName = ""
            Dim tmpTbl As New DataTable
            '\\\\\\ Get Where statement \\\\\\\\\\\\\\\\\\\\
            Dim strWhere As String = " and "
            ' Chooses " and " if the query already has a WHERE clause, otherwise " where ", so the
            ' appended filter joins correctly.
            If InStr(sql, LCase(" where "), CompareMethod.Text) = 0 Then strWhere = " where "
            If InStr(sql, LCase(" from"), CompareMethod.Text) > 0 Then
                ' Scans forward from the space after "from" to the next space or the end of the
                ' string. For "select * from pbstrans where a=1", " from" is at 9, so x=14, and at
                ' y=9 position 23 is a space, giving Mid(sql,14,9) = " pbstrans", which trims to
                ' "pbstrans".
                For y = 1 To sql.Length - 1
                    x = InStr(sql, LCase(" from"), CompareMethod.Text) + 5
                    If Mid(sql, x + y, 1) = " " Or Mid(sql, x + y, 1) = "" Then
                        '\\ Identify table name from sql command \\\\
                        tableName = Trim(Mid(sql, x, y))
                        '\\\\\ Last space after table name if multiple tables \\\\\\
                        tableName = tableName.Replace(vbLf, "")
                        tableName = tableName.Replace(vbCr, "")
                        tableName = tableName.Replace("(", "")
                        tableName = tableName.Replace(")", "")
                        tableName = tableName.Replace(",", "")
                        tableName = tableName.Replace("pbo.", "")
                        tableName = tableName.Replace("pbs.", "")
                        tableName = Trim(tableName)

                        '\\\\\\\\ Add where based on table name and transaction type \\\\\\\\\\\\
                        If InStr(sql, "pbstrans", CompareMethod.Text) > 0 Then
                            Dim sqlTail As String = cutSqlTail(sql)
                            '\\ If creating a print file \\\\\
                            If transType = "SR" Then
                                ' SR transactions are stored under the SP id, e.g. "SR0042" is
                                ' looked up as "SP0042".
                                sql = sql & strWhere & " pbstrans.id = '" & sqlValue(UCase(TransID).Replace("SR", "SP")) & "' " & sqlTail
                            Else
                                sql = sql & strWhere & " pbstrans.id = '" & sqlValue(TransID) & "'" & sqlTail
                            End If
                        ElseIf InStr(sql, "stktrans", CompareMethod.Text) > 0 Then
                            ' With an ORDER BY, the filter is placed before it, because appending
                            ' it at the end would follow the ORDER BY clause.
                            If InStr(sql, LCase(" order by "), CompareMethod.Text) > 0 Then
                                If InStr(sql, LCase(" where "), CompareMethod.Text) > 0 Then
                                    sql = Replace(sql, " order by", " and stktrans.id = '" & sqlValue(TransID) & "' order by ", 1, -1, CompareMethod.Text)
                                Else
                                    sql = Replace(sql, " order by", strWhere & " stktrans.id = '" & sqlValue(TransID) & "' order by ", 1, -1, CompareMethod.Text)
                                End If
                            Else
                                sql = sql & strWhere & " stktrans.id = '" & sqlValue(TransID) & "'"
                            End If
                        ElseIf UCase(tableName) = "SUPPLIER" Then
                            sql = sql & strWhere & " supplier.suppcode = '" & sqlValue(custSupp) & "'"
                        ElseIf UCase(tableName) = "CUSTOMER" Then
                            sql = sql & strWhere & " customer.custcode = '" & sqlValue(custSupp) & "'"
                        ElseIf UCase(tableName) = "VEHICLE" Then
                            sql = sql & strWhere & " vehicle.rego = '" & sqlValue(custSupp) & "'"
                        ElseIf UCase(tableName) = "INVPMT" Then
                            ' A positive batch number from pbstrans filters by batch; otherwise
                            ' payments are matched by transaction reference and customer/supplier
                            ' code.
                            If batch > 0 Then
                                sql = sql & strWhere & " invpmt.batch = " & batch
                            Else
                                sql = sql & strWhere & " invpmt.reference = '" & sqlValue(TransID) & "' and invpmt.custsupp = '" & sqlValue(custSupp) & "'"
                            End If
                        ElseIf UCase(tableName) = "CSGNAREA" AndAlso area > "" Then
                            sql = sql & strWhere & " area = '" & sqlValue(area) & "'"
                        End If

                        ' Not allowed commas nor brackets 
                        Dim xSql As String = sql
                        xSql = xSql.Replace("&", "^")
                        xSql = xSql.Replace("<", "`")
                        Dim IsPBO As Boolean = False
                        If LCase(Act) = "pbo" Then IsPBO = True
                        ' For CO, SO and QT transactions the transaction and stock-line tables
                        ' come from PBO unless the RDL is marked workshop.
                        If (UCase(tableName) = "PBSTRANS" Or UCase(tableName) = "STKTRANS") AndAlso (transType = "CO" Or transType = "SO" Or transType = "QT") AndAlso isWorkshop = False Then
                            IsPBO = True
                        End If
                        Dim actDB As String = "PBS.mdb"
                        If IsPBO Then actDB = "PBO.mdb"
                        ' When the location names an .mdb file, that file becomes the target and
                        ' DBLocation becomes its folder, e.g. "D:\data\Pbo.mdb" gives actDB
                        ' "Pbo.mdb" and DBLocation "D:\data\". Tables other than pbstrans,
                        ' stktrans and invpmt still go to pbs.mdb.
                        If InStr(LCase(lcn), ".mdb") > 0 Then
                            Dim temp As String() = lcn.Split("\")
                            actDB = temp(temp.Length - 1)
                            DBLocation = lcn.Replace(actDB, "")
                            If LCase(tableName) <> "pbstrans" And LCase(tableName) <> "stktrans" And LCase(tableName) <> "invpmt" Then
                                actDB = "pbs.mdb"
                            End If
                            ' The csgnarea join is prefixed with pbs. so the table can be found
                            ' when the query targets a different .mdb.
                            If InStr(LCase(xSql), "join csgnarea", CompareMethod.Text) > 0 Then
                                xSql = Replace(xSql, "join csgnarea", "join pbs.csgnarea", 1, -1, CompareMethod.Text)
                            End If
                        End If
                        Dim dsTemp As New DataSet
                        Dim cmd As String = "f=getpbsdatadx&sql=" & xSql & "&lcn=" & DBLocation & "&db=" & actDB & "&maxrec=&typData=true&serverIP=&pagefield=&ownerlock=false"
                        dsTemp = GetServerData(ServerIP, fnKey(cmd))
                        ' The server reports failure through a DataSetName that starts with "!",
                        ' and that name becomes the exception message.
                        If Mid(dsTemp.DataSetName, 1, 1) = "!" Then
                            Throw New Exception(dsTemp.DataSetName)
                        End If
                        If dsTemp.Tables.Count = 0 Then Throw New Exception("!Error getting data from: " & tableName)
                        tmpTbl = dsTemp.Tables(0).Copy()
                        ' Renamed to the FROM table so savePDF can bind it to the RDL dataset of
                        ' the same name.
                        tmpTbl.TableName = tableName

                        '\\\\\ Get supp/cust code, area, batch from PBSTrans table \\\\\\\\
                        If UCase(tableName) = "PBSTRANS" Then
                            ' For SO, GI, SR and SP ids the other party is the supplier; for all
                            ' other ids it is the customer. Row 0 is read, so an empty pbstrans
                            ' result throws and fails the whole report through GeneratePDF's
                            ' Catch.
                            If UCase(Mid(TransID, 1, 2)) = "SO" Or UCase(Mid(TransID, 1, 2)) = "GI" Or UCase(Mid(TransID, 1, 2)) = "SR" Or UCase(Mid(TransID, 1, 2)) = "SP" Then
                                If tmpTbl.Columns.Contains("SuppCode") Then custSupp = Trim(tmpTbl.Rows(0).Item("SuppCode") & "")
                            Else
                                If tmpTbl.Columns.Contains("CustCode") Then custSupp = Trim(tmpTbl.Rows(0).Item("CustCode") & "")
                            End If
                            If tmpTbl.Columns.Contains("Area") Then area = Trim(tmpTbl.Rows(0).Item("Area") & "")
                            If tmpTbl.Columns.Contains("BatchNo") Then batch = Val(tmpTbl.Rows(0).Item("BatchNo") & "")
                        End If

                        If UCase(tableName) = "STKTRANS" Then
                            If tmpTbl.Columns.Contains("Part") Then
                                For rows = 0 To tmpTbl.Rows.Count - 1
                                    ' Each "??" in a part code becomes a non-breaking space,
                                    ' Chr(160).
                                    tmpTbl.Rows(rows).Item("Part") = Trim(tmpTbl.Rows(rows).Item("Part") & "").Replace("??", Chr(160))
                                Next
                            End If
                        End If

                        '\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\
                        '\\\\ If _addLines.rdl module is there to ensure that forms are pre-filled with blank lines \\\\
                        '\\\\\ Useful with stock transactions. Can specify max rows. Example Quote. Fix blank line problem \\\\\
                        '\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\
                        If UCase(tableName) = "STKTRANS" Then
                            ' Padding needs _addLines.rdl in the store folder and applies only to
                            ' non-docket layouts; the first line of that file, if non-zero,
                            ' replaces the default of 13.
                            If File.Exists(storeFolder & "\_addLines.rdl") And strPageType <> "Docket" Then
                                Dim maxLines As Integer = 13 'Referenced in _addLines.rdl module - Keep track of max rows wanted on print
                                '\\ Read in file to get maxLines to pre-fill up to - for each print form \\\\
                                Dim fs As FileStream = New FileStream(storeFolder & "\" & "_addLines.rdl", FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
                                Dim sr As StreamReader = New StreamReader(fs)
                                Dim fileLines As Integer = Val(sr.ReadLine() & "")
                                If fileLines <> 0 Then maxLines = fileLines
                                sr.Close()
                                '\\ Add max lines to transaction table for print \\\\
                                For k = 0 To maxLines
                                    If tmpTbl.Rows.Count Mod maxLines <> 0 Then
                                        tmpTbl.Rows.Add(tmpTbl.NewRow())
                                    End If
                                Next
                            End If
                        End If
                        '\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\
                        '\\\\\ Has kit table been populated for transaction lines? Then add kit lines  \\\\
                        '\\\\\ to arrays for proper printing \\\\\
                        '\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\
                        If UCase(tableName) = "STKTRANS" Then
                            If tmpTbl.Columns.Contains("kitpart") Then
                                '\\\\\\ Add kit lines to arrays to cater for multiple line rdls and to fix stock list printing \\\\\\\\\\\\\\\\
                                If Not (tmpTbl.Columns.Contains("rw_kitline")) Then tmpTbl.Columns.Add("rw_kitline", Type.GetType("System.String"))
                                ' Renamed so the location copied onto child lines uses the kit
                                ' naming the later steps test for.
                                If tmpTbl.Columns.Contains("prodlcn") Then tmpTbl.Columns("prodlcn").ColumnName = "kitlcn"
                                Dim col As String = ""
                                Dim lines As New List(Of String)
                                Dim row As Integer = 0
                                '\\\\ Calculate kit qty -- Multiple by original kit qty (base qty) \\\\
                                For row = 0 To tmpTbl.Rows.Count - 1
                                    If Trim(tmpTbl.Rows(row).Item("kitpart") & "") > "" Then
                                        ' Kit quantity is scaled by the parent's supplied
                                        ' quantity, e.g. Supp 3 and KitQty 2 give 6.
                                        If tmpTbl.Columns.Contains("kitqty") Then tmpTbl.Rows(row).Item("KitQty") = Val(tmpTbl.Rows(row).Item("Supp") & "") * Val(tmpTbl.Rows(row).Item("KitQty") & "")
                                    End If
                                Next
                                '\\\\\ Duplicate kit parent lines. Take out kit qty, descr and loc - set rw_kitline to kit_child \\\\\\\
                                row = 0
                                ' On the first row for each Part+Lne key, a copy carrying the kit
                                ' fields is inserted just below it and the kit part is cleared on
                                ' the original, which stays as the parent. Later rows with the
                                ' same key keep their kit part and become children in the next
                                ' loop. The inserted row has no Part, so the loop does not split
                                ' it again.
                                Do While row < tmpTbl.Rows.Count
                                    If Trim(tmpTbl.Rows(row).Item("kitpart") & "") > "" And Trim(tmpTbl.Rows(row).Item("Part") & "") > "" Then
                                        If Not lines.Contains(Trim(tmpTbl.Rows(row).Item("Part") & "") & "Lne:" & Trim(tmpTbl.Rows(row).Item("Lne") & "")) Then
                                            Dim newRow As DataRow = tmpTbl.NewRow()
                                            newRow.Item("lne") = Val(tmpTbl.Rows(row).Item("lne") & "")
                                            newRow.Item("kitpart") = Trim(tmpTbl.Rows(row).Item("kitpart") & "")
                                            tmpTbl.Rows(row).Item("kitpart") = ""
                                            If tmpTbl.Columns.Contains("kitqty") Then newRow.Item("KitQty") = Val(tmpTbl.Rows(row).Item("KitQty") & "")
                                            If tmpTbl.Columns.Contains("kitdescr") Then newRow.Item("kitdescr") = Trim(tmpTbl.Rows(row).Item("kitdescr") & "")
                                            If tmpTbl.Columns.Contains("kitlcn") Then newRow.Item("kitlcn") = Trim(tmpTbl.Rows(row).Item("kitlcn") & "")
                                            tmpTbl.Rows.InsertAt(newRow, row + 1)
                                            lines.Add(Trim(tmpTbl.Rows(row).Item("Part") & "") & "Lne:" & Trim(tmpTbl.Rows(row).Item("Lne") & ""))
                                        End If
                                    End If
                                    row += 1
                                Loop
                                '\\\\ Display kit child lines with extra info in 2 columns - blank out most fields to fit child line text into part column only \\\\\
                                For row = 0 To tmpTbl.Rows.Count - 1
                                    If Trim(tmpTbl.Rows(row).Item("kitpart") & "") > "" Then
                                        For colIdx = 0 To tmpTbl.Columns.Count - 1
                                            col = LCase(tmpTbl.Columns(colIdx).ColumnName)
                                            If InStr(col, "kit", CompareMethod.Text) = 0 And InStr(col, "lne", CompareMethod.Text) = 0 And InStr(col, "Supp", CompareMethod.Text) = 0 Then
                                                tmpTbl.Rows(row).Item(col) = DBNull.Value
                                            End If
                                        Next
                                        tmpTbl.Rows(row).Item("Part") = Chr(160) & " - " & Trim(tmpTbl.Rows(row).Item("kitpart") & "")
                                        ' Both statements after the colon belong to the
                                        ' single-line If, so Ord and Supp are set only when a
                                        ' kitqty column exists.
                                        If tmpTbl.Columns.Contains("kitqty") Then tmpTbl.Rows(row).Item("Ord") = Val(tmpTbl.Rows(row).Item("KitQty") & "") : tmpTbl.Rows(row).Item("Supp") = Val(tmpTbl.Rows(row).Item("KitQty") & "")
                                        If tmpTbl.Columns.Contains("kitdescr") Then tmpTbl.Rows(row).Item("Desc") = "**KIT: " & Trim(tmpTbl.Rows(row).Item("kitdescr") & "")
                                        If tmpTbl.Columns.Contains("kitlcn") Then tmpTbl.Rows(row).Item("Location") = Trim(tmpTbl.Rows(row).Item("kitlcn") & "")
                                        tmpTbl.Rows(row).Item("rw_kitline") = "kit_child"
                                    End If

                                Next
                                '\\\\ Could be used for all repeating lines \\\\
                            End If
                        End If
                        ' Rows are marked for alternating shading: index 0 gets "Whitesmoke",
                        ' index 1 gets "White", and so on.
                        If UCase(tableName) = "STKTRANS" Or UCase(tableName) = "INVPMT" Then
                            If Not (tmpTbl.Columns.Contains("rw_shade")) Then
                                tmpTbl.Columns.Add("rw_shade", Type.GetType("System.String"))
                            End If
                            For lines = 0 To tmpTbl.Rows.Count - 1
                                If lines Mod 2 <> 0 Then
                                    tmpTbl.Rows(lines).Item("rw_shade") = "White"
                                Else
                                    tmpTbl.Rows(lines).Item("rw_shade") = "Whitesmoke"
                                End If
                            Next
                        End If
                        '\\\\\\\\\\\\\\\\ Get product fields \\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\
                        If UCase(tableName) = "STKTRANS" Then
                            ' Any "product_" column is filled from the product table on the server
                            ' by part code.
                            If tmpTbl.Columns.Contains("product_") Then
                                tmpTbl = getProductFields(tmpTbl)
                            End If
                        End If
                        If tmpTbl.Columns.Contains("pmtmethod") Then

                            ' Adds code, name and "code - name" columns, then overwrites pmtmethod
                            ' with the name, e.g. code "5" gives pmtmethodcodename "5 - <name>".
                            ' An error stops the loop and leaves the remaining rows unchanged.
                            Try
                                If Not (tmpTbl.Columns.Contains("pmtmethodcode")) Then
                                    tmpTbl.Columns.Add("pmtmethodcode")
                                End If
                                If Not (tmpTbl.Columns.Contains("pmtmethodname")) Then
                                    tmpTbl.Columns.Add("pmtmethodname")
                                End If
                                If Not (tmpTbl.Columns.Contains("pmtmethodcodename")) Then
                                    tmpTbl.Columns.Add("pmtmethodcodename")
                                End If
                                For lines = 0 To tmpTbl.Rows.Count - 1
                                    tmpTbl.Rows(lines).Item("pmtmethodcode") = Trim(tmpTbl.Rows(lines).Item("pmtmethod") & "")
                                    tmpTbl.Rows(lines).Item("pmtmethodname") = getPaymentName(Trim(tmpTbl.Rows(lines).Item("pmtmethod") & ""))
                                    tmpTbl.Rows(lines).Item("pmtmethodcodename") = Trim(tmpTbl.Rows(lines).Item("pmtmethod") & "") & " - " & Trim(tmpTbl.Rows(lines).Item("pmtmethodname") & "")
                                    tmpTbl.Rows(lines).Item("pmtmethod") = Trim(tmpTbl.Rows(lines).Item("pmtmethodname") & "")
                                Next
                            Catch ex As Exception
                                '\\\\ Ignore error - leave existing print methods in place. \\\\
                            End Try
                        End If

                        ' A copy is added, so the table belongs only to ds.
                        ds.Tables.Add(tmpTbl.Copy())
                        ' Only the first FROM clause of each query is used, and the scan then
                        ' moves to the next CommandText.
                        Exit For
                    End If
                Next
            End If
        Next
        Return ds
    End Function
    Private Function sqlValue(ByVal value As String) As String
        ' Doubles single quotes for use in a quoted SQL literal, e.g. "it's" becomes "it''s"; a
        ' null value becomes an empty string.
        Return Replace(value & "", "'", "''")
    End Function
    ''' <summary>
    ''' Returns folder &amp; "\" &amp; name unchanged, but first checks the normalised full path.
    ''' For folder "C:\store", the name "..\x.rdl" resolves to "C:\x.rdl", which does not start with
    ''' "C:\store\", so it throws. The trailing separator keeps a sibling folder such as "C:\store2"
    ''' from passing.
    ''' </summary>
    Private Function pathInFolder(ByVal folder As String, ByVal name As String) As String
        Dim combined As String = folder & "\" & name
        Dim basePath As String = Path.GetFullPath(folder & "\")
        If Not basePath.EndsWith("\") Then basePath = basePath & Path.DirectorySeparatorChar
        Dim fullPath As String = Path.GetFullPath(combined)
        If Not fullPath.StartsWith(basePath, StringComparison.OrdinalIgnoreCase) Then
            Throw New Exception("File " & name & " is outside folder " & folder)
        End If
        Return combined
    End Function
    '\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\
    '\\\\\ Get Payment method picklist value from index text string from bank of 9 \\\\\\
    '\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\
    Function getPaymentName(ByVal code As String) As String
        Try
            Dim laPaments As New FentaZa.PaymentSourceListing
            Dim result As String = laPaments.getPaymentName(code)
            Return result
        Catch ex As Exception

        End Try
        Return code
    End Function
    ''' <summary>
    ''' Builds a Part-only copy named "Product", adds one column per product_X column, sends it to
    ''' the server with GetXDX keyed on Part, and writes the results back into dt. Result rows are
    ''' paired with dt rows by position, and a row is filled only when the trimmed server Part
    ''' equals dt's Part and that Part sorts after ".".
    ''' </summary>
    Function getProductFields(ByVal dt As DataTable) As DataTable
        Dim partdt As New DataTable
        partdt = dt.Copy()
        '   \\\\\\ Remove unwanted columns to avoid conflict with Prod data \\\\\\\\
        Dim colName As String = ""
        ' Iterates dt's columns while removing from the copy, so the collection being changed is
        ' not the one being enumerated.
        For Each dc As DataColumn In dt.Columns
            colName = LCase(partdt.Columns(dc.ColumnName).ToString)
            If colName <> "part" Then
                partdt.Columns.Remove(dc.ColumnName)
            End If
        Next

        '   \\\\\\ Get extra product values as per select statement \\\\\\\\\\\
        Dim ds As New DataSet
        partdt.TableName = "Product"
        For Each dc As DataColumn In dt.Columns
            colName = LCase(dt.Columns(dc.ColumnName).ToString)
            If InStr(colName, "product_", CompareMethod.Text) > 0 Then
                ' Only the text between the first and second underscore is used, e.g.
                ' "product_descr" gives "descr", and "product_a_b" gives "a".
                partdt.Columns.Add(colName.Split("_")(1))
            End If
        Next
        '\\\\\ Calculate product fields \\\\\
        If dt.Columns.Contains("product_localqty") Then
            ' Stock and customer-order quantities are requested so local quantity can be worked
            ' out from them below.
            If Not (partdt.Columns.Contains("instkqty")) Then partdt.Columns.Add("instkqty")
            If Not (partdt.Columns.Contains("custordqty")) Then partdt.Columns.Add("custordqty")
        End If
        '   \\\\\\ Add product table to dataset for stock \\\\\\\\\\\\\\\\
        Dim dxResults As String = ""
        dxResults = CreateDXFromDataTable(partdt, 0)
        dxResults = dxResults.Replace("&", "^")
        dxResults = dxResults.Replace("<", "`")
        Dim index1 As String = "Part"
        Dim index2 As String = ""
        Dim cmd As String = "f=GetXDX&dxData=" & dxResults & "&lcn=" & pbsDB & "&tablename=" & partdt.TableName & "&index1=" & index1 & "&index2=" & index2
        ds = GetServerData(ServerIP, fnKey(cmd))
        Dim x As Integer
        Try
            For x = 0 To ds.Tables(0).Rows.Count - 1
                If Trim(ds.Tables(0).Rows(x).Item("Part") & "") = dt.Rows(x).Item("Part") And dt.Rows(x).Item("Part") > "." Then
                    For Each dc As DataColumn In dt.Columns
                        colName = LCase(dt.Columns(dc.ColumnName).ToString)
                        If InStr(colName, "product_", CompareMethod.Text) > 0 Then
                            Dim vals As Object = ds.Tables(0).Rows(x).Item(colName.Split("_")(1))
                            ' Double columns get Val of the server value, so null or text becomes
                            ' 0 instead of failing the assignment.
                            If InStr(dc.DataType.ToString, "Double", CompareMethod.Text) > 0 Then
                                vals = Val(ds.Tables(0).Rows(x).Item(colName.Split("_")(1)) & "")
                            End If
                            ' Note text is put on one line: CR and LF become spaces, and double
                            ' spaces are reduced once.
                            If InStr(colName, "product_note", CompareMethod.Text) > 0 Then vals = Trim(CStr(vals & "").Replace(ControlChars.Lf, " ").Replace(ControlChars.Cr, " ").Replace("  ", " "))
                            dt.Rows(x).Item(colName) = vals
                        End If
                        If colName = "product_localqty" Then
                            ' Overrides the value copied just above with in-stock minus
                            ' customer-ordered, e.g. 10 and 3 give 7.
                            dt.Rows(x).Item(colName) = Val(ds.Tables(0).Rows(x).Item("instkqty") & "") - Val(ds.Tables(0).Rows(x).Item("custordqty") & "")
                        End If
                    Next
                End If
            Next
        Catch ex As Exception
            Dim errMethod As String = ex.Message
        End Try
        Return dt
    End Function
    ''' <summary>
    ''' The list holds entries separated by "@", each with fields separated by "|". The first field
    ''' is matched case-insensitively to "DG" or "DD" (asterisks removed), and the match returns
    ''' "second~third", e.g. "DG|A|B@DD|C|D" with "*DD*" gives "C~D". An empty list or no match
    ''' returns "".
    ''' </summary>
    Function getPrinterName(ByVal specialRPT) As Object
        If UCase(specialRPT) = "*DG*" Then specialRPT = "DG"
        If UCase(specialRPT) = "*DD*" Then specialRPT = "DD"
        '\\\\ For default dialog box \\\\
        Dim INIFILEcontent As String = PrinterINIFileFromPeachApp
        Dim screenRows As String() = Nothing
        If INIFILEcontent > "" Then
            screenRows = INIFILEcontent.Split("@")
            For i As Integer = 0 To screenRows.Length - 1
                Dim datafiles As String() = screenRows(i).Split("|")
                If LCase(Trim(datafiles(0)) & "") = LCase(specialRPT) Then
                    Return datafiles(1) & "~" & datafiles(2)
                End If
            Next
        End If
        Return ""
    End Function
    Public Function createTransactionPDFFile(ByVal cmd As String()) As String
        '\\\\\\ If no error message, printFile should contain full file path \\\\\\\\\
        Dim printFile As String = ""
        Dim prepareCallString As String = ""

        ' The caller's array is modified: cmd(1) is resolved under the store folder, which throws
        ' outside it, and cmd(6) is forced to the export folder.
        cmd(1) = pathInFolder(storeFolder, cmd(1))
        '\\\\ Export folder for PDF transaction files \\\\
        cmd(6) = exportFolder
        ' The service takes one "~"-joined string instead of the array.
        prepareCallString = String.Join("~", cmd.ToArray())
        '   \\\\\\ Build print file \\\\\\\\\\\\\\\
        printFile = prs.createTransactionPDFFile(prepareCallString)

        Return printFile
    End Function
End Class
