' Copies the Pbstrans table from a source database into a target database in the optimise folder,
' either in one statement or in filtered, date-batched groups. Every step builds a parameter
' string and sends it either to NetObj.GetSTAFunction when localServer is set or to getAsyncDXData
' with _uploadURL. A reply whose first character is "!" is treated as an error and thrown. In
' split mode, the target table is first created with a core column set, and each later group adds
' its extra columns before inserting rows that use them. Progress is reported through
' OptimiseDBEvent, and failure is reported through errorMessage.
Option Compare Text

Imports System.Data.Odbc
Imports VeldaLor.p32Base


Partial Public Class OptimiseDatabase


    ''' <summary>
    ''' Returns True once every request has answered without a "!" reply. Any failure is caught
    ''' below and turned into False. When splitByType is False, the table is copied with a single
    ''' SELECT * INTO. When it is True, rows are copied as POS cash sales, invoice entry, workshop
    ''' invoices and all other IDs. Rows before the history date that are still unpaid are copied
    ''' afterwards.
    ''' </summary>
    Public Async Function optimisePbstrans(targetDB As String, sourceDB As String, splitByType As Boolean) As Task(Of Boolean)
        Try
            ' All database paths below are built as this folder plus a backslash and the database
            ' name, so sourceDB and targetDB are file names inside it.
            Dim optimiseFolder As String = DBLocation & "\optimise"
            Dim fieldList As String = ""
            ' Only feeds the progress text. It is raised by maxItems per batch rather than by the
            ' rows actually copied. With maxItems 500, the third batch reports " 1000", and Str
            ' adds the leading space.
            Dim recordCount As Double = 0
            Dim insertSQL As String = ""
            Dim rangeSQL As String = ""
            Dim sSQL As String = ""
            Dim whereSQL As String = ""
            Dim dateSQL As String
            Dim dateList() As String
            Dim I As Integer = 0

            ' Split mode depends on order. The table must exist before the first insert, and each
            ' group's extra columns must be added before that group's INSERT names them.
            If splitByType Then
                RaiseEvent OptimiseDBEvent("Reindexing : " & targetDB & " : Pbstrans.duedate")
                ' The event text names duedate, which is the column every later batch is ranged
                ' on. The result follows the same "!" error convention as the service replies.
                dxResult = Await rebuildUID(optimiseFolder, sourceDB, "pbstrans", True)
                If Mid(dxResult, 1, 1) = "!" Then Throw New Exception(dxResult)

                RaiseEvent OptimiseDBEvent("Preparing : " & targetDB & " : Stktrans")
                recordCount = 0
                fieldList = ""
                fieldList &= "ID,TrnType,CustCode,BillTo,Date,DueDate,OrderNo,InvNo,Reference,PackSlip,TaxNumber,Area,ToArea,BatchNo,"
                fieldList &= "Name,DelNme,"
                fieldList &= "SubTotal,Freight,Labour,SalesTax,GST,Total,Paid,UnPaid,Parts,TaxF,TaxG,TAXH,COGS,NSCOGS,Profit,"
                fieldList &= "PmtMethod,Tendered,Change,Terms,Received,"
                fieldList &= "EnteredFrom,OrderUserID,UserID,SalesMan,Message,EntryDate,DeptCode,"
                fieldList &= "Items,PbsTime,Note1,Ship,ShipDate,Arrival,Suspended,Internal,COReference,JobStatus,Status,CommRate, "
                fieldList &= "PrePayMents,ShiftNo,Rounding,PriorPayments,"
                fieldList &= "JobDescription, GLPosted,GLStatus,GLCode,GLCtrl,GLPresented,Period,Year,ABN, "
                fieldList &= "Disputed,Discount,PmtBatch,RefNote,Source,LastModified "
                ' Creates the target table through SELECT INTO with UID plus the core field list.
                ' It only selects rows whose ID is 'XXRECORD', so the table gets these columns
                ' and, unless such a row exists, no data.
                sSQL = "SELECT UID," & fieldList & " INTO [Pbstrans] IN '" & optimiseFolder & "\" & targetDB & "' FROM [Pbstrans] where ID ='XXRECORD'"
                param = "f=updatesql&sql=" & sSQL & "&lcn=" & optimiseFolder & "&db=" & sourceDB & "&serverip=&ownerLock=true"
                ' The same param goes to a synchronous local call or to an awaited remote call.
                ' Both return a string that is checked for a leading "!".
                If localServer Then
                    dxResult = NetObj.GetSTAFunction(param)
                Else
                    dxResult = Await getAsyncDXData(param, _uploadURL)
                End If
                If Mid(dxResult, 1, 1) = "!" Then Throw New Exception(dxResult)

                ' Point of sale cash sales
                RaiseEvent OptimiseDBEvent(targetDB & " : Preparing Pbstrans POS ")
                ' Uses UID plus the same fieldList that created the table, so the SELECT columns
                ' line up with the target. The trailing space in fieldList keeps "FROM" separate.
                insertSQL = "Insert Into Pbstrans In '" & optimiseFolder & "\" & targetDB & "' SELECT "
                insertSQL = insertSQL & "UID," & fieldList
                insertSQL &= "FROM [pbstrans] "
                ' POS cash sales are IE-prefixed rows entered from POS for the cash customer with
                ' no Drawer. The IE group below takes the POS rows whose customer differs or whose
                ' Drawer is set.
                whereSQL = "Where ID Like 'IE*' and EnteredFrom='POS' and (CustCode='" & CashCust & "' and Drawer is null) "
                dateSQL = "Select Pbstrans.duedate FROM [Pbstrans] "
                dateSQL &= whereSQL
                ' Under Option Compare Text this is a non-empty test. When a history date is set,
                ' the date list starts at that date, so the range batches skip older rows.
                If _FileHistoryDate > "" Then
                    dateSQL = dateSQL & "and DueDate >= #" & _FileHistoryDate & "#"
                End If
                dateSQL &= " order by pbstrans.duedate"
                ' The date query is embedded in an ampersand-separated parameter string. A raw "&"
                ' would split the parameter, so "&" and "<" are swapped for other characters here.
                ' The "<>" in later filters becomes "`>". The rangeSQL sent through updatesql is
                ' not altered this way.
                dateSQL = dateSQL.Replace("&", "^").Replace("<", "`")
                ' Str gives a leading space for a non-negative number, and Trim removes it.
                ' maxrecords tells getdatelist how many records each returned date step should
                ' cover.
                param = "f=getdatelist&db=" & optimiseFolder & "\" & sourceDB & "&selectsql = " & dateSQL & "&maxrecords=" & Trim(Str(maxItems))
                If localServer Then
                    dxResult = NetObj.GetSTAFunction(param)
                Else
                    dxResult = Await getAsyncDXData(param, _uploadURL)
                End If
                If Mid(dxResult, 1, 1) = "!" Then Throw New Exception(dxResult)
                ' An empty reply means no matching dates, so this group copies nothing and the
                ' next group starts.
                If dxResult > "" Then
                    dateList = dxResult.Split(","c)
                    For I = 0 To dateList.Length - 2
                        ' Adds a 100 ms awaited pause before each batch request. A list of n dates
                        ' therefore takes at least (n-1)×100 ms in delays alone.
                        Await Task.Delay(100)
                        If I = 0 Then
                            RaiseEvent OptimiseDBEvent(targetDB & " : Pbstrans POS ")
                            ' The first range includes its lower date with >=. Later ranges use >
                            ' so rows on a shared boundary date are copied only once. For d1,d2,d3
                            ' this gives [d1,d2] then (d2,d3]. whereSQL carries no history-date
                            ' test, because the dates already start at or after it.
                            rangeSQL = insertSQL & whereSQL & "  and duedate>= #" & dateList(I) & "# and duedate <=#" & dateList(I + 1) & "#"
                        Else
                            RaiseEvent OptimiseDBEvent(targetDB & " : Pbstrans POS " & Str(recordCount))
                            ' Progress is reported before the batch runs, so the count shown
                            ' covers the batches already sent.
                            rangeSQL = insertSQL & whereSQL & "  and duedate> #" & dateList(I) & "# and duedate <=#" & dateList(I + 1) & "#"
                        End If
                        param = "f=updatesql&sql=" & rangeSQL & "&lcn=" & optimiseFolder & "&db=" & sourceDB & "&serverip=&ownerLock=true"
                        If localServer Then
                            dxResult = NetObj.GetSTAFunction(param)
                        Else
                            dxResult = Await getAsyncDXData(param, _uploadURL)
                        End If
                        If Mid(dxResult, 1, 1) = "!" Then Throw New Exception(dxResult)
                        ' Counts one full maxItems per batch whether or not the range held that
                        ' many rows.
                        recordCount += maxItems
                    Next
                End If

                ' Invoice entry
                RaiseEvent OptimiseDBEvent(targetDB & " : Preparing Pbstrans IE ")
                recordCount = 0
                fieldList = ""
                fieldList &= "Address1,Address2,Address3, DelAd1, DelAd2,DelAd3, Courier, Cartons,ConNote,Weight,InvoicedBy,PackedBy,CheckedBy,CashDiscRate,CashDiscAmount, "
                fieldList &= "CommAmount, Note2,Note3,Note4,LastPdAmt, LastPaid, ChequeNo,PayDays,PayDate,RetailTax,Drawer, Bank,Branch"
                ' Adds the IE-only columns, defined as in the source table, to the target
                ' Pbstrans. The INSERT below names them, so it relies on this call succeeding
                ' first.
                param = "f=addtablefields&fromDB=" & optimiseFolder & "\" & sourceDB & "&toDB=" & optimiseFolder & "\" & targetDB & "&tableName=Pbstrans&fieldNames=" & fieldList
                If localServer Then
                    dxResult = NetObj.GetSTAFunction(param)
                Else
                    dxResult = Await getAsyncDXData(param, _uploadURL)
                End If
                If Mid(dxResult, 1, 1) = "!" Then Throw New Exception(dxResult)

                insertSQL = ""
                ' The column list is written out in full rather than reusing fieldList. It is the
                ' core set plus the columns just added, and it must name only columns that now
                ' exist in the target.
                insertSQL = insertSQL & "Insert Into Pbstrans IN '" & optimiseFolder & "\" & targetDB & "'  SELECT "
                insertSQL &= "UID,ID,TrnType,CustCode,BillTo,Date,DueDate,OrderNo,InvNo,Reference,PackSlip,TaxNumber,Area,ToArea,BatchNo,"
                insertSQL &= "Name,DelNme,"
                insertSQL &= "Address1,Address2,Address3,DelAd1,DelAd2,DelAd3,"
                insertSQL &= "SubTotal,Freight,Labour,SalesTax,GST,Total,Paid,UnPaid,Parts,TaxF,TaxG,TAXH,COGS,NSCOGS,Profit,"
                insertSQL &= "PmtMethod,Tendered,Change,Terms,Received,"
                insertSQL &= "EnteredFrom,OrderUserID,UserID,SalesMan,Message,EntryDate,DeptCode,"
                insertSQL &= "Items,PbsTime,Note1,Ship,ShipDate,Arrival,Suspended,Internal,COReference,JobStatus,Status,CommRate, "
                insertSQL &= "PrePayMents,ShiftNo,Rounding,PriorPayments,"
                insertSQL &= "Courier,Cartons,ConNote,Weight,InvoicedBy,PackedBy,CheckedBy,"
                insertSQL &= "CashDiscRate,CashDiscAmount,CommAmount,Note2,Note3,Note4,"
                insertSQL &= "LastPdAmt,LastPaid,ChequeNo,PayDays,PayDate,RetailTax,"
                insertSQL &= "Drawer,Bank,Branch,"
                insertSQL &= "JobDescription,GLPosted,GLStatus,GLCode,GLCtrl,GLPresented,Period,Year,ABN, "
                insertSQL &= "Disputed,Discount,PmtBatch,RefNote,Source,LastModified "
                insertSQL &= "FROM [pbstrans] "
                ' Covers IE, CG and CT IDs that were entered from IE, or entered from POS for a
                ' non-cash customer or with a Drawer. POS cash rows with IE IDs were taken by the
                ' previous group.
                whereSQL = "Where (ID Like 'IE*' or ID Like 'CG*' or ID Like 'CT*') and (EnteredFrom ='IE' or (EnteredFrom='POS' and (CustCode<>'" & CashCust & "' or Drawer is Not null) ) ) "
                dateSQL = "Select Pbstrans.duedate FROM [Pbstrans] "
                dateSQL &= whereSQL
                If _FileHistoryDate > "" Then
                    dateSQL = dateSQL & " and DueDate >= #" & _FileHistoryDate & "#"
                End If
                dateSQL &= " order by pbstrans.duedate"
                dateSQL = dateSQL.Replace("&", "^").Replace("<", "`")
                param = "f=getdatelist&db=" & optimiseFolder & "\" & sourceDB & "&selectsql = " & dateSQL & "&maxrecords=" & Trim(Str(maxItems))
                If localServer Then
                    dxResult = NetObj.GetSTAFunction(param)
                Else
                    dxResult = Await getAsyncDXData(param, _uploadURL)
                End If
                If Mid(dxResult, 1, 1) = "!" Then Throw New Exception(dxResult)
                If dxResult > "" Then
                    dateList = dxResult.Split(","c)
                    For I = 0 To dateList.Length - 2
                        Await Task.Delay(100)
                        If I = 0 Then
                            RaiseEvent OptimiseDBEvent(targetDB & " : Pbstrans IE ")
                            rangeSQL = insertSQL & whereSQL & " and duedate>= #" & dateList(I) & "# and duedate <=#" & dateList(I + 1) & "#"
                        Else
                            RaiseEvent OptimiseDBEvent(targetDB & " : Pbstrans IE " & Str(recordCount))
                            rangeSQL = insertSQL & whereSQL & " and duedate> #" & dateList(I) & "# and duedate <=#" & dateList(I + 1) & "#"
                        End If
                        param = "f=updatesql&sql=" & rangeSQL & "&lcn=" & optimiseFolder & "&db=" & sourceDB & "&serverip=&ownerLock=true"
                        If localServer Then
                            dxResult = NetObj.GetSTAFunction(param)
                        Else
                            dxResult = Await getAsyncDXData(param, _uploadURL)
                        End If
                        If Mid(dxResult, 1, 1) = "!" Then Throw New Exception(dxResult)
                        recordCount += maxItems
                    Next
                End If

                ' Workshop invoices
                RaiseEvent OptimiseDBEvent(targetDB & " : Preparing Pbstrans WI ")
                recordCount = 0
                fieldList = ""
                fieldList &= "JobNo,Kilometers,OtherCost,AgentCost,Duty,Mech1,MechHr1,Mech2,MechHr2,Mech3,MechHr3,Mech4,MechHr4,"
                fieldList &= "WSPrintParts,WSPrintPartQty,WSPrintLabHours,WSPrintLineTotals, WSPrintServiceNotes,JobHours,Picked,Packed"
                ' Adds the workshop columns so that the INSERT below, which names JobNo, the
                ' mechanic fields and the WSPrint fields, has matching target columns.
                param = "f=addtablefields&fromDB=" & optimiseFolder & "\" & sourceDB & "&toDB=" & optimiseFolder & "\" & targetDB & "&tableName=Pbstrans&fieldNames=" & fieldList
                If localServer Then
                    dxResult = NetObj.GetSTAFunction(param)
                Else
                    dxResult = Await getAsyncDXData(param, _uploadURL)
                End If
                If Mid(dxResult, 1, 1) = "!" Then Throw New Exception(dxResult)

                insertSQL = ""
                insertSQL = insertSQL & "Insert Into Pbstrans IN '" & optimiseFolder & "\" & targetDB & "' SELECT "
                insertSQL &= "UID,ID,TrnType,CustCode,BillTo,Date,DueDate,OrderNo,InvNo,Reference,PackSlip,TaxNumber,Area,ToArea,BatchNo,"
                insertSQL &= "Name,Address1,Address2,Address3,DelNme,DelAd1,DelAd2,DelAd3,"
                insertSQL &= "SubTotal,Freight,Labour,SalesTax,GST,Total,Paid,UnPaid,Parts,TaxF,TaxG,TAXH,COGS,NSCOGS,Profit,RetailTax,"
                insertSQL &= "LastPdAmt,LastPaid,ChequeNo,PmtMethod,Tendered,Change,PayDays,PayDate,Terms,Received,"
                insertSQL &= "EnteredFrom,OrderUserID,UserID,SalesMan,Message,EntryDate,DeptCode,"
                insertSQL &= "Items,PbsTime,Note1,Ship,ShipDate,Arrival,Suspended,Internal,COReference,JobStatus,Status,CommRate, "
                insertSQL &= "PrePayMents,ShiftNo,Rounding,PriorPayments,"
                insertSQL &= "Courier,Cartons,ConNote,Weight,InvoicedBy,PackedBy,CheckedBy,"
                insertSQL &= "CashDiscRate,CashDiscAmount,CommAmount,Note2,Note3,Note4,"
                insertSQL &= "JobNo,Kilometers,OtherCost,AgentCost,Duty,Mech1,Mech2,Mech3,Mech4,MechHr1,MechHr2,MechHr3,MechHr4,"
                insertSQL &= "WSPrintParts,WSPrintPartQty,WSPrintLabHours,WSPrintLineTotals,WSPrintServiceNotes,"
                insertSQL &= "JobDescription,JobHours,Picked,Packed, "
                insertSQL &= "GLPosted,GLStatus,GLCode,GLCtrl,GLPresented,Period,Year,ABN, "
                insertSQL &= "Drawer,Bank,Branch,Disputed,Discount,PmtBatch,RefNote,Source,LastModified "
                insertSQL &= "FROM [pbstrans] "
                ' Takes IE, CG and CT IDs whose EnteredFrom is neither IE nor POS, including rows
                ' where it is null. The Null test is needed because the <> comparisons do not
                ' match a null EnteredFrom.
                whereSQL = "Where (ID Like 'IE*' or ID Like 'CG*' or ID Like 'CT*') and ((EnteredFrom<>'IE' and EnteredFrom<>'POS') or EnteredFrom is Null) "
                dateSQL = "Select Pbstrans.duedate FROM [Pbstrans] "
                dateSQL &= whereSQL
                If _FileHistoryDate > "" Then
                    dateSQL = dateSQL & "and DueDate >= #" & _FileHistoryDate & "#"
                End If
                dateSQL &= " order by pbstrans.duedate"
                dateSQL = dateSQL.Replace("&", "^").Replace("<", "`")
                param = "f=getdatelist&db=" & optimiseFolder & "\" & sourceDB & "&selectsql = " & dateSQL & "&maxrecords=" & Trim(Str(maxItems))
                If localServer Then
                    dxResult = NetObj.GetSTAFunction(param)
                Else
                    dxResult = Await getAsyncDXData(param, _uploadURL)
                End If
                If Mid(dxResult, 1, 1) = "!" Then Throw New Exception(dxResult)
                If dxResult > "" Then
                    dateList = dxResult.Split(","c)
                    For I = 0 To dateList.Length - 2
                        Await Task.Delay(100)
                        If I = 0 Then
                            RaiseEvent OptimiseDBEvent(targetDB & " : Pbstrans WI ")
                            rangeSQL = insertSQL & whereSQL & " and duedate>= #" & dateList(I) & "# and duedate <=#" & dateList(I + 1) & "#"
                        Else
                            RaiseEvent OptimiseDBEvent(targetDB & " : Pbstrans WI " & Str(recordCount))
                            rangeSQL = insertSQL & whereSQL & " and duedate> #" & dateList(I) & "# and duedate <=#" & dateList(I + 1) & "#"
                        End If
                        param = "f=updatesql&sql=" & rangeSQL & "&lcn=" & optimiseFolder & "&db=" & sourceDB & "&serverip=&ownerLock=true"
                        If localServer Then
                            dxResult = NetObj.GetSTAFunction(param)
                        Else
                            dxResult = Await getAsyncDXData(param, _uploadURL)
                        End If
                        If Mid(dxResult, 1, 1) = "!" Then Throw New Exception(dxResult)
                        recordCount += maxItems
                    Next
                End If

                ' All other transactions
                RaiseEvent OptimiseDBEvent(targetDB & " : Preparing Pbstrans ALL ")
                ' "ALL" is passed as the field list so that the target gains the remaining source
                ' columns. The SELECT below uses the source's complete field list and needs every
                ' one of them.
                fieldList = "ALL"
                param = "f=addtablefields&fromDB=" & optimiseFolder & "\" & sourceDB & "&toDB=" & optimiseFolder & "\" & targetDB & "&tableName=Pbstrans&fieldNames=" & fieldList
                If localServer Then
                    dxResult = NetObj.GetSTAFunction(param)
                Else
                    dxResult = Await getAsyncDXData(param, _uploadURL)
                End If
                If Mid(dxResult, 1, 1) = "!" Then Throw New Exception(dxResult)

                param = "f=getfieldlist&lcn=" & optimiseFolder & "&db=" & sourceDB & "&tblname=pbstrans&addUID=true"
                ' Always goes through getAsyncDXData, even when localServer is set. With
                ' addUID=true, the reply is the source table's field list and is also reused for
                ' the history inserts.
                fieldList = Await getAsyncDXData(param, _uploadURL)
                If Mid(fieldList, 1, 1) = "!" Then Throw New Exception(fieldList)

                recordCount = 0
                insertSQL = ""
                ' Drops the first four characters of the field list and prefixes UID explicitly.
                ' This assumes the list begins with a four-character entry. For example,
                ' "UID,ID,TrnType" becomes "ID,TrnType", and then "UID,ID,TrnType".
                insertSQL = insertSQL & "Insert Into Pbstrans IN '" & optimiseFolder & "\" & targetDB & "' SELECT UID," & Mid(fieldList, 5, Len(fieldList) - 4) & " FROM [pbstrans] "
                ' Everything whose ID does not start with IE, CG or CT goes here, so by ID prefix
                ' it complements the three earlier groups.
                whereSQL = "Where (ID Not Like 'IE*' and  ID Not Like 'CG*' and  ID not Like 'CT*' )"
                dateSQL = "Select Pbstrans.duedate FROM [Pbstrans] "
                dateSQL &= whereSQL
                If _FileHistoryDate > "" Then
                    dateSQL = dateSQL & "and DueDate >= #" & _FileHistoryDate & "#"
                End If
                dateSQL &= " order by pbstrans.duedate"
                dateSQL = dateSQL.Replace("&", "^").Replace("<", "`")
                param = "f=getdatelist&db=" & optimiseFolder & "\" & sourceDB & "&selectsql = " & dateSQL & "&maxrecords=" & Trim(Str(maxItems))
                If localServer Then
                    dxResult = NetObj.GetSTAFunction(param)
                Else
                    dxResult = Await getAsyncDXData(param, _uploadURL)
                End If
                If Mid(dxResult, 1, 1) = "!" Then Throw New Exception(dxResult)
                If dxResult > "" Then
                    dateList = dxResult.Split(","c)
                    For I = 0 To dateList.Length - 2
                        Await Task.Delay(100)
                        If I = 0 Then
                            RaiseEvent OptimiseDBEvent(targetDB & " : Pbstrans ALL ")
                            rangeSQL = insertSQL & whereSQL & " and duedate>= #" & dateList(I) & "# and duedate <=#" & dateList(I + 1) & "#"
                        Else
                            RaiseEvent OptimiseDBEvent(targetDB & " : Pbstrans ALL " & Str(recordCount))
                            rangeSQL = insertSQL & whereSQL & " and duedate> #" & dateList(I) & "# and duedate <=#" & dateList(I + 1) & "#"
                        End If
                        param = "f=updatesql&sql=" & rangeSQL & "&lcn=" & optimiseFolder & "&db=" & sourceDB & "&serverip=&ownerLock=true"
                        If localServer Then
                            dxResult = NetObj.GetSTAFunction(param)
                        Else
                            dxResult = Await getAsyncDXData(param, _uploadURL)
                        End If
                        If Mid(dxResult, 1, 1) = "!" Then Throw New Exception(dxResult)
                        recordCount += maxItems
                    Next
                End If

                ' Unpaid history and open orders before the history date
                If _FileHistoryDate > "" Then
                    ' The range batches only covered dates from _FileHistoryDate onward. This
                    ' single, unbatched insert adds older rows whose Unpaid is non-zero and not
                    ' null.
                    sSQL = "Insert INTO [Pbstrans] IN '" & optimiseFolder & "\" & targetDB & "' Select UID," & Mid(fieldList, 5, Len(fieldList) - 4)
                    sSQL = sSQL & " FROM [Pbstrans] where DueDate <#" & _FileHistoryDate & "# and (Unpaid<>0 and not isnull(PbsTrans.unpaid)) "
                    ' With Activated999 set, CO, SO and QT transaction types are left out of this
                    ' insert. The next statement copies rows whose IDs start CO, SO or QT before
                    ' the history date.
                    If Activated999 Then
                        sSQL &= " and (Pbstrans.Trntype<>'CO' and Pbstrans.Trntype<>'SO' and Pbstrans.Trntype<>'QT') "
                    End If
                    RaiseEvent OptimiseDBEvent(targetDB & " : Pbstrans UnPaid History")
                    param = "f=updatesql&sql=" & sSQL & "&lcn=" & optimiseFolder & "&db=" & sourceDB & "&serverip=&ownerLock=true"
                    If localServer Then
                        dxResult = NetObj.GetSTAFunction(param)
                    Else
                        dxResult = Await getAsyncDXData(param, _uploadURL)
                    End If
                    If Mid(dxResult, 1, 1) = "!" Then Throw New Exception(dxResult)

                    ' Copies the older CO, SO and QT ID rows regardless of Unpaid, again as one
                    ' statement rather than in date batches.
                    If Activated999 Then
                        sSQL = "Insert INTO [Pbstrans] IN '" & optimiseFolder & "\" & targetDB & "' Select UID," & Mid(fieldList, 5, Len(fieldList) - 4)
                        sSQL = sSQL & " FROM [Pbstrans] where DueDate <#" & _FileHistoryDate & "# and (ID like 'CO*' or ID like 'SO*' or ID like 'QT*')"
                        RaiseEvent OptimiseDBEvent(targetDB & " : Pbstrans Orders")
                        param = "f=updatesql&sql=" & sSQL & "&lcn=" & optimiseFolder & "&db=" & sourceDB & "&serverip=&ownerLock=true"
                        If localServer Then
                            dxResult = NetObj.GetSTAFunction(param)
                        Else
                            dxResult = Await getAsyncDXData(param, _uploadURL)
                        End If
                        If Mid(dxResult, 1, 1) = "!" Then Throw New Exception(dxResult)
                    End If
                End If
            Else
                ' Non-split mode copies every column and creates the target table in one
                ' statement. It takes only rows whose ID compares greater than '.' in the
                ' database's own comparison, which Option Compare Text does not affect.
                sSQL = "SELECT * INTO [Pbstrans] IN '" & optimiseFolder & "\" & targetDB & "' FROM [Pbstrans] where ID>'.'"
                RaiseEvent OptimiseDBEvent(targetDB & " : Pbstrans ALL")
                param = "f=updatesql&sql=" & sSQL & "&lcn=" & optimiseFolder & "&db=" & sourceDB & "&serverip=&ownerLock=true"
                If localServer Then
                    dxResult = NetObj.GetSTAFunction(param)
                Else
                    dxResult = Await getAsyncDXData(param, _uploadURL)
                End If
                If Mid(dxResult, 1, 1) = "!" Then Throw New Exception(dxResult)
            End If

            ' Reached only when every request in the chosen path replied without a leading "!".
            Return True
        Catch ex As Exception
            ' Stores the message with a "!" prefix, the same error marker checked on every service
            ' reply. The exception itself is not rethrown, so the False result is the only signal.
            errorMessage = "!" & ex.Message
            Return False
        End Try
    End Function


    End Class
