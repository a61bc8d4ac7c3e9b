' Builds the DataSet behind a report by reading each query from an RDL report definition. Each
' query is narrowed to one transaction, customer, supplier, vehicle, batch or area and then run,
' either locally or through a remote server. Its rows are reshaped before the result table is
' added to the shared dsRpt. Queries run in document order, and the first pbstrans result supplies
' the area and batch number that later csgnarea and invpmt queries filter on. Failures never reach
' the caller as exceptions; instead dsRpt comes back with a name starting with "!" and the error
' message. Option Compare Text makes string =, > and default InStr comparisons case-insensitive.
Option Compare Text

Imports PeachOnlineServer
Imports System.IO
Imports GemBox.Spreadsheet
Imports System.Xml
Imports Microsoft.Reporting.WebForms
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.Script.Serialization
Imports System.Web

Partial Public Class GenerateReport

    'Added 20170706
    Public Function GenerateTransaction(ByVal rptFile As String, ByVal TransID As String, ByVal CustSupp As String, ByVal DBLocation As String, ByVal serverIP As String) As DataSet

        ' Logging is turned on only when a marker file with this name exists in the application
        ' base directory.
        Dim logPath As String = AppDomain.CurrentDomain.BaseDirectory & "\_createLogForDebug.txt"
        Dim doLog As Boolean = False

        If File.Exists(logPath) Then
            doLog = True
            addToLogFile("Generate Trans - Log Detected")
        End If

        If doLog Then
            addToLogFile("Generate Trans - 1: " & TransID)
        End If

        ' Every "@" is stripped from the transaction ID before it is used in any filter.
        TransID = TransID.Replace("@", "")

        ' Resetting removes tables left over from an earlier call, and the neutral name is
        ' restored because a leading "!" in the name signals failure.
        dsRpt.Reset()
        dsRpt.DataSetName = "NewDS"
        Dim SQLValue As String = ""
        Dim OrderBy As String = ""
        Dim TableName As String = ""
        Dim area As String = ""
        ' area and batchNo stay empty until a pbstrans result fills them, so csgnarea and invpmt
        ' queries that come earlier in the report use their fallback filters.
        Dim batchNo As Integer = 0
        Dim dbLcn As String = DBLocation

        Try
            Dim appPath = AppDomain.CurrentDomain.BaseDirectory
            Dim xDoc As XmlDocument = New XmlDocument
            Dim localReport As Microsoft.Reporting.WebForms.LocalReport = New Microsoft.Reporting.WebForms.LocalReport

            ' A name containing a backslash is read as a full path. Any other name is looked up
            ' under the Reports folder, with ".rdl" added when missing, so "Invoice" loads appPath
            ' & "Reports/Invoice.rdl".
            If (InStr(rptFile, "\")) > 0 Then
                xDoc.LoadXml(File.ReadAllText(rptFile))
            Else
                If (InStr(LCase(rptFile), ".rdl")) > 0 Then
                    xDoc.Load(appPath & "Reports/" & rptFile)
                Else
                    xDoc.Load(appPath & "Reports/" & rptFile & ".rdl")
                End If
            End If

            If doLog Then
                addToLogFile("Generate Trans - 2: " & rptFile)
            End If

            Dim nodeListSQL As XmlNodeList = xDoc.GetElementsByTagName("CommandText")
            Dim nodeListSource As XmlNodeList = xDoc.GetElementsByTagName("DataSourceName")
            Dim nodeListCode As XmlNodeList = xDoc.GetElementsByTagName("Code")

            Dim dt As DataTable = New DataTable

            Dim SQLPosition As Integer = 0
            Dim cntr As Integer = 0
            Dim TableStr As String = ""
            Dim hasWorkshopSubQuery As Boolean = False
            ' A Code element whose whole text is "dim workshop" sets the workshop flag, which
            ' keeps CO, SO and QT transaction queries on pbs.mdb instead of pbo.mdb.
            For Each rptNode As Object In nodeListCode
                Dim Code As String = rptNode.InnerText
                If LCase(Code) = "dim workshop" Then
                    hasWorkshopSubQuery = True
                End If
            Next

            For Each rptNode As Object In nodeListSQL
                SQLValue = rptNode.InnerText
                ' Line breaks become spaces so the keyword searches below still find " from " and
                ' " where " when a keyword starts a line.
                SQLValue = SQLValue.Replace(vbLf, " ").Replace(vbCr, " ")
                OrderBy = ""
                ' The ORDER BY clause is cut off so a filter can be appended to the WHERE part,
                ' and it is reattached after the Select Case. For example, "select * from stktrans
                ' order by lne" leaves SQLValue "select * from stktrans " and OrderBy "order by
                ' lne".
                If InStr(LCase(SQLValue), "order by") > 0 Then
                    OrderBy = Mid(SQLValue, InStr(LCase(SQLValue), "order by"))
                    SQLValue = SQLValue.Replace(OrderBy, "")
                End If

                ' Queries without " from " are skipped and add no table.
                If InStr(LCase(SQLValue), " from ", CompareMethod.Text) > 0 Then
                    ' Adding 6, the length of " from ", moves to the first character of the table
                    ' name, which is then read up to the next space. For example, "select * from
                    ' pbo.stktrans where x" yields "pbo.stktrans".
                    SQLPosition = InStr(LCase(SQLValue), " from ", CompareMethod.Text) + 6
                    TableName = ""
                    For cntr = SQLPosition To Len(SQLValue)
                        If Mid(SQLValue, cntr, 1) = " " Then Exit For
                        TableName = TableName & Mid(SQLValue, cntr, 1)
                    Next

                    ' Brackets, commas and pbo./pbs. prefixes are stripped, so "(pbs.customer,"
                    ' becomes "customer", which also becomes the name of the resulting DataTable.
                    TableName = TableName.Replace(vbLf, "")
                    TableName = TableName.Replace(vbCr, "")
                    TableName = TableName.Replace("(", "")
                    TableName = TableName.Replace(")", "")
                    TableName = TableName.Replace(",", "")
                    TableName = TableName.Replace("pbo.", "")
                    TableName = TableName.Replace("pbs.", "")

                    TableName = Trim(TableName)

                    'Added 20170827
                    If InStr(LCase(rptFile), "polinvoice.rdl") > 0 Then TableName = LCase(TableName)
                    ' For these reports the table name is lower-cased, which changes the name the
                    ' DataTable gets in dsRpt.
                    If InStr(LCase(rptFile), "poldeldkt.rdl") > 0 Then TableName = LCase(TableName)
                    If InStr(LCase(rptFile), "customerorders.rdl") > 0 Then TableName = LCase(TableName)

                    If TableName = "pbo.pbstrans" Then TableName = "pbstrans"
                    If TableName = "pbo.stktrans" Then TableName = "stktrans"
                    If TableName = "pbs.pbstrans" Then TableName = "pbstrans"
                    If TableName = "pbs.stktrans" Then TableName = "stktrans"

                    ' A query whose table name comes out empty ends processing, and only the
                    ' tables gathered so far are returned.
                    If Trim(TableName) = "" Then
                        Return dsRpt
                    End If

                    ' The filter is joined with " where " when the query has no WHERE clause yet,
                    ' and with " and " when it does.
                    Dim wc As String = " where "

                    If InStr(LCase(Trim(SQLValue)), " where ") > 0 Then
                        wc = " and "
                    End If


                    ' Each recognised table is filtered on one key, with single quotes doubled
                    ' inside the literal; tables not listed here run unfiltered.
                    Select Case LCase(TableName)
                        Case "customer"
                            SQLValue = SQLValue & wc & " customer.custcode = '" & Replace(CustSupp, "'", "''") & "'"
                        Case "supplier"
                            SQLValue = SQLValue & wc & "  supplier.suppcode = '" & Replace(CustSupp, "'", "''") & "'"
                        Case "vehicle"
                            SQLValue = SQLValue & wc & "  vehicle.rego = '" & Replace(CustSupp, "'", "''") & "'"
                        Case "pbstrans"
                            ' IDs beginning with "SR" are looked up in upper case with every "SR"
                            ' turned into "SP", so "sr123" queries pbstrans.id = 'SP123'.
                            If Mid(TransID, 1, 2) = "SR" Then '20171128
                                SQLValue = SQLValue & wc & "  pbstrans.id = '" & UCase(TransID).Replace("SR", "SP").Replace("'", "''") & "' "
                            Else
                                SQLValue = SQLValue & wc & "  pbstrans.id = '" & TransID.Replace("'", "''") & "'"
                            End If

                        Case "stktrans"

                            If InStr(SQLValue, LCase(" order by ")) > 0 Then

                                If InStr(SQLValue, LCase(" where ")) > 0 Then
                                    SQLValue = SQLValue.Replace(" order by", " and stktrans.id = '" & TransID.Replace("'", "''") & "' order by ")
                                Else
                                    SQLValue = SQLValue.Replace(" order by", wc & " stktrans.id = '" & TransID.Replace("'", "''") & "' order by ")
                                End If
                            Else
                                ' The filter goes at the end, and any ORDER BY cut off earlier is
                                ' put back after the Select Case.
                                SQLValue = SQLValue & wc & " stktrans.id = '" & TransID.Replace("'", "''") & "'"
                            End If

                        Case "invpmt"
                            ' Once a pbstrans row has supplied a positive BatchNo, payments are
                            ' selected by batch; otherwise they are matched on reference equal to
                            ' the transaction ID plus the customer or supplier code.
                            If batchNo > 0 Then
                                SQLValue = SQLValue & wc & "  invpmt.batch = " & batchNo
                            Else
                                SQLValue = SQLValue & wc & "  invpmt.reference = '" & TransID.Replace("'", "''") & "' and invpmt.custsupp = '" & Replace(CustSupp, "'", "''") & "'"

                            End If
                        Case "csgnarea"
                            ' With a known area the query is filtered on it. Otherwise the whole
                            ' query is replaced by the first csgnarea row, which drops any columns
                            ' or joins the report asked for.
                            If area > "" Then
                                SQLValue = SQLValue & wc & "  area = '" & area.Replace("'", "''") & "'"
                            Else
                                SQLValue = "select top 1 * from csgnarea"
                            End If
                    End Select


                    If OrderBy > "" Then SQLValue = SQLValue & " " & OrderBy

                    ' pbstrans and stktrans queries for CO, SO and QT transactions target pbo.mdb
                    ' unless the report has the workshop flag; every other query targets pbs.mdb.
                    Dim transType As String = Mid(TransID, 1, 2)
                    Dim checkPBO As Boolean = False
                    If transType = "CO" Or transType = "SO" Or transType = "QT" Then
                        If LCase(TableName) = "pbstrans" Or LCase(TableName) = "stktrans" Then
                            If hasWorkshopSubQuery = False Then
                                checkPBO = True
                            End If

                        End If
                    End If

                    Dim dsX As DataSet = New DataSet
                    Dim db As String = "pbs.mdb"

                    If checkPBO Then db = "pbo.mdb"

                    ' When the location names an .mdb file, it is split into folder and file name.
                    ' For example, "C:\Data\pbo.mdb" gives db "pbo.mdb" and location "C:\Data\".
                    ' That file is then used only for pbstrans, stktrans and invpmt, overriding
                    ' the choice above, while other tables fall back to pbs.mdb.
                    If InStr(LCase(dbLcn), ".mdb") > 0 Then
                        Dim dbArr() = dbLcn.Split("\")
                        db = dbArr(dbArr.Length - 1)
                        DBLocation = dbLcn.Replace(db, "")
                        If LCase(TableName) <> "pbstrans" And LCase(TableName) <> "stktrans" And LCase(TableName) <> "invpmt" Then
                            db = "pbs.mdb"
                        End If

                        ' Joins to csgnarea are qualified as pbs.csgnarea when the query runs
                        ' against a named database file.
                        If InStr(LCase(SQLValue), "join csgnarea") > 0 Then
                            SQLValue = SQLValue.Replace("join csgnarea", "join pbs.csgnarea")
                        End If
                    End If

                    If doLog Then addToLogFile("Generate Trans - SQL: " & TableName & " - " & SQLValue)

                    ' With a server IP, the query goes into an "&"-separated parameter string for
                    ' the remote server, after "<" becomes "`" and "&" becomes "^" so the sql
                    ' value cannot split that string. Without one, the query runs through
                    ' GetPBSDataDS.
                    If serverIP > "" Then
                        SQLValue = SQLValue.Replace("<", "`").Replace("&", "^")

                        Dim UrlDS As String = "f=getpbsdatadx&sql=" & SQLValue & _
                                                            "&lcn=" & DBLocation & "&db=" & db & "&maxrec=&typData=true&serverIP=&pagefield=&ownerlock=false"

                        dsX = NetObj.GetServerData(serverIP, UrlDS)
                    Else
                        dsX = NetObj.GetPBSDataDS(SQLValue, DBLocation, db, 0, True, "", "", False, "")
                    End If

                    ' The data call reports errors through a DataSet name starting with "!";
                    ' throwing here sends the message to the Catch block.
                    If Mid(dsX.DataSetName, 1, 1) = "!" Then
                        Throw New Exception(dsX.DataSetName)
                    End If

                    dt = dsX.Tables(0).Copy
                    dt.TableName = TableName

                    ' An empty pbstrans or stktrans result is logged whether or not debug logging
                    ' is on. The entry joins the report, table, ID, location, database and SQL
                    ' with "--".
                    If UCase(TableName) = "PBSTRANS" Or UCase(TableName) = "STKTRANS" Then '20170527 - 
                        If dt.Rows.Count = 0 Then
                            Dim errMsg As String = ""
                            errMsg = errMsg & "--" & Path.GetFileName(rptFile)
                            errMsg = errMsg & "--" & TableName
                            errMsg = errMsg & "--" & TransID
                            errMsg = errMsg & "--" & DBLocation
                            errMsg = errMsg & "--" & db
                            errMsg = errMsg & "--" & SQLValue
                            errMsg = errMsg.Replace(vbCr, " ").Replace(vbLf, " ")
                            addToLogFile("Generate Trans - PBS/STK: " & errMsg)
                        End If
                    End If

                    '_________Added 201706016 WiP. Test and Fix Kits Lines
                    If UCase(TableName) = "STKTRANS" Then
                        ' Part values are trimmed, and "??" is replaced by Chr(160), a
                        ' non-breaking space.
                        If dt.Columns.Contains("Part") Then '20170823 Replace Spaces, Strip|| Field
                            For r As Integer = 0 To dt.Rows.Count - 1
                                dt.Rows(r).Item("Part") = Trim(dt.Rows(r).Item("Part") & "").Replace("??", Chr(160))
                            Next
                        End If
                    End If

                    If UCase(TableName) = "STKTRANS" Then
                        ' Kit lines are expanded in three passes: scale kit quantities, insert a
                        ' child row after each kit parent, then turn the child rows into display
                        ' lines.
                        If dt.Columns.Contains("kitpart") Then  '20170607 Replace Kit Qty, Insert Kit Description if available

                            If Not dt.Columns.Contains("rw_kitline") Then dt.Columns.Add("rw_kitline", Type.GetType("System.String"))
                            ' prodlcn is renamed kitlcn so the kit location checks below find it.
                            If dt.Columns.Contains("prodlcn") Then dt.Columns("prodlcn").ColumnName = "kitlcn"

                            Dim desc As String = ""
                            Dim savKitPart As List(Of String) = New List(Of String)

                            Dim rw As Integer = 0
                            For rw = 0 To dt.Rows.Count - 1
                                If Trim(dt.Rows(rw).Item("kitpart") & "") > "" Then
                                    ' The per-unit kit quantity becomes a line total, so Supp 3
                                    ' and KitQty 2 give KitQty 6.
                                    If dt.Columns.Contains("kitqty") Then dt.Rows(rw).Item("KitQty") = Val(dt.Rows(rw).Item("Supp") & "") * Val(dt.Rows(rw).Item("KitQty") & "")
                                End If
                            Next

                            rw = 0
                            ' A Do While loop is used because each insertion grows Rows.Count. The
                            ' inserted child at rw + 1 is visited next but has no Part, so it is
                            ' not expanded again.
                            Do While rw < dt.Rows.Count
                                If Trim(dt.Rows(rw).Item("kitpart") & "") > "" And Trim(dt.Rows(rw).Item("Part") & "") > "" Then
                                    ' The key is the part plus "Lne:" plus the line number, which
                                    ' stops a second child row from being created for the same
                                    ' part and line.
                                    If Not savKitPart.Contains(Trim(dt.Rows(rw).Item("Part") & "") & "Lne:" & Trim(dt.Rows(rw).Item("Lne") & "")) Then

                                        Dim kitRow As DataRow = dt.NewRow
                                        kitRow.Item("lne") = Val(dt.Rows(rw).Item("lne") & "")
                                        kitRow.Item("kitpart") = Trim(dt.Rows(rw).Item("kitpart") & "")
                                        ' Clearing kitpart on the parent leaves the inserted child
                                        ' as the only row of the pair still marked as a kit line.
                                        dt.Rows(rw).Item("kitpart") = ""

                                        If dt.Columns.Contains("kitqty") Then kitRow.Item("KitQty") = Val(dt.Rows(rw).Item("KitQty") & "")
                                        If dt.Columns.Contains("kitdescr") Then kitRow.Item("kitdescr") = Trim(dt.Rows(rw).Item("kitdescr") & "")
                                        If dt.Columns.Contains("kitlcn") Then kitRow.Item("kitlcn") = Trim(dt.Rows(rw).Item("kitlcn") & "")

                                        dt.Rows.InsertAt(kitRow, rw + 1)
                                        savKitPart.Add(Trim(dt.Rows(rw).Item("Part") & "") & "Lne:" & Trim(dt.Rows(rw).Item("Lne") & ""))
                                    End If
                                End If
                                rw += 1
                            Loop

                            rw = 0
                            For rw = 0 To dt.Rows.Count - 1
                                ' Rows still holding kitpart are converted here: the inserted
                                ' children, plus any kit row whose Part was empty and so never got
                                ' a child.
                                If Trim(dt.Rows(rw).Item("kitpart") & "") > "" Then
                                    Dim c As Integer = 0
                                    For c = 0 To dt.Columns.Count - 1
                                        desc = LCase(dt.Columns(c).ColumnName)
                                        ' Only columns whose names contain "kit", "lne" or "supp"
                                        ' keep their values. Part, Ord, Supp, Desc and Location
                                        ' are then rebuilt from the kit fields.
                                        If InStr(desc, "kit", CompareMethod.Text) = 0 And InStr(desc, "lne", CompareMethod.Text) = 0 And InStr(desc, "Supp", CompareMethod.Text) = 0 Then
                                            dt.Rows(rw).Item(desc) = DBNull.Value
                                        End If
                                    Next

                                    ' The leading non-breaking space and " - " show the kit part
                                    ' indented under its parent.
                                    dt.Rows(rw).Item("Part") = Chr(160) & " - " & Trim(dt.Rows(rw).Item("kitpart") & "")

                                    If dt.Columns.Contains("kitqty") Then
                                        dt.Rows(rw).Item("Ord") = Val(dt.Rows(rw).Item("KitQty") & "")
                                        dt.Rows(rw).Item("Supp") = Val(dt.Rows(rw).Item("KitQty") & "")
                                    End If

                                    If dt.Columns.Contains("kitdescr") Then dt.Rows(rw).Item("Desc") = "**KIT: " & Trim(dt.Rows(rw).Item("kitdescr") & "")
                                    If dt.Columns.Contains("kitlcn") Then dt.Rows(rw).Item("Location") = Trim(dt.Rows(rw).Item("kitlcn") & "")

                                    ' The rw_kitline marker lets the report tell kit child rows
                                    ' apart from normal lines.
                                    dt.Rows(rw).Item("rw_kitline") = "kit_child"
                                End If
                            Next

                        End If

                    End If

                    ' Rows alternate shading by index, so rows 0, 2, 4 get Whitesmoke and rows 1,
                    ' 3, 5 get White; inserted kit rows count toward the alternation.
                    If UCase(TableName) = "STKTRANS" Or UCase(TableName) = "INVPMT" Then
                        If Not dt.Columns.Contains("rw_shade") Then dt.Columns.Add("rw_shade", Type.GetType("System.String"))

                        Dim i As Integer = 0
                        For i = 0 To dt.Rows.Count - 1
                            If i Mod 2 <> 0 Then
                                dt.Rows(i).Item("rw_shade") = "White"
                            Else
                                dt.Rows(i).Item("rw_shade") = "Whitesmoke"
                            End If
                        Next
                    End If

                    If UCase(TableName) = "STKTRANS" Then
                        If dt.Columns.Contains("product_") Then
                            ' When a product_ column is present, dt is replaced by the table
                            ' getProductFields returns.
                            dt = getProductFields(dt, serverIP, DBLocation)
                        End If
                    End If


                    ' The raw payment code is saved in pmtmethodcode before pmtmethod is
                    ' overwritten with the looked-up name. pmtmethodcodename joins the two, so
                    ' code "CC" becomes "CC - " followed by its name.
                    If dt.Columns.Contains("pmtmethod") Then
                        If Not dt.Columns.Contains("pmtmethodcode") Then dt.Columns.Add("pmtmethodcode")
                        If Not dt.Columns.Contains("pmtmethodname") Then dt.Columns.Add("pmtmethodname")
                        If Not dt.Columns.Contains("pmtmethodcodename") Then dt.Columns.Add("pmtmethodcodename")

                        Dim PmtSrce As PaymentSourceListing = New PaymentSourceListing

                        For r = 0 To dt.Rows.Count - 1
                            dt.Rows(r).Item("pmtmethodcode") = Trim(dt.Rows(r).Item("pmtmethod") & "")
                            dt.Rows(r).Item("pmtmethodname") = PmtSrce.getPaymentName(Trim(dt.Rows(r).Item("pmtmethod") & ""))
                            dt.Rows(r).Item("pmtmethodcodename") = Trim(dt.Rows(r).Item("pmtmethod") & "") & " - " & Trim(dt.Rows(r).Item("pmtmethodname") & "")
                            dt.Rows(r).Item("pmtmethod") = Trim(dt.Rows(r).Item("pmtmethodname") & "")
                        Next
                    End If


                    ' A copy is added, so the table placed in dsRpt does not depend on dt.
                    dsRpt.Tables.Add(dt.Copy)

                    ' The first pbstrans row supplies Area and BatchNo, which only affect csgnarea
                    ' and invpmt queries that come after it in the report.
                    If LCase(TableName) = "pbstrans" And dt.Rows.Count > 0 Then
                        If dt.Columns.Contains("Area") Then area = Trim(dt.Rows(0).Item("Area") & "")
                        If dt.Columns.Contains("BatchNo") Then batchNo = Val(dt.Rows(0).Item("BatchNo") & "")
                    End If

                    If doLog Then addToLogFile("Generate Trans - Row Count: " & TableName & " -  Returned " & dt.Rows.Count & " Rows")

                End If
            Next

            If doLog Then addToLogFile("Generate Trans - Returned " & dsRpt.Tables.Count & " Tables")

            Return dsRpt

        Catch ex As Exception
            ' On any error the tables gathered so far are returned, with "!" and the message as
            ' the DataSet name for the caller to check.
            dsRpt.DataSetName = "!" & ex.Message '20170215
            If doLog Then addToLogFile("Generate Trans - Catch Error: !" & ex.Message)
            Return dsRpt
        End Try

    End Function

End Class
