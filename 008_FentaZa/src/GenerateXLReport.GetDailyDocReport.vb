' Builds report tables from queries against PBS databases. GetDailyDocReport runs the caller's
' query once as given and once rewritten for workshop ('WI') transactions, then runs a labour-only
' total per customer type, and stacks the three results under heading rows. getFiledTransactions
' gathers rows from the yearly PBST archive databases through getPriorDBSQL, sorts them by the
' query's group or order fields, and can fold adjacent rows into group subtotals. Each query goes
' to a local database through NetObj.GetPBSData, or, when serverIP is set, to NetObj.GetServerData
' as an encoded command string. Errors come back as a DataSetName of "!" plus the message, not as
' exceptions. Under Option Compare Text, string = and <> tests and InStr calls without a compare
' argument ignore case.
Option Compare Text

Imports GemBox.Spreadsheet
Partial Public Class GenerateXLReport
#Region "XL WS"

#Region "22. Daily Doc report"

#End Region ' Daily Doc 
#End Region ' XL WS

#Region "maintenance and utility code"
    ''' <summary>
    ''' Returns one table with up to three sections: a "Sales" heading and the query rows, a
    ''' "Workshop" heading and the workshop rows, then a "Labour Only" heading and the labour
    ''' totals. Each heading row is added only when its section has rows. pbsdate fills the
    ''' info.pbsdate placeholder in the labour query.
    ''' </summary>
    Friend Function GetDailyDocReport(SrchSQL As String, pbsdate As String, DBLocation As String, GroupBy1 As String, GroupBy2 As String, serverIP As String) As DataSet
        Dim ds As New DataSet
        Dim pdata As New DataSet
        Dim wdata As New DataSet
        ' s1 is rewritten in steps, and each later Replace must match the text left by the earlier
        ' ones.
        Dim s1 As String = SrchSQL
        Try
            If serverIP = "" Then
                pdata = NetObj.GetPBSData(s1, "stktrans", DBLocation, "pbs.mdb", 0, False, "", "", False, "")
            Else
                s1 = s1.Replace("<", "`").Replace("&", "^")
                Dim cmdselect = "f=getpbsdatadx&sql=" + s1 + "&lcn=" + DBLocation + "&db=pbs.mdb&maxrec=&typData=true&serverIP=&pagefield=&ownerlock=false"
                pdata = NetObj.GetServerData(serverIP, cmdselect)
            End If
            ' Switches the copy of the query from non-workshop rows to workshop rows. This line
            ' matches the local form and the next line matches the encoded form.
            s1 = s1.Replace("stktrans.enteredfrom <> 'WI'", "stktrans.enteredfrom = 'WI'")
            s1 = s1.Replace("stktrans.enteredfrom `> 'WI'", "stktrans.enteredfrom = 'WI'")
            ' Workshop rows are joined to the customer through billto rather than custcode.
            s1 = s1.Replace("pbstrans.custcode = customer.custcode", "pbstrans.billto = customer.custcode")
            If serverIP = "" Then
                wdata = NetObj.GetPBSData(s1, "stktrans", DBLocation, "pbs.mdb", 0, False, "", "", False, "")
            Else
                ' Encoding a second time changes nothing, because no "<" or "&" remains after the
                ' first pass.
                s1 = s1.Replace("<", "`").Replace("&", "^")
                Dim cmdselect = "f=getpbsdatadx&sql=" + s1 + "&lcn=" + DBLocation + "&db=pbs.mdb&maxrec=&typData=true&serverIP=&pagefield=&ownerlock=false"
                wdata = NetObj.GetServerData(serverIP, cmdselect)
            End If
            ' Both result tables get a String first column, so the merges below see one type for
            ' it.
            ChangeDataTableColumnDataType(pdata.Tables(0), pdata.Tables(0).Columns(0).ColumnName, GetType(System.String))
            ChangeDataTableColumnDataType(wdata.Tables(0), wdata.Tables(0).Columns(0).ColumnName, GetType(System.String))
            Dim tbl As New DataTable("Sales")
            ' Clone copies only the schema, so tbl starts with no rows. The "Sales" name given
            ' above is replaced by the clone.
            tbl = pdata.Tables(0).Clone
            ' A heading row sets only productdgcode and leaves every other column null.
            Dim r0 As DataRow = tbl.NewRow()
            If pdata.Tables(0).Rows.Count > 0 Then
                r0.Item("productdgcode") = "Sales"
                tbl.Rows.Add(r0)
                ' tbl has no primary key, so Merge appends the rows after the heading.
                tbl.Merge(pdata.Tables(0))
            End If
            If wdata.Tables(0).Rows.Count > 0 Then
                r0 = tbl.NewRow()
                r0.Item("productdgcode") = "Workshop"
                tbl.Rows.Add(r0)
                tbl.Merge(wdata.Tables(0))
            End If
            Dim dt1 = "", dt2 = ""
            ' Pulls the date range from the where clause. Each duedate comparison becomes "@", and
            ' the text between the first pair of '#' in the pieces after it is taken. For example,
            ' "where ... duedate >= datevalue(#A#) and ... duedate <= datevalue(#B#)" gives dt1 =
            ' "A" and dt2 = "B". If either bound is missing, the index throws and the Catch
            ' reports it.
            Dim s As String = Mid(s1, InStr(s1, " where ", CompareMethod.Text), s1.Length)
            s = s.Replace("stktrans.duedate >= datevalue", "@")
            s = s.Replace("stktrans.duedate <= datevalue", "@")
            s = s.Replace("stktrans.duedate `= datevalue", "@")
            Dim xl() As String = s.Split("@"c)
            dt1 = xl(1).Split("#"c)(1)
            dt2 = xl(2).Split("#"c)(1)

            ' Per customer type, sums labour on IE workshop transactions three ways: for the day
            ' equal to pbsdate, for rows whose month number equals pbsdate's month (the year is
            ' not compared), and for the whole range.
            s1 = "SELECT customer.customertype as customercustomertype, 'Labour' as productdgcode,"
            s1 &= " sum(iif(pbstrans.duedate = format(#info.pbsdate#, 'dd/mmm/yyyy'), pbstrans.labour, 0)) as dailynett,"
            s1 &= " sum(iif(month(pbstrans.duedate) = month(#info.pbsdate#), pbstrans.labour, 0)) as mtdnett,"
            s1 &= " sum(pbstrans.labour) as ytdnett"
            s1 &= " FROM Pbstrans left join customer on pbstrans.billto = customer.custcode"
            s1 &= " where (pbstrans.trntype = 'IE' and pbstrans.enteredfrom = 'WI') and "
            s1 &= "(pbstrans.duedate>=#" & dt1 & "# and pbstrans.duedate<=#" & dt2 & "#) "
            s1 &= "group by customer.customertype"
            ' pbsdate lands inside #...# delimiters, so it must be date text the database accepts
            ' there.
            s1 = s1.Replace("info.pbsdate", pbsdate)
            Dim wdata1 As New DataSet
            If serverIP = "" Then
                wdata1 = NetObj.GetPBSData(s1, "stktrans", DBLocation, "pbs.mdb", 0, False, "", "", False, "")
            Else
                s1 = s1.Replace("<", "`").Replace("&", "^")
                Dim cmdselect = "f=getpbsdatadx&sql=" + s1 + "&lcn=" + DBLocation + "&db=pbs.mdb&maxrec=&typData=true&serverIP=&pagefield=&ownerlock=false"
                wdata1 = NetObj.GetServerData(serverIP, cmdselect)
            End If
            Dim t As Integer = 0
            ' For labour rows the profit columns are filled with the nett amounts read through
            ' xVal.
            wdata1.Tables(0).Columns.Add("dailyprofit", GetType(System.Double))
            wdata1.Tables(0).Columns.Add("mtdprofit", GetType(System.Double))
            wdata1.Tables(0).Columns.Add("ytdprofit", GetType(System.Double))
            For t = 0 To wdata1.Tables(0).Rows.Count - 1
                wdata1.Tables(0).Rows(t).Item("dailyprofit") = xVal(wdata1.Tables(0).Rows(t).Item("dailynett"))
                wdata1.Tables(0).Rows(t).Item("mtdprofit") = xVal(wdata1.Tables(0).Rows(t).Item("mtdnett"))
                wdata1.Tables(0).Rows(t).Item("ytdprofit") = xVal(wdata1.Tables(0).Rows(t).Item("ytdnett"))
            Next

            If wdata1.Tables(0).Rows.Count > 0 Then
                r0 = tbl.NewRow()
                r0.Item("productdgcode") = "Labour Only"
                tbl.Rows.Add(r0)
            End If
            ' Merge runs even when wdata1 is empty, which then adds no rows. With the default
            ' schema action it also adds any columns that tbl lacks.
            tbl.Merge(wdata1.Tables(0))

            Dim i As Integer = 0
            For i = 0 To tbl.Rows.Count - 1
                Dim dr As DataRow = tbl.Rows(i)
                If xTrim(dr.Item("Productdgcode")) = "" Then

                End If
                ' Scales each nonzero gp value by 100, so 0.25 becomes 25. Values that xVal reads
                ' as zero stay as they are.
                If xVal(dr.Item("dailygp")) <> 0 Then dr.Item("dailygp") = xVal(dr.Item("dailygp")) * 100
                If xVal(dr.Item("mtdgp")) <> 0 Then dr.Item("mtdgp") = xVal(dr.Item("mtdgp")) * 100
                If xVal(dr.Item("ytdgp")) <> 0 Then dr.Item("ytdgp") = xVal(dr.Item("ytdgp")) * 100
            Next

            ds.Tables.Add(tbl)
        Catch ex As Exception
            ds.DataSetName = "!" & ex.Message
        End Try
        Return ds
    End Function
#End Region ' maintenance
#Region "filed transactions"
    ''' <summary>
    ''' Fills ds.Tables(0) from the archive databases, sorts it by the query's grouping fields and,
    ''' when summaryOnly is set and a group field is given, reduces it to one row per group. The
    ''' caller must pass a ds that already has a table to merge into.
    ''' </summary>
    Friend Function getFiledTransactions(ds As DataSet, SrchSQL As String, pbsDate As String, fromDate As String, fromTable As String, DBLocation As String, GroupBy1 As String, GroupBy2 As String, serverIP As String) As DataSet
        Try
            ' getPriorDBSQL throws on a failed archive query. That exception, like a "!" name
            ' found here, ends in this method's Catch.
            ds = getPriorDBSQL(False, ds, SrchSQL, pbsDate, fromDate, fromTable, DBLocation, serverIP)
            If Mid(ds.DataSetName, 1, 1) = "!" Then
                Throw New Exception(ds.DataSetName)
            End If
            'sort dataset before stamping summary
            Dim srtflds As String = ""
            If InStr(LCase(SrchSQL), "order by") > 0 Or InStr(LCase(SrchSQL), "group by") > 0 Then
                If InStr(LCase(SrchSQL), "group by") > 0 Then
                    ' Takes up to 100 characters from "group by", drops the keyword and the dots,
                    ' and turns "order by" into a comma. For example, "group by stktrans.code
                    ' order by stktrans.name" becomes "stktranscode,stktransname" once spaces are
                    ' removed, matching column names that join table and field.
                    srtflds = Replace(Mid(SrchSQL, InStr(LCase(SrchSQL), "group by"), 100), "group by", "").Replace(".", "")
                    srtflds = Replace(srtflds, "order by", ",")
                End If
                If srtflds = "" Then
                    If InStr(LCase(SrchSQL), "order by") > 0 Then srtflds = Replace(Mid(SrchSQL, InStr(LCase(SrchSQL), "order by"), 100), "order by", "").Replace(".", "")
                End If
                ' A field is kept only if ds has a column of that name and its text is not already
                ' in the list.
                Dim flds() As String = Trim(srtflds).Replace(" ", "").Split(","c)
                Dim sortFlds = ""
                For t As Integer = 0 To flds.Length - 1
                    If ds.Tables(0).Columns.Contains(flds(t)) Then
                        If InStr(sortFlds, flds(t)) = 0 Then
                            If sortFlds > "" Then sortFlds &= ","
                            sortFlds &= flds(t)
                        End If
                    End If
                Next
                Dim dv As DataView = New DataView(ds.Tables(0))
                dv.Sort = sortFlds
                Dim dt As New DataTable
                ' ToTable yields a new table in sorted order. ds is cleared and that table becomes
                ' Tables(0).
                dt = dv.ToTable()
                ds.Reset()
                ds.Tables.Add(dt)
            End If

            ' Folding depends on the sort above: only adjacent rows with the same key merge. For
            ' example, keys A, A, B with qty 2, 3 and 5 give A = 5 and B = 5. Text columns keep
            ' the first row's value.
            If summaryOnly = True And (GroupBy1 > "" Or GroupBy2 > "") Then ' need to summarise data to minimise report size
                Dim tmpTbl As New DataTable
                tmpTbl = ds.Tables(0).Clone
                If GroupBy1 > "" Or GroupBy2 > "" Then
                    ' In a single-line If both statements are conditional, so a lone GroupBy2 is
                    ' moved into GroupBy1.
                    If GroupBy1 = "" Then GroupBy1 = GroupBy2 : GroupBy2 = ""
                    Dim g1 = GroupBy1.Replace(".", "")
                    Dim g2 = GroupBy2.Replace(".", "")
                    Dim gvalue = ""
                    Dim r As DataRow
                    For i As Integer = 0 To ds.Tables(0).Rows.Count - 1
                        Dim dr As DataRow = ds.Tables(0).Rows(i)
                        Dim newRow As Boolean = False
                        If GroupBy1 > "" And GroupBy2 > "" Then
                            ' With two group fields the key is both values joined by "_".
                            If gvalue <> xTrim(dr.Item(g1)) & "_" & xTrim(dr.Item(g2)) Then newRow = True
                        Else
                            If gvalue <> xTrim(dr.Item(g1)) Then newRow = True
                        End If
                        If newRow = True Then
                            r = tmpTbl.NewRow()
                            For j As Integer = 0 To ds.Tables(0).Columns.Count - 1
                                Dim fld = ds.Tables(0).Columns(j).ColumnName
                                Dim typ = ds.Tables(0).Columns(j).DataType.Name
                                ' DataType.Name returns CLR names such as Double, Single, Decimal,
                                ' Int32 and Int64. So of this list only Double, Single and Decimal
                                ' columns are summed, and all other columns are stored as trimmed
                                ' text.
                                If typ = "Double" Or typ = "Integer" Or typ = "Long" Or typ = "Single" Or typ = "Decimal" Then
                                    r.Item(fld) = xVal(dr.Item(fld))
                                Else
                                    r.Item(fld) = xTrim(dr.Item(fld))
                                End If
                            Next
                            tmpTbl.Rows.Add(r)
                            gvalue = xTrim(dr.Item(g1))
                            If GroupBy2 > "" Then gvalue = xTrim(dr.Item(g1)) & "_" & xTrim(dr.Item(g2))
                        Else
                            ' A continuing group adds its numeric fields into the last row written
                            ' to tmpTbl.
                            r = tmpTbl.Rows(tmpTbl.Rows.Count - 1)
                            For j As Integer = 0 To ds.Tables(0).Columns.Count - 1
                                Dim fld = ds.Tables(0).Columns(j).ColumnName
                                Dim typ = ds.Tables(0).Columns(j).DataType.Name
                                If typ = "Double" Or typ = "Integer" Or typ = "Long" Or typ = "Single" Or typ = "Decimal" Then
                                    r.Item(fld) = xVal(r.Item(fld)) + xVal(dr.Item(fld))
                                End If
                            Next
                        End If
                    Next
                End If
                ds.Reset()
                ds.Tables.Add(tmpTbl)
            End If
        Catch ex As Exception
            ds.DataSetName = "!" & ex.Message
        End Try
        Return ds
    End Function

    ''' <summary>
    ''' Lists the PBST*.mdb files and checks the databases for the year of fromDate and the next two
    ''' years. For a fromDate in year Y that means PBSTY, PBSTY+1 and PBSTY+2. For each one present,
    ''' it prefixes the query's pbstrans and stktrans names with that database and merges the result
    ''' into ds.Tables(0).
    ''' </summary>
    Friend Function getPriorDBSQL(recordCount As Boolean, ds As DataSet, SrchSQL As String, pbsDate As String, fromDate As String, fromTable As String, DBLocation As String, serverIP As String) As DataSet
        Dim fds As New DataSet
        If serverIP = "" Then
            Dim d = NetObj.GetFileListDX(DBLocation, "PBST*.mdb", True)
            fds = NetObj.CreateDataSetFromDX(d)
        Else
            Dim cmdSelect = "f=getFileListDX&lcn=" + DBLocation + "&fileName=PBST*.mdb"
            fds = NetObj.GetServerData(serverIP, cmdSelect)
        End If
        Dim yr As Integer = Year(CDate(fromDate))
        Dim yp As Integer = 0
        For yp = 0 To 2
            yr = Year(CDate(fromDate)) + yp '  get prior years databases
            Dim pre = "PBST" & CStr(yr)
            Dim fnd As Boolean = False
            For i As Integer = 0 To fds.Tables(0).Rows.Count - 1
                ' File names are compared in lower case, so the case of the file name does not
                ' matter.
                If LCase(fds.Tables(0).Rows(i).Item("filename")) = LCase(pre) & ".mdb" Then fnd = True : Exit For
            Next
            If fnd = True Then ' process prior PBS DB
                Dim s1 As String = SrchSQL
                Dim pbsdb As String = ""
                ' Only the first pattern found in this order is rewritten. Detection lowercases
                ' the query, but String.Replace is case-sensitive, so the prefix is added only
                ' when the query uses these lowercase forms.
                If InStr(LCase(s1), "pbstrans left join stktrans") > 0 Then
                    pbsdb = s1.Replace("pbstrans left join stktrans", pre & ".pbstrans left join " & pre & ".stktrans")
                ElseIf InStr(LCase(s1), "pbstrans right join stktrans") > 0 Then
                    pbsdb = s1.Replace("pbstrans right join stktrans", pre & ".pbstrans right join " & pre & ".stktrans")
                ElseIf InStr(LCase(s1), "pbstrans inner join stktrans") > 0 Then
                    pbsdb = s1.Replace("pbstrans inner join stktrans", pre & ".pbstrans inner join " & pre & ".stktrans")
                ElseIf InStr(LCase(s1), "stktrans left join pbstrans") > 0 Then
                    pbsdb = s1.Replace("stktrans left join pbstrans", pre & ".stktrans left join " & pre & ".pbstrans")
                ElseIf InStr(LCase(s1), "stktrans right join pbstrans") > 0 Then
                    pbsdb = s1.Replace("stktrans right join pbstrans", pre & ".stktrans right join " & pre & ".pbstrans")
                ElseIf InStr(LCase(s1), "stktrans inner join pbstrans") > 0 Then
                    pbsdb = s1.Replace("stktrans inner join pbstrans", pre & ".stktrans inner join " & pre & ".pbstrans")
                ElseIf InStr(LCase(s1), "from pbstrans") > 0 Then
                    pbsdb = s1.Replace("from pbstrans", "from " & pre & ".pbstrans")
                ElseIf InStr(LCase(s1), "from stktrans") > 0 Then
                    pbsdb = s1.Replace("from stktrans", "from " & pre & ".stktrans")
                End If
                If pbsdb > "" Then
                    s1 = pbsdb
                    Dim pds As New DataSet
                    If serverIP = "" Then
                        ' Locally the database argument is empty, and the table prefix names the
                        ' archive instead. The server command still sends pbs.mdb.
                        pds = NetObj.GetPBSData(s1, fromTable, DBLocation, "", 0, False, "", "", False, "")
                    Else
                        s1 = s1.Replace("<", "`").Replace("&", "^")
                        Dim cmdselect = "f=getpbsdatadx&sql=" + s1 + "&lcn=" + DBLocation + "&db=pbs.mdb&maxrec=&typData=true&serverIP=&pagefield=&ownerlock=false"
                        pds = NetObj.GetServerData(serverIP, cmdselect)
                    End If
                    If Mid(pds.DataSetName, 1, 1) = "!" Then
                        Throw New Exception(pds.DataSetName)
                    End If
                    ' For a count(*) query, the archive's count is added to the single value in
                    ' row 0, column 0 instead of appending rows. For example, 40 and 15 give 55.
                    ' ds must then already hold that count row.
                    If recordCount Then
                        If InStr(s1, "count(*)") = 0 Then
                            ds.Tables(0).Merge(pds.Tables(0))
                        Else
                            ds.Tables(0).Rows(0).Item(0) = ds.Tables(0).Rows(0).Item(0) + pds.Tables(0).Rows(0).Item(0)
                        End If
                    Else
                        ds.Tables(0).Merge(pds.Tables(0))
                    End If
                Else ' no pbstrans or stktrans table found in the query for the prior year database
                    Return ds
                End If
            End If
        Next
        Return ds
    End Function
#End Region

#Region "log file"
    ''' <summary>
    ''' Appends one line of the form "# " + current time + " : " + message, with line breaks changed
    ''' to spaces so each entry stays on one line. An empty message writes nothing, and any I/O
    ''' error is ignored.
    ''' </summary>
    Public Sub addToLogFile(msg As String)
        If msg = "" Then Exit Sub
        Try
            Dim path As String = AppDomain.CurrentDomain.BaseDirectory & "PbsV12Log.txt"
            ' The shared lock lets only one thread write to the file at a time. FileShare.Read
            ' still lets readers open it meanwhile.
            SyncLock GenerateReport.logFileLock
                Dim fsh As New IO.FileStream(path, IO.FileMode.Append, IO.FileAccess.Write, IO.FileShare.Read)
                Dim fs As New System.IO.StreamWriter(fsh)
                Try
                    msg = msg.Replace(vbLf, " ").Replace(vbCr, " ")
                    fs.WriteLine("# " & Now & " : " & msg)
                Catch ex As Exception
                End Try
                fs.Close()
                fsh.Close()
            End SyncLock
        Catch ex As Exception
        End Try
    End Sub
#End Region

#Region "convert to xls to dx"
    ''' <summary>
    ''' Reads the first worksheet of an Excel file into a string-typed table and returns it as DX
    ''' text from NetObj.CreateDXFromDataSet, or "!" plus the message on failure. This call
    ''' overwrites colCount, which is a class-level field.
    ''' </summary>
    Public Function convertXLSToDx(ByRef xlsFilePath As String) As String
        Try
            ' The GemBox license must be set before any workbook is loaded.
            SpreadsheetInfo.SetLicense("YOUR-GEMBOX-LICENSE-KEY")
            Dim ef As New ExcelFile
            Dim ds As New DataTable
            Dim xlstr As String = ""
            Dim xlfile As String = xlsFilePath
            ' Checks the last five characters. "book.xlsx" gives ".xlsx" and uses the XLSX loader,
            ' while "book.xls" gives "k.xls" and falls to the XLS loader.
            If LCase(Mid(xlfile, Len(xlfile) + 1 - 5, 5)) = ".xlsx" Then
                ef = ExcelFile.Load(xlfile, LoadOptions.XlsxDefault)
            Else
                ef = ExcelFile.Load(xlfile, LoadOptions.XlsDefault)
            End If

            Dim ws As ExcelWorksheet
            ws = ef.Worksheets.Item(0)
            Dim rc As Integer = ws.Rows.Count
            ' The width comes from the header row's allocated cells, so data cells beyond it are
            ' not read.
            colCount = ws.Rows(0).AllocatedCells.Count
            Dim colNames As New List(Of String)
            Dim colname = ""
            If rc > 0 Then
                For k As Integer = 0 To colCount - 1
                    colname = xTrim(ws.Cells(0, k).Value)
                    If colname = "" Then colname = "col" & CStr(k)
                    ' An empty header becomes "col" plus its index. A repeated header gets its
                    ' index appended, so a second "Qty" at index 5 becomes "Qty5".
                    If ds.Columns.Contains(colname) Then colname &= CStr(k)
                    colNames.Add(colname)
                    ds.Columns.Add(colname, System.Type.GetType("System.String"))
                Next
            End If
            For i As Integer = 1 To rc - 1
                ' Rows whose first cell is blank are skipped. Row 0 is the header and is never
                ' added as data.
                If xTrim(ws.Cells(i, 0).Value) > "" Then
                    Dim dr = ds.NewRow()
                    For k As Integer = 0 To colCount - 1
                        dr.Item(colNames(k)) = Trim(ws.Cells(i, k).Value & "")
                    Next
                    ds.Rows.Add(dr)
                End If
            Next
            Dim sds As New DataSet
            sds.Tables.Add(ds)
            Dim dxFile = NetObj.CreateDXFromDataSet(sds)
            Return dxFile
        Catch ex As Exception
            Return "!" & ex.Message
        End Try
    End Function
#End Region

End Class
