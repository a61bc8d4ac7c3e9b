' Form code that exports a date range or new batches of sales lines from local Access databases to
' a remote sales service, and turns delimited text from that service into a typed DataSet. The
' send button checks the branch choice when consignment mode is on, sets the shared StoreCode and
' StoreName, and then runs the stktrans, pbstrans and stock-analysis sends in that order.
' sendStktransSales opens the shared Pbsdb and Pbodb databases and sets PartSales and PartCOGS to
' zero on the matching pbstrans headers. It then walks the stktrans lines, adds each line back
' into its header and sends the lines in blocks through pws.ReceiveProductSales. Progress and
' errors go to txtStatus, and any failure clears the shared Valid flag.
Partial Public Class DorvaVex
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Input layout after splitting on "~|": segment 0 holds column names, segment 1 holds type
    ''' codes, segments 2 to Length-2 hold rows, and the last segment is ignored. Example:
    ''' "x~_A~_T.B~|x~_10~_5~|r~_abc~_3.5~|" gives columns A (String) and B (Double) and one row
    ''' with A="abc" and B=3.5.
    ''' </summary>
    Public Function CreateProductDS(ByVal dx As String) As System.Data.DataSet
        Dim ds As New DataSet
        Dim dt As DataTable
        Dim Coll(), fields(), dataX(), dataY() As String, curField As String

        Dim nSep, fSep, fieldSep As String
        nSep = Convert.ToChar(149) '  ""                '<New Line>
        fSep = Convert.ToChar(151) '  ""                '<FldSep>
        fieldSep = Convert.ToChar(155) '  ""             '<FieldSep>

        ' Each two-character token becomes a single marker character, so Split can cut on one
        ' character.
        dx = dx.Replace("~~", nSep)
        dx = dx.Replace("~_", fSep)
        dx = dx.Replace("~|", fieldSep)

        fields = dx.Split(fieldSep)
        dataX = fields(0).Split(fSep)
        dataX = fields(0).Split(fSep)
        dataY = fields(1).Split(fSep)
        dt = New DataTable

        'Create Table 
        For i As Integer = 1 To dataX.Length - 1
            curField = dataX(i)
            ' A qualified name keeps only the text after its first dot, up to 20 characters, so
            ' "T.B" becomes "B". It is written back into dataX so the row loop uses the same
            ' column name.
            If InStr(curField, ".") > 0 Then
                curField = Mid(curField, InStr(curField, ".") + 1, 20)
                dataX(i) = curField
            End If
            ' Type codes: 10 gives String, 1 gives Boolean, 8 gives DateTime. Any other value,
            ' including a blank that Val reads as 0, gives Double.
            If Val(dataY(i)) = 10 Then
                dt.Columns.Add(curField, Type.GetType("System.String"))
            ElseIf Val(dataY(i)) = 1 Then
                dt.Columns.Add(curField, Type.GetType("System.Boolean"))
            ElseIf Val(dataY(i)) = 8 Then
                dt.Columns.Add(curField, Type.GetType("System.DateTime"))
            Else
                dt.Columns.Add(curField, Type.GetType("System.Double"))
            End If
        Next

        '       'Read Rows 
        For rec As Integer = 2 To fields.Length - 2
            ' Row values match columns by position, and index 0 is skipped just as for the
            ' headers.
            Coll = fields(rec).Split(fSep)
            Dim dr As DataRow
            dr = dt.NewRow
            For i As Integer = 1 To Coll.Length - 1
                If Val(dataY(i)) = 10 Then
                    dr(dataX(i)) = Trim(Coll(i))
                ElseIf Val(dataY(i)) = 1 Then
                    ' Only 1 or -1 counts as True, since -1 is the Visual Basic value for True.
                    ' Any other text, which Val often reads as 0, gives False.
                    If Val(Coll(i)) = 1 Or Val(Coll(i)) = -1 Then
                        dr(dataX(i)) = True
                    Else
                        dr(dataX(i)) = False
                    End If

                ElseIf Val(dataY(i)) = 8 Then
                    ' A value that is not a valid date is not assigned, so that cell stays DBNull.
                    If IsDate(Coll(i)) Then
                        dr(dataX(i)) = Coll(i)
                    End If
                Else
                    ' Val reads leading numeric text and gives 0 for text that is not numeric, so
                    ' bad numbers become 0 and raise no error.
                    dr(dataX(i)) = Val(Coll(i))
                End If
            Next

            dt.Rows.Add(dr)
        Next

        ds.Tables.Add(dt)
        Return ds
    End Function

    ''' <summary>
    ''' What the button does depends on its caption. "Cancel" asks for confirmation and then clears
    ''' Valid. "Close" asks and then closes the form. Any other caption does nothing.
    ''' </summary>
    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancel.Click
        Dim Reply As DialogResult = Nothing

        If Trim(btnCancel.Text & "") = "Cancel" Then
            Reply = MessageBox.Show("Are you sure you want to stop the Update Process..?", "Cancel Update...", MessageBoxButtons.YesNo, MessageBoxIcon.Exclamation)
            If Reply = Windows.Forms.DialogResult.Yes Then
                Valid = False
            End If
        ElseIf Trim(btnCancel.Text & "") = "Close" Then
            Reply = MessageBox.Show("   Exit ABSync ..?   ", "Quit..?", MessageBoxButtons.YesNo, MessageBoxIcon.Question)
            If Reply = Windows.Forms.DialogResult.Yes Then
                Me.Close()
            Else
            End If
        End If
    End Sub

    '=======================================================
    '================ Export Transactions  =================
    '=======================================================
    Private Sub btnSendSales_Click(sender As System.Object, e As System.EventArgs) Handles btnSendSales.Click
        Me.Cursor = Cursors.WaitCursor
        txtStatus.Clear()
        lblStatus.Visible = False
        ' Lets the cleared status box and cursor repaint before the long export starts.
        System.Windows.Forms.Application.DoEvents()
        Dim vbOK As Boolean = True
        Dim sCode As String
        Dim sName As String
        If csgnActive Then
            ' Index 0 counts as no branch chosen, so the list is opened for the user.
            If cboCsgnArea.SelectedIndex = 0 Then
                MsgBox("Select Branch first...", MsgBoxStyle.Information)
                cboCsgnArea.DroppedDown = True
                vbOK = False
            Else
                ' The branch text is split on "-": part 1 is the store code and part 2 is the
                ' name. Part 0 is the area that sendStktransSales uses as its filter.
                sCode = Trim(cboCsgnArea.Text.Split("-")(1) & "")
                sName = Trim(cboCsgnArea.Text.Split("-")(2) & "")
                If sCode = "" Or sName = "" Then
                    MsgBox("Make sure you have set a Branch Name and Store Code...", MsgBoxStyle.Exclamation)
                    vbOK = False
                Else
                    StoreCode = sCode
                    StoreName = sName
                    GetCustomerStats()
                End If
            End If
        End If
        ' sendStktransSales catches its own errors and returns, so the two later sends still run
        ' after it fails or finds nothing.
        If vbOK Then
            sendStktransSales()
            sendPbstransSales()
            sendStockAnalysis()
            txtStatus.AppendText(ControlChars.NewLine & ControlChars.NewLine & ">>>> Completed Process...")
            System.Windows.Forms.Application.DoEvents()
        End If
        Me.Cursor = Cursors.Default
    End Sub
    '=======================================================
    '============== Send an entire Day's Sales  ============
    '=======================================================
    Private Sub sendStktransSales()
        Me.Cursor = Cursors.WaitCursor
        Dim KeyField As String = ""
        Dim tbID As String
        Dim vFmt As String
        ' Highest number of line records packed into one web call.
        Dim dataBlock As Double = 1000
        Dim tempField As Object
        tbID = ""


        Dim ds As DataSet
        Dim rsStktrans As Microsoft.Office.Interop.Access.Dao.Recordset

        Dim fieldSep As String
        Dim dtaFields() As String
        Dim stktransData(), stktransInfo(), dtaFields2() As String
        Dim tmp, lastBatchtmp As String
        Dim Counter, CounterX, ttSv As Integer
        Dim ttStr As Integer
        Dim StkID, stockDate, ssd, seq, tmpDate, tmpYear, tmpMonth, tmpDay, lastBatchNo As String
        Dim rsInfo As Microsoft.Office.Interop.Access.Dao.Recordset
        Dim rsPbsInfo As Microsoft.Office.Interop.Access.Dao.Recordset
        Dim rsPbsTrans As Microsoft.Office.Interop.Access.Dao.Recordset
        Dim rsCust As Microsoft.Office.Interop.Access.Dao.Recordset
        Dim rsProd As Microsoft.Office.Interop.Access.Dao.Recordset
        Dim dxBlock, dxResult As String
        Dim sDate As Date
        Dim counterY As Integer
        Dim qrString As String
        Dim CSID As String, TempPromo As String
        Dim fldName As String
        Dim RetailProfile As Boolean
        Dim brName, cCode As String
        Dim iAmount, iCogs As Double
        Dim RefField As String
        Dim ExportValues As Boolean
        Dim tempDate As DateTime
        Dim dFrom, dTo As String
        Dim boolComma As Boolean
        Dim strmyID As String  'Member ID
        Dim dCount, fromHour, toHour, fromMinute, toMinute As Integer
        Dim rsT As Microsoft.Office.Interop.Access.Dao.Recordset
        Dim tempName As String

        If AutoStart Then WriteAction("sendStktransSales", False)
        Try
            ' Both databases are opened. isSplitDB decides which one holds pbstrans and stktrans.
            Pbsdb = DBEngine.OpenDatabase(DbLocation & "\PBS.Mdb", , True, "")
            Pbodb = DBEngine.OpenDatabase(DbLocation & "\PBO.Mdb", , True, "")

            rsInfo = Pbsdb.OpenRecordset("Info")
            rsPbsInfo = Pbsdb.OpenRecordset("PbsInfo")
            rsProd = Pbsdb.OpenRecordset("Product")
            rsProd.Index = "Part"
            rsCust = Pbsdb.OpenRecordset("Customer")
            rsCust.Index = "CustCode"

            sDate = CDate(rsInfo.Fields("PbsDate").Value & "")
            ssd = sDate.ToString("dd/MMM/yyyy")
            seq = 0 'Export Session.
            strmyID = ""
            'Build Criteria
            txtStatus.AppendText("# Product Transactions" & ControlChars.NewLine)
            txtStatus.AppendText("--------------------------------------" & ControlChars.NewLine)
            txtStatus.AppendText("Gathering Data...")
            ' The pickers lose their time part. The dd/MMM/yyyy format puts the month name into
            ' the Access #date# literals, so day and month cannot be swapped.
            Dim dtFrom As Date = pckFromDate.Value.Date
            Dim dtTo As Date = pckToDate.Value.Date
            dFrom = dtFrom.ToString("dd/MMM/yyyy")
            dTo = dtTo.ToString("dd/MMM/yyyy")
            System.Windows.Forms.Application.DoEvents()
            Dim _batchNo As Double = 0
            ds = New DataSet
            ' In last-batch mode the server returns the highest BatchNo it already holds for this
            ' store. A DataSetName longer than 20 characters is taken as an error text from the
            ' service and is rethrown with a "!" prefix. If no row comes back, _batchNo stays 0
            ' and the date range is used.
            If radFromLastBatch.Checked Then
                tmpDate = "Select top 1 BatchNo, Date from DetailTrans where StoreCode ='" & (StoreCode & "").Replace("'", "''") & "' Order By BatchNo Desc"
                ds = pws.GetCDS(tmpDate, "DetailTrans", ServerLocation, "BradeZaStats.mdb")
                If Len(ds.DataSetName) > 20 Then
                    Throw New Exception("!" & ds.DataSetName)
                End If
                If ds.Tables(0).Rows.Count > 0 Then
                    _batchNo = Val(ds.Tables(0).Rows(0)("BatchNo"))
                End If
            End If


            ' First pass: the PartSales and PartCOGS totals are set to zero on every IE header in
            ' scope. The line loop below then rebuilds them from stktrans, so sending the same
            ' range again does not double the totals.
            tmpDate = "Select ID, PartSales, PartCOGS, DueDate, UID from pbstrans "
            If radFromLastBatch.Checked And _batchNo > 0 Then
                tmpDate = tmpDate & "where BatchNo > " & _batchNo
            Else
                tmpDate = tmpDate & "where (DueDate >=#" & dFrom & "# and DueDate <=#" & dTo & "#)"
            End If
            If csgnActive Then
                Dim cname As String = Trim(cboCsgnArea.Text.Split("-")(0) & "")
                ' The area filter uses part 0 of the branch text, with single quotes doubled for
                ' the SQL literal.
                tmpDate = tmpDate & "  and (Area = '" & cname.Replace("'", "''") & "') "
            End If
            tmpDate = tmpDate & "  and (ID Like 'IE*') Order By UID "
            If isSplitDB Then
                rsPbsTrans = Pbodb.OpenRecordset(tmpDate)
            Else
                rsPbsTrans = Pbsdb.OpenRecordset(tmpDate)
            End If

            If rsPbsTrans.RecordCount > 0 Then
                ' In DAO, RecordCount is only complete after MoveLast, so the cursor goes to the
                ' end and then back to the start.
                rsPbsTrans.MoveLast()
                rsPbsTrans.MoveFirst()
                iCogs = 0
                While Not rsPbsTrans.EOF
                    EditRec(rsPbsTrans)
                    rsPbsTrans.Fields("PartSales").Value = 0
                    rsPbsTrans.Fields("PartCOGS").Value = 0
                    UpdateRec(rsPbsTrans)
                    iCogs += 1
                    tmpDate = txtStatus.Text & ControlChars.NewLine & "Scanning Transactions: "
                    ' Every 100th header adds a progress line that shows the count and the
                    ' DueDate.
                    If (iCogs Mod 100) = 0 Then
                        txtStatus.Text = tmpDate & Str(iCogs) & " -  " & rsPbsTrans.Fields("DueDate").Value & ""
                        System.Windows.Forms.Application.DoEvents()
                    End If

                    rsPbsTrans.MoveNext()
                End While
            End If
            rsPbsTrans.Close()

            tmpDate = ""
            tmpDate = "Select UID, ID, Part, DueDate, Invno, Reference, Lne, Supp, PreTaxPrice, FOB, Cost, BatchNo, Enteredfrom, PromoLine from Stktrans "
            If radFromLastBatch.Checked And _batchNo > 0 Then
                tmpDate = tmpDate & "where BatchNo > " & _batchNo
            Else
                tmpDate = tmpDate & "where (DueDate >=#" & dFrom & "# and DueDate <=#" & dTo & "#)"
            End If

            If csgnActive Then
                Dim cname As String = Trim(cboCsgnArea.Text.Split("-")(0) & "")
                tmpDate = tmpDate & "  and (FromArea = '" & cname.Replace("'", "''") & "') "
            End If
            tmpDate = tmpDate & "  and (ID Like 'IE*') "
            ' Only lines entered from POS, WI or IE are kept. Part > '.' drops blank part codes.
            ' The selection must match the header pass above, or the rebuilt totals would not
            ' cover the same lines.
            tmpDate = tmpDate & "and (Enteredfrom = 'POS' OR Enteredfrom = 'WI' OR Enteredfrom = 'IE') and (Part > '.') Order By UID"
            If isSplitDB Then
                rsStktrans = Pbodb.OpenRecordset(tmpDate)
            Else
                rsStktrans = Pbsdb.OpenRecordset(tmpDate)
            End If
            ' The Exit Sub here and the later ones still run the Finally block, so recordsets and
            ' databases are closed.
            If rsStktrans.RecordCount = 0 Then
                txtStatus.AppendText(ControlChars.NewLine & " - Nothing to send..." & ControlChars.NewLine)
                If AutoStart Then WriteAction(" Nothing to send...", False)
                Exit Sub
            Else

                rsStktrans.MoveLast()
                rsStktrans.MoveFirst()
                ' ttStr must be the full count because the last block is found by testing ttSv =
                ' ttStr.
                ttStr = rsStktrans.RecordCount
                txtStatus.AppendText(ControlChars.NewLine & " Records to Send :" & Str(rsStktrans.RecordCount) & ControlChars.NewLine)
                counterY = 0
                ttSv = 0 'Total Trans we're left with.
                fldName = ""
                CounterX = rsStktrans.Fields.Count
                'Stack data records.
                ReDim dtaFields(14)
                ' One buffer of dataBlock slots is reused for every block. counterY is the 1-based
                ' slot number within the current block.
                ReDim stktransData(CInt(dataBlock - 1))
                lastBatchtmp = 0
                txtStatus.AppendText(" Sending Transactions : ")
                System.Windows.Forms.Application.DoEvents()
                ExportValues = False
                While Not rsStktrans.EOF
                    ttSv += 1
                    counterY += 1

                    RetailProfile = True
                    CSID = ""
                    brName = ""
                    cCode = ""

                    TempPromo = ""
                    If rsStktrans.Fields("PromoLine").Value = True Then
                        TempPromo = "P"
                    End If

                    'Export by Uniform Retail Profile WITHOUT Member.
                    RetailProfile = True
                    ' qrString starts at "1" and becomes "2" when the header's PmtMethod is "9".
                    ' If chkRetailCalc is ticked, that value is replaced by a customer-type check
                    ' further down.
                    qrString = "1"
                    If isSplitDB Then
                        ' A table recordset is opened for each line so Seek can use the ID index.
                        ' A match adds PreTaxPrice×Supp and Cost×Supp to the header. Example: Supp
                        ' 2, price 10 and cost 6 add 20 to PartSales and 12 to PartCOGS.
                        rsPbsTrans = Pbodb.OpenRecordset("Pbstrans")
                    Else
                        rsPbsTrans = Pbsdb.OpenRecordset("Pbstrans")
                    End If
                    rsPbsTrans.Index = "ID"
                    KeyField = rsStktrans.Fields("ID").Value
                    rsPbsTrans.Seek("=", rsStktrans.Fields("ID").Value & "")
                    If Not rsPbsTrans.NoMatch Then
                        EditRec(rsPbsTrans)
                        iCogs = Val(rsPbsTrans.Fields("PartSales").Value & "")
                        iAmount = Val(rsPbsTrans.Fields("PartCOGS").Value & "")
                        rsPbsTrans.Fields("PartSales").Value = iCogs + Val(rsStktrans.Fields("PreTaxPrice").Value & "") * Val(rsStktrans.Fields("Supp").Value & "")
                        rsPbsTrans.Fields("PartCOGS").Value = iAmount + Val(rsStktrans.Fields("Cost").Value & "") * Val(rsStktrans.Fields("Supp").Value & "")
                        If Trim(rsPbsTrans.Fields("PmtMethod").Value & "") = "9" Then qrString = "2"
                        UpdateRec(rsPbsTrans)
                    Else
                        ' A line with no header is only logged and is still exported.
                        txtStatus.AppendText("# " & rsStktrans.Fields("ID").Value & "" & " - Missing from Pbstrans")
                    End If
                    rsPbsTrans.Close()

                    'Report Member ID.
                    If chkRetailCalc.Checked Then
                        qrString = "1"
                        ' The customer is looked up by the line's Reference. Type "T" gives "2",
                        ' and any other type or no match keeps "1".
                        rsCust.Seek("=", rsStktrans.Fields("Reference").Value & "")
                        If Not rsCust.NoMatch Then
                            RetailProfile = UCase(Trim(rsCust.Fields("CustomerType").Value & "")) = "T"
                            If RetailProfile = True Then qrString = "2"
                        End If
                    Else
                    End If

                    ' Fixed field order the receiving service reads by position. Slot 14 is never
                    ' set, so each record ends with an empty field.
                    dtaFields(0) = StoreCode
                    dtaFields(1) = Trim(rsStktrans.Fields("DueDate").Value & "")
                    dtaFields(2) = Trim(rsStktrans.Fields("InvNo").Value & "")
                    dtaFields(3) = qrString
                    dtaFields(4) = Trim(rsStktrans.Fields("Lne").Value & "")
                    dtaFields(5) = Trim(rsStktrans.Fields("Part").Value & "")
                    dtaFields(6) = CSID
                    dtaFields(7) = Trim(rsStktrans.Fields("Supp").Value & "")
                    dtaFields(8) = Val(rsStktrans.Fields("PreTaxPrice").Value & "")
                    dtaFields(9) = Val(rsStktrans.Fields("FOB").Value & "")
                    dtaFields(10) = Val(rsStktrans.Fields("Cost").Value & "")
                    dtaFields(11) = TempPromo
                    dtaFields(12) = brName
                    dtaFields(13) = Val(rsStktrans.Fields("BatchNo").Value & "")
                    stktransData(counterY - 1) = String.Join("~_", dtaFields)
                    ' A block is sent when the buffer is full or the last record is reached.
                    ' Example: 2350 records send at 1000, 2000 and 2350. The last block is trimmed
                    ' to 350 entries so slots left over from the previous block are not sent.
                    ExportValues = (counterY = dataBlock) Or (ttSv = ttStr)
                    If ExportValues = True Then
                        If ttSv = ttStr Then
                            ReDim Preserve stktransData(CInt(counterY - 1))
                        End If
                        dxBlock = String.Join("~|", stktransData)
                        txtStatus.AppendText(Str(ttSv))
                        System.Windows.Forms.Application.DoEvents()
                        ' The block is logged before sending, so the exact payload can be traced
                        ' if the call fails.
                        WriteDxEntry("Stktrans (" & ttSv & "): " & dxBlock)

                        dxResult = pws.ReceiveProductSales(ServerLocation, dxBlock)  'If successful then proceed
                        ' Any reply other than "Success" stops the export. Blocks already sent and
                        ' header totals already written stay as they are.
                        If (dxResult <> "Success") Then
                            txtStatus.AppendText(ControlChars.NewLine & " *** ERROR (A):" & dxResult)
                            Exit Sub
                        End If
                        ExportValues = True   'Set to true as this will allow exporting of Stktrans.
                        counterY = 0
                        prgStatus.Maximum = ttStr
                        ' The value is ttSv-1 so it stays below Maximum, which is ttStr.
                        If ttSv <= ttStr Then prgStatus.Value = CInt(ttSv - 1)
                        System.Windows.Forms.Application.DoEvents()
                    End If
                    rsStktrans.MoveNext()
                End While
                txtStatus.AppendText(ControlChars.NewLine & " - Sent " & Str(ttSv) & " of " & Str(ttStr))
                If AutoStart Then WriteAction("Sent " & Str(ttSv) & " of " & Str(ttStr), False)

            End If
            txtStatus.AppendText(ControlChars.NewLine & ">>>> Finished Product Transactions : " & Now & ControlChars.NewLine)
            rsStktrans.Close()
            rsInfo.Close()
            rsPbsInfo.Close()
            Pbodb.Close()

        Catch E1 As Exception
            ' KeyField holds the ID of the line being processed, so the error names the
            ' transaction it stopped on.
            Dim _msg As String = "!StkID: " & KeyField & " - " & E1.Message
            Valid = False
            txtStatus.AppendText(ControlChars.NewLine & " *** ERROR (B): " & _msg & " ")
            If AutoStart Then WriteAction(E1.Message, True)
            lblStatus.Visible = False
            System.Windows.Forms.Application.DoEvents()
            Exit Sub
        Finally
            ' Cleanup runs on a normal finish, on an early Exit Sub and on an error. Each database
            ' close has its own guard so one failure does not skip the rest.
            CloseRecordset(rsStktrans)
            CloseRecordset(rsPbsTrans)
            CloseRecordset(rsInfo)
            CloseRecordset(rsPbsInfo)
            CloseRecordset(rsProd)
            CloseRecordset(rsCust)
            Try
                Pbsdb.Close()
            Catch
            End Try
            Try
                Pbodb.Close()
            Catch
            End Try
        End Try
        Me.Cursor = Cursors.Default
    End Sub

    ''' <summary>
    ''' Skips Nothing and ignores any error from Close, so it can be called for every recordset
    ''' whatever state the export left it in.
    ''' </summary>
    Private Sub CloseRecordset(ByVal rs As Microsoft.Office.Interop.Access.Dao.Recordset)
        If rs Is Nothing Then Exit Sub
        Try
            rs.Close()
        Catch
        End Try
    End Sub

End Class
