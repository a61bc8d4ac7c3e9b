' Serves reports built from RDL definitions, driven by a single query-string parameter. Page_Load
' decides whether to build on the first load or on postbacks. PrepareReport splits the parameter
' on "~" and sends five-field requests to TransactionalDoc and all others to GenerateReport. Both
' generators get a DataSet from the shared GenRpt helper and treat a DataSetName starting with "!"
' as an error. They load the RDL from the Reports folder under the application base directory and
' rewrite widths and expressions in its XML. They then either bind it to ReportViewer1 (format 0)
' or render PDF (1) or Excel (2) straight into the response. Option Compare Text makes the =
' comparisons and InStr searches in this file case-insensitive.
Option Compare Text
Imports PeachOnlineServer
Imports Microsoft.Reporting.WebForms
Imports System.IO
Imports System.Xml
Imports System.Xml.Serialization
Imports System.Text
Imports System.Data.OleDb
Imports GemBox.Spreadsheet
Imports System.Web.UI
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports System.Web.Script.Serialization
Imports System.Runtime.Serialization.Json
Public Class PeachReportServer
    Inherits System.Web.UI.Page
    Dim dsEmail As New DataSet
    ''' <summary>
    ''' Raw query-string parameter as received. PrepareReport and TransactionalDoc store it here
    ''' (testRoutine stores a fixed literal) so the error handlers can write it back after the error
    ''' message.
    ''' </summary>
    Dim rqs As String = ""
    Dim isTest As Boolean = False
    ''' <summary>
    ''' Shared helper whose alphaX, qryDataset and GenerateTransaction members supply the split
    ''' parameter text and the DataSets. Being a field initializer, it is created once per page
    ''' object.
    ''' </summary>
    Dim GenRpt As New GenerateReport

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Dim Clearcast As Integer = 0
        If Request.QueryString.Count > 0 Then
            ' Only the first query-string value is used, whatever its key. It goes through
            ' GenRpt.alphaX and is split on "~". Field 3 is the value that PrepareReport and
            ' TransactionalDoc later read as the report format; fewer than four fields make
            ' GetValue(3) throw here.
            Dim req As String = GenRpt.alphaX(Request.QueryString.Item(0))
            Dim s() As String = req.Split("~")
            Clearcast = CInt(s.GetValue(3))
        End If
        ' Format 0, or no query string at all, builds the report only on the first request, so
        ' postbacks raised by the viewer do not rebuild it. A format above zero builds only on
        ' postback. A negative value matches neither branch and nothing is built.
        If Clearcast = 0 Then
            If Not IsPostBack Then PrepareReport()
        End If
        If Clearcast > 0 Then
            If IsPostBack Then PrepareReport()

        End If


    End Sub
    ''' <summary>
    ''' Writes one string to webLog.txt in the application base directory. FileMode.Create truncates
    ''' the file on every call, so it only holds the latest message. Any IO error, such as the file
    ''' being held open elsewhere, is swallowed.
    ''' </summary>
    Sub WriteLogFile(ByVal str As String)
        Try
            'Create a FileStream
            Dim fs As New FileStream(AppDomain.CurrentDomain.BaseDirectory & "webLog.txt", FileMode.Create, FileAccess.ReadWrite, FileShare.ReadWrite)
            'Create a StreamWriter from FileStream  
            Dim writer As New StreamWriter(fs)

            'Write to the file: ".txt"  
            writer.WriteLine(str)
            'Close the stream 
            writer.Close()
            'Close the file  
            fs.Close()
        Catch ex As Exception
            'NOP - log file in use

        End Try

    End Sub
    ''' <summary>
    ''' Runs the report pipeline on the fixed parameter string stored in rqs instead of the query
    ''' string. It reads the fields positionally and passes them to GenerateReport, whose parameter
    ''' types take them by implicit conversion.
    ''' </summary>
    Sub testRoutine()
        Dim ParamQRyStr, DbFile, ParamWhereSQL, ParamDBLoc, userName, databasenme As String
        Dim ParamRE, RptExtraOptions, serverIP, ParamDBType As String
        Dim MailAddress, Subject, MailContent, SendDate, Freq, LDate, EAccount As String
        Dim ParamRptFormat, ParamAutoClose As String
        Dim outlook, wantEmail As Boolean
        Dim ReportIDe, ReportBY, ReportNamee As String
        Dim DbName = ""
        Dim RptName, ExcelTemplate, PrinterName As String
        Dim ParamGrp1, ParamGrp2, ReportGroupBy, WizardSQL, ScalingOptions As String
        Dim Summary1, Summary2 As Boolean
        ScalingOptions = ""
        Dim RptDescription As String
        ParamDBType = ""
        outlook = True 'Default to Outlook Email
        ParamRE = ""
        MailAddress = ""
        Subject = ""
        MailContent = ""
        SendDate = ""
        Freq = ""
        LDate = ""
        EAccount = ""
        ExcelTemplate = ""
        PrinterName = ""
        ParamGrp1 = ""
        ParamGrp2 = ""
        Summary1 = False
        Summary2 = False
        ReportGroupBy = ""
        WizardSQL = ""
        rqs = "8265827184721684707896897471847102108284817087698616738482698170713109192409119669286267678280858996868487719696967267788571967267788571969696858234827167697485817286896784711669817916678796826734827167697485817286896784711669817916678796747178788119936984787295798573027875807102209369847872957875807102219650848170876986025071847281847967806971"
        Dim _tmp_rqs As String = GenRpt.alphaX(rqs)
        Dim ar() As String = _tmp_rqs.Split("~")
        DbFile = ar.GetValue(0) 'PBSDefault for PROD
        ParamQRyStr = ar.GetValue(1)
        ' Restores < and & from backtick and caret, so a filter sent as "name='B^Q' and qty`5"
        ' reaches the query as "name='B&Q' and qty<5".
        ParamQRyStr = ParamQRyStr.Replace("`", "<").Replace("^", "&")
        ParamDBLoc = ar.GetValue(2)  'Database + location e.g. \DB2010
        wantEmail = ar.GetValue(3)
        ParamRptFormat = ar.GetValue(4)
        ParamAutoClose = ar.GetValue(5)
        Summary1 = ar.GetValue(6)
        Summary2 = ar.GetValue(7)
        RptExtraOptions = ar.GetValue(8)
        WizardSQL = ar.GetValue(9)
        ' Fewer than 11 fields is the short layout. With 11 or more, fields 10 to 13 are first
        ' read as mail address, subject, body and send date.
        If ar.Count < 11 Then
            GenerateReport(DbFile, ParamQRyStr, ParamDBLoc, wantEmail, ParamRptFormat, ParamAutoClose, Summary1, Summary2, RptExtraOptions, WizardSQL)

        Else

            MailAddress = ar.GetValue(10)
            Subject = ar.GetValue(11)
            MailContent = ar.GetValue(12)
            ' {crlf} tokens in the body become real CR LF pairs, and the send date field gets
            ' ".pdf" appended, e.g. "weekly" becomes "weekly.pdf".
            MailContent = MailContent.Replace("{crlf}", vbCrLf)
            SendDate = ar.GetValue(13)
            SendDate &= ".pdf"
            GenerateReport(DbFile, ParamQRyStr, ParamDBLoc, wantEmail, ParamRptFormat, ParamAutoClose, Summary1, Summary2, RptExtraOptions, WizardSQL)

        End If


    End Sub
    ''' <summary>
    ''' Entry point for normal requests: every local starts empty, then the query string decides the
    ''' layout. With no query string it previews the PBSDefault report from C:\Pbsvb with no filter.
    ''' Any exception raised while parsing is swallowed, so a malformed parameter leaves an empty
    ''' page rather than an error text.
    ''' </summary>
    Sub PrepareReport()
        Dim ParamQRyStr, DbFile, ParamWhereSQL, ParamDBLoc, userName, databasenme As String
        Dim ParamRE, RptExtraOptions, serverIP, ParamDBType As String
        Dim MailAddress, Subject, MailContent, SendDate, Freq, LDate, EAccount As String
        Dim ParamRptFormat, ParamAutoClose As Integer
        Dim outlook, wantEmail As Boolean
        Dim ReportIDe, ReportBY, ReportNamee As String
        Dim RptName, ExcelTemplate, PrinterName As String
        Dim ParamGrp1, ParamGrp2, ReportGroupBy, WizardSQL, ScalingOptions As String
        Dim Summary1, Summary2 As Boolean
        ScalingOptions = ""
        Dim RptDescription As String
        Try
            DbFile = ""
            ParamQRyStr = ""
            ParamWhereSQL = ""
            ParamDBLoc = ""
            ParamRptFormat = 0
            ParamRE = ""
            MailAddress = ""
            Subject = ""
            MailContent = ""
            SendDate = ""
            Freq = ""
            LDate = ""
            EAccount = ""
            ExcelTemplate = ""
            PrinterName = ""
            ParamGrp1 = ""
            ParamGrp2 = ""
            Summary1 = False
            Summary2 = False
            ReportGroupBy = ""
            WizardSQL = ""
            If Request.QueryString.Count > 0 Then
                ' Kept raw so error output can echo exactly what the caller sent.
                rqs = Request.QueryString.Item(0)

                Dim _tmp_rqs As String = GenRpt.alphaX(Request.QueryString.Item(0))
                Dim ar() As String = _tmp_rqs.Split("~")
                DbFile = ar.GetValue(0) 'Database
                ' Exactly five fields is the transactional layout. TransactionalDoc re-reads and
                ' re-splits the query string itself rather than using ar.
                If ar.Count = 5 Then
                    TransactionalDoc()
                    Exit Sub
                End If
                ParamQRyStr = ar.GetValue(1)  'Handle SQL with & ( like B&Q )
                ParamQRyStr = ParamQRyStr.Replace("`", "<").Replace("^", "&") 'Handle SQL with & ( like B&Q )
                ParamDBLoc = ar.GetValue(2)  'Database + location e.g. \DB2010
                ' The string field converts implicitly to Integer. Non-numeric text throws and
                ' ends in the empty Catch below.
                ParamRptFormat = ar.GetValue(3) 'Report Output (0 = preview, 1 = pdf, 2 = excel)
                MailAddress = ar.GetValue(4) 'groupfields separated by ','
                Subject = ar.GetValue(5)
                ' The summary flags convert from text such as "True" or "False", or from a number
                ' where any non-zero value is True. Other text throws.
                Summary1 = ar.GetValue(6)    ' Summary1
                Summary2 = ar.GetValue(7)    'Summary2
                RptExtraOptions = ar.GetValue(8)
                WizardSQL = ""
                ' With 11 or more fields no report is generated and the page stays empty.
                If ar.Count < 11 Then 'WIZARD
                    GenerateReport(DbFile, ParamQRyStr, ParamDBLoc, ParamRptFormat, MailAddress, Subject, Summary1, Summary2, RptExtraOptions, WizardSQL)
                End If
            Else
                ' No parameter: fixed defaults, so the page still shows the default report in the
                ' viewer.
                DbFile = "PBSDefault"
                ParamQRyStr = ""
                ParamQRyStr = "" 'Handle SQL with & ( like B&Q )
                ParamDBLoc = "C:\Pbsvb"  'Database + location e.g. \DB2010
                ParamRptFormat = 0 'Report Output (0 = preview, 1 = pdf, 2 = excel)
                MailAddress = ""
                Subject = ""
                Summary1 = False    ' Summary1
                Summary2 = False    'Summary2
                RptExtraOptions = ""
                WizardSQL = ""
                GenerateReport(DbFile, ParamQRyStr, ParamDBLoc, ParamRptFormat, MailAddress, Subject, Summary1, Summary2, RptExtraOptions, WizardSQL)
            End If


        Catch ex As Exception


        End Try

    End Sub
    ''' <summary>
    ''' Builds one report. It fetches the data, loads and edits the RDL XML in memory, then shows or
    ''' renders it by RptFormat. Every exception, including the "!" dataset signal, ends in the
    ''' Catch, which replaces the response with an error text.
    ''' </summary>
    Sub GenerateReport(rptFile As String, WhereSQL As String, DBLocation As String, RptFormat As Integer, grp1 As String, grp2 As String, summ1 As Boolean, summ2 As Boolean, rptExtraOptions As String, wizardSQL As String)
        Dim ds As DataSet

        Dim divname, ColDefs, rowlist As XmlNodeList
        Dim warnings() As Warning = Nothing
        Dim streamIds() As String = Nothing
        Dim mimeType As String = Nothing
        Dim encoding As String = Nothing
        Dim extension As String = Nothing
        Dim deviceInfo As String = Nothing
        Dim col As String
        Dim i, j, tabixcolwidth As Integer
        Dim RptXMLDoc As XmlDocument
        Dim renderedBytes() As Byte
        Dim strX As String
        Dim myRPT As LocalReport
        Dim s As String
        Dim DBName = AppDomain.CurrentDomain.BaseDirectory
        Dim hasPics As Boolean
        Dim rowListName, rowNode, cellNode, tablix As XmlNodeList


        Try
            renderedBytes = Nothing

            Dim RptSourceStr As IO.MemoryStream
            myRPT = New LocalReport
            ds = New DataSet
            ' qryDataset receives every request parameter, including the format. Its tables are
            ' bound further down by table name, and ReportViewer matches those names against the
            ' dataset names declared in the RDL.
            ds = GenRpt.qryDataset(False, rptFile, WhereSQL, DBLocation, RptFormat, grp1, grp2, summ1, summ2, rptExtraOptions, wizardSQL)
            ' A DataSetName starting with "!" is the helper's error signal. Throwing moves control
            ' to the Catch, which writes that name as the error message.
            If (Mid(ds.DataSetName, 1, 1) = "!") Then Throw New ArgumentException(ds.DataSetName)
            RptXMLDoc = New XmlDocument()
            ' With no resolver, external DTDs or entities referenced from the RDL file are not
            ' fetched while loading.
            RptXMLDoc.XmlResolver = Nothing
            ' A name containing ".rdl" anywhere is used as given; otherwise the extension is
            ' appended. So "p_splist" and "p_splist.rdl" load the same file.
            If InStr(LCase(rptFile), ".rdl") > 0 Then
                RptXMLDoc.Load(DBName & "Reports/" & rptFile)
            Else
                RptXMLDoc.Load(DBName & "Reports/" & rptFile & ".rdl")
            End If
            'get the columndefinition collection
            ColDefs = RptXMLDoc.GetElementsByTagName("TablixColumn")
            rowListName = RptXMLDoc.GetElementsByTagName("Textbox Name")
            cellNode = RptXMLDoc.GetElementsByTagName("TablixCell")
            tablix = RptXMLDoc.GetElementsByTagName("TextAlign")
            rowNode = RptXMLDoc.GetElementsByTagName("TablixRow")
            rowlist = RptXMLDoc.GetElementsByTagName("InteractiveHeight")
            divname = RptXMLDoc.GetElementsByTagName("CellContents")
            col = 0
            tabixcolwidth = 0
            ' Wizard datasets carry generic columns exp1, exp2 … in their first positions, with
            ' headers in head1, head2 … of row 0. The loop walks them in step with TablixColumn i,
            ' covers at most 31 columns and stops at the first index whose name breaks the expN
            ' sequence.
            If ds.Tables.Contains("wizardds") Then
                For i = 0 To 30
                    If ds.Tables("wizardds").Columns(i).ColumnName <> "exp" & i + 1 Then Exit For
                    ' A blank header leaves that column's width as the RDL defines it.
                    If Trim(ds.Tables("wizardds").Rows(0)("head" & i + 1) & "") <> "" Then
                        Dim headStr As String
                        headStr = LCase(Trim(ds.Tables("wizardds").Rows(0)("head" & i + 1) & ""))
                        ' InStr returns a position and Or combines the positions bitwise, so any
                        ' match gives a non-zero, true result. For example, "product.name" has
                        ' ".name" at 8 and gets 5cm, "product.part" gets 3cm and "product.stkqty"
                        ' gets 2cm.
                        If InStr(headStr, ".name") Or InStr(headStr, ".desc") Then
                            col = "5cm"
                        ElseIf InStr(headStr, ".part") Or InStr(headStr, ".custcode") Or InStr(headStr, ".suppcode") Then
                            col = "3cm"
                        Else
                            col = "2cm"
                        End If

                        tabixcolwidth += Val(col)

                        ' The width is written into TablixColumn i, so the RDL column order must
                        ' line up with exp1, exp2 …
                        ColDefs(i).ChildNodes(0).ChildNodes(0).Value = col
                        Dim drX As DataRow = ds.Tables("wizardds").Rows(0)
                        ' These tests use the lower-cased headStr, but the Replace calls below act
                        ' on the stored header, and String.Replace stays case-sensitive despite
                        ' Option Compare Text. So "stktrans.valmtd" becomes "stktrans.ValMtd",
                        ' while "Stktrans.VALMTD" is left unchanged.
                        If headStr = "product.descr" Then drX("head" & i + 1) = "Product.Description"
                        If headStr = "stktrans.desc" Then drX("head" & i + 1) = "Stktrans.Description"
                        drX("head" & i + 1) = (drX("head" & i + 1)).replace("valmtd", "ValMtd")
                        drX("head" & i + 1) = (drX("head" & i + 1)).replace("valytd", "ValYtd")
                        drX("head" & i + 1) = (drX("head" & i + 1)).replace("qtymtd", "QtyMtd")
                        drX("head" & i + 1) = (drX("head" & i + 1)).replace("qtyytd", "QtyYtd")
                        drX("head" & i + 1) = (drX("head" & i + 1)).replace("qtyly", "QtyLY")
                        drX("head" & i + 1) = (drX("head" & i + 1)).replace("vally", "ValLY")
                        drX("head" & i + 1) = (drX("head" & i + 1)).replace("stkqty", "StkQty")
                        drX("head" & i + 1) = (drX("head" & i + 1)).replace("stkval", "StkVal")
                        drX("head" & i + 1) = (drX("head" & i + 1)).replace("lvlqty", "LvlQty")
                        drX("head" & i + 1) = (drX("head" & i + 1)).replace("lvlval", "LvlVal")
                    End If
                Next

                ' The serialized report is edited as plain text and then reloaded, so each Sum
                ' expression string must match the RDL text exactly.
                s = RptXMLDoc.OuterXml
                'We basically have to remove all the Expressions that are not required from the report definition
                For i = 0 To 30
                    If ds.Tables("wizardds").Columns(i).ColumnName <> "exp" & i + 1 Then Exit For
                    If Trim(ds.Tables("wizardds").Rows(0)("head" & i + 1) & "") <> "" Then
                        Dim headStr As String
                        headStr = LCase(Trim(ds.Tables("wizardds").Rows(0)("head" & i + 1) & ""))
                        ' A column keeps its =Sum(Fields!expN.Value) total only when it has a
                        ' header, is Double or Single, and the header names no cost, price or
                        ' promo. For example, a Double "product.stkqty" keeps its sum, while a
                        ' Double "product.cost" or any String column loses it.
                        If (ds.Tables("wizardds").Columns("exp" & i + 1).DataType.Name = "Double" Or ds.Tables("wizardds").Columns("exp" & i + 1).DataType.Name = "Single") Then
                            If (InStr(headStr, "cost") > 0 Or InStr(headStr, "price") > 0 Or InStr(headStr, "promo") > 0) Then
                                ' Str adds a leading space before positive numbers, which Trim
                                ' removes, so i = 2 gives "=Sum(Fields!exp3.Value)".
                                s = s.Replace("=Sum(Fields!exp" & Trim(Str(i + 1)) & ".Value)", "")
                            End If
                        Else
                            s = s.Replace("=Sum(Fields!exp" & Trim(Str(i + 1)) & ".Value)", "")
                        End If

                    Else
                        ' Columns with no header lose their total as well.
                        s = s.Replace("=Sum(Fields!exp" & Trim(Str(i + 1)) & ".Value)", "")

                    End If
                Next

                RptXMLDoc.LoadXml(s)
            End If
            If rowlist.Count > 0 Then rowlist(0).ChildNodes(0).Value = "16.5cm" 'Long Rows for Wizardryn 
            Dim hasProdArea As Boolean = False

            ' Spaces are stripped before the search, and Option Compare Text makes it
            ' case-insensitive. So "ProdCsgn.Area > '.'" also counts as an area filter.
            If InStr(WhereSQL.Replace(" ", ""), "prodcsgn.area>'.'") > 0 Then hasProdArea = True Else hasProdArea = False

            ' For "p_" reports that have txtArea but no area filter, column 2's width is added to
            ' column 1 and column 2 is set to 0cm, keeping the table's total width. Val reads the
            ' leading number and ignores "cm", so 4cm and 2.5cm become 6.5cm and 0cm.
            If Not hasProdArea And LCase(Mid(rptFile, 1, 2)) = "p_" AndAlso InStr(RptXMLDoc.InnerXml, "txtArea") > 0 Then 'Combo Reports have txtPrimArea
                ColDefs(1).ChildNodes(0).ChildNodes(0).Value = (Val(ColDefs(1).ChildNodes(0).ChildNodes(0).Value) + Val(ColDefs(2).ChildNodes(0).ChildNodes(0).Value)) & "cm"
                ColDefs(2).ChildNodes(0).ChildNodes(0).Value = "0cm"
            End If
            ' Assigning InnerXml re-parses the whole document from the replaced text. Because num
            ' is empty, the footer reads "**BETA  - Northwind Suite" with two spaces.
            If InStr(RptXMLDoc.InnerXml, "Report by Peach Software") > 0 Then

                Dim num As String = ""
                RptXMLDoc.InnerXml = RptXMLDoc.InnerXml.Replace("Report by Peach Software", "**BETA " & num & " - Northwind Suite")
            End If


            hasPics = False 'check if site has pics first
            Dim siteserver As String
            ' rptExtraOptions also serves as the host name in picture URLs. For p_splist and
            ' p_pricep the same string is split on "@" below.
            siteserver = Trim(rptExtraOptions & "")
            strX = ""
            ' Each product row's picfilename becomes an http URL on that host. It points to the
            ' part's own jpg when pics/<part>.jpg exists in the peachonline folder next to the
            ' application folder, otherwise to nopic.jpg.
            If ds.Tables.Contains("product") Then
                If (ds.Tables("product").Columns.Contains("picfilename")) Then
                    hasPics = True
                    For i = 0 To ds.Tables("product").Rows.Count - 1
                        strX = DBName & "../peachonline/pics/" & ds.Tables("product").Rows(i)("part") & ".jpg"
                        If System.IO.File.Exists(strX) Then

                            ds.Tables("product").Rows(i)("picfilename") = ("http://" & siteserver & "/peachonline/pics/") & ds.Tables("product").Rows(i)("part") & ".jpg"
                        Else
                            ds.Tables("product").Rows(i)("picfilename") = "http://" & siteserver & "/peachonline/pics/nopic.jpg" ' add placeholder
                        End If
                    Next
                End If
            End If

            ' Files with special extra options
            If InStr(rptFile, "p_splist.rdl") > 0 Then
                Dim arr As String
                Dim showprice As String
                ' p_splist needs at least three "@"-separated parts, read by index: part 1 holds
                ' the flag for column 3 and part 2 the show-price flag. Fewer parts throw and land
                ' in the Catch.
                arr = rptExtraOptions.Split("@")(1)
                showprice = rptExtraOptions.Split("@")(2)
                ' Comparing the string with True converts it to Boolean, so "True", "False" or a
                ' number work and other text throws. When it is false, the price column (index 2)
                ' is folded into column 1, as in the area case above.
                If showprice <> True Then
                    ColDefs(1).ChildNodes(0).ChildNodes(0).Value = (Val(ColDefs(1).ChildNodes(0).ChildNodes(0).Value) + Val(ColDefs(2).ChildNodes(0).ChildNodes(0).Value)) & "cm"
                    ColDefs(2).ChildNodes(0).ChildNodes(0).Value = "0cm"
                End If
                ' Only "n" or "N" hides column 3, adding its width to column 1.
                If LCase(arr) = "n" Then
                    ColDefs(1).ChildNodes(0).ChildNodes(0).Value = (Val(ColDefs(1).ChildNodes(0).ChildNodes(0).Value) + Val(ColDefs(3).ChildNodes(0).ChildNodes(0).Value)) & "cm"
                    ColDefs(3).ChildNodes(0).ChildNodes(0).Value = "0cm"
                End If
            End If
            ' p_pricep expects exactly six "@"-separated Boolean flags. Any other count leaves
            ' every column as the RDL defines it.
            If InStr(rptFile, "p_pricep.rdl") > 0 Then
                Dim arr As String()
                arr = rptExtraOptions.Split("@")
                If arr.Length = 6 Then

                    ' Flag i maps to TablixColumn i + 2, and each false flag adds that column's
                    ' width to column 1 and zeroes it. For example,
                    ' "True@False@True@True@True@True" hides only column 4. Widths accumulate, so
                    ' two hidden 2cm columns add 4cm to column 1.
                    For i = 1 To 6 Step 1
                        If i = 1 AndAlso CBool(arr(i - 1)) = False Then
                            ColDefs(1).ChildNodes(0).ChildNodes(0).Value = (Val(ColDefs(1).ChildNodes(0).ChildNodes(0).Value) + Val(ColDefs(3).ChildNodes(0).ChildNodes(0).Value)) & "cm"
                            ColDefs(3).ChildNodes(0).ChildNodes(0).Value = "0cm"
                        End If
                        If i = 2 AndAlso CBool(arr(i - 1)) = False Then
                            ColDefs(1).ChildNodes(0).ChildNodes(0).Value = (Val(ColDefs(1).ChildNodes(0).ChildNodes(0).Value) + Val(ColDefs(4).ChildNodes(0).ChildNodes(0).Value)) & "cm"
                            ColDefs(4).ChildNodes(0).ChildNodes(0).Value = "0cm"
                        End If
                        If i = 3 AndAlso CBool(arr(i - 1)) = False Then
                            ColDefs(1).ChildNodes(0).ChildNodes(0).Value = (Val(ColDefs(1).ChildNodes(0).ChildNodes(0).Value) + Val(ColDefs(5).ChildNodes(0).ChildNodes(0).Value)) & "cm"
                            ColDefs(5).ChildNodes(0).ChildNodes(0).Value = "0cm"
                        End If
                        If i = 4 AndAlso CBool(arr(i - 1)) = False Then
                            ColDefs(1).ChildNodes(0).ChildNodes(0).Value = (Val(ColDefs(1).ChildNodes(0).ChildNodes(0).Value) + Val(ColDefs(6).ChildNodes(0).ChildNodes(0).Value)) & "cm"
                            ColDefs(6).ChildNodes(0).ChildNodes(0).Value = "0cm"
                        End If
                        If i = 5 AndAlso CBool(arr(i - 1)) = False Then
                            ColDefs(1).ChildNodes(0).ChildNodes(0).Value = (Val(ColDefs(1).ChildNodes(0).ChildNodes(0).Value) + Val(ColDefs(7).ChildNodes(0).ChildNodes(0).Value)) & "cm"
                            ColDefs(7).ChildNodes(0).ChildNodes(0).Value = "0cm"
                        End If
                        If i = 6 AndAlso CBool(arr(i - 1)) = False Then
                            ColDefs(1).ChildNodes(0).ChildNodes(0).Value = (Val(ColDefs(1).ChildNodes(0).ChildNodes(0).Value) + Val(ColDefs(8).ChildNodes(0).ChildNodes(0).Value)) & "cm"
                            ColDefs(8).ChildNodes(0).ChildNodes(0).Value = "0cm"
                        End If

                    Next


                End If
            End If


            myRPT.ReportPath = String.Empty
            myRPT.DisplayName = "Northwind Report"
            ' The edited definition reaches the report as UTF-8 bytes in a memory stream;
            ' ReportPath stays empty so the stream, not a file, is the source. Only one of the
            ' branches below reads this stream.
            renderedBytes = System.Text.Encoding.UTF8.GetBytes(RptXMLDoc.OuterXml)
            RptSourceStr = New IO.MemoryStream(renderedBytes)
            ' Format 0 shows the report in the page's viewer. Earlier data sources are cleared
            ' first, then every table is added under its own name.
            If RptFormat = 0 Then
                ReportViewer1.Visible = True
                Dim repTable As String = ""
                ReportViewer1.LocalReport.DataSources.Clear()
                ReportViewer1.LocalReport.LoadReportDefinition(RptSourceStr)
                ReportViewer1.ProcessingMode = ProcessingMode.Local
                ReportViewer1.LocalReport.EnableHyperlinks = True
                ' External images are enabled only when the product table carries picfilename,
                ' whose values are http URLs.
                If hasPics Then
                    ReportViewer1.LocalReport.EnableExternalImages = True
                End If
                For j = 0 To ds.Tables.Count - 1
                    repTable = ds.Tables(j).TableName
                    ReportViewer1.LocalReport.DataSources.Add(New ReportDataSource(repTable, ds.Tables(j)))
                Next

                ReportViewer1.LocalReport.Refresh()
                Exit Sub
            End If
            ' Format 1 renders PDF and writes it straight to the response, replacing any page
            ' output. Content-Length is the byte count, and the file name is always test.pdf.
            If RptFormat = 1 Then
                myRPT.ReportPath = String.Empty
                myRPT.DisplayName = "Northwind Report"
                If hasPics Then
                    myRPT.EnableExternalImages = True
                End If

                myRPT.LoadReportDefinition(RptSourceStr)
                myRPT.Refresh()
                For i = 0 To ds.Tables.Count - 1
                    myRPT.DataSources.Add(New ReportDataSource(ds.Tables(i).TableName, ds.Tables(i)))
                Next
                strX = Nothing
                ' Passing Nothing as device info makes the PDF renderer use its default page and
                ' device settings.
                renderedBytes = myRPT.Render("PDF", strX, mimeType, encoding, extension, streamIds, warnings)
                Response.ClearContent()
                Response.ClearHeaders()
                Response.ContentType = "application/pdf"
                Response.AddHeader("Content-Disposition", "inline; filename=test.pdf")
                Response.AddHeader("Content-Length", renderedBytes.Length)
                Response.BinaryWrite(renderedBytes)
                Response.Flush()
                Response.Close()
                Exit Sub
            End If
            ' Format 2 writes the Excel rendering with no file name header. Any format other than
            ' 0, 1 or 2 writes nothing.
            If RptFormat = 2 Then

                myRPT.ReportPath = String.Empty
                myRPT.DisplayName = "Northwind Report"
                If hasPics Then
                    myRPT.EnableExternalImages = True
                End If

                myRPT.LoadReportDefinition(RptSourceStr)
                myRPT.Refresh()
                For i = 0 To ds.Tables.Count - 1
                    myRPT.DataSources.Add(New ReportDataSource(ds.Tables(i).TableName, ds.Tables(i)))
                Next

                renderedBytes = myRPT.Render("EXCEL", Nothing, mimeType, encoding, ".xls", streamIds, warnings)
                Response.ClearContent()
                Response.ClearHeaders()
                Response.ContentType = "application/vnd.ms-excel"
                Response.BinaryWrite(renderedBytes)
                Response.Flush()
                Response.Close()

            End If
        Catch ex As Exception
            ' The response is replaced with text starting "!Error in Report:", followed by the
            ' exception message and the raw parameter in rqs. After that, PBSError.rdl is loaded
            ' into the viewer with no data sources bound.
            Response.ClearContent()
            Response.ClearHeaders()
            Response.ContentType = "text/HTML"
            Response.Write("!Error in Report: " & ex.Message & vbCrLf & "Params: " & vbCrLf)
            Response.Write(rqs)
            Response.Flush()
            Response.Close()
            Dim ErrXMLDoc = New XmlDocument()
            ErrXMLDoc.Load(AppDomain.CurrentDomain.BaseDirectory & "Reports/PBSError.rdl")
            ReportViewer1.Visible = True
            Dim RptSourceStr As MemoryStream
            ReportViewer1.LocalReport.DataSources.Clear()

            Dim errBytes() As Byte
            errBytes = System.Text.Encoding.UTF8.GetBytes(ErrXMLDoc.OuterXml)
            RptSourceStr = New IO.MemoryStream(errBytes)
            ReportViewer1.LocalReport.LoadReportDefinition(RptSourceStr)
            ReportViewer1.ProcessingMode = ProcessingMode.Local
            ReportViewer1.LocalReport.Refresh()


        End Try

    End Sub

    ''' <summary>
    ''' Handles the five-field layout, in order: report name with every "$" removed, transaction id,
    ''' customer or supplier code, format and database location. These go to GenerateTransaction
    ''' with an empty server address. Parsing errors are swallowed.
    ''' </summary>
    Sub TransactionalDoc()
        Dim ReportName As String
        Dim invoiceID, CustSupp As String
        Dim ar() As String
        Dim RptFormat As Integer
        Dim DBLocation As String

        Try
            ReportName = ""
            invoiceID = ""
            CustSupp = ""
            DBLocation = ""
            RptFormat = 1
            If Request.QueryString.Count > 0 Then
                rqs = Request.QueryString.Item(0)
                Dim str As String = GenRpt.alphaX(Request.QueryString.Item(0))
                ar = str.Split("~")
                ReportName = ar.GetValue(0).replace("$", "")
                invoiceID = ar.GetValue(1)
                CustSupp = ar.GetValue(2)
                ' GenerateTransaction has no branch for format 0, so only 1 (PDF) and 2 (Excel)
                ' produce output.
                RptFormat = ar.GetValue(3)
                DBLocation = ar.GetValue(4)
                GenerateTransaction(ReportName, invoiceID, CustSupp, RptFormat, DBLocation, "")
            End If
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Builds a single transactional document, such as an invoice, from an RDL file. It uses the
    ''' same load, edit and render steps as GenerateReport, but with the data from
    ''' GenRpt.GenerateTransaction and no viewer preview.
    ''' </summary>
    Sub GenerateTransaction(rptFile As String, TransID As String, CustSupp As String, RptFormat As Integer, DBLocation As String, Optional serverIP As String = "")
        Dim ds As DataSet

        Dim divname As XmlNodeList
        Dim warnings() As Warning = Nothing
        Dim streamIds() As String = Nothing
        Dim mimeType As String = Nothing
        Dim encoding As String = Nothing
        Dim extension As String = Nothing
        Dim deviceInfo As String = Nothing
        Dim renderedBytes() As Byte
        Dim myRPT As LocalReport = New LocalReport
        Dim DBName = AppDomain.CurrentDomain.BaseDirectory

        Try
            Dim RptSourceStr As IO.MemoryStream

            ds = New DataSet
            ' Same "!" error convention as qryDataset.
            ds = GenRpt.GenerateTransaction(rptFile, TransID, CustSupp, DBLocation, serverIP)
            If (Mid(ds.DataSetName, 1, 1) = "!") Then Throw New ArgumentException(ds.DataSetName)
            Dim RptXMLDoc = New XmlDocument
            RptXMLDoc.XmlResolver = Nothing
            If InStr(LCase(rptFile), ".rdl") > 0 Then
                RptXMLDoc.Load(DBName & "Reports/" & rptFile)
            Else
                RptXMLDoc.Load(DBName & "Reports/" & rptFile & ".rdl")
            End If
            divname = RptXMLDoc.GetElementsByTagName("InteractiveHeight")

            ' Two spellings of one Switch expression, differing only in the spaces after commas,
            ' are replaced with the bare field. The document then shows the stored pmtmethod code,
            ' e.g. "5", instead of a name. The match is exact text, so any other spacing is left
            ' alone. Single quotes are swapped for double quotes to produce the RDL form of the
            ' strings.
            Dim PmethodX As String = "=Switch(First(Fields!pmtmethod.Value, 'pbstrans') = '1','Cash', First(Fields!pmtmethod.Value, 'pbstrans') = '2','EFTPos', First(Fields!pmtmethod.Value, 'pbstrans') = '3','BankCard', First(Fields!pmtmethod.Value, 'pbstrans') = '4','MasterCard', First(Fields!pmtmethod.Value, 'pbstrans') = '5','Visa', First(Fields!pmtmethod.Value, 'pbstrans') = '6', 'Amex/Other', First(Fields!pmtmethod.Value, 'pbstrans')  = '7','Direct Payment', First(Fields!pmtmethod.Value, 'pbstrans') = '8', 'Cheque',  First(Fields!pmtmethod.Value, 'pbstrans') = '9', 'Account')".Replace("'", """")
            Dim PmethodY As String = "=Switch(First(Fields!pmtmethod.Value, 'pbstrans') = '1', 'Cash', First(Fields!pmtmethod.Value, 'pbstrans') = '2', 'EFTPos', First(Fields!pmtmethod.Value, 'pbstrans') = '3', 'BankCard', First(Fields!pmtmethod.Value, 'pbstrans') = '4', 'MasterCard', First(Fields!pmtmethod.Value, 'pbstrans') = '5', 'Visa', First(Fields!pmtmethod.Value, 'pbstrans') = '6', 'Amex/Other', First(Fields!pmtmethod.Value, 'pbstrans') = '7', 'Direct Payment', First(Fields!pmtmethod.Value, 'pbstrans') = '8', 'Cheque', First(Fields!pmtmethod.Value, 'pbstrans') = '9', 'Account')".Replace("'", """")
            Dim PmethodNew As String = "=First(Fields!pmtmethod.Value, 'pbstrans')".Replace("'", """")
            RptXMLDoc.InnerXml = RptXMLDoc.InnerXml.Replace(PmethodX, PmethodNew).Replace(PmethodY, PmethodNew)

            ' Each InnerXml assignment re-parses the full document.
            RptXMLDoc.InnerXml = RptXMLDoc.InnerXml.Replace("Report by Peach Software", "Powered by Northwind Labs")
            If divname.Count > 0 Then divname(0).ChildNodes(0).Value = "16.5cm" 'Long Rows for Wizardryn 
            myRPT.ReportPath = String.Empty
            myRPT.DisplayName = "View Transaction"
            renderedBytes = System.Text.Encoding.UTF8.GetBytes(RptXMLDoc.OuterXml)
            RptSourceStr = New IO.MemoryStream(renderedBytes)
            Dim myString As String = ""
            ' External images start disabled and are turned on only when a stktrans or product
            ' table with picfilename is bound.
            myRPT.EnableExternalImages = False
            myRPT.ReportPath = String.Empty
            myRPT.DisplayName = "Northwind Report"
            myRPT.LoadReportDefinition(RptSourceStr)
            myRPT.Refresh()
            Dim imageFilePath As String = ""
            ' Picture URLs here use this server's machine name as the host, not rptExtraOptions as
            ' GenerateReport does.
            Dim machineName As String = Page.Server.MachineName
            ' Each table is bound under its own name, which must match a dataset name in the RDL.
            For i = 0 To ds.Tables.Count - 1
                myRPT.DataSources.Add(New ReportDataSource(ds.Tables(i).TableName, ds.Tables(i)))
                If (LCase(ds.Tables(i).TableName) = "stktrans" Or LCase(ds.Tables(i).TableName) = "product") AndAlso ds.Tables(i).Columns.Contains("picfilename") Then
                    myRPT.EnableExternalImages = True
                    For j = 0 To ds.Tables(i).Rows.Count - 1
                        imageFilePath = DBName & "../peachonline/pics/" & ds.Tables(i).Rows(j)("part") & ".jpg"
                        If System.IO.File.Exists(imageFilePath) Then

                            ds.Tables(i).Rows(j)("picfilename") = ("http://" & machineName & "/peachonline/pics/") & ds.Tables(i).Rows(j)("part") & ".jpg"
                        Else
                            ds.Tables(i).Rows(j)("picfilename") = "http://" & machineName & "/peachonline/pics/nopic.jpg" ' add placeholder
                        End If
                    Next
                End If
            Next

            ' PDF goes out inline under the name Document.pdf.
            If RptFormat = 1 Then
                Dim strX As String = Nothing
                renderedBytes = myRPT.Render("PDF", strX, mimeType, encoding, extension, streamIds, warnings)
                Response.ClearContent()
                Response.ClearHeaders()
                Response.ContentType = "application/pdf;"
                Response.AddHeader("Content-Disposition", "inline; filename=Document.pdf")
                Response.AddHeader("Content-Length", renderedBytes.Length)
                Response.BinaryWrite(renderedBytes)
                Response.Flush()
                Response.Close()
                Exit Sub
            End If

            If RptFormat = 2 Then
                renderedBytes = myRPT.Render("EXCEL", Nothing, mimeType, encoding, ".xls", streamIds, warnings)
                Response.ClearContent()
                Response.ClearHeaders()
                Response.ContentType = "application/vnd.ms-excel"
                Response.BinaryWrite(renderedBytes)
                Response.Flush()
                Response.Close()
            End If

        Catch ex As Exception
            ' Unlike GenerateReport, this handler only writes the error text and rqs; no error
            ' report is loaded into the viewer.
            Response.ClearContent()
            Response.ClearHeaders()
            Response.ContentType = "text/HTML"
            Response.Write("!..Error in Report: " & ex.Message & vbCrLf & "Params: " & vbCrLf)
            Response.Write(rqs)
            Response.Flush()
            Response.Close()

        End Try
    End Sub
    ''' <summary>
    ''' Runs on every viewer refresh and reads the local report's default page settings, where
    ''' PaperSize.Width is in hundredths of an inch. The report and the refresh are left unchanged.
    ''' </summary>
    Private Sub ReportViewer1_ReportRefresh(sender As Object, e As System.ComponentModel.CancelEventArgs) Handles ReportViewer1.ReportRefresh
        Dim paperSize As ReportPageSettings = ReportViewer1.LocalReport.GetDefaultPageSettings()
        Dim myRptr As ReportViewer = ReportViewer1
        If paperSize.PaperSize.Width > 1200 Then
        End If

    End Sub


End Class
