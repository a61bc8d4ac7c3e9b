' Fills in product details, stock and customer-specific prices for each line of an order encoded
' with "~|" between lines and "~_" between columns, and returns the order in the same encoding.
' The database lock status is checked first, then the customer, and either failure returns a
' message beginning with "!". For each line after the header, the product is resolved by trying
' Part, OEM, barcode and then ProdAlt lookups in turn. The price then passes through CalcPrice,
' CustPrce special prices, a promotion price, the customer rebate and extra adjustments that apply
' only when a POLData folder exists. CRefPrice, CustomerDisc and CustSpecialPriceOverPQty are
' class fields, and after the call they hold the values set during it.
Imports Microsoft.Office.Interop.Access

Partial Public Class JalneRio

    ''' <summary>
    ''' dx is the encoded order; CustCode must match a Customer row; RebateYN turns on the
    ''' customer's rebate percentage.
    ''' </summary>
    Friend Function GetProductStatus(dx As String, WHArea As String, CustCode As String, DBLocation As String, RebateYN As Boolean) As String
        ' A lock status starting with "!" is returned unchanged before any database is opened.
        Dim lockstatus As String = getLockStatus(DBLocation, "READ", "")
        If Mid(lockstatus, 1, 1) = "!" Then
            Return lockstatus
        End If
        ' These are zero-based column positions within a line, e.g. Qty = 5 is the sixth column.
        ' Position 8 is never read or written.
        Dim LineNo As Integer = 0
        Dim Part As Integer = 1
        Dim OEM As Integer = 2
        Dim Descr As Integer = 3
        Dim InStkQty As Integer = 4
        Dim Qty As Integer = 5
        Dim Extra As Integer = 6
        Dim RefPrice As Integer = 7
        Dim Price As Integer = 9
        Dim LPO As Integer = 10
        Dim AvlQty As Integer = 11
        Dim CustDisc As Integer = 12
        Dim Picturefile As Integer = 13
        Dim ProdFeature As Integer = 14
        Dim Category As Integer = 15
        Dim SuppOrddate As Integer = 16
        Dim PackSize As Integer = 17
        Dim UnitSale As Integer = 18
        Dim Option1 As Integer = 19
        Dim PriceList As Integer = 20

        Dim Dbs As Dao.Database = Nothing
        Dim DbsOnline As Dao.Database = Nothing
        Try
            Dim Warehouse As String = ""
            Dim MyNewTable As New DataTable()
            Dim DBData As New DataSet()

            ' Path rules: "./" is relative to the application folder, a dotted name such as
            ' "pbs.ref" becomes "pbs\ref", and an empty value becomes c:\pbsvb.
            If Left(DBLocation, 2) = "./" Then
                DBLocation = AppDomain.CurrentDomain.BaseDirectory() & Mid(DBLocation, 3, Len(DBLocation) - 2)
                DBLocation = DBLocation.Replace("/", "\")
            End If
            'replace dotnet to directory
            If DBLocation > " " And InStr(DBLocation, "\") = 0 Then
                If InStr(DBLocation, ".") = 0 Then
                    DBLocation = "\" & DBLocation
                End If
                DBLocation = DBLocation.Replace(".", "\")
            End If

            If DBLocation = "" Then
                DBLocation = "c:\pbsvb"
            End If
            ' Eight-character OEM codes are resolved only when a GPCData folder exists under the
            ' database location.
            Dim OEMCheckAllow As Boolean = False
            Dim di As New IO.DirectoryInfo(DBLocation & "\GPCData")
            If di.Exists Then
                OEMCheckAllow = True
            End If
            Dbs = dbEngine.OpenDatabase(DBLocation & "\" & "PBS.Mdb", False, True, ";pwd=" & dbPwd)
            DbsOnline = dbEngine.OpenDatabase(DBLocation & "\" & "PBO.Mdb", False, True, ";pwd=" & dbPwd)
            Dim rs1 As Dao.Recordset = Dbs.OpenRecordset("Select * From Info")
            Dim rs3 As Dao.Recordset = Dbs.OpenRecordset("Select * From PBSInfo")
            Dim rs4 As Dao.Recordset = Dbs.OpenRecordset("Select * From BusInfo")
            ' Single quotes are doubled so CustCode stays inside the SQL string literal.
            Dim rs7 As Dao.Recordset = Dbs.OpenRecordset("Select * from Customer where Custcode = '" & Replace(CustCode, "'", "''") & "'")
            ' These are table-type recordsets, so Seek can be used once Index is set. ProdCsgn is
            ' sought on part plus warehouse.
            Dim rs0 As Dao.Recordset = Dbs.OpenRecordset("Product")
            rs0.Index = "Part"
            Dim rs5 As Dao.Recordset = Dbs.OpenRecordset("ProdAlt")
            rs5.Index = "SupPart"
            Dim rs2 As Dao.Recordset = Dbs.OpenRecordset("ProdCsgn")
            rs2.Index = "Part"
            Dim rs6 As Dao.Recordset = Dbs.OpenRecordset("Catalog")
            rs6.Index = "Part"
            ' The consignment warehouse comes from Info, and a WHArea of two or more characters
            ' overrides it.
            Warehouse = Trim(rs1.Fields("CsgnWH").Value & "")
            If Len(Trim(WHArea)) > 1 Then
                Warehouse = WHArea
            End If
            Dim Consignment As Boolean = CBool(Trim(rs1.Fields("CsgnYN").Value))
            ' With no matching customer, every recordset and both databases are closed before
            ' returning.
            If (rs7.RecordCount = 0) Then
                rs1.Close()
                rs3.Close()
                rs4.Close()
                rs7.Close()
                rs0.Close()
                rs5.Close()
                rs2.Close()
                rs6.Close()
                Dbs.Close()
                DbsOnline.Close()
                Return "! Customer Not Found..." ' exit if customer not found
            End If
            ' The option is reset on every call and then set from the userlist row, if one exists,
            ' through fnTrue.
            CustSpecialPriceOverPQty = False
            Dim rsUL As Dao.Recordset = Dbs.OpenRecordset("Select top 1 [value] from userlist where field = 'option_CustSpecialPriceOverPQty'")
            If rsUL.RecordCount > 0 Then
                CustSpecialPriceOverPQty = fnTrue(rsUL.Fields("Value").Value & "")
            End If
            rsUL.Close()
            Dim breaksign As String = Chr(149)
            Dim newsign As String = Chr(151)
            Dim tidlesign As String = Chr(155)
            ' "~~" is replaced first, so "~~|" becomes breaksign followed by "|" rather than a
            ' line separator.
            dx = dx.Replace("~~", breaksign)
            dx = dx.Replace("~_", newsign)
            dx = dx.Replace("~|", tidlesign)
            Dim Rows As String() = dx.Split(tidlesign) ' tidle split for checking with records
            Dim Flds As String()
            ' Row 0 is the header and is never looked up; only its column separators are restored
            ' afterwards.
            For rcnt As Integer = 1 To Rows.GetUpperBound(0)
                Flds = Rows(rcnt).Split(newsign) ' new line split for checking with records
                Dim prod As String = Flds(Part)
                Dim OemCode As String = Flds(OEM)
                If OEMCheckAllow Then
                    ' An eight-character OEM code that matches Product.OEM replaces the line's
                    ' part with that product's Part.
                    If Len(Trim(OemCode)) = 8 Then
                        'check if oem is part
                        rs0.Index = "OEM"
                        rs0.Seek("=", OemCode)
                        If Not rs0.NoMatch Then
                            prod = rs0.Fields("Part").Value & ""
                            Flds(Part) = prod
                        End If
                    End If
                End If
                If LCase(rs0.Index <> "part") Then
                    rs0.Index = "Part"
                End If
                ' Looks up the part; a match from the OEM step above means prod already holds the
                ' mapped part.
                rs0.Seek("=", prod)
                ' If the part is unknown but the OEM column holds a different non-blank value that
                ' is a part, the two columns swap. For example, Part "X1" and OEM "ABC" become
                ' Part "ABC" and OEM "X1".
                If rs0.NoMatch And (Trim(LCase(OemCode)) <> Trim(LCase(prod)) And Trim(OemCode) > "") Then
                    rs0.Seek("=", OemCode)
                    If rs0.NoMatch = False Then
                        Flds(Part) = OemCode
                        Flds(OEM) = prod
                        prod = Flds(Part)
                    End If
                End If
                If rs0.NoMatch Then ' new part
                    ' A value of ten or more characters whose first three characters give a
                    ' non-zero number is tried as a barcode, and a match puts the product's Part
                    ' in the line.
                    If Len(Trim(prod)) >= 10 And Val(Mid(prod, 1, 3)) > 0 Then
                        rs0.Index = "BarCode"
                        rs0.Seek("=", prod)
                        If Not rs0.NoMatch Then
                            Flds(Part) = rs0.Fields("Part").Value & ""
                            Flds(OEM) = OemCode
                            prod = Flds(Part)
                        End If
                    End If
                End If
                If rs0.NoMatch Then ' new part
                    ' An unknown part longer than three characters is looked up as a supplier part
                    ' in ProdAlt. Its SuppProd gives the product, and its SuppPart goes in the OEM
                    ' column. The Index is reset to Part because the barcode step may have left it
                    ' on BarCode.
                    If Len(Trim(prod)) > 3 Then '  check on ProductAlternative table.... 
                        rs5.Seek("=", prod)
                        If Not rs5.NoMatch Then
                            rs0.Index = "Part"
                            rs0.Seek("=", Trim(rs5.Fields("SuppProd").Value & ""))
                            If Not rs0.NoMatch Then
                                Flds(Part) = rs0.Fields("Part").Value & ""
                                Flds(OEM) = Trim(rs5.Fields("SuppPart").Value & "")
                                prod = Flds(Part)
                            End If
                        End If
                    End If
                End If
                If rs0.NoMatch Then ' new part
                    ' The same ProdAlt lookup is tried with the original OEM code.
                    If Len(Trim(OemCode)) > 3 Then '  check on ProductAlternative table.... 
                        rs5.Seek("=", OemCode)
                        If Not rs5.NoMatch Then
                            rs0.Index = "Part"
                            rs0.Seek("=", Trim(rs5.Fields("SuppProd").Value & ""))
                            If Not rs0.NoMatch Then
                                Flds(Part) = rs0.Fields("Part").Value & ""
                                Flds(OEM) = Trim(rs5.Fields("SuppPart").Value & "")
                                prod = Flds(Part)
                            End If
                        End If
                    End If
                End If
                ' Unresolved lines are marked with description "Not Found" and stock "X", and
                ' their other columns are left as sent.
                If rs0.NoMatch Then
                    Flds(Descr) = "Not Found"
                    Flds(InStkQty) = "X"
                Else
                    Flds(Part) = fnPad(rs0.Fields("Part").Value & "")
                    If OEMCheckAllow Then
                        ' With GPCData present, the product's eight-character OEM fills the OEM
                        ' column unless the line already holds an eight-character value there.
                        If Len(Trim(rs0.Fields("OEM").Value & "")) = 8 Then
                            'check if oem is part
                            If Len(Trim(Flds(OEM))) <> 8 Then
                                Flds(OEM) = Trim(rs0.Fields("OEM").Value & "")
                            End If
                        End If
                    End If
                    Flds(Descr) = fnPad(rs0.Fields("Descr").Value & "")
                    Flds(RefPrice) = Format(Val(rs0.Fields("Price1").Value & ""), "#####0.00")
                    Flds(CustDisc) = ""
                    Dim QtyVal As Integer = Val(Flds(Qty))
                    CRefPrice = Val(rs0.Fields("Price1").Value & "")
                    Dim sp As Double = Val(rs0.Fields("Price1").Value & "")
                    CustomerDisc = ""

                    ' CalcPrice gives the starting price for the customer's price level and the
                    ' order quantity, beginning from Price1.
                    sp = CalcPrice(rs7.Fields("PriceLvl").Value & "", sp, rs1, rs0, rs7, rs3, rs4, QtyVal, "", False)
                    Dim GrpCode As String
                    ' The group used for special prices is the product's PriceLvl when
                    ' Info.PriceLvl is set. Otherwise it is PrefSupp when PBSInfo.PriceBySupplier
                    ' is set, and GrpCode in all other cases.
                    If rs1.Fields("PriceLvl").Value = True Then
                        GrpCode = Trim(rs0.Fields("PriceLvl").Value & "")
                    Else
                        If rs3.Fields("PriceBySupplier").Value = True Then
                            GrpCode = Trim(rs0.Fields("PrefSupp").Value & "")
                        Else
                            GrpCode = Trim(rs0.Fields("GrpCode").Value & "")
                        End If
                    End If
                    Dim SqlStmt As String
                    ' The query selects special prices held under the customer, its PriceAs and
                    ' PriceAs2 customers, or its PromoAS promo code. Each row must match the part,
                    ' the price group, the brand, or a "*" group with the product's subgroup. A
                    ' subgroup containing "|" is left out of the match.
                    SqlStmt = "SELECT CustCode,Group,SubGroup,Disc,GrpPrice,Part,Price,QtyPrice,RefPrice,StartDate,EndDate,PromoCode,Brand FROM CustPrce "
                    SqlStmt = SqlStmt & "WHERE ((CustCode = '" & Replace(Trim(rs7.Fields("Custcode").Value & ""), "'", "''") & "'"
                    If Trim(rs7.Fields("PriceAs").Value & "") > "" Then SqlStmt = SqlStmt & " or CustCode = '" & Replace(rs7.Fields("PriceAs").Value & "", "'", "''") & "'"
                    If Trim(rs7.Fields("PriceAs2").Value & "") > "" Then SqlStmt = SqlStmt & " or CustCode = '" & Replace(rs7.Fields("PriceAs2").Value & "", "'", "''") & "'"
                    If Trim(rs7.Fields("PromoAS").Value & "") > "" Then SqlStmt = SqlStmt & " or PromoCode = '" & Replace(rs7.Fields("PromoAS").Value & "", "'", "''") & "'"
                    SqlStmt = SqlStmt & ")"
                    SqlStmt = SqlStmt & " and (Part = '" & Replace(Trim(rs0.Fields("Part").Value & ""), "'", "''") & "'"
                    If GrpCode > "" Then SqlStmt = SqlStmt & " or Group = '" & Replace(GrpCode, "'", "''") & "'"
                    If Trim(rs0.Fields("Brand").Value & "") > "" Then SqlStmt = SqlStmt & " or Brand = '" & Replace(Trim(rs0.Fields("Brand").Value & ""), "'", "''") & "'"
                    If Trim(rs0.Fields("SubGroup").Value & "") > "" And InStr(Trim(rs0.Fields("SubGroup").Value & ""), "|") = 0 Then SqlStmt = SqlStmt & " or (Group = '*' and subgroup='" & Replace(Trim(rs0.Fields("SubGroup").Value & ""), "'", "''") & "')"
                    SqlStmt = SqlStmt & "))"
                    ' Rows are ordered by Part, Group, SubGroup, Brand and then numeric QtyPrice
                    ' before SpecPriceArray reads them.
                    SqlStmt = SqlStmt & " ORDER BY  Part, [Group] ASC, SubGroup,Brand, val(QtyPrice & '') ASC"
                    Dim rs9 As Dao.Recordset = Dbs.OpenRecordset(SqlStmt)
                    If rs9.RecordCount > 0 Then
                        rs9.MoveLast()
                        rs9.MoveFirst()
                        Dim iRows As Integer = rs9.RecordCount
                        Dim data As Object = New Object
                        If iRows > 0 Then
                            data = rs9.GetRows((iRows))
                            ' A zero result from SpecPriceArray keeps the CalcPrice price.
                            Dim sp1 As Double = SpecPriceArray(rs7.Fields("PriceLvl").Value & "", sp, rs1, rs0, rs7, rs3, rs4, data, QtyVal, iRows, "", False)
                            If sp1 <> 0 Then
                                sp = sp1
                            End If
                        End If
                    End If
                    rs9.Close()
                    Dim lc As String
                    lc = UCase(Mid(Trim(rs7.Fields("PriceLvl").Value & ""), 1, 1))
                    Dim SpecialFlat As Double = 0
                    ' A promotion applies only when the customer allows promos and Info's PbsDate
                    ' falls within the product's start and finish dates, inclusive.
                    If rs7.Fields("NoPromo").Value = False And IsDate(rs0.Fields("ProstDate").Value & "") = True And IsDate(rs0.Fields("ProFinDate").Value & "") = True Then
                        'Start Promo Price
                        Dim SDate As Date = rs0.Fields("ProstDate").Value
                        Dim EDate As Date = rs0.Fields("ProFinDate").Value
                        Dim TDate As Date
                        TDate = rs1.Fields("PbsDate").Value & ""
                        If TDate >= SDate And TDate <= EDate Then
                            ' The first letter of the price level picks Promo1 to Promo6 for A to
                            ' F. Letters G to K count as A, and any other value keeps Promo1.
                            If lc > "F" And lc < "L" Then lc = "A"
                            SpecialFlat = Val(rs0.Fields("Promo1").Value & "")
                            If lc = "A" Then SpecialFlat = Val(rs0.Fields("Promo1").Value & "")
                            If lc = "B" Then SpecialFlat = Val(rs0.Fields("Promo2").Value & "")
                            If lc = "C" Then SpecialFlat = Val(rs0.Fields("Promo3").Value & "")
                            If lc = "D" Then SpecialFlat = Val(rs0.Fields("Promo4").Value & "")
                            If lc = "E" Then SpecialFlat = Val(rs0.Fields("Promo5").Value & "")
                            If lc = "F" Then SpecialFlat = Val(rs0.Fields("Promo6").Value & "")
                        End If
                        ' The promo replaces the price only when it is positive and lower, e.g.
                        ' price 12.50 with Promo2 10.00 at level B gives 10.00.
                        If SpecialFlat > 0 And SpecialFlat < sp Then
                            sp = SpecialFlat
                            CustomerDisc = ""
                        End If
                    End If

                    ' The rebate is a percentage taken off and rounded to cents, e.g. 20.00 with
                    ' Rebate 5 gives 19.00. Products with PriceLvl "N" get no rebate.
                    If (RebateYN = True) And Val(rs7.Fields("Rebate").Value & "") <> 0 And Trim(rs0.Fields("PriceLvl").Value & "") <> "N" Then
                        sp = sp * (100 - Val(rs7.Fields("Rebate").Value & "")) / 100
                        sp = Rounding(sp, 0.01)
                    End If
                    ' The markup percentage is added only for PriceLvl "N" or "Y", and only when a
                    ' POLData folder exists, e.g. 10.00 with Markup 20 gives 12.00.
                    If Val(rs0.Fields("Markup").Value & "") <> 0 And (Trim(rs0.Fields("PriceLvl").Value & "") = "N" Or Trim(rs0.Fields("PriceLvl").Value & "") = "Y") Then
                        Dim di2 As New IO.DirectoryInfo(DBLocation & "\POLData")
                        If di2.Exists Then
                            sp = sp * (100 + Val(rs0.Fields("Markup").Value & "")) / 100
                            sp = Rounding(sp, 0.01)
                        End If
                    End If
                    If Val(rs0.Fields("Future1").Value & "") > 0 Or Val(rs0.Fields("Future2").Value & "") > 0 Then
                        Dim di2 As New IO.DirectoryInfo(DBLocation & "\POLData")
                        If di2.Exists Then
                            ' Customer Cycle 1 or 2 replaces the price outright with Future1 or
                            ' Future2 when that value is positive.
                            If Val(rs7.Fields("Cycle").Value & "") = 1 And Val(rs0.Fields("Future1").Value & "") > 0 Then
                                sp = Val(rs0.Fields("Future1").Value & "")
                            End If
                            If Val(rs7.Fields("Cycle").Value & "") = 2 And Val(rs0.Fields("Future2").Value & "") > 0 Then
                                sp = Val(rs0.Fields("Future2").Value & "")
                            End If
                        End If
                    End If
                    ' With POLData present, the price finally rises by 4 percent, applied after
                    ' the rebate, markup and future prices, e.g. 10.00 becomes 10.40.
                    Dim dib As New IO.DirectoryInfo(DBLocation & "\POLData")
                    If dib.Exists Then
                        sp = sp * 104 / 100
                        sp = Rounding(sp, 0.01)
                    End If
                    ' PriceDecimal chooses two or four decimal places for both the price and the
                    ' reference price.
                    If rs3.Fields("PriceDecimal").Value = False Then
                        Flds(Price) = Format(sp, "#####0.00")
                        Flds(RefPrice) = Format(CRefPrice, "#####0.00")
                    Else
                        Flds(Price) = Format(sp, "#####0.0000")
                        Flds(RefPrice) = Format(CRefPrice, "#####0.0000")
                    End If
                    Flds(InStkQty) = Format(Val(rs0.Fields("InStkQty").Value & ""), "#####0")
                    ' Available quantity is stock less customer and job-card orders, e.g. 10 - 3 -
                    ' 2 = 5.
                    Flds(AvlQty) = Val(rs0.Fields("InStkQty").Value & "") - Val(rs0.Fields("CustOrdQty").Value & "") - Val(rs0.Fields("JCOrdQty").Value & "")
                    Flds(CustDisc) = CustomerDisc


                    ' For a named warehouse other than "ALL", stock figures come from that
                    ' warehouse's ProdCsgn row, and a missing row gives "0" for both.
                    If (Consignment = True) And Warehouse > "" And UCase(Warehouse) <> "ALL" Then
                        rs2.Seek("=", rs0.Fields("Part").Value & "", Warehouse)
                        If Not rs2.NoMatch Then
                            Flds(InStkQty) = Val(rs2.Fields("Instkqty").Value & "")
                            Flds(AvlQty) = Val(rs2.Fields("InStkQty").Value & "") - Val(rs2.Fields("CustOrdQty").Value & "") - Val(rs2.Fields("JCOrdQty").Value & "")
                        Else
                            Flds(InStkQty) = "0"
                            Flds(AvlQty) = "0"
                        End If
                    End If

                    ' Picturefile (position 13) is written on every matched line, so such a line
                    ' needs at least 14 columns. With fewer, an exception is raised and the whole
                    ' call returns "! " with the message.
                    Dim PicFilePath As String = AppDomain.CurrentDomain.BaseDirectory() & "pics\"
                    ' A .jpg in the pics folder is preferred over a .png.
                    If IO.File.Exists(PicFilePath & Trim(rs0.Fields("Part").Value) & ".jpg") Then
                        Flds(Picturefile) = Trim(rs0.Fields("Part").Value) & ".jpg"
                    ElseIf IO.File.Exists(PicFilePath & Trim(rs0.Fields("Part").Value) & ".png") Then
                        Flds(Picturefile) = Trim(rs0.Fields("Part").Value) & ".png"
                    Else
                        Flds(Picturefile) = ""
                    End If

                    ' A Catalog row with a non-blank PictureFile or Features overrides the picture
                    ' name or sets the feature text.
                    rs6.Seek("=", Trim(rs0.Fields("Part").Value & ""))
                    If Not rs6.NoMatch Then
                        If Trim(rs6.Fields("PictureFile").Value & "") > "" Then
                            Flds(Picturefile) = rs6.Fields("PictureFile").Value & ""
                        End If
                        If Trim(rs6.Fields("Features").Value & "") > "" Then
                            Flds(ProdFeature) = rs6.Fields("Features").Value & ""
                        End If

                    End If
                    ' Trailing columns are filled only when the line is long enough, e.g.
                    ' PriceList needs at least 21 columns.
                    If Flds.Length > SuppOrddate Then
                        Flds(Category) = Trim(rs0.Fields("Category").Value & "")
                        Flds(SuppOrddate) = Trim(rs0.Fields("SuppOrdDate").Value & "")
                    End If
                    If Flds.Length > UnitSale Then
                        Flds(PackSize) = Trim(rs0.Fields("PackSize").Value & "")
                        Flds(UnitSale) = Trim(rs0.Fields("UnitSale").Value & "")
                    End If

                    If Flds.Length > PriceList Then
                        Flds(PriceList) = Trim(rs0.Fields("PriceList").Value & "")
                    End If

                End If
                ' Columns are rejoined with "~_", and lines with "~|" below, so the caller
                ' receives the same encoding it sent.
                Rows(rcnt) = String.Join("~_", Flds)
            Next
            Rows(0) = Rows(0).Replace(newsign, "~_")
            dx = String.Join("~|", Rows)
            rs1.Close()
            rs3.Close()
            rs4.Close()
            rs7.Close()
            rs0.Close()
            rs5.Close()
            rs2.Close()
            rs6.Close()
            Dbs.Close()
            DbsOnline.Close()
            Return dx
        Catch ex As Exception
            ' Both databases are closed, and the error is logged twice, the second time with the
            ' order text that failed.
            closeDB(DbsOnline)
            closeDB(Dbs)
            LogError(Me.GetType().Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message)
            LogError("Function:GetProductStatus dx=" & dx, ex.Message)
            Return "! " & ex.Message
        End Try

    End Function

End Class
