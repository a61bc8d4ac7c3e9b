' Works out a customer's selling price for a stock item. It uses the customer's price level and
' the special-pricing rows held for the customer, for the customers it prices as, and for its
' promotion code. loadCustPrce must run first: it reads the pricing date and GST settings and the
' customer row, loads the matching CustPrce rows, and builds sorted views that getPrice later
' searches. getPrice derives a base price from the level and narrows the loaded rows to those
' touching the item's part, group, subgroup or brand. It then asks getCustomerRefPriceArray for a
' price under each linked code in turn, letting later results override earlier ones.
Imports PeachDataServerSQL
Imports System.Data.SqlClient

Namespace Global.GalleVan
Public Class CustomerPricing
    ''' <summary>
    ''' Holds the customer row read by loadCustPrce; getPrice and its helper only ever read row 0.
    ''' </summary>
    Private dtCustomer As DataTable
    ''' <summary>
    ''' CustPrce rows for the customer, its PriceAs and PriceAs2 codes and its promo code, kept in
    ''' the query's sort order.
    ''' </summary>
    Private dtCustPrce As DataTable
    ''' <summary>
    ''' Default view of dtCustPrce. getPrice replaces its RowFilter for each item, and its unsorted
    ''' row order decides which matching row wins in getCustomerRefPriceArray.
    ''' </summary>
    Private dvCustPrce As DataView
    ''' <summary>
    ''' These four views sit over separate copies of the table, each sorted on one key so
    ''' DataView.Find can test for a part, group, subgroup or brand without touching dvCustPrce's
    ''' filter.
    ''' </summary>
    Private dvCustPart As DataView
    Private dvCustGroup As DataView
    Private dvCustSubGroup As DataView
    Private dvCustBrand As DataView
    ''' <summary>
    ''' Pricing date from the info tables; a CustPrce row applies only when this date falls within
    ''' its start and end dates.
    ''' </summary>
    Private PBSDateDT As Date
    ''' <summary>
    ''' When true and the customer is not GST exempt, cost-based prices get GST added after the
    ''' markup.
    ''' </summary>
    Private GSTIncPrice As Boolean
    Private GSTRate As Double
    Private CPrice As Double = 0
    Private CRefPrice As Double = 0
    Private strSQL As String = ""
    Private PrimaryGSTRate As Double = 0
    Private _CustCode As String = ""
    Private _dbLocation As String
    ''' <summary>
    ''' Opened and closed inside loadCustPrce only; getPrice works entirely from the in-memory
    ''' tables.
    ''' </summary>
    Private sqldb As New SQLDBConn
    '
    Public Property dbLocation() As String
        Get
            Return _dbLocation
        End Get
        Set(ByVal value As String)
            _dbLocation = value
        End Set
    End Property


    Public Property CustCode() As String
        Get
            Return _CustCode
        End Get
        Set(ByVal value As String)
            _CustCode = value
        End Set
    End Property
    ''' <summary>
    ''' Loads everything getPrice needs, so it must be run again after CustCode or dbLocation
    ''' changes. Returns "Success", or a message starting with "!" when the properties are unset,
    ''' the customer is missing, or any step throws (then the error is logged and the connection
    ''' closed).
    ''' </summary>
    Friend Function loadCustPrce() As String
        Try
            'For troubleshooting and testing if master customer is not set and other properties
            If dbLocation = "" Or CustCode = "" Then
                Return "!Set CustCode and DBLocation. first .."
            End If

            ' A failed open is turned into an exception so the Catch logs it and returns its
            ' message.
            If sqldb.open(dbLocation, "") <> True Then Throw New Exception(sqldb.ErrorMessage)
            'Get Pbs Info.
            strSQL = "Select PbsDate, info.PriceLvl,PrntRetail, BaseCost, QtyPrice, PriceLvl2,CsgnYN, " &
                    "CsgnWH,PriceBySupplier,GSTRate,GSTIncPrice from " &
                    "Info,PbsInfo,BusInfo"

            ' The three tables are joined without a condition and only row 0 is read, so each is
            ' expected to hold a single settings row.
            Dim dtInfo As DataTable = sqldb.getData(strSQL, "").Tables(0)
            PBSDateDT = CDate(dtInfo.Rows(0).Item("PBSDate"))
            GSTIncPrice = CBool(dtInfo.Rows(0).Item("GSTIncPrice"))
            ' Appending "" turns a null GSTRate into an empty string, so Val gives 0 instead of
            ' failing.
            GSTRate = Val(dtInfo.Rows(0).Item("GSTRate") & "")

            'Get Customer Details (Always One ?)
            strSQL = "Select CustCode, PriceLvl, PriceAs, PriceAs2, PromoAS, Rebate, GSTExempt," &
                " NoPromo, PriceLastInvoiced, OverRideF8, PrimarySupplierPriceF, EnforcePriceF," &
                " Cycle" &
                " from Customer where Custcode = '" & Replace(Me.CustCode, "'", "''") & "'"

            ' CustCode is embedded with apostrophes doubled. A missing customer is returned as a
            ' "!" message, and getPrice cannot be used afterwards.
            dtCustomer = sqldb.getData(strSQL, "").Tables(0)
            If dtCustomer.Rows.Count = 0 Then Return "! Customer not found" ' Cheked before.

            'Get pricing set for the customer
            'Pricing is grabbed from main customer , as , as2 into one grid
            'They are not added to overwrite each other
            'since pricing is associated with a promo the pricing can only
            'apply for a duration of the promo so dates are checked as well.

            strSQL = "SELECT CustCode,[Group],SubGroup,Disc,GrpPrice,Part,Price,QtyPrice,RefPrice,StartDate,EndDate,PromoCode,Note,Brand FROM CustPrce "
            ' The WHERE clause is one bracketed OR group: the customer's own code, plus optional
            ' terms for PriceAs, PriceAs2 and rows tagged with its PromoAs code.
            strSQL &= "WHERE (CustCode = '" & Trim(Replace(dtCustomer.Rows(0).Item("CustCode") & "", "'", "''") & "'")
            ' Comparing a trimmed string with "" using > is true only for non-blank text, so blank
            ' linked codes add no OR term.
            If Trim(dtCustomer.Rows(0).Item("PriceAs") & "") > "" Then
                strSQL &= " or CustCode = '" & Trim(Replace(dtCustomer.Rows(0).Item("PriceAs") & "", "'", "''") & "'")
            End If
            If Trim(dtCustomer.Rows(0).Item("PriceAs2") & "") > "" Then
                strSQL &= " or CustCode = '" & Trim(Replace(dtCustomer.Rows(0).Item("PriceAs2") & "", "'", "''") & "'")
            End If
            If Trim(dtCustomer.Rows(0).Item("PromoAs") & "") > "" Then
                strSQL &= " or PromoCode = '" & Trim(Replace(dtCustomer.Rows(0).Item("PromoAS") & "", "'", "''") & "'")
            End If
            strSQL &= ")"
            ' dvCustPrce keeps this row order, and it decides the result in
            ' getCustomerRefPriceArray, where a later matching row overwrites the price from an
            ' earlier one.
            strSQL &= " ORDER BY  Part, [Group] ASC, SubGroup,Brand, val(QtyPrice & '') ASC"
            dtCustPrce = sqldb.getData(strSQL, "").Tables(0)
            dvCustPrce = dtCustPrce.DefaultView

            ' Copy gives each lookup view its own table. Setting Sort here therefore leaves
            ' dvCustPrce unsorted, and its RowFilter cannot hide rows from these lookups.
            dvCustPart = dtCustPrce.Copy.DefaultView
            dvCustPart.Sort = "Part"

            dvCustGroup = dtCustPrce.Copy.DefaultView
            dvCustGroup.Sort = "Group"

            dvCustSubGroup = dtCustPrce.Copy.DefaultView
            dvCustSubGroup.Sort = "SubGroup"

            dvCustBrand = dtCustPrce.Copy.DefaultView
            dvCustBrand.Sort = "Brand"

            ' Closed here on success; the Catch closes it on failure.
            sqldb.close()
            Return "Success"

        Catch ex As Exception
            If sqldb.isOpen Then sqldb.close()
            PBS.LogError(Me.GetType.Name & "  " & System.Reflection.MethodInfo.GetCurrentMethod.Name, ex.Message)
            Return "!" & ex.Message
        End Try
    End Function
    ''' <summary>
    ''' Returns the price of the item in drPricing for the loaded customer as a string, or a "!"
    ''' message. drPricing must carry Price1 to Price6, CurrCost, Part, GrpCode, SubGroup and Brand.
    ''' loadCustPrce must have succeeded first, because dtCustomer and the views are used without
    ''' checks.
    ''' </summary>
    Friend Function getPrice(drPricing As DataRow) As String
        Try
            If dbLocation = "" Or CustCode = "" Then
                Return "!Set CustCode and DBLocation. first .."
            End If
            Dim NewPrice As Double = 0
            Dim RefPrice As Double = 0
            Dim PriceLevel, PriceType As String
            '
            NewPrice = Val(drPricing("Price1") & "")
            PriceLevel = Trim(dtCustomer.Rows(0).Item("PriceLvl") & "")
            'This PriceLvl is a string
            'First  Get Normal Selling Price 
            PriceType = Mid(PriceLevel, 1, 1) 'A-F or 1-9

            ' V and L levels are treated as cost-plus, the same as X.
            If PriceType = "V" Or PriceType = "L" Then
                PriceType = "X"
            End If

            ' The rate is normally the up to six characters after the letter. When the level
            ' starts with a non-zero digit, the whole level is the rate: "B10" gives 10, and "15"
            ' gives 15 with Price1 kept as the column.
            Dim MarkupRate As Single = CSng(Val(Mid(PriceLevel, 2, 6))) 'Markup rate
            If Val(Mid(PriceLevel, 1, 1)) > 0 Then MarkupRate = CSng(Val(Mid(PriceLevel, 1, 6)))
            If PriceType = "A" Then NewPrice = Val(drPricing("Price1") & "")
            If PriceType = "B" Then NewPrice = Val(drPricing("Price2") & "")
            If PriceType = "C" Then NewPrice = Val(drPricing("Price3") & "")
            If PriceType = "D" Then NewPrice = Val(drPricing("Price4") & "")
            If PriceType = "E" Then NewPrice = Val(drPricing("Price5") & "")
            If PriceType = "F" Then NewPrice = Val(drPricing("Price6") & "")
            'Calc Markup rate
            If PriceType <> "X" Then
                ' Selling levels discount the chosen column: "B10" with Price2 of 50 gives 50 * 90
                ' / 100 = 45.
                If MarkupRate <> 0 Then NewPrice = NewPrice * (100 - MarkupRate) / 100
            End If
            If PriceType = "X" Then
                If Val(drPricing("CurrCost") & "") > 0 Then
                    ' Cost-plus: "X25" with CurrCost 80 gives 80 * 125 / 100 = 100, then 110 if
                    ' GST of 10 is added below. With zero cost, NewPrice stays at Price1.
                    NewPrice = Val(drPricing("CurrCost") & "") * (100 + MarkupRate) / 100
                    ' Price is inc GST and Customer is not exempt
                    'Apply the cost X Mark up rate.
                    If GSTIncPrice = True Then
                        ' Customers flagged GSTExempt keep the marked-up cost without tax.
                        If Not (CBool(Trim(dtCustomer.Rows(0).Item("GSTExempt") & ""))) Then
                            'If Not Exempt 
                            Dim GSTRate1 As Double = GSTRate
                            NewPrice = NewPrice * (100 + GSTRate1) / 100 'Markup rate tax
                        End If
                    End If
                End If
                'BaseCost price 
            End If
            'END of BaseCost price 
            'END OF Getting Normal Base Price 
            ' Get the customer pricing...
            'Part 

            Dim PartIndex As Integer = -1
            Dim GroupIndex As Integer = -1
            Dim SubGroupIndex As Integer = -1
            Dim BrandIndex As Integer = -1

            ' Find returns a matching row index or -1, and the index is only used as a yes/no
            ' test. Group, subgroup and brand are searched only when the item has a non-blank
            ' value.
            PartIndex = dvCustPart.Find(drPricing("Part") & "")
            If Trim(drPricing("GrpCode") & "") > "" Then GroupIndex = dvCustGroup.Find(drPricing("GrpCode") & "")
            If Trim(drPricing("SubGroup") & "") > "" Then SubGroupIndex = dvCustSubGroup.Find(drPricing("SubGroup") & "")
            If Trim(drPricing("Brand") & "") > "" Then BrandIndex = dvCustBrand.Find(drPricing("Brand") & "")

            ' When no loaded row names any of the item's keys, the level-based price is returned
            ' unchanged.
            If PartIndex >= 0 Or GroupIndex >= 0 Or SubGroupIndex >= 0 Or BrandIndex >= 0 Then
                ' The filter ORs one condition for each key that was found, e.g. "part = 'P1' or
                ' brand = 'ACME'".
                Dim rowFiterStatement As String = ""
                If PartIndex >= 0 Then
                    If rowFiterStatement > "" Then rowFiterStatement &= " or "
                    rowFiterStatement &= "part = '" & Replace(drPricing("Part") & "", "'", "''") & "'"
                End If
                If GroupIndex >= 0 Then
                    If rowFiterStatement > "" Then rowFiterStatement &= " or "
                    rowFiterStatement &= "group = '" & Replace(drPricing("GrpCode") & "", "'", "''") & "'"
                End If
                If SubGroupIndex >= 0 Then
                    If rowFiterStatement > "" Then rowFiterStatement &= " or "
                    rowFiterStatement &= "subgroup = '" & Replace(drPricing("SubGroup") & "", "'", "''") & "'"
                End If
                If BrandIndex >= 0 Then
                    If rowFiterStatement > "" Then rowFiterStatement &= " or "
                    rowFiterStatement &= "brand = '" & Replace(drPricing("brand") & "", "'", "''") & "'"
                End If
                If Not rowFiterStatement = "" Then
                    ' Because RowFilter is replaced on every call, dvCustPrce.Count below counts
                    ' only this item's candidate rows.
                    dvCustPrce.RowFilter = rowFiterStatement


                    ' Linked codes are priced from lowest to highest precedence: PriceAs2,
                    ' PriceAs, the customer itself, then the promo code. Each result replaces
                    ' NewPrice, so a promo price beats the customer's own, which beats PriceAs.
                    If Trim(dtCustomer.Rows(0).Item("PriceAs2") & "") > "" Then
                        RefPrice = getCustomerRefPriceArray(Trim(dtCustomer.Rows(0).Item("PriceAs2") & ""), Trim(dtCustomer.Rows(0).Item("PriceLvl") & ""),
                                                            CBool(dtCustomer.Rows(0).Item("GSTExempt")), PBSDateDT, GSTRate, GSTIncPrice, drPricing, dvCustPrce, dvCustPrce.Count)
                        If RefPrice > 0 Then NewPrice = RefPrice
                    End If
                    '
                    If Trim(dtCustomer.Rows(0).Item("PriceAs") & "") > "" And
                            Trim(dtCustomer.Rows(0).Item("PriceAs") & "") <> Trim(dtCustomer.Rows(0).Item("CustCode") & "") Then
                        ' PriceAs is skipped when it equals the customer's own code, which is
                        ' priced next anyway. Here any non-zero result is taken, while the other
                        ' codes need a positive one.
                        RefPrice = getCustomerRefPriceArray(Trim(dtCustomer.Rows(0).Item("PriceAs") & ""), Trim(dtCustomer.Rows(0).Item("PriceLvl") & ""),
                                                            CBool(dtCustomer.Rows(0).Item("GSTExempt")), PBSDateDT, GSTRate, GSTIncPrice, drPricing, dvCustPrce, dvCustPrce.Count)
                        If RefPrice <> 0 Then NewPrice = RefPrice
                    End If
                    If Trim(dtCustomer.Rows(0).Item("CustCode") & "") > "" Then
                        RefPrice = getCustomerRefPriceArray(Trim(dtCustomer.Rows(0).Item("CustCode") & ""), Trim(dtCustomer.Rows(0).Item("PriceLvl") & ""),
                                                            CBool(dtCustomer.Rows(0).Item("GSTExempt")), PBSDateDT, GSTRate, GSTIncPrice, drPricing, dvCustPrce, dvCustPrce.Count)
                        If RefPrice > 0 Then NewPrice = RefPrice
                    End If
                    '
                    If Trim(dtCustomer.Rows(0).Item("PromoAs") & "") > "" Then
                        ' The helper matches the promo code against both the CustCode and
                        ' PromoCode columns of each row.
                        RefPrice = getCustomerRefPriceArray(Trim(dtCustomer.Rows(0).Item("PromoAs") & ""), Trim(dtCustomer.Rows(0).Item("PriceLvl") & ""),
                                                            CBool(dtCustomer.Rows(0).Item("GSTExempt")), PBSDateDT, GSTRate, GSTIncPrice, drPricing, dvCustPrce, dvCustPrce.Count)
                        If RefPrice > 0 Then NewPrice = RefPrice
                    End If
                End If
            End If

            ' Str writes a period as the decimal separator and a leading space for non-negative
            ' values, which Trim removes.
            Return Trim(Str(NewPrice))
        Catch ex As Exception
            PBS.LogError(Me.GetType.Name & " : " & Reflection.MethodInfo.GetCurrentMethod.Name, ex.Message)
            ' The message is cut to 100 characters after the "!" marker.
            Return "!" & Mid(ex.Message, 1, 100)
        End Try
    End Function
    ''' <summary>
    ''' Scans the first cRows rows of custprceset for rows that belong to CustomerCode, are current
    ''' on PBSDate and apply to drPricing. It returns the price from the last such row, or 0 when
    ''' none applies.
    ''' </summary>
    Private Function getCustomerRefPriceArray(CustomerCode As String, PriceLvl As String, GSTExempt As Boolean, PBSDate As Date, GSTRate As Double, GSTIncPrice As Boolean, drPricing As DataRow,
                                         custprceset As DataView, cRows As Integer) As Double
        Try
            ' These ordinals follow the SELECT list in loadCustPrce; Note sits at 12 and is not
            ' read, so reordering that query changes what each lookup reads.
            Dim fldCusCode As Integer = 0
            Dim fldGroup As Integer = 1
            Dim fldSubGroup As Integer = 2
            Dim fldDisc As Integer = 3
            Dim fldGrpPrice As Integer = 4
            Dim fldPart As Integer = 5
            Dim fldPartPrice As Integer = 6
            Dim fldQtyPrice As Integer = 7
            Dim fldRefPrice As Integer = 8
            Dim fldStartDate As Integer = 9
            Dim fldEndDate As Integer = 10
            Dim fldPromoCode As Integer = 11
            Dim fldBrand As Integer = 13
            '
            Dim PriceSubGroup, PriceBrand, PriceGrp, BreakQty, PriceType As String, NewPrice, DiscRate As Double
            DiscRate = 0
            NewPrice = 0
            Dim PriceFound As Boolean = False
            '
            Dim ReturnPriceBrk As String = ""
            Dim ReturnPriceType As String = ""
            Dim strPart As String
            Dim PriceVal As Double
            '
            'load prce list for customer
            'Used to get price for discount and flat price
            PriceType = Mid(PriceLvl, 1, 1) 'A-F or 1-9
            PriceGrp = Trim(drPricing("GrpCode") & "")
            PriceSubGroup = Trim(drPricing("SubGroup") & "")
            PriceBrand = Trim(drPricing("Brand") & "")
            PriceVal = 0

            strPart = Trim(drPricing("Part") & "")
            ' Price1 is the base for discount rules whose letter is neither A to F nor cost-based.
            Dim ABMC As Double = Val(drPricing("Price1") & "")
            Dim CurrCost = Val(drPricing("CurrCost") & "")
            '

            For cRow As Integer = 0 To cRows - 1

                ' Per-row state is reset each pass, so a row that matches nothing leaves NewPrice
                ' from the last matching row intact.
                PriceFound = False
                Dim QtyBreakPass As Boolean = False
                PriceVal = 0
                BreakQty = ""
                ' QtyBreakPass true means the row is skipped as out of date. An end date one day
                ' before PBSDate gives DateDiff -1, and a start date one day after gives +1. Rows
                ' that end or start on PBSDate still apply, and non-date values leave that bound
                ' open.
                If IsDate(custprceset(cRow)(fldEndDate) & "") Then
                    Dim EndDate As Date = CDate(custprceset(cRow)(fldEndDate))
                    If DateDiff("d", PBSDate, EndDate) < 0 Then QtyBreakPass = True
                End If
                If IsDate(custprceset(cRow)(fldStartDate) & "") Then
                    Dim StartDate As Date = CDate(custprceset(cRow)(fldStartDate))
                    If DateDiff("d", PBSDate, StartDate) > 0 Then QtyBreakPass = True
                End If
                ' A row belongs to the code when either its CustCode or its PromoCode equals it.
                If QtyBreakPass = False And (Trim(custprceset(cRow)(fldCusCode) & "") = CustomerCode _
                    Or Trim(custprceset(cRow)(fldPromoCode) & "") = CustomerCode) Then
                    ' Brand rule: the brand must equal the item's, and the row must carry a
                    ' discount or a group price. Group and subgroup may be blank, "*" or equal to
                    ' the item's.
                    If Trim(custprceset(cRow)(fldBrand) & "") > "" And (Trim(custprceset(cRow)(fldDisc) & "") > "" Or     'customer + brand
                        Val(custprceset(cRow)(fldGrpPrice) & "") > 0) And Trim(custprceset(cRow)(fldBrand) & "") = Trim(PriceBrand) Then
                        If (Trim(custprceset(cRow)(fldGroup) & "") = "" Or Trim(custprceset(cRow)(fldGroup) & "") = "*" _
                            Or Trim(custprceset(cRow)(fldGroup) & "") = Trim(PriceGrp)) _
                            And (Trim(custprceset(cRow)(fldSubGroup) & "") = "" Or Trim(custprceset(cRow)(fldSubGroup) & "") = "*" _
                            Or Trim(custprceset(cRow)(fldSubGroup) & "") = Trim(PriceSubGroup)) Then
                            If Trim(custprceset(cRow)(fldDisc) & "") > "" Then 'Qty Price
                                PriceFound = True
                                PriceVal = ABMC
                                ' Disc is a level-style string: "C5" means Price3 less 5 percent,
                                ' "X20" means cost plus 20 percent, and "12" means Price1 less 12
                                ' percent.
                                PriceType = Mid(CStr(custprceset(cRow)(fldDisc) & ""), 1, 1) ' OR Set as Dollar
                                DiscRate = Val(Mid(CStr(custprceset(cRow)(fldDisc) & ""), 2, 6))
                                If (Val(Mid(CStr(custprceset(cRow)(fldDisc) & ""), 1, 1)) > 0) Then _
                                    DiscRate = Val(Mid(CStr(custprceset(cRow)(fldDisc) & ""), 1, 6))
                                ReturnPriceBrk = Trim(custprceset(cRow)(fldRefPrice) & "")
                            End If
                            ' A group price on the same row overrides its discount, since this
                            ' check runs second.
                            If Val(custprceset(cRow)(fldGrpPrice) & "") > 0 Then 'Flat Price -
                                PriceFound = True
                                PriceVal = Val(custprceset(cRow)(fldGrpPrice) & "")
                                PriceType = ""
                                DiscRate = 0
                                ReturnPriceBrk = Trim(custprceset(cRow)(fldRefPrice) & "")
                            End If
                        End If
                    End If

                    'if only customer 
                    If Trim(custprceset(cRow)(fldGroup) & "") > "" And Trim(custprceset(cRow)(fldDisc) & "") > "" _
                        And (Trim(custprceset(cRow)(fldGroup) & "") = Trim(PriceGrp) _
                        Or Trim(custprceset(cRow)(fldGroup) & "") = "*") Then 'customer + pricecode 
                        ' Group rule: the group must equal the item's group or be "*". The
                        ' subgroup must be blank or equal; unlike in the brand rule, "*" is not
                        ' accepted for the subgroup.
                        If Trim(custprceset(cRow)(fldSubGroup) & "") = "" Or Trim(custprceset(cRow)(fldSubGroup) & "") = Trim(PriceSubGroup) Then
                            PriceFound = True
                            PriceVal = ABMC
                            PriceType = Mid(CStr(custprceset(cRow)(fldDisc) & ""), 1, 1)
                            DiscRate = Val(Mid(CStr(custprceset(cRow)(fldDisc) & ""), 2, 6)) ' Percentage rate
                            If (Val(Mid(CStr(custprceset(cRow)(fldDisc) & ""), 1, 1)) > 0) Then _
                                    DiscRate = Val(Mid(CStr(custprceset(cRow)(fldDisc) & ""), 1, 6))  ' Dollar rate
                            ReturnPriceBrk = Trim(custprceset(cRow)(fldRefPrice) & "")

                        End If
                    End If

                    ' Flat group price; when the same row also holds a discount, this later
                    ' assignment wins.
                    If Trim(custprceset(cRow)(fldGroup) & "") > "" And Val(custprceset(cRow)(fldGrpPrice) & "") > 0 _
                        And (Trim(custprceset(cRow)(fldGroup) & "") = Trim(PriceGrp) Or Trim(custprceset(cRow)(fldGroup) & "") = "*") Then 'Flat Price -
                        If Trim(custprceset(cRow)(fldSubGroup) & "") = "" Or Trim(custprceset(cRow)(fldSubGroup) & "") = PriceSubGroup Then
                            PriceFound = True
                            PriceVal = Val(custprceset(cRow)(fldGrpPrice) & "")
                            PriceType = ""
                            DiscRate = 0
                            ReturnPriceBrk = Trim(custprceset(cRow)(fldRefPrice) & "")
                        End If
                    End If
                    'End of if only customer
                    If Trim(custprceset(cRow)(fldPart) & "") > "" And Trim(custprceset(cRow)(fldPart) & "") = Trim(drPricing("Part") & "") Then
                        ' The part rule runs last, so a part match overrides any brand or group
                        ' result from the same row, and a unit Price overrides a Disc on that row.
                        If Trim(custprceset(cRow)(fldDisc) & "") > "" Then 'Qty Price - Customer , Part break
                            PriceFound = True
                            PriceVal = ABMC
                            PriceType = Mid(CStr(custprceset(cRow)(fldDisc) & ""), 1, 1)
                            DiscRate = Val(Mid(CStr(custprceset(cRow)(fldDisc) & ""), 2, 6))
                            If (Val(Mid(CStr(custprceset(cRow)(fldDisc) & ""), 1, 1)) > 0) Then _
                                    DiscRate = Val(Mid(CStr(custprceset(cRow)(fldDisc) & ""), 1, 6))
                        End If
                        If Val(custprceset(cRow)(fldPartPrice) & "") > 0 Then 'Unit Price - Customer , Part
                            PriceFound = True
                            PriceVal = Val(custprceset(cRow)(fldPartPrice) & "")
                            PriceType = ""
                            DiscRate = 0
                        End If
                        ReturnPriceBrk = Trim(custprceset(cRow)(fldRefPrice) & "")
                    End If


                    ' Turns the chosen rule into a price. Letters A to F swap PriceVal for that
                    ' price column, then DiscRate is taken off as a percentage. A flat price has
                    ' PriceType "" and DiscRate 0, so it passes through unchanged.
                    If PriceFound = True Then 'Discount Price
                        If PriceType = "A" Then PriceVal = Val(drPricing("Price1") & "")
                        If PriceType = "B" Then PriceVal = Val(drPricing("Price2") & "")
                        If PriceType = "C" Then PriceVal = Val(drPricing("Price3") & "")
                        If PriceType = "D" Then PriceVal = Val(drPricing("Price4") & "")
                        If PriceType = "E" Then PriceVal = Val(drPricing("Price5") & "")
                        If PriceType = "F" Then PriceVal = Val(drPricing("Price6") & "")

                        'Percentage rate

                        NewPrice = PriceVal * (100 - DiscRate) / 100
                        ' Dollar rate or BaseCost
                        If PriceType = "X" Or PriceType = "V" Or PriceType = "L" Then
                            ' Cost-based discounts mark up CurrCost instead: a cost of 40 with
                            ' "X25" gives 50.
                            NewPrice = Val(drPricing("CurrCost") & "") * (100 + DiscRate) / 100
                        End If
                        'GST 
                        If GSTIncPrice = True Then
                            If Not GSTExempt Then
                                'Check price BaseCost price?? No Markup
                                If PriceType = "X" Or PriceType = "V" Or PriceType = "L" Then
                                    Dim GSTRate1 As Double = GSTRate
                                    ' GST is added only to cost-based prices, and only when prices
                                    ' include GST and the customer is not exempt; 50 at 10 percent
                                    ' becomes 55.
                                    NewPrice *= (100 + GSTRate1) / 100
                                End If
                            End If
                        End If
                        'GST End

                    End If
                End If

            Next


            ' The value comes from the last row that found a price, not from the lowest price.
            Return NewPrice
        Catch ex As Exception
            PBS.LogError(Me.GetType.Name & " : " & Reflection.MethodInfo.GetCurrentMethod.Name, ex.Message)
            ' Errors are logged and returned as 0, which callers treat as no special price.
            Return 0
        End Try
    End Function

End Class
End Namespace
