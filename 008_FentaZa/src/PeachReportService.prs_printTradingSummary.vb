' Renders several stored report snapshots as PDF files and writes them directly into the current
' page response. Each prs_ method loads an RDL definition from the Reports folder, asks a matching
' builder for a DataSet, binds every table as a report data source under its table name, renders
' to PDF and writes the bytes with inline headers. The trading, POS, DKT and cash drawer builders
' read the newest row of PeachRpt.Store, either locally or through a server call when serverIP is
' given, delete that row and all older ones, and parse its ReportText with CreateDataSetFromDX
' before reshaping the tables. Failures travel as text: builders rename the DataSet to "!" plus a
' message, and renderers return "!" plus a message instead of "Success". Option Compare Text makes
' the string comparisons here, such as serverIP = "" and the "!" prefix tests, case-insensitive.
Option Compare Text

Imports System.IO
Imports System.Web
Imports System.Xml
Imports Microsoft.Reporting.WebForms
Imports System.IO.Compression
Imports System.Drawing.Imaging

Partial Public Class PeachReportService
    Inherits System.Web.UI.Page


    ''' <summary>
    ''' Renders the trading summary through getTradingSummaryDS and streams it as
    ''' TradingSummary.pdf. Returns "Success", or "!" followed by a message when loading the
    ''' definition, building data, rendering or writing fails, so callers tell the two apart by the
    ''' leading "!".
    ''' </summary>
    Private Function prs_printTradingSummary(ByVal serverIP As String, ByVal chartTitle As String, ByVal rdlFile As String) As String

        Try
            Dim warnings() As Microsoft.Reporting.WebForms.Warning = Nothing
            Dim streamIds() As String = Nothing
            Dim mimeType As String = Nothing
            Dim encoding As String = Nothing
            Dim extension As String = Nothing
            Dim bytes As Byte() = Nothing

            ' BaseDirectory is the application root; prs_reportFilePath appends "Reports/" to it
            ' and throws for any rdlFile that resolves outside that folder.
            Dim outputFolder As String = AppDomain.CurrentDomain.BaseDirectory
            Dim rv1 As Microsoft.Reporting.WebForms.LocalReport = New Microsoft.Reporting.WebForms.LocalReport()
            ' The definition is parsed as XML first, so a malformed file fails here. It is then
            ' turned back into UTF-8 bytes in a MemoryStream, which LoadReportDefinition reads.
            Dim rptXML As XmlDocument = New XmlDocument()
            rptXML.Load(prs_reportFilePath(outputFolder, rdlFile))
            Dim byteArray As Byte() = System.Text.Encoding.UTF8.GetBytes(rptXML.OuterXml)
            Dim stream As MemoryStream = New MemoryStream(byteArray)
            Dim ReportPath As String = ""
            ' ReportPath stays empty; the definition comes only from the stream loaded below.
            rv1.ReportPath = String.Empty
            rv1.DisplayName = "Trading Summary"
            rv1.LoadReportDefinition(stream)
            rv1.Refresh()
            Dim ds As System.Data.DataSet = New DataSet
            ds = getTradingSummaryDS(serverIP, chartTitle)
            ' The builder signals failure through the DataSet name rather than an exception.
            ' Throwing it here sends it to the outer Catch, which adds another "!": a name of
            ' "!Cannot find..." comes back as "!!Cannot find...". A normal name such as the
            ' default "NewDataSet" does not start with "!".
            If Mid(ds.DataSetName, 1, 1) = "!" Then
                Throw New Exception(ds.DataSetName)
            End If
            ' Each table is bound under its own TableName, so the names the builder assigns
            ' ("info", "AllStats", "GraphStats") have to match the dataset names declared in the
            ' RDL file.
            For i = 0 To ds.Tables.Count - 1
                rv1.DataSources.Add(New Microsoft.Reporting.WebForms.ReportDataSource(ds.Tables(i).TableName, ds.Tables(i)))
            Next

            Dim deviceInfo As String = Nothing
            ' No device settings are passed. The ByRef arguments receive the mime type, encoding,
            ' extension, stream ids and warnings, none of which is read afterwards.
            bytes = rv1.Render("PDF", deviceInfo, mimeType, encoding, extension, streamIds, warnings)
            Try
                ' Clearing content and headers first drops anything already buffered for the page,
                ' so the response body holds only the PDF bytes.
                Response.ClearContent()
                Response.ClearHeaders()
                Response.ContentType = "application/pdf"
                Response.AddHeader("Content-Disposition", "inline; filename=TradingSummary.pdf")
                ' bytes.Length is an Integer passed where the header value is a String; Visual
                ' Basic converts it implicitly.
                Response.AddHeader("Content-Length", bytes.Length)
                Response.BinaryWrite(bytes)
            Catch ex As Exception
                ' This inner Catch covers only writing to the response; it returns the same "!"
                ' message form as the outer Catch.
                Return "!" & ex.Message.ToString
            End Try
        Catch ex As Exception
            Return "!" & ex.Message.ToString
        End Try
        Return "Success"
    End Function
    ''' <summary>
    ''' Reads the newest snapshot, clears it and older rows from the store and rebuilds it as the tables info, AllStats and
    ''' GraphStats. On any error it returns a DataSet named "!" plus the message instead of
    ''' throwing.
    ''' </summary>
    Public Function getTradingSummaryDS(ByVal serverIP As String, ByVal chartTitle As String) As System.Data.DataSet
        Dim ds As System.Data.DataSet = New DataSet
        Try
            Dim sql As String
            ' "top 1" with "order by uid desc" picks only the row with the highest uid, which is
            ' the latest stored snapshot.
            sql = "Select top 1 * from PeachRpt.Store "
            sql &= " order by uid desc"

            Dim oTable As System.Data.DataTable
            ' With Option Compare Text and Visual Basic string rules, both "" and Nothing count as
            ' empty here and select the local database read. Any other value is sent as the target
            ' of GetServerData.
            If serverIP = "" Then
                oTable = NetObj.GetPBSData(sql, "RptDetail", "./reports/peachrpt.mdb", String.Empty, 0, False, String.Empty, String.Empty, False, "").Tables(0)
            Else
                ' The remote request names the getpbsdatadx function and the same location and
                ' database that the local call uses.
                Dim _data As String = "f=getpbsdatadx&sql=" & sql & "&lcn=./reports&db=peachrpt.mdb&maxrec=&typData=true&serverIP=&pagefield=&ownerlock=false"
                oTable = NetObj.GetServerData(serverIP, _data).Tables(0)
            End If
            ' An empty store ends here; the Catch below turns this into the DataSet name "!Cannot
            ' find all information to generate report...".
            If oTable.Rows.Count = 0 Then
                Throw New Exception("Cannot find all information to generate report...")
            End If

            ' Rows of PeachRpt.Store up to the uid just read are deleted, so a newer snapshot
            ' stored meanwhile is kept. This runs before
            ' the text is parsed, so any later failure in this method leaves no snapshot to read
            ' again.
            Dim lastUid As String = CStr(oTable.Rows(0)("uid"))
            If serverIP = "" Then
                NetObj.UpdateSQL("Delete * from PeachRpt.Store where uid <= " & lastUid, "./reports", "peachrpt.mdb", String.Empty, False, String.Empty)
            Else
                Dim _data As String = "f=updatesql&sql=Delete * from PeachRpt.Store where uid <= " & lastUid & "&lcn=./reports&db=peachrpt.mdb"
                Dim ret As String = NetObj.GetServerDataDX(serverIP, _data)
            End If

            ' Converting the Object to String throws if ReportText is DBNull, and the Catch turns
            ' that into a "!" DataSet name.
            Dim data As String = oTable.Rows(0)("ReportText")
            ' Before parsing, "_" and "|" each get a "~" prefix and "!" becomes "~~~". None of the
            ' replacements adds "_", "|" or "!", so the three steps do not feed into each other:
            ' "a_b|c!" becomes "a~_b~|c~~~".
            data = data.Replace("_", "~_")
            data = data.Replace("|", "~|")
            data = data.Replace("!", "~~~")
            ds = NetObj.CreateDataSetFromDX(data)

            ' Indexing Tables(2) throws if the parsed text yields fewer than three tables; that
            ' failure reaches the caller as a "!" DataSet name.
            ChangeDataTableColumnDataType(ds.Tables(2), "dtemth", GetType(Integer))
            ChangeDataTableColumnDataType(ds.Tables(2), "dteyr", GetType(Integer))
            ChangeDataTableColumnDataType(ds.Tables(2), "value", GetType(Integer))

            ' Removes every "?" from ReportTxt in the first info row only. Replace is called
            ' late-bound on the Object value.
            ds.Tables(0).Rows(0)("ReportTxt") = ds.Tables(0).Rows(0)("ReportTxt").replace("?", "")
            ' Only the first GraphStats row gets chartTitle; any other rows keep the new column
            ' empty. An empty GraphStats table throws at Rows(0).
            ds.Tables(2).Columns.Add("title")
            ds.Tables(2).Rows(0)("title") = chartTitle
            ' These names are the data source names that prs_printTradingSummary binds.
            ds.Tables(0).TableName = "info"
            ds.Tables(1).TableName = "AllStats"
            ds.Tables(2).TableName = "GraphStats"

            Return ds
        Catch ex As Exception
            ' If the failure came after parsing, ds is the parsed DataSet, possibly half reshaped.
            ' Only the "!" name tells the caller to ignore it.
            ds.DataSetName = "!" & ex.Message.ToString
            Return ds
        End Try
    End Function

    ''' <summary>
    ''' Same render pipeline as the trading summary, using getPOSSummaryDS and no chart title, and
    ''' written as POSTillSummary.pdf.
    ''' </summary>
    Private Function prs_printPOSSummary(ByVal serverIP As String, ByVal rdlFile As String) As String

        Try
            Dim warnings() As Microsoft.Reporting.WebForms.Warning = Nothing
            Dim streamIds() As String = Nothing
            Dim mimeType As String = Nothing
            Dim encoding As String = Nothing
            Dim extension As String = Nothing
            Dim bytes As Byte() = Nothing
            Dim outputFolder As String = AppDomain.CurrentDomain.BaseDirectory
            Dim rv1 As Microsoft.Reporting.WebForms.LocalReport = New Microsoft.Reporting.WebForms.LocalReport()
            Dim rptXML As XmlDocument = New XmlDocument()
            rptXML.Load(prs_reportFilePath(outputFolder, rdlFile))
            Dim byteArray As Byte() = System.Text.Encoding.UTF8.GetBytes(rptXML.OuterXml)
            Dim stream As MemoryStream = New MemoryStream(byteArray)
            Dim ReportPath As String = ""
            rv1.ReportPath = String.Empty
            rv1.DisplayName = "POS Till Summary"
            rv1.LoadReportDefinition(stream)
            rv1.Refresh()
            Dim ds As System.Data.DataSet = New DataSet
            ds = getPOSSummaryDS(serverIP)
            If Mid(ds.DataSetName, 1, 1) = "!" Then
                Throw New Exception(ds.DataSetName)
            End If
            For i = 0 To ds.Tables.Count - 1
                rv1.DataSources.Add(New Microsoft.Reporting.WebForms.ReportDataSource(ds.Tables(i).TableName, ds.Tables(i)))
            Next

            Dim deviceInfo As String = Nothing
            bytes = rv1.Render("PDF", deviceInfo, mimeType, encoding, extension, streamIds, warnings)
            Try
                Response.ClearContent()
                Response.ClearHeaders()
                Response.ContentType = "application/pdf"
                Response.AddHeader("Content-Disposition", "inline; filename=POSTillSummary.pdf")
                Response.AddHeader("Content-Length", bytes.Length)
                Response.BinaryWrite(bytes)

            Catch ex As Exception
                Return "!" & ex.Message.ToString
            End Try
        Catch ex As Exception
            Return "!" & ex.Message.ToString
        End Try
        Return "Success"
    End Function
    ''' <summary>
    ''' Reads and deletes the newest snapshot as getTradingSummaryDS does, then turns the pmtArray
    ''' field of table 1 into extra rows. Returns tables "info" and "allstats", or a DataSet named
    ''' "!" plus the message.
    ''' </summary>
    Public Function getPOSSummaryDS(ByVal serverIP As String) As System.Data.DataSet
        Dim ds As System.Data.DataSet = New DataSet
        Try
            Dim sql As String
            sql = "Select top 1 * from PeachRpt.Store "
            sql &= " order by uid desc"

            Dim oTable As System.Data.DataTable
            If serverIP = "" Then
                oTable = NetObj.GetPBSData(sql, "RptDetail", "./reports/peachrpt.mdb", String.Empty, 0, False, String.Empty, String.Empty, False, "").Tables(0)
            Else
                Dim _data As String = "f=getpbsdatadx&sql=" & sql & "&lcn=./reports&db=peachrpt.mdb&maxrec=&typData=true&serverIP=&pagefield=&ownerlock=false"
                oTable = NetObj.GetServerData(serverIP, _data).Tables(0)
            End If
            If oTable.Rows.Count = 0 Then
                Throw New Exception("Cannot find all information to generate report...")
            End If

            ' The delete runs before the text is parsed, so any later failure leaves no snapshot
            ' to read again.
            If serverIP = "" Then
                NetObj.UpdateSQL("Delete * from PeachRpt.Store where uid <= " & oTable.Rows(0)("uid"), "./reports", "peachrpt.mdb", String.Empty, False, String.Empty)
            Else
                Dim _data As String = "f=updatesql&sql=Delete * from PeachRpt.Store where uid <= " & oTable.Rows(0)("uid") & "&lcn=./reports&db=peachrpt.mdb"
                Dim ret As String = NetObj.GetServerDataDX(serverIP, _data)
            End If

            Dim data As String = oTable.Rows(0)("ReportText")
            data = data.Replace("_", "~_")
            data = data.Replace("|", "~|")
            data = data.Replace("!", "~~~")
            ds = NetObj.CreateDataSetFromDX(data)

            ' Every column of table 1 except pmtArray, compared in lower case, becomes Double. The
            ' payment columns are added after this loop, so pmtcode and pmtname stay String.
            For c = 0 To ds.Tables(1).Columns.Count - 1
                If LCase(ds.Tables(1).Columns(c).ColumnName) <> "pmtarray" Then
                    ChangeDataTableColumnDataType(ds.Tables(1), ds.Tables(1).Columns(c).ColumnName, GetType(Double))

                End If
            Next
            ds.Tables(1).Columns.Add("pmtcode")
            ds.Tables(1).Columns.Add("pmtname")
            ds.Tables(1).Columns.Add("pmtsale", Type.GetType("System.Double"))
            ds.Tables(1).Columns.Add("pmtrecpt", Type.GetType("System.Double"))
            ds.Tables(1).Columns.Add("pmttotal", Type.GetType("System.Double"))
            ' The payment list is read from the first row of table 1 only.
            Dim allpmt As String = xTrim(ds.Tables(1).Rows(0)("pmtArray"))

            ' Entries are separated by "@" and fields by ";" in the order
            ' code;name;sale;receipt;total. "CS;Cash;100;20;120@CC;Card;50;0;50" adds two rows.
            ' Entries with fewer than five fields, including the single empty entry from a blank
            ' list, are skipped, and extra fields are ignored.
            Dim pmtArray() As String = allpmt.Split("@"c)
            For p = 0 To pmtArray.Count - 1
                Dim oRow As System.Data.DataRow
                Dim pmt As String = pmtArray(p)
                Dim pArray() As String = pmt.Split(";"c)
                If pArray.Length >= 5 Then
                    ' Payment rows go into the same table as the summary row. Their summary
                    ' columns stay empty, and the original row's payment columns stay empty too.
                    oRow = ds.Tables(1).NewRow
                    oRow("pmtcode") = pArray(0)
                    oRow("pmtname") = pArray(1)
                    oRow("pmtsale") = xVal(pArray(2))
                    oRow("pmtrecpt") = xVal(pArray(3))
                    oRow("pmttotal") = xVal(pArray(4))
                    ds.Tables(1).Rows.Add(oRow)
                End If

            Next

            ds.Tables(0).Rows(0)("ReportTxt") = ds.Tables(0).Rows(0)("ReportTxt").replace("?", "")
            ds.Tables(0).TableName = "info"
            ' This builder names its tables "info" and "allstats", while the trading builder uses
            ' "AllStats"; each must match the RDL used with that report.
            ds.Tables(1).TableName = "allstats"

            Return ds
        Catch ex As Exception
            ds.DataSetName = "!" & ex.Message.ToString
            Return ds
        End Try
    End Function
    ''' <summary>
    ''' Same render pipeline, using getDKTSummaryDS and written as DKTTillSummary.pdf.
    ''' </summary>
    Private Function prs_printDKTSummary(ByVal serverIP As String, ByVal rdlFile As String) As String

        Try
            Dim warnings() As Microsoft.Reporting.WebForms.Warning = Nothing
            Dim streamIds() As String = Nothing
            Dim mimeType As String = Nothing
            Dim encoding As String = Nothing
            Dim extension As String = Nothing
            Dim bytes As Byte() = Nothing
            Dim outputFolder As String = AppDomain.CurrentDomain.BaseDirectory
            Dim rv1 As Microsoft.Reporting.WebForms.LocalReport = New Microsoft.Reporting.WebForms.LocalReport()
            Dim rptXML As XmlDocument = New XmlDocument()
            rptXML.Load(prs_reportFilePath(outputFolder, rdlFile))
            Dim byteArray As Byte() = System.Text.Encoding.UTF8.GetBytes(rptXML.OuterXml)
            Dim stream As MemoryStream = New MemoryStream(byteArray)
            Dim ReportPath As String = ""
            rv1.ReportPath = String.Empty
            rv1.DisplayName = "DKT Till Summary"
            rv1.LoadReportDefinition(stream)
            rv1.Refresh()
            Dim ds As System.Data.DataSet = New DataSet
            ds = getDKTSummaryDS(serverIP)
            If Mid(ds.DataSetName, 1, 1) = "!" Then
                Throw New Exception(ds.DataSetName)
            End If
            For i = 0 To ds.Tables.Count - 1
                rv1.DataSources.Add(New Microsoft.Reporting.WebForms.ReportDataSource(ds.Tables(i).TableName, ds.Tables(i)))
            Next

            Dim deviceInfo As String = Nothing
            bytes = rv1.Render("PDF", deviceInfo, mimeType, encoding, extension, streamIds, warnings)
            Try
                Response.ClearContent()
                Response.ClearHeaders()
                Response.ContentType = "application/pdf"
                Response.AddHeader("Content-Disposition", "inline; filename=DKTTillSummary.pdf")
                Response.AddHeader("Content-Length", bytes.Length)
                Response.BinaryWrite(bytes)
            Catch ex As Exception
                Return "!" & ex.Message.ToString
            End Try
        Catch ex As Exception
            Return "!" & ex.Message.ToString
        End Try
        Return "Success"
    End Function
    ''' <summary>
    ''' Reads and deletes the newest snapshot like the other builders, then works only on table 0,
    ''' appending one row per pmtArray entry in the form code;name;amount. Returns table 0 renamed
    ''' "allstats", or a DataSet named "!" plus the message.
    ''' </summary>
    Public Function getDKTSummaryDS(ByVal serverIP As String) As System.Data.DataSet
        Dim ds As System.Data.DataSet = New DataSet
        Try
            Dim sql As String
            sql = "Select top 1 * from PeachRpt.Store "
            sql &= " order by uid desc"

            Dim oTable As System.Data.DataTable
            If serverIP = "" Then
                oTable = NetObj.GetPBSData(sql, "RptDetail", "./reports/peachrpt.mdb", String.Empty, 0, False, String.Empty, String.Empty, False, "").Tables(0)
            Else
                ' Unlike the other builders, this remote request stops at "serverIP=" and sends no
                ' pagefield or ownerlock parameters.
                Dim _data As String = "f=getpbsdatadx&sql=" & sql & "&lcn=./reports&db=peachrpt.mdb&maxrec=&typData=true&serverIP="
                oTable = NetObj.GetServerData(serverIP, _data).Tables(0)
            End If
            If oTable.Rows.Count = 0 Then
                Throw New Exception("Cannot find all information to generate report...")
            End If

            If serverIP = "" Then
                NetObj.UpdateSQL("Delete * from PeachRpt.Store where uid <= " & oTable.Rows(0)("uid"), "./reports", "peachrpt.mdb", String.Empty, False, String.Empty)
            Else
                Dim _data As String = "f=updatesql&sql=Delete * from PeachRpt.Store where uid <= " & oTable.Rows(0)("uid") & "&lcn=./reports&db=peachrpt.mdb"
                Dim ret As String = NetObj.GetServerDataDX(serverIP, _data)
            End If

            Dim data As String = oTable.Rows(0)("ReportText")
            data = data.Replace("_", "~_")
            data = data.Replace("|", "~|")
            data = data.Replace("!", "~~~")
            ds = NetObj.CreateDataSetFromDX(data)
            ds.Tables(0).Columns.Add("pmtcode")
            ds.Tables(0).Columns.Add("pmtname")
            ds.Tables(0).Columns.Add("pmtamt", Type.GetType("System.Double"))
            ' No "?" stripping or column retyping is done here, unlike the POS builder. The list
            ' comes from the first row only.
            Dim allpmt As String = xTrim(ds.Tables(0).Rows(0)("pmtArray"))

            Dim pmtArray() As String = allpmt.Split("@"c)
            For p = 0 To pmtArray.Count - 1
                Dim oRow As System.Data.DataRow
                ' A new row is created for every entry but added only when the entry has enough
                ' fields; rows that are not added are discarded.
                oRow = ds.Tables(0).NewRow
                Dim pmt As String = pmtArray(p)
                ' Entries with fewer than three ";" fields, including the empty entry from a
                ' blank pmtArray, are skipped.
                Dim pArray() As String = pmt.Split(";"c)
                If pArray.Length >= 3 Then
                    oRow("pmtcode") = pArray(0)
                    oRow("pmtname") = pArray(1)
                    oRow("pmtamt") = xVal(pArray(2))
                    ds.Tables(0).Rows.Add(oRow)
                End If

            Next
            ' Only table 0 is renamed. Any further parsed tables keep their own names and are
            ' still bound by the caller's loop.
            ds.Tables(0).TableName = "allstats"
            Return ds
        Catch ex As Exception
            ds.DataSetName = "!" & ex.Message.ToString
            Return ds
        End Try
    End Function
    ''' <summary>
    ''' Renders the "Cash Drawer" report from getOpenCashDrawer data and streams it as
    ''' CashDrawer.pdf. It does nothing besides render and write.
    ''' </summary>
    Private Function prs_openCashDrawer(ByVal serverIP As String, ByVal rdlFile As String) As String
        Try
            Dim warnings() As Microsoft.Reporting.WebForms.Warning = Nothing
            Dim streamIds() As String = Nothing
            Dim mimeType As String = Nothing
            Dim encoding As String = Nothing
            Dim extension As String = Nothing
            Dim bytes As Byte() = Nothing
            Dim outputFolder As String = AppDomain.CurrentDomain.BaseDirectory
            Dim rv1 As Microsoft.Reporting.WebForms.LocalReport = New Microsoft.Reporting.WebForms.LocalReport()
            Dim rptXML As XmlDocument = New XmlDocument()
            rptXML.Load(prs_reportFilePath(outputFolder, rdlFile))
            Dim byteArray As Byte() = System.Text.Encoding.UTF8.GetBytes(rptXML.OuterXml)
            Dim stream As MemoryStream = New MemoryStream(byteArray)
            Dim ReportPath As String = ""
            rv1.ReportPath = String.Empty
            rv1.DisplayName = "Cash Drawer"
            rv1.LoadReportDefinition(stream)
            rv1.Refresh()
            Dim ds As System.Data.DataSet = New DataSet
            ds = getOpenCashDrawer(serverIP)
            If Mid(ds.DataSetName, 1, 1) = "!" Then
                Throw New Exception(ds.DataSetName)
            End If
            For i = 0 To ds.Tables.Count - 1
                rv1.DataSources.Add(New Microsoft.Reporting.WebForms.ReportDataSource(ds.Tables(i).TableName, ds.Tables(i)))
            Next

            Dim deviceInfo As String = Nothing
            bytes = rv1.Render("PDF", deviceInfo, mimeType, encoding, extension, streamIds, warnings)
            Try
                Response.ClearContent()
                Response.ClearHeaders()
                Response.ContentType = "application/pdf"
                Response.AddHeader("Content-Disposition", "inline; filename=CashDrawer.pdf")
                Response.AddHeader("Content-Length", bytes.Length)
                Response.BinaryWrite(bytes)
            Catch ex As Exception
                Return "!" & ex.Message.ToString
            End Try
        Catch ex As Exception
            Return "!" & ex.Message.ToString
        End Try
        Return "Success"
    End Function
    ''' <summary>
    ''' Reads and deletes the newest snapshot, applies the same escaping and parsing, and only
    ''' renames table 0 to "allstats". Errors come back as a DataSet named "!" plus the message.
    ''' </summary>
    Public Function getOpenCashDrawer(ByVal serverIP As String) As System.Data.DataSet
        Dim ds As System.Data.DataSet = New DataSet
        Try
            Dim sql As String
            sql = "Select top 1 * from PeachRpt.Store "
            sql &= " order by uid desc"

            Dim oTable As System.Data.DataTable
            If serverIP = "" Then
                oTable = NetObj.GetPBSData(sql, "RptDetail", "./reports/peachrpt.mdb", String.Empty, 0, False, String.Empty, String.Empty, False, "").Tables(0)
            Else
                Dim _data As String = "f=getpbsdatadx&sql=" & sql & "&lcn=./reports&db=peachrpt.mdb&maxrec=&typData=true&serverIP=&pagefield=&ownerlock=false"
                oTable = NetObj.GetServerData(serverIP, _data).Tables(0)
            End If
            If oTable.Rows.Count = 0 Then
                Throw New Exception("Cannot find all information to generate report...")
            End If

            If serverIP = "" Then
                NetObj.UpdateSQL("Delete * from PeachRpt.Store where uid <= " & oTable.Rows(0)("uid"), "./reports", "peachrpt.mdb", String.Empty, False, String.Empty)
            Else
                Dim _data As String = "f=updatesql&sql=Delete * from PeachRpt.Store where uid <= " & oTable.Rows(0)("uid") & "&lcn=./reports&db=peachrpt.mdb"
                Dim ret As String = NetObj.GetServerDataDX(serverIP, _data)
            End If

            Dim data As String = oTable.Rows(0)("ReportText")
            data = data.Replace("_", "~_")
            data = data.Replace("|", "~|")
            data = data.Replace("!", "~~~")
            ds = NetObj.CreateDataSetFromDX(data)

            ds.Tables(0).TableName = "allstats"

            Return ds
        Catch ex As Exception
            ds.DataSetName = "!" & ex.Message.ToString
            Return ds
        End Try
    End Function
    ''' <summary>
    ''' Renders the collections diary as CollectionsDiary.pdf. params goes unchanged to
    ''' getCollectDiaryDS.
    ''' </summary>
    Private Function prs_openCollectionsDiary(ByVal params As String) As String
        Try

            Dim warnings() As Microsoft.Reporting.WebForms.Warning = Nothing
            Dim streamIds() As String = Nothing
            Dim mimeType As String = Nothing
            Dim encoding As String = Nothing
            Dim extension As String = Nothing
            Dim bytes As Byte() = Nothing
            Dim outputFolder As String = AppDomain.CurrentDomain.BaseDirectory
            Dim rv1 As Microsoft.Reporting.WebForms.LocalReport = New Microsoft.Reporting.WebForms.LocalReport()
            Dim rptXML As XmlDocument = New XmlDocument()
            Dim rptFile As String = "colldiary.rdl"
            ' The file name is fixed here, so the path is built directly instead of going through
            ' prs_reportFilePath.
            rptXML.Load(outputFolder & "Reports/" & rptFile)
            Dim byteArray As Byte() = System.Text.Encoding.UTF8.GetBytes(rptXML.OuterXml)
            Dim stream As MemoryStream = New MemoryStream(byteArray)
            Dim ReportPath As String = ""
            rv1.ReportPath = String.Empty
            rv1.DisplayName = "Collections Diary"
            rv1.LoadReportDefinition(stream)
            rv1.Refresh()
            Dim ds As System.Data.DataSet = New DataSet
            ds = getCollectDiaryDS(params)
            If Mid(ds.DataSetName, 1, 1) = "!" Then
                Throw New Exception(ds.DataSetName)
            End If
            For i = 0 To ds.Tables.Count - 1
                rv1.DataSources.Add(New Microsoft.Reporting.WebForms.ReportDataSource(ds.Tables(i).TableName, ds.Tables(i)))
            Next

            Dim deviceInfo As String = Nothing
            bytes = rv1.Render("PDF", deviceInfo, mimeType, encoding, extension, streamIds, warnings)
            Try
                Response.ClearContent()
                Response.ClearHeaders()
                Response.ContentType = "application/pdf"
                Response.AddHeader("Content-Disposition", "inline; filename=CollectionsDiary.pdf")
                Response.AddHeader("Content-Length", bytes.Length)
                Response.BinaryWrite(bytes)
            Catch ex As Exception
                Return "!" & ex.Message.ToString
            End Try
        Catch ex As Exception
            Return "!" & ex.Message.ToString
        End Try
        Return "Success"
    End Function
    ''' <summary>
    ''' Resolves rdlFile inside the Reports folder and throws if the result lies outside it.
    ''' "sales.rdl" resolves to a path under the folder and is returned, while "..\x.rdl" resolves
    ''' to the application root and throws. baseDir keeps its trailing separator, so a sibling such
    ''' as "ReportsOld\x.rdl" fails the prefix test, and an absolute rdlFile, which Path.Combine
    ''' returns unchanged, passes only if it lies under the folder.
    ''' </summary>
    Private Function prs_reportFilePath(ByVal outputFolder As String, ByVal rdlFile As String) As String
        Dim baseDir As String = Path.GetFullPath(outputFolder & "Reports/")
        Dim fullPath As String = Path.GetFullPath(Path.Combine(baseDir, rdlFile))
        If Not fullPath.StartsWith(baseDir, StringComparison.OrdinalIgnoreCase) Then
            Throw New Exception("Cannot find report definition...")
        End If
        Return fullPath
    End Function
End Class
