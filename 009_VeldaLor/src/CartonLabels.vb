' Prints carton labels from an RDL report file. printRDL reads a command array into the class
' fields, checks that the report lies inside the store folder, then calls getReportDS,
' prepareDSForPrinting and printReport in that order. Every outcome goes out through
' LabelPrintingEvent rather than as an exception. getReportDS, prepareDSForPrinting and
' printReport read TransID, Copies, DBLocation, ServerIP and PrinterName, so those fields must
' already be set by printRDL. Option Compare Text makes the file's plain string comparisons
' case-insensitive.
Option Compare Text
Imports System.IO
Imports Microsoft.Reporting.WinForms
Imports System.Data.SqlClient
Imports Winnovative.PdfPrint
Imports System.Xml
Imports System.Drawing.Printing
Public Class CartonLabels

    ''' <summary>
    ''' Carries progress text; "Success" marks completion and a leading "!" marks an error message.
    ''' </summary>
    Public Event LabelPrintingEvent(ByVal Status As String)
    Dim pbsDB, pboDB As String
    Dim rdlFile As String = ""
    ''' <summary>
    ''' Number of labels wanted; prepareDSForPrinting turns it into that many pbstrans rows.
    ''' </summary>
    Dim Copies As Integer = 1
    Dim ServerIP As String = ""
    Dim DBLocation As String = ""
    Dim PrinterName As String = ""
    Dim TransID As String = ""
    ''' <summary>
    ''' Set by getReportDS to "Portrait", "Landscape" or "Docket" from the report's page size and
    ''' file name.
    ''' </summary>
    Dim strPageType As String = "Landscape"
    ''' <summary>
    ''' Copied from PublicPrinterNames in printRDL and parsed by getPrinterName as "@"-separated
    ''' entries of "|"-separated fields.
    ''' </summary>
    Dim PrinterINIFileFromPeachApp As String = ""    '12/03
    Dim PublicPrinterNames As String = ""
    Dim parentParams As String = ""
    Public Event CPEvents As CPEventsEventHandler

    Public Sub New()
    End Sub
    ''' <summary>
    ''' Reads cmd indexes 1 to 6 as database folder, printer, report name, transaction id, copies
    ''' and server address; cmd(0) is not read. Any failure, including a non-numeric copies value,
    ''' is caught and raised as "!" plus the message.
    ''' </summary>
    Sub printRDL(ByVal cmd As String())
        Try

            PrinterINIFileFromPeachApp = PublicPrinterNames
            DBLocation = cmd(1)
            PrinterName = cmd(2)
            rdlFile = GlobalSettings.storeFolder & "\" & cmd(3)
            ' Adds the extension when the last four characters are not ".rdl", so "box" becomes
            ' "box.rdl".
            If LCase(Mid(rdlFile, rdlFile.Length - 3, 4)) <> ".rdl" Then rdlFile = rdlFile & ".rdl"
            ' Both paths are fully resolved so a name such as "..\x.rdl" cannot point outside the
            ' store folder. The trailing separator keeps a sibling folder like "store2" from
            ' passing the prefix test for "store".
            Dim storeBase As String = Path.GetFullPath(GlobalSettings.storeFolder & "\")
            If Not storeBase.EndsWith("\") Then storeBase = storeBase & Path.DirectorySeparatorChar
            Dim rdlFullPath As String = Path.GetFullPath(rdlFile)
            If Not rdlFullPath.StartsWith(storeBase, StringComparison.OrdinalIgnoreCase) Then
                Throw New Exception("File: " & cmd(3) & " is not in the report folder...")
            End If
            TransID = cmd(4)
            Copies = cmd(5)
            ServerIP = cmd(6)
            If Not File.Exists(rdlFile) Then
                Throw New Exception("File: " & rdlFile & " does not exist...")
            End If
            RaiseEvent LabelPrintingEvent("Preparing ... ")

            Dim ds As New DataSet
            ds = getReportDS(rdlFile)
            ds = prepareDSForPrinting(ds)
            ' A DataSet name starting with "!" is a status signal: "!Empty" ends quietly as
            ' success with nothing printed, and any other such name is treated as error text.
            If Mid(ds.DataSetName, 1, 1) = "!" Then
                If ds.DataSetName = "!Empty" Then
                    RaiseEvent LabelPrintingEvent("Success")
                Else
                    Throw New Exception(ds.DataSetName)
                End If
                Return
            End If
            RaiseEvent LabelPrintingEvent("Printing Carton Label...")
            printReport(ds, rdlFile)
            RaiseEvent LabelPrintingEvent("Success")

        Catch ex As Exception
            Dim msg As String = ex.Message
            ' When there are two nested inner exceptions, the deepest one's message replaces the
            ' top-level message.
            If Not IsNothing(ex.InnerException) AndAlso _
                Not IsNothing(ex.InnerException.InnerException) Then
                msg = "ReportViewer: " & ex.InnerException.InnerException.Message.ToString
            End If
            RaiseEvent LabelPrintingEvent("!" & msg)
        End Try

    End Sub

    ''' <summary>
    ''' Each table becomes a report data source under its own TableName, so those names must match
    ''' the dataset names the RDL expects. Always returns True.
    ''' </summary>
    Public Function printReport(ByVal ds As DataSet, ByVal reportFileName As String)
        Dim localReport As New LocalReport
        localReport.ReportPath = reportFileName

        Dim t As New DataTable
        Dim tbname As String
        Dim arrayIndex As Integer = 0
        For arrayIndex = 0 To ds.Tables.Count - 1

            tbname = ds.Tables(arrayIndex).TableName
            t = ds.Tables(arrayIndex)
            localReport.DataSources.Add(New ReportDataSource(tbname, t))
        Next
        Dim Bytes As Byte() = localReport.Render("PDF", "", _
        Nothing, Nothing, Nothing, Nothing, Nothing)
        localReport.Dispose()
        Dim pdfPrint As New PdfPrint
        pdfPrint.LicenseKey = GlobalSettings.GlobalPDFDocLicenseKey

        '20/05/2018
        If PrinterName > "." Then
            pdfPrint.PrinterSettings.PrinterName = PrinterName
        End If
        pdfPrint.DefaultPageSettings.Margins = New Margins(0, 0, 0, 0)
        ' If dontsetprinterpage.ini exists in the startup folder, the paper-size selection below
        ' is skipped.
        If Not File.Exists(Application.StartupPath & "\dontsetprinterpage.ini") Then
            ' Only for a non-default printer: the code first picks the paper size whose height and
            ' width equal the printer's default paper. If none matches, it picks the first paper
            ' whose name contains "peach".
            If pdfPrint.PrinterSettings.IsDefaultPrinter = False Then
                If pdfPrint.PrinterSettings.PaperSizes.Count > 0 Then
                    Dim matchPS As Boolean = False
                    Dim height, width As Integer
                    height = pdfPrint.PrinterSettings.DefaultPageSettings.PaperSize.Height
                    width = pdfPrint.PrinterSettings.DefaultPageSettings.PaperSize.Width
                    For i As Integer = 0 To pdfPrint.PrinterSettings.PaperSizes.Count - 1
                        If pdfPrint.PrinterSettings.PaperSizes.Item(i).Height = height AndAlso _
                            pdfPrint.PrinterSettings.PaperSizes.Item(i).Width = width Then
                            pdfPrint.DefaultPageSettings.PaperSize = pdfPrint.PrinterSettings.PaperSizes.Item(i)
                            matchPS = True
                            Exit For
                        End If
                    Next
                    If Not matchPS Then
                        Dim sstr As String
                        For i As Integer = 0 To pdfPrint.PrinterSettings.PaperSizes.Count - 1
                            sstr = LCase(pdfPrint.PrinterSettings.PaperSizes.Item(i).PaperName)
                            If InStr(sstr, "peach", CompareMethod.Text) > 0 Then
                                pdfPrint.DefaultPageSettings.PaperSize = pdfPrint.PrinterSettings.PaperSizes.Item(i)
                                Exit For
                            End If
                        Next
                    End If
                End If
            End If
        End If
        pdfPrint.DocumentName = "FentaZa Carton Label " & TransID

        ' Copies stays 1 because the copy count is already expressed as duplicated rows by
        ' prepareDSForPrinting.
        pdfPrint.PrinterSettings.Copies = 1
        pdfPrint.Print(Bytes)

        Return True
    End Function
    ''' <summary>
    ''' Runs each CommandText query in the report and returns one table per query, named after the
    ''' table that follows FROM. DataSourceName entries are read by the same index as the queries,
    ''' so the report must list them in matching order.
    ''' </summary>
    Public Function getReportDS(ByVal reportFileName As String) As DataSet
        Dim ds As New DataSet
        Dim docketType As String = UCase(Mid(TransID, 1, 2))
        Dim SQL2Exec As String = ""
        Dim strFields As String = ""
        Dim strWhere As String = ""
        Dim TableName As String = ""
        Dim DB As String = ""
        Dim cnt As Integer = 0
        pbsDB = DBLocation & "\Pbs.mdb"
        pboDB = DBLocation & "\Pbo.mdb"
        Dim rptss As XmlDocument = New XmlDocument
        rptss.LoadXml(IO.File.ReadAllText(reportFileName))
        Dim i As Integer
        Dim elemList As XmlNodeList = rptss.GetElementsByTagName("CommandText")
        Dim DataSourceName As XmlNodeList = rptss.GetElementsByTagName("DataSourceName")
        Dim PH As XmlNodeList = rptss.GetElementsByTagName("PageHeight")
        Dim PW As XmlNodeList = rptss.GetElementsByTagName("PageWidth")
        ' Val reads only the leading number of the first PageWidth or PageHeight text, so "4in"
        ' gives 4.
        Dim PageWidth As Integer = Val(PW.Item(0).ChildNodes(0).Value.ToString & "")
        Dim pageheight As Integer = Val(PH.Item(0).ChildNodes(0).Value.ToString & "")

        If pageheight > PageWidth Then
            strPageType = "Portrait"
        Else
            strPageType = "Landscape"
        End If
        ' A file name containing "dkt_" overrides the orientation chosen above.
        If InStr(LCase(reportFileName), "dkt_", CompareMethod.Text) > 0 Then
            strPageType = "Docket"
        End If
        i = 0

        For Each xNode As XmlNode In elemList
            ' Line breaks become spaces so the FROM scan below only needs to look for spaces.
            SQL2Exec = Trim(xNode.ChildNodes(0).InnerText & "").Replace(vbCr, " ").Replace(vbLf, " ")
            DB = DataSourceName.Item(i).ChildNodes(0).InnerText
            i = i + 1
            Dim s As Integer = 0
            Dim n As Integer = 0
            TableName = ""
            Dim tempDT As DataTable = New DataTable
            Dim tmpWhreClause As String = " and "
            ' The appended filter starts with " and " when the query already has a WHERE clause,
            ' otherwise with " where ".
            If InStr(SQL2Exec, LCase(" where "), CompareMethod.Text) = 0 Then
                tmpWhreClause = " where "
            End If

            If InStr(SQL2Exec, LCase(" from"), CompareMethod.Text) > 0 Then

                ' The loop finds the first space, or the end of the text, after the word FROM. For
                ' "select * from pbstrans where x", s points at the space after "from" and n stops
                ' at 9, so Mid gives " pbstrans", which trims to "pbstrans".
                For n = 1 To SQL2Exec.Length - 1
                    s = InStr(SQL2Exec, LCase(" from"), CompareMethod.Text) + 5
                    If Mid(SQL2Exec, s + n, 1) = " " Or Mid(SQL2Exec, s + n, 1) = "" Then
                        TableName = Trim(Mid(SQL2Exec, s, n))
                        TableName = TableName.Replace("" & vbLf, "")
                        TableName = TableName.Replace("" & vbCr, "")
                        TableName = TableName.Replace("(", "")
                        TableName = TableName.Replace(")", "")
                        TableName = TableName.Replace(",", "")
                        TableName = TableName.Replace("pbo.", "")
                        TableName = TableName.Replace("pbs.", "")
                        TableName = Trim(TableName)
                        If InStr(SQL2Exec, "pbstrans", CompareMethod.Text) > 0 Then
                            Dim sqlTail As String = cutSqlTail(SQL2Exec)
                            ' The query is rebuilt as its text, the pbstrans.id filter, then
                            ' whatever cutSqlTail returned. Single quotes in TransID are doubled,
                            ' so O'1 becomes 'O''1'.
                            SQL2Exec = SQL2Exec & tmpWhreClause & " pbstrans.id = '" & Replace(TransID & "", "'", "''") & "'" & sqlTail
                        End If
                        Dim UI_SQL As String = SQL2Exec
                        ' The SQL is embedded in an "&"-separated command string, so "&" and "<"
                        ' are replaced before it is inserted.
                        UI_SQL = UI_SQL.Replace("&", "^")
                        UI_SQL = UI_SQL.Replace("<", "`")
                        Dim isPBO As Boolean = False
                        ' A data source named "pbo" in any case reads PBO.mdb; every other name
                        ' reads PBS.mdb.
                        If LCase(DB) = "pbo" Then
                            isPBO = True
                        End If
                        Dim DBN As String = "PBS.mdb"
                        If isPBO Then DBN = "PBO.mdb"

                        Dim dsData As New DataSet
                        Dim cmd As String = "f=getpbsdatadx&sql=" & UI_SQL & "&lcn=" & DBLocation & "&db=" & DBN & "&maxrec=&typData=true&serverIP=&pagefield=&ownerlock=false"
                        dsData = NetObj.GetServerData(ServerIP, GlobalSettings.fnKey(cmd))
                        ' The server reports failure through a DataSet name starting with "!",
                        ' which is rethrown here and surfaces through printRDL's handler.
                        If Mid(dsData.DataSetName, 1, 1) = "!" Then
                            Throw New Exception(dsData.DataSetName)
                        End If

                        ' Only the first returned table is kept, renamed to the parsed table name.
                        ' Exit For ends the scan once the table name has been found.
                        tempDT = dsData.Tables(0).Copy
                        tempDT.TableName = TableName
                        ds.Tables.Add(tempDT.Copy)
                        Exit For
                    End If
                Next
            End If
        Next
        Return ds
    End Function
    ''' <summary>
    ''' Leaves ds unchanged when there is no pbstrans table or it has no rows.
    ''' </summary>
    Function prepareDSForPrinting(ByVal ds As DataSet) As DataSet
        If ds.Tables.Contains("pbstrans") = False Then
            Return ds
        End If

        If ds.Tables("Pbstrans").Rows.Count = 0 Then
            Return ds
        End If
        If ds.Tables("pbstrans").Columns.Contains("carton") = False Then
            ds.Tables("pbstrans").Columns.Add("carton", Type.GetType("System.Single"))
        End If
        If ds.Tables("pbstrans").Columns.Contains("cartons") = False Then
            ds.Tables("pbstrans").Columns.Add("cartons", Type.GetType("System.Single"))
        End If

        Dim dr As DataRow = ds.Tables("Pbstrans").Rows(0)
        Dim i As Integer

        ' With Copies = 3 and one row, two more copies of row 0 are imported, giving cartons
        ' numbered 1, 2 and 3, each with cartons = 3. Any extra original rows are numbered too,
        ' but cartons still holds Copies.
        If Copies > 1 Then
            For i = 0 To Copies - 2
                ds.Tables("Pbstrans").ImportRow(dr)
            Next
        End If

        For i = 0 To ds.Tables("Pbstrans").Rows.Count - 1
            ds.Tables("Pbstrans").Rows(i)("carton") = i + 1
            ds.Tables("Pbstrans").Rows(i)("cartons") = Copies
        Next
        Return ds
    End Function
    ''' <summary>
    ''' Maps "*DG*" and "*DD*" to "DG" and "DD", then returns fields two and three of the first
    ''' entry whose first field matches case-insensitively. For "dg|P1|T2@dd|P2|T1" and "*DG*", the
    ''' result is "P1~T2". Returns "" when nothing matches or no configuration is set.
    ''' </summary>
    Function getPrinterName(ByVal specialRPT)
        If UCase(specialRPT) = "*DG*" Then
            specialRPT = "DG"
        End If
        If UCase(specialRPT) = "*DD*" Then
            specialRPT = "DD"
        End If
        Dim cfgData As String = PrinterINIFileFromPeachApp
        If cfgData > "" Then
            Dim ar() As String = cfgData.Split("@")
            For i As Integer = 0 To ar.Length - 1
                Dim cfg() As String = ar(i).Split("|")
                Dim s1 As String = LCase("" & Trim(cfg(0)) & "")
                If s1 = LCase(specialRPT) Then
                    Return cfg(1) & "~" & cfg(2)
                End If

            Next
        End If
        Return ""
    End Function
    ''' <summary>
    ''' Signature used by the CPEvents event.
    ''' </summary>
    Delegate Sub CPEventsEventHandler(ByVal Status As String)


End Class
