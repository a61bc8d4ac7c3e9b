' Builds a per-due-date reconciliation between supplier transactions and general ledger postings
' on the creditors control account. It reads company and GL settings, then pulls supplier invoices
' and payments from pbstrans and GL entries from GLtrn within a date range, either locally or
' through a server request. Their totals are added into rows of the caller's dtGLPost table, keyed
' by due date. Nett and variance columns are then derived and the table is returned sorted by
' date. Option Compare Text makes the string comparisons below, such as the trntype checks,
' case-insensitive.
Option Compare Text
Imports GemBox.Spreadsheet
Partial Public Class GenerateXLReport


#Region "Reports"

    ''' <summary>
    ''' dtGLPost must already have a column named exactly pbstransduedate, because the key is set
    ''' before the formula_ prefixes are stripped. Any failure returns dtGLPost with its TableName
    ''' set to "!" plus the error message, rather than throwing.
    ''' </summary>
    Public Function GLSupplierReconciliation(ByVal summaryOnly As Boolean, ByVal grpbyfld As String, _
                                                           ByVal dbLocation As String, ByVal dtGLPost As DataTable, _
                                                            Optional ByVal formName As String = "", Optional ByVal serverIP As String = "",
                                                            Optional ByVal fromReconDate As String = "", Optional ByVal toReconDate As String = "") As DataTable
        ' dt is reused for both transaction queries; the second query's result replaces the first.
        Dim dt As New DataTable
        Args.Data = ""
        Args.DataFunction = "Generating Report..."
        Args.DataDuration = 0
        Args.DataSuccess = True
        Args.FormName = formName
        RaiseEvent Report_Progress("FentaZa", Args)
        Try
            Dim i, x As Integer
            Dim sSQL As String
            Dim dtInfo, dtGLInfo As DataTable

            sSQL = "Select Name, PbsDate from Info"
            ' An empty serverIP reads the database at dbLocation directly; otherwise the same SQL
            ' is sent as a request string to the server.
            If serverIP = "" Then
                dtInfo = NetObj.GetPBSData(sSQL, "Info", dbLocation, "", 0, False, "", "", False, "").Tables(0)
            Else
                dtInfo = NetObj.GetServerData(serverIP, "f=getpbsdatadx&sql=" & sSQL & "&lcn=" & dbLocation & "&db=pbs.mdb&maxrec=0&typData=true&serverIP=&pagefield=&ownerlock=false").Tables(0)
            End If

            If dtInfo.Rows.Count = 0 Then
                Throw New ArgumentException("Info Data not found...")
            End If
            sSQL = "Select StockCtrl,CredCtrl from GLInfo"
            If serverIP = "" Then
                dtGLInfo = NetObj.GetPBSData(sSQL, "GLInfo", dbLocation, "", 0, False, "", "", False, "").Tables(0)
            Else
                dtGLInfo = NetObj.GetServerData(serverIP, "f=getpbsdatadx&sql=" & sSQL & "&lcn=" & dbLocation & "&db=pbs.mdb&maxrec=0&typData=true&serverIP=&pagefield=&ownerlock=false").Tables(0)
            End If

            ' Only row 0 of GLInfo is used, for its StockCtrl and CredCtrl codes, so at least one
            ' row is required.
            If dtGLInfo.Rows.Count = 0 Then
                Throw New ArgumentException("GLInfo Data not found...")
            End If

            Dim key(1) As DataColumn
            Dim sfldname As String = "pbstransduedate"
            ' Keying on due date lets Rows.Find return the bucket row for a date; existing rows
            ' with duplicate dates make this assignment throw, which lands in the Catch.
            key(0) = dtGLPost.Columns(sfldname)
            dtGLPost.PrimaryKey = key
            ' Strips the formula_ prefix so the total columns can be addressed by plain names such
            ' as tsinvoices below.
            For i = 0 To dtGLPost.Columns.Count - 1
                dtGLPost.Columns(i).ColumnName = dtGLPost.Columns(i).ColumnName.Replace("formula_", "")
            Next
            Dim dtFrom, dtTo As Date
            Dim sReconDateFr, sReconDateTo As String
            ' The string parameters are converted implicitly; an empty or unparseable value throws
            ' and is reported through the Catch.
            dtFrom = fromReconDate
            ' Writing the month as an abbreviated name in the invariant culture keeps the #...#
            ' date literal free of day/month ambiguity.
            sReconDateFr = dtFrom.ToString("dd/MMM/yyyy", System.Globalization.CultureInfo.InvariantCulture)
            dtTo = toReconDate
            sReconDateTo = dtTo.ToString("dd/MMM/yyyy", System.Globalization.CultureInfo.InvariantCulture)
            sSQL = "Select pbstrans.uid,pbstrans.duedate,pbstrans.id,pbstrans.trntype,pbstrans.total,pbstrans.internal,pbstrans.received"
            sSQL &= ",pbstrans.reference,pbstrans.dontpost,pbstrans.enteredfrom,pbstrans.pmtmethod,pbstrans.suspended,pbstrans.glcode"
            sSQL &= " from (pbs.pbstrans left join pbs.supplier on pbstrans.suppcode=supplier.suppcode)"
            ' Both ends of the range are inclusive.
            sSQL &= " where pbstrans.DueDate >= #" & sReconDateFr & "# and pbstrans.DueDate <= #" & sReconDateTo & "#"
            sSQL &= " and (pbstrans.trntype='GI' or pbstrans.trntype = 'SP' )"
            sSQL &= " order by pbstrans.uid"
            If serverIP = "" Then
                dt = NetObj.GetPBSData(sSQL, "pbstrans", dbLocation, "", 0, False, "", "", False, "").Tables(0)
            Else
                dt = NetObj.GetServerData(serverIP, "f=getpbsdatadx&sql=" & sSQL & "&lcn=" & dbLocation & "&db=pbs.mdb&maxrec=0&typData=true&serverIP=&pagefield=&ownerlock=false").Tables(0)
            End If
            For x = 0 To dt.Rows.Count - 1
                ' Progress is raised on rows 0, 100, 200 and so on, not on every row.
                If x Mod 100 = 0 Then
                    Args.Data = x
                    If x = 0 Then
                        Args.DataFunction = "Scanning Transactions..."
                    Else
                        Args.DataFunction = "Scanning Transactions: " & Str(x)
                    End If
                    Args.DataDuration = 0
                    Args.DataSuccess = True
                    Args.FormName = formName
                    RaiseEvent Report_Progress("FentaZa", Args)
                End If

                ' A null DueDate fails this conversion and aborts the whole report through the
                ' Catch.
                Dim dtDt As Date = dt.Rows(x)("DueDate")
                If IsDate(dtDt) Then
                    ' Finds the bucket row for this date or creates one, so every date seen gets
                    ' exactly one row.
                    Dim dr As DataRow = dtGLPost.Rows.Find(dtDt)
                    If IsNothing(dr) Then
                        dr = dtGLPost.NewRow
                        dr("pbstransduedate") = dtDt
                        dtGLPost.Rows.Add(dr)
                        dr = dtGLPost.Rows.Find(dtDt)
                    End If
                    ' A GI row counts only if it is postable and not suspended, and only when its
                    ' GL code differs from the stock control code.
                    If dt.Rows(x)("trntype") = "GI" And dt.Rows(x)("dontpost") = False And dt.Rows(x)("suspended") = False Then
                        If Trim(dt.Rows(x)("GLCode") & "") <> Trim(dtGLInfo.Rows(0)("StockCtrl") & "") Then
                            ' GI rows entered from GI go to tsinvoices; all others go to
                            ' tsbatchinv.
                            If Trim(dt.Rows(x)("EnteredFrom") & "") = "GI" Then
                                dr("tsinvoices") = Val(dr("tsinvoices") & "") + Val(dt.Rows(x)("total") & "")
                            Else
                                dr("tsbatchinv") = Val(dr("tsbatchinv") & "") + Val(dt.Rows(x)("total") & "")
                            End If

                        End If

                    End If
                    ' Supplier payments are summed from the received column, not total.
                    If dt.Rows(x)("Trntype") = "SP" Then
                        dr("tspayments") = Val(dr("tspayments") & "") + Val(dt.Rows(x)("received") & "")
                    End If


                End If



            Next

            ' The creditors control code is quoted with embedded apostrophes doubled so it stays a
            ' valid SQL literal.
            sSQL = "Select * from GLtrn where GLCode = '" & Trim(dtGLInfo.Rows(0)("CredCtrl") & "").Replace("'", "''") & "'"
            sSQL &= " and DueDate >=#" & sReconDateFr & "# And DueDate <=#" & sReconDateTo & "#"
            If serverIP = "" Then
                dt = NetObj.GetPBSData(sSQL, "pbstrans", dbLocation, "", 0, False, "", "", False, "").Tables(0)
            Else
                dt = NetObj.GetServerData(serverIP, "f=getpbsdatadx&sql=" & sSQL & "&lcn=" & dbLocation & "&db=pbs.mdb&maxrec=0&typData=true&serverIP=&pagefield=&ownerlock=false").Tables(0)
            End If
            For x = 0 To dt.Rows.Count - 1
                If x Mod 100 = 0 Then
                    Args.Data = x
                    If x = 0 Then
                        Args.DataFunction = "Scanning Transactions..."
                    Else
                        Args.DataFunction = "Scanning Transactions " & Str(x)
                    End If
                    Args.DataDuration = 0
                    Args.DataSuccess = True
                    Args.FormName = formName
                    RaiseEvent Report_Progress("FentaZa", Args)
                End If

                Dim dtDt As Date = dt.Rows(x)("DueDate")
                If IsDate(dtDt) Then
                    Dim dr As DataRow = dtGLPost.Rows.Find(dtDt)
                    If IsNothing(dr) Then
                        dr = dtGLPost.NewRow
                        dr("pbstransduedate") = dtDt
                        dtGLPost.Rows.Add(dr)
                        dr = dtGLPost.Rows.Find(dtDt)
                    End If

                    ' CI adds the credit side and CP adds the debit side; a GJ journal adds credit
                    ' minus debit unless its reference begins with Daily.
                    If Trim(dt.Rows(x)("Trntype") & "") = "CI" Then
                        dr("glinvoices") = Val(dr("glinvoices") & "") + Val(dt.Rows(x)("Credit") & "")
                    End If
                    If Trim(dt.Rows(x)("Trntype") & "") = "CP" Then
                        dr("glpayments") = Val(dr("glpayments") & "") + Val(dt.Rows(x)("Debit") & "")
                    End If
                    If Trim(dt.Rows(x)("Trntype") & "") = "GJ" And Left(dt.Rows(x)("Reference") & "", 5) <> "Daily" Then
                        dr("gljournals") = Val(dr("gljournals") & "") - Val(dt.Rows(x)("Debit") & "") + Val(dt.Rows(x)("Credit") & "")
                    End If

                End If

            Next
            Dim drx As DataRow
            For i = 0 To dtGLPost.Rows.Count - 1
                drx = dtGLPost.Rows(i)
                ' Val on a blank cell gives 0, so missing totals count as zero. For example,
                ' tsinvoices 500, tsbatchinv 200 and tspayments 300 give tsnett 400; glinvoices
                ' 700, glpayments 300 and gljournals 0 give glnett 400; glvariance is 400 - 400 =
                ' 0.
                drx("tsnett") = Val(drx("tsinvoices") & "") + (Val(drx("tsbatchinv") & "") - Val(drx("tspayments") & ""))
                drx("glnett") = Val(drx("glinvoices") & "") - (Val(drx("glpayments") & "") + Val(drx("gljournals") & ""))
                drx("glvariance") = Val(drx("tsnett") & "") - Val(drx("glnett") & "")
            Next
            ' The key and the non-null rule are removed before the table is rebuilt from a view
            ' sorted ascending by due date.
            dtGLPost.PrimaryKey = Nothing
            dtGLPost.Columns(sfldname).AllowDBNull = True
            Dim dvx As New DataView
            dvx.Table = dtGLPost
            dvx.Sort = "pbstransduedate"
            dtGLPost = dvx.ToTable

            Return dtGLPost
        Catch ex As Exception
            ' Rows already updated are kept; the "!" prefix in TableName is the only error signal
            ' the caller receives.
            dtGLPost.TableName = "!" & ex.Message
            Return dtGLPost
        End Try
    End Function


#End Region

End Class
