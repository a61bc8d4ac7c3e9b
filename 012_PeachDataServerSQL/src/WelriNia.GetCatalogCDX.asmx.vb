' Builds a delimited catalog-with-pricing text for one customer. It runs a caller-supplied SQL
' query against a Jet catalog database. It then adds stock, kit, notes, price and picture data to
' each returned part, looked up through DAO in PBS.Mdb. The catalog query runs twice over OLE DB,
' once rewritten as a count and once in full, and the full result is re-sorted by PartDesc before
' lines are built. Each row's price passes through CalcPrice, then SpecPriceArray over matching
' CustPrce rows, then promotion, rebate and reference-price rules in that order. Failures come
' back as text starting with "!".
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.ComponentModel
Imports System.IO
Imports System.IO.Compression

Imports System.Linq

Imports System.Data.SqlClient
Imports System.Threading
Imports DAO = Microsoft.Office.Interop.Access.Dao


Partial Public Class WelriNia
    Inherits QuasaNo.JalneRio

    ''' <summary>
    ''' Returns a header line followed by one line per catalog row, with lines joined by "~|" and
    ''' fields by "~_", 36 fields each. The header's first field is the total match count and the
    ''' rest are field names. Data lines start with a zero-based sequence number. PricingQty is the
    ''' quantity passed to the pricing calls, and RebateYN enables the customer rebate step.
    ''' </summary>
    Private Function GetCatalogCDX(ByVal strSQL As String, ByVal DBLocation As String, ByVal db As String, ByVal CustCode As String, ByVal WHArea As String, ByVal SearchRecords As Integer, ByVal RebateYN As Boolean, ByVal PricingQty As Single) As String

        'This Function used for extracting the Catalog with Price

        Dim ds As New DataSet
        Dim CDXResult As String
        Dim strExePath = AppDomain.CurrentDomain.BaseDirectory
        Dim Data As Object
        Dim dba As DAO.Database = Nothing
        Dim rstRet As DAO.Recordset = Nothing ' Retail
        Dim rstPommg As DAO.Recordset = Nothing 'POMMG info
        Dim rstCust As DAO.Recordset = Nothing ' Customer File
        Dim rstBuyi As DAO.Recordset = Nothing
        Dim rstProduct As DAO.Recordset = Nothing
        Dim rstProdCsgn As DAO.Recordset = Nothing
        Dim rstProdSpec As DAO.Recordset = Nothing
        Dim rstCatalog As DAO.Recordset = Nothing
        Dim rstPrce As DAO.Recordset = Nothing 'Customer Price
        Dim conn As System.Data.OleDb.OleDbConnection = Nothing

        Dim bPriceByCustomer As String
        Dim UseThisArea As String = ""
        Dim UseCsgn As Boolean
        Dim NoProd As Boolean
        Dim cnt As Integer

        ' Using the dt... to sort the dataview by partdesc regardless of what the data query is originaly sorted by...
        Dim dt As New DataTable
        Dim searchItem As String
        Dim CreateCDXFile As Boolean 'Will Create (CDX) file for Dreampt Access if True
        Dim Rec As Integer
        Dim Period As Integer
        Dim sw As Stopwatch

        ' We took the absolute path removing all "./" and replace it with the 
        ' complete path
        If Left$(DBLocation, 2) = "./" Then
            ' Create the absolute path
            DBLocation = strExePath & Mid$(DBLocation, 3, Len(DBLocation) - 2)
            Dim len2 As Integer = Len(DBLocation)
            ' replace all forward slashes with back slashes
            For cnt = 1 To len2
                ' Each forward slash becomes a backslash in place, so "./data/shop" turns into the
                ' application folder followed by data\shop.
                If Mid$(DBLocation, cnt, 1) = "/" Then
                    Mid$(DBLocation, cnt, 1) = "\"
                End If
            Next
        End If

        ' An empty location means the database files sit in the application's base folder.
        If DBLocation = "" Then
            DBLocation = strExePath

        End If
        ' A ^ stands for & and a ` for <, in the location, the catalog file name and the query
        ' alike, so each is translated back before use.
        DBLocation = DBLocation.Replace("^", "&")
        DBLocation = DBLocation.Replace("`", "<")

        ' Make sure we end in a backslash...
        If Right$(DBLocation, 1) <> "\" Then
            ' The trailing backslash is needed because the Catalog subfolder name is appended
            ' directly when the catalog connection string is built.
            DBLocation = DBLocation & "\"
        End If

        db = db.Replace("^", "&")
        db = db.Replace("`", "<")

        strSQL = strSQL.Replace("^", "&")
        strSQL = strSQL.Replace("`", "<")

        ' An escaped &gt; is turned back into >, so a condition such as Qty &gt; 0 reaches the
        ' database as Qty > 0.
        strSQL = strSQL.Replace("&gt;", ">")

        sw = New Stopwatch() ' create a instance of sw


        sw.Start()

        Try

            ' PBS.Mdb is opened read-only, and every recordset below stays open for the whole row
            ' loop, so both the normal exit and the Catch must close them.
            dba = DBEngine.OpenDatabase(DBLocation & "\PBS.Mdb", False, True, ";pwd=" & dbPwd)
            rstPommg = dba.OpenRecordset("Select * From Info")
            rstBuyi = dba.OpenRecordset("Select * From PBSInfo")
            rstRet = dba.OpenRecordset("Select * From Businfo")
            ' Single quotes in the customer code are doubled so a code like AB'C stays inside the
            ' SQL literal; a null code becomes empty through & "".
            rstCust = dba.OpenRecordset("Select * from Customer where Custcode = '" & Replace(CustCode & "", "'", "''") & "'")
            rstProduct = dba.OpenRecordset("Product")
            rstProduct.Index = "Part"
            rstProdCsgn = dba.OpenRecordset("ProdCsgn")
            rstProdCsgn.Index = "Part"
            rstProdSpec = dba.OpenRecordset("ProdSpec")

            rstProdSpec.Index = "Part"
            ' Moving to the last record makes RecordCount the full count. Above 100 spec records
            ' NoProd is set, which later switches the notes fields to the ProdSpec Specs text.
            If rstProdSpec.RecordCount > 0 Then
                rstProdSpec.MoveFirst()
                rstProdSpec.MoveLast()
                If rstProdSpec.RecordCount > 100 Then
                    NoProd = True ' We lock out this feature if there are too many extended specs (i.e. Viper...)
                End If
            End If

            rstCatalog = dba.OpenRecordset("Catalog")
            rstCatalog.Index = "Part"

            UseThisArea = Trim$(rstPommg.Fields("CsgnWH").Value & "")

            ' A passed-in warehouse area overrides the default from Info only when its trimmed
            ' length exceeds one character; a blank or one-character value keeps the default.
            If Len(Trim$(WHArea)) > 1 Then ' This may be passed in from a particular warehouse...
                UseThisArea = WHArea
            End If

            UseCsgn = Trim$(rstPommg.Fields("CsgnYN").Value)

            ' Without a customer record there is no price level, so everything opened so far is
            ' closed and a message starting with "!" is returned.
            If rstCust.RecordCount = 0 Then
                ' No Customer yet... 
                ' The customer number is set in the preferences...
                rstPommg.Close()
                rstBuyi.Close()
                rstRet.Close()
                rstProdCsgn.Close()
                rstCust.Close()
                rstProdSpec.Close()
                rstProduct.Close()
                rstCatalog.Close()
                dba.Close()
                Return ("! Customer Not Found...") ' Kill the connection...

            End If

            Dim Qry As String
            Dim cmd As New System.Data.OleDb.OleDbCommand
            ' The catalog file named by db lives in the Catalog subfolder of DBLocation and is
            ' opened in read mode.
            Dim ConnString As String = "Provider=Microsoft.JET.OLEDB.4.0;data source=" & DBLocation & "Catalog\" & db & ";Jet OLEDB:Database Password=<CATALOG_DB_PASSWORD>;Mode = Read;"
            conn = New System.Data.OleDb.OleDbConnection(ConnString)
            Dim Qry2 As String

            ' The count query reuses the text from "from " up to just before "order by", so strSQL
            ' must contain "from ". For "Select Part from Catalog order by Part" it becomes
            ' "Select Count (*) from Catalog"; the -1 drops the space before order by.
            Dim k As Integer = InStr(LCase(strSQL), "from ")
            Dim k2 As Integer = InStr(LCase(strSQL), "order by")
            If k2 > 0 Then
                Qry2 = "Select Count (*) " & Mid(strSQL, k, k2 - k - 1)
            Else
                Qry2 = "Select Count (*) " & Mid(strSQL, k, Len(strSQL) - k + 1)
            End If

            Dim da2 As New System.Data.OleDb.OleDbDataAdapter(Qry2, conn)
            Dim ds2 As New DataSet
            da2.Fill(ds2, "tbl")

            Dim totRecords As Integer
            If ds2.Tables(0).Rows.Count > 0 Then
                totRecords = ds2.Tables(0).Rows(0)(0)
            Else
                totRecords = 0
            End If

            Qry = strSQL

            Dim da As New System.Data.OleDb.OleDbDataAdapter(Qry, conn)

            da.Fill(ds, "tbl")

            ' Sorting the default view and copying it with ToTable gives a table ordered by
            ' PartDesc whatever ORDER BY the query used. It replaces the original, so table 0
            ' below is the sorted one.
            ds.Tables(0).DefaultView.Sort = "PartDesc"
            dt = ds.Tables(0).DefaultView.ToTable()
            ds.Tables.RemoveAt(0)
            ds.Tables.Add(dt)

            da.Dispose()
            conn.Dispose()

            Dim cols As Integer = ds.Tables(0).Columns.Count
            Dim rows As Integer = ds.Tables(0).Rows.Count

            Dim x As Integer
            ' Holds the 36 fields (0 to 35) of one output line and is reused for the header and
            ' every row.
            Dim CatalogStr(35) As String
            ' An upper bound of rows gives rows + 1 slots: slot 0 for the header and slots 1 to
            ' rows for the data lines.
            Dim TempCatlog(rows) As String

            CatalogStr(0) = totRecords
            CatalogStr(1) = "Make"
            CatalogStr(2) = "Model"
            CatalogStr(3) = "Series"
            CatalogStr(4) = "Year"
            CatalogStr(5) = "Engine"
            CatalogStr(6) = "Item"
            CatalogStr(7) = "Part"
            CatalogStr(8) = "Description"
            CatalogStr(9) = "PartDesc"
            CatalogStr(10) = "InStkQty"
            CatalogStr(11) = "Available"
            CatalogStr(12) = "Status"
            CatalogStr(13) = "PackSize"
            CatalogStr(14) = "Notes"
            CatalogStr(15) = "RefPrice"
            CatalogStr(16) = "Disc"
            CatalogStr(17) = "Price"
            CatalogStr(18) = "PictureFile"
            CatalogStr(19) = "UID"
            CatalogStr(20) = "QtyPriceLevels"
            CatalogStr(21) = "CustOrdQty"
            CatalogStr(22) = "BkOrdQty"
            CatalogStr(23) = "ConsolidatedInStkQty"
            CatalogStr(24) = "Catalog"
            CatalogStr(25) = "CatalogNotes"
            CatalogStr(26) = "PartNote"
            CatalogStr(27) = "AveCost"
            CatalogStr(28) = "Price1"
            CatalogStr(29) = "Price2"
            CatalogStr(30) = "Price3"
            CatalogStr(31) = "Price4"
            CatalogStr(32) = "Price5"
            CatalogStr(33) = "Price6"
            CatalogStr(34) = "Qty"
            CatalogStr(35) = "Category"


            TempCatlog(0) = String.Join("~_", CatalogStr)
            sw.Stop()

            Dim sw2 As New Stopwatch()

            For x = 0 To rows - 1
                CatalogStr(0) = x ' Sequence #
                ' Every field is cleared first, so stock or price from the previous row never
                ' carries over when this part is missing from Product or a branch skips a field.
                For i = 1 To CatalogStr.GetUpperBound(0)
                    CatalogStr(i) = ""
                Next i
                CatalogStr(1) = ds.Tables(0).Rows(x)("Make") & ""
                CatalogStr(2) = ds.Tables(0).Rows(x)("Model") & ""
                CatalogStr(3) = ds.Tables(0).Rows(x)("Series") & ""
                CatalogStr(4) = ds.Tables(0).Rows(x)("Year") & ""
                CatalogStr(5) = ds.Tables(0).Rows(x)("Engine") & ""
                CatalogStr(6) = ds.Tables(0).Rows(x)("Item") & ""
                CatalogStr(7) = ds.Tables(0).Rows(x)("Part") & ""
                CatalogStr(8) = ds.Tables(0).Rows(x)("Description") & ""
                CatalogStr(9) = ds.Tables(0).Rows(x)("PartDesc") & ""
                CatalogStr(24) = ds.Tables(0).Rows(x)("Catalog") & ""


                ' Category, PartNote, CatalogNotes and Qty are optional query columns, read only
                ' when present. The other columns read here must be in the query, or the lookup
                ' throws and the Catch returns an error.
                If ds.Tables(0).Columns.Contains("Category") Then
                    CatalogStr(35) = ds.Tables(0).Rows(x)("Category") & ""
                End If

                CatalogStr(12) = "" ' We use status for the extended pricing...

                If ds.Tables(0).Columns.Contains("PartNote") Then
                    CatalogStr(26) = ds.Tables(0).Rows(x)("PartNote") & ""
                End If

                searchItem = ds.Tables(0).Rows(x)("Part") & ""
                QtyPriceLevels = ""

                ' Seek positions rstProduct on this part, and every Product field read below
                ' depends on that current record. With NoMatch True, the stock, price and picture
                ' fields stay empty.
                rstProduct.Seek("=", searchItem)

                If rstProduct.NoMatch = False Then
                    CatalogStr(10) = Val(rstProduct.Fields("InStkQty").Value & "")
                    ' Available is in-stock minus customer-ordered minus JCOrdQty; 10 in stock, 3
                    ' customer ordered and 2 JCOrdQty give 5.
                    CatalogStr(11) = Val(rstProduct.Fields("InStkQty").Value & "") - Val(rstProduct.Fields("CustOrdQty").Value & "") - Val(rstProduct.Fields("JCOrdQty").Value & "") 'AvailQty is InStkQty - OrdQty (Ord Qty include customer order quantities and 
                    'June 28, 2018
                    CatalogStr(21) = Format$(Val(rstProduct.Fields("CustOrdQty").Value & ""), "#####0")
                    CatalogStr(22) = Format$(Val(rstProduct.Fields("BkOrdQty").Value & ""), "#####0")

                    ' Tally for also searching for area(s) if different than default area
                    If UseCsgn = True And UseThisArea > "" And UCase$(UseThisArea) <> "ALL" Then ' @BUILDING CSGN
                        ' With consignment on and a specific area (not blank, not ALL), ProdCsgn
                        ' quantities for the pair (part, area) replace the Product totals. A
                        ' missing pair gives zero stock rather than the Product figures.
                        rstProdCsgn.Seek("=", rstProduct.Fields("Part").Value & "", UseThisArea)
                        If rstProdCsgn.NoMatch = False Then  ' Will Overwrite any totals... If records, use default area
                            CatalogStr(10) = Format(Val(rstProdCsgn.Fields("Instkqty").Value & ""), "#####0")
                            CatalogStr(11) = Format(Val(rstProdCsgn.Fields("Instkqty").Value & "") - Val(rstProdCsgn.Fields("CustOrdQty").Value & "") - Val(rstProdCsgn.Fields("JCOrdQty").Value & ""), "#####0") 'June 28, 2018
                            ' Orders...this checks to see if an order qty is alloced against this area
                            CatalogStr(21) = Format$(Val(rstProdCsgn.Fields("CustOrdQty").Value & ""), "#####0") 'June 28, 2018
                            CatalogStr(22) = Format$(Val(rstProdCsgn.Fields("BkOrdQty").Value & ""), "#####0")
                        Else
                            CatalogStr(10) = 0  ' Could not find any records...
                            CatalogStr(11) = 0
                            CatalogStr(21) = 0
                            CatalogStr(22) = 0
                        End If
                    End If

                    ' Consolidated in stock quantity over all enabled areas
                    If UseCsgn = True Then
                        ' Sums InStkQty over every ProdCsgn row for this part whose area is not
                        ' disabled, so areas holding 4 and 6 give 10. Without consignment the
                        ' Product in-stock figure is used.
                        Dim ConsolidatedQty As Double = 0
                        Dim rstConsol As DAO.Recordset
                        Dim sConsol As String = "Select Part, InstkQty from ProdCsgn inner join CsgnArea on CsgnArea.Area = ProdCsgn.Area where ProdCsgn.Part ='" & Trim$(rstProduct.Fields("Part").Value & "") & "' and DisableArea = false"
                        rstConsol = dba.OpenRecordset(sConsol)
                        If rstConsol.RecordCount > 0 Then
                            rstConsol.MoveFirst()
                            Do While Not rstConsol.EOF
                                ConsolidatedQty += Val(rstConsol.Fields("InStkQty").Value & "")
                                rstConsol.MoveNext()
                            Loop
                        End If
                        rstConsol.Close()
                        CatalogStr(23) = ConsolidatedQty
                    Else
                        CatalogStr(23) = Val(rstProduct.Fields("InStkQty").Value & "")
                    End If

                    'Calculate available Kit QTY
                    Dim avaK As Boolean = False

                    ' A part whose first or second preferred supplier is PACK is treated as a kit,
                    ' with stock derived from its components.
                    If UCase$(rstProduct.Fields("PrefSupp").Value & "") = "PACK" Or UCase$(rstProduct.Fields("PrefSupp2").Value & "") = "PACK" Then
                        avaK = True
                    End If


                    If avaK = True Then

                        Dim rstProdKit As DAO.Recordset
                        Dim KitInstkQty As Double = 0
                        Dim KitInstKCustOrdQty As Double = 0
                        ' -1 marks "no component seen yet", so the first component sets the
                        ' minimum. Both end as the fewest complete kits any component allows.
                        Dim CustOrdQtyK As Double = -1
                        Dim AvailQtyK As Double = -1
                        Dim KitQty As Double = 0
                        ' A second Product recordset does the component lookups, so rstProduct
                        ' stays on the kit part whose fields are read afterwards.
                        rstProdKit = dba.OpenRecordset("Product")
                        rstProdKit.Index = "Part"

                        Dim rst As DAO.Recordset
                        ' Only components with KitQty of at least 0.001 are read, which keeps the
                        ' divisions below away from zero.
                        rst = dba.OpenRecordset("Select * from Kit where KitCode =" & "'" & fnPad(rstProduct.Fields("Part").Value & "") & "'" & " and " & "KitQty >=.001")
                        If rst.RecordCount > 0 Then
                            rst.MoveFirst()
                            Do While rst.EOF <> True
                                KitQty = Val(rst.Fields("KitQty").Value)
                                KitInstkQty = 0
                                KitInstKCustOrdQty = 0

                                If UseCsgn = True And UseThisArea > "" And UCase$(UseThisArea) <> "ALL" Then ' @BUILDING CSGN
                                    rstProdCsgn.Seek("=", rst.Fields("KitPart").Value & "", UseThisArea)
                                    If rstProdCsgn.NoMatch = False Then ' Will Overwrite any totals... If records, use default area
                                        ' Each component allows Int(stock / quantity per kit)
                                        ' kits, so 10 in stock at 3 per kit gives 3. A component
                                        ' missing from the chosen source stays at 0, which drives
                                        ' the kit total to 0.
                                        KitInstkQty = Int(Val(rstProdCsgn.Fields("Instkqty").Value & "") / KitQty)
                                        KitInstKCustOrdQty = Int((Val(rstProdCsgn.Fields("Instkqty").Value & "") - Val(rstProdCsgn.Fields("CustOrdQty").Value & "") - Val(rstProdCsgn.Fields("JCOrdQty").Value & "")) / KitQty)
                                    End If
                                Else

                                    rstProdKit.Seek("=", rst.Fields("KitPart").Value & "")
                                    If rstProdKit.NoMatch = False Then
                                        KitInstkQty = Int(Val(rstProdKit.Fields("Instkqty").Value & "") / KitQty)
                                        KitInstKCustOrdQty = Int((Val(rstProdKit.Fields("Instkqty").Value & "") - Val(rstProdKit.Fields("CustOrdQty").Value & "") - Val(rstProdKit.Fields("JCOrdQty").Value & "")) / KitQty)
                                    End If
                                End If
                                ' Negative results, where more is ordered than is in stock, count
                                ' as zero kits.
                                If KitInstkQty < 0 Then KitInstkQty = 0
                                If KitInstKCustOrdQty < 0 Then KitInstKCustOrdQty = 0

                                ' Keeps the minimum across components: components allowing 3 and 5
                                ' kits give a kit total of 3.
                                If KitInstkQty <= CustOrdQtyK Or CustOrdQtyK = -1 Then
                                    CustOrdQtyK = KitInstkQty
                                End If

                                If KitInstKCustOrdQty <= AvailQtyK Or AvailQtyK = -1 Then
                                    AvailQtyK = KitInstKCustOrdQty
                                End If

                                rst.MoveNext()

                            Loop

                            ' Kit counts only raise the displayed figures, so a higher stock on
                            ' the kit part itself is kept. Status was cleared to empty, whose Val
                            ' is 0, so any positive kit count is written there.
                            If CustOrdQtyK > Val(CatalogStr(10)) Then
                                CatalogStr(10) = Format$(CustOrdQtyK, "#####0")
                            End If
                            If AvailQtyK > Val(CatalogStr(11)) Then
                                CatalogStr(11) = Format$(AvailQtyK, "#####0")
                            End If
                            If CustOrdQtyK > Val(CatalogStr(12)) Then
                                CatalogStr(12) = Format$(CustOrdQtyK, "#####0")
                            End If

                        End If
                        rst.Close()
                        rstProdKit.Close()

                    End If


                    'End of calculate Available  KIt  QTY

                CatalogStr(13) = Trim$(rstProduct.Fields("PackSize").Value & "")

                ' Normally Product notes and the optional CatalogNotes column fill the notes
                ' fields. With NoProd set, Notes stays empty and CatalogNotes takes the part's
                ' ProdSpec Specs text, if there is one.
                If NoProd = False Then

                    CatalogStr(14) = rstProduct.Fields("Notes").Value & ""

                    If ds.Tables(0).Columns.Contains("CatalogNotes") Then
                        CatalogStr(25) = ds.Tables(0).Rows(x)("CatalogNotes") & ""
                    End If

                Else
                    rstProdSpec.Seek("=", Trim(rstProduct.Fields("Part").Value))
                    If rstProdSpec.NoMatch = 0 Then
                        CatalogStr(14) = ""
                        CatalogStr(25) = rstProdSpec.Fields("Specs").Value & ""
                    Else
                        CatalogStr(14) = ""
                        CatalogStr(25) = ""
                    End If
                End If

                ' Product Pricing...
                CRefPrice = Val(rstProduct.Fields("Price1").Value & "") ' Avoid ref price = zero (0) to prevent confusion
                Dim FinalPrice = Val(rstProduct.Fields("Price1").Value & "")

                ' CustomerDisc, QtyPriceLevels and CRefPrice are class members, not locals. They
                ' are reset for each row, and CustomerDisc and QtyPriceLevels are read back into
                ' the output after the pricing calls.
                CustomerDisc = ""
                QtyPriceLevels = ""

                sw2.Start()

                ' CalcPrice gets the customer's price level, the Price1 start value, the open
                ' Info, Product, Customer, PBSInfo and Businfo recordsets and the pricing
                ' quantity. Its result replaces FinalPrice.
                FinalPrice = CalcPrice(rstCust.Fields("PriceLvl").Value & "", FinalPrice, rstPommg, rstProduct, rstCust, rstBuyi, rstRet, PricingQty, "", False)

                ' Chooses the product code that CustPrce Group entries must match. It is PriceLvl
                ' when Info.PriceLvl is set, else the preferred supplier when
                ' PBSInfo.PriceBySupplier is set, else GrpCode.
                If rstPommg.Fields("PriceLvl").Value = True Then
                    bPriceByCustomer = Trim$(rstProduct.Fields("PriceLvl").Value & "")
                ElseIf rstBuyi.Fields("PriceBySupplier").Value = True Then
                    bPriceByCustomer = Trim$(rstProduct.Fields("PrefSupp").Value & "")
                Else
                    bPriceByCustomer = Trim$(rstProduct.Fields("GrpCode").Value & "")
                End If

                'Pricing with qty added July 7, 2018
                Dim sPriceQty As String
                ' Special prices come from CustPrce for this customer, up to two customers it
                ' prices as, and one promo code. They are limited to entries for this part, its
                ' chosen group, or the wildcard group * with the part's SubGroup.
                sPriceQty = "SELECT CustCode,Group,SubGroup,Disc,GrpPrice,Part,Price,QtyPrice,RefPrice,StartDate,EndDate,PromoCode FROM CustPrce "
                sPriceQty &= "WHERE ((CustCode = " & "'" & Trim$(rstCust.Fields("Custcode").Value & "") & "'"

                If Trim(rstCust.Fields("PriceAs").Value & "") > "" Then 'Inherit Special Pricing By Someone
                    sPriceQty &= " or CustCode = " & "'" & rstCust.Fields("PriceAs").Value & "'"
                End If

                If Trim(rstCust.Fields("PriceAs2").Value & "") > "" Then 'Inherit Special Pricing By Someone
                    sPriceQty &= " or CustCode = " & "'" & rstCust.Fields("PriceAs2").Value & "'"
                End If

                If Trim(rstCust.Fields("PromoAS").Value & "") > "" Then 'Inherit Special Pricing from one Promocode
                    sPriceQty &= " or PromoCode = " & "'" & rstCust.Fields("PromoAS").Value & "'"
                End If

                sPriceQty &= ")"

                sPriceQty &= " and (Part = " & "'" & Trim$(rstProduct.Fields("Part").Value & "") & "'"

                If bPriceByCustomer > "" Then
                    sPriceQty &= " or Group = " & "'" & bPriceByCustomer & "'"
                End If
                ' The SubGroup clause is left out when SubGroup is empty or contains a |.
                If Trim$(rstProduct.Fields("SubGroup").Value & "") > "" And InStr(Trim$(rstProduct.Fields("SubGroup").Value & ""), "|") = 0 Then
                    sPriceQty &= " or (Group = " & "'" & "*" & "'" & " and subgroup=" & "'" & Trim$(rstProduct.Fields("SubGroup").Value & "") & "'" & ")" '* is valid for Group and SubGroup within the Sub Catalog 1, 2 or 3
                End If
                sPriceQty &= "))"

                ' Rows reach SpecPriceArray grouped by part, group and subgroup, with quantity
                ' breaks ascending; val(QtyPrice & '') sorts them numerically, so 10 follows 2.
                sPriceQty &= " ORDER BY  Part, [Group] ASC, SubGroup, val(QtyPrice & '') ASC"

                rstPrce = dba.OpenRecordset(sPriceQty)

                If rstPrce.RecordCount > 0 Then

                    ' MoveLast then MoveFirst makes RecordCount the full row count, so GetRows
                    ' fetches every matching row into one array.
                    rstPrce.MoveLast()
                    rstPrce.MoveFirst()
                    Dim rowNumber As Integer
                    rowNumber = rstPrce.RecordCount
                    Dim Data2 = New Object()
                    If rowNumber > 0 Then
                        Data2 = rstPrce.GetRows(rowNumber)

                        ' Pricing for Group Qty Code ( 0 to 6 qty bracket)
                        Dim ControlCost As Double
                        ControlCost = FinalPrice
                        ' SpecPriceArray gets the matched rows, their count and the price so far.
                        ' A result of 0 counts as no special price, and FinalPrice is kept.
                        Dim TestFinalPrice As Double = SpecPriceArray(rstCust.Fields("PriceLvl").Value & "", ControlCost, rstPommg, rstProduct, rstCust, rstBuyi, rstRet, Data2, PricingQty, rowNumber, "", False)
                        If TestFinalPrice <> 0 Then
                            FinalPrice = TestFinalPrice
                        End If
                    End If
                End If
                rstPrce.Close()

                Dim UseThisLvl As String
                ' Only the first letter of the customer's price level selects a promotional price
                ' column.
                UseThisLvl = UCase$(Mid$(Trim$(rstCust.Fields("PriceLvl").Value & ""), 1, 1))

                Dim DiscountPrice As Double = 0
                ' A promotion applies only when the customer allows promos, the product has valid
                ' start and end dates, and Info.PbsDate falls within them, both ends included.
                If rstCust.Fields("NoPromo").Value = False And IsDate(rstProduct.Fields("ProstDate").Value & "") = True And IsDate(rstProduct.Fields("ProFinDate").Value & "") = True Then
                    Dim Pstdate As Date
                    Dim PfinDate As Date
                    Dim PrDate As Date
                    Pstdate = rstProduct.Fields("ProstDate").Value
                    PfinDate = rstProduct.Fields("ProFinDate").Value
                    PrDate = rstPommg.Fields("PbsDate").Value & ""
                    ' Flag if Record is open for Promo.... 
                    If PrDate >= Pstdate And PrDate <= PfinDate Then
                        ' Levels G through K fall back to level A for promotions.
                        If UseThisLvl > "F" And UseThisLvl < "L" Then
                            UseThisLvl = "A" ' If Customer has catalog truncated and promotion is still available...
                        End If
                        ' Pricing for Rare Item i.e. Triple "A" unit price is $700+ .
                        ' In this product we set pricing layer $700 navigating to $1000 >> That is the promotional unit price
                        ' In catalog search apply always the promotional price ($1000)

                        DiscountPrice = Val(rstProduct.Fields("Promo1").Value & "")
                        ' Levels A to F map to Promo1 to Promo6; any other letter keeps the Promo1
                        ' value read just above.
                        If UseThisLvl = "A" Then
                            DiscountPrice = Val(rstProduct.Fields("Promo1").Value & "")
                        End If
                        If UseThisLvl = "B" Then
                            DiscountPrice = Val(rstProduct.Fields("Promo2").Value & "")
                        End If
                        If UseThisLvl = "C" Then
                            DiscountPrice = Val(rstProduct.Fields("Promo3").Value & "")
                        End If
                        If UseThisLvl = "D" Then
                            DiscountPrice = Val(rstProduct.Fields("Promo4").Value & "")
                        End If
                        If UseThisLvl = "E" Then
                            DiscountPrice = Val(rstProduct.Fields("Promo5").Value & "")
                        End If
                        If UseThisLvl = "F" Then
                            DiscountPrice = Val(rstProduct.Fields("Promo6").Value & "")
                        End If
                    End If


                    ' The promotional price is used only if it is positive and below the price
                    ' reached so far, and then no customer discount is shown.
                    If DiscountPrice > 0 And DiscountPrice < FinalPrice Then
                        FinalPrice = DiscountPrice
                        CustomerDisc = ""
                    End If
                End If
                ' Applies only when RebateYN is set, the customer's Rebate is nonzero and the
                ' product's PriceLvl is not N. Both prices drop by that percent and are rounded to
                ' cents, so 20.00 with rebate 5 becomes 19.00.
                If RebateYN = True And (Val(rstCust.Fields("Rebate").Value & "") <> 0 And Trim(rstProduct.Fields("PriceLvl").Value & "") <> "N") Then ' Rebate % per customer...
                    FinalPrice = (FinalPrice * (100 - Val(rstCust.Fields("Rebate").Value & ""))) / 100
                    FinalPrice = Rounding(FinalPrice, 0.01)
                    CRefPrice = (CRefPrice * (100 - Val(rstCust.Fields("Rebate").Value & ""))) / 100
                    CRefPrice = Rounding(CRefPrice, 0.01)
                End If

                sw2.Stop()

                ' Retail Pricing...

                If CRefPrice < FinalPrice Then
                    ' The reference price is raised to at least the final price, and the field
                    ' stays empty when it is zero or less.
                    CRefPrice = FinalPrice ' Ref Price must be greater or EQ than Control Price

                End If
                If CRefPrice > 0 Then
                    CatalogStr(15) = Format$(CRefPrice, "#####0.00")
                End If

                If CustomerDisc = "0" Then
                    CustomerDisc = ""
                End If
                CatalogStr(16) = CustomerDisc
                CatalogStr(17) = Format$(FinalPrice, "#####0.00")

                ' Images..
                ' Have to check for image file types...

                Dim PicDir As String = ""
                ' Pictures are looked up in the pics folder under the base directory by trimmed
                ' part number. A .jpg wins over a .png, and only the file name is returned.
                PicDir = System.AppDomain.CurrentDomain.BaseDirectory & "pics\"

                If File.Exists(PicDir & Trim$(rstProduct.Fields("Part").Value) & ".jpg") Then
                    CatalogStr(18) = Trim$(rstProduct.Fields("Part").Value) & ".jpg"
                ElseIf File.Exists(PicDir & Trim$(rstProduct.Fields("Part").Value) & ".png") Then
                    CatalogStr(18) = Trim$(rstProduct.Fields("Part").Value) & ".png"
                Else
                    CatalogStr(18) = ""
                End If

                ' Average cost and the six list prices are copied straight from Product,
                ' unaffected by the customer pricing above.
                CatalogStr(27) = Format$(Val(rstProduct.Fields("AveCost").Value & ""), "#####.#0")
                CatalogStr(28) = Format$(Val(rstProduct.Fields("Price1").Value & ""), "#####.#0")
                CatalogStr(29) = Format$(Val(rstProduct.Fields("Price2").Value & ""), "#####.#0")
                CatalogStr(30) = Format$(Val(rstProduct.Fields("Price3").Value & ""), "#####.#0")
                CatalogStr(31) = Format$(Val(rstProduct.Fields("Price4").Value & ""), "#####.#0")
                CatalogStr(32) = Format$(Val(rstProduct.Fields("Price5").Value & ""), "#####.#0")
                CatalogStr(33) = Format$(Val(rstProduct.Fields("Price6").Value & ""), "#####.#0")

            End If

            CatalogStr(19) = ds.Tables(0).Rows(x)("UID") & ""
            CatalogStr(20) = QtyPriceLevels

            If ds.Tables(0).Columns.Contains("Qty") Then
                CatalogStr(34) = ds.Tables(0).Rows(x)("Qty") & ""
            End If

            TempCatlog(x + 1) = String.Join("~_", CatalogStr)
        Next

            ' Lines are joined with ~| and fields with ~_, so a field value containing either
            ' sequence would split wrongly when the text is taken apart.
            CDXResult = String.Join("~|", TempCatlog)


            ds.Clear()

            rstPommg.Close()
            rstBuyi.Close()
            rstRet.Close()
            rstCust.Close()
            rstProdCsgn.Close()
            rstProdSpec.Close()
            rstProduct.Close()
            rstCatalog.Close()
            dba.Close()

            sw2.Stop()

        Catch ex As Exception

            ' On any failure, each recordset that may be open is closed and the OLE DB connection
            ' disposed. The error is then logged with class and method name before the database is
            ' closed.
            closeRS(rstPrce)
            closeRS(rstPommg)
            closeRS(rstBuyi)
            closeRS(rstRet)
            closeRS(rstCust)
            closeRS(rstProdCsgn)
            closeRS(rstProdSpec)
            closeRS(rstProduct)
            closeRS(rstCatalog)
            If conn IsNot Nothing Then conn.Dispose()

            Call PBS.LogError(Me.GetType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message)
            closeDB(dba)
            ' Errors come back as "!" plus the message, the same leading mark as the
            ' customer-not-found result, so a caller can tell failure from catalog text.
            Return "!" & ex.Message

        End Try

        Return CDXResult

    End Function



End Class
