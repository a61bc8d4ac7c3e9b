' Calculates up to six selling prices and an optional customer price for one part from a cost,
' reading pricing rules from a PBS.Mdb Access database through DAO. getCalculatedPricesDX opens
' the database read-only and applies stages in a fixed order, each gated by its own flag: PBSInfo
' markups through CalcNewPartMU, a markup code, group discounts, price-level discounts, and the
' customer price from GetProductPricingDX. A later stage overwrites prices an earlier one set, and
' both discount stages work from price 1 as it stands when they run. The result is two
' "~|"-separated rows, column names then values, with "~_" between fields, or "!" plus the error
' message.
Imports DAO = Microsoft.Office.Interop.Access.Dao

Partial Public Class JalneRio
    Inherits System.Web.Services.WebService

    ''' <summary>
    ''' RCTC, MarkupYN and PriceDisc switch the markup, markup-code and price-level stages on.
    ''' GrpCode drives the group discount when PBSInfo.GroupDiscount is set, and a non-empty
    ''' CustCode adds the customer price. A nonzero PriceA seeds price 1 for the discounts unless a
    ''' markup stage replaces it.
    ''' </summary>
    Friend Function getCalculatedPricesDX(ByVal srchPart As String, ByVal newCost As Double, ByVal MUCode As String, ByVal MarkupYN As Boolean, ByVal RCTC As Boolean, ByVal PriceDisc As Boolean, ByVal PriceA As Double, ByVal GrpCode As String, ByVal SubGroup As String, ByVal PriceLvl As String, ByVal Brand As String, ByVal SuppCode As String, ByVal WHArea As String, ByVal DBLocation As String, Optional ByVal CustCode As String = "") As String

        Dim retval As String = ""

        Dim dbPBS As DAO.Database = Nothing
        Dim recBusInfo As DAO.Recordset
        Dim recInfo As DAO.Recordset
        Dim recPBSInfo As DAO.Recordset
        Dim recProd As DAO.Recordset
        Dim recGrp As DAO.Recordset
        Dim recCust As DAO.Recordset
        Dim recCustPrce As DAO.Recordset
        Dim recMarkup As DAO.Recordset
        Dim recPriceLvl As DAO.Recordset
        Dim recSupp As DAO.Recordset

        Dim cnt As Integer
        Dim CalcPrice1 As Double = 0
        Dim CalcPrice2 As Double = 0
        Dim CalcPrice3 As Double = 0
        Dim CalcPrice4 As Double = 0
        Dim CalcPrice5 As Double = 0
        Dim CalcPrice6 As Double = 0
        Dim TempVal As Double
        Dim TPrice1 As Double
        Dim OrigPrice As Double
        Dim LessPerc As Double = 1
        Dim MarkupPerc As Double = 0
        Dim TaxPerc As Single = 1
        Dim TaxInclY As Single = 0
        Dim OldPriceA As Double = 0
        Dim TDouble As Double
        Dim TString As String
        Dim TString2 As String
        Dim CustPrice As Double = 0
        Dim ProdFilter As String
        Dim tmpstr As String
        Dim ResDX As String

        Try

            ' A "./" prefix is resolved against the application base directory with backslashes,
            ' so "./data/acme" becomes the base directory followed by data\acme.
            If Left(DBLocation, 2) = "./" Then 'running on webserver, set drive to webserver drive
                DBLocation = AppDomain.CurrentDomain.BaseDirectory + Mid(DBLocation, 3, Len(DBLocation) - 2)
                DBLocation = DBLocation.Replace("/", "\")
            End If
            ' A value with no backslash is read as a dotted path: each "." becomes "\", and a
            ' value with no dot at all gets a leading "\". So "Acme" becomes "\Acme" and
            ' "C:.Data.Acme" becomes "C:\Data\Acme"; PBS.Mdb is then appended.
            If DBLocation > "" And InStr(DBLocation, "\") = 0 Then 'field used to be just company name, now is full path to database
                If InStr(DBLocation, ".") = 0 Then 'just name of company given
                    DBLocation = "\" + DBLocation
                End If
                For cnt = 1 To Len(DBLocation)
                    If Mid(DBLocation, cnt, 1) = "." Then Mid(DBLocation, cnt, 1) = "\"
                Next
            End If
            If DBLocation = "" Then DBLocation = "c:\pbsvb"
            ' Opened non-exclusive and read-only, with the password passed in the connect string.
            dbPBS = DBEngine.OpenDatabase(DBLocation + "\PBS.Mdb", False, True, ";pwd=" + dbPwd)

            recInfo = dbPBS.OpenRecordset("Info")
            recPBSInfo = dbPBS.OpenRecordset("PBSInfo")
            recBusInfo = dbPBS.OpenRecordset("BusInfo")
            recProd = dbPBS.OpenRecordset("Product")
            ' Each Index is set so the later Seek calls can look up by that key, since Seek on a
            ' table recordset needs a current index.
            recProd.Index = "Part"
            recCust = dbPBS.OpenRecordset("Customer")
            recCust.Index = "CustCode"
            recSupp = dbPBS.OpenRecordset("Supplier")
            recSupp.Index = "SuppCode"
            recCustPrce = dbPBS.OpenRecordset("CustPrce")
            recCustPrce.Index = "CustGrp"
            recMarkup = dbPBS.OpenRecordset("Markup")
            recMarkup.Index = "Code"
            recGrp = dbPBS.OpenRecordset("Group")
            recGrp.Index = "Code"
            recPriceLvl = dbPBS.OpenRecordset("PriceLvl")
            recPriceLvl.Index = "Code"


            ' jj holds the two result rows, column names and then values, both filled by position
            ' from prod. prod(0) is 1 because one part is priced, and the uid slot is left empty.
            Dim jj(1) As Object
            Dim prod(9) As Object
            prod(0) = "recordcount"
            prod(1) = "part"
            prod(2) = "price1"
            prod(3) = "price2"
            prod(4) = "price3"
            prod(5) = "price4"
            prod(6) = "price5"
            prod(7) = "price6"
            prod(8) = "uid"
            prod(9) = "customerprice"
            jj(0) = String.Join("~_", prod)
            prod(0) = 1
            prod(1) = srchPart
            CalcPrice1 = 0
            If PriceA <> 0 Then CalcPrice1 = PriceA
            CalcPrice2 = 0
            CalcPrice3 = 0
            CalcPrice4 = 0
            CalcPrice5 = 0
            CalcPrice6 = 0
            CustPrice = 0

            ' Each non-blank PriceasX setting in PBSInfo is a markup applied to newCost by
            ' CalcNewPartMU, with True for retail and False for the others. A result of zero or
            ' less leaves that price untouched.
            If RCTC = True Then
                LessPerc = 1
                TPrice1 = newCost
                If Trim(recPBSInfo!PriceasRetail & "") > "" Then ' markup retail
                    TDouble = CalcNewPartMU(Trim(recPBSInfo!PriceasRetail & ""), TPrice1, True, GrpCode, SubGroup, recCustPrce, recPBSInfo)
                    ' With Info.PriceLvl2 set, retail goes to price 2 and trade to price 3, so a
                    ' positive Cust3 markup then overwrites the trade result in price 3.
                    If recInfo!PriceLvl2 = True Then
                        If TDouble > 0 Then CalcPrice2 = TDouble
                    Else
                        If TDouble > 0 Then CalcPrice1 = TDouble
                    End If
                End If
                If Trim(recPBSInfo!PriceasTrade & "") > "" Then ' markup trade
                    TDouble = CalcNewPartMU(Trim(recPBSInfo!PriceasTrade & ""), TPrice1, False, GrpCode, SubGroup, recCustPrce, recPBSInfo)
                    If recInfo!PriceLvl2 = True Then
                        If TDouble > 0 Then CalcPrice3 = TDouble
                    Else
                        If TDouble > 0 Then CalcPrice2 = TDouble
                    End If
                End If
                If Trim(recPBSInfo!PriceasCust3 & "") > "" Then ' markup cust1
                    TDouble = CalcNewPartMU(Trim(recPBSInfo!PriceasCust3 & ""), TPrice1, False, GrpCode, SubGroup, recCustPrce, recPBSInfo)
                    If TDouble > 0 Then CalcPrice3 = TDouble
                End If
                If Trim(recPBSInfo!PriceasCust4 & "") > "" Then ' markup cust2
                    TDouble = CalcNewPartMU(Trim(recPBSInfo!PriceasCust4 & ""), TPrice1, False, GrpCode, SubGroup, recCustPrce, recPBSInfo)
                    If TDouble > 0 Then CalcPrice4 = TDouble
                End If
                If Trim(recPBSInfo!PriceasCust5 & "") > "" Then ' markup cust3
                    TDouble = CalcNewPartMU(Trim(recPBSInfo!PriceasCust5 & ""), TPrice1, False, GrpCode, SubGroup, recCustPrce, recPBSInfo)
                    If TDouble > 0 Then CalcPrice5 = TDouble
                End If
                If Trim(recPBSInfo!PriceasCust6 & "") > "" Then ' markup cust4
                    TDouble = CalcNewPartMU(Trim(recPBSInfo!PriceasCust6 & ""), TPrice1, False, GrpCode, SubGroup, recCustPrce, recPBSInfo)
                    If TDouble > 0 Then CalcPrice6 = TDouble
                End If
            End If

            ' A markup code applies only when MarkupYN is on and MUCode is found in Markup; an
            ' unknown code leaves the prices as they were.
            If MarkupYN And Trim(MUCode) > "" Then

                recMarkup.Seek("=", MUCode)
                If recMarkup.NoMatch = False Then
                LessPerc = 1
                TPrice1 = newCost
                ' When PBSInfo.GSTIncPrice is set, the markups include tax at the part's own tax
                ' code, or at "G" if the part is not found, giving TaxPerc = (100 + rate) / 100,
                ' e.g. 1.15 for a rate of 15.
                If recPBSInfo!GSTIncPrice = True Then
                    recProd.Seek("=", srchPart)
                    If recProd.NoMatch = False Then
                        TString = TaxPC(recProd!TaxCode & "", recPBSInfo)
                    Else
                        TString = TaxPC("G", recPBSInfo)
                    End If
                    TaxPerc = (100 + TString) / 100
                Else
                    TaxPerc = 1
                End If
                TString = recMarkup!Roundto & ""

                ' Price N = cost × (100 + PcN) / 100 × TaxPerc, passed to MURound with the code's
                ' Roundto; cost 10, Pc1 50 and TaxPerc 1.15 give 17.25 before rounding. A blank or
                ' zero PcN keeps the earlier price.
                If Val(recMarkup!Pc1 & "") > 0 Then CalcPrice1 = MURound(TPrice1 * (100 + Val(recMarkup!Pc1 & "")) / 100 * TaxPerc, TString)
                ' Price 1 always uses Roundto. For prices 2 to 6 it is replaced by "N" when
                ' PBSInfo.RoundPrice2 is False, unless Roundto is "D".
                If recPBSInfo!RoundPrice2 = False Then If TString <> "D" Then TString = "N"
                If Val(recMarkup!Pc2 & "") > 0 Then CalcPrice2 = MURound(TPrice1 * (100 + Val(recMarkup!Pc2 & "")) / 100 * TaxPerc, TString)
                If Val(recMarkup!Pc3 & "") > 0 Then CalcPrice3 = MURound(TPrice1 * (100 + Val(recMarkup!Pc3 & "")) / 100 * TaxPerc, TString)
                If Val(recMarkup!Pc4 & "") > 0 Then CalcPrice4 = MURound(TPrice1 * (100 + Val(recMarkup!Pc4 & "")) / 100 * TaxPerc, TString)
                If Val(recMarkup!Pc5 & "") > 0 Then CalcPrice5 = MURound(TPrice1 * (100 + Val(recMarkup!Pc5 & "")) / 100 * TaxPerc, TString)
                If Val(recMarkup!Pc6 & "") > 0 Then CalcPrice6 = MURound(TPrice1 * (100 + Val(recMarkup!Pc6 & "")) / 100 * TaxPerc, TString)
                End If

            End If

            ' Group discounts are percentages off price 1 as it stands here, so price 1 must be
            ' above zero; price 1 of 20 and PriceDisc1 of 10 give price 2 of 18. A blank or zero
            ' discount leaves that level unchanged, and these results are not rounded.
            If recPBSInfo!GroupDiscount = True And GrpCode > "" And CalcPrice1 > 0 Then  'Group Discount
                recGrp.Seek("=", GrpCode)
                If recGrp.NoMatch = False Then
                    If Val(recGrp!PriceDisc1 & "") > 0 Then CalcPrice2 = CalcPrice1 * (100 - Val(recGrp!PriceDisc1 & "")) / 100
                    If Val(recGrp!PriceDisc2 & "") > 0 Then CalcPrice3 = CalcPrice1 * (100 - Val(recGrp!PriceDisc2 & "")) / 100
                    If Val(recGrp!PriceDisc3 & "") > 0 Then CalcPrice4 = CalcPrice1 * (100 - Val(recGrp!PriceDisc3 & "")) / 100
                    If Val(recGrp!PriceDisc4 & "") > 0 Then CalcPrice5 = CalcPrice1 * (100 - Val(recGrp!PriceDisc4 & "")) / 100
                    If Val(recGrp!PriceDisc5 & "") > 0 Then CalcPrice6 = CalcPrice1 * (100 - Val(recGrp!PriceDisc5 & "")) / 100
                End If
            End If

            If PriceDisc Then
                ' With PBSInfo.MultiPlvl the level is found by supplier and level code, otherwise
                ' by level code alone. The Index is switched before Seek because the two keys have
                ' different shapes.
                If recPBSInfo!MultiPlvl = True Then 'Permit more than 1 price level/disc group
                    recPriceLvl.Index = "SuppCode"
                Else
                    recPriceLvl.Index = "Code"
                End If
                If PriceLvl > "" Then
                    If recPBSInfo!MultiPlvl = True Then
                        recPriceLvl.Seek("=", SuppCode, PriceLvl)
                    Else
                        recPriceLvl.Seek("=", PriceLvl)
                    End If
                    If recPriceLvl.NoMatch = False Then '   pricelvl.correct price level found
                        TDouble = CalcPrice1
                        TString = TaxPC("G", recPBSInfo)
                        ' Each non-blank discount is a percentage off price 1, read with Val so a
                        ' trailing sign is ignored. A trailing "+" then adds tax at the "G" rate,
                        ' a trailing "-" removes it, and the result goes through Rounding with
                        ' 0.01; price 1 of 100 with "10+" at a rate of 15 gives 90 × 1.15 = 103.5.
                        ' Unlike the group stage, "0" counts as set and makes the level equal to
                        ' price 1.
                        If Trim(recPriceLvl!PriceDisc1 & "") > "" Then
                            CalcPrice2 = TDouble * (100 - Val(recPriceLvl!PriceDisc1 & "")) / 100
                            If Right(Trim(recPriceLvl!PriceDisc1 & ""), 1) = "+" Then CalcPrice2 = CalcPrice2 * ((100 + TString) / 100)
                            If Right(Trim(recPriceLvl!PriceDisc1 & ""), 1) = "-" Then CalcPrice2 = CalcPrice2 / ((100 + TString) / 100)
                            CalcPrice2 = Rounding(CalcPrice2, 0.01)
                        End If
                        If Trim(recPriceLvl!PriceDisc2 & "") > "" Then
                            CalcPrice3 = TDouble * (100 - Val(recPriceLvl!PriceDisc2 & "")) / 100
                            If Right(Trim(recPriceLvl!PriceDisc2 & ""), 1) = "+" Then CalcPrice3 = CalcPrice3 * ((100 + TString) / 100)
                            If Right(Trim(recPriceLvl!PriceDisc2 & ""), 1) = "-" Then CalcPrice3 = CalcPrice3 / ((100 + TString) / 100)
                            CalcPrice3 = Rounding(CalcPrice3, 0.01)
                        End If
                        If Trim(recPriceLvl!PriceDisc3 & "") > "" Then
                            CalcPrice4 = TDouble * (100 - Val(recPriceLvl!PriceDisc3 & "")) / 100
                            If Right(Trim(recPriceLvl!PriceDisc3 & ""), 1) = "+" Then CalcPrice4 = CalcPrice4 * ((100 + TString) / 100)
                            If Right(Trim(recPriceLvl!PriceDisc3 & ""), 1) = "-" Then CalcPrice4 = CalcPrice4 / ((100 + TString) / 100)
                            CalcPrice4 = Rounding(CalcPrice4, 0.01)
                        End If
                        If Trim(recPriceLvl!PriceDisc4 & "") > "" Then
                            CalcPrice5 = TDouble * (100 - Val(recPriceLvl!PriceDisc4 & "")) / 100
                            If Right(Trim(recPriceLvl!PriceDisc4 & ""), 1) = "+" Then CalcPrice5 = CalcPrice5 * ((100 + TString) / 100)
                            If Right(Trim(recPriceLvl!PriceDisc4 & ""), 1) = "-" Then CalcPrice5 = CalcPrice5 / ((100 + TString) / 100)
                            CalcPrice5 = Rounding(CalcPrice5, 0.01)
                        End If
                        If Trim(recPriceLvl!PriceDisc5 & "") > "" Then
                            CalcPrice6 = TDouble * (100 - Val(recPriceLvl!PriceDisc5 & "")) / 100
                            If Right(Trim(recPriceLvl!PriceDisc5 & ""), 1) = "+" Then CalcPrice6 = CalcPrice6 * ((100 + TString) / 100)
                            If Right(Trim(recPriceLvl!PriceDisc5 & ""), 1) = "-" Then CalcPrice6 = CalcPrice6 / ((100 + TString) / 100)
                            CalcPrice6 = Rounding(CalcPrice6, 0.01)
                        End If
                    End If
                End If
            End If 'Pricedisc yes

            ' The customer price comes from GetProductPricingDX. It is given a one-line table, in
            ' the same "~_"/"~|" layout, of the part, its grouping, the six prices just calculated
            ' and the cost. Its reply is read through CreateDataTableFromDX, and only
            ' CustomerPrice from the first row is used.
            If CustCode > "" Then
                TString = "Lne~_Part~_GrpCode~_SubGroup~_Brand~_Price1~_Price2~_Price3~_Price4~_Price5~_Price6~_CurrCost~|"
                TString = TString + "1~_" & srchPart & "~_" & GrpCode & "~_" & SubGroup & "~_" & Brand & "~_"
                ' Str writes a "." decimal point whatever the culture and puts a leading space
                ' before positive values, which Trim removes.
                TString = TString & Trim(Str(CalcPrice1)) & "~_" & Trim(Str(CalcPrice2)) & "~_" & Trim(Str(CalcPrice3)) & "~_" & Trim(Str(CalcPrice4)) & "~_" & Trim(Str(CalcPrice5)) & "~_" & Trim(Str(CalcPrice6)) & "~_" & Trim(Str(newCost))
                TString2 = GetProductPricingDX(DBLocation, CustCode, TString)
                Dim dt As System.Data.DataTable = CreateDataTableFromDX(TString2)
                CustPrice = dt.Rows(0)("CustomerPrice")
            End If

            'Return customer prices.
            prod(2) = CalcPrice1
            prod(3) = CalcPrice2
            prod(4) = CalcPrice3
            prod(5) = CalcPrice4
            prod(6) = CalcPrice5
            prod(7) = CalcPrice6
            prod(8) = ""
            prod(9) = CustPrice
            jj(1) = String.Join("~_", prod)
            ResDX = String.Join("~|", jj)

            ' Every recordset and then the database are closed before the result is assigned.
            recInfo.Close()
            recPBSInfo.Close()
            recBusInfo.Close()
            recCust.Close()
            recProd.Close()
            recSupp.Close()
            recCustPrce.Close()
            recMarkup.Close()
            recGrp.Close()
            recPriceLvl.Close()
            dbPBS.Close()
            getCalculatedPricesDX = ResDX

        Catch ex As Exception
            ' Errors are logged with the class and method name and returned as "!" plus the
            ' message instead of being thrown.
            PBS.LogError(Me.GetType.Name + " : " + System.Reflection.MethodInfo.GetCurrentMethod.Name, ex.Message)
            getCalculatedPricesDX = "!" + ex.Message
            closeDB(dbPBS)
        End Try


    End Function

End Class
