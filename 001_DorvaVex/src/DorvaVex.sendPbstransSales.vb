' Uploads sales and stock figures from the local Access databases to the online stats service.
' sendPbstransSales reads POS, WI and IE transactions from Pbstrans. It selects either those after
' the last batch the server already holds or those in the picked date range. It turns each
' transaction into a '~_'-joined row and posts up to 1000 rows at a time, joined with '~|',
' through pws.ReceiveSummarySales. sendStockAnalysis totals stock value, dead stock and core-part
' compliance from Product and posts them as a header row plus one detail row through
' pws.UpdateDXData. Both report progress in txtStatus, log through WriteAction when AutoStart is
' set, clear Valid on an exception and restore the cursor on exit.
Imports System.Data.SqlClient
Imports ICSharpCode.SharpZipLib
Imports ICSharpCode.SharpZipLib.Zip
Imports Microsoft.Office.Interop.Access
Imports Microsoft.Office.Interop.Access.Dao
Imports System.Data.OleDb
Imports System.Math

Partial Public Class DorvaVex
    Inherits System.Windows.Forms.Form

#Region "Send Summary Transaction Details"
    ''' <summary>
    ''' Both databases are opened fresh here and closed in the Finally block, which also runs when a
    ''' GoTo FinalBit leaves the Try early.
    ''' </summary>
    Private Sub sendPbstransSales()
        Me.Cursor = Cursors.WaitCursor
        Dim rstPbstrans As Dao.Recordset
        Dim rstCust As Dao.Recordset
        Dim rstGroup As Dao.Recordset
        Dim SalesData As String = ""
        Dim r As Integer
        Dim Sales() As String
        Dim SalesField() As String
        Dim salesThreshold As Double = 1000
        Dim CDS As DataSet, recNo As Integer
        Dim ColumnCount As Integer
        Dim strSQL As String
        Dim BatchLimit As Object
        Dim SalesVal As Object
        Dim rstInfo As Dao.Recordset
        Dim tmpAval As Double, recCount As Integer
        Dim tmpVal As String
        Dim tmpLastDate As Date
        Dim SendLast As String
        Dim rstPbsInfo As Dao.Recordset
        Dim strType As String
        Dim strCustType As String
        Dim FromDate, ToDate As String
        Dim rstProd As Dao.Recordset
        Dim Req As Boolean
        Dim strResult As String
        Dim strArea As String

        If AutoStart = True Then WriteAction("SendSummaryTransactions", False)
        Try
            ' Clearing the shared fields first means that if an open fails, the Finally block does
            ' not close a handle left over from an earlier call.
            Pbsdb = Nothing : Pbodb = Nothing
            Pbsdb = DBEngine.OpenDatabase(DbLocation + "\pbs.mdb")
            Pbodb = DBEngine.OpenDatabase(DbLocation + "\pbo.mdb")

            rstInfo = Pbsdb.OpenRecordset("Info")
            rstPbsInfo = Pbsdb.OpenRecordset("PbsInfo")
            rstProd = Pbsdb.OpenRecordset("Product")
            ' DAO needs an Index on a table-type recordset before Seek can be used on it, as
            ' rstCust is below.
            rstProd.Index = "Part"
            rstCust = Pbsdb.OpenRecordset("Customer")
            rstCust.Index = "CustCode"
            rstGroup = Pbsdb.OpenRecordset("Group")
            rstGroup.Index = "Code"
            tmpLastDate = Nothing
            ' Appending an empty string turns a null PbsDate into an empty string, which cannot be
            ' converted to Date and raises an error that the Catch reports.
            tmpLastDate = rstInfo.Fields("PbsDate").Value & ""
            SendLast = tmpLastDate.ToString("dd/MMM/yyyy")
            recCount = 0
            strType = ""
            strCustType = rstInfo.Fields("CashCust").Value
            txtStatus.AppendText(vbNewLine & "# Summary Transactions" & vbNewLine)
            txtStatus.AppendText("--------------------------------------" & vbNewLine)
            txtStatus.AppendText("Gathering Data...")
            ' A month name in the Jet #...# literals avoids confusing the day with the month.
            FromDate = pckFromDate.Value.Date.ToString("dd/MMM/yyyy")
            ToDate = pckToDate.Value.Date.ToString("dd/MMM/yyyy")
            Application.DoEvents()
            tmpAval = 0
            CDS = New DataSet()

            If radFromLastBatch.Checked = True Then
                ' Get last sent BatchNo
                tmpVal = "Select top 1 BatchNo, Date from SummaryTrans where StoreCode ='" & Replace(StoreCode, "'", "''") & "' Order By BatchNo Desc"
                ' Asks the stats server for the highest BatchNo already stored for this store,
                ' with single quotes in the store code doubled for the SQL string.
                CDS = pws.GetCDS(tmpVal, "SummaryTrans", ServerLocation, "BradeZaStats.mdb")
                ' The service uses the dataset name as an error channel: a name longer than 20
                ' characters is taken as error text and raised with a '!' prefix.
                If Len(CDS.DataSetName) > 20 Then
                    Throw New System.Exception("!" & CDS.DataSetName)
                End If
                If CDS.Tables(0).Rows.Count > 0 Then
                    ' tmpAval stays 0 when the server has no rows for the store, which makes the
                    ' query below fall back to the date range.
                    tmpAval = Val(CDS.Tables(0).Rows(0).Item("BatchNo"))
                End If
            End If

            strSQL = "Select uid, Id, CustCode, Name, Duedate, Parts, Profit, Items, Invno,BatchNo, EnteredFrom, PmtMethod from Pbstrans "
            ' If the last server batch is 57, only rows with BatchNo 58 and up are read, whatever
            ' dates are picked.
            If radFromLastBatch.Checked = True And tmpAval > 0 Then
                strSQL = strSQL & "where BatchNo > " & tmpAval
            Else
                strSQL = strSQL & "where (DueDate >=#" & FromDate & "# and DueDate <=#" & ToDate & "#)"
            End If
            If csgnActive = True Then
                ' Only the text before the first '-' of the combo entry is used as the area, so
                ' 'N1 - North' gives 'N1'.
                strArea = Trim(cboCsgnArea.Text.Split("-")(0) & "")
                strSQL = strSQL & "  and (Area = '" & Replace(strArea, "'", "''") & "') "
            End If
            ' The Jet wildcard * keeps only IDs that start with IE, and ordering by ID fixes the
            ' send order. Each added clause can start with 'and' because a where clause is always
            ' present by now.
            strSQL = strSQL & " and (ID Like 'IE*') and (Enteredfrom = 'POS' OR Enteredfrom = 'WI' OR Enteredfrom = 'IE') " _
                            & " ORDER BY ID "

            If isSplitDB = True Then
                rstPbstrans = Pbodb.OpenRecordset(strSQL)
            Else
                rstPbstrans = Pbsdb.OpenRecordset(strSQL)
            End If
            ' A DAO recordset reports 0 only when it is empty, so this test is sound before the
            ' MoveLast below.
            If rstPbstrans.RecordCount = 0 Then
                txtStatus.AppendText(vbNewLine & " - " & "Nothing to send..." & vbNewLine)
                If AutoStart = True Then WriteAction(" Nothing to send...", False)
                GoTo FinalBit
            Else
                ' Visiting the last record makes RecordCount give the full total rather than the
                ' rows seen so far. recCount is what the loop uses to spot the final record.
                rstPbstrans.MoveLast()
                rstPbstrans.MoveFirst()
                recCount = rstPbstrans.RecordCount
            End If

            txtStatus.AppendText(vbNewLine & " Records to Send : " & Str(rstPbstrans.RecordCount) & vbNewLine)
            BatchLimit = 0
            recNo = 0
            r = 0 : ColumnCount = rstPbstrans.Fields.Count
            ReDim SalesField(0 To 10)
            ' Sales holds one batch of joined rows and is reused, by overwriting, for every batch.
            ReDim Sales(0 To salesThreshold - 1)
            SalesVal = 0
            txtStatus.AppendText(" Sending Transactions : ")
            Application.DoEvents()
            Req = False

            While Not rstPbstrans.EOF
                recNo = recNo + 1
                BatchLimit = BatchLimit + 1
                ' With chkRetailCalc ticked, a customer whose CustomerType is T is Trade.
                ' Otherwise payment method 9 marks Trade, and everything else, including unknown
                ' customers, is Retail.
                If chkRetailCalc.Checked = True Then
                    strType = "Retail"
                    rstCust.Seek("=", rstPbstrans.Fields("CustCode").Value & "")
                    If rstCust.NoMatch = False Then
                        If UCase(Trim(rstCust.Fields("CustomerType").Value & "")) = "T" Then
                            strType = "Trade"
                        End If
                    End If
                Else
                    strType = "Retail"
                    If Trim(rstPbstrans.Fields("PmtMethod").Value & "") = "9" Then
                        strType = "Trade"
                    End If
                End If
                SalesField(0) = StoreCode
                SalesField(1) = StoreName
                SalesField(2) = Trim(rstPbstrans.Fields("DueDate").Value & "")
                SalesField(3) = strType
                SalesField(4) = Format(Val(rstPbstrans.Fields("Parts").Value & ""), "#######.###0")
                ' Parts is sent as the sale value and Parts minus Profit as the cost, so Parts 150
                ' and Profit 40 give a cost of 110. Field 6 counts the row as one transaction.
                SalesField(5) = Format(Val(rstPbstrans.Fields("Parts").Value & "") - Val(rstPbstrans.Fields("Profit").Value & ""), "#######.###0")
                SalesField(6) = 1
                SalesField(7) = Val(rstPbstrans.Fields("Items").Value & "")
                SalesField(8) = Trim(rstPbstrans.Fields("ID").Value & "")
                SalesField(9) = Val(rstPbstrans.Fields("BatchNo").Value & "")
                ' BatchLimit runs 1 to salesThreshold within a batch, so the row lands at slot
                ' BatchLimit-1.
                Sales(BatchLimit - 1) = String.Join("~_", SalesField)

                ' With 2500 records, batches go out at recNo 1000 and 2000 with BatchLimit 1000,
                ' and the last goes out at recNo 2500 with BatchLimit 500.
                If (BatchLimit = salesThreshold Or recNo = recCount) Then
                    If recNo = recCount Then
                        ' Trimming to the rows of this final batch stops rows left in the higher
                        ' slots by the previous full batch from being sent again.
                        ReDim Preserve Sales(0 To BatchLimit - 1)
                    End If
                    SalesData = String.Join("~|", Sales)
                    txtStatus.AppendText(Str(recNo))
                    Application.DoEvents()
                    ' The whole payload is written by WriteDxEntry before it is posted.
                    WriteDxEntry("Pbstrans (" & recNo & "): " & SalesData)
                    strResult = pws.ReceiveSummarySales(ServerLocation, SalesData)
                    ' Batches already accepted stay on the server, while the rest of the records
                    ' are not sent in this run.
                    If strResult <> "Success" Then
                        txtStatus.AppendText(vbNewLine & " *** ERROR (C):" & strResult)
                        ' Jumping to FinalBit skips the "Sent" summary.
                        GoTo FinalBit
                    Else
                        Req = True
                        BatchLimit = 0
                        ' The bar's Maximum is the total record count and its Value trails recNo
                        ' by one.
                        prgStatus.Maximum = recCount
                        If recNo <= recCount Then
                            prgStatus.Value = recNo - 1
                        End If
                        Application.DoEvents()
                    End If
                End If
                rstPbstrans.MoveNext()
            End While

            txtStatus.AppendText(vbNewLine & " - " & "Sent " & Str(recNo) & " of " & Str(recCount))
            If AutoStart = True Then WriteAction("Sent " & Str(recNo) & " of " & Str(recCount), False)
            txtStatus.AppendText(vbNewLine & ">>>> Finished Summary : " & Now() & vbNewLine & vbNewLine)
        Catch ex As System.Exception
            Dim tmpstr As String = "!" & ex.Message
            ' The '!' prefix matches the form used for service errors raised above.
            txtStatus.AppendText(vbNewLine & " *** ERROR (D):" & tmpstr & vbNewLine)
            If AutoStart = True Then WriteAction(ex.Message, True)
            Valid = False
            lblStatus.Visible = False
            Application.DoEvents()
        Finally
            ' The recordsets and databases are only closed if they were opened, so an early
            ' failure leaves the later ones untouched.
            If rstPbstrans IsNot Nothing Then rstPbstrans.Close()
            If rstGroup IsNot Nothing Then rstGroup.Close()
            If rstCust IsNot Nothing Then rstCust.Close()
            If rstProd IsNot Nothing Then rstProd.Close()
            If rstInfo IsNot Nothing Then rstInfo.Close()
            If rstPbsInfo IsNot Nothing Then rstPbsInfo.Close()
            If Pbodb IsNot Nothing Then Pbodb.Close()
            If Pbsdb IsNot Nothing Then Pbsdb.Close()
        End Try
