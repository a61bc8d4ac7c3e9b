' Recalculates product sell prices in an Access database from a customer-price matrix, for up to
' six price levels chosen by the caller. SetPricefromMatrix checks a read lock, opens PBS.Mdb
' through DAO and selects a filtered, Part-ordered batch of products. For each level that has a
' code, it seeks the matching CustPrce row by group and subgroup. That row's Disc code picks
' either a markup-on-cost formula or a discount off another level, and changed prices are written
' back with the old value kept. Afterwards it increments the posting UID in BusInfo and, unless
' processingPBSPostLog is set, appends the call to the post log.
Imports System.Data.Odbc
Imports System.Security
Imports Microsoft.Office.Interop
Imports QuasaNo.PBS
Imports System.Net.Mail
Imports System.Web.Services.Protocols
Imports GemBox.Spreadsheet
Imports System.Reflection
Imports LicenseContext = GemBox.Spreadsheet.LicenseContext
Imports ExcelFile = GemBox.Spreadsheet.ExcelFile
Imports ExcelWorksheet = GemBox.Spreadsheet.ExcelWorksheet

Imports System.IO.Compression
Imports Microsoft.ReportingServices.RdlExpressions.ExpressionHostObjectModel

Imports System.Data.SqlClient

Partial Public Class JalneRio




    ''' <summary>
    ''' Returns an empty string when every selected product was handled, the Part at which it
    ''' stopped when the batch limit was reached, or a string starting with "!" when the lock check
    ''' or any step failed. Because FromPart is matched with &gt;=, passing the returned Part back
    ''' as FromPart starts the next batch at that product.
    ''' </summary>
    Friend Function SetPricefromMatrix(ByVal DBLocation As String, ByVal maxRecords As Integer, ByVal FromPart As String, ByVal GrpCode As String, ByVal SubGroup As String, ByVal PrefSupp As String, ByVal Price1Code As String, ByVal Price2Code As String, ByVal Price3Code As String, ByVal Price4Code As String, ByVal Price5Code As String, ByVal Price6Code As String) As String
        Dim AccessLock As String = getLockStatus(DBLocation, "READ", "")

        ' A leading "!" from the lock check is passed straight back, the same marker the Catch
        ' block uses, and no database is opened.
        If Mid(AccessLock, 1, 1) = "!" Then
            Return AccessLock
        End If

        Dim ResStr As String = ""
        Dim RecCount As Integer = 0
        Dim Updcount As Integer = 0

        Dim Sel As String = ""
        Dim DB As Microsoft.Office.Interop.Access.Dao.Database = Nothing

        Try

            ' A location starting with "./" is made relative to the application's base directory,
            ' so "./data" becomes BaseDirectory & "data". The database file is always PBS.Mdb
            ' inside that folder.
            If Left$(DBLocation, 2) = "./" Then
                DBLocation = System.AppDomain.CurrentDomain.BaseDirectory + Mid$(DBLocation, 3, Len(DBLocation) - 2)
            End If

            DB = DBEngine.OpenDatabase(DBLocation & "\PBS.Mdb", False, False, ";pwd=" & dbPwd)
            ' Settings such as the tax rate, the cost-basis flags, GST-inclusive pricing and the
            ' 90c rounding threshold are read from the current row of this recordset, which stays
            ' open for the whole run.
            Dim Info As Microsoft.Office.Interop.Access.Dao.Recordset = DB.OpenRecordset("Select PbsDate,TaxRateG,PriceDecimal,Info.PriceLvl,CurrentCostAsBase,MarkupCurrentCost,BaseCost,POS,MarkupCurrentCost,GSTIncPrice,[90cRoundFrom] from Info,PbsInfo,BusInfo")
            ' PbsDate, not the clock, stamps PriceUpdated and LastModified on every changed
            ' product.
            Dim PbsDate As Date = Info.Fields("PBSDate").Value

            Dim FilterString As String = ""

            ' Each non-empty filter is ANDed on, with single quotes doubled so the value stays
            ' inside its SQL literal. Empty filters add nothing, so when all four are empty every
            ' product qualifies.
            If GrpCode > "" Then
                If FilterString > "" Then FilterString = FilterString + " and "
                FilterString = FilterString + "GrpCode='" + Replace(GrpCode, "'", "''") + "'"
            End If
            If SubGroup > "" Then
                If FilterString > "" Then FilterString = FilterString + " and "
                FilterString = FilterString + "SubGroup='" + Replace(SubGroup, "'", "''") + "'"
            End If
            If PrefSupp > "" Then
                If FilterString > "" Then FilterString = FilterString + " and "
                FilterString = FilterString + "PrefSupp='" + Replace(PrefSupp, "'", "''") + "'"
            End If

            If FromPart > "" Then
                If FilterString > "" Then FilterString = FilterString + " and "
                FilterString = FilterString + "Part >='" + Replace(FromPart, "'", "''") + "'"
            End If

            ' TOP limits how many rows are fetched, and ordering by Part gives the batches a
            ' stable sequence to resume from.
            Sel = "Select  top " & Str(maxRecords)
            Sel = Sel + " Part, Price1,Price2,Price3,Price4,Price5,Price6,TaxCode, OldPrice1,OldPrice2,OldPrice3,OldPrice4,OldPrice5,OldPrice6"
            Sel = Sel + " ,CurrCost,LastCost,AveCost,PriceLvl, GrpCode, SubGroup, FixPrice,PriceUpdated,LabelRequired,LastModified from Product"

            If FilterString > "" Then Sel = Sel + " Where " + FilterString

            Sel = Sel + " Order By Part "

            Dim prod As Microsoft.Office.Interop.Access.Dao.Recordset = DB.OpenRecordset(Sel)
            Dim CustPrce As Microsoft.Office.Interop.Access.Dao.Recordset = DB.OpenRecordset("CustPrce")

            ' Seek on a table-type DAO recordset needs an index set first. The Seek calls below
            ' pass three keys in this order: price code, group, subgroup.
            CustPrce.Index = "CustGrp"
            Dim Disc As String = ""
            Dim DiscPercent As Single = 0
            Dim NewPrice As Single = 0
            Dim Price As Single = 0
            Dim CurrPrice As Single = 0
            ' Concatenating "" before Val turns a Null field into 0 instead of raising an error.
            ' The same pattern is used for every numeric field read below.
            Dim TaxRate As Single = Val(Info.Fields("TaxRateG").Value & "")
            Dim Cost As Single = 0
            Dim Markupx As String = ""

            Dim sw As Diagnostics.Stopwatch = New Diagnostics.Stopwatch

            sw.Start()

            If prod.RecordCount > 0 Then

                prod.MoveFirst()

                Do While Not prod.EOF

                    RecCount += 1

                    ' The row that brings RecCount up to maxRecords is not priced; its Part is
                    ' returned so the caller can resume there. With maxRecords 100 and TOP 100,
                    ' rows 1 to 99 are processed.
                    If RecCount >= maxRecords Then
                        ResStr = Trim(prod.Fields("Part").Value & "")
                        Exit Do
                    End If

                    Dim GrpCodex As String = Trim(prod.Fields("GrpCode").Value & "")
                    Dim SubGroupx As String = Trim(prod.Fields("SubGroup").Value & "")
                    Dim skipDisc As Double = 0

                    ' Products flagged FixPrice are left untouched but still count toward the
                    ' batch limit.
                    If prod.Fields("FixPrice").Value = False Then

                        ' NewPrice here holds the tax percentage added when prices are
                        ' GST-inclusive. Products with TaxCode "F" get 0, so no tax is applied to
                        ' them.
                        NewPrice = TaxRate

                        If Trim(prod.Fields("TaxCode").Value & "") = "F" Then NewPrice = 0
                        Price = 0
                        Markupx = ""

                        Dim PriceCode As String = ""
                        Dim PriceLvl As Integer = 1
                        ' Levels run from 1 to 6. A level whose code argument is empty leaves
                        ' PriceCode empty and is skipped.
                        Do While PriceLvl <= 6

                            PriceCode = ""

                            If PriceLvl = 1 And Price1Code > "" Then
                                PriceCode = Price1Code
                                CurrPrice = Val(prod.Fields("Price1").Value & "")
                            End If

                            If PriceLvl = 2 And Price2Code > "" Then
                                PriceCode = Price2Code
                                CurrPrice = Val(prod.Fields("Price2").Value & "")
                            End If

                            If PriceLvl = 3 And Price3Code > "" Then
                                PriceCode = Price3Code
                                CurrPrice = Val(prod.Fields("Price3").Value & "")
                            End If

                            If PriceLvl = 4 And Price4Code > "" Then
                                PriceCode = Price4Code
                                CurrPrice = Val(prod.Fields("Price4").Value & "")
                            End If

                            If PriceLvl = 5 And Price5Code > "" Then
                                PriceCode = Price5Code
                                CurrPrice = Val(prod.Fields("Price5").Value & "")
                            End If

                            If PriceLvl = 6 And Price6Code > "" Then
                                PriceCode = Price6Code
                                CurrPrice = Val(prod.Fields("Price6").Value & "")
                            End If

                            If PriceCode > "" Then
                                Price = 0
                                ' skipDisc keeps the level's existing price, because an A to F
                                ' rule may overwrite CurrPrice before the change test.
                                skipDisc = CurrPrice
                                Dim Found As Boolean = False

                                ' Lookup goes from most to least specific: group with subgroup,
                                ' group with empty subgroup, group with Null subgroup, then empty
                                ' or Null group with the product's subgroup. The first hit wins,
                                ' and a product with neither a group nor a subgroup never matches.
                                If GrpCodex > "" Then
                                    If SubGroupx > "" Then
                                        CustPrce.Seek("=", PriceCode, GrpCodex, SubGroupx)
                                        If Not CustPrce.NoMatch Then Found = True
                                    End If
                                    If Not Found Then
                                        CustPrce.Seek("=", PriceCode, GrpCodex, "")
                                        If Not CustPrce.NoMatch Then Found = True
                                    End If
                                    If Not Found Then
                                        CustPrce.Seek("=", PriceCode, GrpCodex, DBNull.Value)
                                        If Not CustPrce.NoMatch Then Found = True
                                    End If
                                End If

                                If Not Found And SubGroupx > "" Then
                                    CustPrce.Seek("=", PriceCode, "", SubGroupx)
                                    If Not CustPrce.NoMatch Then Found = True
                                    If Not Found Then
                                        CustPrce.Seek("=", PriceCode, DBNull.Value, SubGroupx)
                                        If Not CustPrce.NoMatch Then Found = True
                                    End If
                                End If

                                If Found Then
                                    ' Disc holds a letter followed by a percentage, so "M25" gives
                                    ' Disc "M" and DiscPercent 25.
                                    Disc = Mid(CustPrce.Fields("Disc").Value & "", 1, 1)
                                    DiscPercent = Val(Mid(CustPrce.Fields("Disc").Value & "", 2, 10))
                                    Cost = 0

                                    ' For "X", the cost basis is current cost when POS is on and
                                    ' current cost is not below last cost, or when
                                    ' CurrentCostAsBase is set; otherwise it is last cost.
                                    ' BaseCost or MarkupCurrentCost then force current cost either
                                    ' way.
                                    If Disc = "X" Then

                                        If (Info.Fields("POS").Value = True And Val(prod.Fields("CurrCost").Value & "") >= Val(prod.Fields("LastCost").Value & "")) Or Info.Fields("CurrentCostAsBase").Value = True Then
                                            Cost = Val(prod.Fields("CurrCost").Value & "")
                                        Else
                                            Cost = Val(prod.Fields("LastCost").Value & "")
                                        End If

                                        If Info.Fields("BaseCost").Value = True Then Cost = Val(prod.Fields("CurrCost").Value & "")
                                        If Info.Fields("MarkupCurrentCost").Value = True Then Cost = Val(prod.Fields("CurrCost").Value & "")

                                    End If

                                    If Disc = "V" Then Cost = Val(prod.Fields("AveCost").Value & "")

                                    If Disc = "L" Or Disc = "M" Then Cost = Val(prod.Fields("LastCost").Value & "")

                                    ' Letters compare as strings, so X, V, L and M all land here
                                    ' as a markup on cost. LastCost 8.00 with "M25" gives 10.00,
                                    ' and with GST-inclusive pricing at tax 10 it gives 11.00,
                                    ' before rounding to 1/100. Any other letter above F leaves
                                    ' Cost at 0, so Price stays 0 and nothing is written.
                                    If Disc > "F" Then
                                        If Cost > 0 Then
                                            Price = Cost * (100 + DiscPercent) / 100
                                            If Info.Fields("GSTincPrice").Value = True Then Price = Price * (100 + NewPrice) / 100
                                            Price = Rounding(Price, 1 / 100)
                                        End If
                                    End If

                                    ' Letters A to F price this level as a discount off levels 1
                                    ' to 6 respectively; a Price2 of 20.00 with "B10" gives 18.00.
                                    If Disc >= "A" And Disc <= "F" Then
                                        If Disc = "A" Then CurrPrice = Val(prod.Fields("Price1").Value & "")
                                        If Disc = "B" Then CurrPrice = Val(prod.Fields("Price2").Value & "")
                                        If Disc = "C" Then CurrPrice = Val(prod.Fields("Price3").Value & "")
                                        If Disc = "D" Then CurrPrice = Val(prod.Fields("Price4").Value & "")
                                        If Disc = "E" Then CurrPrice = Val(prod.Fields("Price5").Value & "")
                                        If Disc = "F" Then CurrPrice = Val(prod.Fields("Price6").Value & "")

                                        Price = CurrPrice * (100 - DiscPercent) / 100
                                        Markupx = DiscPercent
                                        Price = Rounding(Price, 1 / 100)
                                    End If

                                    ' A new price is written only if it is positive and at least
                                    ' 0.05 away from the current one, so a price of 10.02
                                    ' recalculated to 10.00 is left alone.
                                    If Price > 0 And Math.Abs(Price - skipDisc) >= 0.05 Then

                                        EditRec(prod)

                                        If PriceLvl = 1 Then

                                            ' Only level 1 gets the 0.9 rounding step, and only
                                            ' when the 90cRoundFrom setting is positive and the
                                            ' price exceeds it.
                                            If Val(Info.Fields("90cRoundFrom").Value & "") > 0 Then
                                                If Val(Price) > Val(Info.Fields("90cRoundFrom").Value & "") Then
                                                    Price = Rounding(Price, 0.9)

                                                End If
                                            End If

                                            ' The previous price is saved to the matching OldPrice
                                            ' column before it is overwritten. Levels 1 and 2 also
                                            ' set PriceUpdated and LabelRequired; levels 3 to 6 do
                                            ' not.
                                            prod.Fields("OldPrice1").Value = Val(prod.Fields("Price1").Value & "")
                                            prod.Fields("PriceUpdated").Value = PbsDate
                                            prod.Fields("LabelRequired").Value = True
                                            prod.Fields("Price1").Value = Price
                                        End If
                                        If PriceLvl = 2 Then
                                            prod.Fields("OldPrice2").Value = Val(prod.Fields("Price2").Value & "")
                                            prod.Fields("PriceUpdated").Value = PbsDate
                                            prod.Fields("LabelRequired").Value = True
                                            prod.Fields("Price2").Value = Price
                                        End If

                                        If PriceLvl = 3 Then
                                            prod.Fields("OldPrice3").Value = Val(prod.Fields("Price3").Value & "")
                                            prod.Fields("Price3").Value = Price
                                        End If

                                        If PriceLvl = 4 Then
                                            prod.Fields("OldPrice4").Value = Val(prod.Fields("Price4").Value & "")
                                            prod.Fields("Price4").Value = Price
                                        End If

                                        If PriceLvl = 5 Then
                                            prod.Fields("OldPrice5").Value = Val(prod.Fields("Price5").Value & "")
                                            prod.Fields("Price5").Value = Price
                                        End If

                                        If PriceLvl = 6 Then
                                            prod.Fields("OldPrice6").Value = Val(prod.Fields("Price6").Value & "")
                                            prod.Fields("Price6").Value = Price
                                        End If

                                        ' Updcount counts level changes, so one product updated on
                                        ' two levels adds 2.
                                        Updcount += 1
                                        prod.Fields("LastModified").Value = PbsDate

                                        UpdateRec(prod)

                                    End If
                                End If

                            End If
                            PriceLvl = PriceLvl + 1
                        Loop

                    End If
                    ' MoveNext runs for fixed-price products too, so the loop always advances.
                    prod.MoveNext()
                Loop

            End If


            sw.Stop()

            closeRS(Info)
            closeRS(CustPrce)
            closeRS(prod)


            Dim UID As Double = 0

            Dim LastP As Microsoft.Office.Interop.Access.Dao.Recordset

            ' LastPostingUID in BusInfo is read, incremented and written back between EditRec and
            ' UpdateRec, and the new value (41 becomes 42) is this run's posting ID.
            LastP = DB.OpenRecordset("Select LastPostingUID from BusInfo")
            EditRec(LastP)
            LastP.Fields("LastPostingUID").Value = Val(LastP.Fields("LastPostingUID").Value & "") + 1
            UID = LastP.Fields("LastPostingUID").Value
            UpdateRec(LastP)
            LastP.Close()

            DB.Close()

            ' Nothing is appended to the post log while processingPBSPostLog is set.
            If processingPBSPostLog = False Then

                ' The log line holds the time, "FNX", the UID right-aligned in 10 characters, "FX"
                ' padded to 10, and the arguments rebuilt as an f=setpricefrommatrix query string.
                ' DBLocation there is the resolved path, and CR and LF are removed so the entry
                ' stays on one line.
                Dim PostID As String = RSet(Str(UID), 10)
                Dim code As String = LSet("FX", 10)
                Dim FXx As String = "f=setpricefrommatrix&dblocation=" & DBLocation & "&maxrecords=" & maxRecords & "&frompart=" & FromPart & "&grpcode=" & GrpCode & "&subgroup=" & SubGroup & "&prefsupp=" & PrefSupp
                FXx = FXx & "&price1code=" & Price1Code & "&price2code=" & Price2Code & "&price3code=" & Price3Code & "&price4code=" & Price4Code & "&price5code=" & Price5Code & "&price6code=" & Price6Code
                Dim log As String = Now.ToString("dd/MM/yyyy HH:mm") + " FNX " + PostID + " " + code + " " + FXx.Replace(vbCr, "").Replace(vbLf, "")

                updatePBSPostLog(DBLocation, log)

            End If

            Return ResStr

        Catch ex As Exception

            ' Any failure is logged with the class and method name, the database is closed, and
            ' the message is returned with the "!" prefix.
            PBS.LogError(Me.GetType().Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message)
            closeDB(DB)
            Return "!" & ex.Message

        End Try

    End Function


End Class
