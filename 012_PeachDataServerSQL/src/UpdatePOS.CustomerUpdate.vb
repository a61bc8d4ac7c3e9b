' Posts one point-of-sale invoice to customer records. It finds the customer by code, adds the
' invoice's sales, profit and one transaction to the month and year totals, recomputes profit
' percentages, stamps the sale dates and batch, and adjusts loyalty points. The same figures are
' then added to a per-customer year and month row, which is created when missing. Only when the
' payment method is 9 does it go on to debit an account balance: the billing customer's if one is
' set, otherwise the customer's own. Any failure is logged, kept in PBS.errorMessage and returned
' as False.
Imports System.Data.SqlClient
Imports Microsoft.Office.Interop
Imports Microsoft.Office.Interop.Access.Dao


Partial Friend Class UpdatePOS

    Public Function CustomerUpdate() As Boolean
        Try
            ' Neg turns every posted amount negative when InvType is "C", so a credit reverses
            ' sales and profit; the transaction counters still rise by one either way.
            Dim Neg As Integer = 1
            If InvType = "C" Then Neg = -1
            Dim y, w, v As Double
            Dim s, BillTo As String

            Custset.Index = "CustCode"

            s = Trim(PBS.getO(pbsO, 1, "CustCode"))
            BillTo = Trim(PBS.getO(pbsO, 1, "BillTo"))

            ' The deposit already paid is subtracted from Total when the account balance is
            ' debited below.
            v = Val(PBS.getO(pbsO, 1, "Deposit"))
            Custset.Seek("=", s)
            ' When the customer code is not found, no sales statistics or graph rows are touched.
            If Not Custset.NoMatch Then
                If EditRec(Custset) = False Then Throw New Exception("Error CustomerUpdate " & PBS.errorMessage)
                Custset.Fields("SalValMtd").Value = Val(Custset.Fields("SalValMtd").Value & "") + (Val(SubTotal) * Neg)  ' Monthly sales
                Custset.Fields("SalValYtd").Value = Val(Custset.Fields("SalValYtd").Value & "") + (Val(SubTotal) * Neg)  ' Yearly sales

                Custset.Fields("PftValMtd").Value = Val(Custset.Fields("PftValMtd").Value & "") + (InvProfit * Neg)
                Custset.Fields("PftValYtd").Value = Val(Custset.Fields("PftValYtd").Value & "") + (InvProfit * Neg)

                Custset.Fields("TransMtd").Value = Val(Custset.Fields("TransMtd").Value & "") + 1
                Custset.Fields("TransYtd").Value = Val(Custset.Fields("TransYtd").Value & "") + 1

                y = Val(Custset.Fields("SalValMtd").Value)
                w = Val(Custset.Fields("PftValMtd").Value)
                ' The percentage is profit*100/sales, left at 0 when sales are 0 to avoid dividing
                ' by zero; for example, sales of 200 and profit of 50 give 25.
                Dim r As Double = 0 : If y Then r = (w * 100 / y)
                Custset.Fields("PftPcMtd").Value = r

                y = Val(Custset.Fields("SalValYtd").Value)
                w = Val(Custset.Fields("PftValYtd").Value)
                r = 0 : If y Then r = (w * 100 / y)
                Custset.Fields("PftPcYtd").Value = r

                Custset.Fields("LSale").Value = PbsDateDT.ToString("dd/MMM/yyyy")

                ' FSale is written only once, while it does not yet hold a date.
                If Not IsDate(Custset.Fields("FSale").Value & "") Then Custset.Fields("Fsale").Value = PbsDateDT.ToString("dd/MMM/yyyy")
                Custset.Fields("BatchNo").Value = recBatchNo
                Custset.Fields("LastModified").Value = PbsDateDT.ToString("dd/MMM/yyyy")
                '---Added for the loyalty points system
                If Custset.Fields("Rewards").Value = True Then
                    Dim RunTotal As Double = 0
                    RunTotal = (Val(Total) * Val(Businfoset.Fields("RewardPointsperDollar").Value & "") * Neg)
                    ' Points grow by Total times the per-dollar rate; adding 0.49 before Int means
                    ' only fractions of 0.51 or more round up, so 10.5 stays 10 and 10.6 becomes
                    ' 11.
                    Custset.Fields("LoyaltyPoints").Value = Int(Val(Custset.Fields("LoyaltyPoints").Value & "") + RunTotal + 0.49)
                End If

                If UpdateRec(Custset) = False Then Throw New Exception("Error CustomerUpdate " & PBS.errorMessage)

                Yr = Year(DueDateDT)
                Mth = Month(DueDateDT)

                ' The row is keyed by customer, year and month, and the month comes from DueDateDT
                ' rather than the sale date.
                CGrphset.Seek("=", s, Yr, Mth)
                If Not CGrphset.NoMatch Then
                    If EditRec(CGrphset) = False Then Throw New Exception("Error CustomerUpdate " & PBS.errorMessage)
                Else
                    If AddNewRec(CGrphset) = False Then Throw New Exception("Error CustomerUpdate " & PBS.errorMessage)
                    CGrphset.Fields("CustCode").Value = s  'store the customer code
                    CGrphset.Fields("Year").Value = Yr
                    CGrphset.Fields("Month").Value = Mth
                End If

                CGrphset.Fields("SalesVal").Value = Val(CGrphset.Fields("SalesVal").Value & "") + (Val(SubTotal) * Neg)
                CGrphset.Fields("ProfitVal").Value = Val(CGrphset.Fields("ProfitVal").Value & "") + (InvProfit * Neg)
                CGrphset.Fields("Trans").Value = Val(CGrphset.Fields("Trans").Value & "") + 1
                If UpdateRec(CGrphset) = False Then Throw New Exception("Error CustomerUpdate " & PBS.errorMessage)
            End If

            ' Payment method 9 is the only one posted to an account; every other method stops
            ' here.
            If Val(PBS.getO(pbsO, 1, "PayMethod")) <> 9 Then Return True 'nothing more to do

            'update the customer's balance if method of payment is OnAccount
            BillTo = Custset.Fields("CustCode").Value  'If no billing address then debit the customer

            ' Comparing with ten spaces means a blank or space-filled Billto keeps the customer's
            ' own code.
            If Custset.Fields("Billto").Value & "" > Space(10) Then
                BillTo = Custset.Fields("Billto").Value  'Debit the billing address
            End If

            Custset.Seek("=", BillTo)
            If Not Custset.NoMatch Then
                If EditRec(Custset) = False Then Throw New Exception("Error CustomerUpdate " & PBS.errorMessage)

                ' The amount owed is Total less the deposit, signed by Neg; for example, a Total
                ' of 120 and a deposit of 20 add 100 to both Current and Total, or remove 100 for
                ' a credit.
                Custset.Fields("Current").Value = Val(Custset.Fields("Current").Value & "") + ((Total - Val(v)) * Neg)
                Custset.Fields("Total").Value = Val(Custset.Fields("Total").Value & "") + ((Total - Val(v)) * Neg)
                If UpdateRec(Custset) = False Then Throw New Exception("Error CustomerUpdate " & PBS.errorMessage)
            End If

            Return True

        Catch ex As Exception
            PBS.LogError(Me.GetType().Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod.Name, ex.Message)
            PBS.errorMessage = ex.Message
            Return False
        End Try

    End Function


End Class
