' Resolves a batch of requested product lines against an Access database through DAO and returns
' each line rewritten as a full product, stock and pricing record, with the first line replaced by
' a header naming every column. Each line's part is tried in this order: as a part number, as its
' OEM, as a barcode, with spaces, hyphens and dots stripped, and finally as a supplier part in
' ProdAlt. A found product then gets warehouse-area quantities, supplier details, customer
' pricing, serial, alternate and kit details, and any extra fields the caller asked for. Customer
' pricing runs in a fixed order: CalcPrice, last-invoiced price, SpecPriceArray, promotion, price
' F, rebate and markup. It shares class-level fields (CustomerDisc, CustomerPLvl, QtyPriceLevels,
' CRefPrice, basePrice, ClearCustomerPLvl) that are reset before those calls and read back after
' them. Any exception is logged and the caller receives "! " followed by the message instead of
' the list.
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports GemBox.Spreadsheet
Imports Microsoft.Office.Interop
Imports QuasaNo.PBS
Imports System.IO
Imports System.Reflection
Imports System.Math
Imports System.IO.Compression


Partial Public Class JalneRio
    Inherits System.Web.Services.WebService

   

    ''' <summary>
    ''' dx holds lines separated by "~|" and fields separated by "~_". Each data line carries part,
    ''' OEM, order quantity and an optional fourth value. ProductFields is a comma list of extra
    ''' Product field names appended as columns after column 79. altSuppCode limits supplier-part
    ''' matches to one supplier code. The reply uses the same separators, one record per input line.
    ''' </summary>
    Friend Function GetProductDetailsDX(ByVal dx As String, ByVal WHArea As String, ByVal CustCode As String, ByVal SuppCode As String,
                                    ByVal DBLocation As String, ByVal RebateYN As Boolean, Optional ByVal ProductFields As String = "",
                                        Optional pricingDate As String = "",
                                        Optional ByVal FuturePricing As Boolean = False, Optional ByVal altSuppCode As String = "") As String
        ' These are positions of the fields inside each incoming data line. OrderQty is also
        ' reused at ItemList(OrderQty + 40) to reach column 42.
        Dim Part As Integer = 0
        Dim OEM As Integer = 1
        Dim OrderQty As Integer = 2
        Dim unitqty As Integer = 3

        ' The caller sends these three characters in substituted form, so they are put back before
        ' the code is used in any seek or query.
        CustCode = CustCode.Replace("^", "&").Replace("`", "<").Replace("~", "=")
        ' Both databases are declared outside Try so the Catch block can reach them with closeDB.
        Dim Pdb As Access.Dao.Database = Nothing
        Dim Pbo As Access.Dao.Database = Nothing
        Try

            Dim Part_str As String
            Dim OEM_str As String
            Dim picDir As String = AppDomain.CurrentDomain.BaseDirectory() & "pics\"
            Dim dsprice As New DataSet
            Dim dxItemList As New DataTable

            ' A "./" prefix is resolved against the application base folder. For example,
            ' "./data/pbs" becomes the base folder followed by "data\pbs".
            If Left(DBLocation, 2) = "./" Then
                DBLocation = AppDomain.CurrentDomain.BaseDirectory() & Mid(DBLocation, 3, Len(DBLocation) - 2)
                DBLocation = DBLocation.Replace("/", "\")
            End If
            ' A location with no backslash is treated as dot-separated. "c:.pbsvb" becomes
            ' "c:\pbsvb", and a plain name with no dot, such as "pbs", becomes "\pbs".
            If DBLocation > " " And InStr(DBLocation, "\") = 0 Then
                If InStr(DBLocation, ".") = 0 Then
                    DBLocation = "\" & DBLocation
                End If
                DBLocation = DBLocation.Replace(".", "\")
            End If

            If DBLocation = "" Then DBLocation = "c:\pbsvb"
            ' Both files are opened non-exclusively and read-only with the shared password.
            Pdb = DBEngine.OpenDatabase(DBLocation & "\PBS.Mdb", False, True, ";pwd=" & dbPwd)
            Pbo = DBEngine.OpenDatabase(DBLocation & "\PBO.Mdb", False, True, ";pwd=" & dbPwd)
            Dim rsInfo As Access.Dao.Recordset = Pdb.OpenRecordset("Select * From Info")
            Dim rsPBSInfo As Access.Dao.Recordset = Pdb.OpenRecordset("Select * From PBSInfo")
            Dim rsBusInfo As Access.Dao.Recordset = Pdb.OpenRecordset("Select * From BusInfo")
            ' These are table-type recordsets with an index set so Seek can be used. ProdCsgn's
            ' "Part" index is later sought with two keys, part and area.
            Dim WHRSProduct As Access.Dao.Recordset = Pdb.OpenRecordset("Product")
            WHRSProduct.Index = "Part"
            Dim WHSupp As Access.Dao.Recordset = Pdb.OpenRecordset("ProdAlt")
            WHSupp.Index = "SupPart"
            Dim WHAreaqty As Access.Dao.Recordset = Pdb.OpenRecordset("ProdCsgn")
            WHAreaqty.Index = "Part"

            Dim prdSearch As String = ""
            ' The Info default area is replaced only when WHArea has more than one non-blank
            ' character.
            Dim WHAreaDef As String = Trim(rsInfo.Fields("CsgnWH").Value & "")
            If Len(Trim(WHArea)) > 1 Then WHAreaDef = WHArea
            Dim MultiAreaWHYN As Boolean = Trim(rsInfo.Fields("CsgnYN").Value)

            ' A customer code that is not in the Customer table is blanked, so every later
            ' customer-only step (customer part, pricing) is skipped for the whole batch. The
            ' CustSpecialPriceOverPQty option is read from userlist first and stays False when no
            ' row exists.
            If Trim(CustCode) > "" Then
                CustSpecialPriceOverPQty = False
                Dim rsCust As Access.Dao.Recordset = Pdb.OpenRecordset("Select top 1 [value] from userlist where field = 'option_CustSpecialPriceOverPQty'")
                If rsCust.RecordCount > 0 Then CustSpecialPriceOverPQty = fnTrue(rsCust.Fields("Value").Value & "")
                rsCust.Close()
                rsCust = Pdb.OpenRecordset("Customer")
                rsCust.Index = "CustCode"
                rsCust.Seek("=", CustCode)
                If rsCust.NoMatch Then CustCode = ""
                rsCust.Close()
            End If

            ' Each two-character escape is mapped to one character so String.Split can cut on a
            ' single character.
            Dim chStar As String = Microsoft.VisualBasic.Strings.Chr(149)
            Dim chBar As String = Microsoft.VisualBasic.Strings.Chr(151)
            Dim chR As String = Microsoft.VisualBasic.Strings.Chr(155)

            ' "~~" is replaced first so a sequence such as "~~_" keeps its leading pair together
            ' instead of having "~_" matched inside it.
            dx = dx.Replace("~~", chStar)
            dx = dx.Replace("~_", chBar)
            dx = dx.Replace("~|", chR)

            ' Element 0 is the caller's header line, which is overwritten below. Elements 1 and up
            ' are the product lines.
            Dim listDX() As String = dx.Split(chR)
            Dim numAdd As Integer = 0
            Dim lstFields() As String = Nothing
            If ProductFields > "" Then
                numAdd = ProductFields.Split(",").Length
                lstFields = ProductFields.Split(",")
            End If

            ' Columns 1 to 79 are the fixed names below. Any extra fields take columns 80 and up,
            ' so the array has 80 + numAdd slots.
            Dim itmNo As Integer = 79 'Max Standard fields 
            Dim ItemList(itmNo + numAdd) As Object
            ' In the header, column 0 carries the number of data lines. For example, a header plus
            ' three product lines gives 3.
            ItemList(0) = listDX.GetUpperBound(0)
            ItemList(1) = "part"
            ItemList(2) = "refpart"
            ItemList(3) = "descr"
            ItemList(4) = "grpcode"
            ItemList(5) = "prefsupp"
            ItemList(6) = "location"
            ItemList(7) = "instkqty"
            ItemList(8) = "available"
            ItemList(9) = "localinstkqty"
            ItemList(10) = "localavailable"
            ItemList(11) = "weight"
            ItemList(12) = "packsize"
            ItemList(13) = "volume"
            ItemList(14) = "picturefile"
            ItemList(15) = "notes"
            ItemList(16) = "markup"
            ItemList(17) = "minlvlqty"
            ItemList(18) = "maxlvlqty"
            ItemList(19) = "suppordqty"
            ItemList(20) = "custordqty"
            ItemList(21) = "bkordqty"
            ItemList(22) = "price1"
            ItemList(23) = "price2"
            ItemList(24) = "price3"
            ItemList(25) = "price4"
            ItemList(26) = "price5"
            ItemList(27) = "price6"
            ItemList(28) = "avecost"
            ItemList(29) = "lastcost"
            ItemList(30) = "currcost"
            ItemList(31) = "taxcode"
            ItemList(32) = "pricelvl"
            ItemList(33) = "salqtymtd"
            ItemList(34) = "salqtyytd"
            ItemList(35) = "salqtyly"
            ItemList(36) = "avesale"
            ItemList(37) = "lpurdate"
            ItemList(38) = "supppart"
            ItemList(39) = "suppfob"
            ItemList(40) = "suppcost"
            ItemList(41) = "unitqty"
            ItemList(42) = "orderqty"
            ItemList(43) = "refprice"
            ItemList(44) = "price"
            ItemList(45) = "disc"
            ItemList(46) = "qtypricelevels"
            ItemList(47) = "barcode"
            ItemList(48) = "active"
            ItemList(49) = "subgroup"
            ItemList(50) = "tag"
            ItemList(51) = "customerpart"
            ItemList(52) = "uid"
            ItemList(53) = "areaqtyavailable"
            ItemList(54) = "customerpricelevel"
            ItemList(55) = "zerostock"
            ItemList(56) = "areadetails"
            ItemList(57) = "deposit"
            ItemList(58) = "columndetails"
            ItemList(59) = "useqtymtd"
            ItemList(60) = "useqtyytd"
            ItemList(61) = "useqtyly"
            ItemList(62) = "fixprice"
            ItemList(63) = "duty"
            ItemList(64) = "kitparts"
            ItemList(65) = "kitmanual"
            ItemList(66) = "baseprice"
            ItemList(67) = "seriallist"
            ItemList(68) = "suppcsgnqty"
            ItemList(69) = "altsuppcodepart"
            ItemList(70) = "hidden"
            ItemList(71) = "altpartcount"
            ItemList(72) = "codefield"
            ItemList(73) = "unitsale"
            ItemList(74) = "m2perbox"
            ItemList(75) = "m2perpallet"
            ItemList(76) = "pcsperbox"
            ItemList(77) = "pcsperm2"
            ItemList(78) = "prefsupp2"
            ItemList(79) = "labline1"


            If numAdd > 0 Then
                For i As Integer = 0 To numAdd - 1
                    ItemList(itmNo + i + 1) = lstFields(i)
                Next
            End If
            ' The header is rebuilt from the column names. This has to happen before the loop,
            ' because the loop reuses ItemList for every data line.
            listDX(0) = String.Join("~_", ItemList)

            Dim I_Part As Integer = 0

            For j As Integer = 1 To listDX.GetUpperBound(0)
                ' Fields 0 to 2 must exist. A line with fewer fields raises at strArray(OEM) or
                ' strArray(OrderQty), and the Catch then turns the whole call into the error
                ' reply.
                Dim strArray() As String = listDX(j).Split(chBar)


                Part_str = strArray(Part)
                OEM_str = strArray(OEM)

                Dim part2 As String = ""

                ' Later fallbacks switch this recordset to the BarCode or CompressedPart index, so
                ' the Part index is restored before each line's first seek.
                If LCase(WHRSProduct.Index <> "part") Then WHRSProduct.Index = "Part"

                WHRSProduct.Seek("=", Part_str)


                ' If the part is missing but a different, non-blank OEM is a stocked part, the two
                ' fields are swapped. For example, "ABC"/"X1" with only X1 on file becomes part
                ' "X1" and OEM "ABC".
                If WHRSProduct.NoMatch And Trim(LCase(OEM_str)) <> Trim(LCase(Part_str)) And Trim(OEM_str) > "" Then
                    WHRSProduct.Seek("=", OEM_str)

                    If Not WHRSProduct.NoMatch Then
                        strArray(Part) = OEM_str
                        strArray(OEM) = Part_str
                        Part_str = strArray(Part)
                    End If

                End If
                If WHRSProduct.NoMatch Then
                    ' The barcode lookup is attempted only when isBarcode accepts the text. On
                    ' success, the product's own part number replaces the scanned value and the
                    ' OEM is kept as sent.
                    If isBarcode(Part_str) Then
                        'look for barcode
                        WHRSProduct.Index = "BarCode"
                        WHRSProduct.Seek("=", Part_str)
                        If Not WHRSProduct.NoMatch Then
                            strArray(Part) = WHRSProduct.Fields("Part").Value & ""
                            strArray(OEM) = OEM_str
                            Part_str = strArray(Part)
                        End If
                    End If
                End If
                ' The CompressedPart index is sought with spaces, hyphens and dots removed. For
                ' example, "AB-12.3 4" is sought as "AB1234". Values shorter than two trimmed
                ' characters are not tried.
                If WHRSProduct.NoMatch Then
                    If Len(Trim(Part_str)) >= 2 Then
                        WHRSProduct.Index = "CompressedPart"
                        Dim partCompressed As String = Part_str.Replace(" ", "").Replace("-", "").Replace(".", "")
                        WHRSProduct.Seek("=", partCompressed)
                        If Not WHRSProduct.NoMatch Then
                            strArray(Part) = WHRSProduct.Fields("Part").Value & ""
                            strArray(OEM) = OEM_str
                            Part_str = strArray(Part)
                        End If
                    End If
                End If

                ' This is the last fallback: the part, or else the OEM, is treated as a supplier's
                ' part number in ProdAlt. A match re-seeks Product by the linked SuppProd, so
                ' WHRSProduct.NoMatch again tells whether a product was found.
                If WHRSProduct.NoMatch Then
                    Dim altSuppPart As String = Part_str
                    If Len(Trim(Part_str)) >= 2 Then
                        WHSupp.Seek("=", Part_str)

                        If WHSupp.NoMatch Then
                            If Len(Trim(OEM_str)) >= 2 Then
                                WHSupp.Seek("=", OEM_str)
                                altSuppPart = OEM_str
                            End If
                        End If
                        If Not WHSupp.NoMatch Then
                            ' Without altSuppCode the first ProdAlt row is accepted. With
                            ' altSuppCode, the first row is accepted only when its supplier
                            ' matches; otherwise the loop below looks at the following rows.
                            If altSuppCode = "" Or (altSuppCode > "" And UCase(Trim(WHSupp.Fields("SuppCode").Value & "")) = UCase(altSuppCode)) Then
                                strArray(Part) = WHSupp.Fields("SuppProd").Value & ""
                                strArray(OEM) = Trim(WHSupp.Fields("SuppPart").Value & "")
                                Part_str = strArray(Part)
                                ' part2 keeps the supplier part that matched and is reported in
                                ' column 69 (altsuppcodepart).
                                part2 = Trim(WHSupp.Fields("SuppPart").Value & "")

                                WHRSProduct.Index = "Part"
                                WHRSProduct.Seek("=", Trim(WHSupp.Fields("SuppProd").Value & ""))
                            Else
                                ' This relies on the SupPart index keeping rows with the same
                                ' supplier part together. The walk stops at the first row with a
                                ' different supplier part, and if no row has the wanted supplier,
                                ' the line stays not found.
                                While Not WHSupp.EOF
                                    If Not UCase(Trim(WHSupp.Fields("SuppPart").Value & "")) = UCase(altSuppPart) Then Exit While
                                    If UCase(Trim(WHSupp.Fields("SuppCode").Value & "")) = UCase(altSuppCode) Then
                                        strArray(Part) = WHSupp.Fields("SuppProd").Value & ""
                                        strArray(OEM) = Trim(WHSupp.Fields("SuppPart").Value & "")
                                        Part_str = strArray(Part)
                                        part2 = Trim(WHSupp.Fields("SuppPart").Value & "")

                                        WHRSProduct.Index = "Part"
                                        WHRSProduct.Seek("=", Trim(WHSupp.Fields("SuppProd").Value & ""))

                                        Exit While
                                    End If
                                    WHSupp.MoveNext()
                                End While
                            End If
                        End If

                    End If
                End If

                ' Every column is blanked so values from the previous line never leak into this
                ' one.
                For i As Integer = 0 To ItemList.GetUpperBound(0)
                    ItemList(i) = "" 'Clear rest of line
                Next i

                ' The optional fourth input field is passed through unchanged in column 58.
                If strArray.GetUpperBound(0) >= unitqty Then ItemList(58) = strArray(unitqty) Else ItemList(58) = ""

                ' A line that is not found keeps the part, OEM and order quantity as sent, shows
                ' "Not Found" as the description and "X" as available, and leaves column 0 empty.
                ' Found lines carry 1 in column 0.
                If WHRSProduct.NoMatch = True Then
                    ItemList(42) = strArray(OrderQty)
                    ItemList(1) = strArray(Part)
                    ItemList(2) = strArray(OEM)
                    ItemList(3) = "Not Found"
                    ItemList(8) = "X"
                Else
                    ' Val returns 0 for a blank or non-numeric quantity, and that value feeds
                    ' pricing as the order quantity.
                    Dim Qty As Single = Val(strArray(OrderQty))
                    ItemList(0) = 1
                    ItemList(1) = Trim(WHRSProduct.Fields("Part").Value & "")
                    ItemList(2) = Trim(WHRSProduct.Fields("OEM").Value & "")
                    ItemList(3) = fnPad(WHRSProduct.Fields("Descr").Value & "")
                    ItemList(4) = fnPad(WHRSProduct.Fields("GrpCode").Value & "")
                    ItemList(5) = fnPad(WHRSProduct.Fields("PrefSupp").Value & "")
                    ItemList(6) = fnPad(WHRSProduct.Fields("Location").Value & "")
                    ItemList(7) = formatN1(Val(WHRSProduct.Fields("InStkQty").Value & ""))
                    ' Available stock is in-stock minus customer orders minus job orders. For
                    ' example, 10 - 3 - 2 gives 5.
                    ItemList(8) = formatN1(Val(WHRSProduct.Fields("InStkQty").Value & "") - Val(WHRSProduct.Fields("CustOrdQty").Value & "") - Val(WHRSProduct.Fields("JCOrdQty").Value & ""))

                    ' When an area is given, the local columns come from the ProdCsgn row for this
                    ' part and area. If that row is missing, seven columns become 0 while the
                    ' sales and usage columns stay blank. With no area, the local columns copy the
                    ' product-wide figures.
                    If WHArea > "" Then
                        WHAreaqty.Seek("=", WHRSProduct.Fields("Part").Value & "", WHArea)
                        If Not WHAreaqty.NoMatch Then
                            ItemList(9) = formatN1(Val(WHAreaqty.Fields("Instkqty").Value & ""))
                            ItemList(10) = formatN1(Val(WHAreaqty.Fields("Instkqty").Value & "") - Val(WHAreaqty.Fields("CustOrdQty").Value & "") - Val(WHAreaqty.Fields("JCOrdQty").Value & ""))
                            ItemList(17) = formatN1(Val(WHAreaqty.Fields("MinLvlQty").Value & ""))
                            ItemList(18) = formatN1(Val(WHAreaqty.Fields("MaxLvlQty").Value & ""))
                            ItemList(19) = formatN1(Val(WHAreaqty.Fields("SuppOrdQty").Value & ""))
                            ItemList(20) = formatN1(Val(WHAreaqty.Fields("CustOrdQty").Value & ""))
                            ItemList(21) = formatN1(Val(WHAreaqty.Fields("BkOrdQty").Value & ""))
                            ItemList(33) = formatN1(Val(WHAreaqty.Fields("SalQtyMtd").Value & ""))
                            ItemList(34) = formatN1(Val(WHAreaqty.Fields("SalQtyYtd").Value & ""))
                            ItemList(35) = formatN1(Val(WHAreaqty.Fields("SalQtyLY").Value & ""))
                            ItemList(36) = formatN1(Val(WHAreaqty.Fields("AveSale").Value & ""))
                            ItemList(59) = formatN1(Val(WHAreaqty.Fields("UseQtyMtd").Value & ""))
                            ItemList(60) = formatN1(Val(WHAreaqty.Fields("UseQtyYtd").Value & ""))
                            ItemList(61) = formatN1(Val(WHAreaqty.Fields("UseQtyLY").Value & ""))
                        Else
                            ItemList(9) = 0
                            ItemList(10) = 0
                            ItemList(17) = 0
                            ItemList(18) = 0
                            ItemList(19) = 0
                            ItemList(20) = 0
                            ItemList(21) = 0
                        End If
                    Else
                        ItemList(9) = formatN1(Val(WHRSProduct.Fields("InStkQty").Value & ""))
                        ItemList(10) = formatN1(Val(WHRSProduct.Fields("InStkQty").Value & "") - Val(WHRSProduct.Fields("CustOrdQty").Value & "") - Val(WHRSProduct.Fields("JCOrdQty").Value & ""))
                        ItemList(17) = formatN1(Val(WHRSProduct.Fields("MinLvlQty").Value & ""))
                        ItemList(18) = formatN1(Val(WHRSProduct.Fields("MaxLvlQty").Value & ""))
                        ItemList(19) = formatN1(Val(WHRSProduct.Fields("SuppOrdQty").Value & ""))
                        ItemList(20) = formatN1(Val(WHRSProduct.Fields("CustOrdQty").Value & ""))
                        ItemList(21) = formatN1(Val(WHRSProduct.Fields("BkOrdQty").Value & ""))
                        ItemList(33) = formatN1(Val(WHRSProduct.Fields("SalQtyMtd").Value & ""))
                        ItemList(34) = formatN1(Val(WHRSProduct.Fields("SalQtyYtd").Value & ""))
                        ItemList(35) = formatN1(Val(WHRSProduct.Fields("SalQtyLY").Value & ""))
                        ItemList(36) = formatN1(Val(WHRSProduct.Fields("AveSale").Value & ""))
                        ItemList(59) = formatN1(Val(WHRSProduct.Fields("UseQtyMtd").Value & ""))
                        ItemList(60) = formatN1(Val(WHRSProduct.Fields("UseQtyYtd").Value & ""))
                        ItemList(61) = formatN1(Val(WHRSProduct.Fields("UseQtyLY").Value & ""))
                    End If
                    ItemList(11) = (WHRSProduct.Fields("Weight").Value & "")
                    ItemList(12) = (WHRSProduct.Fields("PackSize").Value & "")
                    ItemList(13) = (WHRSProduct.Fields("Volume").Value & "")

                    ItemList(62) = (WHRSProduct.Fields("FixPrice").Value & "")
                    ' A picture name is returned only when "<part>.jpg" exists in the pics folder
                    ' under the application base.
                    If File.Exists(picDir & Trim(WHRSProduct.Fields("Part").Value & "") & ".jpg") Then
                        ItemList(14) = Trim(WHRSProduct.Fields("Part").Value & "") & ".jpg"
                    Else
                        ItemList(14) = ""
                    End If


                    ItemList(15) = Trim(WHRSProduct.Fields("Notes").Value & "")
                    ItemList(16) = Trim(WHRSProduct.Fields("Markup").Value & "")
                    ItemList(22) = Val(WHRSProduct.Fields("Price1").Value & "")
                    ItemList(23) = Val(WHRSProduct.Fields("Price2").Value & "")
                    ItemList(24) = Val(WHRSProduct.Fields("Price3").Value & "")
                    ItemList(25) = Val(WHRSProduct.Fields("Price4").Value & "")
                    ItemList(26) = Val(WHRSProduct.Fields("Price5").Value & "")
                    ItemList(27) = Val(WHRSProduct.Fields("Price6").Value & "")
                    ItemList(28) = Val(WHRSProduct.Fields("AveCost").Value & "")
                    ItemList(29) = Val(WHRSProduct.Fields("LastCost").Value & "")
                    ItemList(30) = Val(WHRSProduct.Fields("CurrCost").Value & "")
                    ItemList(31) = (WHRSProduct.Fields("TaxCode").Value & "")
                    ItemList(32) = (WHRSProduct.Fields("PriceLvl").Value & "")
                    ItemList(37) = (WHRSProduct.Fields("LPurDate").Value & "")
                    ItemList(38) = ""
                    ItemList(39) = ""
                    ItemList(40) = ""
                    ItemList(41) = Trim(WHRSProduct.Fields("UnitQty").Value & "")
                    ' OrderQty + 40 is 42, the orderqty column.
                    ItemList(OrderQty + 40) = Qty
                    ItemList(43) = ""
                    ItemList(44) = ""
                    ItemList(45) = ""
                    ItemList(46) = ""
                    ItemList(47) = Trim(WHRSProduct.Fields("BarCode").Value & "")
                    ItemList(48) = (WHRSProduct.Fields("Active").Value)
                    ItemList(49) = Trim(WHRSProduct.Fields("SubGroup").Value & "")
                    ItemList(50) = Trim(WHRSProduct.Fields("Tag").Value & "")
                    ItemList(55) = WHRSProduct.Fields("ZeroStock").Value & ""
                    ItemList(57) = Trim(WHRSProduct.Fields("Deposit").Value & "")
                    ItemList(63) = Trim(WHRSProduct.Fields("Duty").Value & "")
                    ItemList(65) = WHRSProduct.Fields("KitManual").Value & ""
                    ItemList(69) = part2
                    ItemList(70) = WHRSProduct.Fields("Hidden").Value & ""
                    ItemList(51) = ""

                    ' The customer's own part number is looked up only when the CustomerPart
                    ' option is on and a valid customer code is present.
                    If rsPBSInfo.Fields("CustomerPart").Value = True And CustCode > "" Then
                        Dim rsCPart As Access.Dao.Recordset = Pdb.OpenRecordset("Select custpart from custprce where custcode ='" & Replace(CustCode, "'", "''") & "' and part ='" & Replace(Trim(WHRSProduct.Fields("Part").Value & ""), "'", "''") & "'")
                        If rsCPart.RecordCount > 0 Then
                            rsCPart.MoveFirst()
                            ItemList(51) = Trim(rsCPart.Fields("CustPart").Value & "")
                        End If
                        rsCPart.Close()
                    End If
                    ItemList(52) = Val(WHRSProduct.Fields("UID").Value & "")
                    ItemList(53) = createAreaQty(WHArea, WHRSProduct, WHAreaqty)
                    ItemList(56) = createAreaDetails(WHArea, WHRSProduct, WHAreaqty)

                    ' With a supplier code, ProdAlt's ProdSupp index (part, supplier) supplies the
                    ' supplier part, FOB and cost. If there is no row, the supplier part defaults
                    ' to our part and FOB and cost stay blank.
                    If SuppCode > "" Then
                        Dim rsAlt As Access.Dao.Recordset = Pdb.OpenRecordset("ProdAlt")
                        rsAlt.Index = "ProdSupp"
                        rsAlt.Seek("=", Trim(WHRSProduct.Fields("Part").Value & ""), SuppCode)
                        If Not rsAlt.NoMatch Then
                            ItemList(38) = Trim(rsAlt.Fields("SuppPart").Value & "")
                            ItemList(39) = Val(rsAlt.Fields("SuppFOB").Value & "")
                            ItemList(40) = Val(rsAlt.Fields("SuppCost").Value & "")
                        Else
                            ItemList(38) = Trim(WHRSProduct.Fields("Part").Value & "")
                        End If
                        rsAlt.Close()
                    End If
                    ' These shared fields are cleared for every found line, so a line priced
                    ' without a customer reports empty discount, level and quantity-break columns.
                    CustomerDisc = ""
                    CustomerPLvl = ""
                    QtyPriceLevels = ""
                    If CustCode > "" Then
                        basePrice = 0.0
                        Dim rsCust As Access.Dao.Recordset = Pdb.OpenRecordset("Select CustCode, PriceLvl, PriceAs, PriceAs2,PromoAS, Rebate, GSTExempt, NoPromo, PriceLastInvoiced,OverRideF8,PrimarySupplierPriceF,EnforcePriceF from Customer where Custcode = '" & Replace(CustCode, "'", "''") & "'")
                        Dim prodLevel As String

                        ' The key matched against CustPrce.Group depends on a setting: the
                        ' product's price level, else its preferred supplier when pricing is by
                        ' supplier, else its group code.
                        If rsInfo.Fields("PriceLvl").Value = True Then
                            prodLevel = Trim(WHRSProduct.Fields("PriceLvl").Value & "")
                        ElseIf rsPBSInfo.Fields("PriceBySupplier").Value = True Then
                            prodLevel = Trim(WHRSProduct.Fields("PrefSupp").Value & "")
                        Else
                            prodLevel = Trim(WHRSProduct.Fields("GrpCode").Value & "")
                        End If
                        ' The special-price query matches rows for the customer, its PriceAs and
                        ' PriceAs2 codes or its promo code. A row must also match this part, the
                        ' chosen group key, the brand, or a wildcard group "*" with this subgroup.
                        ' The subgroup test is skipped when the subgroup contains "|". Rows are
                        ' ordered so quantity breaks within each key rise numerically.
                        Dim prdSearch0 As String = "SELECT CustCode,Group,SubGroup,Disc,GrpPrice,Part,Price,QtyPrice,RefPrice,StartDate,EndDate,PromoCode,Brand FROM CustPrce "
                        prdSearch = prdSearch0 & "WHERE ((CustCode = '" & Replace(Trim(rsCust.Fields("Custcode").Value & ""), "'", "''") & "'"
                        If Trim(rsCust.Fields("PriceAs").Value & "") > "" Then prdSearch = prdSearch & " or CustCode = '" & Replace(rsCust.Fields("PriceAs").Value & "", "'", "''") & "'"
                        If Trim(rsCust.Fields("PriceAs2").Value & "") > "" Then prdSearch = prdSearch & " or CustCode = '" & Replace(rsCust.Fields("PriceAs2").Value & "", "'", "''") & "'"
                        If Trim(rsCust.Fields("PromoAS").Value & "") > "" Then prdSearch = prdSearch & " or PromoCode = '" & Replace(rsCust.Fields("PromoAS").Value & "", "'", "''") & "'"
                        prdSearch = prdSearch & ")"
                        prdSearch = prdSearch & " and (Part = '" & Replace(Trim(WHRSProduct.Fields("Part").Value & ""), "'", "''") & "'"
                        If prodLevel > "" Then
                            prdSearch = prdSearch & " or Group = '" & Replace(prodLevel, "'", "''") & "'"
                        End If

                        If Trim(WHRSProduct.Fields("Brand").Value & "") > "" Then
                            prdSearch = prdSearch & " or Brand = '" & Replace(Trim(WHRSProduct.Fields("Brand").Value & ""), "'", "''") & "'"
                        End If

                        If Trim(WHRSProduct.Fields("SubGroup").Value & "") > "" And InStr(Trim(WHRSProduct.Fields("SubGroup").Value & ""), "|") = 0 Then
                            prdSearch = prdSearch & " or (Group = '*' and subgroup='" & Replace(Trim(WHRSProduct.Fields("SubGroup").Value & ""), "'", "''") & "')"
                        End If
                        prdSearch = prdSearch & "))"
                        prdSearch = prdSearch & " ORDER BY  Part, [Group] ASC, SubGroup,Brand, val(QtyPrice & '') ASC"
                        Dim rsQty As Access.Dao.Recordset = Pdb.OpenRecordset(prdSearch)

                        ' A DAO dynaset's RecordCount only covers the rows visited so far, so
                        ' MoveLast makes it the full count before GetRows reads every row.
                        If rsQty.RecordCount > 0 Then rsQty.MoveLast() : rsQty.MoveFirst()

                        Dim numItems As Integer = rsQty.RecordCount
                        Dim ItemArray = New Object
                        ' GetRows returns a two-dimensional field-by-row array. With no rows,
                        ' ItemArray stays an empty Object and numItems 0 is passed along.
                        If numItems > 0 Then ItemArray = rsQty.GetRows(numItems)

                        ' Both the reference price and the selling price start from Price1 before
                        ' CalcPrice adjusts the selling price.
                        CRefPrice = Val(WHRSProduct.Fields("Price1").Value & "")
                        Dim CProd_Price As Double = Val(WHRSProduct.Fields("Price1").Value & "")
                        CustomerDisc = ""
                        CustomerPLvl = ""
                        QtyPriceLevels = ""
                        ClearCustomerPLvl = False
                        'Standard Price stuff
                        CProd_Price = CalcPrice(rsCust.Fields("PriceLvl").Value & "", CProd_Price, rsInfo, WHRSProduct, rsCust, rsPBSInfo, rsBusInfo, Qty, pricingDate, FuturePricing)
                        ' With PriceLastInvoiced set, the most recent "IE" stock transaction for
                        ' this customer and part, due within three months before the system date,
                        ' overrides both the reference and the selling price.
                        If rsCust.Fields("PriceLastInvoiced").Value = True Then
                            Dim rsHist As Access.Dao.Recordset = Pdb.OpenRecordset("Select top 1 Part,RefPrice,Price from Stktrans where Reference ='" & Replace(Trim(rsCust.Fields("CustCode").Value & ""), "'", "''") & "' and Part ='" & Replace(WHRSProduct.Fields("Part").Value & "", "'", "''") & "'  and Trntype = 'IE' and DueDate>#" & Format(DateAdd("m", -3, rsInfo.Fields("PbsDate").Value & ""), "dd/MMM/yyyy") & "# Order By DueDate Desc ")
                            If rsHist.RecordCount > 0 Then
                                CRefPrice = Val(rsHist.Fields("RefPrice").Value & "")
                                CProd_Price = Val(rsHist.Fields("Price").Value & "")
                            End If
                            rsHist.Close()
                        End If
                        Dim customSpecP As Double = 0.0
                        ' A non-zero result from SpecPriceArray replaces the price. Zero means no
                        ' special price applied, and that zero is tested again in the price F
                        ' rule.
                        customSpecP = SpecPriceArray(rsCust.Fields("PriceLvl").Value & "", CProd_Price, rsInfo, WHRSProduct, rsCust, rsPBSInfo, rsBusInfo, ItemArray, Qty, numItems, pricingDate, FuturePricing)
                        If customSpecP <> 0.0 Then
                            CProd_Price = customSpecP
                        End If
                        ' The promo column is picked by the first letter of the customer's price
                        ' level. Letters G to K fall back to A. Every letter other than B to F,
                        ' and an empty level, uses Promo1, which is set first.
                        Dim promoflag As String = UCase(Mid(Trim(rsCust.Fields("PriceLvl").Value & ""), 1, 1))
                        Dim promoflag_price As Double = 0.0
                        Dim Promo_Price As Boolean = False
                        ' The promotion applies only when the customer allows promos and both
                        ' promo dates are valid. The check date is the system date, or pricingDate
                        ' when that is a date, and both ends of the range are included.
                        If rsCust.Fields("NoPromo").Value = False And IsDate(WHRSProduct.Fields("ProstDate").Value & "") And IsDate(WHRSProduct.Fields("ProFinDate").Value & "") Then
                            Dim fromDate As Date = WHRSProduct.Fields("ProstDate").Value
                            Dim endDate As Date = WHRSProduct.Fields("ProFinDate").Value
                            Dim invDate As Date = rsInfo.Fields("PbsDate").Value & ""
                            If IsDate(pricingDate) Then invDate = pricingDate
                            If invDate >= fromDate And invDate <= endDate Then
                                If promoflag > "F" And promoflag < "L" Then promoflag = "A" 'set to "A" if spec price is not a-f
                                promoflag_price = Val(WHRSProduct.Fields("Promo1").Value & "")
                                If promoflag = "A" Then promoflag_price = Val(WHRSProduct.Fields("Promo1").Value & "")
                                If promoflag = "B" Then promoflag_price = Val(WHRSProduct.Fields("Promo2").Value & "")
                                If promoflag = "C" Then promoflag_price = Val(WHRSProduct.Fields("Promo3").Value & "")
                                If promoflag = "D" Then promoflag_price = Val(WHRSProduct.Fields("Promo4").Value & "")
                                If promoflag = "E" Then promoflag_price = Val(WHRSProduct.Fields("Promo5").Value & "")
                                If promoflag = "F" Then promoflag_price = Val(WHRSProduct.Fields("Promo6").Value & "")
                                ' For price F customers, a positive Promo6 on a retail-F product
                                ' overrides the letter choice, and a positive Price6 becomes the
                                ' reference price.
                                If rsCust.Fields("PrimarySupplierPriceF").Value = True And Val(WHRSProduct.Fields("Promo6").Value & "") > 0.0 And WHRSProduct.Fields("PriceFRetail").Value = True Then
                                    promoflag_price = Val(WHRSProduct.Fields("Promo6").Value & "")
                                    If Val(WHRSProduct.Fields("Price6").Value & "") > 0.0 Then CRefPrice = Val(WHRSProduct.Fields("Price6").Value & "")
                                End If
                            End If
                            ' A promo price is used only when it is positive and below the current
                            ' price. For example, a current price of 12.50 and a promo of 11.00
                            ' gives 11.00, and any customer discount is cleared.
                            If promoflag_price > 0.0 And promoflag_price < CProd_Price Then
                                Promo_Price = True
                                CProd_Price = promoflag_price
                                basePrice = promoflag_price
                                CustomerDisc = ""
                            End If
                        End If
                        ' And binds tighter than Or here. Price6 is applied when there is no
                        ' promo, no special price and the level is blank or "A", or when
                        ' EnforcePriceF is set and there is no promo or Price6 beats it. For
                        ' example, a promo of 11.00 against a Price6 of 10.00 gives 10.00.
                        If rsCust.Fields("PrimarySupplierPriceF").Value = True And Val(WHRSProduct.Fields("Price6").Value & "") > 0.0 And WHRSProduct.Fields("PriceFRetail").Value = True Then
                            If rsInfo.Fields("PrntRetail").Value = True Then CRefPrice = Val(WHRSProduct.Fields("Price6").Value & "")
                            If Not Promo_Price And customSpecP = 0.0 And (Trim(rsCust.Fields("PriceLvl").Value & "") = "" Or Trim(rsCust.Fields("PriceLvl").Value & "") = "A") Or (rsCust.Fields("EnforcePriceF").Value = True And (Not Promo_Price Or Val(WHRSProduct.Fields("Price6").Value & "") < CProd_Price)) Then
                                CRefPrice = Val(WHRSProduct.Fields("Price6").Value & "")
                                CProd_Price = Val(WHRSProduct.Fields("Price6").Value & "")
                                basePrice = CProd_Price
                                CustomerDisc = ""
                                CustomerPLvl = ""
                            End If
                        End If

                        ' The rebate percentage is taken off the price, the base and the
                        ' reference, each rounded to 0.01. For example, 20.00 with a 5 rebate
                        ' gives 19.00. Products with price level "N" are excluded.
                        If RebateYN And Val(rsCust.Fields("Rebate").Value & "") <> 0.0 And Trim(WHRSProduct.Fields("PriceLvl").Value & "") <> "N" Then
                            CProd_Price = CProd_Price * (100 - Val(rsCust.Fields("Rebate").Value & "")) / 100
                            CProd_Price = Rounding(CProd_Price, 0.01)
                            basePrice = basePrice * (100 - Val(rsCust.Fields("Rebate").Value & "")) / 100
                            basePrice = Rounding(basePrice, 0.01)

                            CRefPrice = CRefPrice * (100 - Val(rsCust.Fields("Rebate").Value & "")) / 100
                            CRefPrice = Rounding(CRefPrice, 0.01)
                        End If
                        ' Markup is added only for products with level "N" or "Y", and only when a
                        ' POLData folder exists under the database location. For example, 10.00
                        ' with 15 markup gives 11.50. The reference price is not marked up.
                        If Val(WHRSProduct.Fields("Markup").Value & "") <> 0.0 And (Trim(WHRSProduct.Fields("PriceLvl").Value & "") = "N" Or Trim(WHRSProduct.Fields("PriceLvl").Value & "") = "Y") Then
                            Dim PRtDir As New DirectoryInfo(DBLocation & "\POLData")
                            If PRtDir.Exists Then
                                CProd_Price = CProd_Price * (100 + Val(WHRSProduct.Fields("Markup").Value & "")) / 100
                                CProd_Price = Rounding(CProd_Price, 0.01)
                                basePrice = basePrice * (100 + Val(WHRSProduct.Fields("Markup").Value & "")) / 100
                                basePrice = Rounding(basePrice, 0.01)
                            End If
                        End If
                        ' The reference price is never reported below the selling price, so a
                        ' markup or promo cannot show a reference lower than the charge.
                        If CRefPrice < CProd_Price Then CRefPrice = CProd_Price
                        If ClearCustomerPLvl = True Then CustomerPLvl = ""
                        ' Prices are formatted with the custom pattern whose final "0" forces four
                        ' decimal places, so 12.5 is sent as "12.5000".
                        ItemList(43) = Format(CRefPrice, "######.###0")
                        ItemList(44) = Format(CProd_Price, "######.###0")
                        ItemList(45) = CustomerDisc
                        ItemList(46) = QtyPriceLevels
                        ItemList(54) = CustomerPLvl

                        ItemList(66) = Format(basePrice, "######.###0")

                        rsCust.Close()
                        rsQty.Close()
                    End If
                    ' Serial numbers count only for tagged products that have serial rows with a
                    ' supplier code sorting after ".".
                    ItemList(67) = "False"
                    If WHRSProduct.Fields("Tag").Value = True Then
                        Dim rsTag As Access.Dao.Recordset = Pdb.OpenRecordset("Select * from serialnumbers where part ='" & Replace(Trim(WHRSProduct.Fields("Part").Value & ""), "'", "''") & "' and suppcode >'.' ")
                        If rsTag.RecordCount > 0 Then ItemList(67) = "True"
                        rsTag.Close()
                    End If
                    ' This counts distinct supplier parts that point at this product, excluding a
                    ' supplier part equal to the product's own part. MoveLast is needed so
                    ' RecordCount is complete.
                    Dim numAlt As Integer = 0
                    Dim rsAlt2 As Access.Dao.Recordset = Pdb.OpenRecordset("Select distinct supppart from prodalt where suppprod ='" & Replace(Trim(WHRSProduct.Fields("Part").Value & ""), "'", "''") & "' and supppart <>'" & Replace(Trim(WHRSProduct.Fields("Part").Value & ""), "'", "''") & "' ")
                    If rsAlt2.RecordCount > 0 Then
                        rsAlt2.MoveLast() : rsAlt2.MoveFirst() : numAlt = rsAlt2.RecordCount
                    End If
                    rsAlt2.Close()
                    ItemList(71) = numAlt


                    ItemList(72) = Trim(WHRSProduct.Fields("Codefield").Value & "")
                    ItemList(73) = Trim(WHRSProduct.Fields("UnitSale").Value & "")
                    ItemList(74) = Trim(WHRSProduct.Fields("M2PerBox").Value & "")
                    ItemList(75) = Trim(WHRSProduct.Fields("M2PerPallet").Value & "")
                    ItemList(76) = Trim(WHRSProduct.Fields("PcsPerBox").Value & "")
                    ItemList(77) = Trim(WHRSProduct.Fields("PcsPerM2").Value & "")
                    ItemList(78) = Trim(WHRSProduct.Fields("PrefSupp2").Value & "")
                    ItemList(79) = Trim(WHRSProduct.Fields("labline1").Value & "")


                    ' Kit components are sent as "part:qty" pairs joined by commas in part order.
                    ' For example, "A1:2,B7:1". A product with no kit rows gives an empty column.
                    Dim kitpart As String = ""
                    Dim rsKit As Access.Dao.Recordset = Pdb.OpenRecordset("Select KitPart,KitQty from Kit where KitCode ='" & Replace(Trim(WHRSProduct.Fields("Part").Value & ""), "'", "''") & "' Order by KitPart")
                    If rsKit.RecordCount > 0 Then
                        rsKit.MoveFirst()
                        Do Until rsKit.EOF
                            If kitpart > "" Then kitpart = kitpart + ","
                            kitpart = kitpart & rsKit.Fields("KitPart").Value & ":" & rsKit.Fields("KitQty").Value
                            rsKit.MoveNext()
                        Loop
                    End If
                    rsKit.Close()
                    ItemList(64) = kitpart
                    ' Each requested extra field is read from the current product. DAO type codes
                    ' below 8 go through Val, and every other type is sent as trimmed text. A
                    ' field name that does not exist raises, and the whole call returns the error
                    ' reply.
                    If numAdd > 0 Then
                        For kl As Integer = 0 To numAdd - 1
                            If WHRSProduct.Fields(lstFields(kl)).Type < 8 Then
                                ItemList(itmNo + kl + 1) = Val(WHRSProduct.Fields(lstFields(kl)).Value & "")
                            Else
                                ItemList(itmNo + kl + 1) = Trim(WHRSProduct.Fields(lstFields(kl)).Value & "")
                            End If
                        Next
                    End If
                End If
                ' The finished record replaces the input line in place, keeping the caller's line
                ' order.
                listDX(j) = String.Join("~_", ItemList)

            Next j
            ' Any single separator character left in the header is turned back into its
            ' two-character form.
            listDX(0) = listDX(0).Replace(chBar, "~_")

            ' The reply rejoins the lines with the same "~|" separator the caller used.
            Dim returnString As String = String.Join("~|", listDX)


            ' Recordsets are closed before their databases. This happens only on the success path;
            ' the Catch closes just the two databases.
            rsInfo.Close()
            rsPBSInfo.Close()
            rsBusInfo.Close()
            WHRSProduct.Close()
            WHSupp.Close()
            WHAreaqty.Close()
            Pdb.Close()
            Pbo.Close()

            GetProductDetailsDX = returnString
        Catch Ex As Exception

            ' The error is logged with the class and method name. The "! " prefix lets the caller
            ' tell a failure from a result list.
            LogError(Me.GetType.Name & " : " & MethodInfo.GetCurrentMethod.Name, Ex.Message)
            GetProductDetailsDX = "! " & Ex.Message
            closeDB(Pbo)
            closeDB(Pdb)

        End Try
    End Function

End Class
