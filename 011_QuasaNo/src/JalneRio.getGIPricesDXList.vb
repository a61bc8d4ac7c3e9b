' Reprices a batch of products for a remote caller. The batch is a delimited list of lines, each
' holding a part code, a supplier cost and pricing flags; the prices come from the PBS.Mdb Access
' database through DAO. The function first checks the read lock and resolves the database folder.
' It then opens the needed tables read-only, decodes the list and looks up each part. For each
' part it applies up to three cost-based pricing rules in a fixed order, then an optional group
' discount. It re-encodes the list, and any failure comes back as text starting with "!".
Imports System.Web.HttpContext
Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports Microsoft.office.interop.access
Imports Excel = Microsoft.Office.Interop.Excel
Imports Microsoft.Office.Interop.Access.Dao
Imports Word = Microsoft.Office.Interop.Word
Imports System.Net.Mail
Imports System.Math
Imports System.IO.Compression
Imports System.Security.Cryptography
Imports System.Text.RegularExpressions
Imports GemBox.Spreadsheet
Imports System.Threading

Partial Public Class JalneRio
    Inherits System.Web.Services.WebService


#Region "Get listOfSuppProds for DX Server (DX Based Product Search Code)"
    ''' <summary>
    ''' Input is a header segment followed by product segments, each with seven fields: part, new
    ''' cost, markup code, three numeric flags (nonzero means on) and the preferred supplier code.
    ''' Output keeps the same segment order with "~|" between segments and "~_" between fields;
    ''' matched products become index, part, six prices and uid. WHArea is not read.
    ''' </summary>
    Friend Function getGIPricesDXList(ByVal dx As String, ByVal WHArea As String, ByVal DBLocation As String) As String
        Dim rtn As String
        Dim strLock As String
        Dim i As Integer

        ' Wait for a lock to release before timing out
        strLock = getLockStatus(DBLocation, "READ", "")

        ' A leading "!" from the lock check marks a failure, so that text is returned to the
        ' caller unchanged and the database is never opened.
        If Mid(strLock, 1, 1) = "!" Then
            getGIPricesDXList = strLock
            Exit Function
        End If
        ' End of Wait

        rtn = ""

        ' Open db and related tables
        Dim db As DAO.Database
        Dim tblInfo, tblBusInfo, tblCust, tblPBS, tblCustPrice, tblMarkup, tblGroup, tblProd, tblSupp As DAO.Recordset
        Dim str2Parts() As String
        Dim s2 As String
        Dim bNST As Boolean
        Dim bST As Boolean
        Dim bHH As Boolean
        Dim sMarkup As String
        Dim d As Double
        Dim sPP As String
        ' These prices are reloaded from the product row for every matched part, so no value
        ' carries over from the previous segment.
        Dim price1 As Double = 0
        Dim price2 As Double = 0
        Dim price3 As Double = 0
        Dim price4 As Double = 0
        Dim price5 As Double = 0
        Dim price6 As Double = 0
        Dim linecost As Double = 0
        Dim packsize As Double = 1
        Dim costex As Double = 0
        ' Stays 1 unless the markup branch finds GST-inclusive pricing switched on, so prices are
        ' otherwise left ex-tax.
        Dim dGSTRate As Single = 1
        Dim CurrCostConv As Single = 0
        Dim sngRoundTo As Single
        Dim a() As String
        Dim sPosGSTRate As String
        Dim sRoundTo As String

        Try

            ' A "./" prefix makes the path relative to the application base directory, with
            ' forward slashes turned into backslashes.
            If Left(DBLocation, 2) = "./" Then
                DBLocation = System.AppDomain.CurrentDomain.BaseDirectory & Mid(DBLocation, 3, Len(DBLocation) - 2)
                DBLocation = DBLocation.Replace("/", "\")
            End If

            ' A bare name with no backslash is treated as dotted notation: "data.shop" becomes
            ' "data\shop". A name with no dot at all, such as "shop", becomes "\shop".
            If DBLocation > "" And InStr(DBLocation, "\") = 0 Then
                If InStr(DBLocation, ".") = 0 Then
                    DBLocation = "\" & DBLocation
                End If
                For i = 1 To Len(DBLocation)
                    If Mid(DBLocation, i, 1) = "." Then
                        Mid(DBLocation, i, 1) = "\"
                    End If
                Next
            End If
            ' An empty location falls back to the fixed default folder. The database is opened
            ' shared and read-only, so nothing here writes prices back.
            If DBLocation = "" Then DBLocation = "c:\pbsvb"
            db = DBEngine.OpenDatabase(DBLocation & "\PBS.Mdb", False, True, ";pwd=" & dbPwd)
            tblInfo = db.OpenRecordset("Info")
            tblPBS = db.OpenRecordset("PBSInfo")
            tblBusInfo = db.OpenRecordset("BusInfo")
            tblProd = db.OpenRecordset("Product")
            ' Setting Index on the table-type recordsets is what lets the Seek calls below find
            ' rows by part, markup code and group code.
            tblProd.Index = "Part"
            tblCust = db.OpenRecordset("Customer")
            tblCust.Index = "CustCode"
            tblSupp = db.OpenRecordset("Supplier")
            tblSupp.Index = "SuppCode"
            tblCustPrice = db.OpenRecordset("CustPrce")
            tblCustPrice.Index = "CustGrp"
            tblMarkup = db.OpenRecordset("Markup")
            tblMarkup.Index = "Code"
            tblGroup = db.OpenRecordset("Group")
            tblGroup.Index = "Code"

            Dim SCheck() As String

            ' a holds the nine output fields (index, part, price1 to price6, uid) and is rebuilt
            ' for every matched product.
            ReDim a(8)
            Dim Chr149 As String = Chr(149) ' Bullet •
            Dim Chr151 As String = Chr(151) ' Em Dash —
            Dim Chr155 As String = Chr(155) ' Reverse >

            ' A doubled tilde is replaced first so it acts as an escaped tilde: "~~_" becomes the
            ' bullet followed by "_" instead of "~" plus a field separator. The original pairs are
            ' restored at the end.
            dx = dx.Replace("~~", Chr149)
            dx = dx.Replace("~_", Chr151)
            dx = dx.Replace("~|", Chr155)

            ' Segment 0 is the header and is overwritten; product segments start at index 1.
            str2Parts = dx.Split(Chr155)
            s2 = ""
            d = 0
            sMarkup = ""
            bNST = False
            bST = False
            bHH = False

            sPP = ""
            ' The header's first field is the upper bound of the split, which equals the number of
            ' product segments.
            a(0) = str2Parts.GetUpperBound(0)
            a(1) = "part"
            a(2) = "price1"
            a(3) = "price2"
            a(4) = "price3"
            a(5) = "price4"
            a(6) = "price5"
            a(7) = "price6"
            a(8) = "uid"
            str2Parts(0) = String.Join("~_", a)

            For i = 1 To str2Parts.GetUpperBound(0)
                SCheck = str2Parts(i).Split(Chr151)
                s2 = SCheck(0)
                ' The cost is converted implicitly from text. A non-numeric cost, or a segment
                ' with fewer than seven fields, throws and fails the whole batch through the Catch
                ' below.
                d = SCheck(1)
                sMarkup = SCheck(2)
                bNST = fnVal(SCheck(3)) <> 0
                bST = fnVal(SCheck(4)) <> 0
                bHH = fnVal(SCheck(5)) <> 0
                sPP = SCheck(6)

                ' A part that is not found leaves its segment as received. Its field separators
                ' are turned back into "~_" only by the final replace.
                tblProd.Seek("=", s2)
                If Not tblProd.NoMatch Then
                    ' The output index is the segment's position in the list, not a value read
                    ' from the database.
                    a(0) = i
                    a(1) = Trim(tblProd.Fields("Part").Value & "")
                    a(8) = Trim(tblProd.Fields("uid").Value & "")
                    ' Val on the field plus "" turns a null or blank column into 0 instead of
                    ' throwing.
                    price1 = Val(tblProd.Fields("Price1").Value & "")
                    price2 = Val(tblProd.Fields("Price2").Value & "")
                    price3 = Val(tblProd.Fields("Price3").Value & "")
                    price4 = Val(tblProd.Fields("Price4").Value & "")
                    price5 = Val(tblProd.Fields("Price5").Value & "")
                    price6 = Val(tblProd.Fields("Price6").Value & "")

                    ' Start of special code (Discount per product/supplier).
                    If bST And tblProd.Fields("FixPrice").Value = False Then
                        ' With the preferred-supplier rule on, the new cost is used only when the
                        ' caller's supplier matches the product's preferred supplier, ignoring
                        ' case and spaces.
                        If tblBusInfo.Fields("CurrCostOnlyPrefSupp").Value = False Or UCase(Trim(tblProd.Fields("PrefSupp").Value & "")) = UCase(Trim(sPP)) Then
                            ' With MarkupHigherOnly on, prices are recalculated only when the
                            ' incoming cost is at least the product's current cost.
                            If tblPBS.Fields("MarkupHigherOnly").Value = False Or d >= Val(tblProd.Fields("Currcost").Value & "") Then
                                ' The pack-size choice and the cost-per-unit conversion are
                                ' repeated identically in all three pricing branches.
                                If tblPBS.Fields("ROUnitQty").Value = False Then ' Use Purchase Pack Size as Unit Quantity.
                                    packsize = Val(tblProd.Fields("PackSize").Value & "")
                                Else ' Use Unit Qty as Unit Quantity if not 0.
                                    packsize = Val(tblProd.Fields("UnitQty").Value & "")
                                End If
                                costex = d
                                ' Example: a cost of 24 for a pack of 12 gives a unit cost of 2. A
                                ' pack size of 0 or 1 leaves the cost undivided.
                                If tblPBS.Fields("PackConversion").Value = True And packsize > 1 Then
                                    costex = costex / packsize
                                End If
                                ' Each level runs CalcMU only when a markup code is configured for
                                ' it, and only a positive result replaces the product's stored
                                ' price.
                                If Trim(tblPBS.Fields("PriceasRetail").Value & "") > "" Then
                                    linecost = CalcMU(Trim(tblPBS.Fields("PriceasRetail").Value & ""), costex, True, tblProd, tblCustPrice, tblPBS)
                                    ' With PriceLvl2 on, the retail and trade results shift up one
                                    ' level (to price2 and price3). A later Cust3 result can then
                                    ' overwrite price3.
                                    If tblInfo.Fields("PriceLvl2").Value = True Then
                                        If linecost > 0 Then price2 = linecost
                                    Else
                                        If linecost > 0 Then price1 = linecost
                                    End If
                                End If
                                If Trim(tblPBS.Fields("PriceasTrade").Value & "") > "" Then
                                    linecost = CalcMU(Trim(tblPBS.Fields("PriceasTrade").Value & ""), costex, False, tblProd, tblCustPrice, tblPBS)
                                    If tblInfo.Fields("PriceLvl2").Value = True Then
                                        If linecost > 0 Then price3 = linecost
                                    Else
                                        If linecost > 0 Then price2 = linecost
                                    End If
                                End If
                                If Trim(tblPBS.Fields("PriceasCust3").Value & "") > "" Then
                                    linecost = CalcMU(Trim(tblPBS.Fields("PriceasCust3").Value & ""), costex, False, tblProd, tblCustPrice, tblPBS)
                                    If linecost > 0 Then price3 = linecost
                                End If
                                If Trim(tblPBS.Fields("PriceasCust4").Value & "") > "" Then
                                    linecost = CalcMU(Trim(tblPBS.Fields("PriceasCust4").Value & ""), costex, False, tblProd, tblCustPrice, tblPBS)
                                    If linecost > 0 Then price4 = linecost
                                End If
                                If Trim(tblPBS.Fields("PriceasCust5").Value & "") > "" Then
                                    linecost = CalcMU(Trim(tblPBS.Fields("PriceasCust5").Value & ""), costex, False, tblProd, tblCustPrice, tblPBS)
                                    If linecost > 0 Then price5 = linecost
                                End If
                                If Trim(tblPBS.Fields("PriceasCust6").Value & "") > "" Then
                                    linecost = CalcMU(Trim(tblPBS.Fields("PriceasCust6").Value & ""), costex, False, tblProd, tblCustPrice, tblPBS)
                                    If linecost > 0 Then price6 = linecost
                                End If
                            End If
                        End If
                    End If
                    ' End of special code.

                    ' Calculate selling price if customer group pricing is turned on.
                    If (bNST And Trim(sMarkup) > "") And tblProd.Fields("FixPrice").Value = False Then
                        ' Customer-group pricing needs both the flag and a markup code that exists
                        ' in the Markup table. A missing code leaves the prices as they are.
                        tblMarkup.Seek("=", sMarkup)
                        If Not tblMarkup.NoMatch And (tblPBS.Fields("MarkupHigherOnly").Value = False Or d >= Val(tblProd.Fields("Currcost").Value & "")) Then
                            If tblBusInfo.Fields("CurrCostOnlyPrefSupp").Value = False Or UCase(Trim(tblProd.Fields("PrefSupp").Value & "")) = UCase(Trim(sPP)) Then
                                If tblPBS.Fields("ROUnitQty").Value = False Then ' Use Purchase Pack Size as Unit Quantity.
                                    packsize = Val(tblProd.Fields("PackSize").Value & "")
                                Else ' Use Unit Qty as Unit Quantity if not 0.
                                    packsize = Val(tblProd.Fields("UnitQty").Value & "")
                                End If
                                costex = d
                                If tblPBS.Fields("PackConversion").Value = True And packsize > 1 Then
                                    costex = costex / packsize
                                End If
                                If tblPBS.Fields("GSTIncPrice").Value = True Then
                                    sPosGSTRate = TaxPC(tblProd.Fields("TaxCode").Value & "", tblPBS)
                                    ' The tax percentage text is added numerically: a rate of "10"
                                    ' gives a factor of (100 + 10) / 100 = 1.1.
                                    dGSTRate = (100 + sPosGSTRate) / 100
                                Else
                                    dGSTRate = 1
                                End If
                                sRoundTo = Trim(tblMarkup.Fields("Roundto").Value & "")
                                ' Example: unit cost 2, Pc1 50 and factor 1.1 give 2 × 150 / 100 ×
                                ' 1.1 = 3.3 before MURound applies the markup's rounding code. A
                                ' percentage of zero or less leaves the price unchanged.
                                If Val(tblMarkup.Fields("Pc1").Value & "") > 0 Then price1 = MURound(costex * (100 + Val(tblMarkup.Fields("Pc1").Value & "")) / 100 * dGSTRate, sRoundTo)
                                ' Unless prices 2 to 6 are set to round independently, any
                                ' rounding code other than "D" becomes "N" after price1 has been
                                ' rounded.
                                If tblPBS.Fields("RoundPrice2").Value = False Then ' Round Prices 2-6 the same as Price 1 if not set to Round Independantly
                                    If sRoundTo <> "D" Then sRoundTo = "N"
                                End If
                                If Val(tblMarkup.Fields("Pc2").Value & "") > 0 Then price2 = MURound(costex * (100 + Val(tblMarkup.Fields("Pc2").Value & "")) / 100 * dGSTRate, sRoundTo)
                                If Val(tblMarkup.Fields("Pc3").Value & "") > 0 Then price3 = MURound(costex * (100 + Val(tblMarkup.Fields("Pc3").Value & "")) / 100 * dGSTRate, sRoundTo)
                                If Val(tblMarkup.Fields("Pc4").Value & "") > 0 Then price4 = MURound(costex * (100 + Val(tblMarkup.Fields("Pc4").Value & "")) / 100 * dGSTRate, sRoundTo)
                                If Val(tblMarkup.Fields("Pc5").Value & "") > 0 Then price5 = MURound(costex * (100 + Val(tblMarkup.Fields("Pc5").Value & "")) / 100 * dGSTRate, sRoundTo)
                                If Val(tblMarkup.Fields("Pc6").Value & "") > 0 Then price6 = MURound(costex * (100 + Val(tblMarkup.Fields("Pc6").Value & "")) / 100 * dGSTRate, sRoundTo)

                            End If

                        End If
                    End If

                    ' Start of Retail Vehicle Parts Code 20130122
                    If bHH And tblProd.Fields("FixPrice").Value = False Then
                        ' This branch runs after the other two and rebuilds every price from the
                        ' stored product prices. When it applies, it replaces whatever the earlier
                        ' branches produced.
                        If tblBusInfo.Fields("CurrCostOnlyPrefSupp").Value = False Or UCase(Trim(tblProd.Fields("PrefSupp").Value & "")) = UCase(Trim(sPP)) Then
                            If tblPBS.Fields("ROUnitQty").Value = False Then ' Use Purchase Pack Size as Unit Quantity.
                                packsize = Val(tblProd.Fields("PackSize").Value & "")
                            Else ' Use Unit Qty as Unit Quantity if not 0.
                                packsize = Val(tblProd.Fields("UnitQty").Value & "")
                            End If
                            costex = d
                            If tblPBS.Fields("PackConversion").Value = True And packsize > 1 Then
                                costex = costex / packsize
                            End If
                            sngRoundTo = Val(tblInfo.Fields("RoundTo").Value & "")
                            ' Unlike the other branches, the higher-only test here compares the
                            ' pack-converted unit cost, not the raw incoming cost, with the
                            ' current cost.
                            If tblPBS.Fields("MarkupHigherOnly").Value = False Or costex >= Val(tblProd.Fields("Currcost").Value & "") Then
                                ' Both costs must be positive, which also keeps the division below
                                ' from dividing by zero.
                                If costex > 0 And Val(tblProd.Fields("CurrCost").Value & "") > 0 Then
                                    ' Example: a unit cost of 6 against a current cost of 5 gives
                                    ' a ratio of 1.2, so a stored Price1 of 10 becomes 12.
                                    CurrCostConv = costex / Val(tblProd.Fields("CurrCost").Value & "")
                                    price1 = Val(tblProd.Fields("Price1").Value & "") * CurrCostConv
                                    ' Only price1 is rounded, with the Info table's RoundTo value,
                                    ' and only when it exceeds 0.5; prices 2 to 6 stay unrounded.
                                    If price1 > 0.5 Then
                                        price1 = Rounding(price1, sngRoundTo)
                                    End If
                                    price2 = Val(tblProd.Fields("Price2").Value & "") * CurrCostConv
                                    price3 = Val(tblProd.Fields("Price3").Value & "") * CurrCostConv
                                    price4 = Val(tblProd.Fields("Price4").Value & "") * CurrCostConv
                                    price5 = Val(tblProd.Fields("Price5").Value & "") * CurrCostConv
                                    price6 = Val(tblProd.Fields("Price6").Value & "") * CurrCostConv

                                End If
                            End If
                        End If
                    End If
                    ' End of Retail Vehicle Parts Code 20130122

                    ' Percentage Discount off of selling price based on product Group.
                    ' Must be done after Markup price generated.
                    If tblPBS.Fields("GroupDiscount").Value = True And Trim(tblProd.Fields("GrpCode").Value & "") > "" And price1 > 0 Then
                        ' The group discount runs last so it is taken from the final price1; it
                        ' needs price1 above 0 and a group row that exists.
                        tblGroup.Seek("=", Trim(tblProd.Fields("GrpCode").Value & ""))
                        If Not tblGroup.NoMatch Then
                            ' Each positive discount sets a lower level from price1: a price1 of
                            ' 20 with PriceDisc1 of 10 gives price2 = 20 × 90 / 100 = 18. Levels
                            ' with no discount keep their earlier value.
                            If Val(tblGroup.Fields("PriceDisc1").Value & "") > 0 Then price2 = price1 * (100 - Val(tblGroup.Fields("PriceDisc1").Value & "")) / 100
                            If Val(tblGroup.Fields("PriceDisc2").Value & "") > 0 Then price3 = price1 * (100 - Val(tblGroup.Fields("PriceDisc2").Value & "")) / 100
                            If Val(tblGroup.Fields("PriceDisc3").Value & "") > 0 Then price4 = price1 * (100 - Val(tblGroup.Fields("PriceDisc3").Value & "")) / 100
                            If Val(tblGroup.Fields("PriceDisc4").Value & "") > 0 Then price5 = price1 * (100 - Val(tblGroup.Fields("PriceDisc4").Value & "")) / 100
                            If Val(tblGroup.Fields("PriceDisc5").Value & "") > 0 Then price6 = price1 * (100 - Val(tblGroup.Fields("PriceDisc5").Value & "")) / 100

                        End If
                    End If

                    ' The prices are stored as their default string form without formatting, so
                    ' their decimal places follow whatever the calculation produced.
                    a(2) = price1
                    a(3) = price2
                    a(4) = price3
                    a(5) = price4
                    a(6) = price5
                    a(7) = price6

                    ' A matched segment is fully rewritten with "~_" separators, which replaces
                    ' all the caller's fields with the nine output fields.
                    str2Parts(i) = String.Join("~_", a)

                End If
            Next i

            ' The header was already joined with "~_", so this replace leaves it unchanged.
            str2Parts(0) = str2Parts(0).Replace(Chr151, "~_")
            dx = String.Join("~|", str2Parts)

            ' Restores the "~_" and "~~" escapes that were decoded earlier, so unmatched segments
            ' return in their original wire form.
            rtn = String.Join("~|", str2Parts).Replace(Chr151, "~_").Replace(Chr149, "~~")

            getGIPricesDXList = rtn

        Catch ex As Exception
            ' The error is logged under the class and method name, then returned with a leading
            ' "!" so the caller can tell it apart from a normal list.
            LogError(Me.GetType().Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message)
            getGIPricesDXList = "!" & ex.Message
        Finally
            ' Runs on success and failure alike, closing every recordset and then the database,
            ' including the customer and supplier tables, which are opened but never read.
            closeRS(tblInfo)
            closeRS(tblPBS)
            closeRS(tblBusInfo)
            closeRS(tblCust)
            closeRS(tblProd)
            closeRS(tblSupp)
            closeRS(tblCustPrice)
            closeRS(tblMarkup)
            closeRS(tblGroup)
            closeDB(db)
        End Try
    End Function
#End Region

End Class
