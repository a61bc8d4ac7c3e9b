' Builds, but does not run, an SQL query that lists parts and their ordered quantities from stock
' transactions joined to products for one supplier. OrdType chooses the transaction ID prefix and
' the quantity column. Every other setting is read from row 1 of orderO through PBS.getO, and each
' one that is present adds another condition. The ConsolidateOrders flag decides two things
' together: whether quantities are summed per part, and whether the query ends with GROUP BY or
' with ORDER BY.
Imports System.Data.Odbc
Imports GemBox.Spreadsheet
Imports System.Data.OleDb


Partial Public Class WelriNia

    ''' <summary>
    ''' Only the OrdType values "CO", "BO" and "JC" set the Select part. Any other value leaves
    ''' OrderSQL empty, so the returned text starts directly with " and ..." conditions.
    ''' </summary>
    Private Function GenerateOrderFilter(orderO() As String, WHArea As String, OrdType As String) As String
        Dim SuppCode As String = ""
        SuppCode = PBS.getO(orderO, 1, "SuppCode")
        Dim OrderSQL As String = ""

        ' "CO" and "JC" read stktrans.ord, while "BO" reads stktrans.bkord. Each Select already
        ' ends in a where clause, so every later condition can simply start with " and".
        If OrdType = "CO" Then
            ' The sum() here only works together with the GROUP BY Stktrans.Part added at the end,
            ' which uses the same flag.
            If PBS.fnTrue(PBS.getO(orderO, 1, "ConsolidateOrders")) Then
                OrderSQL = "Select stktrans.part, sum(stktrans.ord) as unitOrders from pbo.stktrans inner join product on product.part = stktrans.part where stktrans.id like 'CO*' "
            Else
                OrderSQL = "Select stktrans.part, stktrans.ord as unitOrders from pbo.stktrans inner join product on product.part = stktrans.part where stktrans.id like 'CO*' "
            End If
        End If
        If OrdType = "BO" Then
            If PBS.fnTrue(PBS.getO(orderO, 1, "ConsolidateOrders")) Then
                OrderSQL = "Select stktrans.part, sum(stktrans.bkord) as unitOrders from pbo.stktrans inner join product on product.part = stktrans.part where stktrans.id like 'BO*' "
            Else
                OrderSQL = "Select stktrans.part, stktrans.bkord as unitOrders from pbo.stktrans inner join product on product.part = stktrans.part where stktrans.id like 'BO*' "
            End If
        End If
        If OrdType = "JC" Then
            If PBS.fnTrue(PBS.getO(orderO, 1, "ConsolidateOrders")) Then
                OrderSQL = "Select stktrans.part, sum(stktrans.ord) as unitOrders from pbs.stktrans inner join product on product.part = stktrans.part where stktrans.id like 'JC*' "
            Else
                OrderSQL = "Select stktrans.part, stktrans.ord as unitOrders from pbs.stktrans inner join product on product.part = stktrans.part where stktrans.id like 'JC*' "
            End If
        End If

        ' A blank or unparseable date adds no bound. A valid date is reformatted as yyyy-MM-dd
        ' between # marks, and the bound is inclusive.
        If IsDate(PBS.getO(orderO, 1, "FromDate")) Then OrderSQL &= " and  stktrans.duedate >= #" & Format(CDate(PBS.getO(orderO, 1, "FromDate")), "yyyy-MM-dd") & "#"
        If IsDate(PBS.getO(orderO, 1, "ToDate")) Then OrderSQL &= " and stktrans.duedate <= #" & Format(CDate(PBS.getO(orderO, 1, "ToDate")), "yyyy-MM-dd") & "#"

        ' SecondarySupplier switches the match from PrefSupp to PrefSupp2. Single quotes are
        ' doubled so the value stays one literal, for example AB'C becomes AB''C.
        If Not PBS.fnTrue(PBS.getO(orderO, 1, "SecondarySupplier")) Then OrderSQL &= " and Product.PrefSupp='" & Replace(SuppCode, "'", "''") & "'" Else OrderSQL &= " and Product.PrefSupp2='" & Replace(SuppCode, "'", "''") & "'"

        ' Trim(...) > "" holds for any non-blank text, so a value made only of spaces adds no
        ' group condition.
        If Trim(PBS.getO(orderO, 1, "GrpCode")) > "" Then
            If Not PBS.fnTrue(PBS.getO(orderO, 1, "ExcludeGrpCode")) Then OrderSQL &= " and Product.GrpCode = '" & Replace(Trim(PBS.getO(orderO, 1, "GrpCode")), "'", "''") & "'" Else OrderSQL &= " and Product.GrpCode <> '" & Replace(Trim(PBS.getO(orderO, 1, "GrpCode")), "'", "''") & "'"
        End If
        ' The isnull test keeps products that have no group code, because a plain <> comparison
        ' would not match those rows.
        If PBS.fnTrue(PBS.getO(orderO, 1, "ExcludeZZ")) Then OrderSQL &= " and (product.grpcode <>'ZZ' or isnull(grpcode)=true) "
        If Trim(PBS.getO(orderO, 1, "SubGroup")) > "" Then
            If Not PBS.fnTrue(PBS.getO(orderO, 1, "ExcludeSubGroup")) Then OrderSQL &= " and Product.SubGroup = '" & Replace(Trim(PBS.getO(orderO, 1, "SubGroup")), "'", "''") & "'" Else OrderSQL &= " and Product.SubGroup <> '" & Replace(Trim(PBS.getO(orderO, 1, "SubGroup")), "'", "''") & "'"
        End If
        If Trim(PBS.getO(orderO, 1, "Brand")) > "" Then
            OrderSQL &= " and Product.Brand = '" & Replace(Trim(PBS.getO(orderO, 1, "Brand")), "'", "''") & "'"
        End If
        If Trim(PBS.getO(orderO, 1, "Category")) > "" Then
            If Not PBS.fnTrue(PBS.getO(orderO, 1, "ExcludeCategory")) Then OrderSQL &= " and Product.Category = '" & Replace(Trim(PBS.getO(orderO, 1, "Category")), "'", "''") & "'" Else OrderSQL &= " and Product.Category <> '" & Replace(Trim(PBS.getO(orderO, 1, "Category")), "'", "''") & "'"
        End If
        ' A Location on its own is an exact match. When ToLocation is also given, both bounds
        ' apply inclusively.
        If Trim(PBS.getO(orderO, 1, "Location")) > "" Then
            If Trim(PBS.getO(orderO, 1, "ToLocation")) = "" Then
                OrderSQL &= " and Product.Location = '" & Replace(Trim(PBS.getO(orderO, 1, "Location")), "'", "''") & "'"
            Else
                OrderSQL &= " and Product.Location >= '" & Replace(Trim(PBS.getO(orderO, 1, "Location")), "'", "''") & "'"
                OrderSQL &= " and Product. Location <= '" & Replace(Trim(PBS.getO(orderO, 1, "ToLocation")), "'", "''") & "'"
            End If
        End If
        ' A blank WHArea, or "CONSOLIDATED" or "ALL" in any letter case, means no area filter.
        ' Otherwise the untrimmed WHArea is compared with FromArea.
        If Trim(WHArea) > "" And UCase(Trim(WHArea)) <> "CONSOLIDATED" And UCase(Trim(WHArea)) <> "ALL" Then
            OrderSQL &= " and Stktrans.FromArea = '" & Replace(WHArea, "'", "''") & "'"
        End If
        If PBS.fnTrue(PBS.getO(orderO, 1, "ActiveOnly")) Then OrderSQL &= " and  Product.Active = true  "
        If PBS.fnTrue(PBS.getO(orderO, 1, "DailyOrder")) Then OrderSQL &= " and Stktrans.StockOrder = false"
        If PBS.fnTrue(PBS.getO(orderO, 1, "StockOrder")) Then OrderSQL &= " and Stktrans.StockOrder = true "
        If PBS.fnTrue(PBS.getO(orderO, 1, "Air")) Then OrderSQL &= " and Product.Air = true  "
        If PBS.fnTrue(PBS.getO(orderO, 1, "Sea")) Then OrderSQL &= " and Product.Sea = true  "
        ' This condition is always added. It keeps transactions whose status is null or sorts at
        ' or below 'O'.
        OrderSQL &= " and (isnull(stktrans.status) or stktrans.status <='O')"
        ' Without consolidation, each transaction is its own row, ordered by part and then by
        ' transaction ID.
        If PBS.fnTrue(PBS.getO(orderO, 1, "ConsolidateOrders")) Then
            OrderSQL &= " GROUP BY Stktrans.Part"
        Else
            OrderSQL &= " Order BY Stktrans.Part, Stktrans.ID"
        End If


        ' Only the query text is returned, and the caller runs it.
        Return OrderSQL
    End Function

End Class
