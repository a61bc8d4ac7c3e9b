' Two routines post an invoice's side effects to a DAO database through shared recordsets and
' state held on the UpdateWorkShop class. StkDeleteRowsDAO takes the order lines listed as
' deleted, removes their quantities and values from the product totals and, when consignment stock
' is on, from the per-area totals, and then deletes each line. CustomerUpdateDAO adds the
' invoice's sales, profit and loyalty points to the customer and to its monthly history record,
' then posts the amount owed to the bill-to account's balance and ageing buckets. Both report
' failure by logging, setting errorMessage and returning False instead of throwing.
Option Strict Off
Imports Microsoft.VisualBasic
Imports System
Imports System.Data.SqlClient
Imports System.Math
Imports System.Globalization.CultureInfo
Imports Microsoft.Office.Interop.Access.Dao
Imports System.Web.HttpContext
Imports System.Web.Mail

Partial Class UpdateWorkShop

    Private Function StkDeleteRowsDAO() As Boolean
        Dim stkF As String  'Stock From
        Dim DRs() As String
        Dim partNo As String

        ' Both branches give CsgnList here; the value actually used is set for each line further
        ' down, from that line's FromArea.
        If CsgnFrom = "" Then stkF = CsgnList Else stkF = CsgnList
        Try
            ' DeletedRows holds comma-separated record keys for COrderSet, read from the first row
            ' of pbsO.
            If Trim(getO(pbsO, 1, "DeletedRows")) > "" Then
                DRs = Trim(getO(pbsO, 1, "DeletedRows")).Split(New Char() {","c})
                If DRs.Length > 0 Then
                    For i = 0 To DRs.Length - 1
                        ' Val returns 0 for blank or non-numeric entries, so empty items such as
                        ' those from ",," or a trailing comma are skipped instead of being sought.
                        If Val(DRs(i)) > 0 Then
                            COrderSet.Seek("=", Val(DRs(i)))
                            If Not COrderSet.NoMatch Then
                                If Trim(CStr(COrderSet.Fields("TrnType").Value & "")) = "CO" Or Trim(CStr(COrderSet.Fields("TrnType").Value & "")) = "QT" Or Trim(CStr(COrderSet.Fields("TrnType").Value & "")) = "BO" Then
                                    If Trim(CStr(COrderSet.Fields("Reference").Value & "")) = Trim(getO(pbsO, 1, "CustCode")) Then
                                        'stkDeliv part
                                        partNo = Trim(CStr(COrderSet.Fields("Part").Value & ""))
                                        Prodset.Seek("=", partNo)
                                        ' A line with a FromArea uses that area, and a line with
                                        ' none uses the default area.
                                        If Trim(CStr(COrderSet.Fields("FromArea").Value & "")) > "" Then stkF = Trim(CStr(COrderSet.Fields("FromArea").Value & "")) Else stkF = CsgnList
                                        If Not Prodset.NoMatch Then
                                            If EditRec(Prodset) = False Then Throw New Exception("Error StkUpdate " & errorMessage)
                                            ' A suspended CO line is removed from the JCOrd totals
                                            ' and any other CO line from the CustOrd totals, using
                                            ' Ord; for example Ord 3 at price 12.50 takes 3 off
                                            ' the quantity and 37.5 off the value. QT lines change
                                            ' no totals.
                                            If CStr(COrderSet.Fields("Trntype").Value & "") = "CO" Then
                                                If COrderSet.Fields("Suspended").Value = True Then
                                                    Prodset.Fields("JCOrdQty").Value = Val(Prodset.Fields("JCOrdQty").Value & "") - Val(COrderSet.Fields("Ord").Value & "")
                                                    Prodset.Fields("JCOrdVal").Value = Val(Prodset.Fields("JCOrdVal").Value & "") - Val(COrderSet.Fields("price").Value & "") * Val(COrderSet.Fields("Ord").Value & "")
                                                Else
                                                    Prodset.Fields("CustOrdQty").Value = Val(Prodset.Fields("CustOrdQty").Value & "") - Val(COrderSet.Fields("Ord").Value & "")
                                                    Prodset.Fields("CustOrdVal").Value = Val(Prodset.Fields("CustOrdVal").Value & "") - Val(COrderSet.Fields("price").Value & "") * Val(COrderSet.Fields("Ord").Value & "")
                                                End If
                                            End If
                                            ' Back orders are reversed with the BkOrd quantity
                                            ' rather than Ord.
                                            If CStr(COrderSet.Fields("Trntype").Value & "") = "BO" Then
                                                Prodset.Fields("BkOrdQty").Value = Val(Prodset.Fields("BkOrdQty").Value & "") - Val(COrderSet.Fields("BkOrd").Value & "")
                                                Prodset.Fields("BkOrdVal").Value = Val(Prodset.Fields("BkOrdVal").Value & "") - Val(COrderSet.Fields("price").Value & "") * Val(COrderSet.Fields("BkOrd").Value & "")
                                            End If
                                            Prodset.Fields("LastModified").Value = PBSDateDT.ToString("dd/MMM/yyyy")

                                            If UpdateRec(Prodset) = False Then Throw New Exception("Error StkUpdate " & errorMessage)
                                            If CsgnYN Then
                                                'stkDeliv Csgnment
                                                CsgnSet.Seek("=", partNo, stkF)
                                                If Not CsgnSet.NoMatch Then
                                                    If EditRec(CsgnSet) = False Then Throw New Exception("Error StkUpdate " & errorMessage)
                                                    ' Any cost that is zero on the consignment row is
                                                    ' filled from the product's cost, but only when the
                                                    ' product's cost is positive; non-zero consignment
                                                    ' costs are kept.
                                                    If Val(CsgnSet.Fields("AveCost").Value & "") = 0 And Val(Prodset.Fields("AveCost").Value & "") > 0 Then CsgnSet.Fields("AveCost").Value = Val(Prodset.Fields("AveCost").Value & "")
                                                    If Val(CsgnSet.Fields("LastCost").Value & "") = 0 And Val(Prodset.Fields("LastCost").Value & "") > 0 Then CsgnSet.Fields("LastCost").Value = Val(Prodset.Fields("LastCost").Value & "")
                                                    If Val(CsgnSet.Fields("CurrCost").Value & "") = 0 And Val(Prodset.Fields("CurrCost").Value & "") > 0 Then CsgnSet.Fields("CurrCost").Value = Val(Prodset.Fields("CurrCost").Value & "")
                                                    ' Unlike the product update, CO lines here always
                                                    ' reduce CustOrd, whether or not they are suspended.
                                                    If CStr(COrderSet.Fields("Trntype").Value & "") = "CO" Then
                                                        CsgnSet.Fields("CustOrdQty").Value = Val(CsgnSet.Fields("CustOrdQty").Value & "") - Val(COrderSet.Fields("Ord").Value & "")
                                                        CsgnSet.Fields("CustOrdVal").Value = Val(CsgnSet.Fields("CustOrdVal").Value & "") - Val(COrderSet.Fields("price").Value & "") * Val(COrderSet.Fields("Ord").Value & "")
                                                    End If
                                                    If CStr(COrderSet.Fields("Trntype").Value & "") = "BO" Then
                                                        CsgnSet.Fields("BkOrdQty").Value = Val(CsgnSet.Fields("BkOrdQty").Value & "") - Val(COrderSet.Fields("BkOrd").Value & "")
                                                        CsgnSet.Fields("BkOrdVal").Value = Val(CsgnSet.Fields("BkOrdVal").Value & "") - Val(COrderSet.Fields("price").Value & "") * Val(COrderSet.Fields("BkOrd").Value & "")
                                                    End If
                                                    If UpdateRec(CsgnSet) = False Then Throw New Exception("Error StkUpdate " & errorMessage)
                                                End If
                                            End If
                                        End If
                                        ' The return value of DeleteRec is not checked, and the
                                        ' deletion runs whether or not the product or consignment
                                        ' rows were found.
                                        DeleteRec(COrderSet)
                                    End If
                                End If
                            End If
                        End If
                    Next
                End If
            End If
            Return True
        Catch ex As Exception
            LogError(Me.GetType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod().Name, ex.Message)
            errorMessage = ex.Message
            Return False
        End Try
    End Function

    Public Function CustomerUpdateDAO() As Boolean
        Try
            Dim recDue As String
            Dim DueMonths As String
            Dim currentMonths As String
            Dim trtype As Integer = 1
            Dim discountAllowed As Double
            Dim discountPaid As Double
            ' A credit ("C") makes trtype -1, so every amount below is subtracted instead of
            ' added. Transaction counts still rise by 1 either way.
            If InvType = "C" Then trtype = -1
            recDue = Trim(getO(pbsO, 1, "DueDate"))
            ' Dates become month counts, Year*12+Month, so one month before is exactly 1 less even
            ' across a year end. currentMonths comes from the due date and DueMonths from
            ' PBSDateDT.
            currentMonths = (Year(DueDateDT) * 12 + Month(DueDateDT))
            DueMonths = (Year(PBSDateDT) * 12 + Month(PBSDateDT))

            Custset.Index = "CustCode"
            Dim CustCode As String = Trim(getO(pbsO, 1, "CustCode"))
            Dim BillTo As String = Trim(getO(pbsO, 1, "BillTo"))
            '* Update customer header details which are independent of the invoice 

            Custset.Seek("=", CustCode)
            If Not Custset.NoMatch Then
                EditRec(Custset)

                ' Month-to-date and year-to-date figures change only when the due month is not
                ' after the PBS month, and month-to-date figures change only when the two months
                ' are equal.
                If currentMonths <= DueMonths Then
                    If currentMonths = DueMonths Then
                        Custset.Fields("SalValMtd").Value = Val(Custset.Fields("SalValMtd").Value & "") + (partSubtotal + laboursubtotal) * trtype
                        Custset.Fields("PftValMtd").Value = Val(Custset.Fields("PftValMtd").Value & "") + (InvProfit + laboursubtotal) * trtype
                        Custset.Fields("TransMtd").Value = Val(Custset.Fields("TransMtd").Value & "") + 1
                    Else
                        ' These lines add nothing. They write each value back through Val, which
                        ' turns a blank field into 0.
                        Custset.Fields("SalValMtd").Value = Val(Custset.Fields("SalValMtd").Value & "")
                        Custset.Fields("PftValMtd").Value = Val(Custset.Fields("PftValMtd").Value & "")
                        Custset.Fields("TransMtd").Value = Val(Custset.Fields("TransMtd").Value & "")
                    End If
                    Custset.Fields("SalValYtd").Value = Val(Custset.Fields("SalValYtd").Value & "") + (partSubtotal + laboursubtotal) * trtype
                    Custset.Fields("PftValYtd").Value = Val(Custset.Fields("PftValYtd").Value & "") + (InvProfit + laboursubtotal) * trtype
                    Custset.Fields("TransYtd").Value = Val(Custset.Fields("TransYtd").Value & "") + 1
                    Dim SalValMtd As Double = Val(Custset.Fields("SalValMtd").Value)
                    Dim PftValMtd As Double = Val(Custset.Fields("PftValMtd").Value)
                    Dim PftPcMtd As Double = 0
                    ' The profit percentage stays 0 when sales are zero, which avoids a division
                    ' by zero; for example profit 25 on sales 200 gives 12.5.
                    If SalValMtd <> 0 Then PftPcMtd = PftValMtd * 100 / SalValMtd
                    Custset.Fields("PftPcMtd").Value = PftPcMtd
                    Dim SalValYtd As Double = Val(Custset.Fields("SalValYtd").Value)
                    Dim PftValYtd As Double = Val(Custset.Fields("PftValYtd").Value)
                    Dim PftPcYtd As Double = 0
                    If SalValYtd <> 0 Then PftPcYtd = PftValYtd * 100 / SalValYtd
                    Custset.Fields("PftPcYtd").Value = PftPcYtd

                End If
                Custset.Fields("LSale").Value = PBSDateDT.ToString("dd/MMM/yyyy")
                If Custset.Fields("Rewards").Value = True Then
                    Dim Reward As Double = Val(partSubtotal) * Val(Businfoset.Fields("RewardPointsperDollar").Value & "") * trtype
                    ' Adding 0.49 before Int means only a fraction of 0.51 or more rounds up. From
                    ' 10 points, a reward of 2.6 gives Int(13.09) = 13 and a reward of 2.5 gives
                    ' Int(12.99) = 12. Negative credit rewards round toward the lower whole
                    ' number.
                    Custset.Fields("LoyaltyPoints").Value = Int(Val(Custset.Fields("LoyaltyPoints").Value & "") + Reward + 0.49)
                End If
                ' The first-sale date is set only while the stored value is not a valid date, so
                ' later invoices keep the original.
                If Not IsDate(Custset.Fields("FSale").Value & "") Then Custset.Fields("Fsale").Value = PBSDateDT.ToString("dd/MMM/yyyy")
                Custset.Fields("LastModified").Value = PBSDateDT.ToString("dd/MMM/yyyy")
                Custset.Fields("BatchNo").Value = recBatchNo
                ' The stored LastROInvoice is one more than the numeric value of LastROInvoice.
                If LastROInvoice > "" Then Custset.Fields("LastROInvoice").Value = Val(LastROInvoice) + 1
                If IsDate(LastRODate) Then Custset.Fields("LastRODate").Value = CDate(LastRODate).ToString("dd/MMM/yyyy")
                If UpdateRec(Custset) = False Then Throw New Exception("Error CustomerUpdate " & errorMessage)
                Yr = Year(DueDateDT)
                Mth = Month(DueDateDT)

                ' The history row is found by customer code, due year and due month, and is
                ' created when missing. Unlike the month-to-date figures, it is updated whatever
                ' the due month is.
                CGrphset.Seek("=", CustCode, Yr, Mth)
                If Not CGrphset.NoMatch Then
                    EditRec(CGrphset)
                Else
                    AddNewRec(CGrphset)
                    CGrphset.Fields("CustCode").Value = CustCode
                    CGrphset.Fields("Year").Value = Yr
                    CGrphset.Fields("Month").Value = Mth
                End If
                CGrphset.Fields("SalesVal").Value = Val(CGrphset.Fields("SalesVal").Value & "") + (partSubtotal + laboursubtotal) * trtype
                CGrphset.Fields("ProfitVal").Value = Val(CGrphset.Fields("ProfitVal").Value & "") + (InvProfit + laboursubtotal) * trtype
                CGrphset.Fields("Trans").Value = Val(CGrphset.Fields("Trans").Value & "") + 1
                UpdateRec(CGrphset)
            End If
            '*  If the bill to is blank then the customer is the bill to customer
            '*
            '*  Care full here I pretend it is a key but it can be blank

            If BillTo <= Space(10) Then BillTo = CustCode

            ' Balances go to the bill-to account and the sales figures above to the ordering
            ' customer. When these are the same, the record already saved above is edited again.
            Custset.Seek("=", BillTo)
            If Not Custset.NoMatch Then
                EditRec(Custset)
                ' discountPaid and discountAllowed are never assigned, so they stay 0 and dsv is
                ' (Total - InvPaid) * trtype; for example Total 100 with 30 paid adds 70, or -70
                ' on a credit.
                Dim dsv As Double = (Val(Total) - InvPaid - (discountPaid - discountAllowed)) * trtype
                Custset.Fields("Total").Value = Val(Custset.Fields("Total").Value & "") + dsv

                'Aged debts

                If currentMonths = DueMonths Then Custset.Fields("Current").Value = Val(Custset.Fields("Current").Value & "") + dsv
                If currentMonths = DueMonths - 1 Then Custset.Fields("ThirtyDays").Value = Val(Custset.Fields("ThirtyDays").Value & "") + dsv
                If currentMonths = DueMonths - 2 Then Custset.Fields("SixtyDays").Value = Val(Custset.Fields("SixtyDays").Value & "") + dsv
                If currentMonths <= DueMonths - 3 Then Custset.Fields("NinetyDays").Value = Val(Custset.Fields("NinetyDays").Value & "") + dsv
                If currentMonths > DueMonths Then Custset.Fields("Future").Value = Val(Custset.Fields("Future").Value & "") + dsv
                Custset.Fields("LastModified").Value = PBSDateDT.ToString("dd/MMM/yyyy")
                Custset.Fields("BatchNo").Value = recBatchNo
                UpdateRec(Custset)
            End If
            Return True
        Catch ex As Exception
            LogError(Me.GetType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod().Name, ex.Message)
            errorMessage = ex.Message
            Return False
        End Try
    End Function
End Class
