' Reads supplier records from a SQL database and packs them, with purchase history, alternate
' products, a contacts count and a file listing, into one string whose sections are joined by
' "~~". GetSupplierDataSQLDX can first apply a pending update through UpdatePBSDataSQLDX, then
' runs its queries over the shared sqldb connection, closing it before the file listing and again
' in its error path. GetPBSDataSQLDX decodes a batch of encoded statements, runs each in order and
' joins their results the same way; GetPDX and UpdateProductPDX are thin wrappers. Failures come
' back as a string starting with "!" rather than as exceptions.
Imports System.Data.SqlClient
Imports System.Reflection


Partial Public Class WelriNia

#Region "Data Exchange"


    ''' <summary>
    ''' navigate picks the query: 0 reads the one supplier with code suppcode, 1 the first
    ''' bufferRecords codes ascending, 2 the page before suppcode descending, 3 the page after
    ''' suppcode ascending, and 4 the last page descending. Any other value leaves sql empty.
    ''' </summary>
    Friend Function GetSupplierDataSQLDX(ByVal suppliercontrolfields As String, ByVal suppcode As String, ByVal navigate As Integer, ByVal bufferRecords As Integer, ByVal DBLocation As String, ByVal db As String, dxUpdate As String, dxTable As String) As String
        Dim sw As Stopwatch = New Stopwatch()
        sw.Start()
        ' The update runs before any read so the returned data already reflects it; any result
        ' other than "Success" is handed straight back and nothing is read.
        If dxUpdate > "" Then
            Dim res As String = UpdatePBSDataSQLDX(dxUpdate, dxTable, DBLocation)
            If res <> "Success" Then Return res
        End If
        Dim pbsdate As Date
        Dim sql As String = ""
        Dim ret As String = ""
        Dim suppFirst As String = ""
        Dim suppLast As String = ""
        Dim fl As String = ""
        Dim StrGrph As String = ""
        Dim strContacts As String = ""
        Dim strAlt As String = ""
        Dim contactsCount As String = ":"
        Dim tSuppFields As String = ""
        Dim grfFields As String
        Dim alsFields As String
        Dim specFile As String = ""
        ' The placeholder token is swapped for the full column list only when present; otherwise
        ' the caller's list is used as given, and it must still include suppcode and specfile
        ' because both are read by name below when rows come back.
        If InStr(suppliercontrolfields, "[suppliercontrolfields]") > 0 Then
            tSuppFields = "uid, suppcode, billto, name, address1, address2, address3, pcode, contact1, email, editp, contact2, fax, mobile, phone, import, kitmfg, bkord, active, emailsupplierorderyn, nogl, markupyn, taxinc, gsteligible"
            tSuppFields = tSuppFields & ",status,method, averaging, currency, maxsea, minsea, maxstk, minstk, payee, delpcode, delad3, delad2, delad1, purvally, purvalytd, purvalmtd, paidly, paidytd, paidmtd, future, total, ninetydays, sixtydays, thirtydays, [current]"
            tSuppFields = tSuppFields & ", acnno, abn, cycle, acctno, glcode, rptcode, lastchqno, lastpaid, days, discount, bsbno, bank, account, lastpddate, notes, terms,specfile"
            suppliercontrolfields = suppliercontrolfields.Replace("[suppliercontrolfields]", " " & tSuppFields & " ")
        End If

        Dim tbl, dt, dt1, dt2 As DataTable
        Dim dirst As String
        tbl = New DataTable
        dt = New DataTable
        dt1 = New DataTable
        dt2 = New DataTable

        Try
            sqldb.open(DBLocation, "")
            ' PbsDate from the first Info row sets the history cut-off year below; an empty Info
            ' table raises here and the call returns a "!" message.
            tbl = sqldb.getData("Select PbsDate,CsgnWH,CsgnYN,BOSystem from Info", "").Tables(0)
            pbsdate = tbl.Rows(0)("PbsDate")

            suppcode = Replace(suppcode, "'", "''")
            If navigate = 0 Then sql = "select " & suppliercontrolfields & " from Supplier where suppcode= '" & suppcode & "'"
            If navigate = 1 Then sql = "select top " & Str(bufferRecords) & " " & suppliercontrolfields & " from Supplier where suppcode> '.' order by suppcode ASC"
            If navigate = 2 Then sql = "select top " & Str(bufferRecords) & " " & suppliercontrolfields & " from Supplier where suppcode  < '" & suppcode & "'  order by suppcode DESC"
            If navigate = 3 Then sql = "select top " & Str(bufferRecords) & " " & suppliercontrolfields & " from Supplier where suppcode > '" & suppcode & "' order by suppcode ASC"
            If navigate = 4 Then sql = "select top " & Str(bufferRecords) & " " & suppliercontrolfields & " from Supplier order by suppcode DESC"


            dt = sqldb.getData(sql, "").Tables(0)

            fl = CreateDXFromDataTable(dt, 0)

            suppFirst = "" : suppLast = "" : specFile = ""

            ' In the descending modes 2 and 4 the first row holds the highest code, so suppFirst
            ' is greater than suppLast, and the range queries below swap the bounds for that case.
            ' specFile comes from the first row only.
            If dt.Rows.Count > 0 Then
                suppFirst = dt.Rows(0)("suppcode")
                suppLast = dt.Rows(dt.Rows.Count - 1)("suppcode")
                specFile = Trim(dt.Rows(0)("Specfile") & "")
            End If

            ' With no supplier rows the history, alternates and contacts sections stay empty, and
            ' the contacts section keeps its initial ":".
            If suppFirst > "" Then
                grfFields = "suppcode, year, month, purchval, purchfob, paidval, balance "
                ' One code uses equality, an ascending page runs from suppFirst to suppLast, and a
                ' descending page swaps them: a page from XYZ down to ABC gives suppFirst XYZ and
                ' suppLast ABC, so the query covers ABC to XYZ inclusive.
                If UCase(suppLast) = UCase(suppFirst) Then sql = "Select " & grfFields & " from SuppGrph where suppcode = '" & Replace(suppFirst, "'", "''") & "'" Else If UCase(suppLast) >= UCase(suppFirst) Then sql = "Select " & grfFields & " from SuppGrph where suppcode >= '" & Replace(suppFirst, "'", "''") & "' and suppcode <= '" & Replace(suppLast, "'", "''") & "'" Else sql = "Select " & grfFields & " from SuppGrph where suppcode >= '" & Replace(suppLast, "'", "''") & "' and suppcode <= '" & Replace(suppFirst, "'", "''") & "'"
                ' If the PbsDate year is Y, only rows with Year >= Y-2 are kept, so three calendar
                ' years.
                sql = sql & " and Year >= " + Trim(CStr(Year(pbsdate) - 2))
                sql = sql & " Order By suppcode,Year DESC,Month DESC"
                dt1 = sqldb.getData(sql, "").Tables(0)
                StrGrph = CreateDXFromDataTable(dt1, 0)

                ' A single code falls into the first branch because equal strings satisfy >=,
                ' giving a range of just that code. The count comes back as a one-row DX table,
                ' not a bare number.
                If UCase(suppLast) >= UCase(suppFirst) Then sql = "Select count(*) as contactsCount from Contacts where SuppCode >= '" & Replace(suppFirst, "'", "''") & "' and SuppCode <= '" & Replace(suppLast, "'", "''") & "'" Else sql = "Select count(*) as contactsCount from Contacts where SuppCode >= '" & Replace(suppLast, "'", "''") & "' and SuppCode <= '" & Replace(suppFirst, "'", "''") & "'"
                Dim dt3 As DataTable = sqldb.getData(sql, "").Tables(0)
                contactsCount = CreateDXFromDataTable(dt3, 0)

                ' The "top 20" leads the field list, so the query becomes SELECT TOP 20 and caps
                ' alternates at 20 across the whole page of suppliers, chosen in SuppProd order.
                alsFields = "top 20 uid, suppprod, suppcode, supppart, active, suppbcode, suppfob, suppcost, refprice, suppdate,suppinv,suppfutcost,suppfutdate,suppchoice"
                If UCase(suppLast) = UCase(suppFirst) Then sql = "Select " & alsFields & " from ProdAlt where SuppCode = '" & Replace(suppFirst, "'", "''") & "'" Else If UCase(suppLast) >= UCase(suppFirst) Then sql = "Select " & alsFields & " from ProdAlt where SuppCode >= '" & Replace(suppFirst, "'", "''") & "' and SuppCode <= '" & Replace(suppLast, "'", "''") & "'" Else sql = "Select " & alsFields & " from ProdAlt where SuppCode >= '" & Replace(suppLast, "'", "''") & "' and SuppCode <= '" & Replace(suppFirst, "'", "''") & "'"
                sql = sql & " Order By SuppProd"
                dt2 = sqldb.getData(sql, "").Tables(0)
                strAlt = CreateDXFromDataTable(dt2, 0)
            End If

            sqldb.close()

            ' get files for suppcode and any specfile in the supplier record
            Dim root, suppCodes As String
            ' The listing covers the first supplier's code plus, when set, its spec file name,
            ' comma separated; with no rows both are empty.
            suppCodes = suppFirst
            If specFile > "" Then suppCodes = suppFirst & "," & specFile
            root = Me.GetFileListDX(AppDomain.CurrentDomain.BaseDirectory & "\Supplier", suppCodes, True, False)

            ' Section order is fixed: supplier rows, history, alternates, files, contacts count;
            ' callers split on "~~" and rely on that order.
            dirst = fl & "~~" & StrGrph & "~~" & strAlt & "~~" & root & "~~" & contactsCount

            Return dirst
        Catch ex As Exception
            ' Closing here too stops a failed query from leaving the shared connection open.
            sqldb.close()
            PBS.LogError(Me.GetType.Name & " : " & MethodInfo.GetCurrentMethod.Name, ex.Message)
            Dim str As String = "!" & ex.Message
            Return str
        End Try

    End Function


    ''' <summary>
    ''' Returns the DX result of each statement joined by "~~" in input order, so output sections
    ''' match input statements one to one; any failing statement fails the whole batch.
    ''' </summary>
    Friend Function GetPBSDataSQLDX(ByVal sqlCmd As String, ByVal DBLocation As String, ByVal db As String, Optional ByVal maxRecords As Integer = 0, Optional ByVal TypedData As Boolean = False) As String
        ' sqlCmd: string value with following characters. Following substitutions are then reverse applied
        ' ~~ (sql statements) split into command element
        ' ` for < 
        ' ^ for &
        '~ for =

        Dim rec As Integer = 0
        Dim sql As String = ""
        Dim rc As String = ""
        Dim strDX As String
        Dim dt As DataTable
        Dim dc As DataSet
        Dim row1 As String = ""
        Dim spl(-1) As String
        Dim regdelim As String = Chr(149)
        Dim regSecondRowsDelim As String = Chr(151)
        Dim regSubSecondRowsDelim As String = Chr(155)
        ' The two-character sequences must be replaced before each statement's single "~" becomes
        ' "=", or "~~" would turn into "==" and the split would find nothing. "~_" and "~|" become
        ' Chr(151) and Chr(155) and stay in the statement text.
        sqlCmd = sqlCmd.Replace("~~", regdelim)
        sqlCmd = sqlCmd.Replace("~_", regSecondRowsDelim)
        sqlCmd = sqlCmd.Replace("~|", regSubSecondRowsDelim)

        spl = sqlCmd.Split(New [Char]() {Chr(149)})


        Dim sw As Stopwatch = New Stopwatch()
        ' recordCount
        Dim cmd As String = ""
        Dim ix, ixe, top As Integer

        Try
            Dim comps As String = ""
            sw.Start()
            If sqldb.open(DBLocation, db) = False Then Throw New Exception(sqldb.ErrorMessage)

            For rec = 0 To spl.Length - 1
                Dim sw1 As Stopwatch = New Stopwatch()
                comps = ""
                sw1.Start()
                Dim cmdstr As String = spl(rec)

                cmdstr = cmdstr.Replace("^", "&").Replace("`", "<").Replace("~", "=")
                ' When a row limit is in play, through maxRecords or a TOP clause, a count of all
                ' matching rows is fetched first and held in top.
                If maxRecords > 0 Or InStr(LCase(cmdstr), " top ") > 0 Then

                    ' comps is built only for a plain column list: a comma, no dot, and no sum,
                    ' count or " as ".
                    If InStr(cmdstr, ",") > 0 And InStr(cmdstr, ".") = 0 And InStr(LCase(cmdstr), "sum") = 0 And InStr(LCase(cmdstr), "count") = 0 And InStr(LCase(cmdstr), " as ") = 0 Then
                        ix = InStr(LCase(cmdstr), " from ") - 1
                        Dim str = Mid(cmdstr, 1, ix)
                        Dim ss() = str.Split(",")
                        Dim rstr As String = ss(0)
                        Dim stp As Integer = 0
                        ' stp ends on the last space of the first item, so a prefix such as
                        ' "select top 10 " is cut off, leaving the first column name.
                        For i = 1 To Len(rstr)
                            If Mid(rstr, i, 1) = " " Then stp = i
                        Next
                        ss(0) = Mid(rstr, stp, Len(rstr) - stp + 1)
                        Dim bstr As String = Trim(ss(ss.Length - 1))
                        Dim ctcount As Integer = 0
                        For i = 1 To Len(bstr)
                            If Mid(bstr, i, 1) = " " Then ctcount = i : Exit For
                        Next
                        ss(ss.Length - 1) = Mid(bstr, 1, ctcount)
                        comps = String.Join(",", ss)
                        comps = comps.Replace(" ", "")
                    End If

                    ' The count reuses the text from " from " up to "order by", or failing that
                    ' "pivot". For example "select top 5 a from T where x=1 order by a" gives
                    ' "Select Count (*)  from T where x=1".
                    ix = InStr(LCase$(cmdstr), " from ")
                    ixe = InStr(LCase$(cmdstr), "order by")
                    If ixe = 0 Then ixe = InStr(LCase$(cmdstr), "pivot")
                    If ixe > 0 Then
                        sql = "Select Count (*) " & Mid(cmdstr, ix, ixe - ix - 1)
                    Else
                        sql = "Select Count (*) " & Mid(cmdstr, ix, Len(cmdstr) - ix + 1)
                    End If
                    dc = sqldb.getData(sql, "")
                    ' getData reports failure by a DataSetName starting with "!", which is raised
                    ' here.
                    If Mid(dc.DataSetName, 1, 1) = "!" Then Throw New Exception(dc.DataSetName)
                    dt = dc.Tables(0)
                    row1 = CreateDXFromDataTable(dt, 0)
                    If dt.Rows.Count > 0 Then top = dt.Rows(0)(0) Else top = 0
                End If

                dc = sqldb.getData(cmdstr, "")
                If Mid(dc.DataSetName, 1, 1) = "!" Then Throw New Exception(dc.DataSetName)
                dt = dc.Tables(0)
                ' top keeps the total count when one was fetched; otherwise it falls back to the
                ' rows returned.
                If top = 0 Then top = dt.Rows.Count
                strDX = CreateDXFromDataTable(dt, 0)
                If rec = 0 Then
                    rc = rc & strDX
                Else
                    rc = rc & "~~" & strDX
                End If
                sw1.Stop()

                Dim n As Integer
                n = 1

            Next
            sqldb.close()


            sw.Stop()
            Return rc
        Catch ex As Exception
            sqldb.close()
            Dim str As String = "!" & ex.Message
            PBS.LogError(Me.GetType.Name & " : " & MethodInfo.GetCurrentMethod.Name, ex.Message & " " & sqlCmd)
            Return str
        End Try

    End Function

    ''' <summary>
    ''' Runs with maxRecords 0 and TypedData False, so a count query is added only for statements
    ''' containing " top ".
    ''' </summary>
    Friend Function GetPDX(ByVal strSQL As String, ByVal DBLocation As String, ByVal db As String) As String
        Dim dx As String = GetPBSDataSQLDX(strSQL, DBLocation, db, 0, False)
        Return dx
    End Function

    ''' <summary>
    ''' The update result passes straight through; only an exception is turned into a "!" message
    ''' here.
    ''' </summary>
    Private Function UpdateProductPDX(ByVal dx As String, dxTable As String, ByVal dbLocation As String, ByVal db As String) As String
        Dim str As String
        Try
            Dim suc As String = ""
            suc = Me.UpdatePBSDataSQLDX(dx, dxTable, dbLocation)
            str = suc
            Return str
        Catch ex As Exception
            PBS.LogError(Me.GetType.Name & " : " & MethodInfo.GetCurrentMethod.Name, ex.Message)
            str = "!" & ex.Message
            Return str
        End Try
    End Function

#End Region

End Class
