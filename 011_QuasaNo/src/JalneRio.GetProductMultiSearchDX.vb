' Runs one part search across several sources in an Access database through DAO and packs every
' hit into one delimited string. GetProductMultiSearchDX checks the lock status, opens PBS.Mdb,
' then queries in a fixed order: Product, supplier alternates in ProdAlt joined to Product, a
' ProdPack barcode fallback, the PBSRef reference catalogue, and customer part codes in CustPrce.
' Each source first runs a count(*) query and then a TOP-N query with the same WHERE text. The
' rows go out as a header row carrying the match count, a data-type row and one row per record,
' all in one shared 32-column layout. The sections are joined with "~~" and followed by the number
' of hidden items that matched. An exception inside the search returns its message prefixed with
' "!".
Imports System.Web
Imports System.Web.Services
Imports GemBox.Spreadsheet
Imports System.IO
Imports System.IO.Compression
Imports Microsoft.Office.Interop.Access

Partial Public Class JalneRio
    Inherits System.Web.Services.WebService

    ''' <summary>
    ''' Srch is the typed search and its first character picks the mode: "." for description words,
    ''' "+" for description prefix, anything else for a part or barcode prefix. sqlWhere is an extra
    ''' condition appended after " and ". The three YN flags switch the product, alternate and
    ''' reference sections on. SearchRecords caps the rows returned per section. WHArea and CustCode
    ''' drive local stock and the customer part section.
    ''' </summary>
    Friend Function GetProductMultiSearchDX(ByVal Srch As String, ByVal sqlWhere As String, ByVal productsYN As Boolean, ByVal alternatesYN As Boolean, ByVal referenceYN As Boolean, ByVal WHArea As String, ByVal DBLocation As String, ByVal SearchRecords As Integer, ByVal CustCode As String, ByVal SuppCode As String, ByVal RebateYN As Boolean, ByVal PricingQty As Single, Optional ByVal ExtraProdFlds As String = "", Optional ByVal ExtraRefFlds As String = "", Optional ByVal SuppressHidden As Boolean = False, Optional ByVal SortAltByPrimary As Boolean = False) As String

        Dim lockcheck As String
        Dim PP_rs As Dao.Recordset
        Dim InfoRs As Dao.Recordset
        Dim PbsInfoRs As Dao.Recordset
        Dim rebatestatus As Boolean
        Dim BrnchCount As Integer
        ' Holds one section's output lines, rebuilt for each section. Index 0 is the header row
        ' with the match count, index 1 is the data-type row, and indexes 2 and up are the
        ' records.
        Dim dataRows() As String
        ' The working 32-slot row buffer, reused for the header names, the data types and every
        ' data row, so every slot must be set again before each join.
        Dim Columns() As String
        Dim columnHeaders As String
        Dim columnDataTypes As String
        Dim Result As String
        Dim altresult As String
        Dim custpartresult As String
        Dim refresult As String
        Dim BrnchNo As Integer
        Dim prodcount As Integer
        Dim AltPartCount As Integer
        ' Running total of matches excluded because product.hidden is true. The product section
        ' sets it and the alternate, ProdPack and customer part sections add to it. It goes out as
        ' the last "~~" field.
        Dim HiddenPartCount As Integer
        Dim HiddenPartSQLstring As String
        Dim datadelimit As String
        Dim coldelimit As String
        Dim rowdelimit As String
        Dim picsfolder As String
        Dim retStr As String
        Dim PrimeRS As Dao.Recordset
        Dim refpartcount As Integer
        ' Number used in "Select top N" for each section, taken from SearchRecords with a default
        ' of 10.
        Dim PrimeCount As Integer
        Dim I As Integer
        ' Consignment warehouse area read from Info. The alternate and customer part sections seek
        ' local stock with it, while the product and ProdPack sections use the WHArea argument
        ' instead.
        Dim CsgnWHArea As String
        Dim Firstbrandname As String
        Dim myData As Dao.Recordset

        ' PeachSW times each section and is reset between sections. PeachSWTotal runs across the
        ' whole search, and both feed LogArray for LogTimeStamps at the end.
        Dim PeachSW As Stopwatch
        Dim PeachSWTotal As Stopwatch
        Dim LogArray As List(Of String)
        Dim baseSearchString As String
        Dim db1 As Dao.Database
        Dim BaseFieldsWOBarcode As String
        Dim AltPartCodeMatchesSrch As Boolean
        Dim AltPartCnt As Boolean
        Dim colCount As Integer
        Dim custCodeCount As Integer
        Dim partcodefound As String

        ' The lock check runs before anything touches the database. A reply starting with "!" is
        ' passed back as the whole result and the database is never opened.
        lockcheck = getLockStatus(DBLocation, "READ", "")
        ' The leading "!" is the failure marker for this method's callers. The Catch block uses
        ' the same marker for exceptions.
        If Mid$(lockcheck, 1, 1) = "!" Then
            retStr = lockcheck
        Else
            ' The row and data delimiters are kept here, but the output built below is joined with
            ' "~_" between columns, "~|" between rows and "~~" between sections.
            rowdelimit = Chr(149)   'bullet
            coldelimit = Chr(151)   'small dash
            datadelimit = Chr(155)
            CsgnWHArea = ""
            ' Picture lookups check for "<part>.jpg" in the pics folder under the application base
            ' directory, so a part "AB12" is shown only if pics\AB12.jpg exists there.
            picsfolder = System.AppDomain.CurrentDomain.BaseDirectory() & "pics\"
            Result = ""
            altresult = ""
            custpartresult = ""
            refresult = ""
            prodcount = 0
            AltPartCount = 0
            refpartcount = 0
            custCodeCount = 0
            Firstbrandname = ""
            HiddenPartSQLstring = ""
            HiddenPartCount = 0
            ' The first log entry records the raw search text, so the timing lines that follow can
            ' be matched to a request.
            LogArray = New List(Of String)
            LogArray.Add("GetProductMultiSearchDX=" & Srch)
            PeachSW = New Stopwatch
            PeachSWTotal = New Stopwatch

            PeachSW.Start()
            PeachSWTotal.Start()

            ' Everything from opening the database to building the result sits in this Try, so any
            ' DAO or SQL error becomes a "!" reply instead of escaping the web method.
            Try

                ' A location starting with "./" is relative to the application: "./data/shop"
                ' becomes BaseDirectory & "data/shop" and then has its slashes turned into
                ' backslashes.
                If Left(DBLocation, 2) = "./" Then
                    DBLocation = System.AppDomain.CurrentDomain.BaseDirectory & Mid(DBLocation, 3, Len(DBLocation) - 2)
                    DBLocation = DBLocation.Replace("/", "\")
                End If

                'If DBLocation is blank then external database is not being used and the local database is "c:\pbsvb
                'DBLocation in Info is just "xx.mdb", the full path is added by replacing just the drive portion of the path
                If DBLocation > "" And InStr(DBLocation, "\") = 0 Then
                    'This occurs in webrequests
                    If InStr(DBLocation, ".") = 0 Then DBLocation = "\" & DBLocation
                    ' A dotted name with no backslash has each dot turned into a backslash, so
                    ' "Shop.Data" becomes "Shop\Data". A name with no dot is first prefixed, so
                    ' "Shop" becomes "\Shop" and the file opened is "\Shop\PBS.Mdb".
                    For I = 1 To Len(DBLocation)
                        If Mid$(DBLocation, I, 1) = "." Then
                            Mid(DBLocation, I, 1) = "\"
                        End If
                    Next I
                End If

                ' A blank location falls back to the fixed local folder, and PBS.Mdb is then
                ' opened from c:\pbsvb.
                If DBLocation = "" Then
                    DBLocation = "c:\pbsvb"
                End If
                ' Opened non-exclusive and read-only with the database password in the connect
                ' string. Every query below runs through db1, including the reference query
                ' against PBSRef.
                db1 = DBEngine.OpenDatabase(DBLocation & "\PBS.Mdb", False, True, ";pwd=" & dbPwd)
                ' Only the first record of each settings table is read: Info supplies the
                ' consignment flag and area, and PbsInfo supplies the customer part switch.
                InfoRs = db1.OpenRecordset("Info")
                PbsInfoRs = db1.OpenRecordset("PbsInfo")
                PrimeRS = db1.OpenRecordset("Businfo")

                Dim ProdRS As Dao.Recordset
                ProdRS = db1.OpenRecordset("Product")
                ProdRS.Index = "Part"
                Dim PricingRS As Dao.Recordset
                ' A table-type recordset with an index is needed for Seek. The Seek calls below
                ' pass a part and an area, so the "Part" index on ProdCsgn is keyed on both.
                PricingRS = db1.OpenRecordset("ProdCsgn")
                PricingRS.Index = "Part"

                ' When CsgnYN is set, the local stock columns come from ProdCsgn for the chosen
                ' area. Otherwise they repeat the overall stock figures.
                rebatestatus = InfoRs.Fields("CsgnYN").Value
                CsgnWHArea = Trim(InfoRs.Fields("CsgnWH").Value & "")

                'Fix problem when "&" sent from the unit control in the search string
                CustCode = CustCode.Replace("^", "&").Replace("`", "<").Replace("~", "=")
                ' The replacements run before the quote doubling below, so a "^" sent for "&"
                ' still ends up inside a properly quoted SQL literal.
                Srch = Srch.Replace("^", "&").Replace("`", "<").Replace("~", "=")
                sqlWhere = sqlWhere.Replace("^", "&").Replace("`", "<").Replace("~", "=")
                ' srchSql and custCodeSql are the quote-doubled forms used inside '...' literals.
                ' For example, O'RING becomes O''RING.
                Dim srchSql As String = Srch.Replace("'", "''")
                Dim custCodeSql As String = CustCode.Replace("'", "''")

                ' A SearchRecords of 0 gives the default of 10 rows per section. Any other value
                ' goes straight into TOP, so 25 gives "Select  top  25" (Str adds a leading
                ' space).
                If Val(SearchRecords) = 0 Then
                    PrimeCount = 10  'Top 10 records
                Else
                    PrimeCount = Val(SearchRecords)
                End If

                BaseFieldsWOBarcode = ""
                columnHeaders = ""
                columnDataTypes = ""

                'Column Headers and Column Data types should match.
                ReDim Columns(31)
                ' The header row starts with the match count in slot 0 and the 31 column names
                ' after it. Its order must stay aligned with the type row below and with every
                ' Columns(n) assignment in the sections.
                Columns(0) = Trim(prodcount)
                Columns(1) = "part"
                Columns(2) = "refpart"
                Columns(3) = "descr"
                Columns(4) = "grpcode"
                Columns(5) = "suppcode"
                Columns(6) = "location"
                Columns(7) = "instkqty"
                Columns(8) = "available"
                Columns(9) = "localinstkqty"
                Columns(10) = "localavailable"
                Columns(11) = "packsize"
                Columns(12) = "picturefile"
                Columns(13) = "price1"
                Columns(14) = "avecost"
                Columns(15) = "lastcost"
                Columns(16) = "currcost"
                Columns(17) = "customerpart"
                Columns(18) = "uid"
                Columns(19) = "areaqtyavailable"
                Columns(20) = "areadetails"
                Columns(21) = "barcode"
                Columns(22) = "brand"
                Columns(23) = "barcodepack"
                Columns(24) = "price2"
                Columns(25) = "price3"
                Columns(26) = "price4"
                Columns(27) = "price5"
                Columns(28) = "price6"
                Columns(29) = "active"
                Columns(30) = "hidden"
                Columns(31) = "category"

                ' The names are joined with "~_" into one header string that each section splits
                ' again and stamps with its own match count.
                columnHeaders = String.Join("~_", Columns)

                ' Slot 0 of the second row holds the literal "DataType" and the rest hold type
                ' codes per column: "10" for text columns, "6" for numeric ones and "1" for the
                ' active and hidden flags.
                Columns(0) = "DataType"
                Columns(1) = "10"
                Columns(2) = "10"
                Columns(3) = "10"
                Columns(4) = "10"
                Columns(5) = "10"
                Columns(6) = "10"
                Columns(7) = "6"
                Columns(8) = "6"
                Columns(9) = "6"
                Columns(10) = "6"
                Columns(11) = "10"
                Columns(12) = "10"
                Columns(13) = "6"
                Columns(14) = "6"
                Columns(15) = "6"
                Columns(16) = "6"
                Columns(17) = "10"
                Columns(18) = "6"
                Columns(19) = "10"
                Columns(20) = "10"
                Columns(21) = "10"
                Columns(22) = "10"
                Columns(23) = "10"
                Columns(24) = "6"
                Columns(25) = "6"
                Columns(26) = "6"
                Columns(27) = "6"
                Columns(28) = "6"
                Columns(29) = "1"
                Columns(30) = "1"
                Columns(31) = "10"

                columnDataTypes = String.Join("~_", Columns)

                ' The product section counts all matches first so the header can report the full
                ' count even when only the top PrimeCount rows are returned.
                If productsYN Then

                    'prodcount = number of Products that MATCH not necessarily those that are processed 
                    'preliminary select to get the number of records that match the search criteria.
                    baseSearchString = "Select count(*)"
                    ' The WHERE text built here is built again for the row query below. Both
                    ' copies must be changed together or the reported count will not match the
                    ' rows.
                    baseSearchString &= " from Product"
                    ' The "." mode searches descriptions for up to three space-separated words,
                    ' each of which may appear anywhere. For example, ".brake pad" gives Descr
                    ' Like '*brake*' and Descr Like '*pad*'. Words after the third are ignored.
                    If Mid$(Srch, 1, 1) = "." Then
                        ' Consecutive spaces yield empty words, which become Like '**' and match
                        ' every description. A bare "." also ends up as one empty word and matches
                        ' everything.
                        Dim SearchArray() As String = Mid$(Srch, 2, 100).Replace("'", "''").Split(" ")
                        If SearchArray.Length = 1 Then
                            baseSearchString = baseSearchString & " Where Descr Like '*" & Trim(SearchArray(0)) & "*'"
                        End If
                        If SearchArray.Length = 2 Then
                            baseSearchString = baseSearchString & " Where (Descr Like '*" & Trim(SearchArray(0)) & "*' and " &
                                                           "Descr Like '*" & Trim(SearchArray(1)) & "*')"
                        End If
                        If SearchArray.Length > 2 Then
                            baseSearchString = baseSearchString & " Where (Descr Like '*" & Trim(SearchArray(0)) & "*' and " &
                                                       "Descr Like '*" & Trim(SearchArray(1)) & "*' and " &
                                                       "Descr Like '*" & Trim(SearchArray(2)) & "*')"
                        End If

                        ' These resets happen only inside the products block, so they switch off
                        ' the alternate and reference sections only when productsYN is true.
                        alternatesYN = False 'Don't do alts and reference searches on descriptions
                        referenceYN = False

                    ElseIf Mid$(Srch, 1, 1) = "+" Then
                        ' The "+" mode is a description prefix match on up to 50 characters after
                        ' the "+". For example, "+BRAKE" gives Descr Like 'BRAKE*'.
                        baseSearchString = baseSearchString & " Where Descr Like '" & Mid$(Srch, 2, 50).Replace("'", "''") & "*'"
                        alternatesYN = False
                        referenceYN = False
                    Else

                        ' A barcode search matches either a part prefix or the exact Barcode.
                        ' Otherwise, text of two or more characters also matches the exact OEM
                        ' number. A single character, or an empty search, matches only by part
                        ' prefix, and the empty search then matches every part.
                        If isBarcode(Srch) Then
                            baseSearchString = baseSearchString & " Where (Part Like '" & srchSql & "*' or Barcode='" & srchSql & "')"
                        ElseIf Len(Srch) >= 2 Then
                            baseSearchString = baseSearchString & " Where (Part Like '" & srchSql & "*' or OEM='" & srchSql & "')"
                        Else
                            baseSearchString = baseSearchString & " Where Part Like '" & srchSql & "*'"
                        End If
                    End If

                    ' sqlWhere must be a bare condition with table-qualified fields where needed.
                    ' It is joined with " and " after the search condition in the count and the
                    ' row query alike.
                    If Trim(sqlWhere) > "" Then baseSearchString = baseSearchString & " and " & sqlWhere
                    ' With SuppressHidden, hidden matches are counted separately before the main
                    ' count is narrowed to visible items, so the caller still learns how many were
                    ' left out.
                    If SuppressHidden Then
                        HiddenPartSQLstring = baseSearchString & " and product.hidden=true"  'In case dataset has to be checked for hidden items
                        myData = db1.OpenRecordset(HiddenPartSQLstring)
                        ' The product section assigns HiddenPartCount rather than adding to it,
                        ' because it is the first section to contribute to the total.
                        If myData.RecordCount > 0 Then
                            HiddenPartCount = myData.Fields(0).Value
                        Else
                            HiddenPartCount = 0
                        End If
                        myData.Close()
                        'Now modify the sqlstring to exclude the hidden items
                        baseSearchString = baseSearchString & " and product.hidden=false"
                    End If
                    ' The count query always returns one row, so RecordCount > 0 only guards
                    ' against an empty recordset, and the count itself sits in field 0.
                    myData = db1.OpenRecordset(baseSearchString)

                    If myData.RecordCount > 0 Then
                        prodcount = myData.Fields(0).Value
                    Else
                        prodcount = 0
                    End If
                    myData.Close()

                    ' The row query is skipped entirely when nothing matched, which leaves Result
                    ' empty and makes the products field of the reply blank.
                    If prodcount > 0 Then


                        ' Top PrimeCount rows only. prodcount keeps the full match count for the
                        ' header, so a client can see that 40 matched while 10 were sent.
                        baseSearchString = "Select  top " & Str(PrimeCount)

                        BaseFieldsWOBarcode = ""
                        ' OEM is aliased to refpart and prefsupp to suppcode so the row builder
                        ' can read the same field names as the other sections.
                        BaseFieldsWOBarcode = BaseFieldsWOBarcode & " product.uid,part, oem as refpart, descr, grpcode, subgroup, prefsupp as suppcode, location, barcode, "
                        BaseFieldsWOBarcode = BaseFieldsWOBarcode & " instkqty, custordqty,bkordqty,jcordqty,suppordqty, notes,packsize, picturefile, price1, avecost, lastcost, currcost,brand,"
                        BaseFieldsWOBarcode = BaseFieldsWOBarcode & " price2,price3,price4,price5,price6,active,hidden,category"
                        baseSearchString = baseSearchString & BaseFieldsWOBarcode & " from Product  "

                        If Mid$(Srch, 1, 1) = "." Then
                            Dim SearchArray() As String = Mid$(Srch, 2, 100).Replace("'", "''").Split(" ")
                            If SearchArray.Length = 1 Then
                                baseSearchString = baseSearchString & " Where Descr Like '*" & Trim(SearchArray(0)) & "*'"
                            End If
                            If SearchArray.Length = 2 Then
                                baseSearchString = baseSearchString & " Where (Descr Like '*" & Trim(SearchArray(0)) & "*' and " &
                                                               "Descr Like '*" & Trim(SearchArray(1)) & "*')"
                            End If
                            If SearchArray.Length > 2 Then
                                baseSearchString = baseSearchString & " Where (Descr Like '*" & Trim(SearchArray(0)) & "*' and " &
                                                           "Descr Like '*" & Trim(SearchArray(1)) & "*' and " &
                                                           "Descr Like '*" & Trim(SearchArray(2)) & "*')"
                            End If

                            alternatesYN = False 'Don't do alts and reference searches on descriptions
                            referenceYN = False

                        ElseIf Mid$(Srch, 1, 1) = "+" Then
                            baseSearchString = baseSearchString & " Where Descr Like '" & Mid$(Srch, 2, 50).Replace("'", "''") & "*'"
                            alternatesYN = False
                            referenceYN = False
                        Else

                            If isBarcode(Srch) Then
                                baseSearchString = baseSearchString & " Where (Part Like '" & srchSql & "*' or Barcode='" & srchSql & "')"
                            ElseIf Len(Srch) >= 2 Then
                                baseSearchString = baseSearchString & " Where (Part Like '" & srchSql & "*' or OEM='" & srchSql & "')"
                            Else
                                baseSearchString = baseSearchString & " Where Part Like '" & srchSql & "*'"
                            End If
                        End If
                        ' The same sqlWhere and hidden filter as the count query, so the rows are
                        ' a subset of what was counted.
                        If Trim(sqlWhere) > "" Then baseSearchString = baseSearchString & " and " & sqlWhere
                        If SuppressHidden Then baseSearchString = baseSearchString & " and product.hidden=false"
                        ' Ordering is added only when more than one row matched. TOP then takes
                        ' the first PrimeCount parts in part order.
                        If prodcount > 1 Then baseSearchString = baseSearchString & " Order By Part "

                        myData = db1.OpenRecordset(baseSearchString)
                        If myData.RecordCount > 0 Then

                            ' DAO reports a dynaset's RecordCount only for rows already visited.
                            ' Moving to the last row and back makes RecordCount the full row total
                            ' needed to size dataRows.
                            myData.MoveLast()
                            myData.MoveFirst()

                            BrnchCount = myData.RecordCount
                            ' BrnchCount + 1 as the upper bound gives BrnchCount + 2 slots, two
                            ' header rows plus one per record. For example, 3 records need ReDim
                            ' dataRows(4).
                            ReDim dataRows(BrnchCount + 1)
                            'Add Product count and column header row
                            'prodcount = number of Products that MATCH not necessarily those that are processed 
                            Columns = columnHeaders.Replace("~_", coldelimit).Split(coldelimit)
                            ' The header copy carries the number of matching products, not the
                            ' number of rows sent.
                            Columns(0) = prodcount
                            dataRows(0) = String.Join("~_", Columns)
                            dataRows(1) = columnDataTypes
                            BrnchNo = 0
                            Do While Not myData.EOF

                                ' Clearing first matters here because this section never sets slot
                                ' 20, so areadetails stays blank instead of keeping the header
                                ' text left in that slot.
                                For colCount = 0 To Columns.Length - 1
                                    Columns(colCount) = ""
                                Next

                                ' In data rows, slot 0 holds the zero-based row number within the
                                ' section.
                                Columns(0) = BrnchNo
                                If BrnchNo = 0 Then Firstbrandname = fnPad(myData.Fields("Part").Value & "")
                                Columns(1) = fnPad(myData.Fields("Part").Value & "")
                                Columns(2) = fnPad(myData.Fields("RefPart").Value & "")
                                ' When the scanned barcode is this product's own barcode, the
                                ' refpart column shows the barcode instead of the OEM number.
                                If Trim(myData.Fields("Barcode").Value & "") = Trim(Srch) And isBarcode(Srch) Then
                                    Columns(2) = fnPad(myData.Fields("Barcode").Value & "")
                                End If
                                Columns(3) = fnPad(myData.Fields("Descr").Value & "")
                                Columns(4) = fnPad(myData.Fields("GrpCode").Value & "")
                                Columns(5) = fnPad(myData.Fields("SuppCode").Value & "")
                                Columns(6) = fnPad(myData.Fields("Location").Value & "")
                                ' Stock is formatted as a whole number with no group separators,
                                ' and a negative value keeps its sign.
                                Columns(7) = Format(Val(myData.Fields("InStkQty").Value & ""), "#####0")
                                ' Available equals stock on hand less customer-ordered and
                                ' job-ordered quantities. For example, 20 in stock, 5 on customer
                                ' order and 3 on job order give 12.
                                Columns(8) = Format(Val(myData.Fields("InStkQty").Value & "") - Val(myData.Fields("CustOrdQty").Value & "") - Val(myData.Fields("JCOrdQty").Value & ""), "#####0")
                                ' Local stock comes from the ProdCsgn row for this part and the
                                ' requested WHArea only when consignment is on and an area was
                                ' given.
                                If rebatestatus And WHArea > "" Then

                                    PricingRS.Seek("=", myData.Fields("Part").Value & "", WHArea)
                                    If Not PricingRS.NoMatch Then
                                        Columns(9) = Format(Val(PricingRS.Fields("Instkqty").Value & ""), "#####0")
                                        Columns(10) = Format(Val(PricingRS.Fields("Instkqty").Value & "") - Val(PricingRS.Fields("CustOrdQty").Value & "") - Val(PricingRS.Fields("JCOrdQty").Value & ""), "#####0")
                                    Else
                                        ' A part with no ProdCsgn row for the area shows zero
                                        ' local stock rather than the overall figures.
                                        Columns(9) = 0
                                        Columns(10) = 0
                                    End If
                                Else
                                    ' Without consignment or an area, the local columns simply
                                    ' repeat the overall stock and available figures.
                                    Columns(9) = Format(Val(myData.Fields("InStkQty").Value & ""), "#####0")
                                    Columns(10) = Format(Val(myData.Fields("InStkQty").Value & "") - Val(myData.Fields("CustOrdQty").Value & "") - Val(myData.Fields("JCOrdQty").Value & ""), "#####0")
                                End If

                                Columns(11) = myData.Fields("PackSize").Value & ""
                                ' The client receives only the picture file name, and only if the
                                ' file exists on disk.
                                If System.IO.File.Exists(picsfolder & Trim(myData.Fields("Part").Value & "") & ".jpg") Then
                                    Columns(12) = Trim(myData.Fields("Part").Value & "") & ".jpg"
                                Else
                                    Columns(12) = ""
                                End If

                                ' Prices and costs use the "#####.#0" pattern, so 12.5 becomes
                                ' "12.50". Val turns a null field (made "" by the concatenation)
                                ' into 0.
                                Columns(13) = Format(Val(myData.Fields("Price1").Value & ""), "#####.#0")
                                Columns(14) = Format(Val(myData.Fields("AveCost").Value & ""), "#####.#0")
                                Columns(15) = Format(Val(myData.Fields("LastCost").Value & ""), "#####.#0")
                                Columns(16) = Format(Val(myData.Fields("CurrCost").Value & ""), "#####.#0")
                                Columns(17) = "" 'Not Applicable to Products
                                ' The UID goes out as a number, and Val again maps a null to 0.
                                Columns(18) = Val(myData.Fields("UID").Value & "")
                                ' The area quantity summary comes from createAreaQty, which is
                                ' given the warehouse area, the current row and the ProdCsgn
                                ' recordset.
                                Columns(19) = createAreaQty(WHArea, myData, PricingRS)
                                Columns(21) = myData.Fields("BarCode").Value & ""
                                Columns(22) = myData.Fields("Brand").Value & ""
                                Columns(23) = ""
                                Columns(24) = Format(Val(myData.Fields("Price2").Value & ""), "#####.#0")
                                Columns(25) = Format(Val(myData.Fields("Price3").Value & ""), "#####.#0")
                                Columns(26) = Format(Val(myData.Fields("Price4").Value & ""), "#####.#0")
                                Columns(27) = Format(Val(myData.Fields("Price5").Value & ""), "#####.#0")
                                Columns(28) = Format(Val(myData.Fields("Price6").Value & ""), "#####.#0")
                                ' Active and Hidden are assigned without "& """, so they rely on
                                ' those fields never being null.
                                Columns(29) = myData.Fields("Active").Value
                                Columns(30) = myData.Fields("Hidden").Value
                                Columns(31) = myData.Fields("Category").Value & ""

                                ' Row n of the recordset lands in slot n + 2, after the two header
                                ' rows.
                                dataRows(BrnchNo + 2) = String.Join("~_", Columns)

                                myData.MoveNext()
                                BrnchNo = BrnchNo + 1
                            Loop

                            ' Each row is already "~_"-joined, and rows are joined with "~|" to
                            ' form the products field of the reply.
                            Result = String.Join("~|", dataRows)

                        End If
                        ' The recordset is closed on both paths, whether or not any rows were
                        ' read.
                        myData.Close()

                    End If 'prodcount

                End If 'productsYN

                ' Each section's elapsed time is logged under its own label, and the stopwatch is
                ' restarted for the next section.
                PeachSW.Stop()
                LogArray.Add("Product=" & PeachSW.ElapsedMilliseconds)
                PeachSW.Reset()
                PeachSW.Start()


                ' The alternate section finds products through supplier part codes and supplier
                ' barcodes in ProdAlt, each joined back to its own product via SuppProd.
                If alternatesYN Then
                    '=================================Start of Alternate Catalogueing======================

                    Dim prodAltStopper As New Stopwatch
                    prodAltStopper.Start()

                    AltPartCodeMatchesSrch = False
                    AltPartCnt = False
                    ' For a barcode search, two preliminary counts decide the WHERE form: whether
                    ' any supplier barcode matches exactly, and whether any supplier part code
                    ' also starts with the search text.
                    If isBarcode(Srch) Then

                        ' An exact supplier-barcode match is required before the supplier part
                        ' prefix is considered together with the barcode.
                        baseSearchString = "Select  count (*) from ProdAlt where SuppBCode ='" & srchSql & "'"
                        myData = db1.OpenRecordset(baseSearchString)
                        prodAltStopper.Stop()
                        LogArray.Add("Alt-1=" & prodAltStopper.ElapsedMilliseconds)
                        prodAltStopper.Reset()
                        prodAltStopper.Start()
                        If myData.RecordCount > 0 Then
                            myData.MoveFirst()
                            ' Only a count above zero sets the flag. Otherwise the search falls
                            ' back to supplier part prefix matching alone.
                            If myData.Fields(0).Value > 0 Then AltPartCodeMatchesSrch = True
                        End If
                        myData.Close()

                        If AltPartCodeMatchesSrch Then
                            ' Rows whose supplier part equals the product's own part are excluded,
                            ' so a product is not offered as an alternate to itself.
                            baseSearchString = "Select  count (*) from ProdAlt where (SuppPart Like '" & srchSql & "*' and SuppPart <> SuppProd)"
                            myData = db1.OpenRecordset(baseSearchString)
                            prodAltStopper.Stop()
                            LogArray.Add("Alt-2=" & prodAltStopper.ElapsedMilliseconds)
                            prodAltStopper.Reset()
                            prodAltStopper.Start()
                            If myData.RecordCount > 0 Then

                                myData.MoveFirst()
                                If myData.Fields(0).Value > 0 Then AltPartCnt = True
                            End If
                            myData.Close()
                        End If
                    End If

                    ' The join to Product lets the sqlWhere and hidden filters use Product fields
                    ' for alternates as well.
                    baseSearchString = "Select  count (*)"
                    baseSearchString &= " from ProdAlt inner Join Product on Product.Part = ProdAlt.SuppProd"

                    ' Three cases choose the WHERE. With a barcode hit and a part-prefix hit,
                    ' either may match. With a barcode hit alone, only the exact supplier barcode
                    ' matches. Otherwise only the supplier part prefix is used, and this last case
                    ' covers all non-barcode searches.
                    If isBarcode(Srch) And AltPartCodeMatchesSrch Then
                        If AltPartCnt Then
                            baseSearchString = baseSearchString & " Where ((SuppPart Like '" & srchSql & "*'  and SuppPart <> SuppProd) or SuppBCode ='" & srchSql & "')"
                        Else
                            baseSearchString = baseSearchString & " Where  SuppBCode ='" & srchSql & "'"
                        End If
                    Else
                        baseSearchString = baseSearchString & " Where (SuppPart Like '" & srchSql & "*' and SuppPart <> SuppProd)"
                    End If

                    ' The count and row queries must keep identical conditions, just as in the
                    ' product section.
                    If Trim(sqlWhere) > "" Then baseSearchString = baseSearchString & " and " & sqlWhere
                    If SuppressHidden Then
                        HiddenPartSQLstring = baseSearchString & " and product.hidden=true"  'In case dataset has to be checked for hidden items
                        myData = db1.OpenRecordset(HiddenPartSQLstring)
                        prodAltStopper.Stop()
                        LogArray.Add("Alt-3=" & prodAltStopper.ElapsedMilliseconds)
                        prodAltStopper.Reset()
                        prodAltStopper.Start()
                        If myData.RecordCount > 0 Then
                            ' Hidden alternates are added to the total already built by the
                            ' product section.
                            HiddenPartCount = HiddenPartCount + myData.Fields(0).Value
                        Else
                            HiddenPartCount = HiddenPartCount + 0
                        End If
                        myData.Close()
                        'Now modify the sqlstring to exclude the hidden items
                        baseSearchString = baseSearchString & " and product.hidden=false"
                    End If
                    ' AltPartCount holds all matching alternates. It also gates the ProdPack
                    ' fallback below.
                    myData = db1.OpenRecordset(baseSearchString)
                    prodAltStopper.Stop()
                    LogArray.Add("Alt-4=" & prodAltStopper.ElapsedMilliseconds)
                    prodAltStopper.Reset()
                    prodAltStopper.Start()
                    If myData.RecordCount > 0 Then
                        AltPartCount = myData.Fields(0).Value
                    Else
                        AltPartCount = 0
                    End If
                    myData.Close()

                    If AltPartCount > 0 Then

                        baseSearchString = "Select  top " & Str(PrimeCount)

                        BaseFieldsWOBarcode = ""
                        ' ProdAlt's supppart becomes refpart, and the row's suppcode is the
                        ' alternate's own supplier, while prefsupp is read but not output here.
                        BaseFieldsWOBarcode = BaseFieldsWOBarcode & " product.uid,part, supppart as refpart, suppcode, descr,  grpcode, subgroup, prefsupp, location, barcode,suppbcode,"
                        BaseFieldsWOBarcode = BaseFieldsWOBarcode & " instkqty, custordqty,bkordqty,jcordqty,suppordqty, packsize, picturefile, price1, avecost, suppfob, suppcost,brand,"
                        BaseFieldsWOBarcode = BaseFieldsWOBarcode & " price2,price3,price4,price5,price6,product.active,product.hidden,product.category"
                        ' An alternate row shows the owning product's stock, prices and picture,
                        ' plus the supplier part and costs from ProdAlt.
                        baseSearchString = baseSearchString & BaseFieldsWOBarcode & " from ProdAlt inner Join Product on Product.Part = ProdAlt.SuppProd "


                        If isBarcode(Srch) And AltPartCodeMatchesSrch Then
                            If AltPartCnt Then
                                baseSearchString = baseSearchString & " Where ((SuppPart Like '" & srchSql & "*'  and SuppPart <> SuppProd) or SuppBCode ='" & srchSql & "')"
                            Else
                                baseSearchString = baseSearchString & " Where  SuppBCode ='" & srchSql & "'"
                            End If
                        Else
                            baseSearchString = baseSearchString & " Where (SuppPart Like '" & srchSql & "*' and SuppPart <> SuppProd)"
                        End If


                        If Trim(sqlWhere) > "" Then baseSearchString = baseSearchString & " and " & sqlWhere
                        If SuppressHidden Then baseSearchString = baseSearchString & " and product.hidden=false"
                        ' SortAltByPrimary groups the rows by the product part first. Otherwise
                        ' they come ordered by supplier part, with the product part as a
                        ' tie-breaker.
                        If AltPartCount > 1 Then
                            If SortAltByPrimary Then
                                baseSearchString = baseSearchString & " Order By Part, SuppPart "
                            Else
                                baseSearchString = baseSearchString & " Order By SuppPart, Part "
                            End If
                        End If

                        ' The row query uses the same WHERE choice as the count. Changing one
                        ' without the other puts the header count out of step with the rows.
                        myData = db1.OpenRecordset(baseSearchString)
                        prodAltStopper.Stop()
                        LogArray.Add("Alt-5=" & prodAltStopper.ElapsedMilliseconds)
                        prodAltStopper.Reset()
                        prodAltStopper.Start()
                        ' MoveLast and MoveFirst again make RecordCount the full row count before
                        ' the array is sized.
                        If myData.RecordCount > 0 Then
                            myData.MoveLast()
                            myData.MoveFirst()
                            BrnchCount = myData.RecordCount
                            ' As in the product section, the array holds two header rows plus one
                            ' row per alternate returned.
                            ReDim dataRows(BrnchCount + 1)
                            'Add Product count and column header row
                            'AltPartCount = number of ProdAlt that MATCH not necessarily those that are processed 
                            Columns = columnHeaders.Replace("~_", coldelimit).Split(coldelimit)
                            ' The alternate header reports all matching alternates, even when TOP
                            ' limits the rows.
                            Columns(0) = AltPartCount
                            dataRows(0) = String.Join("~_", Columns)
                            dataRows(1) = columnDataTypes
                            BrnchNo = 0
                            ' All 32 slots are assigned on each pass, so no clearing step is
                            ' needed before this loop.
                            Do While Not myData.EOF
                                Columns(0) = BrnchNo
                                Columns(1) = fnPad(myData.Fields("Part").Value & "")
                                Columns(2) = fnPad(myData.Fields("RefPart").Value & "")

                                ' When the scanned barcode is the supplier's barcode for this
                                ' alternate, refpart shows that barcode.
                                If Trim(myData.Fields("SuppBCode").Value & "") = Trim(Srch) And isBarcode(Srch) Then
                                    Columns(2) = fnPad(myData.Fields("SuppBCode").Value & "")
                                End If
                                Columns(3) = fnPad(myData.Fields("Descr").Value & "")
                                Columns(4) = fnPad(myData.Fields("GrpCode").Value & "")
                                Columns(5) = fnPad(myData.Fields("SuppCode").Value & "")
                                Columns(6) = fnPad(myData.Fields("Location").Value & "")
                                Columns(7) = Format(Val(myData.Fields("InStkQty").Value & ""), "#####0")
                                Columns(8) = Format(Val(myData.Fields("InStkQty").Value & "") - Val(myData.Fields("CustOrdQty").Value & "") - Val(myData.Fields("JCOrdQty").Value & ""), "#####0")

                                ' Alternates look up local stock in the consignment warehouse from
                                ' Info, not in the WHArea argument.
                                If rebatestatus And CsgnWHArea > "" Then

                                    PricingRS.Seek("=", myData.Fields("Part").Value & "", CsgnWHArea)
                                    If Not PricingRS.NoMatch Then
                                        Columns(9) = Format(Val(PricingRS.Fields("Instkqty").Value & ""), "#####0")
                                        Columns(10) = Format(Val(PricingRS.Fields("Instkqty").Value & "") - Val(PricingRS.Fields("CustOrdQty").Value & "") - Val(PricingRS.Fields("JCOrdQty").Value & ""), "#####0")
                                    Else
                                        Columns(9) = 0
                                        Columns(10) = 0
                                    End If
                                Else
                                    Columns(9) = Format(Val(myData.Fields("InStkQty").Value & ""), "#####0")
                                    Columns(10) = Format(Val(myData.Fields("InStkQty").Value & "") - Val(myData.Fields("CustOrdQty").Value & "") - Val(myData.Fields("JCOrdQty").Value & ""), "#####0")
                                End If

                                Columns(11) = myData.Fields("PackSize").Value & ""
                                If System.IO.File.Exists(picsfolder & Trim(myData.Fields("Part").Value & "") & ".jpg") Then
                                    Columns(12) = Trim(myData.Fields("Part").Value & "") & ".jpg"
                                Else
                                    Columns(12) = ""
                                End If

                                Columns(13) = Format(Val(myData.Fields("Price1").Value & ""), "#####.#0")
                                Columns(14) = Format(Val(myData.Fields("AveCost").Value & ""), "#####.#0")
                                ' Column 15 (lastcost) carries the supplier cost from ProdAlt for
                                ' alternate rows.
                                Columns(15) = Format(Val(myData.Fields("SuppCost").Value & ""), "#####.#0")
                                ' Column 16 (currcost) carries the supplier FOB value from
                                ' ProdAlt.
                                Columns(16) = Format(Val(myData.Fields("SuppFOB").Value & ""), "#####.#0")
                                Columns(17) = "" 'Not Applicable to Products
                                Columns(18) = Val(myData.Fields("UID").Value & "")
                                Columns(19) = createAreaQty(WHArea, myData, PricingRS)
                                ' Area details are left blank for alternates.
                                Columns(20) = ""
                                Columns(21) = myData.Fields("BarCode").Value & ""
                                Columns(22) = myData.Fields("Brand").Value & ""
                                Columns(23) = ""
                                Columns(24) = Format(Val(myData.Fields("Price2").Value & ""), "#####.#0")
                                Columns(25) = Format(Val(myData.Fields("Price3").Value & ""), "#####.#0")
                                Columns(26) = Format(Val(myData.Fields("Price4").Value & ""), "#####.#0")
                                Columns(27) = Format(Val(myData.Fields("Price5").Value & ""), "#####.#0")
                                Columns(28) = Format(Val(myData.Fields("Price6").Value & ""), "#####.#0")
                                Columns(29) = myData.Fields("Active").Value
                                Columns(30) = myData.Fields("Hidden").Value
                                Columns(31) = myData.Fields("Category").Value & ""

                                ' Slot n + 2 again matches recordset row n.
                                dataRows(BrnchNo + 2) = String.Join("~_", Columns)

                                myData.MoveNext()
                                BrnchNo = BrnchNo + 1
                            Loop
                            ' The "~|"-joined rows become the second "~~" field of the reply.
                            altresult = String.Join("~|", dataRows)

                        End If
                        myData.Close()

                    End If 'AltPartCount

                    ' The final sub-timing covers the alternate section from its last checkpoint
                    ' to the end.
                    prodAltStopper.Stop()
                    LogArray.Add("Alt-End=" & prodAltStopper.ElapsedMilliseconds)

                End If 'alternatesYN
                PeachSW.Stop()
                LogArray.Add("Alternates=" & PeachSW.ElapsedMilliseconds)
                PeachSW.Reset()
                PeachSW.Start()


                ' The pack barcode fallback runs only when the search looks like a barcode and
                ' neither the product nor the alternate section counted a match. Both counts stay
                ' 0 if their section was switched off.
                If isBarcode(Srch) And prodcount = 0 And AltPartCount = 0 Then

                    'Look at the prodpack for a barcode to supply the part.

                    partcodefound = ""
                    ' partcodefound stays blank unless a ProdPack row carries the scanned code at
                    ' some pack level.
                    baseSearchString = ""

                    baseSearchString = baseSearchString & " Select prodpack.part from ProdPack where "
                    ' The scanned code may be the unit, inner, outer, layer or pallet barcode of a
                    ' pack.
                    baseSearchString = baseSearchString & "(unitBarcode= '" & srchSql & "' or innerBarcode ='" & srchSql & "' or outerBarcode= '" & srchSql & "' or layerBarcode='" & srchSql & "' or palletBarcode ='" & srchSql & "')"

                    myData = db1.OpenRecordset(baseSearchString)
                    If myData.RecordCount > 0 Then
                        ' Only the first matching ProdPack row is used. Its part is the one whose
                        ' product details are fetched next.
                        myData.MoveFirst()
                        partcodefound = Trim(myData.Fields("part").Value & "")
                    End If
                    myData.Close()

                    ' Nothing is added to the reply when no pack barcode matched.
                    If partcodefound > "" Then

                        BaseFieldsWOBarcode = ""
                        BaseFieldsWOBarcode = BaseFieldsWOBarcode & " product.uid,product.part, oem as refpart, descr, grpcode, subgroup, prefsupp as suppcode, location, barcode, "
                        BaseFieldsWOBarcode = BaseFieldsWOBarcode & " instkqty, custordqty,bkordqty,jcordqty,suppordqty, notes,packsize, picturefile, price1, avecost, lastcost, currcost,brand,"
                        BaseFieldsWOBarcode = BaseFieldsWOBarcode & " price2,price3,price4,price5,price6,product.active,product.hidden,product.category"

                        ' No TOP is used here, because the query is fixed to the one part found
                        ' through ProdPack.
                        baseSearchString = "Select  " & BaseFieldsWOBarcode

                        baseSearchString = baseSearchString & " from ProdPack inner Join Product on Product.Part = ProdPack.Part where "
                        ' The found part is quote-doubled before being placed in the literal, just
                        ' like the search text.
                        baseSearchString = baseSearchString & "Product.Part = '" & partcodefound.Replace("'", "''") & "'"

                        ' sqlWhere still applies, so a product outside the caller's condition is
                        ' not returned through the pack barcode either.
                        If Trim(sqlWhere) > "" Then baseSearchString = baseSearchString & " and " & sqlWhere
                        ' This hidden count uses MoveLast plus RecordCount, because the query
                        ' returns detail rows rather than a count(*).
                        If SuppressHidden Then
                            HiddenPartSQLstring = baseSearchString & " and product.hidden=true"  'In case dataset has to be checked for hidden items
                            myData = db1.OpenRecordset(HiddenPartSQLstring)
                            If myData.RecordCount > 0 Then
                                myData.MoveLast()
                                HiddenPartCount = HiddenPartCount + myData.RecordCount
                            Else
                                HiddenPartCount = HiddenPartCount + 0
                            End If
                            myData.Close()
                            'Now modify the sqlstring to exclude the hidden items
                            baseSearchString = baseSearchString & " and product.hidden=false"
                        End If
                        ' The recordset is read straight away, with no separate count query first.
                        myData = db1.OpenRecordset(baseSearchString)
                        If myData.RecordCount > 0 Then


                            myData.MoveLast()
                            myData.MoveFirst()

                            ' The row total, read after MoveLast, sizes the array.
                            BrnchCount = myData.RecordCount
                            ReDim dataRows(BrnchCount + 1)
                            'Add Product count and column header row
                            Columns = columnHeaders.Replace("~_", coldelimit).Split(coldelimit)
                            ' The header here reports the number of rows actually fetched, because
                            ' no separate match count exists.
                            Columns(0) = BrnchCount
                            dataRows(0) = String.Join("~_", Columns)
                            dataRows(1) = columnDataTypes
                            BrnchNo = 0
                            Do While Not myData.EOF

                                Columns(0) = BrnchNo
                                If BrnchNo = 0 Then Firstbrandname = fnPad(myData.Fields("Part").Value & "")
                                Columns(1) = fnPad(myData.Fields("Part").Value & "")
                                Columns(2) = fnPad(myData.Fields("RefPart").Value & "")
                                ' The product's own barcode replaces refpart when it equals the
                                ' scanned code. A pack-level hit leaves refpart as the OEM number.
                                If Trim(myData.Fields("Barcode").Value & "") = Trim(Srch) And isBarcode(Srch) Then
                                    Columns(2) = fnPad(myData.Fields("Barcode").Value & "")
                                End If
                                Columns(3) = fnPad(myData.Fields("Descr").Value & "")
                                Columns(4) = fnPad(myData.Fields("GrpCode").Value & "")
                                Columns(5) = fnPad(myData.Fields("SuppCode").Value & "")
                                Columns(6) = fnPad(myData.Fields("Location").Value & "")
                                Columns(7) = Format(Val(myData.Fields("InStkQty").Value & ""), "#####0")
                                Columns(8) = Format(Val(myData.Fields("InStkQty").Value & "") - Val(myData.Fields("CustOrdQty").Value & "") - Val(myData.Fields("JCOrdQty").Value & ""), "#####0")

                                ' Local stock uses WHArea, the same as the product section.
                                If rebatestatus And WHArea > "" Then

                                    PricingRS.Seek("=", myData.Fields("Part").Value & "", WHArea)
                                    If Not PricingRS.NoMatch Then
                                        Columns(9) = Format(Val(PricingRS.Fields("Instkqty").Value & ""), "#####0")
                                        Columns(10) = Format(Val(PricingRS.Fields("Instkqty").Value & "") - Val(PricingRS.Fields("CustOrdQty").Value & "") - Val(PricingRS.Fields("JCOrdQty").Value & ""), "#####0")
                                    Else
                                        Columns(9) = 0
                                        Columns(10) = 0
                                    End If
                                Else
                                    Columns(9) = Format(Val(myData.Fields("InStkQty").Value & ""), "#####0")
                                    Columns(10) = Format(Val(myData.Fields("InStkQty").Value & "") - Val(myData.Fields("CustOrdQty").Value & "") - Val(myData.Fields("JCOrdQty").Value & ""), "#####0")
                                End If

                                Columns(11) = myData.Fields("PackSize").Value & ""
                                If System.IO.File.Exists(picsfolder & Trim(myData.Fields("Part").Value & "") & ".jpg") Then
                                    Columns(12) = Trim(myData.Fields("Part").Value & "") & ".jpg"
                                Else
                                    Columns(12) = ""
                                End If

                                Columns(13) = Format(Val(myData.Fields("Price1").Value & ""), "#####.#0")
                                Columns(14) = Format(Val(myData.Fields("AveCost").Value & ""), "#####.#0")
                                Columns(15) = Format(Val(myData.Fields("LastCost").Value & ""), "#####.#0")
                                Columns(16) = Format(Val(myData.Fields("CurrCost").Value & ""), "#####.#0")
                                Columns(17) = "" 'Not Applicable to Products
                                Columns(18) = Val(myData.Fields("UID").Value & "")
                                Columns(19) = createAreaQty(WHArea, myData, PricingRS)
                                Columns(20) = ""
                                Columns(21) = myData.Fields("BarCode").Value & ""
                                Columns(22) = myData.Fields("Brand").Value & ""
                                ' Column 23 (barcodepack) echoes the scanned code, so the client
                                ' can tell that the product was found through a pack barcode.
                                Columns(23) = Srch
                                Columns(24) = Format(Val(myData.Fields("Price2").Value & ""), "#####.#0")
                                Columns(25) = Format(Val(myData.Fields("Price3").Value & ""), "#####.#0")
                                Columns(26) = Format(Val(myData.Fields("Price4").Value & ""), "#####.#0")
                                Columns(27) = Format(Val(myData.Fields("Price5").Value & ""), "#####.#0")
                                Columns(28) = Format(Val(myData.Fields("Price6").Value & ""), "#####.#0")
                                Columns(29) = myData.Fields("active").Value
                                Columns(30) = myData.Fields("Hidden").Value
                                Columns(31) = myData.Fields("Category").Value & ""

                                dataRows(BrnchNo + 2) = String.Join("~_", Columns)

                                myData.MoveNext()
                                BrnchNo = BrnchNo + 1
                            Loop
                            ' The rows are written into Result, the products field, which is empty
                            ' at this point because the product section found nothing.
                            Result = String.Join("~|", dataRows)

                        End If

                        myData.Close()

                    End If

                End If

                ' The pack fallback is timed under its own label whether or not it ran.
                PeachSW.Stop()
                LogArray.Add("ProdPack=" & PeachSW.ElapsedMilliseconds)
                PeachSW.Reset()
                PeachSW.Start()

                ' The reference section runs only when a PBSRef.Mdb sits in the same folder as
                ' PBS.Mdb. It takes no sqlWhere and no hidden filter.
                If referenceYN And File.Exists(DBLocation & "\PBSRef.Mdb") Then

                    'refpartcount = number of Products that MATCH not necessarily those that are processed 

                    baseSearchString = "Select count(*)"
                    ' The refpart table is addressed as pbsref.refpart, and the statement is
                    ' passed through PBS.setDBOpenString with DBLocation before it is opened on
                    ' db1.
                    baseSearchString &= " from pbsref.refpart  "

                    If isBarcode(Srch) Then
                        baseSearchString = baseSearchString & " Where (Part Like '" & srchSql & "*' or Barcode='" & srchSql & "')"
                    Else
                        baseSearchString = baseSearchString & " Where Part Like '" & srchSql & "*'"
                    End If

                    ' The whole statement, search text included, is lowercased. The replace
                    ' matters only if a "descr like" condition appears, because the reference
                    ' table's column is named "desc".
                    baseSearchString = LCase(baseSearchString).Replace("descr like", "desc like")
                    baseSearchString = PBS.setDBOpenString(baseSearchString, DBLocation)

                    myData = db1.OpenRecordset(baseSearchString)
                    If myData.RecordCount > 0 Then
                        refpartcount = myData.Fields(0).Value
                    Else
                        refpartcount = 0
                    End If
                    myData.Close()

                    ' The row query is skipped when the reference count is zero, which leaves the
                    ' reference field blank.
                    If refpartcount > 0 Then

                        baseSearchString = "Select  top " & Str(PrimeCount)
                        BaseFieldsWOBarcode = ""
                        ' The reference columns are aliased to the names the row builder reads.
                        ' [desc] and [group] are bracketed because both are SQL keywords. The
                        ' superseded and subgroup fields are read but not output.
                        BaseFieldsWOBarcode = BaseFieldsWOBarcode & " part, [desc] as descr, mfgcode as suppcode, oem as refpart, [group] as grpcode, barcode, pricea as price1, cost as currcost, uid, superseded, packsize, subgroup,brand,"
                        BaseFieldsWOBarcode = BaseFieldsWOBarcode & " priceb as price2,pricec as price3,priced as price4,pricee as price5,pricef as price6"

                        baseSearchString = baseSearchString & BaseFieldsWOBarcode & " from pbsref.refpart  "

                        If isBarcode(Srch) Then
                            baseSearchString = baseSearchString & " Where (Part Like '" & srchSql & "*' or Barcode='" & srchSql & "')"
                        Else
                            baseSearchString = baseSearchString & " Where Part Like '" & srchSql & "*'"
                        End If

                        baseSearchString = LCase(baseSearchString).Replace("descr like", "desc like")
                        ' Order By is appended after lowercasing and before setDBOpenString, the
                        ' same point in the sequence as the count query.
                        If refpartcount > 1 Then baseSearchString = baseSearchString & " Order By Part "
                        baseSearchString = PBS.setDBOpenString(baseSearchString, DBLocation)

                        ' The reference rows are opened through db1, the same connection used by
                        ' the sections above.
                        myData = db1.OpenRecordset(baseSearchString)
                        If myData.RecordCount > 0 Then
                            myData.MoveLast()
                            myData.MoveFirst()
                            BrnchCount = myData.RecordCount
                            ReDim dataRows(BrnchCount + 1)
                            'Add Product count and column header row
                            'refpartcount = number of Products that MATCH not necessarily those that are processed 
                            Columns = columnHeaders.Replace("~_", coldelimit).Split(coldelimit)
                            ' The header reports all matching reference parts, even when TOP
                            ' limits the rows.
                            Columns(0) = refpartcount
                            dataRows(0) = String.Join("~_", Columns)
                            dataRows(1) = columnDataTypes
                            BrnchNo = 0
                            Do While Not myData.EOF

                                Columns(0) = BrnchNo
                                Columns(1) = fnPad(myData.Fields("Part").Value & "")
                                Columns(2) = fnPad(myData.Fields("RefPart").Value & "")
                                If Trim(myData.Fields("Barcode").Value & "") = Trim(Srch) And isBarcode(Srch) Then
                                    Columns(2) = fnPad(myData.Fields("Barcode").Value & "")
                                End If
                                Columns(3) = fnPad(myData.Fields("Descr").Value & "")
                                Columns(4) = fnPad(myData.Fields("GrpCode").Value & "")
                                Columns(5) = fnPad(myData.Fields("suppcode").Value & "")
                                ' Reference parts have no location, stock, picture or area data,
                                ' so those columns are blank.
                                Columns(6) = ""
                                ' "REF" in the stock column marks the row as coming from the
                                ' reference catalogue rather than carrying a stock figure.
                                Columns(7) = "REF"
                                Columns(8) = ""
                                Columns(9) = ""
                                Columns(10) = ""
                                Columns(11) = myData.Fields("PackSize").Value & ""
                                ' No picture lookup is made for reference parts.
                                Columns(12) = ""

                                Columns(13) = Format(Val(myData.Fields("Price1").Value & ""), "#####.#0")
                                Columns(14) = ""
                                Columns(15) = ""
                                Columns(16) = Format(Val(myData.Fields("CurrCost").Value & ""), "#####.#0")
                                Columns(17) = ""
                                Columns(18) = Val(myData.Fields("UID").Value & "")
                                Columns(19) = ""
                                Columns(20) = ""
                                Columns(21) = myData.Fields("BarCode").Value & ""
                                Columns(22) = myData.Fields("Brand").Value & ""
                                Columns(23) = ""
                                Columns(24) = Format(Val(myData.Fields("Price2").Value & ""), "#####.#0")
                                Columns(25) = Format(Val(myData.Fields("Price3").Value & ""), "#####.#0")
                                Columns(26) = Format(Val(myData.Fields("Price4").Value & ""), "#####.#0")
                                Columns(27) = Format(Val(myData.Fields("Price5").Value & ""), "#####.#0")
                                Columns(28) = Format(Val(myData.Fields("Price6").Value & ""), "#####.#0")
                                ' The active, hidden and category columns are blank for reference
                                ' parts.
                                Columns(29) = ""
                                Columns(30) = ""
                                Columns(31) = ""
                                dataRows(BrnchNo + 2) = String.Join("~_", Columns)

                                myData.MoveNext()
                                BrnchNo = BrnchNo + 1
                            Loop

                            ' The reference rows become the third "~~" field of the reply.
                            refresult = String.Join("~|", dataRows)
                        End If 'Recordcount
                        myData.Close()
                    End If

                End If

                PeachSW.Stop()
                LogArray.Add("Reference=" & PeachSW.ElapsedMilliseconds)
                PeachSW.Reset()
                PeachSW.Start()

                ' The customer part section runs only when the CustomerPart switch in PbsInfo is
                ' on. It matches this customer's own codes for the stocked parts.
                If PbsInfoRs.Fields("CustomerPart").Value = True Then

                    ' The match is on the customer's code prefix for the given CustCode only. For
                    ' example, a customer code "X1" matches CustPart values starting with "X1".
                    baseSearchString = "Select count(*) from CustPrce inner Join Product on Product.Part = CustPrce.Part where CustCode ='" & custCodeSql & "' and CustPrce.CustPart Like '" & srchSql & "*'"
                    ' Entries whose customer code equals the stocked part code are excluded, so
                    ' they are not repeated here as customer parts.
                    baseSearchString = baseSearchString & " and CustPrce.Part <> CustPrce.CustPart "

                    If Trim(sqlWhere) > "" Then
                        baseSearchString = baseSearchString & " and " & sqlWhere
                    End If

                    ' Hidden customer-part matches are added to the running hidden total.
                    If SuppressHidden Then
                        HiddenPartSQLstring = baseSearchString & " and product.hidden=true"  'In case dataset has to be checked for hidden items
                        myData = db1.OpenRecordset(HiddenPartSQLstring)
                        If myData.RecordCount > 0 Then
                            HiddenPartCount = HiddenPartCount + myData.Fields(0).Value
                        Else
                            HiddenPartCount = HiddenPartCount + 0
                        End If
                        myData.Close()
                        'Now modify the sqlstring to exclude the hidden items
                        baseSearchString = baseSearchString & " and product.hidden=false"
                    End If

                    ' custCodeCount holds the full match count for this customer, which is later
                    ' put in the section header.
                    PP_rs = db1.OpenRecordset(baseSearchString)
                    If PP_rs.RecordCount > 0 Then
                        custCodeCount = PP_rs.Fields(0).Value
                    Else
                        custCodeCount = 0
                    End If

                    PP_rs.Close()

                    ' The row query runs only when at least one customer part matched.
                    If custCodeCount > 0 Then

                        baseSearchString = "Select  top " & Str(PrimeCount)

                        BaseFieldsWOBarcode = ""
                        ' Ambiguous fields are qualified with product. because CustPrce also has a
                        ' part, and the customer code is aliased to custpart for column 17.
                        BaseFieldsWOBarcode = BaseFieldsWOBarcode & " product.uid,product.part, custprce.custpart as custpart, oem as refpart, descr, product.grpcode, product.subgroup, prefsupp as suppcode, product.location, product.barcode, product.brand, "
                        BaseFieldsWOBarcode = BaseFieldsWOBarcode & " instkqty, custordqty,bkordqty,jcordqty,suppordqty, notes,packsize, picturefile, price1, avecost, lastcost, currcost,"
                        BaseFieldsWOBarcode = BaseFieldsWOBarcode & " price2,price3,price4,price5,price6,product.active,product.hidden,product.category"

                        ' The row query repeats the count's join and conditions exactly.
                        baseSearchString = baseSearchString & BaseFieldsWOBarcode & " from CustPrce inner Join Product on Product.Part = CustPrce.Part where CustCode ='" & custCodeSql & "' and CustPrce.CustPart Like '" & srchSql & "*'"
                        baseSearchString = baseSearchString & " and CustPrce.Part <> CustPrce.CustPart "

                        If Trim(sqlWhere) > "" Then
                            baseSearchString = baseSearchString & " and " & sqlWhere
                        End If

                        If SuppressHidden Then baseSearchString = baseSearchString & " and product.hidden=false"
                        ' With more than one match, the rows are ordered by the customer's code,
                        ' so TOP keeps the lowest customer codes.
                        If custCodeCount > 1 Then baseSearchString = baseSearchString & " Order By CustPart "

                        myData = db1.OpenRecordset(baseSearchString)
                        If myData.RecordCount > 0 Then
                            myData.MoveLast()
                            myData.MoveFirst()
                            BrnchCount = myData.RecordCount
                            ReDim dataRows(BrnchCount + 1)
                            'Add Product count and column header row
                            'custCodeCount = number of customer parts that MATCH not necessarily those that are processed 
                            Columns = columnHeaders.Replace("~_", coldelimit).Split(coldelimit)
                            ' The header shows all matching customer parts, even when TOP limits
                            ' the rows.
                            Columns(0) = custCodeCount
                            dataRows(0) = String.Join("~_", Columns)
                            dataRows(1) = columnDataTypes
                            BrnchNo = 0
                            Do While Not myData.EOF

                                Columns(0) = BrnchNo
                                Columns(1) = fnPad(myData.Fields("Part").Value & "")
                                Columns(2) = fnPad(myData.Fields("RefPart").Value & "")

                                ' The product's own barcode replaces refpart when it equals the
                                ' scanned code.
                                If Trim(myData.Fields("Barcode").Value & "") = Trim(Srch) And isBarcode(Srch) Then
                                    Columns(2) = fnPad(myData.Fields("Barcode").Value & "")
                                End If
                                Columns(3) = fnPad(myData.Fields("Descr").Value & "")
                                Columns(4) = fnPad(myData.Fields("GrpCode").Value & "")
                                Columns(5) = fnPad(myData.Fields("SuppCode").Value & "")
                                Columns(6) = fnPad(myData.Fields("Location").Value & "")
                                Columns(7) = Format(Val(myData.Fields("InStkQty").Value & ""), "#####0")
                                Columns(8) = Format(Val(myData.Fields("InStkQty").Value & "") - Val(myData.Fields("CustOrdQty").Value & "") - Val(myData.Fields("JCOrdQty").Value & ""), "#####0")

                                ' Customer part rows use the consignment warehouse from Info for
                                ' local stock, the same as alternates.
                                If rebatestatus And CsgnWHArea > "" Then

                                    PricingRS.Seek("=", myData.Fields("Part").Value & "", CsgnWHArea)
                                    If Not PricingRS.NoMatch Then
                                        Columns(9) = Format(Val(PricingRS.Fields("Instkqty").Value & ""), "#####0")
                                        Columns(10) = Format(Val(PricingRS.Fields("Instkqty").Value & "") - Val(PricingRS.Fields("CustOrdQty").Value & "") - Val(PricingRS.Fields("JCOrdQty").Value & ""), "#####0")
                                    Else
                                        Columns(9) = 0
                                        Columns(10) = 0
                                    End If
                                Else
                                    Columns(9) = Format(Val(myData.Fields("InStkQty").Value & ""), "#####0")
                                    Columns(10) = Format(Val(myData.Fields("InStkQty").Value & "") - Val(myData.Fields("CustOrdQty").Value & "") - Val(myData.Fields("JCOrdQty").Value & ""), "#####0")
                                End If

                                Columns(11) = myData.Fields("PackSize").Value & ""
                                If System.IO.File.Exists(picsfolder & Trim(myData.Fields("Part").Value & "") & ".jpg") Then
                                    Columns(12) = Trim(myData.Fields("Part").Value & "") & ".jpg"
                                Else
                                    Columns(12) = ""
                                End If
                                Columns(13) = Format(Val(myData.Fields("Price1").Value & ""), "#####.#0")
                                Columns(14) = Format(Val(myData.Fields("AveCost").Value & ""), "#####.#0")
                                Columns(15) = Format(Val(myData.Fields("LastCost").Value & ""), "#####.#0")
                                Columns(16) = Format(Val(myData.Fields("CurrCost").Value & ""), "#####.#0")
                                ' This is the only section that fills column 17 (customerpart),
                                ' using the trimmed customer code.
                                Columns(17) = Trim(myData.Fields("CustPart").Value & "")
                                Columns(18) = Val(myData.Fields("UID").Value & "")
                                Columns(19) = createAreaQty(WHArea, myData, PricingRS)
                                Columns(20) = ""
                                Columns(21) = myData.Fields("Barcode").Value & ""
                                Columns(22) = myData.Fields("Brand").Value & ""
                                Columns(23) = ""
                                Columns(24) = Format(Val(myData.Fields("Price2").Value & ""), "#####.#0")
                                Columns(25) = Format(Val(myData.Fields("Price3").Value & ""), "#####.#0")
                                Columns(26) = Format(Val(myData.Fields("Price4").Value & ""), "#####.#0")
                                Columns(27) = Format(Val(myData.Fields("Price5").Value & ""), "#####.#0")
                                Columns(28) = Format(Val(myData.Fields("Price6").Value & ""), "#####.#0")
                                Columns(29) = myData.Fields("Active").Value
                                Columns(30) = myData.Fields("Hidden").Value
                                Columns(31) = myData.Fields("Category").Value & ""
                                ' Each row lands in slot n + 2, after the two header rows.
                                dataRows(BrnchNo + 2) = String.Join("~_", Columns)

                                myData.MoveNext()
                                BrnchNo = BrnchNo + 1
                            Loop

                            ' The customer part rows become the fourth "~~" field of the reply.
                            custpartresult = String.Join("~|", dataRows)

                        End If

                        myData.Close()

                    End If

                End If

                ' All recordsets are closed before the database is closed. This happens only on
                ' the success path, while the Catch relies on closeDB.
                ProdRS.Close()
                PricingRS.Close()
                InfoRs.Close()
                PbsInfoRs.Close()
                PrimeRS.Close()
                db1.Close()

                ' The last section's time is logged as CustPart, followed by the total time since
                ' the search began.
                PeachSW.Stop()
                PeachSWTotal.Stop()
                LogArray.Add("CustPart=" & PeachSW.ElapsedMilliseconds)
                LogArray.Add("Total=" & PeachSWTotal.ElapsedMilliseconds)
                ' The collected timings are handed to LogTimeStamps in one call.
                LogTimeStamps(LogArray)

                ' The same reply string is also stored in threadResult, outside this method's
                ' locals.
                threadResult = Result & "~~" & altresult & "~~" & refresult & "~~" & custpartresult & "~~" & Trim(Str(HiddenPartCount))
                ' Reply layout: products, alternates, reference, customer parts and hidden count,
                ' separated by "~~". For example, "<prod>~~~~~~~~0" means only products matched
                ' and nothing was hidden.
                retStr = Result & "~~" & altresult & "~~" & refresult & "~~" & custpartresult & "~~" & Trim(Str(HiddenPartCount))

            Catch ex As Exception
                ' The error log names the class and method and appends the search text, so a
                ' failure can be traced to the query that caused it.
                PBS.LogError(Me.GetType().Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message & " " & Srch)
                ' closeDB is called with db1 even if the failure came before the database was
                ' opened.
                closeDB(db1)

                ' The "!" prefix lets callers tell an error reply from a result string, just as
                ' with the lock check.
                retStr = "!" & ex.Message
            End Try
        End If

        ' retStr holds either the lock status, the assembled reply or the "!" error text.
        Return retStr

    End Function

End Class
