' Posts a workshop invoice. UpdateWTSQL reads company settings from Info, PbsInfo and BusInfo and
' the posting's header values from pbsO, and splits parts, labour and freight into pre-tax amounts
' and GST. It rejects repeat or out-of-month postings, then queues statements from the update
' helpers into one batch and sends it with PBS.updateD. It reads Custset, so OpenRecordsets must
' have run first. CloseRecordsets releases what OpenRecordsets opened. InfoUpdateDAO picks the
' invoice number and transaction ID on the DAO path.
Imports PeachDataServerSQL
Imports System.Data.SqlClient
Imports System.IO
Imports System.Web.Services
Imports System.Math

Imports GemBox.Spreadsheet

Imports Microsoft.Office.Interop

Namespace Global.GalleVan
Partial Friend Class UpdateWorkShop

    Private Sub UpdateWTSQL()

        ' Any failure below ends up in the Catch, which turns it into a Status message starting
        ' with "!", so the batch is never sent.
        Try

            Dim sw As New Stopwatch

            sw.Start()

            InfoDS = PBS.getD("Select PbsDate,CsgnWH,CsgnYN,RoundTo,BOSystem,CutYN,PeriodNo,YearNo,COSupply,AutoKit,KitFromCsgn from Info", dbLocation)
            PbsinfoDS = PBS.getD("Select GSTIncPrice,SupressKitTrn,ActivePartsOnly,EnforceInvoiceSalesperson,GLSalesYN,IndustryStyle,KitCheckStockLvl,TaxRateA,TaxRateB,TaxRateC,TaxRateD,TaxRateE,TaxRateG,TaxRateG,TaxRateH,KitCheckStockLvl from PbsInfo", dbLocation)
            BusinfoDS = PBS.getD("Select TrackSerialNumbers,ReCostItem,SyncLocationQty,SalesIncludeUsage,TIUsage,IECOZero,RewardPointsperDollar,CsgnInvoiceNumbers,CsgnLocalCosts,POSRounding,CsgnTfrCO from BusInfo", dbLocation)

            ' Appending "" turns a DBNull field into an empty string before Trim or Val, so
            ' missing settings read as blank or zero.
            PbsDate = Trim(InfoDS.Tables(0).Rows(0).Item("PbsDate") & "")
            CsgnYN = InfoDS.Tables(0).Rows(0).Item("CsgnYN")
            CsgnWH = Trim(InfoDS.Tables(0).Rows(0).Item("CsgnWH") & "")
            RoundTo = Val(InfoDS.Tables(0).Rows(0).Item("RoundTo") & "")
            PrimaryGSTRate = Val(PbsinfoDS.Tables(0).Rows(0).Item("TaxRateG") & "")
            GSTInvPrice = Val(PbsinfoDS.Tables(0).Rows(0).Item("GSTIncPrice") & "")
            ' Any non-zero stored value counts as tracking being on.
            TrackSerialNumbers = Val(BusinfoDS.Tables(0).Rows(0).Item("TrackSerialNumbers")) <> 0


            CsgnIE = PBS.getO(pbsO, 1, "CsgnList")

            CsgnList = PBS.getO(pbsO, 1, "CsgnList")

            PBSUser = Trim(PBS.getO(pbsO, 1, "UserID"))
            Recall = PBS.getO(pbsO, 1, "Recall")
            Account = Val(PBS.getO(pbsO, 1, "Account"))
            BackOrders = Val(PBS.getO(pbsO, 1, "BackOrders"))
            Scan = Val(PBS.getO(pbsO, 1, "Scan"))
            AllowCashDisc = Val(PBS.getO(pbsO, 1, "AllowCashDisc"))
            SubTotal = Val(PBS.getO(pbsO, 1, "SubTotal"))
            Freight = Val(PBS.getO(pbsO, 1, "Freight"))
            SalesTax = Val(PBS.getO(pbsO, 1, "SalesTax"))
            Total = Val(PBS.getO(pbsO, 1, "Total"))
            freightSalestax = Val(PBS.getO(pbsO, 1, "FreightSalesTax"))
            Tendered = Val(PBS.getO(pbsO, 1, "Tendered"))
            Change = Val(PBS.getO(pbsO, 1, "Change"))
            ' With POS rounding on and Paymethod 1, Total becomes the cash actually kept. For
            ' example, Tendered 20, Change 1.95 and Total 18.02 give RoundingAmount 0.03 and Total
            ' 18.05.
            RoundingAmount = 0
            If BusinfoDS.Tables(0).Rows(0).Item("POSRounding") = True Then
                If Paymethod = 1 And Tendered <> 0 Then
                    RoundingAmount = Tendered - Change - Total
                    Total = Tendered - Change
                End If
            End If

            InvPaid = Val(PBS.getO(pbsO, 1, "InvPaid"))
            Note = Trim(PBS.getO(pbsO, 1, "Note"))
            DueDateDT = PBS.getO(pbsO, 1, "DueDate")
            EntryDateDT = PBS.getO(pbsO, 1, "EntryDate")
            PBSDateDT = InfoDS.Tables(0).Rows(0).Item("PbsDate")
            ' A missing or non-date PayDate is stored as Date.MinValue.
            If IsDate(PBS.getO(pbsO, 1, "PayDate")) Then PayDateDT = PBS.getO(pbsO, 1, "PayDate") Else PayDateDT = Date.MinValue
            COReference = Trim(PBS.getO(pbsO, 1, "COReference"))
            InvType = Trim(PBS.getO(pbsO, 1, "InvType"))

            partTotal = Val(PBS.getO(pbsO, 1, "SubTotal"))
            partSalestax = 0
            partSubtotal = partTotal

            ' When the price includes GST (GSTIncPrice -1), tax is taken out of the total: 115 at
            ' 15% gives subtotal 100 and tax 15. Otherwise tax is added on top: 100 gives tax 15.
            ' Zero or negative totals and GST-exempt customers keep subtotal equal to total and
            ' tax 0.
            If partSubtotal > 0 And Custset.Fields("GSTExempt").Value = False Then
                If GSTInvPrice = -1 Then
                    partSubtotal = partTotal / ((100 + PrimaryGSTRate) / 100)
                    partSalestax = partTotal / ((100 + PrimaryGSTRate) / 100) * PrimaryGSTRate / 100
                Else
                    partSubtotal = partTotal
                    partSalestax = partTotal * PrimaryGSTRate / 100
                End If
            End If

            labourTotal = Val(PBS.getO(pbsO, 1, "Labour"))
            laboursalestax = 0
            laboursubtotal = labourTotal

            ' Same GST split as parts, applied to the Labour amount.
            If laboursubtotal > 0 And Custset.Fields("GSTExempt").Value = False Then
                If GSTInvPrice = -1 Then
                    laboursubtotal = labourTotal / ((100 + PrimaryGSTRate) / 100)
                    laboursalestax = labourTotal / ((100 + PrimaryGSTRate) / 100) * PrimaryGSTRate / 100
                Else
                    laboursubtotal = labourTotal
                    laboursalestax = labourTotal * PrimaryGSTRate / 100
                End If
            End If


            freightTotal = Val(PBS.getO(pbsO, 1, "Freight"))
            freightSalestax = 0
            freightSubtotal = freightTotal

            ' Same GST split again for freight. This overwrites the freightSalestax value read
            ' from the posting.
            If freightSubtotal > 0 And Custset.Fields("GSTExempt").Value = False Then
                If GSTInvPrice = -1 Then
                    freightSubtotal = freightTotal / ((100 + PrimaryGSTRate) / 100)
                    freightSalestax = freightTotal / ((100 + PrimaryGSTRate) / 100) * PrimaryGSTRate / 100
                Else
                    freightSubtotal = freightTotal
                    freightSalestax = freightTotal * PrimaryGSTRate / 100
                End If
            End If


            CsgnFrom = CsgnList
            CsgnTo = ""

            ApplyInvoiceNo = Trim(PBS.getO(pbsO, 1, "ApplyInvoiceNo"))

            ' For new postings only, the client's date must fall in the same calendar month and
            ' year as the server's PbsDate. Otherwise the post is refused before anything is
            ' written.
            If _PostingUID = 0 And IsDate(PBS.getO(pbsO, 1, "PbsDate")) And IsDate(PBSDateDT) Then
                Dim OldDate As Date = PBS.getO(pbsO, 1, "PbsDate")
                If Month(PBSDateDT) <> Month(OldDate) Or Year(PBSDateDT) <> Year(OldDate) Then Throw New Exception("Server Date:" & PBSDateDT.ToString(PBS.dateFormat) & " is in a different month to client date:" & OldDate.ToString(PBS.dateFormat))
            End If


            Dim DbCheck As String
            Dim dsdbupdate As New DataSet

            If _PostingUID = 0 Then

                'check posting to see if we have it recorded as already being used.
                DbCheck = "Select top 1 CustCode,PackSlip,OrderNo,Total,PbsTime,BatchID from Pbstrans where duedate = #" & DueDateDT.ToString(PBS.dateFormat) & "# "
                DbCheck &= "and CustCode ='" & Replace(PBS.getO(pbsO, 1, "CustCode"), "'", "''") & "' and trntype = 'IE' order By UID Desc"
                dsdbupdate = PBS.getD(DbCheck, dbLocation)
                ' Only the most recent IE row for this customer and due date is checked. A
                ' matching BatchID means the same batch is being posted again, so the whole update
                ' is aborted. A BatchID that does not compare above "0" as text skips this check.
                If dsdbupdate.Tables(0).Rows.Count > 0 Then
                    If Trim(dsdbupdate.Tables(0).Rows(0).Item("CustCode") & "") = Trim(PBS.getO(pbsO, 1, "CustCode")) Then
                        If Trim(PBS.getO(pbsO, 1, "BatchID")) > "0" Then
                            If Trim(dsdbupdate.Tables(0).Rows(0).Item("BatchID") & "") = Trim(PBS.getO(pbsO, 1, "BatchID")) Then
                                'the last invoice for this customer carries the same batch, so this posting is a repeat
                                Throw New Exception("Duplicate: This Invoice has already processed so it was not updated again. If this continues to happen please advise Contoso Ltd...")
                            End If
                        End If
                    End If
                End If
            End If

            ' When consignment is on, a non-blank CsgnList must exist in CsgnArea, or the posting
            ' stops here.
            If CsgnYN And CsgnList > "" Then
                Dim DbCheck2 As String, dsdbupdate2 As New DataSet
                DbCheck2 = "Select Area from CsgnArea where Area = '" & Replace(CsgnList, "'", "''") & "'"
                dsdbupdate2 = PBS.getD(DbCheck2, dbLocation)
                If dsdbupdate2.Tables(0).Rows.Count = 0 Then
                    Throw New Exception("Area: " & CsgnList & " is not a valid Branch/Csgn Area...")
                End If
            End If

            Status = "Updating..."

            ' From here on, statements are collected as text and only run together at the end
            ' through PBS.updateD.
            w = New StringWriter()

            ' The transaction wrapper is added only for SQL Server. SET ANSI_WARNINGS OFF stops
            ' string truncation in the batch from raising an error.
            If PBS.isSQLServer Then
                writeD("BEGIN TRANSACTION")
                writeD("SET ANSI_WARNINGS OFF")
            End If

            DBBeginTrans = True

            ' Each helper reports failure by returning False with PBS.errorMessage set. Throwing
            ' at the first failure keeps a partial batch from being sent.
            If Not InfoUpdateSQL() Then Throw New Exception("Error-InfoUpdate " & PBS.errorMessage)

            If Not CreateTrnList() Then Throw New Exception("Error Creating TrnList...")

            ' Kit updates are only queued when AutoKit is set in Info.
            If PBS.fnTrue(InfoDS.Tables(0).Rows(0).Item("AutoKit")) Then
                If Not UpdateKitsSQL() Then Throw New Exception("Error-KitUpdate " & PBS.errorMessage)
            End If


            'update TrnList with costs and profit from table
            sqlUpdate = "Update TrnList inner Join Product on Product.Part = TrnList.Part set TrnList.Cost = Product.AveCost*TrnList.Supp, " & _
                "TrnList.Profit= (TrnList.PreTaxPrice*Supp) - (Product.AveCost*TrnList.Supp)"
            ' Recosts this posting's TrnList rows from the product's average cost. PreTaxPrice 10,
            ' Supp 3 and AveCost 6 give Cost 18 and Profit 12. Rows with no supply or no average
            ' cost keep their existing values.
            sqlUpdate &= " where  TrnList.id ='" & Replace(trnID, "'", "''") & "' and TrnList.Supp > 0 and  Product.AveCost > 0 "
            If Not writeD(sqlUpdate) Then Throw New Exception("Product ReCost:" & PBS.errorMessage)

            Status = "Updating Transactions..."
            ' Ordering matters. TrnList rows must be recosted before transactions, stock, PBS,
            ' customer and order updates are queued, and the TrnList delete must come after all of
            ' them.
            If Not TrnUpdateSQL("IE") Then Throw New Exception("Error Updating  Stktrans..." & PBS.errorMessage)

            Status = "Updating Products."
            If Not StkUpdateSQL() Then Throw New Exception("Error-StkUpdate " & PBS.errorMessage)


            Status = "Updating PBS Transactions..."
            If Not PbsUpdateSQL() Then Throw New Exception("Error-PBSUpdate " & PBS.errorMessage)
            Status = "Updating Customers..."
            If Not CustomerUpdateSQL() Then Throw New Exception("Error-CustUpdate " & PBS.errorMessage)

            Status = "Deleting Order ..."
            If Not OrderUpdateSQL() Then Throw New Exception("Error-Order Update " & PBS.errorMessage)

            'deletes this posting's TrnList rows, as they are no longer required
            sqlUpdate = "Delete  from  TrnList where ID ='" & Replace(trnID, "'", "''") & "'"
            If Not writeD(sqlUpdate) Then Throw New Exception("Error Deleting TrnList:" & trnID & ": " & PBS.errorMessage)

            ' Each successful batch advances LastPostingUID by one.
            writeD("Update BusInfo set LastPostingUID=LastPostingUID + 1")

            If PBS.isSQLServer Then
                writeD("COMMIT TRANSACTION")
            End If

            ' The collected text is rebuilt line by line, each line prefixed with a CRLF, into s,
            ' which is the single script sent to the database.
            Dim sr As StringReader = New StringReader(w.ToString())
            s = ""
            Dim Linenumber As Integer = 0

            Do While sr.Peek() >= 0
                s &= vbCrLf & sr.ReadLine
                Linenumber += 1
            Loop

            sr.Close()
            w.Close()

            UpdatedRecords = PBS.updateD(s, dbLocation)
            ' updateD returns -1 on failure. Because the batch is sent in one call, nothing else
            ' signals a partial result.
            If UpdatedRecords = -1 Then Throw New Exception("Error Updating SQL " & PBS.errorMessage)

            Status = "Completed..."

        Catch ex As Exception
            ' Errors are logged and passed to the caller only through Status, so callers must test
            ' for the leading "!".
            PBS.LogError(Me.GetType().Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message)

            Status = "!" & ex.Message

        End Try


    End Sub

    ''' <summary>
    ''' Opens the two Access databases with DAO and the table recordsets the posting code reads. The
    ''' Index assignments pick the key used by Seek on each table-type recordset.
    ''' </summary>
    Private Sub OpenRecordsets()

        Pbsdb = DBEngine.OpenDatabase(dbLocation & "\PBS.Mdb", False, False, ";pwd=" & PBS.dbPwd)
        Pbodb = DBEngine.OpenDatabase(dbLocation & "\PBO.Mdb", False, False, ";pwd=" & PBS.dbPwd)

        Infoset = Pbsdb.OpenRecordset("Info")
        Pbsinfoset = Pbsdb.OpenRecordset("PBSInfo")
        Businfoset = Pbsdb.OpenRecordset("BusInfo")
        Custset = Pbsdb.OpenRecordset("Customer")
        Prodset = Pbsdb.OpenRecordset("Product")

        Activated999 = Businfoset.Fields("Activated999").Value

        ' Activated999 decides which database supplies PbsTrans and StkTrans. When it is set, both
        ' come from PBO.Mdb instead of PBS.Mdb.
        If Activated999 = False Then

            PbsSet = Pbsdb.OpenRecordset("PbsTrans")
            StkSet = Pbsdb.OpenRecordset("Stktrans")

        Else

            PbsSet = Pbodb.OpenRecordset("PbsTrans")
            StkSet = Pbodb.OpenRecordset("Stktrans")

        End If

        PbsSet.Index = "ID"

        PGrphSet = Pbsdb.OpenRecordset("ProdGrph")
        CustGrpGrphSet = Pbsdb.OpenRecordset("CustGrp")
        CsgnGrphSet = Pbsdb.OpenRecordset("CsgnGrph")
        CGrphset = Pbsdb.OpenRecordset("CustGrph")
        CsgnSet = Pbsdb.OpenRecordset("ProdCsgn")
        InvPmtSet = Pbsdb.OpenRecordset("InvPmt")
        PrceSet = Pbsdb.OpenRecordset("CustPrce")
        COInvSet = Pbsdb.OpenRecordset("COInv")
        ' PboSet, BOSet and COrderSet open tables from PBO.Mdb regardless of Activated999. BOSet
        ' and COrderSet are separate recordsets over the same StkTrans table, keyed differently
        ' (Part and UID).
        PboSet = Pbodb.OpenRecordset("PbsTrans")       'Current Order File for backordered items
        BOSet = Pbodb.OpenRecordset("StkTrans")        'Current Order File for backordered items
        KitInvset = Pbsdb.OpenRecordset("Kit")          'Recordset for Kitted Products Lookup
        COrderSet = Pbodb.OpenRecordset("Stktrans")    'Customer Orders
        COrderSet.Index = "UID"
        CsgnAreaSet = Pbsdb.OpenRecordset("CsgnArea")  'Consignment Area
        CsgnAreaSet.Index = "Area"

        LcnSet = Pbsdb.OpenRecordset("ProdLcn")
        LcnSet.Index = "Part"

        VehicleSet = Pbsdb.OpenRecordset("Vehicle")
        VehicleSet.Index = "Rego"

        MechanicSet = Pbsdb.OpenRecordset("MechPerf")
        MechanicSet.Index = "Code"

        COInvSet.Index = "COPart"
        PrceSet.Index = "CustGrp"
        Prodset.Index = "Part"
        Custset.Index = "CustCode"
        StkSet.Index = "UID"
        PGrphSet.Index = "Part"
        CustGrpGrphSet.Index = "CustCode"
        CsgnGrphSet.Index = "Part"
        CsgnSet.Index = "Part"
        CGrphset.Index = "CustCode"
        InvPmtSet.Index = "Reference"
        BOSet.Index = "Part"
        KitInvset.Index = "KitCode"

        ' The three settings tables are positioned on their first row, which later code reads as
        ' the single settings record.
        Infoset.MoveFirst()
        Pbsinfoset.MoveFirst()
        Businfoset.MoveFirst()


    End Sub

    ''' <summary>
    ''' Closes every recordset, then both databases, so open handles do not outlive the posting.
    ''' Returns False and sets PBS.errorMessage if any Close throws; the Closes after it are then
    ''' skipped.
    ''' </summary>
    Private Function CloseRecordsets() As Boolean

        Try
            Infoset.Close()
            Pbsinfoset.Close()
            Businfoset.Close()
            Prodset.Close()
            PbsSet.Close()
            StkSet.Close()
            Custset.Close()
            PGrphSet.Close()
            CustGrpGrphSet.Close()
            CsgnSet.Close()
            CsgnGrphSet.Close()
            CGrphset.Close()
            PrceSet.Close()
            PboSet.Close()
            InvPmtSet.Close()
            COInvSet.Close()
            BOSet.Close()
            KitInvset.Close()
            LcnSet.Close()
            COrderSet.Close()
            CsgnAreaSet.Close()
            VehicleSet.Close()
            MechanicSet.Close()
            Pbsdb.Close()
            Pbodb.Close()

            CloseRecordsets = True

        Catch ex As Exception
            PBS.LogError(Me.GetType().Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message)
            PBS.errorMessage = ex.Message
            Return False

        End Try


    End Function


    ''' <summary>
    ''' Sets InvoiceNo and trnID from InvType. Invoices (I) and credits (C) always take a new number
    ''' and share the "IE" prefix. Quotes (Q, "QT") and jobs (J, "JC") reuse the posted PackSlip
    ''' when a recalled ID is present, and take a new number otherwise. Any other InvType leaves
    ''' both values unchanged.
    ''' </summary>
    Private Function InfoUpdateDAO() As Boolean

        Try

            Infoset.MoveFirst()


            If InvType = "I" Then
                InvoiceNo = NextNumberSeriesDAO("I", -1)
                trnID = "IE" & Trim(InvoiceNo)

            End If

            If InvType = "C" Then
                InvoiceNo = NextNumberSeriesDAO("C", -1)
                trnID = "IE" & Trim(InvoiceNo)
            End If

            If InvType = "Q" Then

                ' A recalled quote keeps its original number, so reposting it does not use up a
                ' new one from the series.
                If RecalledID > "" Then
                    InvoiceNo = Trim(PBS.getO(pbsO, 1, "PackSlip"))
                Else
                    InvoiceNo = NextNumberSeriesDAO("Q", -1)
                End If
                trnID = "QT" & Trim(InvoiceNo)
            End If

            If InvType = "J" Then

                If RecalledID > "" Then
                    InvoiceNo = Trim(PBS.getO(pbsO, 1, "PackSlip"))
                Else
                    InvoiceNo = NextNumberSeriesDAO("J", -1)
                End If
                trnID = "JC" & Trim(InvoiceNo)

            End If


            Infoset.MoveFirst()


            ' Returns True even if no InvType matched; failure is reported only when an exception
            ' occurs.
            Return True

        Catch ex As Exception
            PBS.LogError(Me.GetType().Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message)

            PBS.errorMessage = ex.Message
            Return False
        End Try

    End Function

End Class
End Namespace
