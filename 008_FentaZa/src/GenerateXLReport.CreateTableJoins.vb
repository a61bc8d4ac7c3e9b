' Option Compare Text makes every = and Select Case string test in this file case-insensitive. The
' code builds the FROM clause of a report query as text, from a base table name and a list of
' related table names the report uses. Each base table has its own loop over the list. Every join
' it appends ends in ")" and adds one "(" to a prefix held in ln, and the prefix and the base
' table name are put in front of the joins at the end. InStr guards on the text built so far stop
' most joins from being added twice, so the order of the list can decide which ON clause is used.
' A shared cleanup then collapses spaces and swaps the first two tables when a customer or
' supplier base leads straight into a transaction table, but the fixed clauses for a few base
' tables return before it.
Option Compare Text

Imports System.Data.SqlClient
Imports PeachOnlineServer

Imports GemBox.Spreadsheet

Partial Public Class GenerateXLReport


#Region "Finished Methods"

    ''' <summary>
    ''' tbl picks the base table and ar lists the related tables to join. ar is changed in place,
    ''' because pbo entries remove their plain counterparts from the caller's list. ar.Contains
    ''' tests are exact and case-sensitive, while each Select Case compares the lowered entry
    ''' case-insensitively. The result is a string beginning with a space.
    ''' </summary>
    Function CreateTableJoins(ByVal tbl As String, ByVal ar As List(Of String)) As String
        ' The value is lowered here, but the branch tests are case-insensitive under Option
        ' Compare Text anyway, so the "Product" test below still matches "product".
        tbl = LCase(tbl)
        Dim joins As String = ""
        Dim ln As String = ""
        Dim i As Integer

        ' Both flags are set and read only in the pbstrans branch.
        Dim allowedParent As Boolean = False
        Dim allowedDebit As Boolean = False

        ' When the pbo stock transaction entry is present, every plain stktrans entry is dropped,
        ' so no loop below can join both the plain and the pbo table. List.Remove drops one match
        ' per call, so it runs in a loop until none is left.
        If ar.Contains("pbo-stktrans") Then
            Do While ar.Contains("stktrans")
                ar.Remove("stktrans")
            Loop
        End If

        ' The same rule applies to header transactions: a pbo-pbstrans entry removes every plain
        ' pbstrans entry.
        If ar.Contains("pbo-pbstrans") Then
            Do While ar.Contains("pbstrans")
                ar.Remove("pbstrans")
            Loop
        End If

        ' A vservice or vscodes entry wins over any tbl value. These fixed clauses return before
        ' the cleanup at the end, so they are neither trimmed nor lowercased, and they carry their
        ' own leading space.
        If ar.Contains("vservice") Or ar.Contains("vscodes") Then
            Return (" from (vscodes inner join vservice on vscodes.code = vservice.code)")
        ElseIf tbl = "lost sales" Then
            Return (" from (lostsales left join customer on lostsales.custcode = customer.custcode)")
        ElseIf tbl = "coinv" Then
            Return (" from (coinv left join customer on coinv.custcode = customer.custcode)")
        ElseIf tbl = "soinv" Then
            Return (" from (soinv left join supplier on soinv.suppcode = supplier.suppcode)")
        ElseIf tbl = "mechperf" Then
            Return (" from (mechperf inner join mechanic on mechperf.code = mechanic.code)")
        ElseIf tbl = "Product" Then

            ' Product always gets the group, subgroup and supplier lookups. That is why ln starts
            ' with three "(" and why the case branches for those three names below are empty.
            joins = " left join [group] on product.grpcode = [group].code) "
            joins = joins & "left join subgroup on product.subgroup = subgroup.code) "
            joins = joins & "left join supplier on product.prefsupp = supplier.suppcode) "
            ln = "((("
            ' Each recognised entry appends one join ending in ")" and adds one "(" to ln, so the
            ' opening and closing parentheses stay equal in number. Names that no case matches are
            ' ignored.
            For i = 0 To ar.Count - 1
                Select Case LCase(ar(i))
                    Case "[group]"
                    Case "subgroup"
                    Case "supplier"
                    Case "stktrans"
                        ' The guard stops a second stktrans join when a pbstrans entry has already
                        ' added it, or when stktrans is listed twice.
                        If InStr(joins, "inner join stktrans on product.part = stktrans.part", CompareMethod.Text) = 0 Then
                            joins = joins & " inner join stktrans on product.part = stktrans.part)"
                            ln = ln & "("
                        End If
                    ' pbstrans is reached through stktrans on id, so the stktrans join is ensured
                    ' first. The pbstrans join itself has no guard, so a repeated entry appends it
                    ' again.
                    Case "pbstrans"
                        If InStr(joins, "inner join stktrans on product.part = stktrans.part", CompareMethod.Text) = 0 Then
                            joins = joins & " inner join stktrans on product.part = stktrans.part)"
                            ln = ln & "("
                        End If
                        joins = joins & " inner join pbstrans on stktrans.id = pbstrans.id)"
                        ln = ln & "("
                    ' The pbo variants mirror the plain ones. The table after "join" is
                    ' pbo-qualified, while the ON clause keeps the unqualified names.
                    Case "pbo-stktrans"
                        If InStr(joins, "inner join pbo.stktrans on product.part = stktrans.part", CompareMethod.Text) = 0 Then
                            joins = joins & " inner join pbo.stktrans on product.part = stktrans.part)"
                            ln = ln & "("
                        End If
                    Case "pbo-pbstrans"
                        If InStr(joins, "inner join pbo.stktrans on product.part = stktrans.part", CompareMethod.Text) = 0 Then
                            joins = joins & " inner join pbo.stktrans on product.part = stktrans.part)"
                            ln = ln & "("
                        End If
                        joins = joins & " inner join pbo.pbstrans on stktrans.id = pbstrans.id)"
                        ln = ln & "("
                    Case "customer"
                        ' With no header transaction entry listed, customer links to
                        ' stktrans.reference. Otherwise it links to pbstrans.custcode, which the
                        ' pbstrans cases above join.
                        If (Not ar.Contains("pbstrans")) And (Not ar.Contains("pbo-pbstrans")) Then
                            If InStr(joins, "left join customer on stktrans.reference = customer.custcode)", CompareMethod.Text) = 0 Then
                                joins = joins & " left join customer on stktrans.reference = customer.custcode) "
                                ln = ln & "("
                            End If
                        ElseIf InStr(joins, "left join customer on pbstrans.custcode = customer.custcode)", CompareMethod.Text) = 0 Then
                            joins = joins & " left join customer on pbstrans.custcode = customer.custcode) "
                            ln = ln & "("
                        End If
                    Case "dnggoods"
                        ' This and the following single joins have no guard, so a name listed
                        ' twice adds the join twice, each time with its own "(".
                        joins = joins & " left join dnggoods on product.dgcode = dnggoods.uncode)"
                        ln = ln & "("
                    Case "markup"
                        joins = joins & " left join markup on product.markup = markup.code)"
                        ln = ln & "("
                    Case "pricelvl"
                        joins = joins & " left join pricelvl on product.pricelvl = pricelvl.code)"
                        ln = ln & "("
                    Case "prodalt"
                        joins = joins & " left join prodalt on product.part = prodalt.suppprod)"
                        ln = ln & "("
                    Case "kit"
                        ' matchKitParent picks the kit column that the product part is matched
                        ' against: kitcode when False, kitpart when True. The kit and kitproduct
                        ' cases use the same guard text, so listing both adds the kit join only
                        ' once.
                        If matchKitParent = False Then
                            If InStr(joins, "left join kit on product.part = kit.kitcode)", CompareMethod.Text) = 0 Then
                                joins = joins & " left join kit on product.part = kit.kitcode)"
                                ln = ln & "("
                            End If
                        ElseIf matchKitParent = True Then
                            If InStr(joins, "left join kit on product.part = kit.kitpart)", CompareMethod.Text) = 0 Then
                                joins = joins & " left join kit on product.part = kit.kitpart)"
                                ln = ln & "("
                            End If
                        End If
                    Case "kitproduct"
                        If matchKitParent = False Then
                            If InStr(joins, "left join kit on product.part = kit.kitcode)", CompareMethod.Text) = 0 Then
                                joins = joins & " left join kit on product.part = kit.kitcode)"
                                ln = ln & "("
                            End If
                        ElseIf matchKitParent = True Then
                            If InStr(joins, "left join kit on product.part = kit.kitpart)", CompareMethod.Text) = 0 Then
                                joins = joins & " left join kit on product.part = kit.kitpart)"
                                ln = ln & "("
                            End If
                        End If
                        ' kitproduct is a second copy of product, matched on kit.kitpart, which is
                        ' why the kit join is ensured just before it.
                        joins = joins & " left join product as kitproduct on kitproduct.part = kit.kitpart)"
                        ln = ln & "("
                    ' Select Case runs only the first matching case, and "pricelvl" is also
                    ' matched above.
                    Case "pricelvl"
                        joins = joins & " left join pricelvl on product.pricelvl = pricelvl.code)"
                        ln = ln & "("
                    Case "prodcsgn"
                        joins = joins & " left join prodcsgn on product.part = prodcsgn.part)"
                        ln = ln & "("
                    Case "prodlcn"
                        joins = joins & " left join prodlcn on product.part = prodlcn.part)"
                        ln = ln & "("
                    Case "prodstat"
                        joins = joins & " left join prodstat on product.part = prodstat.part)"
                        ln = ln & "("
                    Case "csgnstat"
                        ' The ON clause refers to prodcsgn, which only the prodcsgn case joins.
                        joins = joins & " left join csgnstat on prodcsgn.part = csgnstat.part)"
                        ln = ln & "("
                    Case "prodgrph"
                        joins = joins & " left join prodgrph on product.part = prodgrph.part)"
                        ln = ln & "("
                    Case "custprce"
                        joins = joins & " left join custprce on product.part = custprce.part)"
                        ln = ln & "("
                    Case "prodpack"
                        joins = joins & " left join prodpack on product.part = prodpack.part)"
                        ln = ln & "("
                    Case "brand"
                        joins = joins & " left join brand on product.brand = brand.code)"
                        ln = ln & "("
                End Select

            Next
            ' For example, with ar = {"brand"}, ln becomes "((((" and the result is "
            ' from((((Product  left join [group] ...) left join subgroup ...) left join supplier
            ' ...)  left join brand on product.brand = brand.code)", with four of each
            ' parenthesis. No space is placed between "from" and the first "(" here.
            joins = " from" & ln & "Product " & joins
        ElseIf tbl = "customer" Then
            ' ln starts with a space, so this base reads "from (" once assembled. The table swaps
            ' at the end look for exactly that text.
            ln = " "
            joins = ""
            For i = 0 To ar.Count - 1
                Select Case LCase(ar(i))
                    Case "areas"
                        joins = joins & " left join areas on customer.area = areas.code)"
                        ln = ln & "("
                    Case "salesman"
                        joins = joins & " left join salesman on customer.salesman = salesman.code)"
                        ln = ln & "("
                    Case "courier"
                        joins = joins & " left join courier on customer.courier = courier.courier)"
                        ln = ln & "("
                    Case "custcsgn"
                        ' Two joins are added here for a single "(": the product inner join is
                        ' written without a closing parenthesis of its own.
                        joins = joins & " inner join custcsgn on customer.custcode = custcsgn.custcode) inner join product on custcsgn.part=product.part"
                        ln = ln & "("
                    Case "custprce"
                        ' product, group and subgroup are joined through custprce only when those
                        ' names are also in ar. The group test looks for "group" written without
                        ' brackets, and the product guard matches a product join added by any
                        ' case.
                        joins = joins & " left join custprce on customer.custcode = custprce.custcode)"
                        ln = ln & "("
                        If ar.Contains("product") Then
                            If InStr(joins, "left join product on", CompareMethod.Text) = 0 Then
                                joins = joins & " left join product on custprce.part = product.part)"
                                ln = ln & "("
                            End If
                        End If
                        If ar.Contains("group") Then
                            If InStr(joins, "left join [group] on custprce.[group] = [group].code)", CompareMethod.Text) = 0 Then
                                joins = joins & " left join [group] on custprce.[group] = [group].code)"
                                ln = ln & "("
                            End If
                        End If
                        If ar.Contains("subgroup") Then
                            If InStr(joins, "left join subgroup on custprce.subgroup = subgroup.code)", CompareMethod.Text) = 0 Then
                                joins = joins & " left join subgroup on custprce.subgroup = subgroup.code)"
                                ln = ln & "("
                            End If
                        End If
                    Case "custmkt"
                        joins = joins & " left join custmkt on customer.custcode = custmkt.custcode)"
                        ln = ln & "("
                    Case "collect"
                        joins = joins & " left join collect on customer.custcode = collect.collcust)"
                        ln = ln & "("
                    Case "custstat"
                        joins = joins & " left join custstat on customer.custcode = custstat.custcode)"
                        ln = ln & "("
                    Case "contacts"
                        joins = joins & " left join contacts on customer.custcode = contacts.custcode)"
                        ln = ln & "("
                    Case "pbstrans"
                        ' pbstrans links to customer through billto, and it is guarded so that a
                        ' repeated entry adds it once.
                        If InStr(joins, "left join pbstrans on pbstrans.billto = customer.custcode)", CompareMethod.Text) = 0 Then
                            joins = joins & " left join pbstrans on pbstrans.billto = customer.custcode)"
                            ln = ln & "("
                        End If
                    Case "stktrans"
                        ' The result depends on list order. With {"pbstrans", "stktrans"}, stock
                        ' lines follow the header through pbstrans.id. With {"stktrans",
                        ' "pbstrans"}, stktrans is linked by reference, because no pbstrans join
                        ' exists yet when it is handled.
                        If InStr(joins, "left join pbstrans", CompareMethod.Text) > 0 Then
                            joins = joins & " left join stktrans on pbstrans.id = stktrans.id)"
                        Else
                            joins = joins & " left join stktrans on stktrans.reference = customer.custcode)"
                        End If
                        ln = ln & "("
                    Case "pbo-stktrans"
                        ' When pbo-pbstrans is also listed, the header is joined first and the
                        ' stock lines then follow it by id. Both guards match on the table name
                        ' alone, so whichever case runs first adds these joins.
                        If ar.Contains("pbo-pbstrans") Then
                            If InStr(joins, "left join pbo.pbstrans", CompareMethod.Text) = 0 Then
                                joins = joins & " left join pbo.pbstrans on pbstrans.custcode = customer.custcode)"
                                ln = ln & "("
                            End If
                            If InStr(joins, "left join pbo.stktrans", CompareMethod.Text) = 0 Then
                                joins = joins & " left join pbo.stktrans on pbstrans.id = stktrans.id)"
                                ln = ln & "("
                            End If
                        Else
                            ' Without a pbo-pbstrans entry, stock lines use id only if a pbo
                            ' header join is already in the text, and otherwise they link by
                            ' reference to the customer code.
                            If InStr(joins, "left join pbo.pbstrans", CompareMethod.Text) > 0 And
                         InStr(joins, "left join pbo.stktrans", CompareMethod.Text) = 0 Then
                                joins = joins & " left join pbo.stktrans on pbstrans.id = stktrans.id)"
                                ln = ln & "("
                            ElseIf InStr(joins, "left join pbo.stktrans on stktrans.reference = customer.custcode", CompareMethod.Text) = 0 Then
                                joins = joins & " left join pbo.stktrans on stktrans.reference = customer.custcode)"
                                ln = ln & "("
                            End If
                        End If
                    Case "pbo-pbstrans"
                        If InStr(joins, "left join pbo.pbstrans on pbstrans.custcode = customer.custcode", CompareMethod.Text) = 0 Then
                            joins = joins & " left join pbo.pbstrans on pbstrans.custcode = customer.custcode)"
                            ln = ln & "("
                        End If
                    Case "product"
                        ' Product is reached through a stock transaction, so one linked by
                        ' reference is ensured first. The product join itself is only added when
                        ' a stktrans entry is listed and product is not already joined.
                        If ar.Contains("pbo-stktrans") Then
                            If InStr(joins, "left join pbo.stktrans on stktrans.reference = customer.custcode)", CompareMethod.Text) = 0 Then
                                joins = joins & " left join pbo.stktrans on stktrans.reference = customer.custcode)"
                                ln = ln & "("
                            End If
                        ElseIf ar.Contains("stktrans") Then
                            If InStr(joins, "left join stktrans on stktrans.reference = customer.custcode)", CompareMethod.Text) = 0 Then
                                joins = joins & " left join stktrans on stktrans.reference = customer.custcode)"
                                ln = ln & "("
                            End If
                        End If
                        ' The product join is added only when one of the stock transaction entries
                        ' is listed, because product is reached through stktrans.part.
                        If (ar.Contains("stktrans") Or ar.Contains("pbo-stktrans")) And InStr(joins, "left join product on", CompareMethod.Text) = 0 Then
                            joins = joins & " left join product on stktrans.part = product.part)"
                            ln = ln & "("
                        End If
                        ' This loop has no separate supplier case, so a supplier entry is joined
                        ' only here, via product.prefsupp, and without a guard.
                        If ar.Contains("supplier") Then
                            joins = joins & " left join supplier on product.prefsupp = supplier.suppcode)"
                            ln = ln & "("
                        End If
                    Case "vehicle"
                        ' The guard tests the text without the trailing space that the appended
                        ' join carries, so it still finds the earlier join.
                        If InStr(joins, "left join vehicle on customer.custcode = vehicle.billto)", CompareMethod.Text) = 0 Then
                            joins = joins & " left join vehicle on customer.custcode = vehicle.billto) "
                            ln = ln & "("
                        End If
                End Select
            Next
            ' For example, with ar = {"areas"}, the result is " from (Customer  left join areas on
            ' customer.area = areas.code)", and the double space is collapsed later.
            joins = " from" & ln & "Customer " & joins

        ElseIf tbl = "vehicle" Then

        ElseIf tbl = "supplier" Then

            ' The supplier branch mirrors the customer one, with suppcode in place of custcode and
            ' no product or vehicle cases.
            ln = " "
            joins = ""
            For i = 0 To ar.Count - 1
                Select Case LCase(ar(i))
                    Case "gledger"
                        joins = joins & " left join gledger on supplier.glcode = gledger.glcode)"
                        ln = ln & "("
                    Case "contacts"
                        joins = joins & " left join contacts on supplier.suppcode = contacts.suppcode)"
                        ln = ln & "("
                    Case "pbstrans"
                        ' This join is unguarded, and the stktrans case below checks for it by its
                        ' leading text. That makes the order of the entries decide how stock lines
                        ' are linked, just as in the customer branch.
                        joins = joins & " left join pbstrans on supplier.suppcode = pbstrans.suppcode)"
                        ln = ln & "("
                    Case "stktrans"
                        If InStr(joins, "left join pbstrans", CompareMethod.Text) > 0 Then
                            joins = joins & " left join stktrans on pbstrans.id = stktrans.id)"
                        Else
                            joins = joins & " left join stktrans on supplier.suppcode = stktrans.reference)"
                        End If
                        ln = ln & "("
                    Case "pbo-stktrans"
                        ' This works like the customer pbo logic: the header is joined before the
                        ' stock lines when both pbo entries are listed, and otherwise the stock
                        ' lines go through a header already joined or link by reference to the
                        ' supplier code.
                        If ar.Contains("pbo-pbstrans") Then
                            If InStr(joins, "left join pbo.pbstrans", CompareMethod.Text) = 0 Then
                                joins = joins & " left join pbo.pbstrans on pbstrans.suppcode = supplier.suppcode)"
                                ln = ln & "("
                            End If
                            If InStr(joins, "left join pbo.stktrans", CompareMethod.Text) = 0 Then
                                joins = joins & " left join pbo.stktrans on pbstrans.id = stktrans.id)"
                                ln = ln & "("
                            End If
                        Else
                            If InStr(joins, "left join pbo.pbstrans", CompareMethod.Text) > 0 And
                         InStr(joins, "left join pbo.stktrans", CompareMethod.Text) = 0 Then
                                joins = joins & " left join pbo.stktrans on pbstrans.id = stktrans.id)"
                                ln = ln & "("
                            ElseIf InStr(joins, "left join pbo.stktrans on stktrans.reference = supplier.suppcode", CompareMethod.Text) = 0 Then
                                joins = joins & " left join pbo.stktrans on stktrans.reference = supplier.suppcode)"
                                ln = ln & "("
                            End If
                        End If
                    Case "pbo-pbstrans"
                        If InStr(joins, "left join pbo.pbstrans on pbstrans.suppcode = supplier.suppcode", CompareMethod.Text) = 0 Then
                            joins = joins & " left join pbo.pbstrans on pbstrans.suppcode = supplier.suppcode)"
                            ln = ln & "("
                        End If
                End Select
            Next
            joins = " from" & ln & "Supplier " & joins

        ElseIf tbl = "pbstrans" Then

            ln = " "
            joins = ""
            allowedParent = False
            ' Any pbo entry makes pbo.pbstrans the base and prefixes every stktrans join after the
            ' loop.
            If ar.Contains("pbo-pbstrans") Or (ar.Contains("pbo-stktrans")) Then
                allowedParent = True
            End If
            allowedDebit = False
            ' allowedDebit is True only when no header entry is listed. Stock transactions are
            ' then joined with right join, so stock lines that have no matching pbstrans row are
            ' still returned.
            If (Not ar.Contains("pbstrans")) And (Not ar.Contains("pbo-pbstrans")) Then
                allowedDebit = True
            End If
            For i = 0 To ar.Count - 1
                Select Case LCase(ar(i))
                    ' The plain and pbo stock entries both produce the plain stktrans join here.
                    ' The pbo prefix comes from the Replace after the loop. The group lookup is
                    ' always added with it.
                    Case "stktrans", "pbo-stktrans"
                        ' allowedDebit is fixed for the whole call, so only one of the left and
                        ' right join forms is ever added, and each guard only needs to look for
                        ' its own form.
                        If Not allowedDebit Then
                            If InStr(joins, "left join stktrans on pbstrans.id = stktrans.id)", CompareMethod.Text) = 0 Then
                                joins = joins & " left join stktrans on pbstrans.id = stktrans.id) "
                                ln = ln & "("
                            End If
                        Else
                            If InStr(joins, "right join stktrans on pbstrans.id = stktrans.id)", CompareMethod.Text) = 0 Then
                                joins = joins & " right join stktrans on pbstrans.id = stktrans.id) "
                                ln = ln & "("
                            End If
                        End If
                        ' The guard shares its text with the group case, so listing group as well
                        ' adds the group join once.
                        If InStr(joins, "left join [group] on stktrans.grpcode = [group].code)", CompareMethod.Text) = 0 Then
                            joins = joins & " left join [group] on stktrans.grpcode = [group].code)"
                            ln = ln & "("
                        End If

                    Case "gledger"
                        ' The gledger join is unguarded, so a repeated entry repeats it.
                        joins = joins & " left join gledger on pbstrans.glcode = gledger.glcode)"
                        ln = ln & "("

                    Case "product"
                        ' Like the stock entry, product needs the stktrans join first, in the left
                        ' or right form chosen by allowedDebit, and then adds the product join
                        ' through stktrans.part.
                        If Not allowedDebit Then
                            If InStr(joins, "left join stktrans on pbstrans.id = stktrans.id)", CompareMethod.Text) = 0 Then
                                joins = joins & " left join stktrans on pbstrans.id = stktrans.id) "
                                ln = ln & "("
                            End If
                        Else
                            If InStr(joins, "right join stktrans on pbstrans.id = stktrans.id)", CompareMethod.Text) = 0 Then
                                joins = joins & " right join stktrans on pbstrans.id = stktrans.id) "
                                ln = ln & "("
                            End If
                        End If
                        If InStr(joins, "left join product on stktrans.part = product.part)", CompareMethod.Text) = 0 Then
                            joins = joins & " left join product on stktrans.part = product.part)"
                            ln = ln & "("
                        End If

                    Case "prodcsgn"
                        ' prodcsgn follows the same prerequisite pattern and is then matched on
                        ' the stock line's part.
                        If Not allowedDebit Then
                            If InStr(joins, "left join stktrans on pbstrans.id = stktrans.id)", CompareMethod.Text) = 0 Then
                                joins = joins & " left join stktrans on pbstrans.id = stktrans.id) "
                                ln = ln & "("
                            End If
                        Else
                            If InStr(joins, "right join stktrans on pbstrans.id = stktrans.id)", CompareMethod.Text) = 0 Then
                                joins = joins & " right join stktrans on pbstrans.id = stktrans.id) "
                                ln = ln & "("
                            End If
                        End If
                        If InStr(joins, "left join prodcsgn on stktrans.part = prodcsgn.part)", CompareMethod.Text) = 0 Then
                            joins = joins & " left join prodcsgn on stktrans.part = prodcsgn.part)"
                            ln = ln & "("
                        End If

                    Case "customer"
                        ' matchBillTo makes pbstrans.billto the customer link. This path skips the
                        ' join when customer is already joined.
                        If matchBillTo Then
                            If InStr(joins, "left join customer on", CompareMethod.Text) = 0 Then
                                joins = joins & " left join customer on pbstrans.billto = customer.custcode) "
                                ln = ln & "("
                            End If

                        Else
                            ' Without matchBillTo, the choice is the same as in the Product
                            ' branch: reference on the stock line when no header entry is listed,
                            ' and pbstrans.custcode otherwise.
                            If (Not ar.Contains("pbstrans")) And (Not ar.Contains("pbo-pbstrans")) Then
                                If InStr(joins, "left join customer on stktrans.reference = customer.custcode)", CompareMethod.Text) = 0 Then
                                    joins = joins & " left join customer on stktrans.reference = customer.custcode) "
                                    ln = ln & "("
                                End If
                            ElseIf InStr(joins, "left join customer on pbstrans.custcode = customer.custcode)", CompareMethod.Text) = 0 Then
                                joins = joins & " left join customer on pbstrans.custcode = customer.custcode) "
                                ln = ln & "("
                            End If
                        End If

                    Case "supplier"
                        'This join's a bit different. The supplier is getting the prefsupp from the product for the custom filter.
                        'Join it to the product with the part else join it to the pbstrans regardless.
                        If ar.Contains("product") And (Not ar.Contains("pbstrans")) And (Not ar.Contains("pbo-pbstrans")) Then
                            If InStr(joins, "left join supplier on supplier.suppcode = product.prefsupp)", CompareMethod.Text) = 0 Then
                                joins = joins & " left join supplier on supplier.suppcode = product.prefsupp) "
                                ln = ln & "("
                            End If
                        Else
                            ' The pbstrans link is unguarded, so a repeated supplier entry in this
                            ' path adds the join again.
                            joins = joins & " left join supplier on pbstrans.suppcode = supplier.suppcode) "
                            ln = ln & "("
                        End If

                    Case "dnggoods"
                        ' dnggoods needs product, which is ensured here through stktrans.part. The
                        ' dnggoods join itself is unguarded.
                        If InStr(joins, "left join product on stktrans.part = product.part)", CompareMethod.Text) = 0 Then
                            joins = joins & " left join product on stktrans.part = product.part)"
                            ln = ln & "("
                        End If
                        joins = joins & " left join dnggoods on product.dgcode = dnggoods.uncode)"
                        ln = ln & "("
                    Case "salesman"
                        ' The salesman join is unguarded, so a repeated entry repeats it.
                        joins = joins & " left join salesman on pbstrans.salesman = salesman.code) "
                        ln = ln & "("
                    Case "area"
                        ' A customer join already added by the customer case is reused, so
                        ' listing both entries adds customer once.
                        If InStr(joins, "left join customer on", CompareMethod.Text) = 0 Then
                            joins = joins & " left join customer on pbstrans.custcode = customer.custcode) "
                            ln = ln & "("
                        End If
                        ' The guard leaves out the closing parenthesis, so it matches the join
                        ' however it was appended.
                        If InStr(joins, "left join areas on customer.area = areas.code", CompareMethod.Text) = 0 Then
                            joins = joins & " left join areas on customer.area = areas.code) "
                            ln = ln & "("
                        End If
                    ' Both spellings reach this case. Because the Select Case compares the lowered
                    ' entry text, the brackets count as part of the name.
                    Case "[group]", "group"
                        If Not allowedDebit Then
                            If InStr(joins, "left join stktrans on pbstrans.id = stktrans.id)", CompareMethod.Text) = 0 Then
                                joins = joins & " left join stktrans on pbstrans.id = stktrans.id) "
                                ln = ln & "("
                            End If
                        Else
                            If InStr(joins, "right join stktrans on pbstrans.id = stktrans.id)", CompareMethod.Text) = 0 Then
                                joins = joins & " right join stktrans on pbstrans.id = stktrans.id) "
                                ln = ln & "("
                            End If
                        End If
                        If InStr(joins, "left join [group] on stktrans.grpcode = [group].code)", CompareMethod.Text) = 0 Then
                            joins = joins & " left join [group] on stktrans.grpcode = [group].code)"
                            ln = ln & "("
                        End If
                    Case "subgroup"
                        ' subgroup follows the same pattern as group: stktrans in the form chosen
                        ' by allowedDebit, then the subgroup lookup on stktrans.subgroup.
                        If Not allowedDebit Then
                            If InStr(joins, "left join stktrans on pbstrans.id = stktrans.id)", CompareMethod.Text) = 0 Then
                                joins = joins & " left join stktrans on pbstrans.id = stktrans.id) "
                                ln = ln & "("
                            End If
                        Else
                            If InStr(joins, "right join stktrans on pbstrans.id = stktrans.id)", CompareMethod.Text) = 0 Then
                                joins = joins & " right join stktrans on pbstrans.id = stktrans.id) "
                                ln = ln & "("
                            End If
                        End If
                        If InStr(joins, "left join subgroup on stktrans.subgroup = subgroup.code)", CompareMethod.Text) = 0 Then
                            joins = joins & " left join subgroup on stktrans.subgroup = subgroup.code)"
                            ln = ln & "("
                        End If
                    Case "brand"
                        ' brand needs product, and product needs stktrans, so all three are
                        ' ensured in that order, each behind its own guard.
                        If Not allowedDebit Then
                            If InStr(joins, "left join stktrans on pbstrans.id = stktrans.id)", CompareMethod.Text) = 0 Then
                                joins = joins & " left join stktrans on pbstrans.id = stktrans.id) "
                                ln = ln & "("
                            End If
                        Else
                            If InStr(joins, "right join stktrans on pbstrans.id = stktrans.id)", CompareMethod.Text) = 0 Then
                                joins = joins & " right join stktrans on pbstrans.id = stktrans.id) "
                                ln = ln & "("
                            End If
                        End If
                        If InStr(joins, "left join product on stktrans.part = product.part)", CompareMethod.Text) = 0 Then
                            joins = joins & " left join product on stktrans.part = product.part)"
                            ln = ln & "("
                        End If
                        If InStr(joins, "left join brand on product.brand = brand.code)", CompareMethod.Text) = 0 Then
                            joins = joins & " left join brand on product.brand = brand.code)"
                            ln = ln & "("
                        End If
                    Case "invpmt"
                        ' invpmt links on the payment batch number, and the join is guarded
                        ' against repeats.
                        If InStr(joins, "left join invpmt on pbstrans.batchno = invpmt.batch)", CompareMethod.Text) = 0 Then
                            joins = joins & " left join invpmt on pbstrans.batchno = invpmt.batch)"
                            ln = ln & "("
                        End If
                End Select
            Next
            ' With allowedParent set, the base becomes pbo.pbstrans and each "join stktrans"
            ' becomes "join pbo.stktrans". For example, " left join stktrans on pbstrans.id =
            ' stktrans.id)" becomes " left join pbo.stktrans on pbstrans.id = stktrans.id)", and
            ' the ON clauses keep the unqualified names. Replace is case-sensitive, which matches
            ' the lower-case text built above.
            If allowedParent Then
                joins = " from" & ln & "pbo.pbstrans " & joins
                joins = joins.Replace("join stktrans", "join pbo.stktrans")
            Else
                joins = " from" & ln & "pbstrans " & joins
            End If
        ElseIf tbl = "gledger" Then
            ln = " "
            joins = ""
            ' This branch uses its own counter, cnt, in place of i.
            Dim cnt As Integer
            For cnt = 0 To ar.Count - 1
                Select Case LCase(ar(cnt))
                    Case "gltrn"
                        joins = joins & " left join gltrn on gledger.glcode = gltrn.glcode)"
                        ln = ln & "("

                    Case "gltype"
                        joins = joins & " left join gltype on gledger.type = gltype.gltype)"
                        ln = ln & "("

                    Case "supplier"
                        ' The result depends on order: when gltrn appears earlier in ar, the
                        ' supplier comes from the transaction's credcode, and otherwise from the
                        ' ledger's glcode.
                        If InStr(joins, "left join gltrn", CompareMethod.Text) > 0 Then
                            joins = joins & " left join supplier on gltrn.credcode = supplier.suppcode)"
                            ln = ln & "("
                        Else
                            joins = joins & " left join supplier on gledger.glcode = supplier.glcode)"
                            ln = ln & "("
                        End If

                End Select
            Next
            ' For example, with ar = {"gltype"}, the result is " from (GLedger  left join gltype
            ' on gledger.type = gltype.gltype)".
            joins = " from" & ln & "GLedger " & joins
        End If


        ' Every branch that did not return early reaches this point. For vehicle, or any tbl that
        ' no branch matches, joins is still empty here.
        joins = xTrim(joins)

        ' The "join ...) " endings followed by " left join" leave double spaces, and this single
        ' pass turns each pair into one space, as the "from (" checks below expect.
        joins = joins.Replace("  ", " ")
        ' Each swap below matches only when the first join follows "from (" directly, which means
        ' the clause has exactly one join. For example, a customer base with ar = {"pbstrans"}
        ' gives "from (customer left join pbstrans on pbstrans.billto = customer.custcode)", which
        ' becomes "from (pbstrans left join customer on ...)". The ON clause is unchanged, and the
        ' left join now keeps every transaction row. With a second join, the text starts "from
        ' ((customer" and no swap happens.
        If InStr(LCase(joins), "from (customer left join pbstrans", CompareMethod.Text) > 0 Then
            ' The rewrite lowercases the whole clause, not just the swapped part. Clauses that
            ' match no swap keep their original case.
            joins = LCase(joins).Replace("from (customer left join pbstrans", "from (pbstrans left join customer")
        End If

        If InStr(LCase(joins), "from (customer left join stktrans", CompareMethod.Text) > 0 Then
            joins = LCase(joins).Replace("from (customer left join stktrans", "from (stktrans left join customer")
        End If
        If InStr(LCase(joins), "from (supplier left join pbstrans", CompareMethod.Text) > 0 Then
            joins = LCase(joins).Replace("from (supplier left join pbstrans", "from (pbstrans left join supplier")
        End If

        If InStr(LCase(joins), "from (supplier left join stktrans", CompareMethod.Text) > 0 Then
            joins = LCase(joins).Replace("from (supplier left join stktrans", "from (stktrans left join supplier")
        End If
        ' The pbo swaps follow the same rule. Their texts include "pbo.", so they never overlap
        ' with the plain checks above.
        If InStr(LCase(joins), "from (customer left join pbo.pbstrans", CompareMethod.Text) > 0 Then
            joins = LCase(joins).Replace("from (customer left join pbo.pbstrans", "from (pbo.pbstrans left join customer")
        End If
        If InStr(LCase(joins), "from (customer left join pbo.stktrans", CompareMethod.Text) > 0 Then
            joins = LCase(joins).Replace("from (customer left join pbo.stktrans", "from (pbo.stktrans left join customer")
        End If
        If InStr(LCase(joins), "from (supplier left join pbo.pbstrans", CompareMethod.Text) > 0 Then
            joins = LCase(joins).Replace("from (supplier left join pbo.pbstrans", "from (pbo.pbstrans left join supplier")
        End If
        If InStr(LCase(joins), "from (supplier left join pbo.stktrans", CompareMethod.Text) > 0 Then
            joins = LCase(joins).Replace("from (supplier left join pbo.stktrans", "from (pbo.stktrans left join supplier")
        End If

        ' The returned clause always starts with a space, ahead of whatever xTrim and the swaps
        ' left.
        Return " " & joins
    End Function

#End Region


End Class
