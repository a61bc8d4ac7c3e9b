' Builds one delimited text payload describing every line of a single stock-transaction document,
' identified by srchID, read from the database at DBLocation. The method opens the database, reads
' settings rows, and runs a main query that joins stktrans to product, and also to prodcsgn for
' one warehouse area when WHArea is non-empty. It then runs a chain of secondary queries, each
' handed with the working table to a getStktrans*SQL helper whose returned table replaces it.
' Finally it walks the rows in line order and emits a header record plus one record per distinct
' line number, with fields joined by "~_" and records by "~|". Errors are logged, the database is
' closed, and a string starting with "!" is returned instead.
Imports System.Data.SqlClient
Imports System.Math
Imports System.IO
Imports PDTCommon.PBSB


Partial Public Class WelriNia
    Inherits QuasaNo.JalneRio

#Region "getStktransProductSQLDX"
    ''' <summary>
    ''' Returns the packed string on success, an empty string when the document has no rows, or "!"
    ''' plus the exception message on failure; the two-letter prefix of srchID and the AreaDetailsYN
    ''' flag decide which extra lookups run.
    ''' </summary>
    Friend Function GetStktransProductSQLDX(ByVal srchID As String, ByVal WHArea As String, ByVal DBLocation As String, Optional ByVal AreaDetailsYN As Boolean = False) As String
        Dim ss As String = ""
        ' sOLD is the single return value, assigned at the end of the Try path and again in the
        ' Catch, so every exit returns something.
        Dim sOLD As String
        Dim sqlstr As String = ""
        Dim sList As String = ""
        Dim LastPart As String = ""

        Try


            Dim dt As DataTable = New DataTable
            Dim dtInfo As DataTable = New DataTable
            Dim dtPBSInfo As DataTable = New DataTable
            Dim dtSer As DataTable = New DataTable
            Dim dtKit As DataTable = New DataTable
            Dim dtCP As DataTable = New DataTable
            Dim dtSP As DataTable = New DataTable
            Dim PicFilePath As String = ""
            Dim filepath As String = ""
            Dim SupplierName As String = ""

            Dim sp As Integer
            Dim sw As New Stopwatch
            sw.Start()

            ' The connection must be opened before any getData call below; it is closed again on
            ' both the success path and the Catch path.
            sqldb.open(DBLocation, "")
            Dim isQuoteOrCO As Boolean = False
            ' Only the first two characters are tested, so "QT1042" sets isQuoteOrCO while "Q" or
            ' an empty ID sets neither flag; isQuoteOrCO later gates the customer-part lookup and
            ' isSOorGI gates the supplier lookup and the supplier output fields.
            If Mid(srchID, 1, 2) = "CO" Or Mid(srchID, 1, 2) = "QT" Or Mid(srchID, 1, 2) = "IE" Then isQuoteOrCO = True
            Dim isSOorGI As Boolean = False
            If Mid(srchID, 1, 2) = "SO" Or Mid(srchID, 1, 2) = "GI" Then isSOorGI = True

            ' Single quotes are doubled so the values can sit inside the quoted SQL literals built
            ' below; for example an ID of AB'1 is embedded as 'AB''1'.
            Dim sqlID As String = Replace(srchID, "'", "''")
            Dim sqlArea As String = Replace(WHArea, "'", "''")

            filepath = System.AppDomain.CurrentDomain.BaseDirectory + "pics\"

            dtInfo = sqldb.getData("Select PbsDate, PriceLvl, PrntRetail, BaseCost, QtyPrice, PriceLvl2 from Info", "").Tables(0)

            dtPBSInfo = sqldb.getData("Select TaxRateG, Pos, RefPriceB, GSTIncPrice, CurrentCostAsBase, PriceBySupplier, PriceDecimal,CustomerPart from PBSInfo", "").Tables(0)

            Dim dtBusInfo As DataTable = sqldb.getData("Select UseLowestPriceAS,FixedPriceUsePriceLvl,Activated999 from BusInfo", "").Tables(0)
            ' Rows(0) needs at least one BusInfo row; an empty table throws here and the method
            ' falls into the Catch and returns the "!" error text.
            Dim is999Active As Boolean = CBool(dtBusInfo.Rows(0).Item("Activated999"))

            ' arr starts with two slots; slot 0 always holds the header record, and the array is
            ' later grown to one slot per row and trimmed to the number of records actually
            ' emitted.
            Dim arr(1) As Object
            ' info has 100 slots, 0 to 99, and its position numbers are the field layout shared by
            ' the header and every data record, so a new field needs both a new header name and a
            ' larger array.
            Dim info(99) As Object

            info(0) = "recordcount" : info(1) = "part" : info(2) = "refpart" : info(3) = "descr" : info(4) = "grpcode" : info(5) = "prefsupp"
            info(6) = "location" : info(7) = "instkqty" : info(8) = "available" : info(9) = "localinstkqty" : info(10) = "localavailable" : info(11) = "weight"
            info(12) = "packsize" : info(13) = "volume" : info(14) = "picturefile" : info(15) = "notes" : info(16) = "markup" : info(17) = "minlvlqty"
            info(18) = "maxlvlqty" : info(19) = "suppordqty" : info(20) = "custordqty" : info(21) = "bkordqty" : info(22) = "price1"
            info(23) = "price2" : info(24) = "price3" : info(25) = "price4" : info(26) = "price5" : info(27) = "price6" : info(28) = "avecost"
            info(29) = "lastcost" : info(30) = "currcost" : info(31) = "taxcode" : info(32) = "pricelvl" : info(33) = "salqtymtd" : info(34) = "salqtyytd"
            info(35) = "salqtyly" : info(36) = "avesale" : info(37) = "lpurdate" : info(38) = "supppart" : info(39) = "suppfob" : info(40) = "suppcost"
            info(41) = "unitqty" : info(42) = "orderqty" : info(43) = "refprice" : info(44) = "price" : info(45) = "disc" : info(46) = "qtypricelevels" : info(47) = "barcode"
            info(48) = "serialno" : info(49) = "subgroup" : info(50) = "fixprice" : info(51) = "ord" : info(52) = "supp" : info(53) = "bkord"
            info(54) = "orderno" : info(55) = "cost" : info(56) = "nett" : info(57) = "partslabour" : info(58) = "status" : info(59) = "id"
            info(60) = "profit" : info(61) = "uid" : info(62) = "serialnumbers" : info(63) = "customerpricelevel"
            info(64) = "areaqtyavailable" : info(65) = "areadetails" : info(66) = "customerpart" : info(67) = "tag" : info(68) = "zerostock"
            info(69) = "deposit" : info(70) = "useqtymtd" : info(71) = "useqtyytd" : info(72) = "useqtyly" : info(73) = "duty" : info(74) = "suspended"
            info(75) = "packslip" : info(76) = "kitparts" : info(77) = "kitmanual" : info(78) = "lne" : info(79) = "invno" : info(80) = "seriallist"
            info(81) = "suppcsgnqty" : info(82) = "packingdetails" : info(83) = "altpartcount" : info(84) = "codefield" : info(85) = "unitsale"
            info(86) = "m2perbox" : info(87) = "m2perpallet" : info(88) = "pcsperbox" : info(89) = "pcsperm2" : info(90) = "boxqty" : info(91) = "palletqty" : info(92) = "pieceqty"
            info(93) = "locationlist" : info(94) = "storeid" : info(95) = "transitqty" : info(96) = "suppbcode" : info(97) = "locationtrn" : info(98) = "picturefilelist" : info(99) = "availabletrn"

            ' A non-empty WHArea selects the area variant: stock, order, level and sales columns
            ' come from the prodcsgn row for that area, while the product-wide totals are aliased
            ' Product*; without an area, those columns come from product itself.
            If WHArea > "" Then
                ss = "Select stktrans.uid, id, trntype, lne, stktrans.reference, stktrans.part, ord,supp ,bkord, supppart, [desc], stktrans.taxcode, refprice, disc, price,"
                ss = ss & " cost, nett, profit, partslabour, orderno, stktrans.status, serialno, serialnumbers,suspended,packslip,invno,"
                ss = ss & " boxqty,palletqty,pieceqty,transitqty,storeid,stktrans.location as locationtrn,stktrans.available,"
                ss = ss & " product.GrpCode, PrefSupp,Product.Location,Product.FixPrice,Product.KitManual,Product.Duty,"
                ss = ss & " product.InStkQty as ProductInstkQty, product.CustOrdQty as ProductCustOrdQty,product.JCOrdQty as ProductJCOrdQty,product.SuppCsgnQty as ProductSuppCsgnQty,"
                ss = ss & " prodcsgn.InStkQty, prodcsgn.CustOrdQty,prodcsgn.JCOrdQty, prodcsgn.MinLvlQty,prodcsgn. MaxLvlQty, prodcsgn.SuppOrdQty, prodcsgn.BkOrdQty,prodcsgn.SuppCsgnQty, "
                ss = ss & " Weight, Volume, Product.PackSize, Price1, Price2, Price3, Price4, Price5, Price6, Product.AveCost, Product.LastCost, Product.CurrCost, PriceLvl,"
                ss = ss & " prodcsgn.SalQtyMtd, prodcsgn.SalQtyYtd, prodcsgn.SalQtyLY, prodcsgn.AveSale, UnitQty, Product.LPurDate, BarCode, Product.SubGroup, Notes, Markup,product.deposit,"
                ss = ss & " prodcsgn.UseQtyMtd, prodcsgn.UseQtyYtd, prodcsgn.UseQtyLY, product.duty ,product.tag, zerostock, "
                ' These empty-string columns exist so the helpers can fill them and the row loop
                ' can read them even when a helper is skipped; with AreaDetailsYN False, columns
                ' such as KitParts, SerialList and CustomerPart are simply left blank.
                ss = ss & " '' as areaqty, '' as areadetails, '' as kitparts, '' as seriallist, '' as customerpart,'' as SupplierPart, '' as SupplierFOB, '' as SupplierCost, product.codefield,"
                ss = ss & " unitsale,m2perbox,m2perpallet,pcsperbox,pcsperm2,boxqty,palletqty,pieceqty,'' as packingdetails,'' as altpartcount, '' as locationlist"
                ' Left joins keep a transaction line even when it has no product or no prodcsgn
                ' row for the area; the missing columns arrive as nulls, which the & "" in the row
                ' loop turns into empty text.
                ss = ss & " from (stktrans left join product on product.part=stktrans.part) left join prodcsgn on (prodcsgn.part=product.part and prodcsgn.area ='" & sqlArea & "')"
            Else
                ss = "Select stktrans.uid, id, trntype, lne, stktrans.reference, stktrans.part, ord,supp ,bkord, supppart, [desc], stktrans.taxcode, refprice, disc, price,"
                ss = ss & " cost, nett, profit, partslabour, orderno, stktrans.status, serialno, serialnumbers, suspended,packslip,invno,"
                ss = ss & " boxqty,palletqty,pieceqty,transitqty,storeid,stktrans.location as locationtrn,stktrans.available,"
                ss = ss & " product.GrpCode, PrefSupp,Product.Location,Product.FixPrice,Product.KitManual,Product.Duty,"
                ss = ss & " product.InStkQty As ProductInstkQty, product.CustOrdQty As ProductCustOrdQty,product.JCOrdQty As ProductJCOrdQty,"
                ss = ss & " product.MinLvlQty As ProductMinLvlQty,product.MaxLvlQty As ProductMaxLvlQty, "
                ss = ss & " product.SuppOrdQty As ProductSuppOrdQty, product.BkOrdQty As ProductBkOrdQty,product.SuppCsgnQty as ProductSuppCsgnQty, "
                ss = ss & " Weight, Volume, Product.PackSize, Price1, Price2, Price3, Price4, Price5, Price6, AveCost, LastCost, CurrCost, PriceLvl,"
                ss = ss & " product.SalQtyMtd, product.SalQtyYtd, product.SalQtyLY, product.AveSale, UnitQty, LPurDate, BarCode, Product.SubGroup, Notes, Markup,product.deposit,"
                ss = ss & " product.UseQtyMtd, product.UseQtyYtd, product.UseQtyLY, product.tag, zerostock, "
                ss = ss & " '' as areaqty, '' as areadetails, '' as kitparts, '' as seriallist, '' as customerpart,'' as SupplierPart, '' as SupplierFOB, '' as SupplierCost, product.codefield, "
                ss = ss & " unitsale,m2perbox,m2perpallet,pcsperbox,pcsperm2,boxqty,palletqty,pieceqty,'' as packingdetails,'' as altpartcount, '' as locationlist"
                ss = ss & " from stktrans left join product On product.part=stktrans.part"
            End If
            ' Ordering by lne is required because the row loop detects a new line only by
            ' comparing each row's Lne with the previous row's Lne.
            ss = ss & " where id = '" & sqlID & "' order by lne"

            Dim stkTransProdData As DataTable = sqldb.getData(ss, "").Tables(0)

            ' AreaDetailsYN gates the area quantity, area detail, kit, customer-part, supplier and
            ' serial-number enrichments; the packing, alternate-part and location lookups below
            ' always run.
            If AreaDetailsYN Then

                Dim sa As String = "Select ProdCsgn.Part,ProdCsgn.Area, ProdCsgn.InStkQty,CustOrdQty,BkOrdQty,JCOrdQty"
                sa = sa & " from stktrans inner join prodcsgn on prodcsgn.part=stktrans.part "
                ' The condition part > '.' is a string comparison that drops lines whose part
                ' sorts at or before '.', which includes blank parts, so such lines get no
                ' enrichment rows.
                sa = sa + " where id = '" & sqlID & "' and stktrans.part>'.' order by stktrans.part,area"
                Dim stkTransAreaData As DataTable = sqldb.getData(sa, "").Tables(0)

                ' Each helper receives the current table and returns the table used from then on,
                ' so the sequence of calls below is the sequence in which the placeholder columns
                ' are populated.
                stkTransProdData = getStktransAreaQtySQL(WHArea, stkTransProdData, stkTransAreaData, DBLocation)

            End If


            If AreaDetailsYN Then
                ' Per-area detail is fetched only for a named area, because this join restricts
                ' prodcsgn to that single area.
                If WHArea > "" Then
                    Dim s As String = "Select ProdCsgn.Part,ProdCsgn.Area, ProdCsgn.InStkQty,CustOrdQty,SuppOrdQty,BkOrdQty,JCOrdQty,SuppCsgnQty,"
                    s = s & " MinLvlQty, MaxLvlQty, AveSale, SalQtyMtd, SalQtyYtd, UseQtyMtd, UseQtyYtd, UseQtyLY, "
                    s = s & " SalQtyLY, ProdCsgn.Location, FPurDate, LPurDate, FSaleDate, LSaleDate "
                    s = s + " from stktrans inner join prodcsgn on (prodcsgn.part=stktrans.part and prodcsgn.area =  '" & sqlArea & "')"
                    s = s + " where id = '" & sqlID & "' and stktrans.part >'.'  order by stktrans.part"
                    Dim stkTransAreaDetailsData As DataTable = sqldb.getData(s, "").Tables(0)
                    stkTransProdData = getStktransAreaDetailsSQL(WHArea, stkTransProdData, stkTransAreaDetailsData, DBLocation)
                End If

            End If

            If AreaDetailsYN Then
                Dim sKit As String = "Select KitCode,KitPart,KitQty"
                sKit = sKit & " from stktrans inner join Kit on kit.kitcode=stktrans.part "
                sKit = sKit + " where id = '" & sqlID & "' and stktrans.part >'.' order by stktrans.part"

                Dim stkTransKitData As DataTable = sqldb.getData(sKit, "").Tables(0)
                stkTransProdData = getStktransKitDetailsSQL(WHArea, stkTransProdData, stkTransKitData, DBLocation)

            End If

            If isQuoteOrCO And AreaDetailsYN Then
                ' This needs both a quote-type document and the CustomerPart setting;
                ' stktrans.reference is matched against custprce.custcode, so the reference serves
                ' as the customer code here.
                If dtPBSInfo.Rows(0).Item("CustomerPart") = True Then
                    Dim scp As String = "Select CustPrce.Part,CustPrce.CustPart"
                    ' Only customer prices that carry a non-blank customer part number are
                    ' returned, because of the custpart > '.' condition on the next line.
                    scp = scp & " from stktrans inner join custprce on (custprce.part=stktrans.part and custprce.custcode=stktrans.reference) "
                    scp = scp & " where id = '" & sqlID & "' and stktrans.part >'.' and custprce.custpart >'.'  order by stktrans.part"

                    Dim stkTransCPData As DataTable = sqldb.getData(scp, "").Tables(0)
                    stkTransProdData = getStktransCustomerPartSQL(WHArea, stkTransProdData, stkTransCPData, DBLocation)

                End If
            End If

            If isSOorGI And AreaDetailsYN Then

                Dim sSP As String = "Select ProdAlt.SuppProd,ProdAlt.SuppCode,ProdAlt.SuppPart,ProdAlt.SuppCost,SuppFOB"
                ' For sales-order and goods-in documents the reference is matched against
                ' prodalt.suppcode, so supplier part, cost and FOB values are looked up for that
                ' supplier only.
                sSP = sSP & " from stktrans inner join prodalt on (prodalt.suppprod=stktrans.part and prodalt.suppcode=stktrans.reference) "
                sSP = sSP & " where id = '" & sqlID & "' and stktrans.part >'.' order by prodalt.suppprod"

                Dim stkTransSPData As DataTable = sqldb.getData(sSP, "").Tables(0)

                stkTransProdData = getStktransSupplierDetailsSQL(WHArea, stkTransProdData, stkTransSPData, DBLocation)
            End If


            If AreaDetailsYN Then
                Dim ssn As String = "Select serialnumbers.part,serialnumbers.serialnumber"
                ssn = ssn & " from stktrans inner join serialnumbers on (serialnumbers.part=stktrans.part) "
                ssn = ssn + " where id = '" & sqlID & "' and stktrans.part >'.' order by stktrans.part"
                Dim stkTransSerNoData As DataTable = sqldb.getData(ssn, "").Tables(0)
                stkTransProdData = getStktransSerialListSQL(WHArea, stkTransProdData, stkTransSerNoData, DBLocation)

            End If


            ' Packing rows are fetched for every call, not only when AreaDetailsYN is set, and all
            ' prodpack columns are passed to the helper.
            Dim sp1 As String = "Select prodpack.*"
            sp1 = sp1 & " from stktrans inner join prodpack on (prodpack.part=stktrans.part) "
            sp1 = sp1 + " where id = '" & sqlID & "' and stktrans.part >'.' order by stktrans.part"

            Dim ProdPackData As DataTable = sqldb.getData(sp1, "").Tables(0)
            stkTransProdData = getStktransPackingDetailsSQL(WHArea, stkTransProdData, ProdPackData, DBLocation)


            Dim sa1 As String = "Select prodalt.suppprod, prodalt.supppart"
            sa1 = sa1 & " from stktrans inner join prodalt on (prodalt.suppprod=stktrans.part) "
            sa1 = sa1 + " where id = '" & sqlID & "' and stktrans.part >'.' order by stktrans.part"

            Dim ProdAltData As DataTable = sqldb.getData(sa1, "").Tables(0)
            stkTransProdData = getStktransAltPartCountSQL(WHArea, stkTransProdData, ProdAltData, DBLocation)


            Dim sl1 As String = "Select ProdLcn.*"
            ' Without an area, every product location row is returned; with an area, only
            ' locations whose csgnarea matches are returned.
            If WHArea = "" Then
                sl1 = sl1 & " from stktrans inner join prodlcn on (prodlcn.part=stktrans.part) "
            Else
                sl1 = sl1 & " from stktrans inner join prodlcn on (prodlcn.part=stktrans.part and prodlcn.csgnarea= '" & sqlArea & "')"
            End If
            sl1 = sl1 + " where id = '" & sqlID & "' and stktrans.part >'.' order by prodlcn.part,prodlcn.location"

            Dim ProdLcnData As DataTable = sqldb.getData(sl1, "").Tables(0)
            stkTransProdData = getStktransLocationListSQL(WHArea, stkTransProdData, ProdLcnData, DBLocation)

            If stkTransProdData.Rows.Count > 0 Then
                ' Str puts a leading space before a non-negative number and Trim removes it, so 3
                ' rows give "3", which becomes the first field of the header record.
                info(0) = Trim(Str(stkTransProdData.Rows.Count))
            Else
                info(0) = Trim(Str(0))
            End If
            arr(0) = String.Join("~_", info)

            Dim re As Integer = 0
            ' LTrNo starts at -1 so that the first row's Lne differs from it and always produces a
            ' record.
            Dim LTrNo As Integer = -1
            Dim dv3 As DataView = stkTransProdData.DefaultView
            If stkTransProdData.Rows.Count > 0 Then
                ' Sizing arr to Rows.Count gives indexes 0 to Count: the header plus one slot for
                ' every row, which is enough even if no Lne repeats.
                ReDim Preserve arr(stkTransProdData.Rows.Count)
                For i3 As Integer = 0 To stkTransProdData.Rows.Count - 1
                    ' Rows repeating the previous row's Lne are skipped, so only the first row for
                    ' each line number produces a record.
                    If stkTransProdData.Rows(i3).Item("Lne") <> LTrNo Then
                        ' Every field is cleared first so that no value from the previous record
                        ' carries over into a field this record leaves unset.
                        For i As Integer = 0 To info.Length - 1
                            info(i) = ""
                        Next
                        ' Data records also carry the table's total row count in field 0, and that
                        ' count includes any rows skipped for a repeated Lne.
                        info(0) = stkTransProdData.Rows.Count
                        info(1) = Trim(stkTransProdData.Rows(i3).Item("Part") & "")
                        info(2) = Trim(stkTransProdData.Rows(i3).Item("SuppPart") & "")
                        info(3) = Trim(stkTransProdData.Rows(i3).Item("Desc") & "")
                        info(51) = Val(stkTransProdData.Rows(i3).Item("Ord") & "")
                        info(52) = Val(stkTransProdData.Rows(i3).Item("Supp") & "")
                        info(53) = Val(stkTransProdData.Rows(i3).Item("BkOrd") & "")
                        info(54) = Trim(stkTransProdData.Rows(i3).Item("OrderNo") & "")
                        info(43) = Val(stkTransProdData.Rows(i3).Item("RefPrice") & "")
                        info(44) = Val(stkTransProdData.Rows(i3).Item("Price") & "")
                        info(45) = Trim(stkTransProdData.Rows(i3).Item("Disc") & "")
                        info(48) = Trim(stkTransProdData.Rows(i3).Item("SerialNo") & "")
                        info(62) = Trim(stkTransProdData.Rows(i3).Item("SerialNumbers") & "")
                        info(55) = Val(stkTransProdData.Rows(i3).Item("Cost") & "")
                        info(56) = Val(stkTransProdData.Rows(i3).Item("Nett") & "")
                        info(57) = Trim(stkTransProdData.Rows(i3).Item("partslabour") & "")
                        info(58) = Trim(stkTransProdData.Rows(i3).Item("Status") & "")
                        info(59) = Trim(stkTransProdData.Rows(i3).Item("ID") & "")
                        info(60) = Val(stkTransProdData.Rows(i3).Item("Profit") & "")
                        info(61) = Val(stkTransProdData.Rows(i3).Item("UID") & "")
                        ' Field 63 receives the same Disc value as field 45.
                        info(63) = Trim(stkTransProdData.Rows(i3).Item("Disc") & "")   'customer pricelevel
                        info(74) = Trim(stkTransProdData.Rows(i3).Item("Suspended") & "")
                        info(75) = Trim(stkTransProdData.Rows(i3).Item("PackSlip") & "")

                        info(78) = Trim(stkTransProdData.Rows(i3).Item("Lne") & "")
                        info(79) = Trim(stkTransProdData.Rows(i3).Item("InvNo") & "")
                        info(90) = Trim(stkTransProdData.Rows(i3).Item("boxqty") & "")
                        info(91) = Trim(stkTransProdData.Rows(i3).Item("palletqty") & "")
                        info(92) = Trim(stkTransProdData.Rows(i3).Item("pieceqty") & "")
                        info(94) = Trim(stkTransProdData.Rows(i3).Item("storeid") & "")
                        info(95) = Trim(stkTransProdData.Rows(i3).Item("transitqty") & "")
                        info(97) = Trim(stkTransProdData.Rows(i3).Item("LocationTrn") & "")
                        info(99) = Trim(stkTransProdData.Rows(i3).Item("Available") & "")


                        ' LastPart is written here but never read later in this method.
                        LastPart = Trim(stkTransProdData.Rows(i3).Item("Part") & "")

                        ' GrpCode, PrefSupp and Location go through fnPad, while most other text
                        ' fields are only trimmed.
                        info(4) = fnPad(stkTransProdData.Rows(i3).Item("GrpCode") & "")
                        info(5) = fnPad(stkTransProdData.Rows(i3).Item("PrefSupp") & "")
                        info(6) = fnPad(stkTransProdData.Rows(i3).Item("Location") & "")

                        info(7) = formatN1(Val(stkTransProdData.Rows(i3).Item("ProductInStkQty") & ""))
                        ' Product-wide availability is in-stock minus customer-ordered minus
                        ' job-ordered quantity, so 10 in stock with 3 and 2 ordered gives
                        ' formatN1(5).
                        info(8) = formatN1(Val(stkTransProdData.Rows(i3).Item("ProductInStkQty") & "") - Val(stkTransProdData.Rows(i3).Item("ProductCustOrdQty") & "") - Val(stkTransProdData.Rows(i3).Item("ProductJCOrdQty") & ""))

                        If WHArea > "" Then
                            ' The "#####0" format rounds to a whole number with no separators, so
                            ' 12.6 becomes "13"; in the area branch this is the area's own stock
                            ' rather than the product total.
                            info(9) = Format(Val(stkTransProdData.Rows(i3).Item("Instkqty") & ""), "#####0")
                            info(10) = formatN1(Val(stkTransProdData.Rows(i3).Item("Instkqty") & "") - Val(stkTransProdData.Rows(i3).Item("CustOrdQty") & "") - Val(stkTransProdData.Rows(i3).Item("JCOrdQty") & ""))

                            info(17) = formatN1(Val(stkTransProdData.Rows(i3).Item("MinLvlQty") & ""))
                            info(18) = formatN1(Val(stkTransProdData.Rows(i3).Item("MaxLvlQty") & ""))
                            info(19) = formatN1(Val(stkTransProdData.Rows(i3).Item("SuppOrdQty") & ""))
                            info(20) = formatN1(Val(stkTransProdData.Rows(i3).Item("CustOrdQty") & ""))
                            info(21) = formatN1(Val(stkTransProdData.Rows(i3).Item("BkOrdQty") & ""))

                            info(33) = formatN1(Val(stkTransProdData.Rows(i3).Item("SalQtyMtd") & ""))
                            info(34) = formatN1(Val(stkTransProdData.Rows(i3).Item("SalQtyYtd") & ""))
                            info(35) = formatN1(Val(stkTransProdData.Rows(i3).Item("SalQtyLY") & ""))
                            info(36) = formatN1(Val(stkTransProdData.Rows(i3).Item("AveSale") & ""))

                            info(70) = formatN1(Val(stkTransProdData.Rows(i3).Item("UseQtyMtd") & ""))
                            info(71) = formatN1(Val(stkTransProdData.Rows(i3).Item("UseQtyYtd") & ""))
                            info(72) = formatN1(Val(stkTransProdData.Rows(i3).Item("UseQtyLY") & ""))

                            info(81) = Format(Val(stkTransProdData.Rows(i3).Item("SuppCsgnQty") & ""), "#####0")


                        Else
                            ' Without an area, fields 9 and 10 repeat the product-wide values
                            ' already held in fields 7 and 8.
                            info(9) = Format(Val(stkTransProdData.Rows(i3).Item("ProductInstkqty") & ""), "#####0")
                            info(10) = formatN1(Val(stkTransProdData.Rows(i3).Item("ProductInstkqty") & "") - Val(stkTransProdData.Rows(i3).Item("ProductCustOrdQty") & "") - Val(stkTransProdData.Rows(i3).Item("ProductJCOrdQty") & ""))

                            info(17) = formatN1(Val(stkTransProdData.Rows(i3).Item("ProductMinLvlQty") & ""))
                            info(18) = formatN1(Val(stkTransProdData.Rows(i3).Item("ProductMaxLvlQty") & ""))
                            info(19) = formatN1(Val(stkTransProdData.Rows(i3).Item("ProductSuppOrdQty") & ""))
                            info(20) = formatN1(Val(stkTransProdData.Rows(i3).Item("ProductCustOrdQty") & ""))
                            info(21) = formatN1(Val(stkTransProdData.Rows(i3).Item("ProductBkOrdQty") & ""))

                            ' SalQtyMtd and the other sales and usage columns keep the same names
                            ' in both query variants, so these reads match the area branch but
                            ' come from product instead of prodcsgn.
                            info(33) = formatN1(Val(stkTransProdData.Rows(i3).Item("SalQtyMtd") & ""))
                            info(34) = formatN1(Val(stkTransProdData.Rows(i3).Item("SalQtyYtd") & ""))
                            info(35) = formatN1(Val(stkTransProdData.Rows(i3).Item("SalQtyLY") & ""))
                            info(36) = formatN1(Val(stkTransProdData.Rows(i3).Item("AveSale") & ""))

                            info(70) = formatN1(Val(stkTransProdData.Rows(i3).Item("UseQtyMtd") & ""))
                            info(71) = formatN1(Val(stkTransProdData.Rows(i3).Item("UseQtyYtd") & ""))
                            info(72) = formatN1(Val(stkTransProdData.Rows(i3).Item("UseQtyLY") & ""))

                            info(81) = Format(Val(stkTransProdData.Rows(i3).Item("ProductSuppCsgnQty") & ""), "#####0")

                        End If

                        ' Weight, pack size and volume are copied as text without Trim or Val, so
                        ' the database formatting is kept.
                        info(11) = stkTransProdData.Rows(i3).Item("Weight") & ""
                        info(12) = stkTransProdData.Rows(i3).Item("PackSize") & ""
                        info(13) = stkTransProdData.Rows(i3).Item("Volume") & ""

                        ' Each row makes one check on disk; field 14 holds just the file name, not
                        ' the full path, and is empty when no picture exists.
                        PicFilePath = filepath + Trim(stkTransProdData.Rows(i3).Item("Part") & "") & ".jpg"

                        If File.Exists(PicFilePath) Then
                            info(14) = Trim(stkTransProdData.Rows(i3).Item("Part") & "") & ".jpg"
                        Else
                            info(14) = ""
                        End If
                        info(15) = Trim(stkTransProdData.Rows(i3).Item("Notes") & "")
                        info(16) = Trim(stkTransProdData.Rows(i3).Item("Markup") & "")

                        info(22) = Val(stkTransProdData.Rows(i3).Item("Price1") & "")
                        info(23) = Val(stkTransProdData.Rows(i3).Item("Price2") & "")
                        info(24) = Val(stkTransProdData.Rows(i3).Item("Price3") & "")
                        info(25) = Val(stkTransProdData.Rows(i3).Item("Price4") & "")
                        info(26) = Val(stkTransProdData.Rows(i3).Item("Price5") & "")
                        info(27) = Val(stkTransProdData.Rows(i3).Item("Price6") & "")

                        info(28) = Val(stkTransProdData.Rows(i3).Item("AveCost") & "")
                        info(29) = Val(stkTransProdData.Rows(i3).Item("LastCost") & "")
                        info(30) = Val(stkTransProdData.Rows(i3).Item("CurrCost") & "")

                        info(31) = stkTransProdData.Rows(i3).Item("TaxCode") & ""
                        info(32) = stkTransProdData.Rows(i3).Item("PriceLvl") & ""
                        info(37) = stkTransProdData.Rows(i3).Item("LPurDate") & ""

                        info(38) = "" : info(39) = "" : info(40) = ""
                        info(41) = Trim(stkTransProdData.Rows(i3).Item("UnitQty") & "")
                        info(42) = ""
                        info(46) = ""
                        info(47) = Trim(stkTransProdData.Rows(i3).Item("BarCode") & "")
                        info(49) = Trim(stkTransProdData.Rows(i3).Item("SubGroup") & "")
                        info(50) = Trim(stkTransProdData.Rows(i3).Item("FixPrice") & "")
                        info(67) = Trim(stkTransProdData.Rows(i3).Item("Tag") & "")
                        info(68) = stkTransProdData.Rows(i3).Item("ZeroStock") & ""
                        info(69) = Trim(stkTransProdData.Rows(i3).Item("Deposit") & "")
                        info(73) = Trim(stkTransProdData.Rows(i3).Item("Duty") & "")

                        info(77) = Trim(stkTransProdData.Rows(i3).Item("KitManual") & "")

                        ' CustomerPart is taken without & "" and Trim, so it is whatever the
                        ' customer-part helper or the placeholder column holds.
                        info(66) = stkTransProdData.Rows(i3).Item("CustomerPart")

                        If isSOorGI Then
                            info(38) = Trim(stkTransProdData.Rows(i3).Item("SupplierPart") & "")
                            ' The "#####.#0" format always shows two decimals with no leading
                            ' zero, so 12.5 becomes "12.50" and 0.5 becomes ".50".
                            info(39) = Format(Val(stkTransProdData.Rows(i3).Item("SupplierFOB") & ""), "#####.#0")
                            info(40) = Format(Val(stkTransProdData.Rows(i3).Item("SupplierCost") & ""), "#####.#0")
                        End If


                        ' Area quantity and detail text are sent only when AreaDetailsYN is set,
                        ' because otherwise those columns were never filled.
                        If AreaDetailsYN Then
                            info(64) = Trim(stkTransProdData.Rows(i3).Item("areaqty") & "")

                            info(65) = Trim(stkTransProdData.Rows(i3).Item("areadetails") & "")
                        Else
                            info(64) = ""
                            info(65) = ""
                        End If
                        ' Field 80 is only a "True"/"False" flag for whether any serial numbers
                        ' were found, not the list of serial numbers itself.
                        info(80) = "False"
                        If Trim(stkTransProdData.Rows(i3).Item("SerialList")) > "" Then
                            info(80) = "True"
                        End If
                        info(82) = stkTransProdData.Rows(i3).Item("PackingDetails")
                        info(83) = Trim(stkTransProdData.Rows(i3).Item("altpartcount") & "")
                        info(84) = Trim(stkTransProdData.Rows(i3).Item("Codefield") & "")
                        info(85) = Trim(stkTransProdData.Rows(i3).Item("UnitSale") & "")
                        info(86) = Trim(stkTransProdData.Rows(i3).Item("M2PerBox") & "")
                        info(87) = Trim(stkTransProdData.Rows(i3).Item("M2PerPallet") & "")
                        info(88) = Trim(stkTransProdData.Rows(i3).Item("PcsPerBox") & "")
                        info(89) = Trim(stkTransProdData.Rows(i3).Item("PcsPerM2") & "")

                        ' The kit part and location lists are copied as the helpers left them in
                        ' the KitParts and LocationList columns.
                        info(76) = stkTransProdData.Rows(i3).Item("KitParts")
                        info(93) = stkTransProdData.Rows(i3).Item("LocationList")

                        ' Records start at slot 1 because slot 0 holds the header, and re counts
                        ' the records emitted so far.
                        arr(re + 1) = String.Join("~_", info)
                        re = re + 1
                    End If
                    ' LTrNo is updated on every row, including skipped ones, so it always holds
                    ' the Lne of the row just seen.
                    LTrNo = stkTransProdData.Rows(i3).Item("Lne")
                Next
                ' This trims the unused slots left by skipped rows; for example, rows with Lne 1,
                ' 1, 2 and 3 size arr to 5 slots, emit 3 records, and are trimmed to arr(3).
                ReDim Preserve arr(re)
                sw.Stop()
                sList = String.Join("~|", arr)
            End If

            ' Closing here releases the connection on the success path before the result is
            ' returned.
            sqldb.close()

            sOLD = sList

        Catch ex As Exception

            ' The log entry names the runtime type and this method, and only the exception message
            ' is recorded.
            PBS.LogError(Me.GetType.Name & " : " & Reflection.MethodBase.GetCurrentMethod().Name, ex.Message)
            sqldb.close()
            ' A leading "!" marks an error result; a successful result instead begins with the row
            ' count, for example "3~_part~_...".
            sOLD = "!" & ex.Message

        End Try

        Return sOLD

    End Function

#End Region

End Class
