' Runs a product search against PBS.Mdb and returns customer-priced results as one delimited
' string: a header row, then one row per emitted product, with rows joined by "~|" and fields by
' "~_". The caller's WHERE fragment drives a count query and a TOP-limited search, unless the
' customer-part option maps a quoted customer part number straight to one product. Each product
' passes through CalcPrice, optional last-invoiced pricing, SpecPriceArray over matching CustPrce
' rows, then the promotion, Price F, rebate, markup, future-price and uplift rules, and finally
' gets stock, kit, image and notes fields. The class-level fields CRefPrice, CustomerDisc,
' CustomerPLvl and QtyPriceLevels carry per-product values between these steps. Lock refusals, a
' missing customer and exceptions all return text starting with "!".
Imports System.IO
Imports System.Data.SqlClient
Imports System.Text.RegularExpressions
Imports DAO = Microsoft.Office.Interop.Access.Dao
Imports System.Web
Imports QuasaNo.PBS

Partial Public Class JalneRio


    ''' <summary>
    ''' SearchRecords caps both the TOP clause (0 means 10) and the number of rows emitted, and
    ''' PricingQty is passed to CalcPrice and SpecPriceArray. RebateYN gates the customer rebate.
    ''' WHArea overrides the consignment warehouse only when it is longer than one character.
    ''' </summary>
    Friend Function GetProductPriceDX(strSQL As String, WHArea As String, DBLocation As String, SearchRecords As Integer, CustCode As String, RebateYN As Boolean, PricingQty As Single) As String

        Dim Dbsrcd, Dbspcd, Dbspeord, Dbspesup As DAO.Recordset
        Dim Dbs As DAO.Database
        Dim firstChar As String
        Dim Dbsinfo, Dbspbs, Dbsbus, DBSscd, dbsCustpln, Dbsprsp As DAO.Recordset
        Dim strReturn As String

        Dim tmpstr As String
        Dim WH, StrWoTop, strsqllog As String
        Dim CsgnYN As Boolean
        Dim rsSA As DAO.Recordset
        Dim SpPrc As String
        Dim lngRecCnt, intSPOStk As Integer
        Dim Dbscstpr As DAO.Recordset
        Dim Dbsorg As DataSet
        Dim sStr As String
        Dim intP As Integer
        Dim dbsprsp1 As DAO.Recordset
        Dim intSPO As Integer
        Dim Dbskitpt As DAO.Recordset
        Dim myDB As Object
        Dim blnUseNewSpecs As Boolean

        ' Per-row include flag; it is set True for each record and cleared only by the OEM digit
        ' rule below.
        Dim blnSpecialOEMBehaviour As Boolean = False

        Dim StopWatch As New Stopwatch()
        Dim StopWatchSql As New Stopwatch()
        Dim StopWatchCalc As New Stopwatch()

        Dim blnUseBarcodeScanner As Boolean
        Dim DbsCustpt As DAO.Recordset

        Dim strLockStatus As String
        ' A lock status beginning with "!" is returned unchanged before anything is opened.
        strLockStatus = getLockStatus(DBLocation, "READ", "")
        If Mid(strLockStatus, 1, 1) = "!" Then
            Return strLockStatus
        End If
        Dim strLogSearch As String = ""
        Dim strSearchSQL As String = ""

        Dim dstPBS = New DataSet
        Dim blnFound As Boolean = False
        Dim stroutError = ""
        Dim garray() As Object

        blnUseBarcodeScanner = False

        StopWatch.Start()
        StopWatchSql.Start()
        StopWatchCalc.Start()


        Try


            ' Same location rules as GetProductPriceDS: "./" is relative to the base directory, a
            ' bare dotted name has its dots turned into backslashes, and an empty value means
            ' c:\pbsvb.
            If Left(DBLocation, 2) = "./" Then
                DBLocation = AppDomain.CurrentDomain.BaseDirectory & Mid(DBLocation, 3, Len(DBLocation) - 2)
                DBLocation = DBLocation.Replace("/", "\")
            End If
            If DBLocation > "" And InStr(DBLocation, "\") = 0 Then
                If InStr(DBLocation, ".") = 0 Then DBLocation = "\" + DBLocation
                For i = 1 To Len(DBLocation)
                    If Mid(DBLocation, i, 1) = "." Then
                        Mid(DBLocation, i, 1) = "\"
                    End If
                Next
            End If

            If DBLocation = "" Then
                DBLocation = "c:\pbsvb"
            End If
            ' Opens the database non-exclusive and read-only with the class password; the catch
            ' block closes only this handle.
            Dbs = DBEngine.OpenDatabase(DBLocation & "\PBS.Mdb", False, True, ";pwd=" & dbPwd)

            Dbsinfo = Dbs.OpenRecordset("Info")
            Dbspbs = Dbs.OpenRecordset("PBSInfo")
            Dbsbus = Dbs.OpenRecordset("BusInfo")
            ' Callers send & as ^ and < as `; both are restored here before the fragment is
            ' spliced into SQL.
            strSQL = strSQL.Replace("^", "&")
            strSQL = strSQL.Replace("`", "<")

            Dim strCustomerPart As String = ""
            Dim strActualPart As String = ""
            Dim blnByCustomerPart = False
            Dim IntTotalSearchRecords As Integer = 0
            ' The mere existence of a POLData folder beside the database switches on
            ' blnUseNewSpecs. That flag orders results by Brand then Part and enables the markup,
            ' future price and 4 percent uplift steps.
            Dim myPBSDirectory As DirectoryInfo = New DirectoryInfo(DBLocation & "\POLData")
            If myPBSDirectory.Exists Then

                blnUseNewSpecs = True

            End If
            If Dbspbs.Fields("CustomerPart").Value = True Then

                ' With the CustomerPart option on, the fourth piece of strSQL split on single
                ' quotes is taken as a customer part number, which is the second quoted literal.
                ' For "Part like 'AB*' or OEM like 'XY12*'" the pieces are "Part like ", "AB*", "
                ' or OEM like ", "XY12*" and "", so the value is XY12 once asterisks are removed.
                If strSQL.Split("'"c).Length > 3 Then
                    strCustomerPart = strSQL.Split("'"c)(3).Replace("*", "")

                    Dim DbsCustprc As DAO.Recordset
                    DbsCustprc = Dbs.OpenRecordset("CustPrce")
                    DbsCustprc.Index = ("CustomerPart")

                    ' Only values longer than two characters are looked up, by customer code and
                    ' customer part on the CustomerPart index. The mapped Part must also exist in
                    ' Product before the search switches to that single part with a total of 1.
                    If Len(Trim(strCustomerPart)) > 2 Then
                        DbsCustprc.Seek("=", CustCode, strCustomerPart)
                        If Not DbsCustprc.NoMatch Then
                            strActualPart = DbsCustprc.Fields("Part").Value & ""
                            If strActualPart > "" Then

                                strSearchSQL = "Select  top 1"
                                strSearchSQL = strSearchSQL & " Part, OEM as RefPart, Descr, Price1,Price2,Price3,Price4,Price5,Price6, "
                                strSearchSQL = strSearchSQL & " PriceLvl, GrpCode, SubGroup, PrefSupp, PrefSupp2, Promo1,Promo2,Promo3,Promo4,Promo5,Promo6, Prostdate,ProFinDate,Future1,Future2,"
                                strSearchSQL = strSearchSQL & " PQty1,PQty2,PQty3,PQty4,PQty5,PQty6, FixPrice, "
                                strSearchSQL = strSearchSQL & " OEM, FixPrice,InStkQty, CustOrdQty,BkOrdQty,JCOrdQty,BarCode, Notes,  CurrCost,LastCost,AveCost,TaxCode, "
                                strSearchSQL = strSearchSQL & " markup,pricelvl,PackSize, PictureFile, Category,SuppOrdDate, Deposit,UnitSale,UnitQty,Brand,PriceFRetail,weburl "
                                strSearchSQL = strSearchSQL & " from Product"
                                strSearchSQL = strSearchSQL & " Where Product.Part = '" & Replace(strActualPart, "'", "''") & "'"
                                ' This recordset is only an existence test; the same strSearchSQL
                                ' is reopened as Dbsprsp after this block.
                                Dbscstpr = Dbs.OpenRecordset(strSearchSQL)
                                If Dbscstpr.RecordCount > 0 Then
                                    blnByCustomerPart = True
                                    IntTotalSearchRecords = 1
                                End If
                                CloseRs(Dbscstpr)
                            End If
                        End If
                    End If
                    CloseRs(DbsCustprc)
                End If
            End If
            ' Normal search. IntTotalSearchRecords is the full match count for the caller's
            ' fragment, and the header and RecordCount column report it even when fewer rows are
            ' returned.
            If Not blnByCustomerPart Then
                strLogSearch = "Select Count (*) from Product Where " & strSQL
                Dbscstpr = Dbs.OpenRecordset(strLogSearch)
                If Dbscstpr.RecordCount > 0 Then
                    IntTotalSearchRecords = Dbscstpr.Fields(0).Value
                Else
                    IntTotalSearchRecords = 0
                End If
                CloseRs(Dbscstpr)

                ' A zero SearchRecords means the top 10; Str adds a leading space, which the SQL
                ' text tolerates.
                If Val(SearchRecords) = 0 Then
                    intP = 10
                Else
                    intP = Val(SearchRecords)
                End If

                strSearchSQL = "Select  top " & Str(intP)
                strSearchSQL = strSearchSQL & " Part, OEM as RefPart, Descr, Price1,Price2,Price3,Price4,Price5,Price6,"
                strSearchSQL = strSearchSQL & " PriceLvl, GrpCode, SubGroup,Promo1,Promo2,Promo3,Promo4,Promo5,Promo6, Prostdate,ProFinDate,Future1,Future2,"
                strSearchSQL = strSearchSQL & " PQty1,PQty2,PQty3,PQty4,PQty5,PQty6, FixPrice,"
                strSearchSQL = strSearchSQL & " OEM, FixPrice,InStkQty, CustOrdQty,BkOrdQty,JCOrdQty,BarCode, Notes, PrefSupp, PrefSupp2, CurrCost,LastCost,AveCost,TaxCode,"
                strSearchSQL = strSearchSQL & " markup,pricelvl,PackSize, PictureFile, Category,SuppOrdDate, Deposit,UnitSale,UnitQty,Brand,PriceFRetail,weburl "
                strSearchSQL = strSearchSQL & " from Product"
                strSearchSQL = strSearchSQL & " Where " & strSQL
                ' An ORDER BY is added only when more than one row can come back.
                If intP > 1 Then
                    If Not blnUseNewSpecs Then
                        strSearchSQL = strSearchSQL & " Order By Part "
                    Else
                        strSearchSQL = strSearchSQL & " Order By Brand, Part"
                    End If
                End If

            End If
            Dbsprsp = Dbs.OpenRecordset(strSearchSQL)

            DBSscd = Dbs.OpenRecordset("ProdAlt")
            DBSscd.Index = "ProdSupp"
            dbsCustpln = Dbs.OpenRecordset("Select * from Customer where Custcode = '" & Replace(CustCode, "'", "''") & "'")
            ' ProdSpec is counted after MoveLast, and more than 100 rows turns on
            ' blnUseBarcodeScanner. That flag makes each row's Notes field come from
            ' ProdSpec.Specs instead of Product.Notes.
            Dbskitpt = Dbs.OpenRecordset("ProdSpec")
            Dbskitpt.Index = "Part"
            If Dbskitpt.RecordCount > 0 Then
                Dbskitpt.MoveFirst()
                Dbskitpt.MoveLast(0)
                If Dbskitpt.RecordCount > 100 Then
                    blnUseBarcodeScanner = True
                End If
            End If
            ' ProdCsgn is sought by part and warehouse, both for per-warehouse stock and for kit
            ' component stock.
            dbsprsp1 = Dbs.OpenRecordset("ProdCsgn")
            dbsprsp1.Index = "Part"

            ' The warehouse defaults to Info.CsgnWH; a WHArea such as "A" is ignored, while "W1"
            ' replaces it.
            WH = Trim(Dbsinfo.Fields("CsgnWH").Value & "")
            If Len(Trim(WHArea)) > 1 Then
                WH = WHArea

            End If


            ' CsgnYN converts the trimmed field text to Boolean and gates both the warehouse
            ' figures and the consolidated stock sum.
            CsgnYN = Trim(Dbsinfo.Fields("CsgnYN").Value)

            ' MoveLast forces a full RecordCount, which sizes gvar.
            If Dbsprsp.RecordCount > 0 Then
                Dbsprsp.MoveLast(0)
                Dbsprsp.MoveFirst()
            End If
            lngRecCnt = Dbsprsp.RecordCount
            StopWatchSql.Stop()
            ' The customer check runs after all lookups are open, so this path closes each of them
            ' before returning the not-found text.
            If dbsCustpln.RecordCount = 0 Then
                CloseRs(Dbsprsp)
                CloseRs(dbsprsp1)
                CloseRs(Dbskitpt)
                CloseRs(Dbsinfo)
                CloseRs(Dbspbs)
                CloseRs(Dbsbus)
                CloseRs(DBSscd)
                CloseRs(dbsCustpln)
                CloseDB(Dbs)
                strReturn = "!Customer Not Found..."
                Return strReturn

            End If

            CustSpecialPriceOverPQty = False
            Dim Dbsrrs As DAO.Recordset
            Dbsrrs = Dbs.OpenRecordset("Select top 1 [value] from userlist where field = 'option_CustSpecialPriceOverPQty'")
            If Dbsrrs.RecordCount > 0 Then
                CustSpecialPriceOverPQty = fnTrue(Dbsrrs.Fields("Value").Value & "")
            End If
            Dbsrrs.Close()



            tmpstr = ""

            ' gvar holds lngRecCnt plus one strings, with slot 0 for the header. arruser holds 39
            ' fields; since index 38 is never set, each joined row ends with an empty field after
            ' a trailing "~_".
            Dim gvar(lngRecCnt) As String
            Dim arruser(38) As String


            ' The header's first field is the total match count rather than a column name; the
            ' names of fields 1 to 37 follow in the order the row loop fills them.
            arruser(0) = Trim(Str(IntTotalSearchRecords))
            arruser(1) = "Part"
            arruser(2) = "Descr"
            arruser(3) = "GrpCode"
            arruser(4) = "OEM"
            arruser(5) = "RefPart"
            arruser(6) = "RefPrice"
            arruser(7) = "BarCode"
            arruser(8) = "PriceExGst"
            arruser(9) = "PriceIncGst"
            arruser(10) = "InStkQty"
            arruser(11) = "Available"
            arruser(12) = "Status"
            arruser(13) = "Picture"
            arruser(14) = "Notes"
            arruser(15) = "RecordCount"
            arruser(16) = "AveCost"
            arruser(17) = "Price1"
            arruser(18) = "Price2"
            arruser(19) = "Price3"
            arruser(20) = "Price4"
            arruser(21) = "Price5"
            arruser(22) = "Price6"

            arruser(23) = "Disc"
            arruser(24) = "PackSize"
            arruser(25) = "PictureFile"
            arruser(26) = "QtyPriceLevels"
            arruser(27) = "CustOrdQty"
            arruser(28) = "BkOrdQty"
            arruser(29) = "ConsolidatedInStkQty"
            arruser(30) = "TaxCode"
            arruser(31) = "Category"
            arruser(32) = "SuppOrdDate"
            arruser(33) = "Deposit"
            arruser(34) = "UnitSale"
            arruser(35) = "UnitQty"
            arruser(36) = "Brand"
            arruser(37) = "WebUrl"
            gvar(0) = String.Join("~_", arruser)

            ' intSPOStk counts emitted rows and is also the gvar slot each row is written to.
            intSPOStk = 0
            If Dbsprsp.RecordCount > 0 Then

                Dim blnCheckOEMNum As Boolean = False
                ' When the fragment contains "and brand", the text between the first quote and the
                ' first asterisk is taken as an OEM prefix. The rule below is armed only if that
                ' prefix ends in a digit; "OEM like '123*' and brand = 'X'" gives prefix 123,
                ' which ends in 3.
                If InStr(LCase(strSQL), "and brand") > 0 Then
                    Dim oemstart As Integer = InStr(strSQL, "'")
                    Dim oemend As Integer = InStr(strSQL, "*")
                    Dim tmpoem As String = Mid(strSQL, oemstart + 1, oemend - oemstart - 1)
                    Dim tmpOEMFIRST As String = Mid(tmpoem, Len(tmpoem), 1)
                    If tmpOEMFIRST >= "0" And tmpOEMFIRST <= "9" Then
                        blnCheckOEMNum = True
                    End If
                End If
                Dbsprsp.MoveFirst()
                Do Until Dbsprsp.EOF
                    blnSpecialOEMBehaviour = True
                    'do for OEM
                    If blnCheckOEMNum And Not blnByCustomerPart Then
                        Dim oemstart As Integer = InStr(strSQL, "'")
                        Dim oemend As Integer = InStr(strSQL, "*")
                        Dim tmpoem As String = Trim(Mid(strSQL, oemstart + 1, oemend - oemstart - 1))
                        Dim tmpOEMFIRST As String = Mid(tmpoem, Len(tmpoem), 1)
                        If tmpOEMFIRST >= "0" And tmpOEMFIRST <= "9" Then
                            blnCheckOEMNum = True
                        Else
                            blnCheckOEMNum = False
                        End If
                        ' A product whose OEM continues with another digit right after the prefix
                        ' is skipped: with prefix 123, OEM 1234 is dropped, while 123A and 123 are
                        ' kept. Customer-part searches never apply this rule.
                        If blnCheckOEMNum And Len(Trim(Dbsprsp.Fields("OEM").Value & "")) > Len(tmpoem) Then
                            tmpOEMFIRST = Mid(Trim(Dbsprsp.Fields("OEM").Value & ""), Len(tmpoem) + 1, 1)
                            If tmpOEMFIRST >= "0" And tmpOEMFIRST <= "9" Then
                                blnSpecialOEMBehaviour = False
                            End If
                        End If
                    End If
                    If blnSpecialOEMBehaviour Then
                        intSPOStk = intSPOStk + 1

                        ' Grows gvar when more rows are emitted than its initial size allowed for.
                        If intSPOStk > (gvar.Length - 1) Then
                            ReDim Preserve gvar(intSPOStk)

                        End If

                        ' Stops once SearchRecords rows have been emitted; the TOP clause normally
                        ' keeps the record set within this limit already.
                        If SearchRecords > 0 And intSPOStk > SearchRecords Then
                            Exit Do
                        End If
                        arruser(1) = fnPad(Dbsprsp.Fields("Part").Value & "")
                        arruser(2) = fnPad(Dbsprsp.Fields("Descr").Value & "")
                        arruser(3) = fnPad(Dbsprsp.Fields("GrpCode").Value & "")
                        arruser(4) = fnPad(Dbsprsp.Fields("OEM").Value & "")
                        ' With BusInfo.ShowSODate on, a valid supplier order date replaces the OEM
                        ' field as "(S/O date)".
                        If Dbsbus.Fields("ShowSODate").Value = True Then
                            If IsDate(Dbsprsp.Fields("SuppOrdDate").Value & "") Then
                                arruser(4) = "(S/O " & fnPad(Dbsprsp.Fields("SuppOrdDate").Value & "") & ")"
                            End If
                        End If
                        arruser(5) = fnPad(Dbsprsp.Fields("RefPart").Value & "")
                        ' For a customer-part hit, the first row shows the customer's part number
                        ' in place of OEM and RefPart.
                        If blnByCustomerPart And intSPOStk = 1 Then
                            arruser(4) = strCustomerPart
                            arruser(5) = strCustomerPart
                        End If
                        ' RefPrice and CRefPrice start at Price1. Later steps may replace them
                        ' with the last invoice, Price F, the rebate, the uplift or the
                        ' never-below-price rule.
                        arruser(6) = Format(Val(Dbsprsp.Fields("Price1").Value & ""), "#####0.00")
                        arruser(7) = fnPad(Dbsprsp.Fields("BarCode").Value & "")
                        CRefPrice = Val(Dbsprsp.Fields("Price1").Value & "")
                        Dim tmpPrice As Double = Val(Dbsprsp.Fields("Price1").Value & "")
                        CustomerDisc = ""
                        QtyPriceLevels = ""
                        CustomerPLvl = ""

                        ' CalcPrice gets the customer's level, Price1 as the starting price, the
                        ' open recordsets positioned on this product and customer, and PricingQty;
                        ' its result is the price every later step adjusts. CustomerDisc,
                        ' QtyPriceLevels and CustomerPLvl are cleared first so no value from the
                        ' previous product reaches this row's Disc and QtyPriceLevels fields.
                        tmpPrice = CalcPrice(dbsCustpln.Fields("PriceLvl").Value & "", tmpPrice, Dbsinfo, Dbsprsp, dbsCustpln, Dbspbs, Dbsbus, PricingQty, "", False)

                        StopWatchCalc.Stop()
                        If dbsCustpln.Fields("PriceLastInvoiced").Value = True Then

                            ' For customers priced at last invoice, the newest IE transaction for
                            ' this customer and part replaces both the selling and reference
                            ' price. Only transactions whose DueDate falls within three months
                            ' before Info.PbsDate count. The date is formatted dd/MMM/yyyy inside
                            ' Access # delimiters.
                            Dbsrrs = Dbs.OpenRecordset("Select top 1 Part,RefPrice,Price from Stktrans where Reference ='" & Replace(Trim(dbsCustpln.Fields("CustCode").Value & ""), "'", "''") & "' and Part ='" & Replace(Dbsprsp.Fields("Part").Value & "", "'", "''") & "'  and Trntype = 'IE' and DueDate>#" & Format(DateAdd("m", -3, Dbsinfo.Fields("PbsDate").Value & ""), "dd/MMM/yyyy") & "# Order By DueDate Desc ")


                            If Dbsrrs.RecordCount > 0 Then
                                CRefPrice = Val(Dbsrrs.Fields("RefPrice").Value & "")
                                tmpPrice = Val(Dbsrrs.Fields("Price").Value & "")
                            End If
                            CloseRs(Dbsrrs)
                        End If

                        Dim strPriceBand As String

                        ' Band for group matching: the product's PriceLvl if Info.PriceLvl is set,
                        ' otherwise PrefSupp if PbsInfo.PriceBySupplier is set, otherwise GrpCode.
                        If Dbsinfo.Fields("PriceLvl").Value = True Then
                            strPriceBand = Trim(Dbsprsp.Fields("PriceLvl").Value & "")
                        Else
                            If Dbspbs.Fields("PriceBySupplier").Value = True Then
                                strPriceBand = Trim(Dbsprsp.Fields("PrefSupp").Value & "")

                            Else
                                strPriceBand = Trim(Dbsprsp.Fields("GrpCode").Value & "")
                            End If
                        End If
                        Dim rsSpecialPrice As DAO.Recordset
                        Dim strSQL1 As String
                        ' Same CustPrce filter and ordering as GetProductPriceDS: the customer,
                        ' PriceAs, PriceAs2 or the PromoAS promotion, matched on part, band,
                        ' brand, or wildcard group with subgroup.
                        strSQL1 = "SELECT CustCode,Group,SubGroup,Disc,GrpPrice,Part,Price,QtyPrice,RefPrice,StartDate,EndDate,PromoCode,Brand FROM CustPrce "
                        strSQL1 = strSQL1 & "WHERE ((CustCode = '" & Replace(Trim(dbsCustpln.Fields("Custcode").Value & ""), "'", "''") & "'"

                        If Trim(dbsCustpln.Fields("PriceAs").Value & "") > "" Then
                            strSQL1 = strSQL1 & " or CustCode = '" & Replace(dbsCustpln.Fields("PriceAs").Value & "", "'", "''") & "'"
                        End If
                        If Trim(dbsCustpln.Fields("PriceAs2").Value & "") > "" Then
                            strSQL1 = strSQL1 & " or CustCode = '" & Replace(dbsCustpln.Fields("PriceAs2").Value & "", "'", "''") & "'"
                        End If
                        If Trim(dbsCustpln.Fields("PromoAS").Value & "") > "" Then
                            strSQL1 = strSQL1 & " or PromoCode = '" & Replace(dbsCustpln.Fields("PromoAS").Value & "", "'", "''") & "'"
                        End If
                        strSQL1 = strSQL1 & ")"
                        strSQL1 = strSQL1 & " and (Part = '" & Replace(Trim(Dbsprsp.Fields("Part").Value & ""), "'", "''") & "'"
                        If strPriceBand > "" Then strSQL1 = strSQL1 & " or Group = '" & Replace(strPriceBand, "'", "''") & "'"
                        If Trim(Dbsprsp.Fields("Brand").Value & "") > "" Then strSQL1 = strSQL1 & " or Brand = '" & Replace(Trim(Dbsprsp.Fields("Brand").Value & ""), "'", "''") & "'"
                        If Trim(Dbsprsp.Fields("SubGroup").Value & "") > "" And InStr(Trim(Dbsprsp.Fields("SubGroup").Value & ""), "|") = 0 Then strSQL1 = strSQL1 & " or (Group = '*' and subgroup='" & Replace(Trim(Dbsprsp.Fields("SubGroup").Value & ""), "'", "''") & "')"
                        strSQL1 = strSQL1 & "))"
                        strSQL1 = strSQL1 & " ORDER BY  Part, [Group] ASC, SubGroup,Brand, val(QtyPrice & '') ASC"

                        rsSpecialPrice = Dbs.OpenRecordset(strSQL1)

                        ' dblSpPrice stays 0 unless SpecPriceArray returns a price; the Price F
                        ' rule below reads it to tell whether a special price applied.
                        Dim dblSpPrice As Double = 0

                        If rsSpecialPrice.RecordCount > 0 Then
                            rsSpecialPrice.MoveLast(0)
                            rsSpecialPrice.MoveFirst()

                            ' lngRecCnt is reused here for the special price row count; gvar was
                            ' already sized from the search count.
                            lngRecCnt = rsSpecialPrice.RecordCount
                            Dim arrSpecialPrice = New Object
                            If lngRecCnt > 0 Then
                                arrSpecialPrice = rsSpecialPrice.GetRows(lngRecCnt)

                                dblSpPrice = SpecPriceArray(dbsCustpln.Fields("PriceLvl").Value & "", tmpPrice, Dbsinfo, Dbsprsp, dbsCustpln, Dbspbs, Dbsbus, arrSpecialPrice, PricingQty, lngRecCnt, "", False)
                                If dblSpPrice <> 0 Then
                                    tmpPrice = dblSpPrice
                                End If

                            End If

                        End If
                        CloseRs(rsSpecialPrice)

                        Dim PriceLevel As String
                        Dim PromoPrice As Double
                        Dim PromoOn As Boolean
                        ' Promotion selection matches GetProductPriceDS: G to K fold into A, A to
                        ' F pick Promo1 to Promo6, and anything else keeps Promo1.
                        PriceLevel = UCase(Mid(Trim(dbsCustpln.Fields("PriceLvl").Value & ""), 1, 1))
                        PromoPrice = 0
                        PromoOn = False
                        If dbsCustpln.Fields("NoPromo").Value = False And IsDate(Dbsprsp.Fields("ProstDate").Value & "") And IsDate(Dbsprsp.Fields("ProFinDate").Value & "") Then
                            Dim Dtr1, dtr2, dtr3 As Date
                            Dtr1 = Dbsprsp.Fields("ProstDate").Value
                            dtr2 = Dbsprsp.Fields("ProFinDate").Value
                            dtr3 = Dbsinfo.Fields("PbsDate").Value & ""

                            If dtr3 >= Dtr1 And dtr3 <= dtr2 Then
                                If PriceLevel > "F" And PriceLevel < "L" Then
                                    PriceLevel = "A"
                                End If
                                PromoPrice = Val(Dbsprsp.Fields("Promo1").Value & "")
                                If PriceLevel = "A" Then
                                    PromoPrice = Val(Dbsprsp.Fields("Promo1").Value & "")
                                End If
                                If PriceLevel = "B" Then
                                    PromoPrice = Val(Dbsprsp.Fields("Promo2").Value & "")
                                End If
                                If PriceLevel = "C" Then
                                    PromoPrice = Val(Dbsprsp.Fields("Promo3").Value & "")
                                End If
                                If PriceLevel = "D" Then
                                    PromoPrice = Val(Dbsprsp.Fields("Promo4").Value & "")
                                End If
                                If PriceLevel = "E" Then
                                    PromoPrice = Val(Dbsprsp.Fields("Promo5").Value & "")
                                End If
                                If PriceLevel = "F" Then
                                    PromoPrice = Val(Dbsprsp.Fields("Promo6").Value & "")
                                End If
                                ' For customers on PrimarySupplierPriceF and products with
                                ' PriceFRetail, a positive Promo6 overrides the level's promotion,
                                ' and a positive Price6 becomes the reference price.
                                If dbsCustpln.Fields("PrimarySupplierPriceF").Value = True And Val(Dbsprsp.Fields("Promo6").Value & "") > 0 And Dbsprsp.Fields("PriceFRetail").Value = True Then
                                    PromoPrice = Val(Dbsprsp.Fields("Promo6").Value & "")
                                    If Val(Dbsprsp.Fields("Price6").Value & "") > 0 Then CRefPrice = Val(Dbsprsp.Fields("Price6").Value & "")
                                End If
                            End If
                            ' PromoOn records that a promotion beat the current price, which the
                            ' Price F rule uses.
                            If PromoPrice > 0 And PromoPrice < tmpPrice Then
                                PromoOn = True
                                tmpPrice = PromoPrice
                                CustomerDisc = ""
                            End If

                        End If
                        ' Price F needs the customer flag, the product's PriceFRetail and a
                        ' positive Price6; the reference then shows Price6 when Info.PrntRetail is
                        ' on. Price6 becomes the selling price when no promotion or special price
                        ' applied and the customer level is blank or A. It also does when
                        ' EnforcePriceF is set and either no promotion applied or Price6 is below
                        ' the current price, e.g. 9.00 against a promotion of 9.50.
                        If dbsCustpln.Fields("PrimarySupplierPriceF").Value = True And Val(Dbsprsp.Fields("Price6").Value & "") > 0 And Dbsprsp.Fields("PriceFRetail").Value = True Then

                            If Dbsinfo.Fields("PrntRetail").Value = True Then
                                CRefPrice = Val(Dbsprsp.Fields("Price6").Value & "")
                            End If

                            If (PromoOn = False And dblSpPrice = 0 And (Trim(dbsCustpln.Fields("PriceLvl").Value & "") = "" Or Trim(dbsCustpln.Fields("PriceLvl").Value & "") = "A")) Or (dbsCustpln.Fields("EnforcePriceF").Value = True And (PromoOn = False Or Val(Dbsprsp.Fields("Price6").Value & "") < tmpPrice)) Then
                                CRefPrice = Val(Dbsprsp.Fields("Price6").Value & "")
                                tmpPrice = Val(Dbsprsp.Fields("Price6").Value & "")
                                CustomerDisc = ""
                                CustomerPLvl = ""
                            End If
                        End If

                        ' The rebate cuts both the selling and reference price and rounds to
                        ' cents; 20.00 at 12.5 gives 17.50. Products with PriceLvl N are exempt.
                        If RebateYN = True And Val(dbsCustpln.Fields("Rebate").Value & "") <> 0 And Trim(Dbsprsp.Fields("PriceLvl").Value & "") <> "N" Then
                            tmpPrice = (tmpPrice * (100 - Val(dbsCustpln.Fields("Rebate").Value & ""))) / 100
                            tmpPrice = Rounding(tmpPrice, 0.01)
                            CRefPrice = (CRefPrice * (100 - Val(dbsCustpln.Fields("Rebate").Value & ""))) / 100
                            CRefPrice = Rounding(CRefPrice, 0.01)
                        End If

                        ' Markup applies only under blnUseNewSpecs and only to products whose
                        ' PriceLvl is N or Y; 10.00 with markup 25 gives 12.50.
                        If Val(Dbsprsp.Fields("Markup").Value & "") <> 0 And ((Trim(Dbsprsp.Fields("PriceLvl").Value & "")) = "N" Or (Trim(Dbsprsp.Fields("PriceLvl").Value & "")) = "Y") Then
                            If blnUseNewSpecs Then
                                tmpPrice = (tmpPrice * (100 + Val(Dbsprsp.Fields("Markup").Value & ""))) / 100
                                tmpPrice = Rounding(tmpPrice, 0.01)
                            End If

                        End If

                        ' Under blnUseNewSpecs, a customer Cycle of 1 or 2 takes Future1 or
                        ' Future2 when positive. This replaces everything computed so far,
                        ' including markup and rebate.
                        If Val(Dbsprsp.Fields("Future1").Value & "") > 0 Or Val(Dbsprsp.Fields("Future2").Value & "") > 0 Then
                            If blnUseNewSpecs Then
                                If Val(dbsCustpln.Fields("Cycle").Value & "") = 1 And Val(Dbsprsp.Fields("Future1").Value & "") > 0 Then
                                    tmpPrice = Val(Dbsprsp.Fields("Future1").Value & "")
                                End If
                                If Val(dbsCustpln.Fields("Cycle").Value & "") = 2 And Val(Dbsprsp.Fields("Future2").Value & "") > 0 Then
                                    tmpPrice = Val(Dbsprsp.Fields("Future2").Value & "")
                                End If
                            End If
                        End If

                        ' Under blnUseNewSpecs both prices rise by 4 percent and round to cents,
                        ' so 10.00 becomes 10.40.
                        If blnUseNewSpecs Then
                            tmpPrice = (tmpPrice * 104) / 100
                            tmpPrice = Rounding(tmpPrice, 0.01)

                            CRefPrice = (CRefPrice * 104) / 100
                            CRefPrice = Rounding(CRefPrice, 0.01)
                        End If
                        ' The reference price is never shown below the selling price.
                        If CRefPrice < tmpPrice Then CRefPrice = tmpPrice
                        ' PbsInfo.PriceDecimal chooses 2 or 4 decimal places, and PriceExGst and
                        ' PriceIncGst receive the same value. A zero reference price keeps the
                        ' Price1 text set earlier.
                        If Dbspbs.Fields("PriceDecimal").Value = False Then
                            If CRefPrice > 0 Then arruser(6) = Format(CRefPrice, "#####0.00")
                            arruser(8) = Format(tmpPrice, "#####0.00")
                            arruser(9) = Format(tmpPrice, "#####0.00")
                        Else
                            If CRefPrice > 0 Then arruser(6) = Format(CRefPrice, "#####0.0000")
                            arruser(8) = Format(tmpPrice, "#####0.0000")
                            arruser(9) = Format(tmpPrice, "#####0.0000")
                        End If
                        ' Available is in-stock quantity less customer orders and job orders, e.g.
                        ' 10 - 3 - 2 = 5.
                        arruser(10) = Val(Dbsprsp.Fields("InStkQty").Value & "")
                        arruser(11) = Val(Dbsprsp.Fields("InStkQty").Value & "") - Val(Dbsprsp.Fields("CustOrdQty").Value & "") - Val(Dbsprsp.Fields("JCOrdQty").Value & "")
                        arruser(27) = Val(Dbsprsp.Fields("CustOrdQty").Value & "")
                        arruser(28) = Val(Dbsprsp.Fields("BkOrdQty").Value & "")
                        arruser(29) = Val(Dbsprsp.Fields("InStkQty").Value & "")

                        arruser(30) = fnPad(Dbsprsp.Fields("TaxCode").Value & "")
                        arruser(31) = fnPad(Dbsprsp.Fields("Category").Value & "")
                        arruser(32) = fnPad(Dbsprsp.Fields("SuppOrdDate").Value & "")
                        arruser(33) = fnPad(Dbsprsp.Fields("Deposit").Value & "")
                        arruser(34) = fnPad(Dbsprsp.Fields("UnitSale").Value & "")
                        arruser(35) = fnPad(Dbsprsp.Fields("UnitQty").Value & "")
                        arruser(36) = fnPad(Dbsprsp.Fields("Brand").Value & "")
                        arruser(37) = fnPad(Dbsprsp.Fields("WebURL").Value & "")

                        ' With consignment on and a specific warehouse (not blank and not ALL),
                        ' stock figures come from that warehouse's ProdCsgn row; when there is no
                        ' such row they show zeros.
                        If CsgnYN = True And WH > "" And UCase(WH) <> "ALL" Then
                            dbsprsp1.Seek("=", Dbsprsp.Fields("Part").Value & "", WH)
                            If Not dbsprsp1.NoMatch Then
                                arruser(10) = Format(Val(dbsprsp1.Fields("Instkqty").Value & ""), "#####0")
                                arruser(11) = Format(Val(dbsprsp1.Fields("Instkqty").Value & "") - Val(dbsprsp1.Fields("CustOrdQty").Value & "") - Val(dbsprsp1.Fields("JCOrdQty").Value & ""), "#####0")
                                arruser(27) = Format(Val(dbsprsp1.Fields("CustOrdQty").Value & ""), "#####0")
                                arruser(28) = Format(Val(dbsprsp1.Fields("BkOrdQty").Value & ""), "#####0")

                            Else
                                arruser(10) = 0
                                arruser(11) = 0
                                arruser(27) = 0
                                arruser(28) = 0
                            End If

                        End If

                        'get the consolidated instkqty when product is in consolidate mode

                        If CsgnYN = True Then

                            ' Consolidated stock sums InStkQty over the part's ProdCsgn rows in
                            ' areas not disabled in CsgnArea; with consignment off it is the
                            ' product's own figure.
                            Dim ConsolidatedInStkQty As Double = 0
                            Dim strsql2 As String
                            Dim dbsr1 As DAO.Recordset

                            strsql2 = "Select Part, InstkQty from ProdCsgn inner join CsgnArea on CsgnArea.Area = ProdCsgn.Area where ProdCsgn.Part ='" & Replace(Trim(Dbsprsp.Fields("Part").Value & ""), "'", "''") & "' and DisableArea = false"
                            dbsr1 = Dbs.OpenRecordset(strsql2)
                            If dbsr1.RecordCount > 0 Then
                                dbsr1.MoveFirst()
                                Do Until dbsr1.EOF
                                    ConsolidatedInStkQty = ConsolidatedInStkQty + Val(dbsr1.Fields("InStkQty").Value & "")
                                    dbsr1.MoveNext()
                                Loop
                            End If
                            CloseRs(dbsr1)
                            arruser(29) = ConsolidatedInStkQty
                        Else
                            arruser(29) = Val(Dbsprsp.Fields("InStkQty").Value & "")
                        End If
                        If Val(arruser(11)) < 1 Then arruser(12) = "N" Else arruser(12) = "Y"

                        arruser(12) = Val(Dbsprsp.Fields("InStkQty").Value & "")
                        Dim blnIsKit As Boolean = False
                        ' A product whose PrefSupp or PrefSupp2 is PACK is a kit. Its stock can be
                        ' raised to the number of kits buildable from the components listed in Kit
                        ' with a KitQty of at least .001.
                        If UCase(Dbsprsp.Fields("PrefSupp").Value & "") = "PACK" Or UCase(Dbsprsp.Fields("PrefSupp2").Value & "") = "PACK" Then
                            blnIsKit = True
                        End If

                        If blnIsKit Then
                            Dim intKitIStk As Double = 0
                            Dim intKiCnt As Double = 0
                            Dim intKitInStk As Double = -1
                            Dim intKitKiStk As Double = -1
                            Dim intQty As Double = 0
                            Dim DbsProd As DAO.Recordset
                            Dim DbsKit As DAO.Recordset
                            DbsProd = Dbs.OpenRecordset("Product")
                            DbsProd.Index = "Part"

                            DbsKit = Dbs.OpenRecordset("Select * from Kit where KitCode ='" & Replace(fnPad(Dbsprsp.Fields("Part").Value & ""), "'", "''") & "' and KitQty >=.001")

                            If DbsKit.RecordCount > 0 Then
                                DbsKit.MoveFirst()
                                Do Until DbsKit.EOF
                                    ' For each component, buildable kits are floor(stock / KitQty)
                                    ' and floor(available / KitQty), read from the warehouse row
                                    ' or the Product row. Negatives are clamped to 0, and a
                                    ' component found in neither place counts as 0.
                                    intQty = Val(DbsKit.Fields("KitQty").Value)
                                    intKiCnt = 0
                                    intKitIStk = 0
                                    If CsgnYN = True And WH > "" And UCase(WH) <> "ALL" Then
                                        dbsprsp1.Seek("=", DbsKit.Fields("KitPart").Value & "", WH)
                                        If Not dbsprsp1.NoMatch Then
                                            intKiCnt = Int(Val(dbsprsp1.Fields("Instkqty").Value & "") / intQty)
                                            intKitIStk = Int((Val(dbsprsp1.Fields("Instkqty").Value & "") - Val(dbsprsp1.Fields("CustOrdQty").Value & "") - Val(dbsprsp1.Fields("JCOrdQty").Value & "")) / intQty)

                                        End If
                                    Else
                                        DbsProd.Seek("=", DbsKit.Fields("KitPart").Value & "")
                                        If Not DbsProd.NoMatch Then
                                            intKiCnt = Int(Val(DbsProd.Fields("Instkqty").Value & "") / intQty)
                                            intKitIStk = Int((Val(DbsProd.Fields("Instkqty").Value & "") - Val(DbsProd.Fields("CustOrdQty").Value & "") - Val(DbsProd.Fields("JCOrdQty").Value & "")) / intQty)

                                        End If
                                    End If

                                    If intKiCnt < 0 Then intKiCnt = 0
                                    If intKitIStk < 0 Then intKitIStk = 0
                                    ' -1 marks that no component has been seen yet, and the
                                    ' minimum over components is kept. Stock 10 at 2 each gives 5
                                    ' and stock 7 at 1 each gives 7, so the result is 5 kits.
                                    If intKiCnt <= intKitKiStk Or intKitKiStk = -1 Then intKitKiStk = intKiCnt
                                    If intKitIStk <= intKitInStk Or intKitInStk = -1 Then intKitInStk = intKitIStk
                                    DbsKit.MoveNext()
                                Loop

                                ' Kit figures replace InStkQty, Available and Status only when
                                ' larger than the product's own values.
                                If intKitKiStk > Val(arruser(10)) Then
                                    arruser(10) = Format(intKitKiStk, "#####0")
                                End If
                                If intKitInStk > Val(arruser(11)) Then
                                    arruser(11) = Format(intKitInStk, "#####0")
                                End If
                                If intKitKiStk > Val(arruser(12)) Then
                                    arruser(12) = Format(intKitKiStk, "#####0")
                                End If
                            End If
                            CloseRs(DbsKit)
                            CloseRs(DbsProd)
                        End If

                        Dim ImgPath As String
                        ' Images are looked up in a pics folder under the application base
                        ' directory, first as part.jpg and then as part.png. A PictureFile value
                        ' sorting above "." that exists there overrides either result.
                        ImgPath = System.AppDomain.CurrentDomain.BaseDirectory & "pics\"
                        If System.IO.File.Exists(ImgPath & Trim(Dbsprsp.Fields("Part").Value) & ".jpg") Then
                            arruser(13) = "Y"
                            arruser(25) = Trim(Dbsprsp.Fields("Part").Value) & ".jpg"
                        Else
                            If System.IO.File.Exists(ImgPath & Trim(Dbsprsp.Fields("Part").Value) & ".png") Then
                                arruser(13) = "Y"
                                arruser(25) = Trim(Dbsprsp.Fields("Part").Value) & ".png"
                            Else
                                arruser(13) = "N"
                                arruser(25) = ""
                            End If
                        End If

                        ' Notes come from ProdSpec.Specs when blnUseBarcodeScanner is on, and are
                        ' blank if the part has no ProdSpec row.
                        If blnUseBarcodeScanner Then
                            Dbskitpt.Seek("=", Trim(Dbsprsp.Fields("Part").Value))
                            If Not Dbskitpt.NoMatch Then
                                arruser(14) = Dbskitpt.Fields("Specs").Value & ""
                            Else
                                arruser(14) = ""
                            End If
                        Else
                            arruser(14) = Dbsprsp.Fields("Notes").Value & ""
                        End If

                        arruser(15) = Str(Trim(IntTotalSearchRecords))
                        arruser(16) = Format(Val(Dbsprsp.Fields("AveCost").Value & ""), "#####0.00")
                        arruser(17) = Format(Val(Dbsprsp.Fields("Price1").Value & ""), "#####0.00")
                        arruser(18) = Format(Val(Dbsprsp.Fields("Price2").Value & ""), "#####0.00")
                        arruser(19) = Format(Val(Dbsprsp.Fields("Price3").Value & ""), "#####0.00")
                        arruser(20) = Format(Val(Dbsprsp.Fields("Price4").Value & ""), "#####0.00")
                        arruser(21) = Format(Val(Dbsprsp.Fields("Price5").Value & ""), "#####0.00")
                        arruser(22) = Format(Val(Dbsprsp.Fields("Price6").Value & ""), "#####0.00")
                        ' A discount of "0" is sent as blank.
                        If CustomerDisc = "0" Then CustomerDisc = ""
                        arruser(23) = CustomerDisc
                        arruser(24) = Trim(Dbsprsp.Fields("PackSize").Value & "")

                        If Trim(Dbsprsp.Fields("PictureFile").Value & "") > "." Then
                            If System.IO.File.Exists(ImgPath & Trim(Dbsprsp.Fields("PictureFile").Value) & "") Then
                                arruser(13) = "Y"
                                arruser(25) = Dbsprsp.Fields("PictureFile").Value & ""
                            End If
                        End If


                        arruser(26) = QtyPriceLevels

                        ' Each product's row goes into slot intSPOStk, leaving slot 0 for the
                        ' header.
                        gvar(intSPOStk) = String.Join("~_", arruser)

                    End If

                    Dbsprsp.MoveNext()

                Loop
            Else

            End If

            ' Trims gvar to the rows actually written before joining. The result is
            ' header~|row1~|row2 and so on, or just the header when nothing matched.
            ReDim Preserve gvar(intSPOStk)
            Dim tmpI As Integer = InStr(gvar(0), "~")
            tmpstr = String.Join("~|", gvar)
            CloseRs(Dbsprsp)
            CloseRs(DBSscd)
            CloseRs(Dbsinfo)
            CloseRs(Dbspbs)
            CloseRs(Dbsbus)
            CloseRs(dbsCustpln)
            CloseRs(dbsprsp1)
            CloseRs(Dbskitpt)
            CloseDB(Dbs)

            StopWatch.Stop()
            StopWatchCalc.Stop()


            strReturn = tmpstr
            Return strReturn

        Catch ex As System.Exception
            ' Exceptions are logged with the search fragment and returned as "!" plus the message;
            ' only the database handle is closed here.
            LogError(Me.GetType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message & " " & strSQL)
            CloseDB(Dbs)
            strReturn = "!" & ex.Message
            Return strReturn

        End Try

    End Function

End Class
