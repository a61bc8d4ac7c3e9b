' Works out proposed new selling prices for one product when its cost changes, reading an Access
' database through DAO and returning the six price levels as delimited text. getGIPricesDX starts
' from the product's stored Price1–Price6 and then runs up to four optional stages in a fixed
' order: per-level markup codes, a markup-table code, margin keeping and group discounts. Each
' stage can overwrite what an earlier one set, so the last stage that applies wins for a level.
' Failures come back as text starting with "!", as getLockStatus reports them, rather than as
' exceptions.
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports System.Text.RegularExpressions
Imports System.Runtime.InteropServices
Imports System.Security.Cryptography
Imports System.IO.Compression
Imports GemBox.Spreadsheet
Imports System.Security.Cryptography.X509Certificates

Partial Public Class JalneRio
    Inherits System.Web.Services.WebService

#Region "Purchase Orders"

#Region "Price Changer"


    ''' <summary>
    ''' Returns a header row and, when srchPart is found, one data row. Rows are joined with "~|"
    ''' and fields with "~_". newCost is the purchase cost for the supplier SuppCode. MUCode and
    ''' MarkupYN drive the markup-table stage, RCTC drives the per-level markup-code stage and
    ''' maintainMargin drives the scaling stage. WHArea is not read here.
    ''' </summary>
    Friend Function getGIPricesDX(ByVal srchPart As String, ByVal newCost As Double, ByVal MUCode As String, ByVal MarkupYN As Boolean, ByVal RCTC As Boolean, ByVal maintainMargin As Boolean, _
                                ByVal SuppCode As String, ByVal WHArea As String, ByVal DBLocation As String) As String
        'Where rcy = true:
        ' calc mu for all > 1
        'maintain margin would only apply to existing prices

        Dim lockStatus As String = getLockStatus(DBLocation, "READ", "")
        ' A status whose first character is "!" is an error string and is passed straight back, so
        ' callers need to test only that one prefix.
        If Mid(lockStatus, 1, 1) = "!" Then Return lockStatus

        ' Assigning to the function name gives the return value an empty default before the Try
        ' starts.
        getGIPricesDX = ""

        Dim Rec As Microsoft.Office.Interop.Access.Dao.Recordset
        Dim Custprecrd As Microsoft.Office.Interop.Access.Dao.Recordset
        Dim MURec As Microsoft.Office.Interop.Access.Dao.Recordset
        Dim custrec As Microsoft.Office.Interop.Access.Dao.Recordset
        Dim TempRec As Microsoft.Office.Interop.Access.Dao.Recordset
        Dim suprec As Microsoft.Office.Interop.Access.Dao.Recordset
        Dim PriceIndexRec As Microsoft.Office.Interop.Access.Dao.Recordset
        Dim pbsrefrdd As Microsoft.Office.Interop.Access.Dao.Recordset
        Dim GrouprecordDD As Microsoft.Office.Interop.Access.Dao.Recordset

        Dim ColPrice0 As Double = 0, ColPrice1 As Double = 0, ColPrice2 As Double = 0, ColPrice3 As Double = 0, ColPrice4 As Double = 0, ColPrice5 As Double = 0
        Dim tmpMU As Double = 0
        Dim UnitQty As Double = 1
        Dim vbtableofIds() As Object
        Dim vbIDS() As Object
        Dim vbNewcost As Double = 0
        Dim tmpGST As Single = 1
        Dim tmpPurchGstMu As String
        Dim RoundTo As String
        Dim convert As Single = 0
        Dim RoundFig As Single
        Dim db As Microsoft.Office.Interop.Access.Dao.Database

        Try
            ' "./x/y" becomes the application base directory plus "x\y", so a path relative to the
            ' site can be given with forward slashes.
            If Strings.Left(DBLocation, 2) = "./" Then
                DBLocation = System.AppDomain.CurrentDomain.BaseDirectory + Strings.Mid(DBLocation, 3, Len(DBLocation) - 2)
                DBLocation = DBLocation.Replace("/", "\")
            End If

            ' A bare name with no backslash is treated as dotted. "shop" becomes "\shop", and
            ' "data.shop" becomes "data\shop" because every dot is replaced.
            If DBLocation > "" And InStr(DBLocation, "\") = 0 Then
                If InStr(DBLocation, ".") = 0 Then DBLocation = "\" & DBLocation
                For z = 1 To Len(DBLocation)
                    If Mid(DBLocation, z, 1) = "." Then
                        Mid(DBLocation, z, 1) = "\"
                    End If
                Next
            End If
            ' An empty location falls back to the fixed default folder. PBS.Mdb is always the file
            ' opened inside the folder.
            If DBLocation = "" Then DBLocation = "c:\pbsvb"
            ' Opens the database shared (False) and read-only (True) with the password in dbPwd.
            ' Nothing here writes to it; the prices are only calculated and returned.
            db = DBEngine.OpenDatabase(DBLocation & "\PBS.Mdb", False, True, ";pwd=" & dbPwd)

            PriceIndexRec = db.OpenRecordset("Info")
            pbsrefrdd = db.OpenRecordset("PBSInfo")
            custrec = db.OpenRecordset("BusInfo")
            Rec = db.OpenRecordset("Product")
            ' Each Index set here is required before the Seek calls below, because DAO Seek works
            ' only on table-type recordsets that have a current index.
            Rec.Index = "Part"
            Custprecrd = db.OpenRecordset("Customer")
            Custprecrd.Index = "CustCode"
            suprec = db.OpenRecordset("Supplier")
            suprec.Index = "SuppCode"
            MURec = db.OpenRecordset("CustPrce")
            MURec.Index = "CustGrp"
            TempRec = db.OpenRecordset("Markup")
            TempRec.Index = "Code"
            GrouprecordDD = db.OpenRecordset("Group")
            GrouprecordDD.Index = "Code"
            ' vbtableofIds holds two rows, the header and the data. vbIDS is reused for both, so
            ' any field not overwritten for the data row keeps its header text.
            ReDim vbtableofIds(1)
            ReDim vbIDS(9)
            vbIDS(0) = "recordcount"
            vbIDS(1) = "part"
            vbIDS(2) = "price1"
            vbIDS(3) = "price2"
            vbIDS(4) = "price3"
            vbIDS(5) = "price4"
            vbIDS(6) = "price5"
            vbIDS(7) = "price6"
            vbIDS(8) = "uid"
            ' The header row is built now, before vbIDS is overwritten with the product's values.
            vbtableofIds(0) = String.Join("~_", vbIDS)
            ' An exact match on the Part index. If there is no match, vbtableofIds(1) stays
            ' Nothing and the result is the header followed by "~|" with nothing after it.
            Rec.Seek("=", srchPart)

            If Not Rec.NoMatch Then 'found
                vbIDS(0) = 1
                vbIDS(1) = Trim(Rec.Fields("Part").Value & "")
                ' The starting values are the stored prices. Val of the value joined with "" turns
                ' Null or non-numeric text into 0.
                ColPrice0 = Val(Rec.Fields("Price1").Value & "")
                ColPrice1 = Val(Rec.Fields("Price2").Value & "") '(x2 level)
                ColPrice2 = Val(Rec.Fields("Price3").Value & "") '(tc)
                ColPrice3 = Val(Rec.Fields("Price4").Value & "")
                ColPrice4 = Val(Rec.Fields("Price5").Value & "")
                ColPrice5 = Val(Rec.Fields("Price6").Value & "")
                'get price from Lvl 0 (x1 level) field
                If RCTC = True And Rec.Fields("FixPrice").Value = False Then
                    ' The per-level stage needs four things: RCTC set, a product that is not
                    ' FixPrice, a matching preferred supplier (trimmed, case-insensitive) when
                    ' CurrCostOnlyPrefSupp is on, and, when MarkupHigherOnly is on, a newCost no
                    ' lower than CurrCost.
                    If custrec.Fields("CurrCostOnlyPrefSupp").Value = False Or UCase(Trim(Rec.Fields("PrefSupp").Value & "")) = UCase(Trim(SuppCode)) Then
                        If pbsrefrdd.Fields("MarkupHigherOnly").Value = False Or newCost >= Val(Rec.Fields("Currcost").Value & "") Then
                            ' ROUnitQty chooses whether the pack divisor comes from PackSize or
                            ' from UnitQty.
                            If pbsrefrdd.Fields("ROUnitQty").Value = False Then
                                UnitQty = Val(Rec.Fields("PackSize").Value & "")
                            Else
                                UnitQty = Val(Rec.Fields("UnitQty").Value & "")
                            End If
                            vbNewcost = newCost
                            ' Converts the pack cost to a per-unit cost. For example, newCost 20
                            ' with UnitQty 10 gives vbNewcost 2. A quantity of 0 or 1 leaves the
                            ' cost as it is.
                            If pbsrefrdd.Fields("PackConversion").Value = True And UnitQty > 1 Then 'if trade when buying in X is 10, Trade when buying 1 is 0.1
                                vbNewcost = vbNewcost / UnitQty
                            End If
                            If Trim(pbsrefrdd.Fields("PriceasRetail").Value & "") > "" Then
                                tmpMU = CalcMU(Trim(pbsrefrdd.Fields("PriceasRetail").Value & ""), vbNewcost, True, Rec, MURec, pbsrefrdd) 'MU of the PRetail_Code field would go to the
                                ' When PriceLvl2 is on, the retail result moves up into level 2
                                ' and the trade result into level 3. Only positive CalcMU results
                                ' replace a price.
                                If PriceIndexRec.Fields("PriceLvl2").Value = True Then
                                    If tmpMU > 0 Then
                                        ColPrice1 = tmpMU
                                    End If
                                Else
                                    If tmpMU > 0 Then
                                        ColPrice0 = tmpMU
                                    End If
                                End If
                            End If

                            If Trim(pbsrefrdd.Fields("PriceasTrade").Value & "") > "" Then
                                tmpMU = CalcMU(Trim(pbsrefrdd.Fields("PriceasTrade").Value & ""), vbNewcost, False, Rec, MURec, pbsrefrdd) 'MU of the PTrade_Code field would go to the
                                If PriceIndexRec.Fields("PriceLvl2").Value = True Then
                                    If tmpMU > 0 Then
                                        ColPrice2 = tmpMU
                                    End If
                                Else
                                    If tmpMU > 0 Then
                                        ColPrice1 = tmpMU
                                    End If
                                End If
                            End If

                            ' Cust3 always writes ColPrice2, so when PriceLvl2 is on it overwrites
                            ' the trade price set just above.
                            If Trim(pbsrefrdd.Fields("PriceasCust3").Value & "") > "" Then
                                tmpMU = CalcMU(Trim(pbsrefrdd.Fields("PriceasCust3").Value & ""), vbNewcost, False, Rec, MURec, pbsrefrdd)
                                If tmpMU > 0 Then
                                    ColPrice2 = tmpMU
                                End If
                            End If

                            If Trim(pbsrefrdd.Fields("PriceasCust4").Value & "") > "" Then
                                tmpMU = CalcMU(Trim(pbsrefrdd.Fields("PriceasCust4").Value & ""), vbNewcost, False, Rec, MURec, pbsrefrdd)
                                If tmpMU > 0 Then
                                    ColPrice3 = tmpMU
                                End If
                            End If

                            If Trim(pbsrefrdd.Fields("PriceasCust5").Value & "") > "" Then
                                tmpMU = CalcMU(Trim(pbsrefrdd.Fields("PriceasCust5").Value & ""), vbNewcost, False, Rec, MURec, pbsrefrdd)
                                If tmpMU > 0 Then
                                    ColPrice4 = tmpMU
                                End If
                            End If

                            If Trim(pbsrefrdd.Fields("PriceasCust6").Value & "") > "" Then
                                tmpMU = CalcMU(Trim(pbsrefrdd.Fields("PriceasCust6").Value & ""), vbNewcost, False, Rec, MURec, pbsrefrdd)
                                If tmpMU > 0 Then
                                    ColPrice5 = tmpMU
                                End If
                            End If
                        End If
                    End If
                End If 'fix price end
                'get price for from MU list
                If MarkupYN And Trim(MUCode) > "" And Rec.Fields("FixPrice").Value = False Then
                    ' The markup stage tests MarkupHigherOnly against the raw newCost, before any
                    ' pack conversion.
                    TempRec.Seek("=", MUCode)
                    If Not TempRec.NoMatch() And (pbsrefrdd.Fields("MarkupHigherOnly").Value = False Or newCost >= Val(Rec.Fields("Currcost").Value & "")) Then 'found MU Code
                        If custrec.Fields("CurrCostOnlyPrefSupp").Value = False Or UCase(Trim(Rec.Fields("PrefSupp").Value & "")) = UCase(Trim(SuppCode)) Then
                            If pbsrefrdd.Fields("ROUnitQty").Value = False Then
                                UnitQty = Val(Rec.Fields("PackSize").Value & "")
                            Else
                                UnitQty = Val(Rec.Fields("UnitQty").Value & "")
                            End If
                            vbNewcost = newCost
                            If pbsrefrdd.Fields("PackConversion").Value = True And UnitQty > 1 Then 'if trade when buying in X is 10, Trade when buying 1 is 0.1
                                vbNewcost = vbNewcost / UnitQty
                            End If
                            ' GST-inclusive pricing multiplies by (100 + tax%)/100. The string
                            ' from TaxPC is converted implicitly in the arithmetic, so a rate of
                            ' "10" gives a factor of 1.1.
                            If pbsrefrdd.Fields("GSTIncPrice").Value = True Then
                                tmpPurchGstMu = TaxPC(Rec.Fields("TaxCode").Value & "", pbsrefrdd)
                                tmpGST = (100 + tmpPurchGstMu) / 100
                            Else
                                tmpGST = 1 'no tax code exception = tax inclusive?? does not matter as Tmark used by itself only
                            End If

                            RoundTo = Trim(TempRec.Fields("Roundto").Value & "")
                            ' Price = cost × (100 + Pc)/100 × GST factor, then MURound. For
                            ' example, cost 2, Pc1 50 and factor 1.1 give 3.3 before rounding. A
                            ' Pc of zero or less leaves that level untouched.
                            If Val(TempRec.Fields("Pc1").Value & "") > 0 Then ColPrice0 = MURound(vbNewcost * (100 + Val(TempRec.Fields("Pc1").Value & "")) / 100 * tmpGST, RoundTo)
                            ' Only level 1 always uses the markup code's rounding. Unless
                            ' RoundPrice2 is on, levels 2–6 switch to "N" when the code is
                            ' anything other than "D".
                            If pbsrefrdd.Fields("RoundPrice2").Value = False Then
                                If RoundTo <> "D" Then RoundTo = "N"
                            End If
                            If Val(TempRec.Fields("Pc2").Value & "") > 0 Then ColPrice1 = MURound(vbNewcost * (100 + Val(TempRec.Fields("Pc2").Value & "")) / 100 * tmpGST, RoundTo)
                            If Val(TempRec.Fields("Pc3").Value & "") > 0 Then ColPrice2 = MURound(vbNewcost * (100 + Val(TempRec.Fields("Pc3").Value & "")) / 100 * tmpGST, RoundTo)
                            If Val(TempRec.Fields("Pc4").Value & "") > 0 Then ColPrice3 = MURound(vbNewcost * (100 + Val(TempRec.Fields("Pc4").Value & "")) / 100 * tmpGST, RoundTo)
                            If Val(TempRec.Fields("Pc5").Value & "") > 0 Then ColPrice4 = MURound(vbNewcost * (100 + Val(TempRec.Fields("Pc5").Value & "")) / 100 * tmpGST, RoundTo)
                            If Val(TempRec.Fields("Pc6").Value & "") > 0 Then ColPrice5 = MURound(vbNewcost * (100 + Val(TempRec.Fields("Pc6").Value & "")) / 100 * tmpGST, RoundTo)

                        End If
                    End If
                End If
                'maintain margin
                If maintainMargin And Rec.Fields("FixPrice").Value = False Then
                    ' Margin keeping has the same FixPrice and preferred-supplier gates. It scales
                    ' the stored prices, not the results of earlier stages, so when it applies it
                    ' replaces them.
                    If custrec.Fields("CurrCostOnlyPrefSupp").Value = False Or UCase(Trim(Rec.Fields("PrefSupp").Value & "")) = UCase(Trim(SuppCode)) Then
                        If pbsrefrdd.Fields("ROUnitQty").Value = False Then
                            UnitQty = Val(Rec.Fields("PackSize").Value & "")
                        Else
                            UnitQty = Val(Rec.Fields("UnitQty").Value & "")
                        End If
                        vbNewcost = newCost
                        If pbsrefrdd.Fields("PackConversion").Value = True And UnitQty > 1 Then 'if trade when buying in X is 10, Trade when buying 1 is 0.1
                            vbNewcost = vbNewcost / UnitQty
                        End If

                        ' RoundFig is read from Info.RoundTo and passed to Rounding for level 1
                        ' only.
                        RoundFig = Val(PriceIndexRec.Fields("RoundTo").Value & "") '   -2 dp  -1 1d    1 10  2 100
                        ' Unlike the other two stages, this one compares the per-unit vbNewcost
                        ' with CurrCost.
                        If pbsrefrdd.Fields("MarkupHigherOnly").Value = False Or vbNewcost >= Val(Rec.Fields("Currcost").Value & "") Then
                            ' Both costs must be positive, which keeps the division below from
                            ' dividing by zero.
                            If vbNewcost > 0 And Val(Rec.Fields("CurrCost").Value & "") > 0 Then

                                ' The ratio of new to current cost keeps every margin in
                                ' proportion. For example, CurrCost 4 and a new cost of 5 give
                                ' 1.25, so a Price1 of 10 becomes 12.5.
                                convert = vbNewcost / Val(Rec.Fields("CurrCost").Value & "")
                                ColPrice0 = Val(Rec.Fields("Price1").Value & "") * convert
                                ' Only level 1 is rounded, and only above 0.5. Levels 2–6 keep the
                                ' unrounded scaled value.
                                If ColPrice0 > 0.5 Then ColPrice0 = Rounding(ColPrice0, RoundFig)
                                ColPrice1 = Val(Rec.Fields("Price2").Value & "") * convert
                                ColPrice2 = Val(Rec.Fields("Price3").Value & "") * convert
                                ColPrice3 = Val(Rec.Fields("Price4").Value & "") * convert
                                ColPrice4 = Val(Rec.Fields("Price5").Value & "") * convert
                                ColPrice5 = Val(Rec.Fields("Price6").Value & "") * convert

                            End If
                        End If
                    End If
                End If

                ' Group discounts run last and take every other level from the final level-1
                ' price, overriding any earlier stage. They are skipped when level 1 is zero or
                ' the product has no group.
                If pbsrefrdd.Fields("GroupDiscount").Value = True And Trim(Rec.Fields("GrpCode").Value & "") > "" And ColPrice0 > 0 Then
                    GrouprecordDD.Seek("=", Trim(Rec.Fields("GrpCode").Value & ""))
                    If Not GrouprecordDD.NoMatch Then
                        If Val(GrouprecordDD.Fields("PriceDisc1").Value & "") > 0 Then
                            ' For example, ColPrice0 12.5 with PriceDisc1 20 gives 12.5 × 80 / 100
                            ' = 10. A discount of zero or less keeps the price already worked out.
                            ColPrice1 = (ColPrice0 * (100 - Val(GrouprecordDD.Fields("PriceDisc1").Value & ""))) / 100
                        End If
                        If Val(GrouprecordDD.Fields("PriceDisc2").Value & "") > 0 Then
                            ColPrice2 = (ColPrice0 * (100 - Val(GrouprecordDD.Fields("PriceDisc2").Value & ""))) / 100
                        End If
                        If Val(GrouprecordDD.Fields("PriceDisc3").Value & "") > 0 Then
                            ColPrice3 = (ColPrice0 * (100 - Val(GrouprecordDD.Fields("PriceDisc3").Value & ""))) / 100
                        End If
                        If Val(GrouprecordDD.Fields("PriceDisc4").Value & "") > 0 Then
                            ColPrice4 = (ColPrice0 * (100 - Val(GrouprecordDD.Fields("PriceDisc4").Value & ""))) / 100
                        End If
                        If Val(GrouprecordDD.Fields("PriceDisc5").Value & "") > 0 Then
                            ColPrice5 = (ColPrice0 * (100 - Val(GrouprecordDD.Fields("PriceDisc5").Value & ""))) / 100
                        End If
                    End If
                End If
                ' The six price levels fill fields 2–7 of the data row. Field 0 is already the
                ' count 1 and field 1 is the trimmed part.
                vbIDS(2) = ColPrice0
                vbIDS(3) = ColPrice1
                vbIDS(4) = ColPrice2
                vbIDS(5) = ColPrice3
                vbIDS(6) = ColPrice4
                vbIDS(7) = ColPrice5
                vbtableofIds(1) = String.Join("~_", vbIDS)
            End If
            ' Joining with "~|" gives header~|data. On no match, the Nothing element adds nothing
            ' after the separator.
            getGIPricesDX = String.Join("~|", vbtableofIds)
            ' Every recordset and the database are closed before returning on this path.
            PriceIndexRec.Close()
            pbsrefrdd.Close()
            custrec.Close()
            Custprecrd.Close()
            Rec.Close()
            suprec.Close()
            MURec.Close()
            TempRec.Close()
            GrouprecordDD.Close()
            db.Close()
            Return getGIPricesDX
        Catch ex As Exception
            ' The error is logged under the class and method name before the database is closed
            ' through closeDB.
            PBS.LogError(Me.GetType().Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message)
            closeDB(db)
            ' The "!" prefix matches the lock-status convention, so callers tell failure apart
            ' from price data by the first character.
            Return "!" & ex.Message
        End Try
    End Function

#End Region

#End Region

End Class
