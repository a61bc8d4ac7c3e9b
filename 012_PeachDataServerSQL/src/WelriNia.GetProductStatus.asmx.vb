' Fills in stock, pricing and catalog details for each line of a delimited input string, reading
' PBS.Mdb through DAO. GetProductStatus checks the lock state, works out the database folder and
' opens the customer and product tables as indexed recordsets. For every line after the header, it
' resolves the part through a chain of Seek lookups and then computes the net price. Pricing runs
' in a fixed order, each step starting from the previous result: CalcPrice, customer special
' prices through SpecPriceArray, promotion, rebate, markup, cycle prices and a POLData uplift. The
' shared members CRefPrice and CustomerDisc are set before the pricing calls and read back into
' the line afterwards.
Imports System.Data.SqlClient
Imports System.IO
Imports GemBox.Spreadsheet
Imports System.Web.Mail
Imports System.Web.Script.Services
Imports System.Web.Services
Imports System.Web.Services.Protocols

Imports System.Web
Imports System.Web.Configuration
Imports System.Text.RegularExpressions
Imports System.Math

Partial Public Class WelriNia
    Inherits QuasaNo.JalneRio

#Region " status calls "
    ''' <summary>
    ''' dx uses "~|" between lines and "~_" between fields. The first line is a header that passes
    ''' through unchanged, and errors return text beginning with "!".
    ''' </summary>
    Friend Function GetProductStatus(ByVal dx As String, ByVal WHArea As String, CustCode As String, ByVal DBLocation As String, ByVal RebateYN As Boolean) As String
        Dim LockCheck As String = getLockStatus(DBLocation, "READ", "")
        ' A lock-check reply starting with "!" is returned unchanged, before any database is
        ' opened.
        If Mid(LockCheck, 1, 1) = "!" Then Return LockCheck

        Dim dbs As Microsoft.Office.Interop.Access.Dao.Database
        Dim dbo As Microsoft.Office.Interop.Access.Dao.Database
        ' These are field positions within each line. aDisc is reassigned to 12 below, so the
        ' discount text goes to field 12 and field 8 keeps the value that was sent.
        Dim aLineNo = 0
        Dim aPart = 1
        Dim aSupOrdPart = 2
        Dim aDescr = 3
        Dim aInStkQty = 4
        Dim aBOQty = 5
        Dim aOrdQty = 6
        Dim aPrice1 = 7
        Dim aDisc = 8
        Dim aNetPrice = 9
        Dim aJCOrdQty = 10
        Dim aAvail = 11
        aDisc = 12
        Dim aPicFile = 13
        Dim aFeatures = 14
        Dim aCategory = 15
        Dim aLeadTime = 16
        Dim aPackSize = 17
        Dim aUnitSale = 18

        Try
            Dim recProduct, recProductAlt, recInfo, recBusInfo, recPBSInfo, recCustomer, rs, recCsgn, recCatalog As Microsoft.Office.Interop.Access.Dao.Recordset
            Dim CsgnWH As String = ""
            Dim CsgnYN As Boolean
            Dim dt As New DataTable
            Dim sql As String
            Dim ds As New DataSet


            ' The folder rules match the search: "./" is relative to the application folder, and a
            ' name with no backslash has its dots turned into backslashes, with a leading "\"
            ' added when it has no dot.
            If Left(DBLocation, 2) = "./" Then
                DBLocation = AppDomain.CurrentDomain.BaseDirectory & Mid(DBLocation, 3, Len(DBLocation) - 2)
                DBLocation = DBLocation.Replace("/", "\")
            End If
            If DBLocation > " " And InStr(DBLocation, "\") = 0 Then
                If InStr(DBLocation, ".") = 0 Then DBLocation = "\" & DBLocation
                DBLocation = DBLocation.Replace(".", "\")
            End If
            If DBLocation = "" Then DBLocation = "c:\pbsvb"

            Dim i As Integer
            Dim UseOEM As Boolean = False
            ' If an OBMELIAData folder exists, the 8-character OEM lookups and the OEM fill-in
            ' below are switched on.
            Dim d1 As New DirectoryInfo(DBLocation & "\OBMELIAData")
            If d1.Exists Then UseOEM = True
            dbs = DBEngine.OpenDatabase(DBLocation & "\PBS.Mdb", False, True, ";pwd=" & dbPwd)
            dbo = DBEngine.OpenDatabase(DBLocation & "\PBO.Mdb", False, True, ";pwd=" & dbPwd)
            recInfo = dbs.OpenRecordset("Select * From Info")
            recPBSInfo = dbs.OpenRecordset("Select * From PBSInfo")
            recBusInfo = dbs.OpenRecordset("Select * From BusInfo")
            ' Single quotes in the customer code are doubled so the SQL literal stays intact.
            recCustomer = dbs.OpenRecordset("Select * from Customer where Custcode = '" & Replace(CustCode, "'", "''") & "'")
            ' Product, ProdAlt, ProdCsgn and Catalog are opened as tables so Seek can use their
            ' named indexes. Product's index is switched between Part, OEM and BarCode as each
            ' lookup needs.
            recProduct = dbs.OpenRecordset("Product")
            recProduct.Index = "Part"
            recProductAlt = dbs.OpenRecordset("ProdAlt")
            recProductAlt.Index = "SupPart"
            recCsgn = dbs.OpenRecordset("ProdCsgn")
            recCsgn.Index = "Part"
            recCatalog = dbs.OpenRecordset("Catalog")
            recCatalog.Index = "Part"
            CsgnWH = Trim(recInfo.Fields("CsgnWH").Value & "")
            If Len(Trim(WHArea)) > 1 Then CsgnWH = WHArea
            CsgnYN = Trim(recInfo.Fields("CsgnYN").Value)

            ' An unknown customer closes everything opened so far and returns an error string,
            ' because every pricing step reads the customer record.
            If recCustomer.RecordCount = 0 Then
                recInfo.Close()
                recPBSInfo.Close()
                recBusInfo.Close()
                recCustomer.Close()
                recProduct.Close()
                recProductAlt.Close()
                recCsgn.Close()
                recCatalog.Close()
                dbs.Close()
                dbo.Close()
                Return "! Customer Not Found..."
            End If

            Dim CustPart As String
            Dim SupOrdPart As String

            Dim Pricetemp As Double
            Dim InStkQty As Integer
            Dim SuppProd As String()
            Dim Line As String()
            ' The two-character delimiters are swapped for single marker characters so Split can
            ' break the string on them. Data lines are rebuilt later by Join, and only the
            ' header's field markers are turned back at the end.
            Dim CR As String = Chr(149)
            Dim TB As String = Chr(151)
            Dim ST As String = Chr(155)
            dx = dx.Replace("~~", CR)
            dx = dx.Replace("~_", TB)
            dx = dx.Replace("~|", ST)
            SuppProd = dx.Split(ST)
            ' Index 0 is the header, so lookups start at 1. A line with fewer than three fields
            ' throws, and the whole call then returns an error.
            For i = 1 To SuppProd.GetUpperBound(0)
                Line = SuppProd(i).Split(TB)
                CustPart = Line(aPart)
                SupOrdPart = Line(aSupOrdPart)

                If UseOEM Then
                    ' An 8-character supplier order part is first tried against the OEM index; a
                    ' hit replaces the customer part with our part number.
                    If Len(Trim(SupOrdPart)) = 8 Then
                        recProduct.Index = "OEM"
                        recProduct.Seek("=", SupOrdPart)
                        If Not recProduct.NoMatch Then CustPart = recProduct.Fields("Part").Value & "" : Line(aPart) = CustPart
                    End If
                End If

                ' Puts the Part index back after the OEM lookup may have switched it.
                If LCase(recProduct.Index <> "part") Then recProduct.Index = "Part"
                recProduct.Seek("=", CustPart)
                ' If the customer part is unknown but a different supplier order part was sent,
                ' that part is tried as our part number. If it is found, the two fields are
                ' swapped.
                If recProduct.NoMatch And Trim(LCase(SupOrdPart)) <> Trim(LCase(CustPart)) And Trim(SupOrdPart) > "" Then
                    recProduct.Seek("=", SupOrdPart)
                    If Not recProduct.NoMatch Then
                        Line(aPart) = SupOrdPart
                        Line(aSupOrdPart) = CustPart
                        CustPart = Line(aPart)
                    End If
                End If

                If recProduct.NoMatch Then
                    ' The barcode lookup is tried only for parts of ten or more characters whose
                    ' first three characters give a positive number. "0012345678" is tried because
                    ' Val("001") is 1, but "AB12345678" is not.
                    If Len(Trim(CustPart)) >= 10 And Val(Mid(CustPart, 1, 3)) > 0 Then
                        recProduct.Index = "BarCode"
                        recProduct.Seek("=", CustPart)
                        If Not recProduct.NoMatch Then
                            Line(aPart) = recProduct.Fields("Part").Value & ""
                            Line(aSupOrdPart) = SupOrdPart
                            CustPart = Line(aPart)
                        End If
                    End If
                End If

                If recProduct.NoMatch Then
                    If Len(Trim(CustPart)) > 3 Then
                        ' ProdAlt is searched on its SupPart index with the customer part. A hit
                        ' maps to our part through SuppProd and puts ProdAlt's SuppPart into the
                        ' supplier order field.
                        recProductAlt.Seek("=", CustPart)
                        If Not recProductAlt.NoMatch Then
                            recProduct.Index = "Part"
                            recProduct.Seek("=", Trim(recProductAlt.Fields("SuppProd").Value & ""))
                            If Not recProduct.NoMatch Then
                                Line(aPart) = recProduct.Fields("Part").Value & ""
                                Line(aSupOrdPart) = Trim(recProductAlt.Fields("SuppPart").Value & "")
                                CustPart = Line(aPart)
                            End If
                        End If
                    End If
                End If

                If recProduct.NoMatch Then
                    ' The last fallback applies the same ProdAlt mapping, using the supplier order
                    ' part instead.
                    If Len(Trim(SupOrdPart)) > 3 Then
                        recProductAlt.Seek("=", SupOrdPart)
                        If Not recProductAlt.NoMatch Then
                            recProduct.Index = "Part"
                            recProduct.Seek("=", Trim(recProductAlt.Fields("SuppProd").Value & ""))
                            If Not recProduct.NoMatch Then
                                Line(aPart) = recProduct.Fields("Part").Value & ""
                                Line(aSupOrdPart) = Trim(recProductAlt.Fields("SuppPart").Value & "")
                                CustPart = Line(aPart)
                            End If
                        End If
                    End If
                End If

                If recProduct.NoMatch Then
                    ' Lines that stay unresolved keep their other fields and are marked "Not
                    ' Found", with stock shown as "X".
                    Line(aDescr) = "Not Found"
                    Line(aInStkQty) = "X"
                Else
                    Line(aPart) = fnPad(recProduct.Fields("Part").Value & "")
                    If UseOEM Then
                        ' With OEM mode on, an 8-character OEM fills the supplier order field only
                        ' when the line does not already carry an 8-character value.
                        If Len(Trim(recProduct.Fields("OEM").Value & "")) = 8 Then
                            If Not Len(Trim(Line(aSupOrdPart))) = 8 Then
                                Line(aSupOrdPart) = Trim(recProduct.Fields("OEM").Value & "")
                            End If
                        End If
                    End If
                    Line(aDescr) = fnPad(recProduct.Fields("Descr").Value & "")
                    Line(aPrice1) = Format(Val(recProduct.Fields("Price1").Value & ""), "#####0.00")
                    Line(aDisc) = ""
                    ' The quantity passed to the pricing calls is read from the line's aBOQty
                    ' field, not from stock.
                    InStkQty = Val(Line(aBOQty))
                    ' CRefPrice and CustomerDisc are set before CalcPrice runs. CRefPrice is later
                    ' written to the Price1 field, replacing the value formatted above, and
                    ' CustomerDisc goes to the discount field.
                    CRefPrice = Val(recProduct.Fields("Price1").Value & "")
                    Pricetemp = Val(recProduct.Fields("Price1").Value & "")
                    CustomerDisc = ""
                    Pricetemp = CalcPrice(recCustomer.Fields("PriceLvl").Value & "", Pricetemp, recInfo, recProduct, recCustomer, recPBSInfo, recBusInfo, InStkQty, "", False)
                    Dim PriceLvl As String
                    ' The group key for special prices is the product's PriceLvl when
                    ' Info.PriceLvl is on. Otherwise it is the preferred supplier when
                    ' PBSInfo.PriceBySupplier is on, and otherwise the group code.
                    If recInfo.Fields("PriceLvl").Value = True Then
                        PriceLvl = Trim(recProduct.Fields("PriceLvl").Value & "")
                    ElseIf recPBSInfo.Fields("PriceBySupplier").Value = True Then
                        PriceLvl = Trim(recProduct.Fields("PrefSupp").Value & "")
                    Else
                        PriceLvl = Trim(recProduct.Fields("GrpCode").Value & "")
                    End If

                    ' Special prices are matched on customer and on product. The customer side is
                    ' this customer, the customers named in PriceAs and PriceAs2, or the PromoAS
                    ' promo code. The product side is this part, the chosen group key, or a "*"
                    ' group with the product's subgroup, skipping subgroups that contain "|". For
                    ' example, customer C1 priced as C2 gives "(CustCode = 'C1' or CustCode =
                    ' 'C2')".
                    sql = "SELECT CustCode,Group,SubGroup,Disc,GrpPrice,Part,Price,QtyPrice,RefPrice,StartDate,EndDate,PromoCode FROM CustPrce "
                    sql &= "WHERE ((CustCode = '" & Replace(Trim(recCustomer.Fields("Custcode").Value & ""), "'", "''") & "'"
                    If Trim(recCustomer.Fields("PriceAs").Value & "") > "" Then sql &= " or CustCode = '" & Replace(recCustomer.Fields("PriceAs").Value & "", "'", "''") & "'"
                    If Trim(recCustomer.Fields("PriceAs2").Value & "") > "" Then sql &= " or CustCode = '" & Replace(recCustomer.Fields("PriceAs2").Value & "", "'", "''") & "'"
                    If Trim(recCustomer.Fields("PromoAS").Value & "") > "" Then sql &= " or PromoCode = '" & Replace(recCustomer.Fields("PromoAS").Value & "", "'", "''") & "'"
                    sql &= ")"
                    sql &= " and (Part = '" & Replace(Trim(recProduct.Fields("Part").Value & ""), "'", "''") & "'"
                    If PriceLvl > "" Then sql &= " or Group = '" & Replace(PriceLvl, "'", "''") & "'"
                    If Trim(recProduct.Fields("SubGroup").Value & "") > "" And InStr(Trim(recProduct.Fields("SubGroup").Value & ""), "|") = 0 Then sql &= " or (Group = '*' and subgroup='" & Replace(Trim(recProduct.Fields("SubGroup").Value & ""), "'", "''") & "')"
                    sql &= "))"

                    ' Rows are ordered by part, group, subgroup and numeric quantity break before
                    ' they reach SpecPriceArray as a GetRows array.
                    sql &= " ORDER BY  Part, [Group] ASC, SubGroup, val(QtyPrice & '') ASC"
                    rs = dbs.OpenRecordset(sql)

                    If rs.RecordCount > 0 Then
                        ' MoveLast fills RecordCount so that GetRows reads every matching row.
                        rs.MoveLast(0)
                        rs.MoveFirst()
                        Dim rows As Integer = rs.RecordCount
                        Dim spriceArr As Object = New Object
                        If rows > 0 Then
                            spriceArr = rs.GetRows(rows)
                            Dim spricetemp As Double = SpecPriceArray(recCustomer.Fields("PriceLvl").Value & "", Pricetemp, recInfo, recProduct, recCustomer, recPBSInfo, recBusInfo, spriceArr, InStkQty, rows, "", False)
                            ' A zero special price is ignored, leaving the CalcPrice result in
                            ' place.
                            If spricetemp <> 0 Then Pricetemp = spricetemp
                        End If
                    End If
                    rs.Close()
                    ' The promo column follows the first letter of the customer's price level. A
                    ' to F pick Promo1 to Promo6, G to K map to A, and any other letter keeps
                    ' Promo1; so "H2" uses Promo1 and "C" uses Promo3.
                    Dim rule As String = UCase(Mid(Trim(recCustomer.Fields("PriceLvl").Value & ""), 1, 1))
                    Dim Promotemp As Double = 0
                    ' Promotions apply only when the customer's NoPromo is off, both promo dates
                    ' are valid, and Info.PbsDate falls between them inclusively.
                    If recCustomer.Fields("NoPromo").Value = False And IsDate(recProduct.Fields("ProstDate").Value & "") And IsDate(recProduct.Fields("ProFinDate").Value & "") Then
                        Dim dDate1 As Date = CDate(recProduct.Fields("ProstDate").Value)
                        Dim dDate2 As Date = CDate(recProduct.Fields("ProFinDate").Value)
                        Dim PBSDate As Date = CDate(recInfo.Fields("PbsDate").Value & "")
                        If (PBSDate >= dDate1 And PBSDate <= dDate2) Then
                            If rule > "F" And rule < "L" Then rule = "A"
                            Promotemp = Val(recProduct.Fields("Promo1").Value & "")
                            If rule = "A" Then Promotemp = Val(recProduct.Fields("Promo1").Value & "")
                            If rule = "B" Then Promotemp = Val(recProduct.Fields("Promo2").Value & "")
                            If rule = "C" Then Promotemp = Val(recProduct.Fields("Promo3").Value & "")
                            If rule = "D" Then Promotemp = Val(recProduct.Fields("Promo4").Value & "")
                            If rule = "E" Then Promotemp = Val(recProduct.Fields("Promo5").Value & "")
                            If rule = "F" Then Promotemp = Val(recProduct.Fields("Promo6").Value & "")
                        End If
                        ' A promo price replaces the current price only when it is positive and
                        ' lower: 11.00 beats 12.50, but 13.00 is ignored.
                        If Promotemp > 0 And Promotemp < Pricetemp Then
                            Pricetemp = Promotemp
                            CustomerDisc = ""
                        End If
                    End If

                    ' rebate
                    If RebateYN = True And (Val(recCustomer.Fields("Rebate").Value & "") <> 0 And Trim(recProduct.Fields("PriceLvl").Value & "") <> "N") Then
                        ' The rebate is a percentage off, passed through Rounding with 0.01, so
                        ' 10.00 with a rebate of 5 becomes 9.50. Products with PriceLvl "N" are
                        ' excluded.
                        Pricetemp = Pricetemp * (100 - Val(recCustomer.Fields("Rebate").Value & "")) / 100
                        Pricetemp = Rounding(Pricetemp, 0.01)
                    End If

                    ' markup
                    If Val(recProduct.Fields("Markup").Value & "") <> 0 And (Trim(recProduct.Fields("PriceLvl").Value & "") = "N" Or Trim(recProduct.Fields("PriceLvl").Value & "") = "Y") Then
                        Dim di As New DirectoryInfo(DBLocation & "\POLData")
                        If di.Exists Then
                            Pricetemp = Pricetemp * (100 + Val(recProduct.Fields("Markup").Value & "")) / 100
                            Pricetemp = Rounding(Pricetemp, 0.01)
                        End If
                    End If

                    'cycle pricing
                    If Val(recProduct.Fields("Future1").Value & "") > 0 Or Val(recProduct.Fields("Future2").Value & "") > 0 Then
                        Dim di As New DirectoryInfo(DBLocation & "\POLData")
                        If di.Exists Then
                            ' With POLData present, a customer on cycle 1 or 2 gets Future1 or
                            ' Future2 when that value is positive, replacing every earlier
                            ' adjustment.
                            If Val(recCustomer.Fields("Cycle").Value & "") = 1 And Val(recProduct.Fields("Future1").Value & "") > 0 Then
                                Pricetemp = Val(recProduct.Fields("Future1").Value & "")
                            End If
                            If Val(recCustomer.Fields("Cycle").Value & "") = 2 And Val(recProduct.Fields("Future2").Value & "") > 0 Then
                                Pricetemp = Val(recProduct.Fields("Future2").Value & "")
                            End If
                        End If
                    End If

                    'hack for POL
                    Dim d2 As New DirectoryInfo(DBLocation & "\POLData")
                    ' Every net price, cycle prices included, is then raised by 4 percent, so
                    ' 10.00 becomes 10.40.
                    If d2.Exists Then
                        Pricetemp = Pricetemp * 104 / 100
                        Pricetemp = Rounding(Pricetemp, 0.01)
                    End If

                    Line(aNetPrice) = Format(Pricetemp, "#####0.00")
                    Line(aPrice1) = Format(CRefPrice, "#####0.00")
                    Line(aInStkQty) = Format(Val(recProduct.Fields("InStkQty").Value & ""), "#####0")
                    ' Available subtracts CustOrdQty, JCOrdQty and BkOrdQty from stock; for
                    ' example, 20 - 5 - 3 - 2 = 10.
                    Line(aAvail) = Val(recProduct.Fields("InStkQty").Value & "") - Val(recProduct.Fields("CustOrdQty").Value & "") - Val(recProduct.Fields("JCOrdQty").Value & "") - Val(recProduct.Fields("BkOrdQty").Value & "")
                    Line(aDisc) = CustomerDisc

                    ' Consignment stock replaces the totals when consignment is on and a single
                    ' warehouse is set. "ALL" in any letter case keeps the product totals, and a
                    ' missing ProdCsgn row reports 0.
                    If CsgnYN = True And CsgnWH > "" And UCase(CsgnWH) <> "ALL" Then
                        recCsgn.Seek("=", recProduct.Fields("Part").Value & "", CsgnWH)
                        If Not recCsgn.NoMatch Then
                            Line(aInStkQty) = Val(recCsgn.Fields("Instkqty").Value & "")
                            Line(aAvail) = Val(recCsgn.Fields("InStkQty").Value & "") - Val(recCsgn.Fields("CustOrdQty").Value & "") - Val(recCsgn.Fields("JCOrdQty").Value & "") - Val(recCsgn.Fields("BkOrdQty").Value & "")
                        Else
                            Line(aInStkQty) = 0
                            Line(aAvail) = 0
                        End If
                    End If

                    Line(aPicFile) = recProduct.Fields("PictureFile").Value & ""
                    ' A Catalog entry overrides the picture and the features only where its values
                    ' are non-blank.
                    recCatalog.Seek("=", Trim(recProduct.Fields("Part").Value & ""))
                    If Not recCatalog.NoMatch Then
                        If Trim(recCatalog.Fields("PictureFile").Value & "") > "" Then Line(aPicFile) = recCatalog.Fields("PictureFile").Value & ""
                        If Trim(recCatalog.Fields("Features").Value & "") > "" Then Line(aFeatures) = recCatalog.Fields("Features").Value & ""
                    End If
                    ' Category and lead time are written only when the line already has at least
                    ' 17 fields, and pack size and unit sale only when it has at least 19; shorter
                    ' lines are not extended.
                    If Line.Length > aLeadTime Then
                        Line(aCategory) = Trim(recProduct.Fields("Category").Value & "")
                        Line(aLeadTime) = Trim(recProduct.Fields("SuppOrdDate").Value & "")
                    End If
                    If Line.Length > aUnitSale Then
                        Line(aPackSize) = Trim(recProduct.Fields("PackSize").Value & "")
                        Line(aUnitSale) = Trim(recProduct.Fields("UnitSale").Value & "")
                    End If
                End If
                ' Fields are rejoined with "~_", so a resolved line leaves with the same field
                ' count it arrived with.
                SuppProd(i) = String.Join("~_", Line)
            Next
            ' The header was never split into fields, so only its field markers need turning back
            ' before the lines are joined with "~|".
            SuppProd(0) = SuppProd(0).Replace(TB, "~_")
            dx = String.Join("~|", SuppProd)

            recInfo.Close()
            recPBSInfo.Close()
            recBusInfo.Close()
            recCustomer.Close()
            recProduct.Close()
            recProductAlt.Close()
            recCsgn.Close()
            recCatalog.Close()
            dbs.Close()
            dbo.Close()
            Return dx


        Catch ex As Exception
            ' On failure both databases are closed, and the error is logged twice: once with the
            ' method name and once with the full input. The caller then receives "! " followed by
            ' the message.
            closeDB(dbs)
            closeDB(dbo)
            LogError(Me.GetType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod.Name, ex.Message)
            LogError("Function:GetProductStatus dx=" & dx, ex.Message)
            Return "! " & ex.Message
        End Try

    End Function
#End Region

End Class
