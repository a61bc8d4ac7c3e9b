' Sends a store's point-of-sale sales to a remote web service in two passes over local Access
' databases opened through DAO. sendStktransSales asks the server for the highest batch number it
' already holds, picks the newer transaction batches, rebuilds each header's sales and cost totals
' from its detail lines, and uploads the detail lines. It leaves the chosen batch range in
' firstPbstransBatchNo and lastPbstransBatchNo. sendPbstransSales then uploads the matching header
' rows for that range, so it must run second. Both passes send rows in chunks of up to 1000 and
' stop at the first reply other than "Success".
Imports Microsoft.Office.Interop.Access

Public Class GetSalesData12
    ''' <summary>
    ''' One engine opens both databases. Pbsdb and Pbodb stay class fields so that CloseDatabases
    ''' can release whatever is still open after an early exit or an exception.
    ''' </summary>
    Dim DBEngine As New DAO.DBEngine
    Dim Pbsdb As DAO.Database
    Dim Pbodb As DAO.Database

    ''' <summary>
    ''' Web service proxy. Each public method sets its Url before any call is made.
    ''' </summary>
    Dim pws As New peachonlinewebserver360.Online

    ''' <summary>
    ''' Set by the record helpers only when their last retry fails. It is reset to empty at the
    ''' start of each helper call.
    ''' </summary>
    Dim errorMessage As String = ""

    ''' <summary>
    ''' Pass one. It zeroes and rebuilds the header totals for the selected batches, then streams
    ''' their detail lines to ReceiveProductSales. It also sets the batch range that
    ''' sendPbstransSales reuses.
    ''' </summary>
    Friend Sub sendStktransSales()
        pws.Url = "http://" & ServerIP & "/peachonlineserver/Online.asmx"
        Dim sent As Boolean
        Dim j As Object, slot As Integer
        Dim compiledStkTrans As String = ""
        Dim jdata_999 As DataSet
        Dim activated_999 As Boolean = False
        Dim display_999 As String
        Dim maxSlots_999 As Double = 1000
        Dim stkID_999 As String = ""
        Try
            ' Both files are always opened. PBS supplies the lookup tables, and activated999
            ' decides which file supplies the transaction tables.
            Pbsdb = DBEngine.OpenDatabase(DBLocation & "\PBS.Mdb", False, False, ";pwd=" & dbPwd)
            Pbodb = DBEngine.OpenDatabase(DBLocation & "\PBO.Mdb", False, False, ";pwd=" & dbPwd)
            Dim Info As DAO.Recordset = Pbsdb.OpenRecordset("Info")
            Dim PbsInfo As DAO.Recordset = Pbsdb.OpenRecordset("PbsInfo")
            Dim BusInfo As DAO.Recordset = Pbsdb.OpenRecordset("BusInfo")
            activated_999 = BusInfo.Fields("activated999").Value
            Dim Product As DAO.Recordset = Pbsdb.OpenRecordset("Product")
            Product.Index = "Part"

            Dim Customer As DAO.Recordset = Pbsdb.OpenRecordset("Customer")
            Customer.Index = "CustCode"

            Dim PbsDateValue As Date = Nothing
            Dim PbsDateString As Date
            ' A Null PbsDate becomes an empty string, which does not convert to a Date, so
            ' processing goes to the Catch block.
            PbsDateValue = Info.Fields("PbsDate").Value & ""
            PbsDateString = PbsDateValue
            ' Stored in a shared variable in the dd/MMM/yyyy text form used throughout.
            PbsDate = PbsDateValue.ToString("dd/MMM/yyyy")

            Dim SalesPbstransSQLString As String = ""
            Dim SelectedEndDateString As String
            Dim PbstransSale As String
            Dim CustomerTransCount As Integer = 0

            SendStats.txtStatus.AppendText("# Product Transactions:")


            'GET LS BATCH NUMNER FROM ONLINE PBSTRANS
            ' This is the QUICK Way to FIND IT without getting ALL Records
            Dim LastOnlinePbstransBatchNo As Double = 0
            jdata_999 = New DataSet
            ' Doubling single quotes keeps a quote in StoreCode from ending the SQL literal.
            Dim stmt_999 As String = "Select top 1 BatchNo, Date from SummaryTrans where StoreCode ='" & Replace(StoreCode, "'", "''") & "' Order By BatchNo Desc"
            jdata_999 = pws.GetCDS(stmt_999, "DetailTrans", ServerLocation, "BradeZaStats.mdb")
            ' A DataSetName longer than 20 characters is treated as an error text returned by the
            ' server. It is rethrown with a leading "!".
            If Len(jdata_999.DataSetName) > 20 Then Throw New Exception("!" & jdata_999.DataSetName)
            ' With no rows on the server, the last batch stays 0, so every local batch above 0
            ' qualifies.
            If jdata_999.Tables(0).Rows.Count > 0 Then LastOnlinePbstransBatchNo = Val(jdata_999.Tables(0).Rows(0).Item("BatchNo"))

            'WE WILL GET ALL PBSTRANS GREATER THAN THIS SummaryTrans BATCH NUMBER
            '**********************************************************************

            Dim EndDate As Date = DateAdd(DateInterval.Month, -3, PbsDateString)
            ' This is a cutoff three months before PbsDate. For example, a PbsDate on the 17th
            ' gives the 17th three months earlier.
            SelectedEndDateString = EndDate.ToString("dd/MMM/yyyy")
            ' Overwriting the two-digit day moves the cutoff to the 1st of that month. For
            ' example, 17 becomes 01.
            Mid(SelectedEndDateString, 1, 2) = "01"

            ' TOP caps how many headers one run handles. Later batches are picked up on the next
            ' run because the server's last batch number will have moved.
            SalesPbstransSQLString = "Select top " & maxRecordsToSend & " ID, PartSales, PartCOGS, DueDate, UID,BatchNo from pbstrans "
            SalesPbstransSQLString &= "where BatchNo > " & LastOnlinePbstransBatchNo
            SalesPbstransSQLString &= " and DueDate >=#" & SelectedEndDateString & "#"
            SalesPbstransSQLString &= " and (ID Like 'IE*') and (Enteredfrom = 'POS' OR Enteredfrom = 'WI' OR Enteredfrom = 'IE') "
            ' The BatchNo ordering makes the first row the lowest batch and the last row read the
            ' highest. The range bounds below depend on this.
            SalesPbstransSQLString &= " ORDER BY BatchNo " '!! VIP

            Dim SalesPbstransDAO As DAO.Recordset
            ' Only the transaction tables switch file. Product, Customer and Info always come from
            ' PBS.
            If activated_999 Then
                SalesPbstransDAO = Pbodb.OpenRecordset(SalesPbstransSQLString)
            Else
                SalesPbstransDAO = Pbsdb.OpenRecordset(SalesPbstransSQLString)
            End If
            ' An empty batch range unless new batches are found below.
            firstPbstransBatchNo = LastOnlinePbstransBatchNo + 1
            ' For example, if the server already has batch 40, the range becomes 41 to 40, which
            ' matches nothing in either pass.
            lastPbstransBatchNo = LastOnlinePbstransBatchNo
            If SalesPbstransDAO.RecordCount > 0 Then
                ' Moving to the end and back makes DAO count the whole recordset and leaves the
                ' cursor on the lowest batch.
                SalesPbstransDAO.MoveLast(0)
                SalesPbstransDAO.MoveFirst()
                firstPbstransBatchNo = Val(SalesPbstransDAO.Fields("BatchNo").Value & "")

                j = 0
                While Not SalesPbstransDAO.EOF
                    ' Each selected header's PartSales and PartCOGS are reset to 0 so the detail
                    ' loop below adds into clean totals. Re-running the same range therefore does
                    ' not double them.
                    EditRec(SalesPbstransDAO)
                    SalesPbstransDAO.Fields("PartSales").Value = 0
                    SalesPbstransDAO.Fields("PartCOGS").Value = 0
                    UpdateRec(SalesPbstransDAO)
                    j = j + 1
                    ' Updated on every row, so after the loop it holds the highest batch read.
                    lastPbstransBatchNo = Val(SalesPbstransDAO.Fields("BatchNo").Value & "")

                    SalesPbstransDAO.MoveNext()
                End While

            End If
            SalesPbstransDAO.Close()

            ''''''''''''''''
            ''GET DETAIL TRANSACTIONS
            ''''''''''''''''
            SalesPbstransSQLString = ""
            'PRODUCT SALES.
            SalesPbstransSQLString = "Select UID, ID, Part, DueDate, Invno, Reference, Lne, Supp, PreTaxPrice, FOB, Cost, BatchNo, Enteredfrom, PromoLine from Stktrans "
            ' This takes the same batch range as the headers just zeroed. Part > '.' skips lines
            ' with an empty part code.
            SalesPbstransSQLString &= "where BatchNo >= " & firstPbstransBatchNo
            SalesPbstransSQLString &= "and  BatchNo <= " & lastPbstransBatchNo
            SalesPbstransSQLString &= "  and (ID Like 'IE*') "
            SalesPbstransSQLString &= "and (Enteredfrom = 'POS' OR Enteredfrom = 'WI' OR Enteredfrom = 'IE') and (Part > '.') Order By UID"

            Dim SalesStktransDAO As DAO.Recordset
            Dim pbstransobj As DAO.Recordset
            If activated_999 Then
                SalesStktransDAO = Pbodb.OpenRecordset(SalesPbstransSQLString)
            Else
                SalesStktransDAO = Pbsdb.OpenRecordset(SalesPbstransSQLString)
            End If

            ' If there are no detail lines, the method returns here. The Finally block still
            ' closes both databases.
            If SalesStktransDAO.RecordCount = 0 Then
                SendStats.txtStatus.AppendText(vbCrLf & " - Nothing to send..." & vbCrLf)
                Exit Sub
            Else
                SalesStktransDAO.MoveLast(0)
                SalesStktransDAO.MoveFirst()
                ' The full count tells the loop which row is the last one, so it can send the
                ' final partial chunk.
                CustomerTransCount = SalesStktransDAO.RecordCount
            End If


            j = 0
            slot = 0
            Dim i2 As Integer = 0
            Dim k As Integer = SalesStktransDAO.Fields.Count
            ' The array has 15 slots, but only 0 to 13 are filled. Slot 14 stays Nothing and joins
            ' as an empty trailing field.
            Dim Lines(14) As String
            ' Slot buffer for one chunk. With maxSlots_999 at 1000, the indexes run from 0 to 999.
            Dim CustomerTrans(maxSlots_999 - 1) As String
            Dim S As Object = 0
            Application.DoEvents()
            sent = False
            If activated_999 Then
                pbstransobj = Pbodb.OpenRecordset("Pbstrans")
            Else
                pbstransobj = Pbsdb.OpenRecordset("Pbstrans")
            End If
            ' The Seek below requires this index to be set.
            pbstransobj.Index = "ID"
            While Not SalesStktransDAO.EOF
                i2 = i2 + 1
                j = j + 1
                Dim PartType As String = ""
                Dim SupplierNo As String = ""
                ' A part missing from Product leaves PartType and SupplierNo empty, and the line
                ' is still sent.
                Product.Seek("=", Trim(SalesStktransDAO.Fields("Part").Value & ""))
                If Not Product.NoMatch Then
                    PartType = Trim(Product.Fields("Barcode").Value & "")
                    SupplierNo = Trim(Product.Fields("OEM").Value & "")
                End If
                Dim PromoType = ""
                If SalesStktransDAO.Fields("PromoLine").Value = True Then
                    PromoType = "P"
                End If
                Dim CustomerGroup As String = "1"
                ' Remembered so the error text in the Catch block can name the line that was being
                ' processed.
                stkID_999 = SalesStktransDAO.Fields("ID").Value
                pbstransobj.Seek("=", SalesStktransDAO.Fields("ID").Value & "")
                If Not pbstransobj.NoMatch Then
                    EditRec(pbstransobj)
                    Dim prevSales As Double = Val(pbstransobj.Fields("PartSales").Value & "")
                    Dim prevCogs As Double = Val(pbstransobj.Fields("PartCOGS").Value & "")

                    ' The header's totals grow by price times quantity. For example, PreTaxPrice
                    ' 12.50 and Supp 4 add 50 to PartSales. PartCOGS is built the same way from
                    ' Cost.
                    pbstransobj.Fields("PartSales").Value = prevSales + (Val(SalesStktransDAO.Fields("PreTaxPrice").Value & "") * Val(SalesStktransDAO.Fields("Supp").Value & ""))
                    pbstransobj.Fields("PartCOGS").Value = prevCogs + (Val(SalesStktransDAO.Fields("Cost").Value & "") * Val(SalesStktransDAO.Fields("Supp").Value & ""))
                    ' A save that still fails after the retries aborts the whole pass through the
                    ' Catch block.
                    If Not UpdateRec(pbstransobj) Then Throw New Exception(errorMessage)
                Else
                    ' A line without a header is only reported and logged. It is still included in
                    ' the upload.
                    SendStats.txtStatus.AppendText("# " & SalesStktransDAO.Fields("ID").Value & "" & " - Missing from Pbstrans")
                    WriteLog("# " & Trim(SalesStktransDAO.Fields("ID").Value & "") & " - Missing from Pbstrans", True)
                End If
                CustomerGroup = "1"
                Customer.Seek("=", SalesStktransDAO.Fields("Reference").Value & "")
                If Not Customer.NoMatch Then
                    ' Customers of type "T" are sent as group 2. Everyone else, including codes
                    ' not found in Customer, is sent as group 1.
                    If UCase(Trim(Customer.Fields("CustomerType").Value & "")) = "T" Then CustomerGroup = "2"
                End If

                Dim TransDate As Date = Trim(SalesStktransDAO.Fields("DueDate").Value & "")
                Lines(0) = StoreCode
                Lines(1) = TransDate.ToString("dd/MMM/yyyy")
                Lines(2) = Trim(SalesStktransDAO.Fields("InvNo").Value & "")
                Lines(3) = CustomerGroup
                Lines(4) = Trim(SalesStktransDAO.Fields("Lne").Value & "")
                Lines(5) = Trim(SalesStktransDAO.Fields("Part").Value & "")
                Lines(6) = PartType
                Lines(7) = Trim(SalesStktransDAO.Fields("Supp").Value & "")
                Lines(8) = Val(SalesStktransDAO.Fields("PreTaxPrice").Value & "")
                Lines(9) = Val(SalesStktransDAO.Fields("FOB").Value & "")
                Lines(10) = Val(SalesStktransDAO.Fields("Cost").Value & "")
                Lines(11) = PromoType
                Lines(12) = SupplierNo
                Lines(13) = Val(SalesStktransDAO.Fields("BatchNo").Value & "")

                ' Fields are separated by "~_" and records later by "~|". j counts rows in the
                ' current chunk, starting from 1.
                CustomerTrans(j - 1) = String.Join("~_", Lines)

                ' This fires when the chunk is full or the last row has been added. For example,
                ' 2500 rows are sent at i2 = 1000, 2000 and 2500.
                If j = maxSlots_999 Or i2 = CustomerTransCount Then
                    If i2 = CustomerTransCount Then
                        ' On the last chunk the buffer is cut to j entries, so rows left over from
                        ' an earlier full chunk are not sent again. For example, 500 entries
                        ' remain for rows 2001 to 2500.
                        ReDim Preserve CustomerTrans(j - 1)
                    End If
                    compiledStkTrans = String.Join("~|", CustomerTrans)
                    SendStats.txtStatus.AppendText(Str(i2))
                    Application.DoEvents()
                    Dim msg As String = pws.ReceiveProductSales(ServerLocation, compiledStkTrans)
                    If msg <> "Success" Then
                        SendStats.txtStatus.AppendText(vbCrLf & " *** ERROR (A):" & msg)
                        WriteLog("# " & msg, True)
                        ' The first rejected chunk ends the pass. Earlier chunks have already been
                        ' accepted, and later ones are not sent.
                        Exit Sub
                    Else
                        sent = True
                        ' Resetting j makes the next row overwrite the buffer from slot 0.
                        j = 0
                        SendStats.prgStatus.Maximum = CustomerTransCount
                        If i2 <= CustomerTransCount Then SendStats.prgStatus.Value = i2 - 1
                    End If
                End If
                SalesStktransDAO.MoveNext()
            End While
            WriteLog("DetailTrans: " & Str(i2), False)
            pbstransobj.Close()
            SalesStktransDAO.Close()

            Info.Close()
            BusInfo.Close()
            PbsInfo.Close()
            Product.Close()

            Customer.Close()
            Pbsdb.Close()
            ' Setting the fields to Nothing makes CloseDatabases in Finally skip them after a
            ' normal run.
            Pbsdb = Nothing
            Pbodb.Close()
            Pbodb = Nothing

        Catch ex As Exception
            Dim msg As String = "!StkID: " & stkID_999 & " - " & ex.Message
            SendStats.txtStatus.AppendText(vbCrLf & " *** ERROR (B): " & msg & " ")
            WriteLog(ex.Message, True)
            Application.DoEvents()
        Finally
            CloseDatabases()
        End Try
    End Sub

    ''' <summary>
    ''' Pass two. It sends the header rows for the batch range that sendStktransSales set, using
    ''' ReceiveSummarySales. If pass one found no new batches, the range is empty and this returns
    ''' "Nothing to send".
    ''' </summary>
    Friend Sub sendPbstransSales()
        pws.Url = "http://" & ServerIP & "/peachonlineserver/Online.asmx"
        Dim sent As Boolean
        Dim j As Object, slot As Integer
        Dim compiledHeaderTrans As String = ""

        Dim activated_999 As Boolean = False
        Dim maxSlots_999 As Double = 1000
        Try
            Pbsdb = DBEngine.OpenDatabase(DBLocation & "\pbs.mdb", False, False, ";pwd=" & dbPwd)
            Pbodb = DBEngine.OpenDatabase(DBLocation & "\pbo.mdb", False, False, ";pwd=" & dbPwd)

            Dim Info As DAO.Recordset = Pbsdb.OpenRecordset("Info")
            Dim PbsInfo As DAO.Recordset = Pbsdb.OpenRecordset("PbsInfo")
            Dim BusInfo As DAO.Recordset = Pbsdb.OpenRecordset("BusInfo")
            activated_999 = BusInfo.Fields("activated999").Value

            Dim Customer As DAO.Recordset = Pbsdb.OpenRecordset("Customer")
            Customer.Index = "CustCode"

            Dim Group As DAO.Recordset = Pbsdb.OpenRecordset("Group")
            Group.Index = "Code"
            Dim PbsDateValue As Date = Nothing
            PbsDateValue = Info.Fields("PbsDate").Value & ""
            PbsDate = PbsDateValue.ToString("dd/MMM/yyyy")

            Dim CustomerTransCount As Integer = 0
            Dim SelectedEndDateString As String
            Dim salesman As String = ""
            Dim CashCustomer As String
            CashCustomer = Info.Fields("CashCust").Value

            SendStats.txtStatus.AppendText(vbCrLf & "# Summary Transactions:-")

            Dim SalesPbstransSQLString As String = ""

            SalesPbstransSQLString = "Select uid, Id, CustCode, Name, Duedate, Parts, Profit, Items, Invno,BatchNo, EnteredFrom, PmtMethod from Pbstrans "
            SalesPbstransSQLString &= "where BatchNo >= " & firstPbstransBatchNo
            SalesPbstransSQLString &= "and  BatchNo <= " & lastPbstransBatchNo
            SalesPbstransSQLString &= " and (ID Like 'IE*') and (Enteredfrom = 'POS' OR Enteredfrom = 'WI' OR Enteredfrom = 'IE') "
            SalesPbstransSQLString &= " ORDER BY BatchNo " '!! VIP

            Dim SalesPbstransDAO As DAO.Recordset
            If activated_999 Then
                SalesPbstransDAO = Pbodb.OpenRecordset(SalesPbstransSQLString)
            Else
                SalesPbstransDAO = Pbsdb.OpenRecordset(SalesPbstransSQLString)
            End If
            If SalesPbstransDAO.RecordCount = 0 Then
                SendStats.txtStatus.AppendText(vbCrLf & " - Nothing to send..." & vbCrLf)
                Exit Sub
            Else
                SalesPbstransDAO.MoveLast(0)
                SalesPbstransDAO.MoveFirst()
                CustomerTransCount = SalesPbstransDAO.RecordCount
            End If

            j = 0
            slot = 0
            Dim i2 As Integer = 0
            Dim k As Integer = SalesPbstransDAO.Fields.Count
            ' The array has 11 slots, but only 0 to 9 are filled, so each record ends with an
            ' empty field.
            Dim Lines(10) As String
            Dim CustomerTrans(maxSlots_999 - 1) As String
            Dim S As Object = 0
            Application.DoEvents()
            sent = False

            While Not SalesPbstransDAO.EOF
                i2 = i2 + 1
                j = j + 1
                Dim paymentType As String = "Retail"
                ' A payment method of "9" makes the sale Trade. A type "T" customer also makes it
                ' Trade. Otherwise it stays Retail.
                If Trim(SalesPbstransDAO.Fields("PmtMethod").Value & "") = "9" Then paymentType = "Trade"
                Customer.Seek("=", SalesPbstransDAO.Fields("CustCode").Value & "")
                If Not Customer.NoMatch Then
                    If UCase(Trim(Customer.Fields("CustomerType").Value & "")) = "T" Then
                        paymentType = "Trade"
                    End If
                End If

                Dim TransDate As Date = Trim(SalesPbstransDAO.Fields("DueDate").Value & "")
                Lines(0) = StoreCode
                Lines(1) = StoreName
                Lines(2) = TransDate.ToString("dd/MMM/yyyy")
                Lines(3) = paymentType
                Lines(4) = Format(Val(SalesPbstransDAO.Fields("Parts").Value & ""), "#######.###0")
                ' Parts minus Profit gives the cost figure. For example, Parts 100 and Profit 30
                ' send 70.
                Lines(5) = Format(Val(SalesPbstransDAO.Fields("Parts").Value & "") - Val(SalesPbstransDAO.Fields("Profit").Value & ""), "#######.###0")
                Lines(6) = 1
                Lines(7) = Val(SalesPbstransDAO.Fields("Items").Value & "")
                Lines(8) = Trim(SalesPbstransDAO.Fields("ID").Value & "")
                Lines(9) = Val(SalesPbstransDAO.Fields("BatchNo").Value & "")

                CustomerTrans(j - 1) = String.Join("~_", Lines)
                ' Chunking, buffer trimming and the stop on error work exactly as in
                ' sendStktransSales.
                If j = maxSlots_999 Or i2 = CustomerTransCount Then
                    If i2 = CustomerTransCount Then
                        ReDim Preserve CustomerTrans(j - 1)
                    End If
                    compiledHeaderTrans = String.Join("~|", CustomerTrans)
                    SendStats.txtStatus.AppendText(Str(i2))
                    Application.DoEvents()
                    Dim msg As String = pws.ReceiveSummarySales(ServerLocation, compiledHeaderTrans)
                    If msg <> "Success" Then
                        SendStats.txtStatus.AppendText(vbCrLf & " *** ERROR (C):" & msg)
                        WriteLog("# " & msg, True)
                        ' Returning on a rejected chunk still runs Finally, which closes both
                        ' databases.
                        Exit Sub
                    Else
                        sent = True
                        j = 0
                        SendStats.prgStatus.Maximum = CustomerTransCount
                        If i2 <= CustomerTransCount Then SendStats.prgStatus.Value = i2 - 1
                        Application.DoEvents()

                    End If
                End If
                SalesPbstransDAO.MoveNext()
            End While
            WriteLog("HeaderTrans: " & Str(i2), False)
            SalesPbstransDAO.Close()
            BusInfo.Close()
            Group.Close()
            Info.Close()
            PbsInfo.Close()
            Customer.Close()
            Pbsdb.Close()
            Pbsdb = Nothing
            Pbodb.Close()
            Pbodb = Nothing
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
    ''' This is shared by all four record helpers. Attempts are counted by j from 0 to 4, with a
    ''' Delay after each of the first four failures. On the fifth failure the helper records the
    ''' message and returns False. Callers read the result as a Boolean.
    ''' </summary>
    Private Function UpdateRec(tbl As DAO.Recordset)
        Dim j As Integer = 0
        errorMessage = ""
Label:
        Try
            ' Saves the pending Edit or AddNew on the current record.
            tbl.Update(1, False)
            Return True
        Catch ex As Exception
            If j > 3 Then
                errorMessage = ex.Message
                Return False
            Else
                Delay()
            End If
        End Try
        j = j + 1
        ' Jumps back for another attempt. The Try block is only left through a Return or through
        ' this jump.
        GoTo Label

    End Function

    ''' <summary>
    ''' Same five-attempt retry as UpdateRec, applied to starting a new record.
    ''' </summary>
    Private Function AddNewRec(tbl As DAO.Recordset)
        Dim j As Integer = 0
        errorMessage = ""
