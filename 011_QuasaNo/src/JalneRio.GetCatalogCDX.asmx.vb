' Builds a delimited catalog listing for one customer: it runs the caller's SQL against a catalog
' database, then enriches each returned part with stock, kit availability, notes, a picture file
' and a customer-specific price taken from the main PBS database. The main database is opened
' through DAO so Product, ProdCsgn and ProdSpec can be read with indexed Seek calls, while the
' catalog query and its row count go through an OLE DB adapter. Pricing is delegated to CalcPrice
' and SpecPriceArray, and the class-level values QtyPriceLevels, CustomerDisc and CRefPrice are
' reset before each part is priced and read afterwards. The result is a header record followed by
' one record per row, with fields joined by "~_" and records by "~|"; failures return text
' starting with "!".
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.ComponentModel
Imports System.Web
Imports System.Data.Odbc
Imports System.Data.OleDb
Imports Microsoft.Office.Interop
Imports Microsoft.Office.Interop.Access
Imports System.Runtime.InteropServices
Imports System.Data.SqlClient
Imports Microsoft.Reporting.WebForms
Imports System.Web.Configuration
Imports System.Net.Mail
Imports System.IO
Imports System.IO.Compression
Imports GemBox.Spreadsheet


Partial Public Class JalneRio

    ''' <summary>
    ''' strSQL must contain "from " because the count query is cut out of it. DBLocation may be
    ''' empty or start with "./". WHArea replaces the default consignment warehouse only when it is
    ''' longer than one character. RebateYN switches on the customer rebate, and PricingQty is
    ''' handed to the pricing helpers.
    ''' </summary>
    Private Function GetCatalogCDX(ByVal strSQL As String, ByVal DBLocation As String, ByVal db As String, ByVal CustCode As String, ByVal WHArea As String, ByVal SearchRecords As Integer, ByVal RebateYN As Boolean, ByVal PricingQty As Single) As String

        Dim i As Integer
        Dim In_Rst, CsgnEN_Rst, In_Rst2 As DAO.Recordset
        Dim strArea As String = ""
        Dim KitCsgn As Boolean
        Dim In_Db As DAO.Database
        Dim TmpStr As String
        Dim Ds5 As New DataSet
        Dim StrOut As String
        Dim SpecEn_Rst As DAO.Recordset
        Dim FieldCount As Integer
        Dim lngCount As Integer
        Dim RecordCount As Integer
        Dim GeneralVariables(), Records() As String
        Dim TmpRefPrice As Double
        Dim BypassSpecs As Boolean = False
        Dim cwConn As String
        Dim myConn As OleDbConnection
        Dim sqlda As OleDbDataAdapter
        Dim CustomerPriceLevel As String

        Dim dblPromo As Double

        Dim strAppPath As String = System.AppDomain.CurrentDomain.BaseDirectory

        Dim rstSQL As DAO.Recordset
        Dim strSQL1 As String

        ' A location starting with "./" is resolved against the application base directory and its
        ' forward slashes become backslashes, so "./data/x" becomes the base directory followed by
        ' "data\x".
        If Left(DBLocation, 2) = "./" Then
            DBLocation = strAppPath & Mid(DBLocation, 3, Len(DBLocation) - 2)
            For i = 1 To Len(DBLocation)
                If Mid(DBLocation, i, 1) = "/" Then Mid(DBLocation, i, 1) = "\"
            Next i
        End If
        If DBLocation = "" Then
            DBLocation = strAppPath
        End If
        ' A caret is turned back into "&" and a backtick into "<" in the location, the database
        ' name and the query, and "&gt;" becomes ">" in the query, before any of them are used.
        DBLocation = DBLocation.Replace("^", "&")
        DBLocation = DBLocation.Replace("`", "<")
        ' Guarantees a trailing backslash, because the catalog connection string below appends
        ' "Catalog\" directly to this path.
        If Not Right(DBLocation, 1) = "\" Then DBLocation = DBLocation & "\"
        db = db.Replace("^", "&")
        db = db.Replace("`", "<")
        strSQL = strSQL.Replace("^", "&")
        strSQL = strSQL.Replace("`", "<")
        strSQL = strSQL.Replace("&gt;", ">")

        ' Times only the setup phase; it is stopped once the header record has been built.
        Dim stopwatch As Stopwatch = New Stopwatch()
        stopwatch.Start()
        Try
            ' Opens PBS.Mdb shared and read-only with the class-level dbPwd; every recordset below
            ' comes from this handle and is closed before any return.
            In_Db = DBEngine.OpenDatabase(DBLocation & "\PBS.Mdb", False, True, ";pwd=" & dbPwd)

            ''query opens

            In_Rst = In_Db.OpenRecordset("Select * From Info")

            ' PBSInfo and Businfo are settings tables passed straight to the pricing helpers; Info
            ' also supplies CsgnWH, CsgnYN, PriceLvl and PbsDate here.
            In_Rst2 = In_Db.OpenRecordset("Select * From PBSInfo")
            Dim BusRst As DAO.Recordset = In_Db.OpenRecordset("Select * From Businfo")
            ' Quotes in the customer code are doubled so the literal stays valid. An empty result
            ' triggers the early return below.
            Dim CustRst As DAO.Recordset = In_Db.OpenRecordset("Select * from Customer where Custcode = '" & Replace(CustCode, "'", "''") & "'")
            ' These are table-type recordsets indexed on "Part" so that Seek can position them per
            ' row. ProdCsgn is sought on part plus area.
            Dim ProdEN_Rst0 As DAO.Recordset = In_Db.OpenRecordset("Product")
            ProdEN_Rst0.Index = "Part"
            CsgnEN_Rst = In_Db.OpenRecordset("ProdCsgn")
            CsgnEN_Rst.Index = "Part"
            SpecEn_Rst = In_Db.OpenRecordset("ProdSpec")
            SpecEn_Rst.Index = "Part"
            ' MoveFirst and MoveLast make RecordCount complete. More than 100 spec rows switch
            ' note lookup to ProdSpec, so with 150 rows Notes is left blank and CatalogNotes comes
            ' from Specs.
            If SpecEn_Rst.RecordCount > 0 Then
                SpecEn_Rst.MoveFirst()
                SpecEn_Rst.MoveLast()
                If SpecEn_Rst.RecordCount > 100 Then
                    BypassSpecs = True
                End If
            End If

            Dim Cat_rst0 As DAO.Recordset = In_Db.OpenRecordset("Catalog")
            Cat_rst0.Index = "Part"

            ' The default consignment warehouse comes from Info. A one-character WHArea is
            ' ignored, so "A" keeps CsgnWH while "AB" replaces it.
            strArea = Trim((In_Rst.Fields("CsgnWH").Value & ""))
            If Len(Trim(WHArea)) > 1 Then strArea = WHArea

            ' When set, stock figures can come from consignment areas instead of the product
            ' record.
            KitCsgn = Trim(In_Rst.Fields("CsgnYN").Value)
            ' An unknown customer closes every recordset and the database and returns the
            ' "!"-prefixed message callers use to detect failure.
            If CustRst.RecordCount = 0 Then
                In_Rst.Close() : In_Rst2.Close() : BusRst.Close() : CsgnEN_Rst.Close() : CustRst.Close() : SpecEn_Rst.Close() : ProdEN_Rst0.Close() : Cat_rst0.Close()
                In_Db.Close()
                Return "! Customer Not Found..."
            End If

            ' The class-level option is reset on every call so a previous call's value cannot
            ' carry over; it stays False when userlist has no such row.
            CustSpecialPriceOverPQty = False
            Dim rstuserlist As DAO.Recordset = In_Db.OpenRecordset("Select top 1 [value] from userlist where field = 'option_CustSpecialPriceOverPQty'")
            If rstuserlist.RecordCount > 0 Then
                CustSpecialPriceOverPQty = fnTrue(rstuserlist.Fields("Value").Value & "")
            End If
            rstuserlist.Close()

            Dim OleCommand As OleDbCommand

            OleCommand = New OleDbCommand

            ' Points at the named database under the Catalog folder with read mode. Jet 4.0 is
            ' used unless dbVersion12.ini exists in the base directory, which switches to ACE
            ' 12.0.
            cwConn = "Provider=Microsoft.JET.OLEDB.4.0;data source=" & DBLocation & "Catalog\" & db & ";Jet OLEDB:Database Password=YOUR_DB_PASSWORD;Mode = Read;"
            If System.IO.File.Exists(System.AppDomain.CurrentDomain.BaseDirectory & "dbVersion12.ini") Then
                cwConn = "Provider=Microsoft.ACE.OLEDB.12.0;data source=" & DBLocation & "Catalog\" & db & ";Jet OLEDB:Database Password=YOUR_DB_PASSWORD;Mode = Read;"
            End If
            myConn = New OleDbConnection(cwConn)

            Dim iPos3, iPos4 As Integer
            ' Builds the count query from the text after the first "from " up to just before "
            ' order by". For "Select * from Cat where X=1 order by Part", iPos3 is 10 and iPos4 is
            ' 29, so Mid takes 18 characters, "from Cat where X=1". A query without "from " makes
            ' Mid fail, and that ends in the catch block.
            iPos3 = InStr(LCase(strSQL), "from ")
            iPos4 = InStr(LCase(strSQL), "order by")
            If iPos4 > 0 Then
                strSQL1 = "Select Count (*) " & Mid(strSQL, iPos3, iPos4 - iPos3 - 1)
            Else
                strSQL1 = "Select Count (*) " & Mid(strSQL, iPos3, Len(strSQL) - iPos3 + 1)
            End If


            Dim daTotal As OleDbDataAdapter = New OleDbDataAdapter(strSQL1, myConn)
            Dim dsTotal As DataSet = New DataSet
            daTotal.Fill(dsTotal, "tbl")
            If dsTotal.Tables(0).Rows.Count > 0 Then
                ' This total goes into header field 0, so callers see how many rows match even
                ' though every filled row is listed below.
                RecordCount = dsTotal.Tables(0).Rows(0)(0)
            Else
                RecordCount = 0
            End If

            sqlda = New OleDbDataAdapter(strSQL, myConn)

            ' The rows are re-sorted client-side by PartDesc, which overrides any ORDER BY in the
            ' query. ToTable makes a sorted copy that replaces the original table at index 0, so
            ' the query must return a PartDesc column.
            sqlda.Fill(Ds5, "tbl")
            Ds5.Tables(0).DefaultView.Sort = "PartDesc"
            Dim dtSorted As DataTable = Ds5.Tables(0).DefaultView.ToTable()
            Ds5.Tables.RemoveAt(0)
            Ds5.Tables.Add(dtSorted)
            sqlda.Dispose()
            myConn.Dispose()

            FieldCount = Ds5.Tables(0).Columns.Count
            lngCount = Ds5.Tables(0).Rows.Count
            ' Each record has 36 fields, indexes 0 to 35. Records has one extra slot because index
            ' 0 holds the header.
            ReDim GeneralVariables(35)
            ReDim Records(lngCount)
            ' In the header, field 0 carries the total count instead of a name, and the remaining
            ' entries name the positions that every data record fills.
            GeneralVariables(0) = RecordCount
            GeneralVariables(1) = "Make"
            GeneralVariables(2) = "Model"
            GeneralVariables(3) = "Series"
            GeneralVariables(4) = "Year"
            GeneralVariables(5) = "Engine"
            GeneralVariables(6) = "Item"
            GeneralVariables(7) = "Part"
            GeneralVariables(8) = "Description"
            GeneralVariables(9) = "PartDesc"
            GeneralVariables(10) = "InStkQty"
            GeneralVariables(11) = "Available"
            GeneralVariables(12) = "Status"
            GeneralVariables(13) = "PackSize"
            GeneralVariables(14) = "Notes"
            GeneralVariables(15) = "RefPrice"
            GeneralVariables(16) = "Disc"
            GeneralVariables(17) = "Price"
            GeneralVariables(18) = "PictureFile"
            GeneralVariables(19) = "UID"
            GeneralVariables(20) = "QtyPriceLevels"
            GeneralVariables(21) = "CustOrdQty"
            GeneralVariables(22) = "BkOrdQty"
            GeneralVariables(23) = "ConsolidatedInStkQty"
            GeneralVariables(24) = "Catalog"
            GeneralVariables(25) = "CatalogNotes"
            GeneralVariables(26) = "PartNote"
            GeneralVariables(27) = "AveCost"
            GeneralVariables(28) = "Price1"
            GeneralVariables(29) = "Price2"
            GeneralVariables(30) = "Price3"
            GeneralVariables(31) = "Price4"
            GeneralVariables(32) = "Price5"
            GeneralVariables(33) = "Price6"
            GeneralVariables(34) = "Qty"
            GeneralVariables(35) = "Category"
            Records(0) = Join(GeneralVariables, "~_")
            stopwatch.Stop()
            Dim stopwatch1 As Stopwatch = New Stopwatch()
            ' Field 0 of each data record is the zero-based row index. Every other field is
            ' cleared first because many are set only conditionally, and stale values would
            ' otherwise leak from the previous part.
            For r = 0 To lngCount - 1
                GeneralVariables(0) = r
                For i = 1 To GeneralVariables.GetUpperBound(0)
                    GeneralVariables(i) = ""
                Next
                ' Make through Catalog and UID must exist in the query result. Category, PartNote,
                ' CatalogNotes and Qty are optional and checked with Contains.
                GeneralVariables(1) = Ds5.Tables(0).Rows(r)("Make") & ""
                GeneralVariables(2) = Ds5.Tables(0).Rows(r)("Model") & ""
                GeneralVariables(3) = Ds5.Tables(0).Rows(r)("Series") & ""
                GeneralVariables(4) = Ds5.Tables(0).Rows(r)("Year") & ""
                GeneralVariables(5) = Ds5.Tables(0).Rows(r)("Engine") & ""
                GeneralVariables(6) = Ds5.Tables(0).Rows(r)("Item") & ""
                GeneralVariables(7) = Ds5.Tables(0).Rows(r)("Part") & ""
                GeneralVariables(8) = Ds5.Tables(0).Rows(r)("Description") & ""
                GeneralVariables(9) = Ds5.Tables(0).Rows(r)("PartDesc") & ""
                GeneralVariables(24) = Ds5.Tables(0).Rows(r)("Catalog") & ""
                If Ds5.Tables(0).Columns.Contains("Category") Then
                    GeneralVariables(35) = Ds5.Tables(0).Rows(r)("Category") & ""
                End If
                GeneralVariables(12) = ""
                If Ds5.Tables(0).Columns.Contains("PartNote") Then
                    GeneralVariables(26) = Ds5.Tables(0).Rows(r)("PartNote") & ""
                End If
                TmpStr = Ds5.Tables(0).Rows(r)("Part") & ""
                ' Cleared before pricing so a part that is not found in Product reports no
                ' quantity price levels.
                QtyPriceLevels = ""
                ' Positions the Product recordset on this part. When there is no match, only the
                ' catalog columns, UID, QtyPriceLevels and Qty are filled, so stock and prices
                ' stay blank.
                ProdEN_Rst0.Seek("=", TmpStr)
                If Not ProdEN_Rst0.NoMatch Then
                    ' Available is stock less customer orders and JC orders; 10 in stock with 3
                    ' and 2 on order gives 5.
                    GeneralVariables(10) = Val(ProdEN_Rst0.Fields("InStkQty").Value & "")
                    GeneralVariables(11) = Val(ProdEN_Rst0.Fields("InStkQty").Value & "") - Val(ProdEN_Rst0.Fields("CustOrdQty").Value & "") - Val(ProdEN_Rst0.Fields("JCOrdQty").Value & "")
                    GeneralVariables(21) = Format(Val(ProdEN_Rst0.Fields("CustOrdQty").Value & ""), "#####0")
                    GeneralVariables(22) = Format(Val(ProdEN_Rst0.Fields("BkOrdQty").Value & ""), "#####0")
                    ' With consignment on and a specific area other than ALL, that area's ProdCsgn
                    ' row replaces the product figures. When the part has no row there, all four
                    ' figures become 0.
                    If KitCsgn = True And strArea > "" And Not UCase(strArea) = "ALL" Then
                        CsgnEN_Rst.Seek("=", ProdEN_Rst0.Fields("Part").Value & "", strArea)
                        If Not CsgnEN_Rst.NoMatch Then
                            GeneralVariables(10) = Format(Val(CsgnEN_Rst.Fields("Instkqty").Value & ""), "#####0")
                            GeneralVariables(11) = Format(Val(CsgnEN_Rst.Fields("Instkqty").Value & "") - Val(CsgnEN_Rst.Fields("CustOrdQty").Value & "") - Val(CsgnEN_Rst.Fields("JCOrdQty").Value & ""), "#####0")
                            GeneralVariables(21) = Format(Val(CsgnEN_Rst.Fields("CustOrdQty").Value & ""), "#####0")
                            GeneralVariables(22) = Format(Val(CsgnEN_Rst.Fields("BkOrdQty").Value & ""), "#####0")
                        Else
                            GeneralVariables(10) = 0
                            GeneralVariables(11) = 0
                            GeneralVariables(21) = 0
                            GeneralVariables(22) = 0
                        End If
                    End If
                    ' Consolidated stock is the sum of InStkQty over every consignment area not
                    ' disabled in CsgnArea; without consignment it is simply the product's stock.
                    If KitCsgn = True Then
                        Dim UniqueInstock As Double = 0
                        Dim str As String = "Select Part, InstkQty from ProdCsgn inner join CsgnArea on CsgnArea.Area = ProdCsgn.Area where ProdCsgn.Part ='" & Replace(Trim(ProdEN_Rst0.Fields("Part").Value & ""), "'", "''") & "' and DisableArea = false"
                        Dim rst As DAO.Recordset = In_Db.OpenRecordset(str)
                        If rst.RecordCount > 0 Then
                            rst.MoveFirst()
                            Do While Not rst.EOF
                                UniqueInstock = UniqueInstock + Val(rst.Fields("InStkQty").Value & "")
                                rst.MoveNext()
                            Loop
                        End If
                        rst.Close()
                        GeneralVariables(23) = UniqueInstock
                    Else
                        GeneralVariables(23) = Val(ProdEN_Rst0.Fields("InStkQty").Value & "")
                    End If

                    ' Parts whose PrefSupp or PrefSupp2 is "PACK" get stock computed from their
                    ' kit components.
                    Dim KitSearch As Boolean
                    KitSearch = False
                    If (UCase(ProdEN_Rst0.Fields("PrefSupp").Value & "") = "PACK") Or (UCase(ProdEN_Rst0.Fields("PrefSupp2").Value & "") = "PACK") Then KitSearch = True
                    If KitSearch = True Then
                        Dim PackStock, PackStock1, SuppPackStock, TmpPackSize, MinStock As Double
                        PackStock = 0
                        PackStock1 = 0
                        TmpPackSize = -1
                        SuppPackStock = -1
                        MinStock = 0
                        ' A second Product recordset is used so that seeking components does not
                        ' move ProdEN_Rst0, which must stay on the current part for pricing below.
                        Dim ProdEN_Rst00 As DAO.Recordset = In_Db.OpenRecordset("Product")
                        ProdEN_Rst00.Index = "Part"
                        ' The kit code is padded by fnPad before matching. Components with KitQty
                        ' below .001 are skipped, which also keeps MinStock from being zero in the
                        ' divisions.
                        Dim Kit_Rst1 As DAO.Recordset = In_Db.OpenRecordset("Select * from Kit where KitCode ='" & Replace(fnPad(ProdEN_Rst0.Fields("Part").Value & ""), "'", "''") & "' and KitQty >=.001")
                        If Kit_Rst1.RecordCount > 0 Then
                            Kit_Rst1.MoveFirst()
                            Do While Not Kit_Rst1.EOF
                                MinStock = Val(Kit_Rst1.Fields("KitQty").Value)
                                PackStock = 0
                                PackStock1 = 0
                                ' Each component gives the number of whole packs it can supply,
                                ' Int(stock / KitQty), and the smallest value wins. With component
                                ' A at 10 stock per 2 and B at 7 per 3, the counts are 5 and 2, so
                                ' the result is 2. The -1 values mean no component has been seen
                                ' yet.
                                If KitCsgn = True And strArea > "" And Not UCase(strArea) = "ALL" Then
                                    CsgnEN_Rst.Seek("=", Kit_Rst1.Fields("KitPart").Value & "", strArea)
                                    If Not CsgnEN_Rst.NoMatch Then
                                        PackStock = Int(Val(CsgnEN_Rst.Fields("Instkqty").Value & "") / MinStock)
                                        PackStock1 = Int((Val(CsgnEN_Rst.Fields("Instkqty").Value & "") - Val(CsgnEN_Rst.Fields("CustOrdQty").Value & "") - Val(CsgnEN_Rst.Fields("JCOrdQty").Value & "")) / MinStock)
                                    End If
                                Else
                                    ProdEN_Rst00.Seek("=", Kit_Rst1.Fields("KitPart").Value & "")
                                    If Not ProdEN_Rst00.NoMatch Then
                                        PackStock = Int(Val(ProdEN_Rst00.Fields("Instkqty").Value & "") / MinStock)
                                        PackStock1 = Int((Val(ProdEN_Rst00.Fields("Instkqty").Value & "") - Val(ProdEN_Rst00.Fields("CustOrdQty").Value & "") - Val(ProdEN_Rst00.Fields("JCOrdQty").Value & "")) / MinStock)
                                    End If
                                End If
                                ' Negative availability is clamped to 0. A component with no
                                ' matching stock row also contributes 0, which makes the whole
                                ' pack count 0.
                                If PackStock < 0 Then PackStock = 0
                                If PackStock1 < 0 Then PackStock1 = 0
                                If PackStock <= TmpPackSize Or TmpPackSize = -1 Then
                                    TmpPackSize = PackStock
                                End If
                                If PackStock1 <= SuppPackStock Or SuppPackStock = -1 Then
                                    SuppPackStock = PackStock1
                                End If
                                Kit_Rst1.MoveNext()
                            Loop
                            ' Pack counts only raise the stock figures and never lower them.
                            ' Status (field 12) starts empty, and Val("") is 0, so any positive
                            ' pack count is written there.
                            If TmpPackSize > Val(GeneralVariables(10)) Then
                                GeneralVariables(10) = Format(TmpPackSize, "#####0")
                            End If
                            If SuppPackStock > Val(GeneralVariables(11)) Then
                                GeneralVariables(11) = Format(SuppPackStock, "#####0")
                            End If

                            If TmpPackSize > Val(GeneralVariables(12)) Then
                                GeneralVariables(12) = Format(TmpPackSize, "#####0")
                            End If


                        End If
                        Kit_Rst1.Close()
                        ProdEN_Rst00.Close()
                    End If

                    GeneralVariables(13) = Trim(ProdEN_Rst0.Fields("PackSize").Value & "")
                    ' Notes come from Product and CatalogNotes from the query unless the spec
                    ' table is large, in which case ProdSpec's Specs is used and Notes stays
                    ' blank.
                    If Not BypassSpecs Then
                        GeneralVariables(14) = ProdEN_Rst0.Fields("Notes").Value & ""
                        If Ds5.Tables(0).Columns.Contains("CatalogNotes") Then GeneralVariables(25) = Ds5.Tables(0).Rows(r)("CatalogNotes") & ""
                    Else
                        SpecEn_Rst.Seek("=", Trim(ProdEN_Rst0.Fields("Part").Value))
                        If Not SpecEn_Rst.NoMatch Then
                            GeneralVariables(14) = ""
                            GeneralVariables(25) = SpecEn_Rst.Fields("Specs").Value & ""
                        End If
                    End If
                    ' CRefPrice keeps the list price for the RefPrice column, while TmpRefPrice
                    ' becomes the selling price through CalcPrice at the customer's price level.
                    CRefPrice = Val(ProdEN_Rst0.Fields("Price1").Value & "")
                    TmpRefPrice = Val(ProdEN_Rst0.Fields("Price1").Value & "")
                    CustomerDisc = ""
                    QtyPriceLevels = ""
                    stopwatch1.Start()
                    TmpRefPrice = CalcPrice(CustRst.Fields("PriceLvl").Value & "", TmpRefPrice, In_Rst, ProdEN_Rst0, CustRst, In_Rst2, BusRst, PricingQty, "", False)


                    ' Chooses the group key matched against CustPrce.Group: the product PriceLvl
                    ' when Info.PriceLvl is set, otherwise PrefSupp when PBSInfo.PriceBySupplier
                    ' is set, otherwise GrpCode.
                    If In_Rst.Fields("PriceLvl").Value = True Then
                        CustomerPriceLevel = Trim(ProdEN_Rst0.Fields("PriceLvl").Value & "")
                    Else
                        If In_Rst2.Fields("PriceBySupplier").Value = True Then
                            CustomerPriceLevel = Trim(ProdEN_Rst0.Fields("PrefSupp").Value & "")
                        Else
                            CustomerPriceLevel = Trim(ProdEN_Rst0.Fields("GrpCode").Value & "")
                        End If
                    End If

                    ' strSQL is reused for the special-price query because the catalog rows are
                    ' already loaded into Ds5.
                    strSQL = "SELECT CustCode,Group,SubGroup,Disc,GrpPrice,Part,Price,QtyPrice,RefPrice,StartDate,EndDate,PromoCode,Brand FROM CustPrce "


                    ' Rows apply to the customer, its PriceAs or PriceAs2 accounts, or its PromoAS
                    ' promo code. They must also match this part, its group, its brand, or a "*"
                    ' group with its subgroup.
                    strSQL = strSQL & "WHERE ((CustCode = '" & Replace(Trim(CustRst.Fields("Custcode").Value & ""), "'", "''") & "'"


                    If Trim(CustRst.Fields("PriceAs").Value & "") > "" Then
                        strSQL = strSQL & " or CustCode = '" & Replace(CustRst.Fields("PriceAs").Value & "", "'", "''") & "'"
                    End If

                    If Trim(CustRst.Fields("PriceAs2").Value & "") > "" Then
                        strSQL = strSQL & " or CustCode = '" & Replace(CustRst.Fields("PriceAs2").Value & "", "'", "''") & "'"
                    End If

                    If Trim(CustRst.Fields("PromoAS").Value & "") > "" Then
                        strSQL = strSQL & " or PromoCode = '" & Replace(CustRst.Fields("PromoAS").Value & "", "'", "''") & "'"
                    End If


                    strSQL = strSQL & ")"

                    strSQL = strSQL & " and (Part = '" & Replace(Trim(ProdEN_Rst0.Fields("Part").Value & ""), "'", "''") & "'"
                    If CustomerPriceLevel > "" Then
                        strSQL = strSQL & " or Group = '" & Replace(CustomerPriceLevel, "'", "''") & "'"
                    End If
                    If Trim(ProdEN_Rst0.Fields("Brand").Value & "") > "" Then
                        strSQL = strSQL & " or Brand = '" & Replace(Trim(ProdEN_Rst0.Fields("Brand").Value & ""), "'", "''") & "'"
                    End If
                    ' A subgroup containing "|" is left out of the match.
                    If Trim(ProdEN_Rst0.Fields("SubGroup").Value & "") > "" And InStr(Trim(ProdEN_Rst0.Fields("SubGroup").Value & ""), "|") = 0 Then
                        strSQL = strSQL & " or (Group = '*' and subgroup='" & Replace(Trim(ProdEN_Rst0.Fields("SubGroup").Value & ""), "'", "''") & "')"
                    End If
                    strSQL = strSQL & "))"

                    ' SpecPriceArray receives the rows in this order, with quantity price breaks
                    ' ascending numerically within each part, group, subgroup and brand.
                    strSQL = strSQL & " ORDER BY  Part, [Group] ASC, SubGroup,Brand, val(QtyPrice & '') ASC"


                    rstSQL = In_Db.OpenRecordset(strSQL)
                    If rstSQL.RecordCount > 0 Then
                        ' MoveLast makes RecordCount cover all rows so GetRows can read them all
                        ' into one array, after MoveFirst returns to the start.
                        rstSQL.MoveLast()
                        rstSQL.MoveFirst()
                        Dim tree As Integer = rstSQL.RecordCount

                        Dim v1 = New Object
                        If tree > 0 Then
                            v1 = rstSQL.GetRows(tree)
                            ' A non-zero result replaces the price from CalcPrice. Zero means no
                            ' special price applied.
                            Dim SpecialResult1 = SpecPriceArray(CustRst.Fields("PriceLvl").Value & "", TmpRefPrice, In_Rst, ProdEN_Rst0, CustRst, In_Rst2, BusRst, v1, PricingQty, tree, "", False)

                            If Not SpecialResult1 = 0 Then
                                TmpRefPrice = SpecialResult1
                            End If
                        End If

                    End If
                    rstSQL.Close()


                    ' Only the first letter of the customer price level selects the promo column.
                    Dim XProdPriceLvl As String = UCase(Mid(Trim(CustRst.Fields("PriceLvl").Value & ""), 1, 1))


                    dblPromo = 0

                    ' Promotions apply only for customers not flagged NoPromo, when the product
                    ' has valid start and end dates and the Info PbsDate falls inside them, both
                    ' ends included.
                    If CustRst.Fields("NoPromo").Value = False And IsDate(ProdEN_Rst0.Fields("ProstDate").Value & "") = True _
                        And IsDate(ProdEN_Rst0.Fields("ProFinDate").Value & "") = True Then
                        Dim dateStart As Date = ProdEN_Rst0.Fields("ProstDate").Value
                        Dim DateEnd As Date = ProdEN_Rst0.Fields("ProFinDate").Value
                        Dim pbsDate1 As Date = In_Rst.Fields("PbsDate").Value & ""
                        If pbsDate1 >= dateStart And pbsDate1 <= DateEnd Then
                            ' Levels G to K are treated as A. A to F select Promo1 to Promo6, and
                            ' any other letter keeps Promo1.
                            If XProdPriceLvl > "F" And XProdPriceLvl < "L" Then XProdPriceLvl = "A"
                            dblPromo = Val(ProdEN_Rst0.Fields("Promo1").Value & "")
                            If XProdPriceLvl = "A" Then dblPromo = Val(ProdEN_Rst0.Fields("Promo1").Value & "")
                            If XProdPriceLvl = "B" Then dblPromo = Val(ProdEN_Rst0.Fields("Promo2").Value & "")
                            If XProdPriceLvl = "C" Then dblPromo = Val(ProdEN_Rst0.Fields("Promo3").Value & "")
                            If XProdPriceLvl = "D" Then dblPromo = Val(ProdEN_Rst0.Fields("Promo4").Value & "")
                            If XProdPriceLvl = "E" Then dblPromo = Val(ProdEN_Rst0.Fields("Promo5").Value & "")
                            If XProdPriceLvl = "F" Then dblPromo = Val(ProdEN_Rst0.Fields("Promo6").Value & "")

                        End If
                        ' A promo wins only when it is positive and below the current price, so
                        ' 10.00 replaces 12.50 but never raises a price. It also clears the
                        ' discount display.
                        If dblPromo > 0 And dblPromo < TmpRefPrice Then
                            TmpRefPrice = dblPromo
                            CustomerDisc = ""
                        End If
                    End If

                    ' The customer rebate percent applies to both prices unless the product price
                    ' level is "N". A price of 20.00 with a rebate of 5 becomes 19.00, rounded to
                    ' 0.01.
                    If RebateYN = True And Not Val(CustRst.Fields("Rebate").Value & "") = 0 And Not Trim(ProdEN_Rst0.Fields("PriceLvl").Value & "") = "N" Then
                        TmpRefPrice = TmpRefPrice * (100 - Val(CustRst.Fields("Rebate").Value & "")) / 100
                        TmpRefPrice = Rounding(TmpRefPrice, 0.01)
                        CRefPrice = CRefPrice * (100 - Val(CustRst.Fields("Rebate").Value & "")) / 100
                        CRefPrice = Rounding(CRefPrice, 0.01)
                    End If

                    stopwatch1.Stop()

                    ' The reference price is never shown below the selling price, and it is left
                    ' blank when it is not positive.
                    If CRefPrice < TmpRefPrice Then
                        CRefPrice = TmpRefPrice
                    End If
                    If CRefPrice > 0 Then
                        GeneralVariables(15) = Format(CRefPrice, "#####0.00")
                    End If

                    ' A zero discount is shown as blank.
                    If CustomerDisc = "0" Then CustomerDisc = ""
                    GeneralVariables(16) = CustomerDisc


                    GeneralVariables(17) = Format(TmpRefPrice, "#####0.00")
                    Dim FilePath As String

                    FilePath = ""

                    ' Looks for a picture named after the part in the pics folder; .jpg is
                    ' preferred over .png, and the field is blank when neither exists.
                    FilePath = System.AppDomain.CurrentDomain.BaseDirectory & "pics\"
                    If System.IO.File.Exists(FilePath & Trim(ProdEN_Rst0.Fields("Part").Value) & ".jpg") = True Then
                        GeneralVariables(18) = Trim(ProdEN_Rst0.Fields("Part").Value) & ".jpg"
                    Else
                        If System.IO.File.Exists(FilePath & Trim(ProdEN_Rst0.Fields("Part").Value) & ".png") = True Then
                            GeneralVariables(18) = Trim(ProdEN_Rst0.Fields("Part").Value) & ".png"
                        Else
                            GeneralVariables(18) = ""
                        End If
                    End If

                    'AveCost = 27

                    GeneralVariables(27) = Format((Val(ProdEN_Rst0.Fields("AveCost").Value & "")), "#####.#0")
                    ' AveCost and Price1 to Price6 are the raw product values, separate from the
                    ' computed RefPrice and Price fields.
                    GeneralVariables(28) = Format((Val(ProdEN_Rst0.Fields("Price1").Value & "")), "#####.#0")
                    GeneralVariables(29) = Format((Val(ProdEN_Rst0.Fields("Price2").Value & "")), "#####.#0")
                    GeneralVariables(30) = Format((Val(ProdEN_Rst0.Fields("Price3").Value & "")), "#####.#0")
                    GeneralVariables(31) = Format((Val(ProdEN_Rst0.Fields("Price4").Value & "")), "#####.#0")
                    GeneralVariables(32) = Format((Val(ProdEN_Rst0.Fields("Price5").Value & "")), "#####.#0")
                    GeneralVariables(33) = Format((Val(ProdEN_Rst0.Fields("Price6").Value & "")), "#####.#0")


                End If
                ' UID and QtyPriceLevels are set outside the Product match, so they are filled
                ' even for parts that are not found.
                GeneralVariables(19) = Ds5.Tables(0).Rows(r)("UID") & ""
                GeneralVariables(20) = QtyPriceLevels

                If Ds5.Tables(0).Columns.Contains("Qty") Then
                    GeneralVariables(34) = Ds5.Tables(0).Rows(r)("Qty") & ""
                End If

                ' Data records start at index 1 because index 0 holds the header.
                Records(r + 1) = Join(GeneralVariables, "~_")
            Next r

            StrOut = Join(Records, "~|")

            Ds5.Clear()

            ' Every recordset and the database are closed before returning. rstSQL and the
            ' per-part recordsets were already closed inside the loop.
            In_Rst.Close() : In_Rst2.Close() : BusRst.Close() : CustRst.Close() : CsgnEN_Rst.Close() : SpecEn_Rst.Close() : ProdEN_Rst0.Close() : Cat_rst0.Close()
            In_Db.Close()

            stopwatch1.Stop()

            Return StrOut


        Catch ex As Exception
            ' Any failure is logged with the class and method name. The database and connection
            ' are released, and the message is returned with the same "!" prefix callers check
            ' for.
            LogError(Me.GetType().Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message)
            closeDB(In_Db)
            If myConn IsNot Nothing Then myConn.Dispose()
            Return "!" & ex.Message

        End Try


    End Function


End Class
