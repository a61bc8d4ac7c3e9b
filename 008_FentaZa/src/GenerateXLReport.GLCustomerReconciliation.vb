' Builds a per-due-date reconciliation that compares customer transaction totals with
' general-ledger postings to the customer control account. Settings and two transaction sets are
' read either locally through NetObj.GetPBSData or, when serverIP is given, through a server
' request string, and the sums go into the caller's dtGLPost, one row per due date. After both
' scans, each row gets net figures and a variance, and a date-sorted copy is returned. Text
' comparison mode makes string checks such as trntype = "IE" case-insensitive.
Option Compare Text

Partial Public Class GenerateXLReport
    ''' <summary>
    ''' dtGLPost is changed in place. After "formula_" prefixes are stripped, it must have
    ''' pbstransduedate and the ts*, GL*, tsnett, glnett and glvariance columns. Errors do not
    ''' propagate: they come back through the table name.
    ''' </summary>
    Public Function GLCustomerReconciliation(summaryOnly As Boolean, grpbyfld As String, dbLocation As String, dtGLPost As DataTable, formName As String, serverIP As String, fromReconDate As String, toReconDate As String) As DataTable
        Dim dtTruthSheet As New DataTable

        Args.Data = ""
        Args.DataFunction = "Generating Report..."
        Args.DataDuration = 0
        Args.DataSuccess = True
        Args.FormName = formName
        RaiseEvent Report_Progress("FentaZa", Args)

        Try
            Dim sql As String = "Select Name, PbsDate from Info"
            Dim dtInfo As DataTable
            If serverIP = "" Then
                dtInfo = NetObj.GetPBSData(sql, "Info", dbLocation, "", 0, False, "", "", False, "").Tables(0)
            Else
                ' The SQL text is placed into the request string unchanged, with pbs.mdb as the
                ' database. The same request pattern repeats for every query below.
                Dim sqlDX As String = "f=getpbsdatadx&sql=" & sql & "&lcn=" & dbLocation & "&db=pbs.mdb&maxrec=0&typData=true&serverIP=&pagefield=&ownerlock=false"
                dtInfo = NetObj.GetServerData(serverIP, sqlDX).Tables(0)
            End If
            ' This throw is caught by the Catch below, so the caller sees it only as a
            ' "!"-prefixed table name.
            If dtInfo.Rows.Count = 0 Then Throw New ArgumentException("Info Data not found...")

            Dim glInfo As DataTable
            sql = "Select CustCtrl,DepositCtrl from GLInfo"
            If serverIP = "" Then
                glInfo = NetObj.GetPBSData(sql, "GLInfo", dbLocation, "", 0, False, "", "", False, "").Tables(0)
            Else
                Dim sqlDX As String = "f=getpbsdatadx&sql=" & sql & "&lcn=" & dbLocation & "&db=pbs.mdb&maxrec=0&typData=true&serverIP=&pagefield=&ownerlock=false"
                glInfo = NetObj.GetServerData(serverIP, sqlDX).Tables(0)
            End If
            ' Only the first GLInfo row is used later, for its CustCtrl and DepositCtrl codes.
            If glInfo.Rows.Count = 0 Then Throw New ArgumentException("GLInfo Data not found...")

            'Setup The Due Date PrimaryKey the Truthsheet & GlPosting Tables
            Dim keycol(1) As DataColumn, pbstransDueDate As String = "pbstransduedate"
            ' The due-date key is what lets Rows.Find(dueDate) locate each day's row. Duplicate
            ' dates already in the table make this assignment throw, which ends in the Catch.
            keycol(0) = dtGLPost.Columns(pbstransDueDate)
            dtGLPost.PrimaryKey = keycol
            

            ' Column-name lookups later in this method fall back to case-insensitive matching, so
            ' "GLInvoices" and "glinvoices" reach the same column.
            For j = 0 To dtGLPost.Columns.Count - 1
                dtGLPost.Columns(j).ColumnName = dtGLPost.Columns(j).ColumnName.Replace("formula_", "")
            Next

            'Set Dates for Query
            Dim ds As Date = CDate(fromReconDate)
            ' The invariant format gives, for example, "05/Mar/2020". Inside the #...# literal
            ' this cannot be read with day and month swapped. CDate above parses the input using
            ' the current culture.
            Dim dr As String = ds.ToString("dd/MMM/yyyy", System.Globalization.CultureInfo.InvariantCulture)
            Dim de As Date = CDate(toReconDate)
            Dim df As String = de.ToString("dd/MMM/yyyy", System.Globalization.CultureInfo.InvariantCulture)


            'Scan for Total Sales
            sql = "Select pbstrans.uid,pbstrans.duedate,pbstrans.id,pbstrans.trntype,pbstrans.total,pbstrans.internal,pbstrans.received"
            sql += ",pbstrans.reference,pbstrans.enteredfrom,pbstrans.pmtmethod"
            sql += " from (pbs.pbstrans left join pbs.Customer on pbstrans.custcode=customer.custcode)"
            ' Both ends of the date range are inclusive.
            sql += " where pbstrans.DueDate >= #" & dr & "# and pbstrans.DueDate <= #" & df & "#"
            sql += " and (pbstrans.trntype='IE'  or pbstrans.trntype = 'CR' or pbstrans.trntype = 'JN' )"
            sql += " order by pbstrans.uid"
            If serverIP = "" Then
                dtTruthSheet = NetObj.GetPBSData(sql, "pbstrans", dbLocation, "", 0, False, "", "", False, "").Tables(0)
            Else
                Dim sqlDX As String = "f=getpbsdatadx&sql=" & sql & "&lcn=" & dbLocation & "&db=pbs.mdb&maxrec=0&typData=true&serverIP=&pagefield=&ownerlock=false"
                dtTruthSheet = NetObj.GetServerData(serverIP, sqlDX).Tables(0)
            End If

            For i = 0 To dtTruthSheet.Rows.Count - 1
                ' Progress is reported at rows 0, 100, 200 and so on, to keep the number of events
                ' low.
                If i Mod 100 = 0 Then
                    Args.Data = CStr(i)
                    If i = 0 Then
                        Args.DataFunction = "Scanning Transactions..."
                    Else
                        Args.DataFunction = "Scanning Transactions: " & Str(i)
                    End If
                    Args.DataDuration = 0
                    Args.DataSuccess = True
                    Args.FormName = formName
                    RaiseEvent Report_Progress("FentaZa", Args)
                End If

                ' A null DueDate makes CDate throw, which aborts the whole report.
                Dim dueDate As DateTime = CDate(dtTruthSheet.Rows(i).Item("DueDate"))
                If IsDate(dueDate) Then
                    ' This finds or creates the row for this day. A new row's accumulators start
                    ' as DBNull, which Val(x & "") reads as 0.
                    Dim row As DataRow = dtGLPost.Rows.Find(dueDate)
                    If Not IsNothing(row) Then
                    Else
                        row = dtGLPost.NewRow
                        row.Item("pbstransduedate") = dueDate
                        dtGLPost.Rows.Add(row)
                        row = dtGLPost.Rows.Find(dueDate)
                    End If

                    ' Only non-internal invoices count toward tsinvoices.
                    If (dtTruthSheet.Rows(i).Item("trntype") = "IE" And dtTruthSheet.Rows(i).Item("internal") = False) Then
                        row("tsinvoices") = Val(row("tsinvoices") & "") + Val(dtTruthSheet.Rows(i).Item("total") & "")
                    End If

                    ' Non-internal receipts count unless their reference is one of the three cash
                    ' references.
                    If (dtTruthSheet.Rows(i).Item("trntype") = "CR" And dtTruthSheet.Rows(i).Item("internal") = False) AndAlso (Not Trim(dtTruthSheet.Rows(i).Item("Reference") & "") = "Cash Out" And Not Trim(dtTruthSheet.Rows(i).Item("Reference") & "") = "CashChq" And Not Trim(dtTruthSheet.Rows(i).Item("Reference") & "") = "CashEftPos") Then
                        '20200311: When Not Using New Deposit Controls-1 
                        If (Trim(dtTruthSheet.Rows(i).Item("Enteredfrom") & "") = "POS") And (Not (Trim(glInfo.Rows(0).Item("DepositCtrl") & "") = Trim(glInfo.Rows(0).Item("CustCtrl") & ""))) Then '20191225: Changed from CustomerCtrl then DepositCtrl
                        Else
                            ' This line is reached for receipts not entered from POS, or for POS
                            ' receipts when DepositCtrl equals CustCtrl. When the two codes
                            ' differ, POS receipts are left out of tsreceipts.
                            row("tsreceipts") = Val(row("tsreceipts") & "") + Val(dtTruthSheet.Rows(i).Item("received") & "")
                        End If
                    End If

                    ' An IE whose PmtMethod is not 9 and which was not entered from CR is also
                    ' counted as received. For example, an external invoice of 50 with method 1
                    ' gives 50 + (0 - 50) = 0 in tsnett.
                    If Trim(dtTruthSheet.Rows(i).Item("trntype") & "") = "IE" And Val(dtTruthSheet.Rows(i).Item("PmtMethod") & "") <> 9 And Not Trim(dtTruthSheet.Rows(i).Item("Enteredfrom") & "") = "CR" Then
                        row("tsreceipts") = Val(row("tsreceipts") & "") + Val(dtTruthSheet.Rows(i).Item("total") & "")
                    End If
                    ' Unlike the checks above, this one does not trim trntype first.
                    If dtTruthSheet.Rows(i).Item("Trntype") = "JN" Then
                        row("tsjournals") = Val(row("tsjournals") & "") + Val(dtTruthSheet.Rows(i).Item("total") & "")
                    End If
                End If
            Next

            ' The second scan reuses dtTruthSheet for GLtrn rows posted to the customer control
            ' code over the same date range.
            sql = "Select * from GLtrn where GLCode = '" & Trim(glInfo.Rows(0).Item("CustCtrl") & "") & "'" '20191225: Changed from CustomerCtrl then DepositCtrl
            sql += " and DueDate >=#" & dr & "# And DueDate <=#" & df & "#"

            'Scan for Total Sales
            If serverIP = "" Then
                dtTruthSheet = NetObj.GetPBSData(sql, "pbstrans", dbLocation, "", 0, False, "", "", False, "").Tables(0)
            Else
                Dim sqlDX As String = "f=getpbsdatadx&sql=" & sql & "&lcn=" & dbLocation & "&db=pbs.mdb&maxrec=0&typData=true&serverIP=&pagefield=&ownerlock=false"
                dtTruthSheet = NetObj.GetServerData(serverIP, sqlDX).Tables(0)
            End If

            For i = 0 To dtTruthSheet.Rows.Count - 1
                If i Mod 100 = 0 Then
                    Args.Data = CStr(i)
                    If i = 0 Then
                        Args.DataFunction = "Scanning Transactions..."
                    Else
                        Args.DataFunction = "Scanning Transactions " & Str(i)
                    End If
                    Args.DataDuration = 0
                    Args.DataSuccess = True
                    Args.FormName = formName
                    RaiseEvent Report_Progress("FentaZa", Args)
                End If
                Dim dueDate As DateTime = CDate(dtTruthSheet.Rows(i).Item("DueDate"))
                If IsDate(dueDate) Then
                    Dim row As DataRow = dtGLPost.Rows.Find(dueDate)
                    If Not IsNothing(row) Then
                    Else
                        row = dtGLPost.NewRow
                        row.Item("pbstransduedate") = dueDate
                        dtGLPost.Rows.Add(row)
                        row = dtGLPost.Rows.Find(dueDate)
                    End If

                    ' This is an exact match without trimming, so "Daily Sales " with a trailing
                    ' space would not count.
                    If dtTruthSheet.Rows(i).Item("Reference") & "" = "Daily Sales" Or dtTruthSheet.Rows(i).Item("Reference") & "" = "Daily Transfers" Then
                        row("GLInvoices") = Val(row("GLInvoices") & "") + Val(dtTruthSheet.Rows(i).Item("Debit") & "")
                    End If
                    If dtTruthSheet.Rows(i).Item("Reference") & "" = "Daily Jrnls" Then
                        ' Daily journals add debit minus credit.
                        row("GLJournals") = Val(row("GLJournals") & "") + Val(dtTruthSheet.Rows(i).Item("Debit") & "") - Val(dtTruthSheet.Rows(i).Item("Credit") & "")
                    End If
                    If Trim(dtTruthSheet.Rows(i).Item("Trntype") & "") = "CR" Then
                        ' Receipts are credit minus debit, so a credit of 100 adds 100 to
                        ' GLReceipts.
                        row("GLReceipts") = Val(row("GLReceipts") & "") - Val(dtTruthSheet.Rows(i).Item("Debit") & "") + Val(dtTruthSheet.Rows(i).Item("Credit") & "")
                    End If
                    ' This catches GJ journals not already counted as Daily ones. Because text
                    ' compare is on, "daily" in lower case is excluded too.
                    If Trim(dtTruthSheet.Rows(i).Item("Trntype") & "") = "GJ" And Not Left(dtTruthSheet.Rows(i).Item("Reference") & "", 5) = "Daily" Then
                        row("GLJournals") = Val(row("GLJournals") & "") + Val(dtTruthSheet.Rows(i).Item("Debit") & "") - Val(dtTruthSheet.Rows(i).Item("Credit") & "")
                    End If
                End If


            Next

            ' This runs over every row, including rows already in the caller's table that no
            ' transaction touched; those come out as zeros.
            For i = 0 To dtGLPost.Rows.Count - 1
                Dim row As DataRow = dtGLPost.Rows(i)
                ' Example: tsinvoices 500, tsjournals 20 and tsreceipts 300 give tsnett 220. If
                ' glnett is 200, glvariance becomes 20.
                row("tsnett") = Val(row("tsinvoices") & "") + (Val(row("tsjournals") & "") - Val(row("tsreceipts") & ""))
                row("glnett") = Val(row("glinvoices") & "") + (Val(row("gljournals") & "") - Val(row("glreceipts") & ""))

                row("glvariance") = Val(row("tsnett") & "") - Val(row("glnett") & "")
            Next

            ' Setting the key earlier made the column non-nullable. Clearing it and restoring
            ' AllowDBNull gives the returned copy a plain column.
            dtGLPost.PrimaryKey = Nothing
            dtGLPost.Columns(pbstransDueDate).AllowDBNull = True
            Dim dw As New DataView
            dw.Table = dtGLPost
            dw.Sort = "pbstransduedate"
            ' ToTable returns a new sorted table. The caller's original object is not reordered,
            ' but it already holds the added rows and sums.
            dtGLPost = dw.ToTable()

            GLCustomerReconciliation = dtGLPost
        Catch ex As Exception
            ' The table is returned as far as it was filled, with its name set to "!" plus the
            ' message, e.g. "!Info Data not found...". Callers must check for the leading "!".
            dtGLPost.TableName = "!" & ex.Message
            GLCustomerReconciliation = dtGLPost
        End Try
    End Function

End Class
