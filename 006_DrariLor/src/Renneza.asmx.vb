' Answers a parts availability request: for each requested part it looks up a matching product in
' two Access databases through DAO, then returns a DataSet with a one-row header table and one
' response row per request row. Request rows are matched in a fixed order of AAPI code, barcode,
' part plus brand, and SKU; optional fallbacks then search the reference database. The matches go
' into a working DataTable, which GetCustomerPricingDT and, when enabled, GetCustomerRefPricingDT
' fill with prices. A second pass pairs each working row with its request row by position and
' builds the response row. Request and response XML are also written to disk when the log switch
' file is present, and each call adds a timing line to a performance log.
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.ComponentModel
Imports System.Web
Imports System.Xml
Imports System.Xml.XPath
Imports System.Data.SqlClient
Imports System.Data.OleDb
Imports Microsoft.VisualBasic
Imports Scripting
Imports Microsoft.Office.Interop
Imports System.Net.Mail
Imports System.IO

Partial Friend Class RennezaData12
    ''' <summary>
    ''' Expects reqds to hold a "Header" table whose first row carries clientid, qohtype and
    ''' requesttype, and a "PartsRequestTable" with partno, brand, barcode, id and qtyreqd columns,
    ''' plus optional AAPI and SKU columns. Errors are not thrown to the caller: the returned
    ''' DataSet's DataSetName carries the exception message instead.
    ''' </summary>
    Friend Function availabilityrequestOWS(ByVal reqds As DataSet) As DataSet

        Dim msg As String = ""
        Dim rowno As Integer
        Dim row, shell As DataRow
        Dim logFName As String
        Dim availabilityTable, partsavailabilityTable As DataTable
        Dim availabilityds As DataSet
        Dim rnd As Random
        ' swPerfX times the whole call for the performance log. swPerf and swPerfQ time the two
        ' pricing steps separately.
        Dim swPerfX As New Stopwatch
        swPerfX.Start()
        Dim swPerf As New Stopwatch
        Dim swPerfQ As New Stopwatch

        availabilityds = New DataSet
        ' Both tables are added before the Try, so even the error path returns a DataSet that has
        ' these two tables.
        availabilityTable = availabilityds.Tables.Add("ResponseTable")
        partsavailabilityTable = availabilityds.Tables.Add("PartsResponseTable")

        rnd = New Random
        ' The existence of LogXML.ini is the only switch for XML request and response logging. Its
        ' contents are never read here, and its folder is the base for the Request and Response
        ' subfolders.
        logFName = AppDomain.CurrentDomain.BaseDirectory & "Logs/Renneza/LogXML.ini"
        ' The request and response log files share this one name stem. It is a timestamp down to
        ' ten-thousandths of a second, followed by the current tick count plus a random 1 to 1999,
        ' which makes two calls in the same instant unlikely to collide.
        Dim xfp As String = Format(Now, "yyyyMMdd_HHmmssffff_") & (Now.Ticks + rnd.Next(1, 2000)) & ".xml"
        Dim xrp As String = System.IO.Path.GetDirectoryName(logFName) & "/Request"
        Dim xsp As String = System.IO.Path.GetDirectoryName(logFName) & "/Response"
        ' The log folders are created only when the switch file exists, which matches the later
        ' writes: those are also guarded by the same File.Exists check.
        If System.IO.File.Exists(logFName) Then
            If Not System.IO.Directory.Exists(xrp) Then
                System.IO.Directory.CreateDirectory(xrp)
            End If
            If Not System.IO.Directory.Exists(xsp) Then
                System.IO.Directory.CreateDirectory(xsp)
            End If
        End If
        Try

            ' Column names here differ in case from the names used later, such as "responseid" and
            ' "sku". The later writes still work because DataTable column lookup by name falls
            ' back to a case-insensitive match.
            availabilityTable.Columns.Add("responseID", Type.GetType("System.String"))
            availabilityTable.Columns.Add("responsestatus", Type.GetType("System.Int64"))
            availabilityTable.Columns.Add("Acct status", Type.GetType("System.Int64"))
            availabilityTable.Columns.Add("QohType", Type.GetType("System.Int64"))

            partsavailabilityTable.Columns.Add("Id", Type.GetType("System.Int64"))
            partsavailabilityTable.Columns.Add("Lineitemreturncode", Type.GetType("System.Int64"))
            partsavailabilityTable.Columns.Add("SKU", Type.GetType("System.String"))
            partsavailabilityTable.Columns.Add("PartNo", Type.GetType("System.String"))
            partsavailabilityTable.Columns.Add("Description", Type.GetType("System.String"))
            partsavailabilityTable.Columns.Add("List", Type.GetType("System.Double"))
            partsavailabilityTable.Columns.Add("Nett", Type.GetType("System.Double"))
            partsavailabilityTable.Columns.Add("minsell", Type.GetType("System.Double"))
            partsavailabilityTable.Columns.Add("qohtype", Type.GetType("System.Int64"))
            partsavailabilityTable.Columns.Add("QohLocal", Type.GetType("System.Int64"))
            partsavailabilityTable.Columns.Add("QohTotal", Type.GetType("System.Int64"))
            partsavailabilityTable.Columns.Add("VirtInv", Type.GetType("System.Int64"))
            partsavailabilityTable.Columns.Add("AreaQty", Type.GetType("System.String"))

            ' When ServerLogin fails, no database is opened and the response holds only a header
            ' row with responsestatus 0.
            If ServerLogin() Then

                ' The first line of renneza.ini, when that file exists, replaces the database
                ' folder for this and later calls. Otherwise the current dbLcn is kept.
                If System.IO.File.Exists(AppDomain.CurrentDomain.BaseDirectory & "renneza.ini") Then
                    Dim objReader1 As System.IO.StreamReader = System.IO.File.OpenText(AppDomain.CurrentDomain.BaseDirectory & "renneza.ini")
                    dbLcn = objReader1.ReadLine()
                    objReader1.Close()
                End If

                Try
                    If System.IO.File.Exists(logFName) Then
                        Dim req As String = xrp & "/Req_" & xfp
                        If System.IO.File.Exists(req) Then
                            req = req.Replace(".xml", "_" & Now.Ticks & ".xml")
                        End If
                        ' Request logging sits in its own empty Catch, so a failed log write never
                        ' stops the availability lookup. If a file with the same name already
                        ' exists, the current tick count is added before ".xml".
                        reqds.WriteXml(req)
                    End If
                Catch ex As Exception
                End Try

                Dim bTestStock As Boolean = GetStockOption()
                Dim useReferenceFile As Boolean = GetUseReferenceFileOption()
                ' The header row is added before any lookup with responsestatus 1 and Acct status
                ' 0. QohType is left empty.
                shell = availabilityTable.NewRow
                shell("responseid") = 1
                shell("responsestatus") = 1
                shell("Acct status") = 0
                availabilityds.Tables("ResponseTable").Rows.Add(shell)

                Dim availabilitytableicount As Integer = availabilityTable.Rows.Count
                Dim sAAPI, sBarcode, sSKU, sPart, sPBSPart, clientCode, sBrand, sDescr, sRefPart, sAreaQty As String
                Dim dRefUID, dUID, dPrice, dQty As Double

                sBarcode = ""
                sAAPI = ""
                sPart = ""
                sSKU = ""
                ' Only the first Header row is read, so clientCode applies to every part in the
                ' request.
                clientCode = reqds.Tables("Header").Rows(0)("clientid")

                sPBSPart = ""

                sRefPart = ""
                sDescr = ""
                dUID = 0
                dRefUID = 0
                dQty = 0
                dPrice = 0
                sAreaQty = ""
                Dim eng As New Access.Dao.DBEngine

                '******** Code Start *********
                ' Open Access Database
                Dim oDB As Access.Dao.Database
                Dim rsPBS As Access.Dao.Recordset
                Dim rsInfo As Access.Dao.Recordset
                Dim rs, rsProd, rsPart, rsBrand, rsAAPI, rsOEM, rsBarcode As Access.Dao.Recordset
                Dim rsRefPart, rsRefBarcode As Access.Dao.Recordset
                Dim rsCsgn As Access.Dao.Recordset
                Dim oRefDB As Access.Dao.Database = Nothing
                ' Both databases are opened non-exclusive and read-only, using the same password.
                ' PBS.Mdb is opened outside the inner Try, so if it fails there is nothing to
                ' close and the outer Catch reports the error.
                oDB = eng.OpenDatabase(dbLcn & "\PBS.Mdb", False, True, ";pwd=" & dbPwd)
                Try
                oRefDB = eng.OpenDatabase(dbLcn & "\PBSRef.Mdb", False, True, ";pwd=" & dbPwd)

                ' The Product table is opened three times with different indexes (Part, BarCode,
                ' OEM). This lets each Seek keep its own index and position without resetting the
                ' others. Info and PbsInfo are read only at their current (first) record.
                rsPBS = oDB.OpenRecordset("Info")
                rsInfo = oDB.OpenRecordset("PbsInfo")
                rsPart = oDB.OpenRecordset("Product")
                rsPart.Index = "Part"
                rsBarcode = oDB.OpenRecordset("Product")
                rsBarcode.Index = "BarCode"
                rsOEM = oDB.OpenRecordset("Product")
                rsOEM.Index = "OEM"
                rsAAPI = oDB.OpenRecordset("ProdAlt")
                rsAAPI.Index = "SupPart"
                rsBrand = oDB.OpenRecordset("Brand")
                rsBrand.Index = "Code"
                rsRefPart = oRefDB.OpenRecordset("RefPart")
                rsRefPart.Index = "AAPI"

                ' productTblx holds one row per request row, in request order. That order lets the
                ' second loop pair rows by index, and it is the table passed to the pricing
                ' functions.
                Dim productTblx As New DataTable
                productTblx.Columns.Add("Part", Type.GetType("System.String"))
                productTblx.Columns.Add("RefPart", Type.GetType("System.String"))
                productTblx.Columns.Add("PartNo", Type.GetType("System.String"))
                productTblx.Columns.Add("Barcode", Type.GetType("System.String"))
                productTblx.Columns.Add("Brand", Type.GetType("System.String"))
                productTblx.Columns.Add("AAPI", Type.GetType("System.String"))
                productTblx.Columns.Add("Descr", Type.GetType("System.String"))
                productTblx.Columns.Add("AreaQty", Type.GetType("System.String"))
                productTblx.Columns.Add("LocalQty", Type.GetType("System.Double"))
                productTblx.Columns.Add("CustomerPrice", Type.GetType("System.Double"))
                productTblx.Columns.Add("Price1", Type.GetType("System.Double"))
                productTblx.Columns.Add("UID", Type.GetType("System.Double"))
                productTblx.Columns.Add("RefUID", Type.GetType("System.Double"))

                Dim bOkToGetStock As Boolean = True
                ' Each pass resolves at most one part: either a product part (sPBSPart) or a
                ' reference part (sRefPart). A row is added to productTblx even when nothing is
                ' found, so the row counts of both tables always stay equal.
                For rowno = 0 To reqds.Tables("PartsRequestTable").Rows.Count - 1
                    bOkToGetStock = True
                    row = availabilityds.Tables("PartsResponseTable").NewRow
                    ' All per-row results are reset here, because later steps test them for
                    ' emptiness to decide whether a lookup still needs to run.
                    sPBSPart = "" : sRefPart = "" : dUID = 0 : dRefUID = 0

                    sDescr = "" : sAreaQty = "" : dQty = 0 : dPrice = 0 : sAAPI = ""

                    sPart = xTrim(reqds.Tables("PartsRequestTable").Rows(rowno)("partno"))
                    sBrand = xTrim(reqds.Tables("PartsRequestTable").Rows(rowno)("brand"))
                    sBarcode = xTrim(reqds.Tables("PartsRequestTable").Rows(rowno)("barcode"))
                    If reqds.Tables("PartsRequestTable").Columns.Contains("AAPI") Then
                        sAAPI = xTrim(reqds.Tables("PartsRequestTable").Rows(rowno)("AAPI"))
                    End If

                    sSKU = ""
                    If reqds.Tables("PartsRequestTable").Columns.Contains("SKU") Then
                        ' A SKU is used only when fnVal of it is greater than zero; otherwise sSKU
                        ' stays empty and the SKU lookup is skipped.
                        If fnVal(reqds.Tables("PartsRequestTable").Rows(rowno)("SKU")) > 0 Then
                            sSKU = xTrim(reqds.Tables("PartsRequestTable").Rows(rowno)("SKU"))
                        End If
                    End If

                    ' A brand found with DisplayOnline set to False blocks every lookup for this
                    ' row. The row then leaves Part and RefPart empty and gets lineitemreturncode
                    ' 1. An unknown brand does not block the lookups.
                    If xTrim(sBrand) > "" Then
                        rsBrand.Seek("=", xTrim(sBrand))
                        If Not rsBrand.NoMatch Then
                            If rsBrand.Fields("DisplayOnline").Value = False Then
                                bOkToGetStock = False
                            End If
                        End If
                    End If

                    If bOkToGetStock Then
                        'Get Part when AAPI has been sent from web request 
                        '*******************************************************************************************************************************************
                        If sAAPI > "" Then
                            rsAAPI.Seek("=", sAAPI)
                            If rsAAPI.NoMatch = False Then
                                Dim strAAPISQLx As String

                                strAAPISQLx = "Select a.SuppProd, a.SuppPart from product as P inner join ProdAlt as A "
                                strAAPISQLx = strAAPISQLx & "on p.part = a.suppprod "
                                strAAPISQLx = strAAPISQLx & "where a.SuppCode ='#AAPI' and  a.SuppPart ='" & Replace(sAAPI, "'", "''") & "'"

                                rs = oDB.OpenRecordset(strAAPISQLx)
                                If rs.RecordCount > 0 Then
                                    rs.MoveFirst()
                                    sPBSPart = Trim(rs.Fields("SuppProd").Value & "")
                                End If
                                rs.Close()
                            End If
                        End If

                        'Get part when barcode has been sent from web request
                        '*************************************************************************************************************************************
                        If sPBSPart = "" And sBarcode > "" Then
                            rsBarcode.Seek("=", sBarcode)
                            If rsBarcode.NoMatch = False Then
                                sPBSPart = Trim(rsBarcode.Fields("Part").Value & "")
                            End If
                        End If
                        'Get Part when normal Part and Brand have been sent from wev request 
                        '*********************************************************************************************************************************************
                        If sPBSPart = "" And sPart > "" And sBrand > "" Then
                            rsPart.Seek("=", sPart)
                            If rsPart.NoMatch = False Then
                                Dim strNSQLx As String

                                strNSQLx = "Select Part from Product where Part ='" & Replace(sPart, "'", "''") & "' and brand = '" & Replace(sBrand, "'", "''") & "'"

                                rsProd = oDB.OpenRecordset(strNSQLx)
                                If rsProd.RecordCount > 0 Then
                                    rsProd.MoveFirst()
                                    sPBSPart = Trim(rsProd.Fields("Part").Value & "")
                                End If
                                rsProd.Close()
                            End If
                        End If

                        'Search reference database when SKU code has been sent from web

                        If sPBSPart = "" And sSKU > "" Then
                            rsRefPart.Index = "OEM"
                            rsRefPart.Seek("=", sSKU)
                            If rsRefPart.NoMatch = False Then
                                ' Only a reference barcode longer than 7 characters is tried
                                ' against Product barcodes. A shorter barcode, or a longer one
                                ' with no Product match, falls back to the reference OEM value on
                                ' the Product OEM index.
                                If Len(Trim(rsRefPart.Fields("BarCode").Value & "")) > 7 Then
                                    rsBarcode.Seek("=", Trim(rsRefPart.Fields("BarCode").Value & ""))
                                    If rsBarcode.NoMatch = False Then
                                        sPBSPart = xTrim(rsBarcode.Fields("Part").Value)
                                    Else
                                        If Len(Trim(rsRefPart.Fields("OEM").Value & "")) > 0 Then
                                            rsOEM.Seek("=", Trim(rsRefPart.Fields("OEM").Value & ""))
                                            If rsOEM.NoMatch = False Then
                                                sPBSPart = xTrim(rsOEM.Fields("Part").Value)
                                            End If
                                        End If
                                    End If
                                Else
                                    If Len(Trim(rsRefPart.Fields("OEM").Value & "")) > 0 Then
                                        rsOEM.Seek("=", Trim(rsRefPart.Fields("OEM").Value & ""))
                                        If rsOEM.NoMatch = False Then
                                            sPBSPart = xTrim(rsOEM.Fields("Part").Value)
                                        End If
                                    End If
                                End If
                                ' When the SKU matched a reference part but no product part could
                                ' be found from it, the reference part's description, UID and
                                ' PriceA are used instead, with a quantity of zero.
                                If sPBSPart = "" Then
                                    sRefPart = xTrim(rsRefPart.Fields("Part").Value)
                                    sDescr = Trim(rsRefPart.Fields("Desc").Value & "")
                                    dRefUID = Val(rsRefPart.Fields("UID").Value & "")
                                    dPrice = Val(rsRefPart.Fields("PriceA").Value & "")
                                    dQty = 0
                                End If
                            End If
                        End If

                        ' Whatever lookup found sPBSPart, the Product record is re-read by Part to
                        ' take its description, UID, Price1 and stock. If the seek fails, the part
                        ' is cleared and the line counts as not found, unless a reference part was
                        ' already set.
                        If sPBSPart > "" Then
                            rsPart.Seek("=", sPBSPart)
                            If rsPart.NoMatch = False Then
                                If sPBSPart > "" Then
                                    sPBSPart = Trim(rsPart.Fields("Part").Value & "")
                                    sDescr = Trim(rsPart.Fields("Descr").Value & "")
                                    dUID = Val(rsPart.Fields("UID").Value & "")
                                    dPrice = Val(rsPart.Fields("Price1").Value & "")
                                    ' Under the stock option, available quantity is InStkQty minus
                                    ' CustOrdQty and JCOrdQty. For example, 10 - 3 - 2 gives 5. A
                                    ' negative result is clamped to zero later.
                                    If bTestStock = False Then
                                        dQty = Val(rsPart.Fields("InStkQty").Value & "")
                                    Else
                                        dQty = Val(rsPart.Fields("InStkQty").Value & "") - Val(rsPart.Fields("CustOrdQty").Value & "") - Val(rsPart.Fields("JCOrdQty").Value & "")
                                    End If
                                End If
                            Else
                                sPBSPart = ""
                            End If
                        End If

                        ' These reference fallbacks run only with the reference-file option on,
                        ' and only while neither a product nor a reference part has been found.
                        ' They try the AAPI, then part plus brand on the PartBrand index, then
                        ' barcode.
                        If useReferenceFile Then
                            If sPBSPart = "" And sRefPart = "" And sAAPI > "" Then
                                rsRefPart.Index = "AAPI"
                                rsRefPart.Seek("=", sAAPI)
                                If rsRefPart.NoMatch = False Then
                                    sRefPart = xTrim(rsRefPart.Fields("Part").Value)
                                    sDescr = Trim(rsRefPart.Fields("Desc").Value & "")
                                    dRefUID = Val(rsRefPart.Fields("UID").Value & "")
                                    dPrice = Val(rsRefPart.Fields("PriceA").Value & "")
                                    dQty = 0
                                End If
                            End If

                            If sPBSPart = "" And sRefPart = "" And sBrand > "" And sPart > "" Then
                                rsRefPart.Index = "PartBrand"
                                rsRefPart.Seek("=", sPart, sBrand)
                                If rsRefPart.NoMatch = False Then
                                    sRefPart = xTrim(rsRefPart.Fields("Part").Value)
                                    sDescr = Trim(rsRefPart.Fields("Desc").Value & "")
                                    dRefUID = Val(rsRefPart.Fields("UID").Value & "")
                                    dPrice = Val(rsRefPart.Fields("PriceA").Value & "")
                                    dQty = 0
                                End If
                            End If

                            ' The barcode fallback needs a brand as well. The seek confirms the
                            ' barcode exists, and the SQL then picks the first RefPart row
                            ' matching both barcode and brand.
                            If sPBSPart = "" And sRefPart = "" And sBrand > "" And sBarcode > "" Then
                                rsRefPart.Index = "Barcode"
                                rsRefPart.Seek("=", sBarcode)
                                If rsRefPart.NoMatch = False Then
                                    Dim strRefNSQLx As String

                                    strRefNSQLx = "Select UID,Part,Barcode,[Desc],PriceA from Refpart where Barcode ='" & Replace(sBarcode, "'", "''") & "' and brand = '" & Replace(sBrand, "'", "''") & "'"

                                    rsRefBarcode = oRefDB.OpenRecordset(strRefNSQLx)
                                    If rsRefBarcode.RecordCount > 0 Then
                                        rsRefBarcode.MoveFirst()
                                        sRefPart = xTrim(rsRefBarcode.Fields("Part").Value)
                                        sDescr = Trim(rsRefBarcode.Fields("Desc").Value & "")
                                        dRefUID = Val(rsRefBarcode.Fields("UID").Value & "")
                                        dPrice = Val(rsRefBarcode.Fields("PriceA").Value & "")
                                        dQty = 0
                                    End If
                                    rsRefBarcode.Close()
                                End If
                            End If
                        End If

                        'Now we have the PBS Part get the quantities on hand if required 
                        '********************************************************************************
                        sAreaQty = ""
                        ' Per-area quantities are built only for product parts, and only when the
                        ' Info record's CsgnYN flag is True. Reference parts always get an empty
                        ' AreaQty.
                        If sPBSPart > "" AndAlso rsPBS.Fields("CsgnYN").Value = True Then
                            rsCsgn = oDB.OpenRecordset("select Area, InStkQty, CustOrdQty, JCOrdQty from ProdCsgn where Part = '" & Replace(sPBSPart, "'", "''") & "' Order By Area")
                            If rsCsgn.RecordCount > 0 Then
                                rsCsgn.MoveFirst()
                                Dim dAreaQty As Double
                                dAreaQty = 0
                                Do Until rsCsgn.EOF
                                    dAreaQty = 0
                                    If sAreaQty > "" Then
                                        sAreaQty = sAreaQty & ","
                                    End If
                                    If bTestStock = True Then
                                        dAreaQty = Val(rsCsgn.Fields("InStkQty").Value & "") - Val(rsCsgn.Fields("CustOrdQty").Value & "") - Val(rsCsgn.Fields("JCOrdQty").Value & "")
                                    Else
                                        dAreaQty = Val(rsCsgn.Fields("InStkQty").Value & "")
                                    End If
                                    If dAreaQty < 0 Then
                                        dAreaQty = 0
                                    End If
                                    ' Areas come in Area order as "area qty" pairs joined by
                                    ' commas, with negative quantities shown as zero. For example,
                                    ' area A with 5 and area B with -2 gives "A 5,B 0".
                                    sAreaQty = sAreaQty & Trim(rsCsgn.Fields("Area").Value & "") & " " & dAreaQty
                                    rsCsgn.MoveNext()
                                Loop
                            End If
                            rsCsgn.Close()
                        End If
                    End If

                    '*****************************************************************************************
                    Dim prdRw As DataRow = productTblx.NewRow
                    ' PartNo keeps the part number exactly as requested, while Part and RefPart
                    ' hold the resolved parts. CustomerPrice is left empty here for the pricing
                    ' functions to fill.
                    prdRw.Item("PartNo") = sPart
                    prdRw.Item("Part") = sPBSPart
                    prdRw.Item("RefPart") = sRefPart
                    prdRw.Item("UID") = dUID
                    prdRw.Item("RefUID") = dRefUID
                    prdRw.Item("Brand") = sBrand
                    prdRw.Item("Barcode") = sBarcode
                    prdRw.Item("AAPI") = sAAPI
                    prdRw.Item("Descr") = sDescr
                    prdRw.Item("AreaQty") = sAreaQty
                    prdRw.Item("Price1") = dPrice
                    If dQty < 0 Then
                        dQty = 0
                    End If
                    prdRw.Item("LocalQty") = dQty
                    productTblx.Rows.Add(prdRw)
                Next

                swPerf.Start()
                ' Pricing gets the whole working table at once rather than one row at a time. A
                ' returned table whose TableName starts with "!" signals an error. The name is
                ' rethrown as the exception message and ends up in the returned DataSetName.
                productTblx = GetCustomerPricingDT(productTblx, dbLcn, clientCode, False, True, False, "", False, "", False)
                If Mid(productTblx.TableName, 1, 1) = "!" Then
                    Throw New System.Exception(productTblx.TableName)
                End If
                swPerf.Stop()
                swPerfQ.Start()
                ' Reference pricing runs only with the reference-file option, after the normal
                ' pricing, and it uses the same "!" error signal.
                If useReferenceFile Then
                    productTblx = GetCustomerRefPricingDT(productTblx, dbLcn, clientCode)
                    If Mid(productTblx.TableName, 1, 1) = "!" Then
                        Throw New System.Exception(productTblx.TableName)
                    End If
                End If
                swPerfQ.Stop()

                ' The response rows are rebuilt from the request rows in the same order, and
                ' productTblx.Rows(rowno) is taken to be the working row for request row rowno.
                ' Pricing must therefore return the rows in the same count and order.
                For rowno = 0 To reqds.Tables("PartsRequestTable").Rows.Count - 1
                    row = availabilityds.Tables("PartsResponseTable").NewRow
                    row("Id") = reqds.Tables("PartsRequestTable").Rows(rowno)("id")

                    ' A line is found (return code 0) when either a product or a reference part
                    ' was resolved. Otherwise only Id and lineitemreturncode 1 are filled in.
                    If productTblx.Rows(rowno).Item("Part") > "" Or productTblx.Rows(rowno).Item("RefPart") > "" Then
                        row("lineitemreturncode") = 0
                        ' A reference part takes precedence over a product part. Its SKU is its
                        ' RefUID followed by "*", which sets it apart from a plain product UID. If
                        ' the matching UID is not positive, sku and PartNo stay empty.
                        If Trim(productTblx.Rows(rowno).Item("RefPart") & "") > "" And productTblx.Rows(rowno).Item("RefUID") > 0 Then
                            row("sku") = productTblx.Rows(rowno).Item("RefUID") & "*"
                            row("PartNo") = Trim(productTblx.Rows(rowno).Item("RefPart") & "")
                        ElseIf Trim(productTblx.Rows(rowno).Item("Part") & "") > "" And productTblx.Rows(rowno).Item("UID") > 0 Then
                            row("sku") = productTblx.Rows(rowno).Item("UID")
                            row("PartNo") = Trim(productTblx.Rows(rowno).Item("Part") & "")
                        End If
                        row("Description") = Trim(productTblx.Rows(rowno).Item("Descr") & "")
                        row("qohtype") = reqds.Tables("header").Rows(0)("qohtype")
                        ' With header qohtype 0, the quantity is sent as a flag rather than a
                        ' number: 1 when stock exceeds qtyreqd, 2 when equal, 0 when short. For
                        ' example, stock 5 against 3 required gives 1, and stock 2 against 3 gives
                        ' 0. qohlocal and qohtotal both come from LocalQty.
                        If reqds.Tables("header").Rows(0)("qohtype") = 0 Then
                            If Val(productTblx.Rows(rowno).Item("LocalQty") & "") > Val(reqds.Tables("PartsRequestTable").Rows(rowno)("qtyreqd") & "") Then
                                row("qohlocal") = 1
                            ElseIf Val(productTblx.Rows(rowno).Item("LocalQty") & "") = Val(reqds.Tables("PartsRequestTable").Rows(rowno)("qtyreqd") & "") Then
                                row("qohlocal") = 2
                            Else
                                row("qohlocal") = 0
                            End If
                            If Val(productTblx.Rows(rowno).Item("LocalQty") & "") > Val(reqds.Tables("PartsRequestTable").Rows(rowno)("qtyreqd") & "") Then
                                row("qohtotal") = 1
                            ElseIf Val(productTblx.Rows(rowno).Item("LocalQty") & "") = Val(reqds.Tables("PartsRequestTable").Rows(rowno)("qtyreqd") & "") Then
                                row("qohtotal") = 2
                            Else
                                row("qohtotal") = 0
                            End If
                        Else
                            ' With any other qohtype, the actual LocalQty is sent in both qohlocal
                            ' and qohtotal.
                            row("qohlocal") = Val(productTblx.Rows(rowno).Item("LocalQty") & "")
                            row("qohtotal") = Val(productTblx.Rows(rowno).Item("LocalQty") & "")
                        End If

                        Dim dPr, dCPr As Double, IncTM As Double
                        dPr = Val(productTblx.Rows(rowno).Item("Price1") & "")
                        dCPr = Val(productTblx.Rows(rowno).Item("CustomerPrice") & "")
                        IncTM = 10
                        ' IncTM is a fixed 10 percent. When GSTIncPrice is True, the customer
                        ' price is divided by 1.1 (110 becomes 100). Otherwise the list price is
                        ' multiplied by 1.1 (100 becomes 110). Only one of the two prices is
                        ' adjusted in each case.
                        If rsInfo.Fields("GSTIncPrice").Value = True Then
                            'ex gst
                            dCPr = dCPr / (((100 + IncTM) / 100))
                        Else
                            'add gst    
                            dPr = dPr * ((100 + IncTM) / 100)
                        End If

                        ' Request type 0 returns only the list price. Any other request type also
                        ' returns the nett customer price. Both prices go through Rounding with a
                        ' step of 0.01.
                        If reqds.Tables("header").Rows(0)("requesttype") = 0 Then
                            row("list") = Rounding(dPr, 0.01)
                        Else
                            row("list") = Rounding(dPr, 0.01)
                            row("nett") = Rounding(dCPr, 0.01)
                        End If
                        row("AreaQty") = Trim(productTblx.Rows(rowno).Item("AreaQty") & "")
                        ' minsell is always 1 for found lines.
                        row("minsell") = 1

                    Else
                        ' Lines not found get only Id and return code 1. All their other columns
                        ' stay empty.
                        row("lineitemreturncode") = 1
                    End If
                    availabilityds.Tables("PartsResponseTable").Rows.Add(row)
                Next

                ' The normal path closes each recordset it opened, then both databases. The inner
                ' Catch below closes only the databases before rethrowing.
                rsPBS.Close()
                rsInfo.Close()
                rsPart.Close()
                rsAAPI.Close()
                rsBarcode.Close()
                rsOEM.Close()
                rsBrand.Close()
                rsRefPart.Close()
                oDB.Close()
                oRefDB.Close()
                Catch
                    ' Closing a database also closes the recordsets opened on it.
                    oDB.Close()
                    ' oRefDB is Nothing when the reference database failed to open, so it is
                    ' closed only if it was assigned.
                    If oRefDB IsNot Nothing Then oRefDB.Close()
                    Throw
                End Try

                '******** code end *********
            Else
                ' On a failed server login, the header reports responsestatus 0 and no parts rows
                ' are added.
                shell = availabilityTable.NewRow
                shell("responseid") = 1
                shell("responsestatus") = 0
                availabilityds.Tables("ResponseTable").Rows.Add(shell)

            End If

            ' The response is written after the lookup or the login failure, using the same name
            ' stem as the request log. Failures are ignored here as well.
            Try
                If System.IO.File.Exists(logFName) Then
                    Dim rsp As String = xsp & "/Resp_" & xfp
                    If System.IO.File.Exists(rsp) Then
                        rsp = rsp.Replace(".xml", "_" & Now.Ticks & ".xml")
                    End If
                    availabilityds.WriteXml(rsp)
                End If
            Catch ex As Exception
            End Try

            Try
                Dim logMsg, sqlTxt, elaspedT As String
                Dim acTimeStr As String = ""
                sqlTxt = ""
                ' Elapsed time is written in seconds. For example, 1234 ms becomes "1.234". sqlTxt
                ' and acTimeStr are always empty in this line.
                elaspedT = (swPerfX.ElapsedMilliseconds / 1000).ToString("0.##0")

                logMsg = Now.ToString("dd/MMM/yy HH:mm:ss") & ", " & elaspedT & ", OWS, availabilityrequest, " & sqlTxt & ", " & acTimeStr
                ' Performance logging errors are ignored, so they cannot turn a good response into
                ' a failed one.
                updatePBSPerfLog(AppDomain.CurrentDomain.BaseDirectory & "PbsPerf.Log", logMsg)
            Catch ex As Exception
            End Try

            swPerfX.Stop()
            ' The result is also stored in the shared dsThreadResult before returning. The error
            ' path below returns without setting it.
            dsThreadResult = availabilityds
            Return availabilityds
        Catch ex As Exception
            ' Any error from setup, the lookups or pricing ends up here. The partly built DataSet
            ' is returned with the message in DataSetName, and ResponseTable may already hold a
            ' header row with responsestatus 1.
            availabilityds.DataSetName = ex.Message
            Return availabilityds
        End Try
    End Function

End Class
