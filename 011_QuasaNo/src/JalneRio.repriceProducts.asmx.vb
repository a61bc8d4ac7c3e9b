' Recomputes the stored selling prices in pbs.mdb from group discounts, price-level rules and
' markup rules, then advances the posting counter and records the call in the posting log.
' repriceProducts normalises the database folder and opens the database once. It then runs up to
' three passes, group, price level and markup, in that order, each only when its code argument is
' non-empty. In bulk mode a later pass re-reads the Product rows and so starts from prices an
' earlier pass already wrote. With a part number the passes write nothing and return one encoded
' row of computed prices instead. The log line it appends uses the fixed column layout that
' processPBSPost reads back, and it is not written while processPBSPost has set
' processingPBSPostLog.
Imports System.Web.Services
Imports System.Linq
Imports System.Web
Imports System.Web.Services.Protocols
Imports System.Security.Cryptography
Imports System.IO
Imports System.Xml.Serialization
Imports System.Data.OleDb
Imports Microsoft.Office.Interop.Access
Partial Public Class JalneRio
    Inherits System.Web.Services.WebService


    ''' <summary>
    ''' Passing "(ALL)" as a code selects every product for that pass, and any other non-empty code
    ''' selects only the products holding it. A non-empty part limits each pass to that product,
    ''' looks the rule up under the passed code rather than the product's own, and leaves the table
    ''' unchanged. A non-zero price replaces the stored Price1 as the base for the derived prices.
    ''' Returns the encoded row, "Success", or "!" plus the error message, which is the same failure
    ''' prefix processPBSPost tests for.
    ''' </summary>
    Friend Function repriceProducts(ByVal dbLocation As String, ByVal GrpCode As String, ByVal PLvlCode As String, ByVal markupCode As String, Optional ByVal part As String = "", Optional ByVal price As Double = 0, Optional ByVal cost As Double = 0) As String

        Dim retStr As String
        Dim origPrice As Double
        Dim lastCost As Double
        Dim aveCost As Double
        Dim currCost As Double
        Dim pbsPostRS As DAO.Recordset

        Dim postUID, newPostUID As Double
        Dim pbsDbase As DAO.Database = Nothing


        Dim price1, price2, price3, price4, price5, price6, cFloat, c1, c2, c3, c4, c5, hiCost As Double
        Dim prodRS As DAO.Recordset

        Dim AccessStr, updateData, grpCodeStr As String

        Dim groupRS As DAO.Recordset
        Dim grpCode2 As String
        Dim multiPLvl As Boolean
        Dim _PbsInfoRS As DAO.Recordset
        Dim taxCodeGCost As Boolean
        Dim discdate As Date

        Dim plvlCostRS As DAO.Recordset
        Dim taxInc As Boolean
        Dim gstRate As Single
        Dim costTaxRate As Single
        Dim itemTaxRate As Single
        Dim markupRS As DAO.Recordset
        Dim markupCode1 As String
        Dim fullDelete As Boolean
        Dim deleteRec As Boolean

        Dim pbsInfoRS As DAO.Recordset
        Dim hideArchived As Boolean
        Dim currDate As Date
        Dim markupCurrentCost As Boolean
        Dim markupHigherOnly As Boolean
        Dim roundCode As String
        Dim cancelled As Boolean
        Dim pctUp As Single
        Dim pctMult As Single
        Dim roundPrice2 As Boolean
        Dim rVal As Double
        Dim repriceDate As String

        Dim priceLogDesc As String
        Dim logStr As String
        Dim nowDate As DateTime
        Dim UTCdateStr As String
        Dim logDateStr As String
        Dim logOpCode As String
        Dim logPostUID As String

        Try

            AccessStr = ""
            updateData = ""


            ' dbLocation is turned into a folder path ending in a backslash before it is used. "."
            ' means the application's base directory.
            If dbLocation = "." Then
                dbLocation = System.AppDomain.CurrentDomain.BaseDirectory
            End If

            ' "./" is taken relative to the base directory, and forward slashes become
            ' backslashes. For example, "./data/shop" becomes the base directory followed by
            ' "data\shop".
            If Left(dbLocation, 2) = "./" Then
                dbLocation = System.AppDomain.CurrentDomain.BaseDirectory & Mid(dbLocation, 3, Len(dbLocation) - 2)
                dbLocation = dbLocation.Replace("/", "\")
            End If
            ' A bare name without backslashes is read as a dotted path, so "data.shop" becomes
            ' "data\shop". A name with no dot, such as "shop", becomes "\shop".
            If dbLocation > "" And InStr(dbLocation, "\") = 0 Then
                If InStr(dbLocation, ".") = 0 Then dbLocation = "\" & dbLocation
                dbLocation = dbLocation.Replace(".", "\")
            End If

            If dbLocation = "" Then
                dbLocation = "c:\pbsvb"
            End If
            If Right(dbLocation, 1) <> "\" Then dbLocation = dbLocation & "\"

            ' This one connection, opened non-exclusive and writable, serves all three passes and
            ' the posting-counter update. It is closed before the log line is appended.
            pbsDbase = DBEngine.OpenDatabase(dbLocation & "\pbs.mdb", False, False, ";pwd=" & dbPwd)


            ' Group pass: prices 2-6 of each product can be derived from Price1 using the
            ' percentage discounts on its group row.
            If GrpCode > "" Then
                groupRS = pbsDbase.OpenRecordset("Group")
                groupRS.Index = "Code"

                ' Each pass builds its product query the same way. Single quotes in the codes and
                ' in part are doubled so that they stay inside the SQL literal.
                AccessStr = "Select Part,GrpCode,PriceLvl, Markup, Price1,Price2,Price3,Price4,Price5,Price6,AveCost, LastCost,CurrCost from Product"
                If part = "" Then
                    If GrpCode <> "(ALL)" Then AccessStr = AccessStr & " where GrpCode ='" & GrpCode.Replace("'", "''") & "'"
                    AccessStr = AccessStr & " Order by Part"
                Else
                    AccessStr = AccessStr & " where part = '" + part.Replace("'", "''") & "'"
                End If
                prodRS = pbsDbase.OpenRecordset(AccessStr)
                ' A DAO RecordCount is non-zero whenever any row exists, so this test is enough to
                ' skip an empty result before MoveFirst.
                If prodRS.RecordCount > 0 Then
                    prodRS.MoveFirst()
                    Do While prodRS.EOF = False
                        ' In single-part mode the group comes from the GrpCode argument, not from
                        ' the product's own GrpCode, so a part can be priced as if it were in
                        ' another group. Products with no group, or whose group is missing from
                        ' the Group table, are left untouched.
                        If part > "" Then grpCode2 = Trim(GrpCode) Else grpCode2 = Trim(prodRS.Fields("GrpCode").Value & "")
                        If grpCode2 > "" Then
                            groupRS.Seek("=", grpCode2)
                            If groupRS.NoMatch = False Then
                                ' A zero price argument keeps the stored Price1 as the base.
                                If price = 0 Then
                                    price1 = Val(prodRS.Fields("Price1").Value & "")
                                Else
                                    price1 = price
                                End If
                                ' Prices 2-6 start from their stored values and change only where
                                ' the group has a positive discount.
                                price2 = Val(prodRS.Fields("Price2").Value & "")
                                price3 = Val(prodRS.Fields("Price3").Value & "")
                                price4 = Val(prodRS.Fields("Price4").Value & "")
                                price5 = Val(prodRS.Fields("Price5").Value & "")
                                price6 = Val(prodRS.Fields("Price6").Value & "")
                                currCost = Val(prodRS.Fields("CurrCost").Value & "")
                                lastCost = Val(prodRS.Fields("LastCost").Value & "")
                                aveCost = Val(prodRS.Fields("AveCost").Value & "")

                                ' Each PriceDiscN is a percentage off Price1 and sets price N+1.
                                ' For example, Price1 100 with PriceDisc1 15 gives price2 = 100 *
                                ' 85 / 100 = 85. A zero or blank discount keeps the stored price.
                                If Val(groupRS.Fields("PriceDisc1").Value & "") > 0 Then price2 = price1 * (100 - Val(groupRS.Fields("PriceDisc1").Value & "")) / 100
                                If Val(groupRS.Fields("PriceDisc2").Value & "") > 0 Then price3 = price1 * (100 - Val(groupRS.Fields("priceDisc2").Value & "")) / 100
                                If Val(groupRS.Fields("PriceDisc3").Value & "") > 0 Then price4 = price1 * (100 - Val(groupRS.Fields("priceDisc3").Value & "")) / 100
                                If Val(groupRS.Fields("PriceDisc4").Value & "") > 0 Then price5 = price1 * (100 - Val(groupRS.Fields("priceDisc4").Value & "")) / 100
                                If Val(groupRS.Fields("PriceDisc5").Value & "") > 0 Then price6 = price1 * (100 - Val(groupRS.Fields("priceDisc5").Value & "")) / 100

                                ' In single-part mode the result is an encoded table: a header row
                                ' and one data row, each starting with "1", with columns joined by
                                ' "~_" and rows by "~|", the same escapes getDXTrnType decodes.
                                ' Exit Do leaves the loop without editing the record. A later pass
                                ' that also matches the part replaces this string.
                                If part > "" Then
                                    updateData = "1~_Part~_GrpCode~_Price1~_Price2~_Price3~_Price4~_Price5~_Price6"
                                    updateData = updateData & "~|"
                                    updateData = updateData & "1"
                                    updateData = updateData & "~_" & prodRS.Fields("Part").Value + "~_" + GrpCode
                                    updateData = updateData & "~_" & Trim(Str(price1) & "")
                                    updateData = updateData & "~_" & Trim(Str(price2) & "")
                                    updateData = updateData & "~_" & Trim(Str(price3) & "")
                                    updateData = updateData & "~_" & Trim(Str(price4) & "")
                                    updateData = updateData & "~_" & Trim(Str(price5) & "")
                                    updateData = updateData & "~_" & Trim(Str(price6) & "")
                                    Exit Do
                                Else
                                    ' Bulk mode writes the discounted prices back as calculated,
                                    ' with no rounding step.
                                    EditRec(prodRS)
                                    prodRS.Fields("Price1").Value = price1
                                    prodRS.Fields("Price2").Value = price2
                                    prodRS.Fields("Price3").Value = price3
                                    prodRS.Fields("Price4").Value = price4
                                    prodRS.Fields("Price5").Value = price5
                                    prodRS.Fields("Price6").Value = price6
                                    UpdateRec(prodRS)

                                End If
                            End If
                        End If
                        prodRS.MoveNext()
                    Loop
                End If
                prodRS.Close()
                groupRS.Close()
            End If

            ' Price-level pass: prices 2-6 and CurrCost can be derived from Price1 through the
            ' discount texts on the product's price-level row.
            If PLvlCode > "" Then
                ' Settings are read from the first row of a join across three settings tables. In
                ' this pass only the tax rate and the multi-level flag affect the result.
                _PbsInfoRS = pbsDbase.OpenRecordset("Select PbsDate,MultiPlvl,TaxRateG,GSTIncPrice,RoundPrice2 from Info,PbsInfo,BusInfo")
                _PbsInfoRS.MoveFirst()
                taxInc = _PbsInfoRS.Fields("GSTIncPrice").Value
                costTaxRate = Val(_PbsInfoRS.Fields("TaxRateG").Value & "")
                multiPLvl = _PbsInfoRS.Fields("MultiPlvl").Value
                discDate = _PbsInfoRS.Fields("PbsDate").Value
                roundPrice2 = _PbsInfoRS.Fields("RoundPrice2").Value
                _PbsInfoRS.Close()

                ' With multiple price levels, a level is keyed by supplier and code, so the Seek
                ' below passes the product's preferred supplier together with the level code.
                ' Otherwise the code alone is the key.
                plvlCostRS = pbsDbase.OpenRecordset("PriceLvl")
                If multiPLvl Then
                    plvlCostRS.Index = "SuppCode"
                Else
                    plvlCostRS.Index = "Code"
                End If
                AccessStr = "Select Part,GrpCode,PriceLvl, Markup, Price1,Price2,Price3,Price4,Price5,Price6,AveCost, LastCost,CurrCost"
                AccessStr = AccessStr & ",TaxCode,FixPrice,OldPrice1,OldPrice2,OldPrice3,OldPrice4,OldPrice5,OldPrice6,PriceUpdated,PrefSupp from Product"
                If part = "" Then
                    If PLvlCode <> "(ALL)" Then AccessStr = AccessStr & " where PriceLvl ='" & PLvlCode.Replace("'", "''") & "'"
                    AccessStr = AccessStr & " Order by Part"
                Else
                    AccessStr = AccessStr & " where part = '" + part.Replace("'", "''") & "'"
                End If

                prodRS = pbsDbase.OpenRecordset(AccessStr)
                If prodRS.RecordCount > 0 Then
                    prodRS.MoveFirst()
                    Do While prodRS.EOF = False
                        ' As in the group pass, single-part mode looks up the passed PLvlCode
                        ' instead of the product's own level.
                        If part > "" Then grpCode2 = Trim(PLvlCode) Else grpCode2 = Trim(prodRS.Fields("PriceLvl").Value & "")
                        If grpCode2 > "" Then
                            If multiPLvl Then
                                plvlCostRS.Seek("=", Trim(prodRS.Fields("PrefSupp").Value & ""), grpCode2)
                            Else
                                plvlCostRS.Seek("=", grpCode2)
                            End If
                            If plvlCostRS.NoMatch = False Then
                                If price = 0 Then
                                    price1 = Val(prodRS.Fields("Price1").Value & "")
                                Else
                                    price1 = price
                                End If
                                price2 = Val(prodRS.Fields("Price2").Value & "")
                                price3 = Val(prodRS.Fields("Price3").Value & "")
                                price4 = Val(prodRS.Fields("Price4").Value & "")
                                price5 = Val(prodRS.Fields("Price5").Value & "")
                                price6 = Val(prodRS.Fields("Price6").Value & "")
                                currCost = Val(prodRS.Fields("CurrCost").Value & "")
                                lastCost = Val(prodRS.Fields("LastCost").Value & "")
                                aveCost = Val(prodRS.Fields("AveCost").Value & "")

                                ' Only products with TaxCode "G" pass the TaxRateG rate to
                                ' CalcTaxPrice. All other products pass 0.
                                itemTaxRate = 0
                                If Trim(prodRS.Fields("TaxCode").Value & "") = "G" Then itemTaxRate = costTaxRate

                                ' Unlike the group pass, any non-blank discount text is applied,
                                ' and it reaches CalcTaxPrice as text. CostDisc works the same way
                                ' but sets CurrCost, and it is also based on Price1 rather than on
                                ' a cost field.
                                If Trim(plvlCostRS.Fields("PriceDisc1").Value & "") > "" Then price2 = CalcTaxPrice(price1, Trim(plvlCostRS.Fields("PriceDisc1").Value & ""), itemTaxRate)
                                If Trim(plvlCostRS.Fields("PriceDisc2").Value & "") > "" Then price3 = CalcTaxPrice(price1, Trim(plvlCostRS.Fields("PriceDisc2").Value & ""), itemTaxRate)
                                If Trim(plvlCostRS.Fields("PriceDisc3").Value & "") > "" Then price4 = CalcTaxPrice(price1, Trim(plvlCostRS.Fields("PriceDisc3").Value & ""), itemTaxRate)
                                If Trim(plvlCostRS.Fields("PriceDisc4").Value & "") > "" Then price5 = CalcTaxPrice(price1, Trim(plvlCostRS.Fields("PriceDisc4").Value & ""), itemTaxRate)
                                If Trim(plvlCostRS.Fields("PriceDisc5").Value & "") > "" Then price6 = CalcTaxPrice(price1, Trim(plvlCostRS.Fields("PriceDisc5").Value & ""), itemTaxRate)
                                If Trim(plvlCostRS.Fields("CostDisc").Value & "") > "" Then currCost = CalcTaxPrice(price1, Trim(plvlCostRS.Fields("CostDisc").Value & ""), itemTaxRate)

                                ' This returned row also carries CurrCost. Unlike the prices, that
                                ' value is not trimmed, so a non-negative cost keeps the leading
                                ' space that Str adds.
                                If part > "" Then
                                    updateData = "1~_Part~_PriceLvl~_Price1~_Price2~_Price3~_Price4~_Price5~_Price6~_CurrCost"
                                    updateData = updateData & "~|"
                                    updateData = updateData & "1"
                                    updateData = updateData & "~_" & prodRS.Fields("Part").Value & "~_" & PLvlCode
                                    updateData = updateData & "~_" & Trim(Str(price1) & "")
                                    updateData = updateData & "~_" & Trim(Str(price2) & "")
                                    updateData = updateData & "~_" & Trim(Str(price3) & "")
                                    updateData = updateData & "~_" & Trim(Str(price4) & "")
                                    updateData = updateData & "~_" & Trim(Str(price5) & "")
                                    updateData = updateData & "~_" & Trim(Str(price6) & "")
                                    updateData = updateData & "~_" & Str(currCost)
                                    Exit Do
                                Else

                                    ' Bulk mode passes each of the six prices through Rounding
                                    ' with a 0.01 step, while CurrCost is stored as calculated.
                                    EditRec(prodRS)
                                    prodRS.Fields("Price1").Value = Rounding(price1, 0.01)
                                    prodRS.Fields("Price2").Value = Rounding(price2, 0.01)
                                    prodRS.Fields("Price3").Value = Rounding(price3, 0.01)
                                    prodRS.Fields("Price4").Value = Rounding(price4, 0.01)
                                    prodRS.Fields("Price5").Value = Rounding(price5, 0.01)
                                    prodRS.Fields("Price6").Value = Rounding(price6, 0.01)
                                    prodRS.Fields("CurrCost").Value = currCost
                                    UpdateRec(prodRS)
                                End If
                            End If
                        End If
                        prodRS.MoveNext()
                    Loop
                End If
                prodRS.Close()

                plvlCostRS.Close()
            End If

            ' Markup pass: prices are rebuilt from a cost figure and the percentages on the
            ' product's markup row.
            If markupCode > "" Then
                markupRS = pbsDbase.OpenRecordset("Markup")
                markupRS.Index = "Code"

                pctUp = 0

                pctMult = 1.0#
                ' TaxRateG is kept in pctUp and applied later as a multiplier for tax-inclusive
                ' prices. PbsDate is the date written into PriceUpdated.
                pbsInfoRS = pbsDbase.OpenRecordset("Select PbsDate,MarkupCurrentCost,MarkupHigherOnly,TaxRateG,GSTIncPrice,RoundPrice2 from Info,PbsInfo,BusInfo")
                pbsInfoRS.MoveFirst()
                taxInc = pbsInfoRS.Fields("GSTIncPrice").Value
                pctUp = Val(pbsInfoRS.Fields("TaxRateG").Value & "")
                currDate = pbsInfoRS.Fields("PbsDate").Value
                markupCurrentCost = pbsInfoRS.Fields("MarkupCurrentCost").Value
                markupHigherOnly = pbsInfoRS.Fields("MarkupHigherOnly").Value
                roundPrice2 = pbsInfoRS.Fields("RoundPrice2").Value
                pbsInfoRS.Close()

                AccessStr = "Select Part,GrpCode,PriceLvl, Markup, Price1,Price2,Price3,Price4,Price5,Price6,AveCost, LastCost,CurrCost"
                AccessStr = AccessStr & ",TaxCode,FixPrice,OldPrice1,OldPrice2,OldPrice3,OldPrice4,OldPrice5,OldPrice6,PriceUpdated from Product"
                If part = "" Then
                    If markupCode <> "(ALL)" Then AccessStr = AccessStr & " where Markup ='" & markupCode.Replace("'", "''") & "'"
                    AccessStr = AccessStr & " Order by Part"
                Else
                    AccessStr = AccessStr & " where part = '" + part.Replace("'", "''") & "'"
                End If
                prodRS = pbsDbase.OpenRecordset(AccessStr)
                If prodRS.RecordCount > 0 Then
                    prodRS.MoveFirst()
                    Do While prodRS.EOF = False
                        ' Single-part mode again uses the passed markup code rather than the
                        ' product's own.
                        If part > "" Then markupCode1 = Trim(markupCode) Else markupCode1 = Trim(prodRS.Fields("Markup").Value & "")
                        If markupCode1 > "" Then
                            markupRS.Seek("=", markupCode1)
                            If markupRS.NoMatch = False Then

                                If price = 0 Then
                                    price1 = Val(prodRS.Fields("Price1").Value & "")
                                Else
                                    price1 = price
                                End If
                                price2 = Val(prodRS.Fields("Price2").Value & "")
                                price3 = Val(prodRS.Fields("Price3").Value & "")
                                price4 = Val(prodRS.Fields("Price4").Value & "")
                                price5 = Val(prodRS.Fields("Price5").Value & "")
                                price6 = Val(prodRS.Fields("Price6").Value & "")
                                currCost = Val(prodRS.Fields("CurrCost").Value & "")
                                lastCost = Val(prodRS.Fields("LastCost").Value & "")
                                aveCost = Val(prodRS.Fields("AveCost").Value & "")

                                ' The base cost is the highest of LastCost, AveCost and CurrCost.
                                ' MarkupCurrentCost forces CurrCost alone, and a positive cost
                                ' argument overrides both. For example, costs 18, 20 and 19 give
                                ' 20.
                                hiCost = Val(prodRS.Fields("lastCost").Value & "")
                                If Val(prodRS.Fields("AveCost").Value & "") > hiCost Then hiCost = Val(prodRS.Fields("AveCost").Value & "")
                                If Val(prodRS.Fields("CurrCost").Value & "") > hiCost Then hiCost = Val(prodRS.Fields("CurrCost").Value & "")
                                If markupCurrentCost Then hiCost = Val(prodRS.Fields("CurrCost").Value & "")
                                If cost > 0 Then hiCost = cost
                                ' When prices include tax, products with TaxCode "G" have the tax
                                ' added on top. With TaxRateG 10, pctMult is (100 + 10) / 100 =
                                ' 1.1. In every other case it is 1.
                                If taxInc Then
                                    If Trim(prodRS.Fields("TaxCode").Value & "") = "G" Then
                                        pctMult = (100 + pctUp) / 100
                                    Else
                                        pctMult = 1.0#
                                    End If
                                Else
                                    pctMult = 1.0#
                                End If

                                ' Fixed-price products are passed over: no prices are written for
                                ' them and no row is returned.
                                If prodRS.Fields("FixPrice").Value = False Then
                                    roundCode = Trim(markupRS.Fields("RoundTo").Value & "")
                                    ' A price is rebuilt only when its percentage is non-zero and
                                    ' the cost is positive, so negative percentages also apply.
                                    ' For example, cost 20, Pc1 50 and pctMult 1.1 give 20 * 150 /
                                    ' 100 * 1.1 = 33 before MURound applies the RoundTo code.
                                    If (Val(markupRS.Fields("Pc1").Value & "") <> 0) And hiCost > 0 Then price1 = MURound(hiCost * (100 + Val(markupRS.Fields("Pc1").Value & "")) / 100 * pctMult, roundCode)
                                    ' Price1 uses the RoundTo code as stored. Unless RoundPrice2
                                    ' is set, prices 2-6 use "N" instead, except that "D" is kept.
                                    If Not roundPrice2 Then
                                        If roundCode <> "D" Then roundCode = "N"
                                    End If
                                    If (Val(markupRS.Fields("Pc2").Value & "") <> 0) And hiCost > 0 Then price2 = MURound(hiCost * (100 + Val(markupRS.Fields("Pc2").Value & "")) / 100 * pctMult, roundCode)
                                    If (Val(markupRS.Fields("Pc3").Value & "") <> 0) And hiCost > 0 Then price3 = MURound(hiCost * (100 + Val(markupRS.Fields("Pc3").Value & "")) / 100 * pctMult, roundCode)
                                    If (Val(markupRS.Fields("Pc4").Value & "") <> 0) And hiCost > 0 Then price4 = MURound(hiCost * (100 + Val(markupRS.Fields("Pc4").Value & "")) / 100 * pctMult, roundCode)
                                    If (Val(markupRS.Fields("Pc5").Value & "") <> 0) And hiCost > 0 Then price5 = MURound(hiCost * (100 + Val(markupRS.Fields("Pc5").Value & "")) / 100 * pctMult, roundCode)
                                    If (Val(markupRS.Fields("Pc6").Value & "") <> 0) And hiCost > 0 Then price6 = MURound(hiCost * (100 + Val(markupRS.Fields("Pc6").Value & "")) / 100 * pctMult, roundCode)
                                    ' MarkupHigherOnly keeps every price at or above its stored
                                    ' value, so a new 33 against a stored 35 stays 35. The
                                    ' comparison uses the stored Price1, not the price argument.
                                    If markupHigherOnly Then
                                        price1 = Math.Max(price1, Val(prodRS.Fields("Price1").Value & ""))
                                        price2 = Math.Max(price2, Val(prodRS.Fields("Price2").Value & ""))
                                        price3 = Math.Max(price3, Val(prodRS.Fields("Price3").Value & ""))
                                        price4 = Math.Max(price4, Val(prodRS.Fields("Price4").Value & ""))
                                        price5 = Math.Max(price5, Val(prodRS.Fields("Price5").Value & ""))
                                        price6 = Math.Max(price6, Val(prodRS.Fields("Price6").Value & ""))
                                    End If

                                    If part > "" Then
                                        updateData = "1~_Part~_Markup~_Price1~_Price2~_Price3~_Price4~_Price5~_Price6~_CurrCost"
                                        updateData = updateData & "~|"
                                        updateData = updateData & "1"
                                        updateData = updateData & "~_" & prodRS.Fields("Part").Value & "~_" & markupCode
                                        updateData = updateData & "~_" & Trim(Str(price1) & "")
                                        updateData = updateData & "~_" & Trim(Str(price2) & "")
                                        updateData = updateData & "~_" & Trim(Str(price3) & "")
                                        updateData = updateData & "~_" & Trim(Str(price4) & "")
                                        updateData = updateData & "~_" & Trim(Str(price5) & "")
                                        updateData = updateData & "~_" & Trim(Str(price6) & "")
                                        updateData = updateData & "~_" & Trim(Str(currCost) & "")

                                        Exit Do
                                    Else
                                        ' The old prices must be copied before the new ones are
                                        ' assigned, because both come from the same record fields.
                                        ' CurrCost is written back with the value it had when
                                        ' read.
                                        EditRec(prodRS)
                                        prodRS.Fields("oldPrice1").Value = Val(prodRS.Fields("price1").Value & "")
                                        prodRS.Fields("oldPrice2").Value = Val(prodRS.Fields("price2").Value & "")
                                        prodRS.Fields("oldPrice3").Value = Val(prodRS.Fields("price3").Value & "")
                                        prodRS.Fields("oldPrice4").Value = Val(prodRS.Fields("price4").Value & "")
                                        prodRS.Fields("oldPrice5").Value = Val(prodRS.Fields("price5").Value & "")
                                        prodRS.Fields("oldPrice6").Value = Val(prodRS.Fields("price6").Value & "")
                                        prodRS.Fields("Price1").Value = price1
                                        prodRS.Fields("Price2").Value = price2
                                        prodRS.Fields("Price3").Value = price3
                                        prodRS.Fields("Price4").Value = price4
                                        prodRS.Fields("Price5").Value = price5
                                        prodRS.Fields("Price6").Value = price6
                                        prodRS.Fields("CurrCost").Value = currCost
                                        ' rVal snaps the new Price1 to a multiple of 0.05 by
                                        ' adding 0.049 and truncating, so 33.02 becomes 33.05 and
                                        ' 33.00 stays 33.00. PriceUpdated is set only when rVal
                                        ' differs from the old price by 0.05 or more. For example,
                                        ' a new 33.00 against an old 32.98 differs by 0.02, so the
                                        ' date stays unchanged.
                                        rVal = Int((Val(prodRS.Fields("price1").Value & "") + 0.049) * 20) / 20
                                        If Math.Abs(Val(rVal) - (prodRS.Fields("oldPrice1").Value & "")) >= 0.05 Then
                                            prodRS.Fields("PriceUpdated").Value = currDate
                                        End If
                                        UpdateRec(prodRS)
                                    End If
                                End If
                            End If
                        End If
                        prodRS.MoveNext()
                    Loop
                End If
                prodRS.Close()
                markupRS.Close()

            End If

            '** update the Last Posting UID
            newPostUID = 0

            ' LastPostingUID rises by one on every call that gets this far, even when no pass ran
            ' or only a part row was built. processPBSPost replays only UIDs above the stored
            ' value. Here 250 becomes 251, the log line below carries 251, and the replay
            ' threshold becomes 252, so a later run against this database skips that line.
            pbsPostRS = pbsDbase.OpenRecordset("Select LastPostingUID from BusInfo")
            EditRec(pbsPostRS)
            pbsPostRS.Fields("LastPostingUID").Value = Val(pbsPostRS.Fields("LastPostingUID").Value & "") + 1
            newPostUID = pbsPostRS.Fields("LastPostingUID").Value
            UpdateRec(pbsPostRS)
            pbsPostRS.Close()

            pbsDbase.Close()
            ' processPBSPost sets processingPBSPostLog before it dispatches log lines. While the
            ' flag is True, no log line is appended.
            If processingPBSPostLog = False Then
                '** now update PbsPostLog file
                logPostUID = RSet(Str(newPostUID), 10)

                logOpCode = LSet("FX", 10)


                ' The request is recorded as name=value pairs joined by "&". All arguments appear
                ' as received except dbLocation, which has already been normalised.
                priceLogDesc = "f=repriceproducts&dblocation=" & dbLocation & "&grpcode=" & GrpCode & "&plvlcode=" & PLvlCode & "&markupcode=" & markupCode & "&part=" & part & "&price=" & price & "&cost=" & cost
                ' The line matches the columns processPBSPost reads: a 16-character date in 1-16,
                ' "FNX" in 18-20, the UID right-aligned in 22-31, "FX" padded to 10 in 33-42, and
                ' the request from 44. On replay the FNX code sends the whole line to
                ' getSTAFunction. Line breaks are removed so the entry stays on one line.
                logStr = Now.ToString("dd/MM/yyyy HH:mm") & " FNX " & logPostUID & " " & logOpCode & " " & priceLogDesc.Replace(vbCr, "").Replace(vbLf, "")
                Call updatePBSPostLog(dbLocation, logStr)
            End If

            ' A non-empty updateData means single-part mode found a matching rule. Otherwise,
            ' including a part with no matching rule, the result is "Success".
            If updateData > "" Then
                retStr = updateData
            Else
                retStr = "Success"
            End If


        Catch ex As Exception
            ' A failure in any step skips the posting counter and the log line. This handler rolls
            ' back nothing, so product rows written by earlier passes stay written.
            LogError(Me.GetType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod.Name, ex.Message)
            retStr = "!" & ex.Message
            closeDB(pbsDbase)
        End Try

        Return retStr

    End Function

End Class
