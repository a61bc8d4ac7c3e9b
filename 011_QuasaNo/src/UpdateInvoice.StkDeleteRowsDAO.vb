' Reverses and removes a customer's deleted order lines, then posts an invoice to the customer's
' sales totals, loyalty points, monthly graph row and aged balance, all through DAO recordsets.
' StkDeleteRowsDAO walks the comma-separated DeletedRows value, backs each matching line's
' committed quantity and value out of the product record and, when consignment stock is on, out of
' the consignment-area record, then deletes the line. CustomerUpdateDAO uses SubTotal, InvProfit,
' Total and InvPaid with the due and posting dates, and Businfoset must already sit on the
' business record that holds the reward rate. Both methods report failure by logging, setting
' errorMessage and returning False, and leave earlier record changes in place.
Imports Microsoft.Office.Interop.Access.Dao

Partial Class UpdateInvoice

    'data sets
    Private Businfoset As Recordset

    'General

    Private SubTotal As Double

    ''' <summary>
    ''' Returns True when every listed row was handled or the list is empty; the first failed edit
    ''' or update throws, so rows already processed stay reversed and deleted while later rows are
    ''' left alone.
    ''' </summary>
    Private Function StkDeleteRowsDAO() As Boolean
        Dim CsgnCode As String, Product As String
        ' Both branches give the same starting area, and the area is reassigned per row further
        ' down.
        If CsgnFrom = "" Then CsgnCode = CsgnList Else CsgnCode = CsgnList
        Try

            Dim i As Integer, d() As String
            If Trim(getO(pbsO, 1, "DeletedRows")) > "" Then
                ' DeletedRows holds order-line keys separated by commas, such as "12,,15", which
                ' yields three parts; the empty part gives Val 0 and is skipped below.
                d = Trim(getO(pbsO, 1, "DeletedRows")).Split(",")
                If d.Length > 0 Then
                    For i = 0 To d.Length - 1
                        If Val(d(i)) > 0 Then
                            ' Seek uses whatever index COrderSet already has, so the key from the
                            ' list must match that index's field.
                            COrderSet.Seek("=", Val(d(i)))
                            If Not COrderSet.NoMatch Then
                                'if  trn row is unique to customer and matches selection
                                If Trim(COrderSet.Fields("TrnType").Value & "") = "CO" Or
                                   Trim(COrderSet.Fields("TrnType").Value & "") = "QT" Or
                                   Trim(COrderSet.Fields("TrnType").Value & "") = "BO" Then
                                    ' A row is reversed and deleted only when its Reference equals
                                    ' the invoice's customer code, so rows of other customers are
                                    ' left alone.
                                    If Trim(COrderSet.Fields("Reference").Value & "") = _
                                            Trim(getO(pbsO, 1, "CustCode")) Then
                                        Product = Trim(COrderSet.Fields("Part").Value & "")
                                        Prodset.Seek("=", Product)
                                        ' A row's FromArea replaces the consignment area, and a row
                                        ' with none uses the consignment area.
                                        If Trim(COrderSet.Fields("FromArea").Value & "") > "" Then _
                                            CsgnCode = Trim(COrderSet.Fields("FromArea").Value & "") Else CsgnCode = CsgnList
                                        ' The order line is still deleted at the bottom even when
                                        ' no product record matches, in which case no stock totals
                                        ' are changed.
                                        If Not Prodset.NoMatch Then
                                            If EditRec(Prodset) = False Then
                                                Throw New Exception("Error StkUpdate " & errorMessage)
                                            End If
                                            ' A customer order lowers the job-card totals when
                                            ' suspended and the customer-order totals otherwise;
                                            ' for example Ord 4 at price 2.5 takes 4 off the
                                            ' quantity and 10 off the value.
                                            If COrderSet.Fields("Trntype").Value & "" = "CO" Then
                                                If COrderSet.Fields("Suspended").Value = True Then
                                                    Prodset.Fields("JCOrdQty").Value = Val(Prodset.Fields("JCOrdQty").Value & "") _
                                                       - Val(COrderSet.Fields("Ord").Value & "")
                                                    Prodset.Fields("JCOrdVal").Value = Val(Prodset.Fields("JCOrdVal").Value & "") _
                                                       - Val(COrderSet.Fields("price").Value & "") * Val(COrderSet.Fields("Ord").Value & "")
                                                Else
                                                    Prodset.Fields("CustOrdQty").Value = Val(Prodset.Fields("CustOrdQty").Value & "") _
                                                      - Val(COrderSet.Fields("Ord").Value & "")
                                                    Prodset.Fields("CustOrdVal").Value = Val(Prodset.Fields("CustOrdVal").Value & "") _
                                                       - Val(COrderSet.Fields("price").Value & "") * Val(COrderSet.Fields("Ord").Value & "")
                                                End If

                                            End If
                                            ' Back orders use the BkOrd quantity rather than Ord;
                                            ' a QT row matches neither branch, so it changes no
                                            ' totals but is still deleted.
                                            If COrderSet.Fields("Trntype").Value & "" = "BO" Then
                                                Prodset.Fields("BkOrdQty").Value = Val(Prodset.Fields("BkOrdQty").Value & "") _
                                                    - Val(COrderSet.Fields("BkOrd").Value & "")
                                                Prodset.Fields("BkOrdVal").Value = Val(Prodset.Fields("BkOrdVal").Value & "") _
                                                    - Val(COrderSet.Fields("price").Value & "") * Val(COrderSet.Fields("BkOrd").Value & "")
                                            End If

                                            If UpdateRec(Prodset) = False Then
                                                Throw New Exception("Error StkUpdate " & errorMessage)
                                            End If

                                            ' Only when consignment stock is on is the product's
                                            ' record for the row's area (FromArea, or CsgnList
                                            ' when blank) adjusted too.
                                            If CsgnYN = True Then
                                                CsgnSet.Seek("=", Product, CsgnCode)
                                                If Not CsgnSet.NoMatch Then
                                                    If EditRec(CsgnSet) = False Then
                                                        Throw New Exception("Error StkUpdate " & errorMessage)
                                                    End If
                                                    ' Each of the three costs is copied from the product
                                                    ' only when the area's cost is zero and the
                                                    ' product's is positive, so a cost the area already
                                                    ' has is never overwritten.
                                                    If Val(CsgnSet.Fields("AveCost").Value & "") = 0 And _
                                                           Val(Prodset.Fields("AveCost").Value & "") > 0 Then
                                                        CsgnSet.Fields("AveCost").Value = Val(Prodset.Fields("AveCost").Value & "")
                                                    End If
                                                    If Val(CsgnSet.Fields("LastCost").Value & "") = 0 And _
                                                        Val(Prodset.Fields("LastCost").Value & "") > 0 Then
                                                        CsgnSet.Fields("LastCost").Value = Val(Prodset.Fields("LastCost").Value & "")
                                                    End If
                                                    If Val(CsgnSet.Fields("CurrCost").Value & "") = 0 And _
                                                        Val(Prodset.Fields("CurrCost").Value & "") > 0 Then
                                                        CsgnSet.Fields("CurrCost").Value = Val(Prodset.Fields("CurrCost").Value & "")
                                                    End If
                                                    ' Unlike the product record, the area record has no
                                                    ' job-card totals, so a suspended CO row is taken
                                                    ' off CustOrdQty and CustOrdVal here.
                                                    If COrderSet.Fields("Trntype").Value & "" = "CO" Then
                                                        CsgnSet.Fields("CustOrdQty").Value = Val(CsgnSet.Fields("CustOrdQty").Value & "") _
                                                           - Val(COrderSet.Fields("Ord").Value & "")
                                                        CsgnSet.Fields("CustOrdVal").Value = Val(CsgnSet.Fields("CustOrdVal").Value & "") _
                                                           - Val(COrderSet.Fields("price").Value & "") * Val(COrderSet.Fields("Ord").Value & "")
                                                    End If
                                                    If COrderSet.Fields("Trntype").Value & "" = "BO" Then
                                                        CsgnSet.Fields("BkOrdQty").Value = Val(CsgnSet.Fields("BkOrdQty").Value & "") _
                                                          - Val(COrderSet.Fields("BkOrd").Value & "")
                                                        CsgnSet.Fields("BkOrdVal").Value = Val(CsgnSet.Fields("BkOrdVal").Value & "") _
                                                           - Val(COrderSet.Fields("price").Value & "") * Val(COrderSet.Fields("BkOrd").Value & "")
                                                    End If

                                                    If UpdateRec(CsgnSet) = False Then
                                                        Throw New Exception("Error StkUpdate " & errorMessage)
                                                    End If
                                                End If
                                            End If
                                        End If
                                        DeleteRec(COrderSet)
                                    End If
                                End If
                            End If
                        End If
                    Next i
                End If
            End If
            Return True
        Catch ex As Exception
            LogError(Me.GetType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message)
            errorMessage = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Posts the current invoice to the customer's sales and profit totals, loyalty points and
    ''' graph row, then to the aged balance of the billing account; returns False and sets
    ''' errorMessage if anything throws.
    ''' </summary>
    Public Function CustomerUpdateDAO() As Boolean
        Try
            Dim multiplyer As Integer = 1
            ' A credit note (InvType "C") uses -1 so every total below is lowered instead of
            ' raised.
            If InvType = "C" Then multiplyer = -1
            Dim ThisMonth As Double, BrName As String, CustCode As String,
               OrdSaleYtd As Double, OrdProfitYtd As Double, OrdTransYtd As Double,
               CurrentVal As Double, RewardPoints As Double,
               ThisPeriod As String, DueOrThisPeriod As String, DueDate As String
            ' With tax included set to zero, SubTotal counts in full as net sales.
            SalesTaxInc = 0
            DueDate = Trim(getO(pbsO, 1, "DueDate"))
            ' A period number is year * 12 + month, so consecutive months differ by one even
            ' across a year end: December of year Y gives 12Y + 12 and the next January gives 12Y
            ' + 13.
            DueOrThisPeriod = Year(DueDateDT) * 12 + Month(DueDateDT)
            ThisPeriod = Year(PBSDateDT) * 12 + Month(PBSDateDT)
            '************************************************************
            'Update Customer
            '************************************************************
            Custset.Index = "CustCode"
            CustCode = Trim(getO(pbsO, 1, "CustCode"))
            BrName = Trim(getO(pbsO, 1, "BillTo"))

            Custset.Seek("=", CustCode)
            If Not Custset.NoMatch Then
                EditRec(Custset)
                ' is month to date  update required as well ?
                If DueOrThisPeriod <= ThisPeriod Then
                    ' An invoice due in the posting month adds to month and year totals; one due
                    ' earlier adds only to year totals, and one due later adds to neither.
                    If DueOrThisPeriod = ThisPeriod Then
                        Custset.Fields("SalValMtd").Value = Val(Custset.Fields("SalValMtd").Value & "") + _
                                            (Val(SubTotal) - SalesTaxInc) * multiplyer
                        Custset.Fields("PftValMtd").Value = Val(Custset.Fields("PftValMtd").Value & "") + _
                                            InvProfit * (multiplyer)
                        Custset.Fields("TransMtd").Value = Val(Custset.Fields("TransMtd").Value & "") + 1
                    Else
                        ' Writing each month-to-date field back through Val turns blank values
                        ' into 0 without changing any amount.
                        Custset.Fields("SalValMtd").Value = Val(Custset.Fields("SalValMtd").Value & "")
                        Custset.Fields("PftValMtd").Value = Val(Custset.Fields("PftValMtd").Value & "")
                        Custset.Fields("TransMtd").Value = Val(Custset.Fields("TransMtd").Value & "")
                    End If
                    Custset.Fields("SalValYtd").Value = Val(Custset.Fields("SalValYtd").Value & "") + _
                                        (Val(SubTotal) - SalesTaxInc) * multiplyer
                    Custset.Fields("PftValYtd").Value = Val(Custset.Fields("PftValYtd").Value & "") + _
                                        InvProfit * (multiplyer)
                    Custset.Fields("TransYtd").Value = Val(Custset.Fields("TransYtd").Value & "") + 1

                    OrdSaleYtd = Val(Custset.Fields("SalValMtd").Value)
                    OrdProfitYtd = Val(Custset.Fields("PftValMtd").Value)
                    OrdTransYtd = 0
                    ' Profit percentage is profit * 100 / sales, kept at 0 when sales are zero;
                    ' sales 200 with profit 50 gives 25.
                    If OrdSaleYtd <> 0 Then OrdTransYtd = OrdProfitYtd * 100 / OrdSaleYtd
                    Custset.Fields("PftPcMtd").Value = OrdTransYtd

                    OrdSaleYtd = Val(Custset.Fields("SalValYtd").Value)
                    OrdProfitYtd = Val(Custset.Fields("PftValYtd").Value)
                    OrdTransYtd = 0
                    If OrdSaleYtd <> 0 Then OrdTransYtd = OrdProfitYtd * 100 / OrdSaleYtd
                    Custset.Fields("PftPcYtd").Value = OrdTransYtd

                End If

                ' The last-sale date is written even when the invoice falls outside the sales
                ' totals above.
                Custset.Fields("LSale").Value = PBSDateDT.ToString("dd/MMM/yyyy")
                ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
                ''''' LOYALTY  CLUB'''''
                ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
                If Custset.Fields("Rewards").Value = True Then
                    ' Points are SubTotal times the business's reward rate, negative for a credit
                    ' note; SubTotal 40 at rate 0.5 gives 20 points.
                    RewardPoints = Val(SubTotal) * Val(Businfoset.Fields("RewardPointsperDollar").Value & "") _
                                         * multiplyer
                    'round down to whole points
                    Custset.Fields("LoyaltyPoints").Value = Int(Val(Custset.Fields("LoyaltyPoints").Value & "") + RewardPoints + 0.49)
                End If
                ' ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
                If IsDate(Custset.Fields("FSale").Value & "") = False Then Custset.Fields("Fsale").Value = PBSDateDT.ToString("dd/MMM/yyyy")
                Custset.Fields("LastModified").Value = PBSDateDT.ToString("dd/MMM/yyyy")
                Custset.Fields("BatchNo").Value = recBatchNo
                ' The stored value is one more than the number held in LastROInvoice, so "105" is
                ' saved as 106.
                If LastROInvoice > "" Then Custset.Fields("LastROInvoice").Value = Val(LastROInvoice) + 1
                If IsDate(LastRODate) Then Custset.Fields("LastRODate").Value = CDate(LastRODate).ToString("dd/MMM/yyyy")
                If UpdateRec(Custset) = False Then
                    Throw New Exception("Error CustomerUpdate " & errorMessage)
                End If
                '******************************************************************************
                'now the CustGraph data
                Yr = Year(DueDateDT)
                Mth = Month(DueDateDT)
                ' Graph rows are keyed by customer, year and month of the due date, and a missing
                ' row is created with zero totals before the invoice is added.
                CGrphset.Seek("=", CustCode, Yr, Mth)
                If Not CGrphset.NoMatch Then
                    EditRec(CGrphset)
                Else
                    AddNewRec(CGrphset)
                    CGrphset.Fields("CustCode").Value = CustCode
                    CGrphset.Fields("Year").Value = Yr
                    CGrphset.Fields("Month").Value = Mth
                End If
                CGrphset.Fields("SalesVal").Value = Val(CGrphset.Fields("SalesVal").Value & "") + _
                    (Val(SubTotal) - SalesTaxInc) * multiplyer
                CGrphset.Fields("ProfitVal").Value = Val(CGrphset.Fields("ProfitVal").Value & "") + _
                    InvProfit * (multiplyer)
                CGrphset.Fields("Trans").Value = Val(CGrphset.Fields("Trans").Value & "") + 1
                UpdateRec(CGrphset)
            End If
            ''''''''''''''''''''''''''''''''''''''''''''''''''''''''
            'Now the branch
            If BrName <= Space(10) Then BrName = CustCode
            ' Custset is reused here, so this Seek must come after the customer record's UpdateRec
            ' or that record's edits would be lost when the cursor moves.
            Custset.Seek("=", BrName)
            If Not Custset.NoMatch Then
                ' A "T" invoice billed to an account with a GLCode is treated as fully paid, so
                ' Total and InvPaid cancel in the amount owed.
                If InvType = "T" And Trim(Custset.Fields("GLCode").Value & "") > "" Then
                    InvPaid = Val(Total)
                End If
                EditRec(Custset)
                ' CurrentVal and ThisMonth stay zero in this method, so the amount is (Total -
                ' InvPaid) * multiplyer; Total 110 with 30 paid adds 80, or -80 for a credit note.
                Dim StrDue As Double = (Val(Total) - InvPaid - (CurrentVal - ThisMonth)) * multiplyer
                Custset.Fields("Total").Value = Val(Custset.Fields("Total").Value & "") + StrDue
                ' Exactly one ageing bucket takes the amount: due this period goes to Current, one
                ' period earlier to ThirtyDays, two to SixtyDays, three or more to NinetyDays, and
                ' any later period to Future.
                If DueOrThisPeriod = ThisPeriod Then Custset.Fields("Current").Value = Val(Custset.Fields("Current").Value & "") + StrDue
                If DueOrThisPeriod = ThisPeriod - 1 Then Custset.Fields("ThirtyDays").Value = Val(Custset.Fields("ThirtyDays").Value & "") + StrDue
                If DueOrThisPeriod = ThisPeriod - 2 Then Custset.Fields("SixtyDays").Value = Val(Custset.Fields("SixtyDays").Value & "") + StrDue
                If DueOrThisPeriod <= ThisPeriod - 3 Then Custset.Fields("NinetyDays").Value = Val(Custset.Fields("NinetyDays").Value & "") + StrDue
                If DueOrThisPeriod > ThisPeriod Then Custset.Fields("Future").Value = Val(Custset.Fields("Future").Value & "") + StrDue
                Custset.Fields("LastModified").Value = PBSDateDT.ToString("dd/MMM/yyyy")
                Custset.Fields("BatchNo").Value = recBatchNo
                UpdateRec(Custset)
            End If
            Return True
        Catch ex As Exception
            LogError(Me.GetType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message)
            errorMessage = ex.Message
            Return False
        End Try
    End Function

End Class
