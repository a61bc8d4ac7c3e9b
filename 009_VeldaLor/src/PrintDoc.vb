' A Windows form turns a tilde-separated print command into a report, fetches its data, and then
' writes a PDF to the export folder, sends it to a printer, or shows it in the ReportViewer.
' readCommand dispatches on the command's first field. The summary handlers take a DataSet from
' FentaZa.PeachReportService and pass it to savePDF or printReport, and getTransData builds one
' through getReportDS from the SQL held in the RDL layout file. The handlers set shared fields
' (ServerIP, rdlFile, PrinterName, strPageType) before printReport reads them, and they report
' progress through CreateSpecialPDFFromRDLEvent. Option Compare Text makes every =, > and InStr
' string comparison here case-insensitive.
Option Compare Text
Imports Microsoft.Reporting.WinForms
Imports System.Data.SqlClient
Imports System.Drawing.Printing
Imports System.IO
Imports System.Xml
''' <summary>
''' previewReport shows this form modally and then disposes it, so an instance survives at most one
''' preview.
''' </summary>
Public Class PrintDoc
    Dim OriginalDefaultPrinterName As String = ""
    ''' <summary>
    ''' pbsDB and pboDB are rebuilt by getReportDS on each call from PbsvbFolder.
    ''' </summary>
    Dim pbsDB As String
    Dim pboDB As String
    Dim PbsvbFolder As String
    ''' <summary>
    ''' The Status string starts with its kind: "progress~" and a message, "error: " and the failing
    ''' DataSet name, or "preview:" and the base name of the PDF just written to the export folder.
    ''' </summary>
    Public Event CreateSpecialPDFFromRDLEvent(ByVal Status As String)

    ''' <summary>
    ''' In getReportDS the first two letters, upper-cased, choose the row filter and the database.
    ''' With "SR" the remainder is read as a batch number.
    ''' </summary>
    Dim TransID As String = ""
    Dim rdlFile As String = ""
    ''' <summary>
    ''' getTransData previews when this is True and prints otherwise.
    ''' </summary>
    Dim PreviewDoc As Boolean = False
    Dim Copies As Integer = 1
    ''' <summary>
    ''' Set from the command's second field by the summary handlers and passed to every server call.
    ''' </summary>
    Dim ServerIP As String = ""
    ''' <summary>
    ''' Sent as the lcn parameter of each getReportDS server request.
    ''' </summary>
    Dim DBLocation As String = ""
    ''' <summary>
    ''' Holds "Portrait", "Landscape" or "Docket". printReport uses it only to turn on landscape for
    ''' files whose names lack "DKT_".
    ''' </summary>
    Dim strPageType As String = "Landscape"
    ''' <summary>
    ''' Filled by savePDF with the last rendered PDF. printReport renders into its own local array
    ''' and leaves this alone.
    ''' </summary>
    Private _PDFBytes() As Byte
    ''' <summary>
    ''' Left empty to use the default printer. Otherwise it holds the POS printer found in
    ''' pbsprint.ini.
    ''' </summary>
    Dim PrinterName As String = ""
    Private Sub PrintDoc_Load(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Load
        Me.ReportViewer1.RefreshReport()
    End Sub

    ''' <summary>
    ''' Exposes the bytes of the PDF most recently made by savePDF.
    ''' </summary>
    Public Property PDFByteArray() As Byte()
        Get
            Return _PDFBytes
        End Get
        Set(ByVal value As Byte())
            _PDFBytes = value
        End Set
    End Property

    ''' <summary>
    ''' Entry point for the form. A command such as "PS~server~possum.rdl" is split on "~", and the
    ''' first field picks the handler. Because text comparison is on, "ps" matches as well. Every
    ''' exception, including those for unknown keywords, ends in a message box, and the cursor is
    ''' restored afterwards.
    ''' </summary>
    Sub readCommand(printStr As String)
        Me.Cursor = Cursors.WaitCursor
        Application.DoEvents()
        showPrintingImage()
        Try
            Dim thisFolder As String = GlobalSettings.storeFolder
            Dim strCmdLine() As String = printStr.Split("~"c)
            ' An empty command splits into one empty field, so this check rejects it before the
            ' dispatch reads the field.
            If printStr = "" Then
                Throw New ArgumentException("!No printing command detected...")
            End If
            Dim rptName As String = strCmdLine(0)
            If rptName = "TS" Then ' Trading Summary
                Me.Text = "Trading Summary"
                showTradingSummary(strCmdLine)
                hidePrintingImage()
            ElseIf rptName = "PS" Then ' POS Summary
                Me.Text = "POS Summary"
                showPOSSummary(strCmdLine)
                hidePrintingImage()
            ElseIf rptName = "DS" Then ' DKT Summary
                Me.Text = "DKT Summary"
                showDKTSummary(strCmdLine)
                hidePrintingImage()
            ElseIf rptName = "CD" Then ' Cash Drawer
                Me.Text = "Cash Drawer"
                openCashDrawer(strCmdLine)
                hidePrintingImage()
            ElseIf rptName = "CollDiary" Then ' Collection Diary
                Me.Text = "Collections Diary"
                showCollectionsDiary(strCmdLine)
                hidePrintingImage()
            ElseIf rptName = "CollReport" Then
                Me.Text = "Collections Report"
                showCollectionsReport(strCmdLine)
                hidePrintingImage()
            ElseIf rptName = "CALENDAR" Then
                Me.Text = "Calendar Events"
                showCalendarEvents(strCmdLine)
                hidePrintingImage()
            Else
                Throw New ArgumentException("!Invalid Command Line: " & printStr)
            End If
        Catch ex As Exception
            ' This class raises its own errors with a leading "!" marker, and they are shown here
            ' unchanged.
            MsgBox(ex.Message, vbExclamation)
            hidePrintingImage()
        End Try
        Me.Cursor = Cursors.Default
    End Sub


    ''' <summary>
    ''' The RDL file must exist before getReportDS reads it as XML. The DataSet is then either
    ''' previewed or printed, depending on PreviewDoc.
    ''' </summary>
    Private Sub getTransData()
        ' Show Report ...
        If IO.File.Exists(rdlFile) = False Then
            Throw New ArgumentException("!Report File Not Found: " & rdlFile)
        End If
        Dim ds As New DataSet
        ds = getReportDS(rdlFile)
        If PreviewDoc = True Then
            previewReport(ds, rdlFile, False)
        Else
            printReport(ds, rdlFile, PreviewDoc)
        End If
    End Sub

    ''' <summary>
    ''' Loads the RDL as XML. It works out the page type from PageHeight against PageWidth, then
    ''' runs each CommandText query in turn. Each query gets a filter tied to TransID, is sent to
    ''' the server, is post-processed, and is added as a table named after the first table following
    ''' " from". Values taken from a PBSTRANS result (cust, area, batchNo) filter the queries that
    ''' come after it, so the order of the datasets in the RDL matters.
    ''' </summary>
    Public Function getReportDS(reportFileName As String) As DataSet
        Dim ds As New DataSet
        Dim st_desc As String = UCase(Mid(TransID, 1, 2))
        Dim cust As String = ""
        Dim cmd As String = ""
        Dim db As String = ""
        Dim dbTbl As String = ""
        Dim area As String = ""
        Dim batchNo As Integer = 0
        pbsDB = PbsvbFolder & "\Pbs.mdb"
        pboDB = PbsvbFolder & "\Pbo.mdb"
        Dim doc As XmlDocument = New XmlDocument
        doc.LoadXml(IO.File.ReadAllText(reportFileName))
        Dim nodeList As XmlNodeList = doc.GetElementsByTagName("CommandText")
        Dim dbFieldNodeList As XmlNodeList = doc.GetElementsByTagName("DataSourceName")
        Dim PageHeight As XmlNodeList = doc.GetElementsByTagName("PageHeight")
        Dim PageWidth As XmlNodeList = doc.GetElementsByTagName("PageWidth")
        ' Val reads the leading number, so "29.7cm" gives 29.7, stored as 30. With height 29.7cm
        ' and width 21cm, 30 > 21 gives Portrait. Equal sizes give Landscape.
        Dim rdl_ht As Integer = Val(PageHeight.Item(0).ChildNodes(0).Value.ToString & "")
        Dim rdl_wd As Integer = Val(PageWidth.Item(0).ChildNodes(0).Value.ToString & "")
        If rdl_ht > rdl_wd Then
            strPageType = "Portrait"
        Else
            strPageType = "Landscape"
        End If

        ' A layout file whose name contains "dkt_" is always a Docket, whatever its page size.
        If InStr(LCase(reportFileName), "dkt_", CompareMethod.Text) > 0 Then
            strPageType = "Docket"
        End If


        Dim i = 0
        For Each reportlist As XmlNode In nodeList
            ' get the xml element
            cmd = Trim(reportlist.ChildNodes(0).InnerText & "").Replace(vbCr, " ").Replace(vbLf, " ")
            ' The data source is matched by position, so the Nth DataSourceName goes with the Nth
            ' CommandText.
            db = dbFieldNodeList.Item(i).ChildNodes(0).InnerText
            i = i + 1
            Dim indx As Integer = 0
            Dim j As Integer = 0
            Dim tbl As String = ""
            Dim dt As New DataTable
            Dim AND_str As String = " and "
            ' When the query has no " where ", the first added condition has to open the WHERE
            ' clause instead of joining it with " and ".
            If InStr(cmd, LCase(" where "), CompareMethod.Text) = 0 Then AND_str = " where "
            If InStr(cmd, LCase(" from"), CompareMethod.Text) > 0 Then
                For j = 1 To cmd.Length - 1
                    ' indx points just past "from". The loop widens j until it reaches a space or
                    ' the end of the text. For "select * from customer where x", Mid(cmd, indx, j)
                    ' gives " customer", which trims to "customer".
                    indx = InStr(cmd, LCase(" from"), CompareMethod.Text) + 5
                    If Mid(cmd, indx + j, 1) = " " Or Mid(cmd, indx + j, 1) = "" Then
                        tbl = Trim(Mid(cmd, indx, j))
                        tbl = tbl.Replace("(", "")
                        tbl = tbl.Replace(",", "")
                        ' This test looks at the whole query text, not only tbl, so any query that
                        ' mentions pbstrans gets the pbstrans filter. The tail returned by
                        ' cutSqlTail is appended after the new condition.
                        If InStr(cmd, "pbstrans", CompareMethod.Text) > 0 Then
                            Dim sqlTail As String = cutSqlTail(cmd)
                            If st_desc = "SR" Then
                                ' For TransID "SR1024", removing "SR" and taking Val leaves
                                ' batchno = 1024.
                                cmd = cmd & AND_str & " pbstrans.batchno = " & Val(UCase(TransID).Replace("SR", "")) & sqlTail
                            Else
                                cmd = cmd & AND_str & " pbstrans.id = '" & SqlText(TransID) & "'" & sqlTail
                            End If
                        ElseIf InStr(cmd, "stktrans", CompareMethod.Text) > 0 Then
                            Dim sqlTail As String = cutSqlTail(cmd)
                            cmd = cmd & AND_str & " stktrans.id = '" & SqlText(TransID) & "'" & sqlTail
                        ElseIf UCase(tbl) = "SUPPLIER" Then
                            cmd = cmd & AND_str & " supplier.suppcode = '" & SqlText(cust) & "'"
                        ElseIf UCase(tbl) = "CUSTOMER" Then
                            cmd = cmd & AND_str & " customer.custcode = '" & SqlText(cust) & "'"
                        ElseIf UCase(tbl) = "VEHICLE" Then
                            cmd = cmd & AND_str & " vehicle.rego = '" & SqlText(cust) & "'"
                        ElseIf UCase(tbl) = "INVPMT" Then
                            ' A batch number taken from the transaction row takes priority.
                            ' Without one, payments are matched by reference and party code.
                            If batchNo > 0 Then
                                cmd = cmd & AND_str & " invpmt.batch = " & batchNo
                            Else
                                cmd = cmd & AND_str & " invpmt.reference = '" & SqlText(TransID) & "' and invpmt.custsupp = '" & SqlText(cust) & "'"
                            End If
                        ElseIf UCase(tbl) = "CSGNAREA" Then
                            ' No area filter is added when the transaction gave no area.
                            If area > "" Then
                                cmd = cmd & AND_str & " area = '" & SqlText(area) & "'"
                            End If
                        End If
                        Dim cmdSql As String = cmd
                        ' The SQL sits inside a request string whose parameters are split by "&",
                        ' so an ampersand or "<" in the SQL is swapped for another character
                        ' first.
                        cmdSql = cmdSql.Replace("&", "^").Replace("<", "`")
                        Dim _usePBO As Boolean = False
                        If LCase(db) = "pbo" Then
                            _usePBO = True
                        End If
                        ' Order-type transactions (CO, SO, QT) read their PBSTRANS and STKTRANS
                        ' rows from pbo.mdb, even when the data source says otherwise.
                        If (UCase(tbl) = "PBSTRANS" Or UCase(tbl) = "STKTRANS") AndAlso (st_desc = "CO" Or st_desc = "SO" Or st_desc = "QT") Then
                            _usePBO = True
                        End If
                        Dim sql As String = "f=getpbsdatadx&sql=" & cmdSql & "&lcn=" & DBLocation & "&db=" & "pbs.mdb" & "&maxrec=&typData=true&serverIP="
                        If _usePBO Then
                            sql = "f=getpbsdatadx&sql=" & cmdSql & "&lcn=" & DBLocation & "&db=" & "pbo.mdb" & "&maxrec=&typData=true&serverIP="
                        End If
                        ' The request goes through GlobalSettings.fnKey before it is sent, and
                        ' only the first returned table is used.
                        dt = (NetObj.GetServerData(ServerIP, GlobalSettings.fnKey(sql))).Tables(0)
                        ' ReportDataSource binds by name, so the RDL dataset names must match
                        ' these table names.
                        dt.TableName = tbl
                        If UCase(tbl) = "PBSTRANS" Then
                            ' For SO, GI and SP transactions the party is a supplier, and for the
                            ' rest it is a customer. These lines read row 0, so the transaction
                            ' query must return a row.
                            If UCase(Mid(TransID, 1, 2)) = "SO" Or UCase(Mid(TransID, 1, 2)) = "GI" Or UCase(Mid(TransID, 1, 2)) = "SP" Then
                                If dt.Columns.Contains("SuppCode") Then cust = Trim(dt.Rows(0).Item("SuppCode") & "")
                            Else
                                If dt.Columns.Contains("CustCode") Then cust = Trim(dt.Rows(0).Item("CustCode") & "")
                            End If
                            If dt.Columns.Contains("Area") Then area = Trim(dt.Rows(0).Item("Area") & "")
                            If dt.Columns.Contains("BatchNo") Then batchNo = Val(dt.Rows(0).Item("BatchNo") & "")
                        End If
                        If UCase(tbl) = "STKTRANS" Then
                            If IO.File.Exists(GlobalSettings.storeFolder & "\_addLines.rdl") = True And strPageType <> "Docket" Then
                                Dim dtLines As Integer = 13
                                Dim frs As System.IO.FileStream = New System.IO.FileStream(GlobalSettings.storeFolder & "\_addLines.rdl", IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.ReadWrite)
                                Dim sr As System.IO.StreamReader = New System.IO.StreamReader(frs)
                                Dim fileLines As Integer = Val(sr.ReadLine() & "")
                                If fileLines <> 0 Then dtLines = fileLines
                                sr.Close()
                                ' Pads the stock lines up to a whole multiple of the count in the
                                ' first line of _addLines.rdl, which defaults to 13. For example,
                                ' 5 rows become 13 and 14 rows become 26. An empty table stays
                                ' empty. A first line that reads as 0 keeps 13.
                                For k = 0 To dtLines
                                    If dt.Rows.Count Mod dtLines <> 0 Then dt.Rows.Add(dt.NewRow)
                                Next
                            End If
                        End If
                        ' Alternate shading for the report: rows 0, 2, 4 get Whitesmoke and rows
                        ' 1, 3, 5 get White. Padding rows are shaded too.
                        If UCase(tbl) = "STKTRANS" Or UCase(tbl) = "INVPMT" Then
                            If Not dt.Columns.Contains("rw_shade") Then dt.Columns.Add("rw_shade", Type.GetType("System.String"))
                            For k = 0 To dt.Rows.Count - 1
                                If k Mod 2 <> 0 Then
                                    dt.Rows(k).Item("rw_shade") = "White"
                                Else
                                    dt.Rows(k).Item("rw_shade") = "Whitesmoke"
                                End If
                            Next
                        End If
                        ' The returned table still belongs to the server's DataSet, and a
                        ' DataTable can belong to only one DataSet, so a copy is added.
                        ds.Tables.Add(dt.Copy)
                        ' Only the first table name after " from" is used for each query.
                        Exit For
                    End If
                Next
            End If
        Next

        Return ds
    End Function

    ''' <summary>
    ''' Concatenating with "" turns Nothing into an empty string, and each single quote is doubled,
    ''' so "O'Neil" becomes "O''Neil" inside a SQL literal.
    ''' </summary>
    Private Function SqlText(value As String) As String
        Return (value & "").Replace("'", "''")
    End Function

    ''' <summary>
    ''' Expects "TS~serverIP~description~layout.rdl". A DataSet whose name starts with "!" marks a
    ''' service failure. The output name is the layout name in lower case without ".rdl", so
    ''' "Trading.RDL" is written as trading.pdf.
    ''' </summary>
    Private Sub showTradingSummary(cmd() As String)
        RaiseEvent CreateSpecialPDFFromRDLEvent("progress~Preparing: Trading Summary")
        ServerIP = cmd(1)
        Dim sDescr As String = cmd(2)
        rdlFile = GlobalSettings.storeFolder & "\" & cmd(3)
        If IO.File.Exists(rdlFile) = False Then
            Throw New ArgumentException("!Report File Not Found: " & rdlFile)
        End If
        Dim ds As New DataSet
        Dim pr As New FentaZa.PeachReportService
        RaiseEvent CreateSpecialPDFFromRDLEvent("progress~Generating: Trading Summary")
        ds = pr.getTradingSummaryDS(ServerIP, sDescr)
        If Mid(ds.DataSetName, 1, 1) = "!" Then
            RaiseEvent CreateSpecialPDFFromRDLEvent("error: " & ds.DataSetName)
            Throw New Exception(ds.DataSetName)
        End If
        Dim fileName1 As String = LCase(cmd(3)).Replace(".rdl", "")
        savePDF(ds, rdlFile, True, fileName1)
        RaiseEvent CreateSpecialPDFFromRDLEvent("preview:" & fileName1)
    End Sub

    ''' <summary>
    ''' Expects "PS~serverIP~layout.rdl" and follows the same failure check and PDF naming as the
    ''' trading summary.
    ''' </summary>
    Private Sub showPOSSummary(cmd() As String)
        RaiseEvent CreateSpecialPDFFromRDLEvent("progress~Preparing: POS Summary")
        ServerIP = cmd(1)
        rdlFile = GlobalSettings.storeFolder & "\" & cmd(2)
        If IO.File.Exists(rdlFile) = False Then
            Throw New ArgumentException("!Report File Not Found: " & rdlFile)
        End If
        Dim ds As New DataSet
        RaiseEvent CreateSpecialPDFFromRDLEvent("progress~Generating: POS Summary")
        Dim pr As New FentaZa.PeachReportService
        ds = pr.getPOSSummaryDS(ServerIP)
        If Mid(ds.DataSetName, 1, 1) = "!" Then
            RaiseEvent CreateSpecialPDFFromRDLEvent("error: " & ds.DataSetName)
            Throw New Exception(ds.DataSetName)
        End If
        Dim fileName1 As String = LCase(cmd(2)).Replace(".rdl", "")
        savePDF(ds, rdlFile, True, fileName1)
        RaiseEvent CreateSpecialPDFFromRDLEvent("preview:" & fileName1)
    End Sub

    ''' <summary>
    ''' The layout file is fixed. Field 2 names the output PDF, and fields 3 onward are joined back
    ''' with "~" into the filter. For example, "CollDiary~x~diary~A~B" gives filter "A~B" and
    ''' diary.pdf. With fewer than three fields the join throws, and readCommand reports the error.
    ''' </summary>
    Private Sub showCollectionsDiary(cmd() As String)
        RaiseEvent CreateSpecialPDFFromRDLEvent("progress~Preparing: Collections Diary")
        Dim filter1 As String = String.Join("~", cmd, 3, cmd.Length - 3)
        rdlFile = GlobalSettings.storeFolder & "\colldiary.rdl"
        If IO.File.Exists(rdlFile) = False Then
            Throw New ArgumentException("!Report File Not Found: " & rdlFile)
        End If
        Dim ds As New DataSet
        RaiseEvent CreateSpecialPDFFromRDLEvent("progress~Generating: Collections Diary")
        Dim pr As New FentaZa.PeachReportService
        ds = pr.getCollectDiaryDS(filter1)
        If Mid(ds.DataSetName, 1, 1) = "!" Then
            RaiseEvent CreateSpecialPDFFromRDLEvent("error: " & ds.DataSetName)
            Throw New Exception(ds.DataSetName)
        End If
        Dim fileName1 As String = LCase(cmd(2)).Replace(".rdl", "")
        savePDF(ds, rdlFile, True, fileName1)
        RaiseEvent CreateSpecialPDFFromRDLEvent("preview:" & fileName1)
    End Sub
    ''' <summary>
    ''' Same field layout as the diary, but it uses collreport.rdl and the service's
    ''' collection-report query.
    ''' </summary>
    Private Sub showCollectionsReport(cmd() As String)
        RaiseEvent CreateSpecialPDFFromRDLEvent("progress~Preparing: Collections Report")
        Dim filter1 As String = String.Join("~", cmd, 3, cmd.Length - 3)
        rdlFile = GlobalSettings.storeFolder & "\collreport.rdl"
        If IO.File.Exists(rdlFile) = False Then
            Throw New ArgumentException("!Report File Not Found: " & rdlFile)
        End If
        Dim ds As New DataSet
        RaiseEvent CreateSpecialPDFFromRDLEvent("progress~Generating: Collections Report")
        Dim pr As New FentaZa.PeachReportService
        ds = pr.getCollectReportDS(filter1)
        If Mid(ds.DataSetName, 1, 1) = "!" Then
            RaiseEvent CreateSpecialPDFFromRDLEvent("error: " & ds.DataSetName)
            Throw New Exception(ds.DataSetName)
        End If
        Dim fileName1 As String = LCase(cmd(2)).Replace(".rdl", "")
        savePDF(ds, rdlFile, True, fileName1)
        RaiseEvent CreateSpecialPDFFromRDLEvent("preview:" & fileName1)
    End Sub

    Private Sub showCalendarEvents(cmd() As String)

    End Sub

    ''' <summary>
    ''' Reads the POS printer from pbsprint.ini. The text after "^" is split into lines on "@" and
    ''' each line into fields on "|". The first line whose first field is POS supplies its third
    ''' field, so "POS|x|Counter" selects "Counter". Without the ini file there is no "^", and the
    ''' default printer is used.
    ''' </summary>
    Private Sub showDKTSummary(cmd() As String)
        ServerIP = cmd(1)
        rdlFile = GlobalSettings.storeFolder & "\" & cmd(2)
        If IO.File.Exists(rdlFile) = False Then
            Throw New ArgumentException("!Report File Not Found: " & rdlFile)
        End If
        Dim ds As New DataSet
        Dim pr As New FentaZa.PeachReportService
        ds = pr.getDKTSummaryDS(ServerIP)
        If Mid(ds.DataSetName, 1, 1) = "!" Then
            Throw New Exception(ds.DataSetName)
        End If
        Dim printerNames As String = ReadPrinterINIFile()
        PrinterName = ""
        If InStr(printerNames, "^") <> 0 Then
            Dim printerNames1() As String = printerNames.Split("^"c)
            printerNames1 = printerNames1(1).Split("@"c)
            For i = 0 To printerNames1.Length - 1
                Dim prName() As String = printerNames1(i).Split("|"c)
                If prName(0) = "POS" Then
                    PrinterName = prName(2)
                    Exit For
                End If
            Next
        End If
        ' Set before printReport. Margins there still depend on the file name containing "DKT_".
        strPageType = "Docket"
        printReport(ds, rdlFile, False)
    End Sub

    ''' <summary>
    ''' Uses the same POS printer lookup as the docket summary and prints the layout built from the
    ''' cash drawer DataSet.
    ''' </summary>
    Private Sub openCashDrawer(cmd() As String)
        ServerIP = cmd(1)
        rdlFile = GlobalSettings.storeFolder & "\" & cmd(2)
        If IO.File.Exists(rdlFile) = False Then
            Throw New ArgumentException("!Report File Not Found: " & rdlFile)
        End If
        Dim ds As New DataSet
        Dim pr As New FentaZa.PeachReportService
        ds = pr.getOpenCashDrawer(ServerIP)
        If Mid(ds.DataSetName, 1, 1) = "!" Then
            Throw New Exception(ds.DataSetName)
        End If
        Dim printerNames As String = ReadPrinterINIFile()
        PrinterName = ""
        If InStr(printerNames, "^") <> 0 Then
            Dim printerNames1() As String = printerNames.Split("^"c)
            printerNames1 = printerNames1(1).Split("@"c)
            For i = 0 To printerNames1.Length - 1
                Dim prName() As String = printerNames1(i).Split("|"c)
                If prName(0) = "POS" Then
                    PrinterName = prName(2)
                    Exit For
                End If
            Next
        End If
        strPageType = "Docket"
        printReport(ds, rdlFile, True)
    End Sub

    ''' <summary>
    ''' Renders the layout and its tables to PDF in memory and hands the bytes to the Winnovative
    ''' PdfPrint component under the global license key. The result is always True.
    ''' </summary>
    Public Function printReport(ds As DataSet, reportFileName As String, previewYN As Boolean)
        Dim rvdoc As LocalReport = New LocalReport()
        rvdoc.ReportPath = reportFileName
        Dim dt0 As DataTable = New DataTable
        For t = 0 To ds.Tables.Count - 1
            Dim dsName As String = ds.Tables(t).TableName
            dt0 = ds.Tables(t)
            rvdoc.DataSources.Add(New ReportDataSource(dsName, dt0))
        Next
        Dim PDFBytes() As Byte = rvdoc.Render("PDF", "", Nothing, Nothing, Nothing, Nothing, Nothing)

        Dim pdf_printer As New Winnovative.PdfPrint.PdfPrint
        pdf_printer.LicenseKey = GlobalSettings.GlobalPDFDocLicenseKey
        ' An empty name sorts below ".", so the printer's default stays in place.
        If PrinterName > "." Then
            pdf_printer.PrinterSettings.PrinterName = PrinterName
        End If
        ' Docket layouts print edge to edge. Other layouts get margins of 40 hundredths of an inch
        ' on each side.
        If InStr(UCase(reportFileName), "DKT_", CompareMethod.Text) > 0 Then
            pdf_printer.DefaultPageSettings.Margins = New System.Drawing.Printing.Margins(0, 0, 0, 0)
        Else
            If strPageType = "Landscape" Then pdf_printer.DefaultPageSettings.Landscape = True
            pdf_printer.DefaultPageSettings.Margins = New System.Drawing.Printing.Margins(40, 40, 40, 40)
        End If
        ' The print job is named after the layout file: "...\dkt_pos.rdl" becomes "FentaZa
        ' dkt_pos".
        pdf_printer.DocumentName = "FentaZa " & reportFileName.Split("\"c)(reportFileName.Split("\"c).Length - 1).Replace(".rdl", "").Replace(".RDL", "")
        pdf_printer.PrinterSettings.Copies = Copies
        pdf_printer.Print(PDFBytes)

        Return True
    End Function


    ''' <summary>
    ''' Rebinds the viewer from scratch, so tables from an earlier report do not linger. ShowDialog
    ''' blocks until the user closes the preview, and then the form is disposed.
    ''' </summary>
    Public Function previewReport(ds As DataSet, reportFileName As String, Optional zoomWholePage As Boolean = False)
        ReportViewer1.Reset()
        ReportViewer1.LocalReport.DataSources.Clear()
        ReportViewer1.LocalReport.ReportPath = reportFileName
        ReportViewer1.ProcessingMode = ProcessingMode.Local
        ReportViewer1.SetDisplayMode(Microsoft.Reporting.WinForms.DisplayMode.PrintLayout)
        If zoomWholePage Then
            ReportViewer1.ZoomMode = ZoomMode.FullPage
        Else
            ReportViewer1.ZoomMode = ZoomMode.Percent
        End If
        Dim dsName As String
        Dim dt0 As New DataTable
        For t = 0 To ds.Tables.Count - 1
            dsName = ds.Tables(t).TableName
            dt0 = ds.Tables(t)
            ReportViewer1.LocalReport.DataSources.Add(New ReportDataSource(dsName, dt0))
        Next
        Me.ReportViewer1.RefreshReport()
        Me.Cursor = Cursors.Default
        Me.BringToFront()
        Me.Focus()
        Me.Select()
        Me.ShowDialog()
        Me.Dispose()
        Return True
    End Function

    ''' <summary>
    ''' The PDF is kept in _PDFBytes for PDFByteArray and written to the export folder as flename
    ''' plus ".pdf", replacing any file of that name.
    ''' </summary>
    Public Function savePDF(ds As DataSet, reportFileName As String, previewYN As Boolean, flename As String)
        Dim rvdoc As LocalReport = New LocalReport()
        rvdoc.ReportPath = reportFileName
        Dim dsName As String
        Dim dt0 As New DataTable
        For t = 0 To ds.Tables.Count - 1
            dsName = ds.Tables(t).TableName
            dt0 = ds.Tables(t)
            rvdoc.DataSources.Add(New ReportDataSource(dsName, dt0))
        Next
        _PDFBytes = rvdoc.Render("PDF", "", Nothing, Nothing, Nothing, Nothing, Nothing)
        File.WriteAllBytes(GlobalSettings.exportFolder & "\" & flename & ".pdf", _PDFBytes)
        Return True
    End Function
    ''' <summary>
    ''' "*DG*" and "*DD*" are aliases for two report names. The lookup refreshes the printer list,
    ''' searches the "|"-separated entries before the first "@", and returns "file~printer" for the
    ''' first entry whose name matches without regard to case. It returns an empty string when none
    ''' matches.
    ''' </summary>
    Public Function getPrinterName(specialRPT)

        If UCase(specialRPT) = "*DG*" Then specialRPT = "Dangerous Goods"
        If UCase(specialRPT) = "*DD*" Then specialRPT = "Delivery Docket"

        Dim RptName() As String
        Dim prName As String
        Dim i As Integer

        ReadPrinterINIFile()
        prName = GlobalSettings.PublicPrinterNames
        Dim fname() As String = prName.Split("@"c)
        fname = fname(0).Split("|"c)
        ' search for printer name
        For i = 0 To fname.Length - 1
            ' each rptname consists of: ReportName~filename~printername
            RptName = fname(i).Split("~"c)
            If LCase(Trim(RptName(0)) & "") = LCase(specialRPT) Then
                Return RptName(1) & "~" & RptName(2)
            End If
        Next
        Return ""
    End Function


    ''' <summary>
    ''' These four methods only pump pending window messages, so the form can repaint during long
    ''' work.
    ''' </summary>
    Public Sub showPrintingImage()
        Application.DoEvents()
    End Sub

    Public Sub hidePrintingImage()
        Application.DoEvents()
    End Sub
    Public Sub showPrintingError(msg)
        Application.DoEvents()
    End Sub
    Public Sub hidePrintingError()
        Application.DoEvents()
    End Sub
    ''' <summary>
    ''' Rebuilds a column with a new type in the same position. Each value goes through
    ''' Convert.ChangeType, so "12" becomes 12 for Int32. Values that fail to convert, including
    ''' DBNull, are left as DBNull. It returns False when the column is missing or the rebuild
    ''' fails, and True when the column already had that type.
    ''' </summary>
    Public Function ChangeDataTableColumnDataType(ByVal i_dtTable As DataTable, ByVal i_sColumnName As String, ByVal i_oNewType As Type) As Boolean
        If i_dtTable.Columns.Contains(i_sColumnName) = False Then
            Return False
        End If
        Dim colOld As DataColumn = i_dtTable.Columns(i_sColumnName)
        If colOld.DataType Is i_oNewType Then
            Return True
        End If
        Try
            Dim colNew As DataColumn = New DataColumn("$temporary^", i_oNewType)
            i_dtTable.Columns.Add(colNew)
            colNew.SetOrdinal(i_dtTable.Columns.IndexOf(colOld))
            For Each drRow As DataRow In i_dtTable.Rows
                Try
                    drRow("$temporary^") = Convert.ChangeType(drRow(i_sColumnName), i_oNewType)
                Catch
                End Try
            Next
            i_dtTable.Columns.Remove(i_sColumnName)
            colNew.ColumnName = i_sColumnName
        Catch ex As Exception
            Return False
        End Try
        Return True
    End Function

    Private Sub ReportViewer1_Load(sender As Object, e As EventArgs) Handles ReportViewer1.Load

    End Sub
    ''' <summary>
    ''' Builds the shared printer string as "%default" and, when pbsprint.ini exists, appends "^"
    ''' and the file's lines joined by "@". Lines "A|1|P1" and "B|2|P2" give "%Def^A|1|P1@B|2|P2".
    ''' When reading fails it returns "", but the installed-printer part is still stored.
    ''' </summary>
    Public Function ReadPrinterINIFile() As String
        '****************************************************************************
        'Function       :   ReadPrinterINIFile()
        'Purpose        :   Reads in the printer names from the printer ini file
        '****************************************************************************
        GlobalSettings.PublicPrinterNames = getInstalledPrinters()
        Dim scrFiles As String = GlobalSettings.storeFolder & "\pbsprint.ini"
        If IO.File.Exists(scrFiles) Then
            Dim fsr As System.IO.FileStream = New System.IO.FileStream(scrFiles, IO.FileMode.Open, IO.FileAccess.ReadWrite, IO.FileShare.ReadWrite)
            Dim sr As System.IO.StreamReader = New System.IO.StreamReader(fsr)
            Try
                Dim scrContent As String = ""
                Do While sr.Peek() > 0
                    If scrContent > "" Then
                        scrContent = scrContent & "@"
                    End If
                    scrContent = scrContent & sr.ReadLine()
                Loop
                GlobalSettings.PublicPrinterNames = GlobalSettings.PublicPrinterNames & "^" & scrContent
            Catch ex As Exception
                Return ""
            End Try
            sr.Close()
            fsr.Close()
        End If
        Return GlobalSettings.PublicPrinterNames
    End Function

    ''' <summary>
    ''' A new PrinterSettings reports the default printer, so the result holds only that one name
    ''' after "%". It returns "" when the printer query throws.
    ''' </summary>
    Public Function getInstalledPrinters() As String
        Try
            Dim instPrinters As String = ""
            Dim defaultPrinter As New System.Drawing.Printing.PrinterSettings
            Dim sDefaultPrinterName As String = defaultPrinter.PrinterName
            instPrinters = instPrinters & "%" & sDefaultPrinterName
            Return instPrinters
        Catch ex As Exception
            Return ""
        End Try
    End Function

End Class
