' Builds a delimited text snapshot of the lines of one stock transaction for a web service caller,
' with each line enriched with product, warehouse, supplier, kit and location details.
' GetStktransProductDX first checks a read lock and works out the folder that holds the PBS and
' PBO Access databases. It then chooses which database's stktrans table to read from the
' transaction id prefix and a business setting. Each transaction line is looked up in the Product
' table and, when a warehouse area is given, in ProdCsgn, and the values are placed at fixed
' positions in a 101-slot array. Slots are joined with "~_" and rows with "~|", and row 0 carries
' the slot names so callers can map positions; failures come back as text starting with "!".
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Net.Mail
Imports System.IO
Imports System.Web
Imports Microsoft.ReportingServices
Imports Microsoft.Reporting.WebForms
Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports System.Math
Imports System.Xml.Serialization
Imports System.Security.Cryptography
Imports System.Security.Cryptography.X509Certificates
Imports System.Net.Security
Imports System.Net.Mime.MediaTypeNames
Imports System.Security.Permissions
Imports System.Xml.XPath
Imports GemBox.Spreadsheet
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports Microsoft.Office.Interop

Partial Public Class JalneRio
    Inherits System.Web.Services.WebService


    ''' <summary>
    ''' Returns "" when the id has no lines, a "~|"-joined list of "~_"-joined rows otherwise, or a
    ''' "!"-prefixed message when the lock check refuses or any exception occurs. AreaDetailsYN only
    ''' decides whether slots 64 and 65 are filled, while WHArea picks which ProdCsgn row feeds the
    ''' local quantity, sales and usage slots.
    ''' </summary>
    Friend Function GetStktransProductDX(ByVal srchID As String, ByVal WHArea As String, ByVal DBLocation As String, Optional ByVal AreaDetailsYN As Boolean = False) As String

        ' allow orders traders to retrieve ive stock items for current master items appearinf in stktrans
        Dim lockStatus As String = ""
        ' The lock check runs before any database is opened; a status whose first character is "!"
        ' is passed back unchanged, which matches the error marker the catch block uses.
        lockStatus = getLockStatus(DBLocation, "READ", "")
        If Mid(lockStatus, 1, 1) = "!" Then
            Return lockStatus
        End If
        Dim strSQL() As Object
        Dim strSqlx, strRet As String
        Dim resultFields() As Object
        Dim ctr As Integer
        Dim picLocn, part, fsoPart As String

        strSqlx = ""
        strRet = ""
        ctr = 0

        ' Picture files are looked for in a pics folder under the application base directory; only
        ' the existence of <part>.jpg there decides slot 14.
        picLocn = System.AppDomain.CurrentDomain.BaseDirectory + "pics\"
        part = ""
        fsoPart = ""

        ' Both handles start as Nothing so the catch block can pass them to closeDB even when
        ' opening fails part-way.
        Dim PBSdb As Microsoft.Office.Interop.Access.Dao.Database = Nothing
        Dim PBOdb As Microsoft.Office.Interop.Access.Dao.Database = Nothing

        Try

            ' A "./" prefix makes the location relative to the application base directory, and
            ' forward slashes become backslashes, so "./data/shop" becomes "<base>data\shop".
            If Left(DBLocation, 2) = "./" Then
                DBLocation = System.AppDomain.CurrentDomain.BaseDirectory + Mid(DBLocation, 3, Len(DBLocation) - 2)
                DBLocation = DBLocation.Replace("/", "\")
            End If
            ' A bare name with no backslash is read as a dotted path: "shop.east" becomes
            ' "shop\east", while "client1" with no dot becomes "\client1".
            If DBLocation > "" And InStr(DBLocation, "\") = 0 Then
                If InStr(DBLocation, ".") = 0 Then
                    DBLocation = "\" & DBLocation
                End If
                For i = 1 To Len(DBLocation)
                    If Mid(DBLocation, i, 1) = "." Then Mid(DBLocation, i, 1) = "\"
                Next

            End If
            ' An empty location, including one left empty by the steps above, falls back to this
            ' fixed folder.
            If DBLocation = "" Then
                DBLocation = "c:\pbsvb"
            End If


            ' Both databases are opened non-exclusive and read-only with the shared password; PBS
            ' supplies every product-side table below, while PBO is used only as an alternative
            ' source for stktrans.
            PBSdb = DBEngine.OpenDatabase(DBLocation + "\PBS.Mdb", False, True, ";pwd=" & dbPwd)
            PBOdb = DBEngine.OpenDatabase(DBLocation + "\PBO.Mdb", False, True, ";pwd=" & dbPwd)

            Dim stktransDb, infoDb, PBSInfoDb, BusInfoDb As Microsoft.Office.Interop.Access.Dao.Recordset
            infoDb = PBSdb.OpenRecordset("Select PbsDate, PriceLvl, PrntRetail, BaseCost, QtyPrice,PriceLvl2 from Info")
            ' Only the CustomerPart flag from PBSInfo is read below; it switches on the customer
            ' part number lookup for slot 66.
            PBSInfoDb = PBSdb.OpenRecordset("Select TaxRateG, Pos, RefPriceB, GSTIncPrice, CurrentCostAsBase, PriceBySupplier, PriceDecimal,CustomerPart from PBSInfo")
            BusInfoDb = PBSdb.OpenRecordset("Select UseLowestPriceAS,FixedPriceUsePriceLvl,Activated999 from BusInfo")
            Dim stockDb, stockDb1, altDb, ProdPackDB As Microsoft.Office.Interop.Access.Dao.Recordset
            ' Product, ProdCsgn, ProdAlt and ProdPack are opened by table name so that an Index
            ' can be set and Seek used; DAO Seek needs a table-type recordset with a current
            ' index.
            stockDb = PBSdb.OpenRecordset("Product")
            stockDb.Index = "Part"
            ' ProdCsgn is sought with a part and a warehouse area, so the index set here must
            ' accept both key values.
            stockDb1 = PBSdb.OpenRecordset("ProdCsgn")
            stockDb1.Index = "Part"
            altDb = PBSdb.OpenRecordset("ProdAlt")
            ' ProdAlt is sought with the product part and a supplier reference taken from SO and
            ' GI lines.
            altDb.Index = "ProdSupp"

            ' added 2 aug 2013 - use prodpack to show suppliers other unit sizes for an item
            ProdPackDB = PBSdb.OpenRecordset("ProdPack")
            ProdPackDB.Index = "Part"

            ' When Activated999 is set, every transaction is read from PBO whatever its id prefix.
            Dim activated999 As Boolean = BusInfoDb.Fields("Activated999").Value

            Dim fld As Integer

            ' resultFields starts with room for the header row and is grown once the line count is
            ' known; strSQL has 101 slots, 0 to 100, and the numbered assignments below fix each
            ' slot's meaning for the whole response.
            ReDim resultFields(1)
            ReDim strSQL(100)
            fld = 0
            ' The slot names also form the header row, so their order must match the indexes
            ' written for each line; inserting a name anywhere shifts every later position that
            ' callers rely on.
            strSQL(fld) = "recordcount" : fld = fld + 1      '0
            strSQL(fld) = "part" : fld = fld + 1            '1 Note remember to make the part field PartBC if Active999 is true
            strSQL(fld) = "refpart" : fld = fld + 1         '2
            strSQL(fld) = "descr" : fld = fld + 1           '3
            strSQL(fld) = "grpcode" : fld = fld + 1         '4
            strSQL(fld) = "prefsupp" : fld = fld + 1        '5
            strSQL(fld) = "location" : fld = fld + 1        '6
            strSQL(fld) = "instkqty" : fld = fld + 1        '7
            strSQL(fld) = "available" : fld = fld + 1       '8
            strSQL(fld) = "localinstkqty" : fld = fld + 1   '9
            strSQL(fld) = "localavailable" : fld = fld + 1  '10
            strSQL(fld) = "weight" : fld = fld + 1          '11   
            strSQL(fld) = "packsize" : fld = fld + 1        '12
            strSQL(fld) = "volume" : fld = fld + 1          '13
            strSQL(fld) = "picturefile" : fld = fld + 1     '14
            strSQL(fld) = "notes" : fld = fld + 1           '15
            strSQL(fld) = "markup" : fld = fld + 1          '16
            strSQL(fld) = "minlvlqty" : fld = fld + 1          '17
            strSQL(fld) = "maxlvlqty" : fld = fld + 1          '18
            strSQL(fld) = "suppordqty" : fld = fld + 1          '19
            strSQL(fld) = "custordqty" : fld = fld + 1          '20
            strSQL(fld) = "bkordqty" : fld = fld + 1          '21
            strSQL(fld) = "price1" : fld = fld + 1          '22
            strSQL(fld) = "price2" : fld = fld + 1          '23
            strSQL(fld) = "price3" : fld = fld + 1          '24
            strSQL(fld) = "price4" : fld = fld + 1          '25
            strSQL(fld) = "price5" : fld = fld + 1          '26
            strSQL(fld) = "price6" : fld = fld + 1          '27
            strSQL(fld) = "avecost" : fld = fld + 1         '28
            strSQL(fld) = "lastcost" : fld = fld + 1        '29
            strSQL(fld) = "currcost" : fld = fld + 1        '30
            strSQL(fld) = "taxcode" : fld = fld + 1         '31
            strSQL(fld) = "pricelvl" : fld = fld + 1        '32
            strSQL(fld) = "salqtymtd" : fld = fld + 1        '33
            strSQL(fld) = "salqtyytd" : fld = fld + 1        '34
            strSQL(fld) = "salqtyly" : fld = fld + 1        '35
            strSQL(fld) = "avesale" : fld = fld + 1         '36
            strSQL(fld) = "lpurdate" : fld = fld + 1        '37
            strSQL(fld) = "supppart" : fld = fld + 1        '38
            strSQL(fld) = "suppfob" : fld = fld + 1         '39
            strSQL(fld) = "suppcost" : fld = fld + 1        '40
            strSQL(fld) = "unitqty" : fld = fld + 1         '41
            strSQL(fld) = "orderqty" : fld = fld + 1        '42
            strSQL(fld) = "refprice" : fld = fld + 1        '43
            strSQL(fld) = "price" : fld = fld + 1           '44
            strSQL(fld) = "disc" : fld = fld + 1            '45
            strSQL(fld) = "qtypricelevels" : fld = fld + 1  '46
            strSQL(fld) = "barcode" : fld = fld + 1         '47
            strSQL(fld) = "serialno" : fld = fld + 1        '48
            strSQL(fld) = "subgroup" : fld = fld + 1        '49
            strSQL(fld) = "fixprice" : fld = fld + 1        '50
            strSQL(fld) = "ord" : fld = fld + 1             '51
            strSQL(fld) = "supp" : fld = fld + 1            '52
            strSQL(fld) = "bkord" : fld = fld + 1           '53
            strSQL(fld) = "orderno" : fld = fld + 1         '54
            strSQL(fld) = "cost" : fld = fld + 1             '55
            strSQL(fld) = "nett" : fld = fld + 1             '56
            strSQL(fld) = "partslabour" : fld = fld + 1      '57
            strSQL(fld) = "status" : fld = fld + 1           '58
            strSQL(fld) = "id" : fld = fld + 1              '59
            strSQL(fld) = "profit" : fld = fld + 1          '60
            strSQL(fld) = "uid" : fld = fld + 1             '61
            strSQL(fld) = "serialnumbers" : fld = fld + 1   '62
            strSQL(fld) = "customerpricelevel" : fld = fld + 1    '63
            strSQL(fld) = "areaqtyavailable" : fld = fld + 1    '64
            strSQL(fld) = "areadetails" : fld = fld + 1    '65
            strSQL(fld) = "customerpart" : fld = fld + 1    '66
            strSQL(fld) = "tag" : fld = fld + 1    '67
            strSQL(fld) = "zerostock" : fld = fld + 1    '68
            strSQL(fld) = "deposit" : fld = fld + 1    '69  
            strSQL(fld) = "useqtymtd" : fld = fld + 1    ' 70 usage month to date
            strSQL(fld) = "useqtyytd" : fld = fld + 1    '71  'usage year to date
            strSQL(fld) = "useqtyly" : fld = fld + 1    '72  'usage last year
            strSQL(fld) = "duty" : fld = fld + 1    '73 duty field added 1 oct 2008
            strSQL(fld) = "suspended" : fld = fld + 1     ' 74 suspended items added 1 Nov 2008
            ' packslipy058RevA
            strSQL(fld) = "packslip" : fld = fld + 1     ' 75
            strSQL(fld) = "kitparts" : fld = fld + 1     ' 76
            strSQL(fld) = "kitmanual" : fld = fld + 1     ' 77
            strSQL(fld) = "lne" : fld = fld + 1     ' 78
            strSQL(fld) = "invno" : fld = fld + 1     ' 79
            strSQL(fld) = "seriallist" : fld = fld + 1     ' 80 ' set if tag field is true
            strSQL(fld) = "suppcsgnqty" : fld = fld + 1      '81 supp csgn qty 
            strSQL(fld) = "packingdetails" : fld = fld + 1      '82 packdetails as obtined form prodpack.all sizes
            strSQL(fld) = "altpartcount" : fld = fld + 1      '83
            strSQL(fld) = "codefield" : fld = fld + 1      '84
            strSQL(fld) = "unitsale" : fld = fld + 1      '85
            strSQL(fld) = "m2perbox" : fld = fld + 1      '86
            strSQL(fld) = "m2perpallet" : fld = fld + 1      '87
            strSQL(fld) = "pcsperbox" : fld = fld + 1      '88
            strSQL(fld) = "pcsperm2" : fld = fld + 1      '89
            strSQL(fld) = "boxqty" : fld = fld + 1      '90
            strSQL(fld) = "palletqty" : fld = fld + 1      '91
            strSQL(fld) = "pieceqty" : fld = fld + 1      '92
            strSQL(fld) = "locationlist" : fld = fld + 1      '93
            strSQL(fld) = "storeid" : fld = fld + 1      '94
            strSQL(fld) = "transitqty" : fld = fld + 1      '95
            strSQL(fld) = "suppbcode" : fld = fld + 1      '96
            strSQL(fld) = "locationtrn" : fld = fld + 1      '97
            strSQL(fld) = "picturefilelist" : fld = fld + 1      '98
            strSQL(fld) = "availabletrn" : fld = fld + 1      '99
            strSQL(fld) = "labline1" : fld = fld + 1      '100

            ' get trn details
            strSqlx = "Select uid, id, trntype, lne, reference, part, ord,supp ,bkord, supppart, [desc], taxcode, refprice, disc, price, cost, nett, profit,"
            strSqlx &= "partslabour, orderno, status, serialno,serialnumbers,suspended,packslip,invno,boxqty,palletqty,pieceqty,transitqty,storeid, "
            strSqlx &= "location,available "
            strSqlx &= " from stktrans"
            strSqlx = strSqlx & " where id = '" & Replace(srchID, "'", "''") & "' order by lne"

            ' use pbo db for orders if indications live999 is on, else use pbs (for invoices etc!)
            If activated999 Or UCase(Mid(srchID, 1, 2)) = "BO" _
                Or UCase(Mid(srchID, 1, 2)) = "CO" _
                Or UCase(Mid(srchID, 1, 2)) = "SO" Or UCase(Mid(srchID, 1, 2)) = "QT" Then
                ' this will get set to live_oe once that file is created , for the moment  assume live bo is all that is being checked
                stktransDb = PBOdb.OpenRecordset(strSqlx)
                ' look in pbs if quote is not in the live order db Ad* 1 Oct 2013
                If UCase(Mid(srchID, 1, 2)) = "QT" Then
                    ' Comparing RecordCount with zero works on a freshly opened DAO recordset even
                    ' before MoveLast, because it is non-zero whenever any row exists.
                    If stktransDb.RecordCount = 0 Then
                        stktransDb.Close()
                        stktransDb = PBSdb.OpenRecordset(strSqlx)
                    End If
                End If
            Else
                stktransDb = PBSdb.OpenRecordset(strSqlx)
            End If

            ' MoveLast then MoveFirst makes DAO visit the whole set, so RecordCount becomes the
            ' true line count; that count sizes resultFields and fills slot 0 of the header.
            If stktransDb.RecordCount > 0 Then
                stktransDb.MoveLast()
                stktransDb.MoveFirst()
                ' Str puts a leading space before a non-negative number, so Trim is needed: 3
                ' lines give "3", not " 3".
                strSQL(0) = Trim(Str(stktransDb.RecordCount)) 'dbRecCnt  p05Rev**
            Else
                strSQL(0) = Trim(Str(0))
            End If


            ' The header row is built here, while strSQL still holds the slot names with slot 0
            ' replaced by the count. With no lines, strRet stays "" and this header is not
            ' returned.
            resultFields(0) = String.Join("~_", strSQL)
            If stktransDb.RecordCount > 0 Then
                ' ReDim Preserve keeps the header and adds one slot per line: 3 lines give indexes
                ' 0 to 3.
                ReDim Preserve resultFields(stktransDb.RecordCount)


                Do While Not stktransDb.EOF

                    If 1 = 1 Then

                        ' Every slot is cleared first so that values from the previous line never
                        ' carry over; slots not filled below stay empty.
                        For i = 0 To strSQL.Length - 1
                            strSQL(i) = ""
                        Next
                        ' Each data row repeats the total line count in slot 0.
                        strSQL(0) = stktransDb.RecordCount ' db.rec


                        ' Line-level values come straight from stktrans; appending "" turns a Null
                        ' field into an empty string before Trim.
                        strSQL(1) = Trim(stktransDb.Fields("Part").Value & "")
                        strSQL(2) = Trim(stktransDb.Fields("SuppPart").Value & "")
                        strSQL(3) = Trim(stktransDb.Fields("Desc").Value & "")
                        strSQL(51) = Trim(stktransDb.Fields("Ord").Value & "")
                        strSQL(52) = Trim(stktransDb.Fields("Supp").Value & "")
                        strSQL(53) = Trim(stktransDb.Fields("BkOrd").Value & "")
                        strSQL(54) = Trim(stktransDb.Fields("OrderNo").Value & "")
                        strSQL(43) = Trim(stktransDb.Fields("RefPrice").Value & "")
                        strSQL(44) = Trim(stktransDb.Fields("Price").Value & "")
                        strSQL(45) = Trim(stktransDb.Fields("Disc").Value & "")
                        strSQL(48) = Trim(stktransDb.Fields("SerialNo").Value & "")

                        strSQL(62) = Trim(stktransDb.Fields("SerialNumbers").Value & "")
                        strSQL(55) = Trim(stktransDb.Fields("Cost").Value & "")
                        strSQL(56) = Trim(stktransDb.Fields("Nett").Value & "")
                        strSQL(57) = Trim(stktransDb.Fields("partslabour").Value & "")
                        strSQL(58) = Trim(stktransDb.Fields("Status").Value & "")


                        strSQL(59) = Trim(stktransDb.Fields("ID").Value & "")
                        strSQL(60) = Trim(stktransDb.Fields("Profit").Value & "")
                        ' UID goes through Val, so a Null or non-numeric UID becomes 0 rather than
                        ' an empty string.
                        strSQL(61) = Val(stktransDb.Fields("UID").Value & "")

                        strSQL(63) = Trim(stktransDb.Fields("Disc").Value & "")
                        strSQL(74) = Trim(stktransDb.Fields("Suspended").Value & "")
                        strSQL(75) = Trim(stktransDb.Fields("PackSlip").Value & "")
                        strSQL(78) = Trim(stktransDb.Fields("Lne").Value & "")
                        strSQL(79) = Trim(stktransDb.Fields("InvNo").Value & "")


                        strSQL(90) = Trim(stktransDb.Fields("boxqty").Value & "")
                        strSQL(91) = Trim(stktransDb.Fields("palletqty").Value & "")
                        strSQL(92) = Trim(stktransDb.Fields("pieceqty").Value & "")
                        strSQL(94) = Trim(stktransDb.Fields("storeid").Value & "")
                        strSQL(95) = Trim(stktransDb.Fields("transitqty").Value & "")
                        ' Slots 97 and 99 hold the transaction line's own location and available
                        ' values, separate from the product's location in slot 6 and its stock
                        ' available in slot 8.
                        strSQL(97) = Trim(stktransDb.Fields("Location").Value & "")
                        strSQL(99) = Trim(stktransDb.Fields("Available").Value & "")

                        part = Trim(stktransDb.Fields("Part").Value & "")
                        ' Product details are added only when the line has a part and that part is
                        ' found in Product; otherwise the row carries just the stktrans values.
                        If part > "" Then

                            stockDb.Seek("=", part)
                            If Not stockDb.NoMatch Then
                                strSQL(4) = fnPad(stockDb.Fields("GrpCode").Value & "")
                                strSQL(5) = fnPad(stockDb.Fields("PrefSupp").Value & "")
                                strSQL(6) = fnPad(stockDb.Fields("Location").Value & "")
                                'display view shows stock available at head office regardless
                                strSQL(7) = formatN1(Val(stockDb.Fields("InStkQty").Value & ""))
                                strSQL(8) = formatN1(Val(stockDb.Fields("InStkQty").Value & "") - _
                                    Val(stockDb.Fields("CustOrdQty").Value & "") - _
                                    Val(stockDb.Fields("JCOrdQty").Value & ""))

                                ' With an area, the local slots come from the ProdCsgn row for
                                ' that part and area; without one they copy the Product totals, so
                                ' slots 9 and 10 equal slots 7 and 8.
                                If WHArea > "" Then
                                    stockDb1.Seek("=", stockDb.Fields("Part").Value & "", WHArea) 'multi warehouse feature
                                    ' for multi warehouse set local avalable qtiies
                                    If Not stockDb1.NoMatch Then
                                        strSQL(9) = formatN1(Val(stockDb1.Fields("Instkqty").Value & ""))
                                        strSQL(10) = formatN1(Val(stockDb1.Fields("Instkqty").Value & "") - _
                                            Val(stockDb1.Fields("CustOrdQty").Value & "") - _
                                            Val(stockDb1.Fields("JCOrdQty").Value & ""))
                                        ' 1 feb 2013 added
                                        strSQL(17) = formatN1(Val(stockDb1.Fields("MinLvlQty").Value & ""))
                                        strSQL(18) = formatN1(Val(stockDb1.Fields("MaxLvlQty").Value & ""))
                                        strSQL(19) = formatN1(Val(stockDb1.Fields("SuppOrdQty").Value & ""))
                                        strSQL(20) = formatN1(Val(stockDb1.Fields("CustOrdQty").Value & ""))
                                        strSQL(21) = formatN1(Val(stockDb1.Fields("BkOrdQty").Value & ""))

                                        strSQL(33) = formatN1(Val(stockDb1.Fields("SalQtyMtd").Value & ""))
                                        strSQL(34) = formatN1(Val(stockDb1.Fields("SalQtyYtd").Value & ""))
                                        strSQL(35) = formatN1(Val(stockDb1.Fields("SalQtyLY").Value & ""))
                                        strSQL(36) = formatN1(Val(stockDb1.Fields("AveSale").Value & ""))
                                        strSQL(70) = formatN1(Val(stockDb1.Fields("UseQtyMtd").Value & ""))
                                        strSQL(71) = formatN1(Val(stockDb1.Fields("UseQtyYtd").Value & ""))
                                        strSQL(72) = formatN1(Val(stockDb1.Fields("UseQtyLY").Value & ""))
                                    Else
                                        ' When there is no ProdCsgn row for the area, the local
                                        ' quantity and order slots become 0, while the sales and
                                        ' usage slots 33-36 and 70-72 stay empty from the reset.
                                        strSQL(9) = 0
                                        strSQL(10) = 0
                                        strSQL(17) = 0
                                        strSQL(18) = 0
                                        strSQL(19) = 0
                                        strSQL(20) = 0
                                        strSQL(21) = 0
                                    End If

                                Else ' default to head office
                                    strSQL(9) = formatN1(Val(stockDb.Fields("InStkQty").Value & ""))
                                    strSQL(10) = formatN1(Val(stockDb.Fields("InStkQty").Value & "") - _
                                        Val(stockDb.Fields("CustOrdQty").Value & "") - _
                                        Val(stockDb.Fields("JCOrdQty").Value & ""))
                                    ' 1 feb 2013 added
                                    strSQL(17) = formatN1(Val(stockDb.Fields("MinLvlQty").Value & ""))
                                    strSQL(18) = formatN1(Val(stockDb.Fields("MaxLvlQty").Value & ""))
                                    strSQL(19) = formatN1(Val(stockDb.Fields("SuppOrdQty").Value & ""))
                                    strSQL(20) = formatN1(Val(stockDb.Fields("CustOrdQty").Value & ""))
                                    strSQL(21) = formatN1(Val(stockDb.Fields("BkOrdQty").Value & ""))

                                    strSQL(33) = formatN1(Val(stockDb.Fields("SalQtyMtd").Value & ""))
                                    strSQL(34) = formatN1(Val(stockDb.Fields("SalQtyYtd").Value & ""))
                                    strSQL(35) = formatN1(Val(stockDb.Fields("SalQtyLY").Value & ""))
                                    strSQL(36) = formatN1(Val(stockDb.Fields("AveSale").Value & ""))
                                    strSQL(70) = formatN1(Val(stockDb.Fields("UseQtyMtd").Value & ""))
                                    strSQL(71) = formatN1(Val(stockDb.Fields("UseQtyYtd").Value & ""))
                                    strSQL(72) = formatN1(Val(stockDb.Fields("UseQtyLY").Value & ""))

                                End If
                                strSQL(11) = stockDb.Fields("Weight").Value & ""
                                strSQL(12) = stockDb.Fields("PackSize").Value & ""
                                strSQL(13) = stockDb.Fields("Volume").Value & ""

                                ' Slot 98 carries the product's own picturefile value whether or
                                ' not a matching jpg exists.
                                strSQL(98) = Trim(stockDb.Fields("picturefile").Value & "")

                                strSQL(100) = Trim(stockDb.Fields("labline1").Value & "")

                                ' get pic file at this stage!
                                If System.IO.File.Exists(picLocn & Trim(stockDb.Fields("Part").Value & "") & ".jpg") Then
                                    strSQL(14) = Trim(stockDb.Fields("Part").Value & "") & ".jpg"
                                Else
                                    strSQL(14) = ""
                                End If

                                strSQL(15) = Trim(stockDb.Fields("Notes").Value & "")
                                strSQL(16) = Trim(stockDb.Fields("Markup").Value & "")
                                ' Prices and costs go through Val, so Null values come out as 0.
                                strSQL(22) = Val(stockDb.Fields("Price1").Value & "")
                                strSQL(23) = Val(stockDb.Fields("Price2").Value & "")
                                strSQL(24) = Val(stockDb.Fields("Price3").Value & "")
                                strSQL(25) = Val(stockDb.Fields("Price4").Value & "")
                                strSQL(26) = Val(stockDb.Fields("Price5").Value & "")
                                strSQL(27) = Val(stockDb.Fields("Price6").Value & "")
                                strSQL(28) = Val(stockDb.Fields("AveCost").Value & "")
                                strSQL(29) = Val(stockDb.Fields("LastCost").Value & "")
                                strSQL(30) = Val(stockDb.Fields("CurrCost").Value & "")
                                strSQL(31) = stockDb.Fields("TaxCode").Value & ""
                                strSQL(32) = stockDb.Fields("PriceLvl").Value & ""
                                strSQL(37) = stockDb.Fields("LPurDate").Value & ""
                                ' The supplier slots 38 to 40 and 96 start empty and are filled
                                ' only by the ProdAlt match further down.
                                strSQL(38) = ""
                                strSQL(39) = ""
                                strSQL(40) = ""

                                strSQL(41) = Trim(stockDb.Fields("UnitQty").Value & "")
                                strSQL(42) = ""

                                strSQL(46) = ""
                                strSQL(47) = Trim(stockDb.Fields("BarCode").Value & "")
                                strSQL(49) = Trim(stockDb.Fields("SubGroup").Value & "")
                                strSQL(50) = Trim(stockDb.Fields("FixPrice").Value & "")
                                strSQL(67) = Trim(stockDb.Fields("Tag").Value & "")
                                strSQL(68) = stockDb.Fields("ZeroStock").Value & ""
                                strSQL(69) = Trim(stockDb.Fields("Deposit").Value & "")
                                strSQL(73) = Trim(stockDb.Fields("Duty").Value & "")
                                strSQL(77) = stockDb.Fields("KitManual").Value & ""
                                strSQL(96) = ""
                                strSQL(66) = "" ' setup customer specific part number Om10Jan2012
                                Dim refCode As String

                                refCode = ""

                                ' A customer reference is taken only from CO, IE and QT lines; it
                                ' drives the customer-specific part lookup.
                                If Trim(stktransDb.Fields("Trntype").Value & "") = "CO" _
                                    Or Trim(stktransDb.Fields("Trntype").Value & "") = "IE" _
                                    Or Trim(stktransDb.Fields("Trntype").Value & "") = "QT" Then
                                    refCode = Trim(stktransDb.Fields("Reference").Value & "")
                                End If

                                If refCode > "" Then
                                    ' The customer part is looked up in custprce only when the
                                    ' CustomerPart flag is on. The first matching row fills slot
                                    ' 66, and no match leaves it empty.
                                    If PBSInfoDb.Fields("CustomerPart").Value = True Then
                                        Dim custPartDb As Microsoft.Office.Interop.Access.Dao.Recordset
                                        custPartDb = PBSdb.OpenRecordset("Select custpart from custprce where custcode ='" & Replace(refCode, "'", "''") & "' and part ='" & Replace(Trim(stockDb.Fields("Part").Value & ""), "'", "''") & "'")
                                        If custPartDb.RecordCount > 0 Then
                                            custPartDb.MoveFirst()
                                            strSQL(66) = Trim(custPartDb.Fields("CustPart").Value & "")
                                        End If
                                        custPartDb.Close()
                                    End If
                                End If
                                ' get supplier bar code
                                Dim supptrnRef = ""

                                ' For SO and GI lines the reference is treated as the supplier
                                ' code.
                                If Trim(stktransDb.Fields("Trntype").Value & "") = "SO" _
                                    Or Trim(stktransDb.Fields("Trntype").Value & "") = "GI" Then
                                    supptrnRef = Trim(stktransDb.Fields("Reference").Value & "")
                                End If
                                If supptrnRef > "" Then
                                    ' The seek uses the part and supplier code together; a match
                                    ' supplies the supplier's part number, FOB price, cost and
                                    ' barcode, and no match leaves those slots empty.
                                    altDb.Seek("=", Trim(stockDb.Fields("Part").Value & ""), supptrnRef)
                                    If Not altDb.NoMatch Then
                                        strSQL(38) = Trim(altDb.Fields("SuppPart").Value & "") 'suppcode
                                        strSQL(39) = Val(altDb.Fields("SuppFOB").Value & "") 'suppprice
                                        strSQL(40) = Val(altDb.Fields("SuppCost").Value & "") '
                                        strSQL(96) = Trim(altDb.Fields("SuppBCode").Value & "") 'suppbarcode
                                    End If
                                End If

                                ' reset info= stock camain avalbale vaues
                                ' area specific details
                                If AreaDetailsYN = True Then
                                    ' store total available qty
                                    strSQL(64) = createAreaQty(WHArea, stockDb, stockDb1)
                                    ' store list of locations
                                    strSQL(65) = createAreaDetails(WHArea, stockDb, stockDb1)
                                Else
                                    strSQL(64) = ""
                                    strSQL(65) = ""
                                End If


                                ' Slot 80 is "True" only for a tagged product that has at least
                                ' one serialnumbers row whose suppcode sorts after "."; otherwise
                                ' it stays "False".
                                strSQL(80) = "False"
                                If stockDb.Fields("Tag").Value = True Then
                                    Dim ProdSerDb As Microsoft.Office.Interop.Access.Dao.Recordset
                                    ProdSerDb = PBSdb.OpenRecordset("Select * from serialnumbers where part ='" & Replace(Trim(stockDb.Fields("Part").Value & ""), "'", "''") & "' and suppcode >'.' ")
                                    If ProdSerDb.RecordCount > 0 Then
                                        strSQL(80) = "True"
                                    End If
                                    ProdSerDb.Close()
                                End If
                                strSQL(81) = Val(stockDb.Fields("SuppCsgnQty").Value & "")
                                ' Packing details for all unit sizes come from the ProdPack
                                ' recordset, sought by this part through its Part index.
                                strSQL(82) = createpackingDetails(ProdPackDB, Trim(stockDb.Fields("Part").Value & ""))
                                ' obtain other diff supp parts for an item
                                Dim altSuppRecs As Microsoft.Office.Interop.Access.Dao.Recordset
                                ' Slot 83 counts the distinct supplier part numbers in prodalt for
                                ' this product, leaving out rows whose supplier part equals the
                                ' product part itself. MoveLast is needed to get the full count;
                                ' for example, A1 listed as B7, B7 and C2 gives 2.
                                Dim diffSuppCount As Integer = 0
                                altSuppRecs = PBSdb.OpenRecordset("Select distinct supppart from prodalt where suppprod ='" & Replace(Trim(stockDb.Fields("Part").Value & ""), "'", "''") & "' and supppart <>'" & Replace(Trim(stockDb.Fields("Part").Value & ""), "'", "''") & "' ")
                                If altSuppRecs.RecordCount > 0 Then
                                    altSuppRecs.MoveLast()
                                    altSuppRecs.MoveFirst()
                                    diffSuppCount = altSuppRecs.RecordCount
                                End If
                                altSuppRecs.Close()
                                strSQL(83) = diffSuppCount
                                strSQL(84) = Trim(stockDb.Fields("Codefield").Value & "")
                                strSQL(85) = Trim(stockDb.Fields("UnitSale").Value & "")
                                strSQL(86) = Trim(stockDb.Fields("M2PerBox").Value & "")
                                strSQL(87) = Trim(stockDb.Fields("M2PerPallet").Value & "")
                                strSQL(88) = Trim(stockDb.Fields("PcsPerBox").Value & "")
                                strSQL(89) = Trim(stockDb.Fields("PcsPerM2").Value & "")

                                ' 4 May 2015 added for kits
                                Dim kitrecs As Microsoft.Office.Interop.Access.Dao.Recordset
                                Dim kitparts As String = ""
                                ' Kit components are listed in KitPart order as part:qty pairs
                                ' joined by commas, for example "BOLT:4,NUT:4"; a product with no
                                ' Kit rows gives "" in slot 76.
                                kitrecs = PBSdb.OpenRecordset("Select KitPart,KitQty from Kit where KitCode ='" & Replace(Trim(stockDb.Fields("Part").Value & ""), "'", "''") & "' Order by KitPart")
                                If kitrecs.RecordCount > 0 Then
                                    kitrecs.MoveFirst()

                                    Do While Not kitrecs.EOF
                                        If kitparts > "" Then kitparts &= ","
                                        kitparts &= kitrecs.Fields("KitPart").Value & ":" & kitrecs.Fields("KitQty").Value
                                        kitrecs.MoveNext()
                                    Loop
                                End If
                                kitrecs.Close()
                                strSQL(76) = kitparts
                                ' get lcoation file etc
                                strSQL(93) = createProdLcnDetails(Trim(stockDb.Fields("Part").Value & ""), WHArea, PBSdb)
                            End If


                        End If

                        ' The row for this line goes into slot ctr + 1, after the header at 0. ctr
                        ' advances only here, so rows stay packed in lne order.
                        resultFields(ctr + 1) = String.Join("~_", strSQL)
                        ctr = ctr + 1
                    End If
                    stktransDb.MoveNext()

                Loop
                ' Rows are joined with "~|" while the fields inside a row use "~_", so a caller
                ' splits on the row separator first.
                strRet = String.Join("~|", resultFields)


            End If


            ' Everything opened before the loop is closed before returning on success; the
            ' recordsets opened for each line were already closed inside the loop.
            infoDb.Close()
            PBSInfoDb.Close()
            BusInfoDb.Close()
            stockDb1.Close()
            stockDb.Close()
            altDb.Close()
            stktransDb.Close()
            ProdPackDB.Close()
            PBSdb.Close()
            PBOdb.Close()
            GetStktransProductDX = strRet
        Catch ex As Exception


            ' On any exception the error is logged under the class and method name, both databases
            ' are passed to closeDB, and the message is returned with a "!" prefix, the same
            ' marker the lock check uses.
            Call PBS.LogError(Me.GetType().Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod.Name, ex.Message)
            closeDB(PBSdb)
            closeDB(PBOdb)
            GetStktransProductDX = "!" & ex.Message
        End Try


    End Function



End Class
