' Works out one customer's selling price for a stock item, using an Access database read through
' DAO. The constructor may first tune engine options from ini files in the application folder.
' Callers set dbLocation and CustCode and call loadCustPrce once; it caches the info settings, the
' customer row and that customer's pricing rows, plus sorted copies used only as existence
' indexes. getPrice is then called per item row: it builds a price from the customer's price level
' and, when a cached row matches the item's part, group, subgroup or brand, filters the shared
' view and lets getCustomerRefPriceArray override the price for each linked code in turn. Failures
' come back as strings starting with "!" instead of exceptions.
Imports System.Web.Services
Imports Microsoft.Office.Interop.Access.Dao
Imports System.Data
Imports System.IO
Imports System.Data.SqlClient
''' <summary>
''' Holds per-customer state between calls, so each instance serves one CustCode and dbLocation
''' pair; getPrice relies on a successful loadCustPrce, otherwise dtCustomer is Nothing and the call
''' returns an "!" message from the caught exception.
''' </summary>
Public Class CustomerPricing
    'the main subroutine to fetch all Customer Pricing 
    Private DBEngine As New Microsoft.Office.Interop.Access.Dao.DBEngine
    ''' <summary>
    ''' Holds the single customer row that getPrice and the reference-price lookups read.
    ''' </summary>
    Dim dtCustomer As DataTable
    Dim dtCustPrce As DataTable
    ''' <summary>
    ''' The table's own DefaultView; getPrice overwrites its RowFilter on every priced item, and the
    ''' filter stays in place until the next one.
    ''' </summary>
    Dim dvCustPrce As DataView
    ''' <summary>
    ''' Each lookup view sits on a separate Copy of the pricing table, so setting its Sort does not
    ''' reorder or filter the others; Find needs that Sort on the searched column.
    ''' </summary>
    Dim dvCustPart As DataView
    Dim dvCustGroup As DataView
    Dim dvCustSubGroup As DataView
    Dim dvCustBrand As DataView
    ''' <summary>
    ''' Reference date that decides whether a pricing row's start and end dates are currently valid.
    ''' </summary>
    Dim PBSDateDT As Date
    Dim GSTIncPrice As Boolean
    Dim GSTRate As Double
    Dim CPrice As Double = 0
    Dim CRefPrice As Double = 0
    ''' <summary>
    ''' Reused by loadCustPrce for each query; GetPBSDataSet gets it ByVal, so its rewriting of the
    ''' SQL does not change this field.
    ''' </summary>
    Dim strSQL As String = ""
    Dim PrimaryGSTRate As Double = 0
    Public Sub New()
        ' Engine options are applied only when DBVersion12.ini exists and DBNoSettings.ini does
        ' not, both looked for in the application base directory.
        If File.Exists(AppDomain.CurrentDomain.BaseDirectory() & "DBVersion12.ini") And Not File.Exists(AppDomain.CurrentDomain.BaseDirectory() & "DBNoSettings.ini") Then
            SetACERegistryOverrideOptions()
        End If
    End Sub
    ''' <summary>
    ''' Left unset, dbLocation is Nothing, and in VB Nothing = "" is True, so the guards in
    ''' loadCustPrce and getPrice still reject it.
    ''' </summary>
    Public Property dbLocation As String
    Public Property CustCode As String = ""
    ''' <summary>
    ''' Returns "Success" or an "!" message; call it again after changing CustCode or dbLocation,
    ''' since getPrice uses only what was cached here.
    ''' </summary>
    Friend Function loadCustPrce() As String
        Dim dtInfo As DataTable
        Try
            If dbLocation = "" Or CustCode = "" Then Return "!Set CustCode and DBLocation. first .."

            'Just to get the PBSDate...
            strSQL = "Select PbsDate, info.PriceLvl,PrntRetail, BaseCost, QtyPrice, PriceLvl2,CsgnYN, CsgnWH,PriceBySupplier,GSTRate,GSTIncPrice from Info,PbsInfo,BusInfo"
            ' Only the first row is read. When GetPBSDataSet fails, its error is carried in
            ' DataSetName, which is not checked here; the missing table or row then throws and the
            ' catch below returns the message.
            dtInfo = GetPBSDataSet(strSQL, "Info", dbLocation, "pbs.mdb").Tables(0)
            ' DataColumn lookup ignores case, so "PBSDate" finds the PbsDate column selected
            ' above.
            PBSDateDT = dtInfo.Rows(0)("PBSDate")
            GSTIncPrice = dtInfo.Rows(0)("GSTIncPrice")

            ' Val of the value joined to "" turns a null into 0; a rate of 10 later gives the
            ' factor (100 + 10) / 100 = 1.10.
            GSTRate = Val(dtInfo.Rows(0)("GSTRate") & "")


            strSQL = "Select CustCode, PriceLvl, PriceAs, PriceAs2, PromoAS, Rebate, GSTExempt, NoPromo, PriceLastInvoiced, OverRideF8, PrimarySupplierPriceF, EnforcePriceF, Cycle from Customer where Custcode = '" & Replace(CustCode, "'", "''") & "'"
            dtCustomer = GetPBSDataSet(strSQL, "Info", dbLocation, "pbs.mdb").Tables(0) 'fetches the Customer Details ..

            ' Returning here leaves any pricing views from an earlier successful load in place.
            If dtCustomer.Rows.Count = 0 Then Return "! Customer not found"

            ' The select order sets positions 0 CustCode, 1 Group, 2 SubGroup, 3 Disc, 4 GrpPrice,
            ' 5 Part, 6 Price, 7 QtyPrice, 8 RefPrice, 9 StartDate, 10 EndDate, 11 PromoCode, 12
            ' Note, 13 Brand; getCustomerRefPriceArray reads rows by these positions, so
            ' reordering this list changes its results.
            strSQL = "SELECT CustCode,[Group],SubGroup,Disc,GrpPrice,Part,Price,QtyPrice,RefPrice,StartDate,EndDate,PromoCode,Note,Brand FROM CustPrce "
            strSQL = strSQL & "WHERE (CustCode = '" & Replace(Trim(dtCustomer.Rows(0)("CustCode") & ""), "'", "''") & "'"
            ' Rows of the PriceAs and PriceAs2 customers are loaded too, and rows whose PromoCode
            ' equals PromoAs, so the later lookups can price the item as those codes.
            If Trim(dtCustomer.Rows(0)("PriceAs") & "") > "" Then strSQL = strSQL & " or CustCode = '" & Replace(Trim(dtCustomer.Rows(0)("PriceAs") & ""), "'", "''") & "'"
            If Trim(dtCustomer.Rows(0)("PriceAs2") & "") > "" Then strSQL = strSQL & " or CustCode = '" & Replace(Trim(dtCustomer.Rows(0)("PriceAs2") & ""), "'", "''") & "'"
            If Trim(dtCustomer.Rows(0)("PromoAs") & "") > "" Then strSQL = strSQL & " or PromoCode = '" & Replace(Trim(dtCustomer.Rows(0)("PromoAS") & ""), "'", "''") & "'"
            strSQL = strSQL & ")"
            ' Order matters because the reference-price loop lets the last matching row win; rows
            ' without a Part come ahead of part rows, and for one part the largest numeric
            ' QtyPrice comes last.
            strSQL = strSQL & " ORDER BY  Part, [Group] ASC, SubGroup,Brand, val(QtyPrice & '') ASC"
            dtCustPrce = GetPBSDataSet(strSQL, "Info", dbLocation, "pbs.mdb").Tables(0)
            dvCustPrce = dtCustPrce.DefaultView
            ' Copy gives each index its own table, so the sorts below never touch dvCustPrce.
            dvCustPart = dtCustPrce.Copy.DefaultView
            dvCustPart.Sort = "Part"
            dvCustGroup = dtCustPrce.Copy.DefaultView
            dvCustGroup.Sort = "Group"
            dvCustSubGroup = dtCustPrce.Copy.DefaultView
            dvCustSubGroup.Sort = "SubGroup"
            dvCustBrand = dtCustPrce.Copy.DefaultView
            dvCustBrand.Sort = "Brand"
            Return "Success"


        Catch ex As Exception
            ' The "!" prefix is how callers tell a failure from "Success".
            Return "!" & ex.Message
        End Try

    End Function
    ''' <summary>
    ''' drPricing must supply Price1 to Price6, CurrCost, Part, GrpCode, SubGroup and Brand; the
    ''' result is the price as text, or "!" and up to 100 characters of the error.
    ''' </summary>
    Friend Function getPrice(ByVal drPricing As DataRow) As String
        Try
            If dbLocation = "" Or CustCode = "" Then Return "!Set CustCode and DBLocation. first .."
            Dim tValue As Double = 0
            Dim tCost As Double = 0
            Dim CustRefPrice As Double = 0
            Dim CostInc As Double = 0
            Dim tCustPriceLvl As String
            Dim Pcnet As Single
            Dim tCustPriceCode As String
            ' Price1 is the fallback when the level letter is none of A to F and no cost-based
            ' price applies.
            tValue = Val(drPricing("Price1") & "")
            tCustPriceCode = Trim(dtCustomer.Rows(0)("PriceLvl") & "")
            ' Calculate the Customer Price first ..
            '-------------------------------------
            tCustPriceLvl = Mid(tCustPriceCode, 1, 1)
            ' V and L are priced like X, from cost plus a markup.
            If tCustPriceLvl = "V" Or tCustPriceLvl = "L" Then tCustPriceLvl = "X"
            Pcnet = Val(Mid(tCustPriceCode, 2, 6))
            ' When the code starts with a digit, the whole code is the percentage; "15" leaves
            ' Price1 and takes 15 percent off it.
            If Val(Mid(tCustPriceCode, 1, 1)) > 0 Then Pcnet = Val(Mid(tCustPriceCode, 1, 6))
            If tCustPriceLvl = "A" Then tValue = Val(drPricing("Price1") & "")
            If tCustPriceLvl = "B" Then tValue = Val(drPricing("Price2") & "")
            If tCustPriceLvl = "C" Then tValue = Val(drPricing("Price3") & "")
            If tCustPriceLvl = "D" Then tValue = Val(drPricing("Price4") & "")
            If tCustPriceLvl = "E" Then tValue = Val(drPricing("Price5") & "")
            If tCustPriceLvl = "F" Then tValue = Val(drPricing("Price6") & "")

            ' if the customer price is a minus value, then we have to deduct from the reatil price ..
            If tCustPriceLvl <> "X" Then
                If Pcnet <> 0 Then
                    tValue = tValue * (100 - Pcnet) / 100
                End If
            End If
            ' Example: CurrCost 50 with "X20" gives 60, and with GST-inclusive pricing at 10
            ' percent and a non-exempt customer, 66. A cost of zero or less leaves Price1
            ' untouched.
            If tCustPriceLvl = "X" Then
                If Val(drPricing("CurrCost") & "") > 0 Then
                    tValue = Val(drPricing("CurrCost") & "") * (100 + Pcnet) / 100
                    If GSTIncPrice = True Then If Not CBool(Trim(dtCustomer.Rows(0)("GSTExempt") & "")) Then tValue = tValue * (100 + GSTRate) / 100
                End If
            End If

            ' search for the pricing of the CUSTOMER and the quantity

            Dim vX As Integer = -1
            Dim vY As Integer = -1
            Dim vZ As Integer = -1
            Dim vA As Integer = -1
            vZ = dvCustPart.Find(drPricing("Part") & "")
            ' Group, subgroup and brand are searched only when the item has a non-blank value; the
            ' part is always searched.
            If Trim(drPricing("GrpCode") & "") > "" Then vY = dvCustGroup.Find(drPricing("GrpCode") & "")
            If Trim(drPricing("SubGroup") & "") > "" Then vX = dvCustSubGroup.Find(drPricing("SubGroup") & "")
            If Trim(drPricing("Brand") & "") > "" Then vA = dvCustBrand.Find(drPricing("Brand") & "")
            ' With no match at all, the level price worked out above is returned unchanged.
            If vZ >= 0 Or vY >= 0 Or vX >= 0 Or vA >= 0 Then
                ' Builds a DataView filter that ORs one equality per matched attribute, doubling
                ' single quotes so values containing them stay valid.
                Dim SQLString As String = ""
                If vZ >= 0 Then
                    If SQLString > "" Then SQLString = SQLString & " or "
                    SQLString = SQLString & "part = '" & Replace(drPricing("Part") & "", "'", "''") & "'"
                End If
                If vY >= 0 Then
                    If SQLString > "" Then SQLString = SQLString & " or "
                    SQLString = SQLString & "group = '" & Replace(drPricing("GrpCode") & "", "'", "''") & "'"
                End If
                If vX >= 0 Then
                    If SQLString > "" Then SQLString = SQLString & " or "
                    SQLString = SQLString & "subgroup = '" & Replace(drPricing("SubGroup") & "", "'", "''") & "'"
                End If
                If vA >= 0 Then
                    If SQLString > "" Then SQLString = SQLString & " or "
                    SQLString = SQLString & "brand = '" & Replace(drPricing("brand") & "", "'", "''") & "'"
                End If
                If SQLString > "" Then
                    ' Filters the shared view, so the lookups below scan only rows tied to this
                    ' item; dvCustPrce.Count is taken after the filter.
                    dvCustPrce.RowFilter = SQLString ' for product specific Customer Pricing
                    ' The codes are tried in order PriceAs2, PriceAs, own CustCode, PromoAs, and
                    ' each positive result replaces the one before, so a promotion price beats the
                    ' customer's own, which beats PriceAs, which beats PriceAs2.
                    If Trim(dtCustomer.Rows(0)("PriceAs2") & "") > "" Then
                        CustRefPrice = getCustomerRefPriceArray(Trim(dtCustomer.Rows(0)("PriceAs2") & ""), Trim(dtCustomer.Rows(0)("PriceLvl") & ""), dtCustomer.Rows(0)("GSTExempt"), PBSDateDT, GSTRate, GSTIncPrice, drPricing, dvCustPrce, dvCustPrce.Count)
                        If CustRefPrice > 0 Then tValue = CustRefPrice
                    End If
                    ' PriceAs is skipped when it equals the customer's own code, which is priced
                    ' in the next step anyway.
                    If Trim(dtCustomer.Rows(0)("PriceAs") & "") > "" And Trim(dtCustomer.Rows(0)("PriceAs") & "") <> Trim(dtCustomer.Rows(0)("CustCode") & "") Then
                        CustRefPrice = getCustomerRefPriceArray(Trim(dtCustomer.Rows(0)("PriceAs") & ""), Trim(dtCustomer.Rows(0)("PriceLvl") & ""), dtCustomer.Rows(0)("GSTExempt"), PBSDateDT, GSTRate, GSTIncPrice, drPricing, dvCustPrce, dvCustPrce.Count)
                        If CustRefPrice <> 0 Then tValue = CustRefPrice
                    End If
                    If Trim(dtCustomer.Rows(0)("CustCode") & "") > "" Then
                        CustRefPrice = getCustomerRefPriceArray(Trim(dtCustomer.Rows(0)("CustCode") & ""), Trim(dtCustomer.Rows(0)("PriceLvl") & ""), dtCustomer.Rows(0)("GSTExempt"), PBSDateDT, GSTRate, GSTIncPrice, drPricing, dvCustPrce, dvCustPrce.Count)
                        If CustRefPrice > 0 Then tValue = CustRefPrice
                    End If
                    If Trim(dtCustomer.Rows(0)("PromoAs") & "") > "" Then
                        CustRefPrice = getCustomerRefPriceArray(Trim(dtCustomer.Rows(0)("PromoAs") & ""), Trim(dtCustomer.Rows(0)("PriceLvl") & ""), dtCustomer.Rows(0)("GSTExempt"), PBSDateDT, GSTRate, GSTIncPrice, drPricing, dvCustPrce, dvCustPrce.Count)
                        If CustRefPrice > 0 Then tValue = CustRefPrice
                    End If
                End If
            End If
            ' Str puts a leading space before non-negative numbers and always uses "." as the
            ' decimal point; Trim removes the space.
            Return Trim(Str(tValue))
        Catch ex As Exception
            ' The error is logged and the returned message is cut to 100 characters.
            PBS.LogError(Me.GetType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod.Name, ex.Message)
            Return "!" & Mid(ex.Message, 1, 100)
        End Try
    End Function

    'you can only call this function when the customers pricing is set ..
    Private Function getCustomerRefPriceArray(CustomerCode As String, PriceLvl As String, GSTExempt As Boolean, PBSDate As DateTime, GSTRate As Double, GSTIncPrice As Boolean, drPricing As DataRow, custprceset As DataView, cRows As Integer) As Double
        ' Scans the first cRows rows of the filtered view for rows owned by CustomerCode that are
        ' valid on PBSDate, and returns the price from the last row that qualifies, or 0 when none
        ' does; callers treat 0 as no override.
        Try
            ' These indexes are column positions from the loadCustPrce select, so iGrpPrice reads
            ' Disc, iPrice reads GrpPrice, iRefPrice reads Price, iNoPromo reads RefPrice and
            ' iPrimarySupplierColumn reads PromoCode.
            Dim iCustCode = 0
            Dim iGrpCode = 1
            Dim iSubGroup = 2
            Dim iGrpPrice = 3
            Dim iPrice = 4
            Dim iPartNo = 5
            Dim iRefPrice = 6
            Dim iQtyPrice = 7
            Dim iNoPromo = 8
            Dim iStartDate = 9
            Dim iEndDate = 10
            Dim iPrimarySupplierColumn = 11
            Dim iBrand = 13
            Dim ReturnPrice As Double = 0
            Dim Disc As Double = 0
            Dim PriceLvlRec As String = ""
            Dim NoPromoCode As String = ""
            Dim RefCtr As Integer
            Dim tPriceLvl As String
            Dim GrpCode As String
            Dim cSubGroup As String
            Dim cBrand As String
            Dim RefPrice As Double
            Dim DateInvalid As Boolean
            Dim NeedCalculation As Boolean
            Dim PriceDate As Date
            Dim StartPriceDate As Date
            Dim cRefPartNo As String
            Dim cPrice1 As Double
            Dim cCurrCost As Double

            tPriceLvl = Mid(PriceLvl, 1, 1)
            GrpCode = Trim(drPricing("GrpCode") & "")
            cSubGroup = Trim(drPricing("SubGroup") & "")
            cBrand = Trim(drPricing("Brand") & "")
            RefPrice = 0
            DateInvalid = False
            cRefPartNo = Trim(drPricing("Part") & "")
            ' Price1 is the base that a row's level-and-discount code works from when the code's
            ' letter selects no other price.
            cPrice1 = Val(drPricing("Price1") & "")
            cCurrCost = Val(drPricing("CurrCost") & "")
            NeedCalculation = False

            '-------------------------------------------------------------------------------------------------------------------------------------
            ReturnPrice = 0
            ' Rows are visited in the loadCustPrce sort order; ReturnPrice is overwritten by every
            ' qualifying row, so the last one decides the result.
            For RefCtr = 0 To cRows - 1
                'There are three types of reference for a particular customer
                '1. Unique partNo, get that price no matter what
                '2. Subgroup
                '3. Group
                '------------------------------------------------------------------------------------------------------------------
                NeedCalculation = False
                ' Per-row flags are reset so one row's outcome never carries into the next.
                DateInvalid = False
                RefPrice = 0
                PriceLvlRec = ""

                ' A row whose end date is before PBSDate has expired; DateDiff returns 0 on the
                ' same day, so a row ending on the PBS date still applies.
                If IsDate(custprceset(RefCtr)(iEndDate) & "") Then
                    PriceDate = custprceset(RefCtr)(iEndDate)
                    If DateDiff("d", PBSDate, PriceDate) < 0 Then DateInvalid = True 'Expired dated
                End If
                ' A start date after PBSDate means the row is not yet valid; a start on the PBS
                ' date itself is accepted.
                If IsDate(custprceset(RefCtr)(iStartDate) & "") Then
                    StartPriceDate = custprceset(RefCtr)(iStartDate)
                    If DateDiff("d", PBSDate, StartPriceDate) > 0 Then DateInvalid = True 'Start Date...not valid
                End If
                ' A row belongs to the code when position 0 (CustCode) or position 11 (PromoCode)
                ' equals it, which is how the PromoAs lookup finds promotion rows.
                If Not DateInvalid And (Trim(custprceset(RefCtr)(iCustCode) & "") = CustomerCode Or Trim(custprceset(RefCtr)(iPrimarySupplierColumn) & "") = CustomerCode) Then
                    ' Brand rule: the row's brand must equal the item's, and position 3 must be
                    ' non-blank or position 4 must be above zero.
                    If Trim(custprceset(RefCtr)(iBrand) & "") > "" And (Trim(custprceset(RefCtr)(iGrpPrice) & "") > "" Or Val(custprceset(RefCtr)(iPrice) & "") > 0) And Trim(custprceset(RefCtr)(iBrand) & "") = Trim(cBrand) Then
                        ' A blank or "*" group or subgroup on a brand row matches any item;
                        ' otherwise the value must equal the item's.
                        If Trim(custprceset(RefCtr)(iGrpCode) & "") = "" Or Trim(custprceset(RefCtr)(iGrpCode) & "") = "*" Or Trim(custprceset(RefCtr)(iGrpCode) & "") = Trim(GrpCode) Then
                            If Trim(custprceset(RefCtr)(iSubGroup) & "") = "" Or Trim(custprceset(RefCtr)(iSubGroup) & "") = "*" Or Trim(custprceset(RefCtr)(iSubGroup) & "") = Trim(cSubGroup) Then
                                ' Position 3 holds a level-and-discount code such as "C5", meaning
                                ' Price3 less 5 percent; a digit-first code is taken as a plain
                                ' percentage off Price1.
                                If Trim(custprceset(RefCtr)(iGrpPrice) & "") > "" Then ' possible that deiscount to be searched by Group
                                    NeedCalculation = True
                                    RefPrice = cPrice1
                                    tPriceLvl = Mid(custprceset(RefCtr)(iGrpPrice) & "", 1, 1)
                                    Disc = Val(Mid(custprceset(RefCtr)(iGrpPrice) & "", 2, 6))
                                    If Val(Mid(custprceset(RefCtr)(iGrpPrice) & "", 1, 1)) > 0 Then
                                        Disc = Val(Mid(custprceset(RefCtr)(iGrpPrice) & "", 1, 6))
                                    End If
                                    NoPromoCode = Trim(custprceset(RefCtr)(iNoPromo) & "")
                                End If
                                ' A positive amount at position 4 is a fixed price; clearing the
                                ' level and discount makes the calculation below return it as is.
                                If Val(custprceset(RefCtr)(iPrice) & "") > 0 Then
                                    NeedCalculation = True
                                    RefPrice = Val(custprceset(RefCtr)(iPrice) & "")
                                    tPriceLvl = ""
                                    Disc = 0
                                    NoPromoCode = Trim(custprceset(RefCtr)(iNoPromo) & "")
                                End If
                            End If
                        End If
                    End If
                    ' Group rule: the row's group equals the item's or is "*", position 3 is
                    ' non-blank, and subgroup and brand are blank or equal; unlike the brand rule,
                    ' "*" is not a subgroup wildcard here.
                    If Trim(custprceset(RefCtr)(iGrpCode) & "") > "" And Trim(custprceset(RefCtr)(iGrpPrice) & "") > "" And (Trim(custprceset(RefCtr)(iGrpCode) & "") = Trim(GrpCode) Or Trim(custprceset(RefCtr)(iGrpCode) & "") = "*") Then
                        If Trim(custprceset(RefCtr)(iSubGroup) & "") = "" Or Trim(custprceset(RefCtr)(iSubGroup) & "") = Trim(cSubGroup) Then
                            If Trim(custprceset(RefCtr)(iBrand) & "") = "" Or Trim(custprceset(RefCtr)(iBrand) & "") = Trim(cBrand) Then

                                NeedCalculation = True
                                RefPrice = cPrice1
                                tPriceLvl = Mid(custprceset(RefCtr)(iGrpPrice) & "", 1, 1)
                                Disc = Val(Mid(custprceset(RefCtr)(iGrpPrice) & "", 2, 6))
                                If Val(Mid(custprceset(RefCtr)(iGrpPrice) & "", 1, 1)) > 0 Then Disc = Val(Mid(custprceset(RefCtr)(iGrpPrice) & "", 1, 6))
                                NoPromoCode = Trim(custprceset(RefCtr)(iNoPromo) & "")
                            End If
                        End If
                    End If
                    ' Same group match, but with a fixed price at position 4; coming after the
                    ' previous rule, it wins when a row carries both.
                    If Trim(custprceset(RefCtr)(iGrpCode) & "") > "" And Val(custprceset(RefCtr)(iPrice) & "") > 0 And (Trim(custprceset(RefCtr)(iGrpCode) & "") = Trim(GrpCode) Or Trim(custprceset(RefCtr)(iGrpCode) & "") = "*") Then
                        If Trim(custprceset(RefCtr)(iSubGroup) & "") = "" Or Trim(custprceset(RefCtr)(iSubGroup) & "") = Trim(cSubGroup) Then
                            If Trim(custprceset(RefCtr)(iBrand) & "") = "" Or Trim(custprceset(RefCtr)(iBrand) & "") = Trim(cBrand) Then
                                NeedCalculation = True
                                RefPrice = Val(custprceset(RefCtr)(iPrice) & "")
                                tPriceLvl = ""
                                Disc = 0
                                NoPromoCode = Trim(custprceset(RefCtr)(iNoPromo) & "")

                            End If
                        End If
                    End If
                    ' Part rows are checked last, so within one row a part match overrides
                    ' whatever the brand or group rules set.
                    If Trim(custprceset(RefCtr)(iPartNo) & "") > "" And Trim(custprceset(RefCtr)(iPartNo) & "") = Trim(drPricing("Part") & "") Then
                        If Trim(custprceset(RefCtr)(iGrpPrice) & "") > "" Then
                            NeedCalculation = True
                            RefPrice = cPrice1
                            tPriceLvl = Mid(custprceset(RefCtr)(iGrpPrice) & "", 1, 1)
                            Disc = Val(Mid(custprceset(RefCtr)(iGrpPrice) & "", 2, 6))
                            If Val(Mid(custprceset(RefCtr)(iGrpPrice) & "", 1, 1)) > 0 Then Disc = Val(Mid(custprceset(RefCtr)(iGrpPrice) & "", 1, 6))
                        End If
                        ' A positive amount at position 6 is a fixed part price that replaces any
                        ' discount code from position 3.
                        If Val(custprceset(RefCtr)(iRefPrice) & "") > 0 Then
                            NeedCalculation = True
                            RefPrice = Val(custprceset(RefCtr)(iRefPrice) & "")
                            tPriceLvl = ""
                            Disc = 0
                        End If
                        NoPromoCode = Trim(custprceset(RefCtr)(iNoPromo) & "")
                    End If
                    ' Example: level "" with a fixed 20 returns 20; "B10" with a Price2 of 50
                    ' returns 45; "X10" with a cost of 40 returns 44 before GST.
                    If NeedCalculation Then
                        If tPriceLvl = "A" Then RefPrice = Val(drPricing("Price1") & "")
                        If tPriceLvl = "B" Then RefPrice = Val(drPricing("Price2") & "")
                        If tPriceLvl = "C" Then RefPrice = Val(drPricing("Price3") & "")
                        If tPriceLvl = "D" Then RefPrice = Val(drPricing("Price4") & "")
                        If tPriceLvl = "E" Then RefPrice = Val(drPricing("Price5") & "")
                        If tPriceLvl = "F" Then RefPrice = Val(drPricing("Price6") & "")
                        ReturnPrice = RefPrice * (100 - Disc) / 100
                        ' Cost-based levels discard the price worked out above and apply Disc as a
                        ' markup on CurrCost.
                        If tPriceLvl = "X" Or tPriceLvl = "V" Or tPriceLvl = "L" Then
                            ReturnPrice = Val(drPricing("CurrCost") & "") * (100 + Disc) / 100
                        End If
                        ' GST is added only to cost-based prices, and only for customers who are
                        ' not exempt.
                        If GSTIncPrice = True Then
                            If Not GSTExempt Then
                                If tPriceLvl = "X" Or tPriceLvl = "V" Or tPriceLvl = "L" Then ReturnPrice *= (100 + GSTRate) / 100
                            End If
                        End If
                    End If
                End If
            Next
            ' Only the last qualifying row's price is returned; earlier matches are discarded.
            Return ReturnPrice

        Catch ex As Exception
            ' Errors are logged and give 0, which callers take as no override.
            PBS.LogError(Me.GetType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod.Name, ex.Message)
            Return 0
        End Try
    End Function
    ''' <summary>
    ''' Returns an Object holding a DataSet with one table named tblName; on success the DataSet is
    ''' named "dsPBS" plus the row count, and on failure its name is "!" plus the error message.
    ''' </summary>
    Friend Function GetPBSDataSet(ByVal strSQL As String, ByVal tblName As String, ByVal DBLocation As String, ByVal db As String) As Object
        Dim PwdBase42 As String = "42"
        Dim vArray As Object
        Dim ctr As Integer
        Dim recCount As Integer
        Dim Rec As Object
        Dim RecNo As Integer
        Dim RowCount As Integer
        Dim FieldCount As Integer
        Dim mDS As DataSet = New DataSet
        vArray = New Object
        Dim pubMDBDB As Microsoft.Office.Interop.Access.Dao.Database = Nothing
        Dim pubRecordset As Microsoft.Office.Interop.Access.Dao.Recordset = Nothing
        Try
            ' A location such as "./data/sub" becomes the base directory followed by "data\sub"
            ' with backslashes.
            If Left(DBLocation, 2) = "./" Then
                DBLocation = DBLocation.Replace("./", AppDomain.CurrentDomain.BaseDirectory)
                DBLocation = DBLocation.Replace("/", "\")
            End If
            ' A trailing backslash is ensured so the file name can be appended directly.
            If Right(DBLocation, 1) <> "\" Then DBLocation = DBLocation & "\"

            ' Opens the file shared (not exclusive) and read-only, passing the password in the
            ' connect string.
            pubMDBDB = Me.DBEngine.OpenDatabase(DBLocation & db, False, True, _
              ";pwd=" & PBS.dbPwd)
            strSQL = PBS.setDBOpenString(strSQL, DBLocation)
            pubRecordset = pubMDBDB.OpenRecordset(strSQL)
            ' DAO fills RecordCount fully only after MoveLast; MoveFirst then returns to the start
            ' so GetRows can read every row.
            If pubRecordset.RecordCount > 0 Then
                pubRecordset.MoveLast()
                pubRecordset.MoveFirst()
            End If
            Dim dsName As String = "dsPBS" & pubRecordset.RecordCount.ToString
            mDS = New DataSet(dsName)
            Dim cSchema As DataTable = New DataTable(tblName)
            Dim cField As Microsoft.Office.Interop.Access.Dao.Field
            ' Each field becomes a String column unless its DAO type code is one listed below: 8
            ' maps to DateTime, 3 through 7 to Double and 1 to Boolean.
            For Each cField In pubRecordset.Fields
                Dim cDataType As Integer = cField.Type
                Dim cName As String = cField.Name
                Dim cCol As DataColumn = New DataColumn(cName)
                cCol.DataType = GetType(System.String)
                If pubRecordset.Fields(cName).Type = 8 Then cCol.DataType = GetType(System.DateTime)
                If pubRecordset.Fields(cName).Type = 4 Or pubRecordset.Fields(cName).Type = 5 Or pubRecordset.Fields(cName).Type = 6 Or pubRecordset.Fields(cName).Type = 7 Then cCol.DataType = GetType(System.Double)
                If pubRecordset.Fields(cName).Type = 3 Then cCol.DataType = GetType(System.Double)
                If pubRecordset.Fields(cName).Type = 1 Then cCol.DataType = GetType(System.Boolean)
                cCol.ColumnName = cName
                cSchema.Columns.Add(cCol)
            Next
            mDS.Tables.Add(cSchema)
            recCount = pubRecordset.RecordCount
            FieldCount = pubRecordset.Fields.Count
            RecNo = 0
            If recCount > 0 Then
                ' GetRows returns a two-dimensional array indexed by field first and then by row,
                ' hence vArray(ctr, RowCount) below.
                vArray = pubRecordset.GetRows(recCount)
                For RowCount = 0 To recCount - 1
                    Dim newRow As DataRow = cSchema.NewRow()
                    For ctr = 0 To FieldCount - 1
                        newRow(ctr) = vArray(ctr, RowCount)
                    Next
                    cSchema.Rows.Add(newRow)
                Next
            End If

            ' Both DAO objects are closed before the DataSet is handed back.
            pubRecordset.Close()
            pubMDBDB.Close()
            Rec = mDS
            Return Rec
        Catch ex As Exception
            ' Cleanup closes whatever was opened and ignores further errors, so the caller always
            ' gets a DataSet back.
            Dim cmsg As String
            cmsg = ex.Message
            PBS.LogError("DataAccess : " & System.Reflection.MethodBase.GetCurrentMethod.Name, ex.Message & " " & strSQL)
            If pubRecordset IsNot Nothing Then
                Try
                    pubRecordset.Close()
                Catch
                End Try
            End If
            If pubMDBDB IsNot Nothing Then
                Try
                    pubMDBDB.Close()
                Catch
                End Try
            End If
            ' Depending on where the failure happened, the returned DataSet may have no table or a
            ' partly filled one; only its name signals the error.
            mDS.DataSetName = "!" & Mid(cmsg, 1, 250)
            Rec = mDS
            Return Rec
        End Try

    End Function

    ''' <summary>
    ''' Reads the first line of DBSettings.ini as comma-separated key:value pairs with keys compared
    ''' case-insensitively, such as "dbmaxbuffersize:8192,dbmaxlocksperfile:20000", and applies them
    ''' to this instance's engine.
    ''' </summary>
    Private Sub SetACERegistryOverrideOptions()
        Try

            ' Option identifiers passed to DBEngine.SetOption; only ImplicitCommitSync,
            ' MaxBufferSize and MaxLocksPerFile are used below.
            Dim ExclusiveAsyncDelay As Integer = 60
            Dim SharedAsyncDelay As Integer = 61
            Dim FlushTransactionTimeout As Integer = 66
            Dim UserCommitSync As Integer = 58
            Dim ImplicitCommitSync As Integer = 59
            Dim LockRetry As Integer = 57
            Dim PageTimeout As Integer = 6
            Dim MaxLocksPerFile As Integer = 62
            Dim LockDelay As Integer = 63
            Dim RecycleLVs As Integer = 65
            Dim MaxBufferSize As Integer = 8

            ' Defaults used when the file or a key is absent: buffer size 4096 and implicit commit
            ' sync "yes"; lock count stays unset.
            Dim _dbmaxbuffersize As String = "4096"
            Dim _dbmaxlocksperfile As String = ""
            Dim _dbimplicitcommitsync As String = "yes"
            Dim FileContent As String
            Dim Settings() As String
            If File.Exists(AppDomain.CurrentDomain.BaseDirectory() & "DBSettings.ini") Then
                FileContent = ""
                Using fs As New FileStream(AppDomain.CurrentDomain.BaseDirectory() & "DBSettings.ini", FileMode.Open, FileAccess.Read, FileShare.Read)
                    Using sr As New StreamReader(fs)
                        ' Only the first line is read; any further lines are ignored.
                        FileContent = sr.ReadLine()
                        sr.Close()
                    End Using
                End Using
                If FileContent > "" Then
                    Dim iSTR = 0
                    Settings = FileContent.Split(",")
                    For iSTR = 0 To Settings.Length - 1
                        ' Pairs without a colon are skipped; the key is not trimmed, so a space
                        ' after a comma stops that key from matching.
                        If Settings(iSTR).Split(":").Length >= 2 Then
                            If LCase(Settings(iSTR).Split(":")(0)) = "dbmaxbuffersize" Then
                                _dbmaxbuffersize = Trim(Settings(iSTR).Split(":")(1))
                            End If
                            If LCase(Settings(iSTR).Split(":")(0)) = "dbmaxlocksperfile" Then
                                _dbmaxlocksperfile = Trim(Settings(iSTR).Split(":")(1))
                            End If
                            If LCase(Settings(iSTR).Split(":")(0)) = "dbimplicitcommitsync" Then
                                _dbimplicitcommitsync = Trim(Settings(iSTR).Split(":")(1))
                            End If
                        End If
                    Next
                End If
            End If
            ' The value must be exactly "yes" or "no" after trimming, and that check is
            ' case-sensitive.
            If _dbimplicitcommitsync = "yes" Or _dbimplicitcommitsync = "no" Then DBEngine.SetOption(ImplicitCommitSync, _dbimplicitcommitsync)
            ' A non-numeric buffer value passes this test and is applied as Val's result of 0.
            If _dbmaxbuffersize > "" Then DBEngine.SetOption(MaxBufferSize, Val(_dbmaxbuffersize))
            ' The lock count is applied only when it is above 9500.
            If Val(_dbmaxlocksperfile) > 9500 Then DBEngine.SetOption(MaxLocksPerFile, Val(_dbmaxlocksperfile))

        Catch ex As Exception
            ' A failure is logged and leaves the engine with whatever options were already set.
            PBS.LogError(Me.GetType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod.Name, ex.Message)
        End Try
    End Sub

End Class
