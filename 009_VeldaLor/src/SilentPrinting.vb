' Prints one transaction's report definition (.rdl) without user interaction. printRDL unpacks the
' argument array and getReportDS reads every query in the RDL. It narrows each query to the
' transaction, fetches the rows from the server through NetObj and reshapes stock-line tables with
' padding, kit child rows, shading, product fields and payment names. The filled DataSet goes to
' printReport, which renders a PDF and sends it through PdfPrint, or to printReportImage when
' printReportImage.ini sits beside the executable; that path renders EMF pages via Export and
' CreateStream and draws them in PrintPage. getReportDS must run before either print path because
' it sets strPageType, which both read. Option Compare Text makes =, <>, > and InStr without a
' compare argument ignore case throughout this class.
Option Compare Text

Imports System.Drawing.Imaging
Imports System.Drawing.Printing
Imports System.IO
Imports System.Net.Mail
Imports System.Text
Imports System.Web
Imports System.Xml
Imports System.Math
Imports Microsoft.Reporting.WinForms
Imports System.Threading
Imports Winnovative.PdfPrint
Imports Tyro.Integ
Imports Tyro
Imports Microsoft.VisualBasic.FileIO

Public Class SilentPrinting
    ''' <summary>
    ''' Statuses raised in order are "Preparing ... ", then "Printing: " plus the raw transaction
    ''' argument, then "Success". On failure the status is "!" followed by the error message, with
    ''' "retry" sent first when all image-print attempts have failed.
    ''' </summary>
    Public Event SilentPrintingEvent(ByVal Status As String)
    ''' <summary>
    ''' pbsDB and pboDB are rebuilt from PbsvbFolder at the start of getReportDS. TransID has "@"
    ''' stripped, and its first two characters select the filtering and database rules in
    ''' getReportDS.
    ''' </summary>
    Dim pbsDB, pboDB, PbsvbFolder As String, TransID As String = "", rdlFile As String = ""
    Dim PreviewDoc As Boolean = False
    ''' <summary>
    ''' Copies comes from Val of argument 7, so a blank or non-numeric argument yields 0.
    ''' </summary>
    Dim Copies As Integer = 1, ServerIP As String = ""
    ''' <summary>
    ''' strPageType starts as Landscape and is overwritten by getReportDS with Portrait, Landscape
    ''' or Docket. Export, printReportImage and printReport all branch on it.
    ''' </summary>
    Dim DBLocation As String = "", PrinterName As String = "", strPageType As String = "Landscape", PrinterINIFileFromPeachApp As String = ""
    Dim parentParams As String = ""
    ''' <summary>
    ''' Holds one MemoryStream per rendered EMF page, filled by CreateStream during Export and read
    ''' in order by PrintPage.
    ''' </summary>
    Private m_streams As IList(Of Stream)
    ''' <summary>
    ''' Index of the next page PrintPage will draw; it must be 0 before every pd.Print so that each
    ''' attempt starts at page one.
    ''' </summary>
    Private m_currentPageIndex As Integer
    Public Event CPEvents(ByVal Status As String)
    ''' <summary>
    ''' Stage label updated as work progresses, so the catch in printRDL can log how far the job
    ''' got.
    ''' </summary>
    Dim UpToStepNo As String = ""


    ''' <summary>
    ''' Expects at least nine arguments: 2 the data folder (also DBLocation), 3 the transaction id,
    ''' 4 the RDL name under GlobalSettings.storeFolder, 5 the preview flag, 6 the printer, 7 copies
    ''' and 8 the server IP. Every exception is caught here, logged with its stage and turned into a
    ''' "!" event, so callers never see an exception.
    ''' </summary>
    Sub printRDL(ByVal cmd() As String)
        Try
            UpToStepNo = "Start"

            Dim joinedArgs As String = String.Join("~", cmd.ToArray)

            UpToStepNo = "Set Variables"
            PrinterINIFileFromPeachApp = GlobalSettings.PublicPrinterNames
            PbsvbFolder = cmd(2)
            ' The "@" characters are removed before TransID is used in SQL filters, but the
            ' "Printing:" event still shows the raw argument.
            TransID = cmd(3) : TransID = TransID.Replace("@", "")
            rdlFile = GlobalSettings.storeFolder & "\" & cmd(4)
            ' Mid$ from Length-3 for 4 characters is the last four characters, so a name such as
            ' "inv" becomes "inv.rdl" and "inv.rdl" is left alone.
            If LCase(Mid$(rdlFile, rdlFile.Length - 3, 4)) <> ".rdl" Then
                rdlFile = rdlFile & ".rdl"
            End If
            ' The string argument is converted to Boolean by VB, so anything other than a Boolean
            ' word or a number throws and is logged as stage "Set Variables".
            PreviewDoc = cmd(5)
            Copies = Val(cmd(7) & "")
            ServerIP = cmd(8)
            DBLocation = cmd(2) : PrinterName = cmd(6)
            ' A blank, *DG* or *DD* printer is looked up in the printer list, and the third field
            ' of the matching entry is kept. For example, with the list "DD|x|Lab1" and printer
            ' "*DD*", getPrinterName returns "x~Lab1" and PrinterName becomes "Lab1". With no
            ' match the name stays blank.
            If PrinterName = "" Or UCase(PrinterName) = "*DG*" Or UCase(PrinterName) = "*DD*" Then
                PrinterName = getPrinterName(PrinterName)
                If InStr(PrinterName, "~", vbTextCompare) > 0 Then PrinterName = PrinterName.Split("~")(1)
            End If


            UpToStepNo = "Check File"
            If File.Exists(rdlFile) = False Then Throw New Exception("File: " & rdlFile & " does not exist...")

            RaiseEvent SilentPrintingEvent("Preparing ... ")

            Dim ds As New DataSet()
            UpToStepNo = "Creating Document"
            ds = getReportDS(rdlFile)


            RaiseEvent SilentPrintingEvent("Printing: " & cmd(3))

            ' The marker file alone decides the path: printReport (PDF through PdfPrint) by
            ' default, and printReportImage (EMF pages through PrintDocument) when the file
            ' exists.
            If File.Exists(AppDomain.CurrentDomain.BaseDirectory & "printReportImage.ini") = False Then
                UpToStepNo = "Printing Report Method"
                printReport(ds, rdlFile, PreviewDoc)

            Else
                UpToStepNo = "Printing Image Method"
                printReportImage(ds, rdlFile)
            End If

            RaiseEvent SilentPrintingEvent("Success")
        Catch ex As Exception

            ' The log line carries the stage and, when present, the full inner exception text.
            ' Only the outer message reaches the event.
            Dim a As String = "Printing Error (Stage: " & UpToStepNo & ") -- " & ex.Message
            If IsNothing(ex.InnerException) = False Then a = a & ". --- more: " & ex.InnerException.ToString()
            GlobalSettings.share_addToLogFile(a)

            RaiseEvent SilentPrintingEvent("!" & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Renders the report to EMF page streams and prints them with a PrintDocument, retrying failed
    ''' prints. It returns True both when printing succeeds and when the render produced no pages,
    ''' and throws after three failed attempts.
    ''' </summary>
    Public Function printReportImage(ByVal ds As DataSet, ByVal reportFileName As String)
        UpToStepNo = "Printing Image Method #1"
        Dim report As New Microsoft.Reporting.WinForms.LocalReport()
        report.LoadReportDefinition(loadReportDef(reportFileName))


        Dim dsName As String = ""
        Dim DTable As New DataTable
        ' Each table is registered under its own TableName, which getReportDS sets to the FROM
        ' table name. LocalReport only binds a source whose name matches a dataset name in the
        ' RDL.
        For i As Integer = 0 To ds.Tables.Count - 1
            dsName = ds.Tables(i).TableName
            DTable = ds.Tables(i)
            report.DataSources.Add(New ReportDataSource(dsName, DTable))
        Next

        Dim pd As New PrintDocument()

        pd.PrinterSettings.PrinterName = Me.PrinterName
        pd.PrinterSettings.Copies = Me.Copies

        ' StandardPrintController prints without the progress dialog that PrintDocument shows by
        ' default.
        Dim spc As New StandardPrintController()
        pd.PrintController = spc

        UpToStepNo = "Printing Image Method #2"
        ' Export must run before the checks below because it replaces m_streams with the freshly
        ' rendered pages.
        Export(report)
        UpToStepNo = "Printing Image Method #3"
        m_currentPageIndex = 0
        ' A report that rendered no pages returns True without touching the printer.
        If m_streams Is Nothing Or m_streams.Count = 0 Then
            Return True
        End If
        AddHandler pd.PrintPage, AddressOf PrintPage

        ' Docket counts as portrait here. Export has already sized its pages to 80mm by 300mm.
        If strPageType = "Portrait" Or strPageType = "Docket" Then
            pd.DefaultPageSettings.Landscape = False
        ElseIf strPageType = "Landscape" Then
            pd.DefaultPageSettings.Landscape = True
        End If
        UpToStepNo = "Printing Image Method #4"
        ' The loop allows three attempts. Each failed attempt is logged and followed by a 500 ms
        ' pause, and reaching i = 4 raises "retry" and throws.
        For i = 1 To 4
            If i > 3 Then
                RaiseEvent SilentPrintingEvent("retry")
                Throw New Exception("Printing failed after 3 attempts.")
            End If
            Try
                m_currentPageIndex = 0
                ' Before every attempt all streams are rewound and the page index reset, so a
                ' retry reprints from page one instead of continuing from where the failure
                ' stopped.
                For Each s As Stream In m_streams : s.Position = 0 : Next
                pd.Print()
            Catch ex As Exception
                Dim a As String = "Printing Error (Retrying Attempt: " & i & " of 3) " & ex.Message

                If IsNothing(ex.InnerException) = False Then a = a & ". --- more: " & ex.InnerException.ToString() & "."

                GlobalSettings.share_addToLogFile(a)
                System.Threading.Thread.Sleep(500)
                Continue For
            End Try

            Exit For
        Next
        UpToStepNo = "Printing Image Method #5"

        Return True
    End Function
    ''' <summary>
    ''' Builds the report's DataSet with one DataTable per CommandText that contains " from", named
    ''' after its first FROM table. Queries are processed in document order, and SupplierCode, Area
    ''' and BatchNo are captured from the pbstrans result. Supplier, customer, vehicle, invpmt and
    ''' csgnarea queries therefore only get real filter values when the pbstrans query comes earlier
    ''' in the RDL. Before that they filter on blank values.
    ''' </summary>
    Public Function getReportDS(ByVal reportFileName As String) As DataSet
        UpToStepNo = "Creating Document: #1"

        Dim dsTmp As New DataSet

        Dim TType As String = UCase(Mid$(TransID, 1, 2))
        Dim SupplierCode As String = "", Command1 As String = "", DBName As String = "", TabName As String = ""
        Dim Cmd2 As String = "", Area As String = ""
        pbsDB = PbsvbFolder & "\" & "Pbs.mdb"
        pboDB = PbsvbFolder & "\" & "Pbo.mdb"

        Dim BatchNo As Integer = 0
        Dim doc As New XmlDocument()
        doc.LoadXml(IO.File.ReadAllText(reportFileName))
        UpToStepNo = "Creating Document: #2"
        Dim nodeListCMD As XmlNodeList = doc.GetElementsByTagName("CommandText")
        Dim nodeListDBName As XmlNodeList = doc.GetElementsByTagName("DataSourceName")
        Dim nodeListPrinterName As XmlNodeList = doc.GetElementsByTagName("PageHeight")
        Dim nodeListPrinterName2 As XmlNodeList = doc.GetElementsByTagName("PageWidth")
        Dim nodeListCode As XmlNodeList = doc.GetElementsByTagName("Code")

        ' Val reads the leading number and ignores the unit, so "11.69in" gives 11.69, stored as
        ' 12, and "8.27in" gives 8. Height greater than width means Portrait; equal or smaller
        ' means Landscape.
        Dim ph As Integer = Val(nodeListPrinterName.Item(0).ChildNodes(0).Value.ToString() & "")
        Dim pw As Integer = Val(nodeListPrinterName2.Item(0).ChildNodes(0).Value.ToString() & "")

        If ph > pw Then
            strPageType = "Portrait"
        Else
            strPageType = "Landscape"
        End If
        ' A file name containing "dkt_" forces Docket whatever the page dimensions are.
        If InStr(LCase(reportFileName), "dkt_", vbTextCompare) > 0 Then strPageType = "Docket"


        UpToStepNo = "Creating Document: #3"
        Dim adLines As Boolean = False
        ' adLines is set when any Code element's text is exactly "dim workshop" (ignoring case).
        ' It stops CO/SO/QT transaction tables from being sent to PBO.mdb further down.
        For Each item1 As Object In nodeListCode
            Dim a1 As String = item1.InnerText
            If LCase(a1) = "dim workshop" Then adLines = True
        Next


        Dim n2 As Integer = 0
        ' CommandText and DataSourceName elements are paired by position through n2, so the RDL
        ' must list them in the same order.
        For Each node1 As XmlNode In nodeListCMD
            UpToStepNo = "Creating Document: #3." & n2
            Command1 = Trim(node1.ChildNodes(0).InnerText & "").Replace(vbCr, " ").Replace(vbLf, " ")
            DBName = nodeListDBName.Item(n2).ChildNodes(0).InnerText
            n2 += 1
            Dim clen As Integer = 0, MaxL As Integer = 0, TableName As String = ""
            Dim dt As New DataTable
            Dim whereCmd As String = " and "
            ' The filter is joined with " and " when the query already has " where ", otherwise
            ' with " where ".
            If InStr(Command1, LCase(" where "), vbTextCompare) = 0 Then whereCmd = " where "

            ' clen points at the space after "from", and the inner loop grows i until the next
            ' space or the end of the text. In "select * from pbstrans where x", " from" is at 9,
            ' clen is 14 and the space after "pbstrans" is at 23, so i = 9 and Mid gives "
            ' pbstrans", which trims to "pbstrans". Only the first FROM is used, and queries
            ' without " from" add no table.
            If InStr(Command1, LCase(" from"), vbTextCompare) > 0 Then
                For i = 1 To Command1.Length - 1
                    clen = InStr(Command1, LCase(" from"), vbTextCompare) + 5
                    If Mid$(Command1, clen + i, 1) = " " Or Mid$(Command1, clen + i, 1) = "" Then
                        TableName = Trim$(Mid$(Command1, clen, i))

                        TableName = TableName.Replace(vbLf, "")
                        TableName = TableName.Replace(vbCr, "")
                        TableName = TableName.Replace("(", "")
                        TableName = TableName.Replace(")", "")
                        TableName = TableName.Replace(",", "")
                        TableName = TableName.Replace("pbo.", "")
                        TableName = TableName.Replace("pbs.", "")
                        TableName = Trim(TableName)
                        ' Any query that mentions pbstrans anywhere, including in a join, is
                        ' filtered on pbstrans.id. The result of cutSqlTail is appended after the
                        ' filter.
                        If InStr(Command1, "pbstrans", vbTextCompare) > 0 Then
                            Dim sqlTail As String = cutSqlTail(Command1)
                            ' For SR transactions the id is uppercased and "SR" is swapped for
                            ' "SP", so "sr120" filters on "SP120".
                            If TType = "SR" Then
                                Command1 = Command1 & whereCmd & " pbstrans.id = '" & SqlText(UCase(TransID).Replace("SR", "SP")) & "' " & sqlTail
                            Else
                                Command1 = Command1 & whereCmd & " pbstrans.id = '" & SqlText(TransID) & "'" & sqlTail

                            End If
                        ElseIf InStr(Command1, "stktrans", vbTextCompare) > 0 Then
                            ' When there is an ORDER BY, the stktrans filter is spliced in before
                            ' it so the clause stays last in the SQL.
                            If InStr(Command1, " order by ", vbTextCompare) > 0 Then
                                If InStr(Command1, LCase(" where "), vbTextCompare) > 0 Then
                                    Command1 = Replace(Command1, " order by", " and stktrans.id = '" & SqlText(TransID) & "' order by ", 1, -1, vbTextCompare)
                                Else
                                    Command1 = Replace(Command1, " order by", whereCmd & " stktrans.id = '" & SqlText(TransID) & "' order by ", 1, -1, vbTextCompare)
                                End If
                            Else
                                Command1 = Command1 & whereCmd & " stktrans.id = '" & SqlText(TransID) & "'"
                            End If
                        ElseIf UCase(TableName) = "SUPPLIER" Then
                            Command1 = Command1 & whereCmd & " supplier.suppcode = '" & SqlText(SupplierCode) & "'"
                        ElseIf UCase(TableName) = "CUSTOMER" Then
                            Command1 = Command1 & whereCmd & " customer.custcode = '" & SqlText(SupplierCode) & "'"
                        ElseIf UCase(TableName) = "VEHICLE" Then
                            Command1 = Command1 & whereCmd & " vehicle.rego = '" & SqlText(SupplierCode) & "'"

                        ElseIf UCase(TableName) = "INVPMT" Then

                            ' A BatchNo above 0, taken from pbstrans, wins over the reference and
                            ' customer/supplier match.
                            If BatchNo > 0 Then
                                Command1 = Command1 & whereCmd & " invpmt.batch = " & BatchNo

                            Else
                                Command1 = Command1 & whereCmd & " invpmt.reference = '" & SqlText(TransID) & "' and invpmt.custsupp = '" & SqlText(SupplierCode) & "'"

                            End If

                        ElseIf UCase(TableName) = "CSGNAREA" Then
                            ' Area > "" is true only for non-blank text, so a blank area leaves
                            ' csgnarea unfiltered.
                            If Area > "" Then Command1 = Command1 & whereCmd & " area = '" & SqlText(Area) & "'"

                        End If
                        Cmd2 = Command1
                        ' The request is a string of key=value pairs joined by "&", so "&" and "<"
                        ' in the SQL are swapped for "^" and "`" before it is embedded in the
                        ' request.
                        Cmd2 = Cmd2.Replace("&", "^")
                        Cmd2 = Cmd2.Replace("<", "`")
                        Dim PBOReq As Boolean = False
                        If LCase(DBName) = "pbo" Then PBOReq = True
                        ' Data goes to PBO.mdb when the data source is named pbo, or for
                        ' pbstrans/stktrans on CO, SO and QT transactions without the workshop
                        ' marker. Everything else goes to PBS.mdb.
                        If (UCase(TableName) = "PBSTRANS" Or UCase(TableName) = "STKTRANS") And (TType = "CO" Or TType = "SO" Or TType = "QT") And adLines = False Then PBOReq = True


                        Dim dv As String = "PBS.mdb"
                        If PBOReq = True Then dv = "PBO.mdb"
                        Dim ds As New DataSet, dx As String = ""
                        dx = "f=getpbsdatadx&sql=" & Cmd2 & "&lcn=" & DBLocation & "&db=" & dv & "&maxrec=&typData=true&serverIP=&pagefield=&ownerlock=false"
                        ds = NetObj.GetServerData(ServerIP, GlobalSettings.fnKey(dx))
                        ' The server signals failure with a DataSetName starting with "!". That
                        ' text becomes the exception message shown in the "!" event.
                        If Mid$(ds.DataSetName, 1, 1) = "!" Then
                            Throw New Exception(ds.DataSetName)
                        Else
                            dt = ds.Tables(0).Copy()

                            dt.TableName = TableName
                            ' Only the first pbstrans row is read. SO, GI, SR and SP transactions
                            ' take SuppCode, and the others take CustCode, into SupplierCode for
                            ' the queries that follow.
                            If UCase(TableName) = "PBSTRANS" Then
                                If UCase(Mid$(TransID, 1, 2)) = "SO" Or UCase(Mid$(TransID, 1, 2)) = "GI" Or UCase(Mid$(TransID, 1, 2)) = "SR" Or UCase(Mid$(TransID, 1, 2)) = "SP" Then

                                    If dt.Columns.Contains("SuppCode") = True Then SupplierCode = Trim$(dt.Rows(0)("SuppCode") & "")
                                Else
                                    If dt.Columns.Contains("CustCode") = True Then SupplierCode = Trim$(dt.Rows(0)("CustCode") & "")
                                End If
                                If dt.Columns.Contains("Area") = True Then Area = Trim$(dt.Rows(0)("Area") & "")
                                If dt.Columns.Contains("BatchNo") = True Then BatchNo = Val(dt.Rows(0)("BatchNo") & "")
                            End If
                            If UCase(TableName) = "STKTRANS" Then
                                If dt.Columns.Contains("Part") = True Then
                                    For r As Integer = 0 To dt.Rows.Count - 1
                                        ' Each "??" in a part code is replaced with Chr(160).
                                        dt.Rows(r)("Part") = Trim$(dt.Rows(r)("Part") & "").Replace("??", Chr(160))
                                    Next
                                End If
                            End If

                            Dim colLen As Integer = 0, unPrintableReport As String = ""
                            ' The first line of _addLines.rdl gives the rows per block. Blank rows
                            ' are added until the count is a multiple of it. With 13 and 20 rows,
                            ' 6 rows are added to reach 26. A first line of 0 or text keeps 13.
                            ' Dockets are never padded.
                            If UCase(TableName) = "STKTRANS" And File.Exists(GlobalSettings.storeFolder & "\_addLines.rdl") And strPageType <> "Docket" Then
                                colLen = 13
                                Dim fs1 As New FileStream(GlobalSettings.storeFolder & "\_addLines.rdl", FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
                                Dim sr1 As New StreamReader(fs1)
                                Dim fileLines As Integer = Val(sr1.ReadLine & "")
                                If fileLines <> 0 Then colLen = fileLines
                                sr1.Close() : fs1.Close()

                                For j As Integer = 0 To colLen
                                    If dt.Rows.Count Mod (colLen) <> 0 Then dt.Rows.Add(dt.NewRow())
                                Next
                            End If


                            ' A kit parent arrives as a row whose kitpart column holds a
                            ' component. The three passes below turn those into separate child
                            ' rows placed under their parent line.
                            If UCase(TableName) = "STKTRANS" And dt.Columns.Contains("kitpart") Then
                                If dt.Columns.Contains("rw_kitline") = False Then dt.Columns.Add("rw_kitline", Type.GetType("System.String"))
                                If dt.Columns.Contains("prodlcn") Then dt.Columns("prodlcn").ColumnName = "kitlcn"

                                Dim cName As String = "", arrC As New List(Of String), c As Integer = 0
                                For c = 0 To dt.Rows.Count - 1
                                    If Trim$(dt.Rows(c)("kitpart") & "") > "" Then
                                        ' The component quantity is scaled by the supplied
                                        ' quantity; Supp 3 with KitQty 2 gives KitQty 6.
                                        If dt.Columns.Contains("kitqty") = True Then dt.Rows(c)("KitQty") = Val(dt.Rows(c)("Supp") & "") * Val(dt.Rows(c)("KitQty") & "")
                                    End If
                                Next
                                c = 0
                                ' The first row for each Part plus Lne pair keeps its part. It
                                ' loses its kitpart to a new row inserted right after it. That
                                ' inserted row has no Part, so the loop passes over it. Later rows
                                ' with the same Part and Lne are not split and still hold kitpart,
                                ' so the next pass turns them into children as well.
                                Do While c < dt.Rows.Count
                                    If Trim$(dt.Rows(c)("kitpart") & "") > "" And Trim$(dt.Rows(c)("Part") & "") > "" Then
                                        If arrC.Contains(Trim$(dt.Rows(c)("Part") & "") & "Lne:" & Trim$(dt.Rows(c)("Lne") & "")) = False Then

                                            Dim nr As DataRow = dt.NewRow
                                            nr("lne") = Val(dt.Rows(c)("lne") & "")
                                            nr("kitpart") = Trim$(dt.Rows(c)("kitpart") & "")
                                            dt.Rows(c)("kitpart") = ""
                                            If dt.Columns.Contains("kitqty") = True Then nr("KitQty") = Val(dt.Rows(c)("KitQty") & "")
                                            If dt.Columns.Contains("kitdescr") = True Then nr("kitdescr") = Trim$(dt.Rows(c)("kitdescr") & "")
                                            If dt.Columns.Contains("kitlcn") = True Then nr("kitlcn") = Trim$(dt.Rows(c)("kitlcn") & "")

                                            dt.Rows.InsertAt(nr, c + 1)
                                            arrC.Add(Trim$(dt.Rows(c)("Part") & "") & "Lne:" & Trim$(dt.Rows(c)("Lne") & ""))
                                        End If
                                    End If
                                    c += 1
                                Loop
                                c = 0
                                ' Every row still holding kitpart becomes a child. Columns whose
                                ' names lack "kit", "lne" or "supp" are nulled, then Part, Ord,
                                ' Supp, Desc, Location and rw_kitline are set from the kit fields.
                                ' For component "B7" with KitQty 6, Part becomes Chr(160) & " -
                                ' B7" and Ord and Supp become 6.
                                For c = 0 To dt.Rows.Count - 1
                                    If Trim$(dt.Rows(c)("kitpart") & "") > "" Then
                                        Dim k As Integer = 0, clnN As String = ""
                                        For k = 0 To dt.Columns.Count - 1
                                            clnN = LCase(dt.Columns(k).ColumnName)
                                            If InStr(clnN, "kit", vbTextCompare) = 0 And InStr(clnN, "lne", vbTextCompare) = 0 And InStr(clnN, "Supp", vbTextCompare) = 0 Then
                                                dt.Rows(c)(clnN) = System.DBNull.Value
                                            End If
                                        Next
                                        dt.Rows(c)("Part") = Chr(160) & " - " & Trim$(dt.Rows(c)("kitpart") & "")
                                        If dt.Columns.Contains("kitqty") = True Then
                                            dt.Rows(c)("Ord") = Val(dt.Rows(c)("KitQty") & "")
                                            dt.Rows(c)("Supp") = Val(dt.Rows(c)("KitQty") & "")
                                        End If

                                        If dt.Columns.Contains("kitdescr") = True Then dt.Rows(c)("Desc") = "**KIT: " & Trim$(dt.Rows(c)("kitdescr") & "")
                                        If dt.Columns.Contains("kitlcn") = True Then dt.Rows(c)("Location") = Trim$(dt.Rows(c)("kitlcn") & "")
                                        dt.Rows(c)("rw_kitline") = "kit_child"

                                    End If
                                Next
                            End If
                            ' Shading runs after padding and kit insertion, so every final row
                            ' alternates. Row 0 is Whitesmoke, row 1 is White, and so on.
                            If UCase(TableName) = "STKTRANS" Or UCase(TableName) = "INVPMT" Then ''StkTrans, InvPmt
                                If dt.Columns.Contains("rw_shade") = False Then dt.Columns.Add("rw_shade", Type.GetType("System.String"))
                                For c = 0 To dt.Rows.Count - 1
                                    If c Mod 2 <> 0 Then
                                        dt.Rows(c)("rw_shade") = "White"
                                    Else
                                        dt.Rows(c)("rw_shade") = "Whitesmoke"
                                    End If
                                Next
                            End If

                            If UCase(TableName) = "STKTRANS" Then
                                ' Only stock tables with a product_ column are enriched, through a
                                ' second server call in getProductFields.
                                If dt.Columns.Contains("product_") Then
                                    dt = getProductFields(dt)
                                End If

                            End If
                            ' pmtmethod ends up holding the payment name. The code is kept in
                            ' pmtmethodcode, and pmtmethodcodename holds "code - name", so code 2
                            ' with name N gives "2 - N". Any error stops the conversion part-way
                            ' and is ignored.
                            If dt.Columns.Contains("pmtmethod") Then
                                Try
                                    If dt.Columns.Contains("pmtmethodcode") = False Then dt.Columns.Add("pmtmethodcode")
                                    If dt.Columns.Contains("pmtmethodname") = False Then dt.Columns.Add("pmtmethodname")
                                    If dt.Columns.Contains("pmtmethodcodename") = False Then dt.Columns.Add("pmtmethodcodename")
                                    For c = 0 To dt.Rows.Count - 1
                                        dt.Rows(c)("pmtmethodcode") = Trim$(dt.Rows(c)("pmtmethod") & "")
                                        dt.Rows(c)("pmtmethodname") = getPaymentName(Trim$(dt.Rows(c)("pmtmethod") & ""))
                                        dt.Rows(c)("pmtmethodcodename") = Trim$(dt.Rows(c)("pmtmethod") & "") & " - " & Trim$(dt.Rows(c)("pmtmethodname") & "")
                                        dt.Rows(c)("pmtmethod") = Trim$(dt.Rows(c)("pmtmethodname") & "")
                                    Next
                                Catch ex As Exception

                                End Try
                            End If

                            dsTmp.Tables.Add(dt.Copy())
                        End If
                        ' A query is processed once, at the first space after its table name.
                        Exit For
                    End If
                Next
            End If
        Next
        UpToStepNo = "Creating Document: #4"
        Return dsTmp
    End Function

    ''' <summary>
    ''' Doubles each single quote so the value stays inside a quoted SQL literal, turning O'Neil
    ''' into O''Neil; Nothing becomes an empty string.
    ''' </summary>
    Private Function SqlText(ByVal value As String) As String
        Return (value & "").Replace("'", "''")
    End Function

    ''' <summary>
    ''' Any exception from the lookup makes the method return the code itself, so callers always get
    ''' a value.
    ''' </summary>
    Public Function getPaymentName(code As String) As String
        Try
            Dim pm As New FentaZa.PaymentSourceListing
            Dim a As String = pm.getPaymentName(code)
            Return a
        Catch ex As Exception

        End Try
        Return code
    End Function

    ''' <summary>
    ''' Fills the product_ columns of a stock table by sending its part codes to the server and
    ''' copying back matching values. Rows are matched by position, and a row is only filled when
    ''' the returned Part equals its own Part and that Part sorts above "."; errors part-way leave
    ''' the remaining rows as they were.
    ''' </summary>
    Public Function getProductFields(dt As DataTable) As DataTable

        Dim ntr As New DataTable
        ntr = dt.Copy

        Dim fldName As String = ""



        ' The copy keeps only the part column, so the lookup table sent to the server holds just
        ' the part codes.
        For Each productfield As DataColumn In dt.Columns
            fldName = LCase(ntr.Columns(productfield.ColumnName).ToString())
            If fldName <> "part" Then
                ntr.Columns.Remove(productfield.ColumnName)
            End If

        Next


        Dim ids As New DataSet
        ntr.TableName = "Product"
        ' Each product_ column is requested under the text after its first underscore, so
        ' product_descr asks for descr.
        For Each productfield As DataColumn In dt.Columns
            fldName = LCase(dt.Columns(productfield.ColumnName).ToString())
            If InStr(fldName, "product_", vbTextCompare) > 0 Then

                ntr.Columns.Add(fldName.Split("_")(1))
            End If
        Next

        ' instkqty and custordqty are requested so product_localqty can be computed below.
        If dt.Columns.Contains("product_localqty") Then
            If ntr.Columns.Contains("instkqty") = False Then ntr.Columns.Add("instkqty")
            If ntr.Columns.Contains("custordqty") = False Then ntr.Columns.Add("custordqty")
        End If
        Dim dxData As String = ""
        ' The lookup table is serialised and escaped the same way as SQL in getReportDS, then sent
        ' as a GetXDX request against pbsDB indexed on Part.
        dxData = NetObj.CreateDXFromDataTable(ntr, 0)
        dxData = dxData.Replace("&", "^")
        dxData = dxData.Replace("<", "`")

        Dim index1 As String = "Part", index2 As String = ""
        Dim fx As String = "f=GetXDX&dxData=" & dxData & "&lcn=" & pbsDB & "&tablename=" & ntr.TableName & "&index1=" & index1 & "&index2=" & index2

        ids = NetObj.GetServerData(ServerIP, GlobalSettings.fnKey(fx))

        Try
            For c As Integer = 0 To ids.Tables(0).Rows.Count - 1
                If Trim$(ids.Tables(0).Rows(c)("Part") & "") = dt.Rows(c)("Part") And dt.Rows(c)("Part") > "." Then
                    For Each productfield As DataColumn In dt.Columns
                        fldName = LCase(dt.Columns(productfield.ColumnName).ToString())

                        If InStr(fldName, "product_", vbTextCompare) > 0 Then
                            Dim fieldValue As Object = ids.Tables(0).Rows(c)(fldName.Split("_")(1))
                            ' Double columns get Val of the returned value, so blanks become 0
                            ' instead of failing the assignment.
                            If InStr(productfield.DataType.ToString, "Double", vbTextCompare) > 0 Then
                                fieldValue = Val(ids.Tables(0).Rows(c)(fldName.Split("_")(1)) & "")
                            End If
                            If InStr(fldName, "product_note", vbTextCompare) > 0 Then ''column itself is casued error.
                                ' Line breaks in notes become spaces, then each double space
                                ' becomes a single space.
                                fieldValue = Trim$(CStr(fieldValue & "").Replace(ControlChars.Lf, " ").Replace(ControlChars.Cr, " ").Replace("  ", " "))
                            End If
                            dt.Rows(c)(fldName) = fieldValue
                        End If
                        If fldName = "product_localqty" Then
                            ' Local quantity is stock on hand minus customer orders, so instkqty
                            ' 10 and custordqty 3 give 7.
                            dt.Rows(c)(fldName) = Val(ids.Tables(0).Rows(c)("instkqty") & "") - Val(ids.Tables(0).Rows(c)("custordqty") & "")
                        End If
                    Next
                End If
            Next
        Catch ex As Exception
            Dim a As String = ex.Message
        End Try
        Return dt
    End Function
    ''' <summary>
    ''' Maps *DG* and *DD* to DG and DD, then searches the "@"-separated list of "key|a|b" entries
    ''' for the key, ignoring case. It returns "a~b" for the first match and "" when the list is
    ''' empty or nothing matches.
    ''' </summary>
    Public Function getPrinterName(specialRPT)
        If UCase(specialRPT) = "*DG*" Then specialRPT = "DG"
        If UCase(specialRPT) = "*DD*" Then specialRPT = "DD"

        Dim prs As String
        prs = PrinterINIFileFromPeachApp
        If prs > "" Then
            Dim pr() As String = prs.Split("@")
            For c = 0 To pr.Length - 1
                Dim prr() As String = pr(c).Split("|")
                If LCase(Trim$(prr(0)) & "") = LCase(specialRPT) Then Return prr(1) & "~" & prr(2)
            Next
        End If
        Return ""
    End Function
    'Routine to provide to the report renderer, in order to save an image for each page of the report.
    Public Function CreateStream() As Stream
        Dim stream As Stream = New MemoryStream()
        'Note that we are storing the stream in our private list of streams
        m_streams.Add(stream)
        Return stream
    End Function


    'Export the given report as an EMF (Enhanced Metafile) file
    Public Sub Export(ByVal report As LocalReport)
        Dim deviceInfo As String = ""

        ' Docket pages are 80mm by 300mm with no margins. Portrait and Landscape use 8.60in by
        ' 11.69in, swapped, with a 0.3in bottom margin.
        If strPageType = "Docket" Then
            deviceInfo = _
                "<DeviceInfo>" + _
                " <OutputFormat>EMF</OutputFormat>" + _
                " <PageWidth>80mm</PageWidth>" + _
                " <PageHeight>300mm</PageHeight>" + _
                " <MarginTop>0mm</MarginTop>" + _
                " <MarginBottom>0mm</MarginBottom>" + _
                " <MarginRight>0mm</MarginRight>" + _
                " <MarginLeft>0mm</MarginLeft>" + _
                "</DeviceInfo>"
        ElseIf strPageType = "Portrait" Then
            deviceInfo = _
                "<DeviceInfo>" + _
                " <OutputFormat>EMF</OutputFormat>" + _
                " <PageWidth>8.60in</PageWidth>" + _
                " <PageHeight>11.69in</PageHeight>" + _
                " <MarginTop>0in</MarginTop>" + _
                " <MarginBottom>0.3in</MarginBottom>" + _
                " <MarginRight>0in</MarginRight>" + _
                " <MarginLeft>0in</MarginLeft>" + _
                "</DeviceInfo>"
        ElseIf strPageType = "Landscape" Then
            deviceInfo = _
                "<DeviceInfo>" + _
                " <OutputFormat>EMF</OutputFormat>" + _
                " <PageWidth>11.69in</PageWidth>" + _
                " <PageHeight>8.60in</PageHeight>" + _
                " <MarginTop>0in</MarginTop>" + _
                " <MarginBottom>0.3in</MarginBottom>" + _
                " <MarginRight>0in</MarginRight>" + _
                " <MarginLeft>0in</MarginLeft>" + _
                "</DeviceInfo>"
        End If

        Dim warnings As Warning() = Nothing

        ' A new list before each render means m_streams holds only this report's pages, one stream
        ' added per CreateStream call.
        m_streams = New List(Of Stream)()

        report.Render("Image", deviceInfo, AddressOf CreateStream, warnings)

        ' Rendering leaves each stream positioned at its end, so they are rewound for Metafile to
        ' read.
        For Each stream As Stream In m_streams

            stream.Position = 0

        Next

    End Sub


    ''' <summary>
    ''' Returns the RDL as a UTF-8 stream after two text rewrites. Either spacing of the Switch
    ''' expression that maps payment codes 1 to 9 to names is replaced by the plain pmtmethod field,
    ''' matching getReportDS, which already stores the name in pmtmethod. One footer caption is also
    ''' reworded.
    ''' </summary>
    Public Function loadReportDef(ByVal reportFileName As String) As System.IO.MemoryStream
        Dim doc As New XmlDocument()
        doc.LoadXml(IO.File.ReadAllText(reportFileName))

        Dim oldPmth As String = "=Switch(First(Fields!pmtmethod.Value, 'pbstrans') = '1','Cash', First(Fields!pmtmethod.Value, 'pbstrans') = '2','EFTPos', First(Fields!pmtmethod.Value, 'pbstrans') = '3','BankCard', First(Fields!pmtmethod.Value, 'pbstrans') = '4','MasterCard', First(Fields!pmtmethod.Value, 'pbstrans') = '5','Visa', First(Fields!pmtmethod.Value, 'pbstrans') = '6', 'Amex/Other', First(Fields!pmtmethod.Value, 'pbstrans')  = '7','Direct Payment', First(Fields!pmtmethod.Value, 'pbstrans') = '8', 'Cheque',  First(Fields!pmtmethod.Value, 'pbstrans') = '9', 'Account')".Replace("'", """")
        Dim oldPmth1 As String = "=Switch(First(Fields!pmtmethod.Value, 'pbstrans') = '1', 'Cash', First(Fields!pmtmethod.Value, 'pbstrans') = '2', 'EFTPos', First(Fields!pmtmethod.Value, 'pbstrans') = '3', 'BankCard', First(Fields!pmtmethod.Value, 'pbstrans') = '4', 'MasterCard', First(Fields!pmtmethod.Value, 'pbstrans') = '5', 'Visa', First(Fields!pmtmethod.Value, 'pbstrans') = '6', 'Amex/Other', First(Fields!pmtmethod.Value, 'pbstrans') = '7', 'Direct Payment', First(Fields!pmtmethod.Value, 'pbstrans') = '8', 'Cheque', First(Fields!pmtmethod.Value, 'pbstrans') = '9', 'Account')".Replace("'", """")


        Dim nwPmth As String = "=First(Fields!pmtmethod.Value, 'pbstrans')".Replace("'", """")

        doc.InnerXml = doc.InnerXml.Replace(oldPmth, nwPmth).Replace(oldPmth1, nwPmth)

        doc.InnerXml = doc.InnerXml.Replace("Report by Peach Software", "Powered by Peach Software")
        Dim byteArray As Byte() = Encoding.UTF8.GetBytes(doc.OuterXml)
        Dim stream As New MemoryStream(byteArray)
        Return stream
    End Function

    ''' <summary>
    ''' Renders the report to PDF bytes and prints them with PdfPrint, setting printer, paper,
    ''' orientation, margins and resolution from marker files and stored layout settings. previewYN
    ''' is accepted but does not change what happens here.
    ''' </summary>
    Public Function printReport(ByVal ds As DataSet, ByVal reportFileName As String, ByVal previewYN As Boolean)
        UpToStepNo = "Printing Report Method #1"

        Dim report As New Microsoft.Reporting.WinForms.LocalReport()
        report.LoadReportDefinition(loadReportDef(reportFileName))

        Dim dsName As String = ""
        Dim DTable As New DataTable
        For i As Integer = 0 To ds.Tables.Count - 1
            dsName = ds.Tables(i).TableName
            DTable = ds.Tables(i)
            report.DataSources.Add(New ReportDataSource(dsName, DTable))
        Next
        Dim pdfcontent As Byte() = report.Render("PDF", "", Nothing, Nothing, Nothing, Nothing, Nothing)

        UpToStepNo = "Printing Report Method #2"
        ' Creating _createLogForDebug.txt beside the executable switches on step-by-step logging
        ' of the printer settings.
        Dim printlog As Boolean = False, diaglog As String = Application.StartupPath & "\_createLogForDebug.txt"
        If File.Exists(diaglog) = True Then printlog = True : GlobalSettings.share_addToLogFile("Printing Step 1: Log Detected")

        Dim dr As New PdfPrint
        dr.LicenseKey = GlobalSettings.GlobalPDFDocLicenseKey
        ' A blank printer name fails the test against ".", so PdfPrint keeps its own printer
        ' choice.
        If Me.PrinterName > "." Then dr.PrinterSettings.PrinterName = Me.PrinterName
        If printlog = True Then GlobalSettings.share_addToLogFile("Printing Step 2: Printer =" & Me.PrinterName)
        ' Dockets are detected from the file name and get zero margins. Unless
        ' dontsetprinterpage.ini exists, and only on a non-default printer that lists paper sizes,
        ' the paper is set from the printer's list.
        If InStr(UCase(reportFileName), "DKT_", vbTextCompare) > 0 Then
            dr.DefaultPageSettings.Margins = New System.Drawing.Printing.Margins(0, 0, 0, 0)
            If File.Exists(Application.StartupPath & "\dontsetprinterpage.ini") = False Then
                If dr.PrinterSettings.IsDefaultPrinter = False AndAlso dr.PrinterSettings.PaperSizes.Count > 0 Then
                    ' The printer's own default paper is matched by its exact height and width
                    ' first.
                    Dim pfound As Boolean = False, or_h As Integer = dr.PrinterSettings.DefaultPageSettings.PaperSize.Height, or_w As Integer = dr.PrinterSettings.DefaultPageSettings.PaperSize.Width
                    For i = 0 To dr.PrinterSettings.PaperSizes.Count - 1
                        If dr.PrinterSettings.PaperSizes(i).Height = or_h AndAlso dr.PrinterSettings.PaperSizes(i).Width = or_w Then
                            dr.DefaultPageSettings.PaperSize = dr.PrinterSettings.PaperSizes(i)
                            pfound = True
                            Exit For
                        End If
                    Next

                    ' Without an exact match, the first paper whose name contains either of the
                    ' two roll-paper name fragments is used. If none contains them, the paper is
                    ' left unchanged.
                    If pfound = False Then
                        Dim pnme As String = ""

                        For i = 0 To dr.PrinterSettings.PaperSizes.Count - 1
                            pnme = LCase(dr.PrinterSettings.PaperSizes(i).PaperName)
                            If InStr(pnme, "peach", vbTextCompare) > 0 Or InStr(pnme, "roll paper 80 x", vbTextCompare) > 0 Then ''Roll Paper 80 x 297mm
                                dr.DefaultPageSettings.PaperSize = dr.PrinterSettings.PaperSizes(i)
                                Exit For
                            End If
                        Next

                    End If
                End If
            End If
        Else
            If strPageType = "Landscape" Then dr.DefaultPageSettings.Landscape = True
            If printlog = True Then GlobalSettings.share_addToLogFile("Printing Step 3: Orientation =" & strPageType)

            ' Margins default to 40 hundredths of an inch on each side. If the server lookup
            ' fails, those defaults stand.
            Dim ml As Integer = 40, mr As Integer = 40, mt As Integer = 40, mb As Integer = 40
            Dim dsds As New DataSet, ods As String = "Select field, value from userlist where field like 'layout_PortraitMar*' or field like 'layout_LscapeMar*' order by field"
            dsds = NetObj.GetServerData(ServerIP, GlobalSettings.fnKey("f=getpbsdatadx&sql=" & ods & "&lcn=" & DBLocation & "&db=pbs.mdb&maxrec=&typData=true&serverIP=&pagefield=&ownerlock=false"))

            If Mid(dsds.DataSetName, 1, 1) = "!" Then
            Else
                Dim fld As String = "", ml_t As String = "", mr_t As String = "", mt_t As String = "", mb_t As String = "", cmd As String = "layout_portraitmar"
                If strPageType = "Landscape" Then cmd = "layout_lscapemar"
                For d = 0 To dsds.Tables(0).Rows.Count - 1
                    Dim ds1 As DataRow = dsds.Tables(0).Rows(d)
                    fld = Trim$(ds1("Value") & "")
                    If fld > "" Then
                        ' Stored margins are millimetres converted to hundredths of an inch. A
                        ' stored 10 becomes 39.37, which ends up as 39 in the Integer margin.
                        fld = Val(fld) / 25.4 * 100
                        If LCase(Trim$(ds1("Field") & "")) = cmd & "left" Then ml_t = Val(fld)
                        If LCase(Trim$(ds1("Field") & "")) = cmd & "right" Then mr_t = Val(fld)
                        If LCase(Trim$(ds1("Field") & "")) = cmd & "top" Then mt_t = Val(fld)
                        If LCase(Trim$(ds1("Field") & "")) = cmd & "bottom" Then mb_t = Val(fld)
                    End If
                Next
                ' If any one side has a stored value, all four are taken from the stored values,
                ' and a side with no value becomes 0.
                If ml_t > "" Or mr_t > "" Or mt_t > "" Or mb_t > "" Then
                    ml = Val(ml_t) : mr = Val(mr_t) : mt = Val(mt_t) : mb = Val(mb_t)
                End If
            End If

            If printlog = True Then GlobalSettings.share_addToLogFile("Printing Step 4: Margin(L,R,T,B) =" & ml & "," & mr & "," & mt & "," & mb)
            dr.DefaultPageSettings.Margins = New System.Drawing.Printing.Margins(ml, mr, mt, mb)
            ' The first line of _Resolution.ini sets the print resolution when it is above 0.
            If File.Exists(Application.StartupPath & "\_Resolution.ini") = True Then
                Dim _Resolution As Integer = 0, cnt As Integer = 0
                Dim fs As New FileStream(Application.StartupPath & "\_Resolution.ini", FileMode.Open, FileAccess.ReadWrite, FileShare.ReadWrite)
                Dim sr As New StreamReader(fs)
                _Resolution = Val(sr.ReadLine & "")
                sr.Close() : fs.Close()

                If _Resolution > 0 Then
                    dr.Resolution = _Resolution
                End If
                If printlog = True Then GlobalSettings.share_addToLogFile("Printing Step 4A: Resolution = " & dr.Resolution)
            End If


            ' With _SetPrinterPage.ini, the paper matching the printer's default dimensions is
            ' chosen, or else the first listed paper.
            If File.Exists(Application.StartupPath & "\_SetPrinterPage.ini") = True AndAlso dr.PrinterSettings.IsDefaultPrinter = False AndAlso dr.PrinterSettings.PaperSizes.Count > 0 Then
                Dim pfound As Boolean = False, or_h As Integer = dr.PrinterSettings.DefaultPageSettings.PaperSize.Height, or_w As Integer = dr.PrinterSettings.DefaultPageSettings.PaperSize.Width
                For i = 0 To dr.PrinterSettings.PaperSizes.Count - 1
                    If dr.PrinterSettings.PaperSizes(i).Height = or_h AndAlso dr.PrinterSettings.PaperSizes(i).Width = or_w Then
                        dr.DefaultPageSettings.PaperSize = dr.PrinterSettings.PaperSizes(i)
                        pfound = True
                        Exit For
                    End If
                Next
                If pfound = False Then dr.DefaultPageSettings.PaperSize = dr.PrinterSettings.PaperSizes(0)
                If printlog = True Then
                    Dim psH As Integer = dr.PrinterSettings.DefaultPageSettings.PaperSize.Height, PsW As Integer = dr.PrinterSettings.DefaultPageSettings.PaperSize.Width, psN As String = dr.DefaultPageSettings.PaperSize.PaperName
                    GlobalSettings.share_addToLogFile("Printing Step 5: DefaultPageSettings: Name= " & psN & "  |  H=" & psH & "  |  W=" & PsW)
                End If
            End If
        End If

        ' "X:\store\inv.rdl" gives "fentaza inv".
        dr.DocumentName = "fentaza " & reportFileName.Split("\")(reportFileName.Split("\").Length - 1).Replace(".rdl", "").Replace(".rdl", "")
        dr.PrinterSettings.Copies = Me.Copies
        dr.Print(pdfcontent)

        UpToStepNo = "Printing Report Method #3"

        Return True
    End Function
    ''Handler for PrintPageEvents
    Public Sub PrintPage(ByVal sender As Object, ByVal ev As PrintPageEventArgs)
        ' Each call draws the next page stream scaled to the whole page, then asks for another
        ' page while unread streams remain. It depends on m_currentPageIndex being reset before
        ' Print.
        Dim pageImage As New Metafile(m_streams(m_currentPageIndex))
        ev.Graphics.DrawImage(pageImage, ev.PageBounds)
        pageImage.Dispose()
        m_currentPageIndex += 1
        ev.HasMorePages = (m_currentPageIndex < m_streams.Count)
    End Sub
End Class
