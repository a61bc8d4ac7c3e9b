' Builds the text of an Access-style SQL query that lists stock transaction parts and their order
' quantities for one supplier, used to drive supplier ordering. The order type picks the
' transaction ID prefix, the quantity column and the schema. Each criterion is read by name from
' orderO through PBS.getO at index 1 and appended as an extra "and" clause. The ConsolidateOrders
' flag decides whether quantities are summed per part or listed per transaction. The caller runs
' the returned string.
Imports System.Data.OleDb
Imports System.Net.Mail
Imports GemBox
Partial Public Class JalneRio

    ''' <summary>
    ''' WHArea limits rows to one source area unless it is blank, "CONSOLIDATED" or "ALL".
    ''' activated999 only matters for JC, where it switches the table from pbs to pbo.
    ''' </summary>
    Private Function GenerateOrderFilter(orderO() As String, WHArea As String, OrdType As String, Optional activated999 As Boolean = False) As String
        '' <summary>
        '' generates order filter for 
        '' customer Orders
        '' Job Cards
        '' Back Orders
        '' </summary>
        Dim strO As String = "", filter As String = ""
        ' The supplier code is read once here and used later by the supplier clause.
        strO = PBS.getO(orderO, 1, "SuppCode")

        filter = ""
        ' The ConsolidateOrders test is repeated in each type branch and again at the end. The
        ' sum() select here only works together with the GROUP BY added at the end.
        If OrdType = "CO" Then
            If PBS.fnTrue(PBS.getO(orderO, 1, "ConsolidateOrders")) Then
                filter = "Select stktrans.part, sum(stktrans.ord) as unitOrders from pbo.stktrans inner join product on product.part = stktrans.part where stktrans.id like 'CO*' "
            Else
                filter = "Select stktrans.part, stktrans.ord as unitOrders from pbo.stktrans inner join product on product.part = stktrans.part where stktrans.id like 'CO*' "
            End If
        End If
        ' Back orders read the bkord column rather than ord, but it is still aliased as unitOrders
        ' so callers see the same column name.
        If OrdType = "BO" Then
            If PBS.fnTrue(PBS.getO(orderO, 1, "ConsolidateOrders")) Then
                filter = "Select stktrans.part, sum(stktrans.bkord) as unitOrders from pbo.stktrans inner join product on product.part = stktrans.part where stktrans.id like 'BO*' "
            Else
                filter = "Select stktrans.part, stktrans.bkord as unitOrders from pbo.stktrans inner join product on product.part = stktrans.part where stktrans.id like 'BO*' "
            End If

        End If
        If OrdType = "JC" Then
            ' Job cards are read from pbs.stktrans by default; when activated999 is True they come
            ' from pbo.stktrans, like CO and BO.
            If Not activated999 Then
                If PBS.fnTrue(PBS.getO(orderO, 1, "ConsolidateOrders")) Then
                    filter = "Select stktrans.part, sum(stktrans.ord) as unitOrders from pbs.stktrans inner join product on product.part = stktrans.part where stktrans.id like 'JC*' "
                Else
                    filter = "Select stktrans.part, stktrans.ord as unitOrders from pbs.stktrans inner join product on product.part = stktrans.part where stktrans.id like 'JC*' "
                End If
            Else
                If PBS.fnTrue(PBS.getO(orderO, 1, "ConsolidateOrders")) Then
                    filter = "Select stktrans.part, sum(stktrans.ord) as unitOrders from pbo.stktrans inner join product on product.part = stktrans.part where stktrans.id like 'JC*' "
                Else
                    filter = "Select stktrans.part, stktrans.ord as unitOrders from pbo.stktrans inner join product on product.part = stktrans.part where stktrans.id like 'JC*' "
                End If
            End If


        End If

        ' IsDate guards CDate, so a blank or invalid date adds no bound instead of throwing. The
        ' yyyy-MM-dd format inside # delimiters keeps the literal independent of regional
        ' settings.
        If IsDate(PBS.getO(orderO, 1, "FromDate")) Then
            filter = filter & " and  stktrans.duedate >= #" & Format(CDate(PBS.getO(orderO, 1, "FromDate")), "yyyy-MM-dd") & "#"
        End If
        If IsDate(PBS.getO(orderO, 1, "ToDate")) Then
            filter = filter & " and stktrans.duedate <= #" & Format(CDate(PBS.getO(orderO, 1, "ToDate")), "yyyy-MM-dd") & "#"
        End If
        ' With SecondarySupplier set, the supplier code is matched against PrefSupp2 instead of
        ' PrefSupp. Quotes are doubled, so O'Brien becomes O''Brien and the literal stays closed.
        If Not PBS.fnTrue(PBS.getO(orderO, 1, "SecondarySupplier")) Then
            filter = filter & " and Product.PrefSupp='" & Replace(strO, "'", "''") & "'"
        Else
            filter = filter & " and Product.PrefSupp2='" & Replace(strO, "'", "''") & "'"
        End If
       
        ' Trim(...) > "" means the value is not blank. The matching Exclude flag turns the
        ' equality test into <>.
        If Trim(PBS.getO(orderO, 1, "GrpCode")) > "" Then
            If Not PBS.fnTrue(PBS.getO(orderO, 1, "ExcludeGrpCode")) Then
                filter = filter & " and Product.GrpCode = '" & Replace(Trim(PBS.getO(orderO, 1, "GrpCode")), "'", "''") & "'"
            Else
                filter = filter & " and Product.GrpCode <> '" & Replace(Trim(PBS.getO(orderO, 1, "GrpCode")), "'", "''") & "'"
            End If

        End If

        ' A plain <> 'ZZ' test would drop products whose group is null, so null groups are added
        ' back explicitly.
        If PBS.fnTrue(PBS.getO(orderO, 1, "ExcludeZZ")) Then
            filter = filter & " and (product.grpcode <>'ZZ' or isnull(product.grpcode)=true) "
        End If

        If Trim(PBS.getO(orderO, 1, "SubGroup")) > "" Then
            If Not PBS.fnTrue(PBS.getO(orderO, 1, "ExcludeSubGroup")) Then
                filter = filter & " and Product.SubGroup = '" & Replace(Trim(PBS.getO(orderO, 1, "SubGroup")), "'", "''") & "'"
            Else
                filter = filter & " and Product.SubGroup <> '" & Replace(Trim(PBS.getO(orderO, 1, "SubGroup")), "'", "''") & "'"
            End If

        End If
        If Trim(PBS.getO(orderO, 1, "Brand")) > "" Then
            filter = filter & " and Product.Brand = '" & Replace(Trim(PBS.getO(orderO, 1, "Brand")), "'", "''") & "'"
        End If
        If Trim(PBS.getO(orderO, 1, "Category")) > "" Then
            If Not PBS.fnTrue(PBS.getO(orderO, 1, "ExcludeCategory")) Then
                filter = filter & " and Product.Category = '" & Replace(Trim(PBS.getO(orderO, 1, "Category")), "'", "''") & "'"
            Else
                filter = filter & " and Product.Category <> '" & Replace(Trim(PBS.getO(orderO, 1, "Category")), "'", "''") & "'"
            End If

        End If
        ' With no ToLocation, the location must match exactly. Otherwise it is an inclusive string
        ' range, so Location "A01" to "A09" keeps "A05" but not "A1", because "A1" sorts after
        ' "A09".
        If Trim(PBS.getO(orderO, 1, "Location")) > "" Then
            If Trim(PBS.getO(orderO, 1, "ToLocation")) = "" Then
                filter = filter & " and Product.Location = '" & Replace(Trim(PBS.getO(orderO, 1, "Location")), "'", "''") & "'"
            Else
                filter = filter & " and Product.Location >= '" & Replace(Trim(PBS.getO(orderO, 1, "Location")), "'", "''") & "'"
                filter = filter & " and Product. Location <= '" & Replace(Trim(PBS.getO(orderO, 1, "ToLocation")), "'", "''") & "'"
            End If
        End If

        ' Only the check trims and upper-cases WHArea; the raw value goes into the literal.
        If Trim(WHArea) > "" And Not UCase(Trim(WHArea)) = "CONSOLIDATED" And Not UCase(Trim(WHArea)) = "ALL" Then filter = filter & " and Stktrans.FromArea = '" & Replace(WHArea, "'", "''") & "'"

        If PBS.fnTrue(PBS.getO(orderO, 1, "ActiveOnly")) Then
            filter = filter & " and  Product.Active = true  "
        End If
        ' DailyOrder and StockOrder each add their own StockOrder condition.
        If PBS.fnTrue(PBS.getO(orderO, 1, "DailyOrder")) Then
            filter = filter & " and Stktrans.StockOrder = false"
        End If
        If PBS.fnTrue(PBS.getO(orderO, 1, "StockOrder")) Then
            filter = filter & " and Stktrans.StockOrder = true "
        End If
        If PBS.fnTrue(PBS.getO(orderO, 1, "Air")) Then
            filter = filter & " and Product.Air = true  "
        End If
        If PBS.fnTrue(PBS.getO(orderO, 1, "Sea")) Then
            filter = filter & " and Product.Sea = true  "
        End If
        ' Status is compared as text, so null and values sorting at or before 'O' pass. For
        ' example, 'C' passes and 'P' does not.
        filter = filter & " and (isnull(stktrans.status) or stktrans.status <='O')"

        ' The grouped query selects only part and a sum, so it is grouped by part and has no ORDER
        ' BY. The ungrouped query is sorted by part and then by ID, which keeps each part's
        ' transactions together.
        If PBS.fnTrue(PBS.getO(orderO, 1, "ConsolidateOrders")) Then
            filter = filter & " GROUP BY Stktrans.Part"
        Else
            filter = filter & " Order BY Stktrans.Part, Stktrans.ID"
        End If
        GenerateOrderFilter = filter
    End Function
End Class
