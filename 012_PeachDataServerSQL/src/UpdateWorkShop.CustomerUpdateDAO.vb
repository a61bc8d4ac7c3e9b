' Posts a finished invoice or credit note to the customer's sales statistics, the monthly graph
' row and the aged balances, and refreshes the linked vehicle record. Two paths do the customer
' posting: CustomerUpdateDAO seeks and edits Access recordsets in place, while CustomerUpdateSQL
' sends a series of UPDATE and insert statements through writeD. Both read the invoice from shared
' state such as pbsO, InvType, the subtotals, Total, InvPaid and the parsed due and invoice dates,
' and both reverse the sign of posted money amounts for credit notes. The customer named by
' CustCode gets the sales figures, while the BillTo account, or the customer itself when BillTo is
' blank, gets the balance. Each method logs the error, stores its message in PBS.errorMessage and
' returns False instead of throwing.
Imports Microsoft.Office.Interop.Access.Dao
Imports GemBox
Imports System.Reflection
Imports GemBox.Spreadsheet
Imports System.IO.Compression
Imports System.Environment

Partial Class UpdateWorkShop

    ''' <summary>
    ''' The customer row and the bill-to row are both found with Seek on the shared Custset
    ''' recordset, so the first row must be saved with UpdateRec before the second Seek moves the
    ''' cursor.
    ''' </summary>
    Public Function CustomerUpdateDAO() As Boolean
        Try
            ' plusMinus is -1 for InvType "C", so a credit note subtracts from the running sales,
            ' profit and balance figures, while the transaction counts still go up by one.
            Dim plusMinus As Integer = 1
            If InvType = "C" Then plusMinus = -1
            Dim DueDTStr As String = Trim(PBS.getO(pbsO, 1, "DueDate"))
            ' Months are numbered as year * 12 + month, so consecutive months differ by one across
            ' a year end: year 10 month 12 gives 132, and year 11 month 1 gives 133.
            Dim DueDateMY As String = DueDateDT.Year * 12 + DueDateDT.Month
            Dim PBSDateMY As String = PBSDateDT.Year * 12 + PBSDateDT.Month
            ' Seek on a DAO table recordset uses the current index, so the index is chosen before
            ' seeking by code.
            Custset.Index = "CustCode"
            Dim custcode As String = Trim(PBS.getO(pbsO, 1, "CustCode"))
            Dim BillToCode As String = Trim(PBS.getO(pbsO, 1, "BillTo"))
            Custset.Seek("=", custcode)
            If Not Custset.NoMatch Then
                EditRec(Custset)
                ' Sales statistics are posted only when the due month is not after the invoice
                ' month. A later due month leaves the MTD and YTD figures untouched.
                If DueDateMY <= PBSDateMY Then
                    If DueDateMY = PBSDateMY Then 'current month update SalValMTD, PftValMTD, Transmtd
                        Custset.Fields("SalValMtd").Value = Val(Custset.Fields("SalValMtd").Value & "") + (partSubtotal + laboursubtotal) * plusMinus
                        Custset.Fields("PftValMtd").Value = Val(Custset.Fields("PftValMtd").Value & "") + (InvProfit + laboursubtotal) * plusMinus
                        Custset.Fields("TransMtd").Value = Val(Custset.Fields("TransMtd").Value & "") + 1
                    Else 'lower month make sure they have data for Sep if invoiced in Oct
                        ' Writing each MTD value back through Val turns a null or blank field into
                        ' 0 without adding this invoice to the month.
                        Custset.Fields("SalValMtd").Value = Val(Custset.Fields("SalValMtd").Value & "")
                        Custset.Fields("PftValMtd").Value = Val(Custset.Fields("PftValMtd").Value & "")
                        Custset.Fields("TransMtd").Value = Val(Custset.Fields("TransMtd").Value & "")
                    End If
                    Custset.Fields("SalValYtd").Value = Val(Custset.Fields("SalValYtd").Value & "") + (partSubtotal + laboursubtotal) * plusMinus
                    Custset.Fields("PftValYtd").Value = Val(Custset.Fields("PftValYtd").Value & "") + (InvProfit + laboursubtotal) * plusMinus
                    Custset.Fields("TransYtd").Value = Val(Custset.Fields("TransYtd").Value & "") + 1
                    ' The percentages are recomputed from the totals just updated, and a zero
                    ' sales value gives 0 instead of a division by zero. Example: profit 25 on
                    ' sales 200 gives 12.5.
                    Dim v As Double = Val(Custset.Fields("SalValMtd").Value)
                    Dim u As Double = Val(Custset.Fields("PftValMtd").Value)
                    Dim p As Double = 0.0
                    If v <> 0 Then p = u * 100 / v
                    Custset.Fields("PftPcMtd").Value = p
                    v = Val(Custset.Fields("SalValYtd").Value)
                    u = Val(Custset.Fields("PftValYtd").Value)
                    p = 0.0
                    If v <> 0 Then p = u * 100 / v
                    Custset.Fields("PftPcYtd").Value = p
                End If
                Custset.Fields("LSale").Value = PBSDateDT.ToString("dd/MMM/yyyy")
                If Custset.Fields("Rewards").Value = True Then
                    ' Adding 0.49 before Int rounds up only from a fraction of 0.51: a total of
                    ' 13.5 points becomes 13.99 and stays 13, while 13.51 becomes 14.
                    Dim RewardsPoints As Double = Val(Total) * Val(Businfoset.Fields("RewardPointsperDollar").Value & "")
                    Custset.Fields("LoyaltyPoints").Value = Int(Val(Custset.Fields("LoyaltyPoints").Value & "") + RewardsPoints + 0.49)
                End If
                ' FSale is written only when it does not already hold a date, so the first-sale
                ' date is kept once it is set.
                If Not IsDate(Custset.Fields("FSale").Value & "") Then Custset.Fields("Fsale").Value = PBSDateDT.ToString("dd/MMM/yyyy")
                Custset.Fields("LastModified").Value = PBSDateDT.ToString("dd/MMM/yyyy")
                Custset.Fields("BatchNo").Value = recBatchNo
                ' LastROInvoice is stored as one more than its numeric value, and only when the
                ' text is not empty.
                If LastROInvoice > "" Then Custset.Fields("LastROInvoice").Value = Val(LastROInvoice) + 1
                If IsDate(LastRODate) Then Custset.Fields("LastRODate").Value = CDate(LastRODate).ToString("dd/MMM/yyyy")
                UpdateRec(Custset)
                'Update SDPCustGrph.dbf
                Yr = DueDateDT.Year
                Mth = DueDateDT.Month
                CGrphset.Seek("=", custcode, Yr, Mth)
                If Not CGrphset.NoMatch Then
                    EditRec(CGrphset)
                Else
                    AddNewRec(CGrphset)
                    CGrphset.Fields("CustCode").Value = custcode
                    CGrphset.Fields("Year").Value = Yr
                    CGrphset.Fields("Month").Value = Mth
                End If
                CGrphset.Fields("SalesVal").Value = Val(CGrphset.Fields("SalesVal").Value & "") + (partSubtotal + laboursubtotal) * plusMinus
                CGrphset.Fields("ProfitVal").Value = Val(CGrphset.Fields("ProfitVal").Value & "") + (InvProfit + laboursubtotal) * plusMinus
                CGrphset.Fields("Trans").Value = Val(CGrphset.Fields("Trans").Value & "") + 1
                UpdateRec(CGrphset)
            End If

            ' An empty or all-space BillTo falls back to the customer's own code, so the balance
            ' lands on the customer.
            If BillToCode <= Space(10) Then BillToCode = custcode
            Custset.Seek("=", BillToCode)
            If Not Custset.NoMatch Then
                EditRec(Custset)
                'update Total, Current, thirty, sixty, ninety, future
                Dim labourTotal As Double
                Dim partTax As Double
                Dim WOPaid As Double
                ' GrandTotal is Total less InvPaid, negated for credit notes, and it goes to Total
                ' and to one aging column.
                WOPaid = Val(Total) - InvPaid - (labourTotal - partTax)
                Dim GrandTotal As Double = WOPaid * plusMinus
                'Segmented aged analysis
                Custset.Fields("Total").Value = Val(Custset.Fields("Total").Value & "") + GrandTotal
                ' Exactly one bucket receives GrandTotal, chosen by how many months the due month
                ' lies before the invoice month: 0 is Current, 1 is ThirtyDays, 2 is SixtyDays and
                ' 3 or more is NinetyDays, while a later due month goes to Future.
                If DueDateMY = PBSDateMY Then Custset.Fields("Current").Value = Val(Custset.Fields("Current").Value & "") + GrandTotal
                If DueDateMY = PBSDateMY - 1 Then Custset.Fields("ThirtyDays").Value = Val(Custset.Fields("ThirtyDays").Value & "") + GrandTotal
                If DueDateMY = PBSDateMY - 2 Then Custset.Fields("SixtyDays").Value = Val(Custset.Fields("SixtyDays").Value & "") + GrandTotal
                If DueDateMY <= PBSDateMY - 3 Then Custset.Fields("NinetyDays").Value = Val(Custset.Fields("NinetyDays").Value & "") + GrandTotal
                If DueDateMY > PBSDateMY Then Custset.Fields("Future").Value = Val(Custset.Fields("Future").Value & "") + GrandTotal
                Custset.Fields("LastModified").Value = PBSDateDT.ToString("dd/MMM/yyyy")
                Custset.Fields("BatchNo").Value = recBatchNo
                UpdateRec(Custset)
            End If
            Return True
        Catch ex As Exception
            PBS.LogError(Me.GetType.Name + " : " + MethodInfo.GetCurrentMethod.Name, ex.Message)
            PBS.errorMessage = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Each step is a separate writeD call, and a False result throws with PBS.errorMessage
    ''' appended, so the catch logs it and returns False.
    ''' </summary>
    Public Function CustomerUpdateSQL() As Boolean
        Try
            Dim plusMinus As Integer = 1
            If InvType = "C" Then plusMinus = -1
            ' When invoice prices include tax, partSalestax is subtracted from SubTotal so the
            ' posted sales value excludes tax. Otherwise SubTotal is used as it stands.
            If GSTInvPrice = 0 Then
                SalesTaxInc = 0.0
            Else
                SalesTaxInc = partSalestax
            End If
            Dim DueDTStr As String = Trim(PBS.getO(pbsO, 1, "DueDate"))
            Dim DueDateMY As String = DueDateDT.Year * 12 + DueDateDT.Month
            Dim PBSDateMY As String = PBSDateDT.Year * 12 + PBSDateDT.Month
            Dim custcode As String = Trim(PBS.getO(pbsO, 1, "CustCode"))
            Dim BillToCode As String = Trim(PBS.getO(pbsO, 1, "BillTo"))
            ' MySQL treats a backslash as an escape inside string literals, so backslashes are
            ' doubled there. Single quotes are doubled for both servers.
            If PBS.isMYSQL Then
                custcode = custcode.Replace("\", "\\")
                BillToCode = BillToCode.Replace("\", "\\")
            End If
            custcode = custcode.Replace("'", "''")
            BillToCode = BillToCode.Replace("'", "''")
            s = "Update Customer Set"
            ' BatchNo, the sale dates, loyalty points and LastModified are written on every call.
            ' The YTD and MTD totals follow the same due-month rules as CustomerUpdateDAO.
            s += " BatchNo = " & recBatchNo
            If DueDateMY <= PBSDateMY Then
                s += " ,SalValYtd = isNull(SalValYtd,0) + " & (Val(SubTotal) - SalesTaxInc) * plusMinus
                s += ",PftValYtd = isNull(PftValYtd ,0) + " & InvProfit * plusMinus
                s += ",TransYtd = isNull(TransYtd,0) + 1"
                If DueDateMY = PBSDateMY Then 'current month update SalValMTD, PftValMTD, Transmtd
                    s += ",SalValMtd = isNull(SalValMtd,0) + " & (Val(SubTotal) - SalesTaxInc) * plusMinus
                    s += ",PftValMtd = isNull(PftValMtd,0) + " & InvProfit * plusMinus
                    s += ",TransMtd = isNull(TransMtd,0) + 1"
                End If
            End If
            s += ",LSale = '" & DueDateDT.ToString(PBS.dateFormat) & "'"
            ' The CASE keeps an existing FSale and fills it only when it is null.
            s += ",FSale = CASE WHEN (FSale IS NULL) THEN  '" & DueDateDT.ToString(PBS.dateFormat) & "' ELSE FSale END"
            Dim RewardsPoints As Double = Val(Total) * Val(BusinfoDS.Tables(0).Rows(0)("RewardPointsperDollar") & "")
            ' Points are added only for customers whose Rewards flag is non-zero, and the CASE
            ' leaves other rows unchanged.
            s += ",LoyaltyPoints = CASE WHEN (Rewards<>0) THEN LoyaltyPoints + " & RewardsPoints & " ELSE LoyaltyPoints END"
            s += ",LastModified = '" & PBSDateDT.ToString(PBS.dateFormat) & "'"
            s += " where CustCode ='" & custcode & "'"
            If Not writeD(s) Then Throw New Exception("Customer Update:" & PBS.errorMessage)
            ' This second statement runs after the totals are saved, so the percentages, including
            ' last year's, are computed from the values just written.
            s = "Update Customer Set"
            s += " PftPcMtd =  CASE WHEN (SalValMtd<>0) THEN (PftValMtd*100/SalValMtd) ELSE 0 END"
            'SQL maths don't forget the AccessDB has to perform the same calc, watch for div by zero
            s += ",PftPcYtd =  CASE WHEN (SalValYtd<>0) THEN (PftValYtd*100/SalValYtd) ELSE 0 END"
            s += ",PftPcLY =  CASE WHEN (SalValLY<>0) THEN (PftValLY*100/SalValLY) ELSE 0 END"
            s += " where CustCode ='" & custcode & "'"
            If Not writeD(s) Then Throw New Exception("Customer Update:" & PBS.errorMessage)

            'Update SDPCustGrph.dbf
            s = ""
            ' MySQL has no IF statement outside stored programs, so the insert-if-missing uses
            ' SELECT ... FROM DUAL with NOT EXISTS, while SQL Server uses IF NOT EXISTS. Either
            ' way the row exists before the UPDATE below adds to it.
            If PBS.isMYSQL Then
                s += " Insert Into CustGrph (CustCode, Year, Month) SELECT '" & custcode & "'," & DueDateDT.Year & "," & DueDateDT.Month
                s += " From DUAL"
                s += " where not exists (Select CustCode from CustGrph where CustCode ='" & custcode & "' and CustGrph.Year = " & DueDateDT.Year & " and CustGrph.Month = " & DueDateDT.Month & ")"
            Else
                s += " If not exists (Select CustCode from CustGrph where CustCode ='" & custcode & "' and CustGrph.Year = " & DueDateDT.Year & " and CustGrph.Month = " & DueDateDT.Month & ")"
                s += " Insert Into CustGrph (CustCode, Year, Month) Values ('" & custcode & "'," & DueDateDT.Year & "," & DueDateDT.Month & ")"
            End If
            If Not writeD(s) Then Throw New Exception("CustGrph Update:" & PBS.errorMessage)
            s = "Update CustGrph Set"
            s += " SalesVal = IsNull(SalesVal,0) + " & (Val(SubTotal) - SalesTaxInc) * plusMinus
            s += ",ProfitVal = IsNull(ProfitVal,0) + " & InvProfit * plusMinus
            s += ",Trans = isNull(Trans,0) + 1"
            s += " where CustCode = '" & custcode & "' and Year = " & DueDateDT.Year & " and Month =  " & DueDateDT.Month
            If Not writeD(s) Then Throw New Exception("CustGrph Update:" & PBS.errorMessage)

            'Update Custmer Total, Current, thirty, sixty, ninety, future 
            If BillToCode <= Space(10) Then BillToCode = custcode
            s = "Update Customer Set"
            Dim labourTotal As Double
            Dim partTax As Double
            Dim WOPaid As Double
            WOPaid = Val(Total) - InvPaid - (labourTotal - partTax)
            Dim GrandTotal As Double = WOPaid * plusMinus
            ' Total always takes GrandTotal, and the conditions that follow add it to exactly one
            ' aging column by month difference, as in the DAO path.
            s += " Total = isNull(Total,0) + " & GrandTotal
            'Segmented aged analysis
            If DueDateMY = PBSDateMY Then s += ",[Current] = IsNull([Current],0) + " & GrandTotal
            If DueDateMY = PBSDateMY - 1 Then s += ",ThirtyDays = IsNull(ThirtyDays,0) + " & GrandTotal
            If DueDateMY = PBSDateMY - 2 Then s += ",SixtyDays = IsNull(SixtyDays,0) + " & GrandTotal
            If DueDateMY <= PBSDateMY - 3 Then s += ",NinetyDays = IsNull(NinetyDays,0) + " & GrandTotal
            If DueDateMY > PBSDateMY Then s += ",Future = IsNull(Future,0) + " & GrandTotal
            s += ",LastModified = '" & PBSDateDT.ToString(PBS.dateFormat) & "'"
            s += ",BatchNo = " & recBatchNo
            ' The balance goes to the bill-to account, while the sales and graph updates above use
            ' custcode.
            s += " where CustCode ='" & BillToCode & "'"
            If Not writeD(s) Then Throw New Exception("BillTo Update:" & PBS.errorMessage)

            Return True
        Catch ex As Exception
            PBS.LogError(Me.GetType.Name + " : " + MethodInfo.GetCurrentMethod.Name, ex.Message)
            PBS.errorMessage = ex.Message
            Return False
        End Try
    End Function
    Private Function VehicleUpdateDAO() As Boolean
        Try
            ' The vehicle is looked up by the invoice's CustCode, and a missing record raises an
            ' error that the catch turns into False.
            VehicleSet.Seek("=", PBS.getO(pbsO, 1, "CustCode"))
            If VehicleSet.NoMatch Then Throw New Exception("Vehicle: " & PBS.getO(pbsO, 1, "CustCode") & " not found...")
            If Trim(VehicleSet.Fields("Rego").Value & "") = "GEN" Then Return True 'skip the general vehicle
            If EditRec(VehicleSet) = False Then Throw New Exception("Error Vehicle " & PBS.errorMessage)
            ' Each field is overwritten only when the invoice supplies a non-empty value, so blank
            ' inputs keep what is stored.
            If PBS.getO(pbsO, 1, "Make") > "" Then VehicleSet.Fields("Make").Value = PBS.getO(pbsO, 1, "Make")
            If PBS.getO(pbsO, 1, "Model") > "" Then VehicleSet.Fields("Model").Value = PBS.getO(pbsO, 1, "Model")
            If PBS.getO(pbsO, 1, "Colour") > "" Then VehicleSet.Fields("Colour").Value = PBS.getO(pbsO, 1, "Colour")
            If PBS.getO(pbsO, 1, "ChassisNo") > "" Then VehicleSet.Fields("ChassisNo").Value = PBS.getO(pbsO, 1, "ChassisNo")
            If PBS.getO(pbsO, 1, "EngineNo") > "" Then VehicleSet.Fields("EngineNo").Value = PBS.getO(pbsO, 1, "EngineNo")
            ' ServDue takes the parsed ServiceDueDT formatted as dd/MMM/yyyy, not the raw
            ' ServiceDue text that is only tested for emptiness.
            If PBS.getO(pbsO, 1, "ServiceDue") > "" Then VehicleSet.Fields("ServDue").Value = ServiceDueDT.ToString("dd/MMM/yyyy")
            If PBS.getO(pbsO, 1, "ServiceNote") > "" Then VehicleSet.Fields("ServiceNote").Value = PBS.getO(pbsO, 1, "ServiceNote")
            ' BatchNo is stamped on every update, even when no other field changed.
            VehicleSet.Fields("BatchNo").Value = recBatchNo
            If UpdateRec(VehicleSet) = False Then Throw New Exception("Error Vehicle " & PBS.errorMessage)
            Return True

        Catch ex As Exception
            PBS.LogError(Me.GetType.Name + " : " + MethodInfo.GetCurrentMethod.Name, ex.Message)
            PBS.errorMessage = ex.Message
            Return False
        End Try
    End Function


End Class
