' Rebuilds each supplier's prior-period ageing figures as of a cut-off date from three queries on
' the Pbstrans and InvPmt tables of pbs.mdb. Each query runs either locally through
' NetObj.GetPBSData or through NetObj.GetServerData when a server address is given. The supplier
' table is keyed on SupplierSuppCode so that every transaction row can be matched to its supplier
' with Rows.Find. Unpaid invoices due by the cut-off fill month buckets, invoices due later add to
' SupplierPriorInvoiced, and later payments are bucketed by apply date. Progress goes out through
' Report_Progress, and failures are reported through the table name instead of an exception.
Option Compare Text
Imports System
Imports System.Net.Mail
Imports Microsoft.VisualBasic
Imports GemBox.Spreadsheet
Imports GemBox.Spreadsheet.Charts
Imports GemBox.Spreadsheet.Drawing
Imports PeachOnlineServer
Imports System.Web.Script.Serialization


Partial Public Class GenerateXLReport

    ''' <summary>
    ''' Updates dtSupplier in place and returns that same table. dxDate must be a date CDate can
    ''' parse, and dtSupplier must already have every Supplier* and formula_* column written below.
    ''' </summary>
    Function RebalanceSuppliers(dxDate As String, dbLocation As String, dtSupplier As DataTable, formName As String, serverIP As String) As DataTable

        ' If the date cannot be parsed, control goes to the Catch, which returns the table with an
        ' error name and no figures changed.
        Dim dxToDate As Date = CDate(dxDate)
        Dim d As Integer = 0
        Dim thisSupplier As String = ""
        Dim thisMonth As Integer
        Try
            Args.Data = ""
            Args.DataFunction = "Generating Prior Balances..."
            Args.DataDuration = 0
            Args.DataSuccess = True
            Args.FormName = formName
            RaiseEvent Report_Progress("FentaZa", Args)

            ' Rows.Find needs a primary key. Duplicate supplier codes make this assignment throw,
            ' which ends in the Catch at the bottom.
            Dim dcKey(1) As DataColumn
            dcKey(0) = dtSupplier.Columns("SupplierSuppCode")
            dtSupplier.PrimaryKey = dcKey
            ' Every prior column is reset first because the loops below only add to these values;
            ' a table reused from an earlier run would otherwise double-count.
            For d = 0 To dtSupplier.Rows.Count - 1
                dtSupplier.Rows(d)("SupplierPriorCurrent") = 0
                dtSupplier.Rows(d)("SupplierPriorThirtyDays") = 0
                dtSupplier.Rows(d)("SupplierPriorSixtyDays") = 0
                dtSupplier.Rows(d)("SupplierPriorNinetyDays") = 0
                dtSupplier.Rows(d)("SupplierPriorPaid") = 0
                dtSupplier.Rows(d)("SupplierPriorTotal") = 0
                dtSupplier.Rows(d)("SupplierPriorInvoiced") = 0
                dtSupplier.Rows(d)("formula_SupplierPriorApplied") = 0
                dtSupplier.Rows(d)("formula_SupplierSinceApplied") = 0
            Next d

            Dim dtPrior As New DataTable
            ' Selects invoices whose ID starts with GI (the * is the Access wildcard) that still
            ' have a non-zero unpaid amount and are due on or before the cut-off. The date is
            ' written as dd/MMM/yyyy inside # delimiters.
            Dim qry1 As String = "Select id,suppcode,billto,duedate,total,paid,unpaid,dontpost,suspended from Pbstrans where (ID like 'GI*' ) "
            qry1 += "and (UnPaid is not null and Unpaid<>0) and DueDate <=#" & Format(dxToDate, "dd/MMM/yyyy") & "#"
            ' An empty serverIP means a local query. Otherwise the same SQL is sent inside the
            ' getpbsdatadx request string.
            If serverIP = "" Then
                dtPrior = NetObj.GetPBSData(qry1, "pbstrans", dbLocation, "", 0, False, "", "", False, "").Tables(0)
            Else
                Dim pDx As String = "f=getpbsdatadx&sql=" & qry1 & "&lcn=" & dbLocation & "&db=pbs.mdb&maxrec=0&typData=true&serverIP=&pagefield=&ownerlock=false"
                dtPrior = NetObj.GetServerData(serverIP, pDx).Tables(0)
            End If
            ' Months are counted as Year*12+Month. For a cut-off in March 2024 this is 24291; a
            ' February 2024 due date gives 24290 (thirty days) and a December 2023 due date gives
            ' 24288 (ninety days).
            Dim ThisMinus1Year As Integer = Year(dxToDate) * 12 + Month(dxToDate)
            For d = 0 To dtPrior.Rows.Count - 1
                ' A progress event is raised on row 0 and then every 100 rows, carrying the row
                ' index in Args.Data.
                If d Mod 100 = 0 Then
                    Args.Data = d
                    If d = 0 Then
                        Args.DataFunction = "Scanning Invoices..."
                    Else
                        Args.DataFunction = "Scanning Invoices: " & Str(d)
                    End If
                    Args.DataDuration = 0
                    Args.DataSuccess = True
                    Args.FormName = formName
                    RaiseEvent Report_Progress("FentaZa", Args)

                End If

                ' Rows flagged DontPost or Suspended are left out of every bucket.
                If dtPrior.Rows(d)("DontPost") = False And dtPrior.Rows(d)("Suspended") = False Then
                    thisMonth = Year(CDate(dtPrior.Rows(d)("DueDate"))) * 12 + Month(CDate(dtPrior.Rows(d)("DueDate")))
                    thisSupplier = dtPrior.Rows(d)("BillTo") & ""
                    ' A bill-to code with no matching supplier row gives Nothing, and that invoice
                    ' is skipped.
                    Dim dr As DataRow = dtSupplier.Rows.Find(thisSupplier)
                    If Not IsNothing(dr) Then
                        ' Appending "" turns a DBNull into an empty string, which Val reads as 0.
                        ' Because every due date here is on or before the cut-off, exactly one of
                        ' the four buckets takes each invoice.
                        If thisMonth = ThisMinus1Year Then dr("SupplierPriorCurrent") = Val(dr("SupplierPriorCurrent") & "") + Val(dtPrior.Rows(d)("UnPaid") & "")
                        If thisMonth = ThisMinus1Year - 1 Then dr("SupplierPriorThirtyDays") = Val(dr("SupplierPriorThirtyDays") & "") + Val(dtPrior.Rows(d)("UnPaid") & "")
                        If thisMonth = ThisMinus1Year - 2 Then dr("SupplierPriorSixtyDays") = Val(dr("SupplierPriorSixtyDays") & "") + Val(dtPrior.Rows(d)("UnPaid") & "")
                        If thisMonth <= ThisMinus1Year - 3 Then dr("SupplierPriorNinetyDays") = Val(dr("SupplierPriorNinetyDays") & "") + Val(dtPrior.Rows(d)("UnPaid") & "")
                        ' The total is rebuilt from the four buckets after each invoice, so its
                        ' final value is their sum.
                        dr("SupplierPriorTotal") = Val(dr("SupplierPriorCurrent") & "") + Val(dr("SupplierPriorThirtyDays") & "") + Val(dr("SupplierPriorSixtyDays") & "") + Val(dr("SupplierPriorNinetyDays") & "")

                    End If

                End If
            Next d

            ' This second query takes GI invoices due after the cut-off that have a Total, whether
            ' or not they are still unpaid.
            qry1 = "Select id,suppcode,billto,duedate,total,paid,unpaid,dontpost,suspended from Pbstrans where ID like 'GI*' and Total is not null "
            qry1 += " and DueDate >#" & Format(dxToDate, "dd/MMM/yyyy") & "#"
            Dim dtPost As New DataTable
            If serverIP = "" Then
                dtPost = NetObj.GetPBSData(qry1, "pbstrans", dbLocation, "", 0, False, "", "", False, "").Tables(0)
            Else
                Dim pDx As String = "f=getpbsdatadx&sql=" & qry1 & "&lcn=" & dbLocation & "&db=pbs.mdb&maxrec=0&typData=true&serverIP=&pagefield=&ownerlock=false"
                dtPost = NetObj.GetServerData(serverIP, pDx).Tables(0)
            End If
            For d = 0 To dtPost.Rows.Count - 1
                If d Mod 100 = 0 Then
                    Args.Data = d
                    If d = 0 Then
                        Args.DataFunction = "Scanning Invoiced Since..."
                    Else
                        Args.DataFunction = "Scanning Invoiced Since: " & Str(d)
                    End If
                    Args.DataDuration = 0
                    Args.DataSuccess = True
                    Args.FormName = formName
                    RaiseEvent Report_Progress("FentaZa", Args)

                End If

                If dtPost.Rows(d)("DontPost") = False And dtPost.Rows(d)("Suspended") = False Then
                    thisMonth = Year(CDate(dtPost.Rows(d)("DueDate"))) * 12 + Month(CDate(dtPost.Rows(d)("DueDate")))
                    thisSupplier = dtPost.Rows(d)("BillTo") & ""
                    Dim dr As DataRow = dtSupplier.Rows.Find(thisSupplier)
                    If Not IsNothing(dr) Then
                        ' The full invoice Total is added here, not the unpaid amount.
                        dr("SupplierPriorInvoiced") = Val(dr("SupplierPriorInvoiced") & "") + Val(dtPost.Rows(d)("Total") & "")
                    End If

                End If
            Next d

            Dim dtPays As New DataTable
            Dim dtApplies As New DataTable
            ' Selects payments whose Reference starts with SP and that were made after the
            ' cut-off, in date order. Rows are filtered on TrnDate but bucketed below on
            ' ApplyDate.
            qry1 = "Select * from InvPmt where Reference Like 'SP*' "
            qry1 += " and TrnDate >#" & Format(dxToDate, "dd/MMM/yyyy") & "#"
            qry1 += " order by TrnDate"

            If serverIP = "" Then
                dtPays = NetObj.GetPBSData(qry1, "invpmt", dbLocation, "", 0, False, "", "", False, "").Tables(0)
            Else
                Dim pDx As String = "f=getpbsdatadx&sql=" & qry1 & "&lcn=" & dbLocation & "&db=pbs.mdb&maxrec=0&typData=true&serverIP=&pagefield=&ownerlock=false"
                dtPays = NetObj.GetServerData(serverIP, pDx).Tables(0)
            End If

            For d = 0 To dtPays.Rows.Count - 1
                If d Mod 100 = 0 Then
                    Args.Data = d
                    If d = 0 Then
                        Args.DataFunction = "Scanning Payments..."
                    Else
                        Args.DataFunction = "Scanning Payments :" & Str(d)
                    End If
                    Args.DataDuration = 0
                    Args.DataSuccess = True
                    Args.FormName = formName
                    RaiseEvent Report_Progress("FentaZa", Args)

                End If

                thisMonth = Year(CDate(dtPays.Rows(d)("ApplyDate"))) * 12 + Month(CDate(dtPays.Rows(d)("ApplyDate")))
                ThisMinus1Year = Year(dxToDate) * 12 + Month(dxToDate)

                thisSupplier = dtPays.Rows(d)("CustSupp") & ""
                Dim dr As DataRow = dtSupplier.Rows.Find(thisSupplier)
                If Not IsNothing(dr) Then
                    ' Payment amounts go into the same month buckets as the invoices, by apply
                    ' month. An apply month later than the cut-off month fits none of the four
                    ' buckets.
                    If thisMonth = ThisMinus1Year Then dr("SupplierPriorCurrent") = Val(dr("SupplierPriorCurrent") & "") + Val(dtPays.Rows(d)("Amount") & "")
                    If thisMonth = ThisMinus1Year - 1 Then dr("SupplierPriorThirtyDays") = Val(dr("SupplierPriorThirtyDays") & "") + Val(dtPays.Rows(d)("Amount") & "")
                    If thisMonth = ThisMinus1Year - 2 Then dr("SupplierPriorSixtyDays") = Val(dr("SupplierPriorSixtyDays") & "") + Val(dtPays.Rows(d)("Amount") & "")
                    If thisMonth <= ThisMinus1Year - 3 Then dr("SupplierPriorNinetyDays") = Val(dr("SupplierPriorNinetyDays") & "") + Val(dtPays.Rows(d)("Amount") & "")
                    ' The cut-off month divides applied amounts into prior and since. An apply
                    ' date in the cut-off month itself counts as prior.
                    If thisMonth <= ThisMinus1Year Then
                        dr("formula_SupplierPriorApplied") = Val(dr("formula_SupplierPriorApplied") & "") + Val(dtPays.Rows(d)("Amount") & "")
                    Else
                        dr("formula_SupplierSinceApplied") = Val(dr("formula_SupplierSinceApplied") & "") + Val(dtPays.Rows(d)("Amount") & "")
                    End If

                    ' Every matched payment is added to SupplierPriorPaid, whatever its apply
                    ' month.
                    dr("SupplierPriorPaid") = Val(dr("SupplierPriorPaid") & "") + Val(dtPays.Rows(d)("Amount") & "")
                    dr("SupplierPriorTotal") = Val(dr("SupplierPriorCurrent") & "") + Val(dr("SupplierPriorThirtyDays") & "") + Val(dr("SupplierPriorSixtyDays") & "") + Val(dr("SupplierPriorNinetyDays") & "")
                Else
                    d = d
                End If

            Next d

            ' The key set at the start is removed before return, and the code column then accepts
            ' DBNull.
            dtSupplier.PrimaryKey = Nothing
            dtSupplier.Columns("suppliersuppcode").AllowDBNull = True

            Return dtSupplier

        Catch ex As Exception
            ' The caller detects a failure by a table name starting with "!" followed by the
            ' exception message. Rows may already hold partly accumulated figures at that point.
            dtSupplier.TableName = "!" & ex.Message
            Return dtSupplier
        End Try
    End Function

End Class
