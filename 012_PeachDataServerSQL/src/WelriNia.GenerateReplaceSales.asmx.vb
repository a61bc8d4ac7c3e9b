' Builds a replenishment list from invoiced sales for one supplier. It sums the quantity sold per
' part from stock transactions, filtered by the criteria in orderO and by the warehouse area. Each
' part is then looked up in the product, consignment and supplier-alternate tables to fill a
' 54-field row. The order quantity is the summed sales, optionally reduced by stock on hand, and
' only parts with a positive result are kept. Fields are joined with "~_" and rows with "~|", with
' a header row of column names first and at most 1000 product rows; any failure comes back as text
' starting with "!".
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.ComponentModel
Imports System.IO
Imports System.IO.Compression
Imports Microsoft.Office.Interop
Imports System.Data.OleDb
Imports System.Reflection
Imports System.Security.Cryptography
Imports GemBox.Spreadsheet
Imports System.Net.Mail
Imports Microsoft.ReportingServices.RdlExpressions.ExpressionHostObjectModel
Imports Microsoft.ReportingServices.DataProcessing.CalculatedDataSource
Imports System.Data.SqlClient
Imports Microsoft.Reporting.WebForms


Partial Public Class WelriNia
    Inherits QuasaNo.JalneRio


#Region "POS - OldCode"
#End Region 'Region "POS - OldCode"

#Region "Shared Subs and Functions"

#End Region 'Region "Shared Subs and Functions"
#Region "Developement DM & JC"


#End Region 'Developement DM & JC

