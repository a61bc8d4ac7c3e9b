' Rebuilds each customer's prior-balance aging as of a cutoff date, working in place on the
' supplied customer table and returning it. The prior columns are zeroed and the table is keyed by
' customer code. Three queries then run in order: unpaid transactions due by the cutoff, invoices
' due after it, and credits dated after it. Each result row is matched to a customer by code and
' added into that customer's columns. Each query goes through a local call when no server address
' is given, or through a server request otherwise, and progress events are raised every 100 rows
' of each scan.
Option Compare Text

Partial Public Class GenerateXLReport


    ''' <summary>
    ''' dxDate is the cutoff date as text, dtCustomer must contain every column written below, and
    ''' formName is passed back in every progress event. Any exception is not rethrown: the same
    ''' table comes back with TableName set to "!" plus the error message, so callers must check the
    ''' name.
    ''' </summary>
    Public Function RebalanceCustomers(ByVal dxDate As String, ByVal dbLocation As String, ByVal dtCustomer As DataTable, ByVal formName As String, ByVal serverIP As String) As DataTable
        ' CDate parses with the current culture, and a string it cannot parse throws into the
        ' Catch below.
        Dim d As Date = CDate(dxDate)
        Dim i As Integer = 0
        Dim key As String
        key = ""

        Try
            Args.Data = ""
            Args.DataFunction = "Generating Prior Balances..."
            Args.DataDuration = 0
            Args.DataSuccess = True
            Args.FormName = formName
            RaiseEvent Report_Progress("FentaZa", Args)
            Dim columnArray(1) As DataColumn
            columnArray(0) = dtCustomer.Columns("CustomerCustCode")
            ' Rows.Find below only works with a primary key. Setting the key throws if any
            ' customer code is null or duplicated, and that error ends in the Catch.
            dtCustomer.PrimaryKey = columnArray

            Dim row1 As DataRow
            ' Zeroing first means running the method twice on the same table gives the same totals
            ' rather than doubling them.
            For i = 0 To dtCustomer.Rows.Count - 1
                dtCustomer.Rows(i).Item("CustomerPriorCurrent") = 0
                dtCustomer.Rows(i).Item("CustomerPriorThirtyDays") = 0
                dtCustomer.Rows(i).Item("CustomerPriorSixtyDays") = 0
                dtCustomer.Rows(i).Item("CustomerPriorNinetyDays") = 0
                dtCustomer.Rows(i).Item("CustomerPriorPaid") = 0
                dtCustomer.Rows(i).Item("CustomerPriorTotal") = 0
                dtCustomer.Rows(i).Item("CustomerPriorInvoiced") = 0
                dtCustomer.Rows(i).Item("formula_CustomerPriorApplied") = 0
                dtCustomer.Rows(i).Item("formula_CustomerSinceApplied") = 0
            Next
            'go thru trans find transactions before selected date 
            'and put it into proper field foe each customer/supp 

            Dim dt As New DataTable
            Dim sql As String
            Dim prDate As Integer

            Dim nowDate As Integer
            ' First pass: invoice-type transactions with a non-zero unpaid amount due on or before
            ' the cutoff. Like with '*' and #-delimited dates follow the Access SQL dialect used
            ' by the pbs.mdb database.
            sql = "Select id,custcode,billto,duedate,total,paid,unpaid,dontpost,suspended from Pbstrans "
            sql += " where (ID like 'IE*' or ID Like 'TI*' or ID Like 'JN*')" _
                & " and (UnPaid is not null and Unpaid<>0)" _
                & " and DueDate <=#" & Format(d, "dd/MMM/yyyy") & "#"
            ' An empty serverIP means the database is read directly at dbLocation; otherwise the
            ' same SQL is sent to the server in a query string.
            If serverIP = "" Then
                dt = NetObj.GetPBSData(sql, "pbstrans", dbLocation, "", 0, False, "", "", False, "").Tables(0)
            Else
                Dim parameter As String
                parameter = "f=getpbsdatadx" & "&sql=" & sql & _
                    "&lcn=" & dbLocation & _
                    "&db=pbs.mdb&maxrec=0&typData=true&serverIP=&pagefield=&ownerlock=false"
                dt = NetObj.GetServerData(serverIP, parameter).Tables(0)

            End If

            ' Months are counted as year*12+month, so aging compares calendar months, not days. A
            ' cutoff in month 1 of year Y gives Y*12+1, and a due date in month 12 of year Y-1
            ' gives Y*12, one less, so it lands in the thirty-day bucket across the year boundary.
            nowDate = (Year(d) * 12) + Month(d)
            For i = 0 To dt.Rows.Count - 1
                ' Reporting every 100 rows keeps the event count low. Row 0 gets a plain label and
                ' later rows add the running count.
                If i Mod 100 = 0 Then
                    Args.Data = i
                    If i = 0 Then
                        Args.DataFunction = "Scanning Invoices..."
                    Else

                        Args.DataFunction = "Scanning Invoices: " & Str(i)
                    End If
                    Args.DataDuration = 0
                    Args.DataSuccess = True
                    Args.FormName = formName
                    RaiseEvent Report_Progress("FentaZa", Args)

                End If

                ' Transactions flagged DontPost or Suspended are left out of every bucket.
                If dt.Rows(i).Item("DontPost") = False And dt.Rows(i).Item("Suspended") = False Then
                    prDate = (Year(dt.Rows(i).Item("DueDate")) * 12) + Month(dt.Rows(i).Item("DueDate"))
                    ' Appending "" turns a null BillTo into an empty string, which Find treats as
                    ' a normal key. Rows whose key matches no customer are skipped silently.
                    key = dt.Rows(i).Item("BillTo") & ""

                    row1 = dtCustomer.Rows.Find(key)
                    If Not IsNothing(row1) Then
                        If prDate = nowDate Then
                            row1.Item("CustomerPriorCurrent") = Val(row1.Item("CustomerPriorCurrent") & "") + Val(dt.Rows(i).Item("UnPaid") & "")
                        End If
                        If prDate = nowDate - 1 Then
                            row1.Item("CustomerPriorThirtyDays") = Val(row1.Item("CustomerPriorThirtyDays") & "") + Val(dt.Rows(i).Item("UnPaid") & "")
                        End If
                        If prDate = nowDate - 2 Then
                            row1.Item("CustomerPriorSixtyDays") = Val(row1.Item("CustomerPriorSixtyDays") & "") + Val(dt.Rows(i).Item("UnPaid") & "")
                        End If
                        ' Everything three or more months before the cutoff month falls into
                        ' ninety days, so that bucket has no upper age limit.
                        If prDate <= nowDate - 3 Then
                            row1.Item("CustomerPriorNinetyDays") = Val(row1.Item("CustomerPriorNinetyDays") & "") + Val(dt.Rows(i).Item("UnPaid") & "")
                        End If
                        ' The total is recomputed from the four buckets after every row, so it
                        ' always equals their sum.
                        row1.Item("CustomerPriorTotal") = Val(row1.Item("CustomerPriorCurrent") & "") + Val(row1.Item("CustomerPriorThirtyDays") & "") + Val(row1.Item("CustomerPriorSixtyDays") & "") + Val(row1.Item("CustomerPriorNinetyDays") & "")
                    End If


                End If
            Next i

            ' Second pass: invoices with a non-zero total, PmtMethod '9' and a due date after the
            ' cutoff. Their totals are summed into CustomerPriorInvoiced without aging.
            sql = "Select id,custcode,billto,duedate,total,dontpost,suspended from Pbstrans "
            sql += " where (ID like 'IE*' or ID Like 'TI*' or ID Like 'JN*')" _
                & " and (Total is not null and Total<>0)" _
                & " and PmtMethod='9' "
            sql += " and DueDate >#" & Format(d, "dd/MMM/yyyy") & "#"
            Dim dtInvoiced As New DataTable
            If serverIP = "" Then
                dtInvoiced = NetObj.GetPBSData(sql, "pbstrans", dbLocation, "", 0, False, "", "", False, "").Tables(0)
            Else
                Dim parameter As String
                parameter = "f=getpbsdatadx" & "&sql=" & sql & _
                    "&lcn=" & dbLocation & _
                    "&db=pbs.mdb&maxrec=0&typData=true&serverIP=&pagefield=&ownerlock=false"
                dtInvoiced = NetObj.GetServerData(serverIP, parameter).Tables(0)

            End If


            For i = 0 To dtInvoiced.Rows.Count - 1
                If i Mod 100 = 0 Then
                    Args.Data = i
                    If i = 0 Then
                        Args.DataFunction = "Scanning Invoiced Since..."
                    Else

                        Args.DataFunction = "Scanning Invoiced Since: " & Str(i)
                    End If
                    Args.DataDuration = 0
                    Args.DataSuccess = True
                    Args.FormName = formName
                    RaiseEvent Report_Progress("FentaZa", Args)

                End If

                If dtInvoiced.Rows(i).Item("DontPost") = False And dtInvoiced.Rows(i).Item("Suspended") = False Then
                    prDate = (Year(dtInvoiced.Rows(i).Item("DueDate")) * 12) + Month(dtInvoiced.Rows(i).Item("DueDate"))
                    key = dtInvoiced.Rows(i).Item("BillTo") & ""
                    Dim row2 As DataRow
                    row2 = dtCustomer.Rows.Find(key)


                    If Not IsNothing(row2) Then
                        row2.Item("CustomerPriorInvoiced") = Val(row2.Item("CustomerPriorInvoiced") & "") + Val(dtInvoiced.Rows(i).Item("Total") & "")
                    End If

                End If
            Next i

            ' Third pass: InvPmt entries whose Reference starts with CR and whose TrnDate is after
            ' the cutoff. The filter uses TrnDate, but aging below uses ApplyDate.
            sql = "Select * from InvPmt where Reference Like 'CR*' "
            sql += " and TrnDate >#" & Format(d, "dd/MMM/yyyy") & "#"

            sql += " order by TrnDate"
            Dim dtCredits As New DataTable

            Dim dtTrn As New DataTable
            If serverIP = "" Then
                dtCredits = NetObj.GetPBSData(sql, "invpmt", dbLocation, "", 0, False, "", "", False, "").Tables(0)
            Else
                Dim parameter As String
                parameter = "f=getpbsdatadx" & "&sql=" & sql & _
                    "&lcn=" & dbLocation & _
                    "&db=pbs.mdb&maxrec=0&typData=true&serverIP=&pagefield=&ownerlock=false"
                dtCredits = NetObj.GetServerData(serverIP, parameter).Tables(0)
            End If

            For i = 0 To dtCredits.Rows.Count - 1
                If i Mod 100 = 0 Then
                    Args.Data = i
                    If i = 0 Then
                        Args.DataFunction = "Scanning Payments..."
                    Else

                        Args.DataFunction = "Scanning Payments: " & Str(i)
                    End If
                    Args.DataDuration = 0
                    Args.DataSuccess = True
                    Args.FormName = formName
                    RaiseEvent Report_Progress("FentaZa", Args)

                End If
                prDate = (Year(dtCredits.Rows(i).Item("ApplyDate")) * 12) + Month(dtCredits.Rows(i).Item("ApplyDate"))
                ' Recomputing nowDate yields the same value each time because d never changes.
                nowDate = (Year(d) * 12) + Month(d)

                key = dtCredits.Rows(i).Item("CustSupp") & ""
                Dim row3 As DataRow
                row3 = dtCustomer.Rows.Find(key)
                If Not IsNothing(row3) Then
                    ' Amounts are added as stored, so whether a credit lowers a bucket depends on
                    ' the sign of Amount in the data.
                    If prDate = nowDate Then
                        row3.Item("CustomerPriorCurrent") = Val(row3.Item("CustomerPriorCurrent") & "") + Val(dtCredits.Rows(i).Item("Amount") & "")
                    End If
                    If prDate = nowDate - 1 Then
                        row3.Item("CustomerPriorThirtyDays") = Val(row3.Item("CustomerPriorThirtyDays") & "") + Val(dtCredits.Rows(i).Item("Amount") & "")
                    End If
                    If prDate = nowDate - 2 Then
                        row3.Item("CustomerPriorSixtyDays") = Val(row3.Item("CustomerPriorSixtyDays") & "") + Val(dtCredits.Rows(i).Item("Amount") & "")
                    End If
                    If prDate <= nowDate - 3 Then
                        row3.Item("CustomerPriorNinetyDays") = Val(row3.Item("CustomerPriorNinetyDays") & "") + Val(dtCredits.Rows(i).Item("Amount") & "")
                    End If
                    'date of credit is current date or less then prior date
                    If prDate <= nowDate Then
                        ' A credit applied in the cutoff month or earlier counts as prior applied.
                        ' One applied in a later month counts as since applied, while the aging
                        ' buckets above only take it if its ApplyDate month is at or before the
                        ' cutoff.
                        row3.Item("formula_CustomerPriorApplied") = Val(row3.Item("formula_CustomerPriorApplied") & "") + Val(dtCredits.Rows(i).Item("Amount") & "")

                    Else
                        row3.Item("formula_CustomerSinceApplied") = Val(row3.Item("formula_CustomerSinceApplied") & "") + Val(dtCredits.Rows(i).Item("Amount") & "")
                    End If
                    ' Every matched credit is added to the paid total, whichever bucket it went
                    ' to.
                    row3.Item("CustomerPriorPaid") = Val(row3.Item("CustomerPriorPaid") & "") + Val(dtCredits.Rows(i).Item("Amount") & "")
                    row3.Item("CustomerPriorTotal") = Val(row3.Item("CustomerPriorCurrent") & "") + Val(row3.Item("CustomerPriorThirtyDays") & "") + Val(row3.Item("CustomerPriorSixtyDays") & "") + Val(row3.Item("CustomerPriorNinetyDays") & "")
                End If
            Next i
            ' Removing the key and allowing nulls again leaves the returned table without the
            ' constraint this method added.
            dtCustomer.PrimaryKey = Nothing
            dtCustomer.Columns("customercustcode").AllowDBNull = True
            Return dtCustomer
        Catch ex As Exception
            ' The error is reported through the table name instead of being thrown, and the rows
            ' keep whatever partial totals had been written when the error happened.
            dtCustomer.TableName = "!" & ex.Message
            Return dtCustomer
        End Try

    End Function
End Class