' Reached after normal completion, after the Catch, or by GoTo from inside the Try, in which case
' the Finally block runs first.
FinalBit:
        Me.Cursor = Cursors.Default
    End Sub

    ''' <summary>
    ''' Computes one month's stock figures for the store and sends them in a single UpdateDXData
    ''' call.
    ''' </summary>
    Private Sub sendStockAnalysis()
        Me.Cursor = Cursors.WaitCursor

        Dim SAPass As Integer, SAFail As Integer, SAResult As Integer
        Dim strCoreData As DataSet
        Dim strTotalCoreData As DataSet
        Dim strValueData As DataSet
        Dim strDeadData As DataSet
        Dim strLastUpdate As String
        Dim DXData As String
        Dim SAField() As String
        Dim DXField() As String
        Dim strSQL As String
        Dim strLastUpd As String
        Dim strCheckSQL As String
        Dim intStkQty, intDeadStk, intStkMonth, intStkYear, intPosted As Integer
        Dim strStoreCode As String
        Dim recPostCheck As DataSet

        If AutoStart = True Then WriteAction("SendStockAnalysis", False)
        Try
            ' The web service URL is rebuilt from HostIP on every run before any call to pws.
            pws.Url = "http://" & HostIP & "/peachonlineserver/Online.asmx"
            txtStatus.AppendText(vbNewLine & "# Stock Analysis" & vbNewLine)
            txtStatus.AppendText("--------------------------------------" & vbNewLine)
            txtStatus.AppendText("Gathering Data...")
            Application.DoEvents()

            strValueData = New DataSet()
            strSQL = "SELECT sum(instkqty * avecost) as stkVal FROM PRODUCT"
            strValueData = NetObj.GetPBSData(strSQL, "Product", peachdb, "", 0, False, "", "", False, "")
            ' intStkQty is declared Integer along with the other names on its Dim line, so the
            ' stock value is rounded to a whole number. A total beyond the Integer range raises an
            ' error that the Catch reports.
            intStkQty = Val(strValueData.Tables(0).Rows(0).Item("stkVal") & "")

            strDeadData = New DataSet()
            strLastUpd = Format(DateAdd(DateInterval.Day, -365, Now), "dd/MMM/yyyy")
            strSQL = "SELECT sum(instkqty * avecost) as deadStk FROM PRODUCT "
            ' Dead stock is the value of in-stock parts whose last sale and last purchase are both
            ' missing or at least 365 days old.
            strSQL = strSQL & "where (lsaledate <= #" & strLastUpd & "# or lsaledate is null) and (lpurdate <= #" & strLastUpd & "# or lpurdate is null)  and instkqty > 0"
            strDeadData = NetObj.GetPBSData(strSQL, "Product", peachdb, "", 0, False, "", "", False, "")
            intDeadStk = Val(strDeadData.Tables(0).Rows(0).Item("deadStk") & "")

            strCoreData = New DataSet()
            strSQL = "SELECT count(part) as coreCnt FROM PRODUCT where core = true and instkqty > 0"
            strCoreData = NetObj.GetPBSData(strSQL, "Product", peachdb, "", 0, False, "", "", False, "")
            SAPass = Val(strCoreData.Tables(0).Rows(0).Item("coreCnt") & "")

            ' Get TOTAL count of ALL core parts
            strTotalCoreData = New DataSet()
            strSQL = "SELECT count(part) as coreCnt FROM PRODUCT where core = true"
            strTotalCoreData = NetObj.GetPBSData(strSQL, "Product", peachdb, "", 0, False, "", "", False, "")
            ' SAFail receives the total number of core parts, whether or not they are in stock.
            SAFail = Val(strTotalCoreData.Tables(0).Rows(0).Item("coreCnt") & "")

            SAResult = 0

            ' With 45 of 60 core parts in stock the result is 75. A ratio such as 2 of 3 is
            ' rounded to 67 on assignment to the Integer, and a zero count on either side leaves
            ' 0.
            If SAPass <> 0 And SAFail <> 0 Then
                SAResult = (SAPass / SAFail) * 100
            End If

            strLastUpdate = txtLastUpd.Text
            ' Any text that is not a date is sent as 'Never Run'.
            If IsDate(strLastUpdate) = False Then strLastUpdate = "Never Run"

            ' Set start date parameters for existing record check
            intPosted = 0

            strStoreCode = StoreCode
            ' The month and year come from the From date picker and select which period's row is
            ' checked and sent.
            intStkMonth = Month(pckFromDate.Value)
            intStkYear = Year(pckFromDate.Value)

            recPostCheck = New DataSet()
            strCheckSQL = "Select UID from StockAnalysis "
            strCheckSQL = strCheckSQL & "where StoreCode ='" & Replace(strStoreCode, "'", "''") & "' AND StkMonth = " & intStkMonth & " AND StkYear = " & intStkYear
            recPostCheck = pws.GetCDS(strCheckSQL, "StockAnalysis", ServerLocation, "BradeZaStats.mdb")

            ' The UID of an existing row for this store and period, or 0 when there is none,
            ' becomes the first field of the detail row.
            If recPostCheck.Tables.Count > 0 Then
                If recPostCheck.Tables(0).Rows.Count > 0 Then
                    intPosted = Val(recPostCheck.Tables(0).Rows(0).Item("UID"))
                End If
            End If

            ReDim DXField(0 To 1)
            ReDim SAField(0 To 7)

            ' Header
            SAField(0) = "UID"
            SAField(1) = "StoreCode"
            SAField(2) = "StkMonth"
            SAField(3) = "StkYear"
            SAField(4) = "StockValue"
            SAField(5) = "DeadStock"
            SAField(6) = "LSyncDate"
            SAField(7) = "CoreCompliance"
            DXField(0) = String.Join("~_", SAField)

            ' Detail
            SAField(0) = intPosted
            SAField(1) = strStoreCode
            SAField(2) = intStkMonth
            SAField(3) = intStkYear
            SAField(4) = intStkQty
            SAField(5) = intDeadStk
            SAField(6) = strLastUpdate
            SAField(7) = SAResult

            DXField(1) = String.Join("~_", SAField)
            DXData = String.Join("~|", DXField)
            ' The reply is stored in the form's Result field, and anything other than "Success" is
            ' shown as an SA1 error.
            Result = pws.UpdateDXData(DXData, "StockAnalysis", ServerLocation, "BradeZaStats.mdb")

            If Result <> "Success" Then
                txtStatus.AppendText(vbNewLine & " *** ERROR (SA1):" & Result)
                GoTo FinalBit
            End If
            txtStatus.AppendText(vbNewLine & ">>>> Finished Stock Analysis : " & Now() & vbNewLine & vbNewLine)
            Application.DoEvents()
        Catch ex As System.Exception
            Dim tmpstr As String = "!" & ex.Message
            txtStatus.AppendText(vbNewLine & " *** ERROR (SA2):" & tmpstr & vbNewLine)
            If AutoStart = True Then WriteAction(ex.Message, True)
            Valid = False
            lblStatus.Visible = False
            Application.DoEvents()
        End Try
FinalBit:
        Me.Cursor = Cursors.Default
    End Sub

    ''' <summary>
    ''' Hands the report work to PrepReport.
    ''' </summary>
    Private Sub btnReport_Click(sender As System.Object, e As System.EventArgs) Handles btnReport.Click
        PrepReport()
    End Sub
#End Region
End Class
