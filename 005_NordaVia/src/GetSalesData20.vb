''' <summary>
''' Sends a store's sales to a remote web service in two passes over local DAO databases: one for
''' line-level product sales and one for invoice-level summary sales. sendStktransSales asks the
''' server for the highest batch it already holds. It then rebuilds the PartSales and PartCOGS
''' totals of newer Pbstrans rows from their Stktrans lines and stores the resulting batch range in
''' the shared firstPbstransBatchNo and lastPbstransBatchNo values. sendPbstransSales reads that
''' same range, so it must run after sendStktransSales. Both methods join fields with "~_" and
''' records with "~|", send chunks of up to 1000 records, and stop at the first reply other than
''' "Success".
''' </summary>
Public Class GetSalesData20
    Dim DBEngine As New DAO.DBEngine
    Dim Pbsdb As DAO.Database
    Dim Pbodb As DAO.Database
    ''' <summary>
    ''' Web service proxy; each send method sets its Url from ServerIP before the first call.
    ''' </summary>
    Dim pws As New peachonlinewebserver360.Online
    ''' <summary>
    ''' Filled by the retry helpers with the last exception text when every attempt fails, and
    ''' cleared at the start of each helper call; callers read it right after a False result.
    ''' </summary>
    Dim errorMessage As String = ""
    ''' <summary>
    ''' Rebuilds per-invoice sales and cost totals from stock lines, then uploads the stock lines
    ''' themselves; the batch range it leaves behind drives sendPbstransSales.
    ''' </summary>
    Friend Sub sendStktransSales()
        pws.Url = "http://" & ServerIP & "/peachonlineserver/Online.asmx"

        Dim firstRecord As Object
        Dim resultx As String = ""
        Dim activated999 As Boolean
        Dim partCode As String
        ' Chunk size: a web call is made every time this many records are collected.
        Dim maxRecords As Double = 1000
        Dim stockErrorFlag As Boolean
        Dim stkId As String
        stkId = ""
        stockErrorFlag = False
        Try
            ' Both databases are opened, but the activated999 flag read below decides which one
            ' supplies Pbstrans and Stktrans; Info, BusInfo, Product and Customer always come from
            ' PBS.
            Pbsdb = DBEngine.OpenDatabase(DBLocation & "\PBS.Mdb", False, False, ";pwd=" & dbPwd)
            Pbodb = DBEngine.OpenDatabase(DBLocation & "\PBO.Mdb", False, False, ";pwd=" & dbPwd)
            Dim InfoTbl As DAO.Recordset = Pbsdb.OpenRecordset("Info")
            Dim pbsTbl As DAO.Recordset = Pbsdb.OpenRecordset("PbsInfo")
            Dim busTbl As DAO.Recordset = Pbsdb.OpenRecordset("BusInfo")
            activated999 = busTbl.Fields("activated999").Value
            Dim productTbl As DAO.Recordset = Pbsdb.OpenRecordset("Product")
            productTbl.Index = "Part"
            Dim custTbl As DAO.Recordset = Pbsdb.OpenRecordset("Customer")
            custTbl.Index = "CustCode"
            Dim pbsDateValue As Date = #12:00:00 AM#
            ' The field is concatenated with "" and converted to Date, so an empty or unparsable
            ' value throws and is reported by the Catch below.
            pbsDateValue = InfoTbl.Fields("PbsDate").Value & ""

            Dim PbsDateTT As Date = pbsDateValue
            PbsDate = pbsDateValue.ToString("dd/MMM/yyyy")
            Dim totalRecords As Integer = 0
            Dim salesStatement As String = ""

            SendStats.txtStatus.AppendText("# Product Transactions:")
            Dim custCode As String
            Dim lastBatchNo As Double = 0
            Dim ds As New DataSet()
            Dim cmd As String = "Select top 1 BatchNo, Date from SummaryTrans where StoreCode ='" & StoreCode & "' Order By BatchNo Desc"
            ' Asks the server for this store's highest already-received BatchNo, so only newer
            ' batches are processed.
            ds = pws.GetCDS(cmd, "DetailTrans", ServerLocation, "BradeZaStats.mdb")
            ' A DataSetName longer than 20 characters is treated as an error text from the
            ' service; it is thrown with a "!" prefix and reported as ERROR (B).
            If Len(ds.DataSetName) > 20 Then
                Throw New Exception("!" & ds.DataSetName)
            End If
            ' With no row the last batch stays 0, so every batch that passes the date filter
            ' qualifies.
            If ds.Tables(0).Rows.Count > 0 Then
                lastBatchNo = Val(ds.Tables(0).Rows(0).Item("BatchNo"))
            End If
            ' The cutoff is three months before PbsDate, moved to the first of that month: the two
            ' day digits of the "dd/MMM/yyyy" string are overwritten with "01", so the 17th of a
            ' month becomes the 1st of the month three months earlier.
            Dim saveLastMonth As Date = DateAdd(DateInterval.Month, -3, PbsDateTT)
            Dim saveLastMonthString As String = saveLastMonth.ToString("dd/MMM/yyyy")
            Mid(saveLastMonthString, 1, 2) = "01"
            salesStatement = "Select top " & maxRecordsToSend & " ID, PartSales, PartCOGS, DueDate, UID,BatchNo from pbstrans "
            salesStatement = salesStatement & "where BatchNo > " & lastBatchNo
            salesStatement = salesStatement & " and DueDate >=#" & saveLastMonthString & "#"
            salesStatement = salesStatement & " and (ID Like 'IE*') and (Enteredfrom = 'POS' OR Enteredfrom = 'WI' OR Enteredfrom = 'IE') "
            salesStatement = salesStatement & " ORDER BY BatchNo "
            Dim summaryTrans2Tbl As DAO.Recordset
            Dim checkExist As DAO.Recordset
            If activated999 Then
                summaryTrans2Tbl = Pbodb.OpenRecordset(salesStatement)
            Else
                summaryTrans2Tbl = Pbsdb.OpenRecordset(salesStatement)
            End If
            ' An empty batch range unless new batches are found below.
            firstPbstransBatchNo = lastBatchNo + 1
            lastPbstransBatchNo = lastBatchNo
            ' DAO reports a nonzero RecordCount whenever rows exist, which is enough for this
            ' test.
            If summaryTrans2Tbl.RecordCount > 0 Then
                ' Moving to the last row and back makes DAO populate the recordset fully before it
                ' is walked.
                summaryTrans2Tbl.MoveLast()
                summaryTrans2Tbl.MoveFirst()
                ' Rows are ordered by BatchNo, so the first row gives the lowest new batch and the
                ' last row visited gives the highest.
                firstPbstransBatchNo = Val(summaryTrans2Tbl.Fields("BatchNo").Value & "")
                firstRecord = 0
                ' Zeroes the totals of every new Pbstrans row so the loop further down rebuilds
                ' them from scratch; a rerun over the same batches therefore does not double them.
                While Not summaryTrans2Tbl.EOF
                    EditRec(summaryTrans2Tbl)
                    summaryTrans2Tbl.Fields("PartSales").Value = 0
                    summaryTrans2Tbl.Fields("PartCOGS").Value = 0
                    UpdateRec(summaryTrans2Tbl)
                    firstRecord += 1
                    lastPbstransBatchNo = Val(summaryTrans2Tbl.Fields("BatchNo").Value & "")
                    summaryTrans2Tbl.MoveNext()
                End While
            End If
            summaryTrans2Tbl.Close()
            salesStatement = ""
            ' Selects the stock lines whose batches fall in the range just found, ordered by UID,
            ' restricted to the same ID pattern and sources as the header query.
            salesStatement = "Select UID, ID, Part, DueDate, Invno, Reference, Lne, Supp, PreTaxPrice, FOB, Cost, BatchNo, Enteredfrom, PromoLine from Stktrans "
            salesStatement = salesStatement & "where BatchNo >= " & firstPbstransBatchNo
            salesStatement = salesStatement & "and  BatchNo <= " & lastPbstransBatchNo
            salesStatement = salesStatement & "  and (ID Like 'IE*') "
            salesStatement = salesStatement & "and (Enteredfrom = 'POS' OR Enteredfrom = 'WI' OR Enteredfrom = 'IE') and (Part > '.') Order By UID"
            Dim StktransTbl As DAO.Recordset
            If activated999 Then
                StktransTbl = Pbodb.OpenRecordset(salesStatement)
            Else
                StktransTbl = Pbsdb.OpenRecordset(salesStatement)
            End If
            ' Leaving here still runs the Finally block, which closes both databases.
            If StktransTbl.RecordCount = 0 Then
                SendStats.txtStatus.AppendText(vbCrLf & " - Nothing to send..." & vbCrLf)
                Exit Sub
            End If
            ' The full count is needed in xTotal to detect the final, partial chunk.
            StktransTbl.MoveLast()
            StktransTbl.MoveFirst()
            Dim xTotal As Integer = StktransTbl.RecordCount

            Dim i As Object = 0
            Dim x As Integer = 0
            Dim lastRecord As Integer = 0
            Dim totalFields As Integer = StktransTbl.Fields.Count
            Dim fields(14) As String
            ' Holds one chunk of up to maxRecords joined lines; indices 0 to 999 for the default
            ' of 1000.
            Dim records(maxRecords - 1) As String
            Dim mycustomerType As Object = 0
            Application.DoEvents()
            Dim sendOkay As Boolean = False

            If activated999 Then
                ' The variable is reused as a table-type recordset on Pbstrans with the ID index,
                ' which Seek requires.
                summaryTrans2Tbl = Pbodb.OpenRecordset("Pbstrans")
            Else
                summaryTrans2Tbl = Pbsdb.OpenRecordset("Pbstrans")
            End If
            summaryTrans2Tbl.Index = "ID"


            ' x counts every line read; i counts lines in the current chunk and is reset to 0
            ' after each send.
            While Not StktransTbl.EOF
                x += 1
                i += 1
                Dim Barcode As String = ""
                Dim OEM As String = ""
                ' An unknown part leaves Barcode and OEM empty instead of failing the line.
                productTbl.Seek("=", Trim(StktransTbl.Fields("Part").Value & ""))
                If Not productTbl.NoMatch Then
                    Barcode = Trim(productTbl.Fields("Barcode").Value & "")
                    OEM = Trim(productTbl.Fields("OEM").Value & "")
                End If
                Dim promo As String = ""
                If StktransTbl.Fields("PromoLine").Value = True Then
                    promo = "P"
                End If

                Dim customerType = "1"
                stkId = StktransTbl.Fields("ID").Value
                ' Each stock line adds its extended amounts to the Pbstrans row with the same ID.
                ' For example, PreTaxPrice 12.50 with Supp 4 adds 50 to PartSales, and Cost 8 with
                ' Supp 4 adds 32 to PartCOGS.
                summaryTrans2Tbl.Seek("=", StktransTbl.Fields("ID").Value & "")
                If Not summaryTrans2Tbl.NoMatch Then
                    Dim saved As Boolean = EditRec(summaryTrans2Tbl)
                    If saved Then
                        Dim salesTotal As Double = Val(summaryTrans2Tbl.Fields("PartSales").Value & "")
                        Dim cogsTotal As Double = Val(summaryTrans2Tbl.Fields("PartCOGS").Value & "")

                        summaryTrans2Tbl.Fields("PartSales").Value = salesTotal + (Val(StktransTbl.Fields("PreTaxPrice").Value & "") * Val(StktransTbl.Fields("Supp").Value & ""))
                        summaryTrans2Tbl.Fields("PartCOGS").Value = cogsTotal + (Val(StktransTbl.Fields("Cost").Value & "") * Val(StktransTbl.Fields("Supp").Value & ""))
                        saved = UpdateRec(summaryTrans2Tbl)
                    End If
                    ' A failed edit or update is only logged; the line is still sent to the
                    ' server.
                    If Not saved Then
                        SendStats.txtStatus.AppendText("# " & stkId & " - Not saved to Pbstrans: " & errorMessage)
                        WriteLog("# " & Trim(stkId) & " - Not saved to Pbstrans: " & errorMessage, True)
                    End If
                Else
                    SendStats.txtStatus.AppendText("# " & StktransTbl.Fields("ID").Value & "" & " - Missing from Pbstrans")
                    WriteLog("# " & Trim(StktransTbl.Fields("ID").Value & "") & " - Missing from Pbstrans", True)

                End If
                customerType = "1"

                ' Customers flagged "T" are sent as type "2"; unknown or other customers stay "1".
                custTbl.Seek("=", StktransTbl.Fields("Reference").Value & "")
                If Not custTbl.NoMatch Then
                    If UCase(Trim(custTbl.Fields("CustomerType").Value & "")) = "T" Then
                        customerType = "2"
                    End If
                End If

                ' An empty or invalid DueDate throws here; the Catch message then includes stkId
                ' to identify the line.
                Dim serverDate As Date = Trim(StktransTbl.Fields("DueDate").Value & "")
                fields(0) = StoreCode
                fields(1) = serverDate.ToString("dd/MMM/yyyy")
                fields(2) = Trim(StktransTbl.Fields("InvNo").Value & "")
                fields(3) = customerType
                fields(4) = Trim(StktransTbl.Fields("Lne").Value & "")
                fields(5) = Trim(StktransTbl.Fields("Part").Value & "")
                fields(6) = Barcode
                fields(7) = Trim(StktransTbl.Fields("Supp").Value & "")
                fields(8) = Val(StktransTbl.Fields("PreTaxPrice").Value & "")
                fields(9) = Val(StktransTbl.Fields("FOB").Value & "")
                fields(10) = Val(StktransTbl.Fields("Cost").Value & "")
                fields(11) = promo
                fields(12) = OEM
                fields(13) = Val(StktransTbl.Fields("BatchNo").Value & "")
                records(i - 1) = String.Join("~_", fields)

                ' With xTotal = 2500, sends happen at x = 1000, x = 2000, and x = 2500; the last
                ' send holds i = 500 records.
                If i = maxRecords Or x = xTotal Then
                    ' The final chunk is shrunk to i entries so stale lines from the previous
                    ' chunk are not sent; when xTotal is an exact multiple of 1000 the size is
                    ' unchanged.
                    If x = xTotal Then
                        ReDim Preserve records(i - 1)
                    End If
                    resultx = String.Join("~|", records)
                    SendStats.txtStatus.AppendText(Str(x))
                    Application.DoEvents()
                    Dim response As String = pws.ReceiveProductSales(Share.ServerLocation, resultx)
                    ' Only the exact reply "Success" continues. Any other reply ends the method,
                    ' and chunks already accepted stay sent.
                    If response <> "Success" Then
                        SendStats.txtStatus.AppendText(vbCrLf & " *** ERROR (A):" & response)
                        WriteLog("# " & response, True)
                        Exit Sub
                    Else
                        sendOkay = True
                    End If
                    i = 0

                    SendStats.prgStatus.Maximum = xTotal
                    If x <= xTotal Then
                        SendStats.prgStatus.Value = x - 1
                    End If
                End If
                StktransTbl.MoveNext()
            End While
            WriteLog("DetailTrans: " & Str(x), False)
            summaryTrans2Tbl.Close()
            StktransTbl.Close()
            InfoTbl.Close()
            busTbl.Close()
            pbsTbl.Close()

            productTbl.Close()
            custTbl.Close()

            Pbsdb.Close()
            Pbodb.Close()

        Catch ex As Exception
            ' stkId holds the ID of the last stock line read, which points to the record being
            ' processed when the failure happened.
            Dim msg As String = "!StkID: " & stkId & " - " & ex.Message
            SendStats.txtStatus.AppendText(vbCrLf & " *** ERROR (B): " & msg & " ")
            WriteLog(ex.Message, True)
            Application.DoEvents()

        Finally
            CloseDatabases()
        End Try

    End Sub


    ''' <summary>
    ''' Uploads invoice-level summaries for the batch range left by sendStktransSales; it reads that
    ''' range and does not recompute it.
    ''' </summary>
    Friend Sub sendPbstransSales()
        pws.Url = "http://" & ServerIP & "/peachonlineserver/Online.asmx"
        Dim firstRecord As Object
        Dim resultx As String = ""
        Dim maxRecords As Double = 1000
        Dim activated999 As Boolean = False
        Try
            Pbsdb = DBEngine.OpenDatabase(DBLocation & "\pbs.mdb", False, False, ";pwd=" & dbPwd)
            Pbodb = DBEngine.OpenDatabase(DBLocation & "\pbo.mdb", False, False, ";pwd=" & dbPwd)
            Dim InfoTbl As DAO.Recordset = Pbsdb.OpenRecordset("Info")
            Dim pbsTbl As DAO.Recordset = Pbsdb.OpenRecordset("PbsInfo")
            Dim busTbl As DAO.Recordset = Pbsdb.OpenRecordset("BusInfo")
            activated999 = busTbl.Fields("activated999").Value

            Dim custTbl As DAO.Recordset = Pbsdb.OpenRecordset("Customer")
            custTbl.Index = "CustCode"

            Dim groupTbl As DAO.Recordset = Pbsdb.OpenRecordset("Group")
            groupTbl.Index = "Code"
            Dim pbsDateValue As Date = #12:00:00 AM#
            pbsDateValue = InfoTbl.Fields("PbsDate").Value & ""
            PbsDate = pbsDateValue.ToString("dd/MMM/yyyy")
            Dim totalRecords As Integer = 0
            Dim salesStatement As String = ""
            Dim cashCust As String = InfoTbl.Fields("CashCust").Value
            SendStats.txtStatus.AppendText(vbCrLf & "# Summary Transactions:-")

            salesStatement = "Select uid, Id, CustCode, Name, Duedate, Parts, Profit, Items, Invno,BatchNo, EnteredFrom, PmtMethod from Pbstrans "
            ' The range comes from shared values. If sendStktransSales found no new batches, first
            ' is one above last and no rows match.
            salesStatement = salesStatement & "where BatchNo >= " & firstPbstransBatchNo
            salesStatement = salesStatement & "and  BatchNo <= " & lastPbstransBatchNo
            salesStatement = salesStatement & " and (ID Like 'IE*') and (Enteredfrom = 'POS' OR Enteredfrom = 'WI' OR Enteredfrom = 'IE') "
            salesStatement = salesStatement & " ORDER BY BatchNo "
            Dim summaryTransTbl As DAO.Recordset
            If activated999 Then
                summaryTransTbl = Pbodb.OpenRecordset(salesStatement)
            Else
                summaryTransTbl = Pbsdb.OpenRecordset(salesStatement)
            End If
            If summaryTransTbl.RecordCount = 0 Then
                SendStats.txtStatus.AppendText(vbCrLf & " - Nothing to send..." & vbCrLf)
                Exit Sub
            End If
            summaryTransTbl.MoveLast()
            summaryTransTbl.MoveFirst()
            Dim xTotal As Integer = summaryTransTbl.RecordCount
            Dim lastRecord As Object
            Dim i As Object = 0
            Dim x As Integer = 0
            Dim lastx As Integer = 0
            Dim totalFields As Integer = summaryTransTbl.Fields.Count
            Dim fields(10) As String
            Dim records(maxRecords - 1) As String
            Dim mycustomerType As Object = 0
            Application.DoEvents()
            Dim sendOkay As Boolean = False
            While Not summaryTransTbl.EOF
                x += 1
                i += 1
                Dim customerType As String = "Retail"
                ' A payment method of "9" or a customer flagged "T" makes the invoice "Trade";
                ' otherwise it stays "Retail".
                If Trim(summaryTransTbl.Fields("PmtMethod").Value & "") = "9" Then customerType = "Trade"

                custTbl.Seek("=", summaryTransTbl.Fields("CustCode").Value & "")
                If Not custTbl.NoMatch Then
                    If UCase(Trim(custTbl.Fields("CustomerType").Value & "")) = "T" Then
                        customerType = "Trade"
                    End If
                End If

                Dim serverDate As Date = Trim(summaryTransTbl.Fields("DueDate").Value & "")
                fields(0) = StoreCode
                fields(1) = StoreName
                fields(2) = serverDate.ToString("dd/MMM/yyyy")
                fields(3) = customerType
                fields(4) = Format(Val(summaryTransTbl.Fields("Parts").Value & ""), "#######.###0")
                ' Cost of goods is derived as Parts minus Profit; Parts 150 and Profit 40 give
                ' 110.
                fields(5) = Format(Val(summaryTransTbl.Fields("Parts").Value & "") - Val(summaryTransTbl.Fields("Profit").Value & ""), "#######.###0")
                fields(6) = 1
                fields(7) = Val(summaryTransTbl.Fields("Items").Value & "")
                fields(8) = Trim(summaryTransTbl.Fields("ID").Value & "")
                fields(9) = Val(summaryTransTbl.Fields("BatchNo").Value & "")
                records(i - 1) = String.Join("~_", fields)

                ' The chunking and final-chunk trimming work the same as in sendStktransSales.
                If i = maxRecords Or x = xTotal Then
                    'HeaderTrans
                    '0=StoreCode
                    '1=StoreName
                    '2=ServerDate
                    '3=Type
                    '4=PartSales
                    '5=PartCOGS
                    '6=TradeVol 
                    '7=Items
                    '8=InvNo
                    '9=BatchNo

                    
                    If x = xTotal Then
                        ReDim Preserve records(i - 1)
                    End If
                    resultx = String.Join("~|", records)
                    SendStats.txtStatus.AppendText(Str(x))
                    Application.DoEvents()
                    Dim response As String = pws.ReceiveSummarySales(Share.ServerLocation, resultx)
                    If response <> "Success" Then
                        SendStats.txtStatus.AppendText(vbCrLf & " *** ERROR (C):" & response)
                        WriteLog("# " & response, True)
                        Exit Sub
                    Else
                        sendOkay = True
                    End If
                    i = 0
                    SendStats.prgStatus.Maximum = xTotal
                    If x <= xTotal Then
                        SendStats.prgStatus.Value = x - 1
                    End If
                    Application.DoEvents()
                End If
                summaryTransTbl.MoveNext()
            End While
            WriteLog("HeaderTrans: " & Str(x), False)
            summaryTransTbl.Close()
            busTbl.Close()

            groupTbl.Close()
            InfoTbl.Close()
            pbsTbl.Close()

            custTbl.Close()

            Pbsdb.Close()
            Pbodb.Close()

        Catch ex As Exception
            Dim msg As String = "!" & ex.Message
            SendStats.txtStatus.AppendText(vbCrLf & " *** ERROR (D):" & msg & vbCrLf)
            WriteLog(ex.Message, True)
            Application.DoEvents()

        Finally
            CloseDatabases()
        End Try

    End Sub
    ''' <summary>
    ''' Tries Update up to five times: tries runs from 0 to 4, with a Delay after each of the first
    ''' four failures. The fifth failure stores its message in errorMessage and returns False.
    ''' </summary>
    Private Function UpdateRec(ByVal tbl As DAO.Recordset)
        Dim tries As Integer = 0
        errorMessage = ""
        While True
            Try
                tbl.Update()
                Return True
            Catch ex As Exception
                If tries > 3 Then
                    errorMessage = ex.Message
                    Return False
                End If

                Call Delay()
            End Try
            tries += 1
        End While
    End Function
    ''' <summary>
    ''' Same five-attempt retry as UpdateRec, applied to AddNew.
    ''' </summary>
    Private Function AddNewRec(ByVal tbl As DAO.Recordset)
        Dim tries As Integer = 0
        errorMessage = ""
        While True
            Try
                tbl.AddNew()
                Return True
            Catch ex As Exception
                If tries > 3 Then
                    errorMessage = ex.Message
                    Return False
                End If
                Call Delay()
            End Try
            tries += 1
        End While
    End Function
    ''' <summary>
    ''' Same five-attempt retry as UpdateRec, applied to Edit. Callers must check the result before
    ''' writing fields.
    ''' </summary>
    Private Function EditRec(ByVal tbl As DAO.Recordset)
        Dim tries As Integer = 0
        errorMessage = ""
        While True
            Try
                tbl.Edit()
                Return True
            Catch ex As Exception
                If tries > 3 Then
                    errorMessage = ex.Message
                    Return False
                End If
                Call Delay()
            End Try
            tries += 1
        End While
    End Function
    ''' <summary>
    ''' Same five-attempt retry as UpdateRec, applied to Delete.
    ''' </summary>
    Private Function DeleteRec(ByVal tbl As DAO.Recordset)
        Dim tries As Integer = 0
        errorMessage = ""
        While True
            Try
                tbl.Delete()
                Return True
            Catch ex As Exception
                If tries > 3 Then
                    errorMessage = ex.Message
                    Return False
                End If
                Call Delay()
            End Try
            tries += 1
        End While
    End Function

    ''' <summary>
    ''' Runs from both Finally blocks. Each Close has its own Try, so a failure on one database does
    ''' not skip the other. Exceptions from a database the main path already closed are swallowed.
    ''' </summary>
    Private Sub CloseDatabases()
        Try
            If Pbsdb IsNot Nothing Then Pbsdb.Close()
        Catch
        End Try
        Try
            If Pbodb IsNot Nothing Then Pbodb.Close()
        Catch
        End Try
        ' Clearing the references lets the next send method open fresh databases through the same
        ' fields.
        Pbsdb = Nothing
        Pbodb = Nothing
    End Sub

    ''' <summary>
    ''' Busy-waits until the whole-second value of the time of day changes, which pauses for at most
    ''' about one second. The value also changes at midnight, so the loop still ends there.
    ''' </summary>
    Private Sub Delay()
        Dim delayTime As Integer = Now.TimeOfDay.TotalSeconds


        While delayTime = CInt(Now.TimeOfDay.TotalSeconds)
        End While
    End Sub

End Class
