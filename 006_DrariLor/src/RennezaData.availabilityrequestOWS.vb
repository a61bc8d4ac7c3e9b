' Answers a parts availability request and returns a response DataSet with a one-row
' "ResponseTable" header and one "PartsResponseTable" row for each requested part. When the server
' login succeeds, each request line is resolved to a local product through a fixed chain of
' lookups in PBS.Mdb: AAPI code, then barcode, then part number plus brand, then OEM through the
' reference file. When the reference option is on, unresolved lines can fall back to reference
' parts in PBSRef.Mdb. The resolved values are collected in an intermediate table that is passed
' through the customer pricing routines, and a second pass over the request builds the response
' rows from it by row position. Request and response are logged as XML only when the LogXML.ini
' marker file exists. On success the result is also stored in dsThreadResult; on any exception the
' result carries the error message in its DataSetName.
Option Strict Off
Imports System.IO

Partial Class RennezaData

    Friend Function availabilityrequestOWS(ByVal reqds As DataSet) As DataSet
        Dim errmsg As String = ""
        Dim h As DataRow, ResponseFile As String
        Dim wso As DataTable, dt As DataTable
        Dim nds As DataSet
        ' Used only to add a small random offset to the tick count in the log file name.
        Dim ra As Random
        Dim s As New Stopwatch
        s.Start()
        Dim sAps As New Stopwatch
        Dim sRef As New Stopwatch
        ' Declared outside the Try so that the Catch block can close whichever databases were
        ' opened before a failure.
        Dim Pa As DAO.Database = Nothing
        Dim Rp As DAO.Database = Nothing
        nds = New DataSet
        dt = nds.Tables.Add("ResponseTable")
        wso = nds.Tables.Add("PartsResponseTable")
        ra = New Random
        ' The existence of this file is only a switch: XML logging of requests and responses
        ' happens only while it is present, and its folder is the log root.
        ResponseFile = AppDomain.CurrentDomain.BaseDirectory & "Logs/Renneza/LogXML.ini"
        ' The name is a timestamp prefix followed by the current ticks plus a random 1 to 1999.
        ' The random offset makes clashes unlikely when two calls start within the same tick.
        Dim strLogXml As String = Format(Now, "yyyyMMdd_HHmmssffff_") & CStr(Now.Ticks + ra.Next(1, 2000)) & ".xml"
        Dim ReqFileDir As String = Path.GetDirectoryName(ResponseFile) & "/Request"
        Dim RespFileDir As String = Path.GetDirectoryName(ResponseFile) & "/Response"
        Dim ResFile As String
        ' The Request and Response subfolders are created only when logging is enabled, so no
        ' folders appear when the marker file is absent.
        If File.Exists(ResponseFile) Then
            If Not Directory.Exists(ReqFileDir) Then Directory.CreateDirectory(ReqFileDir)
            If Not Directory.Exists(RespFileDir) Then Directory.CreateDirectory(RespFileDir)
        End If
        Try
            ' These four columns form the header table. QohType is declared but never set here, so
            ' it stays DBNull in every header row.
            dt.Columns.Add("responseID", System.Type.GetType("System.String"))
            dt.Columns.Add("responsestatus", System.Type.GetType("System.Int64"))
            dt.Columns.Add("Acct status", System.Type.GetType("System.Int64"))
            dt.Columns.Add("QohType", System.Type.GetType("System.Int64"))

            ' One row per request line goes here. Id echoes the request's id, and
            ' Lineitemreturncode is 0 when a part was found and 1 otherwise.
            wso.Columns.Add("Id", System.Type.GetType("System.Int64"))
            wso.Columns.Add("Lineitemreturncode", System.Type.GetType("System.Int64"))
            wso.Columns.Add("SKU", System.Type.GetType("System.String"))
            wso.Columns.Add("PartNo", System.Type.GetType("System.String"))
            wso.Columns.Add("Description", System.Type.GetType("System.String"))
            wso.Columns.Add("List", System.Type.GetType("System.Double"))
            wso.Columns.Add("Nett", System.Type.GetType("System.Double"))
            wso.Columns.Add("minsell", System.Type.GetType("System.Double"))
            wso.Columns.Add("qohtype", System.Type.GetType("System.Int64"))
            wso.Columns.Add("QohLocal", System.Type.GetType("System.Int64"))
            wso.Columns.Add("QohTotal", System.Type.GetType("System.Int64"))
            wso.Columns.Add("VirtInv", System.Type.GetType("System.Int64"))
            wso.Columns.Add("AreaQty", System.Type.GetType("System.String"))

            ' When the login fails, no database is opened and the Else branch returns a header
            ' with responsestatus 0 and no part rows.
            If ServerLogin() Then
                ' When renneza.ini exists, its first line replaces dbLcn, the folder holding PBS.Mdb
                ' and PBSRef.Mdb.
                If File.Exists(AppDomain.CurrentDomain.BaseDirectory & "renneza.ini") Then
                    Dim Lcn As StreamReader
                    Lcn = File.OpenText(AppDomain.CurrentDomain.BaseDirectory & "renneza.ini")
                    dbLcn = Lcn.ReadLine()
                    Lcn.Close()
                End If
                ' Request logging is best effort: any write error is swallowed so that logging
                ' never stops the availability lookup.
                Try
                    If File.Exists(ResponseFile) Then
                        ResFile = ReqFileDir & "/Req_" & strLogXml
                        ' If a log file of the same name already exists, the current ticks are
                        ' inserted before ".xml" so the earlier file is not overwritten.
                        If File.Exists(ResFile) Then
                            ResFile = ResFile.Replace(".xml", "_" & Now.Ticks & ".xml")
                        End If
                        reqds.WriteXml(ResFile)
                    End If
                Catch ex As Exception
                End Try
                Dim ShowStockOnHand As Boolean = GetStockOption()
                Dim useRef As Boolean = GetUseReferenceFileOption()
                ' On the success path the header always reports responseid 1, responsestatus 1 and
                ' account status 0.
                h = dt.NewRow
                h("responseid") = 1
                h("responsestatus") = 1
                h("Acct status") = 0
                nds.Tables("ResponseTable").Rows.Add(h)

                Dim X, CID As Integer
                CID = dt.Rows.Count
                Dim brd As DAO.Recordset, Brand As String
                Dim inf As DAO.Recordset
                Dim pb As DAO.Recordset
                Dim rf As DAO.Recordset
                Dim st As DAO.Recordset
                Dim pac As DAO.Recordset
                Dim pao As DAO.Recordset
                Dim paa As DAO.Recordset
                Dim pat As DAO.Recordset
                Dim pt As DAO.Recordset
                Dim Cg As DAO.Recordset
                Dim barcode As String = ""
                Dim AAPI As String = ""
                Dim partno As String = ""
                Dim OEM As String = ""
                ' The customer id comes from the first Header row. A request without a Header row
                ' throws here and ends in the Catch block.
                Dim reqcust As String = CStr(reqds.Tables("Header").Rows(0)("clientid"))
                Dim part As String = ""
                Dim Refpart As String = ""
                Dim RefPartDesc As String = ""
                Dim partuid As Double = 0
                Dim RefUID As Double = 0
                Dim Availability As Double = 0
                Dim partListPrice As Double = 0
                Dim AreaQty As String = ""
                Dim DB As New DAO.DBEngine
                ' Both databases are opened non-exclusive and read-only with the same password.
                ' PBS.Mdb holds products and PBSRef.Mdb holds reference parts.
                Pa = DB.OpenDatabase(dbLcn & "\PBS.Mdb", False, True, ";pwd=" & dbPwd)
                Rp = DB.OpenDatabase(dbLcn & "\PBSRef.Mdb", False, True, ";pwd=" & dbPwd)
                inf = Pa.OpenRecordset("Info")
                pb = Pa.OpenRecordset("PbsInfo")
                pt = Pa.OpenRecordset("Product")
                ' Product is opened three times so that each recordset can keep its own index
                ' (Part, BarCode, OEM) and Seek on it without switching.
                pt.Index = "Part"
                'pac is the Product index on BarCode
                pac = Pa.OpenRecordset("Product")
                pac.Index = "BarCode"
                pao = Pa.OpenRecordset("Product")
                pao.Index = "OEM"
                paa = Pa.OpenRecordset("ProdAlt")
                paa.Index = "SupPart"
                brd = Pa.OpenRecordset("Brand")
                brd.Index = "Code"
                ' pat starts on the AAPI index, but later steps set its index explicitly before
                ' every Seek, because the OEM, PartBrand and Barcode lookups all reuse it.
                pat = Rp.OpenRecordset("RefPart")
                pat.Index = "AAPI"

                ' This intermediate table gets exactly one row per request line, in request order.
                ' The second loop relies on that position to pair each request row with its
                ' result.
                Dim PartsDt As DataTable = New DataTable
                PartsDt.Columns.Add("Part", System.Type.GetType("System.String"))
                PartsDt.Columns.Add("RefPart", System.Type.GetType("System.String"))
                PartsDt.Columns.Add("PartNo", System.Type.GetType("System.String"))
                PartsDt.Columns.Add("Barcode", System.Type.GetType("System.String"))
                PartsDt.Columns.Add("Brand", System.Type.GetType("System.String"))
                PartsDt.Columns.Add("AAPI", System.Type.GetType("System.String"))
                PartsDt.Columns.Add("Descr", System.Type.GetType("System.String"))
                PartsDt.Columns.Add("AreaQty", System.Type.GetType("System.String"))
                PartsDt.Columns.Add("LocalQty", System.Type.GetType("System.Double"))
                PartsDt.Columns.Add("CustomerPrice", System.Type.GetType("System.Double"))
                PartsDt.Columns.Add("Price1", System.Type.GetType("System.Double"))
                PartsDt.Columns.Add("UID", System.Type.GetType("System.Double"))
                PartsDt.Columns.Add("RefUID", System.Type.GetType("System.Double"))

                Dim DataOk As Boolean = True
                For X = 0 To reqds.Tables("PartsRequestTable").Rows.Count - 1
                    ' All per-line results are reset so that nothing from the previous request
                    ' line leaks into this one.
                    DataOk = True
                    h = nds.Tables("PartsResponseTable").NewRow
                    part = ""
                    Refpart = ""
                    partuid = 0
                    RefUID = 0
                    RefPartDesc = ""
                    AreaQty = ""
                    Availability = 0
                    partListPrice = 0
                    AAPI = ""
                    partno = xTrim(reqds.Tables("PartsRequestTable").Rows(X)("partno"))
                    Brand = xTrim(reqds.Tables("PartsRequestTable").Rows(X)("brand"))
                    barcode = xTrim(reqds.Tables("PartsRequestTable").Rows(X)("barcode"))
                    If reqds.Tables("PartsRequestTable").Columns.Contains("AAPI") Then AAPI = xTrim(reqds.Tables("PartsRequestTable").Rows(X)("AAPI"))
                    OEM = ""
                    If reqds.Tables("PartsRequestTable").Columns.Contains("SKU") Then
                        ' SKU is used as an OEM key only when fnVal gives a positive value for it;
                        ' otherwise OEM stays empty and the OEM lookup is skipped.
                        If fnVal(reqds.Tables("PartsRequestTable").Rows(X)("SKU")) > 0 Then
                            OEM = xTrim(reqds.Tables("PartsRequestTable").Rows(X)("SKU"))
                        End If
                    End If

                    ' With Option Strict Off, a string compared as greater than "" is simply a
                    ' test for non-empty.
                    If xTrim(Brand) > "" Then
                        brd.Seek("=", xTrim(Brand))
                        If Not brd.NoMatch Then
                            ' A known brand marked not to display online blocks every lookup for
                            ' this line. The line still gets an empty row in PartsDt, so it is
                            ' answered with return code 1.
                            If brd.Fields("DisplayOnline").Value = False Then DataOk = False
                        End If
                    End If
                    If DataOk Then
                        If AAPI > "" Then
                            'some areas only send AAPI so we need the suppprod from prodalt
                            paa.Seek("=", AAPI)
                            If Not paa.NoMatch Then
                                Dim L1 As String
                                L1 = "Select a.SuppProd, a.SuppPart from product as P inner join ProdAlt as A "
                                L1 += "on p.part = a.suppprod "
                                ' Single quotes in the value are doubled so that the literal stays
                                ' intact inside the SQL string.
                                L1 = L1 + "where a.SuppCode ='#AAPI' and  a.SuppPart ='" & AAPI.Replace("'", "''") & "'"
                                st = Pa.OpenRecordset(L1)
                                If st.RecordCount > 0 Then
                                    st.MoveFirst()
                                    part = Trim(st.Fields("SuppProd").Value & "")
                                End If
                                st.Close()
                            End If
                        End If
                        ' Each fallback runs only while part is still empty, so the first
                        ' successful lookup wins in the order AAPI, barcode, part number plus
                        ' brand, OEM.
                        If part = "" And barcode > "" Then
                            pac.Seek("=", barcode)
                            If Not pac.NoMatch Then
                                part = Trim(pac.Fields("Part").Value & "")
                            End If
                        End If
                        If part = "" And partno > "" And Brand > "" Then
                            ' The Seek on the Part index rejects unknown part numbers cheaply. The
                            ' query then also requires that the product's brand matches the
                            ' requested brand.
                            pt.Seek("=", partno)
                            If Not pt.NoMatch Then
                                Dim s1 As String = "Select Part from Product where Part ='" & partno.Replace("'", "''") & "' and brand = '" & Brand.Replace("'", "''") & "'"
                                rf = Pa.OpenRecordset(s1)
                                If rf.RecordCount > 0 Then
                                    rf.MoveFirst()
                                    part = Trim(rf.Fields("Part").Value & "")
                                End If
                                rf.Close()
                            End If
                        End If
                        If part = "" And OEM > "" Then
                            'try oem vala
                            pat.Index = "OEM"
                            pat.Seek("=", OEM)
                            If Not pat.NoMatch Then
                                ' A barcode is tried only when it has more than 7 characters. When
                                ' it finds no product, or is too short, the reference row's OEM is
                                ' tried on the Product OEM index instead.
                                If Len(Trim(pat.Fields("BarCode").Value & "")) > 7 Then
                                    pac.Seek("=", Trim(pat.Fields("BarCode").Value & ""))
                                    If Not pac.NoMatch Then
                                        part = xTrim(pac.Fields("Part").Value)
                                    Else
                                        If Len(Trim(pat.Fields("OEM").Value & "")) > 0 Then
                                            pao.Seek("=", Trim(pat.Fields("OEM").Value & ""))
                                            If Not pao.NoMatch Then
                                                part = xTrim(pao.Fields("Part").Value)
                                            End If
                                        End If
                                    End If
                                Else
                                    If Len(Trim(pat.Fields("OEM").Value & "")) > 0 Then
                                        pao.Seek("=", Trim(pat.Fields("OEM").Value & ""))
                                        If Not pao.NoMatch Then
                                            part = xTrim(pao.Fields("Part").Value)
                                        End If
                                    End If
                                End If
                                ' When no local product matches, the reference row itself is kept
                                ' as the answer, with its price and zero availability.
                                If part = "" Then
                                    Refpart = xTrim(pat.Fields("Part").Value)
                                    RefPartDesc = Trim(pat.Fields("Desc").Value & "")
                                    RefUID = Val(pat.Fields("UID").Value & "")
                                    partListPrice = Val(pat.Fields("PriceA").Value & "")
                                    Availability = 0
                                End If


                            End If
                        End If

                        ' Every candidate part, whichever lookup produced it, is confirmed on the
                        ' Part index and its details are read from Product. If the confirmation
                        ' fails, part is cleared, so a stale code is never returned.
                        If part > "" Then
                            pt.Seek("=", part)
                            If Not pt.NoMatch Then
                                If part > "" Then
                                    part = Trim(pt.Fields("Part").Value & "")
                                    RefPartDesc = Trim(pt.Fields("Descr").Value & "")
                                    partuid = Val(pt.Fields("UID").Value & "")
                                    partListPrice = Val(pt.Fields("Price1").Value & "")
                                    ' When ShowStockOnHand is False the raw in-stock quantity is
                                    ' used. When it is True, customer and job order quantities are
                                    ' subtracted, so InStk 10, CustOrd 3 and JCOrd 2 give 5.
                                    If ShowStockOnHand = False Then
                                        Availability = Val(pt.Fields("InStkQty").Value & "")
                                    Else
                                        Availability = Val(pt.Fields("InStkQty").Value & "") - Val(pt.Fields("CustOrdQty").Value & "") - Val(pt.Fields("JCOrdQty").Value & "")

                                    End If
                                End If
                            Else
                                part = ""
                            End If
                        End If
                        ' The reference-file fallbacks run only when the option is on and no local
                        ' or OEM reference match exists. They are tried in the order AAPI, part
                        ' plus brand, barcode plus brand, and each one sets availability to 0.
                        If useRef Then
                            If part = "" And Refpart = "" And AAPI > "" Then
                                pat.Index = "AAPI"
                                pat.Seek("=", AAPI)
                                If Not pat.NoMatch Then
                                    Refpart = xTrim(pat.Fields("Part").Value)
                                    RefPartDesc = Trim(pat.Fields("Desc").Value & "")
                                    RefUID = Val(pat.Fields("UID").Value & "")
                                    partListPrice = Val(pat.Fields("PriceA").Value & "")
                                    Availability = 0
                                End If
                            End If

                            If part = "" And Refpart = "" And Brand > "" And partno > "" Then
                                pat.Index = "PartBrand"
                                pat.Seek("=", partno, Brand)
                                If Not pat.NoMatch Then
                                    Refpart = xTrim(pat.Fields("Part").Value)
                                    RefPartDesc = Trim(pat.Fields("Desc").Value & "")
                                    RefUID = Val(pat.Fields("UID").Value & "")
                                    partListPrice = Val(pat.Fields("PriceA").Value & "")
                                    Availability = 0
                                End If
                            End If
                            If part = "" And Refpart = "" And Brand > "" And barcode > "" Then
                                pat.Index = "Barcode"
                                pat.Seek("=", barcode)
                                If Not pat.NoMatch Then
                                    ' The Barcode index Seek only proves that the barcode exists.
                                    ' The query then also requires a brand match and takes the
                                    ' first matching row.
                                    Dim s1 As String = "Select UID,Part,Barcode,[Desc],PriceA from Refpart where Barcode ='" & barcode.Replace("'", "''") & "' and brand = '" & Brand.Replace("'", "''") & "'"
                                    Dim refp As DAO.Recordset = Rp.OpenRecordset(s1)
                                    If refp.RecordCount > 0 Then
                                        refp.MoveFirst()
                                        Refpart = xTrim(refp.Fields("Part").Value)
                                        RefPartDesc = Trim(refp.Fields("Desc").Value & "")
                                        RefUID = Val(refp.Fields("UID").Value & "")
                                        partListPrice = Val(refp.Fields("PriceA").Value & "")
                                        Availability = 0
                                    End If
                                    refp.Close()
                                End If
                            End If
                        End If
                        AreaQty = ""
                        If part > "" Then
                            ' Per-area quantities are built only when the Info record's CsgnYN
                            ' flag is set. The result is a comma-separated list of "Area quantity"
                            ' pairs ordered by area.
                            If inf.Fields("CsgnYN").Value = True Then ' area quantity
                                Cg = Pa.OpenRecordset("select Area, InStkQty, CustOrdQty, JCOrdQty from ProdCsgn where Part = '" & part.Replace("'", "''") & "' Order By Area")
                                If Cg.RecordCount > 0 Then
                                    Cg.MoveFirst()
                                    Dim AreaOnHand As Double = 0
                                    Do While Not Cg.EOF
                                        AreaOnHand = 0
                                        If AreaQty > "" Then
                                            AreaQty += ","
                                        End If
                                        If ShowStockOnHand Then
                                            AreaOnHand = Val(Cg.Fields("InStkQty").Value & "") - Val(Cg.Fields("CustOrdQty").Value & "") - Val(Cg.Fields("JCOrdQty").Value & "")
                                        Else
                                            AreaOnHand = Val(Cg.Fields("InStkQty").Value & "")
                                        End If
                                        ' Negative area quantities are reported as 0, so areas A
                                        ' with 5 and B with -2 give "A 5,B 0".
                                        If AreaOnHand < 0 Then AreaOnHand = 0
                                        AreaQty += Trim(Cg.Fields("Area").Value & "") & " " & CStr(AreaOnHand)
                                        Cg.MoveNext()
                                    Loop
                                End If
                                Cg.Close()
                            End If
                        End If
                    End If
                    Dim ndr As DataRow = PartsDt.NewRow()
                    ndr("PartNo") = partno
                    ndr("Part") = part
                    ndr("RefPart") = Refpart
                    ndr("UID") = partuid
                    ndr("RefUID") = RefUID
                    ndr("Brand") = Brand
                    ndr("Barcode") = barcode
                    ndr("AAPI") = AAPI
                    ndr("Descr") = RefPartDesc
                    ndr("AreaQty") = AreaQty
                    ndr("Price1") = partListPrice
                    ' Negative availability, for example when orders exceed stock, is clamped to 0
                    ' before it is stored.
                    If Availability < 0 Then Availability = 0
                    ndr("LocalQty") = Availability
                    PartsDt.Rows.Add(ndr)
                Next
                sAps.Start()
                ' Pricing routines report failure by returning a table whose name starts with "!".
                ' That name is rethrown so the Catch block returns it as the DataSet name.
                PartsDt = GetCustomerPricingDT(PartsDt, dbLcn, reqcust, False, True, False, "", False, "", False)
                If Mid(PartsDt.TableName, 1, 1) = "!" Then
                    Throw New Exception(PartsDt.TableName)
                End If
                sAps.Stop()

                sRef.Start()
                If useRef Then
                    ' Reference pricing is applied only when the reference option is on, after the
                    ' normal customer pricing.
                    PartsDt = GetCustomerRefPricingDT(PartsDt, dbLcn, reqcust)
                    If Mid(PartsDt.TableName, 1, 1) = "!" Then
                        Throw New Exception(PartsDt.TableName)
                    End If
                End If
                sRef.Stop()
                ' The second pass reads PartsDt.Rows(X) for request row X, so it assumes that the
                ' pricing routines kept every row in its original order.
                For X = 0 To reqds.Tables("PartsRequestTable").Rows.Count - 1
                    h = nds.Tables("PartsResponseTable").NewRow
                    h("Id") = reqds.Tables("PartsRequestTable").Rows(X)("id")
                    If PartsDt.Rows(X)("Part") > "" Or PartsDt.Rows(X)("RefPart") > "" Then
                        h("lineitemreturncode") = 0
                        ' A reference match takes priority: its UID is sent with a trailing "*"
                        ' (UID 123 becomes "123*"). If neither UID is positive, sku and PartNo
                        ' stay unset.
                        If Trim(PartsDt.Rows(X)("RefPart") & "") > "" And PartsDt.Rows(X)("RefUID") > 0 Then
                            h("sku") = PartsDt.Rows(X)("RefUID") & "*"
                            h("PartNo") = Trim(PartsDt.Rows(X)("RefPart") & "")
                        ElseIf Trim(PartsDt.Rows(X)("Part") & "") > "" And PartsDt.Rows(X)("UID") > 0 Then
                            h("sku") = PartsDt.Rows(X)("UID")
                            h("PartNo") = Trim(PartsDt.Rows(X)("Part") & "")
                        End If
                        h("Description") = Trim(PartsDt.Rows(X)("Descr") & "")
                        h("qohtype") = reqds.Tables("header").Rows(0)("qohtype")
                        ' With qohtype 0 only a flag is returned, relative to the quantity
                        ' required: LocalQty 5 with qtyreqd 3 gives 1, 3 gives 2, and 2 gives 0.
                        ' Local and total use the same value.
                        If reqds.Tables("header").Rows(0)("qohtype") = 0 Then
                            If Val(PartsDt.Rows(X)("LocalQty") & "") > Val(reqds.Tables("PartsRequestTable").Rows(X)("qtyreqd") & "") Then
                                h("qohlocal") = 1
                            ElseIf Val(PartsDt.Rows(X)("LocalQty") & "") = Val(reqds.Tables("PartsRequestTable").Rows(X)("qtyreqd") & "") Then
                                h("qohlocal") = 2
                            Else
                                h("qohlocal") = 0
                            End If
                            If Val(PartsDt.Rows(X)("LocalQty") & "") > Val(reqds.Tables("PartsRequestTable").Rows(X)("qtyreqd") & "") Then
                                h("qohtotal") = 1
                            ElseIf Val(PartsDt.Rows(X)("LocalQty") & "") = Val(reqds.Tables("PartsRequestTable").Rows(X)("qtyreqd") & "") Then
                                h("qohtotal") = 2
                            Else
                                h("qohtotal") = 0
                            End If
                        Else
                            ' For any other qohtype the actual local quantity is returned as both
                            ' the local and the total quantity.
                            h("qohlocal") = Val(PartsDt.Rows(X)("LocalQty") & "")
                            h("qohtotal") = Val(PartsDt.Rows(X)("LocalQty") & "")
                        End If
                        Dim listp As Double, nettp As Double, markup As Double
                        listp = Val(PartsDt.Rows(X)("Price1") & "")
                        nettp = Val(PartsDt.Rows(X)("CustomerPrice") & "")
                        ' A fixed 10 percent factor of 1.1 is applied. With GST-inclusive prices
                        ' the nett price is divided, so 110 becomes 100; otherwise the list price
                        ' is multiplied, so 100 becomes 110.
                        markup = 10
                        If pb.Fields("GSTIncPrice").Value = True Then
                            nettp /= (100 + markup) / 100
                        Else
                            listp *= (100 + markup) / 100
                        End If
                        ' Request type 0 returns only the list price. Any other type also returns
                        ' the nett price, and both are rounded to 0.01.
                        If reqds.Tables("header").Rows(0)("requesttype") = 0 Then
                            h("list") = Rounding(listp, 0.01)
                        Else
                            h("list") = Rounding(listp, 0.01)
                            h("nett") = Rounding(nettp, 0.01)
                        End If
                        h("AreaQty") = Trim(PartsDt.Rows(X)("AreaQty") & "")
                        h("minsell") = 1
                    Else
                        ' Lines with no local or reference match carry only Id and return code 1,
                        ' with no price or quantity fields.
                        h("lineitemreturncode") = 1
                    End If
                    nds.Tables("PartsResponseTable").Rows.Add(h)
                Next
                ' Recordsets are closed before their databases. This runs only on the success
                ' path; failures close through the Catch block.
                inf.Close()
                pb.Close()
                pt.Close()
                paa.Close()
                pac.Close()
                pao.Close()
                brd.Close()
                pat.Close()
                Pa.Close()
                Rp.Close()
            Else
                h = dt.NewRow
                h("responseid") = 1
                h("responsestatus") = 0
                nds.Tables("ResponseTable").Rows.Add(h)
            End If
            ' Response logging mirrors request logging and is also best effort.
            Try
                If File.Exists(ResponseFile) Then
                    ResFile = RespFileDir & "/Resp_" & strLogXml
                    If File.Exists(ResFile) Then
                        ResFile = ResFile.Replace(".xml", "_" & Now.Ticks & ".xml")
                    End If
                    nds.WriteXml(ResFile)
                End If
            Catch ex As Exception
            End Try
            Try
                Dim perfstr As String, pbsperfrec As String, elapsedtime As String, reqHeader As String
                pbsperfrec = ""
                reqHeader = ""
                ' Elapsed time is written in seconds, so 1234 ms is recorded as 1.234.
                elapsedtime = (s.ElapsedMilliseconds / 1000).ToString("0.##0")
                perfstr = Now.ToString("dd/MMM/yy HH:mm:ss") & ", " & elapsedtime & ", OWS, availabilityrequest, " & reqHeader & ", " & pbsperfrec
                ' Performance logging errors are swallowed so that they never turn a completed
                ' response into a failure.
                updatePBSPerfLog(AppDomain.CurrentDomain.BaseDirectory & "PbsPerf.Log", perfstr)
            Catch ex As Exception
            End Try
            s.Stop()
            ' dsThreadResult is set only on success. The Catch path returns its DataSet without
            ' storing it there.
            dsThreadResult = nds
            Return nds
        Catch ex As Exception
            ' Closing each database also closes any recordsets still open on it.
            CloseQuietly(Rp, Pa)
            ' Callers detect failure through DataSetName. The tables may already hold rows added
            ' before the exception.
            nds.DataSetName = ex.Message
            Return nds
        End Try
    End Function


End Class
