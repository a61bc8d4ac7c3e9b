' Computes one customer's selling price for one product from a DAO connection to PBS.Mdb, using
' the product, customer and settings recordsets the caller supplies. The price is carried in a
' single running value, PromoPrice, which each stage may replace or scale. The method also writes
' CRefPrice, CustomerDisc and promoLine, which are class-level values. CalcPrice_MethB and
' SpecPriceArray_MethB are given the same recordsets, plus the BusInfo recordset opened here. The
' database and BusInfo are closed in Finally whether or not a stage throws.
Imports System.Data.Odbc
Imports System.Math
Imports PeachOnlineServer
Imports System.IO
Imports System.Net.Mail
Imports System.Web
Imports System.Data.SqlClient

Partial Class RennezaData

    ''' <summary>
    ''' Works out one customer's price for one product. It starts from Price1 and then applies, in
    ''' order: last invoiced price, special prices, promotion, supplier retail price, rebate, markup
    ''' and future cycle price. The order matters because each later step may override an earlier one.
    ''' An exception is passed on to the caller, once the database is closed.
    ''' </summary>
    Private Function CalcCustomerPrice_MethB(ByVal DBLocation As String, ByVal PriceLvl As String, ByVal Cprice As String, _
            ByVal Infoset As DAO.Recordset, ByVal productSet As DAO.Recordset, ByVal custset As DAO.Recordset, ByVal pbsinfoset As DAO.Recordset) As Double

        Dim CalculatedPrice As Double = 0
        Dim LineDisc As Double
        Dim sqlStr As String
        Dim coy As DAO.Recordset
        Dim GrpCode As String
        Dim custprceset As DAO.Recordset
        Dim custAccess As Boolean
        Dim DB As DAO.Database
        Dim PriceLevel As String
        Dim Promo, PromoPrice As Double
        Dim PromoDate As String
        Dim QtyD As Single
        Dim PromoLocal As Boolean
        Dim SpecPrice1 As Double
        Dim specDate As String
        Dim specOrderArray As Object
        Dim PromoStart, PromoFin, adjPbsDate As Date
        Dim dirData As System.IO.DirectoryInfo
        Dim dirData1 As System.IO.DirectoryInfo
        Dim _DBEngine As DAO.DBEngine

        Try

            PromoDate = ""
            custAccess = False
            ' The rebate stage further down runs only when a Rebate.txt file sits in the data
            ' folder, so the file's presence acts as a switch.
            PromoLocal = File.Exists(DBLocation & "/Rebate.txt")
            SpecPrice1 = 0
            LineDisc = 0
            PromoPrice = 0

            _DBEngine = New DAO.DBEngine
            ' Opens the database shared and read-only, with the password held in dbPwd.
            DB = _DBEngine.OpenDatabase(DBLocation & "\PBS.Mdb", False, True, ";pwd=" & dbPwd)
            ' BusInfo is opened once and passed to both helper pricing functions.
            coy = DB.OpenRecordset("BusInfo")
            ' Appending "" before Val turns a Null Price1 into 0 instead of raising an error.
            CRefPrice = Val(productSet.Fields("Price1").Value & "")
            PromoPrice = Val(productSet.Fields("Price1").Value & "")
            CalculatedPrice = Val(productSet.Fields("Price1").Value & "")
            CustomerDisc = ""
            GrpCode = ""
            specDate = ""
            ' Prices are worked out for a quantity of one.
            QtyD = 1

            'check if we must do the RRP type of change only if One of the special price is the same
            'else we get this weird calculation.  24/08/2010
            PromoPrice = CalcPrice_MethB(custset.Fields("PriceLvl").Value & "", PromoPrice, Infoset, _
                        productSet, custset, pbsinfoset, coy, QtyD, PromoDate, custAccess)
            'check last invoiced price date
            If custset.Fields("PriceLastInvoiced").Value = True Then
                Dim tmpSet As DAO.Recordset
                ' Finds the newest IE transaction for this customer and part that is due within
                ' three months before PbsDate. The date is written as dd/MMM/yyyy in the invariant
                ' culture, so the Access #...# literal parses the same way whatever the machine's
                ' locale. Single quotes are doubled so the codes fit inside the SQL string
                ' literals.
                tmpSet = DB.OpenRecordset("Select top 1 Part,RefPrice,Price from Stktrans where Reference ='" & Replace(Trim(custset.Fields("CustCode").Value & ""), "'", "''") & "' and Part ='" & Replace(productSet.Fields("Part").Value & "", "'", "''") & "'  and Trntype = 'IE'" & " and DueDate>#" & DateAdd("m", -3, Infoset.Fields("PbsDate").Value & "").ToString("dd/MMM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "# Order By DueDate Desc ")
                If tmpSet.RecordCount > 0 Then
                    '12-09-2009
                    CRefPrice = Val(tmpSet.Fields("RefPrice").Value & "")
                    ' The last invoiced price replaces whatever CalcPrice_MethB produced, and its
                    ' reference price replaces Price1.
                    PromoPrice = Val(tmpSet.Fields("Price").Value & "")
                End If
                tmpSet.Close()
            End If

            ' Chooses the key that CustPrce [Group] rows are matched against: the product's own
            ' price level, its preferred supplier, or its group code, in that order of precedence.
            If Infoset.Fields("PriceLvl").Value = True Then
                PriceLevel = Trim(productSet.Fields("PriceLvl").Value & "")
            Else
                'do we use Supplier pricing
                If pbsinfoset.Fields("PriceBySupplier").Value = True Then
                    PriceLevel = Trim(productSet.Fields("PrefSupp").Value & "")
                Else
                    PriceLevel = Trim(productSet.Fields("GrpCode").Value & "")
                End If
            End If

            ' CustPrce rows match when they belong to this customer, to either PriceAs account, or
            ' to the customer's promotion code, and they also match this part, the chosen group
            ' key, the brand, or a '*' group with the product's subgroup.
            sqlStr = "SELECT CustCode,[Group],SubGroup,Disc,GrpPrice,Part,Price,QtyPrice,RefPrice,StartDate,EndDate,PromoCode,Brand FROM CustPrce "
            sqlStr = sqlStr & "WHERE ((CustCode = '" & Replace(Trim(custset.Fields("Custcode").Value & ""), "'", "''") & "'"
            If Trim(custset.Fields("PriceAs").Value & "") > "" Then
                sqlStr = sqlStr & " or CustCode = '" & Replace(custset.Fields("PriceAs").Value & "", "'", "''") & "'"
            End If
            If Trim(custset.Fields("PriceAs2").Value & "") > "" Then
                sqlStr = sqlStr & " or CustCode = '" & Replace(custset.Fields("PriceAs2").Value & "", "'", "''") & "'"
            End If
            If Trim(custset.Fields("PromoAS").Value & "") > "" Then
                sqlStr = sqlStr & " or PromoCode = '" & Replace(custset.Fields("PromoAS").Value & "", "'", "''") & "'"
            End If
            sqlStr = sqlStr & ")"

            sqlStr = sqlStr & " and (Part = '" & Replace(Trim(productSet.Fields("Part").Value & ""), "'", "''") & "'"
            If PriceLevel > "" Then sqlStr = sqlStr & " or [Group] = '" & Replace(PriceLevel, "'", "''") & "'"
            If Trim(productSet.Fields("Brand").Value & "") > "" Then sqlStr = sqlStr & " or Brand = '" & Replace(Trim(productSet.Fields("Brand").Value & ""), "'", "''") & "'"
            ' A subgroup containing "|" is left out of the query, so those products get no
            ' wildcard-group match.
            If Trim(productSet.Fields("SubGroup").Value & "") > "" And InStr(Trim(productSet.Fields("SubGroup").Value & ""), "|") = 0 Then sqlStr = sqlStr & " or ([Group] = '*' and subgroup='" & Replace(Trim(productSet.Fields("SubGroup").Value & ""), "'", "''") & "')"
            sqlStr = sqlStr & "))"
            ' QtyPrice is sorted through Val so quantity breaks come out in numeric order rather
            ' than text order.
            sqlStr = sqlStr & " ORDER BY  Part, [Group] ASC, SubGroup,Brand, val(QtyPrice & '') ASC"
            'get the customer price record
            custprceset = DB.OpenRecordset(sqlStr)

            Dim ii As Integer
            ii = 0

            If custprceset.RecordCount > 0 Then
                ' DAO's RecordCount only counts rows visited so far, so moving to the last row
                ' first makes it the full count before GetRows.
                custprceset.MoveLast(0)
                custprceset.MoveFirst()
                ii = custprceset.RecordCount

                specOrderArray = New Object
                If ii > 0 Then
                    ' GetRows returns a two-dimensional array indexed by field and then row,
                    ' holding every matched row.
                    specOrderArray = custprceset.GetRows(ii)
                    SpecPrice1 = SpecPriceArray_MethB(custset.Fields("PriceLvl").Value & "", PromoPrice, Infoset, _
                                         productSet, custset, pbsinfoset, coy, specOrderArray, QtyD, ii, PromoDate, custAccess)
                    ' A result of 0 means no special price applied, and the current price is kept.
                    If SpecPrice1 <> 0 Then
                        PromoPrice = SpecPrice1

                    End If
                End If
            End If

            custprceset.Close()
            Dim PriceLvlAnalyst As String
            ' Only the first letter of the customer's price level, in upper case, picks a
            ' promotion column.
            PriceLvlAnalyst = UCase(Mid(Trim(custset.Fields("PriceLvl").Value & ""), 1, 1))
            Promo = 0

            ' Promotions are considered only for customers not flagged NoPromo, and only when the
            ' product has valid start and finish dates.
            If custset.Fields("NoPromo").Value = False And IsDate(productSet.Fields("ProstDate").Value & "") And IsDate(productSet.Fields("ProFinDate").Value & "") Then
                PromoStart = productSet.Fields("ProstDate").Value
                PromoFin = productSet.Fields("ProFinDate").Value
                adjPbsDate = Infoset.Fields("PbsDate").Value & ""
                ' If PromoDate holds a valid date by this point, it replaces PbsDate as the day
                ' tested against the promotion window.
                If IsDate(PromoDate) Then adjPbsDate = PromoDate
                If adjPbsDate >= PromoStart And adjPbsDate <= PromoFin Then
                    ' Levels G to K fall back to level A, so a customer on "H" gets Promo1.
                    If PriceLvlAnalyst > "F" And PriceLvlAnalyst < "L" Then
                        PriceLvlAnalyst = "A"
                    End If
                    ' Promo1 is the default, so levels outside A to K, or a blank level, also use
                    ' Promo1.
                    Promo = Val(productSet.Fields("Promo1").Value & "")
                    If PriceLvlAnalyst = "A" Then
                        Promo = Val(productSet.Fields("Promo1").Value & "")
                    End If
                    If PriceLvlAnalyst = "B" Then
                        Promo = Val(productSet.Fields("Promo2").Value & "")
                    End If
                    If PriceLvlAnalyst = "C" Then
                        Promo = Val(productSet.Fields("Promo3").Value & "")
                    End If
                    If PriceLvlAnalyst = "D" Then
                        Promo = Val(productSet.Fields("Promo4").Value & "")
                    End If
                    If PriceLvlAnalyst = "E" Then
                        Promo = Val(productSet.Fields("Promo5").Value & "")
                    End If
                    If PriceLvlAnalyst = "F" Then
                        Promo = Val(productSet.Fields("Promo6").Value & "")
                    End If
                End If
                ' A promotion applies only if it is positive and cheaper than the price so far.
                ' For example, a price of 10 and a Promo of 8 gives 8. Outside the window Promo
                ' stays 0 and this step is skipped.
                If Promo > 0 And Promo < PromoPrice Then
                    promoLine = True
                    PromoPrice = Promo
                    LineDisc = Promo
                    CustomerDisc = ""
                End If
            End If
            'Primary Supplier
            If custset.Fields("PrimarySupplierPriceF").Value = True And Val(productSet.Fields("Price6").Value & "") > 0 And productSet.Fields("PriceFRetail").Value = True Then
                ' With PrntRetail set, the reference price shown becomes Price6 even when the
                ' charged price does not change.
                If Infoset.Fields("PrntRetail").Value = True Then
                    CRefPrice = Val(productSet.Fields("Price6").Value & "")
                End If
                ' Price6 is charged in two cases. The first is when there is no promotion, no
                ' special price, and the customer's level is blank or A. The second is when
                ' EnforcePriceF is set and either there is no promotion or Price6 is below the
                ' current price.
                If (promoLine = False And SpecPrice1 = 0 And (Trim(custset.Fields("PriceLvl").Value & "") = "" Or Trim(custset.Fields("PriceLvl").Value & "") = "A")) Or (custset.Fields("EnforcePriceF").Value = True And (promoLine = False Or Val(productSet.Fields("Price6").Value & "") < PromoPrice)) Then
                    CRefPrice = Val(productSet.Fields("Price6").Value & "")
                    PromoPrice = Val(productSet.Fields("Price6").Value & "")
                    LineDisc = PromoPrice
                    CustomerDisc = ""
                    GrpCode = ""
                End If
            End If

            ' Rebate is a percentage off, applied to the price, LineDisc and the reference price
            ' alike, and products at level N are excluded. For example, 20.00 with a rebate of 10
            ' gives 18.00 after Rounding to a 0.01 step.
            If PromoLocal And (Not Val(custset.Fields("Rebate").Value & "") = 0 And Not Trim(productSet.Fields("PriceLvl").Value & "") = "N") Then
                PromoPrice = ((PromoPrice * (100 - (Val(custset.Fields("Rebate").Value & "")))) / 100)
                PromoPrice = Rounding(PromoPrice, 0.01)
                LineDisc = ((LineDisc * (100 - (Val(custset.Fields("Rebate").Value & "")))) / 100)
                LineDisc = Rounding(LineDisc, 0.01)
                CRefPrice = CRefPrice * (100 - (Val(custset.Fields("Rebate").Value & ""))) / 100
                CRefPrice = Rounding(CRefPrice, 0.01)
            End If

            ' Markup applies only to level N or Y products, and only when a POLData folder exists.
            ' For example, 18.00 with a Markup of 25 gives 22.50. Unlike the rebate, it leaves
            ' CRefPrice unchanged.
            If Not Val(productSet.Fields("Markup").Value & "") = 0 And (Trim(productSet.Fields("PriceLvl").Value & "") = "N" Or Trim(productSet.Fields("PriceLvl").Value & "") = "Y") Then
                dirData = New System.IO.DirectoryInfo(DBLocation & "\POLData")
                If dirData.Exists Then
                    PromoPrice = ((PromoPrice * (100 + (Val(productSet.Fields("Markup").Value & "")))) / 100)
                    PromoPrice = Rounding(PromoPrice, 0.01)
                    LineDisc = ((LineDisc * (100 + (Val(productSet.Fields("Markup").Value & "")))) / 100)
                    LineDisc = Rounding(LineDisc, 0.01)
                End If
            End If

            ' A positive future price for the customer's cycle (1 uses Future1, 2 uses Future2)
            ' overrides every earlier stage, including rebate and markup. It also needs the
            ' POLData folder.
            If Val(productSet.Fields("Future1").Value & "") > 0 Or Val(productSet.Fields("Future2").Value & "") > 0 Then
                dirData1 = New System.IO.DirectoryInfo(DBLocation & "\POLData")
                If dirData1.Exists Then

                    If Val(custset.Fields("Cycle").Value & "") = 1 And Val(productSet.Fields("Future1").Value & "") > 0 Then
                        PromoPrice = Val(productSet.Fields("Future1").Value & "")
                    End If
                    If Val(custset.Fields("Cycle").Value & "") = 2 And Val(productSet.Fields("Future2").Value & "") > 0 Then
                        PromoPrice = Val(productSet.Fields("Future2").Value & "")
                    End If
                End If
            End If

            ' Keeps the reference price from ever showing below the price actually charged.
            If CRefPrice < PromoPrice Then CRefPrice = PromoPrice

            CalculatedPrice = PromoPrice


        Catch ex As Exception
            ' Rethrowing leaves the stack trace intact, and Finally still closes the database
            ' first.
            Throw
        Finally
            If coy IsNot Nothing Then coy.Close()
            If DB IsNot Nothing Then DB.Close()
        End Try

        ' If a stage throws, nothing is returned, because the exception goes to the caller.
        Return CalculatedPrice

    End Function

End Class
