' Casing and balance-rebuilding helpers for a report class. ulCase lowercases text and then
' re-capitalises it one character at a time with the Mid statement. The two Rebalance methods
' first key and zero the caller's table, then fetch rows through NetObj.GetPBSData with a cutoff
' date and add those amounts into the matching rows. On an exception inside their Try they return
' the same table with TableName set to "!" plus the message, and it may be partly updated. Option
' Compare Text makes every = and Like comparison here case-insensitive.
Option Compare Text
Imports System.Math
Imports GemBox.Spreadsheet
Imports System.Web.UI
Imports System.Web.UI.WebControls


Partial Public Class GenerateReport

    Public Function ulCase(ByVal s) As String
        Dim i As Integer
        Dim nw As Boolean
        Dim db As String
        nw = False
        ' s is untyped, so db below is a String copy that the Mid statement can overwrite one
        ' character at a time.
        s = LCase(s)
        For i = 1 To Len(s)
            If i = 1 Then
                db = s
                Mid(db, i, 1) = UCase(Mid(s, i, 1))
                s = db
            Else
                ' nw is set at ": " or "/" and makes every later character uppercase until a space
                ' that does not follow ":" clears it. For example "code: abc def" becomes "Code:
                ' ABC Def", and "a/bc d" becomes "A/BC D".
                If Mid(s, i, 2) = ": " Or Mid(s, i, 1) = "/" Then nw = True
                If Mid(s, i, 1) = " " And Mid(s, i - 1, 1) <> ":" Then nw = False
                If (Mid(s, i - 1, 1) = " " Or Mid(s, i - 1, 1) = "." Or nw) Then
                    db = s
                    Mid(db, i, 1) = UCase(Mid(s, i, 1))
                    s = db
                End If
                If i > 2 Then
                    ' The i > 2 guard keeps the start position at 1 or above. Because comparison
                    ' is text-based, a lowercase "mc" also matches, so "mcdonald" becomes
                    ' "McDonald".
                    If Mid(s, i - 2, 2) = "Mc" Then
                        db = s
                        Mid(db, i, 1) = UCase(Mid(s, i, 1))
                        s = db
                    End If
                End If
            End If
        Next

        ' When the text contains "date from" in any case, every "#" is removed.
        If InStr(LCase(s), "date from", vbTextCompare) > 0 Then
            s = s.replace("#", "")
        End If

        ulCase = s

    End Function

    Function RebalanceProducts(dxDate As String, dbLocation As String, dtProduct As DataTable) As DataTable

        Dim s As New DataTable
        Dim d As Date
        Dim i As Integer
        Dim c As String

        ' The string is converted to a Date before the Try, so an unconvertible dxDate raises to
        ' the caller instead of being reported through TableName.
        d = dxDate

        Try

            c = "Select id, trntype, part, reference,supp,cost,price,nett from stktrans"
            ' Only transactions due strictly after the cutoff are fetched. The date is formatted
            ' as a #dd/MMM/yyyy# literal.
            c = c & " where DueDate >#" & Format(d, "dd/MMM/yyyy") & "#"
            c = c & " order by Part"

            s = NetObj.GetPBSData(c, "stktrans", dbLocation, "", 0, False, "", "", False, "").Tables(0)

            ' The key on Part lets Rows.Find match each transaction. Duplicate or null Part values
            ' make this assignment throw, and the Catch handles that.
            Dim pk(1) As DataColumn
            pk(0) = dtProduct.Columns("Part")
            dtProduct.PrimaryKey = pk

            ' The forward columns are zeroed so that repeated calls do not add onto earlier
            ' totals.
            For i = 0 To dtProduct.Rows.Count - 1
                dtProduct.Rows(i)("fwdieqty") = 0
                dtProduct.Rows(i)("fwdieval") = 0
                dtProduct.Rows(i)("fwdgiqty") = 0
                dtProduct.Rows(i)("fwdgival") = 0
            Next

            Dim dr As DataRow
            For i = 0 To s.Rows.Count - 1
                Dim pt As String
                pt = Trim(s.Rows(i)("part") & "")
                ' Blank parts and parts not found in dtProduct are skipped silently. Val of an
                ' empty concatenation is 0, so null fields add nothing.
                If pt > "" Then
                    dr = dtProduct.Rows.Find(pt)
                    If Not IsNothing(dr) Then
                        ' IE, TI and CC add supp to the quantity and supp times cost to the value.
                        ' For example, supp 3 at cost 2.5 adds 7.5.
                        If s.Rows(i)("Trntype") = "IE" Or s.Rows(i)("Trntype") = "TI" Or s.Rows(i)("Trntype") = "CC" Then
                            dr("fwdieqty") = Val(dr("fwdieqty") & "") + Val(s.Rows(i)("supp") & "")
                            dr("fwdieval") = Val(dr("fwdieval") & "") + Val(s.Rows(i)("supp") & "") * Val(s.Rows(i)("cost") & "")
                        End If
                        If s.Rows(i)("Trntype") = "GI" Then
                            dr("fwdgiqty") = Val(dr("fwdgiqty") & "") + Val(s.Rows(i)("supp") & "")
                            dr("fwdgival") = Val(dr("fwdgival") & "") + Val(s.Rows(i)("supp") & "") * Val(s.Rows(i)("price") & "")
                        End If
                        ' ST adds supp to the GI quantity, but its value comes straight from nett
                        ' rather than from supp times price.
                        If s.Rows(i)("Trntype") = "ST" Then
                            dr("fwdgiqty") = Val(dr("fwdgiqty") & "") + Val(s.Rows(i)("supp") & "")
                            dr("fwdgival") = Val(dr("fwdgival") & "") + Val(s.Rows(i)("nett") & "")
                        End If
                    End If
                End If
            Next

            RebalanceProducts = dtProduct

        Catch ex As Exception

            ' The leading "!" marks a failure. The table is returned in whatever state the loops
            ' left it.
            dtProduct.TableName = "!" & ex.Message
            RebalanceProducts = dtProduct

        End Try

    End Function

    Function RebalanceCustomers(dxDate As String, dbLocation As String, dtCustomer As DataTable) As DataTable

        Dim d As Date
        Dim i As Integer
        Dim c As String

        d = dxDate

        Try

            For i = 0 To dtCustomer.Rows.Count - 1
                dtCustomer.Rows(i)("PriorCurrent") = 0
                dtCustomer.Rows(i)("PriorThirtyDays") = 0
                dtCustomer.Rows(i)("PriorSixtyDays") = 0
                dtCustomer.Rows(i)("PriorNinetyDays") = 0
                dtCustomer.Rows(i)("PriorPaid") = 0
                dtCustomer.Rows(i)("PriorTotal") = 0
            Next
            ' Rows.Find on BillTo and CustSupp below depends on this key on CustCode.
            Dim pk2(1) As DataColumn
            pk2(0) = dtCustomer.Columns("CustCode")
            dtCustomer.PrimaryKey = pk2

            Dim dbUnpaid, dbDue, dbPayments As DataTable
            Dim m As Integer

            dbUnpaid = New DataTable

            ' Fetches IE, TI and JN documents that have a nonzero unpaid amount and are due on or
            ' before the cutoff, so n never exceeds m below.
            c = "Select id,custcode,billto,duedate,total,paid,unpaid,dontpost,suspended from Pbstrans "
            c = c & " where (ID like 'IE*' or ID Like 'TI*' or ID Like 'JN*') and (UnPaid is not null and Unpaid<>0)" & _
                " and DueDate <=#" & Format(d, "dd/MMM/yyyy") & "#"

            dbUnpaid = NetObj.GetPBSData(c, "pbstrans", dbLocation, "", 0, False, "", "", False, "").Tables(0)

            ' Year*12+Month counts months in a single sequence, so December of one year and
            ' January of the next differ by 1.
            m = Year(d) * 12 + Month(d)

            Dim dr As DataRow
            Dim b As String
            For i = 0 To dbUnpaid.Rows.Count - 1
                ' Documents flagged DontPost or Suspended are left out of the ageing.
                If dbUnpaid.Rows(i)("DontPost") = False And dbUnpaid.Rows(i)("Suspended") = False Then
                    Dim n As Integer
                    n = Year(dbUnpaid.Rows(i)("DueDate")) * 12 + Month(dbUnpaid.Rows(i)("DueDate"))
                    b = dbUnpaid.Rows(i)("BillTo") & ""
                    dr = dtCustomer.Rows.Find(b)
                    If Not IsNothing(dr) Then
                        ' Each amount goes into one bucket by how many months its due month is
                        ' before the cutoff month: 0, 1, 2, or 3 or more. For example, m-2 goes to
                        ' PriorSixtyDays.
                        If n = m Then dr("PriorCurrent") = Val(dr("PriorCurrent") & "") + Val(dbUnpaid.Rows(i)("UnPaid") & "")
                        If n = m - 1 Then dr("PriorThirtyDays") = Val(dr("PriorThirtyDays") & "") + Val(dbUnpaid.Rows(i)("UnPaid") & "")
                        If n = m - 2 Then dr("PriorSixtyDays") = Val(dr("PriorSixtyDays") & "") + Val(dbUnpaid.Rows(i)("UnPaid") & "")
                        If n <= m - 3 Then dr("PriorNinetyDays") = Val(dr("PriorNinetyDays") & "") + Val(dbUnpaid.Rows(i)("UnPaid") & "")
                        ' PriorTotal is rebuilt from the four buckets after every row. PriorPaid
                        ' is not part of it.
                        dr("PriorTotal") = Val(dr("PriorCurrent") & "") + Val(dr("PriorThirtyDays") & "") + Val(dr("PriorSixtyDays") & "") + Val(dr("PriorNinetyDays") & "")
                    End If
                End If
            Next


            ' Fetches CR payments entered after the cutoff but applied on or before it. Their
            ' amounts are added back into the bucket for the ApplyDate month.
            c = "Select * from InvPmt where Reference Like 'CR*' "
            c = c & " and (TrnDate >#" & Format(d, "dd/MMM/yyyy") & "#"
            c = c & " and ApplyDate <=#" & Format(d, "dd/MMM/yyyy") & "#)"
            c = c & " order by TrnDate"

            dbPayments = New DataTable
            dbDue = New DataTable

            dbPayments = NetObj.GetPBSData(c, "invpmt", dbLocation, "", 0, False, "", "", False, "").Tables(0)

            For i = 0 To dbPayments.Rows.Count - 1
                Dim n As Integer
                n = Year(dbPayments.Rows(i)("ApplyDate")) * 12 + Month(dbPayments.Rows(i)("ApplyDate"))
                ' This recomputes the same cutoff month value as before.
                m = Year(d) * 12 + Month(d)
                b = dbPayments.Rows(i)("CustSupp") & ""
                dr = dtCustomer.Rows.Find(b)
                If Not IsNothing(dr) Then
                    If n = m Then dr("PriorCurrent") = Val(dr("PriorCurrent") & "") + Val(dbPayments.Rows(i)("Amount") & "")
                    If n = m - 1 Then dr("PriorThirtyDays") = Val(dr("PriorThirtyDays") & "") + Val(dbPayments.Rows(i)("Amount") & "")
                    If n = m - 2 Then dr("PriorSixtyDays") = Val(dr("PriorSixtyDays") & "") + Val(dbPayments.Rows(i)("Amount") & "")
                    If n <= m - 3 Then dr("PriorNinetyDays") = Val(dr("PriorNinetyDays") & "") + Val(dbPayments.Rows(i)("Amount") & "")
                    ' PriorPaid accumulates only these payment amounts, on top of the bucket
                    ' additions above.
                    dr("PriorPaid") = Val(dr("PriorPaid") & "") + Val(dbPayments.Rows(i)("Amount") & "")
                    dr("PriorTotal") = Val(dr("PriorCurrent") & "") + Val(dr("PriorThirtyDays") & "") + Val(dr("PriorSixtyDays") & "") + Val(dr("PriorNinetyDays") & "")
                End If
            Next


            RebalanceCustomers = dtCustomer

        Catch ex As Exception

            dtCustomer.TableName = "!" & ex.Message
            RebalanceCustomers = dtCustomer

        End Try

    End Function

End Class
