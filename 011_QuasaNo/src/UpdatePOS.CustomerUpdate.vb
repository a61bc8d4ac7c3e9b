' Posts one invoice or credit note to the customer records in DAO recordsets. For each sale it
' updates the customer's sales, profit and loyalty totals, then the per-customer monthly sales
' row, and for PayMethod 9 the aged balance of the account that is billed. CustomerUpdate reads
' header values through getO(pbsO, 1, ...) and relies on shared class state (InvType, SubTotal,
' InvProfit, Total, DueDateDT, PbsDateDT, recBatchNo), which must be set before it is called.
' Every record change goes through EditRec or AddNewRec and then UpdateRec. A False result from
' any of these throws, and the catch turns that into a False return.
Imports Microsoft.Office.Interop
Imports Microsoft.Office.Interop.Access.Dao

Partial Class UpdatePOS



    Public Function CustomerUpdate() As Boolean
        Try

            Dim BillTo As String
            Dim CustCode As String
            Dim Deposit As Double
            Dim TDate As String
            Dim CustSalValMtd As Double, CustPftValMtd As Double
            Dim PftPc As Double
            Dim loyaltyP As Double
            Dim PLusMin As Integer
            Dim thisDate As String
            Dim lastDate As String
            Dim NewTotal As Double
            PLusMin = 1
            ' A credit note (InvType "C") flips the sign, so sales, profit, balance and points are
            ' subtracted, while the transaction counts still rise by one.
            If InvType = "C" Then PLusMin = -1

            TDate = Trim(getO(pbsO, 1, "DueDate"))
            ' Months are counted as Year*12+Month so that periods can be compared by subtraction;
            ' for example, due March 2024 gives 24291 and posted April 2024 gives 24292, so the
            ' due month is one month earlier.
            thisDate = (Year(DueDateDT) * 12 + Month(DueDateDT))
            lastDate = (Year(PbsDateDT) * 12 + Month(PbsDateDT))

            ' *** update customer file


            Custset.Index = "CustCode"
            CustCode = Trim(getO(pbsO, 1, "CustCode"))
            BillTo = Trim(getO(pbsO, 1, "BillTo"))
            Deposit = Val(getO(pbsO, 1, "Deposit"))
            ' The Seek uses the CustCode index set just above; NoMatch then tells whether the
            ' customer exists, and an unknown customer skips the whole statistics block.
            Custset.Seek("=", CustCode)

            If Not Custset.NoMatch Then
                If EditRec(Custset) = False Then Throw New System.Exception("Error CustomerUpdate " & errorMessage)

                ' The MTD and YTD totals change only when the due month is not later than the
                ' posting month; a future due month leaves all of them untouched.
                If thisDate <= lastDate Then
                    If thisDate = lastDate Then
                        Custset.Fields("SalValMtd").Value = Val(Custset.Fields("SalValMtd").Value & "") + Val(SubTotal) * PLusMin
                        Custset.Fields("PftValMtd").Value = Val(Custset.Fields("PftValMtd").Value & "") + (InvProfit * PLusMin)
                        Custset.Fields("TransMtd").Value = Val(Custset.Fields("TransMtd").Value & "") + 1
                    Else
                        Custset.Fields("SalValMtd").Value = Val(Custset.Fields("SalValMtd").Value & "")
                        Custset.Fields("PftValMtd").Value = Val(Custset.Fields("PftValMtd").Value & "")
                        Custset.Fields("TransMtd").Value = Val(Custset.Fields("TransMtd").Value & "")
                    End If
                    Custset.Fields("SalValYtd").Value = Val(Custset.Fields("SalValYtd").Value & "") + Val(SubTotal) * PLusMin
                    Custset.Fields("PftValYtd").Value = Val(Custset.Fields("PftValYtd").Value & "") + (InvProfit * PLusMin)
                    Custset.Fields("TransYtd").Value = Val(Custset.Fields("TransYtd").Value & "") + 1

                    CustSalValMtd = Val(Custset.Fields("SalValMtd").Value)
                    CustPftValMtd = Val(Custset.Fields("PftValMtd").Value)
                    PftPc = 0
                    ' The percentage stays 0 when sales are 0, to avoid dividing by zero; for
                    ' example, a profit of 25 on sales of 200 gives 12.5.
                    If Not (CustSalValMtd = 0) Then PftPc = (CustPftValMtd * 100) / CustSalValMtd
                    Custset.Fields("PftPcMtd").Value = PftPc

                    CustSalValMtd = Val(Custset.Fields("SalValYtd").Value)
                    CustPftValMtd = Val(Custset.Fields("PftValYtd").Value)
                    PftPc = 0
                    If Not (CustSalValMtd = 0) Then PftPc = (CustPftValMtd * 100) / CustSalValMtd
                    Custset.Fields("PftPcYtd").Value = PftPc
                End If
                Custset.Fields("LSale").Value = PbsDateDT.ToString("dd/MMM/yyyy")
                ' The first-sale date is filled in only when the stored value is not a valid date,
                ' so an existing first sale is kept.
                If Not IsDate(Custset.Fields("FSale").Value & "") Then Custset.Fields("Fsale").Value = PbsDateDT.ToString("dd/MMM/yyyy")
                Custset.Fields("BatchNo").Value = recBatchNo
                Custset.Fields("LastModified").Value = PbsDateDT.ToString("dd/MMM/yyyy")
                If Custset.Fields("Rewards").Value = True Then
                    loyaltyP = Val(SubTotal) * Val(Businfoset.Fields("RewardPointsperDollar").Value & "") * PLusMin
                    ' Int(x+0.49) rounds up only from .51 upward; for example, 10 existing points
                    ' plus 12.6 earned gives Int(23.09) = 23, but plus 12.5 gives Int(22.99) = 22.
                    Custset.Fields("LoyaltyPoints").Value = Int(Val(Custset.Fields("LoyaltyPoints").Value & "") + loyaltyP + 0.49)
                End If
                If UpdateRec(Custset) = False Then Throw New System.Exception("Error CustomerUpdate " & errorMessage)


                ' *** save sales for Customer Grid

                Yr = Year(DueDateDT)
                Mth = Month(DueDateDT)

                ' The monthly row is keyed by customer, year and month of the due date; if it is
                ' missing, a new row is created with those key fields before the amounts are
                ' added.
                CGrphset.Seek("=", CustCode, Yr, Mth)
                If Not CGrphset.NoMatch Then
                    If EditRec(CGrphset) = False Then Throw New System.Exception("Error CustomerUpdate " & errorMessage)
                Else


                    If AddNewRec(CGrphset) = False Then Throw New System.Exception("Error CustomerUpdate " & errorMessage)

                    CGrphset.Fields("CustCode").Value = CustCode
                    CGrphset.Fields("Year").Value = Yr
                    CGrphset.Fields("Month").Value = Mth
                End If


                CGrphset.Fields("SalesVal").Value = Val(CGrphset.Fields("SalesVal").Value & "") + Val(SubTotal) * PLusMin
                CGrphset.Fields("ProfitVal").Value = Val(CGrphset.Fields("ProfitVal").Value & "") + (InvProfit * PLusMin)
                CGrphset.Fields("Trans").Value = Val(CGrphset.Fields("Trans").Value & "") + 1
                If UpdateRec(CGrphset) = False Then Throw New System.Exception("Error CustomerUpdate " & errorMessage)
            End If


            ' Only PayMethod 9 posts to an account balance. A blank BillTo (one that compares no
            ' greater than ten spaces) falls back to the customer's own Billto, or else to the
            ' customer code.
            If Val(getO(pbsO, 1, "PayMethod")) = 9 Then

                'Allocate or AllocateToCust

                If BillTo <= Space(10) Then
                    If Custset.Fields("Billto").Value & "" > Space(10) Then
                        BillTo = Custset.Fields("Billto").Value
                    Else
                        BillTo = Custset.Fields("CustCode").Value
                    End If
                End If

                Custset.Seek("=", BillTo)


                If Not Custset.NoMatch Then
                    If EditRec(Custset) = False Then Throw New System.Exception("Error CustomerUpdate " & errorMessage)
                    ' The amount owed is the invoice total less the deposit, signed; for example,
                    ' a Total of 150 with a Deposit of 50 adds 100, and a credit note subtracts
                    ' 100.
                    NewTotal = (CDbl(Total) - Val(Deposit)) * (PLusMin)
                    Custset.Fields("Total").Value = Val(Custset.Fields("Total").Value & "") + NewTotal
                    ' The aging bucket follows the month gap: the same month goes to Current, one
                    ' month earlier to ThirtyDays, two to SixtyDays, three or more to NinetyDays,
                    ' and a later month to Future. The Total field is updated in every case.
                    If thisDate = lastDate Then
                        Custset.Fields("Current").Value = Val(Custset.Fields("Current").Value & "") + NewTotal
                    ElseIf thisDate = lastDate - 1 Then
                        Custset.Fields("ThirtyDays").Value = Val(Custset.Fields("ThirtyDays").Value & "") + NewTotal
                    ElseIf thisDate = lastDate - 2 Then
                        Custset.Fields("SixtyDays").Value = Val(Custset.Fields("SixtyDays").Value & "") + NewTotal
                    ElseIf thisDate <= lastDate - 3 Then
                        Custset.Fields("NinetyDays").Value = Val(Custset.Fields("NinetyDays").Value & "") + NewTotal
                    End If
                    If thisDate > lastDate Then
                        Custset.Fields("Future").Value = Val(Custset.Fields("Future").Value & "") + NewTotal
                    End If
                    Custset.Fields("LastModified").Value = PbsDateDT.ToString("dd/MMM/yyyy")
                    Custset.Fields("BatchNo").Value = recBatchNo
                    If UpdateRec(Custset) = False Then Throw New System.Exception("Error CustomerUpdate " & errorMessage)
                End If

            End If


            Return True

        Catch ex As Exception
            ' Any failure, including the errors thrown above, is logged with the class and method
            ' name, and the message is kept in errorMessage for the caller.
            LogError(Me.GetType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod.Name, ex.Message)
            errorMessage = ex.Message
            Return False
        End Try
    End Function


End Class
