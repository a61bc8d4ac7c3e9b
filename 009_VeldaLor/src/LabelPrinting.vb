' Prints product and shelf labels: it turns a list of parts into report rows and sends rendered
' RDL reports to a printer. printRDL first parses the command array into the shared fields. Then,
' for each report file, getReportDS queries the server and builds rows with prices and barcode
' images, and prepareDSForPrinting repeats the rows by label quantity and can pair them side by
' side. printReport prints them as PDF, or printReportImage prints EMF pages through Export,
' CreateStream and PrintPage. Because the parsed fields, page streams and page index are instance
' state, printRDL must run first and calls on one instance must not overlap. Option Compare Text
' makes every =, > and InStr string test here case-insensitive, so "AUTO" matches "auto".
Option Compare Text

Imports System.Drawing.Printing
Imports System.Drawing.Imaging
Imports Winnovative.PdfPrint

Public Class LabelPrinting

    ''' <summary>
    ''' Raised by printRDL with "Preparing ... ", "Printing Labels..." and "Success" in turn, or
    ''' once with an error text that starts with "!"; callers get no other result.
    ''' </summary>
    Public Event LabelPrintingEvent(Status As String)
    Public Event CPEvents(Status As String)

    Dim pbsDB As String
    Dim pboDB As String
    ''' <summary>
    ''' Full paths built by printRDL from the store folder and cmd(4), each made to contain ".rdl";
    ''' both hold the same path when cmd(4) names one file.
    ''' </summary>
    Dim labRDLFile As String = ""
    Dim shelfRDLFile As String = ""
    ''' <summary>
    ''' Used as the printer copy count by both print paths; nothing in this class changes it from 1.
    ''' </summary>
    Dim Copies As Integer = 1
    Dim ServerIP As String = ""
    Dim DBLocation As String = ""
    Dim PrinterName As String = ""
    ''' <summary>
    ''' Overwritten by printReportImage from the report's page size before it sets landscape or
    ''' portrait on the print document.
    ''' </summary>
    Dim strPageType As String = "Landscape"
    Dim PrinterINIFileFromPeachApp As String = ""
    Dim PublicPrinterNames As String = ""
    Dim parentParams As String = ""
    ''' <summary>
    ''' Checked as "auto", "shelf" or "product" by printRDL and prepareDSForPrinting; a "bulkprint"
    ''' command replaces it with field 20 of the bulk parameters.
    ''' </summary>
    Dim labelType As String = ""
    Dim CurrPart As String = ""
    ''' <summary>
    ''' Pipe-separated "part^qty" pairs, e.g. "A1^3|B2^1"; getReportDS builds one row per pair and
    ''' takes LabQty from the pair in the same position.
    ''' </summary>
    Dim PartList As String = ""

    ''' <summary>
    ''' Filled from cmd(8) as "height^width^dpi"; a value of 0 makes createBarcodeObject and
    ''' getReportDS fall back to height 30, narrow bar width 1 and 100 dpi.
    ''' </summary>
    Dim bcHeight As Integer = 0
    Dim bcWidth As Integer = 0
    Dim bcDPI As Integer = 0
    ''' <summary>
    ''' When True, prepareDSForPrinting merges each pair of label rows into one row with "_2"
    ''' columns for the second label.
    ''' </summary>
    Dim sideBySide As Boolean = False

    ''' <summary>
    ''' When True, price columns are rounded up to the next 0.05 rather than only formatted to two
    ''' decimals.
    ''' </summary>
    Dim roundPrice As Boolean = False

    ''' <summary>
    ''' Non-empty only when the command has more than 11 elements; getReportDS then swaps in the
    ''' customer's own part codes and barcodes.
    ''' </summary>
    Dim custCode As String = ""
    ''' <summary>
    ''' Pipe-separated bulk settings taken from cmd(5); fields 12, 14, 15, 16, 17 and 20 are read by
    ''' getPartsList, getReportDS and printRDL.
    ''' </summary>
    Dim bulkLabelParams As String = ""

    ''' <summary>
    ''' Runs one label job. cmd(1) is the database folder, cmd(2) the label type, cmd(3) the
    ''' printer, cmd(4) the report names, cmd(5) the part list, cmd(6) and cmd(7) the side-by-side
    ''' and rounding flags, cmd(8) the barcode sizes and cmd(9) the server. Exceptions are caught
    ''' and sent through LabelPrintingEvent, not thrown to the caller.
    ''' </summary>
    Public Sub printRDL(ByVal cmd() As String)

        Try
            PrinterINIFileFromPeachApp = PublicPrinterNames
            DBLocation = cmd(1)
            labelType = cmd(2)
            PrinterName = cmd(3)

            ' "prod^shelf" yields separate product and shelf reports, e.g. storeFolder\prod.rdl
            ' and storeFolder\shelf.rdl; one name serves both kinds.
            Dim labCodes As String = cmd(4)
            If InStr(cmd(4), "^") > 0 Then
                labRDLFile = GlobalSettings.storeFolder & "\" & labCodes.Split("^")(0)
                shelfRDLFile = GlobalSettings.storeFolder & "\" & labCodes.Split("^")(1)
            Else
                labRDLFile = GlobalSettings.storeFolder & "\" & labCodes
                shelfRDLFile = GlobalSettings.storeFolder & "\" & labCodes
            End If
            ' The extension test looks for ".rdl" anywhere in the path, so a name that already
            ' contains it is left alone.
            If InStr(LCase(labRDLFile), ".rdl") = 0 Then labRDLFile = labRDLFile & ".rdl"
            If InStr(LCase(shelfRDLFile), ".rdl") = 0 Then shelfRDLFile = shelfRDLFile & ".rdl"


            PartList = cmd(5)
            ' CBool on these text fields throws on values it can't convert; the Catch below turns
            ' that into an error event.
            sideBySide = CBool(cmd(6))
            roundPrice = CBool(cmd(7))
            Dim bcParams As String = cmd(8)
            Me.ServerIP = cmd(9)
            custCode = ""
            If cmd.Length > 11 Then
                custCode = cmd(10)
            End If
            ' Split needs at least three "^" parts; fewer makes indexing throw and the job ends
            ' with an error event.
            bcHeight = Val(bcParams.Split("^")(0))
            bcWidth = Val(bcParams.Split("^")(1))
            bcDPI = Val(bcParams.Split("^")(2))
            bulkLabelParams = ""

            Dim custlabCodes As String = ""
            ' For a bulk job, cmd(5) carries the bulk settings instead of a part list. The text
            ' after "^" in the label type is a query that getPartsList turns into the real part
            ' list, and field 20 supplies the real label type. Without a "^", PartList stays as
            ' cmd(5).
            If Mid(labelType, 1, 9) = "bulkprint" Then
                bulkLabelParams = cmd(5)
                If InStr(labelType, "^") <> 0 Then
                    custlabCodes = labelType.Split("^")(1)
                    labelType = bulkLabelParams.Split("|")(20)
                    PartList = Me.getPartsList(custlabCodes, bulkLabelParams)
                End If
            End If

            Dim bothSelAndPrint As Boolean = False
            ' Two reports run only for "auto" with two different files. The product file is
            ' filtered to labprint rows and the shelf file to labretail rows; every other case
            ' runs one report unfiltered ("all").
            If labelType = "auto" And shelfRDLFile <> labRDLFile Then bothSelAndPrint = True


            If bothSelAndPrint Then
                Dim ReportData As New List(Of String)
                ReportData.Add("prod" & "^" & labRDLFile)
                ReportData.Add("shelf" & "^" & shelfRDLFile)

                Dim d As Integer = 0
                Dim reportType As String
                Dim rdlFile As String
                Dim ds As DataSet

                ' An empty result for one report raises "Success" and moves on to the next report.
                ' Any other "!" result throws and skips the remaining reports.
                For d = 0 To ReportData.Count - 1
                    reportType = ReportData(d).Split("^")(0)
                    rdlFile = ReportData(d).Split("^")(1)

                    If Not System.IO.File.Exists(rdlFile) Then Throw New System.Exception("File: " & rdlFile & " does not exist...")
                    RaiseEvent LabelPrintingEvent("Preparing ... ")
                    ds = New DataSet
                    ' getReportDS is called with the filter word, "prod" or "shelf", taken from
                    ' the front of the ReportData entry.
                    ds = Me.getReportDS(rdlFile, reportType) ' can be prod / shelf
                    ds = Me.prepareDSForPrinting(ds)
                    ' Failures come back in DataSetName, not as exceptions: "!Empty" means nothing
                    ' to print; any other "!" text is an error message.
                    If Mid(ds.DataSetName, 1, 1) = "!" Then
                        If ds.DataSetName = "!Empty" Then
                            RaiseEvent LabelPrintingEvent("Success")
                            Continue For
                        Else
                            Throw New System.Exception(ds.DataSetName)
                        End If
                    End If
                    RaiseEvent LabelPrintingEvent("Printing Labels...")
                    ' The marker file in the application base folder switches printing to EMF page
                    ' images; without it, printing goes through a PDF.
                    If Not System.IO.File.Exists(System.AppDomain.CurrentDomain.BaseDirectory & "printReportImage.ini") Then
                        'print from the bin folder ( there is no ini file)
                        Me.printReport(ds, rdlFile)
                    Else
                        Me.printReportImage(ds, rdlFile)
                    End If
                    RaiseEvent LabelPrintingEvent("Success")
                Next

            Else

                Dim reportFile As String = ""
                ' Only "shelf" picks the shelf file; "auto" with matching files, "product" and a
                ' bulk type all use the product file.
                If labelType = "shelf" Then
                    reportFile = shelfRDLFile
                Else
                    reportFile = labRDLFile
                End If
                If Not System.IO.File.Exists(reportFile) Then Throw New System.Exception("File: " & reportFile & " does not exist...")

                RaiseEvent LabelPrintingEvent("Preparing ... ")
                Dim ds As New DataSet
                ds = Me.getReportDS(reportFile, "all")
                ds = Me.prepareDSForPrinting(ds)
                If Mid(ds.DataSetName, 1, 1) = "!" Then
                    If ds.DataSetName = "!Empty" Then
                        RaiseEvent LabelPrintingEvent("Success")
                        Exit Sub
                    Else
                        Throw New System.Exception(ds.DataSetName)
                    End If
                End If
                RaiseEvent LabelPrintingEvent("Printing Labels...")
                If Not System.IO.File.Exists(System.AppDomain.CurrentDomain.BaseDirectory & "printReportImage.ini") Then
                    'print from the bin folder ( there is no ini file)
                    Me.printReport(ds, reportFile)
                Else
                    Me.printReportImage(ds, reportFile)
                End If
                RaiseEvent LabelPrintingEvent("Success")
            End If

        Catch ex As Exception
            ' When the exception has a second-level inner exception, that message replaces the
            ' outer one and gets a "ReportViewer: " prefix, since the report renderer wraps its
            ' errors.
            Dim Err As String = ex.Message
            If Not IsNothing(ex.InnerException) Then
                If Not IsNothing(ex.InnerException.InnerException) Then
                    Err = "ReportViewer: " & ex.InnerException.InnerException.Message.ToString()
                End If
            End If
            RaiseEvent LabelPrintingEvent("!" & Err)
        End Try

    End Sub

    ''' <summary>
    ''' Renders the report to PDF bytes with LocalReport, fed one data source per table named after
    ''' the table. It then prints the bytes with the PDF print component, using zero margins and a
    ''' paper size taken from the printer. It always returns True; failures surface as exceptions to
    ''' printRDL.
    ''' </summary>
    Public Function printReport(ByVal ds As DataSet, ByVal reportFileName As String)
        '6/25/2019 -If file added to bin folder, the code prints it from the bin folder
        ' else if printreportimage.ini is not in bin folder it uses the report view control
        '(not good when doing a lot of items. Start getting "wrong sessionidentifier" message  )

        Dim ReportViewer1 As New Microsoft.Reporting.WinForms.LocalReport


        ReportViewer1.ReportPath = reportFileName


        Dim dcName As String
        Dim rptDataTable As New DataTable

        Dim i = 0
        For i = 0 To ds.Tables.Count - 1
            dcName = ds.Tables(i).TableName
            rptDataTable = ds.Tables(i)
            ' The table names come from the DataSourceName elements of the same RDL in
            ' getReportDS, so they match the names the report expects.
            ReportViewer1.DataSources.Add(New Microsoft.Reporting.WinForms.ReportDataSource(dcName, rptDataTable))
        Next

        Dim warnings As Microsoft.Reporting.WinForms.Warning() = Nothing
        Dim streamids As String() = Nothing
        Dim mimeType As String = Nothing
        Dim encoding As String = Nothing
        Dim extension As String = Nothing


        Dim by1 As Byte() = ReportViewer1.Render("PDF", "", mimeType, encoding, extension, streamids, warnings)
        ReportViewer1.Dispose()

        Dim PDFDoc As PdfPrint = New PdfPrint()
        PDFDoc.LicenseKey = GlobalSettings.GlobalPDFDocLicenseKey

        ' Because of Option Compare Text, an empty name or "." fails this test and the component's
        ' default printer is used.
        If PrinterName > "." Then
            PDFDoc.PrinterSettings.PrinterName = PrinterName
        End If

        PDFDoc.DefaultPageSettings.Margins = New Printing.Margins(0, 0, 0, 0)

        ' The dontsetprinterpage.ini marker in the startup folder skips paper matching, and so
        ' does the default printer. Otherwise the printer's default paper size is matched by exact
        ' height and width in its list of sizes.
        If Not System.IO.File.Exists(System.Windows.Forms.Application.StartupPath & "\dontsetprinterpage.ini") Then
            'set the page to custom
            If Not PDFDoc.PrinterSettings.IsDefaultPrinter Then
                If PDFDoc.PrinterSettings.PaperSizes.Count > 0 Then
                    Dim foundPage As Boolean = False
                    Dim rptheight As Integer = PDFDoc.PrinterSettings.DefaultPageSettings.PaperSize.Height
                    Dim rptWidth As Integer = PDFDoc.PrinterSettings.DefaultPageSettings.PaperSize.Width
                    Dim c As Integer
                    For c = 0 To PDFDoc.PrinterSettings.PaperSizes.Count - 1
                        If PDFDoc.PrinterSettings.PaperSizes(c).Height = rptheight And PDFDoc.PrinterSettings.PaperSizes(c).Width = rptWidth Then
                            'set the number
                            PDFDoc.DefaultPageSettings.PaperSize = PDFDoc.PrinterSettings.PaperSizes(c)
                            foundPage = True
                            Exit For
                        End If
                    Next
                    ' With no exact match, the first paper whose name contains the marker text is
                    ' used. If none has it, the component's own default paper stays.
                    If Not foundPage Then
                        Dim lsName As String = ""
                        Dim c2 As Integer
                        For c2 = 0 To PDFDoc.PrinterSettings.PaperSizes.Count - 1
                            lsName = LCase(PDFDoc.PrinterSettings.PaperSizes(c2).PaperName)
                            If InStr(lsName, "peach") > 0 Then
                                PDFDoc.DefaultPageSettings.PaperSize = PDFDoc.PrinterSettings.PaperSizes(c2)
                                Exit For
                            End If
                        Next
                    End If
                End If
            End If

        End If

        PDFDoc.DocumentName = "FentaZa Label " & CurrPart

        'for each of the copies
        PDFDoc.PrinterSettings.Copies = Copies
        PDFDoc.Print(by1)

        Return True
    End Function

    ''' <summary>
    ''' Builds one table for each query in the RDL. Each query's column list and first table name
    ''' come from simple text parsing. The part list is sent to the server, which returns full rows.
    ''' Rows are filtered by labType ("all", "prod" or "shelf"), customer codes are applied, prices
    ''' are adjusted and barcode images are added. Any other labType gives an empty table.
    ''' </summary>
    Public Function getReportDS(ByVal reportFileName As String, ByVal labType As String) As DataSet

        Dim xsql As String = ""

        Dim ds As New DataSet
        Dim tablename As String = ""

        ' These database paths depend on DBLocation, so printRDL must have set it first.
        pbsDB = Me.DBLocation & "\Pbs.mdb"
        pboDB = Me.DBLocation & "\Pbo.mdb"

        Dim xd As Xml.XmlDocument = New Xml.XmlDocument()

        xd.LoadXml(IO.File.ReadAllText(reportFileName))
        ' The CommandText and DataSourceName lists are paired by position, so the nth query's
        ' table gets the nth data source name.
        Dim xeList As Xml.XmlNodeList = xd.GetElementsByTagName("CommandText")
        Dim xeList2 As Xml.XmlNodeList = xd.GetElementsByTagName("DataSourceName")

        '/////////////////////////need to add tables to DS/////////////////////////////////

        Dim a As Integer = 0
        For Each xn As Xml.XmlNode In xeList
            ' Line breaks become spaces so " from" can be found even when the query spans several
            ' lines.
            xsql = (Trim("" & xn.ChildNodes(0).InnerText)).Replace(vbCr, " ").Replace(vbLf, " ")
            tablename = xeList2.Item(a).ChildNodes(0).InnerText
            a = a + 1
            Dim b As Integer = 0
            Dim k As Integer = 0
            Dim dsTable As String = ""

            If InStr(xsql, LCase(" from")) > 0 Then 'finds the "from" position in the sql statement
                For k = 1 To xsql.Length - 1 'loops until a space is detected in the substring starting after "from"
                    ' b is the position just after "from". The loop grows k until the next
                    ' character is a space or the end of the text. For "select part, price1 from
                    ' product where x", that gives k = 8 and the table name "product".
                    b = InStr(xsql, LCase(" from")) + 5
                    If Mid(xsql, b + k, 1) = " " Or Mid(xsql, b + k, 1) = "" Then
                        dsTable = Trim(Mid(xsql, b, k))

                        dsTable = dsTable.Replace("(", "")
                        dsTable = dsTable.Replace(",", "")

                        ' Removing "select" and splitting on commas turns " part, price1 from
                        ' product" into "part" and "price1 from product". The loop below cuts the
                        ' last field at " from", leaving the columns "part" and "price1".
                        xsql = LCase(xsql).Replace("select", "")


                        Dim flds() As String = xsql.Split(",")
                        Dim cnt As Integer = 0
                        For cnt = 0 To flds.Length() - 1
                            flds(cnt) = Trim(flds(cnt))
                            If InStr(LCase(flds(cnt)), " from") > 0 Then
                                flds(cnt) = Trim(Mid(flds(cnt), 1, InStr(LCase(flds(cnt)), " from")))
                                Exit For
                            End If
                        Next

                        Dim dt As New DataTable
                        dt.TableName = dsTable
                        For cnt = 0 To flds.Length - 1
                            dt.Columns.Add(flds(cnt))
                        Next
                        ' These flag and price columns are added when missing because the filters,
                        ' price logic and prepareDSForPrinting read them by name.
                        If Not dt.Columns.Contains("labprint") Then dt.Columns.Add("labprint")
                        If Not dt.Columns.Contains("labretail") Then dt.Columns.Add("labretail")
                        If Not dt.Columns.Contains("labprice") Then dt.Columns.Add("labprice")
                        If Not dt.Columns.Contains("pricefretail") Then dt.Columns.Add("pricefretail")
                        If Not dt.Columns.Contains("price6") Then dt.Columns.Add("price6")

                        Dim ColToUseForPrice As String = ""
                        Dim subtract10 As Boolean = False
                        Dim addVat As Boolean = False

                        ' Field 15 of the bulk settings names the price column, or "NOPRICE" for
                        ' none. Fields 16 and 17 are the two price flags used further down.
                        If bulkLabelParams > "" Then
                            ColToUseForPrice = bulkLabelParams.Split("|")(15)
                            If UCase(ColToUseForPrice) = "NOPRICE" Then
                                ColToUseForPrice = ""
                            Else
                                ' Letter suffixes map to column numbers, so "Price A" becomes
                                ' "Price1" and "Price F" becomes "Price6".
                                ColToUseForPrice = ColToUseForPrice.Replace(" A", "1")
                                ColToUseForPrice = ColToUseForPrice.Replace(" B", "2")
                                ColToUseForPrice = ColToUseForPrice.Replace(" C", "3")
                                ColToUseForPrice = ColToUseForPrice.Replace(" D", "4")
                                ColToUseForPrice = ColToUseForPrice.Replace(" E", "5")
                                ColToUseForPrice = ColToUseForPrice.Replace(" F", "6")
                                If Not dt.Columns.Contains(ColToUseForPrice) Then dt.Columns.Add(ColToUseForPrice)
                                addVat = CBool(bulkLabelParams.Split("|")(16))
                                subtract10 = CBool(bulkLabelParams.Split("|")(17))
                            End If
                        End If

                        Dim partsListSplit() As String = PartList.Split("|")
                        Dim partQtySplit() As String

                        Dim i1 As Integer = 0
                        For i1 = 0 To partsListSplit.Count - 1
                            Dim nr = dt.NewRow
                            ' The query must have produced a Part column, or this assignment
                            ' throws. Only the part code is sent; the quantities stay in
                            ' partsListSplit.
                            nr("Part") = partsListSplit(i1).Split("^")(0)
                            dt.Rows.Add(nr)
                        Next

                        Dim sqls As String = ""
                        sqls = NetObj.CreateDXFromDataTable(dt, 0)
                        ' "&" and "<" are replaced because "&" separates the fields of the request
                        ' string. Every server request in this class gets the same substitution.
                        sqls = sqls.Replace("&", "^")
                        sqls = sqls.Replace("<", "`")
                        Dim sql As String = "f=GetXDX&dxData=" & sqls & "&lcn=" & Me.DBLocation & "\pbs.mdb&tablename=product&index1=part&index2="

                        Dim ds2 As New DataSet()
                        ds2 = NetObj.GetServerData(Me.ServerIP, GlobalSettings.fnKey(sql))

                        ' The server reports failure through a "!" DataSetName; it is rethrown
                        ' here so printRDL reports it.
                        If Mid(ds2.DataSetName, 1, 1) = "!" Then Throw New System.Exception(ds2.DataSetName)

                        ds2.Tables(0).Columns.Add("LabQty", Type.GetType("System.Single"))
                        'get the qty from the parts list
                        i1 = 0
                        ' Quantities are matched by position, so the server must return exactly
                        ' one row per listed part, in list order.
                        For i1 = 0 To partsListSplit.Count - 1
                            ds2.Tables(0).Rows(i1)("LabQty") = partsListSplit(i1).Split("^")(1)
                        Next

                        dt.Reset()
                        ' The reset table is dropped; dt becomes an empty copy of the server
                        ' table's layout, ready to receive the filtered rows.
                        dt = ds2.Tables(0).Clone


                        If labType = "all" Then
                            dt = ds2.Tables(0).Copy
                        Else
                            If labType = "prod" Then 'add only those set to prod
                                i1 = 0
                                For i1 = 0 To ds2.Tables(0).Rows.Count - 1
                                    ' Comparing the field with True converts it to a Boolean; a
                                    ' DBNull here throws and ends the job with an error event.
                                    If ds2.Tables(0).Rows(i1)("labprint") = True Then
                                        dt.ImportRow(ds2.Tables(0).Rows(i1))
                                    End If
                                Next
                            ElseIf labType = "shelf" Then
                                i1 = 0
                                For i1 = 0 To ds2.Tables(0).Rows.Count - 1
                                    If ds2.Tables(0).Rows(i1)("labretail") = True Then
                                        dt.ImportRow(ds2.Tables(0).Rows(i1))
                                    End If
                                Next
                            End If
                        End If
                        dt.TableName = dsTable

                        ' The customer code's quotes are doubled so it stays one SQL string
                        ' literal.
                        If custCode > "" Then
                            Dim dsCustPrice As New DataSet()
                            xsql = "Select part, custpart, barcode from custprce where custcode = '" & custCode.Replace("'", "''") & "' "
                            xsql = xsql & "and part >'.' and (custpart > '.' or barcode > '.') order by custpart"
                            xsql = xsql.Replace("&", "^").Replace("<", "`")
                            sql = "f=getpbsdatadx&sql=" & xsql & "&lcn=" & Me.DBLocation & "&db=pbs.mdb&maxrec=&typData=true&serverIP=&pagefield=&ownerlock=false"
                            dsCustPrice = NetObj.GetServerData(Me.ServerIP, GlobalSettings.fnKey(sql))
                            If Mid(dsCustPrice.DataSetName, 1, 1) = "!" Then
                                Throw New System.Exception("Error generating Customer Labels: " & dsCustPrice.DataSetName)
                            End If
                            Dim z As Integer = 0
                            Dim z2 As Integer = 0
                            Dim hadBarcode As Boolean = dt.Columns.Contains("barcode")
                            For z = 0 To dt.Rows.Count - 1
                                For z2 = 0 To dsCustPrice.Tables(0).Rows.Count - 1
                                    ' For each label row, the first customer row with the same
                                    ' part code supplies a non-blank CustPart as the new part
                                    ' code. It also supplies a non-blank barcode, but only when
                                    ' the table has a Barcode column.
                                    If Trim("" & dt.Rows(z)("Part") & "") = Trim("" & dsCustPrice.Tables(0).Rows(z2)("Part") & "") Then
                                        If Trim("" & dsCustPrice.Tables(0).Rows(z2)("CustPart") & "") > "" Then dt.Rows(z)("Part") = Trim("" & dsCustPrice.Tables(0).Rows(z2)("CustPart") & "")
                                        If hadBarcode Then If Trim("" & dsCustPrice.Tables(0).Rows(z2)("Barcode") & "") > "" Then dt.Rows(z)("Barcode") = Trim("" & dsCustPrice.Tables(0).Rows(z2)("Barcode") & "")
                                        Exit For
                                    End If
                                Next
                            Next
                        End If

                        ' Order per row: a positive value in the chosen price column replaces
                        ' Price1. A positive Price6 wins over that when PriceFRetail is set.
                        ' Price1 is then multiplied by 1.1 when the bulk flag is set. Last, the
                        ' short price columns are formatted. Price1 must exist in the server table
                        ' for this block to run.
                        If ColToUseForPrice > "" Then
                            Dim ii5 As Integer = 0
                            Dim pfr As Boolean = False
                            If dt.Columns.Contains("PriceFRetail") AndAlso dt.Columns.Contains("Price6") AndAlso dt.Columns.Contains("Price1") Then pfr = True
                            For ii5 = 0 To dt.Rows.Count - 1
                                If ColToUseForPrice > "" Then If Val("" & dt.Rows(ii5)(ColToUseForPrice) & "") > 0 Then dt.Rows(ii5)("Price1") = Val("" & dt.Rows(ii5)(ColToUseForPrice) & "")
                                If pfr Then
                                    If dt.Rows(ii5)("PriceFRetail") = True Then
                                        If Val("" & dt.Rows(ii5)("Price6") & "") > 0 Then dt.Rows(ii5)("Price1") = Val("" & dt.Rows(ii5)("Price6") & "")
                                    End If
                                End If
                                'add the vat
                                If subtract10 Then dt.Rows(ii5)("Price1") = Val("" & dt.Rows(ii5)("Price1") & "") * 1.1
                                For Each dc As DataColumn In dt.Columns
                                    ' Only names of six characters or fewer with "price" in them
                                    ' qualify, such as "price1" and "price6"; "labprice" and
                                    ' "pricefretail" are left untouched.
                                    If InStr(LCase(dc.ColumnName), "price") > 0 And dc.ColumnName.Length < 7 Then
                                        'change to round up to next 5p
                                        If roundPrice Then
                                            ' Rounds up to a multiple of 0.05: 1.23 / 0.05 = 24.6,
                                            ' ceiling 25, times 0.05 gives "1.25"; 1.20 stays
                                            ' "1.20".
                                            dt.Rows(ii5)(dc.ColumnName) = Format(Math.Ceiling(CDec(Val(dt.Rows(ii5)(dc.ColumnName))) / 0.05D) * 0.05D, "0.00") 'round up to next 5p
                                        Else
                                            dt.Rows(ii5)(dc.ColumnName) = Format(Val(dt.Rows(ii5)(dc.ColumnName)), "0.00")
                                        End If
                                    End If
                                Next
                                ' When field 16 of the bulk settings is set, rows whose labprice
                                ' is False get an empty Price1.
                                If addVat Then
                                    If dt.Rows(ii5)("labprice") = False Then dt.Rows(ii5)("Price1") = ""
                                End If
                            Next
                        End If

                        ' The byte-array column holds a PNG for each row with a barcode; report
                        ' images bind to it, and rows without a barcode leave it null.
                        If dt.Columns.Contains("Barcode") Then
                            dt.Columns.Add("barcodeimage", Type.GetType("System.Byte[]"))
                            Dim dpi As Integer = bcDPI
                            If Val(dpi) = 0 Then dpi = 100

                            Dim ii7 As Integer = 0
                            Dim Barcode As String
                            Dim barcodeCode As String
                            Dim ErrMsg As String
                            Dim myBC As Limilabs.Barcode.BaseBarcode
                            For ii7 = 0 To dt.Rows.Count - 1
                                Barcode = Trim("" & dt.Rows(ii7)("Barcode") & "")
                                If Barcode > "" Then
                                    barcodeCode = ""
                                    myBC = Nothing
                                    ' The Alpha128Labels.ini marker in the store folder forces
                                    ' Code 128 for every barcode. Otherwise an all-digit value of
                                    ' 8 or 13 characters with a valid check digit becomes EAN-8 or
                                    ' EAN-13. "12345670" passes; "12345678" fails and falls back
                                    ' to Code 128.
                                    If Not System.IO.File.Exists(GlobalSettings.storeFolder & "\Alpha128Labels.ini") Then
                                        If IsNumeric(Barcode) And (Len(Barcode) = 8 Or Len(Barcode) = 13) Then
                                            If checkBarcodeCheckDigitIsValid(Barcode) Then
                                                myBC = Me.createBarcodeObject(Barcode, Len(Barcode))
                                                barcodeCode = Barcode & "_" & Len(Barcode)
                                            End If
                                        End If
                                    End If
                                    If IsNothing(myBC) Then
                                        myBC = Me.createBarcodeObject(Barcode, 128)
                                        barcodeCode = Barcode & "_128"
                                    End If
                                    Try
                                        ' A render failure is caught per row, so that row keeps no
                                        ' image while the other rows still get theirs.
                                        dt.Rows(ii7)("barcodeimage") = myBC.Render(Limilabs.Barcode.ImageType.Png, dpi, dpi)

                                    Catch ex As Exception
                                        ErrMsg = ex.Message
                                    End Try
                                End If
                            Next
                        End If

                        ' Exit For stops after the first " from" match; one table is added per
                        ' query.
                        ds.Tables.Add(dt.Copy)
                        Exit For
                    End If
                Next
            End If
        Next
        Return ds
    End Function

    ''' <summary>
    ''' Compares the last character with the digit computed from the rest. Any exception, such as a
    ''' non-digit reaching CInt, counts as invalid.
    ''' </summary>
    Public Function checkBarcodeCheckDigitIsValid(ByVal barcode As String) As Boolean
        Try
            Dim cd As Integer = Me.getBarcodeCheckDigit(barcode)
            If Val(Mid(barcode, barcode.Length, 1)) = cd Then
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Standard EAN check digit. For "12345670", dropping the last digit and reversing gives
    ''' "7654321". Odd positions 7+5+3+1 = 16, times 3 = 48. Even positions 6+4+2 = 12. The total is
    ''' 60, already a multiple of 10, so the check digit is 0.
    ''' </summary>
    Public Function getBarcodeCheckDigit(ByVal barcode As String) As Integer
        Dim i As Integer
        Dim k%, TotalOfEvenNumbers%, TotalOfOddNumbers%, TotalOfAllNumbers%, CheckNumber%
        Dim TotalofEven As Integer = 0
        Dim totalOfOdd As Integer = 0
        Dim TotalOfAll As Integer = 0

        barcode = Trim(barcode)
        ' Only 8- and 13-character values lose their last character; other lengths are summed as
        ' given.
        If Len(barcode) = 8 Or Len(barcode) = 13 Then
            'If the EAN has a check digit remove it
            barcode = Mid(barcode, 1, barcode.Length - 1)
        End If
        'Reverse the order of the digits
        Dim prt As String = StrReverse(barcode)
        For i = 1 To Len(prt) Step 2
            TotalofEven = TotalofEven + CInt(Mid(prt, i, 1))
        Next
        'Multiply results by 3
        TotalofEven = TotalofEven * 3
        'Add up every other value starting at position 2
        i = 0
        For i = 2 To Len(prt) Step 2
            totalOfOdd = totalOfOdd + CInt(Mid(prt, i, 1))
        Next
        'Add the results together
        TotalOfAll = TotalofEven + totalOfOdd
        ' Increment total_of_all until it ends with zero (divisible by 10)
        k = TotalOfAll
        ' Steps k up to the next multiple of 10, at most nine times, so CheckNumber is always 0 to
        ' 9.
        Do
            If k Mod 10 = 0 Then Exit Do
            k = k + 1
        Loop
        ' The CheckNumber is the number to add to TotalOfAll so that it
        ' is divisible by 10.
        CheckNumber = k - TotalOfAll
        getBarcodeCheckDigit = CheckNumber
    End Function

    ''' <summary>
    ''' bcType 8 and 13 select EAN-8 and EAN-13; any other value, including 128, keeps Code 128.
    ''' getReportDS has already verified the EAN check digits, so the library is not asked to add a
    ''' checksum.
    ''' </summary>
    Public Function createBarcodeObject(ByVal Barcode As String, ByVal bcType As Integer) As Limilabs.Barcode.BaseBarcode

        Dim bc As Limilabs.Barcode.BaseBarcode = Limilabs.Barcode.BarcodeFactory.GetBarcode(Limilabs.Barcode.Symbology.Code128)
        If bcType = 8 Then
            bc = Limilabs.Barcode.BarcodeFactory.GetBarcode(Limilabs.Barcode.Symbology.EAN8)
        ElseIf bcType = 13 Then
            bc = Limilabs.Barcode.BarcodeFactory.GetBarcode(Limilabs.Barcode.Symbology.EAN13)
        End If
        bc.Number = Barcode
        bc.ChecksumAdd = False
        bc.IsNumberVisible = False
        bc.ForeColor = System.Drawing.Color.Black
        Dim bH = bcHeight
        ' A zero height from cmd(8) falls back to 30; a zero width falls back to a narrow bar
        ' width of 1 below.
        If Val(bH) = 0 Then bH = 30
        If bcType = 128 Then
            Dim bcNote As String = ""
        End If
        bc.Height = bH
        If bc.IsNumberVisible Then
            Dim fh = 0.0
            If Val(fh) = 0 Then fh = 0.3
            bc.FontHeight = fh
        End If


        Dim wd = bcWidth
        If Val(wd) = 0 Then wd = 1
        bc.NarrowBarWidth = wd

        Return bc
    End Function

    ''' <summary>
    ''' Expands table 0 into one row per label to print, then pairs rows when sideBySide is set.
    ''' Failures and empty output are reported in DataSetName, and the dataset returned holds only
    ''' the expanded table.
    ''' </summary>
    Public Function prepareDSForPrinting(ByVal ds As DataSet) As DataSet
        'should get the dataset & depending on the option selected, should have the correct qty.
        'if there is labprint, retail etc, must do that here....
        Dim wrk As New DataTable

        wrk = ds.Tables(0).Copy

        Dim ds2 As New DataTable
        ds2 = wrk.Clone

        Try
            Dim j As Integer = 0
            Dim l As Integer = 0
            Dim dr As DataRow
            For j = 0 To wrk.Rows.Count - 1
                dr = wrk.Rows(j)
                l = 1
                ' "auto" prints LabQty copies for labprint rows and one copy for rows with only
                ' labretail set, and skips rows with neither. "product" prints LabQty copies and
                ' "shelf" prints one. Any other label type adds no rows and ends as "!Empty". With
                ' LabQty 3 a row appears three times; 0 or blank adds none.
                If labelType = "auto" Then
                    If dr("LabPrint") = True Or dr("LabRetail") = True Then
                        If dr("LabPrint") = True Then
                            For l = 0 To Val(dr("LabQty")) - 1
                                ds2.ImportRow(dr)
                            Next
                        ElseIf dr("LabRetail") = True Then
                            'add one
                            ds2.ImportRow(dr)
                        End If
                    End If
                ElseIf labelType = "product" Then
                    For l = 0 To Val(dr("LabQty")) - 1
                        ds2.ImportRow(dr)
                    Next
                ElseIf labelType = "shelf" Then
                    ds2.ImportRow(dr)
                End If
            Next

            'prepare for side by side by adding new 2nd fields
            If ds2.Rows.Count > 0 Then
                ' Even-indexed rows go to the left half and odd ones to the right. With five rows,
                ' rows 0, 2 and 4 become output rows 0 to 2, rows 1 and 3 fill the "_2" columns of
                ' rows 0 and 1, and row 2's "_2" columns stay empty.
                If sideBySide Then
                    Dim dthalf1 As DataTable = ds2.Clone
                    Dim dthalf2 As DataTable = ds2.Clone
                    Dim dr1 As DataRow
                    Dim dr2 As DataRow


                    For j = 0 To ds2.Rows.Count - 1
                        dr = ds2.Rows(j)
                        If j Mod 2 = 0 Then
                            dthalf1.ImportRow(dr)
                        Else
                            dthalf2.ImportRow(dr)
                        End If
                    Next

                    'add some extra fields
                    Dim wrk2 As DataTable = ds2.Clone
                    For Each dc As DataColumn In ds2.Columns
                        wrk2.Columns.Add(dc.ColumnName & "_2", dc.DataType)
                    Next

                    For j = 0 To dthalf1.Rows.Count - 1
                        dr = dthalf1.Rows(j)
                        dr1 = wrk2.NewRow
                        For Each dc As DataColumn In ds2.Columns
                            ' Barcode images are copied as bytes; every other value is trimmed as
                            ' text so both halves carry the same form.
                            If InStr(dc.ColumnName, "barcodeimage") > 0 Then
                                dr1(dc.ColumnName) = dr(dc.ColumnName)
                            Else
                                dr1(dc.ColumnName) = Trim(dr(dc.ColumnName) & "")
                            End If
                        Next
                        wrk2.Rows.Add(dr1)
                    Next

                    For j = 0 To dthalf2.Rows.Count - 1
                        dr = dthalf2.Rows(j)
                        dr2 = wrk2.Rows(j)
                        For Each dc As DataColumn In ds2.Columns
                            If InStr(dc.ColumnName, "barcodeimage") > 0 Then
                                dr2(dc.ColumnName & "_2") = dr(dc.ColumnName)
                            Else
                                dr2(dc.ColumnName & "_2") = Trim(dr(dc.ColumnName) & "")
                            End If
                        Next
                    Next

                    ds2.Reset()
                    ds2 = wrk2.Copy
                End If


            End If
        Catch ex As Exception
            ' Any failure goes into the name with a "!" prefix; printRDL checks it and throws it
            ' as the message.
            ds.DataSetName = "!" & ex.Message
        End Try

        ' "!Empty" is set only when nothing failed, so an error message is never hidden by the
        ' empty marker.
        If ds2.Rows.Count = 0 AndAlso Mid(ds.DataSetName, 1, 1) <> "!" Then
            ds.DataSetName = "!Empty"
        End If

        ds.Reset()
        ds.Tables.Add(ds2)

        Return ds

    End Function

    ''' <summary>
    ''' Looks up a key in the stored printer string, whose "@"-separated entries have the form
    ''' "key|a|b", and returns "a~b". The match ignores case. Keys wrapped in asterisks are reduced
    ''' to the bare key first, and an empty string means no match or no printer data.
    ''' </summary>
    Public Function getPrinterName(ByVal specialRPT)

        If UCase(specialRPT) = "*DG*" Then specialRPT = "DG"
        If UCase(specialRPT) = "*DD*" Then specialRPT = "DD"
        Dim iniString As String = PrinterINIFileFromPeachApp


        Dim x As String
        If iniString > "" Then
            Dim i1 As Integer = 0
            Dim prts() As String = iniString.Split("@")
            Dim val() As String
            For i1 = 0 To prts.Length - 1
                val = prts(i1).Split("|")
                x = LCase(Trim(val(0)) & "")
                If x = LCase(specialRPT) Then
                    Return val(1) & "~" & val(2)
                End If
            Next
        End If

        Return ""

    End Function

    ''' <summary>
    ''' Builds the part list for a bulk job. The query's select list is replaced with the part code
    ''' and stock quantity, keeping everything from " from" onwards. For "select p.part, p.desc from
    ''' product p where x", it sends "Select p.Part, p.instkqty  from product p where x".
    ''' </summary>
    Public Function getPartsList(ByVal sql As String, ByVal params As String) As String
        Dim qty As Integer = 0
        Dim useQty As Boolean = False
        ' Field 12 is the fixed quantity per label and field 14 chooses the stock quantity
        ' instead.
        qty = Val("" & params.Split("|")(12) & "")
        useQty = params.Split("|")(14)

        Dim parts As String = ""
        Dim ds As New DataSet
        Dim xsql As String = ""
        Dim sql2 As String
        Dim dr As DataRow

        ' Queries that mention the consignment table take the stock quantity from it instead of
        ' from p.
        If InStr(LCase(sql), "prodcsgn") > 0 Then
            sql = "Select p.Part, prodcsgn.instkqty " & Mid(sql, InStr(sql, " from ", CompareMethod.Text), sql.Length)
        Else
            sql = "Select p.Part, p.instkqty " & Mid(sql, InStr(sql, " from ", CompareMethod.Text), sql.Length)
        End If
        sql2 = sql.Replace("&", "^").Replace("<", "`")
        xsql = "f=getpbsdatadx&sql=" & sql2 & "&lcn=" & Me.DBLocation & "&db=pbs.mdb&maxrec=&typData=true&serverIP=&pagefield=&ownerlock=false"
        ds = NetObj.GetServerData(Me.ServerIP, GlobalSettings.fnKey(xsql))
        If Mid(ds.DataSetName, 1, 1) = "!" Then
            Throw New System.Exception("Error generating Labels: " & ds.DataSetName)
        End If


        Dim i As Integer = 0

        For i = 0 To ds.Tables(0).Rows.Count - 1
            dr = ds.Tables(0).Rows(i)
            ' Blank part codes and codes containing "??" are skipped. The result looks like
            ' "A1^5|B2^5" with a fixed quantity of 5, or uses each row's InStkQty.
            If Trim("" & dr("Part") & "") > "" And InStr(Trim("" & dr("Part") & ""), "??") = 0 Then
                If parts > "" Then parts = parts & "|"
                If useQty Then
                    parts = parts & "" & Trim("" & dr("Part") & "") & "^" & Val("" & dr("InStkQty") & "")
                Else
                    parts = parts & "" & Trim("" & dr("Part") & "") & "^" & qty
                End If
            End If
        Next

        Return parts

    End Function

    '6/25/2019 This prints the report as images from the bin folder ( instead of the report viewer control)
    Public Function printReportImage(ByVal ds As DataSet, ByVal reportFileName As String)


        Dim dcName As String

        Dim report As New Microsoft.Reporting.WinForms.LocalReport


        report.ReportPath = reportFileName


        ' The RDL is read a second time as XML to get the page size for the EMF render.
        Dim doc As Xml.XmlDocument
        Dim rptDataTable As New DataTable
        doc = New Xml.XmlDocument()
        doc.LoadXml(IO.File.ReadAllText(reportFileName))

        Dim i = 0
        For i = 0 To ds.Tables.Count - 1
            dcName = ds.Tables(i).TableName
            rptDataTable = ds.Tables(i)
            report.DataSources.Add(New Microsoft.Reporting.WinForms.ReportDataSource(dcName, rptDataTable))
        Next

        Dim printDoc As New PrintDocument
        printDoc.PrinterSettings.PrinterName = Me.PrinterName
        printDoc.PrinterSettings.Copies = Me.Copies

        Dim printController As StandardPrintController
        printController = New StandardPrintController
        printDoc.PrintController = printController

        Dim PageHeight As Xml.XmlNodeList = doc.GetElementsByTagName("PageHeight")
        Dim PageWidth As Xml.XmlNodeList = doc.GetElementsByTagName("PageWidth")
        ' The last PageHeight and PageWidth elements in the file are used. A value in cm is
        ' multiplied by 10 to get mm; any other unit's number is taken as mm, so "2.5cm" gives 25
        ' and "40mm" gives 40.
        Dim ph As String = PageHeight.Item(PageHeight.Count - 1).ChildNodes(0).Value.ToString
        Dim pw As String = PageWidth.Item(PageWidth.Count - 1).ChildNodes(0).Value.ToString

        Dim PageHeightNumber As Double
        Dim PageWidthNumber As Double

        If InStr(ph, "cm", CompareMethod.Text) > 0 Then
            PageHeightNumber = Val(ph) * 10
        Else
            PageHeightNumber = Val(ph)
        End If

        If InStr(pw, "cm", CompareMethod.Text) > 0 Then
            PageWidthNumber = Val(pw) * 10
        Else
            PageWidthNumber = Val(pw)
        End If

        ' A page taller than it is wide marks Landscape here, and the print document's Landscape
        ' flag is set from that.
        If PageHeightNumber > PageWidthNumber Then
            strPageType = "Landscape"
        Else
            strPageType = "Portrait"
        End If

        ' Export fills m_streams with one EMF stream per page. Export takes Integer sizes, so
        ' fractional millimetres are rounded.
        Export(report, PageHeightNumber, PageWidthNumber)


        ' The page index must be reset before Print, because PrintPage reads m_streams starting
        ' from this index.
        m_currentPageIndex = 0

        If (m_streams Is Nothing) Or (m_streams.Count() = 0) Then
            Return True
        End If

        ' The handler goes on a new PrintDocument each call, so it is attached once per job.
        AddHandler printDoc.PrintPage, AddressOf Me.PrintPage

        printDoc.DefaultPageSettings.Margins.Left = 1
        printDoc.DefaultPageSettings.Margins.Right = 1
        printDoc.DefaultPageSettings.Margins.Top = 1
        printDoc.DefaultPageSettings.Margins.Bottom = 1

        If strPageType = "Portrait" Then
            printDoc.DefaultPageSettings.Landscape = False
        Else
            printDoc.DefaultPageSettings.Landscape = True
        End If

        printDoc.Print()

        Return True
    End Function

    ''' <summary>
    ''' Renders the report page by page as EMF at the given millimetre size with no margins. Each
    ''' page goes into a stream from CreateStream, and each stream is rewound so PrintPage can read
    ''' it from the start.
    ''' </summary>
    Public Sub Export(ByVal report As Microsoft.Reporting.WinForms.LocalReport, ByVal pgH As Integer, ByVal pgW As Integer)
        Dim deviceInfo = "<DeviceInfo>" + _
            " <OutputFormat>EMF</OutputFormat>" + _
            " <PageWidth>" & pgW.ToString & "mm</PageWidth>" + _
            " <PageHeight>" & pgH.ToString & "mm</PageHeight>" + _
            " <MarginTop>0cm</MarginTop>" + _
            " <MarginBottom>0cm</MarginBottom>" + _
            " <MarginRight>0cm</MarginRight>" + _
            " <MarginLeft>0cm</MarginLeft>" + _
            "</DeviceInfo>"
        Dim warnings As Microsoft.Reporting.WinForms.Warning() = Nothing

        ' A new list for each job, so pages from an earlier report are not printed again.
        m_streams = New List(Of System.IO.Stream)
        report.Render("Image", deviceInfo, AddressOf CreateStream, warnings)
        For Each stream As System.IO.Stream In m_streams
            stream.Position = 0
        Next
    End Sub

    ''' <summary>
    ''' Render callback: it is called once per page, and the stream it returns receives that page's
    ''' EMF data in page order.
    ''' </summary>
    Public Function CreateStream() As System.IO.Stream
        Dim stream As System.IO.Stream = New System.IO.MemoryStream()
        m_streams.Add(stream)
        Return stream
    End Function

    Dim m_currentPageIndex As Integer

    ''' <summary>
    ''' Draws the current page's metafile stretched to the full page bounds and moves to the next
    ''' stream. HasMorePages stays True until the last stream in m_streams has been printed.
    ''' </summary>
    Public Sub PrintPage(ByVal sender As Object, ByVal ev As System.Drawing.Printing.PrintPageEventArgs)
        Dim pageImage As New Metafile(m_streams(m_currentPageIndex))

        ev.Graphics.ScaleTransform(1.0F, 1.0F)
        ev.Graphics.DrawImage(pageImage, ev.PageBounds)
        pageImage.Dispose()

        m_currentPageIndex = m_currentPageIndex + 1
        ev.HasMorePages = (m_currentPageIndex < m_streams.Count())
    End Sub

    Private m_streams As IList(Of System.IO.Stream)
End Class
