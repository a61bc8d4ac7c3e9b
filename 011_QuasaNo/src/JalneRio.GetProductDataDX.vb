' Gathers everything about one product record from an Access database in a single call and returns
' it as eight DX sections joined by "~~". Any requested update is applied first through
' UpdateProductPDX. The part is then found, either by exact code or by first, previous, next or
' last navigation, optionally limited by a SQL filter. The part code found drives follow-up
' queries for supplier alternates, consignment stock, sales history, bin locations, attached
' files, pack dimensions and kit counts. Sections that depend on a found part stay empty when none
' is found but keep their position. Any exception closes the database, is logged and returns "!"
' plus the message.
Partial Public Class JalneRio
    Inherits System.Web.Services.WebService


    ''' <summary>
    ''' navigate chooses the lookup: 0 is the exact part, 1 first, 2 previous, 3 next and 4 last,
    ''' where 2 and 3 are relative to part. filterSQL is used only by navigate 1 to 4.
    ''' </summary>
    Friend Function GetProductDataDX(ByVal productcontrolfields As String, ByVal part As String, ByVal navigate As Integer, ByVal bufferRecords As Integer, ByVal DBLocation As String, ByVal db As String, ByVal Area As String, ByVal ProdAlt As Boolean, ByVal ProdCsgn As Boolean, ByVal ProdGrph As Boolean, ByVal dxUpdate As String, ByVal dxTable As String, Optional ByVal filterSQL As String = "") As String
        Dim timerTotal As New Stopwatch() : timerTotal.Start()
        Dim timerSQL As New Stopwatch() : timerSQL.Start()
        Dim timerProductFiles As New Stopwatch() : timerProductFiles.Start()

        ' Now first if we need to do an update, do the update
        If dxUpdate > "" Then
            ' The update must succeed before anything is read. Any result other than "Success" is
            ' returned as it is.
            Dim res As String = UpdateProductPDX(dxUpdate, dxTable, DBLocation, db)
            If res <> "Success" Then
                Return res
            End If
        End If

        Dim CsgnWH As String = ""
        Dim productAll As String = ""
        Dim pubPrdStockFields As String = ""
        Dim part1 As String = ""
        Dim part2 As String = ""
        Dim nextPart As String = ""
        Dim previousPart As String = ""
        Dim productOne As String = ""
        Dim productAltAll As String = ""
        Dim productLcnAll As String = ""
        Dim productCsgnAll As String = ""
        Dim productGrphAll As String = ""

        ' This field used primarily for Estimating and Supplier Quotes
        Dim productPack As String = ""
        Dim productLcn As String = ""

        Dim flNum As Integer = 0
        Dim sdate As Date
        Dim productAllFields As String

        ' The "[productcontrolfields]" token expands to the full product column list, padded with
        ' spaces so it can sit among other text. The expanded text is both the select list and the
        ' column list given to CreateDXFromRecordset.
        If InStr(productcontrolfields, "[productcontrolfields]") > 0 Then
            ' Product Control Fields
            pubPrdStockFields = "uid,part,picturefile,descr,barcode,oem, grpcode,subgroup,prefsupp,prefsupp2,location,codefield,deposit,category,taxcode,packsize"
            pubPrdStockFields += ",unitqty,unitsale,weight,volume,price1,price2,price3,price4,price5,price6,currcost,lastcost,avecost,pricelvl,markup,duty,notes"
            pubPrdStockFields += ",prostdate,profindate,futstartdt,labprint,labprice,labretail,active,zerostock,kitmanual,romanual,tag,fixprice,pricelist"
            pubPrdStockFields += ",sample,instkqty,instkval,minlvlqty,minlvlval,maxlvlqty,maxlvlval,custordqty,custordval,suppordqty,suppordval,bkordqty"
            pubPrdStockFields += ",bkordval,jcordqty,jcordval,salqtymtd,salvalmtd,salqtyytd,salvalytd,salqtyly,salvally,purqtymtd,purvalmtd,purqtyytd"
            pubPrdStockFields += ",purvalytd,purqtyly,purvally,pftvalmtd,pftvalytd,pftvally,useqtymtd,useqtyytd,fsaledate,lsaledate,fpurdate,lpurdate"
            pubPrdStockFields += ",promo1,promo2,promo3,promo4,promo5,promo6,future1,future2,future3,future4,future5,future6,pqty1,pqty2,pqty3,pqty4,pqty5,pqty6"
            pubPrdStockFields += ",pftpcly, pftpcytd, pftpcmtd, useqtyly, supporddate,specfile"
            pubPrdStockFields += ",brand,dgcode,labline1,labline2,labline3,labline4,specs1,specs2,specs3,core,pricefretail,status,air,sea,unitpurch,weburl,suppcsgnqty,custcsgnqty"
            pubPrdStockFields += ",hidden,m2perbox,m2perpallet,pcsperm2,pcsperbox"
            productcontrolfields = productcontrolfields.Replace("[productcontrolfields]", " " + pubPrdStockFields + " ")
        End If
        ' productcontrolfieldsReturn is reused later as the column list for each follow-up query.
        Dim productcontrolfieldsReturn As String = productcontrolfields
        Dim dbs As Microsoft.Office.Interop.Access.Dao.Database = Nothing
        Try

            ' "." maps to the base folder and "./a/b" to the base folder plus "a\b". With no
            ' backslash, dots act as separators; an empty value becomes c:\pbsvb, and a trailing
            ' backslash is always added.
            If DBLocation = "." Then DBLocation = System.AppDomain.CurrentDomain.BaseDirectory
            If Left(DBLocation, 2) = "./" Then
                DBLocation = System.AppDomain.CurrentDomain.BaseDirectory & Mid(DBLocation, 3, Len(DBLocation) - 2)
                DBLocation = DBLocation.Replace("/", "\")
            End If
            If DBLocation > "" And InStr(DBLocation, "\") = 0 Then
                Dim temp2 As Boolean = InStr(DBLocation, ".") = 0
                If temp2 = True Then
                    DBLocation = "\" & DBLocation
                End If
                DBLocation = DBLocation.Replace(".", "\")
            End If
            If DBLocation = "" Then DBLocation = "c:\pbsvb"
            If Right(DBLocation, 1) <> "\" Then DBLocation = DBLocation & "\"

            ' *********************************************************************
            ' Open Database
            ' *********************************************************************

            dbs = DBEngine.OpenDatabase(DBLocation & db, False, True, ";pwd=" & dbPwd)
            Dim rs1 As Microsoft.Office.Interop.Access.Dao.Recordset

            Dim CsgnYN As Boolean

            ' Info supplies PbsDate, which sets the history window below, plus the consignment
            ' settings. When consignment is off, ProdCsgn is forced to False.
            rs1 = dbs.OpenRecordset("Info")
            sdate = rs1.Fields("PbsDate").Value
            CsgnYN = rs1.Fields("CsgnYN").Value
            CsgnWH = Trim(rs1.Fields("CsgnWH").Value & "")
            If CsgnYN = False Then ProdCsgn = False
            rs1.Close()
            ' Activated999 decides which Stktrans source the kit job-card query reads.
            rs1 = dbs.OpenRecordset("Select Activated999 from Businfo")
            Dim Activated999 As Boolean = rs1.Fields("Activated999").Value
            rs1.Close()

            '  filterSQL is the filter as specified in SQL format.
            part = part.Replace("^", "&").Replace("`", "<")
            Dim retstr As String = ""
            ' sqlQuote doubles single quotes so a code can sit inside a SQL literal; for example,
            ' A'B becomes A''B.
            Dim sqlQuote As Func(Of String, String) = Function(value As String) Replace(value, "'", "''")
            part1 = "" : part2 = ""
            ' The " And " prefix lets the filter be appended straight after an existing WHERE
            ' condition.
            If filterSQL > "" Then
                filterSQL = " And " & filterSQL & " "
            End If

            ' The exact lookup ignores filterSQL.
            If navigate = 0 Then
                retstr = "select " & productcontrolfields & " from product where part = '" & sqlQuote(part) & "'"

            End If
            ' With a filter, "first" is the lowest passing part above ".". Without one, the Part
            ' index is walked from the start to the first code greater than ".", which skips blank
            ' codes. If no such code is found, the TOP 1 query is used.
            If navigate = 1 Then ' first
                If filterSQL > "" Then
                    retstr = "select top 1 " & productcontrolfields & " from product where part > '.'" & filterSQL & " order by part ASC"
                Else
                    ' Setting Index and using Seek or MoveFirst on the Part order relies on the
                    ' table-type recordset that DAO opens by default for a local table name.
                    rs1 = dbs.OpenRecordset("Product")
                    rs1.Index = "Part"
                    Dim blah As Integer = 0
                    If rs1.RecordCount > 0 Then
                        rs1.MoveFirst()
                        While Not rs1.EOF
                            part1 = Trim(rs1.Fields("Part").Value & "")
                            If part1 > "." Then
                                Exit While
                            End If
                            rs1.MoveNext()

                            If blah > 100 Then
                                part1 = ""
                                Exit While
                            End If
                        End While
                        If part1 > "." Then
                            retstr = "select " & productcontrolfields & " from product where part = '" & sqlQuote(part1) & "'" & filterSQL
                        Else
                            retstr = "select top 1 " & productcontrolfields & " from product where part > '.'" & filterSQL & " order by part ASC"
                        End If
                    Else
                        retstr = "select top 1 " & productcontrolfields & " from product where part > '.'" & filterSQL & " order by part ASC"
                    End If
                    rs1.Close()
                End If
            End If
            ' DAO Seek with "<" searches backward from the end of the index, so it lands on the
            ' highest part below the given one. With no match, the descending TOP 1 query is used.
            If navigate = 2 Then ' previous
                If filterSQL > "" Then
                    retstr = "select top 1 " & productcontrolfields & " from product where part < '" & sqlQuote(part) & "'" & filterSQL & " order by part DESC"
                Else
                    rs1 = dbs.OpenRecordset("Product")
                    rs1.Index = "Part"
                    rs1.Seek("<", part)
                    If rs1.NoMatch = False Then
                        previousPart = Trim(rs1.Fields("Part").Value & "")
                        retstr = "select " & productcontrolfields & " from product where part = '" & sqlQuote(previousPart) & "'"
                    Else
                        retstr = "select top 1 " & productcontrolfields & " from product where part < '" & sqlQuote(part) & "'" & filterSQL & " order by part DESC"
                    End If
                    rs1.Close()
                End If
            End If
            ' Seek with ">" finds the lowest part above the given one, and the ascending TOP 1
            ' query is the fallback.
            If navigate = 3 Then ' next
                If filterSQL > "" Then
                    retstr = "select top 1 " & productcontrolfields & " from product where part > '" & sqlQuote(part) & "'" & filterSQL & " order by part ASC"
                Else
                    rs1 = dbs.OpenRecordset("Product")
                    rs1.Index = "Part"
                    rs1.Seek(">", part)
                    If rs1.NoMatch = False Then
                        nextPart = Trim(rs1.Fields("Part").Value & "")
                        retstr = "select " & productcontrolfields & " from product where part = '" & sqlQuote(nextPart) & "'"
                    Else
                        retstr = "select top 1 " & productcontrolfields & " from product where part > '" & sqlQuote(part) & "'"
                    End If
                    rs1.Close()
                End If
            End If
            ' "Last" is the final entry of the Part index. When there is a filter or the table is
            ' empty, the descending TOP 1 query is used.
            If navigate = 4 Then ' last
                If filterSQL > "" Then
                    retstr = "select top 1 " & productcontrolfields & " from product where part >'.'" & filterSQL & " order by part DESC"
                Else
                    rs1 = dbs.OpenRecordset("Product")
                    rs1.Index = "Part"
                    If rs1.RecordCount > 0 Then
                        rs1.MoveLast()
                        part2 = Trim(rs1.Fields("Part").Value & "")
                        retstr = "select " & productcontrolfields & " from product where part = '" & sqlQuote(part2) & "'" & filterSQL
                    Else
                        retstr = "select top 1 " & productcontrolfields & " from product where part >'.'" & filterSQL & " order by part DESC"
                    End If
                    rs1.Close()
                End If
            End If


            timerSQL.Stop() : timerSQL.Start()
            ' The lookup yields at most one part. An empty result leaves part1 empty, which skips
            ' every follow-up query.
            Dim rsp As Microsoft.Office.Interop.Access.Dao.Recordset = dbs.OpenRecordset(retstr) ' This should return a single record.
            timerSQL.Stop()

            Dim productSpecfile As String = ""

            ' The caller's field list must include part and specfile, since both are read here by
            ' name.
            If rsp.RecordCount > 0 Then
                rsp.MoveFirst()
                part1 = Trim(rsp.Fields("part").Value & "")
                part2 = Trim(rsp.Fields("part").Value & "")
                productSpecfile = Trim(rsp.Fields("Specfile").Value & "")
            Else
                part1 = ""
                part2 = ""
            End If

            ' productOne is built even when no record was found, so the first section is always
            ' present.
            productOne = CreateDXFromRecordset(rsp, 0, productcontrolfieldsReturn, 0, "")

            Call closeRS(rsp)
            ' SupplierAlt (if we have a part)
            If part1 > "" Then ' So we have read a product
                ' Supplier alternates are listed newest supplier date first, then by supplier code
                ' descending.
                productcontrolfieldsReturn = "uid, suppprod, suppcode, supppart, active, suppbcode, suppfob, suppcost, refprice, suppdate,suppinv,suppfutcost,suppfutdate"
                ' Here part1 and part2 both hold the found part. The range branches put the lower
                ' code, compared in upper case, on the >= side.
                If UCase(part2) = UCase(part1) Then ' We just requested a specific part
                    retstr = "Select " & productcontrolfieldsReturn & " from ProdAlt where SuppProd = '" & sqlQuote(part1) & "' ORDER BY SuppDate Desc, SuppCode DESC"
                Else
                    If UCase(part2) >= UCase(part1) Then
                        retstr = "Select " & productcontrolfieldsReturn & " from ProdAlt where SuppProd >= '" & sqlQuote(part1) & "' and SuppProd <= '" & sqlQuote(part2) & "' ORDER BY SuppDate Desc, SuppCode DESC"
                    Else
                        retstr = "Select " & productcontrolfieldsReturn & " from ProdAlt where SuppProd >= '" & sqlQuote(part2) & "' and SuppProd <= '" & sqlQuote(part1) & "' ORDER BY SuppDate Desc, SuppCode DESC"
                    End If
                End If

                rsp = dbs.OpenRecordset(retstr)
                productAltAll = CreateDXFromRecordset(rsp, 0, productcontrolfieldsReturn, 0, "")
                Call closeRS(rsp)
            End If
            timerProductFiles.Stop()

            ' Csgn
            If part1 > "" Then
                ' Consignment stock per area for the part, ordered by part then area.
                productcontrolfieldsReturn = "uid, area, part,  location, instkqty, instkval, minlvlqty, minlvlval, maxlvlqty, maxlvlval, custordqty, custordval,"
                productcontrolfieldsReturn += "jcordqty, jcordval, suppordqty, suppordval, bkordqty, bkordval, fpurdate, lpurdate, fsaledate, lsaledate,"
                productcontrolfieldsReturn += "salqtymtd, salqtyytd, salqtyly,  purqtymtd, purqtyytd, purqtyly, useqtymtd, useqtyytd, openqty,"
                productcontrolfieldsReturn += "salvalmtd, salvalytd, salvally, purvalmtd, purvalytd, purvally, pftvalmtd, pftvalytd, pftvally,"
                productcontrolfieldsReturn += "lastcost, avecost, salqtym1, salqtym2, salqtym3, avesale, ave3month, ave6month, ave9month, ave12month,"
                productcontrolfieldsReturn += "pftpcly, pftpcytd, pftpcmtd, useqtyly, supporddate,"
                productcontrolfieldsReturn += "suppcsgnqty,custcsgnqty,stupdated"
                If UCase(part2) = UCase(part1) Then
                    retstr = "Select " & productcontrolfieldsReturn & " from ProdCsgn where Part = '" & sqlQuote(part1) & "'"
                    ' Area limits the rows unless it is blank or "ALL" in any case.
                    If UCase(Trim(Area)) <> "ALL" And Trim(Area) > "" Then
                        retstr = retstr & " and Area ='" & sqlQuote(Trim(Area)) & "'"
                    End If
                Else
                    If UCase(part2) >= UCase(part1) Then
                        retstr = "Select " & productcontrolfieldsReturn & " from ProdCsgn where Part >= '" & sqlQuote(part1) & "' and Part <= '" & sqlQuote(part2) & "'"
                        If UCase(Trim(Area)) <> "ALL" And Trim(Area) > "" Then
                            retstr = retstr & " and Area ='" & sqlQuote(Trim(Area)) & "'"
                        End If
                    Else
                        retstr = "Select " & productcontrolfieldsReturn & " from ProdCsgn where Part >= '" & sqlQuote(part2) & "' and Part <= '" & sqlQuote(part1) & "'"
                        If UCase(Trim(Area)) <> "ALL" And Trim(Area) > "" Then
                            retstr = retstr & " and Area ='" & sqlQuote(Trim(Area)) & "'"
                        End If
                    End If
                End If
                retstr = retstr & " order By Part, Area"
                rsp = dbs.OpenRecordset(retstr)
                productCsgnAll = CreateDXFromRecordset(rsp, 0, productcontrolfieldsReturn, 0, "")
                Call closeRS(rsp)
            End If

            If part1 > "" Then
                ' A non-blank Area reads history from CsgnGrph, which has an area column and is
                ' filtered unless Area is "ALL". A blank Area reads whole-part history from
                ' ProdGrph.
                If Trim(Area) > "" And Trim(Area) <> "" Then
                    If UCase(part2) = UCase(part1) Then
                        productcontrolfieldsReturn = "part, area, year, month, salesqty, salesval, purchqty, purchval, profitval, instkqty, instkval, usageqty "
                        retstr = "Select " & productcontrolfieldsReturn & " from CsgnGrph where Part = '" & sqlQuote(part1) & "'"
                        If UCase(Trim(Area)) <> "ALL" And Trim(Area) > "" Then
                            retstr = retstr & " and Area ='" & sqlQuote(Trim(Area)) & "'"
                        End If
                    Else
                        If UCase(part2) >= UCase(part1) Then
                            productcontrolfieldsReturn = "part, area, year, month, salesqty, salesval, purchqty, purchval, profitval, instkqty, instkval, usageqty "
                            retstr = "Select " & productcontrolfieldsReturn & " from CsgnGrph where Part >= '" & sqlQuote(part1) & "' and Part <= '" & sqlQuote(part2) & "'"
                            If UCase(Trim(Area)) <> "ALL" And Trim(Area) > "" Then
                                retstr = retstr & " and Area ='" & sqlQuote(Trim(Area)) & "'"
                            End If
                        Else
                            productcontrolfieldsReturn = "part, area, year, month, salesqty, salesval, purchqty, purchval, profitval, instkqty, instkval, usageqty "
                            retstr = "Select " & productcontrolfieldsReturn & " from CsgnGrph where Part >= '" & sqlQuote(part2) & "' and Part <= '" & sqlQuote(part1) & "'"
                            If UCase(Trim(Area)) <> "ALL" Then
                                retstr = retstr & " and Area ='" & sqlQuote(Trim(Area)) & "'"
                            End If
                        End If
                    End If
                    ' If PbsDate falls in year Y, only rows with Year of Y-2 or later are kept, so
                    ' that is the current and two previous years. Within each part, rows come
                    ' newest first.
                    retstr = retstr & " and Year >= " & Trim(Year(sdate) - 2)
                    retstr = retstr & " Order By Part ASC,Year DESC, Month DESC"
                Else
                    productcontrolfieldsReturn = "part, year, month, salesqty, salesval, purchqty, purchval, profitval, instkqty, instkval, usageqty "
                    If UCase(part2) = UCase(part1) Then
                        retstr = "Select " & productcontrolfieldsReturn & " from ProdGrph where Part = '" & sqlQuote(part1) & "'"
                    Else
                        If UCase(part2) >= UCase(part1) Then
                            retstr = "Select " & productcontrolfieldsReturn & " from ProdGrph where Part >= '" & sqlQuote(part1) & "' and Part <= '" & sqlQuote(part2) & "'"
                        Else
                            retstr = "Select " & productcontrolfieldsReturn & " from ProdGrph where Part >= '" & sqlQuote(part2) & "' and Part <= '" & sqlQuote(part1) & "'"
                        End If
                    End If
                    retstr = retstr & " and Year >= " & Trim(Year(sdate) - 2)
                    retstr = retstr & " Order By Part ASC,Year DESC, Month DESC"
                End If
                rsp = dbs.OpenRecordset(retstr)
                productGrphAll = CreateDXFromRecordset(rsp, 0, productcontrolfieldsReturn, 0, "")
                Call closeRS(rsp)
            End If

            If part1 > "" Then
                ' Bin locations for the part, ordered by location.
                productcontrolfieldsReturn = "uid, part, csgnarea, location, instkqty, lastupdated"
                If UCase(part2) = UCase(part1) Then
                    retstr = "Select " & productcontrolfieldsReturn & " from ProdLcn where Part = '" & sqlQuote(part1) & "' order By Part, Location"
                Else
                    If UCase(part2) >= UCase(part1) Then
                        retstr = "Select " & productcontrolfieldsReturn & " from ProdLcn where Part >= '" & sqlQuote(part1) & "' and Part <= '" & sqlQuote(part2) & "' order By Part, Location"
                    Else
                        retstr = "Select " & productcontrolfieldsReturn & " from ProdLcn where Part >= '" & sqlQuote(part2) & "' and Part <= '" & sqlQuote(part1) & "' order By Part, Location"
                    End If
                End If
                rsp = dbs.OpenRecordset(retstr)
                productLcnAll = CreateDXFromRecordset(rsp, 0, productcontrolfieldsReturn, 0, "")
                Call closeRS(rsp)
            End If
            ' The attached-file list is searched under the Product folder of the application base.
            ' The search uses the part code plus, when set, the product's spec file after a comma.
            ' It runs even when no part was found.
            Dim specfiles As String = part1
            If productSpecfile > "" Then specfiles = part1 & "," & productSpecfile
            productAllFields = GetFileListDX(System.AppDomain.CurrentDomain.BaseDirectory & "\Product", specfiles, True, False)

            ' Pack Dimensions
            If part1 > "" Then
                ' Pack dimensions at unit, inner, outer, layer and pallet level, plus a packing
                ' note.
                productcontrolfieldsReturn = "uid,part"
                productcontrolfieldsReturn += ",unitqty,unitbarcode,unitlength,unitwidth,unitheight,unitweight,unitvolume,unitm2,unitpack"
                productcontrolfieldsReturn += ",innerqty,innerbarcode,innerlength,innerwidth,innerheight,innerweight,innervolume,innerm2,innerpack"
                productcontrolfieldsReturn += ",outerqty,outerbarcode,outerlength,outerwidth,outerheight,outerweight,outervolume,outerm2,outerpack"
                productcontrolfieldsReturn += ",layerqty,layerbarcode,layerlength,layerwidth,layerheight,layerweight,layervolume,layerm2,layerpack"
                productcontrolfieldsReturn += ",palletqty,palletbarcode,palletlength,palletwidth,palletheight,palletweight,palletvolume,palletm2,palletpack"
                productcontrolfieldsReturn += ",packingnote"
                If UCase(part2) = UCase(part1) Then
                    retstr = "Select " & productcontrolfieldsReturn & " from ProdPack where Part = '" & sqlQuote(part1) & "' order By Part"
                Else
                    If UCase(part2) >= UCase(part1) Then
                        retstr = "Select " & productcontrolfieldsReturn & " from ProdPack where Part >= '" & sqlQuote(part1) & "' and Part <= '" & sqlQuote(part2) & "' order By Part"
                    Else
                        retstr = "Select " & productcontrolfieldsReturn & " from ProdPack where Part >= '" & sqlQuote(part2) & "' and Part <= '" & sqlQuote(part1) & "' order By Part"
                    End If
                End If
                rsp = dbs.OpenRecordset(retstr)
                productPack = CreateDXFromRecordset(rsp, 0, productcontrolfieldsReturn, 0, "")
                Call closeRS(rsp)
            End If

            ' KitInfo
            If part1 > "" Then
                ' Kit counts are gathered only for a single exact part.
                If UCase(part2) = UCase(part1) Then

                    ' The kit section is built by hand in the delimited text form. A first row
                    ' holds the column names; after "~|" a second row holds the three counts, with
                    ' values separated by "~_".
                    Dim productKitInfo As String = "1~_KitComponents~_KitCommonality~_KitJCOrders"
                    Dim nComponents As Integer = 0
                    Dim nCommonality As Integer = 0
                    Dim nJCOrders As Integer = 0

                    ' Components are Kit rows whose KitCode is this part; commonality counts rows
                    ' that use it as KitPart.
                    retstr = "Select count(*) from Kit where KitCode = '" & sqlQuote(part1) & "'"
                    rsp = dbs.OpenRecordset(retstr) ' This should return a single record.
                    ' Appending "" turns a Null value into an empty string, which Val reads as 0.
                    nComponents = Val(rsp.Fields(0).Value & "")
                    Call closeRS(rsp)

                    retstr = "Select count(*) from Kit where KitPart = '" & sqlQuote(part1) & "'"
                    rsp = dbs.OpenRecordset(retstr) ' This should return a single record.
                    nCommonality = Val(rsp.Fields(0).Value & "")
                    Call closeRS(rsp)

                    ' Job-card orders sum positive ord on Stktrans lines whose ID starts with JC
                    ' (using the Access "*" wildcard) and whose status is B or K. The pbo or pbs
                    ' source follows Activated999, and the text then goes through setDBOpenString
                    ' with DBLocation.
                    If Activated999 = True Then
                        retstr = "Select sum(ord) from pbo.Stktrans where ID like 'JC*' and Part = '" & sqlQuote(part1) & "' and (Status ='B' or Status ='K') and ord>0"
                    Else
                        retstr = "Select sum(ord) from pbs.Stktrans where ID like 'JC*' and Part = '" & sqlQuote(part1) & "' and (Status ='B' or Status ='K') and ord>0"
                    End If
                    retstr = PBS.setDBOpenString(retstr, DBLocation)

                    rsp = dbs.OpenRecordset(retstr) ' This should return a single record.
                    ' A part with no matching lines gives a Null sum, which is read as 0.
                    nJCOrders = Val(rsp.Fields(0).Value & "")
                    Call closeRS(rsp)

                    productKitInfo += "~|"
                    productKitInfo += "0~_" & Trim(Str(nComponents)) & "~_" & Trim(Str(nCommonality)) & "~_" & Trim(Str(nJCOrders))
                    ' The kit text goes into productLcn, which fills the eighth section.
                    productLcn = productKitInfo
                End If
            End If

            ' The order is fixed: product, alternates, consignment, history, locations, files,
            ' pack, kit. A new section must go at the end so existing positions keep their
            ' meaning.
            productAll = productOne & "~~" & productAltAll & "~~" & productCsgnAll & "~~" & productGrphAll & "~~" & productLcnAll & "~~" & productAllFields & "~~" & productPack & "~~" & productLcn
            timerTotal.Stop()
            Call closeDB(dbs)
            GetProductDataDX = productAll

        Catch ex As Exception
            ' dbs is Nothing if the failure happened before or during opening.
            If dbs IsNot Nothing Then Call closeDB(dbs)
            PBS.LogError(Me.GetType().Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message)

            ' The "!" prefix matches the error convention of the other data methods.
            Return "!" & ex.Message
        End Try
    End Function



End Class
