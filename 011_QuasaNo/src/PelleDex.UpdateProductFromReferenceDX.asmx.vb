' Updates the product table in pbs.mdb from the manufacturer reference table in pbsref.mdb, for
' one manufacturer code and one batch at a time. Products are read in Part order, and each one is
' matched to a reference row by part code and then, if the options allow, by barcode or by
' alternate-supplier codes. The matched row supplies costs, prices, pack size and descriptive
' fields, each controlled by its own flag in the encoded option string. After the batch, the
' posting counter in BusInfo is incremented and the call is written to the post log. The return
' value is the Part to resume from, an empty string when the batch is done, or "!" plus a message
' on error.
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Web.Mail
Imports Microsoft.Office.Interop.Access
Imports Microsoft.Office.Interop.Access.Dao
Imports System.Data.OleDb
Imports System.Data.Sql
Imports System.Data.SqlClient
Imports System.IO.Compression
Imports Microsoft.Reporting.WebForms
Imports GemBox.Spreadsheet
Imports WSForLookupTables


Partial Public Class JalneRio


    ''' <summary>
    ''' Returns the Part of the first unprocessed row when the batch is cut off, so the caller can
    ''' pass it back as fromPart. The query includes Part &gt;= fromPart, so that row is processed
    ''' first in the next call. It returns "" when fewer than maxRecords products were selected, and
    ''' "!" followed by the error text on failure, so callers tell the three results apart by
    ''' emptiness and a leading "!".
    ''' </summary>
    Private Function UpdateProductFromReferenceDX(ByVal dbLocation As String, ByVal maxRecords As Integer, ByVal fromPart As String, ByVal mfgCode As String, ByVal updateProdDX As String) As String
        Dim DB As Microsoft.Office.Interop.Access.Dao.Database = Nothing
        Dim DBREF As Microsoft.Office.Interop.Access.Dao.Database = Nothing
        Try
            ' Both databases live in the same dbLocation folder. DB stays open after the loop for
            ' the BusInfo counter, while DBREF is closed as soon as the loop ends.
            DB = DBEngine.OpenDatabase(dbLocation & "\pbs.mdb")
            DBREF = DBEngine.OpenDatabase(dbLocation & "\pbsref.mdb")
            ' Info supplies PbsDate and PBSInfo supplies ROUnitQty. Both are read from whichever
            ' row each table-type recordset is on when opened, and every date stamp below uses
            ' PbsDate rather than the clock.
            Dim InfoTbl As Microsoft.Office.Interop.Access.Dao.Recordset = DB.OpenRecordset("Info")
            Dim PBSInfoTbl As Microsoft.Office.Interop.Access.Dao.Recordset = DB.OpenRecordset("PBSInfo")
            Dim ProdAltTbl As Microsoft.Office.Interop.Access.Dao.Recordset = DB.OpenRecordset("ProdAlt")
            ' Seek on ProdSupp takes (product part, supplier code), matching the later seeks with
            ' mfgCode and with the literal "#AAPI".
            ProdAltTbl.Index = "ProdSupp"
            Dim RefPartTbl As Microsoft.Office.Interop.Access.Dao.Recordset = DBREF.OpenRecordset("refpart")
            ' MfgPart is keyed on (manufacturer, part) and MfgBarCode on (manufacturer, barcode).
            ' The loop swaps between them and restores MfgPart before each part-code seek.
            RefPartTbl.Index = "MfgPart"
            ' Single quotes in the text values are doubled so they stay inside the SQL literals.
            ' Ordering by Part is what makes the fromPart resume point work, because a resumed
            ' batch starts at the returned Part and continues upward.
            Dim qry As String = "Select top " & Str(maxRecords) & " * from Product where PrefSupp = '" & Replace(mfgCode, "'", "''") & "'"
            If fromPart > "" Then qry = qry & " and Part >='" & Replace(fromPart, "'", "''") & "'"
            qry = qry & " Order By Part "
            Dim ProdTbl As Microsoft.Office.Interop.Access.Dao.Recordset = DB.OpenRecordset(qry)
            Dim PBSDate As Date = InfoTbl.Fields("PbsDate").Value
            ' The incoming option string escapes three control characters as two-character
            ' sequences, and these lines turn them back. "~~" is replaced first, so in "~~|" the
            ' first two characters are consumed and the "|" is left as plain text.
            Dim rev As String = Chr(149)
            Dim sep As String = Chr(151)
            Dim rsl As String = Chr(155)
            Dim updateStr As String = updateProdDX
            updateStr = updateStr.Replace("~~", rev)
            updateStr = updateStr.Replace("~_", sep)
            updateStr = updateStr.Replace("~|", rsl)
            ' The options are split into entries on the character restored from "~|", and each
            ' flag below is looked up in these entries by name through getO.
            Dim xupdate() As String = updateStr.Split(rsl)
            ' Each flag is on only when Val reads the looked-up value as nonzero. Text that Val
            ' reads as zero, including non-numeric text, leaves the flag off.
            Dim UpdatePriceA As Boolean = Val(getO(xupdate, 1, "UpdatePriceA")) <> 0
            Dim UpdatePriceB As Boolean = Val(getO(xupdate, 1, "UpdatePriceB")) <> 0
            Dim UpdatePriceC As Boolean = Val(getO(xupdate, 1, "UpdatePriceC")) <> 0
            Dim UpdatePriceD As Boolean = Val(getO(xupdate, 1, "UpdatePriceD")) <> 0
            Dim UpdatePriceE As Boolean = Val(getO(xupdate, 1, "UpdatePriceE")) <> 0
            Dim UpdatePriceF As Boolean = Val(getO(xupdate, 1, "UpdatePriceF")) <> 0
            Dim UpdateCurrCost As Boolean = Val(getO(xupdate, 1, "UpdateCurrCost")) <> 0
            Dim UpdatePackSize As Boolean = Val(getO(xupdate, 1, "UpdatePackSize")) <> 0
            Dim UpdateProductBarcode As Boolean = Val(getO(xupdate, 1, "UpdateProductBarcode")) <> 0
            Dim UpdateProductGrpCode As Boolean = Val(getO(xupdate, 1, "UpdateProductGrpCode")) <> 0
            Dim UpdateProductSubGroup As Boolean = Val(getO(xupdate, 1, "UpdateProductSubGroup")) <> 0
            Dim UpdateBrand As Boolean = Val(getO(xupdate, 1, "UpdateBrand")) <> 0
            Dim UpdateMarkup As Boolean = Val(getO(xupdate, 1, "UpdateMarkup")) <> 0
            Dim UpdatePriceLvl As Boolean = Val(getO(xupdate, 1, "UpdatePriceLvl")) <> 0
            Dim SearchAltSupplier As Boolean = Val(getO(xupdate, 1, "SearchAltSupplier")) <> 0
            Dim SearchByProdBarcode As Boolean = Val(getO(xupdate, 1, "SearchByProdBarcode")) <> 0
            Dim SearchByAltBarcode As Boolean = Val(getO(xupdate, 1, "SearchByAltBarcode")) <> 0
            Dim UpdateFuturePrices As Boolean = Val(getO(xupdate, 1, "UpdateFuturePrices")) <> 0
            Dim UpdateFixedPriceProducts As Boolean = Val(getO(xupdate, 1, "UpdateFixedPriceProducts")) <> 0
            Dim DivideCostPriceByPackSize As Boolean = Val(getO(xupdate, 1, "DivideCostPriceByPackSize")) <> 0
            Dim DivideSellingPriceByPackSize As Boolean = Val(getO(xupdate, 1, "DivideSellingPriceByPackSize")) <> 0
            Dim UseProdPackSizeNotRefPackSize As Boolean = Val(getO(xupdate, 1, "UsePackSizeFromProductNotReference")) <> 0
            ' This numeric threshold changes how prices are compared. For price A, a value of 0.05
            ' or more switches to increase-only mode. For prices B to F, any value other than 0
            ' requires the reference price to exceed the current one by at least this amount.
            Dim UpdateOnlyWherePriceAIncreaseGreaterThan As Double = Val(getO(xupdate, 1, "UpdateOnlyWherePriceAIncreaseGreaterThan"))
            Dim UpdateDescription As Boolean = Val(getO(xupdate, 1, "UpdateDescription")) <> 0
            Dim UpdateOEM As Boolean = Val(getO(xupdate, 1, "UpdateOEM")) <> 0
            Dim UpdateAAPI As Boolean = Val(getO(xupdate, 1, "UpdateAAPI")) <> 0

            Dim xProdUpd As Integer = 0
            Dim xProdUpdOld As Integer = 0
            Dim xBatchUpdOld As Integer = 0
            Dim supplierProdCode As String = ""
            Dim packsize As Single = 1
            Dim newPackSize As Single = 1
            Dim divBy As Single = 1
            Dim tabLook As Integer = 0
            Dim OEM As String = ""
            Dim recordCount As Integer = 0
            Dim startpart As String = ""

            ' An empty selection skips the loop entirely, so startpart stays "" and the call
            ' reports a finished batch.
            If ProdTbl.RecordCount > 0 Then
                ProdTbl.MoveFirst()
                Do While Not ProdTbl.EOF

                    recordCount = recordCount + 1
                    ' Only maxRecords - 1 rows are updated per call. When the counter reaches
                    ' maxRecords, that row's Part becomes the resume point and the loop stops
                    ' before processing it. For example, with maxRecords 100, rows 1 to 99 are
                    ' updated and row 100's Part is returned.
                    If recordCount >= maxRecords Then
                        startpart = Trim(ProdTbl.Fields("Part").Value & "")
                        Exit Do
                    End If

                    supplierProdCode = Trim(ProdTbl.Fields("Part").Value & "")
                    ' Any text from the first Chr(160) onward is dropped from the part code before
                    ' it is used as a lookup key. For example, "AB12" followed by Chr(160) and "X"
                    ' becomes "AB12".
                    tabLook = InStr(supplierProdCode, Chr(160))
                    If tabLook > 0 Then
                        supplierProdCode = Mid(supplierProdCode, 1, tabLook - 1)
                    End If

                    OEM = ""
                    If InStr(ProdTbl.Fields("OEM").Value & "", "TAS") > 0 Then OEM = Trim(ProdTbl.Fields("OEM").Value & "")
                    If OEM = "" Then OEM = supplierProdCode

                    ' A previous product's barcode search may have left the index on MfgBarCode,
                    ' so it is reset before seeking by part code.
                    If RefPartTbl.Index <> "MfgPart" Then RefPartTbl.Index = "MfgPart"
                    RefPartTbl.Seek("=", mfgCode, supplierProdCode)

                    ' The fallbacks run in a fixed order: product barcode, then the alternate
                    ' supplier part, then the alternate supplier barcode. Each runs only while
                    ' NoMatch is still set, so the first successful seek wins. If a fallback is
                    ' disabled or its value is unusable, NoMatch keeps the result of the previous
                    ' seek.
                    If RefPartTbl.NoMatch Then
                        If SearchByProdBarcode And isBarcode(ProdTbl.Fields("BarCode").Value & "") Then
                            RefPartTbl.Index = "MfgBarCode"
                            RefPartTbl.Seek("=", mfgCode, ProdTbl.Fields("BarCode").Value)
                        End If
                    End If

                    If RefPartTbl.NoMatch Then
                        If SearchAltSupplier Then
                            ' This looks for this product's alternate-supplier row under the same
                            ' manufacturer code. An alternate part shorter than two characters
                            ' after trimming is not used as a key.
                            ProdAltTbl.Seek("=", supplierProdCode, mfgCode)
                            If Not ProdAltTbl.NoMatch Then
                                If Len(Trim(ProdAltTbl.Fields("SuppPart").Value & "")) >= 2 Then

                                    ' The product-barcode step above may have switched to
                                    ' MfgBarCode, so MfgPart is restored before seeking the
                                    ' alternate part code.
                                    If RefPartTbl.Index <> "MfgPart" Then RefPartTbl.Index = "MfgPart"
                                    RefPartTbl.Seek("=", mfgCode, Trim(ProdAltTbl.Fields("SuppPart").Value & ""))

                                End If
                            End If
                        End If
                    End If

                    If RefPartTbl.NoMatch Then
                        If SearchByAltBarcode Then
                            ProdAltTbl.Seek("=", supplierProdCode, mfgCode)
                            If Not ProdAltTbl.NoMatch Then
                                If isBarcode(Trim(ProdAltTbl.Fields("SuppBCode").Value & "")) Then

                                    RefPartTbl.Index = "MfgBarCode"
                                    RefPartTbl.Seek("=", mfgCode, Trim(ProdAltTbl.Fields("SuppBCode").Value & ""))

                                End If
                            End If
                        End If
                    End If

                    ' Everything below runs only for products that found a reference row. Products
                    ' without a match are left untouched and are not stamped.
                    If Not RefPartTbl.NoMatch Then
                        ' Val turns an empty or non-numeric pack size into 0. The clamp further
                        ' down then makes it 1, so divisions below never use zero.
                        packsize = Val(RefPartTbl.Fields("PackSize").Value & "")
                        If UseProdPackSizeNotRefPackSize = True Then
                            ' ROUnitQty chooses which product column holds the pack size. The same
                            ' choice decides which column the pack-size update writes, so reads
                            ' and writes stay on one field.
                            If PBSInfoTbl.Fields("ROUnitQty").Value = False Then
                                packsize = Val(ProdTbl.Fields("PackSize").Value & "")
                            Else
                                packsize = Val(ProdTbl.Fields("UnitQty").Value & "")
                            End If
                        End If
                        If packsize < 1 Then packsize = 1
                        ' divBy applies only to selling prices and newPackSize only to cost, so
                        ' the two divisions are independent. For example, with packsize 12 and
                        ' only DivideCostPriceByPackSize set, a reference cost of 24 gives
                        ' CurrCost 2, while prices are divided by 1.
                        If DivideSellingPriceByPackSize Then
                            divBy = packsize
                        Else
                            divBy = 1
                        End If
                        If DivideCostPriceByPackSize Then
                            newPackSize = packsize
                        Else
                            newPackSize = 1
                        End If


                        ' A pack size of 1, which includes any value clamped up to 1, is never
                        ' written back.
                        If UpdatePackSize And packsize > 1 Then
                            EditRec(ProdTbl)
                            If PBSInfoTbl.Fields("ROUnitQty").Value = False Then
                                ProdTbl.Fields("PackSize").Value = packsize
                            Else
                                ProdTbl.Fields("UnitQty").Value = packsize
                            End If
                            UpdateRec(ProdTbl)
                        End If

                        ' Manual kits are never re-costed, and fixed-price products are re-costed
                        ' only when UpdateFixedPriceProducts is set. A reference cost of zero or
                        ' less leaves the product unchanged.
                        If UpdateCurrCost And ProdTbl.Fields("Kitmanual").Value = False And (ProdTbl.Fields("FixPrice").Value = False Or UpdateFixedPriceProducts) Then
                            If Val(RefPartTbl.Fields("Cost").Value & "") > 0 Then
                                EditRec(ProdTbl)
                                ' The three change flags are cleared on every re-cost, so an
                                ' earlier run's flags do not survive. Only CostChanged can be set
                                ' again here; price A handling below may set PriceAChanged and
                                ' LabelRequired again.
                                ProdTbl.Fields("CostChanged").Value = 0
                                ProdTbl.Fields("LabelRequired").Value = 0
                                ProdTbl.Fields("PriceAChanged").Value = 0
                                ProdTbl.Fields("OldCurrCost").Value = Val(ProdTbl.Fields("CurrCost").Value & "")
                                ProdTbl.Fields("CurrCost").Value = Val(RefPartTbl.Fields("Cost").Value & "") / newPackSize
                                ' A cost is flagged as changed only when it moves by 0.05 or more.
                                ' For example, 10.00 to 10.04 is stored but not flagged, while
                                ' 10.00 to 10.05 is flagged. The -1 written is the Access value
                                ' for True.
                                If Math.Abs(Val(ProdTbl.Fields("CurrCost").Value & "") - Val(ProdTbl.Fields("OldCurrCost").Value & "")) >= 0.05 Then
                                    ProdTbl.Fields("CostChanged").Value = -1
                                End If
                                ProdTbl.Fields("LastModified").Value = PBSDate
                                ProdTbl.Fields("LastRefDate").Value = PBSDate
                                ProdTbl.Fields("LastRefSupplier").Value = Trim(mfgCode)
                                UpdateRec(ProdTbl)
                            End If
                        End If

                        ' The record is written even when neither branch changes a price, because
                        ' PriceAChanged is cleared to 0 in every case.
                        If UpdatePriceA And Val(RefPartTbl.Fields("PriceA").Value & "") > 0 And (ProdTbl.Fields("FixPrice").Value = False Or UpdateFixedPriceProducts) Then

                            EditRec(ProdTbl)
                            ProdTbl.Fields("PriceAChanged").Value = 0
                            ' Increase-only mode compares the undivided reference PriceA with the
                            ' current Price1. For example, with threshold 1.00 and Price1 10.00, a
                            ' reference price of 10.50 is skipped and 11.20 is applied, with 11.20
                            ' / divBy stored.
                            If UpdateOnlyWherePriceAIncreaseGreaterThan >= 0.05 Then
                                If Val(RefPartTbl.Fields("PriceA").Value & "") - Val(ProdTbl.Fields("Price1").Value & "") >= UpdateOnlyWherePriceAIncreaseGreaterThan Then
                                    ' With future prices on, only Future1 is set. Price1 and
                                    ' OldPrice1 keep their current values, and PriceUpdated and
                                    ' PriceAChanged are still stamped.
                                    If Not UpdateFuturePrices Then
                                        ProdTbl.Fields("OldPrice1").Value = Val(ProdTbl.Fields("Price1").Value & "")
                                        ProdTbl.Fields("Price1").Value = Val(RefPartTbl.Fields("PriceA").Value & "") / divBy
                                    Else
                                        ProdTbl.Fields("Future1").Value = Val(RefPartTbl.Fields("PriceA").Value & "") / divBy
                                    End If
                                    ProdTbl.Fields("PriceUpdated").Value = PBSDate
                                    ' A label is requested only for products whose labretail flag
                                    ' is set.
                                    If ProdTbl.Fields("labretail").Value = True Then
                                        ProdTbl.Fields("LabelRequired").Value = -1
                                    End If
                                    ProdTbl.Fields("PriceAChanged").Value = -1
                                    ProdTbl.Fields("LastModified").Value = PBSDate
                                    ProdTbl.Fields("LastRefDate").Value = PBSDate
                                    ProdTbl.Fields("LastRefSupplier").Value = Trim(mfgCode)
                                End If
                            Else
                                ' Without a threshold, price A changes only when it differs from
                                ' Price1 by 0.05 or more, in either direction. The comparison uses
                                ' the undivided reference price, while the stored value is divided
                                ' by divBy.
                                If Math.Abs(Val(ProdTbl.Fields("Price1").Value & "") - Val(RefPartTbl.Fields("PriceA").Value & "")) >= 0.05 Then
                                    If Not UpdateFuturePrices Then
                                        ProdTbl.Fields("OldPrice1").Value = Val(ProdTbl.Fields("Price1").Value & "")
                                        ProdTbl.Fields("Price1").Value = Val(RefPartTbl.Fields("PriceA").Value & "") / divBy
                                    Else
                                        ProdTbl.Fields("Future1").Value = Val(RefPartTbl.Fields("PriceA").Value & "") / divBy
                                    End If
                                    ProdTbl.Fields("PriceUpdated").Value = PBSDate
                                    If ProdTbl.Fields("labretail").Value = True Then
                                        ProdTbl.Fields("LabelRequired").Value = -1
                                    End If
                                    ProdTbl.Fields("PriceAChanged").Value = -1
                                    ProdTbl.Fields("LastModified").Value = PBSDate
                                    ProdTbl.Fields("LastRefDate").Value = PBSDate
                                    ProdTbl.Fields("LastRefSupplier").Value = Trim(mfgCode)
                                End If
                            End If
                            UpdateRec(ProdTbl)
                        End If

                        ' This block runs for every matched product that is not fixed-price, or
                        ' for all matched products when UpdateFixedPriceProducts is set, even with
                        ' all price flags off. Such products therefore always get the three
                        ' reference stamps.
                        If ProdTbl.Fields("FixPrice").Value = False Or UpdateFixedPriceProducts Then
                            EditRec(ProdTbl)
                            If Not UpdateFuturePrices Then
                                ' A threshold of 0 updates B to F unconditionally. Any other
                                ' value, including values below 0.05 that price A ignores,
                                ' requires the reference price to exceed the current one by at
                                ' least that amount. A reference price of zero or less is never
                                ' written.
                                If UpdatePriceB And (UpdateOnlyWherePriceAIncreaseGreaterThan = 0 Or Val(RefPartTbl.Fields("PriceB").Value & "") - Val(ProdTbl.Fields("Price2").Value & "") >= UpdateOnlyWherePriceAIncreaseGreaterThan) Then
                                    If Val(RefPartTbl.Fields("PriceB").Value & "") > 0 Then ProdTbl.Fields("Price2").Value = Val(RefPartTbl.Fields("PriceB").Value & "") / divBy
                                End If
                                If UpdatePriceC And (UpdateOnlyWherePriceAIncreaseGreaterThan = 0 Or Val(RefPartTbl.Fields("PriceC").Value & "") - Val(ProdTbl.Fields("Price3").Value & "") >= UpdateOnlyWherePriceAIncreaseGreaterThan) Then
                                    If Val(RefPartTbl.Fields("PriceC").Value & "") > 0 Then ProdTbl.Fields("Price3").Value = Val(RefPartTbl.Fields("PriceC").Value & "") / divBy
                                End If
                                If UpdatePriceD And (UpdateOnlyWherePriceAIncreaseGreaterThan = 0 Or Val(RefPartTbl.Fields("PriceD").Value & "") - Val(ProdTbl.Fields("Price4").Value & "") >= UpdateOnlyWherePriceAIncreaseGreaterThan) Then
                                    If Val(RefPartTbl.Fields("PriceD").Value & "") > 0 Then ProdTbl.Fields("Price4").Value = Val(RefPartTbl.Fields("PriceD").Value & "") / divBy
                                End If
                                If UpdatePriceE And (UpdateOnlyWherePriceAIncreaseGreaterThan = 0 Or Val(RefPartTbl.Fields("PriceE").Value & "") - Val(ProdTbl.Fields("Price5").Value & "") >= UpdateOnlyWherePriceAIncreaseGreaterThan) Then
                                    If Val(RefPartTbl.Fields("PriceE").Value & "") > 0 Then ProdTbl.Fields("Price5").Value = Val(RefPartTbl.Fields("PriceE").Value & "") / divBy
                                End If
                                If UpdatePriceF And (UpdateOnlyWherePriceAIncreaseGreaterThan = 0 Or Val(RefPartTbl.Fields("PriceF").Value & "") - Val(ProdTbl.Fields("Price6").Value & "") >= UpdateOnlyWherePriceAIncreaseGreaterThan) Then
                                    If Val(RefPartTbl.Fields("PriceF").Value & "") > 0 Then ProdTbl.Fields("Price6").Value = Val(RefPartTbl.Fields("PriceF").Value & "") / divBy
                                End If
                            Else
                                ' In future-price mode, Future1 is written here again, with the
                                ' same threshold rule used for B to F. Future2 to Future6 ignore
                                ' the threshold and need only a positive reference price.
                                If UpdatePriceA And (UpdateOnlyWherePriceAIncreaseGreaterThan = 0 Or Val(RefPartTbl.Fields("PriceA").Value & "") - Val(ProdTbl.Fields("Price1").Value & "") >= UpdateOnlyWherePriceAIncreaseGreaterThan) And Val(RefPartTbl.Fields("PriceA").Value & "") > 0 Then ProdTbl.Fields("Future1").Value = Val(RefPartTbl.Fields("PriceA").Value & "") / divBy
                                If UpdatePriceB And Val(RefPartTbl.Fields("PriceB").Value & "") > 0 Then ProdTbl.Fields("Future2").Value = Val(RefPartTbl.Fields("PriceB").Value & "") / divBy
                                If UpdatePriceC And Val(RefPartTbl.Fields("PriceC").Value & "") > 0 Then ProdTbl.Fields("Future3").Value = Val(RefPartTbl.Fields("PriceC").Value & "") / divBy
                                If UpdatePriceD And Val(RefPartTbl.Fields("PriceD").Value & "") > 0 Then ProdTbl.Fields("Future4").Value = Val(RefPartTbl.Fields("PriceD").Value & "") / divBy
                                If UpdatePriceE And Val(RefPartTbl.Fields("PriceE").Value & "") > 0 Then ProdTbl.Fields("Future5").Value = Val(RefPartTbl.Fields("PriceE").Value & "") / divBy
                                If UpdatePriceF And Val(RefPartTbl.Fields("PriceF").Value & "") > 0 Then ProdTbl.Fields("Future6").Value = Val(RefPartTbl.Fields("PriceF").Value & "") / divBy
                            End If
                            ProdTbl.Fields("LastModified").Value = PBSDate
                            ProdTbl.Fields("LastRefDate").Value = PBSDate
                            ProdTbl.Fields("LastRefSupplier").Value = Trim(mfgCode)
                            UpdateRec(ProdTbl)
                        End If

                        xProdUpd = xProdUpd + 1

                        ' isBarcode decides whether the reference barcode is acceptable. A
                        ' rejected value leaves the product's barcode unchanged and the record
                        ' unstamped.
                        If UpdateProductBarcode Then
                            If isBarcode(RefPartTbl.Fields("BarCode").Value & "") Then
                                EditRec(ProdTbl)
                                ProdTbl.Fields("Barcode").Value = RefPartTbl.Fields("BarCode").Value & ""
                                ProdTbl.Fields("LastModified").Value = PBSDate
                                ProdTbl.Fields("LastRefDate").Value = PBSDate
                                ProdTbl.Fields("LastRefSupplier").Value = Trim(mfgCode)
                                UpdateRec(ProdTbl)
                            End If
                        End If
                        ' The descriptive-field updates below each edit and save the product
                        ' separately. Each one needs a non-blank reference value, so blanks in the
                        ' reference table never erase product data.
                        If UpdateDescription Then
                            If Trim(RefPartTbl.Fields("Desc").Value & "") > "" Then
                                EditRec(ProdTbl)
                                ProdTbl.Fields("Descr").Value = RefPartTbl.Fields("Desc").Value & ""
                                ProdTbl.Fields("LastModified").Value = PBSDate
                                ProdTbl.Fields("LastRefDate").Value = PBSDate
                                ProdTbl.Fields("LastRefSupplier").Value = Trim(mfgCode)
                                UpdateRec(ProdTbl)
                            End If
                        End If
                        If UpdateOEM Then
                            If Trim(RefPartTbl.Fields("OEM").Value & "") > "" Then
                                EditRec(ProdTbl)
                                ProdTbl.Fields("OEM").Value = RefPartTbl.Fields("OEM").Value & ""
                                ProdTbl.Fields("LastModified").Value = PBSDate
                                ProdTbl.Fields("LastRefDate").Value = PBSDate
                                ProdTbl.Fields("LastRefSupplier").Value = Trim(mfgCode)
                                UpdateRec(ProdTbl)
                            End If
                        End If

                        ' The AAPI value is stored in ProdAlt under the product code and the fixed
                        ' supplier code "#AAPI". The row is created when missing and otherwise
                        ' overwritten, and values shorter than three characters after trimming are
                        ' ignored.
                        If UpdateAAPI Then
                            If Len(Trim(RefPartTbl.Fields("AAPI").Value & "")) >= 3 Then
                                ProdAltTbl.Seek("=", supplierProdCode, "#AAPI")
                                If Not ProdAltTbl.NoMatch Then
                                    EditRec(ProdAltTbl)
                                Else
                                    ' A new row needs both key fields set before saving. An
                                    ' existing row keeps its keys and gets only SuppPart replaced.
                                    AddNewRec(ProdAltTbl)
                                    ProdAltTbl.Fields("SuppProd").Value = supplierProdCode
                                    ProdAltTbl.Fields("SuppCode").Value = "#AAPI"
                                End If
                                ProdAltTbl.Fields("SuppPart").Value = RefPartTbl.Fields("AAPI").Value & ""
                                UpdateRec(ProdAltTbl)
                            End If
                        End If
                        If UpdateProductGrpCode Then
                            If Trim(RefPartTbl.Fields("Group").Value & "") > "" Then
                                EditRec(ProdTbl)
                                ProdTbl.Fields("GrpCode").Value = Trim(RefPartTbl.Fields("Group").Value & "")
                                ProdTbl.Fields("LastModified").Value = PBSDate
                                ProdTbl.Fields("LastRefDate").Value = PBSDate
                                ProdTbl.Fields("LastRefSupplier").Value = Trim(mfgCode)
                                UpdateRec(ProdTbl)
                            End If
                        End If
                        If UpdateProductSubGroup Then
                            If Trim(RefPartTbl.Fields("SubGroup").Value & "") > "" Then
                                EditRec(ProdTbl)
                                ProdTbl.Fields("SubGroup").Value = Trim(RefPartTbl.Fields("SubGroup").Value & "")
                                ProdTbl.Fields("LastModified").Value = PBSDate
                                ProdTbl.Fields("LastRefDate").Value = PBSDate
                                ProdTbl.Fields("LastRefSupplier").Value = Trim(mfgCode)
                                UpdateRec(ProdTbl)
                            End If
                        End If

                        If UpdateBrand Then
                            If Trim(RefPartTbl.Fields("Brand").Value & "") > "" Then
                                EditRec(ProdTbl)
                                ProdTbl.Fields("Brand").Value = Trim(RefPartTbl.Fields("Brand").Value & "")
                                ProdTbl.Fields("LastModified").Value = PBSDate
                                ProdTbl.Fields("LastRefDate").Value = PBSDate
                                ProdTbl.Fields("LastRefSupplier").Value = Trim(mfgCode)
                                UpdateRec(ProdTbl)
                            End If
                        End If

                        If UpdateMarkup Then
                            If Trim(RefPartTbl.Fields("Markup").Value & "") > "" Then
                                EditRec(ProdTbl)
                                ProdTbl.Fields("Markup").Value = Trim(RefPartTbl.Fields("Markup").Value & "")
                                ProdTbl.Fields("LastModified").Value = PBSDate
                                ProdTbl.Fields("LastRefDate").Value = PBSDate
                                ProdTbl.Fields("LastRefSupplier").Value = Trim(mfgCode)
                                UpdateRec(ProdTbl)
                            End If
                        End If
                        If UpdatePriceLvl Then
                            If Trim(RefPartTbl.Fields("Markup").Value & "") > "" Then
                                EditRec(ProdTbl)
                                ProdTbl.Fields("PriceLvl").Value = Trim(RefPartTbl.Fields("Markup").Value & "")
                                ProdTbl.Fields("LastModified").Value = PBSDate
                                ProdTbl.Fields("LastRefDate").Value = PBSDate
                                ProdTbl.Fields("LastRefSupplier").Value = Trim(mfgCode)
                                UpdateRec(ProdTbl)
                            End If
                        End If

                    End If ' If Not RefPartTbl.NoMatch Then

                    ' Every path through the loop body reaches this MoveNext. The only way out
                    ' other than EOF is the batch-limit exit, which leaves the cursor on the
                    ' unprocessed row.
                    ProdTbl.MoveNext()
                Loop
            End If

            ' The reference database is no longer needed once the loop ends. DB stays open so the
            ' posting counter can be incremented.
            ProdTbl.Close()
            ProdAltTbl.Close()
            RefPartTbl.Close()
            InfoTbl.Close()
            PBSInfoTbl.Close()
            DBREF.Close()

            Dim postingUID As Double = 0
            Dim BusInfoTbl As Microsoft.Office.Interop.Access.Dao.Recordset = DB.OpenRecordset("Select LastPostingUID from BusInfo")
            ' The counter is incremented in place and read back after the change, so postingUID is
            ' the new value. For example, 41 becomes 42 and 42 is logged.
            EditRec(BusInfoTbl)
            BusInfoTbl.Fields("LastPostingUID").Value = Val(BusInfoTbl.Fields("LastPostingUID").Value & "") + 1
            postingUID = BusInfoTbl.Fields("LastPostingUID").Value
            UpdateRec(BusInfoTbl)
            BusInfoTbl.Close()
            DB.Close()


            ' processingPBSPostLog is class-level state, and while it is true the call is not
            ' written to the post log.
            If processingPBSPostLog = False Then
                ' Str gives a positive number a leading space, and RSet right-aligns it in ten
                ' characters. For example, 42 becomes seven spaces followed by " 42".
                Dim postStr As String = RSet(Str(postingUID), 10)
                Dim whse As String = LSet("FX", 10)
                ' The entry records this call's function name and parameter values in query-string
                ' form. The values are inserted as they are, without encoding.
                Dim strOut As String = "f=updateproductfromreferencedx" & "&dblocation=" & dbLocation & "&maxrecords=" & maxRecords & "&frompart=" & fromPart & "&mfgcode=" & mfgCode & "&updateProdDX=" & updateProdDX
                ' Carriage returns and line feeds are stripped so that each log entry stays on one
                ' line.
                Dim newpostEntry As String = Now.ToString("dd/MM/yyyy HH:mm") & " FNX " & postStr & " " & whse & " " & strOut.Replace(vbCr, "").Replace(vbLf, "")
                updatePBSPostLog(dbLocation, newpostEntry)
            End If

            Return startpart

        Catch ex As Exception
            ' On any failure, the error is logged under the class and method name, and both
            ' databases are closed through closeDB. The message is then returned with a leading
            ' "!".
            LogError(Me.GetType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod.Name, ex.Message)
            closeDB(DBREF)
            closeDB(DB)
            Return "!" & ex.Message
        End Try
    End Function


End Class
