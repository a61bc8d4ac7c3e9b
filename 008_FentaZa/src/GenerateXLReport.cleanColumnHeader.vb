' Option Compare Text makes every string comparison in this file ignore letter case, which is what
' lets the long Select Case in cleanColumnHeader match a column name however the caller spelled
' it. The function is the file's only member, and its flow is one name in and one literal heading
' out, with no state shared between calls and no call order to keep. Headings follow no single
' casing rule: each is the text written in its own Return, mostly mixed case with capitalised
' acronyms, plus several irregular spellings that callers may depend on. Because some names are
' listed more than once, the order of the Cases decides the result, not only the text they hold.
' Both LCase and the text comparison follow the current culture the program runs under.
Option Compare Text

Partial Public Class GenerateXLReport

    ''' <summary>
    ''' Maps a database column name to the heading text used for a spreadsheet report column. It
    ''' keeps no state and reads nothing but its argument, so the same name always gives the same
    ''' heading. A name not listed below, an empty string and Nothing all come back as an empty
    ''' string. A caller that writes the result straight into a header cell therefore gets a blank
    ''' heading, not an error.
    ''' </summary>
    Public Function cleanColumnHeader(colName As String) As String

        ' The name is lower-cased before matching, and with Option Compare Text the Case
        ' comparisons also ignore letter case. So "UnCode", "UNCODE" and "uncode" all give
        ' "UNCode". Spaces are not trimmed, so " uid" or "uid " matches nothing and returns an
        ' empty string. Select Case tests the cases from the top and stops at the first match.
        ' When a name is listed more than once, only its first Case decides the heading, so a
        ' changed or added heading has to go at the first occurrence of that name.
        Select Case LCase(colName)
            ' "uid" is listed several times further down. This Case answers for all of them and
            ' returns "UID".
            Case "uid"
                Return "UID"
            ' The match is on the whole lowered string, never on a prefix or a part of it. So
            ' "uncode" matches here, but "uncodes", "un_code" or "uncode1" reach no Case and fall
            ' through to the empty result after End Select.
            Case "uncode"
                ' Each heading is returned exactly as written in its Return, with no casing rule
                ' applied afterwards. Acronyms stay upper case, as here, where "uncode" becomes
                ' "UNCode".
                Return "UNCode"

            ' The Case values are written in lower case, which keeps them equal to what LCase
            ' produces. Under Option Compare Text they would match even if written in mixed case,
            ' so a new entry still matches if typed as "Description". Lower case is the list's own
            ' convention, not something the comparison needs.
            Case "description"
                Return "Description"

            ' "DGClass" keeps its two leading capitals together, as "DGCode" does further down. A
            ' caller passing "DgClass" still lands here, because the input's casing is dropped
            ' before the comparison, and gets "DGClass" back.
            Case "dgclass"
                Return "DGClass"

            ' Worked trace: a column reported as "HAZCHEMCODE" becomes "hazchemcode" through
            ' LCase, equals this Case, and the heading returned is "HazChemCode". The casing of
            ' the result comes only from this literal, never from the caller's spelling.
            Case "hazchemcode"
                Return "HazChemCode"

            Case "packinggroup"
                Return "PackingGroup"

            ' A generic name such as "other" is matched like any other text and is not a
            ' catch-all. Names that match nothing leave the Select and reach the empty-string
            ' Return at the end, not this Case.
            Case "other"
                Return "Other"

            Case "displaycode"
                Return "DisplayCode"

            Case "mfgcode"
                Return "MfgCode"

            ' "part" is one of the shortest names in the list. Longer names that start with it,
            ' such as "partsales" or "partcogs", have their own Cases further down and do not stop
            ' here, because Select Case compares whole strings.
            Case "part"
                Return "Part"

            ' This is the first "desc" Case, so every "desc" column is headed "Description", the
            ' same heading "description" gets above. A result set holding both columns ends up
            ' with two columns headed "Description".
            Case "desc"
                Return "Description"

            ' "subgroup" gives "SubGroup" with an inner capital, while "group" just below gives
            ' "Group". Each heading is chosen for its own name, so changing the literal for one
            ' leaves the other untouched.
            Case "subgroup"
                Return "SubGroup"

            ' "group" is a plain text match on the column's name. Any column called "Group", in
            ' any casing, gets this heading, whatever the column holds.
            Case "group"
                Return "Group"

            ' Only the plain lettered prices get a space: "pricea" gives "Price A" and "pricef"
            ' gives "Price F". "oldpricea", "proppricea" and "newrefpricea" come back with no
            ' space, for example "OldPriceA". Anything that looks up a column by heading text must
            ' use the spaced form for these six.
            Case "pricea"
                Return "Price A"

            Case "priceb"
                Return "Price B"

            Case "pricec"
                Return "Price C"

            ' "priced" is an exact name. "pricedisc1" to "pricedisc5" and "pricedisk" share its
            ' first six letters but are different whole strings, so they pass this Case and are
            ' matched by their own entries, giving "PriceDisc1" and "PriceDisk".
            Case "priced"
                Return "Price D"

            ' "disccode" gives "DiscCode", and its counterpart "olddisccode" further on gives
            ' "OldDiscCode". A heading that starts with "Old" can therefore be told apart from the
            ' current one by its first three letters.
            Case "disccode"
                Return "DiscCode"

            Case "cost"
                Return "Cost"

            ' Matching uses the name alone. The function never sees the column's type or values,
            ' so "dateupdated" gets "DateUpdated" whether the column holds dates, text or nothing
            ' at all.
            Case "dateupdated"
                Return "DateUpdated"

            ' This is the first "barcode" Case, so every "barcode" column is headed "Barcode",
            ' with a lower-case c.
            Case "barcode"
                Return "Barcode"

            ' Short acronym names such as "oem", "sku", "roi", "abn", "pin" and "dob" come back
            ' fully upper case only because their Return literals are written that way. No rule in
            ' the function derives this from the input.
            Case "oem"
                Return "OEM"

            Case "taxrate"
                Return "TaxRate"

            ' The "oldprice" entries come in two families, lettered ("oldpricea" to "oldpricef")
            ' and numbered ("oldprice1" to "oldprice6"). Both families are written without spaces,
            ' so "oldpricea" gives "OldPriceA" and "oldprice1" gives "OldPrice1".
            Case "oldpricea"
                Return "OldPriceA"

            Case "oldpriceb"
                Return "OldPriceB"

            Case "oldpricec"
                Return "OldPriceC"

            Case "oldpriced"
                Return "OldPriceD"

            Case "olddisccode"
                Return "OldDiscCode"

            Case "oldcost"
                Return "OldCost"

            Case "olddateupdated"
                Return "OldDateUpdated"

            ' Worked trace: "Hits" in any casing lowers to "hits" and returns "Hits". "hitdate" is
            ' a separate, longer name and gets "HitDate", so a caller that needs both headings has
            ' to pass both names.
            Case "hits"
                Return "Hits"

            Case "hitdate"
                Return "HitDate"

            Case "superseded"
                Return "Superseded"

            Case "newpart"
                Return "NewPart"

            Case "pricee"
                Return "Price E"

            Case "pricef"
                Return "Price F"

            Case "oldpricee"
                Return "OldPriceE"

            Case "oldpricef"
                Return "OldPriceF"

            Case "packsize"
                Return "PackSize"

            ' "propcost" gives "PropCost", and "proppricea" to "proppricef" give "PropPriceA" to
            ' "PropPriceF". The lettered names are split, with a to c here and d to f after
            ' "brand". Each of these names appears only once, so their position in the list does
            ' not change their headings.
            Case "propcost"
                Return "PropCost"

            Case "proppricea"
                Return "PropPriceA"

            Case "proppriceb"
                Return "PropPriceB"

            Case "proppricec"
                Return "PropPriceC"

            Case "status"
                Return "Status"

            Case "stocked"
                Return "Stocked"

            ' "newrefpricea" and "newrefpriceb" are the only "newref" names listed. A name such as
            ' "newrefpricec" reaches no Case and returns an empty string.
            Case "newrefpricea"
                Return "NewRefPriceA"

            Case "newrefpriceb"
                Return "NewRefPriceB"

            Case "brand"
                Return "Brand"

            Case "proppriced"
                Return "PropPriceD"

            Case "proppricee"
                Return "PropPriceE"

            Case "proppricef"
                Return "PropPriceF"

            ' "category" gives "Category" and "subcategory" gives "SubCategory", the same
            ' inner-capital pattern as "group" and "subgroup". "reportgroup" just below likewise
            ' gives "ReportGroup".
            Case "category"
                Return "Category"

            Case "subcategory"
                Return "SubCategory"

            Case "reportgroup"
                Return "ReportGroup"

            ' "compressedpart" gives "CompressedPart". "newpart", "numericpart", "shortpart",
            ' "storedpart" and "altpart" each have their own literal ending in "Part", for example
            ' "shortpart" gives "ShortPart".
            Case "compressedpart"
                Return "CompressedPart"

            Case "sku"
                Return "SKU"

            Case "uid"
                Return "UID"

            Case "markup"
                Return "Markup"

            ' "minlvl" and "maxlvl" give "MinLvl" and "MaxLvl", while "minlvlqty" and "minlvlval"
            ' give "MinLvlQty" and "MinLvlVal". "minstk" and "minsea" give "MinStk" and "MinSea".
            ' Each is an exact name, so a shorter name never captures a longer one.
            Case "minlvl"
                Return "MinLvl"

            Case "maxlvl"
                Return "MaxLvl"

            Case "suppliercode"
                Return "SupplierCode"

            Case "profile"
                Return "Profile"

            ' "aapi" gives "AAPI" in full capitals, like the other short acronym names. Its
            ' letters are taken as written and nothing is derived from them.
            Case "aapi"
                Return "AAPI"

            Case "area"
                Return "Area"

            Case "part"
                Return "Part"

            ' "descr" is a separate name from "desc" and "description" and keeps its own heading,
            ' "Descr".
            Case "descr"
                Return "Descr"

            Case "barcode"
                Return "BarCode"

            Case "grpcode"
                Return "GrpCode"

            ' "price1" to "price6" are numbered prices and come back without a space, so "price1"
            ' gives "Price1". Only the lettered forms get a space, so a search for "Price 1" finds
            ' no heading produced by this function.
            Case "price1"
                Return "Price1"

            Case "price2"
                Return "Price2"

            Case "price3"
                Return "Price3"

            Case "price4"
                Return "Price4"

            Case "price5"
                Return "Price5"

            Case "price6"
                Return "Price6"

            Case "pricelvl"
                Return "PriceLvl"

            Case "taxcode"
                Return "TaxCode"

            ' "pricepc1" to "pricepc6" give "PricePc1" to "PricePc6", with a capital on "Pc". The
            ' same "Pc" spelling appears in the profit names, for example "pftpcmtd" gives
            ' "PftPcMtd".
            Case "pricepc1"
                Return "PricePc1"

            Case "pricepc2"
                Return "PricePc2"

            Case "pricepc3"
                Return "PricePc3"

            Case "pricepc4"
                Return "PricePc4"

            Case "pricepc5"
                Return "PricePc5"

            Case "pricepc6"
                Return "PricePc6"

            ' The promo numbers run from "promo1" to "promo5" here, and "promo6" is listed further
            ' down next to "future6". Each name appears once, so "promo6" still gives "Promo6"
            ' despite being apart from the others.
            Case "promo1"
                Return "Promo1"

            Case "promo2"
                Return "Promo2"

            Case "promo3"
                Return "Promo3"

            Case "promo4"
                Return "Promo4"

            Case "promo5"
                Return "Promo5"

            ' "prostdate" gives "ProStDate" and "profindate" gives "ProFinDate". Each part is
            ' capitalised as the literal spells it, since no rule is applied to the input.
            Case "prostdate"
                Return "ProStDate"

            Case "profindate"
                Return "ProFinDate"

            ' "future1" to "future6" and the bare "future" are separate names. "future" gives
            ' "Future" and "future3" gives "Future3", and "futstartdt" gives "FutStartDt".
            Case "future1"
                Return "Future1"

            Case "future2"
                Return "Future2"

            Case "future3"
                Return "Future3"

            Case "future4"
                Return "Future4"

            Case "future5"
                Return "Future5"

            Case "futstartdt"
                Return "FutStartDt"

            ' "lastcost", "avecost", "currcost" and "futcost" give "LastCost", "AveCost",
            ' "CurrCost" and "FutCost". Their "old" counterparts further down put "Old" in front,
            ' for example "oldavecost" gives "OldAveCost".
            Case "lastcost"
                Return "LastCost"

            Case "avecost"
                Return "AveCost"

            Case "currcost"
                Return "CurrCost"

            Case "futcost"
                Return "FutCost"

            Case "labour"
                Return "Labour"

            Case "duty"
                Return "Duty"

            Case "weight"
                Return "Weight"

            Case "location"
                Return "Location"

            Case "packing"
                Return "Packing"

            Case "oem"
                Return "OEM"

            Case "subgroup"
                Return "SubGroup"

            Case "kit"
                Return "Kit"

            ' The sales, purchase and profit names end in "mtd", "ytd" or "ly". In most of these
            ' Returns the ending is written "Mtd", "Ytd" or "Ly", so "salqtyytd" gives
            ' "SalQtyYtd". A few names differ: "useqtyly" gives "UseQtyLY", "sotrnly" gives
            ' "SOTrnLY" and "recmtd" gives "RecMTD".
            Case "salqtymtd"
                Return "SalQtyMtd"

            Case "purqtymtd"
                Return "PurQtyMtd"

            Case "pftpcmtd"
                Return "PftPcMtd"

            Case "salqtyytd"
                Return "SalQtyYtd"

            Case "purqtyytd"
                Return "PurQtyYtd"

            Case "pftpcytd"
                Return "PftPcYtd"

            Case "salqtyly"
                Return "SalQtyLy"

            Case "purqtyly"
                Return "PurQtyLy"

            Case "pftpcly"
                Return "PftPcLy"

            ' Quantity and value pairs share a stem and differ only in the last part: "instkqty"
            ' gives "InStkQty" and "instkval" gives "InStkVal". The same holds for "custordqty"
            ' and "custordval", "suppordqty" and "suppordval", and "bkordqty" and "bkordval".
            Case "instkqty"
                Return "InStkQty"

            Case "minlvlqty"
                Return "MinLvlQty"

            Case "maxlvlqty"
                Return "MaxLvlQty"

            Case "custordqty"
                Return "CustOrdQty"

            Case "suppordqty"
                Return "SuppOrdQty"

            Case "bkordqty"
                Return "BkOrdQty"

            Case "wksupply"
                Return "WkSupply"

            Case "salvalmtd"
                Return "SalValMtd"

            Case "purvalmtd"
                Return "PurValMtd"

            Case "pftvalmtd"
                Return "PftValMtd"

            Case "pftvalytd"
                Return "PftValYtd"

            Case "purvalytd"
                Return "PurValYtd"

            Case "salvalytd"
                Return "SalValYtd"

            Case "salvally"
                Return "SalValLy"

            ' This is the first "purvally" Case, so the heading is always "PurValLy", in the same
            ' form as "salvally" and "pftvally".
            Case "purvally"
                Return "PurValLy"

            Case "pftvally"
                Return "PftValLy"

            Case "instkval"
                Return "InStkVal"

            Case "minlvlval"
                Return "MinLvlVal"

            Case "maxlvlval"
                Return "MaxLvlVal"

            Case "custordval"
                Return "CustOrdVal"

            Case "suppordval"
                Return "SuppOrdVal"

            Case "bkordval"
                Return "BkOrdVal"

            Case "roi"
                Return "ROI"

            ' Date names with a one-letter prefix keep that letter upper case. "fpurdate" gives
            ' "FPurDate", "lpurdate" gives "LPurDate", "fsaledate" gives "FSaleDate" and
            ' "lsaledate" gives "LSaleDate". The shorter "fsale" and "lsale" are separate names
            ' listed later and give "FSale" and "LSale".
            Case "fpurdate"
                Return "FPurDate"

            Case "lpurdate"
                Return "LPurDate"

            Case "fsaledate"
                Return "FSaleDate"

            Case "lsaledate"
                Return "LSaleDate"

            Case "notes"
                Return "Notes"

            Case "picture"
                Return "Picture"

            Case "prefsupp"
                Return "PrefSupp"

            Case "allocqty"
                Return "AllocQty"

            Case "allocval"
                Return "AllocVal"

            Case "active"
                Return "Active"

            ' "labprint", "labprice" and the later "labretail" give "LabPrint", "LabPrice" and
            ' "LabRetail". By contrast, "labline1" to "labline4" give "Labline1" to "Labline4",
            ' with a lower-case l in "line".
            Case "labprint"
                Return "LabPrint"

            Case "labprice"
                Return "LabPrice"

            Case "markup"
                Return "Markup"

            ' "romanual" comes back as "Romanual", with only the first letter capitalised. The
            ' neighbouring "rotrend" gives "RoTrend".
            Case "romanual"
                Return "Romanual"

            Case "rotrend"
                Return "RoTrend"

            Case "codefield"
                Return "CodeField"

            Case "unitqty"
                Return "UnitQty"

            Case "packsize"
                Return "PackSize"

            Case "reference"
                Return "Reference"

            Case "volume"
                Return "Volume"

            Case "deposit"
                Return "Deposit"

            Case "labline1"
                Return "Labline1"

            Case "labline2"
                Return "Labline2"

            Case "labline3"
                Return "Labline3"

            Case "labline4"
                Return "Labline4"

            Case "specs1"
                Return "Specs1"

            Case "specs2"
                Return "Specs2"

            Case "specs3"
                Return "Specs3"

            Case "unitpurch"
                Return "UnitPurch"

            Case "unitsale"
                Return "UnitSale"

            Case "prefsupp2"
                Return "PrefSupp2"

            Case "kitmanual"
                Return "KitManual"

            Case "localqty"
                Return "LocalQty"

            Case "localval"
                Return "LocalVal"

            ' "count" is matched only as the exact name and gives "Count". "newcount" and
            ' "trncount" are separate entries giving "NewCount" and "TrnCount".
            Case "count"
                Return "Count"

            Case "openqty"
                Return "OpenQty"

            Case "openval"
                Return "OpenVal"

            Case "pqty1"
                Return "PQty1"

            Case "pqty2"
                Return "PQty2"

            Case "pqty3"
                Return "PQty3"

            Case "pqty4"
                Return "PQty4"

            ' "pqty5" and "pqty6" give "Pqty5" and "Pqty6", while "pqty1" to "pqty4" give "PQty1"
            ' to "PQty4".
            Case "pqty5"
                Return "Pqty5"

            Case "pqty6"
                Return "Pqty6"

            Case "avesale"
                Return "AveSale"

            ' "air" and "sea" match only those exact three-letter names. "minsea" and "maxsea" are
            ' longer names with their own Cases, giving "MinSea" and "MaxSea".
            Case "air"
                Return "Air"

            Case "sea"
                Return "Sea"

            Case "fixprice"
                Return "FixPrice"

            Case "fixedsupplier"
                Return "FixedSupplier"

            Case "createdate"
                Return "CreateDate"

            Case "startcycle"
                Return "StartCycle"

            Case "finishcycle"
                Return "FinishCycle"

            Case "spring"
                Return "Spring"

            Case "summer"
                Return "Summer"

            Case "autumn"
                Return "Autumn"

            Case "winter"
                Return "Winter"

            Case "fixactive"
                Return "FixActive"

            Case "promo6"
                Return "Promo6"

            Case "future6"
                Return "Future6"

            Case "labretail"
                Return "LabRetail"

            Case "useqtymtd"
                Return "UseQtyMtd"

            Case "useqtyytd"
                Return "UseQtyYtd"

            ' "useqtyly" ends in "LY" with both letters capitalised, unlike "useqtymtd" and
            ' "useqtyytd" just above, which give "UseQtyMtd" and "UseQtyYtd". A case-sensitive
            ' comparison against these headings must use that exact spelling.
            Case "useqtyly"
                Return "UseQtyLY"

            Case "kityn"
                Return "KitYn"

            Case "kitpartcost"
                Return "KitPartCost"

            Case "kitlabcost"
                Return "KitLabCost"

            Case "fixfob"
                Return "FixFOB"

            Case "lastsupp"
                Return "LastSupp"

            Case "sample"
                Return "Sample"

            ' "zerostock" gives "Zerostock", with only the first letter capitalised, while
            ' "hostock" gives "HOStock".
            Case "zerostock"
                Return "Zerostock"

            Case "commitqty"
                Return "CommitQty"

            ' "wipqty" gives "WIPQty", with three capitals before "Qty". It follows the same form
            ' as "ieqty" giving "IEQty".
            Case "wipqty"
                Return "WIPQty"

            Case "priceupdated"
                Return "PriceUpdated"

            Case "tag"
                Return "Tag"

            Case "category"
                Return "Category"

            Case "newcount"
                Return "NewCount"

            ' "stinitialise" and "stupdated" give "STInitialise" and "STUpdated", and "stqty" and
            ' "stval" give "STQty" and "STVal". The two-letter "st" start is upper case in each of
            ' these headings.
            Case "stinitialise"
                Return "STInitialise"

            Case "stupdated"
                Return "STUpdated"

            Case "shortpart"
                Return "ShortPart"

            Case "oldprice1"
                Return "OldPrice1"

            Case "oldprice2"
                Return "OldPrice2"

            Case "oldprice3"
                Return "OldPrice3"

            Case "oldprice4"
                Return "OldPrice4"

            Case "oldprice5"
                Return "OldPrice5"

            Case "oldprice6"
                Return "OldPrice6"

            Case "oldlastcost"
                Return "OldLastCost"

            Case "oldavecost"
                Return "OldAveCost"

            Case "oldcurrcost"
                Return "OldCurrCost"

            Case "oldtaxcode"
                Return "OldTaxCode"

            ' The two-letter starts "ie", "gi", "st", "ti" and "kt" stay in capitals in both the
            ' quantity and the value headings, so "ieqty" gives "IEQty" and "ktval" gives "KTVal".
            ' The "fwd" names put "Fwd" in front: "fwdieqty" gives "FwdIEQty" and "fwdgiopenval"
            ' gives "FwdGIOpenVal".
            Case "ieqty"
                Return "IEQty"

            Case "giqty"
                Return "GIQty"

            Case "stqty"
                Return "STQty"

            Case "tiqty"
                Return "TIQty"

            Case "ktqty"
                Return "KTQty"

            Case "ieval"
                Return "IEVal"

            Case "gival"
                Return "GIVal"

            Case "stval"
                Return "STVal"

            Case "tival"
                Return "TIVal"

            Case "ktval"
                Return "KTVal"

            Case "packqty"
                Return "PackQty"

            Case "packval"
                Return "PackVal"

            Case "lastmodified"
                Return "LastModified"

            Case "lastcomdate"
                Return "LastComDate"

            Case "batchno"
                Return "BatchNo"

            Case "pricelist"
                Return "PriceList"

            Case "lastrefsupplier"
                Return "LastRefSupplier"

            Case "lastrefdate"
                Return "LastRefDate"

            ' Names with a digit inside are matched as plain text: "m2perbox" gives "M2PerBox" and
            ' "pcsperm2" gives "PcsPerM2". LCase leaves digits as they are, so "M2PERBOX" lowers
            ' to "m2perbox" and matches here.
            Case "m2perbox"
                Return "M2PerBox"

            Case "m2perpallet"
                Return "M2PerPallet"

            Case "pcsperm2"
                Return "PcsPerM2"

            Case "pcsperbox"
                Return "PcsPerBox"

            Case "laststocktakebatchno"
                Return "LastStockTakeBatchNo"

            Case "openingqty"
                Return "OpeningQty"

            Case "openingval"
                Return "OpeningVal"

            Case "closingqty"
                Return "ClosingQty"

            Case "closingval"
                Return "ClosingVal"

            Case "refcostchanged"
                Return "RefCostChanged"

            Case "labelrequired"
                Return "LabelRequired"

            Case "costchanged"
                Return "CostChanged"

            ' "priceachanged" gives "PriceAChanged" with no space, while "pricea" gives "Price A".
            ' A whole-string match keeps the two apart.
            Case "priceachanged"
                Return "PriceAChanged"

            Case "jcordqty"
                Return "JCOrdQty"

            Case "jcordval"
                Return "JCOrdVal"

            Case "lastgiinvoice"
                Return "LastGIInvoice"

            Case "fwdieqty"
                Return "FwdIEQty"

            Case "fwdieval"
                Return "FwdIEVal"

            Case "fwdgiqty"
                Return "FwdGIQty"

            Case "fwdgival"
                Return "FwdGIVal"

            Case "fwdieopenqty"
                Return "FwdIEOpenQty"

            Case "fwdieopenval"
                Return "FwdIEOpenVal"

            Case "fwdgiopenqty"
                Return "FwdGIOpenQty"

            Case "fwdgiopenval"
                Return "FwdGIOpenVal"

            Case "uid"
                Return "UID"

            Case "status"
                Return "Status"

            Case "sotrnmtd"
                Return "SOTrnMtd"

            Case "sotrnytd"
                Return "SOTrnYtd"

            Case "sotrnly"
                Return "SOTrnLY"

            Case "supporddate"
                Return "SuppOrdDate"

            Case "hostock"
                Return "HOStock"

            Case "compressedpart"
                Return "CompressedPart"

            Case "suggordtotal"
                Return "SuggOrdTotal"

            Case "brand"
                Return "Brand"

            Case "numericpart"
                Return "NumericPart"

            Case "validlocation"
                Return "ValidLocation"

            ' The "fp" names keep "FP" in capitals: "fpesrdate" gives "FPESRDate", "fpdueinfull"
            ' gives "FPDueInFull" and "fppaiddate" gives "FPPaidDate".
            Case "fpesrdate"
                Return "FPESRDate"

            Case "fptodate"
                Return "FPToDate"

            Case "fpdueinfull"
                Return "FPDueInFull"

            Case "fpesramount"
                Return "FPESRAmount"

            Case "fpfactoryrebate"
                Return "FPFactoryRebate"

            Case "fpotherrebate"
                Return "FPOtherRebate"

            Case "fppaiddate"
                Return "FPPaidDate"

            ' "pricefretail" gives "PriceFRetail". It is not caught by "pricef", because whole
            ' strings are compared, so it keeps its own heading rather than "Price F".
            Case "pricefretail"
                Return "PriceFRetail"

            Case "core"
                Return "Core"

            Case "nonrange"
                Return "NonRange"

            Case "picturefile"
                Return "PictureFile"

            ' "ave3month" to "ave12month" include the digits in the name, so "ave12month" gives
            ' "Ave12Month". Spellings such as "ave 12 month" or "ave12months" match nothing and
            ' return an empty string.
            Case "ave3month"
                Return "Ave3Month"

            Case "ave6month"
                Return "Ave6Month"

            Case "ave9month"
                Return "Ave9Month"

            Case "ave12month"
                Return "Ave12Month"

            ' Names containing an underscore keep it and come back fully upper case. For example,
            ' "prod_id" gives "PROD_ID", and the other "_id" names below follow the same pattern.
            Case "prod_id"
                Return "PROD_ID"

            Case "grp_id"
                Return "GRP_ID"

            Case "matrix_id"
                Return "MATRIX_ID"

            ' "dgcode" gives "DGCode", with the same two leading capitals as "dgclass". The two
            ' names are matched separately.
            Case "dgcode"
                Return "DGCode"

            Case "supp_id"
                Return "SUPP_ID"

            Case "suppliergrpcode"
                Return "SupplierGrpCode"

            Case "specfile"
                Return "SpecFile"

            ' "weburl" gives "WebURL", with its last three letters in capitals. The same heading
            ' is written for every "weburl" entry in the list.
            Case "weburl"
                Return "WebURL"

            Case "suppcsgnqty"
                Return "SuppCsgnQty"

            Case "custcsgnqty"
                Return "CustCsgnQty"

            Case "hidden"
                Return "Hidden"

            Case "uid"
                Return "UID"

            Case "suppprod"
                Return "SuppProd"

            Case "supppart"
                Return "SuppPart"

            Case "suppcode"
                Return "SuppCode"

            Case "suppchoice"
                Return "SuppChoice"

            ' "suppbcode" gives "SuppBCode", with a capital B standing alone between "Supp" and
            ' "Code".
            Case "suppbcode"
                Return "SuppBCode"

            Case "suppcost"
                Return "SuppCost"

            Case "suppfob"
                Return "SuppFob"

            Case "suppinv"
                Return "SuppInv"

            Case "suppdate"
                Return "SuppDate"

            Case "suppfutcost"
                Return "SuppFutCost"

            Case "suppfutdate"
                Return "SuppFutDate"

            ' "oldsuppfob" gives "OLDSuppFob", with "OLD" in capitals. The other "old" names here
            ' use "Old", for example "oldcost" gives "OldCost".
            Case "oldsuppfob"
                Return "OLDSuppFob"

            Case "lastmodified"
                Return "LastModified"

            Case "lastrefsupplier"
                Return "LastRefSupplier"

            Case "lastrefdate"
                Return "LastRefDate"

            Case "active"
                Return "Active"

            Case "refprice"
                Return "RefPrice"

            Case "custcode"
                Return "CustCode"

            ' This is the first "billto" Case, so the heading is always "BillTo".
            Case "billto"
                Return "BillTo"

            Case "name"
                Return "Name"

            ' Numbered address lines keep their digit: "address1" gives "Address1" and "delad1"
            ' gives "Delad1", with "ad" in lower case. Further down, "purchaddr1" and "soldaddr1"
            ' give "PurchAddr1" and "SoldAddr1".
            Case "address1"
                Return "Address1"

            Case "address2"
                Return "Address2"

            Case "address3"
                Return "Address3"

            ' This is the first "pcode" Case, so every "pcode" column is headed "PCode", with an
            ' upper-case C.
            Case "pcode"
                Return "PCode"

            Case "delad1"
                Return "Delad1"

            Case "delad2"
                Return "Delad2"

            Case "delad3"
                Return "Delad3"

            ' This is the first "delpcode" Case, so the heading is always "DelPCode".
            Case "delpcode"
                Return "DelPCode"

            Case "phone"
                Return "Phone"

            Case "fax"
                Return "Fax"

            Case "internet"
                Return "Internet"

            Case "mobile"
                Return "Mobile"

            Case "contact1"
                Return "Contact1"

            Case "contact2"
                Return "Contact2"

            Case "contact3"
                Return "Contact3"

            ' "salesman" gives "SalesMan", with a capital M inside the word.
            Case "salesman"
                Return "SalesMan"

            Case "commrate"
                Return "CommRate"

            Case "area"
                Return "Area"

            Case "rptcode"
                Return "RptCode"

            Case "taxnumber"
                Return "TaxNumber"

            Case "pricelvl"
                Return "PriceLvl"

            ' "priceas" gives "PriceAs" and "priceas2" gives "PriceAs2". These are two exact
            ' names, so "priceas" never matches "priceas2", and "promoas" gives "PromoAs".
            Case "priceas"
                Return "PriceAs"

            Case "fsale"
                Return "FSale"

            Case "lsale"
                Return "LSale"

            Case "crdlmt"
                Return "CrdLmt"

            Case "terms"
                Return "Terms"

            Case "bsbno"
                Return "BsbNo"

            ' This is the first "acctno" Case, so the heading is always "AcctNo".
            Case "acctno"
                Return "AcctNo"

            ' "recmtd", "recytd" and "recly" give "RecMTD", "RecYTD" and "RecLY", with the ending
            ' in capitals. Most other period names, such as "salvalmtd", give a mixed-case ending,
            ' as in "SalValMtd".
            Case "recmtd"
                Return "RecMTD"

            Case "recytd"
                Return "RecYTD"

            Case "recly"
                Return "RecLY"

            ' This is the first "openbal" Case, so the heading is always "OpenBal".
            Case "openbal"
                Return "OpenBal"

            ' "current", "thirtydays", "sixtydays", "ninetydays" and "total" give plain
            ' capitalised words. The digit forms "gl30days", "glob30days" and "120days" are
            ' separate names with their own headings.
            Case "current"
                Return "Current"

            Case "thirtydays"
                Return "ThirtyDays"

            Case "sixtydays"
                Return "SixtyDays"

            Case "ninetydays"
                Return "NinetyDays"

            Case "total"
                Return "Total"

            Case "avecoll"
                Return "AveColl"

            Case "bank"
                Return "Bank"

            Case "branch"
                Return "Branch"

            Case "drawer"
                Return "Drawer"

            Case "lastpdamt"
                Return "LastPdAmt"

            Case "lastpddate"
                Return "LastPdDate"

            Case "acnno"
                Return "AcnNo"

            Case "frtrate"
                Return "FrtRate"

            Case "courier"
                Return "Courier"

            Case "salvalmtd"
                Return "SalValMtd"

            Case "salvalytd"
                Return "SalValYtd"

            Case "salvally"
                Return "SalValLy"

            Case "pftvalmtd"
                Return "PftValMtd"

            Case "pftvalytd"
                Return "PftValYtd"

            Case "pftvally"
                Return "PftValLy"

            Case "pftpcmtd"
                Return "PftPcMtd"

            Case "pftpcytd"
                Return "PftPcYtd"

            Case "pftpcly"
                Return "PftPcLy"

            Case "avesale"
                Return "AveSale"

            Case "trend"
                Return "Trend"

            Case "future"
                Return "Future"

            Case "fundtfr"
                Return "FundTfr"

            Case "notes"
                Return "Notes"

            Case "active"
                Return "Active"

            Case "picture"
                Return "Picture"

            Case "bkord"
                Return "BkOrd"

            Case "chkcredit"
                Return "ChkCredit"

            Case "budget"
                Return "Budget"

            Case "invmtd"
                Return "InvMtd"

            Case "cashdisc"
                Return "CashDisc"

            Case "openval"
                Return "OpenVal"

            Case "taxonprice"
                Return "TaxOnPrice"

            Case "nostatement"
                Return "NoStatement"

            Case "pricedisk"
                Return "PriceDisk"

            Case "nopromo"
                Return "NoPromo"

            Case "financed"
                Return "Financed"

            ' A column name may begin with digits. "120days" is matched as plain text, and its
            ' heading "120Days" keeps the leading digits.
            Case "120days"
                Return "120Days"

            Case "mktcode"
                Return "MktCode"

            Case "days"
                Return "Days"

            Case "nofreight"
                Return "NoFreight"

            Case "rebate"
                Return "Rebate"

            Case "listprice"
                Return "ListPrice"

            Case "transytd"
                Return "TransYtd"

            Case "transmtd"
                Return "TransMtd"

            Case "transly"
                Return "TransLy"

            ' "posdktonly" and "posinvonly" give "POSDktOnly" and "POSInvOnly", keeping the first
            ' three letters in capitals.
            Case "posdktonly"
                Return "POSDktOnly"

            Case "posinvonly"
                Return "POSInvOnly"

            Case "fee"
                Return "Fee"

            Case "cycle"
                Return "Cycle"

            ' "abn" gives "ABN". "gstexempt" and "gsteligible" give "GSTExempt" and "GSTEligible",
            ' and "gst" alone gives "GST".
            Case "abn"
                Return "ABN"

            Case "gstexempt"
                Return "GSTExempt"

            Case "export"
                Return "Export"

            Case "lastmodified"
                Return "LastModified"

            ' The "gl" names keep "GL" in capitals before the rest, so "glcurrent" gives
            ' "GLCurrent" and "gl120days" gives "GL120Days". The "glob" names keep "GLOB", so
            ' "globcurrent" gives "GLOBCurrent".
            Case "glcurrent"
                Return "GLCurrent"

            Case "gl30days"
                Return "GL30Days"

            ' "gl60days" gives "Gl60Days", with a lower-case l, while its neighbours give
            ' "GL30Days" and "GL90Days". "glob60days" likewise gives "GlOB60Days". Anything
            ' searching for these headings must use these exact spellings.
            Case "gl60days"
                Return "Gl60Days"

            Case "gl90days"
                Return "GL90Days"

            Case "gl120days"
                Return "GL120Days"

            Case "gltotal"
                Return "GLTotal"

            Case "glpmtfuture"
                Return "GLPmtFuture"

            Case "glinvfuture"
                Return "GLInvFuture"

            Case "lastcomdate"
                Return "LastComDate"

            Case "batchno"
                Return "BatchNo"

            Case "globcurrent"
                Return "GLOBCurrent"

            Case "glob30days"
                Return "GLOB30Days"

            Case "glob60days"
                Return "GlOB60Days"

            Case "glob90days"
                Return "GLOB90Days"

            Case "glob120days"
                Return "GLOB120Days"

            Case "globtotal"
                Return "GLOBTotal"

            Case "glcode"
                Return "GLCode"

            Case "pin"
                Return "PIN"

            Case "dob"
                Return "DOB"

            ' "carmake", "carmodel" and "caryear" give "CarMake", "CarModel" and "CarYear". The
            ' bare "make", "model" and "year" further down give "Make", "Model" and "Year".
            Case "carmake"
                Return "CarMake"

            Case "carmodel"
                Return "CarModel"

            Case "caryear"
                Return "CarYear"

            ' "id" and "uid" are separate names: "id" gives "ID" and "uid" gives "UID".
            Case "id"
                Return "ID"

            ' "actualninetydays" gives "ActualNinetyDays". It does not match "ninetydays", because
            ' the whole string is compared.
            Case "actualninetydays"
                Return "ActualNinetyDays"

            Case "requireordernumber"
                Return "RequireOrderNumber"

            Case "stdordernumber"
                Return "StdOrderNumber"

            Case "openingbalance"
                Return "OpeningBalance"

            Case "closingbalance"
                Return "ClosingBalance"

            Case "cashinvmtd"
                Return "CashInvMtd"

            Case "status"
                Return "Status"

            Case "closebal"
                Return "CloseBal"

            Case "uid"
                Return "UID"

            Case "loyaltypoints"
                Return "LoyaltyPoints"

            Case "rewards"
                Return "Rewards"

            Case "lastroinvoice"
                Return "LastROInvoice"

            Case "lastrodate"
                Return "LastRODate"

            ' "overridef8" gives "OverRideF8", with a capital R inside "Override" and the digit
            ' kept.
            Case "overridef8"
                Return "OverRideF8"

            Case "subscribe"
                Return "Subscribe"

            Case "accountsemail"
                Return "AccountsEmail"

            Case "salesemail"
                Return "SalesEmail"

            ' Names ending in "yn" mostly end in "YN" here. "emailstmtyn" gives "EmailStmtYN",
            ' "selectyn" gives "SelectYN" and "emailsupplierorderyn" gives "EmailSupplierOrderYN".
            ' "kityn" and "markupyn" end in "Yn" instead, giving "KitYn" and "MarkupYn".
            Case "emailstmtyn"
                Return "EmailStmtYN"

            Case "emailinvoiceyn"
                Return "EmailInvoiceYN"

            Case "laststmtemaildate"
                Return "LastStmtEmailDate"

            Case "avepaydays"
                Return "AvePayDays"

            ' "primarysupplierpricef" gives "PrimarySupplierPriceF" and "enforcepricef" gives
            ' "EnforcePriceF". The trailing letter has no space before it, unlike "pricef", which
            ' gives "Price F".
            Case "primarysupplierpricef"
                Return "PrimarySupplierPriceF"

            Case "customertype"
                Return "CustomerType"

            ' The "prior" names put "Prior" in front of a word: "priorthirtydays" gives
            ' "PriorThirtyDays" and "priorpaid" gives "PriorPaid". "priorpayments", further on,
            ' gives "PriorPayments".
            Case "priorcurrent"
                Return "PriorCurrent"

            Case "priorthirtydays"
                Return "PriorThirtyDays"

            Case "priorsixtydays"
                Return "PriorSixtyDays"

            Case "priorninetydays"
                Return "PriorNinetyDays"

            Case "priortotal"
                Return "PriorTotal"

            Case "priorpaid"
                Return "PriorPaid"

            Case "priorinvoiced"
                Return "PriorInvoiced"

            Case "priordate"
                Return "PriorDate"

            Case "pricelastinvoiced"
                Return "PriceLastInvoiced"

            Case "cust_id"
                Return "CUST_ID"

            Case "priceas2"
                Return "PriceAs2"

            Case "createdate"
                Return "CreateDate"

            Case "enforcepricef"
                Return "EnforcePriceF"

            Case "specfile"
                Return "SpecFile"

            Case "weburl"
                Return "WebURL"

            Case "emailinvbillto"
                Return "EmailInvBillTo"

            Case "promoas"
                Return "PromoAs"

            Case "hidden"
                Return "Hidden"

            Case "suppcode"
                Return "SuppCode"

            Case "name"
                Return "Name"

            Case "address1"
                Return "Address1"

            Case "address2"
                Return "Address2"

            Case "address3"
                Return "Address3"

            Case "pcode"
                Return "Pcode"

            Case "delad1"
                Return "Delad1"

            Case "delad2"
                Return "Delad2"

            Case "delad3"
                Return "Delad3"

            Case "delpcode"
                Return "DelPcode"

            Case "contact1"
                Return "Contact1"

            Case "contact2"
                Return "Contact2"

            Case "phone"
                Return "Phone"

            Case "fax"
                Return "Fax"

            Case "mobile"
                Return "Mobile"

            Case "terms"
                Return "Terms"

            ' "fob" gives "FOB". Names that contain it keep their own spelling: "suppfob" gives
            ' "SuppFob", "fixfob" gives "FixFOB" and "fobvalmtd" gives "FobValMtd".
            Case "fob"
                Return "FOB"

            Case "purvalmtd"
                Return "PurValMtd"

            Case "purvalytd"
                Return "PurValYtd"

            Case "averaging"
                Return "Averaging"

            Case "minstk"
                Return "MinStk"

            Case "maxstk"
                Return "MaxStk"

            Case "cycle"
                Return "Cycle"

            ' "leadlocal" and "leados" give "LeadLocal" and "LeadOs", with only the first letter
            ' of "Os" capitalised.
            Case "leadlocal"
                Return "LeadLocal"

            Case "leados"
                Return "LeadOs"

            Case "purvally"
                Return "PurVally"

            Case "current"
                Return "Current"

            Case "thirtydays"
                Return "ThirtyDays"

            Case "sixtydays"
                Return "SixtyDays"

            Case "ninetydays"
                Return "NinetyDays"

            Case "total"
                Return "Total"

            Case "acnno"
                Return "AcnNo"

            ' "lastpaid" gives "LastPaid". "lastpdamt" and "lastpddate" are different names with
            ' headings "LastPdAmt" and "LastPdDate".
            Case "lastpaid"
                Return "LastPaid"

            Case "lastpdamt"
                Return "LastPdAmt"

            Case "lastord"
                ' "lastord" comes back as "lastOrd", starting with a lower-case letter, while
                ' "lastordamt" gives "LastOrdAmt".
                Return "lastOrd"

            Case "lastordamt"
                Return "LastOrdAmt"

            Case "bank"
                Return "Bank"

            Case "acctno"
                Return "Acctno"

            Case "currency"
                Return "Currency"

            Case "account"
                Return "Account"

            Case "rptcode"
                Return "RptCode"

            Case "bsbno"
                Return "BsbNo"

            Case "active"
                Return "Active"

            Case "method"
                Return "Method"

            Case "status"
                Return "Status"

            Case "ordmtd"
                Return "OrdMtd"

            Case "ordytd"
                Return "OrdYtd"

            Case "ordly"
                Return "OrdLy"

            Case "notes"
                Return "Notes"

            ' "import" gives "Import". It is unrelated to "export", which gives "Export", and to
            ' "exported", which gives "Exported", since each is a separate whole-string match.
            Case "import"
                Return "Import"

            Case "kitmfg"
                Return "KitMfg"

            Case "openbal"
                Return "Openbal"

            Case "fobvalmtd"
                Return "FobValMtd"

            Case "fobvalytd"
                Return "FobValYtd"

            Case "fobvally"
                Return "FobValLy"

            Case "future"
                Return "Future"

            Case "paidmtd"
                Return "PaidMtd"

            Case "paidytd"
                Return "PaidYtd"

            Case "paidly"
                Return "PaidLy"

            Case "taxinc"
                Return "TaxInc"

            Case "bkord"
                Return "BkOrd"

            Case "minsea"
                Return "MinSea"

            Case "maxsea"
                Return "MaxSea"

            Case "discount"
                Return "Discount"

            Case "days"
                Return "Days"

            Case "glcode"
                Return "GLCode"

            Case "tfronly"
                Return "TfrOnly"

            Case "markupyn"
                Return "MarkupYn"

            Case "lastpddate"
                Return "LastPdDate"

            Case "lastchqno"
                Return "LastChqNo"

            ' This is the first "nogl" Case, so the heading is always "NOGL", in full capitals.
            Case "nogl"
                Return "NOGL"

            ' "editp" and "ediid" give "EDITP" and "EDIID", entirely in capitals. "edipartneradd",
            ' later on, gives "EDIPartnerAdd".
            Case "editp"
                Return "EDITP"

            Case "ediid"
                Return "EDIID"

            Case "email"
                Return "Email"

            Case "120days"
                Return "120Days"

            Case "payee"
                Return "Payee"

            Case "lastroinvoice"
                Return "LastROInvoice"

            Case "lastrodate"
                Return "LastRODate"

            Case "abn"
                Return "ABN"

            Case "glcurrent"
                Return "GLCurrent"

            Case "gl30days"
                Return "GL30Days"

            Case "gl60days"
                Return "Gl60Days"

            Case "gl90days"
                Return "GL90Days"

            Case "gl120days"
                Return "GL120Days"

            Case "gltotal"
                Return "GLTotal"

            Case "glpmtfuture"
                Return "GLPmtFuture"

            Case "glinvfuture"
                Return "GLInvFuture"

            Case "gsteligible"
                Return "GSTEligible"

            Case "lastmodified"
                Return "LastModified"

            Case "lastcomdate"
                Return "LastComDate"

            Case "batchno"
                Return "BatchNo"

            Case "globcurrent"
                Return "GLOBCurrent"

            Case "glob30days"
                Return "GLOB30Days"

            Case "glob60days"
                Return "GlOB60Days"

            Case "glob90days"
                Return "GLOB90Days"

            Case "glob120days"
                Return "GLOB120Days"

            Case "globtotal"
                Return "GLOBTotal"

            Case "lastrefupdate"
                Return "LastRefUpdate"

            Case "lastreffilesize"
                Return "LastRefFileSize"

            Case "closebal"
                Return "CloseBal"

            Case "billto"
                Return "BillTo"

            Case "uid"
                Return "UID"

            Case "lastminmaxcalc"
                Return "LastMinMaxCalc"

            Case "accountsemail"
                Return "AccountsEmail"

            Case "salesemail"
                Return "SalesEmail"

            Case "emailsupplierorderyn"
                Return "EmailSupplierOrderYN"

            ' "mulvl1" to "mulvl4" give "MULvl1" to "MULvl4", and "mupc1" to "mupc4" give "MUPc1"
            ' to "MUPc4". A name such as "mulvl5" or "mupc5" is not listed and returns an empty
            ' string.
            Case "mulvl1"
                Return "MULvl1"

            Case "mulvl2"
                Return "MULvl2"

            Case "mulvl3"
                Return "MULvl3"

            Case "mulvl4"
                Return "MULvl4"

            Case "mupc1"
                Return "MUPc1"

            Case "mupc2"
                Return "MUPc2"

            Case "mupc3"
                Return "MUPc3"

            Case "mupc4"
                Return "MUPc4"

            Case "pricedisc1"
                Return "PriceDisc1"

            Case "pricedisc2"
                Return "PriceDisc2"

            Case "pricedisc3"
                Return "PriceDisc3"

            Case "pricedisc4"
                Return "PriceDisc4"

            Case "pricedisc5"
                Return "PriceDisc5"

            Case "priorcurrent"
                Return "PriorCurrent"

            Case "priorthirtydays"
                Return "PriorThirtyDays"

            Case "priorsixtydays"
                Return "PriorSixtyDays"

            Case "priorninetydays"
                Return "PriorNinetyDays"

            Case "priortotal"
                Return "PriorTotal"

            Case "priorpaid"
                Return "PriorPaid"

            Case "priorinvoiced"
                Return "PriorInvoiced"

            Case "priordate"
                Return "PriorDate"

            Case "createdate"
                Return "CreateDate"

            Case "supp_id"
                Return "SUPP_ID"

            Case "printsupplierorderyn"
                Return "PrintSupplierOrderYN"

            Case "specfile"
                Return "SpecFile"

            Case "weburl"
                Return "WebURL"

            Case "hidden"
                Return "Hidden"

            Case "uid"
                Return "UID"

            Case "id"
                Return "ID"

            ' "trntype" gives "TrnType". The "trn" names further down, such as "trnqty" and
            ' "trnsales", follow the same form: "TrnQty" and "TrnSales".
            Case "trntype"
                Return "TrnType"

            Case "custcode"
                Return "CustCode"

            Case "billto"
                Return "BillTo"

            ' "date" matches only a column called exactly "Date", in any casing. Compound names
            ' such as "duedate" and "entrydate" are separate entries giving "DueDate" and
            ' "EntryDate".
            Case "date"
                Return "Date"

            Case "duedate"
                Return "DueDate"

            Case "orderno"
                Return "OrderNo"

            Case "invno"
                Return "InvNo"

            Case "reference"
                Return "Reference"

            Case "packslip"
                Return "PackSlip"

            Case "taxnumber"
                Return "TaxNumber"

            Case "area"
                Return "Area"

            Case "toarea"
                Return "ToArea"

            Case "batchno"
                Return "BatchNo"

            Case "name"
                Return "Name"

            Case "delnme"
                Return "DelNme"

            ' "subtotal" gives "SubTotal" and "total" gives "Total". "totalcost", further down, is
            ' another exact name and gives "TotalCost".
            Case "subtotal"
                Return "SubTotal"

            Case "freight"
                Return "Freight"

            Case "labour"
                Return "Labour"

            Case "salestax"
                Return "SalesTax"

            Case "gst"
                Return "GST"

            Case "total"
                Return "Total"

            Case "paid"
                Return "Paid"

            ' "unpaid" gives "UnPaid" with a capital P, while "paid" gives "Paid".
            Case "unpaid"
                Return "UnPaid"

            Case "parts"
                Return "Parts"

            Case "taxf"
                Return "TaxF"

            Case "taxg"
                Return "TaxG"

            Case "taxh"
                ' "taxh" gives "TAXH" in full capitals, whereas "taxf" and "taxg" give "TaxF" and
                ' "TaxG".
                Return "TAXH"

            ' "cogs" gives "COGS" and "nscogs" gives "NSCOGS", both entirely in capitals.
            ' "partcogs" keeps "COGS" in capitals after "Part", giving "PartCOGS".
            Case "cogs"
                Return "COGS"

            Case "nscogs"
                Return "NSCOGS"

            Case "profit"
                Return "Profit"

            Case "pmtmethod"
                Return "PmtMethod"

            Case "tendered"
                Return "Tendered"

            Case "change"
                Return "Change"

            Case "terms"
                Return "Terms"

            Case "received"
                Return "Received"

            Case "enteredfrom"
                Return "EnteredFrom"

            Case "orderuserid"
                Return "OrderUserID"

            Case "userid"
                Return "UserID"

            Case "salesman"
                Return "SalesMan"

            Case "message"
                Return "Message"

            Case "entrydate"
                Return "EntryDate"

            Case "deptcode"
                Return "DeptCode"

            Case "items"
                Return "Items"

            ' "pbstime" gives "PbsTime". The name is matched as written, and nothing is derived
            ' from its first three letters.
            Case "pbstime"
                Return "PbsTime"

            Case "note1"
                Return "Note1"

            Case "ship"
                Return "Ship"

            Case "shipdate"
                Return "ShipDate"

            Case "arrival"
                Return "Arrival"

            Case "suspended"
                Return "Suspended"

            Case "internal"
                Return "Internal"

            ' "coreference" gives "COReference", with the first two letters capitalised. "core"
            ' alone gives "Core", and the longer name is never caught by the shorter one.
            Case "coreference"
                Return "COReference"

            Case "jobstatus"
                Return "JobStatus"

            Case "status"
                Return "Status"

            Case "commrate"
                Return "CommRate"

            ' "prepayments" gives "PrePayMents", with a capital M inside "Payments", while
            ' "priorpayments" gives "PriorPayments". A case-sensitive lookup by heading has to use
            ' "PrePayMents".
            Case "prepayments"
                Return "PrePayMents"

            Case "shiftno"
                Return "ShiftNo"

            Case "rounding"
                Return "Rounding"

            Case "priorpayments"
                Return "PriorPayments"

            Case "jobdescription"
                Return "JobDescription"

            Case "glposted"
                Return "GLPosted"

            Case "glstatus"
                Return "GLStatus"

            Case "glcode"
                Return "GLCode"

            Case "glctrl"
                Return "GLCtrl"

            Case "glpresented"
                Return "GLPresented"

            Case "period"
                Return "Period"

            Case "year"
                Return "Year"

            Case "abn"
                Return "ABN"

            Case "disputed"
                Return "Disputed"

            Case "discount"
                Return "Discount"

            Case "pmtbatch"
                Return "PmtBatch"

            Case "refnote"
                Return "RefNote"

            Case "source"
                Return "Source"

            Case "lastmodified"
                Return "LastModified"

            Case "address1"
                Return "Address1"

            Case "address2"
                Return "Address2"

            Case "address3"
                Return "Address3"

            Case "delad1"
                Return "Delad1"

            Case "delad2"
                Return "Delad2"

            Case "delad3"
                Return "Delad3"

            Case "courier"
                Return "Courier"

            Case "cartons"
                Return "Cartons"

            Case "connote"
                Return "ConNote"

            Case "weight"
                Return "Weight"

            Case "invoicedby"
                Return "InvoicedBy"

            Case "packedby"
                Return "PackedBy"

            Case "checkedby"
                Return "CheckedBy"

            Case "cashdiscrate"
                Return "CashDiscRate"

            Case "cashdiscamount"
                Return "CashDiscAmount"

            Case "commamount"
                Return "CommAmount"

            Case "note2"
                Return "Note2"

            Case "note3"
                Return "Note3"

            Case "note4"
                Return "Note4"

            Case "lastpdamt"
                Return "LastPdAmt"

            Case "lastpaid"
                Return "LastPaid"

            Case "chequeno"
                Return "ChequeNo"

            Case "paydays"
                Return "PayDays"

            Case "paydate"
                Return "PayDate"

            Case "retailtax"
                Return "RetailTax"

            Case "drawer"
                Return "Drawer"

            Case "bank"
                Return "Bank"

            Case "branch"
                Return "Branch"

            ' "jobno" gives "Jobno", with a lower-case n. "jobstatus", "jobhours" and
            ' "jobdescription" give "JobStatus", "JobHours" and "JobDescription".
            Case "jobno"
                Return "Jobno"

            Case "kilometers"
                Return "Kilometers"

            Case "othercost"
                Return "OtherCost"

            Case "agentcost"
                Return "AgentCost"

            Case "duty"
                Return "Duty"

            ' "mechhr1" gives "MechHr1", but "mechhr2" to "mechhr4" give "Mechhr2" to "Mechhr4"
            ' with a lower-case h. "mech1" to "mech4" give "Mech1" to "Mech4".
            Case "mech1"
                Return "Mech1"

            Case "mechhr1"
                Return "MechHr1"

            Case "mech2"
                Return "Mech2"

            Case "mechhr2"
                Return "Mechhr2"

            Case "mech3"
                Return "Mech3"

            Case "mechhr3"
                Return "Mechhr3"

            Case "mech4"
                Return "Mech4"

            Case "mechhr4"
                Return "Mechhr4"

            ' The "wsprint" names keep "WS" in capitals, so "wsprintservicenotes" gives
            ' "WSPrintServiceNotes" and "wsprintpartqty" gives "WSPrintPartQty".
            Case "wsprintparts"
                Return "WSPrintParts"

            Case "wsprintpartqty"
                Return "WSPrintPartQty"

            Case "wsprintlabhours"
                Return "WSPrintLabHours"

            Case "wsprintlinetotals"
                Return "WSPrintLineTotals"

            Case "wsprintservicenotes"
                Return "WSPrintServiceNotes"

            Case "jobhours"
                Return "JobHours"

            Case "picked"
                Return "Picked"

            Case "packed"
                Return "Packed"

            Case "suppcode"
                Return "SuppCode"

            Case "jrnlno"
                Return "JrnlNo"

            Case "exrate"
                Return "ExRate"

            Case "insurance"
                Return "Insurance"

            ' "taxa" to "taxe" give "TaxA" to "TaxE", the same form as "taxf" and "taxg" earlier
            ' in the list. "taxclaim" just below is a separate name giving "TaxClaim".
            Case "taxa"
                Return "TaxA"

            Case "taxb"
                Return "TaxB"

            Case "taxc"
                Return "TaxC"

            Case "taxd"
                Return "TaxD"

            Case "taxe"
                Return "TaxE"

            Case "taxclaim"
                Return "TaxClaim"

            Case "apply"
                Return "Apply"

            Case "enterby"
                Return "EnterBy"

            ' "apply" and "apply0", "apply30", "apply60" and "apply90" are separate whole names. A
            ' name such as "apply120" is not listed and returns an empty string.
            Case "apply0"
                Return "Apply0"

            Case "apply30"
                Return "Apply30"

            Case "apply60"
                Return "Apply60"

            Case "apply90"
                Return "Apply90"

            Case "entrytime"
                Return "EntryTime"

            ' "laybyno" gives "LayByNo" with a capital B, while "laybyref" and "laybyord" give
            ' "LaybyRef" and "LaybyOrd" with a lower-case b.
            Case "laybyno"
                Return "LayByNo"

            Case "filestatus"
                Return "FileStatus"

            Case "variance"
                Return "Variance"

            Case "cut"
                Return "Cut"

            Case "itemscut"
                Return "ItemsCut"

            Case "selectyn"
                Return "SelectYN"

            Case "committed"
                Return "Committed"

            Case "reason"
                Return "Reason"

            Case "hold"
                Return "Hold"

            ' "rfcno" gives "RFCNo", with "RFC" in capitals, while "rfcqty" gives "RfcQty".
            Case "rfcno"
                Return "RFCNo"

            Case "dontpost"
                Return "DontPost"

            Case "nogl"
                Return "NoGL"

            Case "servicetype"
                Return "ServiceType"

            ' "batchid" gives "BatchID", and "stockid", "storeid", "userid" and "orderuserid" give
            ' "StockID", "StoreID", "UserID" and "OrderUserID". These end in a capital "ID" with
            ' no underscore, unlike the underscore names, which are fully upper case.
            Case "batchid"
                Return "BatchID"

            Case "frozen"
                Return "Frozen"

            Case "glupdatestock"
                Return "GLUpdateStock"

            Case "lastcomdate"
                Return "LastComDate"

            Case "printedcopies"
                Return "PrintedCopies"

            Case "postcode"
                Return "PostCode"

            Case "stockid"
                Return "StockID"

            Case "printdate"
                Return "PrintDate"

            Case "orderstatus"
                Return "OrderStatus"

            Case "printed"
                Return "Printed"

            Case "payee"
                Return "Payee"

            Case "tradein"
                Return "TradeIn"

            Case "edipartneradd"
                Return "EDIPartnerAdd"

            Case "floorplancost"
                Return "FloorPlanCost"

            Case "partsales"
                Return "PartSales"

            Case "partcogs"
                Return "PartCOGS"

            Case "transactionopen"
                Return "TransactionOpen"

            Case "exported"
                Return "Exported"

            Case "glbatch"
                Return "GLBatch"

            Case "uid"
                Return "UID"

            Case "id"
                Return "ID"

            Case "part"
                Return "Part"

            ' "ord" and "supp" match only columns named exactly that. Longer names such as
            ' "ordmtd" and "supppart" have their own entries, giving "OrdMtd" and "SuppPart".
            Case "ord"
                Return "Ord"

            Case "supp"
                Return "Supp"

            Case "reference"
                Return "Reference"

            Case "duedate"
                Return "DueDate"

            Case "orderno"
                Return "OrderNo"

            Case "packslip"
                Return "PackSlip"

            Case "trntype"
                Return "TrnType"

            Case "instkqty"
                Return "InStkQty"

            ' "whqty" gives "WHQty", with two capitals before "Qty", like "ieqty" and "giqty".
            Case "whqty"
                Return "WHQty"

            Case "glstatus"
                Return "GLStatus"

            Case "batchno"
                Return "BatchNo"

            Case "enteredfrom"
                Return "EnteredFrom"

            Case "refnote"
                Return "RefNote"

            Case "shipdate"
                Return "ShipDate"

            Case "userid"
                Return "UserID"

            Case "fromarea"
                Return "FromArea"

            Case "toarea"
                Return "ToArea"

            Case "fob"
                Return "FOB"

            Case "supppart"
                Return "SuppPart"

            Case "salesman"
                Return "SalesMan"

            Case "storeid"
                Return "StoreID"

            Case "desc"
                Return "Desc"

            Case "price"
                Return "Price"

            Case "nett"
                Return "Nett"

            Case "partslabour"
                Return "PartsLabour"

            Case "bkord"
                Return "BkOrd"

            Case "taxcode"
                Return "TaxCode"

            Case "refprice"
                Return "RefPrice"

            Case "disc"
                Return "Disc"

            Case "salestax"
                Return "SalesTax"

            Case "gst"
                Return "GST"

            Case "cost"
                Return "Cost"

            Case "profit"
                Return "Profit"

            Case "location"
                Return "Location"

            Case "grpcode"
                Return "GrpCode"

            Case "lne"
                Return "Lne"

            ' "taxperc" gives "TaxPerc", "taxprice" gives "TaxPrice" and "pretaxprice" gives
            ' "PreTaxPrice". Each is its own exact name.
            Case "taxperc"
                Return "TaxPerc"

            Case "status"
                Return "Status"

            Case "taxprice"
                Return "TaxPrice"

            Case "invno"
                Return "InvNo"

            Case "hour"
                Return "Hour"

            Case "freight"
                Return "Freight"

            Case "promoline"
                Return "PromoLine"

            Case "serialno"
                Return "SerialNo"

            Case "subgroup"
                Return "SubGroup"

            Case "pretaxprice"
                Return "PreTaxPrice"

            Case "source"
                Return "Source"

            Case "lastmodified"
                Return "LastModified"

            Case "deptcode"
                Return "DeptCode"

            Case "category"
                Return "Category"

            Case "glcode"
                Return "GLCode"

            Case "rfcqty"
                Return "RfcQty"

            Case "invprice"
                Return "InvPrice"

            Case "dutyrate"
                Return "DutyRate"

            Case "taxrate"
                Return "TaxRate"

            Case "altpart"
                Return "AltPart"

            Case "kitupdated"
                Return "KitUpdated"

            Case "filestatus"
                Return "FileStatus"

            Case "laybyref"
                Return "LaybyRef"

            Case "laybyord"
                Return "LaybyOrd"

            Case "packsize"
                Return "PackSize"

            ' "interco" gives "InterCo", with a capital C on the last part.
            Case "interco"
                Return "InterCo"

            Case "taxstatus"
                Return "TaxStatus"

            Case "cutqty"
                Return "CutQty"

            Case "selectyn"
                Return "SelectYN"

            Case "available"
                Return "Available"

            Case "commitqty"
                Return "CommitQty"

            Case "commitval"
                Return "CommitVal"

            Case "selectqty"
                Return "SelectQty"

            Case "rfcno"
                Return "RFCNo"

            Case "appliedqty"
                Return "AppliedQty"

            Case "retailtax"
                Return "RetailTax"

            Case "orderweeks"
                Return "OrderWeeks"

            Case "batchid"
                Return "BatchID"

            Case "discrate"
                Return "DiscRate"

            Case "suspended"
                Return "Suspended"

            Case "kitbuilt"
                Return "KitBuilt"

            Case "lastcomdate"
                Return "LastComDate"

            ' "boxqty", "palletqty" and "pieceqty" give "BoxQty", "PalletQty" and "PieceQty". They
            ' are matched apart from "m2perpallet" and "pcsperbox" earlier in the list.
            Case "boxqty"
                Return "BoxQty"

            Case "palletqty"
                Return "PalletQty"

            Case "pieceqty"
                Return "PieceQty"

            Case "orderstatus"
                Return "OrderStatus"

            Case "stockorder"
                Return "StockOrder"

            Case "promonote"
                Return "PromoNote"

            Case "floorplancost"
                Return "FloorPlanCost"

            Case "serialnumbers"
                Return "SerialNumbers"

            Case "storedpart"
                Return "StoredPart"

            Case "transitqty"
                Return "TransitQty"

            Case "period"
                Return "Period"

            Case "year"
                Return "Year"

            Case "glbatch"
                Return "GLBatch"

            Case "uid"
                Return "UID"

            ' "code" matches only the exact name and gives "Code". "codefield", "grpcode" and
            ' "taxcode" are separate entries.
            Case "code"
                Return "Code"

            Case "name"
                Return "Name"

            Case "commission"
                Return "Commission"

            Case "pricedisc1"
                Return "PriceDisc1"

            Case "pricedisc2"
                Return "PriceDisc2"

            Case "pricedisc3"
                Return "PriceDisc3"

            Case "pricedisc4"
                Return "PriceDisc4"

            Case "pricedisc5"
                Return "PriceDisc5"

            Case "trncount"
                Return "TrnCount"

            Case "trnqty"
                Return "TrnQty"

            Case "trnsales"
                Return "TrnSales"

            Case "trncost"
                Return "TrnCost"

            Case "trnprofit"
                Return "TrnProfit"

            Case "displayonline"
                Return "DisplayOnline"

            Case "sortorder"
                Return "SortOrder"

            ' "rego" gives "Rego" and "regodate" gives "RegoDate"; the shorter name never catches
            ' the longer one.
            Case "rego"
                Return "Rego"

            Case "billto"
                Return "Billto"

            Case "name"
                Return "Name"

            Case "address1"
                Return "Address1"

            Case "address2"
                Return "Address2"

            Case "address3"
                Return "Address3"

            Case "pcode"
                Return "PCode"

            Case "contact"
                Return "Contact"

            Case "phone"
                Return "Phone"

            ' "phonew" gives "PhoneW". It is distinct from "phone", which gives "Phone".
            Case "phonew"
                Return "PhoneW"

            Case "mobile"
                Return "Mobile"

            Case "fax"
                Return "Fax"

            Case "make"
                Return "Make"

            Case "model"
                Return "Model"

            Case "year"
                Return "Year"

            ' The names ending in "no" here end in "No": "engineno" gives "EngineNo", "chassisno"
            ' gives "ChassisNo", "transno" gives "TransNo", "fleetno" gives "FleetNo" and "keyno"
            ' gives "KeyNo".
            Case "engineno"
                Return "EngineNo"

            Case "chassisno"
                Return "ChassisNo"

            Case "transno"
                Return "TransNo"

            Case "axle"
                Return "Axle"

            Case "fleetno"
                Return "FleetNo"

            ' "servdue", "servdue2" and "servdue3" give "ServDue", "ServDue2" and "ServDue3".
            ' "servdue1" is not listed and returns an empty string.
            Case "servdue"
                Return "ServDue"

            Case "keyno"
                Return "KeyNo"

            Case "colour"
                Return "Colour"

            Case "driver"
                Return "Driver"

            Case "engtype"
                Return "EngType"

            Case "bodytype"
                Return "BodyType"

            Case "transtype"
                Return "TransType"

            Case "regodate"
                Return "RegoDate"

            Case "notes"
                Return "Notes"

            Case "cost"
                Return "Cost"

            ' "accessory" and "accessory1" to "accessory12" are all separate names. Because whole
            ' strings are compared, "accessory1" never matches "accessory12", and each gets its
            ' own heading, such as "Accessory12".
            Case "accessory"
                Return "Accessory"

            Case "repairs"
                Return "Repairs"

            Case "delivery"
                Return "Delivery"

            Case "totalcost"
                Return "TotalCost"

            Case "datepurch"
                Return "DatePurch"

            ' The "purch" and "sold" names mirror each other: "purchname" gives "PurchName" and
            ' "soldname" gives "SoldName", and the numbered address names give "PurchAddr1" and
            ' "SoldAddr1".
            Case "purchname"
                Return "PurchName"

            Case "purchaddr1"
                Return "PurchAddr1"

            Case "purchaddr2"
                Return "PurchAddr2"

            Case "purchaddr3"
                Return "PurchAddr3"

            Case "retail"
                Return "Retail"

            Case "saleprice"
                Return "SalePrice"

            Case "commission"
                Return "Commission"

            Case "profit"
                Return "Profit"

            Case "datesold"
                Return "DateSold"

            Case "invoiceno"
                Return "InvoiceNo"

            Case "soldname"
                Return "SoldName"

            Case "soldaddr1"
                Return "SoldAddr1"

            Case "soldaddr2"
                Return "SoldAddr2"

            Case "soldaddr3"
                Return "SoldAddr3"

            Case "newsletter"
                Return "Newsletter"

            Case "active"
                Return "Active"

            Case "status"
                Return "Status"

            Case "mailing"
                Return "Mailing"

            Case "rptcode"
                Return "RptCode"

            Case "email"
                Return "Email"

            Case "month"
                Return "Month"

            Case "mktcode"
                Return "MktCode"

            Case "servicenote"
                Return "ServiceNote"

            Case "accessory1"
                Return "Accessory1"

            Case "accessory2"
                Return "Accessory2"

            Case "accessory3"
                Return "Accessory3"

            Case "accessory4"
                Return "Accessory4"

            Case "accessory5"
                Return "Accessory5"

            Case "accessory6"
                Return "Accessory6"

            Case "accessory7"
                Return "Accessory7"

            Case "accessory8"
                Return "Accessory8"

            Case "accessory9"
                Return "Accessory9"

            Case "accessory10"
                Return "Accessory10"

            Case "accessory11"
                Return "Accessory11"

            Case "accessory12"
                Return "Accessory12"

            Case "servdue2"
                Return "ServDue2"

            Case "servdue3"
                Return "ServDue3"

            Case "servweeks"
                Return "ServWeeks"

            Case "batchno"
                Return "BatchNo"

            Case "lastmodified"
                Return "LastModified"

            Case "stockid"
                Return "StockID"

            Case "invoiceservicenote"
                Return "InvoiceServiceNote"

            Case "uid"
                Return "UID"

            Case "custcode_id"
                Return "CUSTCODE_ID"

            Case "veh_id"
                Return "VEH_ID"

            Case "uid"
                Return "UID"

            Case "suppcode"
                Return "SuppCode"

            ' "ordernumber" gives "OrderNumber" and "orderno" gives "OrderNo". Likewise
            ' "invoicenumber", "invoiceno" and "invno" give "InvoiceNumber", "InvoiceNo" and
            ' "InvNo", so each name keeps its own distinct heading.
            Case "ordernumber"
                Return "OrderNumber"

            Case "part"
                Return "Part"

            Case "supplierpart"
                Return "SupplierPart"

            Case "description"
                Return "Description"

            ' "qtyordered" and "qtysupplied" give "QtyOrdered" and "QtySupplied". The price and
            ' date names that follow use the same endings, for example "pricesupplied" gives
            ' "PriceSupplied" and "dateordered" gives "DateOrdered".
            Case "qtyordered"
                Return "QtyOrdered"

            Case "qtysupplied"
                Return "QtySupplied"

            Case "priceordered"
                Return "PriceOrdered"

            Case "pricesupplied"
                Return "PriceSupplied"

            Case "dateordered"
                Return "DateOrdered"

            Case "datesupplied"
                Return "DateSupplied"

            Case "lne"
                Return "Lne"

            Case "invoicenumber"
                Return "InvoiceNumber"

            Case "status"
                Return "Status"

            Case "custcode"
                Return "CustCode"

            Case "part"
                Return "Part"

            Case "group"
                Return "Group"

            Case "subgroup"
                Return "SubGroup"

            Case "price"
                Return "Price"

            Case "disc"
                Return "Disc"

            ' "note" gives "Note". It is separate from "notes" and from "note1" to "note4", which
            ' give "Notes" and "Note1" to "Note4".
            Case "note"
                Return "Note"

            Case "grpprice"
                Return "GrpPrice"

            Case "qtyprice"
                Return "QtyPrice"

            Case "packing"
                Return "Packing"

            Case "custpart"
                Return "CustPart"

            Case "barcode"
                Return "BarCode"

            Case "volume"
                Return "Volume"

            Case "weight"
                Return "Weight"

            Case "suppcode"
                Return "SuppCode"

            Case "inner"
                Return "Inner"

            Case "outer"
                Return "Outer"

            Case "measure"
                Return "Measure"

            ' "nweight" and "gweight" give "NWeight" and "GWeight", while plain "weight" gives
            ' "Weight".
            Case "nweight"
                Return "NWeight"

            Case "gweight"
                Return "GWeight"

            Case "startdate"
                Return "StartDate"

            Case "enddate"
                Return "EndDate"

            Case "refprice"
                Return "RefPrice"

            Case "uid"
                Return "UID"

            ' "promocode" gives "PromoCode". A name not matched by this Case or any other leaves
            ' the Select and reaches the empty-string Return below.
            Case "promocode"
                Return "PromoCode"

            Case "brand"
                Return "Brand"

        End Select

        ' This line is reached only when no Case matched. That includes an empty or Nothing
        ' argument, since neither equals any listed name. The empty string is the only sign that a
        ' name is unknown, so a new column needs its own Case above to get a heading.
        Return ""
    End Function

End Class
