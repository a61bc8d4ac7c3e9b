' Walks the product recordset ProdSet from its first record to its last and looks up each product
' in ProdRefSet by the preferred-supplier code typed in txtPrefSupp plus the product's OEM code.
' The form's check boxes decide which fields are copied from a matched reference row into the
' product, and whether ProdAltSet supplier rows are written or a part number is changed. Products
' with no match get a "*" prefix on PrefSupp, and matches whose Profile is "NLA" get the Autumn
' flag set instead of the updates. Each change sits between EditRec and UpdateRec on the same
' recordset. The shared flag Valid, set false by the error handler, ends the loop early; the
' module-level counters total the outcomes.
Partial Public Class DorvaVex
    Inherits Form

    Public Sub UpdateProducts()
        Dim LineCnt As Long
        Dim prevMfg As String
        Dim MfgCode As String
        Dim nla As Boolean

        initialiseSKUs()
        txtCurrentProcess.Text = " Updating Product File..."
        txtCurrentProcess.BackColor = Color.Navy
        txtCurrentProcess.ForeColor = Color.White
        Application.DoEvents()

        ' In DAO, moving to the last record and back makes RecordCount report the full row count,
        ' which the progress bar maximum below relies on; an empty set skips the moves.
        If ProdSet.RecordCount > 0 Then
            ProdSet.MoveLast()
            ProdSet.MoveFirst()
        End If

        LineCnt = 0
        nla = False

        Dim PartName As String
        Dim SKU, prevSKU As String

        prevSKU = ""
        prevMfg = ""

        Dim rst As Microsoft.Office.Interop.Access.Dao.Recordset

        ' The Product table is opened a second time on its Part index so that part numbers can be
        ' looked up later without moving ProdSet's current record.
        rst = Pbsdb.OpenRecordset("Product")
        rst.Index = "Part"

        PartName = ""
        SKU = ""
        MfgCode = ""
        prgStatus.Value = 0
        prgStatus.Maximum = ProdSet.RecordCount


        Dim SupplierCode As String
        Dim SuppliertoAdd As DataRow
        Dim found, PackSizeOK As Boolean
        Dim hasPackSize As Boolean
        Dim getCost As Boolean
        Dim changedPartNr As Boolean

        ' Suppliers are synchronised once before the loop, because the DTS and Orders branches
        ' below only add codes that are missing from Share.dtPBSSuppliers.
        If (chkDTSSupp.Checked = True Or (chkORDSupp.Checked = True)) Then
            addAllSuppliersToPBS()
        End If
        ' These counters are reset for this run: rows without a reference match, NLA rows, matched
        ' rows and preferred-supplier changes.
        nomatchCnt = 0
        NLACnt = 0
        matchCnt = 0
        changedCnt = 0


        Dim akz = ""
        Dim akz1 = ""

        ' The loop also stops when Valid turns false, which only the Catch block below does in
        ' this method.
        While Not ProdSet.EOF And Valid = True
            Try
                If devMode Then
                    If Trim(ProdSet.Fields("Part").Value & "") = akz Or Trim(ProdSet.Fields("Part").Value & "") = akz1 Then
                        MsgBox("!")
                    End If

                End If
                ' The bar takes LineCnt before it is incremented, so it runs one row behind and is
                ' clamped to its maximum once it reaches the record count.
                If prgStatus.Value < ProdSet.RecordCount Then
                    prgStatus.Value = LineCnt
                Else
                    prgStatus.Value = prgStatus.Maximum
                End If

                LineCnt = LineCnt + 1
                pcnt = pcnt + 1

                ' The label and message pump are refreshed only every 100 rows, keeping the form
                ' responsive without slowing each row.
                If LineCnt Mod 100 = 0 Then
                    txtCurrentProcess.Text = " Updating Product File ..." & Str(LineCnt)
                    Application.DoEvents()
                End If

                ' A code left with a trailing star is normalised to a leading star. For example,
                ' with txtPrefSupp "ABC", a stored "ABC*" has its last character cut by Mid and
                ' becomes "*ABC".
                If Trim(ProdSet.Fields("PrefSupp").Value & "") = txtPrefSupp.Text & "*" Then
                    EditRec(ProdSet)
                    ProdSet.Fields("PrefSupp").Value = "*" & Mid(ProdSet.Fields("PrefSupp").Value & "", 1, Len(ProdSet.Fields("PrefSupp").Value & "") - 1)
                    UpdateRec(ProdSet)
                End If

                ' PartName is kept outside the Try so the error prompt in Catch can name the
                ' product that failed.
                PartName = Trim(ProdSet.Fields("Part").Value & "")
                SKU = fnCompressPart(PartName)
                found = False
                ' The reference lookup needs the two-part MfgOEM index, and blank OEM codes are
                ' never searched, so those products count as unmatched.
                ProdRefSet.Index = "MfgOEM"
                If Trim(ProdSet.Fields("OEM").Value & "") > "" Then
                    ProdRefSet.Seek("=", UCase(Trim(txtPrefSupp.Text)), ProdSet.Fields("OEM").Value)
                    If Not ProdRefSet.NoMatch Then
                        found = True
                    End If
                End If



                ' An unmatched product is only marked when the typed supplier is its current
                ' preferred supplier; the leading star records that the supplier no longer lists
                ' it. Products owned by other suppliers are left untouched.
                If Not found Then
                    If UCase(Trim(ProdSet.Fields("PrefSupp").Value & "")) = UCase(txtPrefSupp.Text) Then
                        EditRec(ProdSet)
                        nomatchCnt = nomatchCnt + 1
                        ProdSet.Fields("PrefSupp").Value = "*" & Mid(UCase(txtPrefSupp.Text), 1, ProdSet.Fields("PrefSupp").Size) & ""
                        UpdateRec(ProdSet)
                    End If
                End If

                If found Then
                    ' A discontinued reference row ("NLA") sets Autumn, and also stars PrefSupp
                    ' when it is the typed supplier. Clearing found then skips all the normal
                    ' updates for this product.
                    If Trim(ProdRefSet.Fields("Profile").Value & "") = "NLA" Then
                        EditRec(ProdSet)
                        NLACnt = NLACnt + 1

                        If UCase(Trim(ProdSet.Fields("PrefSupp").Value & "")) = UCase(txtPrefSupp.Text) Then

                            ProdSet.Fields("PrefSupp").Value = "*" & Mid(UCase(txtPrefSupp.Text), 1, ProdSet.Fields("PrefSupp").Size) & ""
                        End If
                        ProdSet.Fields("Autumn").Value = True

                        UpdateRec(ProdSet)
                        found = False
                    End If
                End If

                ' The edit opened here stays open through all the field changes below and is
                ' committed by the single UpdateRec after LastModified is set.
                If found Then
                    matchCnt = matchCnt + 1
                    EditRec(ProdSet)
                    ' A product starred by an earlier run whose supplier lists it again gets its
                    ' star removed and is counted in fixedCnt.
                    If UCase(Trim(ProdSet.Fields("PrefSupp").Value & "")) = "*" & UCase(txtPrefSupp.Text) Then

                        ProdSet.Fields("PrefSupp").Value = "" & Mid(UCase(txtPrefSupp.Text), 1, ProdSet.Fields("PrefSupp").Size) & ""
                        fixedCnt = fixedCnt + 1
                    End If

                    ' determine / update price ..
                    '-----------------------------------

                    If chkPriceF.Checked = True Then
                        ' Both sides go through Val, so blanks compare as 0; the old price is kept
                        ' in OldPrice6 only when the two values differ.
                        If Val(ProdSet.Fields("Price6").Value & "") <> Val(ProdRefSet.Fields("PriceA").Value & "") Then
                            ProdSet.Fields("OldPrice6").Value = Val(ProdSet.Fields("Price6").Value & "")
                            ProdSet.Fields("Price6").Value = Val(ProdRefSet.Fields("PriceA").Value & "")


                            ' PriceUpdated is stamped only for products flagged PriceFRetail, even
                            ' though Price6 changes for all matched products.
                            If ProdSet.Fields("PriceFRetail").Value = True Then
                                ProdSet.Fields("PriceUpdated").Value = Today.ToShortDateString
                            End If
                        End If
                    End If

                    ' update Description ?
                    '--------------------------------
                    If chkDescr.Checked And Trim(ProdRefSet.Fields("Desc").Value & "") > "" Then

                        ' The reference description is cut to the Descr field's size so the
                        ' assignment fits the column; a blank reference description leaves Descr
                        ' as it is.
                        ProdSet.Fields("Descr").Value = Trim(Mid(Trim(ProdRefSet.Fields("Desc").Value & ""), 1, ProdSet.Fields("Descr").Size)) & ""

                    End If

                    ' update Brand ?
                    '--------------------------------
                    If chkBrand.Checked And Trim(ProdRefSet.Fields("Brand").Value & "") > "" Then
                        ' The same brand text goes into both Codefield and Brand, each cut to its
                        ' own field size.
                        ProdSet.Fields("Codefield").Value = Trim(Mid(Trim(ProdRefSet.Fields("Brand").Value & ""), 1, ProdSet.Fields("Codefield").Size)) & ""
                        ProdSet.Fields("Brand").Value = Trim(Mid(Trim(ProdRefSet.Fields("Brand").Value & ""), 1, ProdSet.Fields("Brand").Size)) & ""

                    End If

                    ' update PackSize ?
                    '--------------------------------
                    PackSizeOK = False
                    If chkUsePackSize.Checked Then
                        PackSizeOK = True
                    End If


                    ' Pack sizes are not taken from reference rows whose Status starts with "D" or
                    ' "O" unless the matching DTS or Orders box is ticked.
                    If chkDTSSupp.Checked = False And Trim(Mid(Trim(ProdRefSet.Fields("Status").Value & ""), 1, 1)) = "D" Then

                        PackSizeOK = False
                    End If

                    If chkORDSupp.Checked = False And Trim(Mid(Trim(ProdRefSet.Fields("Status").Value & ""), 1, 1)) = "O" Then

                        PackSizeOK = False
                    End If

                    If PackSizeOK Then
                        ' The ROUnitQty setting in PbsInfoSet picks the target column: UnitQty
                        ' when true, PackSize otherwise.
                        hasPackSize = CBool(Trim(PbsInfoSet.Fields("ROUnitQty").Value & ""))
                        If hasPackSize Then
                            ' The target is first cleared and only refilled for a pack size above
                            ' 1. A reference PackSize of "1" or blank therefore leaves it null,
                            ' while "12" is stored as "12".
                            ProdSet.Fields("UnitQty").Value = DBNull.Value
                            If Val(ProdRefSet.Fields("PackSize").Value & "") > 1 Then
                                ProdSet.Fields("UnitQty").Value = Trim(Mid(Trim(ProdRefSet.Fields("PackSize").Value & ""), 1, ProdSet.Fields("UnitQty").Size)) & ""

                            End If
                        Else
                            ProdSet.Fields("PackSize").Value = DBNull.Value
                            If Val(ProdRefSet.Fields("PackSize").Value & "") > 1 Then
                                ProdSet.Fields("PackSize").Value = Trim(Mid(Trim(ProdRefSet.Fields("PackSize").Value & ""), 1, ProdSet.Fields("PackSize").Size)) & ""

                            End If

                        End If

                    End If


                    '   Preferred Suppliers in PBS is updated with
                    '   suppliers obtained from DTS and/or Orders
                    '----------------------------------------------
                    found = False

                    ' Four tests must all pass before the preferred supplier is replaced: the
                    ' replace-all box is ticked, the current code does not start with "DSE", the
                    ' reference Status starts with "S", and the product is not marked
                    ' FixedSupplier.
                    If chkPrefSuppALL.Checked Then
                        found = True
                    End If

                    If UCase(Mid(Trim(ProdSet.Fields("PrefSupp").Value & ""), 1, 3)) = "DSE" Then
                        found = False
                    End If


                    If Trim(Mid(Trim(ProdRefSet.Fields("Status").Value & ""), 1, 1)) <> "S" Then
                        found = False
                    End If

                    If ProdSet.Fields("FixedSupplier").Value = True Then
                        found = False
                    End If

                    If found = True Then
                        If UCase(Trim(ProdSet.Fields("PrefSupp").Value & "")) <> UCase(txtPrefSupp.Text) Then

                            ' Before the preferred supplier is replaced, a non-blank old one moves
                            ' to PrefSupp2, unless PrefSupp2 already holds the new code. This
                            ' keeps the product's previous supplier as its second choice.
                            If Trim(ProdSet.Fields("PrefSupp").Value & "") > "" Then
                                If UCase(Trim(ProdSet.Fields("PrefSupp2").Value & "")) <> UCase(Trim(txtPrefSupp.Text)) Then
                                    ProdSet.Fields("PrefSupp2").Value = Mid(Trim(ProdSet.Fields("PrefSupp").Value & ""), 1, ProdSet.Fields("PrefSupp2").Size)
                                End If
                            End If
                            ProdSet.Fields("PrefSupp").Value = "" & Mid(UCase(txtPrefSupp.Text), 1, ProdSet.Fields("PrefSupp").Size) & ""
                            changedCnt = changedCnt + 1


                        End If
                    End If

                    If chkDTSSupp.Checked Then

                        ' For DTS-sourced rows, the supplier comes from the reference row's own
                        ' SupplierCode rather than the typed code. Codes not yet present in the
                        ' in-memory supplier table are added to the database first.
                        If Trim(Mid(Trim(ProdRefSet.Fields("Status").Value & ""), 1, 1)) = "D" Then
                            SupplierCode = Trim(ProdRefSet.Fields("SupplierCode").Value & "")
                            SuppliertoAdd = Share.dtPBSSuppliers.Rows.Find(SupplierCode)


                            If IsNothing(SuppliertoAdd) Then

                                AddSupplierToPBSdb(SupplierCode)
                            End If

                            ' update second preferred supplier when change of Pref Supp
                            If Trim(ProdSet.Fields("PrefSupp").Value & "") > "" Then
                                ' The old preferred supplier moves to PrefSupp2 unless either
                                ' field already holds the new code.
                                If Trim(ProdSet.Fields("PrefSupp2").Value & "") <> SupplierCode And UCase(Trim(ProdSet.Fields("PrefSupp").Value & "")) <> UCase(SupplierCode) Then
                                    ProdSet.Fields("PrefSupp2").Value = Mid(Trim(ProdSet.Fields("PrefSupp").Value & ""), 1, ProdSet.Fields("PrefSupp2").Size)
                                End If
                            End If
                            ' This replaces PrefSupp even when the checks above left it unchanged
                            ' or chose otherwise, so the DTS supplier wins over the earlier
                            ' choice.
                            ProdSet.Fields("PrefSupp").Value = "" & Mid(SupplierCode, 1, ProdSet.Fields("PrefSupp").Size) & ""

                        End If

                    End If

                    If chkORDSupp.Checked Then

                        If Trim(Mid(Trim(ProdRefSet.Fields("Status").Value & ""), 1, 1)) = "O" Then
                            SupplierCode = Trim(ProdRefSet.Fields("SupplierCode").Value & "")
                            ' Orders rows whose supplier code is "101270" are filed under the
                            ' typed preferred supplier instead. The same substitution is used for
                            ' the cost check and the ProdAlt record below.
                            If SupplierCode = "101270" Then
                                SupplierCode = UCase(txtPrefSupp.Text)
                            End If

                            SuppliertoAdd = Share.dtPBSSuppliers.Rows.Find(SupplierCode)

                            If IsNothing(SuppliertoAdd) Then

                                AddSupplierToPBSdb(SupplierCode)
                            End If

                            ' update second preferred supplier when change of Pref Supp
                            If Trim(ProdSet.Fields("PrefSupp").Value & "") > "" Then
                                If Trim(ProdSet.Fields("PrefSupp2").Value & "") <> SupplierCode And UCase(Trim(ProdSet.Fields("PrefSupp").Value & "")) <> UCase(SupplierCode) Then
                                    ProdSet.Fields("PrefSupp2").Value = Mid(Trim(ProdSet.Fields("PrefSupp").Value & ""), 1, ProdSet.Fields("PrefSupp2").Size)
                                End If
                            End If
                            ' When both DTS and Orders are ticked, only one branch can apply,
                            ' because a Status starts with either "D" or "O".
                            ProdSet.Fields("PrefSupp").Value = "" & Mid(SupplierCode, 1, ProdSet.Fields("PrefSupp").Size) & ""

                        End If

                    End If

                    ' Update CurrCost

                    getCost = False
                    If chkCurrCost.Checked Then
                        getCost = True
                    End If

                    ' The cost is copied only when the product's preferred supplier, after all the
                    ' changes above, equals the reference row's supplier, and FixFOB is not set.
                    SupplierCode = Trim(ProdRefSet.Fields("SupplierCode").Value & "")
                    If SupplierCode = "101270" Then
                        SupplierCode = UCase(txtPrefSupp.Text)
                    End If

                    If UCase((Trim(ProdSet.Fields("PrefSupp").Value & ""))) <> UCase(SupplierCode) Then
                        getCost = False
                    End If
                    If ProdSet.Fields("FixFOB").Value = True Then
                        getCost = False
                    End If

                    If getCost Then

                        ' OldCurrCost is overwritten on every cost update, even when the cost does
                        ' not change. After a run with an unchanged cost, OldCurrCost therefore
                        ' equals CurrCost.
                        ProdSet.Fields("OldCurrCost").Value = Val(ProdSet.Fields("CurrCost").Value & "")
                        If Val(ProdSet.Fields("CurrCost").Value & "") <> Val(ProdRefSet.Fields("Cost").Value & "") Then
                            ProdSet.Fields("CurrCost").Value = Val(ProdRefSet.Fields("Cost").Value & "")
                        End If
                    End If

                    ' update BarCode for stock item
                    ' if BarCode is blank

                    If Trim(ProdSet.Fields("BarCode").Value & "") = "" Then
                        ' An existing barcode is never overwritten here; only blank ones are
                        ' filled from the reference row.
                        ProdSet.Fields("BarCode").Value = Mid(Trim(ProdRefSet.Fields("BarCode").Value & ""), 1, ProdSet.Fields("BarCode").Size)
                    End If

                    ' Update SupplierGrpCode field from SubCategory

                    ProdSet.Fields("SupplierGrpCode").Value = Mid(Trim(ProdRefSet.Fields("SubCategory").Value & ""), 1, ProdSet.Fields("SupplierGrpCode").Size)

                    ' Update LastModified

                    ProdSet.Fields("LastModified").Value = Now.Date

                    ' save changes
                    UpdateRec(ProdSet)

                    '**************************************************
                    ' update ProdAlt record
                    If chkUpdateAltF7.Checked Then
                        SupplierCode = Trim(ProdRefSet.Fields("SupplierCode").Value & "")
                        If SupplierCode = "101270" Then
                            SupplierCode = UCase(txtPrefSupp.Text)
                        End If

                        ' ProdAltSet rows are keyed by product part plus supplier code. An
                        ' existing row is edited and a missing one is added, so repeated runs
                        ' update one row per supplier instead of adding duplicates.
                        ProdAltSet.Seek("=", ProdSet.Fields("Part").Value, SupplierCode)
                        If Not ProdAltSet.NoMatch Then
                            EditRec(ProdAltSet)
                        Else
                            AddNewRec(ProdAltSet)

                        End If
                        ProdAltSet.Fields("SuppProd").Value = Mid(Trim(ProdSet.Fields("Part").Value & ""), 1, ProdAltSet.Fields("SuppProd").Size)
                        ProdAltSet.Fields("SuppPart").Value = Mid(Trim(ProdRefSet.Fields("Part").Value & ""), 1, ProdAltSet.Fields("SuppPart").Size)
                        ProdAltSet.Fields("SuppCode").Value = Mid(Trim(SupplierCode), 1, ProdAltSet.Fields("SuppCode").Size)
                        ' A blank reference barcode keeps any SuppBcode the alternate row already
                        ' has.
                        If Trim(ProdRefSet.Fields("BarCode").Value & "") > "" Then
                            ProdAltSet.Fields("SuppBcode").Value = Mid(Trim(ProdRefSet.Fields("BarCode").Value & ""), 1, ProdAltSet.Fields("SuppBcode").Size)
                        End If
                        ' SuppFob follows the same CurrCost and FixFOB rules as the product cost,
                        ' while RefPrice is always refreshed.
                        If chkCurrCost.Checked Then
                            If ProdSet.Fields("FixFOB").Value = False Then
                                ProdAltSet.Fields("SuppFob").Value = Val(ProdRefSet.Fields("Cost").Value & "")
                            End If
                        End If
                        ProdAltSet.Fields("RefPrice").Value = Val(ProdRefSet.Fields("PriceA").Value & "")

                        ProdAltSet.Fields("LastModified").Value = Now.Date

                        UpdateRec(ProdAltSet)
                    End If

                    ' Update M2PerPallet with new PartNr, if changed
                    changedPartNr = False
                    ' Part-number changes are only considered for products with a non-blank
                    ' M2PerBox.
                    If chkChangePart.Checked Then

                        If Trim(ProdSet.Fields("M2PerBox").Value & "") > "" Then
                            ' When the reference carries a different non-blank barcode, the
                            ' product's current part and old barcode are saved in an "AB S/S"
                            ' ProdAlt row. The product then takes the reference barcode. Setting
                            ' changedPartNr stops a second "AB S/S" write below.
                            If Trim(ProdSet.Fields("Barcode").Value & "") <> Trim(ProdRefSet.Fields("Barcode").Value & "") And Trim(ProdRefSet.Fields("Barcode").Value & "") > "" Then
                                SupplierCode = "AB S/S"
                                ProdAltSet.Seek("=", ProdSet.Fields("Part").Value, SupplierCode)

                                If Not ProdAltSet.NoMatch Then
                                    EditRec(ProdAltSet)
                                Else
                                    AddNewRec(ProdAltSet)

                                End If

                                ProdAltSet.Fields("SuppProd").Value = Mid(Trim(ProdSet.Fields("Part").Value & ""), 1, ProdAltSet.Fields("SuppProd").Size)
                                ProdAltSet.Fields("SuppPart").Value = Mid(Trim(ProdSet.Fields("Part").Value & ""), 1, ProdAltSet.Fields("SuppPart").Size)
                                ProdAltSet.Fields("SuppCode").Value = Mid(Trim(SupplierCode), 1, ProdAltSet.Fields("SuppCode").Size)
                                If Trim(ProdSet.Fields("BarCode").Value & "") > "" Then
                                    ProdAltSet.Fields("SuppBcode").Value = Mid(Trim(ProdSet.Fields("BarCode").Value & ""), 1, ProdAltSet.Fields("SuppBcode").Size)
                                End If

                                ProdAltSet.Fields("SuppFob").Value = Val(ProdRefSet.Fields("Cost").Value & "")
                                ProdAltSet.Fields("RefPrice").Value = Val(ProdRefSet.Fields("PriceA").Value & "")

                                ProdAltSet.Fields("LastModified").Value = Now.Date
                                changedPartNr = True

                                UpdateRec(ProdAltSet)
                                ' ProdSet was already committed above, so a fresh edit is needed
                                ' to store the new barcode.
                                EditRec(ProdSet)
                                ProdSet.Fields("Barcode").Value = Trim(ProdRefSet.Fields("Barcode").Value & "")
                                ProdSet.Fields("PriceUpdated").Value = Today.ToShortDateString
                                UpdateRec(ProdSet)

                            End If
                            ' Part numbers are compared in compressed form, so products whose
                            ' parts differ only in what fnCompressPart removes are left alone.
                            If fnCompressPart(ProdSet.Fields("Part").Value & "") <> fnCompressPart(ProdRefSet.Fields("Part").Value & "") Then
                                ' A product named as the reference part plus "-" and the first
                                ' three letters of its brand is treated as already renamed. With
                                ' reference part "X100" and brand "Acme", "X100-Acm" matches and
                                ' no "AB S/S" row is written.
                                If Trim(ProdSet.Fields("Part").Value & "") = Trim(ProdRefSet.Fields("Part").Value & "") & "-" & Mid(Trim(ProdSet.Fields("Brand").Value & ""), 1, 3) Then
                                    changedPartNr = True
                                End If
                                If Not changedPartNr Then
                                    SupplierCode = "AB S/S"
                                    ProdAltSet.Seek("=", ProdSet.Fields("Part").Value, SupplierCode)

                                    If Not ProdAltSet.NoMatch Then
                                        EditRec(ProdAltSet)
                                    Else
                                        AddNewRec(ProdAltSet)

                                    End If

                                    ProdAltSet.Fields("SuppProd").Value = Mid(Trim(ProdSet.Fields("Part").Value & ""), 1, ProdAltSet.Fields("SuppProd").Size)
                                    ProdAltSet.Fields("SuppPart").Value = Mid(Trim(ProdSet.Fields("Part").Value & ""), 1, ProdAltSet.Fields("SuppPart").Size)
                                    ProdAltSet.Fields("SuppCode").Value = Mid(Trim(SupplierCode), 1, ProdAltSet.Fields("SuppCode").Size)
                                    If Trim(ProdSet.Fields("BarCode").Value & "") > "" Then
                                        ProdAltSet.Fields("SuppBcode").Value = Mid(Trim(ProdSet.Fields("BarCode").Value & ""), 1, ProdAltSet.Fields("SuppBcode").Size)
                                    End If

                                    ProdAltSet.Fields("SuppFob").Value = Val(ProdRefSet.Fields("Cost").Value & "")
                                    ProdAltSet.Fields("RefPrice").Value = Val(ProdRefSet.Fields("PriceA").Value & "")

                                    ProdAltSet.Fields("LastModified").Value = Now.Date
                                    UpdateRec(ProdAltSet)
                                End If

                                rst.Index = "Part"
                                ' The rename runs only if no Product row already has the reference
                                ' part number, which prevents a duplicate part.
                                rst.Seek("=", ProdRefSet.Fields("Part").Value)
                                If rst.NoMatch Then
                                    EditRec(ProdSet)
                                    ' The current part number is saved in M2PerPallet before
                                    ' changePartNumber is asked to rename it to the reference
                                    ' part.
                                    ProdSet.Fields("M2PerPallet").Value = Trim(ProdSet.Fields("Part").Value & "")
                                    ProdSet.Fields("PriceUpdated").Value = Today.ToShortDateString
                                    UpdateRec(ProdSet)
                                    Result = NetObj.changePartNumber(ProdSet.Fields("Part").Value, ProdRefSet.Fields("Part").Value, False, Share.DbLocation, "", False, "")
                                End If

                            End If
                        End If
                    End If

                End If

            Catch ex As Exception
                ' In unattended runs the first error is logged and ends the loop. Interactively,
                ' the user chooses whether to continue, and answering No ends it.
                If AutoStart Then
                    WriteAction("UpdateProducts: " & ex.Message, True)
                    Valid = False
                Else

                    If MsgBox("Line: " & Str(LineCnt) & " -  Part: " & PartName & " - " & ex.Message & ". Continue ?", MsgBoxStyle.YesNo, "Error...") = MsgBoxResult.No Then
                        Valid = False

                    End If
                End If
                Application.DoEvents()
            End Try
            ' MoveNext sits outside the Try, so a row that raised an error is skipped and
            ' processing moves on to the next row.
            ProdSet.MoveNext()
        End While

        If AutoStart Then
            ' Unattended runs log how many rows were read, including rows that raised errors.
            WriteAction("UpdateProducts: " & Str(LineCnt), False)
        End If

        ' Only the extra Product table recordset opened at the start is closed here; ProdSet,
        ' ProdRefSet and ProdAltSet stay open.
        rst.Close()
        txtCurrentProcess.BackColor = Color.Gainsboro
        txtCurrentProcess.ForeColor = Color.Black
        Application.DoEvents()

    End Sub

End Class
