' Builds the text payloads a client uses to browse product and customer records in the SQL
' database. Each read method first applies any pending update passed in dxUpdate. It then opens
' the shared sqldb connection and reads one page of master rows chosen by the navigate mode. The
' first and last key on that page become an exact match or a range for the related tables, so the
' detail rows for the whole page come back in one pass. Each table is turned into a section by
' CreateDXFromDataTable, and the sections are joined with "~~" in a fixed order that the caller
' reads by position; any failure closes the connection, is logged, and comes back as "!" followed
' by the message.
Imports System.IO
Imports GemBox.Spreadsheet
Imports System.Data.SqlClient

Partial Public Class WelriNia

    ''' <summary>
    ''' Doubles each single quote so a value can sit inside a quoted SQL literal, e.g. AB'C becomes
    ''' AB''C. Appending "" first turns Nothing into an empty string, so Replace still has a string
    ''' to work on.
    ''' </summary>
    Private Shared Function SqlText(ByVal value As String) As String
        Return (value & "").Replace("'", "''")
    End Function

#Region "Class Functions"

    ''' <summary>
    ''' Returns one page of products and their related rows as a "~~"-joined string. navigate picks
    ''' the page: 0 is the exact part, 1 the first bufferRecords parts, 2 the parts before part, 3
    ''' the parts after it, and 4 the last parts. filterSQL is applied in modes 1 to 4 only.
    ''' </summary>
    Friend Function GetProductDataSQLDX(ByVal productcontrolfields As String, ByVal part As String, ByVal navigate As Integer, _
                                      ByVal bufferRecords As Integer, ByVal DBLocation As String, ByVal db As String, _
                                      ByVal Area As String, ByVal ProdAlt As Boolean, ByVal ProdCsgn As Boolean, ByVal ProdGrph As Boolean, _
                                      ByVal dxUpdate As String, ByVal dxTable As String, Optional ByVal filterSQL As String = "") As String

        Dim sw As New Stopwatch
        sw.Start()
        Dim result As String
        ' A pending edit is written before the read, so the page returned already reflects it. Any
        ' result other than "Success" is handed back unchanged and nothing is read.
        If dxUpdate > "" Then
            Dim resultDXUpdate = UpdateProductPDX(dxUpdate, dxTable, DBLocation, db)
            If resultDXUpdate <> "Success" Then
                result = resultDXUpdate
                Return result
            End If
        End If

        Dim pbsdate As DateTime
        Dim ProdID As String = ""
        Dim CasingWarehouse As String
        Dim CasingModuleYN As Boolean
        Dim PICObj As String = ""
        Dim CUIObj As String = ""
        Dim sql As String
        Dim PracticalDefDX, ControlsDX, PrimaryFirstDX, Primary0DX, PrimaryLastDX, ProductsDX, ProdAltDX, ProdCsgnDX, ProdGrphDX, ProdLcnDX, ProdPackDX As String
        Dim CmdPrac, CmdPrac10 As String
        Dim OLE As Boolean = False
        Dim ProdGrphFirstObj As String = ""
        Dim ProdGrphLastObj As String = ""
        Dim CsgnSpecfile As String
        Dim Specfile As String
        Dim SpecFileListDX As String = ""
        Dim KitBlockDX As String = ""
        Dim I As Integer = 0

        Dim KitFullControls As Integer = 0
        Dim KitPartControls As Integer = 0
        Dim KitJCOrders As Integer = 0
        Dim KitBlocks As String = ""
        Dim CurrentBuildNumber As Integer = 0

        Dim part1 As String = ""

        ' A buffer of 0 is raised to 1 so the top clause below does not ask for zero rows.
        If bufferRecords = 0 Then bufferRecords = 1

        ' The placeholder expands to the full product column list. The spaces put around it keep
        ' it apart from any columns the caller wrote next to it.
        If InStr(productcontrolfields, "[productcontrolfields]") > 0 Then
            Dim prodcontrolfields As String
            prodcontrolfields = "uid,part,picturefile,descr,barcode,oem, grpcode,subgroup,prefsupp,prefsupp2,location,codefield,deposit,category,taxcode,packsize"
            prodcontrolfields += ",unitqty,unitsale,weight,volume,price1,price2,price3,price4,price5,price6,currcost,lastcost,avecost,pricelvl,markup,duty,notes"
            prodcontrolfields += ",prostdate,profindate,futstartdt,labprint,labprice,labretail,active,zerostock,kitmanual,romanual,tag,fixprice,pricelist"
            prodcontrolfields += ",sample,instkqty,instkval,minlvlqty,minlvlval,maxlvlqty,maxlvlval,custordqty,custordval,suppordqty,suppordval,bkordqty"
            prodcontrolfields += ",bkordval,jcordqty,jcordval,salqtymtd,salvalmtd,salqtyytd,salvalytd,salqtyly,salvally,purqtymtd,purvalmtd,purqtyytd"
            prodcontrolfields += ",purvalytd,purqtyly,purvally,pftvalmtd,pftvalytd,pftvally,useqtymtd,useqtyytd,fsaledate,lsaledate,fpurdate,lpurdate"
            prodcontrolfields += ",promo1,promo2,promo3,promo4,promo5,promo6,future1,future2,future3,future4,future5,future6,pqty1,pqty2,pqty3,pqty4,pqty5,pqty6"
            prodcontrolfields += ",pftpcly, pftpcytd, pftpcmtd, useqtyly, supporddate,specfile"
            prodcontrolfields += ",brand,dgcode,labline1,labline2,labline3,labline4,specs1,specs2,specs3,core,pricefretail,status,air,sea,unitpurch,weburl,suppcsgnqty,custcsgnqty"
            productcontrolfields = productcontrolfields.Replace("[productcontrolfields]", " " & prodcontrolfields & " ")
        End If

        Dim DT As New DataTable
        Dim DT1 As New DataTable
        Dim DTKit As New DataTable
        Dim DTPbo As New DataTable
        Dim DTProdAlt As New DataTable
        Dim DTProdCsgn As New DataTable
        Dim DTProdGrph As New DataTable
        Dim DTProdLcn As New DataTable
        Dim DTProdPack As New DataTable

        Dim CmdText As String = ""
        Dim CmdProduct As String = ""
        Dim CmdProdAlt As String = ""
        Dim CmdProdCsgn As String = ""
        Dim CmdProdGrph As String = ""
        Dim CmdProdLcn As String = ""
        Dim CmdProdPack As String = ""
        Try
            sqldb.open(DBLocation, "")
            ' Info and BusInfo are cross-joined and only the first row is read, so each setting
            ' here comes from that row.
            DT = sqldb.getData("Select PbsDate,CsgnWH,CsgnYN,BOSystem,Activated999 from Info,BusInfo", "").Tables(0)
            pbsdate = DT.Rows(0)("PbsDate")
            CasingModuleYN = DT.Rows(0)("CsgnYN")
            ' Activated999, together with PBS.isOLEDB, later chooses which schema the job-card
            ' total reads Stktrans from.
            Dim BuInt As Boolean = DT.Rows(0)("Activated999")
            ProdID = Trim(DT.Rows(0)("CsgnWH") & "")
            If CasingModuleYN = False Then ProdCsgn = False

            ' filterSQL is added as an extra where condition after " and ", so it must be a
            ' complete predicate. It is inserted as written, without SqlText.
            If filterSQL > "" Then filterSQL = " and " & filterSQL & " "
            ' Modes 2 and 4 sort descending, so on those pages the first row holds the highest
            ' part. Modes 1 and 4 start from parts greater than '.', which leaves out any part
            ' that sorts at or below that character.
            If navigate = 0 Then CmdProduct = "Select " & productcontrolfields & " from product where part= '" & SqlText(part) & "'"
            If navigate = 1 Then CmdProduct = "select top " + Str(bufferRecords) & " " & productcontrolfields & " from product where part > '.'" & filterSQL & " order by part ASC"
            If navigate = 2 Then CmdProduct = "select top " + Str(bufferRecords) & " " & productcontrolfields & " from product  where part < '" & SqlText(part) & "'" & filterSQL & " order by part DESC"
            If navigate = 3 Then CmdProduct = "select top " + Str(bufferRecords) & " " & productcontrolfields & " from product where part > '" & SqlText(part) & "'" & filterSQL & " order by part ASC"
            If navigate = 4 Then CmdProduct = "select top " + Str(bufferRecords) & " " & productcontrolfields & " from product where part >'.'" & filterSQL & " order by part DESC"
            CmdText = CmdProduct
            Dim ds = sqldb.getData(CmdText, "")
            ' sqldb.getData reports failure through a DataSetName starting with "!". That name is
            ' raised as an exception here, so the catch below logs it and returns it.
            If Mid(ds.DataSetName, 1, 1) = "!" Then Throw New System.Exception(ds.DataSetName)
            DT1 = ds.Tables(0)
            ProductsDX = CreateDXFromDataTable(DT1, 0)
            Dim tPart As String = ""
            Dim lPart As String = ""
            Specfile = ""
            ' tPart and lPart are the first and last parts of the page in the order returned, so
            ' on descending pages tPart is the higher one. The spec file comes from the first row
            ' only. Both keys stay empty when no product matches, and then every detail query is
            ' skipped.
            If DT1.Rows.Count > 0 Then
                tPart = DT1.Rows(0)("Part")
                lPart = DT1.Rows(DT1.Rows.Count - 1)("Part")
                Specfile = DT1.Rows(0)("specFile") & ""
            End If
            Dim tPartSql As String = SqlText(tPart)
            Dim lPartSql As String = SqlText(lPart)

            If tPart > "" Then
                Dim AltStr As String
                AltStr = "uid, suppprod, suppcode, supppart, active, suppbcode, suppfob, suppcost, refprice, suppdate,suppinv,suppfutcost,suppfutdate"
                ' The comparisons use UCase, so letter case does not change which branch runs.
                ' Equal keys, as on a one-product page, give an exact match. Otherwise the two
                ' keys bound an inclusive range, swapped when the page came back descending. For
                ' example, navigate 2 from M100 that returns M099 then M050 gives tPart M099 and
                ' lPart M050, so the range is M050 to M099.
                If UCase(lPart) = UCase(tPart) Then
                    CmdProdAlt = "Select " & AltStr & " from ProdAlt where SuppProd = '" & tPartSql & "' ORDER BY SuppDate Desc, SuppCode DESC"
                ElseIf UCase(lPart) >= UCase(tPart) Then
                    CmdProdAlt = "Select " & AltStr & " from ProdAlt where SuppProd >= '" & tPartSql & "' and SuppProd <= '" & lPartSql & "' ORDER BY SuppDate Desc, SuppCode DESC"
                Else
                    CmdProdAlt = "Select " & AltStr & " from ProdAlt where SuppProd >= '" & lPartSql & "' and SuppProd <= '" & tPartSql & "' ORDER BY SuppDate Desc, SuppCode DESC"
                End If
                CmdPrac = CmdProdAlt

                'ProdCsgn
                CmdText = "uid, area, part,  location, instkqty, instkval, minlvlqty, minlvlval, maxlvlqty, maxlvlval, custordqty, custordval,"
                CmdText &= "jcordqty, jcordval, suppordqty, suppordval, bkordqty, bkordval, fpurdate, lpurdate, fsaledate, lsaledate,"
                CmdText &= "salqtymtd, salqtyytd, salqtyly,  purqtymtd, purqtyytd, purqtyly, useqtymtd, useqtyytd, openqty,"
                CmdText &= "salvalmtd, salvalytd, salvally, purvalmtd, purvalytd, purvally, pftvalmtd, pftvalytd, pftvally,"
                CmdText &= "lastcost, avecost, salqtym1, salqtym2, salqtym3, avesale, ave3month, ave6month, ave9month, ave12month,"
                CmdText &= "pftpcly, pftpcytd, pftpcmtd, useqtyly, supporddate,"
                CmdText &= "suppcsgnqty,custcsgnqty"
                If UCase(lPart) = UCase(tPart) Then
                    CmdProdCsgn = "Select " & CmdText & " from ProdCsgn where Part = '" & tPartSql & "'"
                    ' The area filter is added only when Area is non-blank and is not ALL in any
                    ' letter case. Otherwise consignment rows for every area of those parts are
                    ' returned.
                    If UCase(Trim(Area)) <> "ALL" And Trim(Area) > "" Then
                        CmdProdCsgn &= " and Area ='" & SqlText(Trim(Area)) & "'"
                    End If
                ElseIf UCase(lPart) >= UCase(tPart) Then
                    CmdProdCsgn = "Select " & CmdText & " from ProdCsgn where Part >= '" & tPartSql & "' and Part <= '" & lPartSql & "'"
                    If UCase(Trim(Area)) <> "ALL" And Trim(Area) > "" Then
                        CmdProdCsgn &= " and Area ='" & SqlText(Trim(Area)) & "'"
                    End If
                Else
                    CmdProdCsgn = "Select " & CmdText & " from ProdCsgn where Part >= '" & lPartSql & "' and Part <= '" & tPartSql & "'"
                    If UCase(Trim(Area)) <> "ALL" And Trim(Area) > "" Then
                        CmdProdCsgn &= " and Area ='" & SqlText(Trim(Area)) & "'"
                    End If
                End If
                ' The order clause is added after whichever branch ran, so each branch has to
                ' leave a complete where clause behind it.
                CmdProdCsgn &= " order By Part, Area"
                CmdPrac10 = CmdProdCsgn


                'ProdGrph
                If Trim(Area) > "" And Trim(Area) <> "ALL" Then
                    ' With a specific area, the monthly history comes from CsgnGrph and includes
                    ' the area column. Without one, the else branch reads ProdGrph, whose selected
                    ' columns have no area.
                    If UCase(lPart) = UCase(tPart) Then
                        CmdText = "part, area, year, month, salesqty, salesval, purchqty, purchval, profitval, instkqty, instkval, usageqty "
                        CmdProdGrph = "Select " & CmdText & " from CsgnGrph where Part = '" & tPartSql & "'"
                        If UCase(Trim(Area)) <> "ALL" And Trim(Area) > "" Then
                            CmdProdGrph &= " and Area ='" & SqlText(Trim(Area)) & "'"
                        End If
                    ElseIf UCase(lPart) >= UCase(tPart) Then
                        CmdText = "part, area, year, month, salesqty, salesval, purchqty, purchval, profitval, instkqty, instkval, usageqty "
                        CmdProdGrph = "Select " & CmdText & " from CsgnGrph where Part >= '" & tPartSql & "' and Part <= '" & lPartSql & "'"
                        If UCase(Trim(Area)) <> "ALL" And Trim(Area) > "" Then
                            CmdProdGrph &= " and Area ='" & SqlText(Trim(Area)) & "'"
                        End If
                    Else
                        CmdText = "part, area, year, month, salesqty, salesval, purchqty, purchval, profitval, instkqty, instkval, usageqty "
                        CmdProdGrph = "Select " & CmdText & " from CsgnGrph where Part >= '" & lPartSql & "' and Part <= '" & tPartSql & "'"
                        If UCase(Trim(Area)) <> "ALL" Then
                            CmdProdGrph &= " and Area ='" & SqlText(Trim(Area)) & "'"
                        End If
                    End If
                    ' History is limited by year only. For example, a PbsDate in year Y keeps
                    ' every row from year Y-2 onward, with the newest month first within each
                    ' part.
                    CmdProdGrph &= " and Year >= " + Trim(CStr(Year(pbsdate) - 2))
                    CmdProdGrph &= " Order By Part ASC,Year DESC, Month DESC"
                Else
                    CmdText = "part, year, month, salesqty, salesval, purchqty, purchval, profitval, instkqty, instkval, usageqty "
                    If UCase(lPart) = UCase(tPart) Then
                        CmdProdGrph = "Select " & CmdText & " from ProdGrph where Part = '" & tPartSql & "'"
                    ElseIf UCase(lPart) >= UCase(tPart) Then
                        CmdProdGrph = "Select " & CmdText & " from ProdGrph where Part >= '" & tPartSql & "' and Part <= '" & lPartSql & "'"
                    Else
                        CmdProdGrph = "Select " & CmdText & " from ProdGrph where Part >= '" & lPartSql & "' and Part <= '" & tPartSql & "'"
                    End If
                    CmdProdGrph &= " and Year >= " + Trim(CStr(Year(pbsdate) - 2))
                    CmdProdGrph &= " Order By Part ASC,Year DESC, Month DESC"
                End If

                'ProdLcn
                CmdText = "uid, part, csgnarea, location, instkqty, lastupdated"
                ' Locations use the same first-to-last part bounds and are ordered by part, then
                ' location.
                If UCase(lPart) = UCase(tPart) Then
                    CmdProdLcn = "Select " & CmdText & " from ProdLcn where Part = '" & tPartSql & "' order By Part, Location"
                ElseIf UCase(lPart) >= UCase(tPart) Then
                    CmdProdLcn = "Select " & CmdText & " from ProdLcn where Part >= '" & tPartSql & "' and Part <= '" & lPartSql & "' order By Part, Location"
                Else
                    CmdProdLcn = "Select " & CmdText & " from ProdLcn where Part >= '" & lPartSql & "' and Part <= '" & tPartSql & "' order By Part, Location"
                End If

                'Specfiles of the Products
                Dim duplicateFileList As String = tPart
                ' The file lookup is given only the first part on the page. The spec file name
                ' follows it after a comma when one is set.
                If Specfile > "" Then duplicateFileList = tPart & "," & Specfile
                SpecFileListDX = GetFileListDX(AppDomain.CurrentDomain.BaseDirectory & "\Product", duplicateFileList, True, False)

                'ProdPack
                CmdText = "uid,part"
                CmdText &= ",unitqty,unitbarcode,unitlength,unitwidth,unitheight,unitweight,unitvolume,unitm2,unitpack"
                CmdText &= ",innerqty,innerbarcode,innerlength,innerwidth,innerheight,innerweight,innervolume,innerm2,innerpack"
                CmdText &= ",outerqty,outerbarcode,outerlength,outerwidth,outerheight,outerweight,outervolume,outerm2,outerpack"
                CmdText &= ",layerqty,layerbarcode,layerlength,layerwidth,layerheight,layerweight,layervolume,layerm2,layerpack"
                CmdText &= ",palletqty,palletbarcode,palletlength,palletwidth,palletheight,palletweight,palletvolume,palletm2,palletpack"
                CmdText &= ",packingnote"
                ' Packing rows follow the same three-way bounds test as the other detail tables,
                ' so they cover the same parts.
                If UCase(lPart) = UCase(tPart) Then
                    CmdProdPack = "Select " & CmdText & " from ProdPack where Part = '" & tPartSql & "' order By Part"
                ElseIf UCase(lPart) >= UCase(tPart) Then
                    CmdProdPack = "Select " & CmdText & " from ProdPack where Part >= '" & tPartSql & "' and Part <= '" & lPartSql & "' order By Part"
                Else
                    CmdProdPack = "Select " & CmdText & " from ProdPack where Part >= '" & lPartSql & "' and Part <= '" & tPartSql & "' order By Part"
                    CmdProdPack = "Select " & CmdText & " from ProdPack where Part >= '" & lPartSql & "' and Part <= '" & tPartSql & "' order By Part"
                End If


                ' Primary File Command, gets all the records from all the tables
                Dim output = CmdProdAlt & "~~" & CmdProdCsgn & "~~" & CmdProdGrph & "~~" & CmdProdLcn & "~~" & CmdProdPack
                ' All five detail queries go to sqldb.getData in one call, separated by "~~". The
                ' tables are then read back by position, so this order must match Tables(0) to
                ' Tables(4) below.
                Dim ds1 = sqldb.getData(output, "")
                If Mid(ds1.DataSetName, 1, 1) = "!" Then Throw New System.Exception(ds1.DataSetName)
                DTProdAlt = ds1.Tables(0)
                ProdAltDX = CreateDXFromDataTable(DTProdAlt, 0)
                DTProdCsgn = ds1.Tables(1)
                ProdCsgnDX = CreateDXFromDataTable(DTProdCsgn, 0)
                DTProdGrph = ds1.Tables(2)
                ProdGrphDX = CreateDXFromDataTable(DTProdGrph, 0)
                DTProdLcn = ds1.Tables(3)
                ProdLcnDX = CreateDXFromDataTable(DTProdLcn, 0)
                DTProdPack = ds1.Tables(4)
                ProdPackDX = CreateDXFromDataTable(DTProdPack, 0)
            End If

            If tPart > "" Then
                ' Kit and job-card totals are gathered only for a one-product page, because each
                ' of these queries matches tPart exactly.
                If UCase(lPart) = UCase(tPart) Then
                    Dim CsgnSpecfiles As String
                    CsgnSpecfiles = "1~_KitComponents~_KitCommonality~_KitJCOrders"
                    Dim CompKitCount As Integer = 0
                    Dim AssyKitCount As Integer = 0
                    Dim JCOrdCount As Integer = 0
                    CmdProduct = "Select count(*) from Kit where KitCode = '" & tPartSql & "'"
                    Dim dt2 = sqldb.getData(CmdProduct, "").Tables(0)
                    CompKitCount = Val(dt2.Rows(0)(0) & "")
                    CmdProduct = "Select count(*) from Kit where KitPart = '" & tPartSql & "'"
                    dt2 = sqldb.getData(CmdProduct, "").Tables(0)
                    AssyKitCount = Val(dt2.Rows(0)(0) & "")
                    ' With Activated999 set on an OLE DB connection, Stktrans is read from the pbo
                    ' schema. In every other case it is read from pbs.
                    If BuInt And PBS.isOLEDB Then
                        CmdProduct = "Select sum(ord) from pbo.Stktrans where ID like 'JC*' and Part = '" & tPartSql & "' and (Status ='B' or Status ='K') and ord>0"
                    Else
                        CmdProduct = "Select sum(ord) from pbs.Stktrans where ID like 'JC*' and Part = '" & tPartSql & "' and (Status ='B' or Status ='K') and ord>0"
                    End If
                    dt2 = sqldb.getData(CmdProduct, "").Tables(0)
                    ' A sum over no matching rows is Null in SQL, so appending "" before Val turns
                    ' the job-card total into 0.
                    JCOrdCount = Val(dt2.Rows(0)(0) & "")
                    ' The kit block is "~|" followed by four "~_"-separated fields: a leading 0,
                    ' then the three totals. For example, 2 KitCode matches, 1 KitPart match and
                    ' an ordered quantity of 5 give "~|0~_2~_1~_5".
                    KitBlockDX &= "~|"
                    KitBlockDX = KitBlockDX & "0~_" & Trim(Str(CompKitCount)) & "~_" & Trim(Str(AssyKitCount)) & "~_" & Trim(Str(JCOrdCount))
                End If
            End If

            ' The connection is closed here, before the result is assembled, because no further
            ' queries follow.
            sqldb.close()
            ' The eight sections are products, suppliers, consignment, history, locations, the
            ' spec file list, packing and the kit block. On an empty page the detail strings were
            ' never set. VB concatenation treats them as empty, so the caller still gets eight
            ' sections.
            result = ProductsDX & "~~" & ProdAltDX & "~~" & ProdCsgnDX & "~~" & ProdGrphDX & "~~" & ProdLcnDX & "~~" & SpecFileListDX & "~~" & ProdPackDX & "~~" & KitBlockDX
            sw.Stop()

        Catch ex As System.Exception
            ' The connection is closed on failure too, and the error is logged with the class and
            ' method name. The "!" prefix matches the failure test used on getData above.
            PBS.LogError(Me.GetType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message)
            sqldb.close()
            Dim err As String = "!" & ex.Message
            Return err
        End Try
        Return result

    End Function

    ''' <summary>
    ''' Returns one page of customers and their related rows as a "~~"-joined string, using the same
    ''' navigate modes as the product reader. Mode 4 here takes the last customers with no lower
    ''' bound on the code.
    ''' </summary>
    Friend Function GetCustomerDataSQLDX(ByVal customercontrolfields As String, ByVal custcode As String, ByVal navigate As Integer, _
                                        ByVal bufferRecords As Integer, ByVal DBLocation As String, ByVal db As String, _
                                        ByVal dxUpdate As String, ByVal dxTable As String) As String

        Dim sw As New Stopwatch
        sw.Start()
        Dim result As String
        If dxUpdate > "" Then
            ' Pending customer edits go through UpdatePBSDataSQLDX. The read stops unless that
            ' call returns "Success", and its result is returned unchanged.
            Dim resultDXUpdate = UpdatePBSDataSQLDX(dxUpdate, dxTable, DBLocation)
            If resultDXUpdate <> "Success" Then
                result = resultDXUpdate
                Return result
            End If
        End If

        Dim pbsdate As DateTime
        Dim CasingWarehouse As String
        Dim sql As String
        Dim ControlsDX, PrimaryFirstDX, Primary0DX, PrimaryLastDX, CustGrphDX, CustPrceDX, SpecFileListDX, UserListDX, ContactListDX, VehicleListDX, PolUsersDX As String
        Dim Specfile As String

        Dim DT As New DataTable
        Dim DT1 As New DataTable
        Dim DTCustGrph As New DataTable
        Dim DTCustPrce As New DataTable
        Dim DTContact As New DataTable
        Dim DTVehicle As New DataTable
        Dim DTPolUsers As New DataTable

        Dim CmdText As String = ""
        Dim CmdCustomer As String = ""
        Dim CmdCustGrph As String = ""
        Dim CmdCustPrce As String = ""
        Dim CmdPolUsers As String = ""

        ' The replacements run in order, so both ^ and & end up as ^, and < becomes a backquote.
        ' For example, A&B<C becomes A^B`C, and the code is matched in that form.
        custcode = custcode.Replace("^", "&").Replace("&", "^").Replace("<", "`")

        'Build Customer master field controls list
        Dim bodyControl1 As String
        ' The placeholder expands to the full customer column list, padded with spaces as in the
        ' product reader.
        If InStr(customercontrolfields, "[customercontrolfields]") > 0 Then
            bodyControl1 = "uid, custcode,billto,name,address1,address2,address3,pcode,notes,phone,mobile,fax,contact1,contact2,priceas,internet,salesman"
            bodyControl1 &= ",rptcode,mktcode,area,cycle,commrate,pricelvl,courier,frtrate,delad1,delad2,delad3,delpcode,budget,crdlmt,terms,cashdisc"
            bodyControl1 &= ",days,rebate,fee,id,glcode,bank,branch,drawer,bkord,requireordernumber,nofreight,financed,active,chkcredit,gstexempt"
            bodyControl1 &= ",current,thirtydays,sixtydays,ninetydays,total,future,openbal,lastpddate,lastpdamt,salvalmtd,pftvalmtd,salvalytd,pftvalytd,salvally,pftvally"
            bodyControl1 &= ",avesale,pftpcmtd,fsale,pftpcytd,lsale,pftpcly,recmtd,recytd, abn, acctno, bsbno, posdktonly, posinvonly, emailstmtyn, emailinvoiceyn"
            bodyControl1 &= ", nopromo, pricedisk, overridef8, primarysupplierpricef, priceas2, nostatement, pricelastinvoiced,specfile"
            customercontrolfields = customercontrolfields.Replace("[customercontrolfields]", " " & bodyControl1 & " ")
        End If

        Dim CustomerDX1, CustomerDX2, CustomerDX3, CustomerDX4 As String
        Dim tempCust As String
        Dim tCustCode As String
        Dim lCustCode As String
        Dim CmdPrac, CmdPrac10 As String
        Dim OLE As Boolean = False
        Dim CustGrphFirstObj As String = ""
        Dim CustGrphLastObj As String = ""
        Dim pos As Integer

        Dim PolUsersCount As String
        Dim ContactsDX As String
        Dim VehicleDX As String
        Dim CustFieldFile As String = ""
        Dim ImportMapping As String = ""
        Dim CsvDelimit As String = ""
        Dim CustPart As String = ""
        Dim CpImportDate As Date

        Try
            sqldb.open(DBLocation, "")
            ' Only PbsDate from this row is used below, where it limits the history years.
            DT = sqldb.getData("Select PbsDate,CsgnWH,CsgnYN,BOSystem from Info", "").Tables(0)
            pbsdate = DT.Rows(0)("PbsDate")
            Dim CommandWhere As String = ""

            If navigate = 0 Then CmdCustomer = "select " & customercontrolfields & " from customer where custcode= '" & SqlText(custcode) & "'"
            If navigate = 1 Then CmdCustomer = "select top " + Str(bufferRecords) & " " & customercontrolfields & " from customer where custcode> '.' order by custcode ASC"
            If navigate = 2 Then CmdCustomer = "select top " + Str(bufferRecords) & " " & customercontrolfields & " from customer where custcode  < '" & SqlText(custcode) & "'  order by custcode DESC"
            If navigate = 3 Then CmdCustomer = "select top " + Str(bufferRecords) & " " & customercontrolfields & " from customer where custcode > '" & SqlText(custcode) & "' order by custcode ASC"
            If navigate = 4 Then CmdCustomer = "select top " + Str(bufferRecords) & " " & customercontrolfields & " from customer order by custcode DESC"
            DT1 = sqldb.getData(CmdCustomer, "").Tables(0)
            CustomerDX1 = CreateDXFromDataTable(DT1, 0)

            ' Specfile of the Customer
            Dim tCust As String = ""
            ' tCust and lCust are the first and last customer codes of the page in the order
            ' returned. They stay empty when no row comes back.
            Dim lCust As String = ""
            Specfile = ""
            If DT1.Rows.Count > 0 Then
                tCust = DT1.Rows(0)("CustCode")
                lCust = DT1.Rows(DT1.Rows.Count - 1)("CustCode")
                Specfile = Trim(DT1.Rows(0)("Specfile") & "")
            End If
            Dim tCustSql As String = SqlText(tCust)
            Dim lCustSql As String = SqlText(lCust)

            If tCust > "" Then

                'Custgrph
                CmdText = "custcode, year, month, salesval, profitval, rcptval, balance,trans "
                ' The same three-way test as for products turns the first and last codes into an
                ' exact match or an inclusive range. The bounds are swapped for descending pages.
                If UCase(lCust) = UCase(tCust) Then
                    CmdCustGrph = "Select " & CmdText & " from CustGrph where CustCode = '" & tCustSql & "'"
                ElseIf UCase(lCust) >= UCase(tCust) Then
                    CmdCustGrph = "Select " & CmdText & " from CustGrph where CustCode >= '" & tCustSql & "' and CustCode <= '" & lCustSql & "'"
                Else
                    CmdCustGrph = "Select " & CmdText & " from CustGrph where CustCode >= '" & lCustSql & "' and CustCode <= '" & tCustSql & "'"
                End If
                ' Monthly history keeps the year of PbsDate and the two years before it, newest
                ' month first for each customer.
                CmdCustGrph &= " and Year >= " + Trim(CStr(Year(pbsdate) - 2))
                CmdCustGrph &= " Order By CustCode,Year DESC,Month DESC"
                DTCustGrph = sqldb.getData(CmdCustGrph, "").Tables(0)
                CustomerDX2 = CreateDXFromDataTable(DTCustGrph, 0)

                'Custprce
                CmdText = "uid, custcode, part, [group] ,subgroup, price, disc, grpprice, qtyprice, custpart, startdate, enddate,refprice "
                ' Price matrix rows for the page are ordered by customer, part, then group.
                ' [Group] is bracketed because GROUP is an SQL keyword.
                If UCase(lCust) = UCase(tCust) Then
                    CmdCustPrce = "Select " & CmdText & " from CustPrce where CustCode = '" & tCustSql & "'"
                ElseIf UCase(lCust) >= UCase(tCust) Then
                    CmdCustPrce = "Select " & CmdText & " from CustPrce where CustCode >= '" & tCustSql & "' and CustCode <= '" & lCustSql & "'"
                Else
                    CmdCustPrce = "Select " & CmdText & " from CustPrce where CustCode >= '" & lCustSql & "' and CustCode <= '" & tCustSql & "'"
                End If
                CmdCustPrce &= " Order By CustCode,Part, [Group]"
                DTCustPrce = sqldb.getData(CmdCustPrce, "").Tables(0)
                CustomerDX3 = CreateDXFromDataTable(DTCustPrce, 0)

                'Contacts
                CmdCustPrce = "Select count(*) as contactsCount from Contacts where CustCode >= '" & If(UCase(lCust) >= UCase(tCust), tCustSql, lCustSql) & "' and CustCode <= '" & If(UCase(lCust) >= UCase(tCust), lCustSql, tCustSql) & "'"
                ' The contact count above, and the vehicle and policy user counts after it, use If
                ' to put the lower code first and the higher code second. One count then covers
                ' the whole page whichever way it was sorted. Each gives a single total for the
                ' page, not a total per customer.
                DTContact = sqldb.getData(CmdCustPrce, "").Tables(0)
                ContactsDX = CreateDXFromDataTable(DTContact, 0)

                CmdCustPrce = "Select count(*) as vehicleCount from Vehicle where BillTo >= '" & If(UCase(lCust) >= UCase(tCust), tCustSql, lCustSql) & "' and BillTo <= '" & If(UCase(lCust) >= UCase(tCust), lCustSql, tCustSql) & "'"
                DTVehicle = sqldb.getData(CmdCustPrce, "").Tables(0)
                VehicleDX = CreateDXFromDataTable(DTVehicle, 0)

            End If

            ' This count sits outside the block above, so it also runs when no customer row came
            ' back.
            CmdCustPrce = "Select count(*) as polUsersCount from PolUsers where CustCode >= '" & If(UCase(lCust) >= UCase(tCust), tCustSql, lCustSql) & "' and CustCode <= '" & If(UCase(lCust) >= UCase(tCust), lCustSql, tCustSql) & "'"
            DTPolUsers = sqldb.getData(CmdCustPrce, "").Tables(0)
            PolUsersDX = CreateDXFromDataTable(DTPolUsers, 0)

            ' The connection is closed before the file list is built, because that step is given a
            ' folder path, not a query.
            sqldb.close()
            Dim ProductFields As String
            Dim duplicateFileList As String = tCust
            If Specfile > "" Then duplicateFileList = tCust & "," & Specfile
            ProductFields = GetFileListDX(AppDomain.CurrentDomain.BaseDirectory & "\Customer", duplicateFileList, True, False)

            ' The sections are customers, history, the price matrix, an empty fourth section, the
            ' file list, and then the contact, vehicle and policy user counts. The empty fourth
            ' keeps the later sections at positions 5 to 8. Sections that were never set on an
            ' empty page join as empty strings.
            result = CustomerDX1 & "~~" & CustomerDX2 &
                "~~" & CustomerDX3 & "~~" & "" &
                                                    "~~" & ProductFields & "~~" & ContactsDX &
                "~~" & VehicleDX & "~~" & PolUsersDX

        Catch ex As System.Exception
            ' Failures close the connection, are logged with the class and method name, and return
            ' "!" followed by the message.
            PBS.LogError(Me.GetType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message)
            sqldb.close()
            Dim err As String = "!" & ex.Message
            Return err
        End Try
        Return result

    End Function

#End Region

End Class
