' Copies the Stktrans table from the database Db into a separate file named by database in the
' optimise folder. With reindex off, one SELECT INTO copies everything. With reindex on, it
' rebuilds UIDs first, then copies rows in three ID-prefix groups, each in due-date batches. It
' then adds old unpaid history rows. Every step is a request string sent to GetSTAFunction when
' localServer is set, or to getAsyncDXData at _uploadURL otherwise; a reply starting with "!" is
' thrown, and the Catch turns it into errorMessage and a False result. Option Compare Text makes
' the string comparisons here, such as the "!" checks, case-insensitive.
Option Compare Text
Imports VeldaLor.PeachScripts
Imports System.Net.WebRequestMethods
Imports VeldaLor.PackslipTrace
Imports System.Runtime.InteropServices
Imports GemBox.Spreadsheet
Imports System.Drawing.Printing

Partial Public Class OptimiseDatabase


    ''' <summary>
    ''' Returns True when every request succeeded; on any failure it returns False and leaves the
    ''' reason in errorMessage. Db is the source database and database is the target file name, both
    ''' under the optimise folder.
    ''' </summary>
    Public Async Function OptimiseSingleTableByDate(Db As String, database As String, reindex As Boolean) As Task(Of Boolean)
        Try

            ' Both the source reference (lcn plus db) and the target file (_path\database) are
            ' built from this folder.
            Dim _path = DBLocation & "\optimise"
            Dim tblselect As String = "stktrans"
            Dim docSql As String = ""
            ' Progress figure only: it grows by maxItems per batch, so it shows batches times
            ' maxItems rather than rows actually copied.
            Dim totalItems As Double = 0
            Dim selectSQL As String = ""
            Dim orderfilter As String = ""

            Dim propXX As String = ""
            Dim insertSQL As String = ""
            Dim tblOrderFilter As String = ""

            Dim i As Integer = 0

            If reindex = True Then
                RaiseEvent OptimiseDBEvent("Reindexing : " & database & " : Stktrans.duedate")
                ' The UID column is rebuilt before any copy, because every later insert selects
                ' UID explicitly.
                dxResult = Await rebuildUID(_path, Db, "stktrans", True)
                If Mid(dxResult, 1, 1) = "!" Then Throw New Exception(dxResult)

                RaiseEvent OptimiseDBEvent("Preparing : " & database & " : Stktrans")
                totalItems = 0
                propXX = ""
                propXX += "ID,Part,Ord,Supp,Reference,DueDate,OrderNo,PackSlip,TrnType,InStkQty,WHQty,GLStatus,BatchNo,EnteredFrom,"
                propXX += "RefNote,ShipDate,UserID,FromArea,ToArea,FOB,SuppPart,SalesMan,StoreID,Desc,Price,Nett,PartsLabour "
                ' SELECT INTO creates Stktrans in the target file with UID plus these columns, and
                ' copies only rows whose ID is 'XXRECORD'. The trailing space after PartsLabour
                ' matters because the insert built below appends FROM directly to propXX.
                selectSQL = "SELECT UID," & propXX & " INTO [Stktrans] IN '" & _path & "\" & database & "' FROM [Stktrans] where ID ='XXRECORD'"

                ' serverip is sent empty and ownerLock true; the same parameter set is reused for
                ' every updatesql request below.
                docSql = "f=updatesql&sql=" & selectSQL & "&lcn=" & _path & "&db=" & Db & "&serverip=&ownerLock=true"

                If localServer = True Then

                    dxResult = GetSTAFunction(docSql)
                Else
                    dxResult = Await getAsyncDXData(docSql, _uploadURL)
                End If
                If Mid(dxResult, 1, 1) = "!" Then Throw New Exception(dxResult)

                ' The KM/ST insert selects exactly the columns the target table was just created
                ' with. Later groups can only select more columns after addtablefields has added
                ' them.
                insertSQL = "Insert Into Stktrans IN '" & _path & "\" & database & "'  SELECT "
                insertSQL &= "UID," & propXX
                insertSQL &= "FROM [Stktrans] "
                tblOrderFilter = "Where (ID Like 'KM*' or ID Like 'ST*')"

                orderfilter = "Select stktrans.duedate FROM [Stktrans] "
                orderfilter &= tblOrderFilter
                ' With a history date set, only rows due on or after it are batched here; older
                ' rows are handled by the unpaid-history step at the end.
                If _FileHistoryDate > "" Then orderfilter &= "and DueDate >= #" & _FileHistoryDate & "#"
                orderfilter &= " order by stktrans.duedate"
                ' An ampersand would split the &-delimited request string, so it is sent as ^; '<'
                ' is likewise sent as a backtick.
                orderfilter = orderfilter.Replace("&", "^").Replace("<", "`")

                ' Str puts a leading space before a positive number, and Trim removes it. The
                ' reply is read as a comma-separated list of due dates used as batch boundaries.
                docSql$ = "f=getdatelist&db=" & _path & "\" & Db & "&selectsql = " & orderfilter & "&maxrecords=" & Trim(Str(Me.maxItems))

                If localServer = True Then
                    dxResult = GetSTAFunction(docSql)
                Else
                    dxResult = Await getAsyncDXData(docSql, _uploadURL)
                End If
                If Mid(dxResult, 1, 1) = "!" Then Throw New Exception(dxResult)

                If dxResult > "" Then
                    Dim dates() As String = dxResult.Split(",")

                    ' Consecutive dates form batches, so N dates give N-1 batches. For a reply
                    ' "d1,d2,d3", the loop copies d1..d2 with both ends inclusive, then copies
                    ' dates above d2 up to d3. A reply holding a single date runs no batch.
                    For i = 0 To dates.Length - 2

                        ' Pauses 100 ms before each batch request.
                        Await Task.Delay(100)

                        If i = 0 Then
                            RaiseEvent OptimiseDBEvent(database & " : Stktrans KM ")
                            ' Only the first batch includes its lower date. Later batches start
                            ' strictly after the previous upper date, so a boundary date is not
                            ' copied twice.
                            selectSQL = insertSQL & tblOrderFilter & " and duedate>= #" & dates(i) & "# and duedate <=#" & dates(i + 1) & "#"
                        Else
                            RaiseEvent OptimiseDBEvent(database & " : Stktrans KM " & Str(totalItems))
                            selectSQL = insertSQL & tblOrderFilter & " and duedate> #" & dates(i) & "# and duedate <=#" & dates(i + 1) & "#"
                        End If

                        docSql = "f=updatesql&sql=" & selectSQL & "&lcn=" & _path & "&db=" & Db & "&serverip=&ownerLock=true"
                        If localServer = True Then
                            dxResult = GetSTAFunction(docSql)
                        Else
                            dxResult = Await getAsyncDXData(docSql, _uploadURL)
                        End If
                        If Mid(dxResult, 1, 1) = "!" Then Throw New Exception(dxResult)

                        ' i is shared by all three batch loops; each For resets it to 0.
                        totalItems += Me.maxItems
                    Next

                End If

                ' These columns are absent from the table created above. addtablefields copies
                ' their definitions from the source table, which must happen before the IE insert
                ' below selects them.
                propXX = ""
                propXX &= " BkOrd ,TaxCode ,RefPrice ,Disc ,Salestax,GST,Cost,Profit,Location,GrpCode, Lne, TaxPerc,Status,TaxPrice,"
                propXX &= "InvNo,Hour,Freight ,PromoLine ,SerialNo , SubGroup ,PreTaxPrice ,  Source, LastModified,DeptCode, Category, GLCode, RfcQty,InvPrice"
                docSql$ = "f=addtablefields&fromDB=" & _path & "\" & Db & "&toDB=" & _path & "\" & database _
                      & "&tableName=Stktrans&fieldNames=" & propXX
                If localServer = True Then
                    dxResult = GetSTAFunction(docSql)
                Else
                    dxResult = Await getAsyncDXData(docSql, _uploadURL)
                End If
                If Mid(dxResult, 1, 1) = "!" Then Throw New Exception(dxResult)

                RaiseEvent OptimiseDBEvent(database & " : Preparing Stktrans IE ")
                'stktrans %%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%
                totalItems = 0
                ' The IE/CG/CT/BT insert names every column from both lists, relying on the
                ' addtablefields call above having succeeded.
                insertSQL = "Insert Into Stktrans IN '" & _path & "\" & database & "'  SELECT "
                insertSQL &= "UID,ID,Part,Desc,Ord,Supp,BkOrd,TaxCode,RefPrice,Disc,Price,Nett,SalesTax,GST,Cost,Profit,Location,GrpCode,"
                insertSQL &= "Lne,TaxPerc,Status,TaxPrice,FromArea,ToArea,Reference,DueDate,OrderNo,PackSlip,TrnType,InvNo,Hour,SalesMan,"
                insertSQL &= "Freight,InStkQty,PartsLabour,PromoLine,SerialNo,SubGroup,UserID,PreTaxPrice,GLStatus,BatchNo,Source, "
                insertSQL &= "LastModified,EnteredFrom,DeptCode,Category,WHQty,GLCode,RfcQty,FOB,InvPrice "
                insertSQL &= "FROM [Stktrans] "
                ' Unlike the KM filter, this one ends in a space, so the appended "and DueDate"
                ' clause stays separated from the closing parenthesis.
                tblOrderFilter = "Where (ID Like 'IE*' or ID Like 'CG*' or ID Like 'CT*' or ID Like 'BT*') "
                orderfilter = "Select stktrans.duedate FROM [Stktrans] "
                orderfilter &= tblOrderFilter
                If _FileHistoryDate > "" Then orderfilter &= "and DueDate >= #" & _FileHistoryDate & "#"
                orderfilter &= " order by stktrans.duedate"

                orderfilter = orderfilter.Replace("&", "^").Replace("<", "`")
                docSql$ = "f=getdatelist&db=" & _path & "\" & Db & "&selectsql = " & orderfilter & "&maxrecords=" & Trim(Str(Me.maxItems))

                If localServer = True Then
                    dxResult = GetSTAFunction(docSql)
                Else
                    dxResult = Await getAsyncDXData(docSql, _uploadURL)
                End If
                If Mid(dxResult, 1, 1) = "!" Then Throw New Exception(dxResult)

                If dxResult > "" Then

                    Dim dates() As String = dxResult.Split(",")

                    For i = 0 To dates.Length - 2

                        Await Task.Delay(100)

                        If i = 0 Then
                            RaiseEvent OptimiseDBEvent(database & " : Stktrans IE ")
                            selectSQL = insertSQL & tblOrderFilter & " and duedate>= #" & dates(i) & "# and duedate <=#" & dates(i + 1) & "#"
                        Else
                            RaiseEvent OptimiseDBEvent(database & " : Stktrans IE " & Str(totalItems))
                            selectSQL = insertSQL & tblOrderFilter & " and duedate> #" & dates(i) & "# and duedate <=#" & dates(i + 1) & "#"
                        End If

                        docSql = "f=updatesql&sql=" & selectSQL & "&lcn=" & _path & "&db=" & Db & "&serverip=&ownerLock=true"
                        If localServer = True Then
                            dxResult = GetSTAFunction(docSql)
                        Else
                            dxResult = Await getAsyncDXData(docSql, _uploadURL)
                        End If

                        If Mid(dxResult, 1, 1) = "!" Then Throw New Exception(dxResult)

                        totalItems += Me.maxItems
                    Next

                End If


                ' The field list "ALL" is sent before the remaining group is copied. That insert
                ' selects every field that getfieldlist reports for the source table.
                propXX = "ALL"
                docSql$ = "f=addtablefields&fromDB=" & _path & "\" & Db & "&toDB=" & _path & "\" & database _
                      & "&tableName=Stktrans&fieldNames=" & propXX
                If localServer = True Then
                    dxResult = GetSTAFunction(docSql)
                Else
                    dxResult = Await getAsyncDXData(docSql, _uploadURL)
                End If
                If Mid(dxResult, 1, 1) = "!" Then Throw New Exception(dxResult)

                'stktrans %%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%
                RaiseEvent OptimiseDBEvent(database & " : Preparing Stktrans ALL ")

                ' addUID=true is passed when asking for the source field list. This request always
                ' goes through getAsyncDXData, whatever localServer is set to.
                docSql$ = "f=getfieldlist&lcn=" & _path & "&db=" & Db & "&tblname=stktrans" & "&addUID=true"

                ' The field list replaces propXX and is reused by the unpaid-history inserts
                ' further down.
                propXX = Await getAsyncDXData(docSql, _uploadURL)
                If Mid(propXX, 1, 1) = "!" Then Throw New Exception(propXX)
                totalItems = 0
                insertSQL = ""
                ' Mid from position 5 drops the first four characters of the field list, and UID
                ' is written in front explicitly. For a reply "UID,ID,Part", the insert selects
                ' "UID,ID,Part".
                insertSQL &= "Insert Into Stktrans IN '" & _path & "\" & database & "'  SELECT  UID," & Mid(propXX, 5, Len(propXX) - 4) & " FROM [Stktrans] "
                ' This filter excludes every prefix copied by the two earlier groups, so each row
                ' falls into only one of the three batched copies.
                tblOrderFilter = " Where (ID Not Like 'IE*' and  ID Not Like 'CG*' and  ID Not Like 'CT*' and ID Not Like 'KM*' and ID Not Like 'ST*' and  ID Not Like 'BT*')"

                orderfilter = "Select stktrans.duedate FROM [Stktrans] "
                orderfilter &= tblOrderFilter
                If _FileHistoryDate > "" Then orderfilter &= "and DueDate >= #" & _FileHistoryDate & "#"
                orderfilter &= " order by stktrans.duedate"

                orderfilter = orderfilter.Replace("&", "^").Replace("<", "`")
                docSql$ = "f=getdatelist&db=" & _path & "\" & Db & "&selectsql = " & orderfilter & "&maxrecords=" & Trim(Str(Me.maxItems))

                If localServer = True Then
                    dxResult = GetSTAFunction(docSql)
                Else
                    dxResult = Await getAsyncDXData(docSql, _uploadURL)
                End If
                If Mid(dxResult, 1, 1) = "!" Then Throw New Exception(dxResult)

                If dxResult > "" Then

                    Dim dates() As String = dxResult.Split(",")

                    For i = 0 To dates.Length - 2

                        Await Task.Delay(100)

                        If i = 0 Then
                            RaiseEvent OptimiseDBEvent(database & " : Stktrans ALL ")
                            selectSQL = insertSQL & tblOrderFilter & " and duedate>= #" & dates(i) & "# and duedate <=#" & dates(i + 1) & "#"
                        Else
                            RaiseEvent OptimiseDBEvent(database & " : Stktrans ALL " & Str(totalItems))
                            selectSQL = insertSQL & tblOrderFilter & " and duedate> #" & dates(i) & "# and duedate <=#" & dates(i + 1) & "#"
                        End If

                        docSql = "f=updatesql&sql=" & selectSQL & "&lcn=" & _path & "&db=" & Db & "&serverip=&ownerLock=true"
                        If localServer = True Then
                            dxResult = GetSTAFunction(docSql)
                        Else
                            dxResult = Await getAsyncDXData(docSql, _uploadURL)
                        End If
                        If Mid(dxResult, 1, 1) = "!" Then Throw New Exception(dxResult)

                        totalItems += Me.maxItems
                    Next

                End If

                ' Rows due before the history date were skipped by all batches. Of those, only
                ' rows with FileStatus 'U' are copied here, in a single unbatched insert.
                If _FileHistoryDate > "" Then
                    selectSQL = "Insert Into Stktrans IN '" & _path & "\" & database & "'  SELECT  UID," & Mid(propXX, 5, Len(propXX) - 4) & " FROM [Stktrans] "
                    selectSQL &= " where Stktrans.duedate < #" & _FileHistoryDate & "#"
                    selectSQL &= " and Stktrans.FileStatus='U' And Not isnull(Stktrans.FileStatus)"

                    RaiseEvent OptimiseDBEvent(database & " : Stktrans UnPaid History")
                    docSql = "f=updatesql&sql=" & selectSQL & "&lcn=" & _path & "&db=" & Db & "&serverip=&ownerLock=true"
                    If localServer = True Then
                        dxResult = GetSTAFunction(docSql)
                    Else
                        dxResult = Await getAsyncDXData(docSql, _uploadURL)
                    End If
                    If Mid(dxResult, 1, 1) = "!" Then Throw New Exception(dxResult)

                    ' When Activated999 is set, older CO, SO, QT and BO rows whose status is not
                    ' 'U' or is Null are copied as well. Together with the insert above, this
                    ' covers every older row with these prefixes regardless of status.
                    If Activated999 = True Then
                        selectSQL = "Insert Into Stktrans IN '" & _path & "\" & database & "'  SELECT  UID," & Mid(propXX, 5, Len(propXX) - 4) & " FROM [Stktrans] "
                        selectSQL &= " where Stktrans.duedate < #" & _FileHistoryDate & "#"
                        selectSQL &= " and (ID like 'CO*' or ID like 'SO*' or ID like 'QT*' or ID like 'BO*') "
                        selectSQL &= " and (Stktrans.FileStatus<>'U' Or isnull(Stktrans.FileStatus)) "

                        RaiseEvent OptimiseDBEvent(database & " : Stktrans UnPaid History")
                        docSql = "f=updatesql&sql=" & selectSQL & "&lcn=" & _path & "&db=" & Db & "&serverip=&ownerLock=true"
                        If localServer = True Then
                            dxResult = GetSTAFunction(docSql)
                        Else
                            dxResult = Await getAsyncDXData(docSql, _uploadURL)
                        End If
                        If Mid(dxResult, 1, 1) = "!" Then Throw New Exception(dxResult)
                    End If


                End If

            Else
                ' Without reindexing, one SELECT * INTO creates the target table and copies every
                ' row whose ID sorts after '.', with no batching or history cutoff.
                selectSQL = "SELECT * INTO [Stktrans] IN '" & _path & "\" & database & "' FROM [Stktrans] where ID>'.'"

                RaiseEvent OptimiseDBEvent(database & " : Stktrans ALL")
                docSql = "f=updatesql&sql=" & selectSQL & "&lcn=" & _path & "&db=" & Db & "&serverip=&ownerLock=true"
                If localServer = True Then
                    dxResult = GetSTAFunction(docSql)
                Else
                    dxResult = Await getAsyncDXData(docSql, _uploadURL)
                End If
                If Mid(dxResult, 1, 1) = "!" Then Throw New Exception(dxResult)
            End If

        Catch ex As Exception
            ' The "!" prefix follows the same failure convention as the replies checked
            ' throughout, so callers can test errorMessage the same way.
            errorMessage = "!" & ex.Message
            Return False
        End Try

        ' Reached only when no request reply began with "!".
        Return True

    End Function

End Class
