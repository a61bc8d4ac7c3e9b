' Recalculates the six selling prices (and in some modes the current cost) of products in an
' Access pbs.mdb database, opened through DAO. Prices come from up to three rule tables, used in
' this order: Group discounts, PriceLvl discounts and Markup percentages on cost. Each stage runs
' only when its code argument is non-empty, and each opens its own Product recordset. With an
' empty part, every matching product is edited in place and the function returns "Success". With a
' part number, nothing is written: the computed prices for that one product come back as a
' "~_"/"~|" delimited header row and data row. Any exception is logged and returned as "!"
' followed by its message.
#Region "Imports"
Imports System.Web
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System
Imports System.IO.File
Imports System.Data.OleDb
Imports Microsoft.VisualBasic
Imports PeachDataServerSQL.PBS
Imports Microsoft.VisualBasic.CallType
Imports System.Data.SqlClient
Imports System.Math
Imports System.Data.DataTable
Imports System.Data.DataRow
Imports System.Reflection.MethodBase
Imports System.Security.Cryptography
Imports System.Drawing.Printing
Imports System.Drawing
Imports System.Web.Configuration
Imports System.Net.Mail
Imports System.Diagnostics.Trace
Imports System.ServiceModel.DispatchRuntime
Imports System.Web.UI.WebControls
Imports System.Diagnostics.Debug
Imports System.ServiceModel
Imports Microsoft.Office.Interop.Access
Imports System.Text.Encoding

#End Region


Partial Public Class WelriNia
    Inherits QuasaNo.JalneRio
