' Posts one goods-in document to its supplier records. It adds the sub-total to the supplier's
' month- and year-to-date purchases, then adds the total to an ageing bucket on the bill-to
' account, and to GL ageing buckets when GL is on. Last, it adds the sub-total to the supplier's
' monthly graph row. Each Seek on Suppset or SGrphset positions the record that the following
' EditRec/UpdateRec pair changes, so the order of seeks decides which account is posted. Any
' failed edit or update throws, and the Catch turns that into a logged error, PBS.errorMessage and
' a False result.
Imports System.Data.SqlClient
Partial Friend Class UpdateGoodsin
    ''' <summary>
    ''' Year and month read from the document's DueDate text; together with SupplierCode they key
    ''' the graph row.
    ''' </summary>
    Dim Mth As Integer, Yr As Integer
    '
    ' UPDATE SUPPLIER and GL FIGURES
    Public Function SuppUpdateDAO() As Boolean
        Try
            ' SUPPLIER MONTH TO DATE and YEAR TO DATE ---------------------------------------------------
            ' FIND SUPPLIER RECORD
            Suppset.Seek("=", SupplierCode)
            If Not Suppset.NoMatch Then
                ' IF THE STOCK CONTROL SUPPLIER CODE IS PRODUCED THEN DON'T ALLOW FOR UPDATE
                If Trim(Suppset.Fields("GLCode").Value & "") > "" And Trim(Suppset.Fields("GLCode").Value & "") = Trim(GLInfoset.Fields("FloorPlanStockCtrl").Value & "") Then DontUpdateSupplier = True
                ' When NoGL is set or the flag is True, nothing is written and the function still
                ' returns True.
                If Suppset.Fields("NoGL").Value = False And DontUpdateSupplier = False Then
                    If EditRec(Suppset) = False Then Throw New Exception("Error SuppUpdate " & PBS.errorMessage)
                    ' Appending "" before Val turns a null field into 0, so an empty total starts
                    ' from zero; MTD and YTD both receive the same SubTotal.
                    Suppset.Fields("PurValMtd").Value = Val(Suppset.Fields("PurValMtd").Value & "") + Val(PBS.getO(pbsO, 1, "SubTotal"))
                    Suppset.Fields("PurValYtd").Value = Val(Suppset.Fields("PurValYtd").Value & "") + Val(PBS.getO(pbsO, 1, "SubTotal"))
                    Suppset.Fields("LastModified").Value = PBSDateDT.ToString("dd/MMM/yyyy")
                    Suppset.Fields("BatchNo").Value = recBatchNo
                    If UpdateRec(Suppset) = False Then Throw New Exception("Error SuppUpdate " & PBS.errorMessage)

                    'Get billcode
                    If Trim(Suppset.Fields("Billto").Value & "") > "" Then
                        ' Ageing is posted to the Billto account when the supplier names one,
                        ' otherwise to the supplier itself.
                        Suppset.Seek("=", Suppset.Fields("Billto").Value & "")
                    Else ' Otherwise stay on the supplier itself
                        Suppset.Seek("=", SupplierCode)
                    End If

                    ' Get Billto Supplier 
                    If Trim(PBS.getO(pbsO, 1, "BillTo")) > "" Then
                        ' A BillTo on the document overrides the supplier's own Billto seek above.
                        Suppset.Seek("=", Trim(PBS.getO(pbsO, 1, "BillTo")))
                    End If
                    If EditRec(Suppset) = False Then Throw New Exception("Error SuppUpdate " & PBS.errorMessage)

                    'See if the due date is due this period, last period, two periods or three or more periods ago
                    Dim a As Long, D As Long, whichP As String
                    ' a and D count months from year zero, so their difference is in calendar
                    ' months whatever the day. Example: due 15 Mar 2024 gives 24291 and posting 2
                    ' May 2024 gives 24293, so a = D - 2.
                    a = (Year(DueDateDT) * 12) + Month(DueDateDT)
                    D = (Year(PBSDateDT) * 12) + Month(PBSDateDT)
                    whichP = "F"
                    If a = D Then whichP = "C"
                    If a = D - 1 Then whichP = "T"
                    If a = D - 2 Then whichP = "S"
                    ' Buckets are C for the same month, T for one month back, S for two, N for
                    ' three or more, and F when the due month is after the posting month; the
                    ' example above lands in SixtyDays.
                    If a <= D - 3 Then whichP = "N"
                    If whichP = "C" Then Suppset.Fields("Current").Value = Val(Suppset.Fields("Current").Value & "") + Val(PBS.getO(pbsO, 1, "Total"))
                    If whichP = "T" Then Suppset.Fields("ThirtyDays").Value = Val(Suppset.Fields("ThirtyDays").Value & "") + Val(PBS.getO(pbsO, 1, "Total"))
                    If whichP = "S" Then Suppset.Fields("SixtyDays").Value = Val(Suppset.Fields("SixtyDays").Value & "") + Val(PBS.getO(pbsO, 1, "Total"))
                    If whichP = "N" Then Suppset.Fields("NinetyDays").Value = Val(Suppset.Fields("NinetyDays").Value & "") + Val(PBS.getO(pbsO, 1, "Total"))
                    If whichP = "F" Then Suppset.Fields("Future").Value = Val(Suppset.Fields("Future").Value & "") + Val(PBS.getO(pbsO, 1, "Total"))
                    ' Future amounts are kept out of Total.
                    If Not whichP = "F" Then Suppset.Fields("Total").Value = Val(Suppset.Fields("Total").Value & "") + Val(PBS.getO(pbsO, 1, "Total"))
                    ' DateDiff by month counts calendar-month boundaries, so this matches the "T"
                    ' case: a prior-period goods-in due last month also raises OpenBal.
                    If PBS.fnTrue(PBS.getO(pbsO, 1, "PriorPeriodGI")) And DateDiff(DateInterval.Month, DueDateDT, PBSDateDT) = 1 Then
                        Suppset.Fields("OpenBal").Value = Val(Suppset.Fields("OpenBal").Value & "") + Val(PBS.getO(pbsO, 1, "Total"))
                    End If
                    Suppset.Fields("LastModified").Value = PBSDateDT.ToString("dd/MMM/yyyy")
                    Suppset.Fields("BatchNo").Value = recBatchNo
                    If UpdateRec(Suppset) = False Then Throw New Exception("Error SuppUpdate " & PBS.errorMessage)

                    ' UPDATE SUPPLIER GL FIGURES --------------------------------------------------------------------
                    ' IF GL IS ON THEN update supplier
                    If Infoset.Fields("GLYN").Value = True Then
                        If EditRec(Suppset) = False Then Throw New Exception("Error SuppUpdate " & PBS.errorMessage)
                        a = (Year(DueDateDT) * 12) + Month(DueDateDT)
                        D = (Year(GLDateDT) * 12) + Month(GLDateDT)
                        whichP = "F"
                        If a = D Then whichP = "C"
                        If a = D - 1 Then whichP = "T"
                        If a = D - 2 Then whichP = "S"
                        If a <= D - 3 Then whichP = "N"
                        If whichP = "C" Then Suppset.Fields("GLCurrent").Value = Val(Suppset.Fields("GLCurrent").Value & "") + Val(PBS.getO(pbsO, 1, "Total"))
                        If whichP = "T" Then Suppset.Fields("GL30Days").Value = Val(Suppset.Fields("GL30Days").Value & "") + Val(PBS.getO(pbsO, 1, "Total"))
                        If whichP = "S" Then Suppset.Fields("GL60Days").Value = Val(Suppset.Fields("GL60Days").Value & "") + Val(PBS.getO(pbsO, 1, "Total"))
                        If whichP = "N" Then Suppset.Fields("GL90Days").Value = Val(Suppset.Fields("GL90Days").Value & "") + Val(PBS.getO(pbsO, 1, "Total"))
                        If whichP = "F" Then Suppset.Fields("GLInvFuture").Value = Val(Suppset.Fields("GLInvFuture").Value & "") + Val(PBS.getO(pbsO, 1, "Total"))
                        If Not whichP = "F" Then Suppset.Fields("GLTotal").Value = Val(Suppset.Fields("GLTotal").Value & "") + Val(PBS.getO(pbsO, 1, "Total"))
                        If UpdateRec(Suppset) = False Then Throw New Exception("Error SuppUpdate " & PBS.errorMessage)
                    End If
                    ' UPDATE SUPPLIER GRAPH--------------------------------------------------------------------
                    Suppset.Seek("=", SupplierCode)
                    ' Characters 7-10 are read as the year and 4-5 as the month, so "15/03/2024"
                    ' gives Yr 2024 and Mth 3.
                    Yr = Val(Mid(PBS.getO(pbsO, 1, "DueDate"), 7, 4))
                    Mth = Val(Mid(PBS.getO(pbsO, 1, "DueDate"), 4, 2))
                    SGrphset.Seek("=", SupplierCode, Yr, Mth)
                    ' An existing row is edited; otherwise a new row gets its key fields, and its
                    ' empty PurchVal reads as 0 through Val.
                    If Not SGrphset.NoMatch Then
                        If EditRec(SGrphset) = False Then Throw New Exception("Error SuppUpdate " & PBS.errorMessage)
                    Else
                        If AddNewRec(SGrphset) = False Then Throw New Exception("Error SuppUpdate " & PBS.errorMessage)
                        SGrphset.Fields("SuppCode").Value = SupplierCode
                        SGrphset.Fields("Year").Value = Yr
                        SGrphset.Fields("Month").Value = Mth
                    End If
                    SGrphset.Fields("PurchVal").Value = Val(SGrphset.Fields("PurchVal").Value & "") + Val(PBS.getO(pbsO, 1, "SubTotal"))
                    If UpdateRec(SGrphset) = False Then Throw New Exception("Error SuppUpdate " & PBS.errorMessage)

                End If
            End If
            SuppUpdateDAO = True
        Catch ex As Exception
            ' The log entry names the class and method; the message is also stored in
            ' PBS.errorMessage for the caller.
            PBS.LogError([GetType].Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message)
            PBS.errorMessage = ex.Message
            SuppUpdateDAO = False
        End Try
    End Function
End Class
