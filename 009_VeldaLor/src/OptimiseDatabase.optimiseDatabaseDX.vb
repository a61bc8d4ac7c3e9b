' Builds compacted copies of two databases in the optimise folder by copying selected rows from
' the old files into new ones. It first reads the PbsDate from the Info tables and asks the server
' for the old file's table names. For each table it picks a copy rule: a full copy, a filter by
' history date or activity, a structure-only copy, or a dedicated Create routine for the
' transaction tables. Tables with no rule are gathered and copied in one batch. The same
' transaction rules then run for the PBOOLD to PBONEW pair. Every server reply that begins with
' "!" becomes an exception, and the catch turns it back into a "!" string. Option Compare Text
' makes the string equality and InStr tests here ignore case.
Option Compare Text

Imports VeldaLor.DxCore
Partial Public Class OptimiseDatabase
    Inherits DxCore.DX_gb

    ''' <summary>
    ''' The async lambda runs on the thread pool, and Task.Run unwraps its inner task. Callers
    ''' therefore await a plain string: "Success", or an error text starting with "!" that names the
    ''' last step reached. Failures come back as text rather than as a faulted task.
    ''' </summary>
    Public Function optimiseDatabaseDX() As Task(Of String)
        Return Task.Run(Of String)(
            Async Function()

                Dim DocTosave As String
                Dim OldDBName As String
                Dim NewDBName As String
                Dim Fldstr As String
                Dim pTStr As String
                Dim Retstr As String
                Dim Qrystr As String
                Dim Tgetstr As String
                Dim Tsetstr As String
                Dim Mnytodate As Double
                Dim Mreccnt As String
                Dim SqlWhereStr As String
                Dim CurrentDBVersion As Integer
                ' Holds the name of the last table whose step finished, or a stage label later on;
                ' only the error text reads it. If the first table fails it is still Nothing, so
                ' the message ends with an empty name.
                Dim ToTableName As String
                ' Collects every table that matches no special rule, so they can all be copied in
                ' one insertmultitabledata call after the loop.
                Dim AllTables As List(Of String) = New List(Of String)

                Try

                    ' Both names are reassigned to the PBO pair before the second stage, so the
                    ' transaction code there targets the other database.
                    OldDBName = "PBSOLD.mdb"
                    NewDBName = "PBSNEW.mdb"
                    ' This is the same folder that insertData builds for itself, so direct SQL and
                    ' insertData read and write the same files.
                    DocTosave = DBLocation & "\optimise"

                    Dim ds As DataSet = New DataSet
                    ' The three tables are listed with no join, so they form a cross product. Only
                    ' row 0 of the result is read below.
                    Dim sqGetInfo As String = "Select PbsDate,Activated999,OptimiseDB,CashCust, SupressKitTrn,CreateCsgnStat,ActivePartsOnly,DActive,LastGenerated from Info,PbsInfo,Businfo"
                    ds = NetObj.GetPBSDataDS(sqGetInfo, DocTosave, "pbsold.mdb", 0, True, serverIP, "", True, "")
                    ' The data layer reports failure through a DataSetName starting with "!"
                    ' rather than by throwing, so it is turned into an exception here.
                    If Mid(ds.DataSetName, 1, 1) = "!" Then Throw New System.Exception(ds.DataSetName)

                    Dim _PBSDate As Date = Trim(ds.Tables(0).Rows(0)("PbsDate") & "")
                    ' pbsDate is the reference date for the product activity cutoff below.
                    Dim pbsDate As Date = ds.Tables(0).Rows(0)("PbsDate")
                    Dim SupressKitTrn As Integer = ds.Tables(0).Rows(0)("SupressKitTrn")
                    Dim currentCreateCsgnStatus As Integer = ds.Tables(0).Rows(0)("CreateCsgnStat")
                    Dim activePartsOnly As Boolean = ds.Tables(0).Rows(0)("ActivePartsOnly")
                    Dim DActive As Boolean = ds.Tables(0).Rows(0)("DActive")
                    ' The cutoff is pbsDate minus 24 months. A PbsDate at the end of a month gives
                    ' the same month end two years earlier. DateAdd clamps the day, so the 29th of
                    ' February becomes the 28th.
                    Dim monthProduct = DateAdd(DateInterval.Month, -24, pbsDate)
                    Dim monthPBScsgn As Date
                    monthPBScsgn = DateAdd(DateInterval.Month, -1, pbsDate)

                    ' The server returns a single comma-separated string of the table names in
                    ' pbsold.mdb, or a "!" error.
                    param = "f=gettablenames&lcn=" & DocTosave & "&db=pbsold.mdb"
                    Retstr = Await getAsyncDXData(param, _uploadURL)
                    If Mid(Retstr, 1, 1) = "!" Then Throw New System.Exception(Retstr)

                    'create list of tables
                    Dim MyValues As String()
                    ' Names are split on commas but not trimmed, so a space in the reply would
                    ' stop a name from matching any of the rules below.
                    MyValues = Retstr.Split(",")
                    Dim arrLen = MyValues.Length
                    'filter out other junk in the array

                    For X = 0 To arrLen - 1
                        Dim needDirectSql As Boolean = False
                        ' Lowercasing makes the later comparisons match the lowercase literals,
                        ' whatever case the server used.
                        Fldstr = LCase(MyValues(X))
                        ' Skips tables whose names start with MS (system tables), import error
                        ' tables, paste error tables and ~tmp temporaries. These are copied
                        ' neither by a rule nor by the batch.
                        If Not UCase(Mid(Fldstr, 1, 2)) = "MS" And InStr(LCase(Fldstr), "import errors") = 0 And InStr(LCase(Fldstr), "paste errors") = 0 And InStr(LCase(Fldstr), "~tmp") = 0 Then

                            RaiseEvent OptimiseDBEvent("Table : " & Fldstr)

                            ' Both transaction tables share one decision tree. Its branches depend
                            ' on Use999, Activated999, _OptimiseDB and dbVersion.
                            If Fldstr = "stktrans" Or Fldstr = "pbstrans" Then 'clear transactions

                                ' In this branch the table is first created in PBSNEW from a field
                                ' list that includes UID. Its rows are then written to PBONEW,
                                ' where the second stage appends the PBOOLD rows.
                                If Use999 And Not Activated999 Then 'if using 999. if activated999 then use existing 999 table
                                    'find equiv fields in PBSNew nad PBSOld
                                    SqlWhereStr = ""
                                    If Fldstr = "pbstrans" Then ' if pbstrans pick only critical entries then extract details from the others

                                        RaiseEvent OptimiseDBEvent("Table : " & Fldstr)
                                        ' getfieldlist with addUID=true returns a column list for
                                        ' the SELECT, or a "!" error.
                                        param = "f=getfieldlist&lcn=" & DocTosave & "&db=" & OldDBName & "&tblname=pbstrans&addUID=true"
                                        Dim fields As String = Await getAsyncDXData(param, _uploadURL)
                                        If Mid(fields, 1, 1) = "!" Then Throw New System.Exception(fields)
                                        ' SELECT INTO creates [Pbstrans] in PBSNEW with exactly
                                        ' the listed fields. The Where on the marker ID limits the
                                        ' copy to rows carrying that ID, so mainly the structure
                                        ' is carried over.
                                        Qrystr = "SELECT " & fields & " INTO [Pbstrans] IN '" & DocTosave & "\PBSNEW.MDB' FROM [Pbstrans] "
                                        Qrystr = Qrystr & "Where ID ='XXINIT'"
                                        ' The URL form is built on every pass but only sent when
                                        ' the server is remote. The local path passes the same SQL
                                        ' straight to NetObj.UpdateSQL.
                                        param = "f=updatesql&sql=" & Qrystr & "&lcn=" & DocTosave & "&db=pbsold.mdb&serverip=&ownerlock=true"
                                        If localServer Then
                                            Retstr = NetObj.UpdateSQL(Qrystr, DocTosave, "pbsold.mdb", "", True, "")
                                        Else
                                            Retstr = Await getAsyncDXData(param, _uploadURL)
                                        End If

                                        If Mid(Retstr, 1, 1) = "!" Then Throw New System.Exception(Retstr)

                                        'flush out V64
                                        If dbVersion >= 64 Then
                                            pTStr = ""
                                            Dim res = Await insertData("PBSOLD.mdb", "PBONEW.MDB", Fldstr, pTStr, maxItems)
                                            If Not res Then Throw New System.Exception(errorMessage)
                                        Else
                                            Dim res = Await CreatePbstrans("PBSOLD.mdb", "PBONEW.MDB", _OptimiseDB)
                                            If Not res Then Throw New System.Exception(errorMessage)
                                        End If
                                    End If
                                    If Fldstr = "stktrans" Then

                                        RaiseEvent OptimiseDBEvent("Table : " & Fldstr)
                                        ' Same steps as pbstrans: fetch the field list with UID,
                                        ' create an empty-ish Stktrans in PBSNEW, then write its
                                        ' rows to PBONEW.
                                        param = "f=getfieldlist&lcn=" & DocTosave & "&db=" & OldDBName & "&tblname=stktrans&addUID=true"
                                        Dim fields As String = Await getAsyncDXData(param, _uploadURL)
                                        If Mid(fields, 1, 1) = "!" Then Throw New System.Exception(fields)
                                        Qrystr = "SELECT " & fields & " INTO [Stktrans] IN '" & DocTosave & "\PBSNEW.MDB' FROM [Stktrans] "
                                        Qrystr = Qrystr & "Where ID ='XXINIT'"
                                        param = "f=updatesql&sql=" & Qrystr & "&lcn=" & DocTosave & "&db=pbsold.mdb&serverip=&ownerlock=true"
                                        If localServer Then
                                            Retstr = NetObj.UpdateSQL(Qrystr, DocTosave, "pbsold.mdb", "", True, "")
                                        Else
                                            Retstr = Await getAsyncDXData(param, _uploadURL)
                                        End If
                                        If Mid(Retstr, 1, 1) = "!" Then Throw New System.Exception(Retstr)

                                        'flush out V64
                                        If dbVersion >= 64 Then
                                            pTStr = ""
                                            Dim res = Await insertData("PBSOLD.mdb", "PBONEW.MDB", Fldstr, pTStr, maxItems)
                                            If Not res Then Throw New System.Exception(errorMessage)
                                        Else
                                            Dim res = Await CreateStktrans("PBSOLD.mdb", "PBONEW.MDB", _OptimiseDB)
                                            If Not res Then Throw New System.Exception(errorMessage)
                                        End If
                                    End If

                                Else

                                    ' A plain copy is used unless optimising is on for a database
                                    ' older than version 64. In that case the dedicated Create
                                    ' routines rebuild the table.
                                    If Not _OptimiseDB Or dbVersion >= 64 Then 'create pbstrans and take all rows
                                        'find equiv fields in PBSNew nad PBSOld
                                        pTStr = ""
                                        ' The history filter applies only when a history date
                                        ' string is set. It is pasted between # marks as an Access
                                        ' date literal, so its text must be a date Access can
                                        ' parse.
                                        If _FileHistoryDate > "" Then
                                            If Fldstr = "pbstrans" Then
                                                'only select those records that are not paid or data is in the future in case of errors in data files
                                                pTStr = " Where ((DueDate >= #" & _FileHistoryDate & "#)"
                                                pTStr = pTStr & " or (DueDate < #" & _FileHistoryDate & "#  and  (Unpaid<>0 and not isnull(PbsTrans.unpaid))) "
                                                pTStr = pTStr & " or (DueDate < #" & _FileHistoryDate & "#  and  (ID like 'CO*' or ID like 'SO*' or ID like 'QT*')) "
                                                pTStr = pTStr & ")"
                                            End If
                                            If Fldstr = "stktrans" Then
                                                ' Same shape as pbstrans, but an old row survives on
                                                ' FileStatus 'U' instead of Unpaid, and BO is added
                                                ' to the kept prefixes.
                                                pTStr = " Where ((DueDate >= #" & _FileHistoryDate & "#) "
                                                pTStr = pTStr & " or (DueDate < #" & _FileHistoryDate & "#  and FileStatus = 'U')"
                                                pTStr = pTStr & " or (DueDate < #" & _FileHistoryDate & "#  and  (ID like 'CO*' or ID like 'SO*' or ID like 'QT*' or ID like 'BO*')) "
                                                pTStr = pTStr & ")"
                                            End If
                                        End If
                                        Dim res = Await insertData(OldDBName, NewDBName, Fldstr, pTStr, maxItems)
                                        If Not res Then Throw New System.Exception(errorMessage)
                                        'No need to recreate, this was done in the first stage of PBSmain
                                    Else

                                        ' Here optimising is on for a pre-64 database, so each
                                        ' table is rebuilt by its own routine into PBSNEW.
                                        If Fldstr = "pbstrans" Then
                                            Dim res = Await CreatePbstrans("PBSOLD.mdb", "PBSNEW.MDB", _OptimiseDB)
                                            If Not res Then Throw New System.Exception(errorMessage)
                                        End If
                                        If Fldstr = "stktrans" Then
                                            Dim res = Await CreateStktrans("PBSOLD.mdb", "PBSNEW.MDB", _OptimiseDB)
                                            If Not res Then Throw New System.Exception(errorMessage)
                                        End If
                                    End If

                                End If
                            ElseIf Fldstr = "customer" Or Fldstr = "supplier" Then 'all customer/supplier data needs to be assessed before opening 

                                ' Customers and suppliers are copied in full with no filter.
                                pTStr = ""
                                Dim res = Await insertData(OldDBName, NewDBName, Fldstr, pTStr, maxItems)
                                If Not res Then Throw New System.Exception(errorMessage)
                            ElseIf Fldstr = "product" Then
                                ' A product counts as inactive only if every listed quantity is
                                ' zero or null and every listed date is null or before the
                                ' 24-month cutoff. For example, one non-zero custordqty keeps the
                                ' product active.
                                If _removeInactiveProducts Then
                                    pTStr = " where ("
                                    pTStr = pTStr & " (product.instkqty=0 or product.instkqty is null) "
                                    pTStr = pTStr & " and (product.custordqty=0 or product.custordqty is null) "
                                    pTStr = pTStr & " and (product.bkordqty=0 or product.bkordqty is null) "
                                    pTStr = pTStr & " and (product.suppordqty=0 or product.suppordqty is null) "
                                    pTStr = pTStr & " and (product.jcordqty=0 or product.jcordqty is null) "
                                    pTStr = pTStr & " and (product.suppcsgnqty=0 or product.suppcsgnqty is null) "
                                    pTStr = pTStr & " and (product.custcsgnqty=0 or product.custcsgnqty is null) "
                                    pTStr = pTStr & " and (product.lsaledate is null or product.lsaledate<#" & monthProduct.ToString("yyyy-MM-dd", System.Globalization.CultureInfo.InvariantCulture) & "#)"
                                    pTStr = pTStr & " and (product.lpurdate is null or product.lpurdate<#" & monthProduct.ToString("yyyy-MM-dd", System.Globalization.CultureInfo.InvariantCulture) & "#)"
                                    pTStr = pTStr & " and (product.stupdated is null or product.stupdated<#" & monthProduct.ToString("yyyy-MM-dd", System.Globalization.CultureInfo.InvariantCulture) & "#)"
                                    pTStr = pTStr & " and (product.salqtyytd=0 or product.salqtyytd is null) "
                                    pTStr = pTStr & " and (product.salqtyly=0 or product.salqtyly is null) "
                                    pTStr = pTStr & " and (product.purqtyytd=0 or product.purqtyytd is null) "
                                    pTStr = pTStr & " and (product.purqtyly=0 or product.purqtyly is null) "
                                    pTStr = pTStr & " and (product.useqtyytd=0 or product.useqtyytd is null) "
                                    pTStr = pTStr & " and (product.useqtyly=0 or product.useqtyly is null) "

                                    pTStr = pTStr & " )"

                                    ' Inactive products are written to PbsRef.mdb, not to PBSNEW,
                                    ' so they leave the working database while still being stored.
                                    Dim res = Await insertProdRefData(OldDBName, "PbsRef.mdb", Fldstr, pTStr, maxItems)
                                    If Not res Then Throw New System.Exception(errorMessage)

                                    'Get everything that remained on product in PbsRef and add it to the new product file:
                                    pTStr = " where ("
                                    pTStr = pTStr & " (product.instkqty<>0 and product.instkqty is not null) "
                                    pTStr = pTStr & " or (product.custordqty<>0 and product.custordqty is not null) "
                                    pTStr = pTStr & " or (product.bkordqty<>0 and product.bkordqty is not null) "
                                    pTStr = pTStr & " or (product.suppordqty<>0 and product.suppordqty is not null) "
                                    pTStr = pTStr & " or (product.jcordqty<>0 and product.jcordqty is not null) "
                                    pTStr = pTStr & " or (product.suppcsgnqty<>0 and product.suppcsgnqty is not null) "
                                    pTStr = pTStr & " or (product.custcsgnqty<>0 and product.custcsgnqty is not null) "
                                    pTStr = pTStr & " or (product.lsaledate is not null and product.lsaledate>=#" & monthProduct.ToString("yyyy-MM-dd", System.Globalization.CultureInfo.InvariantCulture) & "#)"
                                    pTStr = pTStr & " or (product.lpurdate is not null and product.lpurdate>=#" & monthProduct.ToString("yyyy-MM-dd", System.Globalization.CultureInfo.InvariantCulture) & "#)"
                                    pTStr = pTStr & " or (product.stupdated is not null and product.stupdated>=#" & monthProduct.ToString("yyyy-MM-dd", System.Globalization.CultureInfo.InvariantCulture) & "#)"
                                    pTStr = pTStr & " or (product.salqtyytd<>0 and product.salqtyytd is not null) "
                                    pTStr = pTStr & " or (product.salqtyly<>0 and product.salqtyly is not null) "
                                    pTStr = pTStr & " or (product.purqtyytd<>0 and product.purqtyytd is not null) "
                                    pTStr = pTStr & " or (product.purqtyly<>0 and product.purqtyly is not null) "
                                    pTStr = pTStr & " or (product.useqtyytd<>0 and product.useqtyytd is not null) "
                                    pTStr = pTStr & " or (product.useqtyly<>0 and product.useqtyly is not null) "

                                    pTStr = pTStr & " )"

                                    Dim res1 = Await insertData(OldDBName, NewDBName, Fldstr, pTStr, maxItems)
                                    If Not res1 Then Throw New System.Exception(errorMessage)
                                Else
                                    pTStr = ""
                                    Dim res = Await insertData(OldDBName, NewDBName, Fldstr, pTStr, maxItems)
                                    If Not res Then Throw New System.Exception(errorMessage)
                                End If

                            ElseIf Fldstr = "prodcsgn" Then
                                If _removeInactiveProducts Then
                                    ' The join runs inside the old database, so it checks the old
                                    ' product table. A consignment row is kept on its own
                                    ' activity, even if its product was just moved to PbsRef.
                                    pTStr = " inner join product on product.part=prodcsgn.part "
                                    pTStr = pTStr & " where ("
                                    pTStr = pTStr & " (prodcsgn.instkqty<>0 and prodcsgn.instkqty is not null) "
                                    pTStr = pTStr & " or (prodcsgn.custordqty<>0 and prodcsgn.custordqty is not null) "
                                    pTStr = pTStr & " or (prodcsgn.bkordqty<>0 and prodcsgn.bkordqty is not null) "
                                    pTStr = pTStr & " or (prodcsgn.suppordqty<>0 and prodcsgn.suppordqty is not null) "
                                    pTStr = pTStr & " or (prodcsgn.jcordqty<>0 and prodcsgn.jcordqty is not null) "
                                    pTStr = pTStr & " or (prodcsgn.suppcsgnqty<>0 and prodcsgn.suppcsgnqty is not null) "
                                    pTStr = pTStr & " or (prodcsgn.custcsgnqty<>0 and prodcsgn.custcsgnqty is not null) "
                                    pTStr = pTStr & " or (prodcsgn.lsaledate is not null and prodcsgn.lsaledate>=#" & monthProduct.ToString("yyyy-MM-dd", System.Globalization.CultureInfo.InvariantCulture) & "#)"
                                    pTStr = pTStr & " or (prodcsgn.lpurdate is not null and prodcsgn.lpurdate>=#" & monthProduct.ToString("yyyy-MM-dd", System.Globalization.CultureInfo.InvariantCulture) & "#)"
                                    pTStr = pTStr & " or (prodcsgn.stupdated is not null and prodcsgn.stupdated>=#" & monthProduct.ToString("yyyy-MM-dd", System.Globalization.CultureInfo.InvariantCulture) & "#)"
                                    pTStr = pTStr & " or (prodcsgn.salqtyytd<>0 and prodcsgn.salqtyytd is not null) "
                                    pTStr = pTStr & " or (prodcsgn.salqtyly<>0 and prodcsgn.salqtyly is not null) "
                                    pTStr = pTStr & " or (prodcsgn.purqtyytd<>0 and prodcsgn.purqtyytd is not null) "
                                    pTStr = pTStr & " or (prodcsgn.purqtyly<>0 and prodcsgn.purqtyly is not null) "
                                    pTStr = pTStr & " or (prodcsgn.useqtyytd<>0 and prodcsgn.useqtyytd is not null) "
                                    pTStr = pTStr & " or (prodcsgn.useqtyly<>0 and prodcsgn.useqtyly is not null) "

                                    ' Unlike the product filter, a non-zero 12-month average also
                                    ' keeps a consignment row.
                                    pTStr = pTStr & " or (prodcsgn.ave12month<>0 and prodcsgn.ave12month is not null) " ' this line added 9/10/20

                                    pTStr = pTStr & " )"
                                Else
                                    ' Without removal, the inner join still drops consignment rows
                                    ' whose part has no match in product.
                                    pTStr = " inner join product On product.part=prodcsgn.part where product.part is not null "
                                End If

                                ' insertData places the join text after FROM [prodcsgn], and its
                                ' SELECT uses [prodcsgn].*, so only consignment columns reach the
                                ' new table.
                                Dim res = Await insertData(OldDBName, NewDBName, Fldstr, pTStr, maxItems)
                                If Not res Then Throw New System.Exception(errorMessage)

                            ElseIf Fldstr = "prodgrph" Or Fldstr = "custgrph" Or Fldstr = "suppgrph" Or Fldstr = "csgngrph" Then

                                pTStr = ""
                                If _FileHistoryDate > "" Then
                                    ' Keeps the history month and later months of the history
                                    ' year, plus every later year. For a history date in month 7
                                    ' of year Y, that is months 7 to 12 of Y and all of Y+1
                                    ' onward. Year and Month convert the string with the current
                                    ' culture.
                                    pTStr = "Where ((Year = " & Year(_FileHistoryDate) & " and month >= " & Month(_FileHistoryDate) & ") Or Year > " & Year(_FileHistoryDate) & ")"
                                End If

                                Dim res = Await insertData(OldDBName, NewDBName, Fldstr, pTStr, maxItems * 2)
                                If Not res Then Throw New System.Exception(errorMessage)
                            ElseIf Fldstr = "custprce" Or Fldstr = "custgrp" Then

                                pTStr = ""
                                Dim res = Await insertData(OldDBName, NewDBName, Fldstr, pTStr, maxItems)
                                If Not res Then Throw New System.Exception(errorMessage)
                            ElseIf Fldstr = "custstat" Then 'rebuild custstat

                                ' Only rows with the marker code are copied, so the new custstat
                                ' starts with the old structure and is otherwise empty.
                                pTStr = "Where CustCode ='XXINIT'"
                                Dim res = Await insertData(OldDBName, NewDBName, Fldstr, pTStr, maxItems)
                                If Not res Then Throw New System.Exception(errorMessage)


                            ElseIf Fldstr = "prodstat" Or Fldstr = "csgnstat" Then ' kill every table here as they will be rebuilt when the current on is opened
                                ' Same structure-only copy as custstat, keyed on Part instead of
                                ' CustCode.
                                pTStr = "Where Part ='XXINIT'"
                                Dim res = Await insertData(OldDBName, NewDBName, Fldstr, pTStr, maxItems)
                                If Not res Then Throw New System.Exception(errorMessage)

                            ElseIf Fldstr = "prodalt" Then

                                pTStr = ""
                                Dim res = Await insertData(OldDBName, NewDBName, Fldstr, pTStr, maxItems)
                                If Not res Then Throw New System.Exception(errorMessage)

                            ElseIf Fldstr = "invpmt" Then

                                pTStr = ""
                                If _FileHistoryDate > "" Then
                                    ' Payments are filtered on TrnDate alone. Unlike the
                                    ' transaction tables, no unpaid or prefix exceptions keep
                                    ' older rows.
                                    pTStr = " Where TrnDate >= #" & _FileHistoryDate & "#"
                                End If
                                Dim res = Await insertData(OldDBName, NewDBName, Fldstr, pTStr, maxItems)
                                If Not res Then Throw New System.Exception(errorMessage)

                            ElseIf Fldstr = "coinv" Or Fldstr = "soinv" Then

                                pTStr = ""
                                If _FileHistoryDate > "" Then
                                    ' Order tables are filtered on the date ordered, with no
                                    ' exceptions for open orders.
                                    pTStr = " Where DateOrdered >= #" & _FileHistoryDate & "#"
                                End If
                                Dim res = Await insertData(OldDBName, NewDBName, Fldstr, pTStr, maxItems)
                                If Not res Then Throw New System.Exception(errorMessage)

                            ElseIf Fldstr = "gltrn" Then

                                pTStr = ""
                                If _FileHistoryDate > "" Then
                                    ' General-ledger rows before the history date are dropped,
                                    ' with no exceptions.
                                    pTStr = " Where DueDate >= #" & _FileHistoryDate & "#"
                                End If
                                Dim res = Await insertData(OldDBName, NewDBName, Fldstr, pTStr, maxItems)
                                If Not res Then Throw New System.Exception(errorMessage)

                            ElseIf InStr(Fldstr, "~tmp") = 0 Then
                                ' Any remaining table is deferred so that all plain copies go to
                                ' the server in one request.
                                AllTables.Add(Fldstr)
                            End If

                        End If
                        ' This is set after the table's step has run, so an error in the next
                        ' table reports this one as the last process.
                        ToTableName = Fldstr
                    Next

                    ToTableName = "MultiTables"
                    RaiseEvent OptimiseDBEvent("Tables: Finalising PBS ...")
                    ' An empty list gives an empty tablenames value, and that still goes to the
                    ' server.
                    Dim TableNames As String = String.Join(",", AllTables.ToArray)
                    param = "f=insertmultitabledata&lcn=" & DocTosave & "&fromdb=" & OldDBName & "&todb=" & NewDBName & "&tablenames=" & TableNames
                    If localServer Then
                        ' This moves every deferred table from PBSOLD to PBSNEW in a single call,
                        ' locally or over HTTP like the other steps.
                        Retstr = NetObj.insertMultiTableData(DocTosave, OldDBName, NewDBName, TableNames)
                    Else
                        Retstr = Await getAsyncDXData(param, _uploadURL)
                    End If
                    If Mid(Retstr, 1, 1) = "!" Then Throw New System.Exception(Retstr)


                    ' The second stage works on the PBO pair and touches only Pbstrans and
                    ' Stktrans.
                    OldDBName = "PBOOLD.MDB"
                    NewDBName = "PBONEW.MDB"
                    ' The same condition as the first stage chooses the path, so both stages agree
                    ' on how the transaction tables were started.
                    If Use999 And Not Activated999 Then  ' needs to transfer 999 data from stktrans to pbstrans
                        ToTableName = "PBO Pbstrans*"
                        param = "f=getfieldlist&lcn=" & DocTosave & "&db=" & OldDBName & "&tblname=pbstrans&addUID=true"
                        Dim fields As String = Await getAsyncDXData(param, _uploadURL)
                        If Mid(fields, 1, 1) = "!" Then Throw New System.Exception(fields)
                        ' Insert Into appends, so Pbstrans must already exist in PBONEW. The first
                        ' stage's pbstrans step is what writes it there. The first four characters
                        ' of the returned field list are dropped before it is used as the select
                        ' list.
                        Qrystr = "Insert Into Pbstrans In '" & DocTosave & "\" & NewDBName & "' SELECT " & Mid(fields, 5, Len(fields) - 4) & " FROM [pbstrans] "
                        ' Ordering by UID keeps the appended rows in the order the old table
                        ' assigned.
                        Qrystr = Qrystr & " Order By UID "
                        param = "f=updatesql&sql=" & Qrystr & "&lcn=" & DocTosave & "&db=" & OldDBName & "&serverip=&ownerlock=True"
                        If localServer Then
                            Retstr = NetObj.UpdateSQL(Qrystr, DocTosave, OldDBName, "", True, "")
                        Else
                            Retstr = Await getAsyncDXData(param, _uploadURL)
                        End If
                        If Mid(Retstr, 1, 1) = "!" Then Throw New System.Exception(Retstr)

                        ToTableName = "PBO Stktrans*"
                        param = "f=getfieldlist&lcn=" & DocTosave & "&db=" & OldDBName & "&tblname=stktrans&addUID=true"
                        fields = Await getAsyncDXData(param, _uploadURL)
                        If Mid(fields, 1, 1) = "!" Then Throw New System.Exception(fields)
                        ' The same append into the existing Stktrans in PBONEW, again without the
                        ' first four characters of the field list.
                        Qrystr = "Insert Into Stktrans In '" & DocTosave & "\" & NewDBName & "' SELECT " & Mid(fields, 5, Len(fields) - 4) & " FROM [Stktrans] "
                        Qrystr = Qrystr & " Order By UID "
                        param = "f=updatesql&sql=" & Qrystr & "&lcn=" & DocTosave & "&db=" & OldDBName & "&serverip=&ownerlock=true"
                        If localServer Then
                            Retstr = NetObj.UpdateSQL(Qrystr, DocTosave, OldDBName, "", True, "")
                        Else
                            Retstr = Await getAsyncDXData(param, _uploadURL)
                        End If
                        If Mid(Retstr, 1, 1) = "!" Then Throw New System.Exception(Retstr)
                    Else
                        ' This mirrors the first-stage filters, but the tables are copied fresh
                        ' into PBONEW with SELECT INTO rather than appended.
                        If Not _OptimiseDB Or dbVersion >= 64 Then 'create pbstrans and take all rows
                            'find equiv fields in PBSNew nad PBSOld
                            pTStr = ""
                            If _FileHistoryDate > "" Then
                                pTStr = " Where ((DueDate >= #" & _FileHistoryDate & "#)"
                                pTStr = pTStr & " or (DueDate < #" & _FileHistoryDate & "#  and  (Unpaid<>0 and not isnull(PbsTrans.unpaid))) "
                                pTStr = pTStr & " or (DueDate < #" & _FileHistoryDate & "#  and  (ID like 'CO*' or ID like 'SO*' or ID like 'QT*')) "
                                pTStr = pTStr & ")"
                            End If
                            ' The asterisk count in these labels shows which branch was running
                            ' when an error message names them.
                            ToTableName = "PBO Pbstrans**"
                            Dim res = Await insertData(OldDBName, NewDBName, "Pbstrans", pTStr, maxItems)
                            If Not res Then Throw New System.Exception(errorMessage)
                            'No need to recreate, this was done in the first stage of PBSmain
                            If _FileHistoryDate > "" Then
                                ' If no history date is set, pTStr is still empty from the
                                ' pbstrans step, so Stktrans is also copied in full.
                                pTStr = " Where ((DueDate >= #" & _FileHistoryDate & "#) "
                                pTStr = pTStr & " or (DueDate < #" & _FileHistoryDate & "#  and FileStatus = 'U')"
                                pTStr = pTStr & " or (DueDate < #" & _FileHistoryDate & "#  and  (ID like 'CO*' or ID like 'SO*' or ID like 'QT*' or ID like 'BO*')) "
                                pTStr = pTStr & ")"
                            End If
                            ToTableName = "PBO Stktrans**"
                            Dim res0 = Await insertData(OldDBName, NewDBName, "Stktrans", pTStr, maxItems)
                            If Not res0 Then Throw New System.Exception(errorMessage)
                        Else
                            ToTableName = "PBO Pbstrans***"
                            RaiseEvent OptimiseDBEvent("Table PBO : Pbstrans")
                            ' The dedicated routines get the _OptimiseDB flag, just as in the
                            ' first stage.
                            Dim res = Await CreatePbstrans(OldDBName, NewDBName, _OptimiseDB)
                            If Not res Then Throw New System.Exception(errorMessage)
                            ToTableName = "PBO Stktrans***"
                            RaiseEvent OptimiseDBEvent("Table PBO : Stktrans")
                            Dim res1 = Await CreateStktrans(OldDBName, NewDBName, _OptimiseDB)
                            If Not res1 Then Throw New System.Exception(errorMessage)
                        End If
                    End If

                    ' Reached only when every step's reply passed the "!" check.
                    Return "Success"

                Catch ex As Exception
                    ' The error text keeps the leading "!" convention so callers can test the
                    ' result the same way as server replies. It ends with "(Last Process: name)"
                    ' from ToTableName.
                    Return "!" & ex.Message & " - " & "(Last Process: " & ToTableName & ")"
                End Try
            End Function)
    End Function

    ''' <summary>
    ''' Copies the rows of a table that whereSQL keeps (a Where or join clause, or "") from fromDB
    ''' into the same table, made new, in toDB, both in the optimise folder. False, with the server's
    ''' reply in errorMessage, when the copy fails.
    ''' </summary>
    Private Async Function insertData(fromDB As String, toDB As String, table As String, whereSQL As String, maxitems As Integer) As Task(Of Boolean)
        ' This rebuilds the same folder path as DocTosave in the calling method, so both write to
        ' the same files.
        Dim folder As String = DBLocation & "\optimise"
        ' SELECT INTO creates the table in the target file from all columns of the source.
        ' whereSQL is appended after FROM, so it may carry a join as well as a Where.
        Dim sql As String = "SELECT [" & table & "].* INTO [" & table & "] IN '" & folder & "\" & toDB & "' FROM [" & table & "] " & whereSQL
        If localServer Then
            ' The reply is kept in the shared errorMessage field, which the caller throws when
            ' this returns False.
            errorMessage = NetObj.UpdateSQL(sql, folder, fromDB, "", True, "")
        Else
            errorMessage = Await getAsyncDXData("f=updatesql&sql=" & sql & "&lcn=" & folder & "&db=" & fromDB & "&serverip=&ownerlock=true", _uploadURL)
        End If
        ' Any reply not starting with "!" counts as success, and an empty reply does too.
        Return Mid(errorMessage, 1, 1) <> "!"
    End Function
End Class