#Region "Declarations"
#End Region
    ''' <summary>
    ''' GrpCode, PLvlCode and markupCode each select one stage, and "(ALL)" means every product. A
    ''' non-zero price replaces the stored Price1 as the base value. A positive cost replaces the
    ''' cost that the markup stage would otherwise pick.
    ''' </summary>
    Friend Function repriceProducts(ByVal dbLocation As String, ByVal GrpCode As String, ByVal PLvlCode As String, ByVal markupCode As String, Optional ByVal part As String = "", Optional ByVal price As Double = 0, Optional ByVal cost As Double = 0) As String
        ' Declared outside the Try so that the Catch block can pass it to closeDB, even when the
        ' failure happens after the database was opened.
        Dim db As DAO.Database = Nothing
        Try
            Dim prdct As DAO.Recordset, sSQL As String, strReturn As String
            sSQL = "" : strReturn = ""
            ' Normalises dbLocation into a folder ending in a backslash. A "." or a "./" prefix is
            ' resolved against the application base folder. For example, "./data/pbs" becomes
            ' BaseDirectory & "data\pbs\".
            If dbLocation = "." Then dbLocation = System.AppDomain.CurrentDomain.BaseDirectory
            If Left(dbLocation, 2) = "./" Then
                dbLocation = System.AppDomain.CurrentDomain.BaseDirectory & Mid(dbLocation, 3, Len(dbLocation) - 2)
                dbLocation = dbLocation.Replace("/", "\")
            End If
            ' A bare name with no backslash has its dots turned into backslashes. Without a dot it
            ' only gets a leading backslash: "pbsvb" becomes "\pbsvb\" after the trailing-slash
            ' step below, and "x.y" becomes "x\y\".
            If dbLocation > "" And InStr(dbLocation, "\") = 0 Then
                If InStr(dbLocation, ".") = 0 Then dbLocation = "\" & dbLocation
                dbLocation = dbLocation.Replace(".", "\")
            End If
            If dbLocation = "" Then dbLocation = "c:\pbsvb"
            If Right(dbLocation, 1) <> "\" Then dbLocation = dbLocation & "\"
            ' Opened non-exclusive and writable, using the class's dbPwd value as the password.
            ' The file name is always pbs.mdb inside the resolved folder.
            db = DBEngine.OpenDatabase(dbLocation & "\pbs.mdb", False, False, ";pwd=" & dbPwd)
            If GrpCode > "" Then
                Dim gRs As DAO.Recordset, grpCode2 As String
                ' Opened on the Group table with the Code index set, because DAO Seek needs a
                ' table-type recordset with an active index. Each product's group row is then
                ' found by Seek rather than by a query.
                gRs = db.OpenRecordset("Group")
                gRs.Index = "Code"
                sSQL = "Select Part,GrpCode,PriceLvl, Markup, Price1,Price2,Price3,Price4,Price5,Price6,AveCost, LastCost,CurrCost from Product"
                ' With no part, the filter is the group code, unless it is "(ALL)". Single quotes
                ' are doubled so that the code stays inside the SQL literal. With a part, only
                ' that part is selected, whatever group it is in.
                If part = "" Then
                    If GrpCode <> "(ALL)" Then sSQL &= " where GrpCode ='" & Strings.Replace(GrpCode, "'", "''") & "'"
                    sSQL &= " Order by Part"
                Else
                    sSQL &= " where part = '" & Strings.Replace(part, "'", "''") & "'"
                End If
                prdct = db.OpenRecordset(sSQL)
                ' Guards MoveFirst, which raises an error on an empty recordset. When no product
                ' matches, the stage skips straight to closing its recordsets.
                If prdct.RecordCount > 0 Then
                    prdct.MoveFirst()
                    Do While Not prdct.EOF
                        ' In single-part mode the caller's group code is used instead of the
                        ' product's own GrpCode. This lets a caller preview that part's prices
                        ' under a different group.
                        If part > "" Then
                            grpCode2 = Trim(GrpCode)
                        Else
                            grpCode2 = Trim(prdct.Fields("GrpCode").Value & "")
                        End If
                        If grpCode2 > "" Then
                            ' Products whose group code is blank, or missing from the Group table,
                            ' are passed over unchanged.
                            gRs.Seek("=", grpCode2)
                            If Not gRs.NoMatch Then
                                Dim prc1 As Double, prc2, prc3, prc4, prc5, prc6, CurrCost, lastCost, AveCost As Double
                                ' Price1 is the base price and is never derived from the group
                                ' row. Prices 2 to 6 keep their stored values unless the matching
                                ' PriceDisc column is non-zero.
                                If price = 0 Then prc1 = Val(prdct.Fields("Price1").Value & "") Else prc1 = price
                                prc2 = Val(prdct.Fields("Price2").Value & "")
                                prc3 = Val(prdct.Fields("Price3").Value & "")
                                prc4 = Val(prdct.Fields("Price4").Value & "")
                                prc5 = Val(prdct.Fields("Price5").Value & "")
                                prc6 = Val(prdct.Fields("Price6").Value & "")
                                CurrCost = Val(prdct.Fields("CurrCost").Value & "")
                                lastCost = Val(prdct.Fields("LastCost").Value & "")
                                AveCost = Val(prdct.Fields("AveCost").Value & "")
                                ' Each non-zero PriceDiscN is a percentage off Price1. For
                                ' example, Price1 200 with PriceDisc1 10 gives Price2 = 200 * 90 /
                                ' 100 = 180. Prices in this stage are not rounded and no old
                                ' prices are saved.
                                If Val(gRs.Fields("PriceDisc1").Value & "") <> 0 Then prc2 = prc1 * (100 - Val(gRs.Fields("PriceDisc1").Value & "")) / 100
                                If Val(gRs.Fields("PriceDisc2").Value & "") <> 0 Then prc3 = prc1 * (100 - Val(gRs.Fields("PriceDisc2").Value & "")) / 100
                                If Val(gRs.Fields("PriceDisc3").Value & "") <> 0 Then prc4 = prc1 * (100 - Val(gRs.Fields("PriceDisc3").Value & "")) / 100
                                If Val(gRs.Fields("PriceDisc4").Value & "") <> 0 Then prc5 = prc1 * (100 - Val(gRs.Fields("PriceDisc4").Value & "")) / 100
                                If Val(gRs.Fields("PriceDisc5").Value & "") <> 0 Then prc6 = prc1 * (100 - Val(gRs.Fields("PriceDisc5").Value & "")) / 100
                                ' In single-part mode the first row found is formatted and the
                                ' loop ends without editing anything. Field names form the header
                                ' row, "~|" separates it from the data row, and each row begins
                                ' with "1".
                                If part > "" Then
                                    strReturn = "1~_Part~_GrpCode~_Price1~_Price2~_Price3~_Price4~_Price5~_Price6"
                                    strReturn &= "~|"
                                    strReturn &= "1"
                                    strReturn &= "~_" & prdct.Fields("Part").Value + "~_" + GrpCode
                                    strReturn &= "~_" & Trim(Str(prc1) & "")
                                    strReturn &= "~_" & Trim(Str(prc2) & "")
                                    strReturn &= "~_" & Trim(Str(prc3) & "")
                                    strReturn &= "~_" & Trim(Str(prc4) & "")
                                    strReturn &= "~_" & Trim(Str(prc5) & "")
                                    strReturn &= "~_" & Trim(Str(prc6) & "")
                                    Exit Do
                                Else
                                    ' EditRec and UpdateRec wrap the write of the six recalculated
                                    ' prices for each product in bulk mode.
                                    EditRec(prdct)
                                    prdct.Fields("Price1").Value = prc1
                                    prdct.Fields("Price2").Value = prc2
                                    prdct.Fields("Price3").Value = prc3
                                    prdct.Fields("Price4").Value = prc4
                                    prdct.Fields("Price5").Value = prc5
                                    prdct.Fields("Price6").Value = prc6
                                    UpdateRec(prdct)
                                End If
                            End If
                        End If
                        prdct.MoveNext()
                    Loop
                End If
                ' Both recordsets are closed here, so the later stages reopen Product and read its
                ' rows again after this stage's edits.
                prdct.Close()
                gRs.Close()
            End If
            If PLvlCode > "" Then
                Dim prc1 As Double, prc2, prc3, prc4, prc5, prc6, CurrCost, lastCost, AveCost As Double
                Dim bus As DAO.Recordset, MultiPlvl As Boolean, prvlRs As DAO.Recordset, plvlCode2 As String
                Dim TaxRateG As Single, costIncPrice As Boolean, PbsDate As Date, roundPrice As Boolean
                ' System-wide settings are read from the first row of Info, PbsInfo and BusInfo.
                ' MultiPlvl decides how price levels are keyed.
                bus = db.OpenRecordset("Select PbsDate,MultiPlvl,TaxRateG,GSTIncPrice,RoundPrice2 from Info,PbsInfo,BusInfo")
                bus.MoveFirst()
                costIncPrice = bus.Fields("GSTIncPrice").Value : TaxRateG = Val(bus.Fields("TaxRateG").Value & "")
                MultiPlvl = bus.Fields("MultiPlvl").Value : PbsDate = bus.Fields("PbsDate").Value
                roundPrice = bus.Fields("RoundPrice2").Value
                bus.Close()
                prvlRs = db.OpenRecordset("PriceLvl")
                ' With multiple price levels per supplier, PriceLvl rows are keyed by supplier and
                ' level code. Otherwise they are keyed by level code alone, and the Seek calls
                ' below follow the same choice.
                If MultiPlvl Then prvlRs.Index = "SuppCode" Else prvlRs.Index = "Code"
                sSQL = "Select Part,GrpCode,PriceLvl, Markup, Price1,Price2,Price3,Price4,Price5,Price6,AveCost, LastCost,CurrCost"
                sSQL &= ",TaxCode,FixPrice,OldPrice1,OldPrice2,OldPrice3,OldPrice4,OldPrice5,OldPrice6,PriceUpdated,PrefSupp from Product"
                If part = "" Then
                    If PLvlCode <> "(ALL)" Then sSQL &= " where PriceLvl ='" & Strings.Replace(PLvlCode, "'", "''") & "'"
                    sSQL &= " Order by Part"
                Else
                    sSQL &= " where part = '" & Strings.Replace(part, "'", "''") & "'"
                End If
                prdct = db.OpenRecordset(sSQL)
                If prdct.RecordCount > 0 Then
                    prdct.MoveFirst()
                    Do While Not prdct.EOF
                        If part > "" Then
                            plvlCode2 = Trim(PLvlCode)
                        Else
                            plvlCode2 = Trim(prdct.Fields("PriceLvl").Value & "")
                        End If
                        If plvlCode2 > "" Then
                            If MultiPlvl Then
                                ' The product's preferred supplier is paired with the level code.
                                ' A product with no PrefSupp seeks with an empty supplier value.
                                prvlRs.Seek("=", Trim(prdct.Fields("PrefSupp").Value & ""), plvlCode2)
                            Else
                                prvlRs.Seek("=", plvlCode2)
                            End If
                            If Not prvlRs.NoMatch Then
                                If price = 0 Then prc1 = Val(prdct.Fields("Price1").Value & "") Else prc1 = price
                                prc2 = Val(prdct.Fields("Price2").Value & "")
                                prc3 = Val(prdct.Fields("Price3").Value & "")
                                prc4 = Val(prdct.Fields("Price4").Value & "")
                                prc5 = Val(prdct.Fields("Price5").Value & "")
                                prc6 = Val(prdct.Fields("Price6").Value & "")
                                CurrCost = Val(prdct.Fields("CurrCost").Value & "")
                                lastCost = Val(prdct.Fields("LastCost").Value & "")
                                AveCost = Val(prdct.Fields("AveCost").Value & "")
                                ' Only products with TaxCode "G" pass the general tax rate to
                                ' CalcTaxPrice. Every other product passes zero.
                                Dim taxRate As Single = 0.0#
                                If Trim(prdct.Fields("TaxCode").Value & "") = "G" Then taxRate = TaxRateG
                                ' Each non-zero PriceDiscN is handed to CalcTaxPrice as trimmed
                                ' text, together with Price1 and the tax rate. A non-zero CostDisc
                                ' in the same way replaces CurrCost with a value derived from
                                ' Price1.
                                If Val(prvlRs.Fields("PriceDisc1").Value & "") <> 0 Then prc2 = CalcTaxPrice(prc1, Trim(prvlRs.Fields("PriceDisc1").Value & ""), taxRate)
                                If Val(prvlRs.Fields("PriceDisc2").Value & "") <> 0 Then prc3 = CalcTaxPrice(prc1, Trim(prvlRs.Fields("PriceDisc2").Value & ""), taxRate)
                                If Val(prvlRs.Fields("PriceDisc3").Value & "") <> 0 Then prc4 = CalcTaxPrice(prc1, Trim(prvlRs.Fields("PriceDisc3").Value & ""), taxRate)
                                If Val(prvlRs.Fields("PriceDisc4").Value & "") <> 0 Then prc5 = CalcTaxPrice(prc1, Trim(prvlRs.Fields("PriceDisc4").Value & ""), taxRate)
                                If Val(prvlRs.Fields("PriceDisc5").Value & "") <> 0 Then prc6 = CalcTaxPrice(prc1, Trim(prvlRs.Fields("PriceDisc5").Value & ""), taxRate)
                                If Val(prvlRs.Fields("CostDisc").Value & "") <> 0 Then CurrCost = CalcTaxPrice(prc1, Trim(prvlRs.Fields("CostDisc").Value & ""), taxRate)
                                ' As in the group stage, single-part mode builds the return string
                                ' from the first matching row and stops. This header adds CurrCost
                                ' as a seventh value after the six prices.
                                If part > "" Then
                                    strReturn = "1~_Part~_PriceLvl~_Price1~_Price2~_Price3~_Price4~_Price5~_Price6~_CurrCost"
                                    strReturn &= "~|"
                                    strReturn &= "1"
                                    strReturn &= "~_" & prdct.Fields("Part").Value & "~_" & PLvlCode
                                    strReturn &= "~_" & Trim(Str(prc1) & "")
                                    strReturn &= "~_" & Trim(Str(prc2) & "")
                                    strReturn &= "~_" & Trim(Str(prc3) & "")
                                    strReturn &= "~_" & Trim(Str(prc4) & "")
                                    strReturn &= "~_" & Trim(Str(prc5) & "")
                                    strReturn &= "~_" & Trim(Str(prc6) & "")
                                    strReturn &= "~_" & Str(CurrCost)
                                    Exit Do
                                Else
                                    ' In bulk mode the six prices pass through Rounding with 0.01
                                    ' before they are stored. CurrCost is written as computed.
                                    EditRec(prdct)
                                    prdct.Fields("Price1").Value = Rounding(prc1, 0.01)
                                    prdct.Fields("Price2").Value = Rounding(prc2, 0.01)
                                    prdct.Fields("Price3").Value = Rounding(prc3, 0.01)
                                    prdct.Fields("Price4").Value = Rounding(prc4, 0.01)
                                    prdct.Fields("Price5").Value = Rounding(prc5, 0.01)
                                    prdct.Fields("Price6").Value = Rounding(prc6, 0.01)
                                    prdct.Fields("CurrCost").Value = CurrCost
                                    UpdateRec(prdct)
                                End If
                            End If
                        End If
                        prdct.MoveNext()
                    Loop
                End If
                prdct.Close()
                prvlRs.Close()
            End If
            ' The markup stage is the only one that saves the previous prices and stamps
            ' PriceUpdated. It builds prices from cost, not from Price1.
            If markupCode > "" Then ' update markup 
                Dim mRs As DAO.Recordset
                mRs = db.OpenRecordset("Markup")
                mRs.Index = "Code"
                Dim taxRate As Single = 0.0#, TaxFactor As Single = 1.0, TaxRateG As Single, bus As DAO.Recordset
                Dim prc1 As Double, prc2, prc3, prc4, prc5, prc6, CurrCost, lastCost, AveCost As Double, cost2 As Double, roundPrice As Boolean
                ' MarkupCurrentCost and MarkupHigherOnly are system settings read below, and they
                ' change which cost is used and whether prices may fall.
                Dim MarkupCurrentCost, MarkupHigherOnly As Boolean, costIncPrice As Boolean, roundTo As String
                bus = db.OpenRecordset("Select PbsDate,MarkupCurrentCost,MarkupHigherOnly,TaxRateG,GSTIncPrice,RoundPrice2 from Info,PbsInfo,BusInfo")
                bus.MoveFirst()
                costIncPrice = bus.Fields("GSTIncPrice").Value : TaxRateG = Val(bus.Fields("TaxRateG").Value & "")
                Dim PbsDate As Date = bus.Fields("PbsDate").Value
                MarkupCurrentCost = bus.Fields("MarkupCurrentCost").Value
                MarkupHigherOnly = bus.Fields("MarkupHigherOnly").Value
                roundPrice = bus.Fields("RoundPrice2").Value
                bus.Close()
                sSQL = "Select Part,GrpCode,PriceLvl, Markup, Price1,Price2,Price3,Price4,Price5,Price6,AveCost, LastCost,CurrCost"
                sSQL &= ",TaxCode,FixPrice,OldPrice1,OldPrice2,OldPrice3,OldPrice4,OldPrice5,OldPrice6,PriceUpdated from Product"
                If part = "" Then
                    If markupCode <> "(ALL)" Then sSQL &= " where Markup ='" & Strings.Replace(markupCode, "'", "''") & "'"
                    sSQL &= " Order by Part"
                Else
                    sSQL &= " where part = '" & Strings.Replace(part, "'", "''") & "'"
                End If
                prdct = db.OpenRecordset(sSQL)
                If prdct.RecordCount > 0 Then
                    prdct.MoveFirst()
                    Do While Not prdct.EOF
                        Dim markupCode2 As String
                        If part > "" Then
                            markupCode2 = Trim(markupCode)
                        Else
                            ' In single-part mode the caller's markup code overrides the product's
                            ' own Markup field, as the other stages do with their codes.
                            markupCode2 = Trim(prdct.Fields("Markup").Value & "")
                        End If
                        If markupCode2 > "" Then
                            mRs.Seek("=", markupCode2)
                            If Not mRs.NoMatch Then
                                If price = 0 Then prc1 = Val(prdct.Fields("Price1").Value & "") Else prc1 = price
                                prc2 = Val(prdct.Fields("Price2").Value & "")
                                prc3 = Val(prdct.Fields("Price3").Value & "")
                                prc4 = Val(prdct.Fields("Price4").Value & "")
                                prc5 = Val(prdct.Fields("Price5").Value & "")
                                prc6 = Val(prdct.Fields("Price6").Value & "")
                                CurrCost = Val(prdct.Fields("CurrCost").Value & "")
                                lastCost = Val(prdct.Fields("LastCost").Value & "")
                                AveCost = Val(prdct.Fields("AveCost").Value & "")
                                ' By default the highest of LastCost, AveCost and CurrCost is
                                ' used. For example, costs 8, 9 and 10 give cost2 = 10.
                                ' MarkupCurrentCost forces CurrCost instead, and a positive cost
                                ' argument overrides both.
                                cost2 = Val(prdct.Fields("lastCost").Value & "")
                                If Val(prdct.Fields("AveCost").Value & "") > cost2 Then cost2 = Val(prdct.Fields("AveCost").Value & "")
                                If Val(prdct.Fields("CurrCost").Value & "") > cost2 Then cost2 = Val(prdct.Fields("CurrCost").Value & "")
                                If MarkupCurrentCost Then
                                    cost2 = Val(prdct.Fields("CurrCost").Value & "")
                                End If
                                If cost > 0 Then cost2 = cost
                                ' When stored costs include tax, products with TaxCode "G" scale
                                ' the marked-up cost by (100 + rate) / 100. For example, a rate of
                                ' 15 gives a TaxFactor of 1.15, and every other case uses 1.
                                If costIncPrice Then  'cost in Dbase tax inclusive, strip out tax for price comparison
                                    If Trim(prdct.Fields("TaxCode").Value & "") = "G" Then
                                        TaxFactor = (100 + TaxRateG) / 100
                                    Else
                                        TaxFactor = 1
                                    End If
                                Else
                                    TaxFactor = 1
                                End If
                                ' Products flagged FixPrice skip all of the remaining steps. They
                                ' are neither repriced nor returned in single-part mode.
                                If prdct.Fields("FixPrice").Value = False Then
                                    roundTo = Trim(mRs.Fields("RoundTo").Value & "")
                                    ' Each non-zero PcN percentage, with a positive cost, builds a
                                    ' price through MURound with the markup row's RoundTo code.
                                    ' For example, cost2 10, Pc1 50 and TaxFactor 1.15 give 10 *
                                    ' 150 / 100 * 1.15 = 17.25 before MURound. A zero percentage
                                    ' or zero cost keeps the existing price.
                                    If Val(mRs.Fields("Pc1").Value & "") <> 0 And cost2 > 0 Then prc1 = MURound(cost2 * (100 + Val(mRs.Fields("Pc1").Value & "")) / 100 * TaxFactor, roundTo)
                                    ' This runs after Price1 is computed. When the RoundPrice2
                                    ' setting is off, Prices 2 to 6 use "N" instead of the
                                    ' configured code, unless that code is "D". Price1 always uses
                                    ' the configured code.
                                    If Not roundPrice Then If roundTo <> "D" Then roundTo = "N"
                                    If Val(mRs.Fields("Pc2").Value & "") <> 0 And cost2 > 0 Then prc2 = MURound(cost2 * (100 + Val(mRs.Fields("Pc2").Value & "")) / 100 * TaxFactor, roundTo)
                                    If Val(mRs.Fields("Pc3").Value & "") <> 0 And cost2 > 0 Then prc3 = MURound(cost2 * (100 + Val(mRs.Fields("Pc3").Value & "")) / 100 * TaxFactor, roundTo)
                                    If Val(mRs.Fields("Pc4").Value & "") <> 0 And cost2 > 0 Then prc4 = MURound(cost2 * (100 + Val(mRs.Fields("Pc4").Value & "")) / 100 * TaxFactor, roundTo)
                                    If Val(mRs.Fields("Pc5").Value & "") <> 0 And cost2 > 0 Then prc5 = MURound(cost2 * (100 + Val(mRs.Fields("Pc5").Value & "")) / 100 * TaxFactor, roundTo)
                                    If Val(mRs.Fields("Pc6").Value & "") <> 0 And cost2 > 0 Then prc6 = MURound(cost2 * (100 + Val(mRs.Fields("Pc6").Value & "")) / 100 * TaxFactor, roundTo)
                                    ' With MarkupHigherOnly set, each price is compared with the
                                    ' stored value and keeps the larger of the two. A markup can
                                    ' then raise prices but never lower them.
                                    If MarkupHigherOnly Then
                                        prc1 = Math.Max(prc1, Val(prdct.Fields("Price1").Value & ""))
                                        prc2 = Math.Max(prc2, Val(prdct.Fields("Price2").Value & ""))
                                        prc3 = Math.Max(prc3, Val(prdct.Fields("Price3").Value & ""))
                                        prc4 = Math.Max(prc4, Val(prdct.Fields("Price4").Value & ""))
                                        prc5 = Math.Max(prc5, Val(prdct.Fields("Price5").Value & ""))
                                        prc6 = Math.Max(prc6, Val(prdct.Fields("Price6").Value & ""))
                                    End If
                                    ' In single-part mode the returned CurrCost is the product's
                                    ' stored value, because this stage never changes cost.
                                    If part > "" Then
                                        strReturn = "1~_Part~_Markup~_Price1~_Price2~_Price3~_Price4~_Price5~_Price6~_CurrCost"
                                        strReturn &= "~|"
                                        strReturn &= "1"
                                        strReturn &= "~_" & prdct.Fields("Part").Value & "~_" & markupCode
                                        strReturn &= "~_" & Trim(Str(prc1) & "")
                                        strReturn &= "~_" & Trim(Str(prc2) & "")
                                        strReturn &= "~_" & Trim(Str(prc3) & "")
                                        strReturn &= "~_" & Trim(Str(prc4) & "")
                                        strReturn &= "~_" & Trim(Str(prc5) & "")
                                        strReturn &= "~_" & Trim(Str(prc6) & "")
                                        strReturn &= "~_" & Trim(Str(CurrCost) & "")
                                        Exit Do
                                    Else
                                        EditRec(prdct)
                                        ' The current stored prices are copied into OldPrice1 to
                                        ' OldPrice6 before they are overwritten, so the previous
                                        ' values survive the update.
                                        prdct.Fields("oldPrice1").Value = Val(prdct.Fields("price1").Value & "")
                                        prdct.Fields("oldPrice2").Value = Val(prdct.Fields("price2").Value & "")
                                        prdct.Fields("oldPrice3").Value = Val(prdct.Fields("price3").Value & "")
                                        prdct.Fields("oldPrice4").Value = Val(prdct.Fields("price4").Value & "")
                                        prdct.Fields("oldPrice5").Value = Val(prdct.Fields("price5").Value & "")
                                        prdct.Fields("oldPrice6").Value = Val(prdct.Fields("price6").Value & "")
                                        prdct.Fields("Price1").Value = prc1
                                        prdct.Fields("Price2").Value = prc2
                                        prdct.Fields("Price3").Value = prc3
                                        prdct.Fields("Price4").Value = prc4
                                        prdct.Fields("Price5").Value = prc5
                                        prdct.Fields("Price6").Value = prc6
                                        prdct.Fields("CurrCost").Value = CurrCost
                                        ' Price1 has already been overwritten, so this reads the
                                        ' new price and raises it to a multiple of 0.05. For
                                        ' example, 17.23 becomes Int(17.279 * 20) / 20 = 345 / 20
                                        ' = 17.25.
                                        Dim chkpc As Double = Int((Val(prdct.Fields("price1").Value & "") + 0.049) * 20) / 20
                                        ' PriceUpdated is set to the system date only when the
                                        ' rounded new Price1 differs from the old Price1 by at
                                        ' least 0.05. For example, an old price of 17.00 against
                                        ' 17.25 is stamped.
                                        If Abs(Val(chkpc) - (prdct.Fields("oldPrice1").Value & "")) >= 0.05 Then prdct.Fields("PriceUpdated").Value = PbsDate
                                        UpdateRec(prdct)
                                    End If
                                End If
                            End If
                        End If
                        prdct.MoveNext()
                    Loop
                End If
                prdct.Close()
                mRs.Close()
            End If
            db.Close()
            ' In single-part mode the last stage that found the part decides the result. Any other
            ' outcome, including no matching products, gives "Success".
            If strReturn > "" Then
                repriceProducts = strReturn
            Else
                repriceProducts = "Success"
            End If
        Catch ex As Exception
            ' Errors are logged with the class and method name. The "!" prefix marks the return
            ' value as an error message for the caller, and the database is closed through closeDB
            ' because the Try block's own Close may not have run.
            LogError(Me.GetType.Name & " : " & GetCurrentMethod.Name, ex.Message)
            repriceProducts = "!" & ex.Message
            closeDB(db)
        End Try
    End Function
End Class