#Region "Reporting"

    ''' <summary>
    ''' The table recordsets are opened once and repositioned with Seek for each part returned by
    ''' the grouped STKTRANS query, so each lookup is one index probe rather than a query per part.
    ''' On the normal path every recordset and the database are closed before the text is returned.
    ''' On failure the error is logged, the database is closed through closeDB, and "!" plus the
    ''' message is returned.
    ''' </summary>
    Private Function GenerateReplaceSales(ByVal orderO() As String, ByVal WHArea As String, ByVal DBLocation As String) As String
        'Essentially replace existing criteria from other tabs with selected in this tab.
        Dim msg As String
        ' Declared outside the Try so the Catch block can hand it to closeDB; it is still Nothing
        ' if the failure happens before the database is opened.
        Dim cn As Microsoft.Office.Interop.Access.Dao.Database = Nothing
        Try
            Dim lockStatus As String = getLockStatus(DBLocation, "READ", "")
            ' A lock status starting with "!" is returned unchanged before any database work
            ' starts, which is the same error form the Catch block produces.
            If Mid(lockStatus, 1, 1) = "!" Then Return lockStatus
            Dim StockRs, IeRs, IfRs, IcRs, IpRs, SuppChkRs, BusinessRs, DefaultsRs, LocationRs As Microsoft.Office.Interop.Access.Dao.Recordset
            msg = ""
            Dim PicsFolder As String = System.AppDomain.CurrentDomain.BaseDirectory & "pics\"
            ' Location rules: "." means the application folder, and "./sub/dir" is resolved under
            ' the application folder with slashes turned into backslashes. A bare name with no
            ' backslash has its dots turned into backslashes, so "shop.east" becomes "shop\east"
            ' and "shop" becomes "\shop". An empty location falls back to c:\pbsvb.
            If DBLocation = "." Then DBLocation = System.AppDomain.CurrentDomain.BaseDirectory
            If Left(DBLocation, 2) = "./" Then
                DBLocation = System.AppDomain.CurrentDomain.BaseDirectory & Mid(DBLocation, 3, Len(DBLocation) - 2)
                DBLocation = DBLocation.Replace("/", "\")
            End If
            If DBLocation > "" And InStr(DBLocation, "\") = 0 Then
                If InStr(DBLocation, ".") = 0 Then DBLocation = "\" + DBLocation
                DBLocation = DBLocation.Replace(".", "\")
            End If
            If DBLocation = "" Then DBLocation = "c:\pbsvb"
            If Right(DBLocation, 1) <> "\" Then DBLocation = DBLocation & "\"

            ' The third argument True opens the file read-only, and the password goes in the DAO
            ' connect string.
            cn = DBEngine.OpenDatabase(DBLocation + "\PBS.Mdb", False, True, ";pwd=" & dbPwd)
            BusinessRs = cn.OpenRecordset("Info")
            DefaultsRs = cn.OpenRecordset("PBSInfo")
            LocationRs = cn.OpenRecordset("BusInfo")
            ' Seek only works on table-type recordsets that have an Index set. ProdCsgn and
            ' ProdAlt are later sought with two key values (part plus area, or part plus
            ' supplier), so their named indexes span both columns.
            IeRs = cn.OpenRecordset("Product")
            IeRs.Index = "Part"
            IcRs = cn.OpenRecordset("ProdCsgn")
            IcRs.Index = "Part"
            SuppChkRs = cn.OpenRecordset("ProdAlt")
            SuppChkRs.Index = "ProdSupp"

            ''Add Headings
            Const maxRows As Integer = 1000
            'make array with eveb spaces, just add stuff to it when doing the loop
            Dim tempDList(maxRows) As Object
            ' These are the column names for the header row. Indexes 0 to 53 are fixed column
            ' positions, and every data row below writes all of them.
            Dim tempRowList(53) As Object
            tempRowList(0) = "recordcount"
            tempRowList(1) = "part"
            tempRowList(2) = "refpart"
            tempRowList(3) = "descr"
            tempRowList(4) = "grpcode"
            tempRowList(5) = "prefsupp"
            tempRowList(6) = "location"
            tempRowList(7) = "instkqty"
            tempRowList(8) = "available"
            tempRowList(9) = "localinstkqty"
            tempRowList(10) = "localavailable"
            tempRowList(11) = "weight"
            tempRowList(12) = "packsize"
            tempRowList(13) = "volume"
            tempRowList(14) = "picturefile"
            tempRowList(15) = "notes"
            tempRowList(16) = "markup"
            tempRowList(17) = "minlvlqty"
            tempRowList(18) = "maxlvlqty"
            tempRowList(19) = "suppordqty"
            tempRowList(20) = "custordqty"
            tempRowList(21) = "bkordqty"
            tempRowList(22) = "price1"
            tempRowList(23) = "price2"
            tempRowList(24) = "price3"
            tempRowList(25) = "price4"
            tempRowList(26) = "price5"
            tempRowList(27) = "price6"
            tempRowList(28) = "avecost"
            tempRowList(29) = "lastcost"
            tempRowList(30) = "currcost"
            tempRowList(31) = "taxcode"
            tempRowList(32) = "pricelvl"
            tempRowList(33) = "salqtymtd"
            tempRowList(34) = "salqtyytd"
            tempRowList(35) = "salqtyly"
            tempRowList(36) = "avesale"
            tempRowList(37) = "lpurdate"
            tempRowList(38) = "supppart"
            tempRowList(39) = "suppfob"
            tempRowList(40) = "suppcost"
            tempRowList(41) = "unitqty"
            tempRowList(42) = "orderqty"
            tempRowList(43) = "uid"
            tempRowList(44) = "barcode"
            tempRowList(45) = "subgroup"
            tempRowList(46) = "areaqtyavailable"
            tempRowList(47) = "areadetails"
            tempRowList(48) = "deposit"
            tempRowList(49) = "useqtymtd"
            tempRowList(50) = "useqtyytd"
            tempRowList(51) = "useqtyly"
            tempRowList(52) = "fixprice"
            tempRowList(53) = "duty"

            ' Slot 0 of the output holds the header, and product rows occupy slots 1 to stkrecs.
            tempDList(0) = String.Join("~_", tempRowList)


            ' The Activated999 flag on BusInfo decides which table prefix the summary query uses
            ' for STKTRANS.
            Dim activeSuppChk As Boolean = LocationRs.Fields("Activated999").Value
            Dim SuppChk As String = ""
            ' The supplier code serves twice: as the PrefSupp filter in the summary query, and as
            ' the second Seek key for supplier-specific part and cost details.
            SuppChk = getO(orderO, 1, "SuppCode")



            ''End Add Headings

            Dim SQL As String = ""
            Dim stkrecs As Integer = 0


            'now do all filters for STKTRANS
            If activeSuppChk Then
                ' Produces one row per part with the supp quantities summed over the matching
                ' transactions; this sum is the starting order quantity.
                SQL = "Select stktrans.part, sum(stktrans.supp) as unitSales from pbo.stktrans inner join product on product.part = stktrans.part "

            Else
                SQL = "Select stktrans.part, sum(stktrans.supp) as unitSales from pbs.stktrans inner join product on product.part = stktrans.part "
            End If
            If IsDate(getO(orderO, 1, "FromDate")) Then
                SQL = SQL & " where  stktrans.duedate >= #" & Format(CDate(getO(orderO, 1, "FromDate")), "yyyy-MM-dd") & "#"
            Else
                ' A condition that is always true keeps the WHERE clause valid when there is no
                ' start date, so every later filter can begin with "and".
                SQL = SQL & " where 1=1"
            End If
            If IsDate(getO(orderO, 1, "ToDate")) Then
                SQL = SQL & " and stktrans.duedate <= #" & Format(CDate(getO(orderO, 1, "ToDate")), "yyyy-MM-dd") & "#"
            End If
            If Trim(getO(orderO, 1, "FromInvoice")) > "" Then
                ' Invoice bounds are compared as text with IE prefixed, so FromInvoice 100 becomes
                ' id >= 'IE100'. Because the comparison is textual, 'IE99' sorts above 'IE100'.
                SQL = SQL & " and stktrans.id >= 'IE" & Replace(getO(orderO, 1, "FromInvoice"), "'", "''") & "'"
            End If
            If Trim(getO(orderO, 1, "ToInvoice")) > "" Then
                SQL = SQL & " and stktrans.id <= 'IE" & Replace(getO(orderO, 1, "ToInvoice"), "'", "''") & "'"
            End If
            ' Only transactions whose ID begins with IE are counted, using the Access * wildcard.
            SQL = SQL & " and stktrans.ID Like 'IE*' "
            ' One of the two supplier filters is applied in every case. SecondarySupplier switches
            ' the match from PrefSupp to PrefSupp2, and an empty SuppCode matches only products
            ' whose supplier field holds an empty string, not Null.
            If Not fnTrue(getO(orderO, 1, "SecondarySupplier")) Then
                SQL = SQL & " and Product.PrefSupp='" & Replace(SuppChk, "'", "''") & "'"
            Else
                SQL = SQL & " and Product.PrefSupp2='" & Replace(SuppChk, "'", "''") & "'"
            End If
            If Trim(getO(orderO, 1, "GrpCode")) > "" Then
                If Not fnTrue(getO(orderO, 1, "ExcludeGrpCode")) Then
                    SQL = SQL & " and Product.GrpCode = '" & Replace(Trim(getO(orderO, 1, "GrpCode")), "'", "''") & "'"
                Else
                    SQL = SQL & " and Product.GrpCode <> '" & Replace(Trim(getO(orderO, 1, "GrpCode")), "'", "''") & "'"
                End If
            End If
            ' The IsNull test keeps parts that have no group code, which a plain <> 'ZZ'
            ' comparison would drop because a comparison with Null is not true.
            If fnTrue(getO(orderO, 1, "ExcludeZZ")) Then SQL = SQL & " and (product.grpcode <>'ZZ' or isnull(grpcode)=true) "
            If Trim(getO(orderO, 1, "SubGroup")) > "" Then
                If Not fnTrue(getO(orderO, 1, "ExcludeSubGroup")) Then
                    SQL = SQL & " and Product.SubGroup = '" & Replace(Trim(getO(orderO, 1, "SubGroup")), "'", "''") & "'"
                Else
                    SQL = SQL & " and  Product.SubGroup <> '" & Replace(Trim(getO(orderO, 1, "SubGroup")), "'", "''") & "'"
                End If
            End If
            If Trim(getO(orderO, 1, "Brand")) > "" Then
                SQL = SQL & " and Product.Brand = '" & Replace(Trim(getO(orderO, 1, "Brand")), "'", "''") & "'"
            End If
            If Trim(getO(orderO, 1, "Category")) > "" Then
                If Not fnTrue(getO(orderO, 1, "ExcludeCategory")) Then
                    SQL = SQL & " and  Product.Category = '" & Replace(Trim(getO(orderO, 1, "Category")), "'", "''") & "'"
                Else
                    SQL = SQL & " and  Product.Category <> '" & Replace(Trim(getO(orderO, 1, "Category")), "'", "''") & "'"
                End If
            End If
            ' A Location on its own is matched exactly; adding ToLocation turns it into an
            ' inclusive text range.
            If Trim(getO(orderO, 1, "Location")) > "" Then
                If Trim(getO(orderO, 1, "ToLocation")) = "" Then
                    SQL = SQL & " and  Product.Location = '" & Replace(Trim(getO(orderO, 1, "Location")), "'", "''") & "'"
                Else
                    SQL = SQL & " and  Product.Location >= '" & Replace(Trim(getO(orderO, 1, "Location")), "'", "''") & "'"
                    SQL = SQL & " and Product. Location <= '" & Replace(Trim(getO(orderO, 1, "ToLocation")), "'", "''") & "'"
                End If
            End If
            ' An area that is blank, CONSOLIDATED or ALL (in any case) means no area filter. The
            ' same test is repeated inside the loop to choose between area-level and product-level
            ' stock.
            If Trim(WHArea) > "" And UCase(Trim(WHArea)) <> "CONSOLIDATED" And UCase(Trim(WHArea)) <> "ALL" Then
                SQL = SQL & " and  Stktrans.FromArea = '" & Replace(WHArea, "'", "''") & "'"
            End If
            If fnTrue(getO(orderO, 1, "ActiveOnly")) Then SQL = SQL & " and  Product.Active = true  "
            If fnTrue(getO(orderO, 1, "Air")) Then SQL = SQL & " and Product.Air = true  "
            If fnTrue(getO(orderO, 1, "Sea")) Then SQL = SQL & " and Product.Sea = true  "
            SQL = SQL & " GROUP BY Stktrans.Part"
            SQL = setDBOpenString(SQL, DBLocation)
            StockRs = cn.OpenRecordset(SQL)


            'test stopwatch
            Dim myStopWatchTimer As New Stopwatch
            myStopWatchTimer.Start()

            Dim tempSales As Double = 0


            Dim tempstockonhand As Double = 0
            Dim tempMinimum As Integer = 0

            ' DAO fills in RecordCount only after MoveLast, so the cursor is moved to the end and
            ' back before looping. The zero check avoids moving on an empty result.
            If StockRs.RecordCount > 0 Then
                StockRs.MoveLast(0)
                StockRs.MoveFirst()

                Do While Not StockRs.EOF


                    ' A part that is no longer found in Product is skipped and adds no row.
                    IeRs.Seek("=", StockRs.Fields("Part").Value & "")
                    If Not IeRs.NoMatch Then
                        tempSales = Val(StockRs.Fields("unitSales").Value & "")
                        ' The minimum level starts from Product and is replaced by the ProdCsgn
                        ' value in area mode. An area with no ProdCsgn record counts as zero stock
                        ' and a zero minimum.
                        tempMinimum = Val(IeRs.Fields("MinLvlQty").Value & "")

                        If Trim(WHArea) > "" And UCase(Trim(WHArea)) <> "CONSOLIDATED" And UCase(Trim(WHArea)) <> "ALL" Then
                            IcRs.Seek("=", IeRs.Fields("Part").Value & "", WHArea)
                            If Not IcRs.NoMatch Then
                                tempstockonhand = Val(IcRs.Fields("InStkQty").Value & "")
                                tempMinimum = Val(IcRs.Fields("MinLvlQty").Value & "")
                            Else
                                tempstockonhand = 0
                                tempMinimum = 0
                            End If 'noMatch
                        Else
                            tempstockonhand = Val(IeRs.Fields("InStkQty").Value & "")
                        End If 'consolidated




                        ' Example: sales 12 and stock 5 with AdjustStock gives 7. With stock -3,
                        ' the stock is first clamped to 0 unless AdjustNegStk is set, giving 12;
                        ' with AdjustNegStk set the result is 12 - (-3) = 15.
                        If Not fnTrue(getO(orderO, 1, "AdjustNegStk")) Then
                            If tempstockonhand < 0 Then tempstockonhand = 0
                        End If
                        If fnTrue(getO(orderO, 1, "AdjustStock")) Then
                            tempSales = (Val(StockRs.Fields("unitSales").Value & "")) - tempstockonhand
                        End If
                        ' OnlyMinLvl drops a part whose applicable minimum level is zero by
                        ' forcing its quantity to zero.
                        If fnTrue(getO(orderO, 1, "OnlyMinLvl")) AndAlso tempMinimum = 0 Then
                            tempSales = 0
                        End If
                        ' Only a positive quantity produces a row; zero or negative results are
                        ' skipped without counting toward the cap.
                        If tempSales > 0 Then

                            ''checkwhether to add
                            If stkrecs > maxRows - 1 Then Exit Do
                            stkrecs = stkrecs + 1
                            ' tempRowList is reused for every row. Each of its 54 indexes is
                            ' overwritten below, so no value carries over from the previous part.
                            tempRowList(0) = stkrecs
                            tempRowList(1) = Trim(IeRs.Fields("Part").Value & "")
                            tempRowList(2) = Trim(IeRs.Fields("OEM").Value & "")
                            tempRowList(3) = fnPad((IeRs.Fields("Descr").Value & ""))
                            tempRowList(4) = fnPad((IeRs.Fields("GrpCode").Value & ""))
                            tempRowList(5) = fnPad((IeRs.Fields("PrefSupp").Value & ""))
                            tempRowList(6) = fnPad((IeRs.Fields("Location").Value & ""))
                            tempRowList(7) = formatN1(Val(IeRs.Fields("InStkQty").Value & ""))
                            ' Available is InStkQty minus CustOrdQty minus JCOrdQty, for example
                            ' 20 - 5 - 3 = 12.
                            tempRowList(8) = formatN1(Val(IeRs.Fields("InStkQty").Value & "") - Val(IeRs.Fields("CustOrdQty").Value & "") - Val(IeRs.Fields("JCOrdQty").Value & ""))

                            If Trim(WHArea) > "" And UCase(Trim(WHArea)) <> "CONSOLIDATED" And UCase(Trim(WHArea)) <> "ALL" Then
                                IcRs.Seek("=", IeRs.Fields("Part").Value & "", WHArea)
                                If Not IcRs.NoMatch Then
                                    tempRowList(9) = formatN1(Val(IcRs.Fields("Instkqty").Value & ""))
                                    tempRowList(10) = formatN1(Val(IcRs.Fields("Instkqty").Value & "") - Val(IcRs.Fields("CustOrdQty").Value & "") - Val(IcRs.Fields("JCOrdQty").Value & ""))

                                    tempRowList(17) = (Val(IcRs.Fields("MinLvlQty").Value & ""))
                                    tempRowList(18) = (Val(IcRs.Fields("MaxLvlQty").Value & ""))
                                    tempRowList(19) = (Val(IcRs.Fields("SuppOrdQty").Value & ""))
                                    tempRowList(20) = (Val(IcRs.Fields("CustOrdQty").Value & ""))
                                    tempRowList(21) = (Val(IcRs.Fields("BkOrdQty").Value & ""))
                                    tempRowList(33) = Format(Val(IcRs.Fields("SalQtyMtd").Value & ""), "#####.#0")
                                    tempRowList(34) = Format(Val(IcRs.Fields("SalQtyYtd").Value & ""), "#####.#0")
                                    tempRowList(35) = Format(Val(IcRs.Fields("SalQtyLY").Value & ""), "#####.#0")
                                    tempRowList(49) = Format(Val(IcRs.Fields("UseQtyMtd").Value & ""), "#####.#0")
                                    tempRowList(50) = Format(Val(IcRs.Fields("UseQtyYtd").Value & ""), "#####.#0")
                                    tempRowList(51) = Format(Val(IcRs.Fields("UseQtyLY").Value & ""), "#####.#0")
                                    tempRowList(36) = Format(Val(IcRs.Fields("AveSale").Value & ""), "#####.#0")
                                Else
                                    ' When the area has no record, the local quantities and sales
                                    ' history are reported as numeric 0 rather than formatted
                                    ' strings.
                                    tempRowList(9) = 0
                                    tempRowList(10) = 0
                                    tempRowList(17) = 0
                                    tempRowList(18) = 0
                                    tempRowList(19) = 0
                                    tempRowList(20) = 0
                                    tempRowList(21) = 0
                                    tempRowList(33) = 0
                                    tempRowList(34) = 0
                                    tempRowList(35) = 0
                                    tempRowList(49) = 0
                                    tempRowList(50) = 0
                                    tempRowList(51) = 0
                                    tempRowList(36) = 0
                                End If 'noMatch
                            Else
                                ' Outside area mode, the local columns repeat the product-level
                                ' figures.
                                tempRowList(9) = formatN1(Val(IeRs.Fields("InStkQty").Value & ""))
                                tempRowList(10) = formatN1(Val(IeRs.Fields("InStkQty").Value & "") - Val(IeRs.Fields("CustOrdQty").Value & "") - Val(IeRs.Fields("JCOrdQty").Value & ""))

                                tempRowList(17) = (Val(IeRs.Fields("MinLvlQty").Value & ""))
                                tempRowList(18) = (Val(IeRs.Fields("MaxLvlQty").Value & ""))
                                tempRowList(19) = (Val(IeRs.Fields("SuppOrdQty").Value & ""))
                                tempRowList(20) = (Val(IeRs.Fields("CustOrdQty").Value & ""))
                                tempRowList(21) = (Val(IeRs.Fields("BkOrdQty").Value & ""))
                                tempRowList(33) = Format(Val(IeRs.Fields("SalQtyMtd").Value & ""), "#####.#0")
                                tempRowList(34) = Format(Val(IeRs.Fields("SalQtyYtd").Value & ""), "#####.#0")
                                tempRowList(35) = Format(Val(IeRs.Fields("SalQtyLY").Value & ""), "#####.#0")
                                tempRowList(49) = Format(Val(IeRs.Fields("UseQtyMtd").Value & ""), "#####.#0")
                                tempRowList(50) = Format(Val(IeRs.Fields("UseQtyYtd").Value & ""), "#####.#0")
                                tempRowList(51) = Format(Val(IeRs.Fields("UseQtyLY").Value & ""), "#####.#0")
                                tempRowList(36) = Format(Val(IeRs.Fields("AveSale").Value & ""), "#####.#0")
                            End If
                            tempRowList(11) = IeRs.Fields("Weight").Value & ""
                            tempRowList(12) = IeRs.Fields("PackSize").Value & ""
                            tempRowList(13) = IeRs.Fields("Volume").Value & ""
                            ' Only a .jpg named after the trimmed part number in the pics folder
                            ' under the application directory is recognised here.
                            If System.IO.File.Exists(PicsFolder & Trim(IeRs.Fields("Part").Value & "") & ".jpg") Then
                                tempRowList(14) = Trim(IeRs.Fields("Part").Value & "") & ".jpg"
                            Else
                                tempRowList(14) = ""
                            End If
                            tempRowList(15) = ""
                            tempRowList(16) = Trim(IeRs.Fields("Markup").Value & "")
                            tempRowList(52) = (IeRs.Fields("FixPrice").Value)
                            tempRowList(22) = Val(IeRs.Fields("Price1").Value & "")
                            tempRowList(23) = Val(IeRs.Fields("Price2").Value & "")
                            tempRowList(24) = Val(IeRs.Fields("Price3").Value & "")
                            tempRowList(25) = Val(IeRs.Fields("Price4").Value & "")
                            tempRowList(26) = Val(IeRs.Fields("Price5").Value & "")
                            tempRowList(27) = Val(IeRs.Fields("Price6").Value & "")
                            tempRowList(28) = Val(IeRs.Fields("AveCost").Value & "")
                            tempRowList(29) = Val(IeRs.Fields("LastCost").Value & "")
                            tempRowList(30) = Val(IeRs.Fields("CurrCost").Value & "")
                            tempRowList(31) = IeRs.Fields("TaxCode").Value & ""
                            tempRowList(32) = IeRs.Fields("PriceLvl").Value & ""

                            tempRowList(37) = (IeRs.Fields("LPurDate").Value & "")

                            ' Supplier details come from ProdAlt by part and the requested
                            ' supplier. When no record exists, the part number is reported as the
                            ' supplier part and FOB and cost are left blank.
                            SuppChkRs.Seek("=", Trim(IeRs.Fields("Part").Value & ""), SuppChk)
                            If Not SuppChkRs.NoMatch Then
                                tempRowList(38) = Trim(SuppChkRs.Fields("SuppPart").Value & "")
                                tempRowList(39) = Val(SuppChkRs.Fields("SuppFOB").Value & "")
                                tempRowList(40) = Val(SuppChkRs.Fields("SuppCost").Value & "")
                            Else ' no supplier info for this supplier
                                tempRowList(38) = Trim(IeRs.Fields("Part").Value & "")
                                tempRowList(39) = ""
                                tempRowList(40) = ""
                            End If

                            tempRowList(41) = Trim(IeRs.Fields("UnitQty").Value & "")

                            ' orderqty carries the computed quantity, which differs from the raw
                            ' sales sum when stock adjustment is on.
                            tempRowList(42) = tempSales



                            tempRowList(43) = Val(IeRs.Fields("UID").Value & "")
                            tempRowList(44) = Trim(IeRs.Fields("Barcode").Value & "")
                            tempRowList(45) = Trim(IeRs.Fields("SubGroup").Value & "")

                            tempRowList(48) = Trim(IeRs.Fields("Deposit").Value & "")
                            tempRowList(53) = Trim(IeRs.Fields("Duty").Value & "")

                            'area qty
                            tempRowList(46) = createAreaQty(WHArea, IeRs, IcRs)
                            ' IeRs is positioned on the current part when it is passed, together
                            ' with the area and IcRs, to build the area columns.
                            tempRowList(47) = createAreaDetails(WHArea, IeRs, IcRs)

                            'Add completed line for product into array of products
                            tempDList(stkrecs) = String.Join("~_", tempRowList)
                        End If
                    End If
                    ' MoveNext runs for every summary row, skipped ones included, so the loop ends
                    ' only at EOF or at the row cap.
                    StockRs.MoveNext()
                Loop
            End If 'stockrs.recordcount>0

            myStopWatchTimer.Stop()

            ' Trims the array to the header plus the filled rows; when no part qualifies, the
            ' reply is the header line alone.
            ReDim Preserve tempDList(stkrecs)
            msg = (String.Join("~|", tempDList))

            BusinessRs.Close()
            DefaultsRs.Close()
            LocationRs.Close()
            IeRs.Close()
            IcRs.Close()
            SuppChkRs.Close()
            StockRs.Close()
            cn.Close()
            Return msg
        Catch ex As Exception
            ' The error is logged under the class and method name, and the reply starts with "!",
            ' matching the lock-status failure form above.
            LogError(Me.GetType().Name & " : " & MethodBase.GetCurrentMethod().Name, ex.Message)
            closeDB(cn)
            Return "!" & ex.Message
        End Try
    End Function

#End Region 'Reporting

End Class
