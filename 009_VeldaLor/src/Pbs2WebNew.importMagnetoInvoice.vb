' Converts web-shop sales data into the server's invoice format, and splits ChannelAdvisor order
' exports into one file per order. importMagnetoInvoice works from the shared StktransDT line
' table and PbstransDT header table. It looks each part up on the server, creates the missing
' parts, copies the server's average cost into existing lines, then posts header and lines as one
' delimited string in an updatetransactiondx request. Results and errors travel as text, with a
' leading "!" marking failure. SplitChanneladVisorOrderFile parses each matching CSV in the import
' folder and writes each run of rows sharing a column-0 order number to its own file, and Option
' Compare Text makes this file's string comparisons, such as the part matches, ignore case.
Option Compare Text

Imports System.IO

Partial Public Class Pbs2WebNew
    Inherits System.Windows.Forms.UserControl

    ''' <summary>
    ''' Returns the server's result text on success, or a message starting with "!" on any failure.
    ''' Parts created on the way are also appended to the shared addNewParts list.
    ''' </summary>
    Function importMagnetoInvoice() As String

        Try

            Dim dt As DataTable = New DataTable
            ' The copy lets columns be dropped for the lookup without altering StktransDT itself.
            dt = StktransDT.Copy

            Dim chkcol As String = ""

            ' The loop walks StktransDT's columns rather than dt's, because removing columns from
            ' the collection being enumerated would break the loop. Column names match in both
            ' tables since dt is a copy.
            For Each col As DataColumn In StktransDT.Columns
                chkcol = LCase(dt.Columns(col.ColumnName).ToString)
                If chkcol <> "part" And chkcol <> "uid" Then
                    dt.Columns.Remove(col.ColumnName)
                End If
            Next

            Dim dsProd As New DataSet
            dt.TableName = "Product"

            dt.Columns.Add("Avecost")

            Dim dxData As String = ""

            dxData = NetObj.CreateDXFromDataTable(dt, 0)
            ' A raw & would start a new parameter inside cmdString, so & and < are swapped for ^
            ' and ` before the data is embedded.
            dxData = dxData.Replace("&", "^")
            dxData = dxData.Replace("<", "`")
            Dim index1 As String = "Part"
            Dim index2 As String = ""
            Dim cmdString As String = "f=GetXDX" + "&dxData=" + dxData + "&lcn=" + pbsDB + "&tablename=" + dt.TableName + "&index1=" + index1 + "&index2=" + index2

            dsProd = NetObj.GetServerData(serverIP, GlobalSettings.fnKey(cmdString))


            Dim dtNewParts As New DataTable
            dtNewParts.Columns.Add("UID")
            dtNewParts.Columns.Add("Part")
            dtNewParts.Columns.Add("Descr")
            dtNewParts.Columns.Add("Price1")
            dtNewParts.Columns.Add("CurrCost")
            dtNewParts.Columns.Add("LastCost")
            dtNewParts.Columns.Add("AveCost")
            dtNewParts.Columns.Add("Taxcode")
            dtNewParts.Columns.Add("GrpCode")
            dtNewParts.Columns.Add("Codefield")
            dtNewParts.Columns.Add("CreateDate")

            Dim addedParts As New List(Of String)
            Dim o As Integer = 0
            ' Reply rows are paired with StktransDT rows by position o. The part comparison skips
            ' any pair whose parts differ, and a blank or zero UID (Val of "" is 0) means the part
            ' is not on the server.
            For o = 0 To dsProd.Tables(0).Rows.Count - 1
                If Val(dsProd.Tables(0).Rows(o).Item("UID") & "") = 0 Then
                    If Trim(dsProd.Tables(0).Rows(o).Item("Part") & "") = StktransDT.Rows(o).Item("Part") Then
                        ' addedParts stops a part that appears on several lines from being created
                        ' twice. addNewParts builds a readable list, e.g. "A1" then "A1, B2".
                        If Not addedParts.Contains(StktransDT.Rows(o).Item("Part")) Then
                            Dim newPrt As DataRow = dtNewParts.NewRow
                            newPrt("UID") = 0
                            newPrt("Part") = StktransDT.Rows(o).Item("Part")
                            newPrt("Descr") = StktransDT.Rows(o).Item("Description")
                            newPrt("Price1") = 0
                            newPrt("CurrCost") = 0
                            newPrt("LastCost") = 0
                            newPrt("AveCost") = 0
                            ' New parts get zero prices and costs, tax code G, group NEW, code
                            ' field ADDWEB and today's date formatted as dd/MMM/yyyy.
                            newPrt("Taxcode") = "G"
                            newPrt("GrpCode") = "NEW"
                            newPrt("Codefield") = "ADDWEB"
                            newPrt("CreateDate") = Format(Now, "dd/MMM/yyyy")
                            dtNewParts.Rows.Add(newPrt)

                            If addNewParts > "" Then
                                addNewParts = addNewParts & ", "
                            End If
                            addNewParts = addNewParts & StktransDT.Rows(o).Item("Part")
                            addedParts.Add(StktransDT.Rows(o).Item("Part"))
                        End If
                    End If
                Else
                    If Trim(dsProd.Tables(0).Rows(o).Item("Part") & "") = StktransDT.Rows(o).Item("Part") Then
                        ' For a part the server knows, the line's cost becomes the server's
                        ' Avecost, with blank read as 0. This cost is what later fills UnitCost.
                        StktransDT.Rows(o).Item("Cost") = Val(dsProd.Tables(0).Rows(o).Item("Avecost") & "")
                    End If
                End If
            Next

            If dtNewParts.Rows.Count > 0 Then
                Dim ds As New DataSet

                dtNewParts.TableName = "Product"
                ds.Tables.Add(dtNewParts.Copy())

                Dim returnValue As String = ""
                Dim xmlD As String = ""
                If Not ds.Tables(0).Columns.Contains("UID") Then
                    ds.Tables(0).Columns.Add("UID", Type.GetType("System.Double"))
                End If
                ' UID is moved to the first column before the table is serialized for the Product
                ' update.
                ds.Tables(0).Columns("UID").SetOrdinal(0)
                xmlD = NetObj.CreateDXFromDataSet(ds)
                xmlD = xmlD.Replace("<", "`").Replace("&", "^")
                returnValue = NetObj.UpdatePbsDataDX(xmlD, "Product", DBLcn, "pbs.mdb", serverIP, False, "")

                ' A reply starting with "!" is rethrown with a "!" prefix, so the catch returns it
                ' unchanged and no invoice is posted.
                If Mid(returnValue, 1, 1) = "!" Then
                    Throw New ArgumentException("!Adding New Parts: " & returnValue)
                End If
            End If


            ' Each line record has 16 fields joined by "~_". The first record carries the field
            ' names and the data rows follow in the same order.
            Dim strarr(15) As String  'UID, ApplyUID, Lne, Part, Desc, TaxCode, Ord, Supp, B/O, refPrice, disc, Price, Nett, Cost, serial, customerpart

            Dim lsData As New List(Of String)

            strarr(0) = "UID"
            strarr(1) = "ApplyUID"
            strarr(2) = "Lne"
            strarr(3) = "Part"
            strarr(4) = "Desc"
            strarr(5) = "TaxCode"
            strarr(6) = "Ord"
            strarr(7) = "Supp"
            strarr(8) = "BOrd"
            strarr(9) = "RefPrice"
            strarr(10) = "Disc"
            strarr(11) = "Price"
            strarr(12) = "Nett"
            strarr(13) = "UnitCost"
            strarr(14) = "SerialNo"
            strarr(15) = "CustomerPart"
            lsData.Add(Join(strarr, "~_"))

            Dim i As Integer = 0
            For i = 0 To StktransDT.Rows.Count - 1
                Dim row As DataRow = StktransDT.Rows(i)
                ' ReDim gives a fresh, empty array for each row, so no field carries over from the
                ' previous line.
                ReDim strarr(15)

                strarr(0) = Val(row.Item("UID") & "")
                strarr(1) = ""
                ' Lne numbers lines from 1 in table order. Numeric fields pass through Val, so
                ' blanks become 0. ApplyUID, Disc, SerialNo and CustomerPart are left empty, and
                ' TaxCode is always G.
                strarr(2) = i + 1
                strarr(3) = Trim(row.Item("part") & "")
                strarr(4) = Trim(row.Item("description") & "")
                strarr(5) = "G"
                strarr(6) = Val(row.Item("Ord") & "")
                strarr(7) = Val(row.Item("Supp") & "")
                strarr(8) = Val(row.Item("B/O") & "")
                strarr(9) = Val(row.Item("refprice") & "")
                strarr(10) = ""
                strarr(11) = Val(row.Item("price") & "")
                strarr(12) = Val(row.Item("nett") & "")
                strarr(13) = Val(row.Item("cost") & "")
                strarr(14) = ""
                strarr(15) = ""

                lsData.Add(Join(strarr, "~_"))
            Next

            Dim xdata As String = ""
            ' Records are joined with "~|". For example, names, row1 and row2 give
            ' "names~|row1~|row2". The first item is the non-empty names record, so no leading
            ' separator appears.
            For o = 0 To lsData.Count - 1
                If Trim(xdata & "") = "" Then
                    xdata = lsData.Item(o)
                Else
                    xdata = xdata & "~|" & lsData.Item(o)
                End If
            Next

            ' The header record uses the same scheme: 64 names in the first entry, then one entry
            ' per PbstransDT row.
            Dim strarrHead(63) As String
            Dim lshead As New List(Of String)

            strarrHead(0) = "UID"
            strarrHead(1) = "IE"
            strarrHead(2) = "ID"
            strarrHead(3) = "CustCode"
            strarrHead(4) = "Billto"
            strarrHead(5) = "Name"
            strarrHead(6) = "Address1"
            strarrHead(7) = "Address2"
            strarrHead(8) = "Address3"
            strarrHead(9) = "DelNme"
            strarrHead(10) = "DelAd1"
            strarrHead(11) = "DelAd2"
            strarrHead(12) = "DelAd3"
            strarrHead(13) = "Orderno"
            strarrHead(14) = "PackSlip"
            strarrHead(15) = "TaxNumber"
            strarrHead(16) = "Salesman"
            strarrHead(17) = "DueDate"
            strarrHead(18) = "Courier"
            strarrHead(19) = "ConNote"
            strarrHead(20) = "Cartons"
            strarrHead(21) = "PackedBy"
            strarrHead(22) = "Weight"
            strarrHead(23) = "Labels"
            strarrHead(24) = "SubTotal"
            strarrHead(25) = "Freight"
            strarrHead(26) = "Labour"
            strarrHead(27) = "SalesTax"
            strarrHead(28) = "Total"
            strarrHead(29) = "Note"
            strarrHead(30) = "Recall"
            strarrHead(31) = "EntryDate"
            strarrHead(32) = "Account"
            strarrHead(33) = "Backorders"
            strarrHead(34) = "Scan"
            strarrHead(35) = "UserID"
            strarrHead(36) = "CsgnFrom"
            strarrHead(37) = "CsgnList"
            strarrHead(38) = "CsgnIE"
            strarrHead(39) = "COReference"
            strarrHead(40) = "PBSUser"
            strarrHead(41) = "CashDiscRate"
            strarrHead(42) = "CashDiscAmount"
            strarrHead(43) = "CommRate"
            strarrHead(44) = "CommAmount"
            strarrHead(45) = "PayDays"
            strarrHead(46) = "PayDate"
            strarrHead(47) = "PayMethod"
            strarrHead(48) = "AllowCashDisc"
            strarrHead(49) = "KitUpdating"
            strarrHead(50) = "Tendered"
            strarrHead(51) = "Change"
            strarrHead(52) = "InvType"
            strarrHead(53) = "CurrentDept"
            strarrHead(54) = "AdjustStock"
            strarrHead(55) = "GLCode"
            strarrHead(56) = "Drawer"
            strarrHead(57) = "Bank"
            strarrHead(58) = "Branch"
            strarrHead(59) = "BankReference"
            strarrHead(60) = "InvoicedBy"
            strarrHead(61) = "CheckedBy"
            strarrHead(62) = "COUserID"
            strarrHead(63) = "InvPaid"
            lshead.Add(Join(strarrHead, "~_"))

            i = 0
            For i = 0 To PbstransDT.Rows.Count - 1
                Dim row As DataRow = PbstransDT.Rows(i)
                ReDim strarrHead(63)

                ' Every header is posted with UID 0 and type IE, and PBSUser is fixed to MAGWEB.
                ' EntryDate (31) reuses DueDate, and GLCode comes from GLSalesCtrl.
                strarrHead(0) = 0
                strarrHead(1) = "IE"
                strarrHead(2) = ""
                strarrHead(3) = xtrim(row.Item("CustCode"))
                strarrHead(4) = xtrim(row.Item("BillTo"))
                strarrHead(5) = xtrim(row.Item("Name"))
                strarrHead(6) = xtrim(row.Item("Address1"))
                strarrHead(7) = xtrim(row.Item("Address2"))
                strarrHead(8) = xtrim(row.Item("Address3"))
                strarrHead(9) = xtrim(row.Item("DelName"))
                strarrHead(10) = xtrim(row.Item("DelAd1"))
                strarrHead(11) = xtrim(row.Item("DelAd2"))
                strarrHead(12) = xtrim(row.Item("DelAd3"))
                strarrHead(13) = xtrim(row.Item("Orderno"))
                strarrHead(14) = xtrim(row.Item("PackSlip"))
                strarrHead(15) = xtrim(row.Item("TaxNumber"))
                strarrHead(16) = xtrim(row.Item("Salesman"))
                strarrHead(17) = xtrim(row.Item("DueDate"))
                strarrHead(18) = xtrim(row.Item("Courier"))
                strarrHead(19) = xtrim(row.Item("ConNote"))
                strarrHead(20) = xtrim(row.Item("Cartons"))
                strarrHead(21) = xtrim(row.Item("PackedBy"))
                strarrHead(22) = xtrim(row.Item("Weight"))
                strarrHead(23) = ""
                strarrHead(24) = Val(row.Item("SubTotal") & "")
                strarrHead(25) = Val(row.Item("Freight") & "")
                strarrHead(26) = ""
                strarrHead(27) = Val(row.Item("GST") & "")
                strarrHead(28) = Val(row.Item("Total") & "")
                strarrHead(29) = xtrim(row.Item("Message"))
                strarrHead(30) = ""
                strarrHead(31) = xtrim(row.Item("DueDate"))
                strarrHead(32) = "0"
                strarrHead(33) = "0"
                strarrHead(34) = "0"
                strarrHead(35) = xtrim(row.Item("UserID"))
                strarrHead(36) = ""
                strarrHead(37) = xtrim(row.Item("Area"))
                strarrHead(38) = ""
                strarrHead(39) = ""
                strarrHead(40) = "MAGWEB"
                strarrHead(41) = ""
                strarrHead(42) = ""
                strarrHead(43) = ""
                strarrHead(44) = ""
                strarrHead(45) = ""
                strarrHead(46) = ""
                strarrHead(47) = xtrim(row.Item("PmtMethod"))
                strarrHead(48) = ""
                strarrHead(49) = "1"
                strarrHead(50) = "0"
                ' Tendered equals Total only when PmtMethod is "1". For example, Total 115.5 gives
                ' Tendered 115.5, and any other method gives "0".
                If xtrim(row.Item("PmtMethod")) = "1" Then
                    strarrHead(50) = Val(row.Item("Total") & "")
                End If
                strarrHead(51) = "0"
                strarrHead(52) = "I"
                strarrHead(53) = ""
                strarrHead(54) = "1"
                strarrHead(55) = GLSalesCtrl
                strarrHead(56) = ""
                strarrHead(57) = ""
                strarrHead(58) = ""
                strarrHead(59) = ""
                strarrHead(60) = ""
                strarrHead(61) = ""
                strarrHead(62) = ""
                strarrHead(63) = 0
                ' InvPaid is the Total for every payment method except "9", which leaves it at 0.
                If xtrim(row.Item("PmtMethod")) <> "9" Then
                    strarrHead(63) = Val(row.Item("Total") & "")
                End If

                lshead.Add(Join(strarrHead, "~_"))

            Next

            ' The string holds the names record and the first transaction row, and "~~" divides
            ' the header part from the lines. With no PbstransDT rows, Item(1) throws, and the
            ' catch returns it as a "!" message.
            Dim extendedDS As String = lshead.Item(0) & "~|" & lshead.Item(1)
            Dim xdata1 As String = extendedDS & "~~" & xdata
            ' Angle brackets become parentheses and & becomes ^, so the data cannot split the
            ' &-separated command string.
            xdata1 = xdata1.Replace("<", "(")
            xdata1 = xdata1.Replace(">", ")")
            xdata1 = xdata1.Replace("&", "^")
            cmdString = "f=updatetransactiondx" & "&ds=" & xdata1 & "&trntype=IE" & "&lcn=" & DBLcn

            Dim ds2 As New DataSet
            ds2 = NetObj.GetServerData(serverIP, GlobalSettings.fnKey(cmdString))

            ' The server reports through DataSetName, and a leading "!" marks failure. Both
            ' outcomes return that text to the caller.
            If Mid(ds2.DataSetName, 1, 1) = "!" Then
                Return ds2.DataSetName
            End If

            Return ds2.DataSetName

        Catch ex As Exception
            ' Errors come back as plain text instead of a thrown exception. A result starting with
            ' "!" marks a failure, so any other exception message gets the prefix added.
            If Mid(ex.Message, 1, 1) = "!" Then
                Return ex.Message
            End If
            Return "!" & ex.Message
        End Try

    End Function

