' Applies batches of encoded row changes to SQL Server or OLE DB tables, turns query results into
' the same tilde-delimited text, and fetches a transaction header together with its lines.
' UpdatePBSDataSQLDX decodes the batch into one block per table and reads each table's column
' types. It builds DELETE, UPDATE or INSERT statements from them and sends all of them, plus a
' BusInfo posting-counter increment, in one sqldb.UpdateData call. It then appends a line to
' PBSPost.LOG. GetSQLPDX produces a header row plus numbered data rows, and GetIDX joins two
' results with "~~". Failures come back as strings beginning with "!".
Option Compare Binary
Option Explicit On
Imports System.Data
Imports System.Data.OleDB
Imports System.Data.SQLClient
Imports System.Web.Services
Imports System.IO
Imports System.IO.Compression
Imports GemBox.Spreadsheet
Partial Public Class WelriNia

    Friend Function UpdatePBSDataSQLDX(ByVal dx As String, ByVal dxTable As String, ByVal dbLocation As String) As String
        ' Captured before any decoding, so the posting log records the table list and dx exactly
        ' as received.
        Dim ErrLocation As String = dxTable & "||" & dx
        Dim SchemaTable As DataTable
        Dim dt As New DataTable
        Dim strSelect As String = ""
        Dim strUpdate As String = ""
        Dim strInsert As String = ""
        Dim dxValue As String = ""
        Dim Sp As String = ""
        Dim PBSChangeCount As Integer = 0
        Dim RecordCount As Integer = 0
        ' "&" arrives as "^" and "<" arrives as "`" in the incoming text; this has to be undone
        ' before any splitting.
        dx = dx.Replace("^", "&").Replace("`", "<")
        Dim iRec As Integer
        Dim i1 As Integer
        Dim i2 As Integer
        Dim RecLen As Integer
        Dim TErr As String
        Dim fldVar() As String
        Dim lineVar() As String
        Dim Rec() As String
        Dim Fld() As String
        ' Single characters stand in for the two-character tokens so that Split can take a Char.
        ' "~~" is replaced first, so a run such as "~~_" becomes a block break followed by a
        ' literal "_".
        Dim sep As String = Chr(CInt(149))
        Dim DXSep As String = Chr(CInt(151))
        Dim DXLnSep As String = Chr(CInt(155))
        dxTable = dxTable.Replace("~~", sep)
        dx = dx.Replace("~~", sep)
        dx = dx.Replace("~_", DXSep)
        dx = dx.Replace("~|", DXLnSep)
        ' fldVar(i) is paired by index with lineVar(i). If there are more data blocks than table
        ' names, indexing fldVar throws, and the whole call returns "!" with no statements sent.
        fldVar = dxTable.Split(CChar(sep))
        lineVar = dx.Split(CChar(sep))
        'dxTables
        Dim i As Integer
        Dim sqlCmd As String = ""
        PBS.isSQLConnection(dbLocation, "") 'sets PBS.isOLEDB, read below
        Try
            For i = 0 To lineVar.Length - 1
                Rec = lineVar(i).Split(CChar(DXLnSep))
                RecLen = 0
                ' The header line's column names are copied into fld1, which stays fixed while Fld
                ' is reused for each data line. Value i1 of every data line is matched with name
                ' fld1(i1).
                Fld = Rec(0).Split(CChar(DXSep))
                RecLen = Fld.GetUpperBound(0) + 1
                Dim fld1(RecLen) As String
                For i1 = 0 To RecLen - 1
                    fld1(i1) = Fld(i1)
                Next
                ' i2 is the last line index of the block; data lines are 1 to i2.
                i2 = Rec.GetUpperBound(0)
                If PBS.isOLEDB = False Then
                    ' On the SQL path, column names and types come from INFORMATION_SCHEMA using a
                    ' connection opened only for this lookup. On the OLE DB path they come from
                    ' PBS.getOLEDBSchema, whose DATA_TYPE values are compared below as strings.
                    strSelect = "select COLUMN_NAME, DATA_TYPE from INFORMATION_SCHEMA.COLUMNS where TABLE_NAME='" & fldVar(i).Replace("'", "''") & "'"
                    If sqldb.open(dbLocation, "") = False Then Throw New Exception(sqldb.ErrorMessage)
                    SchemaTable = sqldb.getData(strSelect, "").Tables(0)
                    sqldb.close()
                Else
                    SchemaTable = PBS.getOLEDBSchema(dbLocation, "", "Columns", fldVar(i) & "")
                End If
                ' Keying the schema on Column_Name lets Rows.Find look up a column's type by the
                ' lower-cased header name. DataTable comparisons are case-insensitive by default,
                ' so "Name" still matches.
                Dim pk(2) As DataColumn
                pk(0) = SchemaTable.Columns("Column_Name")
                SchemaTable.PrimaryKey = pk
                ' Opened again for each table block; it is closed only after the whole batch has
                ' been sent, or in the Catch.
                If sqldb.open(dbLocation, "") = False Then Throw New Exception(sqldb.ErrorMessage)
                For iRec = 1 To i2
                    Fld = Rec(iRec).Split(CChar(DXSep))
                    RecLen = Fld.GetUpperBound(0) + 1
                    ' A line with fewer than two fields ends this block, so an empty trailing line
                    ' after the last "~|" is harmless.
                    If Fld.Length < 2 Then Exit For
                    ' Statements are only collected here and sent at the end, so one unknown table
                    ' in any block aborts the entire batch.
                    If SchemaTable.Rows.Count = 0 Then Throw New Exception("Unknown table " & fldVar(i))
                    strSelect = ""
                    ' Val reads leading digits, so "-12" deletes UID 12. A non-numeric field 0
                    ' gives 0 and falls through to the insert path.
                    If Val(Fld(0)) < 0 Then
                        'delete
                        Dim uid As Integer = CInt(Val(Fld(0) & "") * -1)
                        strSelect = "DELETE FROM " & fldVar(i) & " where UID =  " & Str(uid)
                    Else
                        ' The four info tables are always updated, never inserted into, and get no
                        ' WHERE clause, so every row in them receives the values.
                        If Val(Fld(0)) > 0 Or LCase(fldVar(i)) = "info" Or LCase(fldVar(i)) = "pbsinfo" Or LCase(fldVar(i)) = "businfo" Or LCase(fldVar(i)) = "glinfo" Then
                            'update
                            strUpdate = ""
                            strInsert = ""
                            dxValue = ""
                            PBSChangeCount = 0
                            ' Columns named uid or recordcount, and columns missing from the
                            ' schema, are skipped. PBSChangeCount counts only the columns actually
                            ' written and decides where commas go.
                            For i1 = 0 To RecLen - 1
                                TErr = LCase(fld1(i1))
                                If TErr <> "uid" And TErr <> "recordcount" Then
                                    Dim NewFldRow As DataRow = SchemaTable.Rows.Find(TErr)
                                    If NewFldRow Is Nothing Then
                                    Else
                                        PBSChangeCount += 1
                                        ' Text-like types, including code 130 on the OLE DB path,
                                        ' are trimmed, have single quotes doubled and are wrapped
                                        ' in quotes.
                                        If LCase(NewFldRow.Item("DATA_TYPE")) = "varchar" Or LCase(NewFldRow.Item("DATA_TYPE")) = "130" Or LCase(NewFldRow.Item("DATA_TYPE")) = "nvarchar" Or LCase(NewFldRow.Item("DATA_TYPE")) = "char" Or LCase(NewFldRow.Item("DATA_TYPE")) = "nchar" Or LCase(NewFldRow.Item("DATA_TYPE")) = "text" Or LCase(NewFldRow.Item("DATA_TYPE")) = "ntext" Then
                                            dxValue = Trim(Fld(i1)).Replace("'", "''")
                                            Sp = "'"
                                        ElseIf LCase(NewFldRow.Item("DATA_TYPE")) = "datetime" Or LCase(NewFldRow.Item("DATA_TYPE")) = "7" Then
                                            If IsDate(Fld(i1)) = True Then
                                                If Year(CDate(Fld(i1))) > 1900 Then
                                                    dxValue = Fld(i1).Replace("'", "''")
                                                    Sp = "'"
                                                Else
                                                    dxValue = "NULL"
                                                    Sp = ""
                                                End If
                                            Else
                                                dxValue = "NULL"
                                                Sp = ""
                                            End If
                                        Else
                                            ' Other types: a blank value becomes NULL, and "true"
                                            ' becomes -1 for type code 11 or 1 otherwise. Anything
                                            ' else goes through Val, so "12.5x" gives 12.5 and
                                            ' "false" gives 0.
                                            If Trim(Fld(i1)) <> "" Then
                                                If LCase(Fld(i1)) = "true" Then
                                                    If LCase(NewFldRow.Item("DATA_TYPE")) = "11" Then
                                                        dxValue = -1
                                                    Else
                                                        dxValue = 1
                                                    End If
                                                Else
                                                    dxValue = Val(Fld(i1))
                                                End If
                                                Sp = ""
                                            Else
                                                dxValue = "NULL"
                                                Sp = ""
                                            End If
                                        End If
                                        If PBSChangeCount > 1 Then strUpdate += ","
                                        strUpdate = strUpdate & TErr & "=" & Sp & dxValue & Sp
                                    End If
                                End If
                            Next
                            ' For example, header "UID~_Name~_Qty" with data line "7~_Bob~_3"
                            ' (Name varchar, Qty int) gives "UPDATE T Set name='Bob',qty=3 where
                            ' uid = 7". Str adds a leading space before positive numbers.
                            strSelect = "UPDATE " & fldVar(i) & " Set " & strUpdate
                            If LCase(fldVar(i)) = "info" Or LCase(fldVar(i)) = "pbsinfo" Or LCase(fldVar(i)) = "businfo" Or LCase(fldVar(i)) = "glinfo" Then
                            Else
                                strSelect = strSelect & " where uid =" & Str(Val(Fld(0)))
                            End If
                        Else
                            'add
                            strUpdate = ""
                            strInsert = ""
                            PBSChangeCount = 0
                            strSelect &= ") Values ("
                            PBSChangeCount = 0
                            ' Same value rules as the update path, but column names build up in
                            ' strUpdate and values in strInsert. UID is never listed, so header
                            ' "UID~_Name" with line "0~_Ann" gives "INSERT INTO T(name) VALUES
                            ' ('Ann')".
                            For i1 = 0 To RecLen - 1
                                TErr = LCase(fld1(i1))
                                If TErr <> "uid" And TErr <> "recordcount" Then
                                    Dim NewFldRow As DataRow = SchemaTable.Rows.Find(TErr)
                                    If NewFldRow Is Nothing Then
                                    Else
                                        PBSChangeCount += 1
                                        If LCase(NewFldRow.Item("DATA_TYPE")) = "varchar" Or LCase(NewFldRow.Item("DATA_TYPE")) = "130" Or LCase(NewFldRow.Item("DATA_TYPE")) = "nvarchar" Or LCase(NewFldRow.Item("DATA_TYPE")) = "char" Or LCase(NewFldRow.Item("DATA_TYPE")) = "nchar" Or LCase(NewFldRow.Item("DATA_TYPE")) = "text" Or LCase(NewFldRow.Item("DATA_TYPE")) = "ntext" Then
                                            dxValue = Trim(Fld(i1)).Replace("'", "''")
                                            Sp = "'"
                                        Else
                                            If LCase(NewFldRow.Item("DATA_TYPE")) = "datetime" Or LCase(NewFldRow.Item("DATA_TYPE")) = "7" Then
                                                If IsDate(Fld(i1)) = True Then
                                                    If Year(CDate(Fld(i1))) > 1900 Then
                                                        dxValue = Fld(i1).Replace("'", "''")
                                                        Sp = "'"
                                                    Else
                                                        dxValue = "NULL"
                                                        Sp = ""
                                                    End If
                                                Else
                                                    dxValue = "NULL"
                                                    Sp = ""
                                                End If
                                            Else
                                                If Trim(Fld(i1)) <> "" Then
                                                    'Sometimes checkboxes are returning string true or false
                                                    If LCase(Fld(i1)) = "true" Then
                                                        If LCase(NewFldRow.Item("DATA_TYPE")) = "11" Then
                                                            dxValue = -1
                                                        Else
                                                            dxValue = 1
                                                        End If
                                                    Else
                                                        dxValue = Val(Fld(i1))
                                                    End If
                                                    Sp = ""
                                                Else
                                                    dxValue = "NULL"
                                                    Sp = ""
                                                End If
                                            End If
                                        End If
                                        If PBSChangeCount > 1 Then
                                            strUpdate &= ","
                                            strInsert &= ","
                                        End If
                                        strUpdate &= TErr
                                        strInsert = strInsert & Sp & dxValue & Sp
                                    End If
                                End If
                            Next
                            strSelect = "INSERT INTO " & fldVar(i) & "(" & strUpdate & ") VALUES (" & strInsert & ")"
                        End If
                    End If
                    ' All statements from all blocks are joined with PBS.cmdSep into one command
                    ' string.
                    If sqlCmd > "" Then sqlCmd &= PBS.cmdSep
                    sqlCmd &= strSelect
                Next iRec
            Next
            ' The counter increment goes last in the same UpdateData call. Its new value is read
            ' back straight afterwards and used as this posting's number in the log.
            Dim cmd1 As String = "Update BusInfo set LastPostingUID=LastPostingUID + 1"
            sqlCmd = sqlCmd & PBS.cmdSep & cmd1
            If sqldb.UpdateData(sqlCmd) = False Then Throw New Exception(sqldb.ErrorMessage)
            'Log Dx into posting Log
            Dim dtGetPostingUID As DataTable = sqldb.getData("Select LastPostingUID from BusInfo", "").Tables(0)
            Dim TerminalUID As Double = CDbl(dtGetPostingUID.Rows(0).Item("LastPostingUID"))
            ' Str(42) is " 42", which RSet right-aligns in an 11-character column. After the
            ' 20-character timestamp and a space, this column starts at character 22 of the log
            ' line when the month abbreviation has three letters.
            Dim StrTerminalUID As String = RSet(Str(TerminalUID), 11)
            Dim StrProgram As String = LSet("DX", 10)
            ' Append creates PBSPost.LOG in the application base directory if it is missing.
            ' ReadWrite sharing lets other readers and writers keep the file open.
            Using sw As New IO.FileStream(AppDomain.CurrentDomain.BaseDirectory & "PBSPost.LOG", IO.FileMode.Append, IO.FileAccess.Write, IO.FileShare.ReadWrite)
                Dim Output As New StreamWriter(sw)
                ' Line breaks are stripped from the raw batch so each posting stays on one log
                ' line.
                Output.WriteLine(Now.ToString("dd/MMM/yyyy hh:mm:ss") & " " & StrTerminalUID & " " & StrProgram & ErrLocation.Replace(vbCr, "").Replace(vbLf, ""))
                Output.Flush()
                Output.Close()
            End Using
            sqldb.close()
            Return Trim("Success")
        Catch ex As Exception
            ' If the failure happened before UpdateData, no statement reached the database. The
            ' caller gets "!" plus the exception message.
            PBS.LogError(Me.GetType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod.Name, ex.Message)
            Try
                If sqldb.isOpen = True Then sqldb.close()
            Catch ex2 As Exception
            End Try
            Return "!" & ex.Message
        End Try
    End Function
    ''' <summary>
    ''' Serialises a query result into rows joined by "~|", with fields joined by "~_". Row 0 holds
    ''' the total row count followed by the column names, and data row n starts with n. Every row
    ''' has one extra last field: "PicYN" in the header, and "Y" or "N" per row when the first
    ''' column is part or custcode, otherwise empty. For example, columns Part and Desc with one row
    ''' (A1, Bolt) and pics\A1.jpg present give "1~_Part~_Desc~_PicYN~|1~_A1~_Bolt~_Y".
    ''' </summary>
    Friend Function GetSQLPDX(ByVal strSql As String, ByVal DBLocation As String) As String
        Dim MonitorSW As New Stopwatch
        Dim TimingSW As New Stopwatch
        MonitorSW.Start()
        TimingSW.Start()
        Dim CustPic As Boolean
        Dim PartPic As Boolean
        strSql = strSql.Replace("^", "&")
        strSql = strSql.Replace("`", "<")
        Dim strDX As String
        Dim dtSet As New DataSet
        Dim dtTable As New DataTable
        Try
            sqldb.open(DBLocation, "")
            dtSet = sqldb.getData(strSql, "")
            ' sqldb.getData reports failure by putting "!" and the message in DataSetName instead
            ' of throwing.
            If Mid(dtSet.DataSetName, 1, 1) = "!" Then
                Throw New Exception(dtSet.DataSetName)
            End If
            dtTable = dtSet.Tables(0)
            ' strPDX has one slot for the header plus one per row. strFld has ColCount+2 slots:
            ' the row number, the columns and the picture flag.
            Dim strPDX(dtTable.Rows.Count) As String
            Dim strFld(1 + dtTable.Columns.Count) As String
            Dim row As Integer = 0
            Dim fld As Integer = 0
            Dim RecCount As Integer = dtTable.Rows.Count
            Dim ColCount As Integer = dtTable.Columns.Count
            strFld(0) = dtTable.Rows.Count
            For fld = 0 To ColCount - 1
                strFld(fld + 1) = dtTable.Columns(fld).ColumnName
            Next
            If LCase(strFld(1)) = "part" Then
                strFld(ColCount + 1) = "PicYN"
                PartPic = True
            End If
            If LCase(strFld(1)) = "custcode" Then
                strFld(ColCount + 1) = "PicYN"
                CustPic = True
            End If
            strPDX(row) = String.Join("~_", strFld)
            For row = 0 To RecCount - 1
                strFld(0) = Trim(Str(row + 1))
                For fld = 0 To ColCount - 1
                    ' "~" inside values is changed to "-" so no value can form a "~_" or "~|"
                    ' separator.
                    strFld(fld + 1) = (dtTable.Rows(row)(fld) & "").Replace("~", "-")
                Next
                If PartPic Then
                    ' Picture files are looked up under the base directory's pics folder, named by
                    ' the trimmed part code plus ".jpg"; custcode uses the same rule at the next
                    ' check.
                    If System.IO.File.Exists(AppDomain.CurrentDomain.BaseDirectory & "\pics\" & Trim(dtTable.Rows(row)("Part")) & ".jpg") Then
                        strFld(ColCount + 1) = "Y"
                    Else
                        strFld(ColCount + 1) = "N"
                    End If
                End If
                If CustPic Then
                    If System.IO.File.Exists(AppDomain.CurrentDomain.BaseDirectory & "\pics\" & Trim(dtTable.Rows(row)("CustCode")) & ".jpg") Then
                        strFld(ColCount + 1) = "Y"
                    Else
                        strFld(ColCount + 1) = "N"
                    End If
                End If
                strPDX(row + 1) = String.Join("~_", strFld)
            Next
            CustPic = False
            PartPic = False
            TimingSW.Stop()
            strDX = String.Join("~|", strPDX)
            sqldb.close()
        Catch ex As Exception
            If sqldb.isOpen Then sqldb.close()
            PBS.LogError(Me.GetType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod.Name, ex.Message)
            dtSet.DataSetName = "!" & ex.Message
            strDX = "!" & ex.Message
        End Try
        Return strDX
    End Function
    ''' <summary>
    ''' Returns the Pbstrans header result and the Stktrans line result joined with "~~". When
    ''' PBSInfo has PackConversion set and the ID starts with "SO" (any case), line prices and
    ''' quantities are restated per pack. With PkSize 6, Price 2 and Ord 12, the line becomes Price
    ''' 12, Ord 2 and Nett 24. Lines with PkSize 1 or less are left unchanged.
    ''' </summary>
    Friend Function GetIDX(ByVal ID As String, ByVal DBLocation As String, ByVal db As String) As String
        Try
            ' A Nothing ID becomes empty text, and single quotes are doubled for the SQL literal.
            Dim SafeID As String = If(ID, "").Replace("'", "''")
            Dim dtCheckPackConversion As DataTable = GetPBSData("Select PackConversion,ROUnitQty from PBSInfo", "PBSInfo", DBLocation, "", 0, False, "", "", False, "").Tables(0)
            Dim Str5 As String = "Select UID,ID,PackSlip,InvNo,OrderNo,DueDate,Reference,Salesman,"
            Str5 &= "CustCode,BillTo,Name,Address1,Address2,Address3,DelNme,DelAd1,DelAd2,DelAd3,"
            Str5 &= "Courier,ConNote,Cartons,Weight,Message,Area,Freight,SubTotal,GST,Total,Status "
            Str5 &= "from Pbstrans  where ID = '" & SafeID & "'"
            Dim strDX As String
            Dim strPH As String = GetPDX(Str5, DBLocation, db)
            Dim strResult As String
            ' Uses the first PBSInfo row; if there is no row, the exception is caught and "!" plus
            ' the message is returned.
            If dtCheckPackConversion.Rows(0).Item("PackConversion") = True And UCase(Mid(ID, 1, 2)) = "SO" Then
                If dtCheckPackConversion.Rows(0).Item("ROUnitQty") = False Then
                    ' ROUnitQty chooses whether pack size comes from Product.PackSize or
                    ' Product.UnitQty; either way it is aliased PKSize.
                    Str5 = "Select Stktrans.Part,AltPart,SuppPart, [Desc],Stktrans.InStkQty, Ord,Supp,RefPrice,Disc,Price,Nett,Stktrans.UID,Stktrans.Status,Cost,Stktrans.TaxCode, Product.PackSize as PKSize "
                Else
                    Str5 = "Select Stktrans.Part,AltPart,SuppPart, [Desc],Stktrans.InStkQty, Ord,Supp,RefPrice,Disc,Price,Nett,Stktrans.UID,Stktrans.Status,Cost,Stktrans.TaxCode, Product.UnitQty as PKSize "
                End If
                Str5 &= "from PBO.Stktrans Left Join PBS.Product on Product.Part = Stktrans.Part "
                Str5 &= "where Stktrans.ID = '" & SafeID & "' Order By Stktrans.Lne"
                Dim dtStktrans As DataTable = GetPBSData(Str5, "Stktrans", DBLocation, "", 0, False, "", "", False, "").Tables(0)
                Dim X As Integer = 0
                For X = 0 To dtStktrans.Rows.Count - 1
                    If Val(dtStktrans.Rows(X).Item("PkSize") & "") > 1 Then
                        dtStktrans.Rows(X).Item("Price") = Val(dtStktrans.Rows(X).Item("Price") & "") * Val(dtStktrans.Rows(X).Item("PkSize") & "")
                        dtStktrans.Rows(X).Item("Ord") = Val(dtStktrans.Rows(X).Item("Ord") & "") / Val(dtStktrans.Rows(X).Item("PkSize") & "")
                        ' Runs after Ord and Price have been rewritten, so Nett is computed from
                        ' the per-pack values.
                        dtStktrans.Rows(X).Item("Nett") = Val(dtStktrans.Rows(X).Item("Ord") & "") * Val(dtStktrans.Rows(X).Item("Price") & "")
                    End If
                Next
                strDX = CreateDXFromDataTable(dtStktrans, 0)
            Else
                Str5 = "Select  Part,AltPart,SuppPart, [Desc],InStkQty, Ord,Supp,RefPrice,Disc,Price,Nett,UID,Status,Cost,TaxCode "
                Str5 &= "from Stktrans  where ID = '" & SafeID & "' Order By Stktrans.Lne"
                strDX = GetPDX(Str5, DBLocation, db)
            End If
            strResult = strPH & "~~" & strDX
            Return strResult
        Catch ex As Exception
            PBS.LogError(Me.GetType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod.Name, ex.Message)
            PBS.LogError("Function:GetIDX ID=" & ID, ex.Message)
            Dim errMsg As String = "!" & ex.Message
            Return errMsg
        End Try
    End Function
End Class
