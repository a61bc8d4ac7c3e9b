' Decides whether a stock item has a special price for a customer by scanning a two-dimensional
' price grid, indexed as (column, row), that the caller passes in. The item's match code comes
' from the item recordset, and which field is used depends on flags in the two settings
' recordsets. A first pass matches grid rows against that code and the item's subgroup. A second
' pass matches rows against the item's part value. A row counts only if its start and end dates do
' not mark it against the reference date from the settings recordset.
Imports Microsoft.Office.Interop

Partial Public Class JalneRio
    ''' <summary>
    ''' custprceset is read as custprceset(column, row) over rows 0 to cRows - 1.
    ''' </summary>
    Private Function isSpecialPrice(Infoset As Access.Dao.Recordset, ps As Access.Dao.Recordset, pbsinfoset As Access.Dao.Recordset _
                                    , businfoset As Access.Dao.Recordset, custprceset As Object, cRows As Integer) As Boolean
        Dim k As Integer, r1 As Integer, r2 As Integer, r3 As Integer, rUseDate As Integer, r4 As Integer
        ' These name column positions in custprceset's first dimension: code 1, subgroup 2, column
        ' 3, numeric column 4, part 5.
        k = 0 : r1 = 1 : r2 = 2 : r3 = 3 : rUseDate = 4 : r4 = 5

        Dim rsCode As Integer = 6, reCode As Integer = 7
        Dim rPart As Integer = 8
        Dim rUseEnddate As Integer = 9, rUseStartdate As Integer = 10

        Dim stockCode, compcode As String, Startdate, enddate, pbsdate As Date, mypbs As Boolean, subgroup As String
        Dim Part As String, newprice As Double, itemprice As Double
        Dim SpecialPriceFound As Boolean = False

        stockCode = ""
        ' The price-level setting takes priority, then price-by-supplier, and otherwise the group
        ' code is used.
        If Infoset.Fields("PriceLvl").Value = True Then
            compcode = Trim(ps.Fields("PriceLvl").Value & "")
        Else
            If pbsinfoset.Fields("PriceBySupplier").Value = True Then
                compcode = Trim(ps.Fields("PrefSupp").Value & "")
            Else
                compcode = Trim(ps.Fields("GrpCode").Value & "")
            End If
        End If
        subgroup = Trim(ps.Fields("SubGroup").Value & "")
        newprice = 0
        mypbs = False : pbsdate = Infoset.Fields("pbsdate").Value
        Part = Trim(ps.Fields("Part").Value & "")
        itemprice = Val(ps.Fields("Price1").Value & "")

        ' When cRows is zero or negative, no rows are read and the function returns False.
        If cRows > 0 Then
            For k1 = 0 To cRows - 1
                If Trim(custprceset(r1, k1) & "") > "" And Trim(custprceset(r1, k1) & "") = Trim(compcode) Then
                    mypbs = False
                    If IsDate(custprceset(rUseStartdate, k1) & "") Then
                        Startdate = custprceset(rUseStartdate, k1)
                        ' DateDiff counts days from pbsdate to Startdate, so a start five days
                        ' before pbsdate gives -5, and the row is marked and skipped.
                        If DateDiff("d", pbsdate, Startdate) < 0 Then mypbs = True
                    End If

                    If IsDate(custprceset(rUseEnddate, k1) & "") Then
                        enddate = custprceset(rUseEnddate, k1)
                        ' An end date later than pbsdate also marks the row, even when a start
                        ' date left it unmarked.
                        If (DateDiff("d", pbsdate, enddate) > 0) Then mypbs = True
                    End If

                    If mypbs = False Then
                        If (Trim(custprceset(r1, k1) & "") > "") And (Trim(custprceset(r3, k1) & "") > "") And Trim(custprceset(r1, k1) & "") = Trim(compcode) Then
                            ' An empty subgroup in the row applies to every subgroup; otherwise it
                            ' must equal the item's trimmed subgroup.
                            If (Trim(custprceset(r2, k1) & "") = "" Or Trim(custprceset(r2, k1) & "") = Trim(subgroup)) Then
                                SpecialPriceFound = True
                            End If
                        End If

                        ' This also qualifies a row whose column 3 is empty, as long as column 4
                        ' is a number above zero.
                        If (Trim(custprceset(r1, k1) & "") > "") And Val(custprceset(rUseDate, k1) & "") > 0 And Trim(custprceset(r1, k1) & "") = compcode Then
                            If (Trim(custprceset(r2, k1) & "") = "" Or Trim(custprceset(r2, k1) & "") = subgroup) Then
                                SpecialPriceFound = True
                            End If
                        End If

                    End If
                End If
            Next
            ' The second pass ignores the code and subgroup and matches rows only on part, with
            ' the same date check.
            For k1 = 0 To cRows - 1
                If Trim(custprceset(r4, k1) & "") > "" And Trim(custprceset(r4, k1) & "") = Part Then
                    mypbs = False
                    If IsDate(custprceset(rUseStartdate, k1) & "") Then
                        Startdate = custprceset(rUseStartdate, k1)
                        If DateDiff("d", pbsdate, Startdate) < 0 Then mypbs = True
                    End If

                    If IsDate(custprceset(rUseEnddate, k1) & "") Then
                        enddate = custprceset(rUseEnddate, k1)
                        If (DateDiff("d", pbsdate, enddate) > 0) Then mypbs = True
                    End If

                    If mypbs = False Then
                        If (Trim(custprceset(r4, k1) & "") > "") And (Trim(custprceset(r4, k1) & "") = Part) Then
                            If Trim(custprceset(r3, k1) & "") > "" Then SpecialPriceFound = True
                            ' Either a non-empty column 3 or a positive number in column 6 is
                            ' enough.
                            If Val(custprceset(rsCode, k1) & "") > 0 Then SpecialPriceFound = True
                        End If
                    End If
                End If
            Next
        End If

        ' The flag is only ever set to True, so one qualifying row in either pass decides the
        ' result.
        Return SpecialPriceFound

    End Function

End Class
