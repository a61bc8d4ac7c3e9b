' Serves one page of supplier records together with their recent history, product-alternate rows,
' attached files and a contacts count, joined into one "~~"-separated string. GetSupplierDataDX
' first checks the lock status and, if asked, applies a pending update through UpdatePDX. It then
' opens the database read-only and selects suppliers by navigation mode. The first and last
' supplier codes of that page bound the follow-up queries on SuppGrph, Contacts and ProdAlt.
' Failures come back as strings starting with "!", which is also the signal GetPDX uses to retry
' once after Delay.
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System
Imports System.Web
Imports System.Data.Odbc
Imports System.Data.DataRow
Imports System.IO
Imports System.Reflection
Imports System.Array
Imports System.Net.Mail
Imports System.Math
Imports Microsoft.VisualBasic
Imports Microsoft.Office.Interop
Imports System.Web.Script.Serialization
Imports Microsoft.Win32
Imports GemBox.Spreadsheet

Imports System.IO.Compression
Partial Public Class JalneRio
    Inherits System.Web.Services.WebService

    ''' <summary>
    ''' navigate picks the page: 0 is the exact suppcode, 1 the first bufferRecords suppliers, 2 the
    ''' page before suppcode, 3 the page after it, and 4 the last page. Any other value leaves
    ''' strSQL empty.
    ''' </summary>
    Friend Function GetSupplierDataDX(ByVal suppliercontrolfields As String, ByVal suppcode As String, ByVal navigate As Integer, ByVal bufferRecords As Integer, ByVal DBLocation As String, ByVal db As String, ByVal dxUpdate As String, ByVal dxTable As String) As String
        Dim Csgn As String
        Dim Preorder As Boolean
        Dim strReturn As String
        Dim strSQL As String
        Dim PBSDate As Date
        Dim prodAltFields As String
        Dim rstProdAlt As Access.Dao.Recordset
        Dim rstSuppGrph As Access.Dao.Recordset
        Dim FileListDx As String
        Dim strFields As String
        Dim rstSupplier As Access.Dao.Recordset
        Dim ParentFiles As String

        Dim stat As String
        stat = getLockStatus(DBLocation, "READ", "")

        ' A leading "!" marks an error string; returning it unchanged means the database is never
        ' opened.
        If Mid(stat, 1, 1) = "!" Then
            strReturn = stat
            GoTo Escape
        End If

        Dim w As New Stopwatch
        w.Start()

        ' A non-empty dxUpdate is written before the read, so the returned page already reflects
        ' it. Any result other than "Success" stops the read and is returned as it is.
        If dxUpdate > "" Then
            Dim updateResult As String
            updateResult = UpdatePDX(dxUpdate, dxTable, DBLocation, db)
            If updateResult <> "Success" Then
                strReturn = updateResult
                GoTo Escape
            End If
        End If

        Csgn = ""
        Dim strJson As String = ""
        Dim defaultFields As String = ""
        Dim SuppCodeTo As String = ""
        Dim SuppCodeFrom As String = ""
        strSQL = ""
        Dim strData As String = ""
        Dim strSuppGrph As String = ""
        Dim strContactsCount As String = ""
        Dim strProdAlt As String = ""

        ' The [suppliercontrolfields] token expands to the default column list. That list includes
        ' suppcode and specfile, which the code below reads by name, so a custom list without them
        ' ends in the catch.
        If (InStr(suppliercontrolfields, "[suppliercontrolfields]") > 0) Then
            defaultFields = "uid, suppcode, billto, name, address1, address2, address3, pcode, contact1, email, editp, contact2, fax, mobile, phone, import, kitmfg, bkord, active, emailsupplierorderyn, nogl, markupyn, taxinc, gsteligible"
            defaultFields = defaultFields & ",status,method, averaging, currency, maxsea, minsea, maxstk, minstk, payee, delpcode, delad3, delad2, delad1, purvally, purvalytd, purvalmtd, paidly, paidytd, paidmtd, future, total, ninetydays, sixtydays, thirtydays, current"
            defaultFields = defaultFields & ", acnno, abn, cycle, acctno, glcode, rptcode, lastchqno, lastpaid, days, discount, bsbno, bank, account, lastpddate, notes, terms,specfile"
            defaultFields = defaultFields & ",lastpdamt, accountsemail, salesemail, printsupplierorderyn, weburl, hidden"
            suppliercontrolfields = suppliercontrolfields.Replace("[suppliercontrolfields]", " " & defaultFields & " ")
        End If

        Dim PbsDb As Access.Dao.Database = Nothing
        Try
            ' Create database connection 

            If DBLocation = "." Then DBLocation = System.AppDomain.CurrentDomain.BaseDirectory
            ' Location rules, traced: "." becomes the application folder, and "./dbs/main" becomes
            ' the application folder plus "dbs\main". A bare name with no backslash has its dots
            ' turned into backslashes, so "data.sub" becomes "data\sub" and "data" becomes
            ' "\data". An empty value becomes c:\pbsvb. Finally a trailing backslash is ensured so
            ' that db can be appended.
            If Left(DBLocation, 2) = "./" Then
                DBLocation = System.AppDomain.CurrentDomain.BaseDirectory & Mid(DBLocation, 3, Len(DBLocation) - 2)
                DBLocation = DBLocation.Replace("/", "\")
            End If
            If DBLocation > "" And InStr(DBLocation, "\") = 0 Then
                If InStr(DBLocation, ".") = 0 Then DBLocation = "\" & DBLocation
                DBLocation = DBLocation.Replace(".", "\")
            End If
            If DBLocation = "" Then
                DBLocation = "c:\pbsvb"
            End If
            If Right(DBLocation, 1) <> "\" Then
                DBLocation = DBLocation & "\"
            End If
            ' Opened non-exclusive and read-only, because after the optional update above this
            ' method only reads.
            PbsDb = DBEngine.OpenDatabase(DBLocation & db, False, True, ";pwd=" & dbPwd)

            ' Get Date from Info table in Database...
            Dim rstPbsInfo As Access.Dao.Recordset
            rstPbsInfo = PbsDb.OpenRecordset("Info")
            ' The date stored in the Info table, not the server clock, sets the first year of the
            ' SuppGrph query below.
            PBSDate = CDate(rstPbsInfo.Fields("PbsDate").Value)
            Preorder = CBool(rstPbsInfo.Fields("CsgnYN").Value)
            Csgn = Trim(rstPbsInfo.Fields("CsgnWH").Value & "")
            rstPbsInfo.Close()  'Close Recordset

            ' Undoes the transport substitutions (^ for &, ` for <) and doubles single quotes so
            ' the code stays a single SQL string literal.
            suppcode = suppcode.Replace("^", "&").Replace("`", "<").Replace("'", "''")

            If navigate = 0 Then strSQL = "select " & suppliercontrolfields & " from supplier where suppcode= '" & suppcode & "'"
            ' Mode 1 uses suppcode > '.' as its lower bound, so it starts from the lowest codes.
            If navigate = 1 Then strSQL = "select top " & Str(bufferRecords) & " " & suppliercontrolfields & " from supplier where suppcode> '.' order by suppcode ASC"
            If navigate = 2 Then strSQL = "select top " & Str(bufferRecords) & " " & suppliercontrolfields & " from supplier where suppcode  < '" & suppcode & "'  order by suppcode DESC"
            If navigate = 3 Then strSQL = "select top " & Str(bufferRecords) & " " & suppliercontrolfields & " from supplier where suppcode > '" & suppcode & "' order by suppcode ASC"
            If navigate = 4 Then strSQL = "select top " & Str(bufferRecords) & " " & suppliercontrolfields & " from supplier order by suppcode DESC"

            rstSupplier = PbsDb.OpenRecordset(strSQL)

            Dim PbsFile As String = ""
            'Take file from first supplier record
            If rstSupplier.RecordCount > 0 Then
                rstSupplier.MoveFirst()
                PbsFile = Trim(rstSupplier.Fields("Specfile").Value & "")
            End If

            ' The page's first record goes to SuppCodeTo and its last to SuppCodeFrom. In
            ' ascending modes From is the higher code; in descending modes it is the lower one.
            If rstSupplier.RecordCount > 0 Then
                rstSupplier.MoveLast()
                SuppCodeFrom = Trim(rstSupplier.Fields("SuppCode").Value & "")
                rstSupplier.MoveFirst()
                SuppCodeTo = Trim(rstSupplier.Fields("SuppCode").Value & "")
            End If

            strData = CreateTypedDXFromRecordset(rstSupplier, 0, "", 0, "")

            rstSupplier.Close()

            ' An empty page leaves SuppCodeTo empty, so the related tables are skipped and their
            ' segments stay empty strings.
            If SuppCodeTo > "" Then
                Dim sqlCodeFrom As String = SuppCodeFrom.Replace("'", "''")
                Dim sqlCodeTo As String = SuppCodeTo.Replace("'", "''")
                strFields = "suppcode, year, month, purchval, purchfob, paidval, balance "
                ' The branches order the two codes so the range always runs low to high, compared
                ' in upper case. Example: an ascending page A10, A20, A30 gives To=A10 and
                ' From=A30, so the filter is SuppCode >= 'A10' and <= 'A30'. The same page read
                ' descending reaches the same range through the else branch.
                If UCase(SuppCodeFrom) = UCase(SuppCodeTo) Then
                    strSQL = "Select " & strFields & " from SuppGrph where SuppCode = '" & sqlCodeTo & "'"
                ElseIf UCase(SuppCodeFrom) >= UCase(SuppCodeTo) Then
                    strSQL = "Select " & strFields & " from SuppGrph where SuppCode >= '" & sqlCodeTo & "' and SuppCode <= '" & sqlCodeFrom & "'"
                Else
                    strSQL = "Select " & strFields & " from SuppGrph where SuppCode >= '" & sqlCodeFrom & "' and SuppCode <= '" & sqlCodeTo & "'"
                End If
                ' Trim turns the number into text without the leading space that Str would add.
                ' The filter keeps the Info date's year and the two years before it, newest first
                ' within each supplier.
                strSQL += " and Year >= " & Trim(Year(PBSDate) - 2)
                strSQL += " Order By SuppCode,Year DESC,Month DESC"
                rstSuppGrph = PbsDb.OpenRecordset(strSQL)
                strSuppGrph = CreateTypedDXFromRecordset(rstSuppGrph, 0, "", 0, "")
                rstSuppGrph.Close()

                ' The inline If puts the lower code in the lower bound, so a single row counts
                ' every contact in the page's code range.
                strSQL = "Select count(*) as contactsCount from Contacts where SuppCode >= '" & If(UCase(SuppCodeFrom) > UCase(SuppCodeTo), sqlCodeTo, sqlCodeFrom) & "' and SuppCode <= '" & If(UCase(SuppCodeFrom) > UCase(SuppCodeTo), sqlCodeFrom, sqlCodeTo) & "'"
                rstSuppGrph = PbsDb.OpenRecordset(strSQL)
                strContactsCount = CreateTypedDXFromRecordset(rstSuppGrph, 0, "", 0, "")
                rstSuppGrph.Close()

                ' At most 20 ProdAlt rows are returned across all suppliers in the range, not 20
                ' per supplier.
                prodAltFields = "top 20 uid, suppprod, suppcode, supppart, active, suppbcode, suppfob, suppcost, refprice, suppdate,suppinv,suppfutcost,suppfutdate,suppchoice"
                If UCase(SuppCodeFrom) = UCase(SuppCodeTo) Then
                    strSQL = "Select " & prodAltFields & " from ProdAlt where SuppCode = '" & sqlCodeTo & "'"
                ElseIf UCase(SuppCodeFrom) >= UCase(SuppCodeTo) Then
                    strSQL = "Select " & prodAltFields & " from ProdAlt where SuppCode >= '" & sqlCodeTo & "' and SuppCode <= '" & sqlCodeFrom & "'"
                Else
                    strSQL = "Select " & prodAltFields & " from ProdAlt where SuppCode >= '" & sqlCodeFrom & "' and SuppCode <= '" & sqlCodeTo & "'"
                End If
                strSQL += " Order By SuppProd"
                rstProdAlt = PbsDb.OpenRecordset(strSQL)
                strProdAlt = CreateTypedDXFromRecordset(rstProdAlt, 0, "", 0, "")
                rstProdAlt.Close()
            End If

            w.Stop()

            w.Stop()
            PbsDb.Close()

            ' Files are listed for the page's first supplier and, when it is set, its spec file,
            ' taken from the Supplier folder under the application directory.
            ParentFiles = SuppCodeTo
            If PbsFile > "" Then ParentFiles = SuppCodeTo & "," & PbsFile
            FileListDx = GetFileListDX(System.AppDomain.CurrentDomain.BaseDirectory & "\Supplier", ParentFiles, True, False)

            ' Segment order is fixed: suppliers, history, ProdAlt rows, file list, contacts count.
            ' A consumer that splits on "~~" depends on this order.
            strJson = strData & "~~" & strSuppGrph & "~~" & strProdAlt & "~~" & FileListDx & "~~" & strContactsCount
            strReturn = strJson
        Catch ex As Exception
            PBS.LogError(Me.GetType().Name & " : " & System.Reflection.MethodBase.GetCurrentMethod.Name, ex.Message)
            Dim errMsg As String = "!" & ex.Message
            strReturn = errMsg
            ' closeDB swallows any error, including the case where the database never opened and
            ' PbsDb is still Nothing.
            closeDB(PbsDb)
        End Try
Escape:
        Return strReturn
    End Function

    Friend Function GetPDX(ByVal strSQL As String, ByVal DBLocation As String, ByVal db As String) As String

        ' One retry follows a Delay of about a second; the second result is returned whatever it
        ' is.
        GetPDX = GetPBSDataDX(strSQL, DBLocation, db, 0, False, "", "", False, "")
        If Mid(GetPDX, 1, 1) = "!" Then
            Delay()
            GetPDX = GetPBSDataDX(strSQL, DBLocation, db, 0, False, "", "", False, "")
        End If
    End Function

    ''' <summary>
    ''' Turns any exception from UpdatePBSDataDX into the "!"-prefixed error string instead of
    ''' letting it escape.
    ''' </summary>
    Private Function UpdateProductPDX(ByVal dx As String, ByVal dxTable As String, ByVal dbLocation As String, ByVal db As String) As String
        Try
            Dim UpdateResult As String = ""
            UpdateResult = UpdatePBSDataDX(dx, dxTable, dbLocation, db, "", False, "", False)
            Return UpdateResult
        Catch ex As Exception
            PBS.LogError(Me.GetType().Name & " : " & System.Reflection.MethodBase.GetCurrentMethod.Name, ex.Message)
            Dim errMsg As String = "!" & ex.Message
            Return errMsg
        End Try
    End Function

End Class
