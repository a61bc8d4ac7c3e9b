' Computes warehouse reorder and transfer suggestions for each product-and-area row of the given
' table and returns the table with its formula_* columns filled in. Global settings (reorder
' factor, averaging period, MOQ factor) come from the local database or a remote server, and the
' name=value pairs in rptextraOPtions can override them. In-transit branch transfers are
' subtracted first. Each row then gets weekly sales, weeks of cover, MOQ, calculated and suggested
' orders, packs and volume, which are added into the shared ColTotalsValue1/ColTotalsValue2 arrays
' and TotalCalcVolume. When positive-only is set, parts whose calculated order across all areas is
' below one are dropped and the column totals are rebuilt.
Option Compare Text

Imports Microsoft.VisualBasic
Imports System
Imports System.Data
Imports System.Data.SqlClient

Imports System.Math
Imports GemBox.Spreadsheet
Imports System.Collections.Generic
Imports System.Web.Script.Serialization.JavaScriptSerializer

Partial Public Class GenerateXLReport

    ''' <summary>
    ''' Under Option Compare Text, every String "=" comparison here ignores case. That covers option
    ''' names, part grouping and ColTotalsName matching.
    ''' </summary>
    Public Function GenerateWarehouseReorder(ByVal dbLocation As String, ByVal dtProduct As DataTable, ByVal serverIP As String, ByVal rptextraOPtions As String) As DataTable

        '//add column calculations

        Dim totRows As Integer = 1000
        Dim ctr, r, rowCtr As Integer
        Dim holdAve As Single
        Dim holdSuggOrd As Single
        Dim holdSuggMOQ As Double
        Dim holdCalcVol As Single

        ' Any exception is caught below and reported through the returned table's name, so callers
        ' must check that name rather than expect a throw.
        Try

            '//setup report header
            Args.Data = ""
            ' The progress event is raised before any data is read, so listeners see the step
            ' start even if it then fails.
            Args.DataFunction = "Generating Warehouse Reorder/Transfer ..."
            Args.DataDuration = 0
            Args.DataSuccess = True
            Args.FormName = ""
            RaiseEvent Report_Progress("FentaZa", Args)


            ' Only the first row of this result is read.
            Dim sql As String = "Select Name, PbsDate,ROFactor,AveragingPeriod,PbsInfo.CategoryAve as MOQFactor from Info,PbsInfo,Businfo"

            Dim dt As DataTable = Nothing
            ' With no server address, the data is read directly. Otherwise the SQL is embedded
            ' unchanged in a command string sent to the server.
            If serverIP = "" Then
                dt = NetObj.GetPBSData(sql, "Info", dbLocation, "", 0, False, "", "", False, "").Tables(0)
            Else
                Dim lServerCommand As String = "f=getpbsdatadx&sql=" & sql & "&lcn=" & dbLocation & "&db=pbs.mdb&maxrec=0&typData=true&serverIP=&pagefield=&ownerlock=false"
                dt = NetObj.GetServerData(serverIP, lServerCommand).Tables(0)
            End If

            ' This throws into the catch below, so the caller gets a table named "!Info Data not
            ' found...".
            If dt.Rows.Count = 0 Then Throw New ArgumentException("Info Data not found...")

            Dim holdROfactor As Single = CSng(dt.Rows(0).Item("ROfactor"))
            Dim holdROAveMths As Single = CSng(dt.Rows(0).Item("AveragingPeriod"))

            ' Appending "" and using Val turns a DBNull into 0, and 0 falls back to 12. The value
            ' is the number of weeks of average sales that make up the suggested MOQ.
            Dim holdRoundOrderToMOQ As Single = Val(dt.Rows(0).Item("MOQFactor") & "")
            If holdRoundOrderToMOQ = 0 Then
                holdRoundOrderToMOQ = 12
            End If


            Dim holdAvePrevMonVal As Single = 0
            Dim holdAveWeeksSale As Single = 0
            Dim holdFactorWeeks As Single = 0
            Dim holdWeeksCover As Single = 0
            Dim holdAvailStkSub As Single = 0
            Dim holdCalcWeeksSale As Single = 0
            Dim holdCalcOrdWks As Single = 0
            Dim holdSuggOrdWks As Single = 0
            Dim holdSuggPck As Single = 0
            Dim holdCalcPck As Single = 0
            Dim holdCalcVal As Single = 0
            Dim holdPackSize As Single = 0
            Dim holdPosOnly As Boolean = False
            Dim holdPosOIList As String = ""
            Dim holdPosOIPartList As New List(Of String)


            Dim argList() As String
            Dim Values() As String
            Dim argDesc As String
            Dim argValue As String
            ' Each comma-separated entry must contain "=". An empty options string, or any entry
            ' without "=", makes Values(1) throw, and the function returns the error table.
            argList = rptextraOPtions.Split(",")
            For ctr = 0 To argList.Length - 1
                Values = argList(ctr).Split("=")
                argDesc = Values(0)
                argValue = Values(1)
                ' The averaging months only have an effect when they are 3, 6, 9 or 12. Any other
                ' value leaves the monthly average at 0 for every row.
                If argDesc = "cboRODisplayMths" Then
                    holdROAveMths = CSng(Val(argValue))
                End If
                If argDesc = "txtROFactor" Then
                    holdROfactor = CSng(Val(argValue))
                End If
                If argDesc = "chkROPosQtyOnly" Then
                    holdPosOnly = CBool(argValue)
                End If
                If argDesc = "cboPosQtyArea" Then
                    holdPosOIList = argValue
                End If


            Next

            ' These lines build the summary text of the settings actually used, after the
            ' overrides.
            rptTextOptions = ""
            rptTextOptions &= "Ave Months:" & holdROAveMths
            rptTextOptions &= " RO Factor:" & holdROfactor
            If fnTrue(holdPosOnly) = True Then
                rptTextOptions = rptTextOptions & " Positive Only"
            End If

            ' Selects open transfers: IDs starting with BT and status T. The Supp column is
            ' treated as the quantity in transit to ToArea.
            Dim sqlTransit As String = "Select Part,ToArea, Supp from Stktrans where ID like 'BT*' and Status='T' order by Part,ToArea"
            Dim dtTransit As DataTable
            If serverIP = "" Then
                dtTransit = NetObj.GetPBSData(sqlTransit, "Info", dbLocation, "", 0, False, "", "", False, "").Tables(0)
            Else
                Dim lServerCommand As String = "f=getpbsdatadx&sql=" & sqlTransit & "&lcn=" & dbLocation & "&db=pbs.mdb&maxrec=0&typData=True&serverIP=&pagefield=&ownerlock=False"
                dtTransit = NetObj.GetServerData(serverIP, lServerCommand).Tables(0)
            End If

            ' One view is reused for every row, and only its RowFilter changes.
            Dim dxTransit As New DataView
            dxTransit.Table = dtTransit


            Dim xLastItem As String = ""
            Dim xLastGrp As String = ""
            Dim xLastCode As Single = 0
            Dim xLastpackSize As Single = 0
            Dim xLastCost As Single = 0
            Dim xLastVolume As Single = 0
            Dim xLastStk As Single = 0
            Dim xLastStkTransfers As Single = 0

            Dim xLastSalesBudget As Double = 0
            Dim xStkTransTotQty As Single = 0
            Dim xCalcSuggMOQ As Single = 0

            For r = 0 To dtProduct.Rows.Count - 1 Step 1
                With dtProduct.Rows(r)

                    ' Matches the row's part and destination area. Single quotes are doubled so
                    ' the values stay valid inside the filter expression.
                    dxTransit.RowFilter = "part = '" & xTrim(.Item("productpart")).Replace("'", "''") & "' and ToArea='" & xTrim(.Item("prodcsgnarea")).Replace("'", "''") & "'"
                    If dxTransit.Count > 0 Then
                        For rowCtr = 0 To dxTransit.Count - 1
                            ' Each transfer adds to the transit quantity and reduces the
                            ' supplier-order quantity, which is floored at 0. Example: supplier
                            ' order 10 with transfers of 4 and 8 gives transit 12 and supplier
                            ' order 10−4=6, then 6−8=−2, which becomes 0.
                            .Item("formula_transitqty") = Val(.Item("formula_transitqty") & "") + (Val(dxTransit(rowCtr)!Supp & ""))
                            .Item("prodcsgnsuppordqty") = Val(.Item("prodcsgnsuppordqty") & "") - (Val(dxTransit(rowCtr)!Supp & ""))
                            If Val(.Item("prodcsgnsuppordqty") & "") < 0 Then
                                .Item("prodcsgnsuppordqty") = 0
                            End If
                        Next


                    End If

                    ' Pack sizes of 1 or less clear the column and use 1, so the pack division
                    ' below never divides by zero or by a fraction.
                    holdPackSize = 1
                    If Val(.Item("formula_packsize") & "") > 1 Then
                        holdPackSize = CSng(Val(.Item("formula_packsize") & ""))
                        .Item("formula_packsize") = holdPackSize
                    Else
                        .Item("formula_packsize") = DBNull.Value
                        holdPackSize = 1

                    End If

                    holdAve = 0
                    If holdROAveMths = 3 Then
                        holdAve = Val(.Item("ProdCsgnAve3Month") & "")
                    End If
                    If holdROAveMths = 6 Then
                        holdAve = Val(.Item("ProdCsgnAve6Month") & "")
                    End If
                    If holdROAveMths = 9 Then
                        holdAve = Val(.Item("ProdCsgnAve9Month") & "")
                    End If
                    If holdROAveMths = 12 Then
                        holdAve = Val(.Item("ProdCsgnAve12Month") & "")
                    End If

                    ' Converts the monthly average to a weekly one using 4.33 weeks per month.
                    ' Example: 26 per month gives 6.0 per week.
                    holdAveWeeksSale = CSng(holdAve / 4.33)

                    .Item("formula_aveweeks") = holdAveWeeksSale

                    ' The target stock in units is weekly sales times the RO factor. Example: 6 ×
                    ' 4 = 24.
                    holdFactorWeeks = CSng(holdAveWeeksSale * holdROfactor)
                    .Item("formula_factorweeks") = holdFactorWeeks

                    ' Net available stock is stock + transit − customer orders − backorders +
                    ' supplier orders. It is divided by weekly sales, or by 1 when there are none,
                    ' so that case shows the net quantity itself. Example: 10+2−3−1+0 = 8, and 8 /
                    ' 6 ≈ 1.33 weeks.
                    If holdAveWeeksSale = 0 Then
                        holdWeeksCover = CSng((Val(.Item("ProdCsgnInStkQty") & "") + Val(.Item("formula_transitqty") & "") - Val(.Item("ProdCsgnCustOrdQty") & "") - Val(.Item("ProdCsgnBkOrdQty") & "") + Val(.Item("ProdCsgnSuppOrdQty") & "")) / 1)
                    Else
                        holdWeeksCover = CSng((Val(.Item("ProdCsgnInStkQty") & "") + Val(.Item("formula_transitqty") & "") - Val(.Item("ProdCsgnCustOrdQty") & "") - Val(.Item("ProdCsgnBkOrdQty") & "") + Val(.Item("ProdCsgnSuppOrdQty") & "")) / holdAveWeeksSale)

                    End If

                    .Item("formula_weekscover") = holdWeeksCover



                    ' Math.Round defaults to rounding halves to even. Example: 6 × 12 = 72.
                    holdSuggMOQ = Round(holdAveWeeksSale * holdRoundOrderToMOQ, 0)


                    .Item("formula_suggmoq") = holdSuggMOQ

                    ' The calculated order is the target minus net available stock, so it can be
                    ' negative when stock exceeds the target. Example: 24 − 8 = 16.
                    holdCalcOrdWks = CSng(holdFactorWeeks - Val(.Item("ProdCsgnInStkQty") & "") - Val(.Item("formula_transitqty") & "") - Val(.Item("ProdCsgnSuppOrdQty") & "") + Val(.Item("ProdCsgnCustOrdQty") & "") + Val(.Item("ProdCsgnBkOrdQty") & ""))
                    holdCalcOrdWks = CSng(Round(holdCalcOrdWks, 0))
                    .Item("formula_calcord") = holdCalcOrdWks



                    holdSuggOrd = holdCalcOrdWks
                    ' A positive order below the MOQ is raised to the MOQ, so 16 becomes 72. Zero
                    ' stays zero and negatives are floored at 0.
                    If holdSuggMOQ > holdCalcOrdWks And holdCalcOrdWks > 0 Then
                        holdSuggOrd = holdSuggMOQ
                    End If
                    If holdSuggOrd < 0 Then
                        holdSuggOrd = 0
                    End If

                    holdSuggOrdWks = CSng(Round(holdSuggOrd, 0))

                    .Item("formula_suggord") = holdSuggOrd

                    ' Rows are matched to a per-area column, when one exists, so the suggestion
                    ' also appears there and in its running total.
                    If dtProduct.Columns.Contains("formula_" & .Item("prodcsgnarea")) Then
                        .Item("formula_" & (.Item("prodcsgnarea"))) = holdSuggOrd


                        If IsNothing(ColTotalsName) = False Then
                            For g = 0 To ColTotalsName.Length - 1
                                If "formula_" & (.Item("prodcsgnarea")) = ColTotalsName(g) Then
                                    ColTotalsValue1(g) += holdSuggOrd
                                End If
                            Next
                        End If

                    End If


                    ' Packs are not rounded. Example: 72 / 12 = 6, but 70 / 12 gives a fraction.
                    If holdPackSize > 1 Then
                        holdSuggPck = CSng(holdSuggOrd / holdPackSize)
                    Else
                        holdSuggPck = holdSuggOrd
                    End If
                    .Item("formula_suggpacks") = holdSuggPck


                    holdCalcVol = 0
                    ' Volume is only counted for a positive product volume, and it is totalled
                    ' only when the area column exists.
                    If Val(.Item("ProductVolume") & "") > 0 Then holdCalcVol = CSng(holdSuggOrd * Val(.Item("ProductVolume") & ""))


                    If dtProduct.Columns.Contains("formula_" & (.Item("prodcsgnarea"))) Then
                        If IsNothing(ColTotalsName) = False Then
                            For g = 0 To ColTotalsName.Length - 1
                                If "formula_" & (.Item("prodcsgnarea")) = ColTotalsName(g) Then
                                    ColTotalsValue2(g) += holdCalcVol
                                End If
                            Next
                        End If
                    End If


                    ' Rows must arrive grouped by productpart. A part's total across areas is
                    ' judged only when the next part begins. The last row's part is judged after
                    ' its order is counted.
                    If (.Item("productpart") = xLastItem Or r = 0) Then

                        ' This accumulates calculated orders, not suggested ones, so surplus areas
                        ' offset shortages in others.
                        xStkTransTotQty += holdCalcOrdWks
                        xLastSalesBudget += holdAveWeeksSale * holdRoundOrderToMOQ
                    Else


                        ' The previous part is complete at this point. Example: area orders of −5
                        ' and 3 total −2, so the part is listed for removal.
                        If xStkTransTotQty < 1 And holdPosOnly = True Then
                            'move to array
                            holdPosOIPartList.Add(xLastItem)

                        End If

                        ' Uses the previous row's volume, because xLastVolume has not yet been
                        ' updated for the current row.
                        If xLastVolume > 0 Then
                            If xStkTransTotQty > 0 Then TotalCalcVolume += xStkTransTotQty * xLastVolume
                        End If

                        ' Starts the new part's total with the current row.
                        xStkTransTotQty = holdCalcOrdWks
                        xLastSalesBudget = holdAveWeeksSale * holdRoundOrderToMOQ

                    End If

                    If r = dtProduct.Rows.Count - 1 Then
                        If xStkTransTotQty < 1 And holdPosOnly = True Then
                            holdPosOIPartList.Add(.Item("productpart") & "")
                        End If
                        ' Uses the current row's volume, since no later row will close this part.
                        If Val(.Item("ProductVolume") & "") > 0 Then
                            If xStkTransTotQty > 0 Then TotalCalcVolume += xStkTransTotQty * Val(.Item("ProductVolume") & "")
                        End If
                    End If


                    ' Kept for the grouping comparison on the next row.
                    xLastItem = (.Item("productpart") & "")

                    xLastGrp = (.Item("productGrpCode") & "")
                    xLastCode = Val(.Item("productcodefield") & "")
                    xLastpackSize = holdPackSize
                    xLastCost = Val(.Item("ProductCurrCost") & "")
                    xLastVolume = Val(.Item("ProductVolume") & "")


                End With
            Next

            ' Listed parts are blanked, and then rows with a blank part are filtered out.
            If holdPosOnly = True Then

                'remove all from original list
                For Each row As DataRow In dtProduct.Rows
                    If holdPosOIPartList.Contains(row("productpart")) Then
                        row("productpart") = ""
                    End If
                Next

                Dim dv As DataView = New DataView()
                dv.Table = dtProduct
                dv.RowFilter = "productpart > ' '"
                ' dtProduct now refers to a new filtered table, and that copy is what gets
                ' returned.
                dtProduct = dv.ToTable()


                ' Totals are zeroed and rebuilt from the surviving rows only, so removed parts no
                ' longer count.
                If IsNothing(ColTotalsName) = False Then
                    For g = 0 To ColTotalsName.Length - 1
                        ColTotalsValue1(g) = 0
                        ColTotalsValue2(g) = 0
                    Next
                End If

                For r = 0 To dtProduct.Rows.Count - 1 Step 1
                    With dtProduct.Rows(r)
                        If dtProduct.Columns.Contains("formula_" & .Item("prodcsgnarea")) Then

                            If IsNothing(ColTotalsName) = False Then
                                For g = 0 To ColTotalsName.Length - 1
                                    If "formula_" & (.Item("prodcsgnarea")) = ColTotalsName(g) Then
                                        ColTotalsValue1(g) += Val(.Item("formula_" & (.Item("prodcsgnarea"))) & "")
                                        ' Recomputes the volume as suggested order times product
                                        ' volume, matching the per-row figure used in the first
                                        ' pass.
                                        ColTotalsValue2(g) += Val(.Item("formula_suggord") & "") * Val(.Item("productvolume") & "")
                                    End If
                                Next
                            End If
                        End If

                    End With
                Next
            End If

            Return dtProduct


        Catch ex As Exception
            ' The error is signalled by a leading "!" on the table name. Rows updated before the
            ' failure keep their new values.
            dtProduct.TableName = "!" & ex.Message
            Return dtProduct

        End Try

    End Function


End Class
