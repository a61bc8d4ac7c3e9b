' Builds a day-by-day reconciliation between stock transaction totals and the general-ledger
' postings to the stock control account, over a date range. It checks the Info and GLInfo tables
' first. It then reads stock transactions joined to transaction headers and products, and GL
' transactions for the StockCtrl code. Each read goes through GetPBSData locally, or through
' GetServerData when serverIP is given. Both scans add into rows of the caller's dtGLPost, keyed
' by due date, and a last pass derives the net and variance columns before the table is returned
' sorted by date.
Option Compare Text
Option Strict Off

Imports System.Data.SqlClient
Imports GemBox.Spreadsheet

Partial Public Class GenerateXLReport

    ''' <summary>
    ''' dtGLPost must already hold a column named stktransduedate and the accumulator columns, which
    ''' may carry a "formula_" prefix. Progress is raised every 100 rows of each scan. Any failure
    ''' returns dtGLPost with the error text in its TableName rather than throwing.
    ''' </summary>
    Function GLProductReconciliation(summaryOnly As Boolean, grpbyfld As String, dbLocation As String, dtGLPost As DataTable, formName As String, serverIP As String, fromReconDate As String, toReconDate As String) As DataTable
        Dim ColNo As Integer
        Dim dt As New DataTable
        Dim dx As String
        Dim dtInfo As DataTable
        Dim dtGLInfo As DataTable
        Dim dtStktrans As DataTable
        Dim dtGLtrn As DataTable
        Dim j As Integer
        Dim dv As DataView
        Dim stdate As Date
        Dim sdate As String
        Dim endate As Date
        Dim edate As String
        Dim key() As DataColumn
        Dim qidnam As String
        Dim dueDate As Date
        Dim issuedate As Date
        Dim drGLP As DataRow
        Dim dvin As String
        Dim cmdgltrn As String
        Dim cmdstktrans As String
        Dim dvinGLInfo As String
        Dim drGLPCopy As DataRow
        Dim drGLPost As DataRow

        ' Announces the start of the report before any data is read.
        Args.Data = ""
        Args.DataFunction = "Generating Report..."
        Args.DataDuration = 0
        Args.DataSuccess = True
        Args.FormName = formName
        RaiseEvent Report_Progress("FentaZa", Args)
        Try

            ' Info is only checked for presence here; an empty result throws, and the Catch below
            ' turns that into the returned error table.
            dx = "Select Name, PbsDate from Info"
            If serverIP = "" Then
                dtInfo = NetObj.GetPBSData(dx, "Info", dbLocation, "", 0, False, "", "", False, "").Tables(0)
            Else
                dvin = "f=getpbsdatadx&sql=" & dx & "&lcn=" & dbLocation & "&db=pbs.mdb&maxrec=0&typData=true&serverIP=&pagefield=&ownerlock=false"
                dtInfo = NetObj.GetServerData(serverIP, dvin).Tables(0)
            End If
            If dtInfo.Rows.Count = 0 Then
                Throw New ArgumentException("Info Data not found...")
            End If

            ' The StockCtrl code read here selects which GL account the second scan reconciles
            ' against.
            dx = "Select StockCtrl from GLInfo"
            If serverIP = "" Then
                dtGLInfo = NetObj.GetPBSData(dx, "GLInfo", dbLocation, "", 0, False, "", "", False, "").Tables(0)
            Else
                dvinGLInfo = "f=getpbsdatadx&sql=" & dx & "&lcn=" & dbLocation & "&db=pbs.mdb&maxrec=0&typData=true&serverIP=&pagefield=&ownerlock=false"
                dtGLInfo = NetObj.GetServerData(serverIP, dvinGLInfo).Tables(0)
            End If
            If dtGLInfo.Rows.Count = 0 Then
                Throw New ArgumentException("GLInfo Data not found...")
            End If
            ' Keying dtGLPost on the due-date column is what lets Rows.Find look up a day's row,
            ' and it keeps one row per date.
            ReDim key(1)
            qidnam = "stktransduedate"
            key(0) = dtGLPost.Columns(qidnam)
            dtGLPost.PrimaryKey = key
            ' The key is set before this rename, so stktransduedate itself must already be
            ' unprefixed; a column such as formula_tscogs becomes tscogs, the name the
            ' accumulation code uses.
            For ColNo = 0 To dtGLPost.Columns.Count - 1
                dtGLPost.Columns(ColNo).ColumnName = dtGLPost.Columns(ColNo).ColumnName.Replace("formula_", "")
            Next

            ' With Option Strict Off the input strings convert to Date implicitly, and a bad
            ' string throws into the Catch; writing the month as a name keeps the #...# literals
            ' unambiguous.
            stdate = fromReconDate
            sdate = stdate.ToString("dd/MMM/yyyy")
            endate = toReconDate
            edate = endate.ToString("dd/MMM/yyyy")
            ' The left joins keep stock rows that lack a header or product, leaving Suspended,
            ' COGS and ZeroStock as DBNull, which the IsDBNull checks below allow for.
            cmdstktrans = "Select stktrans.uid,stktrans.id,stktrans.part, stktrans.duedate,stktrans.trntype,stktrans.supp,stktrans.cost,stktrans.price"
            cmdstktrans += ",stktrans.nett,pbstrans.suspended,pbstrans.cogs,pbstrans.subtotal,product.zerostock"
            cmdstktrans += " from (pbs.Stktrans left join pbs.Pbstrans on stktrans.id = pbstrans.id)"
            cmdstktrans += "  left join pbs.Product on stktrans.Part = Product.Part"
            cmdstktrans = cmdstktrans & " where stktrans.DueDate >= #" & sdate & "# and stktrans.DueDate <= #" & edate & "#"
            cmdstktrans += " And stktrans.part > '.' "
            cmdstktrans += " and (stktrans.trntype='IE' or stktrans.trntype = 'TI' or stktrans.trntype = 'GI' or stktrans.trntype = 'ST' )"
            cmdstktrans += " order by stktrans.uid"
            If serverIP = "" Then
                dtStktrans = NetObj.GetPBSData(cmdstktrans, "stktrans", dbLocation, "", 0, False, "", "", False, "").Tables(0)
            Else
                ' For a remote server the SQL goes as one parameter in the same request string
                ' used for the other queries.
                cmdstktrans = "f=getpbsdatadx&sql=" & cmdstktrans & "&lcn=" & dbLocation & "&db=pbs.mdb&maxrec=0&typData=true&serverIP=&pagefield=&ownerlock=false"
                dtStktrans = NetObj.GetServerData(serverIP, cmdstktrans).Tables(0)
            End If

            ' Progress fires at j = 0, 100, 200 and so on, not on every row.
            For j = 0 To dtStktrans.Rows.Count - 1
                If j Mod 100 = 0 Then
                    Args.Data = j
                    If j = 0 Then
                        Args.DataFunction = "Scanning Transactions..."
                    Else
                        Args.DataFunction = "Scanning Transactions: " & Str(j)
                    End If
                    Args.DataDuration = 0
                    Args.DataSuccess = True
                    Args.FormName = formName
                    RaiseEvent Report_Progress("FentaZa", Args)
                End If
                dueDate = dtStktrans.Rows(j).Item("DueDate")

                If IsDate(dueDate) Then

                    ' Finds the day's row, or adds a blank one for that date and fetches it again
                    ' so later additions land in the table.
                    drGLP = dtGLPost.Rows.Find(dueDate)
                    If IsNothing(drGLP) Then

                        drGLP = dtGLPost.NewRow

                        drGLP.Item("StktransDueDate") = dueDate
                        dtGLPost.Rows.Add(drGLP)

                        drGLP = dtGLPost.Rows.Find(dueDate)
                    End If

                    ' COGS is cost times quantity: cost 2.5 and supp 4 add 10 to tscogs, and also
                    ' to tscogsns when the product is zero-stock. Appending "" before Val turns
                    ' DBNull into 0.
                    If dtStktrans.Rows(j)("Trntype") = "IE" Or dtStktrans.Rows(j)("Trntype") = "TI" Or dtStktrans.Rows(j)("Trntype") = "CC" Then
                        drGLP("tscogs") = Val(drGLP("tscogs") & "") + Val(dtStktrans.Rows(j)("cost") & "") * Val(dtStktrans.Rows(j)("supp") & "")
                        If Not IsDBNull(dtStktrans.Rows(j)("ZeroStock")) AndAlso dtStktrans.Rows(j)("ZeroStock") = True Then
                            drGLP("tscogsns") = Val(drGLP("tscogsns") & "") + Val(dtStktrans.Rows(j)("cost") & "") * Val(dtStktrans.Rows(j)("supp") & "")
                        End If
                    End If
                    ' Goods-issue nett goes to tsgi when the header is not suspended, or to both
                    ' glunposted and tsgisuspended when it is; a null Suspended counts in neither,
                    ' while the zero-stock total is kept apart.
                    If dtStktrans.Rows(j)("Trntype") = "GI" Then
                        If Not IsDBNull(dtStktrans.Rows(j)("Suspended")) AndAlso dtStktrans.Rows(j)("Suspended") = False Then
                            drGLP("tsgi") = Val(drGLP("tsgi") & "") + Val(dtStktrans.Rows(j)("Nett") & "")
                        End If
                        If Not IsDBNull(dtStktrans.Rows(j)("ZeroStock")) AndAlso dtStktrans.Rows(j)("ZeroStock") = True Then
                            drGLP("tsgins") = Val(drGLP("tsgins") & "") + Val(dtStktrans.Rows(j)("Nett") & "")
                        End If
                        If Not IsDBNull(dtStktrans.Rows(j)("Suspended")) AndAlso dtStktrans.Rows(j)("Suspended") = True Then
                            drGLP("glunposted") = Val(drGLP("glunposted") & "") + Val(dtStktrans.Rows(j)("Nett") & "")
                            drGLP("tsgisuspended") = Val(drGLP("tsgisuspended") & "") + Val(dtStktrans.Rows(j)("Nett") & "")
                        End If
                    End If
                    ' Stocktake rows add their nett to tsst unconditionally.
                    If dtStktrans.Rows(j)("Trntype") = "ST" Then
                        drGLP("tsst") = Val(drGLP("tsst") & "") + Val(dtStktrans.Rows(j)("Nett") & "")
                    End If
                End If
            Next

            ' Doubling apostrophes keeps a stock control code that contains a quote inside the SQL
            ' string literal.
            cmdgltrn = "Select * from GLtrn where GLCode = '" & Replace(Trim(dtGLInfo.Rows(0)("StockCtrl") & ""), "'", "''") & "'"
            cmdgltrn = cmdgltrn & " and DueDate >=#" & sdate & "# And DueDate <=#" & edate & "#"

            If serverIP = "" Then
                dtGLtrn = NetObj.GetPBSData(cmdgltrn, "stktrans", dbLocation, "", 0, False, "", "", False, "").Tables(0)
            Else
                cmdgltrn = "f=getpbsdatadx&sql=" & cmdgltrn & "&lcn=" & dbLocation & "&db=pbs.mdb&maxrec=0&typData=true&serverIP=&pagefield=&ownerlock=false"
                dtGLtrn = NetObj.GetServerData(serverIP, cmdgltrn).Tables(0)
            End If


            For j = 0 To dtGLtrn.Rows.Count - 1
                If j Mod 100 = 0 Then
                    Args.Data = j
                    If j = 0 Then
                        Args.DataFunction = "Scanning Transactions..."
                    Else
                        Args.DataFunction = "Scanning Transactions " & Str(j)
                    End If

                    Args.DataDuration = 0
                    Args.DataSuccess = True
                    Args.FormName = formName
                    RaiseEvent Report_Progress("FentaZa", Args)
                End If
                ' GL rows share the same per-date rows as the stock scan, so a date seen only in
                ' the GL still gets a row.
                issuedate = dtGLtrn.Rows(j).Item("DueDate")
                If IsDate(issuedate) Then

                    drGLPCopy = dtGLPost.Rows.Find(issuedate)
                    If IsNothing(drGLPCopy) Then

                        drGLPCopy = dtGLPost.NewRow

                        drGLPCopy.Item("StktransDueDate") = issuedate
                        dtGLPost.Rows.Add(drGLPCopy)

                        drGLPCopy = dtGLPost.Rows.Find(issuedate)
                    End If

                    ' With Option Compare Text these reference matches ignore case, after
                    ' trimming; COGS postings are taken from the credit side.
                    If Trim(dtGLtrn.Rows(j)("Reference") & "") = "Daily COGS" Then
                        drGLPCopy("glcogs") = Val(drGLPCopy.Item("glcogs") & "") + Val(dtGLtrn.Rows(j)("Credit") & "")
                    End If

                    If Trim(dtGLtrn.Rows(j)("Reference") & "") = "Daily NSCOGS" Then
                        drGLPCopy("glcogsns") = Val(drGLPCopy.Item("glcogsns") & "") + Val(dtGLtrn.Rows(j)("Credit") & "")
                    End If

                    If Trim(dtGLtrn.Rows(j)("Reference") & "") = "Neg. Qty Variance" Then
                        drGLPCopy("glnegqtyvar") = Val(drGLPCopy.Item("glnegqtyvar") & "") + Val(dtGLtrn.Rows(j)("Debit") & "")
                    End If

                    ' CI debits are split by origin: those entered from BCI go to glbi, all others
                    ' to glgi.
                    If dtGLtrn.Rows(j)("Trntype") & "" = "CI" Then
                        If Trim(dtGLtrn.Rows(j)("EnteredFrom") & "") = "BCI" Then
                            drGLPCopy("glbi") = Val(drGLPCopy.Item("glbi") & "") + Val(dtGLtrn.Rows(j)("Debit") & "")
                        Else
                            drGLPCopy("glgi") = Val(drGLPCopy.Item("glgi") & "") + Val(dtGLtrn.Rows(j)("Debit") & "")
                        End If
                    End If

                    ' InStr matches any reference containing the phrase, and the amount is net
                    ' debit minus credit.
                    If InStr(Trim(dtGLtrn.Rows(j)("Reference") & ""), "Daily Stocktake") > 0 Then
                        drGLPCopy("glst") = Val(drGLPCopy.Item("glst") & "") + Val(dtGLtrn.Rows(j)("Debit") & "") - Val(dtGLtrn.Rows(j)("Credit") & "")
                    End If

                    ' Journals whose reference starts with "Daily" are left out here, so gljnl
                    ' holds only other GJ postings.
                    If Trim(dtGLtrn.Rows(j)("Trntype") & "") = "GJ" And Left(dtGLtrn.Rows(j)("Reference") & "", 5) <> "Daily" Then
                        drGLPCopy("gljnl") = Val(drGLPCopy.Item("gljnl") & "") + Val(dtGLtrn.Rows(j)("Debit") & "") - Val(dtGLtrn.Rows(j)("Credit") & "")
                    End If
                End If

            Next

            ' Example: tscogs 100, tscogsns 20, tsgi 50, tsgisuspended 10, tsst 5 gives tsnett =
            ' -80 + 60 + 5 = -15. With glcogs 80 and glgi 50, glnettposting = -30; with glunposted
            ' 10, glvariance = -15 + 30 - 10 = 5.
            For j = 0 To dtGLPost.Rows.Count - 1
                drGLPost = dtGLPost.Rows(j)
                drGLPost("tsnett") = -(Val(drGLPost("tscogs") & "") - Val(drGLPost("tscogsns") & "")) + (Val(drGLPost("tsgi") & "") + Val(drGLPost("tsgisuspended") & "") - Val(drGLPost("tsgins") & "")) + Val(drGLPost("tsst") & "")
                ' Trading net leaves out journals and glbi; the posting net on the next line adds
                ' both.
                drGLPost("glnetttrading") = -Val(drGLPost("glcogs") & "") + Val(drGLPost("glgi") & "") + Val(drGLPost("glnegqtyvar") & "") + Val(drGLPost("glst") & "")
                drGLPost("glnettposting") = -Val(drGLPost("glcogs") & "") + Val(drGLPost("glgi") & "") + Val(drGLPost("glnegqtyvar") & "") + Val(drGLPost("glst") & "") + Val(drGLPost("gljnl") & "") + Val(drGLPost("glbi") & "")
                drGLPost("glvariance") = Val(drGLPost("tsnett") & "") - Val(drGLPost("glnettposting") & "") - Val(drGLPost("glunposted") & "")
            Next

            ' The key and the non-null rule are cleared before the DataView copies the rows into a
            ' new table sorted by date.
            dtGLPost.PrimaryKey = Nothing
            dtGLPost.Columns(qidnam).AllowDBNull = True
            dv = New DataView
            dv.Table = dtGLPost
            dv.Sort = ("stktransduedate")
            dtGLPost = dv.ToTable

            Return dtGLPost

        Catch ex As Exception
            ' A leading "!" in the table name marks failure; the rows gathered up to the error are
            ' still returned.
            dtGLPost.TableName = "!" & ex.Message
            Return dtGLPost
        End Try

    End Function

End Class
