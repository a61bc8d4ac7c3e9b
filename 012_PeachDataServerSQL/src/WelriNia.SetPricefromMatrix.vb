' Recomputes selling prices for products in the PBS.Mdb Access database from a price matrix held
' in the CustPrce table. After checking the lock status it selects products in part order,
' filtered by group, subgroup, preferred supplier and a starting part. For each product not marked
' as a fixed price, it works through the six price levels whose codes were supplied. Each level is
' matched to a CustPrce row, and the new price comes either from a markup on cost or from a
' discount off another level's price. The result is empty when every selected product was handled,
' the part where the record limit stopped the run, or "!" followed by an error message.
Imports System.Data.SqlClient
Imports System.IO
Imports GemBox.Spreadsheet
Imports System.Math

Partial Public Class WelriNia

#Region "File Maintenance"
#Region "Pricing"
    Friend Function SetPricefromMatrix(ByVal DBLocation As String, ByVal maxRecords As Integer, ByVal FromPart As String, ByVal GrpCode As String, ByVal SubGroup As String, ByVal PrefSupp As String, ByVal Price1Code As String, ByVal Price2Code As String, ByVal Price3Code As String, ByVal Price4Code As String, ByVal Price5Code As String, ByVal Price6Code As String) As String
        ' A status beginning with "!" is an error and goes straight back to the caller, the same
        ' convention the Catch block uses.
        Dim tempString = getLockStatus(DBLocation, "READ", "")
        If Mid(tempString, 1, 1) = "!" Then Return tempString
        Dim Database As Microsoft.Office.Interop.Access.Dao.Database
        Dim Info As Microsoft.Office.Interop.Access.Dao.Recordset
        Dim Prod As Microsoft.Office.Interop.Access.Dao.Recordset
        Dim CustPrce As Microsoft.Office.Interop.Access.Dao.Recordset
        Dim errReturn = ""
        Dim prodCount = 0
        Dim A1Count = 0
        Try
            ' A "./" prefix is resolved against the application base directory, so "./Data"
            ' becomes the base directory followed by "Data".
            If Left(DBLocation, 2) = "./" Then DBLocation = AppDomain.CurrentDomain.BaseDirectory() & Mid(DBLocation, 3, Len(DBLocation) - 2)
            Database = DBEngine.OpenDatabase(DBLocation & "\PBS.Mdb", False, False, ";pwd=" & dbPwd)
            ' The three tables are joined without a condition, and all later Info reads take their
            ' values from the row the recordset is positioned on after opening.
            Info = Database.OpenRecordset("Select PbsDate,TaxRateG,PriceDecimal,Info.PriceLvl,CurrentCostAsBase,MarkupCurrentCost,BaseCost,POS,MarkupCurrentCost,GSTIncPrice,[90cRoundFrom] from Info,PbsInfo,BusInfo")
            Dim PBSDate As Date = Info("PBSDate").Value
            Dim ProdWhere As String = ""
            ' Each filter that is present is joined with "and". Single quotes are doubled so the
            ' value stays inside its SQL literal, for example O'B becomes 'O''B'.
            If GrpCode > "" Then
                If ProdWhere > "" Then ProdWhere = ProdWhere & " and "
                ProdWhere = ProdWhere & "GrpCode='" & Replace(GrpCode, "'", "''") & "'"
            End If
            If SubGroup > "" Then
                If ProdWhere > "" Then ProdWhere = ProdWhere & " and "
                ProdWhere = ProdWhere & "SubGroup='" & Replace(SubGroup, "'", "''") & "'"
            End If
            If PrefSupp > "" Then
                If ProdWhere > "" Then ProdWhere = ProdWhere & " and "
                ProdWhere = ProdWhere & "PrefSupp='" & Replace(PrefSupp, "'", "''") & "'"
            End If
            If FromPart > "" Then
                If ProdWhere > "" Then ProdWhere = ProdWhere & " and "
                ' The starting part is an inclusive lower bound, which lets a caller resume from
                ' the part returned when a run stops at the record limit.
                ProdWhere = ProdWhere & "Part >='" & Replace(FromPart, "'", "''") & "'"
            End If
            ' TOP caps the rows fetched at maxRecords, and Str supplies the leading space that
            ' separates the number from "top".
            Dim SQLstring = "Select  top " & Str(maxRecords)
            SQLstring = SQLstring & " Part, Price1,Price2,Price3,Price4,Price5,Price6,TaxCode, OldPrice1,OldPrice2,OldPrice3,OldPrice4,OldPrice5,OldPrice6"
            SQLstring = SQLstring & " ,CurrCost,LastCost,AveCost,PriceLvl, GrpCode, SubGroup, FixPrice,PriceUpdated,LabelRequired,LastModified from Product"
            If ProdWhere > "" Then SQLstring = SQLstring & " Where " & ProdWhere
            SQLstring = SQLstring & " Order By Part "
            Prod = Database.OpenRecordset(SQLstring)
            ' CustPrce is opened as a table so Seek can use the CustGrp index, keyed here on price
            ' level code, group and subgroup in that order.
            CustPrce = Database.OpenRecordset("CustPrce")
            CustPrce.Index = "CustGrp"
            Dim MatrixCode = ""
            Dim MatrixPer As Single = 0
            Dim MinPer As Single = 0
            Dim MinPerPrice As Single = 0
            Dim NewPrice As Single = 0
            ' Val of an empty or non-numeric tax rate gives 0, which makes the GST-inclusive
            ' adjustment below a no-op.
            Dim TaxRate As Single = Val(Info("TaxRateG").Value & "")
            Dim Cost As Single = 0
            Dim NewDisc = ""
            Dim timer As New Stopwatch()
            timer.Start()
            If Prod.RecordCount > 0 Then
                Prod.MoveFirst()
                Do While Not Prod.EOF
                    prodCount = prodCount + 1
                    ' The counter reaches maxRecords on the last fetched row, so that row is left
                    ' unpriced and its part is returned. With maxRecords 500, rows 1 to 499 are
                    ' priced and the 500th part comes back for the next run.
                    If prodCount >= maxRecords Then
                        errReturn = Trim(Prod("Part").Value & "")
                        Exit Do
                    End If
                    Dim Group As String = Trim(Prod("GrpCode").Value & "")
                    Dim subGrp As String = Trim(Prod("SubGroup").Value & "")
                    ' Fixed-price products are skipped entirely but still count toward the limit.
                    If Prod("FixPrice").Value = False Then
                        ' MinPer is the tax percentage added to marked-up prices when prices
                        ' include GST; tax code "F" means no tax is added.
                        MinPer = TaxRate
                        If Trim(Prod("TaxCode").Value & "") = "F" Then MinPer = 0
                        NewPrice = 0
                        NewDisc = ""
                        Dim PriceLvlCode = ""
                        ' A level whose code argument is empty is skipped. MinPerPrice keeps the
                        ' level's current price so the new price can be compared with it.
                        For Loop1 = 1 To 6
                            PriceLvlCode = ""
                            If Loop1 = 1 And Price1Code > "" Then
                                PriceLvlCode = Price1Code
                                MinPerPrice = Val(Prod("Price1").Value & "")
                            End If
                            If Loop1 = 2 And Price2Code > "" Then
                                PriceLvlCode = Price2Code
                                MinPerPrice = Val(Prod("Price2").Value & "")
                            End If
                            If Loop1 = 3 And Price3Code > "" Then
                                PriceLvlCode = Price3Code
                                MinPerPrice = Val(Prod("Price3").Value & "")
                            End If
                            If Loop1 = 4 And Price4Code > "" Then
                                PriceLvlCode = Price4Code
                                MinPerPrice = Val(Prod("Price4").Value & "")
                            End If
                            If Loop1 = 5 And Price5Code > "" Then
                                PriceLvlCode = Price5Code
                                MinPerPrice = Val(Prod("Price5").Value & "")
                            End If
                            If Loop1 = 6 And Price6Code > "" Then
                                PriceLvlCode = Price6Code
                                MinPerPrice = Val(Prod("Price6").Value & "")
                            End If
                            If PriceLvlCode > "" Then
                                NewPrice = 0
                                Dim found As Boolean = False
                                ' Matches are tried from most to least specific: group with
                                ' subgroup, then group with an empty subgroup, then group with a
                                ' null subgroup, then an empty or null group with the subgroup. A
                                ' product with neither a group nor a subgroup never matches.
                                If Group > "" Then
                                    If subGrp > "" Then
                                        CustPrce.Seek("=", PriceLvlCode, Group, subGrp)
                                        If Not CustPrce.NoMatch Then found = True
                                    End If
                                    If Not found Then
                                        CustPrce.Seek("=", PriceLvlCode, Group, "")
                                        If Not CustPrce.NoMatch Then found = True
                                    End If
                                    If Not found Then
                                        CustPrce.Seek("=", PriceLvlCode, Group, DBNull.Value)
                                        If Not CustPrce.NoMatch Then found = True
                                    End If
                                End If
                                If found = False And subGrp > "" Then
                                    CustPrce.Seek("=", PriceLvlCode, "", subGrp)
                                    If Not CustPrce.NoMatch Then found = True
                                    If Not found Then
                                        CustPrce.Seek("=", PriceLvlCode, DBNull.Value, subGrp)
                                        If Not CustPrce.NoMatch Then found = True
                                    End If
                                End If
                                If found = True Then
                                    ' The first character of Disc is the matrix code and the
                                    ' following characters are the percentage, so "X25" gives code
                                    ' X and 25.
                                    MatrixCode = Mid(CustPrce("Disc").Value & "", 1, 1)
                                    MatrixPer = Val(Mid(CustPrce("Disc").Value & "", 2, 10))
                                    Cost = 0
                                    If MatrixCode = "X" Then
                                        ' And binds tighter than Or. CurrCost is therefore used
                                        ' when POS is set and CurrCost is at least LastCost, or
                                        ' whenever CurrentCostAsBase is set. The BaseCost or
                                        ' MarkupCurrentCost flags then force CurrCost.
                                        If Info("POS").Value = True And Val(Prod("CurrCost").Value & "") >= Val(Prod("LastCost").Value & "") Or Info("CurrentCostAsBase").Value = True Then
                                            Cost = Val(Prod("CurrCost").Value & "")
                                        Else
                                            Cost = Val(Prod("LastCost").Value & "")
                                        End If
                                        If Info("BaseCost").Value = True Then Cost = Val(Prod("CurrCost").Value & "")
                                        If Info("MarkupCurrentCost").Value = True Then Cost = Val(Prod("CurrCost").Value & "")
                                    End If
                                    If MatrixCode = "V" Then Cost = Val(Prod("AveCost").Value & "")
                                    If MatrixCode = "L" Or MatrixCode = "M" Then Cost = Val(Prod("LastCost").Value & "")
                                    ' Codes that compare above "F", such as L, M, V and X, are
                                    ' markups on cost. A zero cost leaves NewPrice at 0, and no
                                    ' update follows. For example, cost 10 with X25 gives 12.50;
                                    ' with GST-inclusive prices and a 15 tax rate it gives 14.375
                                    ' before rounding to 0.01.
                                    If MatrixCode > "F" Then
                                        If Cost > 0 Then
                                            NewPrice = Cost * (100 + MatrixPer) / 100
                                            If Info("GSTincPrice").Value = True Then NewPrice = NewPrice * (100 + MinPer) / 100
                                            NewPrice = Rounding(NewPrice, 0.01)
                                        End If
                                    End If
                                    ' A to F discount another level's price, e.g. "B10" with
                                    ' Price2 20.00 gives 18.00. MinPerPrice keeps the target
                                    ' level's current price for the change test.
                                    If MatrixCode >= "A" And MatrixCode <= "F" Then
                                        If MatrixCode = "A" Then NewPrice = Val(Prod("Price1").Value & "")
                                        If MatrixCode = "B" Then NewPrice = Val(Prod("Price2").Value & "")
                                        If MatrixCode = "C" Then NewPrice = Val(Prod("Price3").Value & "")
                                        If MatrixCode = "D" Then NewPrice = Val(Prod("Price4").Value & "")
                                        If MatrixCode = "E" Then NewPrice = Val(Prod("Price5").Value & "")
                                        If MatrixCode = "F" Then NewPrice = Val(Prod("Price6").Value & "")
                                        NewPrice = NewPrice * (100 - MatrixPer) / 100
                                        NewDisc = MatrixPer
                                        NewPrice = Rounding(NewPrice, 0.01)
                                    End If
                                    ' A level is written only when the new price is positive and
                                    ' differs from that level's current price by at least 0.05. A
                                    ' current price of 12.48 against a new 12.50 is left
                                    ' unchanged.
                                    If NewPrice > 0 And Abs(MinPerPrice - NewPrice) >= 0.05 Then
                                        ' Each changed level is a separate EditRec and UpdateRec
                                        ' pair on the same product row, so a product can be saved
                                        ' up to six times.
                                        EditRec(Prod)
                                        If Loop1 = 1 Then
                                            ' Only level 1 gets the 0.9 rounding, and only above
                                            ' the 90cRoundFrom threshold. It happens after the
                                            ' change test, so that test uses the price rounded to
                                            ' 0.01.
                                            If Val(Info("90cRoundFrom").Value & "") > 0 Then
                                                If Val(NewPrice) > Val(Info("90cRoundFrom").Value & "") Then NewPrice = Rounding(NewPrice, 0.9)
                                            End If
                                            Prod("OldPrice1").Value = Val(Prod("Price1").Value & "")
                                            ' Only levels 1 and 2 stamp PriceUpdated and request a
                                            ' label. Levels 3 to 6 only keep the old price and
                                            ' then get the shared LastModified stamp below.
                                            Prod("PriceUpdated").Value = PBSDate
                                            Prod("LabelRequired").Value = True
                                            Prod("Price1").Value = NewPrice
                                        End If
                                        If Loop1 = 2 Then
                                            Prod("OldPrice2").Value = Val(Prod("Price2").Value & "")
                                            Prod("PriceUpdated").Value = PBSDate
                                            Prod("LabelRequired").Value = True
                                            Prod("Price2").Value = NewPrice
                                        End If
                                        If Loop1 = 3 Then
                                            Prod("OldPrice3").Value = Val(Prod("Price3").Value & "")
                                            Prod("Price3").Value = NewPrice
                                        End If
                                        If Loop1 = 4 Then
                                            Prod("OldPrice4").Value = Val(Prod("Price4").Value & "")
                                            Prod("Price4").Value = NewPrice
                                        End If
                                        If Loop1 = 5 Then
                                            Prod("OldPrice5").Value = Val(Prod("Price5").Value & "")
                                            Prod("Price5").Value = NewPrice
                                        End If
                                        If Loop1 = 6 Then
                                            Prod("OldPrice6").Value = Val(Prod("Price6").Value & "")
                                            Prod("Price6").Value = NewPrice
                                        End If
                                        A1Count = A1Count + 1
                                        ' The stamp is the business date read from Info, not the
                                        ' system clock.
                                        Prod("LastModified").Value = PBSDate
                                        UpdateRec(Prod)
                                    End If
                                End If
                            End If
                        Next
                    End If
                    ' The product advances only after all six levels have been tried, so each
                    ' level can use prices already rewritten for earlier levels in the same pass.
                    Prod.MoveNext()
                Loop
            End If
            timer.Stop()
            ' The same three recordsets and the database are closed on both the success and the
            ' error path.
            closeRS(Info)
            closeRS(CustPrce)
            closeRS(Prod)
            closeDB(Database)
            Return errReturn
        Catch ex As Exception
            ' The log entry names the class and this method. The message is returned with a "!"
            ' prefix, matching the lock-status failure earlier.
            PBS.LogError(Me.GetType().Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message)
            closeRS(Info)
            closeRS(CustPrce)
            closeRS(Prod)
            closeDB(Database)
            Return "!" & ex.Message
        End Try
    End Function
#End Region
#End Region
End Class