#Region "Order Conversion from ChannelAdvisor"

    ''' <summary>
    ''' Processes each ChannelAdvisor CSV in the import folder in turn and logs progress to
    ''' txtOrderStatus. The first error ends the whole run with a message box.
    ''' </summary>
    Public Sub SplitChanneladVisorOrderFile()
        Try

            Dim importFileName As String = ""

            checkExportDirectories(Trim(txtOrderImportLocation.Text & "\Original"))

            Dim a() As String = Directory.GetFiles(Trim(txtOrderImportLocation.Text))

            ' An empty folder ends the run quietly, before any status text is written.
            If a.Length = 0 Then
                Exit Sub
            End If

            txtOrderStatus.AppendText("########### Start Conversion Process - " & Now.ToLongTimeString & vbNewLine)
            lblFileCount.Text = "Checking files for conversion: " & a.Length & " Files"
            txtOrderStatus.AppendText(">>> " & lblFileCount.Text & vbNewLine)
            txtOrderStatus.AppendText("-------------------------------------------------------------------------------------------" & vbNewLine)

            ' DoEvents lets the status box repaint while the loop holds the UI thread.
            Application.DoEvents()

            Dim counter As Integer = 0

            For Each orderimportFileName As String In a

                Dim fileN As String = Path.GetFileName(orderimportFileName)

                ' A file qualifies only when its first 14 characters are "channeladvisor" in any
                ' case and ".csv" appears anywhere in its name.
                If LCase(Mid(fileN, 1, 14)) = "channeladvisor" And InStr(LCase(fileN), ".csv") > 0 Then


                    txtOrderStatus.AppendText("# Converting: " & fileN & vbNewLine)
                    Application.DoEvents()

                    Dim output As String = ""

                    Dim fileStream As New FileStream(orderimportFileName, FileMode.Open, FileAccess.ReadWrite, FileShare.ReadWrite)
                    Dim reader As New StreamReader(fileStream)

                    Dim fileRows As New List(Of String)
                    Dim items As String = ""
                    Do While reader.Peek() >= 0
                        ' Lines are uppercased on read, so every output file is in upper case.
                        items = UCase(reader.ReadLine)
                        fileRows.Add(items)
                    Loop
                    reader.Close()

                    Dim odt As New DataTable
                    odt = CreateMultiChannelAdvisorOrdersDT()

                    Dim a1 As String = ""
                    ' Field boundaries in the CSV: ls is ,", le is ",", l is ", and sp10 is ,".
                    ' Each of these becomes "|". The commas left over become ", " inside a field.
                    Dim ls As String = ","",".ToString
                    Dim le As String = """,""".ToString
                    Dim l As String = """,".ToString

                    'sep1
                    Dim sp10 As String = ",""".ToString
                    Dim sp11 As String = ", ".ToString
                    Dim sp12 As String = " ,".ToString
                    Dim sp13 As String = ",".ToString

                    Dim ar() As String
                    Dim dr1 As DataRow
                    For i As Integer = 0 To fileRows.Count - 1
                        a1 = UCase(fileRows.Item(i))
                        ' Existing | and ~ characters are replaced first, because both are used
                        ' below as markers.
                        a1 = a1.Replace("|", "/")
                        a1 = a1.Replace("~", " ")

                        ' Trace: "123","ABC, X",5 becomes 123|ABC, X|5. le and l mark the quoted
                        ' boundaries, the inner ", " goes to ~ and back to ", ", and the quotes
                        ' are then stripped.
                        a1 = a1.Replace(ls, "|")
                        a1 = a1.Replace(le, "|")
                        a1 = a1.Replace(l, "|")
                        a1 = a1.Replace(sp10, "|")

                        a1 = a1.Replace(sp11, "~")
                        a1 = a1.Replace(sp12, "~")
                        a1 = a1.Replace(sp13, "~")
                        'sep1
                        a1 = a1.Replace("~", ", ")
                        'sep1

                        a1 = a1.Replace("""", "")

                        ' Blank lines are skipped. Pieces fill columns by position, so a line with
                        ' more pieces than the table has columns throws and stops the run.
                        If a1 > vbNullString Then
                            ar = a1.Split("|")
                            dr1 = odt.NewRow

                            For j As Integer = 0 To ar.Length - 1
                                dr1.Item(j) = xtrim(ar(j))
                            Next

                            odt.Rows.Add(dr1)
                        End If
                    Next

                    Dim lastorder As String = ""

                    Dim rowNo As Integer = 1
                    Dim dr As DataRow
                    lastorder = ""
                    Dim outstr As String = ""

                    ' Row 0 is the CSV header line. It is written at the top of every output file,
                    ' and grouping starts from row 1.
                    For rowNo = 1 To odt.Rows.Count - 1
                        dr = odt.Rows(rowNo)

                        If xtrim(outstr) = "" Then outstr = convDataRowToString(odt.Rows(0), "|") & vbCrLf

                        ' Rows of one order must be adjacent, since only the previous row's order
                        ' number is compared.
                        If lastorder = xtrim(dr.Item(0)) Or lastorder = "" Then
                            outstr = outstr & convDataRowToString(dr, "|") & vbCrLf
                            lastorder = xtrim(dr.Item(0))

                        Else
                            'new line

                            Dim outPath As String = orderOutputPath(xtrim(txtOrderImportLocation.Text), lastorder)
                            ' FileMode.Create truncates an existing file, so a later run with the
                            ' same order number replaces the earlier file.
                            Dim pathfilestream As New FileStream(outPath, FileMode.Create, FileAccess.ReadWrite, FileShare.ReadWrite)
                            Dim pathwriter As New StreamWriter(pathfilestream)
                            pathwriter.WriteLine(outstr)
                            pathwriter.Close()

                            txtOrderStatus.AppendText(">>> Created: chlad_" & lastorder & ".csv" & vbNewLine)
                            Application.DoEvents()

                            outstr = ""

                            ' Stepping rowNo back makes the loop revisit this row. Because
                            ' lastorder is set to the row's order at the end of the pass, the
                            ' revisit starts the new file with it.
                            rowNo = rowNo - 1

                        End If

                        ' Trace with rows 1 to 3, where row 3 is a new order: row 3 writes the old
                        ' order and steps back to 2. The revisit appends row 3, reaches the last
                        ' index and writes the final file. When rowNo has just been stepped back,
                        ' this check is false.
                        If rowNo = odt.Rows.Count - 1 Then
                            Dim outPath As String = orderOutputPath(xtrim(txtOrderImportLocation.Text), lastorder)
                            Dim pathfilestream As New FileStream(outPath, FileMode.Create, FileAccess.ReadWrite, FileShare.ReadWrite)
                            Dim pathwriter As New StreamWriter(pathfilestream)
                            pathwriter.WriteLine(outstr)
                            pathwriter.Close()

                            txtOrderStatus.AppendText(">>> Created: chlad_" & lastorder & ".csv" & vbNewLine)
                            Application.DoEvents()
                        End If

                        lastorder = xtrim(dr.Item(0))

                    Next

                    fileOrderAway(orderimportFileName, "#E")
                    txtOrderStatus.AppendText("-------------------------------------------------------------------------------------------" & vbNewLine)
                    Application.DoEvents()

                End If


            Next

        Catch ex As Exception
            ' Any failure, including a rejected order number, shows the message and skips the
            ' remaining files.
            MsgBox(ex.Message, MsgBoxStyle.Exclamation)
        End Try

    End Sub

    ''' <summary>
    ''' Returns baseFolder\chlad_&lt;orderNo&gt;.csv only if the normalized path lies directly
    ''' inside baseFolder. For example, order "123" under C:\Imp passes. Order "A/B" normalizes to
    ''' C:\Imp\chlad_A\B.csv, which has a separator after the base, so it throws.
    ''' </summary>
    Private Function orderOutputPath(ByVal baseFolder As String, ByVal orderNo As String) As String
        Dim outPath As String = baseFolder & "\chlad_" & orderNo & ".csv"
        Dim baseFull As String = Path.GetFullPath(baseFolder & "\")
        Dim outFull As String = Path.GetFullPath(outPath)
        If Not outFull.StartsWith(baseFull, StringComparison.OrdinalIgnoreCase) OrElse _
           outFull.IndexOfAny(New Char() {"\"c, "/"c}, baseFull.Length) >= 0 Then
            Throw New ArgumentException("Invalid order number for output file: " & orderNo)
        End If
        Return outPath
    End Function

#End Region


End Class