Label:
        Try
            tbl.AddNew()
            Return True
        Catch ex As Exception
            If j > 3 Then
                errorMessage = ex.Message
                Return False
            Else
                Delay()
            End If
        End Try
        j = j + 1
        GoTo Label

    End Function

    ''' <summary>
    ''' Same five-attempt retry, applied to putting the current record into edit mode. In this class
    ''' the result is not checked by its callers.
    ''' </summary>
    Private Function EditRec(tbl As DAO.Recordset)
        Dim j As Integer = 0
        errorMessage = ""
Label:
        Try
            tbl.Edit()
            Return True
        Catch ex As Exception
            If j > 3 Then
                errorMessage = ex.Message
                Return False
            Else
                Delay()
            End If
        End Try
        j = j + 1
        GoTo Label
    End Function

    ''' <summary>
    ''' Same five-attempt retry, applied to deleting the current record.
    ''' </summary>
    Private Function DeleteRec(tbl As DAO.Recordset)
        Dim j As Integer = 0
        errorMessage = ""
Label:
        Try
            tbl.Delete()
            Return True
        Catch ex As Exception
            If j > 3 Then
                errorMessage = ex.Message
                Return False
            Else
                Delay()
            End If
        End Try
        j = j + 1
        GoTo Label
    End Function

    ''' <summary>
    ''' Busy-waits until the rounded seconds-of-day value changes. This pauses for up to about one
    ''' second between retries and blocks the thread while it waits.
    ''' </summary>
    Private Sub Delay()
        Dim sec As Integer = Now.TimeOfDay.TotalSeconds
        While sec = CInt(Now.TimeOfDay.TotalSeconds)

        End While
    End Sub

    ' Closing a database also closes the recordsets opened from it.
    Private Sub CloseDatabases()
        ' After a normal run both fields are already Nothing, so this closes only what an early
        ' return or an exception left open.
        If Pbsdb IsNot Nothing Then
            Pbsdb.Close()
            Pbsdb = Nothing
        End If
        If Pbodb IsNot Nothing Then
            Pbodb.Close()
            Pbodb = Nothing
        End If
    End Sub

End Class
