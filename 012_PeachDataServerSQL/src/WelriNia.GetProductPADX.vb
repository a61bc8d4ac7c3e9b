' Matches each row of a DX-encoded product list against the PBS Access database. It returns the
' list re-encoded with the store's part code, description, cost, stock and, when a customer is
' given, that customer's price. GetProductPADX first checks the read lock, maps substituted
' characters back and resolves the database folder. It then opens the Info, PBSInfo and BusInfo
' recordsets and the indexed Product, ProdAlt and ProdCsgn recordsets, which every row reuses. For
' each row, a chain of lookups stops at the first product UID found. Customer pricing then runs
' CalcPrice, the CustPrce special prices, promotions, the Price6 override, the rebate and ZZ
' masking in that order.
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Web
Imports System.Web.Mail
Imports System.Data
Imports System.Data.DataTable
Imports System.Data.SqlClient
Imports Microsoft.Office.Interop
Imports System.Data.OleDb
Imports System.Math
Imports System.IO.Compression
Imports GemBox.Spreadsheet

Partial Public Class WelriNia
    Inherits QuasaNo.JalneRio

    ''' <summary>
    ''' maxPA limits how many input rows are processed, and zero means all of them. WHArea selects
    ''' one consignment area, and "ALL" or an empty value means the product's total stock. RebateYN
    ''' enables the customer's rebate percentage. ShowZZPrice keeps real prices for products in
    ''' group ZZ.
    ''' </summary>
    Friend Function GetProductPADX(ByVal dxPA As String, ByVal WHArea As String, ByVal CustCode As String, ByVal SuppCode As String, ByVal DBLocation As String, ByVal RebateYN As Boolean, Optional ByVal ShowZZPrice As Boolean = False, Optional ByVal maxPA As Integer = 0) As String
        Dim msg As String
        Dim db As Microsoft.Office.Interop.Access.Dao.Database
        Dim dt1 As DataTable

        ' Any status that starts with "!" goes straight back to the caller as the result, so
        ' nothing is opened while the database is locked.
        msg = getLockStatus(DBLocation, "READ", "")
        If Mid(msg, 1, 1) = "!" Then Return msg

        ' Callers send "&" as "^" and "<" as "`", so these four values are turned back into their
        ' real characters before they are used in queries and paths.
        CustCode = CustCode.Replace("^", "&").Replace("`", "<")
        SuppCode = SuppCode.Replace("^", "&").Replace("`", "<")
        dxPA = dxPA.Replace("^", "&").Replace("`", "<")
        DBLocation = DBLocation.Replace("^", "&").Replace("`", "<")

        dt1 = New DataTable
        dt1 = CreateDataTableFromDX(dxPA)
        ' Descr is added when the caller did not send it, because every matched row writes a
        ' description.
        If dt1.Columns.Contains("Descr") = False Then dt1.Columns.Add("Descr", System.Type.GetType("System.String"))

        Dim StkCsgnWH As String = ""
        Dim StkCsgnYN As Boolean
        Dim x As Integer
        Dim dt2 As New DataTable
        Dim s As String
        Dim strPath As String = System.AppDomain.CurrentDomain.BaseDirectory & "pics\"
        Dim ds As New DataSet

        ' A leading "./" is relative to the application folder. For example, "./data/shop" becomes
        ' the base directory followed by "data\shop".
        If Left(DBLocation, 2) = "./" Then
            DBLocation = System.AppDomain.CurrentDomain.BaseDirectory & Mid(DBLocation, 3, Len(DBLocation) - 2)
            DBLocation = DBLocation.Replace("/", "\")
        End If

        ' A name with no backslash is treated as dotted folder notation. For example,
        ' "acme.branch" becomes "acme\branch", and "acme" becomes "\acme". An empty value falls
        ' through to c:\pbsvb on the next check.
        If DBLocation > " " And InStr(DBLocation, "\") = 0 Then
            If InStr(DBLocation, ".") = 0 Then DBLocation = "\" & DBLocation
            DBLocation = DBLocation.Replace(".", "\")
        End If

        If DBLocation = "" Then DBLocation = "c:\pbsvb"

        ' The database is opened non-exclusive and read-only, so this method only reads data and
        ' never writes it.
        db = DBEngine.OpenDatabase(DBLocation & "\PBS.Mdb", False, True, ";pwd=" & dbPwd)
        Try

        Dim rsI As Microsoft.Office.Interop.Access.Dao.Recordset
        Dim rsS As Microsoft.Office.Interop.Access.Dao.Recordset
        Dim rsB As Microsoft.Office.Interop.Access.Dao.Recordset
        Dim rsP As Microsoft.Office.Interop.Access.Dao.Recordset
        Dim rsPA As Microsoft.Office.Interop.Access.Dao.Recordset
        Dim rsPC As Microsoft.Office.Interop.Access.Dao.Recordset
        Dim rsC As Microsoft.Office.Interop.Access.Dao.Recordset

        rsI = db.OpenRecordset("Select * From Info")
        rsS = db.OpenRecordset("Select * From PBSInfo")
        rsB = db.OpenRecordset("Select * From BusInfo")

        ' Product, ProdAlt and ProdCsgn are opened as table recordsets so that Seek can be used.
        ' Their Index is switched before each Seek, because each lookup step needs a different
        ' key.
        rsP = db.OpenRecordset("Product")
        rsP.Index = "Part"
        rsPA = db.OpenRecordset("ProdAlt")
        rsPA.Index = "SupPart"
        rsPC = db.OpenRecordset("ProdCsgn")
        rsPC.Index = "Part"

        ' The consignment area from Info is replaced by WHArea when WHArea is longer than one
        ' character. StkCsgnWH is only used for the kit component stock below.
        StkCsgnWH = Trim(rsI!CsgnWH & "")
        If Len(Trim(WHArea)) > 1 Then StkCsgnWH = WHArea
        StkCsgnYN = Trim(rsI!CsgnYN)
        Dim supp As Boolean
        Dim UID As Double
        Dim TargetPart As String
        Dim TargetSKU As String
        Dim TargetBarcode As String
        Dim TargetBrand As String
        Dim TargetSupp As String
        Dim dtr As Microsoft.Office.Interop.Access.Dao.Recordset
        If Trim(CustCode) > "" Then
            ' The flag is reset for each call that has a customer, then set from the userlist
            ' option when that option row exists.
            CustSpecialPriceOverPQty = False
            'read use list options for custspecialpriceoverpqty
            dtr = db.OpenRecordset("Select top 1 [value] from userlist where field = 'option_CustSpecialPriceOverPQty'")
            If dtr.RecordCount > 0 Then
                CustSpecialPriceOverPQty = fnTrue(dtr!Value & "")
            End If
            dtr.Close()
        End If

        Dim AAPI As String
        Dim AltPartPC As String
        AltPartPC = ""
        AAPI = ""
        Dim maxX As Integer
        maxX = dt1.Rows.Count - 1
        ' maxPA caps the last row index processed. For example, with 10 rows and maxPA = 5, rows 0
        ' to 5 are handled and rows 6 to 9 are returned unchanged.
        If maxPA > 0 And maxPA < maxX Then maxX = maxPA
        For x = 0 To maxX
            AltPartPC = ""
            ' Each input row must carry Part, SKU, BarCode, Brand, Supplier and AAPI columns,
            ' because they are read directly here.
            TargetPart = Trim(dt1.Rows(x)!Part)
            TargetSKU = Trim(dt1.Rows(x)!SKU)
            TargetBarcode = Trim(dt1.Rows(x)!BarCode)
            TargetBrand = Trim(dt1.Rows(x)!Brand)
            TargetSupp = Trim(dt1.Rows(x)!Supplier)
            AAPI = Trim(dt1.Rows(x)!AAPI)
            ' Every lookup step below runs only while UID is still 0, so the first step that finds
            ' a product wins.
            UID = 0
            'lookup stk
            If UID = 0 And (Len(AAPI) >= 3) Then
                rsPA.Index = "SupPart"
                rsPA.Seek("=", AAPI)
                If rsPA.NoMatch = False Then
                    Dim sqlstr As String = ""
                    sqlstr = "Select Product.UID, SuppProd, SuppPart,SuppBCode from ProdAlt" _
                    & " inner join product on product.part=prodalt.suppprod" _
                    & " where prodalt.supppart = '" & AAPI.Replace("'", "''") & "' and prodalt.SuppCode ='#AAPI'"
                    Dim rsPAL As Microsoft.Office.Interop.Access.Dao.Recordset = db.OpenRecordset(sqlstr)
                    If rsPAL.RecordCount > 0 Then
                        rsPAL.MoveFirst()
                        UID = Val(rsPAL!UID & "")
                    End If
                    rsPAL.Close()
                End If
            End If
            ' Step 2 matches barcodes of ten or more characters. When the product's brand has
            ' fewer than three characters, it is accepted as is. Otherwise the first three letters
            ' of both brands must match, ignoring case, so "Bosch" matches "BOSCH Ltd".
            If UID = 0 And (Len(TargetBarcode) >= 10) Then
                rsP.Index = "BarCode"
                rsP.Seek("=", TargetBarcode)
                If rsP.NoMatch = False Then
                    If Len(Trim(rsP!Brand & "")) < 3 Then
                        UID = Val(rsP!UID & "")
                    Else
                        If LCase(Mid(Trim(rsP!Brand & ""), 1, 3)) = LCase(Mid(Trim(TargetBrand), 1, 3)) Then
                            UID = Val(rsP!UID & "")
                        End If
                        'might not find the matching brand
                    End If
                End If
            End If
            ' Step 3 matches the input SKU against the product OEM index, with the same
            ' three-letter brand rule.
            If UID = 0 And (Len(TargetSKU) >= 3) Then
                rsP.Index = "OEM"
                rsP.Seek("=", TargetSKU)
                If rsP.NoMatch = False Then
                    If Len(Trim(rsP!Brand & "")) < 3 Then
                        UID = Val(rsP!UID & "")
                    Else
                        If LCase(Mid(Trim(rsP!Brand & ""), 1, 3)) = LCase(Mid(Trim(TargetBrand), 1, 3)) Then
                            UID = Val(rsP!UID & "")
                        End If
                        'might not find the matching brand
                    End If
                End If
            End If
            ' Step 4 requires an input brand of three or more characters. It seeks the part code
            ' exactly.
            If UID = 0 And (Len(Trim(TargetPart)) >= 2 And Len(TargetBrand) >= 3) Then
                rsP.Index = "Part"
                rsP.Seek("=", TargetPart)
                If rsP.NoMatch = False Then
                    If Len(Trim(rsP!Brand & "")) < 3 Then
                        UID = Val(rsP!UID & "")
                    Else
                        If LCase(Mid(Trim(rsP!Brand & ""), 1, 3)) = LCase(Mid(Trim(TargetBrand), 1, 3)) Then
                            UID = Val(rsP!UID & "")
                        End If
                        'might not find the matching brand
                    End If
                End If
            End If
            ' Step 5 removes spaces, hyphens and dots before seeking the CompressedPart index. For
            ' example, "AB-12.3 X" is looked up as "AB123X".
            If UID = 0 And (Len(Trim(TargetPart)) >= 2 And Len(TargetBrand) >= 3) Then
                rsP.Index = "CompressedPart"
                Dim stringpart As String
                stringpart = TargetPart.Replace(" ", "").Replace("-", "").Replace(".", "")
                rsP.Seek("=", stringpart)
                If rsP.NoMatch = False Then
                    If Len(Trim(rsP!Brand & "")) < 3 Then
                        UID = Val(rsP!UID & "")
                    Else
                        If LCase(Mid(Trim(rsP!Brand & ""), 1, 3)) = LCase(Mid(Trim(TargetBrand), 1, 3)) Then
                            UID = Val(rsP!UID & "")
                        End If
                        'might not find the matching brand
                    End If
                End If
            End If
            ' Step 6 searches active ('*') supplier barcodes in ProdAlt. Only the first joined row
            ' is tested against the brand rule.
            If UID = 0 Then
                rsPA.Index = "SuppBCode"
                rsPA.Seek("=", TargetBarcode)
                If rsPA.NoMatch = False Then
                    If Len(Trim(TargetBarcode)) >= 10 Then
                        Dim sqlstr As String = ""
                        sqlstr = "Select Product.UID, SuppProd, SuppPart,SuppBCode,Product.Brand from ProdAlt" _
                        & " inner join product on product.part=prodalt.suppprod" _
                        & " where prodalt.suppbcode = '" & TargetBarcode.Replace("'", "''") & "' and prodalt.Active ='*'"
                        Dim rsPAL As Microsoft.Office.Interop.Access.Dao.Recordset = db.OpenRecordset(sqlstr)
                        If rsPAL.RecordCount > 0 Then
                            rsPAL.MoveFirst()
                            If Len(Trim(rsPAL!Brand & "")) < 3 Then
                                UID = Val(rsPAL!UID & "")
                                ' A match through ProdAlt records the store product code, so the
                                ' row's Part can be marked as an alternate below.
                                AltPartPC = Trim(rsPAL!SuppProd)
                            Else
                                If LCase(Mid(Trim(rsPAL!Brand & ""), 1, 3)) = LCase(Mid(Trim(TargetBrand), 1, 3)) Then
                                    UID = Val(rsPAL!UID & "")
                                    AltPartPC = Trim(rsPAL!SuppProd)
                                End If
                                'might not find the matching brand
                            End If
                        End If
                        rsPAL.Close()
                    End If
                End If
            End If
            ' Step 7 searches active supplier part codes. Several products may share a supplier
            ' part, so the rows are scanned until one passes the brand rule.
            If UID = 0 And Len(Trim(TargetPart)) >= 2 Then
                rsPA.Index = "SupPart"
                rsPA.Seek("=", TargetPart)
                If rsPA.NoMatch = False Then
                    Dim sqlstr As String = ""
                    sqlstr = "Select Product.UID, SuppProd, SuppPart,Product.Brand,Product.Descr from ProdAlt" _
                    & " inner join product on product.part=prodalt.suppprod" _
                    & " where prodalt.supppart = '" & TargetPart.Replace("'", "''") & "' and prodalt.active ='*'"
                    Dim rsPAL As Microsoft.Office.Interop.Access.Dao.Recordset = db.OpenRecordset(sqlstr)
                    If rsPAL.RecordCount > 0 Then
                        rsPAL.MoveFirst()
                        Do While rsPAL.EOF = False
                            If Len(Trim(rsPAL!Brand & "")) < 3 Then
                                UID = Val(rsPAL!UID & "")
                                AltPartPC = Trim(rsPAL!SuppProd)
                            Else
                                If LCase(Mid(Trim(rsPAL!Brand & ""), 1, 3)) = LCase(Mid(Trim(TargetBrand), 1, 3)) Then
                                    UID = Val(rsPAL!UID & "")
                                    AltPartPC = Trim(rsPAL!SuppProd)
                                End If
                                'might not find the matching brand
                            End If
                            If UID > 0 Then Exit Do
                            rsPAL.MoveNext()
                        Loop
                    End If
                    rsPAL.Close()
                End If
            End If
            ' InStkQty is cleared first, so a row with no match returns an empty stock value and
            ' keeps its other fields.
            dt1.Rows(x)!InStkQty = ""
            If UID > 0 Then
                rsP.Index = "UID"
                rsP.Seek("=", UID)
                If rsP.NoMatch = False Then
                    dt1.Rows(x)!Part = rsP!Part & ""
                    ' Matches made through ProdAlt return the store code with a "*" prefix, for
                    ' example "*ABC123".
                    If AltPartPC > "" Then dt1.Rows(x)!Part = "*" & AltPartPC
                    dt1.Rows(x)!Descr = rsP!Descr & ""
                    ' Price starts at 0 and stays 0 when no customer is given. RefPrice is the
                    ' Price1 list price.
                    dt1.Rows(x)!RefPrice = Val(rsP!Price1 & "")
                    dt1.Rows(x)!Price = 0
                    dt1.Rows(x)!Cost = Val(rsP!LastCost & "")
                    ' When consignment stock is on and a specific area is requested, Available
                    ' comes from that area's ProdCsgn record, and is 0 if the area has none.
                    ' Otherwise it is the product's total InStkQty.
                    If StkCsgnYN = True And WHArea > "" And UCase(WHArea) <> "ALL" Then
                        rsPC.Seek("=", rsP!Part & "", WHArea)
                        If rsPC.NoMatch = False Then
                            dt1.Rows(x)!Available = Val(rsPC!InStkQty & "")
                        Else
                            dt1.Rows(x)!Available = 0
                        End If
                    Else
                        dt1.Rows(x)!InStkQty = Val(rsP!InStkQty & "")
                        dt1.Rows(x)!Available = Val(rsP!InStkQty & "")
                    End If
                    ' With consignment on, InStkQty is overwritten by a per-area list built from
                    ' the ProdCsgn rows for this part. Str adds a leading space to positive
                    ' numbers, so the list reads like "W1: 5,W2: 3".
                    If StkCsgnYN = True Then
                        Dim Total As Double
                        Total = 0
                        Dim sAreas As String = ""
                        ' Seeking ">=" with a null area positions on the first ProdCsgn record for
                        ' the part. The loop then stops when the part changes or the table ends.
                        rsPC.Seek(">=", Trim(rsP!Part & ""), DBNull.Value)
                        If rsPC.NoMatch = False Then
                            Do While Trim(rsPC!Part & "") = Trim(rsP!Part & "")
                                If sAreas > "" Then sAreas &= ","
                                sAreas &= Trim(rsPC!Area & "") & ":" & Str(Val(rsPC!InStkQty & ""))
                                Total += Val(rsPC!InStkQty & "")
                                rsPC.MoveNext()
                                If rsPC.EOF Then Exit Do
                            Loop
                        End If
                        dt1.Rows(x)!InStkQty = sAreas
                    Else
                        dt1.Rows(x)!InStkQty = Val(rsP!InStkQty & "")
                    End If
                    ' These class-level fields are reset for each matched product before CalcPrice
                    ' and SpecPriceArray run.
                    CustomerDisc = ""
                    CustomerPLvl = ""
                    QtyPriceLevels = ""
                    If CustCode > "" Then
                        rsC = db.OpenRecordset("Select CustCode, PriceLvl, PriceAs, PriceAs2,PromoAS, Rebate, GSTExempt, NoPromo, PriceLastInvoiced,OverRideF8,PrimarySupplierPriceF,EnforcePriceF,Cycle from Customer where Custcode = '" & CustCode.Replace("'", "''") & "'")
                        If rsC.EOF = False Then
                        CRefPrice = Val(rsP!Price1 & "")
                        Dim RefPrice As Double = Val(rsP!Price1 & "")
                        Dim PrntRetail As Single
                        CustomerDisc = ""
                        CustomerPLvl = ""
                        QtyPriceLevels = ""
                        ' CalcPrice gives the customer's base price for its price level, starting
                        ' from Price1. CRefPrice keeps Price1 as the list price to display.
                        RefPrice = CalcPrice(rsC!PriceLvl & "", RefPrice, rsI, rsP, rsC, rsS, rsB, PrntRetail, "", False)
                        '----------------------------------------PRICE LAST INVOICED---------------------------------------
                        If rsC!PriceLastInvoiced = True Then
                            Dim rsSt As Microsoft.Office.Interop.Access.Dao.Recordset
                            ' When the customer is priced at the last invoiced price, the most
                            ' recent 'IE' transaction for this customer and part is used. Only
                            ' transactions due within three months before Info.PbsDate count, and
                            ' that transaction replaces both the list price and the sell price.
                            rsSt = db.OpenRecordset("Select top 1 Part,RefPrice,Price from Stktrans where Reference ='" & Replace(Trim(rsC!CustCode & ""), "'", "''") & "' and Part ='" & Replace(rsP!Part & "", "'", "''") _
                            & "'  and Trntype = 'IE' and DueDate>#" & Format(DateAdd("m", -3, rsI!PbsDate & ""), "dd/MMM/yyyy") & "# Order By DueDate Desc ")
                            If rsSt.RecordCount > 0 Then
                                CRefPrice = Val(rsSt!RefPrice & "")
                                RefPrice = Val(rsSt!Price & "")
                            End If
                            rsSt.Close()
                        End If
                        '---------------------------------------END OF PRICE LAST INVOICED---------------------------------------

                        Dim TCustPLvl As String
                        ' The group key used to match CustPrce rows comes from the product
                        ' PriceLvl, the preferred supplier or GrpCode. Which one is used depends
                        ' on the Info and PBSInfo switches.
                        If rsI.Fields("PriceLvl").Value = True Then
                            TCustPLvl = Trim(rsP!PriceLvl & "")
                        ElseIf rsS!PriceBySupplier = True Then
                            TCustPLvl = Trim(rsP!PrefSupp & "")
                        Else
                            TCustPLvl = Trim(rsP!GrpCode & "")
                        End If
                        ' The query selects special-price rows for the customer, its PriceAs and
                        ' PriceAs2 codes, or its promo code. These rows must apply to this part,
                        ' its group, its brand, or a wildcard group with this subgroup. Subgroups
                        ' containing "|" are left out of the query.
                        s = "SELECT CustCode,Group,SubGroup,Disc,GrpPrice,Part,Price,QtyPrice,RefPrice,StartDate,EndDate,PromoCode,Brand FROM CustPrce "
                        s &= "WHERE ((CustCode = '" & Replace(Trim(rsC!Custcode & ""), "'", "''") & "'"
                        If Trim(rsC!PriceAs & "") > "" Then s &= " or CustCode = '" & Replace(rsC!PriceAs & "", "'", "''") & "'"
                        If Trim(rsC!PriceAs2 & "") > "" Then s &= " or CustCode = '" & Replace(rsC!PriceAs2 & "", "'", "''") & "'"
                        If Trim(rsC!PromoAS & "") > "" Then s &= " or PromoCode = '" & Replace(rsC!PromoAS & "", "'", "''") & "'"
                        s &= ")"
                        s &= " and (Part = '" & Replace(Trim(rsP!Part & ""), "'", "''") & "'"
                        If TCustPLvl > "" Then s &= " or Group = '" & Replace(TCustPLvl, "'", "''") & "'"
                        If Trim(rsP!Brand & "") > "" Then s &= " or Brand = '" & Replace(Trim(rsP!Brand & ""), "'", "''") & "'"
                        If Trim(rsP!SubGroup & "") > "" And InStr(Trim(rsP!SubGroup & ""), "|") = 0 Then s &= " or (Group = '*' and subgroup='" & Replace(Trim(rsP!SubGroup & ""), "'", "''") & "')"
                        s &= "))"
                        s &= " ORDER BY  Part, [Group] ASC, SubGroup,Brand, val(QtyPrice & '') ASC"
                        Dim rsPP As Microsoft.Office.Interop.Access.Dao.Recordset
                        rsPP = db.OpenRecordset(s)
                        Dim CPRc As Integer
                        Dim SpecP As Double
                        SpecP = 0
                        If rsPP.RecordCount > 0 Then
                            ' DAO reports the full RecordCount only after moving to the last
                            ' record, so MoveLast runs before the count sizes GetRows.
                            rsPP.MoveLast(0)
                            rsPP.MoveFirst()
                            CPRc = rsPP.RecordCount
                            Dim CPR As Object = New Object
                            If CPRc > 0 Then
                                CPR = rsPP.GetRows(CPRc)
                                SpecP = SpecPriceArray(rsC!PriceLvl & "", RefPrice, rsI, rsP, rsC, rsS, rsB, CPR, PrntRetail, CPRc, "", False)
                                ' A special price replaces the CalcPrice result only when
                                ' SpecPriceArray returns a value other than 0.
                                If SpecP <> 0 Then RefPrice = SpecP
                            End If
                        End If
                        rsPP.Close()

                        Dim PriceLvL As String
                        PriceLvL = UCase(Mid(Trim(rsC.Fields("PriceLvl").Value & ""), 1, 1))
                        Dim Promo As Double
                        Promo = 0
                        Dim PromoApplied As Boolean = False
                        If rsC.Fields("NoPromo").Value = False And IsDate(rsP.Fields("ProstDate").Value & "") = True And IsDate(rsP.Fields("ProFinDate").Value & "") = True Then
                            Dim StartDate As Date = rsP.Fields("ProstDate").Value
                            Dim EndDate As Date = rsP.Fields("ProFinDate").Value
                            Dim CurrDate As Date = rsI.Fields("PbsDate").Value & ""
                            If (CurrDate >= StartDate And CurrDate <= EndDate) Then
                                ' Customer levels G to K use the level A promotion. Any level
                                ' outside A to F falls back to Promo1.
                                If PriceLvL > "F" And PriceLvL < "L" Then PriceLvL = "A"
                                Promo = Val(rsP.Fields("Promo1").Value & "")
                                If PriceLvL = "A" Then Promo = Val(rsP.Fields("Promo1").Value & "")
                                If PriceLvL = "B" Then Promo = Val(rsP.Fields("Promo2").Value & "")
                                If PriceLvL = "C" Then Promo = Val(rsP.Fields("Promo3").Value & "")
                                If PriceLvL = "D" Then Promo = Val(rsP.Fields("Promo4").Value & "")
                                If PriceLvL = "E" Then Promo = Val(rsP.Fields("Promo5").Value & "")
                                If PriceLvL = "F" Then Promo = Val(rsP.Fields("Promo6").Value & "")
                            End If
                            ' A promotion is applied only when it is positive and below the
                            ' current price, and it clears the customer discount text.
                            If Promo > 0 And Promo < RefPrice Then
                                PromoApplied = True
                                RefPrice = Promo
                                CustomerDisc = ""
                            End If
                        End If
                        ' When the customer uses primary-supplier pricing and the product has a
                        ' positive Price6 flagged as retail, Price6 may become the price. That
                        ' happens in either of two cases. In the first, there is no promotion, no
                        ' special price, and the customer's level is blank or A. In the second,
                        ' the customer enforces Price6 and either there is no promotion or Price6
                        ' is lower than the current price.
                        If rsC.Fields("PrimarySupplierPriceF").Value = True And Val(rsP.Fields("Price6").Value & "") > 0 And rsP.Fields("PriceFRetail").Value = True Then
                            If rsI.Fields("PrntRetail").Value = True Then CRefPrice = Val(rsP.Fields("Price6").Value & "")
                            If (((Not PromoApplied) And SpecP = 0 And (Trim(rsC.Fields("PriceLvl").Value & "") = "" Or Trim(rsC.Fields("PriceLvl").Value & "") = "A")) Or (rsC.Fields("EnforcePriceF").Value = True And (Not PromoApplied Or Val(rsP.Fields("Price6").Value & "") < RefPrice))) Then
                                CRefPrice = Val(rsP.Fields("Price6").Value & "")
                                RefPrice = Val(rsP.Fields("Price6").Value & "")
                                CustomerDisc = ""
                                CustomerPLvl = ""
                            End If
                        End If
                        If RebateYN = True And Val(rsC.Fields("Rebate").Value & "") <> 0 And Trim(rsP!PriceLvl & "") <> "N" Then
                            ' The rebate is a percentage taken off both prices and rounded to
                            ' cents. For example, a price of 50 with a 10 rebate becomes 45.
                            ' Products whose PriceLvl is "N" are excluded.
                            RefPrice = (RefPrice * (100.0 - Val(rsC.Fields("Rebate").Value & ""))) / 100.0
                            RefPrice = Rounding(RefPrice, 0.01)
                            CRefPrice = (CRefPrice * (100.0 - Val(rsC.Fields("Rebate").Value & ""))) / 100.0
                            CRefPrice = Rounding(CRefPrice, 0.01)
                        End If
                        If ShowZZPrice = False Then
                            ' Unless the caller asks for them, products in group ZZ return 0.001
                            ' for both prices.
                            If Trim(rsP!GrpCode & "") = "ZZ" Then
                                CRefPrice = 0.001
                                RefPrice = 0.001
                            End If
                        End If
                        ' The list price shown is never below the sell price.
                        If CRefPrice < RefPrice Then CRefPrice = RefPrice
                        rsC.Close()
                        dt1.Rows(x)!RefPrice = CRefPrice
                        dt1.Rows(x)!Price = RefPrice
                        Else
                            rsC.Close()
                        End If
                    End If
                    ' Products with "PACK" as the first or second preferred supplier are kits, and
                    ' their availability is derived from their components.
                    supp = False
                    If UCase(rsP!PrefSupp & "") = "PACK" Or UCase(rsP!PrefSupp2 & "") = "PACK" Then supp = True
                    If supp = True Then
                        Dim rsPK As Microsoft.Office.Interop.Access.Dao.Recordset
                        Dim mPQty As Double = 0
                        Dim mNQty As Double = 0
                        Dim mPK As Double = -1
                        Dim mNPK As Double = -1
                        Dim dKQty As Double = 0
                        ' Only components with KitQty of at least 0.001 are read, which keeps the
                        ' divisions below away from zero.
                        rsPK = db.OpenRecordset("Select * from Kit where KitCode ='" & Replace(fnPad(rsP.Fields("Part").Value & ""), "'", "''") & "' and KitQty >=.001")
                        If rsPK.RecordCount > 0 Then
                            rsPK.MoveFirst()
                            ' rsP is switched to the Part index for component seeks. The target
                            ' product's fields have already been copied by this point.
                            rsP.Index = "Part"
                            'go through the kit components
                            Do While rsPK.EOF = False
                                dKQty = Val(rsPK.Fields("KitQty").Value)
                                mPQty = 0
                                mNQty = 0
                                If StkCsgnYN = True And StkCsgnWH > "" And UCase(StkCsgnWH) <> "ALL" Then
                                    rsPC.Seek("=", rsPK.Fields("KitPart").Value & "", StkCsgnWH)
                                    If rsPC.NoMatch = False Then
                                        ' mPQty counts whole kits from on-hand stock. mNQty counts
                                        ' whole kits after customer and job orders. For example,
                                        ' stock 10, orders 2 and KitQty 3 gives 3 and 2.
                                        mPQty = Int(Val(rsPC.Fields("Instkqty").Value & "") / dKQty)
                                        mNQty = Int((Val(rsPC.Fields("Instkqty").Value & "") - Val(rsPC.Fields("CustOrdQty").Value & "") - Val(rsPC.Fields("JCOrdQty").Value & "")) / dKQty)
                                    End If
                                Else
                                    rsP.Seek("=", rsPK.Fields("KitPart").Value & "")
                                    If rsP.NoMatch = False Then
                                        mPQty = Int(Val(rsP.Fields("Instkqty").Value & "") / dKQty)
                                        mNQty = Int((Val(rsP.Fields("Instkqty").Value & "") - Val(rsP.Fields("CustOrdQty").Value & "") - Val(rsP.Fields("JCOrdQty").Value & "")) / dKQty)
                                    End If
                                End If
                                If mPQty < 0 Then mPQty = 0
                                If mNQty < 0 Then mNQty = 0
                                ' -1 marks "no component yet", so the first component sets the
                                ' minimum. The kit count is the smallest count across all
                                ' components. Available is raised to that net count only when it
                                ' exceeds the current value.
                                If mPQty <= mPK Or mPK = -1 Then
                                    mPK = mPQty
                                End If
                                If mNQty <= mNPK Or mNPK = -1 Then
                                    mNPK = mNQty
                                End If
                                rsPK.MoveNext()
                            Loop
                            'set the available qty
                            If mNPK > Val(dt1.Rows(x)!Available) Then dt1.Rows(x)!Available = Format(mNPK, "#####0")
                        End If
                        rsPK.Close()
                    End If
                End If
            End If
        Next
        rsI.Close()
        rsS.Close()
        rsB.Close()
        rsP.Close()
        rsPA.Close()
        rsPC.Close()
        db.Close()
        Catch
            closeDB(db)
            Throw
        End Try
        Dim DxData As String
        ' The updated table, including unmatched and unprocessed rows, is encoded back into the DX
        ' string format for the caller.
        DxData = CreateDXFromDataTable(dt1, 0)
        Return DxData
    End Function
End Class
