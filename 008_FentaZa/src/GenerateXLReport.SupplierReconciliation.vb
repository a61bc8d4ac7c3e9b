' Builds a monthly supplier reconciliation: it reads the period date from Info, loads GI and SP
' transactions from pbstrans, and adds their amounts into bucket columns of the caller's supplier
' table. Rows are matched by supplier code, or by the group field in summary mode. Data comes from
' the local database when serverIP is empty and from a server request otherwise. Progress goes out
' through Report_Progress at the start and every 100 transactions. A variance is then computed per
' row, and failures are reported in the table name rather than thrown. Option Compare Text makes
' string comparisons such as Trntype = "GI" case-insensitive.
Option Compare Text

Imports PeachOnlineServer.NetObj
Imports GemBox.Spreadsheet
Imports Microsoft.Reporting.WebForms
Imports System.Runtime.Serialization.Formatters.Binary


Partial Public Class GenerateXLReport

    ''' <summary>
    ''' dtSupplier is updated in place and returned. It must already hold the key column and the
    ''' bucket and balance columns written below.
    ''' </summary>
    Function SupplierReconciliation(ByVal summaryOnly As Boolean, ByVal grpbyfld As String, ByVal dbLocation As String, ByVal dtSupplier As DataTable, ByVal formName As String, ByVal serverIP As String) As DataTable
        Dim dtTrans As New DataTable
        Args.Data = ""
        Args.DataFunction = "Generating Report..."
        Args.DataDuration = 0
        Args.DataSuccess = True
        Args.FormName = formName
        RaiseEvent Report_Progress("FentaZa", Args)

        Try

            'Get data from Info

            Dim surDs As DataTable
            Dim selectCmd = "Select Name, PbsDate from Info"

            ' Both branches send the same SQL. The server branch wraps it in a query string naming
            ' pbs.mdb.
            If serverIP = "" Then
                surDs = GetPBSData(selectCmd, "Info", dbLocation, "", 0, False, "", "", False, "").Tables(0)
            Else
                Dim sCmd = "f=getpbsdatadx" + "&sql=" + selectCmd + "&lcn=" + dbLocation + "&db=pbs.mdb&maxrec=0&typData=true&serverIP=&pagefield=&ownerlock=false"
                surDs = GetServerData(serverIP, sCmd).Tables(0)
            End If


            ' Without an Info row there is no PbsDate, so the period window cannot be set.
            If surDs.Rows.Count = 0 Then
                Throw New ArgumentException("Info Data not found...")
            End If
            Dim row As Integer
            Dim fld As String = ""
            Dim keyColumn(1) As DataColumn
            Dim column As String
            ' In summary mode a group field such as "supplier.area" becomes the column
            ' "supplierarea". This is the same alias the transaction query gives the field, so one
            ' name serves both tables.
            If Not summaryOnly Then
                column = "suppliersuppcode"
            Else
                column = grpbyfld.Replace(".", "")
            End If
            Dim j As Integer = dtSupplier.Rows.Count
            For row = 0 To j - 1
                ' A blank key becomes Chr(31), and a key starting with a space becomes a single
                ' space. Transaction keys are normalised the same way below, so blank-keyed
                ' transactions still find a row.
                If xTrim(dtSupplier.Rows(row).Item(column)) = "" Then
                    dtSupplier.Rows(row).Item(column) = Chr(31)
                End If
                If Asc(dtSupplier.Rows(row).Item(column) & "") = 32 Then
                    dtSupplier.Rows(row).Item(column) = Chr(32)
                End If

            Next
            Dim col As Integer
            For col = 0 To dtSupplier.Columns.Count - 1
                ' This strips a "formula_" prefix, so a column named formula_variance is written
                ' to as variance.
                dtSupplier.Columns(col).ColumnName = dtSupplier.Columns(col).ColumnName.Replace("formula_", "")
            Next
            ' Set the column as the primary key column.
            keyColumn(0) = dtSupplier.Columns(column)

            ' Rows.Find in the transaction loop needs this primary key.
            dtSupplier.PrimaryKey = keyColumn

            Dim gst As Double = 0
            ' currentDate is the first day of the PbsDate month. Adding one month and subtracting
            ' one day gives that month's last day in fromDt. Despite its name, fromDt is the
            ' window's end.
            Dim currentDate As DateTime = Format(surDs.Rows(0)("PbsDate"), "01/MMM/yyyy")
            Dim fromDtStr As String = currentDate.ToString("dd/MMM/yyyy")
            Dim fromDt As DateTime = CDate(surDs.Rows(0)("PbsDate"))
            fromDt = DateAdd(DateInterval.Month, 1, currentDate)
            fromDt = DateAdd(DateInterval.Day, -1, fromDt)
            Dim toDtStr As String = fromDt.ToString("dd/MMM/yyyy")
            'Fetching data from pbstrans
            If grpbyfld > "" AndAlso Not System.Text.RegularExpressions.Regex.IsMatch(grpbyfld, "^[A-Za-z0-9_.]+$") Then
                Throw New ArgumentException("Invalid group field...")
            End If
            Dim selCmd As String
            selCmd = "Select pbstrans.uid, pbstrans.date,pbstrans.duedate,pbstrans.suppcode,pbstrans.billto, pbstrans.trntype, pbstrans.area, pbstrans.toarea, pbstrans.orderno, pbstrans.enteredfrom"
            selCmd &= " ,pbstrans.cogs, pbstrans.total,pbstrans.unpaid, pbstrans.received, pbstrans.discount, pbstrans.pmtmethod,pbstrans.suspended"
            ' grpbyfld is concatenated into the SQL text, and the regex above limits it to
            ' letters, digits, underscore and dot. Val(x & "") is used throughout so that DBNull
            ' adds as 0.
            If grpbyfld > "" Then selCmd &= " ," & grpbyfld & " as " & grpbyfld.Replace(".", "")
            selCmd &= " from Pbs.Pbstrans" & " left join supplier on supplier.suppcode = pbstrans.billto"
            ' Only rows dated or due on or after the month start are fetched. Earlier items due
            ' earlier cannot reach any bucket below.
            selCmd &= " where (pbstrans.Date >= #" & fromDtStr & "# or pbstrans.DueDate >= #" & fromDtStr & "#)"
            selCmd &= " and (trntype='GI' or trntype ='SP') "
            selCmd &= " order by pbstrans.date"
            If serverIP = "" Then
                dtTrans = GetPBSData(selCmd, "pbstrans", dbLocation, "", 0, False, "", "", False, "").Tables(0)
            Else
                Dim sCmd = "f=getpbsdatadx" + "&sql=" + selCmd + "&lcn=" + dbLocation + "&db=pbs.mdb&maxrec=0&typData=true&serverIP=&pagefield=&ownerlock=false"
                dtTrans = GetServerData(serverIP, sCmd).Tables(0)
            End If

            For row = 0 To dtTrans.Rows.Count - 1
                ' Progress is raised on rows 0, 100, 200 and so on, with the row index as data.
                If row Mod 100 = 0 Then
                    Args.Data = row
                    If row = 0 Then
                        Args.DataFunction = "Scanning Transactions..."
                    Else
                        Args.DataFunction = "Scanning Transactions: " & Str(row)
                    End If
                    Args.DataDuration = 0
                    Args.DataSuccess = True
                    Args.FormName = formName
                    RaiseEvent Report_Progress("FentaZa", Args)
                End If

                ' Detailed mode keys by billto; summary mode keys by the aliased group column. A
                ' blank value maps to Chr(31), the same marker given to blank supplier keys.
                If Not summaryOnly Then
                    If xTrim(dtTrans.Rows(row).Item("billto")) > "" Then
                        fld = Trim(dtTrans.Rows(row).Item("billto") & "")
                    Else
                        fld = Chr(31)
                    End If
                Else
                    If xTrim(dtTrans.Rows(row).Item(column)) > "" Then
                        fld = dtTrans.Rows(row).Item(column)
                    Else
                        fld = Chr(31)
                    End If
                End If

                ' Control characters below 31 and values starting with a space collapse to " ".
                ' This mirrors the space handling applied to supplier keys.
                If Asc(fld) < 31 Or Asc(fld) = 32 Then
                    fld = " "
                End If
                ' Rows that fail this check fall to the empty Else branch and add nothing.
                If fld > Chr(30) Then
                    Dim dr As DataRow
                    If Not summaryOnly Then
                        dr = dtSupplier.Rows.Find(fld)
                    Else
                        dr = dtSupplier.Rows.Find(fld)
                    End If
                    ' Transactions whose key has no supplier row are ignored.
                    If Not IsNothing(dr) Then
                        ' GI buckets skip suspended rows. invgenmtd counts invoices dated in the
                        ' month, invdatedmtd those due in it, invfwdmtd those dated in it but due
                        ' later, and invpriormtd those dated from month start but due before it.
                        ' Example: 100 dated in the month and due next month adds 100 to
                        ' invgenmtd, to invfwdmtd and, below, to fwddated.
                        If dtTrans.Rows(row).Item("Trntype") = "GI" Then
                            If dtTrans.Rows(row).Item("Suspended") = False Then
                                If dtTrans.Rows(row).Item("Date") >= currentDate And dtTrans.Rows(row).Item("Date") <= fromDt Then
                                    dr.Item("invgenmtd") = Val(dr.Item("invgenmtd") & "") + Val(dtTrans.Rows(row).Item("total") & "")
                                End If

                            End If
                            If dtTrans.Rows(row).Item("DueDate") >= currentDate And dtTrans.Rows(row).Item("DueDate") <= fromDt And dtTrans.Rows(row).Item("Suspended") = False Then
                                dr.Item("invdatedmtd") = Val(dr.Item("invdatedmtd") & "") + Val(dtTrans.Rows(row).Item("total") & "")
                            End If
                            If dtTrans.Rows(row).Item("Date") >= currentDate And dtTrans.Rows(row).Item("Date") <= fromDt And dtTrans.Rows(row).Item("DueDate") > fromDt And dtTrans.Rows(row).Item("Suspended") = False Then
                                dr.Item("invfwdmtd") = Val(dr.Item("invfwdmtd") & "") + Val(dtTrans.Rows(row).Item("total") & "")
                            End If
                            If dtTrans.Rows(row).Item("Date") >= currentDate And dtTrans.Rows(row).Item("DueDate") < currentDate And dtTrans.Rows(row).Item("Suspended") = False Then
                                dr.Item("invpriormtd") = Val(dr.Item("invpriormtd") & "") + Val(dtTrans.Rows(row).Item("total") & "")
                            End If
                        End If
                        ' SP rows add received plus discount, with no suspended check. For
                        ' example, 90 received and 10 discount add 100 to each bucket whose date
                        ' test passes.
                        If dtTrans.Rows(row).Item("Trntype") = "SP" Then
                            If dtTrans.Rows(row).Item("Date") >= currentDate And dtTrans.Rows(row).Item("Date") <= fromDt Then
                                dr.Item("recgenmtd") = Val(dr.Item("recgenmtd") & "") + Val(dtTrans.Rows(row).Item("received") & "") + Val(dtTrans.Rows(row).Item("discount") & "")
                            End If
                            If (dtTrans.Rows(row).Item("DueDate") >= currentDate And dtTrans.Rows(row).Item("DueDate") <= fromDt) Then
                                dr.Item("recdatedmtd") = Val(dr.Item("recdatedmtd") & "") + Val(dtTrans.Rows(row).Item("received") & "") + Val(dtTrans.Rows(row).Item("discount") & "")

                            End If
                            If (dtTrans.Rows(row).Item("Date") >= currentDate And dtTrans.Rows(row).Item("DueDate") < currentDate) Then
                                dr.Item("recpriormtd") = Val(dr.Item("recpriormtd") & "") + Val(dtTrans.Rows(row).Item("received") & "") + Val(dtTrans.Rows(row).Item("discount") & "")

                            End If
                        End If
                        ' priorfwd takes GI dated before the month but due in or after it.
                        ' fwddated takes any GI due after month end, whatever its date or
                        ' suspended flag.
                        If dtTrans.Rows(row).Item("Trntype") = "GI" Then
                            If dtTrans.Rows(row).Item("Date") < currentDate And dtTrans.Rows(row).Item("DueDate") >= currentDate Then
                                dr.Item("priorfwd") = Val(dr.Item("priorfwd") & "") + Val(dtTrans.Rows(row).Item("total") & "")
                            End If
                            If dtTrans.Rows(row).Item("DueDate") > fromDt Then
                                dr.Item("fwddated") = Val(dr.Item("fwddated") & "") + Val(dtTrans.Rows(row).Item("total") & "")

                            End If
                        End If
                    End If
                Else
                    Dim str As String = "dummy"
                End If
            Next
            For row = 0 To dtSupplier.Rows.Count - 1
                Dim dr As DataRow = dtSupplier.Rows(row)
                ' variance = openbal + priorfwd + (invgenmtd − recgenmtd − suppliertotal) −
                ' fwddated. Example: 500 + 0 + (200 − 150 − 550) − 0 = 0, a reconciled supplier.
                dr.Item("variance") = Val(dr.Item("supplieropenbal") & "") + Val(dr.Item("priorfwd") & "") + (Val(dr.Item("invgenmtd") & "") - Val(dr.Item("recgenmtd") & "") - Val(dr.Item("suppliertotal") & "")) - Val(dr.Item("fwddated") & "")

            Next
            ' The key set up for Find is removed before the table is returned.
            dtSupplier.PrimaryKey = Nothing
            dtSupplier.Columns(column).AllowDBNull = True

            Return dtSupplier
        Catch ex As Exception
            ' On any failure the possibly partly updated table is returned with its name set to
            ' "!" plus the message. The error is signalled only through that name.
            dtSupplier.TableName = "!" & ex.Message
            Return dtSupplier

        End Try

    End Function
End Class
