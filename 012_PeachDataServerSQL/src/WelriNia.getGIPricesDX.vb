' Looks up one product in the PBS.Mdb Access database and returns its six price levels, optionally
' recalculated from a new cost price. After a read-lock check, getGIPricesDX normalises the
' database path, opens the settings, product, markup and group recordsets, and seeks the part. It
' then runs up to four pricing stages in a fixed order: price formulas, a markup code, margin
' maintenance, and group discounts off price 1. Each stage overwrites what the earlier ones left,
' so the order decides which rule wins. The result is a header row plus, when the part exists, one
' data row, with fields joined by "~_" and rows by "~|".
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports System.Data.SqlTypes
Imports System.Math
Imports System.Runtime.InteropServices
Imports System.IO.Compression

Imports Microsoft.Win32
Imports System.Security.Cryptography
Imports System.Text.RegularExpressions
Imports Microsoft.Reporting.WebForms
Imports Access = Microsoft.Office.Interop.Access.Dao

Partial Public Class WelriNia
    Inherits QuasaNo.JalneRio

    ''' <summary>
    ''' srchPart is the key for the Product "Part" index, and SuppCode is compared with the part's
    ''' PrefSupp. MarkupYN, RCTC and maintainMargin each switch on one pricing stage, and all of
    ''' them are skipped for a part whose FixPrice is set.
    ''' </summary>
    Friend Function getGIPricesDX(ByVal srchPart As String, ByVal newCost As Double, ByVal MUCode As String, _
                                  ByVal MarkupYN As Boolean, ByVal RCTC As Boolean, maintainMargin As Boolean, ByVal SuppCode As String, ByVal WHArea As String, ByVal DBLocation As String) As String
        ' A lock status beginning with "!" is returned unchanged before any database is opened,
        ' which matches the error convention of the Catch block.
        Dim lockstatus As String = getLockStatus(DBLocation, "READ", "")
        If Mid$(lockstatus, 1, 1) = "!" Then Return lockstatus
        Dim MySite As Access.Recordset, MyPBS As Access.Recordset, MyBus As Access.Recordset, MyPart As Access.Recordset, MyCust As Access.Recordset, MySupp As Access.Recordset
        Dim MyCustP As Access.Recordset, MyMarkup As Access.Recordset, MyDisc As Access.Recordset
        Dim DX As String = ""
        Dim RTAPrice As Double = 0.0
        Dim RTBPrice As Double = 0.0
        Dim RTCPrice As Double = 0.0
        Dim RTDPrice As Double = 0.0
        Dim RTEPrice As Double = 0.0
        Dim RTFPrice As Double = 0.0
        Dim CalcCost As Double = 0.0
        Dim UnitQty As Double = 1.0
        Dim OrigCost As Double = 0.0
        ' Multiplier applied to markup prices when prices include tax: a tax percentage of 15
        ' gives 1.15, and 1.0 leaves the price unchanged.
        Dim TaxOnPile As Single = 1.0
        Dim Rate1 As Single = 0.0
        Dim [MyBase] As Access.Database = Nothing
        Try
            ' A "./" prefix is resolved against the application base directory, so "./data/site1"
            ' becomes the base directory followed by "data\site1".
            If Left$(DBLocation, 2) = "./" Then
                DBLocation = System.AppDomain.CurrentDomain.BaseDirectory & Mid$(DBLocation, 3, Len(DBLocation) - 2)
                DBLocation = DBLocation.Replace("/", "\")
            End If
            ' A location with no backslash is treated as a dotted name: one with no dot gains a
            ' leading "\", and every dot becomes a folder separator, so "pbs.site1" becomes
            ' "pbs\site1".
            If DBLocation > "" And InStr(DBLocation, "\") = 0 Then
                If InStr(DBLocation, ".") = 0 Then DBLocation = "\" & DBLocation
                For R As Integer = 1 To Len(DBLocation)
                    If Mid$(DBLocation, R, 1) = "." Then Mid$(DBLocation, R, 1) = "\"
                Next
            End If
            If DBLocation = "" Then DBLocation = "c:\pbsvb"
            ' The database is opened non-exclusive and read-only, which is enough because this
            ' method only reads.
            [MyBase] = DBEngine.OpenDatabase(DBLocation & "\PBS.Mdb", False, True, ";pwd=" & dbPwd)
            ' Info, PBSInfo and BusInfo are never sought, so their settings come from whatever
            ' record each recordset opens on.
            MySite = [MyBase].OpenRecordset("Info")
            MyPBS = [MyBase].OpenRecordset("PBSInfo")
            MyBus = [MyBase].OpenRecordset("BusInfo")
            MyPart = [MyBase].OpenRecordset("Product")
            ' Each Seek below depends on the index named here, so the index must be set before the
            ' first Seek on that recordset.
            MyPart.Index = "Part"
            MyCust = [MyBase].OpenRecordset("Customer")
            MyCust.Index = "CustCode"
            MySupp = [MyBase].OpenRecordset("Supplier")
            MySupp.Index = "SuppCode"
            MyCustP = [MyBase].OpenRecordset("CustPrce")
            MyCustP.Index = "CustGrp"
            MyMarkup = [MyBase].OpenRecordset("Markup")
            MyMarkup.Index = "Code"
            MyDisc = [MyBase].OpenRecordset("Group")
            MyDisc.Index = "Code"
            ' mData(0) receives the header names, and mData1 is then reused for the data row. Slot
            ' 9 is never filled, so each joined row ends with "~_" and an empty field.
            Dim mData(1) As Object
            Dim mData1(9) As Object
            mData1(0) = "recordcount"
            mData1(1) = "part"
            mData1(2) = "price1"
            mData1(3) = "price2"
            mData1(4) = "price3"
            mData1(5) = "price4"
            mData1(6) = "price5"
            mData1(7) = "price6"
            mData1(8) = "uid"
            mData(0) = String.Join("~_", mData1)
            ' When there is no match, only the header row is returned, with no error.
            MyPart.Seek("=", srchPart)
            If MyPart.NoMatch = False Then
                mData1(0) = 1
                mData1(1) = Trim(MyPart.Fields("Part").Value & "")
                RTAPrice = Val(MyPart.Fields("Price1").Value)
                RTBPrice = Val(MyPart.Fields("Price2").Value)
                RTCPrice = Val(MyPart.Fields("Price3").Value)
                RTDPrice = Val(MyPart.Fields("Price4").Value)
                RTEPrice = Val(MyPart.Fields("Price5").Value)
                RTFPrice = Val(MyPart.Fields("Price6").Value)
                ' Stage one applies only when the supplier is the preferred one (trimmed,
                ' case-insensitive) or CurrCostOnlyPrefSupp is off, and only when the new cost is
                ' not below CurrCost or MarkupHigherOnly is off.
                If RCTC = True And MyPart.Fields("FixPrice").Value = False Then
                    If MyBus.Fields("CurrCostOnlyPrefSupp").Value = False Or _
                       UCase(Trim(MyPart.Fields("PrefSupp").Value & "")) = UCase(Trim(SuppCode)) Then
                        If MyPBS.Fields("MarkupHigherOnly").Value = False Or _
                           newCost >= Val(MyPart.Fields("Currcost").Value & "") Then
                            ' ROUnitQty chooses whether UnitQty or PackSize counts as the pack
                            ' size used for cost conversion.
                            If MyPBS.Fields("ROUnitQty").Value = False Then
                                UnitQty = Val(MyPart.Fields("PackSize").Value & "")
                            Else
                                UnitQty = Val(MyPart.Fields("UnitQty").Value & "")
                            End If
                            OrigCost = newCost
                            ' With PackConversion set, cost is brought down to a per-unit cost: a
                            ' newCost of 24 with a pack size of 12 gives 2.0. A pack size of 0 or
                            ' 1 leaves the cost unchanged.
                            If MyPBS.Fields("PackConversion").Value = True And UnitQty > 1.0 Then OrigCost = OrigCost / UnitQty

                            ' The retail formula, passed to CalcMU with True, feeds price 2 when
                            ' the site's PriceLvl2 is set and price 1 otherwise. A result of zero
                            ' or less keeps the existing price.
                            If Trim(MyPBS.Fields("PriceasRetail").Value & "") > "" Then
                                CalcCost = CalcMU(Trim(MyPBS.Fields("PriceasRetail").Value & ""), OrigCost, True, MyPart, MyCustP, MyPBS)
                                If MySite.Fields("PriceLvl2").Value = True Then
                                    If CalcCost > 0.0 Then RTBPrice = CalcCost
                                Else
                                    If CalcCost > 0.0 Then RTAPrice = CalcCost
                                End If
                            End If

                            ' The trade formula moves down one level in the same way, so with
                            ' PriceLvl2 set it lands in price 3. A non-empty PriceasCust3 formula
                            ' can then overwrite that result.
                            If Trim(MyPBS.Fields("PriceasTrade").Value & "") > "" Then
                                CalcCost = CalcMU(Trim(MyPBS.Fields("PriceasTrade").Value & ""), OrigCost, False, MyPart, MyCustP, MyPBS)
                                If MySite.Fields("PriceLvl2").Value = True Then
                                    If CalcCost > 0.0 Then RTCPrice = CalcCost
                                Else
                                    If CalcCost > 0.0 Then RTBPrice = CalcCost
                                End If
                            End If

                            If Trim(MyPBS.Fields("PriceasCust3").Value & "") > "" Then
                                CalcCost = CalcMU(Trim(MyPBS.Fields("PriceasCust3").Value & ""), OrigCost, False, MyPart, MyCustP, MyPBS)
                                If CalcCost > 0.0 Then RTCPrice = CalcCost
                            End If
                            If Trim(MyPBS.Fields("PriceasCust4").Value & "") > "" Then
                                CalcCost = CalcMU(Trim(MyPBS.Fields("PriceasCust4").Value & ""), OrigCost, False, MyPart, MyCustP, MyPBS)
                                If CalcCost > 0.0 Then RTDPrice = CalcCost
                            End If
                            If Trim(MyPBS.Fields("PriceasCust5").Value & "") > "" Then
                                CalcCost = CalcMU(Trim(MyPBS.Fields("PriceasCust5").Value & ""), OrigCost, False, MyPart, MyCustP, MyPBS)
                                If CalcCost > 0.0 Then RTEPrice = CalcCost
                            End If
                            If Trim(MyPBS.Fields("PriceasCust6").Value & "") > "" Then
                                CalcCost = CalcMU(Trim(MyPBS.Fields("PriceasCust6").Value & ""), OrigCost, False, MyPart, MyCustP, MyPBS)
                                If CalcCost > 0.0 Then RTFPrice = CalcCost
                            End If
                        End If
                    End If
                End If
                ' Stage two uses the same supplier and cost gates as stage one, but takes
                ' per-level percentages from the Markup record. A cost of 10 with Pc1 = 40 and
                ' TaxOnPile = 1.15 gives 10 × 140 / 100 × 1.15 = 16.1 before MURound.
                If MarkupYN = True And Trim(MUCode) > "" And MyPart.Fields("FixPrice").Value = False Then
                    MyMarkup.Seek("=", MUCode)
                    If MyMarkup.NoMatch = False Then
                        If MyPBS.Fields("MarkupHigherOnly").Value = False Or _
                           newCost >= Val(MyPart.Fields("Currcost").Value & "") Then
                            If MyBus.Fields("CurrCostOnlyPrefSupp").Value = False Or _
                               UCase(Trim(MyPart.Fields("PrefSupp").Value & "")) = UCase(Trim(SuppCode)) Then
                                If MyPBS.Fields("ROUnitQty").Value = False Then
                                    UnitQty = Val(MyPart.Fields("PackSize").Value & "")
                                Else
                                    UnitQty = Val(MyPart.Fields("UnitQty").Value & "")
                                End If
                                OrigCost = newCost
                                If MyPBS.Fields("PackConversion").Value = True And UnitQty > 1.0 Then OrigCost = OrigCost / UnitQty
                                ' TaxPC returns the percentage as text, which is converted to a
                                ' multiplier: "15" gives 1.15.
                                If MyPBS.Fields("GSTIncPrice").Value = True Then
                                    Dim GSTPC As String = TaxPC(MyPart.Fields("TaxCode").Value & "", MyPBS)
                                    TaxOnPile = (100.0 + CDbl(GSTPC)) / 100.0
                                Else
                                    TaxOnPile = 1.0
                                End If
                                ' The markup record's Roundto always applies to price 1. Price
                                ' levels 2 to 6 use it only when RoundPrice2 is set; otherwise
                                ' they are passed "N".
                                Dim RndTo As String = Trim(MyMarkup.Fields("Roundto").Value & "")
                                ' Only positive percentages replace a price, so a level with Pc of
                                ' zero or blank keeps its earlier value.
                                If Val(MyMarkup.Fields("Pc1").Value & "") > 0.0 Then RTAPrice = MURound(OrigCost * (100.0 + Val(MyMarkup.Fields("Pc1").Value & "")) / 100.0 * TaxOnPile, RndTo)
                                If MyPBS.Fields("RoundPrice2").Value = False Then RndTo = "N"
                                If Val(MyMarkup.Fields("Pc2").Value & "") > 0.0 Then RTBPrice = MURound(OrigCost * (100.0 + Val(MyMarkup.Fields("Pc2").Value & "")) / 100.0 * TaxOnPile, RndTo)
                                If Val(MyMarkup.Fields("Pc3").Value & "") > 0.0 Then RTCPrice = MURound(OrigCost * (100.0 + Val(MyMarkup.Fields("Pc3").Value & "")) / 100.0 * TaxOnPile, RndTo)
                                If Val(MyMarkup.Fields("Pc4").Value & "") > 0.0 Then RTDPrice = MURound(OrigCost * (100.0 + Val(MyMarkup.Fields("Pc4").Value & "")) / 100.0 * TaxOnPile, RndTo)
                                If Val(MyMarkup.Fields("Pc5").Value & "") > 0.0 Then RTEPrice = MURound(OrigCost * (100.0 + Val(MyMarkup.Fields("Pc5").Value & "")) / 100.0 * TaxOnPile, RndTo)
                                If Val(MyMarkup.Fields("Pc6").Value & "") > 0.0 Then RTFPrice = MURound(OrigCost * (100.0 + Val(MyMarkup.Fields("Pc6").Value & "")) / 100.0 * TaxOnPile, RndTo)
                            End If
                        End If
                    End If
                End If
                ' Stage three rescales all six stored Product prices by the ratio of the new
                ' per-unit cost to CurrCost. It reads the stored prices, not the stage results, so
                ' it discards whatever stages one and two produced.
                If maintainMargin = True And MyPart.Fields("FixPrice").Value = False Then
                    If MyBus.Fields("CurrCostOnlyPrefSupp").Value = False Or _
                               UCase(Trim(MyPart.Fields("PrefSupp").Value & "")) = UCase(Trim(SuppCode)) Then
                        If MyPBS.Fields("ROUnitQty").Value = False Then
                            UnitQty = Val(MyPart.Fields("PackSize").Value & "")
                        Else
                            UnitQty = Val(MyPart.Fields("UnitQty").Value & "")
                        End If
                        OrigCost = newCost
                        If MyPBS.Fields("PackConversion").Value = True And UnitQty > 1.0 Then OrigCost = OrigCost / UnitQty
                        ' Here rounding takes its numeric step from the site's Info record, not
                        ' from a markup code.
                        Dim RndTo As Single = Val(MySite.Fields("RoundTo").Value & "")
                        ' Unlike the earlier stages, this cost test compares the per-unit OrigCost
                        ' rather than newCost.
                        If MyPBS.Fields("MarkupHigherOnly").Value = False Or _
                            OrigCost >= Val(MyPart.Fields("Currcost").Value & "") Then
                            ' Both costs must be positive before dividing. Otherwise the prices
                            ' from the earlier stages stay as they are.
                            If OrigCost > 0.0 And Val(MyPart.Fields("CurrCost").Value & "") > 0.0 Then
                                ' With CurrCost 8 and OrigCost 10, Rate1 is 1.25, so a Price1 of
                                ' 20 becomes 25 before rounding.
                                Rate1 = OrigCost / Val(MyPart.Fields("CurrCost").Value & "")
                                RTAPrice = Val(MyPart.Fields("Price1").Value & "") * Rate1
                                ' Only price 1 is rounded, and only when it is above 0.5. Levels 2
                                ' to 6 keep the raw product of price and rate.
                                If RTAPrice > 0.5 Then
                                    RTAPrice = Rounding(RTAPrice, RndTo)
                                End If
                                RTBPrice = Val(MyPart.Fields("Price2").Value & "") * Rate1
                                RTCPrice = Val(MyPart.Fields("Price3").Value & "") * Rate1
                                RTDPrice = Val(MyPart.Fields("Price4").Value & "") * Rate1
                                RTEPrice = Val(MyPart.Fields("Price5").Value & "") * Rate1
                                RTFPrice = Val(MyPart.Fields("Price6").Value & "") * Rate1
                            End If
                        End If
                    End If
                End If
                ' Stage four looks up the Group record keyed by the preferred supplier code. It
                ' does not check FixPrice, so it applies even to fixed-price parts as long as
                ' price 1 is positive.
                If MyPBS.Fields("GroupDiscount").Value = True And Trim(MyPart.Fields("PrefSupp").Value & "") > "" And RTAPrice > 0.0 Then
                    MyDisc.Seek("=", Trim(MyPart.Fields("PrefSupp").Value & ""))
                    If MyDisc.NoMatch = False Then
                        ' Each non-blank discount sets the next level down from price 1: a price 1
                        ' of 25 with PriceDisc1 = 10 gives price 2 = 22.5.
                        If Trim(MyDisc.Fields("PriceDisc1").Value & "") > "" Then RTBPrice = RTAPrice * (100.0 - Val(MyDisc.Fields("PriceDisc1").Value & "")) / 100.0
                        If Trim(MyDisc.Fields("PriceDisc2").Value & "") > "" Then RTCPrice = RTAPrice * (100.0 - Val(MyDisc.Fields("PriceDisc2").Value & "")) / 100.0
                        If Trim(MyDisc.Fields("PriceDisc3").Value & "") > "" Then RTDPrice = RTAPrice * (100.0 - Val(MyDisc.Fields("PriceDisc3").Value & "")) / 100.0
                        If Trim(MyDisc.Fields("PriceDisc4").Value & "") > "" Then RTEPrice = RTAPrice * (100.0 - Val(MyDisc.Fields("PriceDisc4").Value & "")) / 100.0
                        If Trim(MyDisc.Fields("PriceDisc5").Value & "") > "" Then RTFPrice = RTAPrice * (100.0 - Val(MyDisc.Fields("PriceDisc5").Value & "")) / 100.0
                    End If
                End If
                ' The Doubles go into the row with default number formatting, so levels no stage
                ' rounded can carry many decimals.
                mData1(2) = RTAPrice
                mData1(3) = RTBPrice
                mData1(4) = RTCPrice
                mData1(5) = RTDPrice
                mData1(6) = RTEPrice
                mData1(7) = RTFPrice
                mData(1) = String.Join("~_", mData1)
            End If
            ' The header row is always present; a data row follows only when the part was found.
            DX = String.Join("~|", mData)
            ' On success, every recordset is closed before the database itself.
            MySite.Close()
            MyPBS.Close()
            MyBus.Close()
            MyCust.Close()
            MyPart.Close()
            MySupp.Close()
            MyCustP.Close()
            MyMarkup.Close()
            MyDisc.Close()
            [MyBase].Close()
            Return DX
        Catch ex As Exception
            ' On failure, the error is logged, closeDB closes the database, and the message is
            ' returned behind "!", the same form callers check for the lock failure.
            PBS.LogError(Me.GetType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod.Name, ex.Message)
            closeDB([MyBase])
            Return "!" & ex.Message
        End Try
    End Function

End Class
