' Computes up to six sell prices for one part from a cost, using settings read through DAO from
' the PBS.Mdb Access database in a given folder. The prices go through stages applied in a fixed
' order: a supplied price 1, formula prices, markup percentages, group discounts and price-level
' discounts. A later stage overwrites any price an earlier stage set. The result is a header
' record and one data record, joined into a delimited string. Errors are logged and returned as
' text starting with "!".
Imports System.Web.Services.Protocols
Imports System.Web.Services
Imports PeachDataServerSQL.WelriNia
Imports System.Reflection

Partial Public Class WelriNia
    Inherits QuasaNo.JalneRio

    ''' <summary>
    ''' Each stage runs only when its flag argument or database setting asks for it. CalcNewPartMU,
    ''' MURound, TaxPC and Rounding supply the formula, rounding and tax arithmetic.
    ''' </summary>
    Friend Function getCalculatedPricesDX(ByVal srchPart As String, ByVal newCost As Double, ByVal MUCode As String, ByVal MarkupYN As Boolean, ByVal RCTC As Boolean, ByVal PriceDisc As Boolean, ByVal PriceA As Double, ByVal GrpCode As String, ByVal SubGroup As String, ByVal PriceLvl As String, ByVal SuppCode As String, ByVal WHArea As String, ByVal DBLocation As String) As String
        Dim PartData As String = ""
        Dim Pric1Val As Double = 0
        Dim Pric2Val As Double = 0
        Dim Pric3Val As Double = 0
        Dim Pric4Val As Double = 0
        Dim Pric5Val As Double = 0
        Dim Pric6Val As Double = 0
        Dim CcParity As Double = 0
        Dim CcFactor As Double = 1
        Dim CcCost As Double = 0
        Dim CcPC As Single = 1
        Dim CcAdd As Single = 0
        Dim db As Microsoft.Office.Interop.Access.Dao.Database = Nothing
        Try
            ' A path starting with "./" is resolved against the application base directory, and
            ' its slashes become backslashes. For example, "./data/shop" becomes
            ' "<base>data\shop".
            If Left(DBLocation, 2) = "./" Then
                DBLocation = AppDomain.CurrentDomain.BaseDirectory & Mid(DBLocation, 3, Len(DBLocation) - 2)
                DBLocation = DBLocation.Replace("/", "\")
            End If
            Dim dBInfo, dbPBSInfo, dbBusInfo, dbProduct, dbCustPrice, dbSupplier, dbCustomer, dbMarkup, dbGroup, dbPriceLvl As Microsoft.Office.Interop.Access.Dao.Recordset

            ' A location without backslashes is read as dot-separated folders, and each dot
            ' becomes a backslash. A value with no dot at all only gets a leading backslash.
            If DBLocation > "" And InStr(DBLocation, "\") = 0 Then
                If InStr(DBLocation, ".") = 0 Then DBLocation = "\" & DBLocation
                For x = 1 To Len(DBLocation)
                    If Mid(DBLocation, x, 1) = "." Then Mid$(DBLocation, x, 1) = "\"
                Next
            End If
            If DBLocation = "" Then DBLocation = "c:\pbsvb"
            ' The database is opened non-exclusive and read-only, with dbPwd as the password in
            ' the connect string.
            db = DBEngine.OpenDatabase(DBLocation & "\PBS.Mdb", False, True, ";pwd=" & dbPwd)
            dBInfo = db.OpenRecordset("Info")
            dbPBSInfo = db.OpenRecordset("PBSInfo")
            dbBusInfo = db.OpenRecordset("BusInfo")
            dbProduct = db.OpenRecordset("Product")
            ' Seek only works once an Index is set on a table-type recordset. Each table used with
            ' Seek below gets its index here.
            dbProduct.Index = "Part"
            dbCustomer = db.OpenRecordset("Customer")
            dbCustomer.Index = "CustCode"
            dbSupplier = db.OpenRecordset("Supplier")
            dbSupplier.Index = "SuppCode"
            dbCustPrice = db.OpenRecordset("CustPrce")
            dbCustPrice.Index = "CustGrp"
            dbMarkup = db.OpenRecordset("Markup")
            dbMarkup.Index = "Code"
            dbGroup = db.OpenRecordset("Group")
            dbGroup.Index = "Code"
            dbPriceLvl = db.OpenRecordset("PriceLvl")
            dbPriceLvl.Index = "Code"
            ' The header record lists ten slots, the last one empty, joined with "~_".
            ' PartBatch(1) later holds the data record, and the two records are joined with "~|".
            Dim PartBatch(1) As Object
            Dim PDetails(9) As Object
            PDetails(0) = "recordcount"
            PDetails(1) = "part"
            PDetails(2) = "price1"
            PDetails(3) = "price2"
            PDetails(4) = "price3"
            PDetails(5) = "price4"
            PDetails(6) = "price5"
            PDetails(7) = "price6"
            PDetails(8) = "uid"
            PartBatch(0) = String.Join("~_", PDetails)
            ' The data record starts with count 1 and the part code. Slots 2 to 7 are filled with
            ' the final prices at the end.
            PDetails(0) = 1
            PDetails(1) = srchPart
            Pric1Val = 0
            ' A non-zero PriceA is the starting price 1. Every other price starts at 0.
            If PriceA <> 0 Then Pric1Val = PriceA
            Pric2Val = 0
            Pric3Val = 0
            Pric4Val = 0
            Pric5Val = 0
            Pric6Val = 0
            ' When RCTC is set, each non-blank price formula in PBSInfo is evaluated on newCost.
            ' Only a positive result replaces a price.
            If RCTC = True Then
                CcFactor = 1
                CcCost = newCost
                If Trim(dbPBSInfo.Fields("PriceasRetail").Value & "") > "" Then
                    CcParity = CalcNewPartMU(Trim(dbPBSInfo.Fields("PriceasRetail").Value & ""), CcCost, True, GrpCode, SubGroup, dbCustPrice, dbPBSInfo)
                    ' When PriceLvl2 is set, the retail price goes to price 2 and the trade price
                    ' to price 3, instead of prices 1 and 2.
                    If dBInfo.Fields("PriceLvl2").Value = True Then
                        If CcParity > 0 Then Pric2Val = CcParity
                    Else
                        If CcParity > 0 Then Pric1Val = CcParity
                    End If
                End If
                If Trim(dbPBSInfo.Fields("PriceasTrade").Value & "") > "" Then
                    CcParity = CalcNewPartMU(Trim(dbPBSInfo.Fields("PriceasTrade").Value & ""), CcCost, False, GrpCode, SubGroup, dbCustPrice, dbPBSInfo)
                    If dBInfo.Fields("PriceLvl2").Value = True Then
                        If CcParity > 0 Then Pric3Val = CcParity
                    Else
                        If CcParity > 0 Then Pric2Val = CcParity
                    End If
                End If
                ' The Cust3 result is applied after the trade result, so a positive Cust3 value
                ' overwrites a trade price placed in price 3.
                If Trim(dbPBSInfo.Fields("PriceasCust3").Value & "") > "" Then
                    CcParity = CalcNewPartMU(Trim(dbPBSInfo.Fields("PriceasCust3").Value & ""), CcCost, False, GrpCode, SubGroup, dbCustPrice, dbPBSInfo)
                    If CcParity > 0 Then Pric3Val = CcParity
                End If
                If Trim(dbPBSInfo.Fields("PriceasCust4").Value & "") > "" Then
                    CcParity = CalcNewPartMU(Trim(dbPBSInfo.Fields("PriceasCust4").Value & ""), CcCost, False, GrpCode, SubGroup, dbCustPrice, dbPBSInfo)
                    If CcParity > 0 Then Pric4Val = CcParity
                End If
                If Trim(dbPBSInfo.Fields("PriceasCust5").Value & "") > "" Then
                    CcParity = CalcNewPartMU(Trim(dbPBSInfo.Fields("PriceasCust5").Value & ""), CcCost, False, GrpCode, SubGroup, dbCustPrice, dbPBSInfo)
                    If CcParity > 0 Then Pric5Val = CcParity
                End If
                If Trim(dbPBSInfo.Fields("PriceasCust6").Value & "") > "" Then
                    CcParity = CalcNewPartMU(Trim(dbPBSInfo.Fields("PriceasCust6").Value & ""), CcCost, False, GrpCode, SubGroup, dbCustPrice, dbPBSInfo)
                    If CcParity > 0 Then Pric6Val = CcParity
                End If
            End If
            ' Markup percentages apply only when the code is found in the Markup table. Each
            ' positive Pc1 to Pc6 replaces its price.
            If MarkupYN = True And Trim(MUCode) > "" Then
                dbMarkup.Seek("=", MUCode)
                If dbMarkup.NoMatch = False Then
                CcFactor = 1
                CcCost = newCost
                ' For tax-inclusive pricing, the factor comes from the product's TaxCode, or from
                ' "G" when the part is not in the Product table. A 10 percent tax gives a factor
                ' of 1.1.
                If dbPBSInfo.Fields("GSTIncPrice").Value = True Then
                    dbProduct.Seek("=", srchPart)
                    Dim GSTAmount As String = TaxPC(If(dbProduct.NoMatch, "G", dbProduct.Fields("TaxCode").Value & ""), dbPBSInfo)
                    CcPC = (100 + CDbl(GSTAmount)) / 100
                Else
                    CcPC = 1
                End If
                Dim rTo As String = dbMarkup.Fields("Roundto").Value & ""
                If Val(dbMarkup.Fields("Pc1").Value & "") > 0 Then
                    ' Example: cost 10, Pc1 50 and factor 1.1 give 10 × 150 / 100 × 1.1 = 16.5.
                    ' That value is then passed to MURound with the table's Roundto.
                    Pric1Val = MURound(CcCost * (100 + Val(dbMarkup.Fields("Pc1").Value & "")) / 100 * CcPC, rTo)
                End If
                ' When RoundPrice2 is off, prices 2 to 6 are rounded with "N" instead of the
                ' table's Roundto. Price 1 keeps the table setting.
                If dbPBSInfo.Fields("RoundPrice2").Value = False Then rTo = "N"
                If Val(dbMarkup.Fields("Pc2").Value & "") > 0 Then
                    Pric2Val = MURound(CcCost * (100 + Val(dbMarkup.Fields("Pc2").Value & "")) / 100 * CcPC, rTo)
                End If
                If Val(dbMarkup.Fields("Pc3").Value & "") > 0 Then
                    Pric3Val = MURound(CcCost * (100 + Val(dbMarkup.Fields("Pc3").Value & "")) / 100 * CcPC, rTo)
                End If
                If Val(dbMarkup.Fields("Pc4").Value & "") > 0 Then
                    Pric4Val = MURound(CcCost * (100 + Val(dbMarkup.Fields("Pc4").Value & "")) / 100 * CcPC, rTo)
                End If
                If Val(dbMarkup.Fields("Pc5").Value & "") > 0 Then
                    Pric5Val = MURound(CcCost * (100 + Val(dbMarkup.Fields("Pc5").Value & "")) / 100 * CcPC, rTo)
                End If
                If Val(dbMarkup.Fields("Pc6").Value & "") > 0 Then
                    Pric6Val = MURound(CcCost * (100 + Val(dbMarkup.Fields("Pc6").Value & "")) / 100 * CcPC, rTo)
                End If
                End If
            End If
            ' The group discount derives prices 2 to 6 from price 1. It needs the setting on, a
            ' group code and a positive price 1.
            If dbPBSInfo.Fields("GroupDiscount").Value = True And GrpCode > "" And Pric1Val > 0 Then
                dbGroup.Seek("=", GrpCode)
                If dbGroup.NoMatch = False Then
                    ' Example: price 1 of 100 and PriceDisc1 of 15 give price 2 as 100 × 85 / 100
                    ' = 85. No rounding is applied at this stage.
                    If Trim(dbGroup.Fields("PriceDisc1").Value & "") > "" Then Pric2Val = Pric1Val * (100 - Val(dbGroup.Fields("PriceDisc1").Value & "")) / 100
                    If Trim(dbGroup.Fields("PriceDisc2").Value & "") > "" Then Pric3Val = Pric1Val * (100 - Val(dbGroup.Fields("PriceDisc2").Value & "")) / 100
                    If Trim(dbGroup.Fields("PriceDisc3").Value & "") > "" Then Pric4Val = Pric1Val * (100 - Val(dbGroup.Fields("PriceDisc3").Value & "")) / 100
                    If Trim(dbGroup.Fields("PriceDisc4").Value & "") > "" Then Pric5Val = Pric1Val * (100 - Val(dbGroup.Fields("PriceDisc4").Value & "")) / 100
                    If Trim(dbGroup.Fields("PriceDisc5").Value & "") > "" Then Pric6Val = Pric1Val * (100 - Val(dbGroup.Fields("PriceDisc5").Value & "")) / 100
                End If
            End If
            If PriceDisc = True Then
                ' With MultiPlvl the price-level table is searched on supplier plus level, through
                ' the SuppCode index. Otherwise it is searched on level alone, through the Code
                ' index. The index must be set before Seek.
                If dbPBSInfo.Fields("MultiPlvl").Value = True Then
                    dbPriceLvl.Index = "SuppCode"
                Else
                    dbPriceLvl.Index = "Code"
                End If
                If PriceLvl > "" Then
                    If dbPBSInfo.Fields("MultiPlvl").Value = True Then
                        dbPriceLvl.Seek("=", SuppCode, PriceLvl)
                    Else
                        dbPriceLvl.Seek("=", PriceLvl)
                    End If
                    If dbPriceLvl.NoMatch = False Then
                        ' Every price-level discount is taken from the current price 1,
                        ' overwriting any group discount results.
                        CcParity = Pric1Val
                        Dim GSTAmt As String = TaxPC("G", dbPBSInfo)
                        ' Val reads the leading number, and a trailing "+" adds tax while a
                        ' trailing "-" removes it. Example: "10+" with 10 percent tax on price 1
                        ' of 100 gives 90 × 1.1 = 99. The value is then passed to Rounding with
                        ' 0.01.
                        If Trim(dbPriceLvl.Fields("PriceDisc1").Value & "") > "" Then
                            Pric2Val = CcParity * (100 - Val(dbPriceLvl.Fields("PriceDisc1").Value & "")) / 100
                            If Right$(Trim(dbPriceLvl.Fields("PriceDisc1").Value & ""), 1) = "+" Then
                                Pric2Val = Pric2Val * ((100 + CDbl(GSTAmt)) / 100)
                            End If
                            If Right$(Trim(dbPriceLvl.Fields("PriceDisc1").Value & ""), 1) = "-" Then
                                Pric2Val = Pric2Val / ((100 + CDbl(GSTAmt)) / 100)
                            End If
                            Pric2Val = Rounding(Pric2Val, 0.01)
                        End If
                        If Trim(dbPriceLvl.Fields("PriceDisc2").Value & "") > "" Then
                            Pric3Val = CcParity * (100 - Val(dbPriceLvl.Fields("PriceDisc2").Value & "")) / 100
                            If Right$(Trim(dbPriceLvl.Fields("PriceDisc2").Value & ""), 1) = "+" Then
                                Pric3Val = Pric3Val * ((100 + CDbl(GSTAmt)) / 100)
                            End If
                            If Right$(Trim(dbPriceLvl.Fields("PriceDisc2").Value & ""), 1) = "-" Then
                                Pric3Val = Pric3Val / ((100 + CDbl(GSTAmt)) / 100)
                            End If
                            Pric3Val = Rounding(Pric3Val, 0.01)
                        End If
                        If Trim(dbPriceLvl.Fields("PriceDisc3").Value & "") > "" Then
                            Pric4Val = CcParity * (100 - Val(dbPriceLvl.Fields("PriceDisc3").Value & "")) / 100
                            If Right$(Trim(dbPriceLvl.Fields("PriceDisc3").Value & ""), 1) = "+" Then
                                Pric4Val = Pric4Val * ((100 + CDbl(GSTAmt)) / 100)
                            End If
                            If Right$(Trim(dbPriceLvl.Fields("PriceDisc3").Value & ""), 1) = "-" Then
                                Pric4Val = Pric4Val / ((100 + CDbl(GSTAmt)) / 100)
                            End If
                            Pric4Val = Rounding(Pric4Val, 0.01)
                        End If
                        If Trim(dbPriceLvl.Fields("PriceDisc4").Value & "") > "" Then
                            Pric5Val = CcParity * (100 - Val(dbPriceLvl.Fields("PriceDisc4").Value & "")) / 100
                            If Right$(Trim(dbPriceLvl.Fields("PriceDisc4").Value & ""), 1) = "+" Then
                                Pric5Val = Pric5Val * ((100 + CDbl(GSTAmt)) / 100)
                            End If
                            If Right$(Trim(dbPriceLvl.Fields("PriceDisc4").Value & ""), 1) = "-" Then
                                Pric5Val = Pric5Val / ((100 + CDbl(GSTAmt)) / 100)
                            End If
                            Pric5Val = Rounding(Pric5Val, 0.01)
                        End If
                        If Trim(dbPriceLvl.Fields("PriceDisc5").Value & "") > "" Then
                            Pric6Val = CcParity * (100 - Val(dbPriceLvl.Fields("PriceDisc5").Value & "")) / 100
                            If Right$(Trim(dbPriceLvl.Fields("PriceDisc5").Value & ""), 1) = "+" Then
                                Pric6Val = Pric6Val * ((100 + CDbl(GSTAmt)) / 100)
                            End If
                            If Right$(Trim(dbPriceLvl.Fields("PriceDisc5").Value & ""), 1) = "-" Then
                                Pric6Val = Pric6Val / ((100 + CDbl(GSTAmt)) / 100)
                            End If
                            Pric6Val = Rounding(Pric6Val, 0.01)
                        End If
                    End If
                End If
            End If
            PDetails(2) = Pric1Val
            PDetails(3) = Pric2Val
            PDetails(4) = Pric3Val
            PDetails(5) = Pric4Val
            PDetails(6) = Pric5Val
            PDetails(7) = Pric6Val
            ' The two records are joined with "~|", giving
            ' "recordcount~_part~_…~|1~_<part>~_<price1>…".
            PartBatch(1) = String.Join("~_", PDetails)
            PartData = String.Join("~|", PartBatch)
            ' Every recordset and the database are closed before returning. On the error path only
            ' closeDB(db) is called.
            dBInfo.Close()
            dbPBSInfo.Close()
            dbBusInfo.Close()
            dbCustomer.Close()
            dbProduct.Close()
            dbSupplier.Close()
            dbCustPrice.Close()
            dbMarkup.Close()
            dbGroup.Close()
            dbPriceLvl.Close()
            db.Close()
            Return PartData
        Catch ex As Exception
            PBS.LogError(Me.GetType().Name & " : " & MethodBase.GetCurrentMethod().Name, ex.Message)
            closeDB(db)
            Return "!" & ex.Message
        End Try
    End Function

End Class
